Imports System.ComponentModel
Imports System.Drawing.Drawing2D

''' <summary>
''' The heading band at the top of a window: a gradient background, the window's logo on the
''' right, the title in bold and the subtitle below it.
''' </summary>
Public Class MSTopPanel
    Inherits Panel

    Private mTitolo As String = ""
    Private mSottoTitolo As String = ""
    Private mLogo As Image
    Private mLogoSizeMode As PictureBoxSizeMode = PictureBoxSizeMode.CenterImage
    Private mColore1 As Color = SystemColors.GradientActiveCaption
    Private mColore2 As Color = SystemColors.Window
    Private mIntensità As Single = 95
    Private mPosizione As Single = 40
    Private mTipoGradiente As LinearGradientMode = LinearGradientMode.BackwardDiagonal

    Public Sub New()
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        Me.Dock = DockStyle.Top
        Me.Height = 63
    End Sub

    <DefaultValue("")>
    Public Property Titolo() As String
        Get
            Return mTitolo
        End Get
        Set(ByVal value As String)
            mTitolo = If(value, "")
            Me.Invalidate()
        End Set
    End Property

    <DefaultValue("")>
    Public Property SottoTitolo() As String
        Get
            Return mSottoTitolo
        End Get
        Set(ByVal value As String)
            mSottoTitolo = If(value, "")
            Me.Invalidate()
        End Set
    End Property

    Public Property Logo() As Image
        Get
            Return mLogo
        End Get
        Set(ByVal value As Image)
            mLogo = value
            Me.Invalidate()
        End Set
    End Property

    Public Property LogoSizeMode() As PictureBoxSizeMode
        Get
            Return mLogoSizeMode
        End Get
        Set(ByVal value As PictureBoxSizeMode)
            mLogoSizeMode = value
            Me.Invalidate()
        End Set
    End Property

    Public Property BackColorGradient1() As Color
        Get
            Return mColore1
        End Get
        Set(ByVal value As Color)
            mColore1 = value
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
        MyBase.OnPaintBackground(e)
        DisegnaGradiente(e.Graphics, Me.ClientRectangle, mColore1, mColore2, mTipoGradiente, mIntensità, mPosizione)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim lAltezza As Integer = Me.ClientSize.Height
        Dim lLato As Integer = Math.Max(0, lAltezza - 8)
        Dim lAreaLogo As New Rectangle(Me.ClientSize.Width - lLato - 8, 4, lLato, lLato)
        DisegnaLogo(e.Graphics, mLogo, lAreaLogo, mLogoSizeMode)

        Dim lLarghezzaTesto As Integer = Math.Max(0, lAreaLogo.Left - 20)
        Using lFontTitolo As New Font(Me.Font.FontFamily, Me.Font.Size + 3, FontStyle.Bold)
            Dim lAltezzaTitolo As Integer = lFontTitolo.Height
            Dim lInizio As Integer = Math.Max(2, (lAltezza - lAltezzaTitolo - Me.Font.Height - 4) \ 2)
            TextRenderer.DrawText(e.Graphics, mTitolo, lFontTitolo, New Rectangle(12, lInizio, lLarghezzaTesto, lAltezzaTitolo), Me.ForeColor,
                                  TextFormatFlags.Left Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
            TextRenderer.DrawText(e.Graphics, mSottoTitolo, Me.Font, New Rectangle(20, lInizio + lAltezzaTitolo + 4, lLarghezzaTesto - 8, Me.Font.Height), Me.ForeColor,
                                  TextFormatFlags.Left Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
        End Using
    End Sub

End Class
