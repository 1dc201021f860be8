''' <summary>Shows a list of notices (CNotifica): title and date in the list, the text of the selected one below.</summary>
Public Class frmNotifiche
    Inherits System.Windows.Forms.Form

    Private ReadOnly lstNotifiche As New ListBox
    Private ReadOnly txtTesto As New TextBox
    Private ReadOnly lnkApri As New LinkLabel
    Private ReadOnly cmdChiudi As New Button
    ''' <summary>
    ''' mNotifiche keeps the notices in the same order as the list items, so a list index picks the
    ''' matching notice. Carica always replaces both together.
    ''' </summary>
    Private mNotifiche As New List(Of CNotifica)

    Public Sub New()
        Me.Text = "Notifiche"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(520, 380)
        lstNotifiche.SetBounds(10, 10, 500, 150)
        txtTesto.SetBounds(10, 170, 500, 150)
        txtTesto.Multiline = True
        txtTesto.ReadOnly = True
        txtTesto.ScrollBars = ScrollBars.Vertical
        lnkApri.SetBounds(10, 330, 380, 20)
        lnkApri.Text = "Apri la pagina dell'avviso"
        lnkApri.Visible = False
        cmdChiudi.SetBounds(430, 340, 80, 28)
        cmdChiudi.Text = "Chiudi"
        Me.Controls.AddRange(New Control() {lstNotifiche, txtTesto, lnkApri, cmdChiudi})
        AddHandler lstNotifiche.SelectedIndexChanged, AddressOf MostraSelezionata
        AddHandler cmdChiudi.Click, Sub() Me.Close()
        AddHandler lnkApri.LinkClicked, AddressOf ApriLink
    End Sub

    ''' <summary>
    ''' Takes a non-generic IEnumerable and casts each element to CNotifica in the For Each, so an
    ''' element of another type throws InvalidCastException. For example, three notices give three
    ''' lines of the form date - short description.
    ''' </summary>
    Public Sub Carica(pNotifiche As IEnumerable)
        mNotifiche = New List(Of CNotifica)
        lstNotifiche.Items.Clear()
        For Each lNotifica As CNotifica In pNotifiche
            mNotifiche.Add(lNotifica)
            lstNotifiche.Items.Add(lNotifica.Data.ToString("dd/MM/yyyy") & " - " & lNotifica.SysDescrizioneBreve)
        Next
        ' Setting SelectedIndex raises SelectedIndexChanged, which fills in the text of the first
        ' notice. Empty input leaves the text box and link as they were.
        If lstNotifiche.Items.Count > 0 Then lstNotifiche.SelectedIndex = 0
    End Sub

    Private Sub MostraSelezionata(sender As Object, e As EventArgs)
        ' Clearing the list can raise the event with index -1, which is ignored here.
        If lstNotifiche.SelectedIndex < 0 Then Exit Sub
        Dim lNotifica As CNotifica = mNotifiche(lstNotifiche.SelectedIndex)
        txtTesto.Text = lNotifica.SysDescrizioneLunga
        ' The link appears only when the selected notice has a non-empty Link.
        lnkApri.Visible = lNotifica.Link <> ""
    End Sub

    Private Sub ApriLink(sender As Object, e As LinkLabelLinkClickedEventArgs)
        If lstNotifiche.SelectedIndex < 0 Then Exit Sub
        ' Process.Start opens the link with the shell's default handler. Any failure is shown in a
        ' message box instead of propagating.
        Try
            Process.Start(mNotifiche(lstNotifiche.SelectedIndex).Link)
        Catch ex As Exception
            MSMsgBox(ex.Message, Nothing, MsgBoxStyle.Exclamation, Nothing)
        End Try
    End Sub
End Class
