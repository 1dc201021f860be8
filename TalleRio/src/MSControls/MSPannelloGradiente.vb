Imports System.ComponentModel
Imports System.Drawing.Drawing2D

''' <summary>
''' A band of a window painted with a gradient background: the base of the top, bottom and left bands.
''' </summary>
Public Class MSPannelloGradiente
    Inherits Panel

    Private mColore1 As Color = SystemColors.GradientActiveCaption
    Private mColore2 As Color = SystemColors.Window
    Private mIntensità As Single = 95
    Private mPosizione As Single = 40
    Private mTipoGradiente As LinearGradientMode = LinearGradientMode.BackwardDiagonal

    Public Sub New()
        ' UserPaint with AllPaintingInWmPaint and double buffering makes the panel draw its
        ' background and content itself in one buffered pass, so the gradient does not flicker,
        ' and ResizeRedraw repaints the whole panel on every resize, so the gradient is laid over
        ' the new size instead of only the newly exposed strip.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
    End Sub

    Public Property BackColorGradient1() As Color
        Get
            Return mColore1
        End Get
        Set(ByVal value As Color)
            mColore1 = value
            ' Every setter of the gradient settings invalidates the panel, so the new value shows
            ' at the next paint without any further call.
            Me.Invalidate()
        End Set
    End Property

    Public Property BackColorGradient2() As Color
        Get
            Return mColore2
        End Get
        Set(ByVal value As Color)
            mColore2 = value
            Me.Invalidate()
        End Set
    End Property

    Public Property GradientIntensity() As Single
        Get
            Return mIntensità
        End Get
        Set(ByVal value As Single)
            ' Intensity and position are stored as given, with no range check, and passed
            ' unchanged to DisegnaGradiente.
            mIntensità = value
            Me.Invalidate()
        End Set
    End Property

    Public Property GradientPercentPosition() As Single
        Get
            Return mPosizione
        End Get
        Set(ByVal value As Single)
            mPosizione = value
            Me.Invalidate()
        End Set
    End Property

    Public Property GradientType() As LinearGradientMode
        Get
            Return mTipoGradiente
        End Get
        Set(ByVal value As LinearGradientMode)
            mTipoGradiente = value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>The band has no state of its own to keep between runs.</summary>
    <DefaultValue(False)>
    Public Property SalvaStatoControllo() As Boolean

    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        ' The base first paints the plain BackColor; the gradient is then drawn over the whole
        ' ClientRectangle with the current five settings.
        MyBase.OnPaintBackground(e)
        DisegnaGradiente(e.Graphics, Me.ClientRectangle, mColore1, mColore2, mTipoGradiente, mIntensità, mPosizione)
    End Sub

End Class
