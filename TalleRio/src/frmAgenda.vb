' Drives the agenda window's side panels: filters for exercise, priority, work-sheet type,
' supplier and administrator change a combo or state on mAgenda, then rebuild the list through
' CaricaLvwElenco. Bulk actions collect the entries to act on through
' GetElementiAgendaSelezionati. That method returns either the ticked rows of mAgenda.Dettagli in
' multi-select mode or the single focused row from GetDettaglio, optionally narrowed to given
' agenda types. The Get... functions build that type filter from the global "TipiAgenda" catalogue
' and unwrap each entry's linked object for payment confirmation or deletion, deadline changes and
' prints. Supplier and administrator changes reload the list only once mFormPronto is set, and
' several actions persist each entry, count the outcomes and report them in a message box or log
' window.
Partial Public Class frmAgenda
    Inherits System.Windows.Forms.Form

    Friend WithEvents pnlStampa As MSControls.MsPanel
    Friend WithEvents pnlStrumenti As MSControls.MsPanel
    Friend WithEvents pnlAgenda As MSControls.MsPanel
    Friend WithEvents chkSelezioneMultipla As MSControls.MsCheckBox
    Friend WithEvents cmbEsercizi As MSControls.MSComboBox
    Friend WithEvents cmdAnnullaEsercizio As MSControls.MSButton
    Friend WithEvents cmbPriorità As MSControls.MSComboBox
    Friend WithEvents cmdAnnullaPriorità As MSControls.MSButton
    Friend WithEvents lnkFiltriAggiuntivi As MSControls.MSLinkLabel
    Friend WithEvents pnlFiltriAggiuntivi As MSControls.MsPanel
    Friend WithEvents cmbTipoSchedaLavoro As MSControls.MSComboBox
    Friend WithEvents cmdAnnullaTipoSchedaLavoro As MSControls.MSButton
    Friend WithEvents lnkFornitore As MSControls.MSLinkLabel
    Friend WithEvents cmdAnnullaFornitore As MSControls.MSButton
    Friend WithEvents cmdFornitore As MSControls.MSButton
    Friend WithEvents cmdAmministratore As MSControls.MSButton
    Friend WithEvents lblAmministratore As System.Windows.Forms.Label
    Friend WithEvents cmdAnnullaAmministratore As MSControls.MSButton

#Region "Variabili"

    ''' <summary>
    ''' Gate read by AssegnaFornitore and lblAmministratore_TextChanged: while False, supplier
    ''' changes are ignored entirely and administrator label changes only update the clear button,
    ''' so no reload runs.
    ''' </summary>
    Private mFormPronto As Boolean
    ''' <summary>
    ''' Agenda whose Dettagli supply the rows and their selection, and which also carries the
    ''' supplier and administrator filters and the condominium used for circular prints.
    ''' </summary>
    Private mAgenda As CMSAgenda

#End Region

#Region "Assegna utente a appuntamenti"

    ''' <summary>
    ''' Adds each picked user to every selected agenda entry. An entry is saved only if its state
    ''' becomes psDettagliModificati after the additions; any other state is counted as unchanged
    ''' and nothing is written.
    ''' </summary>
    Private Sub cmdAssegnaAdUtente_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim oElemento As CMSAgenda_VirtualDettaglio
        Dim oUtente As CUtente

        Dim mSel As New CPerCollection(True, Me, MainDB)
        Dim nElementiModificati As Integer
        Dim nElementiNonModificati As Integer
        Dim nElementiNonModificatiPerErrore As Integer

        nElementiModificati = 0
        nElementiNonModificati = 0
        nElementiNonModificatiPerErrore = 0

        mSel.CaricaElementi(GetType(CUtente))
        ' Only users with no deactivation date are offered, sorted by username_.
        mSel.ListaCondizioni.AggiungiFiltro("", "Data_Disattivazione", " IS ", "Null")
        mSel.ListaOrdinamenti.Add("username_")
        mSel.Carica()
        mSel.MultiSelezione = True
        mSel.StatoDiRicerca = True

        ' Nothing happens if the picker is cancelled or closed with no user ticked; both the
        ' CreaForm result and a non-zero selection count are required.
        If (MainController.CreaForm(mSel, Me, sender, MainController.MainForm, Nothing, Me, Me, True, True, False) AndAlso (mSel.Selezionati.Count > 0)) Then

            For Each oElemento In GetElementiAgendaSelezionati()

                For Each oUtente In mSel.Selezionati()
                    oElemento.LinkElementoAgenda.AggiungiUtente(oUtente)
                Next

                ' Any Persisti result other than Efalse counts as a failure. Example: 5 selected
                ' entries where 3 save, 1 stays unmodified and 1 fails give three lines in the
                ' report and the critical icon.
                If (oElemento.LinkElementoAgenda.State = PerState.psDettagliModificati) Then
                    If (oElemento.LinkElementoAgenda.Persisti <> ePerErrori.Efalse) Then
                        nElementiNonModificatiPerErrore += 1
                    Else
                        nElementiModificati += 1
                    End If
                Else
                    nElementiNonModificati += 1
                End If

            Next

            ' The list is reloaded before the report so it already shows the saved state.
            CaricaLvwElenco(sender)

            Dim strMsg = ""
            Dim Stile As MsgBoxStyle

            ' The icon stays informational unless at least one save failed. If no agenda entry was
            ' selected, the report holds only the header line.
            Stile = vbInformation
            strMsg = "Risultato operazione:" & vbCrLf & vbCrLf

            If (nElementiModificati > 0) Then
                strMsg = strMsg & nElementiModificati & " scadenze modificate" & vbCrLf
            End If

            If (nElementiNonModificati > 0) Then
                strMsg = strMsg & nElementiNonModificati & " scadenze inalterate" & vbCrLf
            End If

            If (nElementiNonModificatiPerErrore > 0) Then
                strMsg = strMsg & nElementiNonModificatiPerErrore & " scadenze non modificate a causa di errori"
                Stile = vbCritical
            End If

            MSMsgBox(strMsg, , Stile)

        End If

    End Sub

    ''' <summary>
    ''' Mirror of cmdAssegnaAdUtente_Click that calls RimuoviUtente instead; it uses the same
    ''' picker, counters and report, so a change to one handler usually belongs in both.
    ''' </summary>
    Private Sub cmdRimuoviUtente_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim oElemento As CMSAgenda_VirtualDettaglio
        Dim oUtente As CUtente

        Dim mSel As New CPerCollection(True, Me, MainDB)
        Dim nElementiModificati As Integer
        Dim nElementiNonModificati As Integer
        Dim nElementiNonModificatiPerErrore As Integer

        nElementiModificati = 0
        nElementiNonModificati = 0
        nElementiNonModificatiPerErrore = 0

        mSel.CaricaElementi(GetType(CUtente))
        mSel.ListaCondizioni.AggiungiFiltro("", "Data_Disattivazione", " IS ", "Null")
        mSel.ListaOrdinamenti.Add("username_")
        mSel.Carica()
        mSel.MultiSelezione = True
        mSel.StatoDiRicerca = True

        If (MainController.CreaForm(mSel, Me, sender, MainController.MainForm, Nothing, Me, Me, True, True, False) AndAlso (mSel.Selezionati.Count > 0)) Then

            For Each oElemento In GetElementiAgendaSelezionati()
                For Each oUtente In mSel.Selezionati()
                    oElemento.LinkElementoAgenda.RimuoviUtente(oUtente)
                Next

                ' As in the assign handler, only entries whose state became psDettagliModificati
                ' are persisted; a result other than Efalse counts as an error.
                If (oElemento.LinkElementoAgenda.State = PerState.psDettagliModificati) Then
                    If (oElemento.LinkElementoAgenda.Persisti <> ePerErrori.Efalse) Then
                        nElementiNonModificatiPerErrore += 1
                    Else
                        nElementiModificati += 1
                    End If
                Else
                    nElementiNonModificati += 1

                End If
            Next

            CaricaLvwElenco(sender)

            Dim strMsg = ""
            Dim Stile As MsgBoxStyle

            Stile = vbInformation
            strMsg = "Risultato operazione:" & vbCrLf & vbCrLf

            If (nElementiModificati > 0) Then
                strMsg = strMsg & nElementiModificati & " scadenze modificate" & vbCrLf
            End If

            If (nElementiNonModificati > 0) Then
                strMsg = strMsg & nElementiNonModificati & " scadenze inalterate" & vbCrLf
            End If

            If (nElementiNonModificatiPerErrore > 0) Then
                strMsg = strMsg & nElementiNonModificatiPerErrore & " scadenze non modificate a causa di errori"
                Stile = vbCritical
            End If

            MSMsgBox(strMsg, , Stile)

        End If

    End Sub

#End Region

#Region "Stampe"

    ''' <summary>
    ''' Builds a fresh collection of the entries to act on. When pTipi is not empty, entries whose
    ''' IdTipo matches no "id" in pTipi are dropped. A Nothing or empty pTipi leaves the list
    ''' unfiltered.
    ''' </summary>
    Public Function GetElementiAgendaSelezionati(Optional ByRef pTipi As CPerCollection = Nothing) As CPerCollection

        Dim mListaSelezionati As New CPerCollection(True, Me, MainDB)
        Dim oElemento As CMSAgenda_VirtualDettaglio
        Dim iLoop As Integer

        mListaSelezionati.CaricaElementi(GetType(CMSAgenda_VirtualDettaglio))

        ' In multi-select mode the ticked rows are used; otherwise only the focused row is used,
        ' and the result is empty if there is none.
        If (chkSelezioneMultipla.Checked) Then
            mListaSelezionati.AggiungiSottoCollezione(mAgenda.Dettagli.Selezionati)
        Else
            oElemento = GetDettaglio()
            If (Assigned(oElemento)) Then
                mListaSelezionati.AggiungiNuovo(oElemento)
            End If
        End If

        If mListaSelezionati.Count > 0 AndAlso (COLL_IsNotEmpty(pTipi)) Then
            ' The loop walks backwards so that RemoveAt never shifts an index still to be visited.
            ' Example: IdTipo values 4, 7, 4 with pTipi holding id 4 keep index 2, remove index 1
            ' and keep index 0, leaving two entries.
            For iLoop = (mListaSelezionati.Count - 1) To 0 Step -1
                oElemento = mListaSelezionati(iLoop)
                If (pTipi.TrovaIlPrimoDalValoreDelCampo("id", oElemento.IdTipo) Is Nothing) Then mListaSelezionati.RemoveAt(iLoop)
            Next
        End If

        Return mListaSelezionati

    End Function

    ''' <summary>
    ''' Without multi-select this print takes every row in mAgenda.Dettagli, not just the focused
    ''' one. It merges the addressees of all those entries and opens the circular print for the
    ''' agenda's condominium.
    ''' </summary>
    Private Sub cmdStampaCircolariPostali_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim mDettagli As CPerCollection
        Dim oElemento As CMSAgenda_VirtualDettaglio
        Dim mAnagrafiche As CPerCollection

        If (chkSelezioneMultipla.Checked) Then
            mDettagli = mAgenda.Dettagli.Selezionati
        Else
            mDettagli = mAgenda.Dettagli
        End If

        If (mDettagli.Count > 0) Then

            mAnagrafiche = New CPerCollection(True, Me, MainDB)

            For Each oElemento In mDettagli
                mAnagrafiche.AggiungiSottoCollezione(oElemento.LinkElementoAgenda.GetAnagrafiche)
            Next

            ' An empty list of addressees and an empty list of entries produce two different
            ' warnings, so the user can tell the cases apart.
            If (mAnagrafiche.Count > 0) Then
                Dim frmStampe As New frmStampeCircolari
                frmStampe.Mostra(mAgenda.GetCondominio, , mAnagrafiche)
            Else
                MSMsgBox("Per queste scadenze non è possibile selezionare automaticamente le anagrafiche a cui inviare le comunicazioni...", , vbExclamation)
            End If

        Else
            MSMsgBox("Nessuna scadenza selezionata...", , vbExclamation)
        End If

    End Sub


    Private Sub cmdComunicazione_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' mSel stays Nothing, so the selection is not filtered by type.
        Dim mSel As CPerCollection = Nothing
        Dim mElementi As CPerCollection
        Dim eModelloTesto As eCCRModelloTesto

        mElementi = GetElementiAgendaSelezionati(mSel)
        If (mElementi.Count > 0) Then
            ' The text template is taken from the first entry only, and all entries are passed
            ' along with it; if that template is NonDefinito the handler does nothing and shows no
            ' message.
            eModelloTesto = CType(mElementi(0), CMSAgenda_VirtualDettaglio).LinkElementoAgenda.GeteEnumModelloTestoComunicazione
            If (eModelloTesto <> eCCRModelloTesto.NonDefinito) Then
                COMUNICAZIONI_Inizializza(Modal, mElementi, eModelloTesto, Me.Name)
            End If
        End If

    End Sub


#End Region

#Region "Esercizi e priorità"

    ''' <summary>
    ''' Clearing through cmdAnnullaEsercizio sets SelectedIndex to -1, which raises this handler
    ''' again; that disables the clear button and reloads the list without the exercise filter. The
    ''' priority and work-sheet type combos follow the same pattern.
    ''' </summary>
    Private Sub cmbEsercizi_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        cmdAnnullaEsercizio.Enabled = (cmbEsercizi.SelectedIndex <> -1)
        CaricaLvwElenco()

    End Sub

    Private Sub cmdAnnullaEsercizio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        cmbEsercizi.SelectedIndex = -1
    End Sub

    Private Sub cmbPriorità_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        cmdAnnullaPriorità.Enabled = (cmbPriorità.SelectedIndex <> -1)
        CaricaLvwElenco()
    End Sub

    Private Sub cmdAnnullaPriorità_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        cmbPriorità.SelectedIndex = -1
    End Sub

#End Region

#Region "Filtri aggiuntivi"

    ''' <summary>
    ''' Shows or hides the extra-filter panel and moves the three panels below it by the panel's
    ''' height. Example: with a height of 120, showing gives a variation of -120, so each Y grows by
    ''' 120; hiding lowers each Y by 120. Calls must alternate, because passing the same value twice
    ''' shifts the panels twice.
    ''' </summary>
    Public Sub AggiornaStatoPannelliLaterali(ByVal pMostraFiltriAggiuntivi As Boolean)

        Dim iVariazionePannelli As Integer

        iVariazionePannelli = pnlFiltriAggiuntivi.Height
        If (pMostraFiltriAggiuntivi) Then iVariazionePannelli = -iVariazionePannelli

        If Not (pMostraFiltriAggiuntivi) Then
            lnkFiltriAggiuntivi.Text = "Mostra filtri aggiuntivi"
        Else
            lnkFiltriAggiuntivi.Text = "Nascondi filtri aggiuntivi"
        End If

        pnlFiltriAggiuntivi.Visible = pMostraFiltriAggiuntivi
        pnlAgenda.Location = New Drawing.Point(pnlAgenda.Location.X, pnlAgenda.Location.Y - iVariazionePannelli)
        pnlStrumenti.Location = New Drawing.Point(pnlStrumenti.Location.X, pnlStrumenti.Location.Y - iVariazionePannelli)
        pnlStampa.Location = New Drawing.Point(pnlStampa.Location.X, pnlStampa.Location.Y - iVariazionePannelli)

    End Sub

    Private Sub lnkFiltriAggiuntivi_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        ' Deriving the new state from the current visibility keeps show and hide calls
        ' alternating.
        AggiornaStatoPannelliLaterali(Not pnlFiltriAggiuntivi.Visible)
    End Sub

    Private Sub cmbTipoSchedaLavoro_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        cmdAnnullaTipoSchedaLavoro.Enabled = (cmbTipoSchedaLavoro.SelectedIndex <> -1)
        CaricaLvwElenco()
    End Sub

    Private Sub cmdAnnullaTipoSchedaLavoro_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        cmbTipoSchedaLavoro.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Passing Nothing clears the supplier filter: the link falls back to DefaultTestoAttivo and
    ''' the clear button is disabled, because its state is derived from the link text.
    ''' </summary>
    Private Sub AssegnaFornitore(ByVal pAnagrafica As CAnagrafica)

        If (mFormPronto) Then

            mAgenda.LinkFornitore = pAnagrafica

            If (AssignedAndSet(mAgenda.LinkFornitore)) Then
                lnkFornitore.Text = mAgenda.LinkFornitore.RagioneSociale
            Else
                lnkFornitore.Text = lnkFornitore.DefaultTestoAttivo
            End If

            cmdAnnullaFornitore.Enabled = (lnkFornitore.Text <> lnkFornitore.DefaultTestoAttivo)

            CaricaLvwElenco()

        End If

    End Sub

    Private Sub cmdFornitore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim oAnagrafica As CAnagrafica

        ' If the supplier selection is cancelled and returns Nothing, the current supplier filter
        ' stays unchanged.
        oAnagrafica = SelezionaAnagrafica(Me, cmdFornitore)
        If (oAnagrafica IsNot Nothing) Then
            AssegnaFornitore(oAnagrafica)
        End If

    End Sub

    Private Sub cmdAnnullaFornitore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        AssegnaFornitore(Nothing)
    End Sub

#End Region

#Region "Conferma pagamenti e scadenze incarichi"

    ''' <summary>
    ''' Creates a one-item type filter from the "TipiAgenda" catalogue row whose Valore is
    ''' eTA_PagamentoFattura. It returns the linked object of each matching selected entry, so any
    ''' selected rows of other types are skipped.
    ''' </summary>
    Public Function GetPagamentiInScadenza() As CPerCollection

        Dim mSel As New CPerCollection(GetType(CCatalogo))
        Dim oElemento As CMSAgenda_VirtualDettaglio
        Dim mRegContPag As New CPerCollection(GetType(CRegistrazioneContabile_Pagamento))

        'Popolo le due liste separate da passare poi alle routine di conferma
        'e di eliminazione
        mSel.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("TipiAgenda").TrovaIlPrimoDalValoreDelCampo("Valore", CMSGestoreAgenda.eTipoAgenda.eTA_PagamentoFattura))
        For Each oElemento In GetElementiAgendaSelezionati(mSel)
            mRegContPag.AggiungiNuovo(oElemento.LinkElementoAgenda.LinkOggetto)
        Next

        Return mRegContPag

    End Function

    ''' <summary>
    ''' Same pattern as GetPagamentiInScadenza, restricted to work-sheet assignment entries; the
    ''' modify-deadline handler relies on every returned object being a CSchedaLavoro_Incarico.
    ''' </summary>
    Public Function GetScadenzeIncarichiLavori() As CPerCollection

        Dim mSel As New CPerCollection(GetType(CCatalogo))
        Dim oElemento As CMSAgenda_VirtualDettaglio
        Dim mSchedeLavoro As New CPerCollection(GetType(CSchedaLavoro_Incarico))

        'Popolo le due liste separate da passare poi alle routine di conferma
        'e di eliminazione
        mSel.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("TipiAgenda").TrovaIlPrimoDalValoreDelCampo("Valore", CMSGestoreAgenda.eTipoAgenda.eTA_SchedaLavoro_Incarico))
        For Each oElemento In GetElementiAgendaSelezionati(mSel)
            mSchedeLavoro.AggiungiNuovo(oElemento.LinkElementoAgenda.LinkOggetto)
        Next

        Return mSchedeLavoro

    End Function

    ''' <summary>
    ''' Same pattern as GetPagamentiInScadenza for insurance entries; the linked objects are
    ''' collected as policies.
    ''' </summary>
    Public Function GetScadenzePolizza() As CPerCollection

        Dim mSel As New CPerCollection(GetType(CCatalogo))
        Dim oElemento As CMSAgenda_VirtualDettaglio
        Dim mPolizze As New CPerCollection(GetType(CPolizza))

        'Popolo le due liste separate da passare poi alle routine di conferma
        'e di eliminazione
        mSel.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("TipiAgenda").TrovaIlPrimoDalValoreDelCampo("Valore", CMSGestoreAgenda.eTipoAgenda.eTA_Assicurazioni))
        For Each oElemento In GetElementiAgendaSelezionati(mSel)
            mPolizze.AggiungiNuovo(oElemento.LinkElementoAgenda.LinkOggetto)
        Next

        Return mPolizze

    End Function

    ''' <summary>
    ''' Same pattern for lift inspection entries; the result collection is typed as lifts.
    ''' </summary>
    Public Function GetScadenzeRevisioneAscensori() As CPerCollection

        Dim mSel As New CPerCollection(GetType(CCatalogo))
        Dim oElemento As CMSAgenda_VirtualDettaglio
        Dim mElementi As New CPerCollection(GetType(CAscensore))

        'Popolo le due liste separate da passare poi alle routine di conferma
        'e di eliminazione
        mSel.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("TipiAgenda").TrovaIlPrimoDalValoreDelCampo("Valore", CMSGestoreAgenda.eTipoAgenda.eTA_Ascensori_Revisione))
        For Each oElemento In GetElementiAgendaSelezionati(mSel)
            mElementi.AggiungiNuovo(oElemento.LinkElementoAgenda.LinkOggetto)
        Next

        Return mElementi

    End Function


    ''' <summary>
    ''' Same as GetScadenzeRevisioneAscensori, but the filter uses the lift contract agenda type.
    ''' </summary>
    Public Function GetScadenzeContrattoAscensori() As CPerCollection

        Dim mSel As New CPerCollection(GetType(CCatalogo))
        Dim oElemento As CMSAgenda_VirtualDettaglio
        Dim mElementi As New CPerCollection(GetType(CAscensore))

        'Popolo le due liste separate da passare poi alle routine di conferma
        'e di eliminazione
        mSel.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("TipiAgenda").TrovaIlPrimoDalValoreDelCampo("Valore", CMSGestoreAgenda.eTipoAgenda.eTA_Ascensori_Contratto))

        For Each oElemento In GetElementiAgendaSelezionati(mSel)
            mElementi.AggiungiNuovo(oElemento.LinkElementoAgenda.LinkOggetto)
        Next

        Return mElementi

    End Function


    ''' <summary>
    ''' Unlike the other getters, this one returns the agenda entries themselves rather than their
    ''' linked objects, filtered by the type the caller passes in.
    ''' </summary>
    Public Function GetScadenzeElementoGenericoAgenda(ByVal pTipo As CMSGestoreAgenda.eTipoAgenda) As CPerCollection

        Dim mSel As New CPerCollection(GetType(CCatalogo))
        Dim oElemento As CMSAgenda_VirtualDettaglio
        Dim mElementi As New CPerCollection(GetType(CMSAgenda_Elemento))

        'Popolo le due liste separate da passare poi alle routine di conferma
        'e di eliminazione
        mSel.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("TipiAgenda").TrovaIlPrimoDalValoreDelCampo("Valore", pTipo))
        For Each oElemento In GetElementiAgendaSelezionati(mSel)
            mElementi.AggiungiNuovo(oElemento.LinkElementoAgenda)
        Next

        Return mElementi

    End Function
#End Region

#Region "Conferma pagamenti"
    ''' <summary>
    ''' Answering Yes asks for one date for every payment. Answering No leaves dDataPagamento as
    ''' Nothing, and the final argument to PAGAMENTI_Conferma is then True. The list is reloaded and
    ''' the log shown only when the confirmation returns True.
    ''' </summary>
    Private Sub mnuConfermaPagamenti_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim mLog As New List(Of CMessaggio)
        Dim dDataPagamento As Date = Nothing

        If (MSMsgBox("Si desidera indicare una data specifica da utilizzare per tutti i pagamenti selezionati?" & vbCrLf & vbCrLf & _
             "Rispondendo ""NO"" verrà usata la data attualmente visualizzata in agenda", , vbQuestion Or vbYesNo Or vbDefaultButton2) = vbYes) Then

            Dim oFrmChiediData As New frmChiediData
            dDataPagamento = oFrmChiediData.Mostra("CONFERMA PAGAMENTI", "Data di pagamento", "Indicare la data Date assegnare ai pagamenti", Nothing)
            ' A default Date back from the dialog means it was cancelled, so nothing is confirmed.
            If (dDataPagamento = Nothing) Then Exit Sub
        End If

        Dim mPagamenti As CPerCollection
        Dim mElementiDaConfermare As CPerCollection

        mPagamenti = GetPagamentiInScadenza()
        mElementiDaConfermare = PAGAMENTI_ConvertiPagamentiInPagamentiDaconfermare(mPagamenti)

        If (PAGAMENTI_Conferma(mElementiDaConfermare, mLog, , dDataPagamento, dDataPagamento = Nothing)) Then
            CaricaLvwElenco()
            PAGAMENTI_MostraLog(mLog, "CONFERMA PAGAMENTI")
        End If

    End Sub

#End Region

#Region "Elimina pagamenti"

    ''' <summary>
    ''' Deletion works on the same payment set that confirmation uses, and the list is reloaded only
    ''' when PAGAMENTI_Elimina reports success.
    ''' </summary>
    Private Sub mnuEliminaPagamenti_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim mPagamenti As CPerCollection

        mPagamenti = GetPagamentiInScadenza()

        If (PAGAMENTI_Elimina(mPagamenti)) Then CaricaLvwElenco()

    End Sub

#End Region

#Region "Gestione contabile"
    ''' <summary>
    ''' Runs only if the current workstation's licence allows rate printing. It acts on the focused
    ''' row alone, even in multi-select mode.
    ''' </summary>
    Private Sub mnuStampaRate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        'Controllo e se il programma gira su Terminal Server
        'ho una stampata per ogni pdc
        If Not (MainGestoreServizi.GetLicenzaGeCo.GetPostazioneAttuale.PuòUsareQuestaFunzione(eFunzioniGeCo.StampaRateEmesse, True, "AGENDA - Stampa rate")) Then Exit Sub

        Dim oElemento As CMSAgenda_VirtualDettaglio
        oElemento = GetDettaglio()
        If (oElemento Is Nothing) Then Exit Sub

        ' The focused entry's linked object is assigned to a CGruppoRate_Scadenza, so this menu
        ' only makes sense for rate-deadline entries. The condominium, quota mode and active flag
        ' all come from that rate group's exercise.
        Dim oGruppoRateScadenza As CGruppoRate_Scadenza = oElemento.LinkElementoAgenda.LinkOggetto
        Dim oGruppoRate As CGruppoRate = oGruppoRateScadenza.LinkGruppoRate

        Dim oFrmStampaCircRate As New frmStampeRate
        Dim mPerRate As New CPerCollection(GetType(CGruppoRate_Scadenza))

        mPerRate.AggiungiNuovo(oGruppoRateScadenza)
        oFrmStampaCircRate.Mostra(oGruppoRate.LinkEsercizio.LinkCondominio, mPerRate, oGruppoRate.LinkEsercizio.QuotePersona, oGruppoRate.LinkEsercizio.Attivo)

    End Sub

#End Region

#Region "Filtro amministratore"

    ''' <summary>
    ''' Emptying the label raises lblAmministratore_TextChanged, which reloads the list when the
    ''' form is ready. If the label was already empty, no event fires.
    ''' </summary>
    Private Sub cmdAnnullaAmministratore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        mAgenda.LinkAmministratore = Nothing
        lblAmministratore.Text = ""
    End Sub

    Private Sub cmdAmministratore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim mSel As New CPerCollection(True, Me, MainDB)
        Dim oAmministratore As CAmministratore

        ' The picker result is cast to CAmministratore; a cancelled pick leaves the filter
        ' untouched, and mSel is freed either way.
        mSel.CaricaElementi(GetType(CAmministratore), "Elenco amministratori", True, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        mSel.StatoDiRicerca = True

        oAmministratore = CType(MainController.CreaForm(mSel, Nothing, cmdAmministratore, MainController.MainForm, Nothing, Me, Nothing, True, True, False), CAmministratore)
        If (Assigned(oAmministratore)) Then
            AssegnaAmministratore(oAmministratore)
        End If

        mSel.Free(Me)
        mSel.StatoDiRicerca = False

    End Sub

    ''' <summary>
    ''' The reload is driven by the label's TextChanged event, so it happens only if the composed
    ''' code-and-name text differs from the current text. pAmministratore and its LinkAnagrafica
    ''' must not be Nothing, because both are dereferenced.
    ''' </summary>
    Public Sub AssegnaAmministratore(ByVal pAmministratore As CAmministratore)
        mAgenda.LinkAmministratore = pAmministratore
        lblAmministratore.Text = Txt_ConcatenaStringa(mAgenda.LinkAmministratore.LinkAnagrafica.Codice, mAgenda.LinkAmministratore.LinkAnagrafica.RagioneSociale, " ", False)
    End Sub

    Private Sub lblAmministratore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' The only path through which the administrator filter triggers a reload. An empty label also
    ''' clears mAgenda.LinkAmministratore, which keeps the label and the filter in step.
    ''' </summary>
    Private Sub lblAmministratore_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        cmdAnnullaAmministratore.Enabled = (lblAmministratore.Text <> "")

        If (mFormPronto) Then
            If (lblAmministratore.Text = "") Then mAgenda.LinkAmministratore = Nothing
            CaricaLvwElenco()
        End If

    End Sub

#End Region

#Region "Modifica data scadenza incarico"

    ''' <summary>
    ''' Asks for a new deadline and applies it to every selected work-sheet assignment, persisting
    ''' each assignment's work sheet. Each failure adds two log lines and each success is counted.
    ''' Example: 4 assignments with 1 failure produce a summary for 3 followed by the two error
    ''' lines.
    ''' </summary>
    Private Sub mnuModificaDataScadenzaIncarico_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim oFrmChiediData As New frmChiediData
        Dim dDataScadenza As Date

        dDataScadenza = oFrmChiediData.Mostra("AGENDA", "Scheda lavoro - incarico", "Nuova scadenza incarico da assegnare", Nothing, False)

        Dim oIncarico As CSchedaLavoro_Incarico
        Dim strDescrizione As String
        Dim mLog As List(Of CMessaggio)
        Dim oMessaggio As CMessaggio
        Dim strTitolo As String
        Dim nAggiornati As Integer

        ' A default Date means the dialog was cancelled, and nothing is changed.
        If (dDataScadenza <> Nothing) Then

            mLog = New List(Of CMessaggio)
            strTitolo = "Modifica data scadenza incarico"
            nAggiornati = 0

            For Each oIncarico In GetScadenzeIncarichiLavori()

                oIncarico.DataCompletamentoPrevisto = dDataScadenza

                ' The description is set to another value and then restored, so it ends as it was.
                ' The same is done on the owning work sheet just before it is saved.
                strDescrizione = oIncarico.Descrizione
                oIncarico.Descrizione = "dfdggkdfgkljkl"
                oIncarico.Descrizione = strDescrizione

                strDescrizione = oIncarico.LinkSchedaLavoro.Descrizione
                oIncarico.LinkSchedaLavoro.Descrizione = "gjkghgrnm939"
                oIncarico.LinkSchedaLavoro.Descrizione = strDescrizione

                ' The save goes through the owning work sheet, not through the assignment itself;
                ' any result other than Efalse is logged as an error.
                If (oIncarico.LinkSchedaLavoro.Persisti(True, True, False, Nothing, False, True, True) <> ePerErrori.Efalse) Then
                    oMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, oIncarico.LinkSchedaLavoro.CreaDescrizioneLunga(False), strTitolo, "", False)
                    oMessaggio.Oggetto = oIncarico.LinkSchedaLavoro
                    mLog.Add(oMessaggio)
                    oMessaggio = New CMessaggio(Nothing, "Errore nell'aggiornamento della data di scadenza incarico", strTitolo, "", False)
                    oMessaggio.Oggetto = oIncarico.LinkSchedaLavoro
                    mLog.Add(oMessaggio)
                Else
                    nAggiornati += 1
                End If

            Next

            ' The summary is inserted at index 0 so it appears above any error lines.
            If (nAggiornati > 0) Then
                oMessaggio = New CMessaggio(My.Resources.Lvw_Ok16, "Aggiornamento " & Txt_SingolarePlurale(nAggiornati, "scadenza incarico", "scadenze incarichi", "", True), "Risultato", "", False)
                mLog.Insert(0, oMessaggio)
            End If

            CaricaLvwElenco()

            ' With nothing selected, or after all successes with no errors, only the summary or
            ' nothing at all is logged; the window opens only when the log has entries.
            If (mLog.Count <> 0) Then
                Dim oFrmMessaggio As New frmMessaggio
                oFrmMessaggio.Carica(0, mLog, "Scheda lavoro - incarico", "Aggiornamento data scadenza", "Dettagli del messaggio", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
            End If

        End If

    End Sub

#End Region

End Class
