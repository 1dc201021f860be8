''' <summary>Asks the connection parameters of the archive (CBaseInstaller.ChiediParametriConnessioneDB).</summary>
Public Class frmParametriConnessioneDB
    Inherits System.Windows.Forms.Form

    Private ReadOnly txtServer As New TextBox
    Private ReadOnly txtPorta As New TextBox
    Private ReadOnly txtNomeArchivio As New TextBox
    Private ReadOnly txtUtente As New TextBox
    Private ReadOnly txtPassword As New TextBox
    Private ReadOnly cmdOk As New Button
    Private ReadOnly cmdAnnulla As New Button

    Public Sub New()
        Me.Text = "Parametri di connessione all'archivio"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(360, 220)
        Dim lY As Integer = 12
        ' Stacks the five label and text-box pairs 30 pixels apart from 12, so lY ends at 162 and
        ' the buttons sit at 172, inside the 220-high client area.
        For Each lCoppia As Tuple(Of String, TextBox) In {Tuple.Create("Server", txtServer), Tuple.Create("Porta", txtPorta),
                                                           Tuple.Create("Archivio", txtNomeArchivio), Tuple.Create("Utente", txtUtente),
                                                           Tuple.Create("Password", txtPassword)}
            Dim lLbl As New Label With {.Text = lCoppia.Item1}
            ' Each label sits 3 pixels lower than its box so that the two texts line up.
            lLbl.SetBounds(12, lY + 3, 90, 20)
            lCoppia.Item2.SetBounds(110, lY, 235, 22)
            Me.Controls.Add(lLbl)
            Me.Controls.Add(lCoppia.Item2)
            lY += 30
        Next
        txtPassword.UseSystemPasswordChar = True
        cmdOk.Text = "OK"
        ' Each button's DialogResult closes the form with that result, so ShowDialog returns OK or
        ' Cancel without click handlers; AcceptButton and CancelButton also map Enter and Esc to
        ' them.
        cmdOk.DialogResult = DialogResult.OK
        cmdOk.SetBounds(170, lY + 10, 80, 26)
        cmdAnnulla.Text = "Annulla"
        cmdAnnulla.DialogResult = DialogResult.Cancel
        cmdAnnulla.SetBounds(265, lY + 10, 80, 26)
        Me.Controls.Add(cmdOk)
        Me.Controls.Add(cmdAnnulla)
        Me.AcceptButton = cmdOk
        Me.CancelButton = cmdAnnulla
    End Sub

    Public Property Server As String
        Get
            ' The getters trim, so surrounding spaces never reach the connection parameters; Porta
            ' stays text, with no check that it is a number.
            Return txtServer.Text.Trim
        End Get
        Set(value As String)
            txtServer.Text = value
        End Set
    End Property

    Public Property Porta As String
        Get
            Return txtPorta.Text.Trim
        End Get
        Set(value As String)
            txtPorta.Text = value
        End Set
    End Property

    Public Property NomeArchivio As String
        Get
            Return txtNomeArchivio.Text.Trim
        End Get
        Set(value As String)
            txtNomeArchivio.Text = value
        End Set
    End Property

    Public Property Utente As String
        Get
            Return txtUtente.Text.Trim
        End Get
        Set(value As String)
            txtUtente.Text = value
        End Set
    End Property

    Public Property Password As String
        Get
            ' Not trimmed, unlike the other fields: leading or trailing spaces stay part of the
            ' password.
            Return txtPassword.Text
        End Get
        Set(value As String)
            txtPassword.Text = value
        End Set
    End Property
End Class
