Imports System.ComponentModel

''' <summary>
''' A button whose background changes with the mouse: BackgroundImageHover while the pointer is
''' over it, BackgroundImageClick while it is pressed, its own BackgroundImage otherwise.
''' Nascondi keeps it hidden at run time.
''' </summary>
Public Class MSButton
    Inherits Button

    ''' <summary>
    ''' These two images are used only while the pointer is over the button or pressing it. Nothing
    ''' means that state keeps the current background.
    ''' </summary>
    Private mImmagineHover As Image
    Private mImmagineClick As Image
    ''' <summary>
    ''' Holds the background set from outside. Every hover or press ends by showing it again.
    ''' </summary>
    Private mImmagineNormale As Image
    ''' <summary>
    ''' True only while MostraSfondo swaps the image, so OnBackgroundImageChanged does not store a
    ''' hover or click image as the normal one.
    ''' </summary>
    Private mCambioInterno As Boolean
    Private mNascondi As Boolean

    Public Property BackgroundImageHover() As Image
        Get
            Return mImmagineHover
        End Get
        Set(ByVal value As Image)
            mImmagineHover = value
        End Set
    End Property

    Public Property BackgroundImageClick() As Image
        Get
            Return mImmagineClick
        End Get
        Set(ByVal value As Image)
            mImmagineClick = value
        End Set
    End Property

    ''' <summary>When True the button is never shown, whatever Visible is set to.</summary>
    <DefaultValue(False)>
    Public Property Nascondi() As Boolean
        Get
            Return mNascondi
        End Get
        Set(ByVal value As Boolean)
            mNascondi = value
            ' Setting Nascondi back to False does not show the button again. Visible has to be set
            ' afterwards.
            If value Then Me.Visible = False
        End Set
    End Property

    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        ' Every request to show the button passes through here, so Nascondi wins over Visible =
        ' True.
        MyBase.SetVisibleCore(value AndAlso Not mNascondi)
    End Sub

    Protected Overrides Sub OnBackgroundImageChanged(ByVal e As EventArgs)
        If Not mCambioInterno Then mImmagineNormale = Me.BackgroundImage
        MyBase.OnBackgroundImageChanged(e)
    End Sub

    Private Sub MostraSfondo(ByVal pImmagine As Image)
        mCambioInterno = True
        ' Finally clears the flag even if the setter throws. If it stayed set, later outside
        ' changes would never update mImmagineNormale.
        Try
            Me.BackgroundImage = pImmagine
        Finally
            mCambioInterno = False
        End Try
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        MyBase.OnMouseEnter(e)
        ' A disabled button shows no hover image.
        If mImmagineHover IsNot Nothing AndAlso Me.Enabled Then MostraSfondo(mImmagineHover)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        ' The normal image is put back even when there is no hover image, which also undoes a
        ' click image.
        MostraSfondo(mImmagineNormale)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Only the left button shows the pressed image.
        If e.Button = MouseButtons.Left AndAlso mImmagineClick IsNot Nothing Then MostraSfondo(mImmagineClick)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' A release inside the button returns to the hover image. A release after dragging the
        ' pointer off it shows the normal image.
        If Me.ClientRectangle.Contains(e.Location) AndAlso mImmagineHover IsNot Nothing Then
            MostraSfondo(mImmagineHover)
        Else
            MostraSfondo(mImmagineNormale)
        End If
    End Sub

    Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
        MyBase.OnEnabledChanged(e)
        ' Disabling the button while it is hovered or pressed puts the normal image back.
        If Not Me.Enabled Then MostraSfondo(mImmagineNormale)
    End Sub

End Class
