''' <summary>The installer's global accessor and the version comparison used by the installer and the licence checks.</summary>
Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>The program's installer, created on first use.</summary>
    Public Function MainInstaller() As CMSInstaller
        If fMainInstaller Is Nothing Then
            fMainInstaller = New CMSInstaller
        End If
        Return fMainInstaller
    End Function

    ''' <summary>
    ''' Compares version A with version B ("2.24", "2.24.1.0"...). With pSoloMajorMinor only the first two parts count.
    ''' A text that is not a version makes A Obsoleta when pVersioneNonValidaObsoleta is set, otherwise the two are
    ''' taken as equal.
    ''' </summary>
    Public Function IsVersioneArispettoAVersioneB(pVersioneA As String, pVersioneB As String,
                                                  Optional pSoloMajorMinor As Boolean = False,
                                                  Optional pVersioneNonValidaObsoleta As Boolean = False) As StatoVersioneApplicazione
        Dim lA As Version = Nothing
        Dim lB As Version = Nothing
        If Not Version.TryParse(If(pVersioneA, "").Trim, lA) OrElse Not Version.TryParse(If(pVersioneB, "").Trim, lB) Then
            If pVersioneNonValidaObsoleta Then Return StatoVersioneApplicazione.Obsoleta
            Return StatoVersioneApplicazione.Uguale
        End If
        If pSoloMajorMinor Then
            lA = New Version(lA.Major, lA.Minor)
            lB = New Version(lB.Major, lB.Minor)
        Else
            lA = New Version(lA.Major, lA.Minor, Math.Max(lA.Build, 0), Math.Max(lA.Revision, 0))
            lB = New Version(lB.Major, lB.Minor, Math.Max(lB.Build, 0), Math.Max(lB.Revision, 0))
        End If
        Select Case lA.CompareTo(lB)
            Case Is < 0
                Return StatoVersioneApplicazione.Obsoleta
            Case 0
                Return StatoVersioneApplicazione.Uguale
            Case Else
                Return StatoVersioneApplicazione.Avanzata
        End Select
    End Function

End Module
