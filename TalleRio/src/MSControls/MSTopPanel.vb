Imports System.ComponentModel
Imports System.Drawing.Drawing2D

''' <summary>
''' The heading band at the top of a window: a gradient background, the window's logo on the
''' right, the title in bold and the subtitle below it.
''' </summary>
Public Class MSTopPanel
    Inherits MSPannelloGradiente

    Private mTitolo As String = ""
    Private mSottoTitolo As String = ""
    Private mLogo As Image
    Private mLogoSizeMode As PictureBoxSizeMode = PictureBoxSizeMode.CenterImage

    Public Sub New()
        ' Docked at the top with a height of 63, the logo square comes out 55 pixels on a side (63
        ' - 8).
        Me.Dock = DockStyle.Top
        Me.Height = 63
    End Sub

    <DefaultValue("")>
    Public Property Titolo() As String
        Get
            Return mTitolo
        End Get
        Set(ByVal value As String)
            ' Nothing is turned into "" so that the paint code always receives a string.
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


    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' The gradient is already on the panel at this point, painted by OnPaintBackground of the
        ' base band.
        MyBase.OnPaint(e)
        Dim lAltezza As Integer = Me.ClientSize.Height
        Dim lLato As Integer = Math.Max(0, lAltezza - 8)
        ' The logo square sits 4 pixels from the top and 8 from the right edge: with a client size
        ' of 400 x 63, lLato is 55 and the square spans x 337 to 392.
        Dim lAreaLogo As New Rectangle(Me.ClientSize.Width - lLato - 8, 4, lLato, lLato)
        DisegnaLogo(e.Graphics, mLogo, lAreaLogo, mLogoSizeMode)

        ' Both texts stop 20 pixels before the logo; in the 400-wide example they may use 317
        ' pixels and are cut with an ellipsis beyond that.
        Dim lLarghezzaTesto As Integer = Math.Max(0, lAreaLogo.Left - 20)
        Using lFontTitolo As New Font(Me.Font.FontFamily, Me.Font.Size + 3, FontStyle.Bold)
            Dim lAltezzaTitolo As Integer = lFontTitolo.Height
            ' The block of title, 4-pixel gap and subtitle is centred vertically, but never starts
            ' above y = 2 when the band is too low to hold it.
            Dim lInizio As Integer = Math.Max(2, (lAltezza - lAltezzaTitolo - Me.Font.Height - 4) \ 2)
            TextRenderer.DrawText(e.Graphics, mTitolo, lFontTitolo, New Rectangle(12, lInizio, lLarghezzaTesto, lAltezzaTitolo), Me.ForeColor,
                                  TextFormatFlags.Left Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
            ' The subtitle starts 8 pixels further right than the title (20 against 12) and is 8
            ' pixels narrower, so both texts end at the same right edge.
            TextRenderer.DrawText(e.Graphics, mSottoTitolo, Me.Font, New Rectangle(20, lInizio + lAltezzaTitolo + 4, lLarghezzaTesto - 8, Me.Font.Height), Me.ForeColor,
                                  TextFormatFlags.Left Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
        End Using
    End Sub

End Class
