' Handles the flow form's send-related commands: assigning send type, postage and carrier to
' selected recipients, setting or clearing Multicerta addresses, pruning recipients, renaming CAF
' PDF files, and starting the send and draft operations. Several menu actions share one path: take
' the details of the active panel, narrow them to the selection with SelezionaDettagli, collapse
' them to distinct recipients with GetDestinatariDaDettagli, then change those recipients or pass
' them to mFlusso and rebuild the matching list view. State is shared through form fields such as
' mFlusso, mPannelloAttivo, mCollDettagliPosta, mCollDettagliEmail and mInvio. The Async Sub
' methods can return to their caller before the awaited work finishes.
Partial Public Class frmMultidialogo_Flusso
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Pairs a fiscal code string with its linked anagrafica record; a List of these is declared in
    ''' cmdFixNomePerFileCAF_Click.
    ''' </summary>
    Private Structure STRUCT_CF_Anagrafica
        Public CF As String
        Public LinkAnagrafica As CAnagrafica
    End Structure

    ''' <summary>
    ''' Declared WithEvents so handlers can attach to it; its Click handler passes the checked state
    ''' to CambiaStatoMulticerta.
    ''' </summary>
    Friend WithEvents chkMulticerta As MSControls.MsCheckBox

    'Informazioni di come si compone il flusso

    'Collezioni dei destinatari / BPP

    Public Function GetDestinatariDaDettagli(ByRef pDettagli As CPerCollection) As CPerCollection
        ' Collapses details to distinct recipients: each detail's LinkDestinatario is added only
        ' if Contains does not already find it, so details pointing at recipients A, A and B give
        ' a collection of A and B. pDettagli is passed ByRef but never reassigned.
        Dim DettaglioBase As CMD_Destinatario

        ' The result is typed for CMultidialogo_Destinatario, while the input holds
        ' CMD_Destinatario details.
        Dim CollDestinatari As New CPerCollection(GetType(CMultidialogo_Destinatario))
        With CollDestinatari

            For Each DettaglioBase In pDettagli
                If Not CollDestinatari.Contains(DettaglioBase.LinkDestinatario) Then
                    CollDestinatari.AggiungiNuovo(DettaglioBase.LinkDestinatario, -1, Nothing, True, Nothing, True)
                End If
            Next

        End With

        Return CollDestinatari
    End Function

    ''' <summary>
    ''' Applies one send type to documents already in the flow for the selected recipients of the
    ''' active panel. pMantieniInvioOriginale is passed through to mFlusso unchanged;
    ''' pIncludiAncheTestoEmail only affects the non-SMS selection.
    ''' </summary>
    Public Sub AssegnaTipoInvioADocumentiGiàPresenti(ByVal pTipoInvio As eMD_TipoInvio, ByVal pMantieniInvioOriginale As Boolean, Optional ByVal pIncludiAncheTestoEmail As Boolean = False)
        Dim CollDocClasseTipo As CPerCollection, CollDettagli As CPerCollection, CollDestinatari As CPerCollection

        ' Vuoto means no send type, so nothing is selected or changed.
        If pTipoInvio <> eMD_TipoInvio.Vuoto Then

            ' SMS details are picked by their own routine, without the sort order or the email and
            ' PEC filters used for the other types.
            If pTipoInvio = eMD_TipoInvio.Sms Then
                CollDettagli = GetDettagliAttivi(mPannelloAttivo)
                CollDocClasseTipo = SelezionaDettagliSMS(CollDettagli, GetSelezionatiDaSelezionato(GetDettagliAttivi(mPannelloAttivo)))
            Else
                CollDettagli = GetDettagliAttivi(mPannelloAttivo)
                ' The fifth argument is True only for Email, so other non-SMS types pass False
                ' there; the PEC-only flag comes from the flow.
                CollDocClasseTipo = SelezionaDettagli(CollDettagli, GetTipoOrdinamento(mPannelloAttivo), GetSelezionatiDaSelezionato(GetDettagliAttivi(mPannelloAttivo)), pIncludiAncheTestoEmail, pTipoInvio = eMD_TipoInvio.Email, mFlusso.CercaSoloEmailPEC(), False)
            End If

            ' To clean the list, grouping by anagrafica
            If COLL_IsNotEmpty(CollDocClasseTipo) Then
                ' Grouping by recipient means a recipient with several selected details reaches
                ' GetAssociatori once.
                CollDestinatari = GetDestinatariDaDettagli(CollDocClasseTipo)

                Dim CollAssociatori As CPerCollection = GetAssociatori(pTipoInvio, CollDestinatari)

                ' If GetAssociatori yields nothing, the flow is left untouched and the list is not
                ' refreshed.
                If FunzioniEStampeBralaTix.COLL_IsNotEmpty(CollAssociatori) Then
                    mFlusso.AssegnaTipoInvioADocumentiGiàPresenti(pTipoInvio, pMantieniInvioOriginale, CollAssociatori)
                    Me.RefreshLvw(True)
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Sets the postal delivery type on every recipient selected while the Multidialogo panel is
    ''' active; the choices are the delivery types of the licence's service provider.
    ''' </summary>
    Private Sub mnuAffrancatura_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim CollDettagli As CPerCollection, CollDestinatariSelezionati As CPerCollection

        If mPannelloAttivo = ePannello.Multidialogo Then
            CollDettagli = GetDettagliAttivi(mPannelloAttivo)
            ' Despite its name this holds details (CMD_Destinatario), whose LinkDestinatario is
            ' changed below; PEC use follows the flow setting.
            CollDestinatariSelezionati = SelezionaDettagli(CollDettagli, GetTipoOrdinamento(mPannelloAttivo), GetSelezionatiDaSelezionato(CollDettagli), False, False, mFlusso.UsaPEC, False)
            If COLL_IsNotEmpty(CollDestinatariSelezionati) Then
                Dim frmChoose As New frmChiediConCombo
                Dim CollDataSource As CPerCollection = MainPostalizzazione.GetCollectionPostaDeliveryType(mFlusso.LinkLicenza.LinkFornitoreServizio)
                Dim DeliveryType As CCatalogo = frmChoose.Mostra("AFFRANCATURA", "Tipo invio", "Tipo invio", CollDataSource, Nothing, "Sys_Long_Desc", "", False, 0, New CCatalogo)
                ' A Nothing result from Mostra leaves every recipient unchanged.
                If DeliveryType IsNot Nothing Then
                    ' A returned item that fails AssignedAndSet is turned into Nothing, so the
                    ' loop clears the delivery type instead of storing that item.
                    If Not AssignedAndSet(DeliveryType) Then
                        DeliveryType = Nothing
                    End If


                    ' Several details of the same recipient write the same value to it more than
                    ' once.
                    For Each Dett As CMD_Destinatario In CollDestinatariSelezionati
                        Dett.LinkDestinatario.LinkDeliveryTypePosta = DeliveryType
                    Next

                    ' Only the postal list view is rebuilt here.
                    Me.RefreshLvwPosta(True)
                End If
            End If
        End If
    End Sub


    Private Sub mnuLvw_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
    End Sub

    Private Sub cmdTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub cmdAnnulla_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub cmdAnnulla_MouseUp(sender As Object, e As MouseEventArgs)
        RefreshLvw(True)
    End Sub

    ''' <summary>
    ''' Same path as mnuAffrancatura_Click, but the choices come from GetCollectionVector for the
    ''' licence's service provider and the chosen carrier is stored in LinkVector.
    ''' </summary>
    Private Sub mnuVettorePostale_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim CollDettagli As CPerCollection, CollDestinatariSelezionati As CPerCollection

        If mPannelloAttivo = ePannello.Multidialogo Then
            CollDettagli = GetDettagliAttivi(mPannelloAttivo)
            CollDestinatariSelezionati = SelezionaDettagli(CollDettagli, GetTipoOrdinamento(mPannelloAttivo), GetSelezionatiDaSelezionato(CollDettagli), False, False, mFlusso.UsaPEC, False)
            If COLL_IsNotEmpty(CollDestinatariSelezionati) Then
                Dim frmChoose As New frmChiediConCombo
                Dim CollDataSource As CPerCollection = MainPostalizzazione.GetCollectionVector(mFlusso.LinkLicenza.LinkFornitoreServizio, True)
                Dim VettorePostale As CCatalogo = frmChoose.Mostra("VETTORE POSTALE", "Vettore postale", "Selezionare il vettore postale", CollDataSource, Nothing, "Sys_Long_Desc", "", False, 0, New CCatalogo)
                If VettorePostale IsNot Nothing Then
                    ' As with the delivery type, an item failing AssignedAndSet clears LinkVector
                    ' on the selected recipients.
                    If Not AssignedAndSet(VettorePostale) Then
                        VettorePostale = Nothing
                    End If


                    For Each Dett As CMD_Destinatario In CollDestinatariSelezionati
                        Dett.LinkDestinatario.LinkVector = VettorePostale
                    Next

                    Me.RefreshLvwPosta(True)
                End If
            End If
        End If
    End Sub

    Private Sub mnuOrdinaDocumenti_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub cmdFlussoBPP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        VisualizzaPannello(ePannello.FlussoBPP, True)
    End Sub

    Private Sub lvwBPP_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)
        VisualizzaBPP()
    End Sub

    Private Sub lvwBPP_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' Enter on the BPP list opens the item just as a double click does.
        If e.KeyCode = Keys.Enter Then VisualizzaBPP()
    End Sub

    Private Sub lvwBPP_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        AggiornaStatoToolbar()
    End Sub

    Private Sub cmdBozza_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ApriBozza()
    End Sub

    Private Sub chkMulticerta_CheckedChanged(sender As Object, e As EventArgs)

    End Sub

    Private Sub cmdDatiBozza_Click(sender As Object, e As EventArgs)
        GetDatiBozza()
    End Sub

    Private Sub mnuAssegnaRecapitoMulticerta_Click(sender As Object, e As EventArgs)
        ' Fills each selected recipient's Multicerta address from an email contact chosen through
        ' the association helper. Post and email details are merged first so the selection taken
        ' from the active panel is looked up among both; SMS details are not included.
        Dim CollDettagli As New CPerCollection(GetType(CMD_Destinatario))
        CollDettagli.AggiungiSottoCollezione(mCollDettagliPosta, True, False, False, True)
        CollDettagli.AggiungiSottoCollezione(mCollDettagliEmail, True, False, False, True)

        Dim SortOrder As FunzioniEStampeBralaTix.eTipoOrdinamento = FunzioniEStampeBralaTix.eTipoOrdinamento.TestoSmSelezionato
        Dim CollDettagliSelezionati As CPerCollection = SelezionaDettagli(CollDettagli, SortOrder, GetSelezionatiDaSelezionato(GetDettagliAttivi(mPannelloAttivo)), True, True, False, False)
        If COLL_IsNotEmpty(CollDettagliSelezionati) Then
            Dim CollDestinatari As CPerCollection = GetDestinatariDaDettagli(CollDettagliSelezionati)
            ' The helper is asked for email contacts, limited to PEC when the flow searches only
            ' PEC addresses, and gets the PEC check box state; each returned
            ' CAssociaRecapitoAnagrafica carries a contact and the recipients linked to it.
            Dim CollAnagraficheEmail As CPerCollection = FunzioniEStampeBralaTix.RECAPITI_AssociaDestinatariPostalizzazione(Me, "email", CollDestinatari, mFlusso.CercaSoloEmailPEC(), True, chkPEC.Checked)
            If FunzioniEStampeBralaTix.COLL_IsNotEmpty(CollAnagraficheEmail) Then
                For Each Link As CAssociaRecapitoAnagrafica In CollAnagraficheEmail
                    ' CollDestinatari is reused here for the recipients of this link only.
                    CollDestinatari = Link.ElementiCollegati()
                    For Each Dest As CMultidialogo_Destinatario In CollDestinatari
                        ' The cleaned contact value and its certified flag are taken from the same
                        ' contact, so address and flag stay consistent.
                        Dest.SetRecapitoMulticerta(Link.LinkRecapito.ValoreVoceRipulito(False))
                        Dest.SetRecapitoMulticertaIsCertificato(Link.LinkRecapito.Certificato)
                    Next
                Next

                Me.RefreshLvw(True)
            End If
        End If
    End Sub


    Private Sub mnuRimuoviRecapitoMulticerta_Click(sender As Object, e As EventArgs)
        ' Clears the Multicerta address of the selected recipients, using the same merged post and
        ' email details as the assign command; the selection call differs only in its last
        ' argument, True here.
        Dim CollDettagli As New CPerCollection(GetType(CMD_Destinatario))
        CollDettagli.AggiungiSottoCollezione(mCollDettagliPosta, True, False, False, True)
        CollDettagli.AggiungiSottoCollezione(mCollDettagliEmail, True, False, False, True)

        Dim SortOrder As FunzioniEStampeBralaTix.eTipoOrdinamento = FunzioniEStampeBralaTix.eTipoOrdinamento.TestoSmSelezionato
        Dim CollDettagliSelezionati As CPerCollection = SelezionaDettagli(CollDettagli, SortOrder, GetSelezionatiDaSelezionato(GetDettagliAttivi(mPannelloAttivo)), True, True, False, True)
        If COLL_IsNotEmpty(CollDettagliSelezionati) Then
            Dim CollDestinatari As CPerCollection = GetDestinatariDaDettagli(CollDettagliSelezionati)
            ' The False argument matches the call CambiaStatoMulticerta makes when Multicerta is
            ' turned off.
            ResettaRecapitoMulticerta(CollDestinatari, False)

            Me.RefreshLvw(True)
        End If
    End Sub

    Private Sub cmdFixNomePerFileCAF_Click(sender As Object, e As EventArgs)

        ' Prefixes each chosen PDF's name with the fiscal code of the single supplier found in it,
        ' logs a message for every file not renamed, and shows the log at the end.
        dlgOpen.DefaultExt = "pdf"
        dlgOpen.Multiselect = True
        dlgOpen.FileName = ""
        dlgOpen.Filter = "Documenti PDF|*.pdf"
        If dlgOpen.ShowDialog() = DialogResult.OK Then

            ' The flow log is cleared so the summary lists only this run's messages.
            mFlusso.Log.Clear()

            Dim PathSaveDir As String

            Dim NumFiles As Integer
            ' UBound gives the last index, one less than the file count: with 7 files NumFiles is
            ' 6, the progress range runs 1 to 7 and the bar appears since 6 > 5; with 6 files or
            ' fewer no bar is shown.
            NumFiles = UBound(dlgOpen.FileNames)

            Dim Progr As CProgressoOperazione = Nothing
            If NumFiles > 5 Then
                Progr = New CProgressoOperazione
                Progr.Inizializza(True, 1, NumFiles + 1, 1, False, Nothing, False, Nothing, ContentAlignment.MiddleCenter)
            End If

            PathSaveDir = dlgOpen.FileNames(0)

            Dim NumFile As Integer = 0

            Dim AnagraficheTrovate As New List(Of STRUCT_CF_Anagrafica)

            Dim Msg As CMessaggio, Immagine As Image
            Dim CollDestinatariTrovati As CPerCollection = Nothing
            Dim CAF_Fornitore As CAnagrafica
            Dim CF_CAF_Fornit As String
            Dim NomeFileWO_Path As String

            For Each NomeFile As String In dlgOpen.FileNames
                NomeFileWO_Path = My.Computer.FileSystem.GetName(NomeFile)

                ' NumFile counts from 1, matching the lower bound of the progress range.
                NumFile += 1
                If Progr IsNot Nothing Then
                    Progr.Aggiorna(NumFile, "FIX NOME FILE CAF GECO", NomeFile)
                End If

                ' IsFilePersonale fills CollDestinatariTrovati with the recipients found in the
                ' file; a False result is logged as no supplier found.
                If mFlusso.IsFilePersonale(NomeFile, CollDestinatariTrovati) Then
                    ' Exactly one match is required; more are logged as too many suppliers rather
                    ' than picking one.
                    If CollDestinatariTrovati.Count = 1 Then
                        CAF_Fornitore = CollDestinatariTrovati(0)
                        CF_CAF_Fornit = CAF_Fornitore.GetCF_IVA_PerFiscali()
                        If CF_CAF_Fornit <> "" Then
                            ' The prefix test ignores case, so a name already starting with the
                            ' code only gets a warning; otherwise RenameFile keeps the folder and
                            ' changes only the name, so doc.pdf becomes CODE-doc.pdf.
                            If Not NomeFileWO_Path.ToLower.StartsWith(CF_CAF_Fornit.ToLower) Then
                                ' 'CF-Nome_File_originale
                                My.Computer.FileSystem.RenameFile(NomeFile, CF_CAF_Fornit & "-" & NomeFileWO_Path)
                            Else
                                ' Already-prefixed files get a warning icon rather than an error
                                ' one, as they need no change.
                                Immagine = My.Resources.Lvw_Warning16
                                Msg = New CMessaggio(Immagine, NomeFileWO_Path, "Il file inizia già con il C.F. del fornitore", "", False)
                                mFlusso.Log.Add(Msg)
                            End If
                        Else
                            ' A supplier without a fiscal code gives no prefix; this message names
                            ' the supplier, not the file.
                            Immagine = My.Resources.Lvw_Errore16
                            Msg = New CMessaggio(Immagine, CAF_Fornitore.RagioneSociale, "Fornitore senza C.F.", "", False)
                            mFlusso.Log.Add(Msg)
                        End If
                    Else
                        Immagine = My.Resources.Lvw_Errore16
                        Msg = New CMessaggio(Immagine, NomeFileWO_Path, "Troppi fornitori nel file", "", False)
                        mFlusso.Log.Add(Msg)
                    End If
                Else
                    Immagine = My.Resources.Lvw_Errore16
                    Msg = New CMessaggio(Immagine, NomeFileWO_Path, "Nessun fornitore contenuto nel file", "", False)
                    mFlusso.Log.Add(Msg)

                End If

            Next NomeFile

            If Progr IsNot Nothing Then
                Progr.Termina()
            End If

            ' The summary opens only when some file produced a message; a run where every file was
            ' renamed shows nothing.
            If mFlusso.Log.Count > 0 Then
                Dim TmpFrmMsg As New frmMessaggio
                frmMessaggio.Carica(eTipoFrmMessaggio.Informazione, mFlusso.Log, "RIEPILOGO", "", "Dettaglio aggiornamento documenti", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns Multicerta on or off for the flow; turning it off also clears the Multicerta address
    ''' of every recipient in the flow. The mFormPronto guard makes calls before the form is ready
    ''' change nothing.
    ''' </summary>
    Public Sub CambiaStatoMulticerta(ByVal pValore As Boolean)
        If mFormPronto Then
            mFlusso.SetMulticerta(pValore)
            If Not pValore Then
                ResettaRecapitoMulticerta(mFlusso.GetDestinatari(), False)
            End If

            Me.RefreshLvw(True)
        End If
    End Sub

    Private Sub chkMulticerta_Click(sender As Object, e As EventArgs)
        CambiaStatoMulticerta(chkMulticerta.Checked)
    End Sub

    Private Sub mnuRimuoviDestinatariEmailPEC_Click(sender As Object, e As EventArgs)
        ' Confirmation is asked because the removal covers every recipient with a PEC address, not
        ' only the selected ones.
        If MSMsgBox("Si desidera rimuovere dall'invio delle email tutti i destinatari che hanno un indirizzo di posta elettronica certificata?", Nothing, MsgBoxStyle.YesNo + MsgBoxStyle.Question, Nothing) = MsgBoxResult.Yes Then
            RimuoviDestinatarioConEmailPEC()
            ' Only the email list is rebuilt.
            RefreshLvwEmail(True)
        End If
    End Sub

    Private Sub cmdAggiungiDestinatariDaBPP_Click(sender As Object, e As EventArgs)
    End Sub

    Private Sub mnuRimuoviDestinatariSenzaBPP_Click(sender As Object, e As EventArgs)
        ' Offers for removal the flow's recipients that no BPP of the flow references, then
        ' removes the chosen ones from every send type after confirmation.
        Dim CollScelte As New CPerCollection(GetType(CScelta))
        Dim BPP As CMultidialogo_BPP
        Dim Anag As CAnagrafica
        Dim CollAnag As CPerCollection = mFlusso.GetAnagrafiche()
        Dim CollDestinatariRimasti As New CPerCollection(GetType(CAnagrafica))
        Dim CollDestinatariBPP As New CPerCollection(GetType(CAnagrafica))

        ' Builds the set of anagrafiche referenced by any BPP, deduplicated by id so a person on
        ' several BPP appears once.
        For Each BPP In mFlusso.BPP
            For Each Anag In BPP.LinkBPP.GetAnagrafiche(True, False)
                If CollDestinatariBPP.TrovaIlPrimoDalValoreDelCampo("id", Anag.Id, False, "", False, "") Is Nothing Then
                    CollDestinatariBPP.AggiungiNuovo(Anag, -1, Nothing, True, Nothing, True)
                End If
            Next
        Next

        ' Keeps the flow's anagrafiche whose id is not in the BPP set, also deduplicated: with ids
        ' 1, 2, 2 and 3 and BPP covering 2, ids 1 and 3 remain.
        For Each Anag In CollAnag
            If CollDestinatariBPP.TrovaIlPrimoDalValoreDelCampo("id", Anag.Id, False, "", False, "") Is Nothing Then
                If CollDestinatariRimasti.TrovaIlPrimoDalValoreDelCampo("id", Anag.Id, False, "", False, "") Is Nothing Then
                    CollDestinatariRimasti.AggiungiNuovo(Anag, -1, Nothing, True, Nothing, True)
                End If
            End If
        Next

        If CollDestinatariRimasti.Count > 0 Then
            ' Sorting by ragione_sociale ascending lists the choices alphabetically.
            Dim By As New CPerElementItemComparer("ragione_sociale", SortOrder.Ascending, eCPerElementCompareType.Testo, True)
            CollDestinatariRimasti.Sort(By)

            For Each Anag In CollDestinatariRimasti
                ' Each choice keeps its anagrafica in LinkOggetto so the removal below can reach
                ' it from the selected choice.
                Dim Scelta As CScelta = CollScelte.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
                Scelta.Gruppo = "Nominativi"
                Scelta.Testo = Anag.RagioneSociale()
                Scelta.LinkOggetto = Anag
            Next

            If CollScelte.Count > 0 Then
                CollScelte.StatoDiRicerca = True
                CollScelte.MultiSelezione = True
                CollScelte.TipoScelta = eTipoSceltaCollection.Postalizzazione_NominativiSenzaBPP
                ' SceglineMolti returns the chosen subset, replacing CollScelte; when
                ' COLL_IsNotEmpty fails, nothing is asked or removed.
                CollScelte = CollScelte.SceglineMolti(Me, Nothing, frmMain, Nothing, Me, Me)

                If COLL_IsNotEmpty(CollScelte) Then
                    If MSMsgBox("Si desidera rimuovere " & Txt_SingolarePlurale(CollScelte.Count, "destinatario", "destinatari", "", True) & " da questo invio?" & vbCrLf & vbCrLf &
                                "N.B. La rimozione coinvolgerà tutti i tipi di invio (posta, email, sms) collegati a questi destinatari", Nothing, MsgBoxStyle.YesNo + MsgBoxStyle.Question, Nothing) _
                    = MsgBoxResult.Yes Then
                        For Each Scelta As CScelta In CollScelte
                            Anag = Scelta.LinkOggetto
                            ' Passing OggettiDestinatari makes the removal reach every send type
                            ' of that person, as the prompt warns.
                            mFlusso.RimuoviAnagrafica(Anag, mFlusso.OggettiDestinatari)
                        Next

                        RefreshLvw(True)
                    End If
                End If
            End If
        Else
            ' Reached when every flow anagrafica appears in some BPP, including when the flow has
            ' none.
            MSMsgBox("Tutti i destinatari sono legati ad almeno un bollettino postale premarcato", Nothing, MsgBoxStyle.Information, Nothing)
        End If
    End Sub

    Private Sub mnuSituazionePersonale_Click(sender As Object, e As EventArgs)
        ' GetDettaglio must return a current detail with a linked recipient and anagrafica, or
        ' this line throws.
        Dim Anag As CAnagrafica = GetDettaglio.LinkDestinatario.LinkAnagrafica

        Dim Situazione As New CSituazionePersonale

        ' The situation covers only the flow's esercizio, up to today, with payments grouped;
        ' QuotePersone_Get runs after the esercizio is added so it reads quotes for it.
        Situazione.RaggruppaVersamenti = True
        Situazione.DataFine = Date.Today
        Situazione.Esercizi.AggiungiNuovo(mFlusso.LinkEsercizio, -1, Nothing, True, Nothing, True)
        Situazione.QuotePersona.AggiungiSottoCollezione(FunzioniEStampeBralaTix.QuotePersone_Get(Anag.Id, Situazione.Esercizi), True, False, False, True)

        Situazione.RichiamaModifica(Me, Me)
    End Sub

#Region "Gestione invii"

    ''' <summary>
    ''' Sends the flow: a new CMD_Invio is built from mFlusso, confirmed in a modal edit, sent
    ''' asynchronously, then closed with the outcome. Being an Async Sub it cannot be awaited by
    ''' callers.
    ''' </summary>
    Public Async Sub Invia()
        ' Cleared before each attempt, including ones that PossibileInviare rejects.
        mUltimaRispostaAPI = ""
        If mFlusso.PossibileInviare(True) Then
            mInvio = New CMD_Invio

            mInvio.UtentePerChiave = mFlusso.LinkLicenza.Utente

            ' A new CMD_Invio is created per call, so DoInvioCompletato is attached to this send's
            ' object.
            AddHandler mInvio.InvioFlussoCompletato, AddressOf DoInvioCompletato

            ' Loading precedes Inizializza, which fills the send from mFlusso; Memo is then taken
            ' from the flow description.
            mInvio.Carica(TipoCaricamentoFigli.Delegato, Nothing, Nothing, False)

            mInvio.Inizializza(mFlusso)
            mInvio.Memo = mFlusso.Descrizione

            ' If the modal edit is not confirmed, nothing is sent and the form state is left as
            ' is.
            If mInvio.RichiamaModificaModale(Me, Me) Then

                Dim ok As Boolean = False

                ok = Await mInvio.InviaFlusso()

                ' Focus returns to the form after the await, before TerminaInviaFlusso receives
                ' the result.
                Me.Focus()
                mInvio.TerminaInviaFlusso(ok)
                ' The send code box and form state are refreshed after TerminaInviaFlusso, so they
                ' reflect its outcome.
                MainController.RefreshControl(txtSendCode, False)

                AggiornaStatoForm()
            End If
        End If
    End Sub
#End Region

#Region "Bozza invio massivo"

    ''' <summary>
    ''' Opens the flow's draft, collecting messages in LogBozza; the message form appears only when
    ''' the awaited call logged something.
    ''' </summary>
    Public Async Sub ApriBozza()
        Dim LogBozza As New List(Of CMessaggio)
        Await mFlusso.MD_ApriBozza("Visualizza bozza", LogBozza)
        If LogBozza.Count > 0 Then
            Dim FrmLog As New frmMessaggio
            FrmLog.Carica(eTipoFrmMessaggio.Informazione, LogBozza, "Visualizza bozza", "", "Dettagli del messaggio", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Updates the flow's send code from the draft state, using one title for both the operation
    ''' and the log window.
    ''' </summary>
    Public Async Sub GetDatiBozza()
        Dim LogBozza As New List(Of CMessaggio)
        Dim TitoloBozza As String = "Aggiornamento stato bozza"
        Await mFlusso.MD_AggiornaSendCodeDaBozza(TitoloBozza, LogBozza)
        If LogBozza.Count > 0 Then
            Dim FrmLog As New frmMessaggio
            FrmLog.Carica(eTipoFrmMessaggio.Informazione, LogBozza, TitoloBozza, "", "Dettagli del messaggio", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
        End If
    End Sub

#End Region

End Class
