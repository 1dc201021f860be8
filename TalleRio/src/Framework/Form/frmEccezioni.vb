''' <summary>
''' The exceptions log (CEccezioni): the kind and the condominium to filter on, the exceptions
''' that match, and buttons to add, open and delete them.
''' </summary>
Public Class frmEccezioni
    Inherits Form

    ''' <summary>
    ''' The log shown: the CEccezioni that CreaForm opened the form on, or a new, unfiltered one
    ''' when the caller is anything else.
    ''' </summary>
    Private fEccezioni As CEccezioni
    Private ReadOnly pnlFiltro As New FlowLayoutPanel
    Private ReadOnly lblTipo As New Label
    Friend WithEvents cmbTipo As New ComboBox
    Friend WithEvents cmdAggiorna As New Button
    ''' <summary>
    ''' The shared CreaGriglia gives a read-only, whole-row grid, and RiempiGriglia puts each row's
    ''' CEccezione in its Tag, which EccezioneCorrente reads back.
    ''' </summary>
    Friend WithEvents grdEccezioni As DataGridView = frmEditorGenerico.CreaGriglia()
    Private ReadOnly pnlPulsanti As New FlowLayoutPanel
    Friend WithEvents cmdNuova As New Button
    Friend WithEvents cmdApri As New Button
    Friend WithEvents cmdElimina As New Button
    Friend WithEvents cmdChiudi As New Button

    Public Sub New()
        Me.Text = "Eccezioni"
        Me.Size = New Size(820, 520)
        pnlFiltro.Dock = DockStyle.Top
        pnlFiltro.Height = 32
        lblTipo.Text = "Tipo"
        lblTipo.AutoSize = True
        lblTipo.Margin = New Padding(3, 8, 3, 3)
        cmbTipo.DropDownStyle = ComboBoxStyle.DropDownList
        cmbTipo.Width = 260
        cmdAggiorna.Text = "Aggiorna"
        pnlFiltro.Controls.AddRange(New Control() {lblTipo, cmbTipo, cmdAggiorna})
        pnlPulsanti.Dock = DockStyle.Bottom
        pnlPulsanti.Height = 38
        cmdNuova.Text = "Nuova"
        cmdApri.Text = "Apri"
        cmdElimina.Text = "Elimina"
        cmdChiudi.Text = "Chiudi"
        pnlPulsanti.Controls.AddRange(New Control() {cmdNuova, cmdApri, cmdElimina, cmdChiudi})
        Me.Controls.Add(grdEccezioni)
        Me.Controls.Add(pnlFiltro)
        Me.Controls.Add(pnlPulsanti)
        Me.CancelButton = cmdChiudi
    End Sub

    Private Sub frmEccezioni_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Anything that opened the form but is not a CEccezioni gives Nothing here, and a fresh
        ' log is used instead.
        fEccezioni = TryCast(MainController.TrovaCaller(Me), CEccezioni)
        If fEccezioni Is Nothing Then fEccezioni = New CEccezioni
        ' Index 0 is a plain string, so TryCast to CCatalogo in Carica and cmdNuova_Click turns it
        ' into Nothing, meaning no kind.
        cmbTipo.Items.Add("(tutti)")
        Dim vTipi As CPerCollection = MainDB.TrovaCollezioneGlobale("TipiEccezioni")
        If vTipi IsNot Nothing Then
            For Each vTipo As CCatalogo In vTipi
                cmbTipo.Items.Add(vTipo)
            Next
        End If
        cmbTipo.SelectedIndex = 0
        ' Runs after index 0 is set as the fallback, so a kind the log already has replaces
        ' "(tutti)" when the combo holds it.
        If fEccezioni.LinkTipo IsNot Nothing Then MainController.SelezionaInControllo(fEccezioni.LinkTipo, cmbTipo, 0)
        Carica()
    End Sub

    Private Sub Carica()
        ' The combo's choice is written back into the log before each load, so the filter always
        ' follows the combo.
        fEccezioni.LinkTipo = TryCast(cmbTipo.SelectedItem, CCatalogo)
        fEccezioni.CaricaEccezioni()
        frmEditorGenerico.RiempiGriglia(grdEccezioni, fEccezioni.Eccezioni)
    End Sub

    Private Sub cmdAggiorna_Click(sender As Object, e As EventArgs) Handles cmdAggiorna.Click
        Carica()
    End Sub

    Private Function EccezioneCorrente() As CEccezione
        ' Nothing when the grid has no current row, such as an empty log.
        If grdEccezioni.CurrentRow Is Nothing Then Return Nothing
        Return TryCast(grdEccezioni.CurrentRow.Tag, CEccezione)
    End Function

    Private Sub cmdNuova_Click(sender As Object, e As EventArgs) Handles cmdNuova.Click
        Dim vEcc As New CEccezione
        ' The new exception starts from the current filter (kind and the log's condominium) and
        ' today's date.
        vEcc.LinkTipo = TryCast(cmbTipo.SelectedItem, CCatalogo)
        vEcc.LinkCondominio = fEccezioni.LinkCondominio
        vEcc.DataInizio = Today
        ' The grid is reloaded only when the editor reports a confirmed change.
        If vEcc.RichiamaModificaModale(sender, fEccezioni) Then Carica()
    End Sub

    Private Sub cmdApri_Click(sender As Object, e As EventArgs) Handles cmdApri.Click
        Dim vEcc As CEccezione = EccezioneCorrente()
        If vEcc IsNot Nothing AndAlso vEcc.RichiamaModificaModale(sender, fEccezioni) Then Carica()
    End Sub

    Private Sub grdEccezioni_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdEccezioni.CellDoubleClick
        ' RowIndex is -1 for the header row, which opens nothing.
        If e.RowIndex >= 0 Then cmdApri_Click(sender, EventArgs.Empty)
    End Sub

    Private Sub cmdElimina_Click(sender As Object, e As EventArgs) Handles cmdElimina.Click
        Dim vEcc As CEccezione = EccezioneCorrente()
        ' Reloads only when Cancella returns True.
        If vEcc IsNot Nothing AndAlso vEcc.Cancella(Me, sender, True) Then Carica()
    End Sub

    Private Sub cmdChiudi_Click(sender As Object, e As EventArgs) Handles cmdChiudi.Click
        Me.Close()
    End Sub

End Class
