''' <summary>
''' Shows the program's log (CLogDB) from a date: one row per entry, the dump of the selected
''' entry below.
''' </summary>
Public Class frmLogDB
    Inherits Form

    ''' <summary>
    ''' The log being shown. Load sets it, and Carica writes its DataInizio before reading the
    ''' entries, so it must be set before the first Carica.
    ''' </summary>
    Private fLog As CLogDB
    Private ReadOnly pnlFiltro As New FlowLayoutPanel
    Private ReadOnly lblDal As New Label
    Friend WithEvents dtpDal As New DateTimePicker
    Friend WithEvents cmdAggiorna As New Button
    ''' <summary>
    ''' The grid comes from frmEditorGenerico.CreaGriglia. The constructor adds five columns, filled
    ''' in that order by Carica, and each row's Tag holds the text shown in the detail box.
    ''' </summary>
    Friend WithEvents grdVoci As DataGridView = frmEditorGenerico.CreaGriglia()
    Private ReadOnly txtDettaglio As New TextBox

    Public Sub New()
        Me.Text = "Log del programma"
        Me.Size = New Size(900, 560)
        pnlFiltro.Dock = DockStyle.Top
        pnlFiltro.Height = 32
        lblDal.Text = "Dal"
        lblDal.AutoSize = True
        lblDal.Margin = New Padding(3, 8, 3, 3)
        dtpDal.Format = DateTimePickerFormat.Short
        cmdAggiorna.Text = "Aggiorna"
        pnlFiltro.Controls.AddRange(New Control() {lblDal, dtpDal, cmdAggiorna})
        txtDettaglio.Multiline = True
        txtDettaglio.ReadOnly = True
        txtDettaglio.ScrollBars = ScrollBars.Both
        txtDettaglio.Dock = DockStyle.Bottom
        txtDettaglio.Height = 120
        grdVoci.Columns.Add("Data", "Data")
        grdVoci.Columns.Add("Tipo", "Tipo")
        grdVoci.Columns.Add("Utente", "Utente")
        grdVoci.Columns.Add("Descrizione", "Descrizione")
        grdVoci.Columns.Add("Errore", "Errore")
        ' The filter panel and detail box are added after the grid. That puts them behind it in
        ' the z-order, so WinForms docks them first at the top and bottom edges.
        Me.Controls.Add(grdVoci)
        Me.Controls.Add(txtDettaglio)
        Me.Controls.Add(pnlFiltro)
    End Sub

    Private Sub frmLogDB_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' TryCast turns any caller that is not a CLogDB into Nothing, and then a new log is used
        ' instead.
        fLog = TryCast(MainController.TrovaCaller(Me), CLogDB)
        If fLog Is Nothing Then fLog = New CLogDB
        ' A DataInizio of Date.MinValue counts as unset, so the picker keeps its own value.
        If fLog.DataInizio <> Date.MinValue Then dtpDal.Value = fLog.DataInizio
        Carica()
    End Sub

    Private Sub Carica()
        ' Only the date part is stored. A picker at 14:30 gives midnight of that day.
        fLog.DataInizio = dtpDal.Value.Date
        ' Clearing first keeps a refresh from adding the same entries again.
        grdVoci.Rows.Clear()
        Dim vVoci As List(Of Xml.XmlElement) = fLog.Voci()
        ' The walk runs backwards, so the list [a, b, c] is shown as c, b, a: the last entry comes
        ' first.
        For i As Integer = vVoci.Count - 1 To 0 Step -1
            Dim vVoce As Xml.XmlElement = vVoci(i)
            ' GetAttribute returns an empty string for a missing attribute, so an entry without
            ' Errore still gets a row.
            Dim vRiga As Integer = grdVoci.Rows.Add(vVoce.GetAttribute("Data"), vVoce.GetAttribute("Tipo"), vVoce.GetAttribute("Utente"),
                                                    vVoce.GetAttribute("Descrizione"), vVoce.GetAttribute("Errore"))
            grdVoci.Rows(vRiga).Tag = vVoce.InnerText
        Next
    End Sub

    Private Sub cmdAggiorna_Click(sender As Object, e As EventArgs) Handles cmdAggiorna.Click
        Carica()
    End Sub

    Private Sub grdVoci_SelectionChanged(sender As Object, e As EventArgs) Handles grdVoci.SelectionChanged
        ' With no current row, such as after Rows.Clear, the box is emptied. Joining with "" also
        ' turns a Nothing Tag into an empty string.
        txtDettaglio.Text = If(grdVoci.CurrentRow IsNot Nothing, CStr(grdVoci.CurrentRow.Tag & ""), "")
    End Sub

End Class
