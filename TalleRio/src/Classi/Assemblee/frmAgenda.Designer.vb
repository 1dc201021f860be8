''' <summary>
''' The layout of frmAgenda (its code is in frmAgenda.vb and qui.frmAgenda.vb): on the left the
''' filters (administrator, year, priority, the additional filters on work-order type and
''' supplier), the start date, the tools and the prints; on the right the list of the agenda's
''' deadlines. The agenda shown is the CMSAgenda the form was opened for (CMSAgenda.RichiamaModifica).
''' </summary>
Partial Public Class frmAgenda

    Private ReadOnly pnlSinistra As New Panel
    Private ReadOnly grdElenco As New DataGridView
    Private ReadOnly lblEsercizio As New Label
    Private ReadOnly lblPriorità As New Label
    Private ReadOnly lblTitoloAmministratore As New Label
    Private ReadOnly lblTipoSchedaLavoro As New Label
    Private ReadOnly lblDataInizio As New Label
    Private WithEvents dtpDataInizio As New DateTimePicker
    Private ReadOnly cmdAssegnaAdUtente As New MSControls.MSButton
    Private ReadOnly cmdRimuoviUtente As New MSControls.MSButton
    Private ReadOnly cmdModificaScadenze As New MSControls.MSButton
    Private ReadOnly cmdDettagli As New MSControls.MSButton
    Private ReadOnly cmdStampaCircolariPostali As New MSControls.MSButton
    Private ReadOnly cmdComunicazione As New MSControls.MSButton
    Private ReadOnly cmdStampaRate As New MSControls.MSButton
    Private ReadOnly mnuModificaScadenze As New ContextMenuStrip

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        pnlStampa = New MSControls.MsPanel
        pnlStrumenti = New MSControls.MsPanel
        pnlAgenda = New MSControls.MsPanel
        chkSelezioneMultipla = New MSControls.MsCheckBox
        cmbEsercizi = New MSControls.MSComboBox
        cmdAnnullaEsercizio = New MSControls.MSButton
        cmbPriorità = New MSControls.MSComboBox
        cmdAnnullaPriorità = New MSControls.MSButton
        lnkFiltriAggiuntivi = New MSControls.MSLinkLabel
        pnlFiltriAggiuntivi = New MSControls.MsPanel
        cmbTipoSchedaLavoro = New MSControls.MSComboBox
        cmdAnnullaTipoSchedaLavoro = New MSControls.MSButton
        lnkFornitore = New MSControls.MSLinkLabel
        cmdAnnullaFornitore = New MSControls.MSButton
        cmdFornitore = New MSControls.MSButton
        cmdAmministratore = New MSControls.MSButton
        lblAmministratore = New Label
        cmdAnnullaAmministratore = New MSControls.MSButton

        Me.SuspendLayout()
        Me.Text = "AGENDA"
        Me.Size = New Size(1000, 640)
        Me.StartPosition = FormStartPosition.CenterParent

        pnlSinistra.Dock = DockStyle.Left
        pnlSinistra.Width = 270
        pnlSinistra.AutoScroll = True

        ' Filters always shown.
        lblTitoloAmministratore.Text = "Amministratore"
        lblTitoloAmministratore.SetBounds(8, 8, 250, 16)
        lblAmministratore.SetBounds(8, 26, 170, 23)
        lblAmministratore.BorderStyle = BorderStyle.FixedSingle
        cmdAmministratore.Text = "..."
        cmdAmministratore.SetBounds(182, 25, 36, 25)
        cmdAnnullaAmministratore.Text = "X"
        cmdAnnullaAmministratore.SetBounds(222, 25, 36, 25)
        cmdAnnullaAmministratore.Enabled = False

        lblEsercizio.Text = "Esercizio"
        lblEsercizio.SetBounds(8, 56, 250, 16)
        cmbEsercizi.DropDownStyle = ComboBoxStyle.DropDownList
        cmbEsercizi.SetBounds(8, 74, 210, 23)
        cmdAnnullaEsercizio.Text = "X"
        cmdAnnullaEsercizio.SetBounds(222, 73, 36, 25)
        cmdAnnullaEsercizio.Enabled = False

        lblPriorità.Text = "Priorità"
        lblPriorità.SetBounds(8, 104, 250, 16)
        cmbPriorità.DropDownStyle = ComboBoxStyle.DropDownList
        cmbPriorità.SetBounds(8, 122, 210, 23)
        cmdAnnullaPriorità.Text = "X"
        cmdAnnullaPriorità.SetBounds(222, 121, 36, 25)
        cmdAnnullaPriorità.Enabled = False

        chkSelezioneMultipla.Text = "Selezione multipla"
        chkSelezioneMultipla.SetBounds(8, 152, 250, 22)

        lnkFiltriAggiuntivi.Text = "Mostra filtri aggiuntivi"
        lnkFiltriAggiuntivi.SetBounds(8, 178, 250, 18)

        ' Additional filters: hidden at start; AggiornaStatoPannelliLaterali moves the panels below.
        pnlFiltriAggiuntivi.SetBounds(0, 200, 266, 100)
        pnlFiltriAggiuntivi.Visible = False
        lblTipoSchedaLavoro.Text = "Tipo scheda lavoro"
        lblTipoSchedaLavoro.SetBounds(8, 2, 250, 16)
        cmbTipoSchedaLavoro.DropDownStyle = ComboBoxStyle.DropDownList
        cmbTipoSchedaLavoro.SetBounds(8, 20, 210, 23)
        cmdAnnullaTipoSchedaLavoro.Text = "X"
        cmdAnnullaTipoSchedaLavoro.SetBounds(222, 19, 36, 25)
        cmdAnnullaTipoSchedaLavoro.Enabled = False
        lnkFornitore.DefaultTestoAttivo = "Fornitore degli incarichi"
        lnkFornitore.Text = lnkFornitore.DefaultTestoAttivo
        lnkFornitore.SetBounds(8, 56, 170, 20)
        cmdFornitore.Text = "..."
        cmdFornitore.SetBounds(182, 52, 36, 25)
        cmdAnnullaFornitore.Text = "X"
        cmdAnnullaFornitore.SetBounds(222, 52, 36, 25)
        cmdAnnullaFornitore.Enabled = False
        pnlFiltriAggiuntivi.Controls.AddRange(New Control() {lblTipoSchedaLavoro, cmbTipoSchedaLavoro, cmdAnnullaTipoSchedaLavoro, lnkFornitore, cmdFornitore, cmdAnnullaFornitore})

        ' Start date of the agenda.
        pnlAgenda.SetBounds(0, 200, 266, 56)
        lblDataInizio.Text = "Scadenze dal"
        lblDataInizio.SetBounds(8, 2, 250, 16)
        dtpDataInizio.Format = DateTimePickerFormat.Short
        dtpDataInizio.ShowCheckBox = True
        dtpDataInizio.SetBounds(8, 20, 210, 23)
        pnlAgenda.Controls.AddRange(New Control() {lblDataInizio, dtpDataInizio})

        ' Tools.
        pnlStrumenti.SetBounds(0, 260, 266, 136)
        cmdDettagli.Text = "Apri scadenza"
        cmdDettagli.SetBounds(8, 2, 250, 28)
        cmdAssegnaAdUtente.Text = "Assegna a utenti..."
        cmdAssegnaAdUtente.SetBounds(8, 34, 250, 28)
        cmdRimuoviUtente.Text = "Rimuovi utenti..."
        cmdRimuoviUtente.SetBounds(8, 66, 250, 28)
        cmdModificaScadenze.Text = "Modifica scadenze..."
        cmdModificaScadenze.SetBounds(8, 98, 250, 28)
        pnlStrumenti.Controls.AddRange(New Control() {cmdDettagli, cmdAssegnaAdUtente, cmdRimuoviUtente, cmdModificaScadenze})

        mnuModificaScadenze.Items.Add("Conferma pagamenti", Nothing, AddressOf mnuConfermaPagamenti_Click)
        mnuModificaScadenze.Items.Add("Elimina pagamenti", Nothing, AddressOf mnuEliminaPagamenti_Click)
        mnuModificaScadenze.Items.Add("Data scadenza incarico", Nothing, AddressOf mnuModificaDataScadenzaIncarico_Click)
        mnuModificaScadenze.Items.Add("Scadenza polizza", Nothing, AddressOf mnuModificaScadenzaPolizza_Click)
        mnuModificaScadenze.Items.Add("Revisione ascensore", Nothing, AddressOf mnuModificaScadenzaRevisioneAscensore_Click)
        mnuModificaScadenze.Items.Add("Contratto ascensore", Nothing, AddressOf mnuModificaScadenzaContrattoAscensore_Click)
        mnuModificaScadenze.Items.Add("Certificato prevenzione incendi", Nothing, AddressOf mnuModificaScadenzaCPI_Click)
        mnuModificaScadenze.Items.Add("Verifica messa a terra biennale", Nothing, AddressOf mnuModificaScadenzaTerra2_Click)
        mnuModificaScadenze.Items.Add("Verifica messa a terra quinquennale", Nothing, AddressOf mnuModificaScadenzaTerra5_Click)

        ' Prints.
        pnlStampa.SetBounds(0, 400, 266, 104)
        cmdStampaCircolariPostali.Text = "Circolari postali"
        cmdStampaCircolariPostali.SetBounds(8, 2, 250, 28)
        cmdComunicazione.Text = "Comunicazione"
        cmdComunicazione.SetBounds(8, 34, 250, 28)
        cmdStampaRate.Text = "Stampa rate"
        cmdStampaRate.SetBounds(8, 66, 250, 28)
        pnlStampa.Controls.AddRange(New Control() {cmdStampaCircolariPostali, cmdComunicazione, cmdStampaRate})

        pnlSinistra.Controls.AddRange(New Control() {lblTitoloAmministratore, lblAmministratore, cmdAmministratore, cmdAnnullaAmministratore,
                                                     lblEsercizio, cmbEsercizi, cmdAnnullaEsercizio, lblPriorità, cmbPriorità, cmdAnnullaPriorità,
                                                     chkSelezioneMultipla, lnkFiltriAggiuntivi, pnlFiltriAggiuntivi, pnlAgenda, pnlStrumenti, pnlStampa})

        grdElenco.Dock = DockStyle.Fill
        grdElenco.ReadOnly = True
        grdElenco.AllowUserToAddRows = False
        grdElenco.AllowUserToDeleteRows = False
        grdElenco.RowHeadersVisible = False
        grdElenco.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grdElenco.MultiSelect = False
        grdElenco.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grdElenco.Columns.Add("Data", "Data")
        grdElenco.Columns.Add("Tipo", "Tipo")
        grdElenco.Columns.Add("Condominio", "Condominio")
        grdElenco.Columns.Add("Descrizione", "Descrizione")
        grdElenco.Columns("Descrizione").FillWeight = 300

        Me.Controls.Add(grdElenco)
        Me.Controls.Add(pnlSinistra)

        ' The handlers of frmAgenda.vb and qui.frmAgenda.vb are joined here.
        AddHandler cmdAssegnaAdUtente.Click, AddressOf cmdAssegnaAdUtente_Click
        AddHandler cmdRimuoviUtente.Click, AddressOf cmdRimuoviUtente_Click
        AddHandler cmdStampaCircolariPostali.Click, AddressOf cmdStampaCircolariPostali_Click
        AddHandler cmdComunicazione.Click, AddressOf cmdComunicazione_Click
        AddHandler cmdStampaRate.Click, AddressOf mnuStampaRate_Click
        AddHandler cmdDettagli.Click, AddressOf mnuDettagli_Click
        AddHandler cmdModificaScadenze.Click, AddressOf cmdModificaScadenze_Click
        AddHandler cmbEsercizi.SelectedIndexChanged, AddressOf cmbEsercizi_SelectedIndexChanged
        AddHandler cmdAnnullaEsercizio.Click, AddressOf cmdAnnullaEsercizio_Click
        AddHandler cmbPriorità.SelectedIndexChanged, AddressOf cmbPriorità_SelectedIndexChanged
        AddHandler cmdAnnullaPriorità.Click, AddressOf cmdAnnullaPriorità_Click
        AddHandler lnkFiltriAggiuntivi.LinkClicked, AddressOf lnkFiltriAggiuntivi_LinkClicked
        AddHandler cmbTipoSchedaLavoro.SelectedIndexChanged, AddressOf cmbTipoSchedaLavoro_SelectedIndexChanged
        AddHandler cmdAnnullaTipoSchedaLavoro.Click, AddressOf cmdAnnullaTipoSchedaLavoro_Click
        AddHandler cmdFornitore.Click, AddressOf cmdFornitore_Click
        AddHandler cmdAnnullaFornitore.Click, AddressOf cmdAnnullaFornitore_Click
        AddHandler cmdAmministratore.Click, AddressOf cmdAmministratore_Click
        AddHandler cmdAnnullaAmministratore.Click, AddressOf cmdAnnullaAmministratore_Click
        AddHandler lblAmministratore.Click, AddressOf lblAmministratore_Click
        AddHandler lblAmministratore.TextChanged, AddressOf lblAmministratore_TextChanged
        AddHandler grdElenco.CellDoubleClick, AddressOf grdElenco_CellDoubleClick
        AddHandler grdElenco.SelectionChanged, AddressOf grdElenco_SelectionChanged
        AddHandler chkSelezioneMultipla.CheckedChanged, AddressOf chkSelezioneMultipla_CheckedChanged
        AddHandler Me.Load, AddressOf frmAgenda_Load

        Me.ResumeLayout(False)
    End Sub

    Private Sub frmAgenda_Load(sender As Object, e As EventArgs)
        mAgenda = TryCast(MainController.TrovaCaller(Me), CMSAgenda)
        If mAgenda Is Nothing Then
            mAgenda = New CMSAgenda
            mAgenda.DataInizio = Today
        End If
        If mAgenda.SoloPromemoriaScaduti Then Me.Text = "AGENDA - PROMEMORIA SCADUTI"

        Dim vEsercizi As New CPerCollection(True, Me, MainDB)
        vEsercizi.CaricaElementi(GetType(CEsercizio))
        vEsercizi.ListaCondizioni.AggiungiFiltro("", "Attivo", " = ", "'S'")
        vEsercizi.Carica()
        For Each vEsercizio As CPerElement In vEsercizi
            cmbEsercizi.Items.Add(vEsercizio)
        Next
        For Each vPriorita As CPerElement In MainDB.TrovaCollezioneGlobale(CSchedaLavoro.NOME_CATALOGO_PRIORITA)
            cmbPriorità.Items.Add(vPriorita)
        Next
        For Each vTipo As CPerElement In MainDB.TrovaCollezioneGlobale(CSchedaLavoro.NOME_CATALOGO_TIPI)
            cmbTipoSchedaLavoro.Items.Add(vTipo)
        Next
        If mAgenda.DataInizio <> Date.MinValue Then
            dtpDataInizio.Value = mAgenda.DataInizio
            dtpDataInizio.Checked = True
        Else
            dtpDataInizio.Checked = False
        End If

        mFormPronto = True
        CaricaLvwElenco()
    End Sub

    Private Sub dtpDataInizio_ValueChanged(sender As Object, e As EventArgs) Handles dtpDataInizio.ValueChanged
        If Not mFormPronto Then Exit Sub
        CaricaLvwElenco()
    End Sub

    Private Sub cmdModificaScadenze_Click(sender As Object, e As EventArgs)
        mnuModificaScadenze.Show(cmdModificaScadenze, New Point(0, cmdModificaScadenze.Height))
    End Sub

    ''' <summary>Reloads the deadlines with the filters shown and fills the list.</summary>
    Public Sub CaricaLvwElenco(Optional ByVal sender As Object = Nothing)
        If Not mFormPronto OrElse mAgenda Is Nothing Then Exit Sub

        mAgenda.LinkEsercizio = TryCast(cmbEsercizi.SelectedItem, CEsercizio)
        mAgenda.LinkPriorita = TryCast(cmbPriorità.SelectedItem, CCatalogo)
        mAgenda.LinkTipoSchedaLavoro = TryCast(cmbTipoSchedaLavoro.SelectedItem, CCatalogo)
        mAgenda.DataInizio = If(dtpDataInizio.Checked, dtpDataInizio.Value.Date, Date.MinValue)

        grdElenco.Rows.Clear()
        For Each vDettaglio As CMSAgenda_VirtualDettaglio In mAgenda.GetDettagli(True)
            Dim i As Integer = grdElenco.Rows.Add(FormattaData(vDettaglio.Data), vDettaglio.Tipo, vDettaglio.CodiceCondominio, vDettaglio.Descrizione)
            grdElenco.Rows(i).Tag = vDettaglio
        Next
        AggiornaSelezionati()
    End Sub

    ''' <summary>The deadline of the current row (Nothing when the list is empty).</summary>
    Public Function GetDettaglio() As CMSAgenda_VirtualDettaglio
        If grdElenco.CurrentRow Is Nothing Then Return Nothing
        Return TryCast(grdElenco.CurrentRow.Tag, CMSAgenda_VirtualDettaglio)
    End Function

    ''' <summary>Opens the current deadline: with pOggetto the object it comes from, when there is one, otherwise the deadline itself.</summary>
    Public Sub VisualizzaElementoAgenda(ByVal pOggetto As Boolean)
        Dim vDettaglio As CMSAgenda_VirtualDettaglio = GetDettaglio()
        If vDettaglio Is Nothing OrElse Not AssignedAndSet(vDettaglio.LinkElementoAgenda) Then Exit Sub
        Dim vElemento As CMSAgenda_Elemento = vDettaglio.LinkElementoAgenda
        If pOggetto AndAlso AssignedAndSet(vElemento.LinkOggetto) Then
            If vElemento.LinkOggetto.RichiamaModificaModale(Me, Nothing) Then CaricaLvwElenco()
        Else
            If vElemento.RichiamaModificaModale(Me, Nothing) Then CaricaLvwElenco()
        End If
    End Sub

    Private Sub grdElenco_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 Then VisualizzaElementoAgenda(True)
    End Sub

    Private Sub chkSelezioneMultipla_CheckedChanged(sender As Object, e As EventArgs)
        grdElenco.MultiSelect = chkSelezioneMultipla.Checked
        AggiornaSelezionati()
    End Sub

    Private Sub grdElenco_SelectionChanged(sender As Object, e As EventArgs)
        AggiornaSelezionati()
    End Sub

    ''' <summary>Copies the rows selected in the list into the agenda's selected deadlines.</summary>
    Private Sub AggiornaSelezionati()
        If mAgenda Is Nothing Then Exit Sub
        Dim vDettagli As CPerDetails = mAgenda.Dettagli
        vDettagli.SetTuttiSelezionati(False)
        For Each vRiga As DataGridViewRow In grdElenco.SelectedRows
            Dim vDettaglio As CMSAgenda_VirtualDettaglio = TryCast(vRiga.Tag, CMSAgenda_VirtualDettaglio)
            If vDettaglio IsNot Nothing Then vDettagli.SettaInSelezionati(vDettaglio, True)
        Next
    End Sub

End Class
