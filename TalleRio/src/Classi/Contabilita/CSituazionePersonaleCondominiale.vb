''' <summary>
''' The summary of the owners' positions of the chosen condominiums and years at DataFine: one row
''' per quota with instalments due, paid and still owed (see CMoroso.GetMorosi), debtors and
''' creditors alike.
''' </summary>
Public Class CSituazionePersonaleCondominiale
    Inherits CVirtualElement

    ''' <summary>
    ''' fSituazioni stays Nothing until Situazioni is read or Ricalcola runs, and is not reset when
    ''' the years or DataFine change, so Ricalcola must be called after such changes.
    ''' </summary>
    Private fEsercizi As CPerCollection
    Private fSituazioni As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Riepilogo situazioni personali"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True)
            .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, Today.Date)
        End With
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

    Public Property DataFine As Date
        Get
            Return Me.getCampo("Data_Fine").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Fine").AsDateTime = value
        End Set
    End Property

    Public ReadOnly Property Esercizi As CPerCollection
        Get
            Return fEsercizi
        End Get
    End Property

    Public ReadOnly Property Situazioni As CPerCollection
        Get
            If fSituazioni Is Nothing Then Ricalcola()
            Return fSituazioni
        End Get
    End Property

    Public Sub Ricalcola()
        ' Only set years are copied; when none is given every active year of the condominium is
        ' used, and with no condominium either an empty list is passed on.
        Dim lEsercizi As New CPerCollection(GetType(CEsercizio))
        For Each lEs As CPerElement In fEsercizi
            If AssignedAndSet(lEs) Then lEsercizi.AggiungiNuovo(lEs, -1, Nothing, True, Nothing, True)
        Next
        If lEsercizi.Count = 0 AndAlso AssignedAndSet(Me.LinkCondominio) Then
            For Each lEs As CEsercizio In Me.LinkCondominio.Esercizi
                If lEs.Attivo Then lEsercizi.AggiungiNuovo(lEs, -1, Nothing, True, Nothing, True)
            Next
        End If
        ' The result of CMoroso.GetMorosi replaces the previous rows in full.
        fSituazioni = CMoroso.GetMorosi(lEsercizi, Me.DataFine, Decimal.MinValue / 2)
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The name is followed by " al " and DataFine in Italian format.
        Return Me.NomeSingolo & " al " & FormattaData(Me.DataFine, eTipoFormatoData.eTFD_Italiano)
    End Function
End Class
