' Builds and publishes the privacy-notice data for a set of condominiums, and prints the order
' form for the service. InviaDati asks for confirmation, then has CreaFilePrivacy write a
' pipe-separated file: one line per valid condominium, followed by one line per additional privacy
' responsible. It uploads that file either by a direct web request or through the launcher, and
' passes the site's reply to CGestoreServizi_ElaboraRisposta. Warnings, errors and outcomes all go
' to MainGestoreServizi.LOG, so failures are reported there rather than thrown.
Imports GecoCondomino.CGestoreServizi_Principale
Imports TalleRio.FunzioniEStampeBralaTix
Imports TalleRio.FunzioniFrameWorkMS
Imports TalleRio.FunzioniGlobali
Imports MessaggiTrayGeco
Imports TMaxCommon

Public Class CGestoreServizi_Privacy
    Inherits CGestoreServizi_Principale_Condominiale

    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Derives the export title from the requested action and builds the print options for the
    ''' studio from it. It then hands the report, options, this service and its reseller link to the
    ''' order form, which displays it.
    ''' </summary>
    Public Overrides Sub StampaModuloOrdine(ByVal pAzione As eGS_TipoOrdine)
        '
        Dim vReport As New rptGestoreServizi_ModuloOrdinePrivacy
        Dim vOpzioni As COpzioniStampa
        Dim mTitoloEsportazione As String = GetTitoloEsportazioneModuloOrdine(pAzione)
        '
        vOpzioni = Stampa_InizializzaOpzioni(vReport, MainInstaller.AnagraficaStudio.Id, Nothing, Nothing, mTitoloEsportazione.ToUpper(), "", "", Nothing, False)
        vOpzioni.SetTitoloEsportazione(mTitoloEsportazione)
        '
        Dim vFRM As New frmOS_Privacy_ModuloOrdine
        vFRM.Mostra(vOpzioni, vReport, Me, pAzione, Me.LinkRivenditore)
    End Sub

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        ' Elements of the "Dettagli" collection must be created as
        ' CGestoreServizi_Privacy_Condominio, because CreaFilePrivacy loops over them with that
        ' type and calls their parser methods.
        CType(vSender, CPerCollDetails).TrovaDalNome("Dettagli").ClasseElementi = GetType(CGestoreServizi_Privacy_Condominio)
    End Sub

    ''' <summary>
    ''' The only rule checked is that a privacy responsible is assigned. A failure is logged as a
    ''' warning prefixed with "name - fiscal code" and reported by returning False, not by an
    ''' exception.
    ''' </summary>
    Public Function ValidazioneCondominio(ByRef pCondominio As CCondominio) As Boolean
        Dim mRis As Boolean = True
        Dim mPrefissoMessaggi As String = pCondominio.Nome + " - " + pCondominio.CodiceFiscale
        '
        If Not AssignedAndSet(pCondominio.LinkResponsabilePrivacy) Then
            Dim mMsg As CMessaggio
            mMsg = New CMessaggio(My.Resources.Lvw_Warning16, mPrefissoMessaggi, " - indicare il responsabile del trattamento", mPrefissoMessaggi, False)
            MainGestoreServizi.LOG.Add(mMsg)
            mRis = False
        End If
        '
        Return mRis
    End Function

    Public Function InviaDati(ByRef pDettagli As CPerCollection) As Boolean
        Dim mRis As Boolean = False
        Dim mLegenda As String
        '
        mLegenda = MainGestoreServizi.GetCartella("", Me.LinkTipo.DescrizioneBreve) + "\parser.txt"
        '
        Dim mTitolo As String = ""
        If MSMsgBox("Si desidera aggiornare i dati relativi alle Informative Privacy pubblicate sul sito per " + Txt_SingolarePlurale(pDettagli.Count, "condominio", "condomini", "", True) + "?", Nothing, vbQuestion + vbYesNo, Nothing) = vbYes Then
            ' Passing a non-empty file name suppresses the save dialog, and False skips the
            ' open-folder prompt.
            mRis = CreaFilePrivacy(pDettagli, mLegenda, False)
            '
            If mRis Then
                Dim mMsg As CMessaggio
                Dim mRispostaSito As String
                '
                mRis = False
                Try
                    mRispostaSito = ""
                    ' Without the launcher, the file is posted straight to the site with the login
                    ' query string and a 300000 ms (five minute) timeout.
                    If Not gLauncherConnesso Then
                        Dim mURL As String = GetURL_InvioDati() + "?" + WEB_StringaLogin(Nothing)
                        mRispostaSito = WEBClient_UploadFile(mURL, mLegenda, MainGestoreServizi.LOG, "", 300000)
                    Else
                        ' Task.Run runs the async upload away from the calling thread's context
                        ' while .Result blocks until it ends. A failure surfaces as an exception
                        ' that the Catch below logs.
                        Dim mRispostaLauncher As CEsitoOperazione(Of CMessaggioRispostaUploadDatiPrivacy) = System.Threading.Tasks.Task.Run(Async Function() Await Launcher_Privacy_UploadDati(mLegenda)).Result
                        Launcher_MostraEsitoGlobale_Old(mRispostaLauncher, "Verifica stato fatture elettroniche", MainGestoreServizi.LOG, mTitolo, True)
                        '
                        If mRispostaLauncher.IsOk Then
                            ' If the launcher reports a failure, mRispostaSito stays empty and
                            ' that empty reply is what gets interpreted below.
                            mRispostaSito = mRispostaLauncher.GetdatoAggiuntivoTipizzato.RispostaUploadDatiPrivacy
                        End If
                    End If
                    '
                    Dim mEC As New CGestoreServizi_ElaboraRisposta
                    mTitolo = "Verifica aggiornamento sito"
                    Dim mRisposta As GS_ElaboraRisposta_CodiciErrore = mEC.LeggiRisposta(mRispostaSito, MainGestoreServizi.LOG, mTitolo, "Aggiornamento sito Privacy")
                    '
                    If mRisposta = GS_ElaboraRisposta_CodiciErrore.Ok Then
                        mMsg = New CMessaggio(My.Resources.Lvw_Ok16, "Dati aggiornati correttamente", mTitolo, "", False)
                        MainGestoreServizi.LOG.Add(mMsg)
                        mRis = True
                    End If
                Catch ex As Exception
                    mMsg = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, mTitolo, "", False)
                    MainGestoreServizi.LOG.Add(mMsg)
                End Try
            End If
        End If
        '
        Return mRis
    End Function

    Public Overrides Function Informazioni_GetURL() As String
        Return gConfigurazioneVersione.File.URL_SitoProdotto + "/privacy.php"
    End Function

    Public Function GetURL_InvioDati() As String
        Dim mRis As String
        Dim mBase As String = MainGestoreServizi.GetURLBase(True)
        ' When no base URL is configured, an empty string is returned instead of a partial path.
        If mBase <> "" Then
            mRis = mBase + "/servizi/privacy/script/parser.php"
        Else
            mRis = ""
        End If
        Return mRis
    End Function

    ''' <summary>
    ''' Replaces double quotes with single quotes in text sent to the site, e.g. Via "Roma" becomes
    ''' Via 'Roma'. Empty text is returned unchanged.
    ''' </summary>
    Public Function FixStringaPerSito(ByVal pTesto As String) As String
        Dim mRis As String = pTesto
        If pTesto <> "" Then
            mRis = pTesto.Replace("""", "'")
        End If
        Return mRis
    End Function

    ''' <summary>
    ''' Returns False if the dialog is cancelled, if any condominium fails validation, or if the
    ''' service cannot be used on this workstation. Lines are appended in UTF-8.
    ''' </summary>
    Public Function CreaFilePrivacy(ByRef pDettagli As CPerCollection, Optional ByVal pNomeFile As String = "", Optional ByVal pChiediApriCartella As Boolean = False) As Boolean
        Dim mRis As Boolean
        Dim mRigaSito As New List(Of String)
        Dim mRigaCompleta As String = ""
        Dim mEncoding As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()
        '
        Dim mTitolo As String
        Dim mProgresso As CProgressoOperazione
        Dim mPos As Integer
        Dim mPosResp As Integer
        Dim mOK As Boolean = True
        Dim mLogCreaSito As List(Of CMessaggio) = New List(Of CMessaggio)
        '
        If pNomeFile = "" Then
            Dim mFileDialog As SaveFileDialog = New SaveFileDialog
            mFileDialog.InitialDirectory = GetCartellaMyDocument()
            mFileDialog.Filter = "File privacy|*.pri|Tutti i files|*.*"
            mFileDialog.DefaultExt = "pri"
            mFileDialog.FileName = "Attivazione informativa"
            '
            If mFileDialog.ShowDialog() = DialogResult.OK Then
                pNomeFile = mFileDialog.FileName
            Else
                Return False
            End If
        End If
        '
        If My.Computer.FileSystem.FileExists(pNomeFile) Then
            My.Computer.FileSystem.DeleteFile(pNomeFile)
        End If
        '
        mProgresso = New CProgressoOperazione
        mPos = 0
        mTitolo = "Generazione dati "
        mProgresso.Inizializza(True, 0, pDettagli.Count, 1, False, Nothing, False, Nothing, ContentAlignment.MiddleCenter)
        mProgresso.Aggiorna(mPos, mTitolo, "")
        '
        For Each mDett As CGestoreServizi_Privacy_Condominio In pDettagli
            ' On each pass the shared log is copied into mLogCreaSito, and after the loop it is
            ' copied back to the shared log.
            LOG_CopiaInAltroLog(MainGestoreServizi.LOG, mLogCreaSito, True, False)
            ' A condominium not allowed on this workstation stops the whole loop. A validation
            ' failure only marks the result False and moves on, so later condominiums are still
            ' written.
            If MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, "PRI", True, False, mDett.LinkCondominio, True, "", False, False) Then
                If ValidazioneCondominio(mDett.LinkCondominio) Then
                    If AssignedAndSet(mDett.LinkCondominio.LinkResponsabilePrivacy) Then
                        ' The progress count only advances for condominiums actually written, so
                        ' it can end below pDettagli.Count.
                        mPos = mPos + 1
                        mProgresso.Aggiorna(mPos, mTitolo, mDett.LinkCondominio.SysDescrizioneBreve)
                        '
                        mRigaSito = mDett.CreaParser_Informativa()
                        ' The fields returned for the notice are joined with "|" and their quotes
                        ' are fixed before being appended as one line.
                        mRigaCompleta = FixStringaPerSito(Txt_CreaStringaSeparata("|", mRigaSito, " ", vbCrLf, " "))
                        My.Computer.FileSystem.WriteAllText(pNomeFile, mRigaCompleta, True, mEncoding)
                        '
                        mPosResp = 0
                        For Each mAltroResp As CAltriResponsabiliPrivacyCondominio In mDett.LinkCondominio.AltriResponsabiliPrivacy
                            mRigaSito = mDett.CreaParser_AltriResponsabili(mAltroResp, mPosResp)
                            mRigaCompleta = FixStringaPerSito(Txt_CreaStringaSeparata("|", mRigaSito, " ", vbCrLf, " "))
                            My.Computer.FileSystem.WriteAllText(pNomeFile, mRigaCompleta, True, mEncoding)
                            '
                            mPosResp = mPosResp + 1
                        Next
                    End If
                Else
                    mOK = False
                End If
            Else
                mOK = False
                Exit For
            End If
        Next
        mProgresso.Termina()
        LOG_CopiaInAltroLog(mLogCreaSito, MainGestoreServizi.LOG, True, False)
        '
        If mOK Then
            If pChiediApriCartella Then
                If MSMsgBox("Si desidera aprire la cartella in cui si è salvato il file?", Nothing, vbQuestion + vbYesNo, Nothing) = vbYes Then
                    MSShell_ApriCartella(My.Computer.FileSystem.GetParentPath(pNomeFile), AppWinStyle.NormalFocus)
                End If
            End If
        End If
        '
        mRis = mOK
        Return mRis
    End Function
End Class
