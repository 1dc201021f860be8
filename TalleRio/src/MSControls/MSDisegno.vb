Imports System.Drawing.Drawing2D

''' <summary>
''' Drawing shared by the panels: the gradient background and the logo image.
''' </summary>
Friend Module MSDisegno

    ''' <summary>
    ''' Fills pArea with a gradient from pColore1 to pColore2 along pTipo. pPosizione (0-100) is
    ''' where the second colour is strongest, pIntensità (0-100) how strong it gets there: 40 and
    ''' 95 put an almost full pColore2 at 40% of the way and fade back to pColore1 at both ends.
    ''' </summary>
    Public Sub DisegnaGradiente(ByVal g As Graphics, ByVal pArea As Rectangle, ByVal pColore1 As Color, ByVal pColore2 As Color,
                                ByVal pTipo As LinearGradientMode, ByVal pIntensità As Single, ByVal pPosizione As Single)
        If pArea.Width <= 0 OrElse pArea.Height <= 0 Then Exit Sub
        Using lPennello As New LinearGradientBrush(pArea, pColore1, pColore2, pTipo)
            Try
                lPennello.SetBlendTriangularShape(Math.Max(0, Math.Min(100, pPosizione)) / 100.0F, Math.Max(0, Math.Min(100, pIntensità)) / 100.0F)
            Catch ex As NotImplementedException
                ' A plain two-colour gradient where the blend is not available.
            End Try
            g.FillRectangle(lPennello, pArea)
        End Using
    End Sub

    ''' <summary>
    ''' Draws pLogo in the square pArea the way a PictureBox with pModo would: Normal and AutoSize
    ''' at the top-left corner at its own size, CenterImage centred, StretchImage filling the area,
    ''' Zoom fitted keeping its proportions.
    ''' </summary>
    Public Sub DisegnaLogo(ByVal g As Graphics, ByVal pLogo As Image, ByVal pArea As Rectangle, ByVal pModo As PictureBoxSizeMode)
        If pLogo Is Nothing Then Exit Sub
        Select Case pModo
            Case PictureBoxSizeMode.StretchImage
                g.DrawImage(pLogo, pArea)
            Case PictureBoxSizeMode.Zoom
                Dim lScala As Single = Math.Min(pArea.Width / CSng(pLogo.Width), pArea.Height / CSng(pLogo.Height))
                Dim lLarghezza As Integer = CInt(pLogo.Width * lScala), lAltezza As Integer = CInt(pLogo.Height * lScala)
                g.DrawImage(pLogo, New Rectangle(pArea.X + (pArea.Width - lLarghezza) \ 2, pArea.Y + (pArea.Height - lAltezza) \ 2, lLarghezza, lAltezza))
            Case PictureBoxSizeMode.CenterImage
                g.DrawImage(pLogo, New Rectangle(pArea.X + (pArea.Width - pLogo.Width) \ 2, pArea.Y + (pArea.Height - pLogo.Height) \ 2, pLogo.Width, pLogo.Height))
            Case Else
                g.DrawImage(pLogo, New Rectangle(pArea.X, pArea.Y, pLogo.Width, pLogo.Height))
        End Select
    End Sub

End Module
