''' <summary>
''' A group of due dates printed on the same payment slip: the due dates of several groups of
''' instalments falling on one date (or gathered on a forced date).
''' </summary>
Public Class CAccorpamentoScadenze
    Inherits CVirtualElement

    Private fScadenze As CPerCollection

    Public Sub New()
        MyBase.New()
        ElencoCampi.CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
        fScadenze = New CPerCollection(GetType(CGruppoRate_Scadenza))
    End Sub

    Public Property Data As Date
        Get
            Return Me.getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data").AsDateTime = value
        End Set
    End Property

    Public ReadOnly Property Scadenze As CPerCollection
        Get
            Return fScadenze
        End Get
    End Property

    ''' <summary>
    ''' The instalments of pRate that belong to these due dates (same due date, or same code and
    ''' date when not linked); with pScartaNulli those with nothing to ask are left out.
    ''' </summary>
    Public Function GetRate(ByVal pRate As CPerCollection, ByVal pScartaNulli As Boolean, ByVal pUsaSaldoRata As Boolean) As CPerCollection
        Dim lColl As New CPerCollection(GetType(CRata))
        If pRate Is Nothing Then Return lColl
        For Each lRata As CRata In pRate
            Dim lDiQuesta As Boolean = False
            For Each lScad As CGruppoRate_Scadenza In fScadenze
                If AssignedAndSet(lRata.LinkGruppoRate_Scadenza) Then
                    If lRata.LinkGruppoRate_Scadenza.Id = lScad.Id Then lDiQuesta = True
                ElseIf lRata.Codice = lScad.Codice AndAlso lRata.Data = lScad.Data Then
                    lDiQuesta = True
                End If
                If lDiQuesta Then Exit For
            Next
            If Not lDiQuesta Then Continue For
            If pScartaNulli AndAlso lRata.GetImporto(pUsaSaldoRata) = 0 Then Continue For
            lColl.AggiungiNuovo(lRata, -1, Nothing, True, Nothing, True)
        Next
        Return lColl
    End Function

    ''' <summary>
    ''' The slip's causal: for each group of instalments met, "group - causal" (or "causal - group"
    ''' with pInverti), each once, joined by " - ".
    ''' </summary>
    Public Function GetCausale(ByVal pRate As CPerCollection, ByVal pInverti As Boolean) As String
        Dim lTesto As String = ""
        Dim lVoci As New List(Of String)
        For Each lRata As CRata In pRate
            Dim lGruppo As String = ""
            If AssignedAndSet(lRata.LinkGruppoRate_Scadenza) AndAlso AssignedAndSet(lRata.LinkGruppoRate_Scadenza.LinkGruppoRate) Then lGruppo = lRata.LinkGruppoRate_Scadenza.LinkGruppoRate.Descrizione
            Dim lVoce As String
            If pInverti Then lVoce = Txt_ConcatenaStringa(lRata.Causale, lGruppo, " - ") Else lVoce = Txt_ConcatenaStringa(lGruppo, lRata.Causale, " - ")
            If lVoce <> "" AndAlso Not lVoci.Contains(lVoce) Then
                lVoci.Add(lVoce)
                lTesto = Txt_ConcatenaStringa(lTesto, lVoce, " - ")
            End If
        Next
        Return lTesto
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return FormattaData(Me.Data, eTipoFormatoData.eTFD_Italiano)
    End Function
End Class
