''' <summary>
''' Progress window of a long operation: a bar and two lines of text. With ControlBox the user
''' may close it, which marks the operation Annullato and calls DelegatoAnnullamento.
''' </summary>
Public Class frmProgressBar
    Inherits Form

    Public ReadOnly lblAttesaSuperiore As New Label
    Public ReadOnly lblAttesaInferiore As New Label
    Public ReadOnly pgbAttesa As New ProgressBar

    ''' <summary>Called when the user closes the window during the operation.</summary>
    Public DelegatoAnnullamento As CProgressoOperazione.DelegatoAnnullamentoProgressoOperazione

    Private mAnnullato As Boolean
    Private mChiusuraDaCodice As Boolean

    Public Sub New()
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ControlBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "Elaborazione in corso"
        Me.ClientSize = New Size(460, 110)
        lblAttesaSuperiore.SetBounds(12, 10, 436, 22)
        lblAttesaSuperiore.Font = New Font(Me.Font, FontStyle.Bold)
        pgbAttesa.SetBounds(12, 38, 436, 22)
        lblAttesaInferiore.SetBounds(12, 68, 436, 34)
        Me.Controls.Add(lblAttesaSuperiore)
        Me.Controls.Add(pgbAttesa)
        Me.Controls.Add(lblAttesaInferiore)
    End Sub

    ''' <summary>True when the user closed the window before the end.</summary>
    Public ReadOnly Property Annullato As Boolean
        Get
            Return mAnnullato
        End Get
    End Property

    ''' <summary>Sets the range of the bar (value at the minimum); with pMDIParent the window is its MDI child.</summary>
    Public Sub Inizializza(ByVal pMinimo As Integer, ByVal pMassimo As Integer, Optional ByVal pMDIParent As Form = Nothing)
        If pMassimo < pMinimo Then pMassimo = pMinimo
        pgbAttesa.Minimum = pMinimo
        pgbAttesa.Maximum = pMassimo
        pgbAttesa.Value = pMinimo
        If pMDIParent IsNot Nothing AndAlso pMDIParent.IsMdiContainer Then Me.MdiParent = pMDIParent
    End Sub

    ''' <summary>Moves the bar to pValore (kept within the range) and sets the two texts, repainting at once.</summary>
    Public Sub Aggiorna(ByVal pValore As Integer, Optional ByVal pTestoSuperiore As String = "", Optional ByVal pTestoInferiore As String = "")
        pgbAttesa.Value = Math.Max(pgbAttesa.Minimum, Math.Min(pgbAttesa.Maximum, pValore))
        lblAttesaSuperiore.Text = If(pTestoSuperiore, "")
        lblAttesaInferiore.Text = If(pTestoInferiore, "")
        If Not Me.Visible AndAlso Not Me.IsDisposed Then Me.Show()
        Me.Refresh()
        Application.DoEvents()
    End Sub

    ''' <summary>Closes the window at the end of the operation (not an annulment).</summary>
    Public Shadows Sub Close()
        mChiusuraDaCodice = True
        MyBase.Close()
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        If Not mChiusuraDaCodice AndAlso e.CloseReason = CloseReason.UserClosing AndAlso Not e.Cancel Then
            mAnnullato = True
            If DelegatoAnnullamento IsNot Nothing Then DelegatoAnnullamento.Invoke()
        End If
    End Sub

End Class
