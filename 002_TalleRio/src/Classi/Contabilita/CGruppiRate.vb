''' <summary>The groups of instalments of the chosen condominium and years, to list and open them.</summary>
Public Class CGruppiRate
    Inherits CVirtualElement

    Private fEsercizi As CPerCollection
    Private fGruppiRate As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Gruppi di rate"
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True)
        fEsercizi = New CPerCollection(GetType(CEsercizio))
    End Sub

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public ReadOnly Property Esercizi As CPerCollection
        Get
            Return fEsercizi
        End Get
    End Property

    ''' <summary>The groups of the chosen years (of the condominium's open years when none is chosen).</summary>
    Public ReadOnly Property GruppiRate As CPerCollection
        Get
            If fGruppiRate Is Nothing Then Ricarica()
            Return fGruppiRate
        End Get
    End Property

    Public Overloads Sub Ricarica()
        Dim lEsercizi As New CPerCollection(GetType(CEsercizio))
        For Each lEs As CPerElement In fEsercizi
            If AssignedAndSet(lEs) Then lEsercizi.AggiungiNuovo(lEs, -1, Nothing, True, Nothing, True)
        Next
        If lEsercizi.Count = 0 AndAlso AssignedAndSet(Me.LinkCondominio) Then
            For Each lEs As CEsercizio In Me.LinkCondominio.Esercizi
                If lEs.Attivo Then lEsercizi.AggiungiNuovo(lEs, -1, Nothing, True, Nothing, True)
            Next
        End If
        fGruppiRate = New CPerCollection(True, Me, MainDB)
        fGruppiRate.CaricaElementi(GetType(CGruppoRate))
        fGruppiRate.ListaOrdinamenti.Clear()
        If lEsercizi.Count > 0 Then
            fGruppiRate.ListaCondizioni.AggiungiFiltro("", "Id_Esercizio", " In ", "(" & lEsercizi.ListaValoriSeparati("Id", False, "", "", False, ", ") & ")")
        Else
            fGruppiRate.ListaCondizioni.AggiungiFiltro("", "Id", " = ", 0)
        End If
        fGruppiRate.ListaOrdinamenti.Add("Id_Esercizio")
        fGruppiRate.ListaOrdinamenti.Add("Codice")
        fGruppiRate.Carica()
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Me.NomeSingolo
    End Function
End Class
