' Exports one or more Crystal reports and then saves, splits, attaches, publishes or emails the
' results, depending on which button of the dialog is pressed. Mostra stores the collection of
' COpzioniStampa, enables each panel from the shared-folder and online-service checks, and shows
' the form modally. EsportaReportSuDisco is the common first step: it refills every element's
' FileEsportati list, and the later steps read those paths back through GetPercorsiFileCreati or
' GetPercorsoPrimoFileCreato, often splitting each file per recipient with a CPdfService. The
' first element of the collection supplies titles, default rights and PDF-service settings for the
' whole batch. Folders, titles, email texts and the last publication data are kept in fields
' between clicks, and Load and FormClosing read and write several of them as local parameters.
Imports MailSenderLib
Imports MSControls
Imports MSPdfWork
Imports TMaxLabCommon
Imports GeCoWebScraping
Imports Outlook = Microsoft.Office.Interop.Outlook


Public Class frmCRPrint_Esporta
    ''' <summary>
    ''' Set by Mostra before the form is shown. Members read Item(0) without checking Count, so they
    ''' rely on the collection holding at least one COpzioniStampa. When Count &gt; 1, several
    ''' behaviours switch on: a progress window during export, per-element rights, and the
    ''' multi-file flag passed to the export and publication helpers.
    ''' </summary>
    Private mOpzioniStampe As CPerCollection
    ''' <summary>
    ''' Folder of the last export the user placed outside the temp folder. Load fills it from the
    ''' "CartellaEsportazione" local parameter only if that folder still exists, otherwise from
    ''' GetPercorsoCartellaEsportazione and then My Documents. FormClosing writes it back.
    ''' </summary>
    Private mUltimaCartellaEsportazione As String = ""
    ''' <summary>
    ''' Folder used by the attachment and publication exports. Load fills it from "CartellaAllegato"
    ''' or from the shared-folder path, and FormClosing persists it.
    ''' </summary>
    Private mUltimaCartellaAllegato As String = ""
    ''' <summary>
    ''' Description the user confirmed in the last publication or attachment dialog.
    ''' SuggerisciTitoloEsportazione prefers it over the report's own export title.
    ''' </summary>
    Private mUltimoTitoloEsportazione As String = ""
    ''' <summary>
    ''' Name, without extension, of the last file chosen in the save dialog. It starts as Nothing,
    ''' and VB's "=" with "" treats that as empty, so SuggerisciNomeFileEsportazione falls back to
    ''' the report title.
    ''' </summary>
    Private mUltimoNomeFileEsportato As String
    ''' <summary>
    ''' Publication data confirmed in the last PUBBLICAZIONE_ChiediDati call. While it is Nothing,
    ''' GetUltimiDatiPubblicazione builds fresh defaults instead of reusing it.
    ''' </summary>
    Private mUltimiDatiPubblicazione As CPubblica_ChiediDati
    ''' <summary>
    ''' Email subject and body from the last InviaConOutlook call, offered again as defaults for the
    ''' lifetime of this form. The body starts as Nothing.
    ''' </summary>
    Private mUltimoOggettoEmail As String = ""
    Private mUltimoTestoEmail As String

    ''' <summary>
    ''' The global service check runs first. Then each element that has a LinkCondominio is checked
    ''' on its own, and the first failure returns False. So one failing condominium disables
    ''' publishing for the whole batch, while elements with no condominium are not checked
    ''' individually.
    ''' </summary>
    Public Function VerificaServizioGecoonline(pMostraLog As Boolean) As Boolean
        If FunzioniEStampeBralaTix.MainGecoonline.VerificaServizio(Nothing, pMostraLog, False) Then
            For Each lSt As COpzioniStampa In mOpzioniStampe
                If FunzioniFrameWorkMS.AssignedAndSet(lSt.LinkCondominio) Then
                    If Not FunzioniEStampeBralaTix.MainGecoonline.VerificaServizio(lSt.LinkCondominio, pMostraLog, False) Then
                        Return False
                    End If
                End If
            Next
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' The collection argument is ByRef, but only its reference is stored. Exports fill
    ''' FileEsportati on these same objects, so the caller can read the produced paths from its own
    ''' collection after ShowDialog returns.
    ''' </summary>
    Public Sub Mostra(pTitolo As String, ByRef pOpzioniStampe As CPerCollection)
        Dim lSt As COpzioniStampa
        Dim lRes As Boolean
        Dim lAllegatiAbilitati, lCartPubblicaNotizia, lCartellaCondivisaConfigurata As Boolean
        Dim lMessaggioAllegati, lMessaggioCartellaWeb As String

        mOpzioniStampe = pOpzioniStampe
        Me.Text = "Esportazione stampa"
        Me.MsTopPanel.Titolo = pTitolo
        Me.MsTopPanel.SottoTitolo = "Modalità di esportazione del documento"

        ' The first element decides whether per-recipient (personal) files are allowed. Its
        ' result, lRes, also controls the three personal-export controls, and it is reused below
        ' when describing what the attachment links to.
        lSt = mOpzioniStampe.Item(0)
        'Riferimento al tipo stampa/report
        lRes = FunzioniEStampeBralaTix.CR_PermettiFilePersonali(lSt.Report, lSt)
        Me.cmdEsportaFilePersonali.Enabled = lRes
        Me.chkEsportaPersonaliEUnico.Enabled = lRes
        Me.cmdOldEsportaFilePersonaliWeb.Enabled = lRes

        lMessaggioAllegati = ""
        lMessaggioCartellaWeb = ""
        lAllegatiAbilitati = True

        'Verifica cartella condivisa
        lCartellaCondivisaConfigurata = FunzioniEStampeBralaTix.VerificaCartellaCondivisa(False)
        If Not lCartellaCondivisaConfigurata Then
            lAllegatiAbilitati = False
            lMessaggioCartellaWeb = FunzioniGlobali.Txt_ConcatenaStringa(lMessaggioCartellaWeb, "Cartella condivisa non valida", " - ", False)
        End If

        If Not FunzioniFrameWorkMS.AssignedAndSet(lSt.DatiAllegato.LinkAllegaA) Then
            lAllegatiAbilitati = False
            lMessaggioCartellaWeb = FunzioniGlobali.Txt_ConcatenaStringa(lMessaggioCartellaWeb, "Tipo di stampa non supportato", " - ", False)
        End If
        Me.pnlAllegati.Enabled = lAllegatiAbilitati

        ' The site label is built as "Sito : " plus a status joined with an empty separator,
        ' giving for example "Sito : disponibile" or "Sito : non attivo o scaduto".
        lMessaggioAllegati = FunzioniGlobali.Txt_ConcatenaStringa(lMessaggioAllegati, "Sito : ", " - ", False)
        'Verifica servizio gecoonline
        lCartPubblicaNotizia = Me.VerificaServizioGecoonline(False)
        ' The site synchronisation box is enabled whenever the service answers. Whether the first
        ' element's attachment type can be published online changes only the label text.
        If lCartPubblicaNotizia Then
            If FunzioniEStampeBralaTix.ALLEGATI_IsPubblicabileOnline(lSt.DatiAllegato.LinkAllegaA) Then
                lMessaggioAllegati = FunzioniGlobali.Txt_ConcatenaStringa(lMessaggioAllegati, "disponibile", "", False)
                Me.chkSincronizzaSito.Enabled = True
            Else
                lMessaggioAllegati = FunzioniGlobali.Txt_ConcatenaStringa(lMessaggioAllegati, "tipo allegato non supportato", "", False)
                Me.chkSincronizzaSito.Enabled = True
            End If
        Else
            ' When the service is down, the label turns red and synchronisation is disabled.
            ' FormClosing then skips saving that preference, because it saves only while the box
            ' is enabled.
            Me.lblInfoSito.ForeColor = Color.Red
            lMessaggioAllegati = FunzioniGlobali.Txt_ConcatenaStringa(lMessaggioAllegati, "non attivo o scaduto", "", False)
            Me.chkSincronizzaSito.Enabled = False
        End If

        Me.lblInfoSito.Text = lMessaggioAllegati

        Me.pnlGecoonline.Enabled = lCartPubblicaNotizia

        ' Publishing a document needs both the shared folder and the service, while publishing a
        ' news item needs only the service.
        Me.cmdPubblicaDocumento.Enabled = lCartellaCondivisaConfigurata And lCartPubblicaNotizia
        Me.cmdPubblicaNotizia.Enabled = lCartPubblicaNotizia

        'Descrive a cosa collega l'allegato
        If Me.pnlAllegati.Enabled Then lMessaggioCartellaWeb = FunzioniEStampeBralaTix.ALLEGATI_StringaRiferimentoAllegatoA(lSt.DatiAllegato.LinkAllegaA, If(lSt.DatiAllegato.AllegaConPrecedenzaAllaPersona, lRes, False), mOpzioniStampe.Count > 1)

        ' When the attachments panel is enabled, the text above has already been replaced with a
        ' description of the linked object. Otherwise the label shows the accumulated reasons why
        ' attachments are disabled.
        Me.lblRiferimentoAllegatoA.Text = lMessaggioCartellaWeb
        ' Modal, so Mostra returns only after the form is closed by Annulla, by Escape or by the
        ' user.
        Me.ShowDialog()

    End Sub

    ''' <summary>
    ''' Closing raises FormClosing, which persists the export preferences.
    ''' </summary>
    Public Sub Annulla()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Concatenates every element's FileEsportati in collection order. Because EsportaReportSuDisco
    ''' clears each list before exporting, the result reflects the latest export only. It is an
    ''' empty list if nothing was exported.
    ''' </summary>
    Public Function GetPercorsiFileCreati() As List(Of String)
        Dim lFiles As New List(Of String)
        Dim lElem As COpzioniStampa

        For Each lElem In mOpzioniStampe
            FunzioniEStampeBralaTix.ListOf_CopiaInAltraLista(lElem.FileEsportati, lFiles)
        Next
        Return lFiles
    End Function

    ''' <summary>
    ''' Callers treat the empty string returned here as "nothing was exported" (cancelled dialog or
    ''' failed export) and stop.
    ''' </summary>
    Public Function GetPercorsoPrimoFileCreato() As String
        Dim lFiles As List(Of String)


        lFiles = GetPercorsiFileCreati()
        If lFiles.Count > 0 Then
            Return lFiles.Item(0)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Plain single export: the temp-file and open-file boxes are passed straight through, and the
    ''' last argument asks whether to open the folder when the file is not opened.
    ''' </summary>
    Private Sub cmdEsportaFileUnico_Click(sender As Object, e As EventArgs) Handles cmdEsportaFileUnico.Click
        Dim lPercorso As String
        Me.EsportaReportSuDisco(Me.chkEsportaFileTemporaneoLocale.Checked, Me.SuggerisciNomeFileEsportazione, mUltimaCartellaEsportazione, Me.chkApriFile.Checked, True)

        ' The folder is remembered only for exports outside the temp folder, so a temp export
        ' never replaces the user's preferred folder. Exporting to a user folder stores that
        ' folder; exporting into Temp leaves the previous value unchanged.
        lPercorso = Me.GetPercorsoPrimoFileCreato
        If lPercorso <> "" AndAlso Not My.Computer.FileSystem.GetParentPath(lPercorso) = My.Computer.FileSystem.SpecialDirectories.Temp Then
            mUltimaCartellaEsportazione = My.Computer.FileSystem.GetParentPath(lPercorso)
        End If

    End Sub

    ''' <summary>
    ''' Prefers the last confirmed publication description, otherwise the export title of the first
    ''' element only.
    ''' </summary>
    Public Function SuggerisciTitoloEsportazione() As String
        If Not mUltimoTitoloEsportazione = "" Then
            Return mUltimoTitoloEsportazione
        Else
            Return CType(mOpzioniStampe.Item(0), COpzioniStampa).GetTitoloEsportazione
        End If
    End Function

    ''' <summary>
    ''' Prefers the name last picked in the save dialog, otherwise the first element's export title.
    ''' A temp export does not update this name.
    ''' </summary>
    Public Function SuggerisciNomeFileEsportazione() As String
        If Not mUltimoNomeFileEsportato = "" Then
            Return mUltimoNomeFileEsportato
        Else
            Return CType(mOpzioniStampe.Item(0), COpzioniStampa).GetTitoloEsportazione
        End If
    End Function

    ''' <summary>
    ''' Rights come from the exercise when one is linked, and from the condominium only when no
    ''' exercise is linked. The sort runs in every case, even when neither link is set. Callers pass
    ''' their object through a CPerElement variable and read it back, because the parameter is
    ''' ByRef.
    ''' </summary>
    Public Sub AggiornaDirittiConOpzioniStampa(ByRef pOpzioniStampa As COpzioniStampa, ByRef pOggettoConDiritti As CPerElement, ByRef pDiritti As CPerCollection)
        If FunzioniFrameWorkMS.AssignedAndSet(pOpzioniStampa.LinkEsercizio) Then
            'Aggiorna diritti in base ai dati dell'esercizio
            FunzioniEStampeBralaTix.DIRITTI_ForzaDirittiDaPadre(pOpzioniStampa.LinkEsercizio, pOggettoConDiritti, pDiritti, False)
        ElseIf FunzioniFrameWorkMS.AssignedAndSet(pOpzioniStampa.LinkCondominio) Then
            'Aggiorna diritti in base ai dati del condominio
            FunzioniEStampeBralaTix.DIRITTI_ForzaDirittiDaPadre(pOpzioniStampa.LinkCondominio, pOggettoConDiritti, pDiritti, False)
        End If

        'Ordina i diritti
        FunzioniEStampeBralaTix.DIRITTI_Ordina(pDiritti)

    End Sub

    ''' <summary>
    ''' Builds a news item announcing a publication. The steps are: remembered or default data, a
    ''' service check that shows its log, user confirmation, a text template chosen by report name,
    ''' rights, and merge fields filled from a temporary document. The news is only opened in a
    ''' modal editor; this method does not persist it itself.
    ''' </summary>
    Public Sub PubblicaGecoonline_Notizia()
        Dim lCartella As CGecoonline_Cartella
        Dim llUltimiDati As CPubblica_ChiediDati
        Dim lSt As COpzioniStampa
        Dim lcatalogo As CCatalogo
        Dim lModello As CModelloStampa
        Dim lModName As CCR_ModelloNotiziaPubblicazioneDocumento
        Dim lNot As CGecoonline_Notizia
        Dim lTesto As String
        Dim lDoc As CGecoonline_Documento
        Dim lAll As CPerElement
        Dim lAl As CAllegato

        'Calcola cartella
        lCartella = FunzioniEStampeBralaTix.MainGecoonline.GetCartellaWeb(eGecoonline_TipoCartella.Notizia, eGecoonline_CartelleDefault.NonDefinita)

        'Imposta ultimi dati
        llUltimiDati = GetUltimiDatiPubblicazione(lCartella)

        ' The first element supplies the report name used to look up the text template below.
        lSt = mOpzioniStampe.Item(0)

        'Stop servizio
        If Not Me.VerificaServizioGecoonline(True) Then
            Exit Sub
        End If

        ' A Nothing result means the user cancelled. The confirmed data is stored immediately, so
        ' it is reused next time even if the template step below is abandoned.
        llUltimiDati = FunzioniEStampeBralaTix.PUBBLICAZIONE_ChiediDati(mOpzioniStampe.Count > 1, llUltimiDati.Data, llUltimiDati.Descrizione, True, Nothing, Nothing, True, False, llUltimiDati.DirittiGecoonline, True, False, llUltimiDati.LinkCartellaWeb.Id)
        If llUltimiDati Is Nothing Then Exit Sub
        mUltimiDatiPubblicazione = llUltimiDati


        'Genera la notizia
        lcatalogo = FunzioniEStampeBralaTix.COMUNICAZIONI_GetCatalogoModelloTesto(FunzioniEStampeBralaTix.eCCRModelloTesto.NotiziaDocumentoOnlinePubblicazione)
        ' The template key is the report name plus "_TestoPubblicazione_" plus the catalogue
        ' value. For report "R" and value "V" it is "R_TestoPubblicazione_V". If no template comes
        ' back, the method stops without creating anything.
        lModello = FunzioniEStampeBralaTix.MODELLI_STAMPA_ChiediModello(lcatalogo, lSt.NomeReport & "_TestoPubblicazione_" & lcatalogo.Valore)
        If Not FunzioniFrameWorkMS.AssignedAndSet(lModello) Then
            Exit Sub
        End If

        'Crea la notizia
        lNot = New CGecoonline_Notizia

        'Emula la pubblicazione
        lNot.Data = llUltimiDati.Data
        lNot.Titolo = "Pubblicazione " & llUltimiDati.Descrizione
        ' The rights helper takes a CPerElement ByRef, so the news is passed through lAll and
        ' assigned back afterwards. The same round trip is repeated below for each element.
        lAll = lNot
        FunzioniEStampeBralaTix.DIRITTI_AssegnaDiritti(lAll, lNot.Diritti, llUltimiDati.DirittiGecoonline, True)
        lNot = lAll

        ' With several documents, the single news item receives the exercise or condominium rights
        ' of every element in turn, on top of the rights the user chose.
        If mOpzioniStampe.Count > 1 Then
            For Each lSt In mOpzioniStampe
                lAll = lNot
                AggiornaDirittiConOpzioniStampa(lSt, lAll, lNot.Diritti)
                lNot = lAll
            Next
        End If

        ' If the rights do not pass verification, the news is neither filled nor shown. The title
        ' is passed, apparently to label any message.
        If FunzioniEStampeBralaTix.DIRITTI_Verifica(lNot.Titolo, lNot.Diritti, True, "") Then
            'Crea documento "fittizio" solo per leggere le variabili
            lDoc = New CGecoonline_Documento
            lAl = lDoc.Allegati.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
            lAl.Descrizione = llUltimiDati.Descrizione
            lAl.Data = llUltimiDati.Data
            lAll = lAl
            FunzioniEStampeBralaTix.DIRITTI_AssegnaDiritti(lAll, lAl.DirittiGecoonline, lNot.Diritti, True)
            lAl = lAll

            'Crea il modello stampa da leggere
            lModName = New CCR_ModelloNotiziaPubblicazioneDocumento
            lModName.Inizializza(lDoc)
            ' The RTF template is converted to plain text first. The merge fields are then taken
            ' from the model built on the temporary document and applied to produce the news
            ' description.
            lTesto = FunzioniEStampeBralaTix.RTF_ToText(lModello.TestoRTF)
            lNot.Descrizione = FunzioniEStampeBralaTix.MainController.ModelliTesto_ApplicaCampiUnione(lTesto, FunzioniEStampeBralaTix.MainController.ModelliTesto_GetCampiUnione(lModName))
            lNot.RichiamaModificaModale(Me, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Publishes every exported file as online documents. It checks the service, asks for
    ''' publication data, exports to a temp file, creates and saves documents per element with
    ''' per-element rights, reports the outcome, then synchronises and optionally sends a follow-up
    ''' news item or communication.
    ''' </summary>
    Public Sub PubblicaGecoonline_Documento()
        Dim lMsgs As List(Of CMessaggio)
        Dim lMsg As CMessaggio
        Dim lPubblCopn As Boolean
        Dim llUltimiDati As CPubblica_ChiediDati
        Dim lTesto, lTitolo As String
        Dim lSt As COpzioniStampa
        Dim lDir As String
        Dim lCard As CGecoonline_Cartella
        Dim lRes, lDip As CPerCollection
        Dim lDoc, lDocNot As CGecoonline_Documento
        Dim lAlleg, lAlleg2 As CAllegato
        Dim lNuoviDati As CPubblica_ChiediDati
        Dim lPubblDocRif, lPubblNotRif As String
        Dim lAll As CPerElement
        Dim lDettagli As String

        ' The service log is emptied first, so the log displayed by the check below contains only
        ' this run's entries.
        FunzioniEStampeBralaTix.MainGecoonline.LOG.Clear()


        'Stop servizio
        If Not Me.VerificaServizioGecoonline(True) Then
            Exit Sub
        End If

        lMsgs = New List(Of CMessaggio)
        lPubblCopn = False  'Indica se è stato pubblicato anche solo un documento


        'Calcola cartella
        lCard = FunzioniEStampeBralaTix.MainGecoonline.GetCartellaWeb(eGecoonline_TipoCartella.Notizia, eGecoonline_CartelleDefault.NonDefinita)

        'Imposta ultimi dati
        llUltimiDati = GetUltimiDatiPubblicazione(lCard)


        ' The two strings are the group headings for the result window: one for successful
        ' publications and one for failures.
        lPubblDocRif = "Pubblicazione documenti"
        lPubblNotRif = "Impossibile pubblicare i documenti"
        lSt = mOpzioniStampe.Item(0)

        ' lRes starts with the CGecoonline_Documento elements loaded with an empty filter.
        ' Documents saved below are appended to it, and the follow-up action later merges rights
        ' from every element it holds.
        lRes = New CPerCollection(True, Me, FunzioniEStampeBralaTix.MainDB())
        lRes.CaricaElementi(GetType(CGecoonline_Documento), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)

        ' Unlike the news path, the first element's attachment type is passed to the dialog. A
        ' Nothing result cancels the operation.
        llUltimiDati = FunzioniEStampeBralaTix.PUBBLICAZIONE_ChiediDati(mOpzioniStampe.Count > 1, llUltimiDati.Data, llUltimiDati.Descrizione, True, Nothing, lSt.DatiAllegato.LinkTipoAllegato, True, True, llUltimiDati.DirittiGecoonline, True, False, eGecoonline_CartelleDefault.DocumentiCondominio)
        If llUltimiDati Is Nothing Then Exit Sub
        mUltimiDatiPubblicazione = llUltimiDati
        ' If the user cleared the online flag in the dialog, the data is still remembered but
        ' nothing is exported or published.
        If llUltimiDati.Gecoonline Then
            ' Exports to a temp file named after the description, without opening anything. An
            ' empty first path means the export was cancelled or failed.
            EsportaReportSuDisco(True, llUltimiDati.Descrizione, mUltimaCartellaAllegato, False, False)
            lDir = GetPercorsoPrimoFileCreato()
            If lDir <> "" Then
                mUltimaCartellaAllegato = My.Computer.FileSystem.GetParentPath(lDir)
                mUltimoTitoloEsportazione = llUltimiDati.Descrizione
                ' When no web folder was chosen, the generic news folder is assigned, so document
                ' creation always receives a folder link.
                If Not FunzioniFrameWorkMS.AssignedAndSet(llUltimiDati.LinkCartellaWeb) Then llUltimiDati.LinkCartellaWeb = FunzioniEStampeBralaTix.MainGecoonline.GetCartellaWeb(eGecoonline_TipoCartella.Notizia, eGecoonline_CartelleDefault.NonDefinita)

                ' Each element gets its own clone of the confirmed data. Per-element rights
                ' changes therefore stay out of llUltimiDati and out of the other elements' data.
                For Each lSt In mOpzioniStampe

                    lNuoviDati = New CPubblica_ChiediDati
                    llUltimiDati.Clona(False, lNuoviDati, "", False, False, False, Nothing)

                    ' Rights are assigned explicitly from the confirmed data onto the clone, again
                    ' through the CPerElement ByRef round trip.
                    lAll = lNuoviDati
                    FunzioniEStampeBralaTix.DIRITTI_AssegnaDiritti(lAll, lNuoviDati.DirittiGecoonline, llUltimiDati.DirittiGecoonline, True)
                    lNuoviDati = lAll

                    If mOpzioniStampe.Count > 1 Then
                        lAll = lNuoviDati
                        AggiornaDirittiConOpzioniStampa(lSt, lAll, lNuoviDati.DirittiGecoonline)
                        lNuoviDati = lAll
                    End If

                    ' lDir is reused as the loop variable over this element's files. A single file
                    ' may yield several documents, because CreaDocumenti returns a collection.
                    For Each lDir In lSt.FileEsportati
                        lDip = FunzioniEStampeBralaTix.MainGecoonline.CreaDocumenti(lDir, lNuoviDati)
                        If lDip.Count > 0 Then
                            For Each lDoc In lDip
                                'prepara messaggio
                                lAlleg = lDoc.GetAllegato
                                ' The message title is the attached object's reference followed by
                                ' the rights description in brackets. The same title is used for
                                ' both the success and the failure lines.
                                lTitolo = FunzioniEStampeBralaTix.ALLEGATI_GetRiferimentoOggettoAllegatoA(lAlleg.LinkOggetto, False) & " (" & FunzioniEStampeBralaTix.DIRITTI_CalcolaDescrizione(lAlleg.DirittiGecoonline, True) & ")"
                                'Verifica se ha il diritto sull'allegato
                                If FunzioniEStampeBralaTix.DIRITTI_Verifica("", lAlleg.DirittiGecoonline, False, lDettagli) Then
                                    ' Persisti returns eCRCloneObjectError.None on success. Only
                                    ' then is the document added to lRes and lPubblCopn set, which
                                    ' later enables synchronisation.
                                    If lDoc.Persisti(True, True, False, Nothing, False, True, True) = eCRCloneObjectError.None Then
                                        'Evento riuscito
                                        lRes.AggiungiNuovo(lDoc, -1, Nothing, True, Nothing, True)

                                        lTesto = """" & lAlleg.Descrizione & """ inserito in """ & lTitolo & """"
                                        lMsg = New CMessaggio(My.Resources.Lvw_Ok16, lTesto, lPubblDocRif, "", False)
                                        lMsgs.Add(lMsg)
                                        lPubblCopn = True
                                    Else
                                        lMsg = New CMessaggio(My.Resources.Lvw_Warning16, lTitolo, lPubblNotRif, "", False)
                                        lMsgs.Add(lMsg)
                                        lMsg = New CMessaggio(Nothing, " - errore salvataggio documento """ & FunzioniEStampeBralaTix.FILE_GetNomeSenzaEstensione(lAlleg.Percorso, False) & """", lPubblNotRif, "", False)
                                        lMsgs.Add(lMsg)
                                    End If
                                Else
                                    lMsg = New CMessaggio(My.Resources.Lvw_Warning16, lTitolo, lPubblNotRif, "", False)
                                    lMsgs.Add(lMsg)
                                    lMsg = New CMessaggio(Nothing, " - " & lDettagli, lPubblNotRif, "", False)
                                    lMsgs.Add(lMsg)
                                End If
                            Next
                        End If
                    Next
                Next

                If lMsgs.Count > 0 Then
                    Dim lFrmMsg As New frmMessaggio
                    lFrmMsg.Carica(eTipoFrmMessaggio.Semplice, lMsgs, "PUBBLICAZIONE DOCUMENTO GENERICO", "", "Risultato operazione", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
                End If
                ' Synchronisation and the follow-up action run only if at least one document was
                ' saved. The follow-up depends on the program setting: "NOT" sends a news item,
                ' "COM" sends a communication, and any other value does nothing.
                If lPubblCopn Then
                    FunzioniEStampeBralaTix.MainGecoonline.SincronizzaGecoonline(True, FunzioniEStampeBralaTix.MainController.MainForm, False, Nothing, Nothing)
                    If FunzioniFrameWorkMS.AssignedAndSet(FunzioniEStampeBralaTix.MainGecoonline.ImpostazioniProgramma.LinkDopoPubblicazioneDocumento) Then
                        'Crea documento "fittizio" 
                        lDocNot = New CGecoonline_Documento
                        lAlleg2 = lDocNot.Allegati.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
                        lAlleg2.Descrizione = llUltimiDati.Descrizione
                        lAlleg2.Data = llUltimiDati.Data
                        For Each lDoc In lRes
                            lAlleg = lDoc.GetAllegato
                            lAll = lAlleg2
                            FunzioniEStampeBralaTix.DIRITTI_AssegnaDirittiDaDefault(lAll, lAlleg2.DirittiGecoonline, lAlleg.DirittiGecoonline, False)
                            lAlleg2 = lAll
                        Next

                        Select Case FunzioniEStampeBralaTix.MainGecoonline.ImpostazioniProgramma.LinkDopoPubblicazioneDocumento.Valore
                            Case "NOT"
                                lDocNot.DoInviaNotizia()
                            Case "COM"
                                'Invia comunicazione
                                lDocNot.DoInviaComunicazione(True)
                        End Select
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds Outlook emails from the split PDF files. It asks for subject and body, exports to a
    ''' temp file, splits each exported file into per-recipient documents, and groups attachments so
    ''' that each distinct email address gets one message. Messages are only displayed, never sent,
    ''' and any exception aborts the rest with an error box.
    ''' </summary>
    Public Sub InviaConOutlook()
        Const cRif As String = "Invio email"
        Const cRif0 As String = "Indirizzo email non valido"
        Dim lMsgs As New List(Of CMessaggio)
        Dim lMsg As CMessaggio
        Dim ls, lTitolo, lTesto As String
        Dim lSt As COpzioniStampa
        Dim lP As CPdfService
        Dim lApp As Outlook.Application
        Dim lMail As Outlook.MailItem
        Dim lMails As List(Of Outlook.MailItem)
        Dim lrec As CRecapito
        Dim lNomiDocumentiCreati1 As CPdfServiceDocumentList
        Dim lDoc As CPdfServiceDocument
        Dim lInviata As Boolean
        Dim lErrore As Boolean
        Dim lFrmTesto As frmChiediTesto

        'Recupera il titolo di esportazione
        lSt = mOpzioniStampe(0)
        lFrmTesto = New frmChiediTesto
        ' The subject defaults to the last subject used, or to the first element's export title.
        ' An empty answer, including a cancelled dialog, ends the method before anything is
        ' exported.
        lTitolo = lFrmTesto.Mostra("INVIO EMAIL", "Creazione email", "Oggetto email", "", False, eCausaliCatalogoTesti.Nessuna, If(mUltimoOggettoEmail = "", lSt.GetTitoloEsportazione, mUltimoOggettoEmail), False, 0, 0, False, "")
        If lTitolo = "" Then Exit Sub
        mUltimoOggettoEmail = lTitolo

        'Mostra finestrella di dialogo per la modifica del testo di default al singolo documento
        ls = mUltimoTestoEmail
        ' The body defaults to the last text used. An empty answer cancels here too.
        lFrmTesto = New frmChiediTesto
        lTesto = lFrmTesto.Mostra("INVIO EMAIL", "Creazione email", "Testo email", "", True, eCausaliCatalogoTesti.TestoEmail, ls, False, 0, 0, False, "")
        If lTesto = "" Then Exit Sub
        mUltimoTestoEmail = lTesto

        'Esporta su disco il documento
        EsportaReportSuDisco(True, lTitolo, "", False, False)

        'Recupera il nome del report
        ls = GetPercorsoPrimoFileCreato()
        If ls = "" Then Exit Sub


        Try
            'Apre Outlook
            lApp = New Outlook.Application
            lMails = New List(Of Outlook.MailItem)
            'Per ogni file esportato effettua un allegato
            For Each lSt In mOpzioniStampe
                For Each ls In lSt.FileEsportati
                    ' A new PDF service is created for each exported file. Its log is copied into
                    ' lMsgs right after processing, whether it succeeded or failed.
                    lP = Me.CreaPDFService
                    lErrore = Not lP.ElaboraFile(ls, "", False, "", False)
                    FunzioniEStampeBralaTix.LOG_CopiaInAltroLog(lP.Log, lMsgs, True, False)
                    If Not lErrore Then
                        'verifica che il file sia realmente stato creato.
                        lNomiDocumentiCreati1 = lP.Risultato_DocumentiTutti()
                        ' Documents are attached only if the service actually reported created
                        ' documents for this file.
                        If lNomiDocumentiCreati1.Count > 0 Then
                            'Cerca o crea il messaggio:
                            Dim lCartella As String
                            lCartella = ""
                            FunzioniEStampeBralaTix.CartellaCondivisa_GetPercorso(False, lCartella)
                            For Each lDoc In lNomiDocumentiCreati1
                                lInviata = False
                                lrec = Nothing
                                ' Without an anagrafica, lrec stays Nothing, so the document gets
                                ' its own new mail with no recipient. With an anagrafica but no
                                ' usable email, a warning is added and the document also gets a
                                ' recipient-less mail.
                                If FunzioniFrameWorkMS.AssignedAndSet(lDoc.Anagrafica) Then
                                    lrec = lDoc.Anagrafica.GetRecapito("email", True, False, False, True)
                                    If Not FunzioniFrameWorkMS.AssignedAndSet(lrec) OrElse lrec.ValoreVoce = "" Then
                                        lMsg = New CMessaggio(My.Resources.Lvw_Warning16, lDoc.Anagrafica.RagioneSociale, cRif0, "", False)
                                        lMsgs.Add(lMsg)
                                    Else
                                        'Verifica che non sia già stato inserito un messaggio email con quel destinatario
                                        For Each lMail In lMails
                                            If lMail.To.Contains(lrec.ValoreVoceRipulito(True)) Then
                                                lInviata = True
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                                If Not lInviata Then
                                    ' Subject and body are the same for every message. To is set
                                    ' only when a cleaned address exists.
                                    lMail = lApp.CreateItem(Outlook.OlItemType.olMailItem)
                                    lMail.Subject = lTitolo
                                    lMail.Body = lTesto
                                    If FunzioniFrameWorkMS.AssignedAndSet(lrec) AndAlso lrec.ValoreVoceRipulito(True) <> "" Then
                                        lMail.To = lrec.ValoreVoceRipulito(True)
                                    End If
                                    lMails.Add(lMail)
                                End If
                                ' lMail is either the matched existing mail or the one just
                                ' created, so every document is attached exactly once.
                                lMail.Attachments.Add(lDoc.NomeFileCreato)
                            Next
                        End If
                    End If
                Next
            Next

            ' No messages at all is reported as an error in the same result window.
            If lMails.Count = 0 Then
                lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Non è stato creato nessun messaggio email...", cRif, "", False)
                lMsgs.Add(lMsg)
            End If

            If lMsgs.Count > 0 Then
                Dim lFrmMsg As New frmMessaggio
                lFrmMsg.Carica(eTipoFrmMessaggio.Semplice, lMsgs, "INVIO EMAIL", "", "Creazione messaggi email da inviare", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
            End If

            If lMails.Count > 0 Then
                For Each lMail In lMails
                    ' Display opens each message for the user to review and send. Mails created
                    ' before an exception are not displayed, because the exception skips this
                    ' loop.
                    lMail.Display()
                Next
            End If

        Catch ex As Exception
            FunzioniGlobali.MSMsgBox("Errore creazione email" & vbCrLf & vbCrLf & ex.Message, Nothing, MsgBoxStyle.Critical, Nothing)
        End Try

    End Sub


    ''' <summary>
    ''' Exports to a user-chosen file, then splits every exported file into personal documents
    ''' through a new PDF service per file. The "personal and single" option is passed to
    ''' ElaboraFile as its third argument. Errors and service logs are collected and shown together.
    ''' </summary>
    Private Sub cmdEsportaFilePersonali_Click(sender As Object, e As EventArgs) Handles cmdEsportaFilePersonali.Click
        Dim lDir, lDir2 As String
        Dim lSt As COpzioniStampa
        Dim lP As CPdfService
        Dim lMsg As CMessaggio
        Dim lmsgs As List(Of CMessaggio)
        Dim lErrore As Boolean

        ' A False result means the path dialog was cancelled or an export failed, and nothing else
        ' happens.
        If EsportaReportSuDisco(False, SuggerisciNomeFileEsportazione(), mUltimaCartellaEsportazione, False, False) Then

            lDir = Me.GetPercorsoPrimoFileCreato()
            If lDir = "" Then Exit Sub
            ' The folder is remembered before splitting, so it is kept even if the splitting
            ' fails.
            mUltimaCartellaEsportazione = My.Computer.FileSystem.GetParentPath(lDir)

            lP = CreaPDFService()

            lmsgs = New List(Of CMessaggio)
            For Each lSt In mOpzioniStampe
                For Each lDir2 In lSt.FileEsportati
                    lP = CreaPDFService()

                    lErrore = Not lP.ElaboraFile(lDir2, "", Me.chkEsportaPersonaliEUnico.Checked, "", False)
                    FunzioniEStampeBralaTix.LOG_CopiaInAltroLog(lP.Log, lmsgs, True, False)
                    ' A failed file adds its own error line after the service log, naming the full
                    ' path.
                    If lErrore Then
                        lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Errore elaborazione file " & lDir2, "Errori", "", False)
                        lmsgs.Add(lMsg)
                    End If
                Next
            Next

            If lmsgs.Count > 0 Then
                Dim lFrmMsg As New frmMessaggio
                lFrmMsg.Carica(eTipoFrmMessaggio.Semplice, lmsgs, "ESPORTAZIONE FILE PERSONALI", "Risultato esportazione file personali", "", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
            End If

            ' lP holds the service of the last processed file only, so whether the folder prompt
            ' appears depends on that file's results. The folder offered is the first exported
            ' file's folder.
            If lP.Risultato_DocumentiTutti.Count > 0 Then
                ChiediApriCartella(My.Computer.FileSystem.GetParentPath(lDir))
            End If

        End If

    End Sub

    ''' <summary>
    ''' Restores the dialog state from local and program parameters. The program parameter
    ''' "UsaVecchiaVersione" chooses between the old online panel and the new one, and also hides
    ''' synchronisation when the old panel is in use.
    ''' </summary>
    Private Sub frmCRPrint_Esporta_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim lp As CParametroSistema
        Dim lVecchia As Boolean
        Dim lCartella As String

        lVecchia = FunzioniFrameWorkMS.GetParametroProgramma("ModuloOnline", "UsaVecchiaVersione", True, "", "").ValoreBooleano

        ' The three old-online checkboxes are loaded from two local parameters and one program
        ' parameter.
        lp = FunzioniEStampeBralaTix.MainInstaller.GetParametroLocale("CRViewer_Web", "EliminaFileDopoInvio", True, False)
        Me.chkOldEliminaFileDopoInvio.Checked = lp.ValoreBooleano
        lp = FunzioniEStampeBralaTix.MainInstaller.GetParametroLocale("CRViewer_Web", "SovrascriviFile", True, False)
        Me.chkOldSovrascriviFileSuSito.Checked = lp.ValoreBooleano


        lp = FunzioniFrameWorkMS.GetParametroProgramma("ModuloOnline", "InvioDOC_IgnoraEsercizio", True, "", "")
        Me.chkOldIgnoraEsercizio.Checked = lp.ValoreBooleano


        lp = FunzioniEStampeBralaTix.MainInstaller.GetParametroLocale("CRViewer_Esporta", "ApriAutomaticamenteFile", True, False)
        Me.chkApriFile.Checked = lp.ValoreBooleano

        lp = FunzioniEStampeBralaTix.MainInstaller.GetParametroLocale("CRViewer_Esporta", "CartellaEsportazione", True, False)
        ' A stored folder is accepted only if it still exists, so a deleted folder falls through
        ' to the defaults below.
        If Not lp.ValoreStringa = "" AndAlso My.Computer.FileSystem.DirectoryExists(lp.ValoreStringa) Then mUltimaCartellaEsportazione = lp.ValoreStringa

        lp = FunzioniEStampeBralaTix.MainInstaller.GetParametroLocale("CRViewer_Esporta", "CartellaAllegato", True, False)
        If Not lp.ValoreStringa = "" AndAlso My.Computer.FileSystem.DirectoryExists(lp.ValoreStringa) Then mUltimaCartellaAllegato = lp.ValoreStringa

        lp = FunzioniEStampeBralaTix.MainInstaller.GetParametroLocale("CRViewer_Esporta", "UsaFileTemporaneo", True, False)
        Me.chkEsportaFileTemporaneoLocale.Checked = lp.ValoreBooleano

        lp = FunzioniEStampeBralaTix.MainInstaller.GetParametroLocale("CRViewer_Esporta", "EsportaPersonaliEUnico", True, False)
        Me.chkEsportaPersonaliEUnico.Checked = lp.ValoreBooleano

        lp = FunzioniEStampeBralaTix.MainInstaller.GetParametroLocale("CRViewer_Esporta", "Sincronizza_Sito", True, False)
        ' With the old version, synchronisation is forced off, disabled and hidden, together with
        ' its info label.
        Me.chkSincronizzaSito.Checked = lp.ValoreBooleano AndAlso (Not lVecchia)
        Me.chkSincronizzaSito.Enabled = Not lVecchia
        Me.chkSincronizzaSito.Visible = Not lVecchia
        Me.lblInfoSito.Visible = Not lVecchia

        ' With no stored attachment folder, the return value of CartellaCondivisa_GetPercorso
        ' becomes the default.
        If mUltimaCartellaAllegato = "" Then
            lCartella = ""
            mUltimaCartellaAllegato = FunzioniEStampeBralaTix.CartellaCondivisa_GetPercorso(False, lCartella)
        End If


        ' Fallback chain for the export folder: the stored parameter, then
        ' GetPercorsoCartellaEsportazione, then My Documents.
        If mUltimaCartellaEsportazione = "" Then
            mUltimaCartellaEsportazione = FunzioniEStampeBralaTix.GetPercorsoCartellaEsportazione
            If mUltimaCartellaEsportazione = "" Then
                mUltimaCartellaEsportazione = FunzioniEStampeBralaTix.GetCartellaMyDocument
            End If
        End If

        ' The Outlook button starts visible only when debugging or when
        ' AnagraficaStudio.IsZalbelio is set. Otherwise Ctrl+M in KeyUp toggles it.
        Me.cmdOutlook.Visible = FunzioniEStampeBralaTix.MainController.IsDebugging() OrElse FunzioniEStampeBralaTix.MainInstaller.AnagraficaStudio.IsZalbelio

        ' The old panel is placed exactly over the new one, and only one of them is visible.
        Me.pnlOldOnline.Location = Me.pnlGecoonline.Location
        Me.pnlOldOnline.Size = Me.pnlGecoonline.Size
        Me.pnlGecoonline.Visible = Not lVecchia
        Me.pnlOldOnline.Visible = lVecchia

    End Sub

    ''' <summary>
    ''' The old-online checkboxes are only re-read from their parameters here. The values of the
    ''' export group are written back and persisted.
    ''' </summary>
    Private Sub frmCRPrint_Esporta_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Dim lp As CParametroSistema

        lp = FunzioniEStampeBralaTix.MainInstaller.GetParametroLocale("CRViewer_Web", "EliminaFileDopoInvio", True, False)
        Me.chkOldEliminaFileDopoInvio.Checked = lp.ValoreBooleano
        lp = FunzioniEStampeBralaTix.MainInstaller.GetParametroLocale("CRViewer_Web", "SovrascriviFile", True, False)
        Me.chkOldSovrascriviFileSuSito.Checked = lp.ValoreBooleano

        lp = FunzioniFrameWorkMS.GetParametroProgramma("ModuloOnline", "InvioDOC_IgnoraEsercizio", True, "", "")
        Me.chkOldIgnoraEsercizio.Checked = lp.ValoreBooleano


        lp = FunzioniEStampeBralaTix.MainInstaller.GetParametroLocale("CRViewer_Esporta", "ApriAutomaticamenteFile", True, False)
        lp.ValoreBooleano = Me.chkApriFile.Checked
        lp.Persisti(False, False, False, Nothing, False, True, True)

        lp = FunzioniEStampeBralaTix.MainInstaller.GetParametroLocale("CRViewer_Esporta", "CartellaAllegato", True, False)
        lp.ValoreStringa = mUltimaCartellaAllegato
        lp.Persisti(False, False, False, Nothing, False, True, True)

        lp = FunzioniEStampeBralaTix.MainInstaller.GetParametroLocale("CRViewer_Esporta", "CartellaEsportazione", True, False)
        lp.ValoreStringa = mUltimaCartellaEsportazione
        lp.Persisti(False, False, False, Nothing, False, True, True)

        lp = FunzioniEStampeBralaTix.MainInstaller.GetParametroLocale("CRViewer_Esporta", "UsaFileTemporaneo", True, False)
        lp.ValoreBooleano = Me.chkEsportaFileTemporaneoLocale.Checked
        lp.Persisti(False, False, False, Nothing, False, True, True)

        lp = FunzioniEStampeBralaTix.MainInstaller.GetParametroLocale("CRViewer_Esporta", "EsportaPersonaliEUnico", True, False)
        lp.ValoreBooleano = Me.chkEsportaPersonaliEUnico.Checked
        lp.Persisti(False, False, False, Nothing, False, True, True)

        ' The synchronisation preference is saved only while the box is enabled. When the service
        ' is unavailable or the old version is active, the stored choice is therefore not
        ' overwritten by the forced-off state.
        If Me.chkSincronizzaSito.Enabled Then
            lp = FunzioniEStampeBralaTix.MainInstaller.GetParametroLocale("CRViewer_Esporta", "Sincronizza_Sito", True, False)
            lp.ValoreBooleano = Me.chkSincronizzaSito.Checked
            lp.Persisti(False, False, False, Nothing, False, True, True)
        End If

    End Sub

    ''' <summary>
    ''' Returns the full path to export to, or "" on cancel or failure. A temp export ignores
    ''' pCartellaIniziale and always produces a .pdf in the temp folder. A non-temp export goes
    ''' through the configured save dialog and remembers the chosen name.
    ''' </summary>
    Public Function ChiediPercorsoFileDaEsportare(pUsaFileTemponaneo As Boolean, pNomeSuggerito As String, pCartellaIniziale As String) As String
        Dim ls As String
        If pUsaFileTemponaneo Then
            ' Without a suggested name, the name (without extension) of a fresh temp file from
            ' GetTempFileName is used. Otherwise the suggestion is cleaned by FILE_FixName.
            If pNomeSuggerito = "" Then
                ls = FunzioniEStampeBralaTix.FILE_GetNomeSenzaEstensione(My.Computer.FileSystem.GetTempFileName(), False)
            Else
                ls = FunzioniGlobali.FILE_FixName(pNomeSuggerito)
            End If
            ' For example, the suggestion "Rendiconto" gives the temp folder path followed by
            ' "\Rendiconto.pdf".
            ls = My.Computer.FileSystem.SpecialDirectories.Temp & "\" & ls & ".pdf"
            Try
                ' An existing file with the same name is deleted first. If the delete throws, the
                ' error is shown and the method falls through to return "", which cancels the
                ' export.
                If Not ls = "" AndAlso My.Computer.FileSystem.FileExists(ls) Then
                    My.Computer.FileSystem.DeleteFile(ls)
                End If
                Return ls
            Catch ex As Exception
                FunzioniGlobali.MSMsgBox(ex.Message, Nothing, MsgBoxStyle.Critical, Nothing)
            End Try
        Else
            ' The save dialog is prepared with the suggested name and initial folder. The chosen
            ' name is remembered only when the user confirms with OK.
            FunzioniEStampeBralaTix.CR_SetDlgFileType_EsportaUnico(Me.dlgSave, pNomeSuggerito, pCartellaIniziale)

            If Me.dlgSave.ShowDialog = Windows.Forms.DialogResult.OK Then
                mUltimoNomeFileEsportato = FunzioniEStampeBralaTix.FILE_GetNomeSenzaEstensione(Me.dlgSave.FileName, False)
                Return Me.dlgSave.FileName
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' The temp-export option is allowed only while automatic opening is on. Clearing "open file"
    ''' disables and unchecks it.
    ''' </summary>
    Private Sub chkApriFile_CheckedChanged(sender As Object, e As EventArgs) Handles chkApriFile.CheckedChanged
        Dim lChekkato As Boolean
        lChekkato = Me.chkApriFile.Checked
        Me.chkEsportaFileTemporaneoLocale.Enabled = lChekkato
        If Not lChekkato Then Me.chkEsportaFileTemporaneoLocale.Checked = False
    End Sub

    Private Sub chkEsportaFileTemporaneoLocale_CheckedChanged(sender As Object, e As EventArgs) Handles chkEsportaFileTemporaneoLocale.CheckedChanged

    End Sub

    Private Sub cmdPubblicaNotizia_Click(sender As Object, e As EventArgs) Handles cmdPubblicaNotizia.Click
        Me.PubblicaGecoonline_Notizia()
    End Sub

    ''' <summary>
    ''' Escape closes the form. Ctrl+M toggles the Outlook button, because Keys.M has code 77 and
    ''' Chr(77) is "M".
    ''' </summary>
    Private Sub frmCRPrint_Esporta_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.Escape Then
            Me.Annulla()
            Exit Sub
        End If
        If UCase(Chr(e.KeyCode)) = "M" And e.Control Then
            Me.cmdOutlook.Visible = Not Me.cmdOutlook.Visible
        End If
    End Sub

    ''' <summary>
    ''' Asks for a path, then exports every element through CR_EsportaReportSuDisco, which fills
    ''' each FileEsportati list. The first failure stops the loop. It returns True only when a path
    ''' was obtained and no element failed, then opens each file or offers to open the folder.
    ''' </summary>
    Public Function EsportaReportSuDisco(pUsaFileTemporaneo As Boolean, pNomeSuggerito As String, pCartella As String, pApriSubitoFile As Boolean, pChiediApriCartella As Boolean, Optional pForzaTipoEsportazione As CrystalDecisions.[Shared].ExportFormatType = CrystalDecisions.[Shared].ExportFormatType.NoFormat) As Boolean
        Dim ls As String
        Dim lSt As COpzioniStampa
        Dim lTipoEsportazione As CrystalDecisions.[Shared].ExportFormatType
        Dim lv As CProgressoOperazione
        Dim lCount As Integer
        Dim lAbort As Boolean

        lTipoEsportazione = pForzaTipoEsportazione
        lAbort = False

        ls = ChiediPercorsoFileDaEsportare(pUsaFileTemporaneo, pNomeSuggerito, pCartella)

        If Not ls = "" Then

            ' The export type is derived from the chosen path, so it replaces whatever format was
            ' passed in the optional argument.
            lTipoEsportazione = FunzioniEStampeBralaTix.CR_GetExportFormatType(ls)

            lCount = 0
            lv = Nothing
            ' A progress window appears only for batches of more than one element, and it advances
            ' once per element.
            If mOpzioniStampe.Count > 1 Then
                lv = New CProgressoOperazione
                lv.Inizializza(True, 0, mOpzioniStampe.Count, 1, False, Nothing, False, Nothing, ContentAlignment.MiddleCenter)
            End If

            For Each lSt In mOpzioniStampe
                ' Each list is cleared before exporting, so paths from earlier clicks never mix
                ' with this run.
                lSt.FileEsportati.Clear()
                lCount += 1
                If Not lv Is Nothing Then lv.Aggiorna(lCount, "Esportazione report", lSt.GetDescrizioneRiferimento)

                ' The multi-element flag tells the helper that several reports share the same base
                ' path. On failure the current element's list is cleared again, while earlier
                ' elements keep their files.
                If Not FunzioniEStampeBralaTix.CR_EsportaReportSuDisco(ls, mOpzioniStampe.Count > 1, lTipoEsportazione, lSt) Then
                    lSt.FileEsportati.Clear()
                    lAbort = True
                    Exit For
                End If
            Next

            If Not lv Is Nothing Then lv.Termina()
            If Not lAbort Then
                If pApriSubitoFile Then
                    For Each ls In Me.GetPercorsiFileCreati
                        ' Process.Start opens every produced file with its associated application.
                        ' The folder prompt is used only when opening is not requested.
                        Diagnostics.Process.Start(ls)
                    Next
                ElseIf pChiediApriCartella AndAlso Not Me.GetPercorsoPrimoFileCreato = "" Then
                    ChiediApriCartella(My.Computer.FileSystem.GetParentPath(Me.GetPercorsoPrimoFileCreato))
                End If
            End If

            Return Not lAbort
        Else
            'Errore di lettura nome file impostata
            Return False
        End If
    End Function

    ''' <summary>
    ''' Shows a Yes/No question and opens the folder in Explorer only on Yes.
    ''' </summary>
    Public Sub ChiediApriCartella(pCartella As String)
        If FunzioniGlobali.MSMsgBox("Si desidera visualizzare la cartella dove è stato esportato il file?", Nothing, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Nothing) = MsgBoxResult.Yes Then
            FunzioniEStampeBralaTix.MSShell_ApriCartella(pCartella, AppWinStyle.NormalFocus)
        End If
    End Sub

    ''' <summary>
    ''' Returns the remembered publication data, or new defaults built from the batch. New defaults
    ''' are not stored here; callers store them only after the user confirms. The ByRef folder is
    ''' read, never changed.
    ''' </summary>
    Public Function GetUltimiDatiPubblicazione(ByRef pCartellaSeNonGiàImpostata As CGecoonline_Cartella) As CPubblica_ChiediDati
        Dim lRet As CPubblica_ChiediDati
        Dim lSt As COpzioniStampa

        If mUltimiDatiPubblicazione Is Nothing Then
            lRet = New CPubblica_ChiediDati
            lRet.Data = Today.Date
            lRet.Descrizione = SuggerisciTitoloEsportazione()
            lRet.LinkCartellaWeb = pCartellaSeNonGiàImpostata

            ' With a single document, the rights start from the object the attachment links to,
            ' then are forced from the exercise or, if none, the condominium. With several
            ' documents they start without a link.
            If mOpzioniStampe.Count = 1 Then
                'Se 1 solo documento all'interno carica i valori di default
                lSt = mOpzioniStampe.Item(0)
                FunzioniEStampeBralaTix.DIRITTI_InizializzaPerGecoonline(lRet, lRet.DirittiGecoonline, lSt.DatiAllegato.LinkAllegaA)

                'Forza diritti in relazione a condominio / esercizio
                If FunzioniFrameWorkMS.AssignedAndSet(lSt.LinkEsercizio) Then
                    'Aggiorna diritti in base ai dati dell'esercizio
                    FunzioniEStampeBralaTix.DIRITTI_ForzaDirittiDaPadre(lSt.LinkEsercizio, lRet, lRet.DirittiGecoonline, True)
                ElseIf FunzioniFrameWorkMS.AssignedAndSet(lSt.LinkCondominio) Then
                    'Aggiorna diritti in base ai dati del condominio
                    FunzioniEStampeBralaTix.DIRITTI_ForzaDirittiDaPadre(lSt.LinkCondominio, lRet, lRet.DirittiGecoonline, True)
                End If
            Else
                FunzioniEStampeBralaTix.DIRITTI_InizializzaPerGecoonline(lRet, lRet.DirittiGecoonline, Nothing)
            End If

            ' If the default rights do not pass verification, owners and equivalents for ordinary
            ' competence are assigned as a fallback.
            If Not FunzioniEStampeBralaTix.DIRITTI_Verifica("", lRet.DirittiGecoonline, False, "") Then

                FunzioniEStampeBralaTix.DIRITTI_AssegnaDirittiProprietariEdEquivalenti(lRet, lRet.DirittiGecoonline, FunzioniEStampeBralaTix.eCompetenzaEsercizio.Ordinario)

            End If

            Return lRet
        Else


            ' The stored instance itself is modified, so a folder assigned here stays with
            ' mUltimiDatiPubblicazione. It applies only when the folder Id is 0.
            If mUltimiDatiPubblicazione.LinkCartellaWeb.Id = 0 Then mUltimiDatiPubblicazione.LinkCartellaWeb = pCartellaSeNonGiàImpostata

            Return mUltimiDatiPubblicazione
        End If
    End Function

    ''' <summary>
    ''' Creates attachments from the exported files, split per recipient. It asks for data, exports
    ''' to temp, builds per-element data with rights, saves each attachment, replaces older
    ''' duplicates, optionally synchronises the site, and reports everything in one window.
    ''' </summary>
    Private Sub cmdAllegato_Click(sender As Object, e As EventArgs) Handles cmdAllegato.Click
        Const cRif As String = "Creazione allegati"
        Const cRif0 As String = "Impossibile creare gli allegati"

        Dim llUltimiDati As CPubblica_ChiediDati
        Dim ls, lTitolo, lDir As String
        Dim lPdfS As CPdfService
        Dim lmsg As CMessaggio
        Dim lMsgs As New List(Of CMessaggio)
        Dim lAllCopn As Boolean  'Indica se è stato creato anche solo un allegato
        Dim lRes, lDip As CPerCollection
        Dim lAlleg, lAlleg2 As CAllegato
        Dim lSt As COpzioniStampa
        Dim lNuoviDati As CPubblica_ChiediDati
        Dim lcard As CGecoonline_Cartella
        Dim lAll As CPerElement
        Dim lErrore As Boolean

        lAllCopn = False

        lSt = mOpzioniStampe.Item(0)
        'Mostra finestrella di dialogo di inserimento dati documento allegato
        lcard = FunzioniEStampeBralaTix.MainGecoonline.GetCartellaWeb(eGecoonline_TipoCartella.Allegati, eGecoonline_CartelleDefault.NonDefinita)
        llUltimiDati = GetUltimiDatiPubblicazione(lcard)
        ' The dialog's online flag defaults to on only when synchronisation is enabled and either
        ' checked or the program setting PubblicaNuoviAllegati is set. Availability of
        ' synchronisation is passed separately, and Nothing means the user cancelled.
        llUltimiDati = FunzioniEStampeBralaTix.PUBBLICAZIONE_ChiediDati(mOpzioniStampe.Count > 1, llUltimiDati.Data, llUltimiDati.Descrizione, Me.chkSincronizzaSito.Enabled AndAlso (Me.chkSincronizzaSito.Checked OrElse (FunzioniEStampeBralaTix.MainGecoonline.ImpostazioniProgramma.PubblicaNuoviAllegati)), lSt.DatiAllegato.LinkAllegaA, lSt.DatiAllegato.LinkTipoAllegato, Me.chkSincronizzaSito.Enabled, True, llUltimiDati.DirittiGecoonline, False, False, llUltimiDati.LinkCartellaWeb.IdCartellaWeb)
        If llUltimiDati Is Nothing Then Exit Sub

        mUltimiDatiPubblicazione = llUltimiDati

        ' Because the export goes to a temp file, the folder stored just below is the temp folder.
        EsportaReportSuDisco(True, llUltimiDati.Descrizione, mUltimaCartellaAllegato, False, False)

        If GetPercorsiFileCreati.Count = 0 Then
            Exit Sub
        End If
        mUltimaCartellaAllegato = My.Computer.FileSystem.GetParentPath(GetPercorsoPrimoFileCreato)
        mUltimoTitoloEsportazione = llUltimiDati.Descrizione

        'esporta sul sito tutti i files indipendentemente dalla cartella web selezionata

        For Each lSt In mOpzioniStampe  'In teoria in questa fase non dovrebbe essere necessario ciclare. Non essendoci una cartella web non sarà possibile scrivere verso il sito.
            ' Each element gets cloned data with copied rights, its own LinkAllegaA and the
            ' confirmed web folder. With several elements, its exercise or condominium rights are
            ' then applied.
            lNuoviDati = New CPubblica_ChiediDati
            llUltimiDati.Clona(False, lNuoviDati, "", False, False, False, Nothing)
            lAll = lNuoviDati
            FunzioniEStampeBralaTix.DIRITTI_AssegnaDiritti(lAll, lNuoviDati.DirittiGecoonline, llUltimiDati.DirittiGecoonline, True)
            lNuoviDati = lAll

            lNuoviDati.LinkAllegaA = lSt.DatiAllegato.LinkAllegaA
            lNuoviDati.LinkCartellaWeb = llUltimiDati.LinkCartellaWeb

            If mOpzioniStampe.Count > 1 Then
                'Aggiorna diritti in base ai dati del condominio
                lAll = lNuoviDati
                AggiornaDirittiConOpzioniStampa(lSt, lAll, lNuoviDati.DirittiGecoonline)
                lNuoviDati = lAll
            End If

            For Each lDir In lSt.FileEsportati
                lPdfS = Me.CreaPDFService
                ' Here the third ElaboraFile argument is always True, independent of the checkbox
                ' used by the personal export.
                lErrore = Not lPdfS.ElaboraFile(lDir, "", True, "", False)
                FunzioniEStampeBralaTix.LOG_CopiaInAltroLog(lPdfS.Log, lMsgs, True, False)
                If Not lErrore Then
                    Dim llListaDocumenti As CPdfServiceDocumentList
                    llListaDocumenti = lPdfS.Risultato_DocumentiTutti
                    If llListaDocumenti.Count > 0 Then
                        Try
                            ' An exception while creating or saving stops the rest of this file's
                            ' attachments. It is logged as one error line, and the next file
                            ' continues.
                            lRes = FunzioniEStampeBralaTix.ALLEGATI_CreaDaDocumentiPDFService(lNuoviDati, llListaDocumenti)

                            For Each lAlleg In lRes
                                lAlleg.CalcolaRiferimentoOggetto(ls)
                                lTitolo = ""
                                ' Rights are verified only for attachments marked online. A
                                ' failure fills lTitolo with the reason and jumps to the
                                ' ErroreDiritti block.
                                If lAlleg.Gecoonline Then
                                    If Not FunzioniEStampeBralaTix.DIRITTI_Verifica("", lAlleg.DirittiGecoonline, False, lTitolo) Then
                                        GoTo ErroreDiritti
                                    End If
                                End If

                                ' Persisti returns eCRCloneObjectError.None on success. Only then
                                ' is the success message added and lAllCopn set.
                                If lAlleg.Persisti(True, True, True, Nothing, False, True, True) = eCRCloneObjectError.None Then
                                    'Inserito correttamente
                                    ls = """" & lAlleg.Descrizione & """ inserito in """ & FunzioniEStampeBralaTix.ALLEGATI_GetRiferimentoOggettoAllegatoA(lAlleg.LinkOggetto, False) & """"
                                    lmsg = New CMessaggio(My.Resources.Lvw_Ok16, ls, cRif, "", False)
                                    lMsgs.Add(lmsg)
                                    lAllCopn = True

                                    ' Other attachments with the same linked object, description
                                    ' and date, but a different Id, are deleted, so the new
                                    ' attachment replaces them.
                                    lDip = FunzioniEStampeBralaTix.ALLEGATI_GetDoppioni(lAlleg.LinkOggetto, lAlleg.Descrizione, lAlleg.Data, lAlleg.Id)
                                    If lDip.Count > 0 Then
                                        'Se è stato trovato un allegato uguale lo elimina (in questo modo aggiorna i dati) (elimina il precedente)
                                        For lnt As Integer = lDip.Count - 1 To 0 Step -1
                                            lAlleg2 = lDip.Item(lnt)
                                            lAlleg2.ForzaPersistenza = True
                                            lAlleg2.Elimina(True, True, Nothing)
                                        Next
                                        ' The linked object is reloaded and its controls refreshed
                                        ' only when something was deleted.
                                        lAlleg.LinkOggetto.Ricarica(TipoCaricamentoFigli.Immediato)
                                        FunzioniEStampeBralaTix.MainController.RefreshControls(lAlleg.LinkOggetto, Nothing, True, True, Nothing, False, True)
                                    End If
                                Else
                                    lmsg = New CMessaggio(My.Resources.Lvw_Warning16, FunzioniEStampeBralaTix.ALLEGATI_GetRiferimentoOggettoAllegatoA(lAlleg.LinkOggetto, False), cRif0, "", False)
                                    lMsgs.Add(lmsg)
                                    lmsg = New CMessaggio(Nothing, " - errore salvataggio allegato """ & lAlleg.Percorso & """", cRif0, "", False)
                                    lMsgs.Add(lmsg)
                                End If
                                ' Continue For skips the rights-error block, which is reached only
                                ' through GoTo.
                                Continue For
ErroreDiritti:
                                lmsg = New CMessaggio(My.Resources.Lvw_Warning16, FunzioniEStampeBralaTix.ALLEGATI_GetRiferimentoOggettoAllegatoA(lAlleg.LinkOggetto, False), cRif0, "", False)
                                lMsgs.Add(lmsg)
                                lmsg = New CMessaggio(Nothing, " - " & lTitolo, cRif0, "", False)
                                lMsgs.Add(lmsg)
                            Next

                        Catch ex As Exception
                            lmsg = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, cRif0, "", False)
                            lMsgs.Add(lmsg)
                        End Try
                    End If
                End If
            Next
        Next

        ' Synchronisation needs at least one saved attachment, the box checked and enabled, the
        ' online flag in the confirmed data, and a successful service check. A failed sync only
        ' warns that the next update will send the attachment.
        If lAllCopn AndAlso Me.chkSincronizzaSito.Checked AndAlso Me.chkSincronizzaSito.Enabled Then
            'SINCRONIZZA
            If llUltimiDati.Gecoonline AndAlso Me.VerificaServizioGecoonline(True) Then
                If Not FunzioniEStampeBralaTix.MainGecoonline.SincronizzaGecoonline(True, FunzioniEStampeBralaTix.MainController.MainForm, False, Nothing, Nothing) Then
                    FunzioniGlobali.MSMsgBox("Aggiornamento sito non riuscito: l'allegato sarà inviato sul sito con il prossimo comando di aggiornamento dei dati...", Nothing, MsgBoxStyle.Exclamation, Nothing)
                End If
            End If

        End If

        If lMsgs.Count > 0 Then
            Dim lFrmMsg As New frmMessaggio
            lFrmMsg.Carica(eTipoFrmMessaggio.Semplice, lMsgs, "CREAZIONE ALLEGATI", "", "Risultato creazione allegati", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Every service created here copies the first element's EsportaPDFSeparandoCondomini setting,
    ''' even when it processes another element's file.
    ''' </summary>
    Public Function CreaPDFService() As CPdfService
        Dim lSt As COpzioniStampa

        lSt = mOpzioniStampe.Item(0)

        Return New CPdfService() With {.TieniSeparatiCondomini = lSt.EsportaPDFSeparandoCondomini}
    End Function

    Private Sub cmdPubblicaDocumento_Click(sender As Object, e As EventArgs) Handles cmdPubblicaDocumento.Click
        Me.PubblicaGecoonline_Documento()
    End Sub

    ''' <summary>
    ''' Appends the service status to the online panel's title once, each time the form is shown.
    ''' </summary>
    Private Sub frmCRPrint_Esporta_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Dim lMsg As String

        'Mostra informazioni in relazione al servizio gecoonline
        If Me.pnlGecoonline.Enabled Then
            lMsg = " disponibile"
        Else
            lMsg = " non attivo o scaduto"
        End If
        Me.pnlGecoonline.Titolo = Me.pnlGecoonline.Titolo & " " & lMsg
    End Sub

    Private Sub cmdOutlook_Click(sender As Object, e As EventArgs) Handles cmdOutlook.Click
        Me.InviaConOutlook()
    End Sub

    ''' <summary>
    ''' Both old web buttons run the legacy export with upload enabled.
    ''' </summary>
    Private Sub cmdOldEsportaFileUnicoWeb_Click(sender As Object, e As EventArgs) Handles cmdOldEsportaFileUnicoWeb.Click
        Me.OldEsportaFileUnico(True)
    End Sub

    Private Sub cmdOldEsportaFilePersonaliWeb_Click(sender As Object, e As EventArgs) Handles cmdOldEsportaFilePersonaliWeb.Click
        Me.OldEsportaFilePersonali(True)
    End Sub


    ''' <summary>
    ''' Queues a document on the COnline object with its condominium, exercise, anagrafica, path,
    ''' title, description and folder id (-1 when omitted). The document is added to
    ''' DocumentiWebDaInviare and returned for further changes.
    ''' </summary>
    Public Function OldAggiungiDocumentoDaInviareAlSito(ByRef pOnline As COnline, ByRef pCondominio As CCondominio, pEsercizio As CEsercizio, pAnagrafica As CAnagrafica, pPercorso As String, pTitolo As String, Optional pDescrizione As String = "", Optional pIdCartella As Integer = -1) As cOnline_Documento
        Dim lDoc As cOnline_Documento
        lDoc = pOnline.DocumentiWebDaInviare.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
        lDoc.LinkCondominio = pCondominio
        lDoc.LinkEsercizio = pEsercizio
        lDoc.LinkAnagrafica = pAnagrafica
        lDoc.Titolo = pTitolo
        lDoc.Descrizione = pDescrizione
        lDoc.IdCartella = pIdCartella
        lDoc.Percorso = pPercorso
        Return lDoc
    End Function

    ''' <summary>
    ''' Shorter overload: it sets only the links and the path, leaving title, description and folder
    ''' as AggiungiNuovo creates them.
    ''' </summary>
    Public Function OldAggiungiDocumentoDaInviareAlSito(ByRef pOnline As COnline, ByRef pCondominio As CCondominio, pEsercizio As CEsercizio, pAnagrafica As CAnagrafica, pPercorso As String) As cOnline_Documento
        Dim lDoc As cOnline_Documento
        lDoc = pOnline.DocumentiWebDaInviare.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
        lDoc.LinkCondominio = pCondominio
        lDoc.LinkEsercizio = pEsercizio
        lDoc.LinkAnagrafica = pAnagrafica
        lDoc.Percorso = pPercorso
        Return lDoc
    End Function

    ''' <summary>
    ''' Legacy per-recipient export. It exports one PDF, splits it by tag into personal files,
    ''' optionally queues and uploads them through COnline, then removes the single PDF when it is
    ''' not wanted and offers to open the folder.
    ''' </summary>
    Private Sub OldEsportaFilePersonali(pInviaAlSito As Boolean)
        Dim ls, lDir, lr As String
        Dim lGiàEsportato As Boolean
        Dim llTitPerSito As String
        Dim lForm As frmAttesa
        Dim lOnline As COnline
        Dim lSt As COpzioniStampa
        Dim lExpFormat As CrystalDecisions.[Shared].ExportFormatType
        Dim llErrore As Boolean

        lExpFormat = CrystalDecisions.[Shared].ExportFormatType.NoFormat
        lOnline = New COnline
        Dim lCodClienteCrd As String = FunzioniEStampeBralaTix.MainInstaller.AnagraficaStudio.CodiceCliente

        lGiàEsportato = False
        lSt = mOpzioniStampe.Item(0)

        llErrore = False
        lOnline.ServerTest = False

        llTitPerSito = lSt.GetTitoloEsportazione

        ' In a debug session an empty export title breaks into the debugger.
        If FunzioniEStampeBralaTix.MainController.IsDebugging AndAlso llTitPerSito = "" Then

            System.Diagnostics.Debugger.Break()
        End If

        'Chiede il percorso della sottocartella in cui salvare i file
        ls = ""
        ' A folder and file name are asked for unless the files are uploaded and deleted
        ' afterwards, in which case the temp folder is used.
        If (Not pInviaAlSito) OrElse (Not Me.chkOldEliminaFileDopoInvio.Checked) Then
            If Not mUltimaCartellaEsportazione = "" AndAlso My.Computer.FileSystem.DirectoryExists(mUltimaCartellaEsportazione) Then Me.dlgFolder.SelectedPath = mUltimaCartellaEsportazione
            Me.dlgFolder.Description = "Selezionare la cartella in cui creare i file"

            If Me.dlgFolder.ShowDialog() = Windows.Forms.DialogResult.OK Then
                ls = Me.dlgFolder.SelectedPath
                mUltimaCartellaEsportazione = ls

                'ELABORA NOME FILE PER IL SITO condominiale
                llTitPerSito = lSt.GetTitoloEsportazione
                ' InputBox returns "" on cancel, which leads to the "not set" message at the end.
                llTitPerSito = InputBox("Nome del file da salvare:", "Esportazione", FunzioniGlobali.FILE_FixName(llTitPerSito))
                FunzioniGlobali.FILE_FixNamePerSito(llTitPerSito)

            End If
        Else
            'Imposta la cartella temporanea
            ls = My.Computer.FileSystem.SpecialDirectories.Temp
            'ELABORA NOME FILE PER IL SITO condominiale
            If llTitPerSito = "" Then llTitPerSito = "non definito"
            ls = My.Computer.FileSystem.SpecialDirectories.Temp
            FunzioniGlobali.FILE_FixNamePerSito(llTitPerSito)
        End If

        'Procedura File personali .
        If Not ls = "" AndAlso Not llTitPerSito = "" Then

            lr = FunzioniGlobali.FILE_FixName(llTitPerSito)

            'Controlla se esiste già lo stesso nome di file nella stessa cartella
            lDir = ls & "\" & lr & ".pdf"
            ' An existing single PDF with the same name is overwritten only after the user
            ' confirms.
            If My.Computer.FileSystem.FileExists(lDir) Then
                If FunzioniGlobali.MSMsgBox("Esiste già un file chiamato """ & lr & ".pdf"", si desidera sovrascriverlo?", Nothing, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Nothing) = MsgBoxResult.Yes Then
                    'La procedura prosegue con l'esportazione e la sovrascrizione
                Else
                    Exit Sub
                End If
            End If

            'Esporta su disco Il documento --------------------------------
            lForm = New frmAttesa
            lForm.Mostra("Creazione file PDF in corso...", "")
            'Ora che ho un valore in "lDir" posso iniziare la creazione e la scrittura su disco del pdf per i file "privati"
            lExpFormat = CrystalDecisions.[Shared].ExportFormatType.PortableDocFormat
            Try
                ' On an export exception the wait window is closed before the message is shown,
                ' and llErrore prevents all later steps.
                lSt.Report.ExportToDisk(lExpFormat, lDir)
            Catch ex As Exception
                lForm.Close()
                FunzioniGlobali.MSMsgBox(ex.Message, Nothing, MsgBoxStyle.Exclamation, Nothing)
                llErrore = True
            End Try

            If Not llErrore Then
                'Creazione file pdf personale per destinatario effettuata con successo.
                'E' già stato salvato il file al percorso lDir

                Dim nomeAllegato As String
                Dim lPdfs As CPdfService

                'Crea i nuovi file personali sul pc caricato
                lPdfs = CreaPDFService()
                ' The personal files go to mUltimaCartellaEsportazione, which is the folder just
                ' chosen in the interactive case.
                lPdfs.OutputDirectory = mUltimaCartellaEsportazione
                If lPdfs.SplitListaDiFilesDalTag(lDir, True, "", False) Then
                    If lPdfs.SalvaFile(lDir, True, "") Then
                        'Una parte dei file sono stati salvati
                        lForm.Close()

                        If pInviaAlSito Then
                            For Each lDocP As CPdfServiceDocument In lPdfs.Risultato_DocumentiPersonali
                                nomeAllegato = lDocP.NomeFileCreato
                                ' IIf evaluates both branches and returns Object. When
                                ' chkOldIgnoraEsercizio is checked, the documents are queued
                                ' without an exercise.
                                Me.OldAggiungiDocumentoDaInviareAlSito(lOnline, lSt.LinkCondominio, IIf(Me.chkOldIgnoraEsercizio.Checked, Nothing, lSt.LinkEsercizio), lDocP.Anagrafica, nomeAllegato)
                            Next

                            Dim lForm2 As New frmInviaDocumentoSito

                            ' The upload form returns a value converted with CBool. Uploading and
                            ' the optional local deletion happen only when it is true.
                            If CBool(lForm2.Mostra(lSt, lOnline, MsTopPanel.Titolo, llTitPerSito, ".pdf", False, "")) Then
                                'Invia documenti al sito condominiale e aggiorna documenti apportando variazioni
                                If Not lOnline.InviaDocumenti(Me.chkOldSovrascriviFileSuSito.Checked, Me.OldGetAmministratore, False) Then
                                    'Cancella i documenti creati
                                    If Me.chkOldEliminaFileDopoInvio.Checked Then
                                        lOnline.EliminaDocumentiLocali()
                                    End If
                                End If
                            End If
                        End If


                        ' Set only after the split files were saved, and it gates the cleanup and
                        ' folder prompt below.
                        lGiàEsportato = True

                    Else
                        'ERRORE GENERICO CREAZIONE FILE PERSONALI
                        lForm.Close()
                        FunzioniGlobali.MSMsgBox("Errore nella memorizzazione dei file personali, operazione annullata", Nothing, MsgBoxStyle.Exclamation, Nothing)
                    End If
                Else
                    lForm.Close()
                    lForm.Close()
                    FunzioniGlobali.MSMsgBox("Errore nella preparazione dei file personali, operazione annullata", Nothing, MsgBoxStyle.Exclamation, Nothing)
                End If

                'Allegati personali . 
                If lGiàEsportato Then
                    'Elimina il file pdf unico se deve essere eliminato
                    If pInviaAlSito OrElse Not Me.chkEsportaPersonaliEUnico.Checked Then
                        ' The single PDF is deleted when uploading, or when the "personal and
                        ' single" option is off.
                        lDir = ls & "\" & lr & ".pdf"
                        If My.Computer.FileSystem.FileExists(lDir) Then My.Computer.FileSystem.DeleteFile(lDir)
                    End If

                    ' The folder prompt is skipped only when the files were uploaded and set to be
                    ' deleted.
                    If (Not pInviaAlSito OrElse Not Me.chkOldEliminaFileDopoInvio.Checked) Then
                        If FunzioniGlobali.MSMsgBox("Si desidera visualizzare la cartella dove è estato esportato il file?", Nothing, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Nothing) = MsgBoxResult.Yes Then
                            FunzioniEStampeBralaTix.MSShell_ApriCartella(ls, AppWinStyle.NormalFocus)
                        End If
                    End If
                End If
            End If

        Else
            FunzioniGlobali.MSMsgBox("Cartella o nome del file non impostati, operazione annullata!", Nothing, MsgBoxStyle.Exclamation, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Legacy single-file export. It can warn about a missing condominium, pick a path (save
    ''' dialog, temp file or temp folder), export with Crystal's ExportToDisk, optionally queue and
    ''' upload the file, and then open it or offer its folder.
    ''' </summary>
    Public Sub OldEsportaFileUnico(pInviaAlSito As Boolean)
        Dim lDir, lTit As String
        Dim llTitPerSito As String
        Dim lForm As frmAttesa
        Dim lOnline As COnline
        Dim lSt As COpzioniStampa
        Dim lExpFormat As CrystalDecisions.[Shared].ExportFormatType
        Dim llErrore As Boolean

        lDir = ""
        lExpFormat = CrystalDecisions.[Shared].ExportFormatType.NoFormat
        lOnline = New COnline

        lSt = mOpzioniStampe.Item(0)

        llErrore = False
        lOnline.ServerTest = False

        lTit = lSt.GetTitoloEsportazione
        If FunzioniEStampeBralaTix.MainController.IsDebugging AndAlso lTit = "" Then
            System.Diagnostics.Debugger.Break()
        End If

        ' OrElse short-circuits, so the warning appears only when uploading without a condominium.
        ' Its default button is No.
        If (Not pInviaAlSito) OrElse FunzioniFrameWorkMS.AssignedAndSet(lSt.LinkCondominio) OrElse FunzioniGlobali.MSMsgBox("A questo documento non è associato nessun condominio: l'esportazione sul sito renderà visibile questo documento per tutti i condomini." _
                                         & vbCrLf & vbCrLf _
                                         & "In caso si voglia collegare a questo documento ad un condominio è necessario esportare il documento in PDF, accedere al sito internet e caricarlo manualmente." _
                                         & vbCrLf & vbCrLf _
                                         & "Si desidera procedere ugualmente con l'invio?", Nothing, MsgBoxStyle.YesNo Or MsgBoxStyle.Information Or MsgBoxStyle.DefaultButton2, Nothing) = MsgBoxResult.Yes Then

            'Chiede il percorso della sottocartella in cui salvare i file
            lDir = ""
            If (Not pInviaAlSito) OrElse (Not Me.chkOldEliminaFileDopoInvio.Checked) Then
                ' The save dialog is used when uploading, or when the temp option is off.
                ' Otherwise a temp path is generated.
                If pInviaAlSito OrElse (Not Me.chkEsportaFileTemporaneoLocale.Checked) Then
                    Dim lp As CParametroSistema
                    FunzioniEStampeBralaTix.CR_SetDlgFileType_EsportaUnico(Me.dlgSave, lTit, "")

                    lp = FunzioniEStampeBralaTix.MainInstaller.GetParametroLocale("Cartelle", "EsportaPDFExcelWord", True, False)
                    ' The dialog's initial folder comes from the "Cartelle"/"EsportaPDFExcelWord"
                    ' local parameter when it is set.
                    If Not lp.ValorePath = "" Then Me.dlgSave.InitialDirectory = lp.ValorePath

                    If Me.dlgSave.ShowDialog = Windows.Forms.DialogResult.OK Then
                        lDir = Me.dlgSave.FileName
                        lTit = FunzioniEStampeBralaTix.FILE_GetNomeSenzaEstensione(lDir, False)
                        llTitPerSito = FunzioniGlobali.FILE_FixNamePerSito(FunzioniEStampeBralaTix.FILE_GetNomeSenzaEstensione(lDir, False))
                    End If
                Else
                    ' GetTempFileName creates an empty .tmp file and returns its path, so the
                    ' export path ends in ".tmp.pdf".
                    lDir = My.Computer.FileSystem.GetTempFileName & ".pdf"
                End If
            Else
                'Imposta la cartella temporanea
                If lTit = "" Then lTit = "non definito"
                llTitPerSito = FunzioniGlobali.FILE_FixNamePerSito(lTit)
                ' Upload with local deletion: the file goes to the temp folder, named after the
                ' site-cleaned title, or "non definito" when the title is empty.
                lDir = My.Computer.FileSystem.SpecialDirectories.Temp & "\" & llTitPerSito & ".pdf"
            End If

            If Not lDir = "" Then
                lForm = New frmAttesa
                lForm.Mostra("Esportazione in corso...", "")
                ' The extension passed to the upload form follows the export format. Any format
                ' other than Word or Excel is treated as pdf.
                lExpFormat = FunzioniEStampeBralaTix.CR_GetExportFormatType(lDir)
                Dim lEstensione As String
                Select Case lExpFormat
                    Case CrystalDecisions.[Shared].ExportFormatType.PortableDocFormat
                        lEstensione = "pdf"
                    Case CrystalDecisions.[Shared].ExportFormatType.WordForWindows
                        lEstensione = "doc"
                    Case CrystalDecisions.[Shared].ExportFormatType.Excel
                        lEstensione = "xls"
                    Case Else
                        lEstensione = "pdf"
                End Select
                Try
                    lSt.Report.ExportToDisk(lExpFormat, lDir)
                Catch ex As Exception
                    FunzioniGlobali.MSMsgBox(ex.Message, Nothing, MsgBoxStyle.Exclamation, Nothing)
                    llErrore = True
                End Try
                ' The wait window is closed after the export in both outcomes.
                lForm.Close()
                If Not llErrore Then
                    If pInviaAlSito Then
                        With lSt
                            ' A single document is queued with no anagrafica, and without the
                            ' exercise when chkOldIgnoraEsercizio is checked.
                            Me.OldAggiungiDocumentoDaInviareAlSito(lOnline, .LinkCondominio, IIf(Me.chkOldIgnoraEsercizio.Checked, Nothing, lSt.LinkEsercizio), Nothing, lDir)
                        End With
                        Dim lForm2 As New frmInviaDocumentoSito

                        If CBool(lForm2.Mostra(lSt, lOnline, MsTopPanel.Titolo, lTit, lEstensione, True, "")) Then
                            'Invia documenti al sito condominiale e aggiorna documenti apportando variazioni
                            If Not lOnline.InviaDocumenti(Me.chkOldSovrascriviFileSuSito.Checked, Me.OldGetAmministratore, False) Then
                                'Cancella i documenti creati
                                If Me.chkOldEliminaFileDopoInvio.Checked Then
                                    lOnline.EliminaDocumentiLocali()
                                End If
                            End If
                        End If
                    End If

                    If (Not pInviaAlSito OrElse Not Me.chkOldEliminaFileDopoInvio.Checked) Then
                        ' The file is opened directly only for a plain export with "open file"
                        ' checked. Uploads and unchecked exports get the folder question instead.
                        If (Not pInviaAlSito) AndAlso Me.chkApriFile.Checked Then
                            Diagnostics.Process.Start(lDir)
                        Else
                            If FunzioniGlobali.MSMsgBox("Si desidera visualizzare la cartella dove è estato esportato il file?", Nothing, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Nothing) = MsgBoxResult.Yes Then
                                FunzioniEStampeBralaTix.MSShell_ApriCartella(My.Computer.FileSystem.GetParentPath(lDir), AppWinStyle.NormalFocus)
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Prefers the exercise's administrator, otherwise the condominium's fiscal representative,
    ''' otherwise Nothing. Only the first element is considered.
    ''' </summary>
    Public Function OldGetAmministratore() As CAmministratore
        Dim lSt As COpzioniStampa
        lSt = mOpzioniStampe.Item(0)

        If FunzioniFrameWorkMS.AssignedAndSet(lSt.LinkEsercizio) Then
            Return lSt.LinkEsercizio.LinkAmministratore
        ElseIf FunzioniFrameWorkMS.AssignedAndSet(lSt.LinkCondominio) Then
            Return lSt.LinkCondominio.LinkRappresentanteFiscale
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Deletes the file if it exists, and ignores any error raised by the deletion.
    ''' </summary>
    Private Sub OldEliminaDocumentoLocale(pPercorso As String)
        Try
            If My.Computer.FileSystem.FileExists(pPercorso) Then My.Computer.FileSystem.DeleteFile(pPercorso)
        Catch ex As Exception

        End Try
    End Sub


End Class
