''' <summary>
''' Drives a frmProgressBar window that shows how far a long operation has gone. Inizializza must
''' run first: it creates a form or reuses a live one, sets the bar's range and the refresh step,
''' clears both labels and decides whether the close box is shown. The Aggiorna overloads then move
''' the bar, show the form on the first update, set the labels and pump messages. Termina closes the
''' form. Each Aggiorna first checks IsAnnullato, so once the operation is cancelled every later
''' update does nothing.
''' </summary>
Public Class CProgressoOperazione
    Private mFrmProgressBar As frmProgressBar
    ''' <summary>
    ''' Update step. Both the setter and Inizializza keep it at least 1, so the Mod in
    ''' IsValueRefreshed never divides by zero.
    ''' </summary>
    Private mValoreRefresh As Integer

    Public Sub New()
    End Sub

    Public Property ValoreRefresh() As Integer
        Get
            Return mValoreRefresh
        End Get
        Set(value As Integer)
            If value < 1 Then
                mValoreRefresh = 1
            Else
                mValoreRefresh = value
            End If
        End Set
    End Property

    Public ReadOnly Property FrmProgressBar() As frmProgressBar
        Get
            Return mFrmProgressBar
        End Get
    End Property

    Public ReadOnly Property ValoreAttuale() As Integer
        Get
            Return mFrmProgressBar.pgbAttesa.Value
        End Get
    End Property

    Public Sub Inizializza(Optional pApriNuovaProgressBar As Boolean = True, Optional pMinimo As Integer = 0, Optional pMassimo As Integer = 100, Optional pValoreRefresh As Integer = 1, Optional pPuòAnnullare As Boolean = False,
                           Optional pDelegatoAnnullamento As DelegatoAnnullamentoProgressoOperazione = Nothing, Optional pTopMost As Boolean = False, Optional pMDIParent As Form = Nothing,
                           Optional pAllineamento As ContentAlignment = ContentAlignment.MiddleCenter)
        ' When a form is reused, its delegate, TopMost, MDI parent and position stay as they were;
        ' only the range, step, labels and close box are reset below.
        If pApriNuovaProgressBar OrElse mFrmProgressBar Is Nothing OrElse mFrmProgressBar.IsDisposed Then
            mFrmProgressBar = New frmProgressBar
            mFrmProgressBar.DelegatoAnnullamento = pDelegatoAnnullamento
            ' TopMost takes precedence, so an MDI parent is applied only to a form that is not
            ' topmost.
            If pTopMost Then
                mFrmProgressBar.TopMost = pTopMost
            ElseIf pMDIParent IsNot Nothing Then
                mFrmProgressBar.MdiParent = pMDIParent
            End If
            If pAllineamento <> ContentAlignment.MiddleCenter Then
                FORM_Posiziona(mFrmProgressBar, pAllineamento)
            End If
        End If
        ' Minimum is set first because a ProgressBar raises its Maximum to any larger new Minimum.
        ' Setting Value to pMinimo then stays in range, for example when a 0-100 bar is reused for
        ' 200-300.
        mFrmProgressBar.pgbAttesa.Minimum = pMinimo
        mFrmProgressBar.pgbAttesa.Value = pMinimo
        mFrmProgressBar.pgbAttesa.Maximum = pMassimo
        If pValoreRefresh < 1 Then
            mValoreRefresh = 1
        Else
            mValoreRefresh = pValoreRefresh
        End If
        mFrmProgressBar.lblAttesaSuperiore.Text = ""
        mFrmProgressBar.lblAttesaInferiore.Text = ""
        mFrmProgressBar.ControlBox = pPuòAnnullare
    End Sub

    Public Sub Termina()
        If mFrmProgressBar IsNot Nothing Then
            mFrmProgressBar.Close()
        End If
    End Sub

    Public Sub Aggiorna(pValore As Integer, Optional pTestoSuperiore As String = "", Optional pTestoInferiore As String = "")
        If Not IsAnnullato() Then
            ' With a step of 10, the values 0, 10 and 20 update the bar and labels, while 15 is
            ' skipped along with its texts.
            If IsValueRefreshed(pValore) Then
                ' A value above Maximum leaves the bar where it is but still updates the labels.
                If pValore <= mFrmProgressBar.pgbAttesa.Maximum Then
                    mFrmProgressBar.pgbAttesa.Value = pValore
                End If
                Aggiorna(pTestoSuperiore, pTestoInferiore)
            End If
        End If
    End Sub

    Public Sub Aggiorna(Optional pTestoSuperiore As String = "", Optional pTestoInferiore As String = "")
        If Not IsAnnullato() Then
            If Not mFrmProgressBar.Visible Then
                mFrmProgressBar.Show()
            End If
            ' Empty text keeps the current label; only Inizializza clears the labels.
            If pTestoSuperiore <> "" Then
                mFrmProgressBar.lblAttesaSuperiore.Text = pTestoSuperiore
            End If
            If pTestoInferiore <> "" Then
                mFrmProgressBar.lblAttesaInferiore.Text = pTestoInferiore
            End If
            mFrmProgressBar.Refresh()
            ' Repaints at once and handles pending messages, so the window stays responsive and
            ' can be closed while the caller's loop runs.
            Application.DoEvents()
        End If
    End Sub

    Public Function IsValueRefreshed(pValore As Integer) As Boolean
        Return pValore Mod mValoreRefresh = 0
    End Function

    Public Function IsAnnullato() As Boolean
        ' An operation counts as cancelled when there is no form, or when the form is hidden and
        ' its Annullato flag is set. A hidden form without the flag, such as one not yet shown, is
        ' still running.
        If FrmProgressBar IsNot Nothing Then
            If FrmProgressBar.Visible Then
                Return False
            ElseIf Not FrmProgressBar.Annullato Then
                Return False
            End If
        End If
        Return True
    End Function

    Public Delegate Sub DelegatoAnnullamentoProgressoOperazione()
End Class
