''' <summary>The groups of instalments of the chosen condominium and years, to list and open them.</summary>
Public Class CGruppiRate
    Inherits CVirtualElement

    ''' <summary>
    ''' The years chosen by the caller through Esercizi; created empty in the constructor and never
    ''' replaced, so Esercizi never returns Nothing.
    ''' </summary>
    Private fEsercizi As CPerCollection
    ''' <summary>
    ''' Stays Nothing until GruppiRate is first read or Ricarica runs; each Ricarica replaces it
    ''' with a new collection.
    ''' </summary>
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
            ' Loaded only on the first read; later changes to the condominium or to the chosen
            ' years are seen only after Ricarica or Cerca.
            If fGruppiRate Is Nothing Then Ricarica()
            Return fGruppiRate
        End Get
    End Property

    Public Overloads Sub Ricarica()
        ' Working copy of the years: fEsercizi itself is never modified here, and its unset
        ' entries are left out.
        Dim lEsercizi As New CPerCollection(GetType(CEsercizio))
        For Each lEs As CPerElement In fEsercizi
            If AssignedAndSet(lEs) Then lEsercizi.AggiungiNuovo(lEs, -1, Nothing, True, Nothing, True)
        Next
        ' The condominium's years are used only when no valid year was chosen, and only those
        ' marked Attivo.
        If lEsercizi.Count = 0 AndAlso AssignedAndSet(Me.LinkCondominio) Then
            For Each lEs As CEsercizio In Me.LinkCondominio.Esercizi
                If lEs.Attivo Then lEsercizi.AggiungiNuovo(lEs, -1, Nothing, True, Nothing, True)
            Next
        End If
        fGruppiRate = New CPerCollection(True, Me, MainDB)
        fGruppiRate.CaricaElementi(GetType(CGruppoRate))
        ' Default orderings are cleared so that only Id_Esercizio then Codice apply.
        fGruppiRate.ListaOrdinamenti.Clear()
        If lEsercizi.Count > 0 Then
            ' The chosen years' Ids, joined by ", ", go inside the parentheses: years with Id 4
            ' and 7 give the condition Id_Esercizio In (4, 7).
            fGruppiRate.ListaCondizioni.AggiungiFiltro("", "Id_Esercizio", " In ", "(" & lEsercizi.ListaValoriSeparati("Id", False, "", "", False, ", ") & ")")
        Else
            ' With no year at all the filter is Id = 0 instead, so no empty "()" list is ever
            ' written into the condition.
            fGruppiRate.ListaCondizioni.AggiungiFiltro("", "Id", " = ", 0)
        End If
        fGruppiRate.ListaOrdinamenti.Add("Id_Esercizio")
        fGruppiRate.ListaOrdinamenti.Add("Codice")
        fGruppiRate.Carica()
    End Sub

    ''' <summary>The window's list: the groups the filter selects, filled by Cerca.</summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        ' AutoCaricamento is turned off so the list stays as Cerca fills it; its name must match
        ' the one Cerca looks up.
        CType(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CGruppoRate), Nothing, "Gruppi di rate", False).AutoCaricamento = False
    End Sub

    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
        MyBase.DoLoadProcedure(Sender)
        ' Sender is converted implicitly to CPerProcedureList; when the conversion yields Nothing,
        ' no procedure is added.
        Dim lProcedure As CPerProcedureList = Sender
        If Not Assigned(lProcedure) Then Exit Sub
        Dim lProcedura As New CPerProcedura(Me)
        lProcedura.Nome = "Cerca"
        ' The procedure named "Cerca" runs the Cerca method when its event fires.
        lProcedura.EventManager.OnEvent = AddressOf Cerca
        lProcedure.Add(lProcedura)
    End Sub

    ''' <summary>Reads again the groups of the condominium's years into the window's list.</summary>
    Public Sub Cerca(ByVal vSender As Object)
        ' Always reloads first, so a changed condominium or year selection is applied before the
        ' list is filled.
        Ricarica()
        ' The lookup uses the same name given to the list in DoLoadDetails; the two strings have
        ' to stay equal.
        Dim lElenco As CPerDetails = ElencoDettagli.TrovaDalNome("Gruppi di rate")
        ' Clearing first keeps groups from an earlier search out of the refilled list.
        lElenco.Clear()
        For Each lGruppo As CGruppoRate In fGruppiRate
            lElenco.AggiungiNuovo(lGruppo, -1, Nothing, True, Nothing, True)
        Next
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Me.NomeSingolo
    End Function
End Class
