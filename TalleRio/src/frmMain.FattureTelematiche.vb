' Handles the main form's actions for downloading electronic invoices from several telematic
' services. It also holds handlers for the default condominium, the fiscal-year combo, the online
' site, supplier flow imports and tax certifications. Most IAF_GetGestore* functions build a
' gestore, or a collection of them, only when its service is enabled in the options or licensed on
' this workstation. IAF_GetGestoriDaElaborare puts these into one collection in a fixed order.
' IAF_Scarica takes such a collection, asks for the start date once through an aggregate gestore,
' and runs each gestore's download over that range. It merges suppliers, invoices and logs into
' the aggregate before showing the selection. Many menu and toolbar handlers just delegate to
' these functions or fire another menu item through PerformClick.
Imports TalleRio.FunzioniGlobali
Imports TalleRio.FunzioniFrameWorkMS
Imports TalleRio.FunzioniEStampeANACI
Imports TalleRio.FunzioniEStampeBralaTix
Imports TalleRio.Dicitura
Imports TalleRio.CMessaggio
Imports System.Windows.Forms.ToolStripMenuItem
Imports TalleRio.FunzioniGecoonline
Imports TalleRio.FunzioniGeCoOnlineSyncWS
Imports MSControls.CVoceToolbar

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Gestione Fatture Telematiche"

    ''' <summary>
    ''' Returns True only when the collection is not empty and the date dialog was confirmed, even
    ''' if no invoices were found. On an empty or Nothing collection it shows a warning unless
    ''' pIgnoraLogSeNessunDocumento is set. pVerificaServizio is passed unchanged to each gestore's
    ''' ScaricaDatiDisponibili.
    ''' </summary>
    Public Function IAF_Scarica(pGestori As CPerCollection, Optional pIgnoraLogSeNessunDocumento As Boolean = False, Optional pVerificaServizio As Boolean = True) As Boolean
        Dim str_Gruppo As String
        Dim cur_LOG As CMessaggio
        Dim gTest As CGestoreFattureTelematiche
        Dim gTmp As CGestoreFattureTelematiche
        Dim Nr As Integer
        Dim eTmpPartner As eFattureTelematiche_Partner = eFattureTelematiche_Partner.Non_Definito

        Dim isAnnullato As Boolean = False


        IAF_Scarica = False

        ' First pass works out one partner shared by all gestori. For example, two ADE gestori
        ' give ADE, while ADE plus Multidialogo gives Vari and the loop stops at the first
        ' mismatch.
        If COLL_IsNotEmpty(pGestori) Then
            For Each gTest In pGestori
                If eTmpPartner = eFattureTelematiche_Partner.Non_Definito Then
                    eTmpPartner = gTest.Partner
                ElseIf eTmpPartner <> gTest.Partner Then
                    eTmpPartner = eFattureTelematiche_Partner.Vari
                    Exit For
                End If
            Next

            ' The aggregate gTmp is the concrete subclass for the two special partners, otherwise
            ' a base gestore tagged with the computed partner. It only collects the results and
            ' drives the dialog, log and selection.
            If eTmpPartner = eFattureTelematiche_Partner.Documenti_Postali Then
                gTmp = New CFattureTelematiche_DocumentiPostali
            ElseIf eTmpPartner = eFattureTelematiche_Partner.Fatturazione_Elettronica Then
                gTmp = New CFattureTelematiche_FatturazioneElettronica
            Else
                gTmp = New CGestoreFattureTelematiche
                gTmp.Partner = eTmpPartner
            End If

            ' The download settings must point back at gTmp before the modal edit. The proposed
            ' start date comes from IAF_GetDataInizio for the shared partner.
            gTmp.LinkImpostazioniDownload.LinkGestore = gTmp
            gTmp.LinkImpostazioniDownload.DataInizio = IAF_GetDataInizio(gTmp.Partner)
            ' A cancelled dialog skips the whole download and leaves the result False.
            If Not gTmp.LinkImpostazioniDownload.RichiamaModificaModale(Nothing, Nothing) Then
                isAnnullato = True
            Else
                gTmp.DataInizio = gTmp.LinkImpostazioniDownload.DataInizio
            End If

            If Not isAnnullato Then

                Dim myAttesa As frmAttesa = New frmAttesa
                ' The end date is fixed here rather than asked in the dialog. Below, every gestore
                ' gets this same range.
                gTmp.DataFine = #12/31/9998#

                ' The log is set up with the whole collection before any download, so each
                ' gestore's messages can be copied into it afterwards.
                gTmp.InizializzaLog(gTmp, pGestori)

                For Each gTest In pGestori

                    myAttesa.Mostra("Verifica dati - " & gTest.GetRiferimentoGestore, "")

                    ' Each gestore's own range is overwritten with the aggregate's, so all sources
                    ' are queried over the same period.
                    gTest.DataInizio = gTmp.DataInizio
                    gTest.DataFine = gTmp.DataFine

                    ' Only ADE gestori take the "ignore SDI/TMAX" choice made in the settings
                    ' dialog; the flag set when the gestore was built is replaced here.
                    If TypeOf gTest Is CFattureTelematiche_ADE Then
                        DirectCast(gTest, CFattureTelematiche_ADE).PermettiIgnoraSDI_TMAX = gTmp.LinkImpostazioniDownload.ADE_IgnoraSDITMAX
                    End If

                    ' Results are merged only when the download reports success. The log copy and
                    ' the counts below run for every gestore, so failures still show up in the
                    ' log.
                    If gTest.ScaricaDatiDisponibili(Nothing, Nothing, "", pVerificaServizio) Then
                        ' The same supplier collection is merged into both FornitoriDaElaborare
                        ' and FornitoriDisponibili of the aggregate.
                        gTmp.FornitoriDaElaborare.AggiungiSottoCollezione(gTest.FornitoriDisponibili, True, False, False, False)
                        gTmp.FornitoriDisponibili.AggiungiSottoCollezione(gTest.FornitoriDisponibili, True, False, False, False)
                        gTmp.FattureDisponibili.AggiungiSottoCollezione(gTest.FattureDisponibili, True, False, False, False)
                    End If

                    LOG_CopiaInAltroLog(gTest.LOG, gTmp.LOG, False, False)

                    ' For each gestore with already-registered documents, one summary log entry is
                    ' added. It carries the count in its text and the collection itself in TAG,
                    ' under the data-initialisation group.
                    Nr = gTest.FattureGiàRegistrate.Count
                    If Nr > 0 Then
                        str_Gruppo = gTest.GetRiferimentoGestore & " - documenti già contabilizzati: " & Nr
                        cur_LOG = New CMessaggio(My.Resources.Lvw_OkParziale16, str_Gruppo, gTmp.GetGruppoLogInizializzaDati(), "", False)
                        cur_LOG.Categoria = eCategoriaMessaggioLog.EFATT_DocumentoGiàRegistrato
                        cur_LOG.TAG = gTest.FattureGiàRegistrate
                        gTmp.LOG.Add(cur_LOG)
                    End If

                    ' Same pattern for ignored documents, with its own category so the two groups
                    ' stay apart in the log.
                    Nr = gTest.FattureIgnorate.Count
                    If Nr > 0 Then
                        str_Gruppo = gTest.GetRiferimentoGestore & " - documenti ignorati: " & Nr
                        cur_LOG = New CMessaggio(My.Resources.Lvw_OkParziale16, str_Gruppo, gTmp.GetGruppoLogInizializzaDati(), "", False)
                        cur_LOG.Categoria = eCategoriaMessaggioLog.EFATT_DocumentoIgnorato
                        cur_LOG.TAG = gTest.FattureIgnorate
                        gTmp.LOG.Add(cur_LOG)
                    End If

                Next

                ' Duplicates are removed only after every gestore has been merged, since several
                ' sources can return the same invoice.
                gTmp.RimuoviDuplicatiDaFattureDisponibili()

                myAttesa.Close()
                myAttesa = Nothing

                ' The selection window opens only if the status display returns True.
                If gTmp.MostraStatoFattureDisponibili("") Then
                    gTmp.ApriSelezioneFattureDaElaborare("", False)
                End If

                IAF_Scarica = True

            End If  'isAnnullato

        Else
            If Not pIgnoraLogSeNessunDocumento Then
                MSMsgBox("Non sono ancora stati configurati e/o attivati i servizi di Importazione Automatica Fatture e Pagamenti", Nothing, MsgBoxStyle.Exclamation, Nothing)
            End If
        End If

    End Function

    ''' <summary>
    ''' Wraps files picked by hand into a collection holding a single electronic-invoice gestore,
    ''' ready for IAF_Scarica. Returns Nothing when pFiles is Nothing; an empty array still yields a
    ''' one-gestore collection.
    ''' </summary>
    Public Function IAF_FatturaElettronica_ImportaFiles(pFiles() As String) As CPerCollection

        If pFiles IsNot Nothing Then
            Dim gemae As New CPerCollection(GetType(CFattureTelematiche_FatturazioneElettronica), Nothing, Nothing)
            Dim cur_Gestore As New CFattureTelematiche_FatturazioneElettronica
            cur_Gestore.AggiungiFilesManuale(pFiles)
            gemae.AggiungiNuovo(cur_Gestore, -1, Nothing, True, Nothing, True)

            Return gemae
        End If

    End Function

    ''' <summary>
    ''' Builds the collection for the cumulative download. It starts with gestori loaded from the
    ''' database, then adds Energrid, GeCo online and Multidialogo (only when that service is
    ''' usable), then ADE unless excluded, and TMAX last. Each optional gestore is added only when
    ''' its factory returns one.
    ''' </summary>
    Public Function IAF_GetGestoriDaElaborare(Optional pUsaIAF As Boolean = True, Optional pEscludiADE As Boolean = False) As CPerCollection
        Dim cur_gestore As CGestoreFattureTelematiche
        Dim gTMAX As CFattureTelematiche_FatturazioneElettronica
        IAF_GetGestoriDaElaborare = New CPerCollection(True, Me, FunzioniEStampeBralaTix.MainDB)
        IAF_GetGestoriDaElaborare.CaricaElementi(GetType(CGestoreFattureTelematiche), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)

        cur_gestore = IAF_GetGestoreDaElaborare_Energrid(pUsaIAF)
        If cur_gestore IsNot Nothing Then IAF_GetGestoriDaElaborare.AggiungiNuovo(cur_gestore, -1, Nothing, True, Nothing, True)

        cur_gestore = IAF_GetGestoreDaElaborare_Geecoonline()
        If cur_gestore IsNot Nothing Then IAF_GetGestoriDaElaborare.AggiungiNuovo(cur_gestore, -1, Nothing, True, Nothing, True)

        If MainPostalizzazione.IsServizioMultidialogoUsabile() Then
            IAF_GetGestoriDaElaborare.AggiungiSottoCollezione(IAF_GetGestoriDaElaborare_Multidialogo(), True, False, False, True)
        End If

        ' TMAX is resolved before ADE because whether a TMAX gestore exists decides if ADE may
        ' ignore SDI/TMAX invoices. It is still appended after ADE.
        gTMAX = IAF_GetGestoreDaElaborare_TMAX(True, True)

        If Not pEscludiADE Then
            cur_gestore = IAF_GetGestoreDaElaborare_ADE(False, gTMAX IsNot Nothing, True)
            If cur_gestore IsNot Nothing Then IAF_GetGestoriDaElaborare.AggiungiNuovo(cur_gestore, -1, Nothing, True, Nothing, True)
        End If

        If gTMAX IsNot Nothing Then
            IAF_GetGestoriDaElaborare.AggiungiNuovo(gTMAX, -1, Nothing, True, Nothing, True)
        End If

    End Function

    ''' <summary>
    ''' Returns a GeCo online gestore only if the service is usable and invoice import is switched
    ''' on in the program settings; otherwise the function returns Nothing.
    ''' </summary>
    Public Function IAF_GetGestoreDaElaborare_Geecoonline() As CFattureTelematiche_Gecoonline
        Dim cur_Servizio As CGestoreServizi_GeCoonline = MainGecoonline().Servizio

        If cur_Servizio.IsUsabile(Nothing, True, "") AndAlso MainGecoonline().ImpostazioniProgramma.AttivaImportaFatture Then
            Return New CFattureTelematiche_Gecoonline
        End If
    End Function
    ''' <summary>
    ''' With pControllaAttivazioneServizioDaOpzioni False the option check is skipped, but both
    ''' licence checks for "ADE" and "ADEFT" must pass on this workstation. Otherwise the result is
    ''' Nothing.
    ''' </summary>
    Public Function IAF_GetGestoreDaElaborare_ADE(pMostraAvvisoLicenza As Boolean, pPermetti_Ignora_SDI_TMAX As Boolean, pControllaAttivazioneServizioDaOpzioni As Boolean) As CFattureTelematiche_ADE
        Dim cur_Gestore As New CFattureTelematiche_ADE

        ' The gestore is created before the checks because its own service settings supply the
        ' activation flag.
        If (Not pControllaAttivazioneServizioDaOpzioni) OrElse cur_Gestore.LinkImpostazioniServizio.Attiva_ServizioADE Then
            If MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, "ADE", pMostraAvvisoLicenza, False, Nothing, False, "", False, False) _
                AndAlso MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, "ADEFT", pMostraAvvisoLicenza, False, Nothing, False, "", False, False) Then
                cur_Gestore.PermettiIgnoraSDI_TMAX = pPermetti_Ignora_SDI_TMAX
                Return cur_Gestore
            End If
        End If

    End Function
    ''' <summary>
    ''' Same scheme as the ADE factory, with the TMAX activation flag and the single "EFATT"
    ''' licence; returns Nothing when either check fails.
    ''' </summary>
    Public Function IAF_GetGestoreDaElaborare_TMAX(pMostraAvvisoLicenza As Boolean, pControllaAttivazioneServizioDaOpzioni As Boolean) As CFattureTelematiche_FatturazioneElettronica
        Dim cur_Gestore As New CFattureTelematiche_FatturazioneElettronica

        If (Not pControllaAttivazioneServizioDaOpzioni) OrElse cur_Gestore.LinkImpostazioniServizio.Attiva_ServizioTMAX Then
            If MainGestoreServizi().PuòUsareServizioSuQuestaPostazione(False, "EFATT", pMostraAvvisoLicenza, False, Nothing, False, "", False, False) Then
                Return cur_Gestore
            End If
        End If

    End Function
    Public Function IAF_GetGestoreDaElaborare_Energrid(Optional pUsaIAF As Boolean = True) As CFattureTelematiche_Energrid
        Return Nothing

    End Function
    Public Function IAF_GetGestoreDaElaborare_DocumentiPostali() As CFattureTelematiche_DocumentiPostali
        Return New CFattureTelematiche_DocumentiPostali
    End Function
    ''' <summary>
    ''' Starts from the gestori loaded from the database, then adds one Multidialogo gestore per
    ''' eligible licence, and only when Multidialogo is active in the program settings.
    ''' </summary>
    Public Function IAF_GetGestoriDaElaborare_Multidialogo() As CPerCollection
        IAF_GetGestoriDaElaborare_Multidialogo = New CPerCollection(True, Me, FunzioniEStampeBralaTix.MainDB)
        IAF_GetGestoriDaElaborare_Multidialogo.CaricaElementi(GetType(CGestoreFattureTelematiche), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)

        Dim cur_Impostazioni As New CFattureTelematiche_ImpostazioniPC
        Dim cur_Licenza As CMultidialogo_Licenza = cur_Impostazioni.LinkLicenza

        ' This first instance is used only to read the program-level settings; each licence gets a
        ' new gestore inside the loop.
        Dim cur_Gestore As New CFattureTelematiche_Multidialogo

        If cur_Gestore.LinkImpostazioniMultidialogo_Programma.Attiva Then
            For Each cur_Licenza In MainPostalizzazione.Licenze

                ' A licence qualifies when it belongs to the Multidialogo service provider and is
                ' not a test-server licence.
                If cur_Licenza.LinkFornitoreServizio Is MainPostalizzazione.GetCatalogoFornitoreServizioMD Then
                    If Not cur_Licenza.ServerTest Then
                        ' If this PC has no licence set, every qualifying licence gets a gestore.
                        ' Otherwise only the one whose Id matches the PC's licence does.
                        If Not AssignedAndSet(cur_Impostazioni.LinkLicenza) OrElse cur_Licenza.Id = cur_Impostazioni.LinkLicenza.Id Then

                            cur_Gestore = New CFattureTelematiche_Multidialogo
                            cur_Gestore.LinkLicenza = cur_Licenza

                            IAF_GetGestoriDaElaborare_Multidialogo.AggiungiNuovo(cur_Gestore, -1, Nothing, True, Nothing, True)

                        End If

                    End If

                End If

            Next

        End If

    End Function


    Private Sub mnuIAF_ScaricaTutti_Click(sender As Object, e As EventArgs) Handles mnuIAF_ScaricaTutti.Click

        ' Full download over every configured source, ADE included, with the warning shown when
        ' nothing is configured.
        IAF_Scarica(IAF_GetGestoriDaElaborare(True, False), False, True)

    End Sub

    Private Sub mnuIAF_Multidialogo_Scarica_Click(sender As Object, e As EventArgs) Handles mnuIAF_Multidialogo_Scarica.Click
        ' Downloads from Multidialogo only; the collection may still hold database-loaded gestori,
        ' as built by IAF_GetGestoriDaElaborare_Multidialogo.
        Dim gemae As CPerCollection = IAF_GetGestoriDaElaborare_Multidialogo()

        IAF_Scarica(gemae, False, True)

    End Sub

    Private Sub mnuIAF_ImpostazioniPC_Click(sender As Object, e As EventArgs) Handles mnuIAF_ImpostazioniPC.Click

        Dim cur_Impostazioni As New CFattureTelematiche_ImpostazioniPC
        cur_Impostazioni.RichiamaModifica(sender, Nothing)

    End Sub
    Private Sub mnuMultidialogo_AccediAlsito_Click(sender As Object, e As EventArgs) Handles mnuMultidialogo_AccediAlsito.Click
        ' Autologin runs only if the user picks a licence in the combo; cancelling does nothing.
        Dim cur_Licenza As CMultidialogo_Licenza = ChiediConCombo_LicenzaMultidialogo(MainPostalizzazione.GetDicituraServizio, "Accesso al sito", "Selezionare la licenza con cui accedere al sito", "Multidialogo_AccediAlSito")
        If AssignedAndSet(cur_Licenza) Then
            cur_Licenza.DoAutologin()
        End If


    End Sub

    Private Sub mnuIAF_Informazioni_Click(sender As Object, e As EventArgs) Handles mnuIAF_Informazioni.Click
        ' Opens the guide PDF expected in the application's install folder.
        MSShell_ApriFile(My.Application.Info.DirectoryPath & "\Importazione automatica fatture (IAF).pdf", AppWinStyle.NormalFocus)
    End Sub
#End Region

    Private Sub cmdPatrimoniale_Click(sender As Object, e As EventArgs) Handles cmdPatrimoniale.Click
        Me.mnuPatrimoniale.PerformClick()

    End Sub

    ''' <summary>
    ''' Activating no child and then the same child again before the menu drops down makes the form
    ''' rebuild the MDI window list, so it reflects the current children.
    ''' </summary>
    Private Sub WindowsMenu_DropDownOpening(sender As Object, e As EventArgs) Handles WindowsMenu.DropDownOpening
        If Me.ActiveMdiChild IsNot Nothing Then

            Dim active As Form = Me.ActiveMdiChild

            Me.ActivateMdiChild(Nothing)
            Me.ActivateMdiChild(active)

        End If
    End Sub

    Private Sub mnuGecoonline_Notizie_Click(sender As Object, e As EventArgs) Handles mnuGecoonline_Notizie.Click

        ' The news list opens filtered to the last six months.
        Dim cur_Notizie As New CGecoonline_Notizie
        cur_Notizie.DataInizio = Today.Date.AddMonths(-6)
        cur_Notizie.RichiamaModifica(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Last model type chosen in ApriSpeedyHelp, kept for the form's lifetime and proposed as the
    ''' default next time.
    ''' </summary>
    Private mUltimoTipoSpeedyHelp As CCatalogo
    ''' <summary>
    ''' With pApriNuovaScheda True it creates a notice model for a condominium. It uses the default
    ''' condominium, or asks for one if none is set, and does nothing if none is chosen. With False
    ''' it opens the list of models from one year back.
    ''' </summary>
    Public Sub ApriSpeedyHelp(pApriNuovaScheda As Boolean)
        Dim cur_Condominio As CCondominio = gCondominioDefault

        If pApriNuovaScheda Then
            If Not AssignedAndSet(cur_Condominio) Then
                cur_Condominio = SelezionaCondominio(Me, Nothing, True, Nothing, eTipoSceltaCollection.NonDefinito, True)
            End If

            If AssignedAndSet(cur_Condominio) Then

                Dim cur_Scheda As New CModelloAvviso
                Dim Frm As New frmChiediConCombo

                ' Cancelling the type choice leaves LinkTipo unset, so no form opens and the
                ' remembered type is kept.
                cur_Scheda.LinkTipo = Frm.Mostra("Tipo", "Selezionare il tipo", "Tipo di modello", MainDB.TrovaCollezioneGlobale("TipiModelliAvvisi"), mUltimoTipoSpeedyHelp, "Sys_Long_Desc", "", False, 0, Nothing)

                If AssignedAndSet(cur_Scheda.LinkTipo) Then

                    mUltimoTipoSpeedyHelp = cur_Scheda.LinkTipo

                    cur_Scheda.LinkCondominio = cur_Condominio

                    cur_Scheda.RichiamaModifica(Nothing, Nothing)
                End If


            End If
        Else
            Dim cur_Oggetto As New CModelliAvvisi
            cur_Oggetto.DataInizio = Today.Date.AddYears(-1)
            cur_Oggetto.RichiamaModifica(Nothing, Nothing)
        End If
    End Sub

    Private Sub mnuModelliAvvisi_Click(sender As Object, e As EventArgs) Handles mnuModelliAvvisi.Click
        ApriSpeedyHelp(False)
    End Sub

    Private Sub cmdModelliAvvisi_Click(sender As Object, e As EventArgs) Handles cmdModelliAvvisi.Click
        ApriSpeedyHelp(True)
    End Sub

    Private Sub mnuIAF_Energrid_ImpostazioniGenerali_Click(sender As Object, e As EventArgs) Handles mnuIAF_Energrid_ImpostazioniGenerali.Click
        Dim cur_Impostazioni As New CFattureTelematiche_Energrid_ImpostazioniGlobali
        cur_Impostazioni.RichiamaModificaModale(Me, Nothing)

    End Sub

    Private Sub mnuIAF_Energrid_Scarica_Click(sender As Object, e As EventArgs) Handles mnuIAF_Energrid_Scarica.Click

        IAF_Scarica(CType(IAF_GetGestoreDaElaborare_Energrid(True), CGestoreFattureTelematiche), False, True)

    End Sub

    Private Sub cmdIAF_Click(sender As Object, e As EventArgs) Handles cmdIAF.Click
        Me.mnuIAF_ScaricaTutti.PerformClick()
    End Sub

    Private Sub mnuIAF_Click(sender As Object, e As EventArgs)

    End Sub


    Private Sub cmdScaricaEnergrid_Click(sender As Object, e As EventArgs) Handles cmdScaricaEnergrid.Click
        Me.mnuImportaEnergrid.PerformClick()

    End Sub

    ''' <summary>
    ''' Each flow import follows the same order: check the requirements, import the file, then post
    ''' the invoices only if the import succeeded.
    ''' </summary>
    Private Sub mnuImportaDuferco_Click(sender As Object, e As EventArgs) Handles mnuImportaDuferco.Click
        Dim GestoreFlusso As New CFlussoFatture

        GestoreFlusso.CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.DUFERCO

        If GestoreFlusso.VerificaRequisitiFlusso Then
            If GestoreFlusso.ImportaFile(Me, "") Then
                GestoreFlusso.Contabilizza()
            End If
        End If


    End Sub

    Private Sub mnuIAF_Energrid_ImportaFile_Click(sender As Object, e As EventArgs) Handles mnuIAF_Energrid_ImportaFile.Click
        Dim GestoreFatture As CFattureTelematiche_Energrid = IAF_GetGestoreDaElaborare_Energrid(False)

        If GestoreFatture IsNot Nothing Then

            ' An empty file name means the user cancelled the dialog, and nothing is imported.
            Dim NomeFile As String = GestoreFatture.SelezionaFileFatture("Flussi|*.csv")
            If NomeFile <> "" Then
                GestoreFatture.FileDaImportare = NomeFile

                IAF_Scarica(CType(GestoreFatture, CGestoreFattureTelematiche), False, True)
            End If
        End If


    End Sub
    ''' <summary>
    ''' Online-site commands are enabled only when the GeCo licence is not a demo and the
    ''' old-version parameter is off. Button visibility depends on the version configuration
    ''' instead, so a button can be visible but disabled.
    ''' </summary>
    Public Sub AggiornaStatoGecoonline()
        Dim Condizione As Boolean

        Condizione = Not MainGestoreServizi.GetLicenzaGeCo().IsLicenzaDemo
        Dim cur_NonUsareNativa As Boolean = GetParametroProgramma("ModuloOnline", "UsaVecchiaVersione", True, "", "").ValoreBooleano

        cmdGeCoonline_InviaRicevi.Enabled = Condizione AndAlso Not cur_NonUsareNativa
        cmdGecoonline_Ricevi.Enabled = Condizione AndAlso Not cur_NonUsareNativa


        Dim Condizione2 = gConfigurazioneVersione.IsSitoCondominialeVisibile
        cmdGeCoonline_InviaRicevi.Visible = Condizione2
        cmdGecoonline_Ricevi.Visible = Condizione2

        mnuGecoonline_InviaRicevi.Enabled = Condizione AndAlso Not cur_NonUsareNativa
        mnuGecoonline_Ricevi.Enabled = Condizione AndAlso Not cur_NonUsareNativa
        mnuGecoonline_AccountOnline.Enabled = Condizione AndAlso Not cur_NonUsareNativa
        mnuGecoonline_EntraComeAmministratore.Enabled = Condizione AndAlso Not cur_NonUsareNativa
        mnuGecoonline_Notizie.Enabled = Condizione AndAlso Not cur_NonUsareNativa
        mnuGecoonline_OpzioniProgramma.Enabled = Condizione AndAlso Not cur_NonUsareNativa
        mnuGecoonline_ImportaDocumentiDaVecchioSito.Enabled = Condizione AndAlso Not cur_NonUsareNativa
        mnuGecoonline_ImportaNotizieDaVecchioSito.Enabled = Condizione AndAlso Not cur_NonUsareNativa
        mnuGecoonline_Documenti.Enabled = Condizione AndAlso Not cur_NonUsareNativa
    End Sub
    ''' <summary>
    ''' Visibility depends on the version configuration. The cumulative-download button also
    ''' requires MostraScaricoCumulativo, and the two per-service buttons require their service to
    ''' be activated in the settings.
    ''' </summary>
    Public Sub AggiornaStatoIAF()
        Dim cur_Servizio As New CFattureTelematiche_FattureElettroniche_ImpostazioniServizio

        Dim IsLicenzaDemo As Boolean = MainGestoreServizi.GetLicenzaGeCo().IsLicenzaDemo
        Dim Servizio_ADEFT As CGestoreServizio = MainGestoreServizi.GetServizioPrincipale_Condominiale("ADEFT", True, False)
        Dim Servizio_EFATT As CGestoreServizio = MainGestoreServizi.GetServizioPrincipale_Condominiale("EFATT", True, False)

        Dim Condizione As Boolean = gConfigurazioneVersione.IsEFattVisibile

        ToolStripMenuItem60.Visible = Condizione
        mnuIAF_FattureElettroniche_ImpostazioniGenerali.Visible = Condizione

        cmdIAF.Visible = Condizione AndAlso cur_Servizio.MostraScaricoCumulativo
        mnuIAF_ScaricaTutti.Visible = Condizione

        ToolStripMenuItem60.Visible = Condizione

        cmdIAF_DALRINIX.Visible = Condizione AndAlso cur_Servizio.Attiva_ServizioTMAX
        cmdIAF_ADE.Visible = Condizione AndAlso cur_Servizio.Attiva_ServizioADE

    End Sub

    Private Sub mnuGecoonline_Documenti_Click(sender As Object, e As EventArgs) Handles mnuGecoonline_Documenti.Click
        Dim cur_Documenti As New CGecoonline_Documenti

        ' Documents open filtered to the last six months, like the news list.
        cur_Documenti.DataInizio = Today.Date.AddMonths(-6)

        cur_Documenti.RichiamaModifica(Nothing, Nothing)


    End Sub

    Private Sub mnuAllegati_SpostaFileInCartellaStandard_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub cmdRegistroContabilità_Click(sender As Object, e As EventArgs) Handles cmdRegistroContabilità.Click
        Me.mnuRegistroContabilità.PerformClick()
    End Sub

    Private Sub mnuIAF_Energrid_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub mnuCertificazioneSpeseStraordinarie_Click(sender As Object, e As EventArgs) Handles mnuCertificazioneSpeseStraordinarie.Click
        Dim scheda As New CCertificazioneSpeseStraordinarie
        scheda.AnnoFiscale = 2024
        scheda.RichiamaModifica(Nothing, Nothing)
    End Sub

    Private Sub mnuCertificazioneSpeseStraordinarie_ServizioTelematico_RichiediDati_Click(sender As Object, e As EventArgs) Handles mnuCertificazioneSpeseStraordinarie_ServizioTelematico_RichiediDati.Click
        Dim cur_certificazione As New CCertificazioneSpeseStraordinarie

        ' Work starts only if the certification could be initialised for checking.
        If CertificazioneStraordinaria_InizializzaPerVerifica(Me, cur_certificazione, True) Then

            Dim cur_Immobili As CPerCollection
            ' Yes takes the units already involved in the expense split; No lets the user choose
            ' them. The request is printed only if at least one unit results.
            If MSMsgBox("Si desidera limitare la richiesta dei dati alle unità immobiliari attualmente coinvolte nella ripartizione delle spese?" & vbCrLf & vbCrLf &
                        "Scegliere ""NO"" per selezionare manualmente le unità immobiliari...", Nothing, MsgBoxStyle.Question + MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.Yes Then

                cur_Immobili = cur_certificazione.CertificazioneTelematica.GetUnitàImmobiliari()
            Else
                cur_Immobili = SelezionaUnitàImmobiliari(Me, Nothing, cur_certificazione.Condomini, Nothing, True, "", eTipoSceltaCollection.NonDefinito)

            End If

            If cur_Immobili IsNot Nothing AndAlso cur_Immobili.Count > 0 Then
                cur_certificazione.StampaRichiestaDatiMancanti(Me, cur_Immobili)
            End If

        End If

    End Sub

    Private Sub mnuCertificazioneSpeseStraordinarie_Verifica_Click(sender As Object, e As EventArgs) Handles mnuCertificazioneSpeseStraordinarie_Verifica.Click
        Dim cur_certificazione As New CCertificazioneSpeseStraordinarie

        ' Runs the telematic send check, then shows its log, only after the certification has been
        ' initialised.
        If CertificazioneStraordinaria_InizializzaPerVerifica(Me, cur_certificazione, True) Then

            cur_certificazione.CertificazioneTelematica.VerificaInvioTelematico(Nothing, False, True, False)

            cur_certificazione.CertificazioneTelematica.MostraLog_VerificaDatiInvio(False)

        End If
    End Sub

    Private Sub mnuFiscali_Opzioni_Click(sender As Object, e As EventArgs) Handles mnuFiscali_Opzioni.Click
        ' Settings are reloaded before editing, so the form shows the stored values.
        MainFiscali_ImpostazioniGlobali().Carica(, Nothing, Nothing, False)

        MainFiscali_ImpostazioniGlobali().RichiamaModifica(sender, Nothing)
    End Sub

    Private Sub mnuServizioTelematico770_old_Click(sender As Object, e As EventArgs)
        MainGestoreServizi().ApriFormLicenzaServizio("770")

    End Sub

    Private Sub mnuImportaEnergrid_Click(sender As Object, e As EventArgs) Handles mnuImportaEnergrid.Click
        Dim GestoreFlusso As New CFlussoFatture

        GestoreFlusso.CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.ENERGRID

        If GestoreFlusso.VerificaRequisitiFlusso Then
            If GestoreFlusso.ImportaFile(Me, "") Then
                GestoreFlusso.Contabilizza()
            End If
        End If


    End Sub

    Private Sub mnuCLPC_StatisticheFileTelematici_Click(sender As Object, e As EventArgs) Handles mnuCLPC_StatisticheFileTelematici.Click
        Dim cur_Dialog As New OpenFileDialog

        cur_Dialog.Multiselect = True
        cur_Dialog.Filter = "File Telematici CLPC|*.TCdm;*.Cdm"

        ' All selected files are copied into a list. The details question defaults to No, so Enter
        ' computes totals only.
        If cur_Dialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim cur_file As String
            Dim cur_Files As New List(Of String)

            For Each cur_file In cur_Dialog.FileNames
                cur_Files.Add(cur_file)
            Next

            If cur_Files.Count > 0 Then
                Dim cur_Dettaglio As Boolean = MSMsgBox("Calcolo anche i dettagli dei singoli condomini?", "", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, Nothing) = MsgBoxResult.Yes

                Dim calcolatore As New CCertificazioneSpeseStraordinarie_Telematica_Statistiche
                calcolatore.ElaboraStatistiche(cur_Files, cur_Dettaglio)
            End If

        End If

    End Sub

    Private Sub mnuGecoonline_ImportaDocumentiDaVecchioSito_Click(sender As Object, e As EventArgs) Handles mnuGecoonline_ImportaDocumentiDaVecchioSito.Click
        Dim Frm As New frmChiediData
        ' If no date is given, cur_Data stays at the default Date. The exclusion clause is then
        ' left out of the question, and the same value is passed to the transfer.
        Dim cur_Data As Date = Frm.Mostra("Importazione documenti da vecchio sito", "Criteri di importazione", "Importare documenti con data superiore o uguale a:", Nothing, False, False)

        Dim cur_Messaggio As String = "Si desidera trasferire nel nuovo sito condominiale i documenti presenti sulla vecchia versione del sito"
        If cur_Data <> Nothing Then cur_Messaggio &= " escludendo i documenti con data precedente al " & FormattaData(cur_Data, eTipoFormatoData.eTFD_Italiano)
        cur_Messaggio &= "?"

        If MSMsgBox(cur_Messaggio, Nothing, MsgBoxStyle.Question + MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.Yes Then
            MainGecoonline().TravasaDocumentiDaVecchioGecoonline(cur_Data)
        End If
    End Sub

    Private Sub mnuImportaSIMECOM_Click(sender As Object, e As EventArgs) Handles mnuImportaSIMECOM.Click
        Dim GestoreFlusso As New CFlussoFatture

        GestoreFlusso.CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.SIMECOM

        If GestoreFlusso.VerificaRequisitiFlusso Then
            If GestoreFlusso.ImportaFile(Me, "") Then
                GestoreFlusso.Contabilizza()
            End If
        End If

    End Sub

    Private Sub txtCodiceCondominio_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' The fiscal-year combo follows whether a default condominium is set. The reset button follows
    ''' the code text box instead. cmdAnnullaEsercizio is only disabled here, never re-enabled.
    ''' </summary>
    Public Sub AggiornaLblCondominio()
        Dim ExCondominio As Boolean

        ExCondominio = AssignedAndSet(gCondominioDefault)

        cmbEsercizi.Enabled = ExCondominio

        cmdResetCondominioDefault.Enabled = txtCodiceCondominio.Text <> ""

        If ExCondominio Then
            lblCondominio.Text = gCondominioDefault.Nome
        Else
            lblCondominio.Text = "Nessun condominio"
            cmdAnnullaEsercizio.Enabled = False
        End If

        AggiornaLblCondominioDefault()

    End Sub

    ''' <summary>
    ''' Only the code text box is set here from the chosen condominium. Cancelling the selection
    ''' leaves it unchanged.
    ''' </summary>
    Public Sub ChiediCondominioDefault()
        Dim cur_Condominio As CCondominio = SelezionaCondominio(Me, Nothing, False, Nothing, eTipoSceltaCollection.Condominio_Default, True)

        If cur_Condominio IsNot Nothing Then
            txtCodiceCondominio.Text = cur_Condominio.Codice
        End If
    End Sub

    Private Sub txtCodiceCondominio_KeyUp(sender As Object, e As KeyEventArgs) Handles txtCodiceCondominio.KeyUp
        If e.KeyCode = Keys.Enter Then
            ChiediCondominioDefault()
        End If


    End Sub

    ''' <summary>
    ''' Loads the active fiscal years of the default condominium, newest end date first. With no
    ''' default condominium the filter uses Id 0.
    ''' </summary>
    Public Sub CaricaCmbEsercizi()

        Dim cur_IdCondominioDefault As Integer = 0

        If AssignedAndSet(gCondominioDefault) Then
            cur_IdCondominioDefault = gCondominioDefault.Id
        End If

        'Esercizi

        Dim cur_Esercizi As New CPerCollection(True, Me, MainDB)

        cur_Esercizi.CaricaElementi(GetType(CEsercizio), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)

        cur_Esercizi.ListaCondizioni.AggiungiFiltro("", "Id_Condominio", " = ", CStr(cur_IdCondominioDefault), "", False, " AND ", "", "", Nothing, Nothing)
        cur_Esercizi.ListaCondizioni.AggiungiFiltro("", "Attivo", " = ", MainDB.SqlString("S"), "", False, " AND ", "", "", Nothing, Nothing)
        cur_Esercizi.ListaOrdinamenti.Add("Data_Fine DESC")

        cur_Esercizi.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

        cmbEsercizi.Items.Clear()
        ' The default fiscal year is cleared on every reload. The combo picks the first item by
        ' itself only when exactly one year is loaded; otherwise the user must choose.
        gEsercizioDefault = Nothing
        Dim cur_item As CCmbItem
        Dim cur_Esercizio As CEsercizio
        Dim str_NomeCombo As String
        For Each cur_Esercizio In cur_Esercizi
            cur_Esercizio.CalcolaNomePerCombo(str_NomeCombo)
            cur_item = New CCmbItem(str_NomeCombo, CStr(cur_Esercizio.Id), cur_Esercizio, False)
            cmbEsercizi.Items.Add(cur_item)
        Next

        If cmbEsercizi.Items.Count = 1 Then
            cmbEsercizi.SelectedIndex = 0
        End If

    End Sub


End Class
