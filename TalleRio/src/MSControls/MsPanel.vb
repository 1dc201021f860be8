Imports System.ComponentModel
Imports System.Drawing.Drawing2D

''' <summary>
''' A framed section of a window: a border in BorderColor and, when Titolo is set, a title bar
''' across the top (gradient from TitoloColor1 to TitoloColor2, text in FontTitolo, the logo
''' on its left when MostraLogo is True). The child controls lie below the title bar.
''' </summary>
Public Class MsPanel
    Inherits Panel

    Private mTitolo As String = ""
    Private mColoreTitolo1 As Color = SystemColors.GradientActiveCaption
    Private mColoreTitolo2 As Color = SystemColors.GradientInactiveCaption
    ''' <summary>
    ''' Left Nothing until FontTitolo is first read.
    ''' </summary>
    Private mFontTitolo As Font
    Private mBordo As Color = SystemColors.GradientActiveCaption
    Private mLogo As Image
    ''' <summary>
    ''' In AutoSize or Normal mode the logo's own height can make the title bar taller (see
    ''' AltezzaTitolo); in the other modes only the text sets the height.
    ''' </summary>
    Private mLogoSizeMode As PictureBoxSizeMode = PictureBoxSizeMode.AutoSize
    Private mMostraLogo As Boolean = True

    Public Sub New()
        ' The same styles as the gradient band: the panel paints itself in one buffered pass and
        ' is repainted whole on each resize.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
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

    Public Property TitoloColor1() As Color
        Get
            Return mColoreTitolo1
        End Get
        Set(ByVal value As Color)
            mColoreTitolo1 = value
            Me.Invalidate()
        End Set
    End Property

    Public Property TitoloColor2() As Color
        Get
            Return mColoreTitolo2
        End Get
        Set(ByVal value As Color)
            mColoreTitolo2 = value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>The font of the title; the panel's own font in bold when none is set.</summary>
    Public Property FontTitolo() As Font
        Get
            ' The bold font is built from the panel's Font at the first read and is then kept, so
            ' a later change of Font does not reach the title unless FontTitolo is set again.
            If mFontTitolo Is Nothing Then mFontTitolo = New Font(Me.Font, FontStyle.Bold)
            Return mFontTitolo
        End Get
        Set(ByVal value As Font)
            mFontTitolo = value
            Me.Invalidate()
        End Set
    End Property

    Public Property BorderColor() As Color
        Get
            Return mBordo
        End Get
        Set(ByVal value As Color)
            mBordo = value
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

    <DefaultValue(True)>
    Public Property MostraLogo() As Boolean
        Get
            Return mMostraLogo
        End Get
        Set(ByVal value As Boolean)
            mMostraLogo = value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>The panel has no state of its own to keep between runs.</summary>
    <DefaultValue(False)>
    Public Property SalvaStatoControllo() As Boolean

    ''' <summary>The height of the title bar: the taller of the title text and the logo.</summary>
    Private Function AltezzaTitolo() As Integer
        ' With no title there is no bar: the height is 0 and OnPaint draws only the border.
        If mTitolo = "" Then Return 0
        Dim lAltezza As Integer = Me.FontTitolo.Height + 6
        If mMostraLogo AndAlso mLogo IsNot Nothing AndAlso (mLogoSizeMode = PictureBoxSizeMode.AutoSize OrElse mLogoSizeMode = PictureBoxSizeMode.Normal) Then
            ' The logo counts for at most 48 pixels plus a 4-pixel margin: with a title font 15
            ' high the text gives 21, a logo 64 high gives min(64, 48) + 4 = 52, so the bar is 52;
            ' a logo 16 high gives 20 and the bar stays at 21.
            lAltezza = Math.Max(lAltezza, Math.Min(mLogo.Height, 48) + 4)
        End If
        Return lAltezza
    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim lAltezza As Integer = AltezzaTitolo()
        If lAltezza > 0 Then
            Dim lBarra As New Rectangle(0, 0, Me.ClientSize.Width, lAltezza)
            ' The bar is shaded horizontally across the full width, with intensity and position
            ' both passed as 100.
            DisegnaGradiente(e.Graphics, lBarra, mColoreTitolo1, mColoreTitolo2, LinearGradientMode.Horizontal, 100, 100)
            Dim lSinistra As Integer = 6
            If mMostraLogo AndAlso mLogo IsNot Nothing Then
                ' The logo square is 4 pixels shorter than the bar and is drawn at (4, 2), which
                ' leaves 2 pixels above and below it; AutoSize is passed to DisegnaLogo as Zoom.
                Dim lLato As Integer = lAltezza - 4
                DisegnaLogo(e.Graphics, mLogo, New Rectangle(4, 2, lLato, lLato), If(mLogoSizeMode = PictureBoxSizeMode.AutoSize, PictureBoxSizeMode.Zoom, mLogoSizeMode))
                ' The title text starts 6 pixels after the logo: 4 of left margin plus the side
                ' plus 6, so a 52-pixel bar puts the text at x 58.
                lSinistra = lLato + 10
            End If
            ' The width is clamped at 0 so that a panel narrower than the logo and margins still
            ' gets a valid rectangle.
            TextRenderer.DrawText(e.Graphics, mTitolo, Me.FontTitolo, New Rectangle(lSinistra, 0, Math.Max(0, Me.ClientSize.Width - lSinistra - 4), lAltezza), Me.ForeColor,
                                  TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
        End If
        Using lPenna As New Pen(mBordo)
            ' Width and height are reduced by 1 because DrawRectangle with a 1-pixel pen reaches
            ' one pixel past the given size, which would push the right and bottom edges outside
            ' the client area.
            e.Graphics.DrawRectangle(lPenna, 0, 0, Me.ClientSize.Width - 1, Me.ClientSize.Height - 1)
        End Using
    End Sub

End Class
