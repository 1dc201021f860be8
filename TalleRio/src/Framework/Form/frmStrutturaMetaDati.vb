''' <summary>
''' The choice of the data structures to work on: a tree of the persistent classes (their
''' tables, and under each one its fields), with a tick for each, a folder (txtPercorso) and
''' the option CheckBox1 "a single file". With fSingoloPrototipo only that class is shown.
''' The caller reads the ticked nodes of Lista: a table node has the prototype in its Tag, a
''' field node the field.
''' </summary>
Public Class frmStrutturaMetaDati
    Inherits Form

    ''' <summary>
    ''' Set this before showing the form, because Load reads it only once. Nothing means every table
    ''' is offered.
    ''' </summary>
    Public fSingoloPrototipo As CPerElement
    Friend WithEvents Lista As New TreeView
    Friend WithEvents txtPercorso As New TextBox
    ''' <summary>
    ''' The form only shows this box; its value is for the caller to read.
    ''' </summary>
    Friend WithEvents CheckBox1 As New CheckBox
    Private ReadOnly pnlPercorso As New Panel
    Private ReadOnly lblPercorso As New Label
    Friend WithEvents cmdSfoglia As New Button
    Private ReadOnly pnlPulsanti As New FlowLayoutPanel
    Private ReadOnly cmdOk As New Button
    Private ReadOnly cmdAnnulla As New Button

    Public Sub New()
        Me.Text = "Struttura dei dati"
        Me.Size = New Size(520, 600)
        Me.StartPosition = FormStartPosition.CenterParent
        Lista.Dock = DockStyle.Fill
        Lista.CheckBoxes = True
        pnlPercorso.Dock = DockStyle.Top
        pnlPercorso.Height = 56
        lblPercorso.Text = "Cartella"
        lblPercorso.SetBounds(6, 8, 60, 18)
        txtPercorso.SetBounds(70, 5, 380, 22)
        cmdSfoglia.Text = "..."
        cmdSfoglia.SetBounds(456, 4, 40, 24)
        CheckBox1.Text = "Un solo file"
        CheckBox1.SetBounds(70, 31, 200, 20)
        pnlPercorso.Controls.AddRange(New Control() {lblPercorso, txtPercorso, cmdSfoglia, CheckBox1})
        pnlPulsanti.Dock = DockStyle.Bottom
        pnlPulsanti.Height = 38
        pnlPulsanti.FlowDirection = FlowDirection.RightToLeft
        cmdAnnulla.Text = "Annulla"
        cmdAnnulla.DialogResult = DialogResult.Cancel
        cmdOk.Text = "OK"
        ' OK and Annulla close the form through their DialogResult, and nothing is checked here
        ' first.
        cmdOk.DialogResult = DialogResult.OK
        pnlPulsanti.Controls.Add(cmdAnnulla)
        pnlPulsanti.Controls.Add(cmdOk)
        Me.Controls.Add(Lista)
        Me.Controls.Add(pnlPercorso)
        Me.Controls.Add(pnlPulsanti)
        Me.AcceptButton = cmdOk
        Me.CancelButton = cmdAnnulla
    End Sub

    Private Sub frmStrutturaMetaDati_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' BeginUpdate and EndUpdate keep the tree from redrawing once per node while it is built.
        Lista.BeginUpdate()
        Lista.Nodes.Clear()
        Dim vPrototipi As New List(Of CPerElement)
        If fSingoloPrototipo IsNot Nothing Then
            vPrototipi.Add(fSingoloPrototipo)
        Else
            ' Only prototypes that are not VirtualDB and have a table name are listed, sorted by
            ' table name.
            vPrototipi.AddRange(MainDB.ListaPrototipi.Where(Function(p) Not p.VirtualDB AndAlso p.NomeTabella <> "").OrderBy(Function(p) p.NomeTabella))
        End If
        For Each vProto As CPerElement In vPrototipi
            Dim vNodo As TreeNode = Lista.Nodes.Add(vProto.NomeTabella & " - " & vProto.DescrizioneTabella)
            vNodo.Tag = vProto
            ' A single prototype is shown already ticked, with all its fields. Otherwise nothing
            ' starts ticked.
            vNodo.Checked = (fSingoloPrototipo IsNot Nothing)
            For Each vCampo As CField In vProto.ElencoCampi
                Dim vFoglia As TreeNode = vNodo.Nodes.Add(vCampo.FieldName & " (" & vCampo.FieldType.ToString & ")")
                vFoglia.Tag = vCampo
                vFoglia.Checked = vNodo.Checked
            Next
        Next
        Lista.EndUpdate()
    End Sub

    Private Sub Lista_AfterCheck(sender As Object, e As TreeViewEventArgs) Handles Lista.AfterCheck
        ' Ticks set by code arrive with action Unknown and are ignored. These include the Load
        ' code and the loop below, so only a user's click cascades, and setting the children does
        ' not re-enter this handler.
        If e.Action = TreeViewAction.Unknown Then Exit Sub
        ' Only the direct children follow the node. A field node has none, so ticking it changes
        ' nothing else.
        For Each vFoglia As TreeNode In e.Node.Nodes
            vFoglia.Checked = e.Node.Checked
        Next
    End Sub

    Private Sub cmdSfoglia_Click(sender As Object, e As EventArgs) Handles cmdSfoglia.Click
        Using vDialogo As New FolderBrowserDialog
            ' Browsing starts from the folder already typed. Cancelling the dialog leaves the text
            ' as it was.
            vDialogo.SelectedPath = txtPercorso.Text
            If vDialogo.ShowDialog(Me) = DialogResult.OK Then txtPercorso.Text = vDialogo.SelectedPath
        End Using
    End Sub

End Class
