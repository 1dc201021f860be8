''' <summary>
''' The F24 forms of the archive: condominium, payment date, amount paid, state (confirmed or not)
''' and their Erario lines; an F24 opens on double click.
''' </summary>
Public Class frmListaF24
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Main list of F24 forms. Each row's Tag holds the CF24 it shows, and both the selection
    ''' handler and the double-click handler read it back from there.
    ''' </summary>
    Private WithEvents grdF24 As DataGridView
    Private WithEvents grdErario As DataGridView
    Private WithEvents chkSoloNonConfermati As CheckBox
    Private WithEvents cmdAggiorna As Button
    Private WithEvents cmdChiudi As Button

    Public Sub New()
        MyBase.New()
        Me.Text = "Elenco F24"
        Me.Size = New Size(900, 560)
        Me.StartPosition = FormStartPosition.CenterParent

        ' The grid is read-only, selects full rows and has MultiSelect off. So SelectedRows holds
        ' at most one row, and grdF24_SelectionChanged only looks at index 0.
        grdF24 = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .ReadOnly = True,
                                        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False, .MultiSelect = False,
                                        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        ' The column order must match the order of the values passed to Rows.Add in CaricaGriglia,
        ' because those values fill the cells by position.
        For Each lColonna As String() In {New String() {"colId", "N."}, New String() {"colCondominio", "Condominio"},
                                          New String() {"colData", "Data versamento"}, New String() {"colImporto", "Importo versato"},
                                          New String() {"colConfermato", "Confermato"}}
            grdF24.Columns.Add(New DataGridViewTextBoxColumn With {.Name = lColonna(0), .HeaderText = lColonna(1)})
        Next
        ' Detail grid for the Erario lines of the selected F24. It is refilled on every selection
        ' change and never edited.
        grdErario = New DataGridView With {.Dock = DockStyle.Bottom, .Height = 170, .AllowUserToAddRows = False, .ReadOnly = True,
                                           .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        For Each lColonna As String() In {New String() {"colTributo", "Tributo"}, New String() {"colPeriodo", "Mese/anno"},
                                          New String() {"colVersato", "Versato"}, New String() {"colCompensato", "Compensato"},
                                          New String() {"colRiferimento", "Riferimento"}}
            grdErario.Columns.Add(New DataGridViewTextBoxColumn With {.Name = lColonna(0), .HeaderText = lColonna(1)})
        Next

        Dim pnlFiltri As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 34}
        chkSoloNonConfermati = New CheckBox With {.Text = "Solo non confermati", .AutoSize = True}
        cmdAggiorna = New Button With {.Text = "Aggiorna", .Width = 100}
        pnlFiltri.Controls.AddRange(New Control() {chkSoloNonConfermati, cmdAggiorna})
        Dim pnlBottoni As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
        cmdChiudi = New Button With {.Text = "Chiudi", .Width = 100}
        pnlBottoni.Controls.Add(cmdChiudi)

        ' WinForms lays out docked controls from the last one added back to the first. So
        ' pnlBottoni takes the bottom edge, grdErario sits above it, pnlFiltri takes the top, and
        ' grdF24, added first, fills what is left. Changing this order changes the layout.
        Me.Controls.Add(grdF24)
        Me.Controls.Add(pnlFiltri)
        Me.Controls.Add(grdErario)
        Me.Controls.Add(pnlBottoni)
        ' Pressing Esc triggers cmdChiudi, which closes the form.
        Me.CancelButton = cmdChiudi
    End Sub

    Private Sub frmListaF24_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        CaricaGriglia()
    End Sub

    ''' <summary>
    ''' Rebuilds the list from the database on every call. The "Solo non confermati" checkbox has no
    ''' change handler, so ticking it takes effect only on the next Load or Aggiorna.
    ''' </summary>
    Private Sub CaricaGriglia()
        grdF24.Rows.Clear()
        Dim lColl As New CPerCollection(True, Nothing, MainDB)
        lColl.CaricaElementi(GetType(CF24))
        ' The filter is added only while the box is ticked, and compares the Confermato column
        ' with the string "N" rather than with a boolean.
        If chkSoloNonConfermati.Checked Then lColl.ListaCondizioni.AggiungiFiltro("", "Confermato", " = ", MainDB.SqlString("N"))
        ' Newest payment date first, so the most recent F24 is at the top.
        lColl.ListaOrdinamenti.Add("Data_Versamento DESC")
        lColl.Carica()
        For Each lF24 As CF24 In lColl
            ' The values follow the column order: id, condominium name, payment date, formatted
            ' amount paid, and "Sì"/"No" for the confirmed state.
            Dim lIndice As Integer = grdF24.Rows.Add(lF24.Id, lF24.LinkCondominio.Nome, FormattaData(lF24.DataVersamento, eTipoFormatoData.eTFD_Italiano),
                                                     FormattaValuta(lF24.GetImportoVersato, True), IIf(lF24.Confermato, "Sì", "No"))
            grdF24.Rows(lIndice).Tag = lF24
        Next
    End Sub

    ''' <summary>
    ''' Emptied first, so when no row is selected, or the row has no CF24, the Erario grid stays
    ''' blank instead of showing the previous F24's lines.
    ''' </summary>
    Private Sub grdF24_SelectionChanged(sender As Object, e As EventArgs) Handles grdF24.SelectionChanged
        grdErario.Rows.Clear()
        If grdF24.SelectedRows.Count = 0 Then Exit Sub
        Dim lF24 As CF24 = TryCast(grdF24.SelectedRows(0).Tag, CF24)
        If lF24 Is Nothing Then Exit Sub
        For Each lRiga As CF24_Erario_Dettaglio In lF24.Erario.Validi(True)
            Dim lRif As String = ""
            ' The Riferimento column stays empty for lines that have no linked accounting
            ' registration.
            If AssignedAndSet(lRiga.LinkRegistrazioneContabile) Then lRif = lRiga.LinkRegistrazioneContabile.Descrizione
            ' The month is padded to two digits and joined to the year, so month 3 shows as "03/"
            ' followed by the year.
            grdErario.Rows.Add(lRiga.LinkCodiceTributo.Valore, Format(lRiga.MeseRiferimento, "00") & "/" & lRiga.AnnoRiferimento,
                               FormattaValuta(lRiga.ImportoVersato, True), FormattaValuta(lRiga.ImportoCompensato, True), lRif)
        Next
    End Sub

    Private Sub grdF24_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdF24.CellDoubleClick
        ' A double-click on the column header gives RowIndex -1, and that row has no Tag to open.
        If e.RowIndex < 0 Then Exit Sub
        Dim lF24 As CF24 = TryCast(grdF24.Rows(e.RowIndex).Tag, CF24)
        ' Opens the F24 editor. The list is not reloaded afterwards, so any change shows only
        ' after Aggiorna.
        If lF24 IsNot Nothing Then lF24.RichiamaModifica(Me, Nothing)
    End Sub

    Private Sub cmdAggiorna_Click(sender As Object, e As EventArgs) Handles cmdAggiorna.Click
        CaricaGriglia()
    End Sub

    Private Sub cmdChiudi_Click(sender As Object, e As EventArgs) Handles cmdChiudi.Click
        Me.Close()
    End Sub
End Class
