''' <summary>
''' Record D of a 770: the ST frame (withholding paid), written 12 lines per module, and in the
''' first module the SX frame (credits).
''' </summary>
Public Class CFiscali_Modello_770_D
    Inherits CVirtualElement

    Public Const RigheSTPerModulo As Integer = 12

    Private mST As CPerCollection

    Public Property LinkB As CFiscali_Modello_770_B

    Public ReadOnly Property ST As CPerCollection
        Get
            If mST Is Nothing Then mST = New CPerCollection(GetType(CFiscali_Modello_770_ST), Me, MainDB)
            Return mST
        End Get
    End Property

    ''' <summary>
    ''' The line that a payment joins: same tax code, reference month and year and payment date.
    ''' </summary>
    Public Function EsisteDettaglioST(ByVal pPagamento As CRegistrazioneContabile_Pagamento) As CFiscali_Modello_770_ST
        Dim lCodice As String = ""
        If AssignedAndSet(pPagamento.LinkCodiceTributo) Then lCodice = pPagamento.LinkCodiceTributo.Valore
        For Each lST As CFiscali_Modello_770_ST In ST
            If lST.Anno = pPagamento.AnnoRitAcc AndAlso lST.Mese = pPagamento.MeseRiferimento AndAlso lST.Data.Date = pPagamento.Data.Date Then
                If lCodice = "" OrElse lST.GetCodiceTributo = lCodice Then Return lST
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The line of this model that matches a line built from the tax drawer (same tax code, month,
    ''' year, date and amount paid) and is not matched yet.
    ''' </summary>
    Public Function TrovaSTPerCassettoFiscale(ByVal pSTCassetto As CFiscali_Modello_770_ST) As CFiscali_Modello_770_ST
        For Each lST As CFiscali_Modello_770_ST In ST
            If lST.LinkSTCassettoFiscale Is Nothing AndAlso lST.GetCodiceTributo = pSTCassetto.GetCodiceTributo AndAlso
               lST.Anno = pSTCassetto.Anno AndAlso lST.Mese = pSTCassetto.Mese AndAlso
               lST.Data.Date = pSTCassetto.Data.Date AndAlso lST.ImportoVersato = pSTCassetto.ImportoVersato Then
                Return lST
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Module pModulo of record D: ST lines (pModulo-1)*12+1 to pModulo*12, numbered 1 to 12, and
    ''' in module 1 the SX frame. Fields that do not fit one record go on in further D records of the
    ''' same module; pNumeroRecordD gets the records written.
    ''' </summary>
    Public Function CreaTesto(ByVal pModulo As Integer, ByRef pNumeroRecordD As Integer, ByVal pGruppoLog As String) As String
        Dim lModello As CFiscali_Modello_770 = LinkB.LinkModello
        Dim lCampi As New List(Of String)
        Dim lInizio As Integer = (pModulo - 1) * RigheSTPerModulo

        For lIndice As Integer = lInizio To Math.Min(lInizio + RigheSTPerModulo, ST.Count) - 1
            Dim lST As CFiscali_Modello_770_ST = ST(lIndice)
            If lST.GetCodiceTributo = "" Then
                LOG_AggiungiMessaggio(lModello.Log, New CMessaggio(My.Resources.Lvw_Errore16, "Quadro ST: codice tributo mancante (" & lST.CreaDescrizioneBreve & ")", pGruppoLog))
                Return ""
            End If
            lCampi.AddRange(lST.CreaCampi(lModello, lIndice - lInizio + 1))
        Next
        If pModulo = 1 Then lCampi.Add(lModello.CreaTestoSX(1, pGruppoLog))

        ' Whole 24-character fields, as many as a record holds.
        Dim lTuttiCampi As String = String.Join("", lCampi)
        Dim lPerRecord As Integer = ((FineCampiNonPosizionali - InizioCampiNonPosizionali + 1) \ 24) * 24
        Dim lTesto As String = ""
        pNumeroRecordD = 0
        Do
            Dim lParte As String = Left(lTuttiCampi, lPerRecord)
            lTuttiCampi = Mid(lTuttiCampi, lPerRecord + 1)
            Dim lRecord As String = FISCALI_CreaRecord("D" & FISCALI_CampoAN(LinkB.GetCFSostituto, 16) & FISCALI_CampoNU(pModulo, 8), New List(Of String) From {lParte})
            If lRecord Is Nothing Then Return ""
            lTesto &= lRecord
            pNumeroRecordD += 1
        Loop While lTuttiCampi <> ""
        Return lTesto
    End Function
End Class
