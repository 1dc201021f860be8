''' <summary>
''' Common frame of the small input dialogs (frmChiedi*): title, subtitle and question at the
''' top, the input controls in pnlContenuto, OK / Annulla at the bottom.
''' </summary>
Public Class frmChiediBase
    Inherits Form

    Protected ReadOnly lblTitolo As New Label
    Protected ReadOnly lblSottotitolo As New Label
    Protected ReadOnly lblDescrizione As New Label
    Protected ReadOnly pnlContenuto As New Panel
    Protected ReadOnly cmdOK As New Button
    Protected ReadOnly cmdAnnulla As New Button

    Public Sub New()
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(440, 200)

        Dim pnlTesta As New Panel With {.Dock = DockStyle.Top, .Height = 44, .BackColor = Color.White}
        lblTitolo.Font = New Font(Me.Font.FontFamily, 10, FontStyle.Bold)
        lblTitolo.SetBounds(10, 4, 420, 20)
        lblSottotitolo.SetBounds(10, 24, 420, 16)
        For Each l As Label In {lblTitolo, lblSottotitolo}
            l.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
            l.AutoEllipsis = True
            pnlTesta.Controls.Add(l)
        Next
        lblDescrizione.Dock = DockStyle.Top
        lblDescrizione.Height = 36
        lblDescrizione.Padding = New Padding(10, 6, 10, 0)

        pnlContenuto.Dock = DockStyle.Fill
        pnlContenuto.Padding = New Padding(10, 4, 10, 4)

        Dim pnlPulsanti As New Panel With {.Dock = DockStyle.Bottom, .Height = 42}
        cmdOK.Text = "OK"
        cmdAnnulla.Text = "Annulla"
        ' The panel still has its default width of 200 here, so OK goes at x 4 and Annulla at x
        ' 100; the right anchor then moves both by 240 when docking widens the panel to 440,
        ' leaving Annulla's right edge 12 pixels from the window edge.
        cmdOK.SetBounds(pnlPulsanti.Width - 196, 8, 88, 26)
        cmdAnnulla.SetBounds(pnlPulsanti.Width - 100, 8, 88, 26)
        cmdOK.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        cmdAnnulla.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        cmdOK.DialogResult = DialogResult.OK
        cmdAnnulla.DialogResult = DialogResult.Cancel
        pnlPulsanti.Controls.Add(cmdOK)
        pnlPulsanti.Controls.Add(cmdAnnulla)
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdAnnulla

        ' Docking is laid out from the last control added to the first, so pnlTesta takes the top,
        ' pnlPulsanti the bottom, lblDescrizione the top band under the header, and pnlContenuto,
        ' added first, fills what is left.
        Me.Controls.Add(pnlContenuto)
        Me.Controls.Add(lblDescrizione)
        Me.Controls.Add(pnlPulsanti)
        Me.Controls.Add(pnlTesta)
    End Sub

    ''' <summary>Sets the three heading texts; the window caption is the title.</summary>
    Protected Sub ImpostaTesti(ByVal pTitolo As String, ByVal pSottotitolo As String, ByVal pDescrizione As String)
        Me.Text = If(pTitolo, "")
        lblTitolo.Text = If(pTitolo, "")
        lblSottotitolo.Text = If(pSottotitolo, "")
        lblDescrizione.Text = If(pDescrizione, "")
        ' A long question gets the room it needs.
        Using g As Graphics = Me.CreateGraphics
            ' The text is wrapped to the label's width less its 10-pixel side padding, plus 10 for
            ' the top padding and a margin; a question 46 pixels tall gives 56.
            Dim vAltezza As Integer = CInt(g.MeasureString(lblDescrizione.Text, lblDescrizione.Font, Me.ClientSize.Width - 20).Height) + 10
            ' The label only ever grows: a short question keeps the 36-pixel default.
            If vAltezza > lblDescrizione.Height Then
                lblDescrizione.Height = vAltezza
                ' The window grows by exactly the extra height over the 36 the layout already
                ' allows, so with 56 it goes from 200 to 220 and pnlContenuto keeps its size.
                Me.ClientSize = New Size(Me.ClientSize.Width, Me.ClientSize.Height + vAltezza - 36)
            End If
        End Using
    End Sub

    ''' <summary>Shows the dialog modally over the active window; True when confirmed with OK.</summary>
    Protected Function MostraModale() As Boolean
        Dim vOwner As Form = Form.ActiveForm
        Dim vRisultato As DialogResult
        ' The active form is used as owner only when it is another visible window, because a form
        ' cannot own itself.
        If vOwner IsNot Nothing AndAlso vOwner IsNot Me AndAlso vOwner.Visible Then
            vRisultato = Me.ShowDialog(vOwner)
        Else
            vRisultato = Me.ShowDialog()
        End If
        Return vRisultato = DialogResult.OK
    End Function

End Class
