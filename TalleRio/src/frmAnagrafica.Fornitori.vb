' Supplier-side actions of the registry form all work on the record held in mAnagraficaCorrente:
' assigning a bank account to open invoices, requesting and downloading DURC certificates,
' choosing default postage, and the birthday and proforma flags. The DURC handlers first check
' that the DURC service may be used on this workstation. They then report problems through the
' shared MainGestoreServizi.LOG, which they clear and fill, adding a message only when an equal
' one is not already there. mCondominiDURC links a condominium selection to the email that follows
' it. The invoice handler saves each invoice before it saves the record itself.
Imports MSControls
Imports TAlias
Imports TObjectDB
Imports TObjectTree
Imports CrystalDecisions.CrystalReports.Engine
Imports MessaggiTrayGeco
Imports GecoWebScraping

Partial Public Class frmAnagrafica
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Integer indexes 0 to 5 that name the form's panels.
    ''' </summary>
    Private Enum ePannello As Integer
        ePnl_Dati = 0
        ePnl_Recapiti = 1
        ePnl_Fiscali = 2
        ePnl_Online = 3
        ePnl_Note = 4
        ePnl_Società = 5
    End Enum

    ''' <summary>
    ''' Gates chkAuguriCompleanno_Click, so the checkbox state reaches the record only while this is
    ''' True.
    ''' </summary>
    Private mFormPronta As Boolean
    ''' <summary>
    ''' Record shown by the form; the handlers below read it and write its postage, birthday,
    ''' proforma and cross-border fields.
    ''' </summary>
    Private mAnagraficaCorrente As CAnagrafica

    ''' <summary>
    ''' Passed to SelezionaCondomini and then cleared and refilled with the condominiums that passed
    ''' both checks. Because it lives between clicks, the next request hands the previous valid set
    ''' to the selection.
    ''' </summary>
    Private mCondominiDURC As CPerCollection

    ''' <summary>
    ''' The handlers below carry no Handles clause, so each must be attached with AddHandler before
    ''' it runs.
    ''' </summary>
    Friend WithEvents chkAuguriCompleanno As MSControls.MsCheckBox
    Friend WithEvents cmdAnnullaAffrancaturaMD As MSControls.MSButton
    Friend WithEvents lnkAffrancaturaMD As System.Windows.Forms.LinkLabel
    Friend WithEvents cmdAnnullaAffrancaturaDP As MSControls.MSButton
    Friend WithEvents lnkAffrancaturaDP As System.Windows.Forms.LinkLabel
    Friend WithEvents cmbFrontaliereSvizzero As MSControls.MSComboBox
    Friend WithEvents chkProforme As MSControls.MsCheckBox

    ''' <summary>
    ''' Lets the user pick one of the supplier's bank accounts and gathers the supplier's invoices
    ''' that still have a residual and point to a different account. After the user picks some of
    ''' them, it saves each with the new account and then shows a summary with one line per failure.
    ''' </summary>
    Private Sub cmdAssegnaCCAFatture_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim vlForm As New frmChiediConCombo, vlcSceltaCC As CPonteAnagraficaConto, vlResidui As CResidui, vlCFattura As CFattura
        Dim vlcScelte As CPerCollection, vlcScelta As CScelta, vlcFatture As CPerCollection
        Dim vlI As Integer
        Dim vlMessaggi As List(Of CMessaggio), vlcMessaggio As CMessaggio, vlImmagine As Image

        'PER confermare il massimo della ciccera, assegno uno alla volta tutti i conti correnti alle fatture

        'Mi farò prima restituire la lista dei ConDen con i conti correnti che possono essere presi
        'in considerazione per l'assegnazione.
        vlcSceltaCC = vlForm.Mostra("MODIFICA FATTURE",
                                    "Conti correnti disponibili",
                                    "Selezionare il conto corrente da assegnare alle fatture ***CON RESIDUO*** di questo fornitore",
                                    mAnagraficaCorrente.GetPontiContiCorrenti(True, Catalogo_GetBancaPostaCassa(True)),
                                    Nothing,
                                    "Calc_RiferimentoPerCombo")

        ' When the user cancels the account dialog, nothing is assigned and the routine ends
        ' without touching any invoice.
        If AssignedAndSet(vlcSceltaCC) Then
            'A questo punto è necessario trovare i residui per questo fornitore e i relativi condominii
            vlResidui = New CResidui
            With vlResidui
                ' These filters are set before .Residui is read, so the residuals cover this
                ' supplier across all active condominiums.
                .LinkFornitore = mAnagraficaCorrente
                .CondominiAttivi = True
                .TuttiCondomini = True
                'Per prima cosa devo tirare fuori le fatture ancora aperte, e levare da questa lista le fatture già 
                'con lo stesso CC che voglio assegnare.
                vlcFatture = New CPerCollection(GetType(CScelta))
                For Each vlResiduo As CResiduo In .Residui
                    vlCFattura = vlResiduo.LinkRegistrazioneContabile.GetFatturaCollegata
                    ' Residuals with no linked invoice are skipped, and so are invoices whose
                    ' account Id equals the chosen one. For example, if account 7 is chosen, an
                    ' invoice already on account 7 is not offered.
                    If AssignedAndSet(vlCFattura) AndAlso vlCFattura.LinkContoCorrente.Id <> vlcSceltaCC.Id Then
                        vlcScelta = vlcFatture.AggiungiNuovo
                        ' Group is the condominium and fiscal year, and the text is the invoice
                        ' reference with a short description. Both are reused in the error lines.
                        vlcScelta.Gruppo = vlCFattura.LinkRegistrazioneContabile.LinkEsercizio.LinkCondominio.Nome & " - " & vlCFattura.LinkRegistrazioneContabile.LinkEsercizio.NomeEsteso
                        vlcScelta.Testo = vlCFattura.GetRiferimento & " - " & vlCFattura.LinkRegistrazioneContabile.CreaDescrizioneBreve(False)
                        vlcScelta.LinkOggetto = vlCFattura
                    End If
                Next
                If vlcFatture.Count > 0 Then
                    vlcFatture.StatoDiRicerca = True
                    vlcFatture.MultiSelezione = True
                    vlcFatture.TipoScelta = eTipoSceltaCollection.Fatture_AssegnaCC
                    ' A multi-select list of invoices; an empty or cancelled choice leaves
                    ' everything unchanged.
                    vlcScelte = vlcFatture.SceglineMolti(Me, , frmMain, , Me, Me)
                    If COLL_IsNotEmpty(vlcScelte) Then
                        'Adesso in vlcScelte ho tutte le fatture che devo modificare. Facciamolo.
                        vlI = 0
                        vlMessaggi = New List(Of CMessaggio)
                        For Each vlcScelta In vlcScelte
                            vlCFattura = vlcScelta.LinkOggetto
                            vlCFattura.ForzaPersistenza = True
                            vlCFattura.LinkContoCorrente = vlcSceltaCC
                            ' A return of 0 counts as success. Any other value leaves that
                            ' invoice's failure to the message list and the loop goes on with the
                            ' next one.
                            If vlCFattura.Persisti(True, True) = 0 Then
                                vlI += 1
                            Else
                                vlImmagine = My.Resources.Lvw_Errore16
                                vlcMessaggio = New CMessaggio(vlImmagine, "Errore aggiornamento: " & vlcScelta.Testo, vlcScelta.Gruppo)
                                vlMessaggi.Add(vlcMessaggio)
                            End If
                        Next

                        ' The record itself is saved only if its state shows a change.
                        If mAnagraficaCorrente.State <> PerState.psNoModificato Then
                            mAnagraficaCorrente.Persisti()
                        End If

                        vlImmagine = My.Resources.Lvw_Info16
                        vlcMessaggio = New CMessaggio(vlImmagine, "Aggiornati correttamente " & CStr(vlI) & " documenti", "Risultato operazione")
                        ' The summary goes in at index 0 so it comes before the error lines. For
                        ' example, with 3 invoices chosen and 1 failed save it reads "Aggiornati
                        ' correttamente 2 documenti", followed by one error line.
                        vlMessaggi.Insert(0, vlcMessaggio)


                        Dim vlMessaggio As New frmMessaggio
                        vlMessaggio.Carica(0, vlMessaggi, "AGGIORNAMENTO C/C FATTURE", , "Risultato operazione", "Dettagli")
                    End If
                Else
                    MSMsgBox("Non ci sono dati disponibili per l'elaborazione, operazione annullata", , MsgBoxStyle.Exclamation)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Sends DURC request emails for the current supplier. It first checks the supplier's tax code,
    ''' then lets the user pick condominiums and keeps only those where the DURC service is usable
    ''' and whose tax code validates. It shows any problems gathered in the log before it builds one
    ''' choice per kept condominium and sends the request.
    ''' </summary>
    Private Sub cmdRichiediDURC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim vlcGestoreServizi As CGestoreServizi = MainGestoreServizi()
        Dim vlResult As String, vlcCondominio As CCondominio, vlCPTPro As CGestoreServizi_Secondario_Condominiale, vlMsg As CMessaggio, vlImmagine As Image
        Dim vlTitolo As String, vlcCondomini As CPerCollection, vlcCondominioDURC As CCondominio, vlcServizioDURC As CGestoreServizi_DURC, vlStatoDURC As eStatoDURC
        Dim vlcFornitori As CPerCollection, vlcScelte As CPerCollection
        If vlcGestoreServizi.PuòUsareServizioSuQuestaPostazione(True, "DURC", True, False, vlcCondominio, True, "SERVIZIO RICHIESTA DURC") Then
            ' The supplier's tax code is checked before any condominium is picked. On failure the
            ' message goes into the shared log only if an equal one is not already there, it is
            ' shown to the user, and the routine stops.
            If Not ValidazioneCodiceFiscale(mAnagraficaCorrente.GetCF_IVA_PerFiscali(), True, vlResult) Then
                ' Builds "name - C.F. code", joined by ": " with the text that
                ' ValidazioneCodiceFiscale placed in vlResult.
                vlResult = Txt_ConcatenaStringa(mAnagraficaCorrente.RagioneSociale & " - C.F. " & mAnagraficaCorrente.GetCF_IVA_PerFiscali(), vlResult, ": ")
                vlImmagine = My.Resources.Lvw_Errore16
                vlMsg = New CMessaggio(vlImmagine, vlResult, "C.F. fornitore non valido")
                If LOG_TrovaElemento(MainGestoreServizi.LOG, vlMsg) Is Nothing Then

                    MainGestoreServizi.LOG.Add(vlMsg)
                End If
                MSMsgBox(vlResult, , MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            vlTitolo = "RICHIESTA DURC"
            ' vlcCondomini receives the condominiums the user picked.
            vlcCondomini = SelezionaCondomini(Me, Nothing, True, False, mCondominiDURC, Nothing, Nothing, eTipoSceltaCollection.Condomini_RichiestaDURC, False, False, True, Nothing)
            If COLL_IsNotEmpty(vlcCondomini) Then
                vlcServizioDURC = MainGestoreServizi.GetServizioPrincipale_Condominiale("DURC", True, False)
                vlcFornitori = New CPerCollection(GetType(CAnagrafica))
                vlStatoDURC = eStatoDURC.Non_Definito
                ' The log and mCondominiDURC are cleared only after the selection, so the old set
                ' serves just as input to SelezionaCondomini.
                MainGestoreServizi.LOG.Clear()
                mCondominiDURC.Clear()
                vlcFornitori.AggiungiNuovo(mAnagraficaCorrente)
                For Each vlcCondominioDURC In vlcCondomini
                    vlCPTPro = vlcServizioDURC.GetServizioCondominio(vlcCondominioDURC, True, False)
                    ' Each condominium falls into one case: service not usable (status message),
                    ' tax code accepted by ValidazionePartitaIVA (kept), or tax code rejected
                    ' (error message).
                    If Not vlCPTPro.IsUsabile(False, vlTitolo) Then
                        vlMsg = MainGestoreServizi.MostraLogStatoServizi_CreaMessaggioStato(vlCPTPro, vlTitolo, "    ", True, False)
                        If vlMsg IsNot Nothing Then
                            If LOG_TrovaElemento(MainGestoreServizi.LOG, vlMsg) Is Nothing Then
                                MainGestoreServizi.LOG.Add(vlMsg)
                            End If
                        End If
                    ElseIf ValidazionePartitaIVA(vlcCondominioDURC.CodiceFiscale) Then
                        mCondominiDURC.AggiungiNuovo(vlcCondominioDURC)
                    Else
                        vlResult = vlcCondominioDURC.Nome & " - C.F. " & vlcCondominioDURC.CodiceFiscale
                        vlImmagine = My.Resources.Lvw_Errore16
                        vlMsg = New CMessaggio(vlImmagine, vlResult, "C.F. condominio non valido")
                        If LOG_TrovaElemento(MainGestoreServizi.LOG, vlMsg) Is Nothing Then
                            MainGestoreServizi.LOG.Add(vlMsg)
                        End If
                    End If
                Next

                ' Problems are shown before the emails are sent, and the routine goes on
                ' afterwards with the condominiums that were kept.
                If MainGestoreServizi.LOG.Count > 0 Then
                    Dim vlMessaggio As New frmMessaggio
                    vlMessaggio.Carica(0, MainGestoreServizi.LOG, vlTitolo, , "Verifica attivazione servizio", "Dettagli")
                End If

                If mCondominiDURC.Count > 0 Then
                    vlcScelte = New CPerCollection(GetType(CScelta))
                    For Each vlcCondominioDURC In mCondominiDURC
                        ' Each choice carries the supplier's DURC expiry date.
                        DURC_CreaScelta(vlcScelte, mAnagraficaCorrente, vlcCondominioDURC, mAnagraficaCorrente.DataScadenzaDURC, True, False)
                    Next
                    DURC_InviaEmailRichiesta(vlcServizioDURC, vlStatoDURC, vlcScelte)
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' ScaricaDURC is an Async Sub, so this handler returns as soon as the download reaches its
    ''' first Await.
    ''' </summary>
    Private Sub cmdSincronizzaDURC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'Eseguo asincronamente la mia funzione.
        ScaricaDURC()
    End Sub

    ''' <summary>
    ''' Builds a single residual for the current supplier, asks for a request date, and selects what
    ''' needs syncing for that date. When something is found, it awaits the download, refreshes the
    ''' record's controls and sends reminder emails. Being Async Sub, it cannot be awaited and its
    ''' exceptions do not reach the caller.
    ''' </summary>
    Public Async Sub ScaricaDURC()
        Dim vlcGestoreServizi As CGestoreServizi
        Dim vlcCondominio As CCondominio
        Dim vlResidui As CPerCollection, vlResiduo As CResiduo, vlDataRichiesta As Date, vlCollezioneDURC As CPerCollection, vlcResidui As CPerCollection
        ' The log is cleared before the availability check and again after it.
        MainGestoreServizi.LOG.Clear()
        vlcGestoreServizi = MainGestoreServizi()
        If vlcGestoreServizi.PuòUsareServizioSuQuestaPostazione(True, "DURC", True, False, vlcCondominio, True, "SERVIZIO DOWNLOAD DURC") Then
            'Se ritorno true l'utente NON vuole uscire. IPotizzo che non voglia uscire dalla funzione.
            MainGestoreServizi.LOG.Clear()
            'Adesso continuo a recuperare la lista dei residui da sincronizzare, mostrando all'utente il progresso.
            vlResidui = New CPerCollection(GetType(CResiduo))
            vlResiduo = New CResiduo()
            vlResiduo.LinkFornitore = mAnagraficaCorrente
            ' The residual carries the supplier's own certificate-check setting.
            vlResiduo.VerificaCertificati = mAnagraficaCorrente.VerificaCertificati
            vlResidui.AggiungiNuovo(vlResiduo)
            vlDataRichiesta = DURC_RichiediDataRichiesta()
            vlCollezioneDURC = New CPerCollection(GetType(CDURC_Richiesta))
            ' A Date compared with Nothing tests against the default date, which is read here as
            ' the user cancelling the date prompt.
            If vlDataRichiesta = Nothing Then Exit Sub
            'Qui posso tirare fuori i residui col DURC adatto. 

            vlcResidui = DURC_SelezionaResiduiDaSincronizzare(vlDataRichiesta, vlResidui)
            ' Once residuals were downloaded, the routine exits here, so the log below is shown
            ' only when nothing needed syncing.
            If vlcResidui.Count > 0 Then
                Await DUCR_Scarica(vlcResidui, vlCollezioneDURC)

                mAnagraficaCorrente.RefreshControls()
                ' Me.Modal tells the reminder step whether this form is shown modally.
                DURC_InviaEmailSollecito(vlCollezioneDURC, Me.Modal)
                Exit Sub
            End If




            If MainGestoreServizi.LOG.Count > 0 Then
                'Ok. Ora visualizzo il log che ovviamente sarà la storia perenne di quello che ci fa.
                Dim vlMessaggio As New frmMessaggio
                vlMessaggio.Carica(0, MainGestoreServizi.LOG, "SERVIZIO DOWNLOAD DURC", , "Dettagli del messaggio", "Dettagli")
            End If
        End If
    End Sub

    Private Sub chkAuguriCompleanno_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub chkAuguriCompleanno_Click(sender As Object, e As EventArgs)
        ' Clicks before the form is ready do not change the record.
        If mFormPronta Then
            mAnagraficaCorrente.InviaAuguriCompleanno = chkAuguriCompleanno.Checked
        End If

    End Sub

    Private Sub cmdAnnullaAffrancaturaDP_Click(sender As Object, e As EventArgs)
        ' Clearing the type makes the link show its placeholder text.
        mAnagraficaCorrente.AffrancaturaDP = ""
        AggiornaLnkAffrancatura(lnkAffrancaturaDP)
    End Sub

    Private Sub cmdAnnullaAffrancaturaMD_Click(sender As Object, e As EventArgs)
        mAnagraficaCorrente.AffrancaturaMD = ""
        AggiornaLnkAffrancatura(lnkAffrancaturaMD)
    End Sub

    Private Sub lnkAffrancaturaDP_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        ' The current value goes to the dialog, and a cancelled dialog leaves the record and link
        ' unchanged.
        Dim vlBackAffrancatura As String = mAnagraficaCorrente.AffrancaturaDP
        Dim vlcCatalogo As CCatalogo = MainPostalizzazione.ChiediTipoAffrancatura(MainPostalizzazione.GetCatalogoFornitoreServizioDP, vlBackAffrancatura)
        If AssignedAndSet(vlcCatalogo) Then
            mAnagraficaCorrente.AffrancaturaDP = vlcCatalogo.Valore
            AggiornaLnkAffrancatura(lnkAffrancaturaDP, vlcCatalogo.Valore)
        End If
    End Sub

    Private Sub lnkAffrancaturaMD_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        ' Same flow as the DP link, using the MD service catalog and field.
        Dim vlBackAffrancatura As String = mAnagraficaCorrente.AffrancaturaMD
        Dim vlcCatalogo As CCatalogo = MainPostalizzazione.ChiediTipoAffrancatura(MainPostalizzazione.GetCatalogoFornitoreServizioMD, vlBackAffrancatura)
        If AssignedAndSet(vlcCatalogo) Then
            mAnagraficaCorrente.AffrancaturaMD = vlcCatalogo.Valore
            AggiornaLnkAffrancatura(lnkAffrancaturaMD, vlcCatalogo.Valore)
        End If
    End Sub

    ''' <summary>
    ''' Shows the catalog description for a postage value stored in the record. An empty value, or
    ''' one missing from the "MD_Posta_DeliveryTipe" collection, shows "Nessuna affrancatura
    ''' default".
    ''' </summary>
    Sub AggiornaLnkAffrancatura(pLnk As LinkLabel, Optional pTipo As String = "")
        Dim vlCatalogo As CCatalogo = Nothing

        If pTipo <> "" Then
            vlCatalogo = MainDB.TrovaCollezioneGlobale("MD_Posta_DeliveryTipe").TrovaIlPrimoDalValoreDelCampo("Valore", pTipo)
        End If


        If Not AssignedAndSet(vlCatalogo) Then
            pLnk.Text = "Nessuna affrancatura default"
        Else
            pLnk.Text = vlCatalogo.Descrizione
        End If

    End Sub

    Sub AggiornaChkProforme()
        ' The checkbox reflects the proforma setting held in the record's SysUtils.
        chkProforme.Checked = mAnagraficaCorrente.GetUtilizzaProforme_DaSysUtils(mAnagraficaCorrente.SysUtils)
    End Sub

    Private Sub lnkAffrancaturaDP_TextChanged(sender As Object, e As EventArgs)
        ' The placeholder text is not empty, so the button stays enabled unless the link shows an
        ' empty catalog description.
        cmdAnnullaAffrancaturaDP.Enabled = lnkAffrancaturaDP.Text <> ""
    End Sub

    Private Sub lnkAffrancaturaMD_TextChanged(sender As Object, e As EventArgs)
        cmdAnnullaAffrancaturaMD.Enabled = lnkAffrancaturaMD.Text <> ""
    End Sub

    Private Sub cmbFrontaliereSvizzero_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' The selected combo item is mapped back to its catalog entry through
        ' MainController.TrovaCaller.
        mAnagraficaCorrente.TipoFrontalieroSvizzero = CType(MainController.TrovaCaller(cmbFrontaliereSvizzero.SelectedItem), CCatalogo)
    End Sub

    Private Sub cmdSchedeLavoro_Click(sender As Object, e As EventArgs)
        Dim vlSchedeLavori As New CSchedeLavori

        ' A supplier record opens its work orders as supplier, and any other record opens them as
        ' reporter.
        If mAnagraficaCorrente.Fornitore Then
            vlSchedeLavori.LinkFornitore = mAnagraficaCorrente
        Else
            vlSchedeLavori.LinkSegnalatore = mAnagraficaCorrente
        End If

        vlSchedeLavori.RichiamaModifica()
    End Sub

    Private Sub cmdFattureFornitori_Click(sender As Object, e As EventArgs)

        MostraFattureFornitori(Me, mAnagraficaCorrente)
    End Sub

    Private Sub chkProforme_CheckedChanged(sender As Object, e As EventArgs)

    End Sub

    Private Sub chkProforme_Click(sender As Object, e As EventArgs)
        ' Unlike the birthday checkbox, this writes on every click, with no mFormPronta check.
        mAnagraficaCorrente.SetUtilizzaProforme_InSysUtils(mAnagraficaCorrente.SysUtils, chkProforme.Checked)
    End Sub
End Class
