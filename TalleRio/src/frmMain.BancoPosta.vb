Imports System.Threading
Imports Ionic.Zip
Imports System.IO
Imports System.Management
Imports GecoWebScraping.Classi
Imports MailSenderLib

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Form Aggiornamenti GeCo"

#Region "DLL ADE"
    ''' <summary>
    ''' FORMS
    ''' Verifica se è presente un aggiornamento per la dll di ade. In caso positivo e se <paramref name="pScaricaAutomaticamenteSeNecessario"/>= false, se è presente un aggiornamento viene chiesto all'utente se procedere al download dell'aggiornamento
    ''' </summary>
    Public Sub VerificaVersioneDLLADE(ByVal pScaricaAutomaticamenteSeNecessario As Boolean)
        ' An empty update URL in the configuration turns the whole check off: nothing is
        ' downloaded and no message appears.
        If gConfigurazioneVersione.File.URL_Aggiornamenti <> "" Then
            ' Nothing comes back when the version file could not be fetched or parsed.
            ' GetVersioneSitoDLL_ADE has then already shown its own message, so this method stays
            ' silent.
            Dim mVersioneSito As Version = GetVersioneSitoDLL_ADE()
            If mVersioneSito IsNot Nothing Then
                ' The installed version is read from the file-version resource of the library in
                ' the application folder, not from any loaded assembly.
                Dim mVersioneFileGecoWebScraping As New Version(FileVersionInfo.GetVersionInfo(MainInstaller.Applicazione_GetPath() & "\" & "GecoWebScraping.dll").FileVersion)
                If mVersioneSito > mVersioneFileGecoWebScraping Then
                    Dim mMsg As String = "AGGIORNAMENTO DISPONIBILE" & vbCrLf & vbCrLf &
                        "Versione attualmente presente su questo PC:" & vbCrLf &
                        mVersioneFileGecoWebScraping.ToString & vbCrLf &
                        vbCrLf &
                        "Versione disponibile:" & vbCrLf &
                        mVersioneSito.ToString & vbCrLf &
                        vbCrLf &
                        "Si desidera procedere con l'aggiornamento?"
                    ' In automatic mode the question is skipped, because OrElse short-circuits.
                    ' Otherwise the update goes ahead only on a Yes answer.
                    If pScaricaAutomaticamenteSeNecessario _
                        OrElse MSMsgBox(mMsg, Nothing, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.Yes Then
                        ' A failed download has already shown its error inside ScaricaDLL_ADE,
                        ' also in automatic mode. Only the success message is suppressed there.
                        If ScaricaDLL_ADE() Then
                            If Not pScaricaAutomaticamenteSeNecessario Then
                                MSMsgBox("Aggiornamento avvenuto con successo", Nothing, MsgBoxStyle.Information, Nothing)
                            End If
                        End If
                    End If
                Else
                    ' The "no updates" notice is shown only to a user who asked for the check by
                    ' hand.
                    If Not pScaricaAutomaticamenteSeNecessario Then
                        MSMsgBox("Non sono presenti aggiornamenti: " & vbCrLf &
                            " - versione presente su questo PC: " & mVersioneFileGecoWebScraping.ToString _
                            , Nothing, MsgBoxStyle.Information, Nothing)
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' FORMS
    ''' Restituisce True se l'aggiornamento è stato effettuato con successo, False atrimenti
    ''' </summary>
    Public Function ScaricaDLL_ADE() As Boolean
        ' The library is fetched from the update URL under the same file name and written over the
        ' copy in the application folder. mPath_from is the local destination and mPath_to the
        ' remote name.
        Dim mFileName As String = "GecoWebScraping.dll"
        Dim mPath_URL As String = MainInstaller.Applicazione_GetURLDllAdE(True)
        Dim mPath_from As String = MainInstaller.Applicazione_GetPath() & "\" & mFileName
        Dim mPath_to As String = mFileName

        Try
            ' The arguments give empty credentials, no progress dialog, a 10000 ms timeout and
            ' overwriting of an existing file. Any error ends in the Catch, which returns False
            ' after telling the user to close and restart the application before updating.
            My.Computer.Network.DownloadFile(mPath_URL & "/" & mPath_to, mPath_from, "", "", False, 10000, True)
            Return True
        Catch ex As Exception
            MSMsgBox(ex.Message & vbCrLf & vbCrLf & "E' necessario chiudere e riavviare " & MainInstaller.Applicazione_GetNome() & " prima di procedere con l'aggiornamento", Nothing, MsgBoxStyle.Critical, Nothing)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' FORMS
    ''' Restituisce la versione dell'aggiornamento DLL di ade
    ''' </summary>
    Public Function GetVersioneSitoDLL_ADE() As Version
        ' The remote text file holds the published version on its first line. It is saved locally
        ' under a different name before being read.
        Dim mPath_to As String = MainInstaller.Applicazione_GetURLDllAdE(True)
        Dim mPath_from As String = MainInstaller.Applicazione_GetPath() & "\versione su sito dll_ade.txt"
        Dim mFileName As String = "ultima_versione_dll_ade.txt"
        Dim mStreamReader As System.IO.StreamReader = Nothing
        Dim mResult As Version = Nothing

        'Rimuovo il vecchio file per sicurezza
        If My.Computer.FileSystem.FileExists(mPath_from) Then My.Computer.FileSystem.DeleteFile(mPath_from)
        Try
            'Scarico il file aggiornato
            My.Computer.Network.DownloadFile(mPath_to & "/" & mFileName, mPath_from)
            ' This existence check covers a download that returned without writing the file.
            If My.Computer.FileSystem.FileExists(mPath_from) Then
                mStreamReader = New System.IO.StreamReader(mPath_from)
                ' Only the first line is used. An empty file makes ReadLine return Nothing, and
                ' the Version constructor throws on Nothing or on text that is not a version. Both
                ' cases end in the Catch with mResult still Nothing.
                Dim mStringaVersione As String = mStreamReader.ReadLine()
                mResult = New Version(mStringaVersione)
            Else
                MSMsgBox("Non è stato possibile verificare il numero di versione attualmente presente sul sito", Nothing, MsgBoxStyle.Exclamation, Nothing)
            End If
        Catch ex As Exception
            MSMsgBox(ex.Message, Nothing, MsgBoxStyle.Critical, Nothing)
        End Try
        ' The reader is closed after the Try, and the Catch does not rethrow. So this line is
        ' reached, and the file closed, even when parsing failed.
        If mStreamReader IsNot Nothing Then
            mStreamReader.Close()
        End If

        ' Nothing means the published version is unknown, and callers then skip the comparison.
        Return mResult
    End Function
#End Region

#End Region

    Private Sub mnuVerificaDatiCatastali_Click(sender As Object, e As EventArgs) Handles mnuVerificaDatiCatastali.Click
    End Sub
#Region "Guida"

    Private Sub mnuYouTube_Click(sender As Object, e As EventArgs) Handles mnuYouTube.Click
        MainInstaller().Applicazione_ApriCanaleYoutube()
    End Sub

    Private Sub mnuSchermataAssistenza_Click(sender As Object, e As EventArgs) Handles mnuSchermataAssistenza.Click
        ' A new assistance window is created on each click and shown without blocking, so several
        ' can be open at once.
        Dim mFrmAssistenza As New frmAssistenza
        mFrmAssistenza.Show()
    End Sub

    Private Sub mnuTicket_Click(sender As Object, e As EventArgs) Handles mnuTicket.Click
        MainInstaller().ApriGestioneTicket()
    End Sub


    Private Sub mnuManualiDiConfigurazione_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuManualiDiConfigurazione.Click
        MainInstaller().Applicazione_ApriSitoManualiConfigurazione()
    End Sub


#End Region


#Region "DEBUG"
    Private Sub mnuPulisciLog_Click(sender As Object, e As EventArgs) Handles mnuPulisciLog.Click
        ' The log reference held by MainController is replaced by the one getXmlLogFile returns
        ' for the True argument.
        MainController.XMLLogFile = MainController.getXmlLogFile(True)

    End Sub

    Private Sub mnuCaricaOggetto_Click(sender As Object, e As EventArgs) Handles mnuCaricaOggetto.Click
        Dim mPerElement As CPerElement
        Dim mIdOggetto As Integer
        ' Under a debugger the object type and id are fixed, so no model choice or input box
        ' appears.
        If MainController.IsDebugging() Then
            mPerElement = New CRegistrazioneContabile
            mIdOggetto = 2181
        Else
            ' Getting no model back means the user cancelled the choice.
            mPerElement = MainDB.ScegliSingoloModello()
            If Not Assigned(mPerElement) Then Exit Sub

            Dim mRisposta As String = InputBox("Indicare l'id dell'oggetto da caricare", "CARICAMENTO " & mPerElement.NomeSingolo)
            ' A cancelled InputBox returns an empty string, which fails IsNumeric and exits.
            ' IsNumeric also accepts decimals, and CInt rounds them half to even: "7.5" becomes 8
            ' and "6.5" becomes 6.
            If IsNumeric(mRisposta) Then
                mIdOggetto = CInt(mRisposta)
            Else
                Exit Sub
            End If
        End If

        ' The object is looked up by its "id" field within the type of the chosen model.
        Dim mOggetto As CPerElement = MainDB.CaricaOggettoDaCampoNumerico(mPerElement.GetType(), "id", mIdOggetto, True)
        If AssignedAndSet(mOggetto) Then
            ' The box shows the SQL insert text the object builds for a backup, so its stored
            ' values can be inspected.
            MSMsgBox(mOggetto.ScriviSqlInsertPerBackUp(Nothing, Nothing, Nothing, Nothing, False), Nothing, MsgBoxStyle.Information, Nothing)
        End If

    End Sub

#End Region


#Region "Invio dati adm_Web"

    Private Sub mnuInviaXMLCondomini_Click(sender As Object, e As EventArgs) Handles mnuInviaXMLCondomini.Click
        Dim mPostazione As CLicenzaPDL
        ' The license entry of the current workstation decides whether the command may run today.
        mPostazione = MainGestoreServizi.GetLicenzaGeCo.GetPostazioneAttuale()

        If mPostazione.IsUsabile(Today.Date, True, "INVIO LISTA CONDOMINI") Then
            If MSMsgBox(
                    "Questa operazione invierà sul pannello personale online legato a questa licenza la lista dei condomin attivi e non ceduti." & vbCrLf &
                    vbCrLf &
                    "Questo comando è necessario per aggiornare i dati dell'amministratore e permettere l'abilitazione dei servizi collegati ai condomini." & vbCrLf &
                    vbCrLf &
                    "Si desidera procedere con l'operazione?",
                    Nothing, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Nothing) = MsgBoxResult.Yes Then
                ' The success message appears only when the send returns True. A failure reports
                ' nothing here.
                If MainGestoreServizi.DoInviaCondomini(False, True, True, True) Then
                    MSMsgBox("Aggiornamento dati online avvenuto con successo", Nothing, MsgBoxStyle.Information, Nothing)
                End If
            End If
        End If
    End Sub

#End Region

#Region "MENU strumenti professionali"
#Region "ADE E-fatt"
    Private Sub mnuADE_EFATT_IndirizzoTelematico_Click(sender As Object, e As EventArgs) Handles mnuADE_EFATT_AssegnaIndirizzoTelematico.Click
        ' Both e-invoice address commands require the same "ADEFT" service on this workstation.
        ' They differ only in the label passed to the check and in the object they start.
        If MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, "ADEFT", True, False, Nothing, True, "AGGIORNAMENTO INDIRIZZO TELEMATICO", False, False) Then
            Dim mWebScraping_ImpostaIndirizzoTelematico As CImpostaIndirizzoTelematico = New CImpostaIndirizzoTelematico
            ' EseguiAsync starts the work and returns, so the click handler ends before the
            ' operation finishes.
            mWebScraping_ImpostaIndirizzoTelematico.EseguiAsync()
        End If
    End Sub

    Private Sub mnuADE_EFATT_VisualizzaIndirizzoTelematico_Click(sender As Object, e As EventArgs) Handles mnuADE_EFATT_VisualizzaIndirizzoTelematico.Click
        If MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, "ADEFT", True, False, Nothing, True, "VERIFICA INDIRIZZO TELEMATICO", False, False) Then
            Dim mWebScraping_VerificaIndirizzoTelematico As CVerificaIndirizzoTelematico = New CVerificaIndirizzoTelematico
            mWebScraping_VerificaIndirizzoTelematico.EseguiAsync()
        End If
    End Sub

#End Region


#Region "Servizi Condominio 360"
    Private Sub mnuServizioCondominio360NQT_Click(sender As Object, e As EventArgs) Handles mnuServizioCondominio360NQT.Click
        ' Each of these menus opens the license form of one service, chosen by its code string.
        MainGestoreServizi.ApriFormLicenzaServizio("S360NQT")
    End Sub

    Private Sub mnuServizioCondominio360_Click(sender As Object, e As EventArgs) Handles mnuServizioCondominio360.Click
        MainGestoreServizi.ApriFormLicenzaServizio("S360")
    End Sub

    Private Sub mnuServizioPrivacyPlus_Click(sender As Object, e As EventArgs) Handles mnuServizioPrivacyPlus.Click
        MainGestoreServizi.ApriFormLicenzaServizio("PRVPLUS")
    End Sub

#End Region
#End Region

#Region "Importazione Gartevia"

    ''' <summary>
    ''' [QuiCondominio]
    ''' Procedura per importare i dati da Gartevia
    ''' </summary>
    Private Sub mnuImportaCSV_PIGC_Gartevia_Click(sender As Object, e As EventArgs) Handles mnuImportaBuffetti_ElaboraSQL.Click
        Dim mImportaCSV_GarteviaSQL As CElaboraSQLLite_GC = New CElaboraSQLLite_GC()
        ' The processing is started with two empty string arguments.
        mImportaCSV_GarteviaSQL.ElaboraFileSQLLite("", "")
    End Sub

    Private Sub mnuChiediALauncherDatilicenza_Click(sender As Object, e As EventArgs) Handles mnuChiediALauncherDatilicenza.Click
        ' Only the main window may remain open. If ChiudiFormSuperflui leaves another form open,
        ' the license request is refused.
        ChiudiFormSuperflui()
        If My.Application.OpenForms.Count > 1 Then
            MSMsgBox("Per poter aggiornare i dati della licenza è necessario che tutte le schermate del programma siano chiuse", Nothing, MsgBoxStyle.Exclamation, Nothing)
            Exit Sub
        End If
        ChiediDatiLicenzaALauncher(True)
    End Sub

    Private Sub mnuImportaGartevia_DaCSV_Click(sender As Object, e As EventArgs) Handles mnuImportaBuffetti_DaCSV.Click
        ' Each import menu hands a new importer of its own type to the shared CSV import window,
        ' with an empty string as the second argument.
        ApriImportazioneCSVAvanzati(New CImportaDati_GestionaleCondominio(), "")
    End Sub

    Private Sub cmdImportaCityUp_Click(sender As Object, e As EventArgs) Handles cmdImportaCityUp.Click
        ApriImportazioneCSVAvanzati(New CImportaDati_CityUp(), "")
    End Sub

    Private Sub cmdImportaCityCloud_Click(sender As Object, e As EventArgs) Handles cmdImportaCityCloud.Click
        ApriImportazioneCSVAvanzati(New CImportaDati_CityCloud(), "")
    End Sub

    Private Sub mnuPagoPA_Click(sender As Object, e As EventArgs) Handles mnuPagoPA.Click
        If PagoPA_IsUsabile(True) Then
            ' The flow window starts three months before today. AddMonths clamps to the last day
            ' of a shorter month, so the 31st moves back to the 28th, 29th or 30th as needed.
            Dim mFlussiTelematici As CFlussiTelematici = New CFlussiTelematici With {
                .DataInizio = Today.AddMonths(-3)
                }
            ' PagoPA is added as the only origin before the editor opens.
            mFlussiTelematici.Origini.AggiungiNuovo(MainGestoreFlussiTelematici.GetCatalogoOrigine(eOrigineBollettinoTelematico.PagoPA), -1, Nothing, True, Nothing, True)
            mFlussiTelematici.RichiamaModifica(Nothing, Nothing)
        End If
    End Sub

    Private Sub mnuImportaGartevia_EsportaSQL_Click(sender As Object, e As EventArgs) Handles mnuImportaBuffetti_EsportaSQL.Click
        Dim mfrmCreaSQLLitePIGC As frmCreaSQLLitePIGC = New frmCreaSQLLitePIGC()
        mfrmCreaSQLLitePIGC.Show()
    End Sub

    Private Sub mnuImportaGestionaleCondominioCloud_Click(sender As Object, e As EventArgs) Handles mnuImportaGestionaleCondominioCloud.Click
        ApriImportazioneCSVAvanzati(New CImportaDati_GestionaleCondominio_Cloud(), "")
    End Sub

#End Region

#Region "Download documenti Banca Posta"

    ''' <summary>
    ''' These hold the progress window and the cancellation source of the current download.
    ''' MostraAvanzamentoBancoPosta and DelegatoAnnullamentoBancoPosta both rely on them, so they
    ''' must be set before those callbacks run.
    ''' </summary>
    Private mProgressoBancoPosta As CProgressoOperazione
    Private mCancellationTokenSourceBancoPosta As CancellationTokenSource

    Private Sub mnuScaricaDaBancoPosta_Click(sender As Object, e As EventArgs) Handles mnuScaricaDaBancoPosta.Click
        ' The global flag allows one download at a time. A second request only shows a warning.
        If gScaricoRHBancoPostaInCorso = False Then
            Dim mImpostazioni As CFlussiTelematici_ImpostazioniDownloadBancoPosta = New CFlussiTelematici_ImpostazioniDownloadBancoPosta
            mImpostazioni.Carica(TipoCaricamentoFigli.Delegato, Nothing, Nothing, False)
            ' The download starts only if the user confirms the modal settings window. The same
            ' settings object is then passed to ScaricaBancoPostaAsync.
            If mImpostazioni.RichiamaModificaModale(Me, Nothing) Then
                ScaricaBancoPostaAsync(mImpostazioni)
            End If
        Else
            MSMsgBox("Prima di iniziare un nuovo download da BancoPosta è necessario attendere il completamento dell'operazione attualmente in corso...", Nothing, MsgBoxStyle.Exclamation, Nothing)
        End If
    End Sub

    Public Sub DelegatoAnnullamentoBancoPosta()
        ' Cancelling the shared source only signals the running download, which has to observe the
        ' token itself.
        mCancellationTokenSourceBancoPosta.Cancel()
    End Sub

    Public Sub MostraAvanzamentoBancoPosta(x As CProgressoElaborazione)
        ' The bar maximum is reset only when the total changes. A total that grows during the run
        ' is followed without rewriting the bar on every step.
        If mProgressoBancoPosta.FrmProgressBar.pgbAttesa.Maximum <> x.TotaleElementi Then
            mProgressoBancoPosta.FrmProgressBar.pgbAttesa.Maximum = x.TotaleElementi
        End If
        ' The label starts with the counter, so element 3 of 10 gives "3/10", followed by the
        ' condominium description. For an account, the second text also names the file type and
        ' the IBAN.
        Dim mStile As String = x.NumeroElemento & "/" & x.TotaleElementi
        If TypeOf x.OggettoElaborato Is CBPIOLRichiestaCondominio Then
            Dim mCondominio As CBPIOLRichiestaCondominio = CType(x.OggettoElaborato, CBPIOLRichiestaCondominio)
            mProgressoBancoPosta.Aggiorna(x.NumeroElemento, mStile & " - " & mCondominio.Descrizione, "Lettura dati")
        ElseIf TypeOf x.OggettoElaborato Is CBPIOLRichiestaContoCorrente Then
            Dim mCC As CBPIOLRichiestaContoCorrente = CType(x.OggettoElaborato, CBPIOLRichiestaContoCorrente)
            mProgressoBancoPosta.Aggiorna(x.NumeroElemento, mStile & " - " & mCC.GetCondominio.Descrizione, "Scaricamento " & mCC.TipoFile.ToString() & " - " & mCC.Iban)
        Else
            ' Any other object advances the bar with empty texts.
            mProgressoBancoPosta.Aggiorna(x.NumeroElemento, "", "")
        End If
    End Sub

    Public Sub GestisciEsitoScaricaBancoPosta(pEsito As CEsitoOperazione, ByRef pMessaggioDaAggiornare As CMessaggio)

        If MainController.IsDebugging Then Stop

    End Sub

    ''' <summary>
    ''' The output files of every account whose file type equals pTipo are gathered across all
    ''' condomini, in response order, and merged into pPercorsoFile. For example, two condomini with
    ''' two and one matching accounts give three files.
    ''' </summary>
    Private Function DoMergeFilePoste(pRisposta As CBPIOLRisposta, pTipo As PosteBPIOLTipoDocumento, pPercorsoFile As String) As Boolean
        Dim mLista As List(Of String) = New List(Of String)
        For Each mCondominio As CBPIOLRispostaCondominio In pRisposta.Condomini
            For Each mCC As CBPIOLRispostaContoCorrente In mCondominio.ContiCorrenti
                If mCC.TipoFile = pTipo Then
                    mLista.Add(mCC.FileOutput)
                End If
            Next
        Next

        ' With no matching file nothing is written and the result is still True, so having no
        ' documents of this type is not a failure.
        If mLista.Count > 0 Then
            Return MergeFiles(mLista, pPercorsoFile)
        Else
            Return True
        End If

    End Function

    Public Sub ScaricaBancoPosta_DopoDownload(pDato As Object)
        ' pDato is the settings object passed when the download started. It also carries the last
        ' download response.
        Dim mImpostazioni As CFlussiTelematici_ImpostazioniDownloadBancoPosta = pDato
        If mImpostazioni.ApriCartellaDopoDownload Then
            If mImpostazioni.UltimaRispostaDownload.datoAggiuntivo IsNot Nothing Then
                Dim mRisposta As CBPIOLRisposta = mImpostazioni.UltimaRispostaDownload.datoAggiuntivo
                ' The folder opens only when the user asked for it and the response lists at least
                ' one condominium.
                If mRisposta.Condomini IsNot Nothing AndAlso mRisposta.Condomini.Count > 0 Then
                    MSShell_ApriCartella(mImpostazioni.PathDownload, AppWinStyle.NormalFocus)
                End If
            End If
        End If

    End Sub

#End Region

#Region "770"
    Private Sub mnuFiscali_RiepilogoCrediti_Click(sender As Object, e As EventArgs) Handles mnuFiscali_RiepilogoCrediti.Click
        ' The service is read first because its description goes into the label of the permission
        ' check.
        Dim mServizio As CGestoreServizi_Fiscale_770 = MainGestoreServizi.GetServizioPrincipale("770", True, False)
        If MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, "770", True, False, Nothing, True, "SERVIZIO " & mServizio.LinkTipo.Descrizione, False, False) Then
            Dim mCollCondomini As CPerCollection

            mCollCondomini = mServizio.GetCondominiConServizioAttivo
            If COLL_IsNotEmpty(mCollCondomini) Then
                Dim mFiltro As CPerListaFiltriSql = New CPerListaFiltriSql()
                ' The filter limits the selection to the ids of the condomini with an active
                ' service. For example, ids 4, 7 and 12 give "id in (4, 7, 12)".
                mFiltro.AggiungiFiltro("", "id", " in ", "(" & mCollCondomini.ListaValoriSeparati("Id", False, "", "", False, ", ") & ")", "", False, " AND ", "", "", Nothing, Nothing)

                Dim mCollSelezionati As CPerCollection = SelezionaCondomini(Nothing, Nothing, True, False, Nothing, mFiltro, Nothing, , False, False, True, Nothing)
                If COLL_IsNotEmpty(mCollSelezionati) Then
                    ' The default year is fixed in the code. A cancelled or non-numeric answer
                    ' ends the command without a message.
                    Dim mAnno As String = InputBox("Anno fiscale di riferimento", "RIEPILOGO CREDITI/COMPENSAZIONI", 2024)
                    If IsNumeric(mAnno) Then
                        Dim mAnnoFiscale As Integer = mAnno
                        Dim mListaMessaggi As List(Of CMessaggio) = New List(Of CMessaggio)
                        Dim mInvio As CFiscali_Invio_770 = New CFiscali_Invio_770 With {
                            .AnnoFiscale = mAnnoFiscale
                        }

                        ' The paid withholdings for the year and the selected condomini are turned
                        ' into models, with their details ordered by date.
                        Dim mRitenutePagate As CRitenutePagate = MainGestoreFiscali.GetRitenutePagate(mInvio.AnnoFiscale, mCollSelezionati)
                        mInvio.Modelli.AggiungiSottoCollezione(mRitenutePagate.InizializzaModelli(mRitenutePagate.GetDettagli(False, eTipoOrdinamento.eTO_Data)), True, False, False, True)

                        Dim mModello As CFiscali_Modello_770
                        Dim mTitolo As String

                        For Each mModello In mInvio.Modelli
                            mTitolo = mModello.LinkCondominio.CodiceFiscale & " - " & mModello.LinkCondominio.Nome

                            With mModello.GetTipologiaInvio()
                                Dim mCreditoAnnoPrecedente As Decimal = .CreditoAnnoPrecedente
                                Dim mVersamentoInEccesso As Decimal = .VersamentiInEccesso
                                Dim mCreditoUsatoF24_6782 As Decimal = .CreditoUsatoInF24_6782
                                Dim mCreditoUsatoF24_1628 As Decimal = .CreditoUsatoInF24_1628
                                ' The residual is the previous credit plus excess payments, minus
                                ' the credit used with code 6782 and with code 1628. For example,
                                ' 1000 + 200 - 700 - 300 = 200.
                                Dim mResiduo As Decimal = mCreditoAnnoPrecedente + mVersamentoInEccesso - mCreditoUsatoF24_6782 - mCreditoUsatoF24_1628
                                Dim mIcona As Image

                                ' A positive residual gets a warning icon, zero gets OK and a
                                ' negative residual gets an error. All five lines of one model
                                ' share this icon, so the 200 example shows five warnings.
                                If mResiduo > 0 Then
                                    mIcona = My.Resources.Lvw_Warning16
                                ElseIf mResiduo = 0 Then
                                    mIcona = My.Resources.Lvw_Ok16
                                Else
                                    mIcona = My.Resources.Lvw_Errore16
                                End If
                                ' Because & binds less tightly than -, the year is subtracted
                                ' before concatenation: fiscal year N prints as N-1 computed as a
                                ' number.
                                Dim mMess As CMessaggio = New CMessaggio(mIcona, "Credito dichiarazione anno " & mAnnoFiscale - 1 & ": " & FormattaValuta(mCreditoAnnoPrecedente, True, 0, " "), mTitolo, "", False)
                                mListaMessaggi.Add(mMess)

                                mMess = New CMessaggio(mIcona, "Credito usato in F24 (6782): " & FormattaValuta(mCreditoUsatoF24_6782, True, 0, " "), mTitolo, "", False)
                                mListaMessaggi.Add(mMess)

                                mMess = New CMessaggio(mIcona, "Credito usato in F24 (1628): " & FormattaValuta(mCreditoUsatoF24_1628, True, 0, " "), mTitolo, "", False)
                                mListaMessaggi.Add(mMess)

                                mMess = New CMessaggio(mIcona, "Versamenti in eccesso: " & FormattaValuta(mVersamentoInEccesso, True, 0, " "), mTitolo, "", False)
                                mListaMessaggi.Add(mMess)

                                mMess = New CMessaggio(mIcona, "Totale: " & FormattaValuta(mResiduo, True, 0, " "), mTitolo, "", False)
                                mListaMessaggi.Add(mMess)
                            End With
                        Next

                        ' The window collects all messages, grouped under titles made of tax code
                        ' and name.
                        Dim mForm As frmMessaggio = New frmMessaggio()
                        mForm.Carica(eTipoFrmMessaggio.Standard, mListaMessaggi, "RIEPILOGO CREDITI E COMPENSAZIONI", "", "Anno fiscale " & mAnnoFiscale, "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
                    End If
                End If

            Else
                ' This message covers only the case with no condominium that has an active
                ' service. An empty selection ends silently.
                MSMsgBox("Nessun condominio con servizio 770 attivo...", Nothing, MsgBoxStyle.Exclamation, Nothing)
            End If
        End If
    End Sub
#End Region

#Region "Seconda postazione, Menu su desktop - SmartSupport Dylog"

    Public Sub ApriSmartSupport()
        Dim mZendesk As Dylog.Zendesk.ZendeskManager = New Dylog.Zendesk.ZendeskManager

        Dim mOrganization_id As String = "0"
        Dim mPortaleSmartSupport As String = "https://portale.smartsupport.cloud"
        Dim mCognome As String
        Dim mNome As String

        Dim mEmailUtente As String
        ' The brand in the configuration picks a fixed support identity. Any other brand ends the
        ' method, after a break when running under a debugger.
        If gConfigurazioneVersione.File.Versione = eBrand.GeCoMAX Then
            mEmailUtente = "gecomaxuser@example.net"
            mCognome = "GecoMax"
            mNome = "Dylog"
        ElseIf gConfigurazioneVersione.File.Versione = eBrand.QuiCondominio Then
            mEmailUtente = "quicondominiouser@example.net"
            mCognome = "Qui Condominio"
            mNome = "Gartevia"
        Else
            If MainController.IsDebugging Then
                Stop
            End If
            Exit Sub
        End If

        Dim mEmailAmministratore As String = mOrganization_id
        Dim mUsername As String = mCognome & "_" & mEmailUtente

        Dim mCustomData As String() = {mUsername, mEmailAmministratore}


        ' The single sign-on URL is built from that fixed identity and passed to Process.Start,
        ' which opens it with the default handler.
        Dim url As String = mZendesk.GetSSOURL2(mEmailUtente, Nothing, Nothing, mPortaleSmartSupport, mNome, mCognome, mNome, mOrganization_id)
        System.Diagnostics.Process.Start(url)
    End Sub

    Private Sub mnuSmartSupportDylog_MenuAssistenza_Click(sender As Object, e As EventArgs) Handles mnuSmartSupportDylog_MenuAssistenza.Click
        ' Both menu entries open the same support portal.
        ApriSmartSupport()
    End Sub

    Private Sub frmMain_RightToLeftChanged(sender As Object, e As EventArgs) Handles Me.RightToLeftChanged

    End Sub

    Private Sub mnuSmartSupportDylog_MenuProdotto_Click(sender As Object, e As EventArgs) Handles mnuSmartSupportDylog_MenuProdotto.Click
        ApriSmartSupport()
    End Sub

#End Region

    Public Async Sub MD_Test(pLoghi As Boolean, pAlias As Boolean, pPhoneNumber As Boolean)
    End Sub
End Class
