' Layout of frmSceltaAnagrafica in its plainest working form: the search filters, the condominium
' filters and the list of people, with the controls its code uses.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmSceltaAnagrafica

    Private components As System.ComponentModel.IContainer

    Friend WithEvents pnlFiltri As MsPanel
    Friend WithEvents txtNome As MSTextBox
    Friend WithEvents chkPerIniziale As MsCheckBox
    Friend WithEvents txtCF_PIVA As MSTextBox
    Friend WithEvents txtCodice As MSTextBox
    Friend WithEvents cmbCategoria As MSComboBox
    Friend WithEvents Button8 As MSButton
    Friend WithEvents chkSoloFornitori As MsCheckBox
    Friend WithEvents chkPEC As MsCheckBox
    Friend WithEvents optEmailTutti As MsRadioButton
    Friend WithEvents optEmailSi As MsRadioButton
    Friend WithEvents optEmailNo As MsRadioButton
    Friend WithEvents optSmsTutti As MsRadioButton
    Friend WithEvents optSmsSi As MsRadioButton
    Friend WithEvents optSmsNo As MsRadioButton
    Friend WithEvents optAManoTutti As MsRadioButton
    Friend WithEvents optAManoSi As MsRadioButton
    Friend WithEvents optAManoNo As MsRadioButton
    Friend WithEvents chkMostraIndirizzoPostaleAncheSeEmail As MsCheckBox
    Friend WithEvents cmdMostraTutti As MSButton
    Friend WithEvents pnlCondominio As MsPanel
    Friend WithEvents pnlCodCond As MsPanel
    Friend WithEvents pnlEsercizio As MsPanel
    Friend WithEvents pnlRuolo As MsPanel
    Friend WithEvents chkPresentiNelCondominio As MsCheckBox
    Friend WithEvents chkAttuali As MsCheckBox
    Friend WithEvents chkSoloPercentualeBilancioNonNulla As MsCheckBox
    Friend WithEvents chkIncludiAncheNoInvioComunicazioni As MsCheckBox
    Friend WithEvents chkMostraInterno As MsCheckBox
    Friend WithEvents txtCollegatiAlCondominio As MSTextBox
    Friend WithEvents cmdCollegatiAlCondominio As MSButton
    Friend WithEvents cmdAnnullaCollegatiAlCondominio As MSButton
    Friend WithEvents lblCollegatiAlCondominio As System.Windows.Forms.Label
    Friend WithEvents lnkScale As MSLinkLabel
    Friend WithEvents lblInterno As System.Windows.Forms.Label
    Friend WithEvents txtInterno As MSTextBox
    Friend WithEvents cmbEsercizi As MSComboBox
    Friend WithEvents chkEserciziAttivi As MsCheckBox
    Friend WithEvents lnkRuoli As MSLinkLabel
    Friend WithEvents cmdAnnullaRuoli As MSButton
    Friend WithEvents MsTopPanel As MSTopPanel
    Friend WithEvents pnlElenco As MsPanel
    Friend WithEvents lvwElenco As MSListView
    Friend WithEvents cmdTutti As MSButton
    Friend WithEvents cmdNessuno As MSButton
    Friend WithEvents cmdOK As MSButton
    Friend WithEvents cmdAnnulla As MSButton
    Friend WithEvents colRagioneSociale As System.Windows.Forms.ColumnHeader
    Friend WithEvents colCodice As System.Windows.Forms.ColumnHeader
    Friend WithEvents colCF As System.Windows.Forms.ColumnHeader
    Friend WithEvents colIndirizzo As System.Windows.Forms.ColumnHeader
    Private pnlSinistra As System.Windows.Forms.Panel
    Private pnlPulsanti As System.Windows.Forms.FlowLayoutPanel

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a row (a caption and its controls) to a section's vertical list.
    ''' </summary>
    Private Shared Sub AggiungiRiga(ByVal pLista As FlowLayoutPanel, ByVal pEtichetta As String, ByVal ParamArray pControlli() As Control)
        Dim vRiga As New FlowLayoutPanel
        vRiga.AutoSize = True
        vRiga.WrapContents = False
        vRiga.Margin = New Padding(0)
        If pEtichetta <> "" Then
            Dim vEtichetta As New Label
            vEtichetta.Text = pEtichetta
            vEtichetta.Width = 95
            vEtichetta.Margin = New Padding(3, 7, 3, 3)
            vRiga.Controls.Add(vEtichetta)
        End If
        vRiga.Controls.AddRange(pControlli)
        pLista.Controls.Add(vRiga)
    End Sub

    ''' <summary>
    ''' A section panel with a title and a vertical list of rows sized on its content.
    ''' </summary>
    Private Shared Function ListaSezione(ByVal pPannello As MsPanel, ByVal pTitolo As String) As FlowLayoutPanel
        Dim vLista As New FlowLayoutPanel
        pPannello.Titolo = pTitolo
        pPannello.AutoSize = True
        pPannello.AutoSizeMode = AutoSizeMode.GrowAndShrink
        vLista.FlowDirection = FlowDirection.TopDown
        vLista.WrapContents = False
        vLista.AutoSize = True
        vLista.Dock = DockStyle.Fill
        vLista.Padding = New Padding(4, 24, 4, 4)
        pPannello.Controls.Add(vLista)
        Return vLista
    End Function

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim vLista As FlowLayoutPanel
        Dim vColonna As FlowLayoutPanel
        Me.components = New System.ComponentModel.Container()
        Me.pnlFiltri = New MsPanel()
        Me.txtNome = New MSTextBox()
        Me.chkPerIniziale = New MsCheckBox()
        Me.txtCF_PIVA = New MSTextBox()
        Me.txtCodice = New MSTextBox()
        Me.cmbCategoria = New MSComboBox(Me.components)
        Me.Button8 = New MSButton()
        Me.chkSoloFornitori = New MsCheckBox()
        Me.chkPEC = New MsCheckBox()
        Me.optEmailTutti = New MsRadioButton()
        Me.optEmailSi = New MsRadioButton()
        Me.optEmailNo = New MsRadioButton()
        Me.optSmsTutti = New MsRadioButton()
        Me.optSmsSi = New MsRadioButton()
        Me.optSmsNo = New MsRadioButton()
        Me.optAManoTutti = New MsRadioButton()
        Me.optAManoSi = New MsRadioButton()
        Me.optAManoNo = New MsRadioButton()
        Me.chkMostraIndirizzoPostaleAncheSeEmail = New MsCheckBox()
        Me.cmdMostraTutti = New MSButton()
        Me.pnlCondominio = New MsPanel()
        Me.pnlCodCond = New MsPanel()
        Me.pnlEsercizio = New MsPanel()
        Me.pnlRuolo = New MsPanel()
        Me.chkPresentiNelCondominio = New MsCheckBox()
        Me.chkAttuali = New MsCheckBox()
        Me.chkSoloPercentualeBilancioNonNulla = New MsCheckBox()
        Me.chkIncludiAncheNoInvioComunicazioni = New MsCheckBox()
        Me.chkMostraInterno = New MsCheckBox()
        Me.txtCollegatiAlCondominio = New MSTextBox()
        Me.cmdCollegatiAlCondominio = New MSButton()
        Me.cmdAnnullaCollegatiAlCondominio = New MSButton()
        Me.lblCollegatiAlCondominio = New System.Windows.Forms.Label()
        Me.lnkScale = New MSLinkLabel()
        Me.lblInterno = New System.Windows.Forms.Label()
        Me.txtInterno = New MSTextBox()
        Me.cmbEsercizi = New MSComboBox(Me.components)
        Me.chkEserciziAttivi = New MsCheckBox()
        Me.lnkRuoli = New MSLinkLabel()
        Me.cmdAnnullaRuoli = New MSButton()
        Me.MsTopPanel = New MSTopPanel()
        Me.pnlElenco = New MsPanel()
        Me.lvwElenco = New MSListView()
        Me.cmdTutti = New MSButton()
        Me.cmdNessuno = New MSButton()
        Me.cmdOK = New MSButton()
        Me.cmdAnnulla = New MSButton()
        Me.colRagioneSociale = New System.Windows.Forms.ColumnHeader()
        Me.colCodice = New System.Windows.Forms.ColumnHeader()
        Me.colCF = New System.Windows.Forms.ColumnHeader()
        Me.colIndirizzo = New System.Windows.Forms.ColumnHeader()
        Me.pnlSinistra = New System.Windows.Forms.Panel()
        Me.pnlPulsanti = New System.Windows.Forms.FlowLayoutPanel()
        Me.SuspendLayout()
        Me.pnlFiltri.Name = "pnlFiltri"
        Me.txtNome.Width = 180
        Me.txtNome.Name = "txtNome"
        Me.chkPerIniziale.Text = "Per iniziale"
        Me.chkPerIniziale.AutoSize = True
        Me.chkPerIniziale.Name = "chkPerIniziale"
        Me.txtCF_PIVA.Width = 180
        Me.txtCF_PIVA.Name = "txtCF_PIVA"
        Me.txtCodice.Width = 90
        Me.txtCodice.Name = "txtCodice"
        Me.cmbCategoria.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbCategoria.Width = 180
        Me.cmbCategoria.Name = "cmbCategoria"
        Me.Button8.Text = "X"
        Me.Button8.AutoSize = True
        Me.Button8.Name = "Button8"
        Me.chkSoloFornitori.Text = "Solo fornitori"
        Me.chkSoloFornitori.AutoSize = True
        Me.chkSoloFornitori.Name = "chkSoloFornitori"
        Me.chkPEC.Text = "Con PEC"
        Me.chkPEC.AutoSize = True
        Me.chkPEC.Name = "chkPEC"
        Me.optEmailTutti.Text = "Tutti"
        Me.optEmailTutti.AutoSize = True
        Me.optEmailTutti.Name = "optEmailTutti"
        Me.optEmailSi.Text = "Si"
        Me.optEmailSi.AutoSize = True
        Me.optEmailSi.Name = "optEmailSi"
        Me.optEmailNo.Text = "No"
        Me.optEmailNo.AutoSize = True
        Me.optEmailNo.Name = "optEmailNo"
        Me.optSmsTutti.Text = "Tutti"
        Me.optSmsTutti.AutoSize = True
        Me.optSmsTutti.Name = "optSmsTutti"
        Me.optSmsSi.Text = "Si"
        Me.optSmsSi.AutoSize = True
        Me.optSmsSi.Name = "optSmsSi"
        Me.optSmsNo.Text = "No"
        Me.optSmsNo.AutoSize = True
        Me.optSmsNo.Name = "optSmsNo"
        Me.optAManoTutti.Text = "Tutti"
        Me.optAManoTutti.AutoSize = True
        Me.optAManoTutti.Name = "optAManoTutti"
        Me.optAManoSi.Text = "Si"
        Me.optAManoSi.AutoSize = True
        Me.optAManoSi.Name = "optAManoSi"
        Me.optAManoNo.Text = "No"
        Me.optAManoNo.AutoSize = True
        Me.optAManoNo.Name = "optAManoNo"
        Me.chkMostraIndirizzoPostaleAncheSeEmail.Text = "Mostra l'indirizzo postale anche con l'email"
        Me.chkMostraIndirizzoPostaleAncheSeEmail.AutoSize = True
        Me.chkMostraIndirizzoPostaleAncheSeEmail.Name = "chkMostraIndirizzoPostaleAncheSeEmail"
        Me.cmdMostraTutti.Text = "Mostra tutti"
        Me.cmdMostraTutti.AutoSize = True
        Me.cmdMostraTutti.Name = "cmdMostraTutti"
        Me.pnlCondominio.Name = "pnlCondominio"
        Me.pnlCodCond.Name = "pnlCodCond"
        Me.pnlEsercizio.Name = "pnlEsercizio"
        Me.pnlRuolo.Name = "pnlRuolo"
        Me.chkPresentiNelCondominio.Text = "Presenti in un condominio attivo"
        Me.chkPresentiNelCondominio.AutoSize = True
        Me.chkPresentiNelCondominio.Name = "chkPresentiNelCondominio"
        Me.chkAttuali.Text = "Solo attuali"
        Me.chkAttuali.AutoSize = True
        Me.chkAttuali.Name = "chkAttuali"
        Me.chkSoloPercentualeBilancioNonNulla.Text = "Solo con percentuale di bilancio"
        Me.chkSoloPercentualeBilancioNonNulla.AutoSize = True
        Me.chkSoloPercentualeBilancioNonNulla.Name = "chkSoloPercentualeBilancioNonNulla"
        Me.chkIncludiAncheNoInvioComunicazioni.Text = "Anche senza invio comunicazioni"
        Me.chkIncludiAncheNoInvioComunicazioni.AutoSize = True
        Me.chkIncludiAncheNoInvioComunicazioni.Name = "chkIncludiAncheNoInvioComunicazioni"
        Me.chkMostraInterno.Text = "Mostra interno"
        Me.chkMostraInterno.AutoSize = True
        Me.chkMostraInterno.Name = "chkMostraInterno"
        Me.txtCollegatiAlCondominio.Width = 90
        Me.txtCollegatiAlCondominio.Name = "txtCollegatiAlCondominio"
        Me.cmdCollegatiAlCondominio.Text = "..."
        Me.cmdCollegatiAlCondominio.AutoSize = True
        Me.cmdCollegatiAlCondominio.Name = "cmdCollegatiAlCondominio"
        Me.cmdAnnullaCollegatiAlCondominio.Text = "X"
        Me.cmdAnnullaCollegatiAlCondominio.AutoSize = True
        Me.cmdAnnullaCollegatiAlCondominio.Name = "cmdAnnullaCollegatiAlCondominio"
        Me.lblCollegatiAlCondominio.AutoSize = True
        Me.lblCollegatiAlCondominio.Margin = New Padding(3, 7, 3, 3)
        Me.lblCollegatiAlCondominio.Name = "lblCollegatiAlCondominio"
        Me.lnkScale.Text = "Tutte le scale"
        Me.lnkScale.AutoSize = True
        Me.lnkScale.Margin = New Padding(3, 7, 3, 3)
        Me.lnkScale.Name = "lnkScale"
        Me.lblInterno.Text = "Interno"
        Me.lblInterno.AutoSize = True
        Me.lblInterno.Margin = New Padding(3, 7, 3, 3)
        Me.lblInterno.Name = "lblInterno"
        Me.txtInterno.Width = 60
        Me.txtInterno.Name = "txtInterno"
        Me.cmbEsercizi.DropDownStyle = ComboBoxStyle.DropDownList
        Me.cmbEsercizi.Width = 180
        Me.cmbEsercizi.Name = "cmbEsercizi"
        Me.chkEserciziAttivi.Text = "Solo attivi"
        Me.chkEserciziAttivi.AutoSize = True
        Me.chkEserciziAttivi.Name = "chkEserciziAttivi"
        Me.lnkRuoli.Text = "Nessun ruolo selezionato"
        Me.lnkRuoli.AutoSize = True
        Me.lnkRuoli.Margin = New Padding(3, 7, 3, 3)
        Me.lnkRuoli.Name = "lnkRuoli"
        Me.cmdAnnullaRuoli.Text = "X"
        Me.cmdAnnullaRuoli.AutoSize = True
        Me.cmdAnnullaRuoli.Name = "cmdAnnullaRuoli"
        Me.MsTopPanel.Name = "MsTopPanel"
        Me.pnlElenco.Name = "pnlElenco"
        Me.lvwElenco.Name = "lvwElenco"
        Me.cmdTutti.AutoSize = True
        Me.cmdTutti.Name = "cmdTutti"
        Me.cmdNessuno.AutoSize = True
        Me.cmdNessuno.Name = "cmdNessuno"
        Me.cmdOK.AutoSize = True
        Me.cmdOK.Name = "cmdOK"
        Me.cmdAnnulla.AutoSize = True
        Me.cmdAnnulla.Name = "cmdAnnulla"
        Me.colRagioneSociale.Text = "Nominativo"
        Me.colRagioneSociale.Tag = "Ragione_Sociale"
        Me.colRagioneSociale.Width = 260
        Me.colCodice.Text = "Codice"
        Me.colCodice.Tag = "Codice"
        Me.colCodice.Width = 70
        Me.colCF.Text = "C.F. / P.IVA"
        Me.colCF.Tag = "CF"
        Me.colCF.Width = 140
        Me.colIndirizzo.Text = "Indirizzo"
        Me.colIndirizzo.Tag = "Indirizzo_Postale"
        Me.colIndirizzo.Width = 300
        Me.optEmailTutti.Checked = True
        Me.optSmsTutti.Checked = True
        Me.optAManoTutti.Checked = True
        ' Each group of three options sits in its own row panel, so they exclude each other only
        ' within the group.
        vLista = ListaSezione(Me.pnlRuolo, "Ruoli")
        AggiungiRiga(vLista, "Ruoli", Me.lnkRuoli, Me.cmdAnnullaRuoli)
        vLista = ListaSezione(Me.pnlEsercizio, "Esercizio")
        AggiungiRiga(vLista, "Esercizio", Me.cmbEsercizi, Me.chkEserciziAttivi)
        vLista = ListaSezione(Me.pnlCodCond, "Condominio")
        AggiungiRiga(vLista, "Codice", Me.txtCollegatiAlCondominio, Me.cmdCollegatiAlCondominio, Me.cmdAnnullaCollegatiAlCondominio)
        AggiungiRiga(vLista, "", Me.lblCollegatiAlCondominio)
        AggiungiRiga(vLista, "Scale", Me.lnkScale)
        AggiungiRiga(vLista, "", Me.lblInterno, Me.txtInterno)
        vLista = ListaSezione(Me.pnlCondominio, "Nominativi collegati al condominio")
        AggiungiRiga(vLista, "", Me.pnlCodCond)
        AggiungiRiga(vLista, "", Me.pnlEsercizio)
        AggiungiRiga(vLista, "", Me.pnlRuolo)
        AggiungiRiga(vLista, "", Me.chkPresentiNelCondominio, Me.chkAttuali)
        AggiungiRiga(vLista, "", Me.chkSoloPercentualeBilancioNonNulla, Me.chkIncludiAncheNoInvioComunicazioni)
        AggiungiRiga(vLista, "", Me.chkMostraInterno)
        vLista = ListaSezione(Me.pnlFiltri, "Ricerca")
        AggiungiRiga(vLista, "Nominativo", Me.txtNome, Me.chkPerIniziale)
        AggiungiRiga(vLista, "C.F. / P.IVA", Me.txtCF_PIVA)
        AggiungiRiga(vLista, "Codice", Me.txtCodice)
        AggiungiRiga(vLista, "Categoria", Me.cmbCategoria, Me.Button8)
        AggiungiRiga(vLista, "", Me.chkSoloFornitori, Me.chkPEC)
        AggiungiRiga(vLista, "Email", Me.optEmailTutti, Me.optEmailSi, Me.optEmailNo)
        AggiungiRiga(vLista, "SMS", Me.optSmsTutti, Me.optSmsSi, Me.optSmsNo)
        AggiungiRiga(vLista, "Cartaceo a mano", Me.optAManoTutti, Me.optAManoSi, Me.optAManoNo)
        AggiungiRiga(vLista, "", Me.chkMostraIndirizzoPostaleAncheSeEmail)
        AggiungiRiga(vLista, "", Me.cmdMostraTutti)
        '
        ' Left column: search filters and condominium filters. Right: the list and the buttons.
        '
        vColonna = New FlowLayoutPanel
        vColonna.FlowDirection = FlowDirection.TopDown
        vColonna.WrapContents = False
        vColonna.AutoScroll = True
        vColonna.Dock = DockStyle.Fill
        vColonna.Controls.Add(Me.pnlFiltri)
        vColonna.Controls.Add(Me.pnlCondominio)
        Me.pnlSinistra.Dock = DockStyle.Left
        Me.pnlSinistra.Width = 430
        Me.pnlSinistra.Controls.Add(vColonna)
        Me.MsTopPanel.Dock = DockStyle.Top
        Me.MsTopPanel.Height = 60
        Me.MsTopPanel.Titolo = "CERCA NOMINATIVO"
        Me.lvwElenco.Dock = DockStyle.Fill
        Me.lvwElenco.View = View.Details
        Me.lvwElenco.FullRowSelect = True
        Me.lvwElenco.GridLines = True
        Me.lvwElenco.HideSelection = False
        Me.lvwElenco.Tag = ""
        Me.lvwElenco.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colRagioneSociale, Me.colCodice, Me.colCF, Me.colIndirizzo})
        Me.pnlElenco.Dock = DockStyle.Fill
        Me.pnlElenco.Titolo = "Selezionare il nominativo"
        Me.pnlElenco.Padding = New Padding(2, 24, 2, 2)
        Me.pnlElenco.Controls.Add(Me.lvwElenco)
        Me.cmdTutti.Text = "Tutti"
        Me.cmdNessuno.Text = "Nessuno"
        Me.cmdOK.Text = "OK"
        Me.cmdAnnulla.Text = "Annulla"
        Me.pnlPulsanti.Dock = DockStyle.Bottom
        Me.pnlPulsanti.Height = 36
        Me.pnlPulsanti.FlowDirection = FlowDirection.RightToLeft
        Me.pnlPulsanti.Controls.AddRange(New Control() {Me.cmdAnnulla, Me.cmdOK, Me.cmdNessuno, Me.cmdTutti})
        Me.Controls.Add(Me.pnlElenco)
        Me.Controls.Add(Me.pnlSinistra)
        Me.Controls.Add(Me.pnlPulsanti)
        Me.Controls.Add(Me.MsTopPanel)
        Me.AcceptButton = Me.cmdOK
        Me.CancelButton = Me.cmdAnnulla
        Me.ClientSize = New System.Drawing.Size(1000, 640)
        Me.Name = "frmSceltaAnagrafica"
        Me.Text = "CERCA NOMINATIVO"
        AddHandler Me.Button8.Click, AddressOf Button8_Click
        AddHandler Me.chkEserciziAttivi.CheckedChanged, AddressOf chkEserciziAttivi_CheckedChanged
        AddHandler Me.chkPerIniziale.CheckedChanged, AddressOf chkPerIniziale_CheckedChanged
        AddHandler Me.chkPerIniziale.Click, AddressOf chkPerIniziale_Click
        AddHandler Me.chkSoloFornitori.CheckedChanged, AddressOf chkSoloFornitori_CheckedChanged
        AddHandler Me.chkSoloFornitori.Click, AddressOf chkSoloFornitori_Click
        AddHandler Me.cmbCategoria.SelectedIndexChanged, AddressOf cmbCategoria_SelectedIndexChanged
        AddHandler Me.cmdAnnullaCollegatiAlCondominio.Click, AddressOf cmdAnnullaCodCond_Click
        AddHandler Me.cmdAnnullaRuoli.Click, AddressOf cmdAnnullaRuoli_Click
        AddHandler Me.cmdCollegatiAlCondominio.Click, AddressOf cmdCondominio_Click
        AddHandler Me.cmdMostraTutti.Click, AddressOf cmdMostraTutti_Click
        AddHandler Me.cmdNessuno.Click, AddressOf cmdNessuno_Click
        AddHandler Me.cmdTutti.Click, AddressOf cmdTutti_Click
        AddHandler Me.lblCollegatiAlCondominio.Click, AddressOf lblCondominio_Click
        AddHandler Me.lvwElenco.ItemChecked, AddressOf lvwElenco_ItemChecked
        AddHandler Me.txtCodice.TextChanged, AddressOf txtCodice_TextChanged
        AddHandler Me.txtCollegatiAlCondominio.TextChanged, AddressOf txtCollegatiAlCondominio_TextChanged
        AddHandler Me.txtNome.KeyUp, AddressOf txtNome_KeyUp
        AddHandler Me.txtNome.TextChanged, AddressOf txtNome_TextChanged
        AddHandler Me.Shown, AddressOf frmSceltaAnagrafica_Shown
        Me.ResumeLayout(False)
    End Sub

End Class
