' Collects printing and batch-loading helpers around a shared module. The PagoPA routine groups
' printable dispositions into one download request per submission id, sends it through the
' multidialog service, then matches each returned item back to its disposition by barcode to log
' failures and decide whether to open the output folder. Two cache loaders turn lists of ids or
' strings into chunked SQL queries and merge the results into one collection. The rest covers:
' placing forms on screen, a brand-based prefix, a DURC request element that feeds a shared
' communication flow, a per-key print model and printer setting that is loaded, chosen and saved,
' a web client with long timeouts, and an async DURC download.
Imports MessaggiTrayGeco
Imports System.Net
Imports TMaxCommon


Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>
    ''' Builds a single request message in which each distinct flow, keyed by SubmissionId, appears
    ''' once and holds all of its dispositions. For example, three printable dispositions, two from
    ''' flow A and one from flow B, give two entries in xMsg.flussi: A with two items and B with
    ''' one. Flows are added in the order they are first met.
    ''' </summary>
    Public Sub PagoPA_StampaDisposizioni(pDisposizioni As CPerCollection, pCartella As String, pTipoRaggruppamento As eRaggruppamentoPDFBollettinoPagoPA)
        Dim xMsg As CMessaggioRichiestaDownloadPdfPagoPA
        xMsg = Launcher_InizializzaMessaggio(Of CMessaggioRichiestaDownloadPdfPagoPA)()
        Dim xDisp As CFlussoTelematicoPagoPA_Disposizione
        Dim xFIle As CAPI_PagoPA_RichiestaDownloadPDF = Nothing
        Dim xItem As CAPI_PagoPA_DownloadPDF
        Dim xSubmissionId As String
        Dim xEsisteFlusso As Boolean
        Dim xLog As New List(Of CMessaggio)
        Dim xMsgEsito As CMessaggio
        Dim xDisposizioni As New CPerCollection(GetType(eFlussoTelematicoStatoDisposizionePagoPA))
        Dim xDescrizionePer As String
        Dim xStampabile As Boolean = False
        Dim xErrori As Boolean = False

        ' Dispositions that fail PuòEssereStampata are dropped before anything is sent; if none
        ' pass, xDisposizioni stays empty and the user only sees the warning at the end.
        For Each xDisp In pDisposizioni
            If xDisp.PuòEssereStampata Then
                xSubmissionId = xDisp.LinkGruppo.LinkFlusso.SubmissionId
                xEsisteFlusso = False
                For Each xFIle In xMsg.flussi
                    If xFIle.submission_id = xSubmissionId Then
                        xEsisteFlusso = True
                        Exit For
                    End If
                Next

                If Not xEsisteFlusso Then
                    xFIle = New CAPI_PagoPA_RichiestaDownloadPDF
                    xFIle.submission_id = xSubmissionId
                    xFIle.codice_fiscale_condominio = xDisp.LinkGruppo.LinkFlusso.GetCondominio.CodiceFiscale
                    xFIle.nome_cartella_pdf = pCartella
                    xFIle.Flusso = xDisp.LinkGruppo.LinkFlusso
                    xMsg.flussi.Add(xFIle)
                End If

                xItem = New CAPI_PagoPA_DownloadPDF
                xDescrizionePer = ""
                ' The requested file name always has the flow description and id. The person's
                ' name and id are added only in PerNominativo mode, so in any other mode every
                ' disposition of one flow asks for the same file name.
                Dim xCntNominativo As String = xDisp.LinkAnagrafica.RagioneSociale & "_" & xDisp.LinkAnagrafica.Id
                Dim xCntFlusso As String = xDisp.LinkGruppo.LinkFlusso.Descrizione & "_" & xDisp.LinkGruppo.LinkFlusso.Id
                If pTipoRaggruppamento = eRaggruppamentoPDFBollettinoPagoPA.PerNominativo Then
                    xDescrizionePer = xCntNominativo
                End If
                xDescrizionePer = Txt_ConcatenaStringa(xCntFlusso, xDescrizionePer, "_") & ".pdf"
                xItem.nome_file_pdf = FILE_FixName(xDescrizionePer)
                ' The barcode is the key used later to match each response item back to its
                ' disposition.
                xItem.clientDebtPositionId = xDisp.LinkBarcode.BarCode
                xItem.Disposizione = xDisp
                xFIle.disposizioni.Add(xItem)
                xDisposizioni.AggiungiNuovo(xDisp)
            End If
        Next

        If xDisposizioni.Count > 0 Then
            Dim xFrmAttesaRotor As New frmAttesa
            xFrmAttesaRotor.Mostra("Generazione bollettino in formato PDF...", "PagoPA")

            ' Task.Run(...).Result blocks this thread until the send completes, while the wait
            ' form shown above stays open. The form is closed only after the overall outcome has
            ' been logged.
            Dim xEsito = Task.Run(Function() CMultidialogo.Messaggio_Invia(xMsg, OperationMode.INTERACTIVE)).Result
            Launcher_GestisciEsiti(xEsito, xLog, "Download PDF bollettini")
            xFrmAttesaRotor.Close()
            If xEsito.IsOk Then
                xEsito.GetdatoAggiuntivoTipizzato()
                ' Each flow response is checked separately. A failed flow sets xErrori and skips
                ' its dispositions, while other flows are still processed.
                For Each xRispFlusso In xEsito.GetdatoAggiuntivoTipizzato.flussi
                    With xRispFlusso
                        Launcher_GestisciEsiti(.Esito, xLog, "Download PDF bollettini")
                    End With
                    If xRispFlusso.Esito.IsOk Then
                        For Each xRispDisp In xRispFlusso.disposizioni
                            With xRispDisp
                                Launcher_GestisciEsiti(.esito, xLog, "Download PDF bollettini")
                            End With
                            ' Only the first disposition whose barcode equals the response's
                            ' clientDebtPositionId is considered, through the Exit For below. A
                            ' response with no matching barcode changes neither flag.
                            For Each xDisp In xDisposizioni
                                If xDisp.LinkBarcode.BarCode = xRispDisp.clientDebtPositionId Then
                                    If xRispDisp.esito.IsOk Then
                                        ' A successful outcome still counts as an error unless the
                                        ' PDF exists at path_pdf and is not empty. In that case a
                                        ' row naming the disposition and the person is added to
                                        ' the log.
                                        If Not FILE_EsisteNonVuoto(xRispDisp.path_pdf) Then
                                            xErrori = True
                                            xDescrizionePer = xDisp.GetDescrizione & " - " & xDisp.LinkAnagrafica.RagioneSociale
                                            xMsgEsito = New CMessaggio(My.Resources.Lvw_Errore16, xDescrizionePer, "File PDF non generato")
                                            LOG_AggiungiMessaggio(xLog, xMsgEsito)
                                            Exit For
                                        Else
                                            ' One existing PDF is enough to open the folder later,
                                            ' even if other dispositions failed.
                                            xStampabile = True
                                        End If
                                    Else
                                        xErrori = True
                                    End If
                                    Exit For
                                End If
                            Next
                        Next
                    Else
                        xErrori = True
                    End If
                Next
                ' A single summary row is appended however many failures occurred.
                If xErrori Then
                    xMsgEsito = New CMessaggio(My.Resources.Lvw_Errore16, "Si sono verificati errori durante la generazione dei bollettini PDF", "Riepilogo", "")
                    LOG_AggiungiMessaggio(xLog, xMsgEsito, 999, , 0)
                End If
            End If

            ' The log form opens whenever anything was collected, whether or not the overall send
            ' succeeded.
            If xLog.Count > 0 Then
                Dim xfrmGestoreLog As New frmMessaggio
                xfrmGestoreLog.Carica(eTipoFrmMessaggio.TelematicaPAGOPA, xLog, "PAGOPA", "", "Download PDF bollettini", "Dettagli")
            End If

            If xStampabile Then
                MSShell_ApriCartella(pCartella)
            End If
        Else
            MSMsgBox("Nessun bollettino è disponibile per essere stampato...", , MsgBoxStyle.Exclamation)
        End If
    End Sub


#Region "Tools per le operazioni di stampa"

    ''' <summary>
    ''' Loads the elements with the given ids by building "id in (...)" queries in chunks of
    ''' pElementiContemporanei. With 5 ids and a chunk of 2, queries run at counts 2, 4 and 5, for
    ''' ids (1,2), (3,4) and (5). With the default of -1 the condition is true on every pass, so
    ''' each id gets its own query. An empty list runs no query and returns an empty collection of
    ''' the prototype's type.
    ''' </summary>
    Function Cache_GetOggettiDaID(pPrototipo As CPerElement, ByRef pListaID As List(Of Integer), Optional pElementiContemporanei As Integer = -1) As CPerCollection
        Dim xColl As New CPerCollection(pPrototipo.GetType)
        Dim xColl2 As CPerCollection
        Dim xQuery As String
        Dim xCnsID As String = ""
        Dim xUltimaChiamata As Boolean
        Dim xCnt As Integer
        For xCnt = 1 To pListaID.Count
            xUltimaChiamata = (xCnt = pListaID.Count)
            ' Ids pile up comma-separated in xCnsID. The string is cleared after each query, so
            ' each chunk holds only its own ids.
            xCnsID = Txt_ConcatenaStringa(xCnsID, pListaID(xCnt - 1), ",", False)
            If pElementiContemporanei = -1 OrElse xUltimaChiamata OrElse xCnt Mod pElementiContemporanei = 0 Then
                xQuery = "Select * from " & pPrototipo.NomeTabella & " Where id in (" & xCnsID & ")"
                xColl2 = New CPerCollection(pPrototipo.GetType)
                xColl2.CaricaDaQuery(xQuery, False, MainDB(), pPrototipo.GetType)
                xCnsID = ""
                ' The first loaded chunk replaces the empty starting collection. Later chunks are
                ' merged into it.
                If xColl.Count = 0 Then
                    xColl = xColl2
                Else
                    xColl.AggiungiSottoCollezione(xColl2, True, False, False)
                End If
            End If
        Next
        Return xColl
    End Function

    ''' <summary>
    ''' Uses the same chunking as Cache_GetOggettiDaID, but each query matches the lower-cased field
    ''' with LIKE against any value in the current chunk. pFiltri, when given, is ANDed on as extra
    ''' SQL. The default of -1 again means one query per value.
    ''' </summary>
    Function Cache_GetOggettiDaCampoStringa(pPrototipo As CPerElement, ByRef pListaValori As List(Of String), pNomeCampo As String, Optional pNumeroElementiDaRichiedereNellaSingolaQuery As Integer = -1, Optional pFiltri As String = "") As CPerCollection
        Dim xColl As New CPerCollection(pPrototipo.GetType)
        Dim xColl2 As CPerCollection
        Dim xQuery As String
        Dim xUltimaChiamata As Boolean
        Dim xCnt As Integer
        Dim xNumero As Integer = pListaValori.Count
        Dim xLista As New List(Of String)
        For xCnt = 1 To xNumero
            xUltimaChiamata = (xCnt = xNumero)
            xLista.Add(pListaValori(xCnt - 1))
            If pNumeroElementiDaRichiedereNellaSingolaQuery = -1 OrElse xUltimaChiamata OrElse xCnt Mod pNumeroElementiDaRichiedereNellaSingolaQuery = 0 Then
                xQuery = "Select * from " & pPrototipo.NomeTabella
                xQuery &= " where (" & MainDB.SqlLower & "(" & pPrototipo.NomeTabella & "." & pNomeCampo & ") Like " & MainDB.SQLLikeAny(xLista, True) & ")"
                If pFiltri <> "" Then
                    xQuery &= " And (" & pFiltri & ")"
                End If
                xColl2 = New CPerCollection(pPrototipo.GetType)
                xColl2.CaricaDaQuery(xQuery, False, MainDB(), pPrototipo.GetType)
                ' A fresh list starts the next chunk, so values are never repeated across queries.
                xLista = New List(Of String)
                If xColl.Count = 0 Then
                    xColl = xColl2
                Else
                    xColl.AggiungiSottoCollezione(xColl2, True, False, False)
                End If
            End If
        Next
        Return xColl
    End Function

    Public Sub MostraFattureFornitori(ByRef pFormChiamante As Form, Optional pFornitore As CAnagrafica = Nothing)
        Dim xFrm As New CFattureFornitori
        ' This flag is set only when the studio is flagged IsFentatix. The supplier filter is
        ' applied only when a set supplier is passed.
        If MainInstaller.AnagraficaStudio.IsFentatix Then xFrm.UltimoPagamento_DataOperazione = True
        If AssignedAndSet(pFornitore) Then xFrm.LinkAnagrafica = pFornitore
        xFrm.RichiamaModifica(pFormChiamante, pFormChiamante)
    End Sub

    ''' <summary>
    ''' Returns active anagrafiche that are not suppliers and have no condominium id, that do not
    ''' appear in PonteQuoteUI and, unless pFiltraPresenzaAttuale is set, that also do not appear in
    ''' QuotePersona. pFiltraPresenzaAttuale narrows the exclusion to open PonteQuoteUI rows
    ''' (data_fine null), so someone whose link has ended is returned again.
    ''' pSoloNominativiConBilancio excludes only rows with nonzero percentuale, so people with only
    ''' zero-percent quotes are still returned.
    ''' </summary>
    Function GetAnagraficheNonUsateInUI(Optional pFiltraPresenzaAttuale As Boolean = False, Optional pSoloNominativiConAccessoOnline As Boolean = False, Optional pSoloNominativiConBilancio As Boolean = False) As CPerCollection
        Dim xQueryNonUsati As String
        Dim xSQLUI As String = ""
        Dim xSQLQuote As String = ""
        'query degli ID di Anagrafica presenti in PonteQuoteUI
        xSQLUI = "Select Id_Anagrafica From PonteQuoteUI Where (id <> 0)"
        If pFiltraPresenzaAttuale Then
            xSQLUI &= " And (PonteQuoteUI.data_fine is null)"
        End If
        If pSoloNominativiConBilancio Then
            xSQLUI &= " And (PonteQuoteUI.percentuale <> 0)"
        End If
        xSQLUI &= " Group By Id_Anagrafica"
        'query degli ID di Anagrafica presenti in QuotePersona
        If Not pFiltraPresenzaAttuale Then
            xSQLQuote = "Select Id_Anagrafica From QuotePersona"
            If pSoloNominativiConBilancio Then
                xSQLQuote &= " Where (percentuale <> 0)"
            End If
            xSQLQuote &= " Group By Id_Anagrafica"
        End If
        'query che restituisce gli ID delle Anagrafiche attive che non sono NE fornitori NE condomini
        '  e che non sono presenti all'interno della Ponte_Quote_UI
        xQueryNonUsati = "Select Id From Anagrafica Where"
        xQueryNonUsati &= " (Fornitore = 'N')"
        xQueryNonUsati &= " And (Attivo = 'S')"
        xQueryNonUsati &= " And (Id_Condominio Is Null)"
        If pSoloNominativiConAccessoOnline Then
            xQueryNonUsati &= " And (online = 'S')"
        End If
        xQueryNonUsati &= " And (Id Not in (" & xSQLUI & "))"
        If xSQLQuote <> "" Then
            xQueryNonUsati &= " And (Id not in (" & xSQLQuote & "))"
        End If
        xQueryNonUsati &= " order by ragione_sociale"
        Dim xNonUsati As New CPerCollection(GetType(CAnagrafica))
        ' The assembled query is not loaded directly. It becomes an IN subquery filter on Id, so
        ' the collection loads full CAnagrafica elements.
        xNonUsati.ListaCondizioni.AggiungiFiltro("", "Id", " IN ", "(" & xQueryNonUsati & ")")
        xNonUsati.Carica()
        Return xNonUsati
    End Function


    ''' <summary>
    ''' Places and shows the form inside the MDI parent's client area, or inside the primary screen
    ''' when there is no parent. On a 1920-pixel-wide area with a 400-pixel form, centring gives x =
    ''' (1920 - 400) \ 2 = 760, using integer division. TopRight subtracts a 20-pixel margin, giving
    ''' 1500. The other right-aligned cases use no margin and give 1520. An alignment not listed
    ''' leaves the form at (0,0).
    ''' </summary>
    Public Sub FORM_Posiziona(pForm As Form, pAllineamento As ContentAlignment)
        Dim xSchermoApp As Rectangle
        If pForm.MdiParent IsNot Nothing Then
            xSchermoApp = pForm.MdiParent.ClientRectangle
        Else
            xSchermoApp = Screen.PrimaryScreen.Bounds
        End If
        Dim xMarginOrizzontale As Integer = 20
        Dim xMarginVerticale As Integer = 0
        Dim xX As Integer = 0
        Dim xY As Integer = 0

        Select Case pAllineamento
            Case ContentAlignment.TopLeft
                xX = xSchermoApp.Left
                xY = xSchermoApp.Top
            Case ContentAlignment.TopCenter
                xX = xSchermoApp.Left + ((xSchermoApp.Width - pForm.Width) \ 2)
                xY = xSchermoApp.Top
            Case ContentAlignment.TopRight
                xX = xSchermoApp.Right - pForm.Width - xMarginOrizzontale
                xY = xSchermoApp.Top + xMarginVerticale
            Case ContentAlignment.MiddleLeft
                xX = xSchermoApp.Left
                xY = xSchermoApp.Top + ((xSchermoApp.Height - pForm.Height) \ 2)
            Case ContentAlignment.MiddleCenter
                xX = xSchermoApp.Left + ((xSchermoApp.Width - pForm.Width) \ 2)
                xY = xSchermoApp.Top + ((xSchermoApp.Height - pForm.Height) \ 2)
            Case ContentAlignment.MiddleRight
                xX = xSchermoApp.Right - pForm.Width
                xY = xSchermoApp.Top + ((xSchermoApp.Height - pForm.Height) \ 2)
            Case ContentAlignment.BottomLeft
                xX = xSchermoApp.Left
                xY = xSchermoApp.Bottom - pForm.Height
            Case ContentAlignment.BottomCenter
                xX = xSchermoApp.Left + ((xSchermoApp.Width - pForm.Width) \ 2)
                xY = xSchermoApp.Bottom - pForm.Height
            Case ContentAlignment.BottomRight
                xX = xSchermoApp.Right - pForm.Width
                xY = xSchermoApp.Bottom - pForm.Height
        End Select
        ' Location is honoured only with Manual start position, so this must be set before Show.
        pForm.StartPosition = FormStartPosition.Manual
        pForm.Location = New Point(xX, xY)
        pForm.Show()
    End Sub
#End Region

    ''' <summary>
    ''' Returns "buc" only for the QuiCondominio brand and "gec" for every other brand.
    ''' </summary>
    Public Function GetPrefissoDP() As String
        If gConfigurazioneVersione.File.Versione = eBrand.QuiCondominio Then
            Return "buc"
        End If
        Return "gec"
    End Function

    ''' <summary>
    ''' A non-persisted element holding a supplier link and a CF string. It is used to add DURC
    ''' reminder recipients to a multidialog flow.
    ''' </summary>
    Public Class CDURC_Richiesta
        Inherits CVirtualElement

        Sub New()
            ElencoCampi.CreaEAggiungiCampoLinker("Id_Fornitore", PerFieldType.ftInteger, GetType(CAnagrafica), , 0)
            ElencoCampi.CreaEAggiungiCampo("CF", PerFieldType.ftString, MainDB.MaxStringLength)
        End Sub

        Public Overrides Function CreaFlussoMultidialogo(pDatiComunicazione As STRUCT_DatiComunicazione, ByRef pFLussiGiàCreati As CPerCollection, ByRef pLog As List(Of CMessaggio)) As CMultidialogo_Flusso
            Dim xFlusso As CMultidialogo_Flusso = Nothing
            ' Every request in a batch reuses the first flow in pFLussiGiàCreati. Only the first
            ' call creates it and registers it there, so callers must pass the same collection for
            ' all requests.
            If pFLussiGiàCreati.Count > 0 Then
                xFlusso = pFLussiGiàCreati(0)
            End If

            If xFlusso Is Nothing Then
                xFlusso = New CMultidialogo_Flusso
                xFlusso.LinkLicenza = MainPostalizzazione.GetLicenza(Nothing, True)
                xFlusso.Descrizione = "Promemoria DURC"
                xFlusso.AssegnaDatiComunicazione(pDatiComunicazione, "")
                pFLussiGiàCreati.AggiungiNuovo(xFlusso)
            End If

            ' The recipient is added only if the supplier passes the check for the chosen send
            ' type. Otherwise the flow is returned unchanged, and it is still created on a first
            ' call.
            If MainPostalizzazione.ComunicazioneAutomatica_VerificaAnagrafica(LinkFornitore, pDatiComunicazione.TipoInvioMD, , pLog) Then
                Dim xContenuto = New CCR_ModelloPostalizzazioneScadenzaDURC
                xContenuto.Inizializza(LinkFornitore)
                xFlusso.Comunicazione_AggiornaFlussoConDestinatario(LinkFornitore, xContenuto)
            End If

            Return xFlusso
        End Function

        Public Property LinkFornitore As CAnagrafica
            Get
                Return DirectCast(getCampo("Id_Fornitore"), CPerLinkField).LinkedElement
            End Get
            Set(value As CAnagrafica)
                DirectCast(getCampo("Id_Fornitore"), CPerLinkField).LinkedElement = value
            End Set
        End Property

        Public Property CF As String
            Get
                Return getCampo("CF").AsString
            End Get
            Set(value As String)
                getCampo("CF").AsString = value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Holds the chosen print model and printer settings, loaded from and saved to local parameters
    ''' under ChiaveParametri. Because this is a structure, calling a method on a copy changes only
    ''' that copy's Modello and OpzioniStampante.
    ''' </summary>
    Public Structure STRUCT_DatiModelloStampa

        Public OpzioniStampante As Printing.PrinterSettings
        Public Modello As CModelloStampa
        Public CodiceModello As String
        Public ChiaveParametri As String

        Public Sub New(pCodiceModello As String, pChiaveParametri As String)
            CodiceModello = pCodiceModello
            ChiaveParametri = pChiaveParametri
            CaricaDati()
        End Sub

        Private Sub CaricaDati()
            Dim xPS As CParametroSistema
            ' The saved model id is loaded first. If exactly one model exists for this layout
            ' code, that model replaces the saved choice.
            xPS = MainInstaller.GetParametroLocale(ChiaveParametri, "Modello")
            If xPS.ValoreNumerico <> 0 Then
                Modello = MainDB.CaricaOggettoDaCampoNumerico(GetType(CModelloStampa), "Id", xPS.ValoreNumerico)
            End If
            'se esiste un solo modello utilizzo quello
            Dim xModelli = GetCollModelli()
            If xModelli.Count = 1 Then
                Modello = xModelli(0)
            End If

            ' The settings start from the system defaults, and the saved printer name overrides
            ' them only when it is not empty.
            OpzioniStampante = New Printing.PrinterSettings()
            xPS = MainInstaller.GetParametroLocale(ChiaveParametri, "Stampante")
            If xPS.ValoreStringa <> "" Then
                OpzioniStampante.PrinterName = xPS.ValoreStringa
            End If
            ' The custom paper size is applied only when a model was found.
            If AssignedAndSet(Modello) Then
                InizializzaPrinterSettings()
            End If
        End Sub

        ''' <summary>
        ''' The model id is written only when a model is set. The printer name is always written.
        ''' </summary>
        Public Sub SalvaDati()
            Dim xPS As CParametroSistema
            If AssignedAndSet(Modello) Then
                xPS = MainInstaller.GetParametroLocale(ChiaveParametri, "Modello")
                xPS.ValoreNumerico = Modello.Id
                xPS.Persisti()
            End If

            xPS = MainInstaller.GetParametroLocale(ChiaveParametri, "Stampante")
            xPS.ValoreStringa = OpzioniStampante.PrinterName
            xPS.Persisti()
        End Sub

        Public Sub InizializzaPrinterSettings(ByRef pPrinterSettings As Printing.PrinterSettings, pModello As CModelloStampa)
            ' PaperSize takes hundredths of an inch, and Int truncates. For example, a Larghezza
            ' of 21 gives Int(826.77) = 826.
            pPrinterSettings.DefaultPageSettings.PaperSize = New Printing.PaperSize("custom", Int(pModello.Larghezza / 0.0254), Int(pModello.Altezza / 0.0254))
        End Sub

        Public Sub InizializzaPrinterSettings()
            InizializzaPrinterSettings(OpzioniStampante, Modello)
        End Sub

        'Prendo collezione modelli con lo stesso formato
        Public Function GetCollModelli() As CPerCollection
            Dim xColl As New CPerCollection(, , MainDB)
            xColl.CaricaElementi(GetType(CModelloStampa))
            ' Models are filtered by the id of the global TipiImpaginazione entry whose Valore
            ' equals CodiceModello.
            xColl.ListaCondizioni.AggiungiFiltro("", "Id_Tipo_Impaginazione", " = ", MainDB.TrovaCollezioneGlobale("TipiImpaginazione").TrovaIlPrimoDalValoreDelCampo("Valore", CodiceModello).Id)
            xColl.Carica()
            Return xColl
        End Function

        ''' <summary>
        ''' With no models it warns and returns False. With exactly one model that model is used
        ''' without asking. With more, a combo is shown with the current Modello preselected. The
        ''' print dialog then opens on OpzioniStampante. Only on OK are the paper size, settings and
        ''' model stored and True returned. Nothing is saved until SalvaDati runs.
        ''' </summary>
        Public Function ChiediStampaModello(pPrnDialog As PrintDialog, Optional pTitolo As String = "", Optional pSottotitolo As String = "", Optional pDescrizione As String = "") As Boolean
            Dim xModello As CModelloStampa = Nothing
            Dim xTitolo As String
            Dim xSottotitolo As String
            Dim xDescrizione As String
            Dim xCollModelli = GetCollModelli()

            xTitolo = pTitolo : If xTitolo = "" Then xTitolo = "MODELLO DI STAMPA"
            xSottotitolo = pSottotitolo : If xSottotitolo = "" Then xSottotitolo = "Stampa modulo personalizzato"
            xDescrizione = pDescrizione : If xDescrizione = "" Then xDescrizione = "Selezionare il modello di stampa da utilizzare"

            If xCollModelli.Count > 0 Then

                If xCollModelli.Count = 1 Then
                    xModello = xCollModelli(0)
                Else
                    If AssignedAndSet(Modello) Then
                        xModello = Modello
                    End If

                    Dim xFrm As New frmChiediConCombo
                    xModello = xFrm.Mostra(xTitolo, xSottotitolo, xDescrizione, xCollModelli, xModello, "Nome_Modello")
                End If

                If AssignedAndSet(xModello) Then
                    pPrnDialog.PrinterSettings = OpzioniStampante
                    If pPrnDialog.ShowDialog = DialogResult.OK Then
                        InizializzaPrinterSettings(pPrnDialog.PrinterSettings, xModello)
                        OpzioniStampante = pPrnDialog.PrinterSettings
                        Modello = xModello
                        Return True
                    End If
                End If
            Else
                MSMsgBox("Non è ancora stato creato il modello da utilizzare per questa stampa (" & CodiceModello & ")...", , MsgBoxStyle.Exclamation)
            End If
            Return False
        End Function

        Public Function Validazione() As Boolean
            If Not AssignedAndSet(Modello) Then
                MSMsgBox("Selezionare il modello da utilizzare nella stampa", , MsgBoxStyle.Exclamation)
                Return False
            End If
            Return True
        End Function


    End Structure

    ''' <summary>
    ''' Applies Timeout, which is 5 * 60 * 1000 = 300000 ms (five minutes), both to the request and
    ''' to each read or write on its stream. It also turns off buffering of uploaded bodies. The
    ''' DirectCast assumes HTTP requests and throws InvalidCastException for other URI schemes.
    ''' </summary>
    Private Class MyWebClient
        Inherits WebClient

        Public Property Timeout As Integer

        Public Sub New()
            MyBase.New()
            Timeout = 5 * 60 * 1000
        End Sub

        Protected Overrides Function GetWebRequest(ByVal uri As System.Uri) As System.Net.WebRequest
            Dim w As WebRequest = MyBase.GetWebRequest(uri)
            w.Timeout = Timeout
            DirectCast(w, HttpWebRequest).ReadWriteTimeout = Timeout
            DirectCast(w, HttpWebRequest).AllowWriteStreamBuffering = False
            Return w
        End Function
    End Class

    ''' <summary>
    ''' Gets the DURC service and awaits its download for the given CF list and the suppliers to
    ''' notify. It returns True once that completes, and any exception from the download propagates
    ''' to the caller.
    ''' </summary>
    Public Async Function DUCR_Scarica(pListaCF As CPerCollection, pListaFornitoriDaAvvisare As CPerCollection) As Task(Of Boolean)
        Dim xGestore As CGestoreServizi_DURC = MainGestoreServizi.GetServizioPrincipale_Condominiale("DURC", True, False)
        Await xGestore.DownloadTMAX(xGestore, pListaCF, pListaFornitoriDaAvvisare)
        Return True
    End Function

End Module
