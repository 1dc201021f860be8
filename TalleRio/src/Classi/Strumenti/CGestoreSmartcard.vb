Imports System.IO

''' <summary>
''' Uses the smartcard of the workstation (settings in CSmartCards): tells whether one is set up and signs a file
''' with the signing program, which writes "&lt;file&gt;.p7m".
''' </summary>
Public Class CGestoreSmartcard

    Private mImpostazioni As CSmartCards

    Public ReadOnly Property Impostazioni As CSmartCards
        Get
            If mImpostazioni Is Nothing Then mImpostazioni = New CSmartCards
            Return mImpostazioni
        End Get
    End Property

    ''' <summary>Rereads the settings (after they were changed).</summary>
    Public Sub Ricarica()
        mImpostazioni = Nothing
    End Sub

    ''' <summary>True when a signing program is set and exists.</summary>
    Public Function IsConfigurata() As Boolean
        Return Impostazioni.ProgrammaFirma <> "" AndAlso File.Exists(Impostazioni.ProgrammaFirma)
    End Function

    ''' <summary>
    ''' Signs pFile: runs the signing program and waits; returns the signed file ("&lt;file&gt;.p7m"), "" when the
    ''' smartcard isn't set up or the signing failed (pErrore says why).
    ''' </summary>
    Public Function FirmaFile(pFile As String, ByRef pErrore As String) As String
        If Not IsConfigurata() Then
            pErrore = "Smartcard non configurata: indicare il programma di firma nelle opzioni smartcard"
            Return ""
        End If
        If Not File.Exists(pFile) Then
            pErrore = "File da firmare non trovato: " & pFile
            Return ""
        End If
        Dim lArgomenti As String = Impostazioni.ArgomentiFirma
        If lArgomenti = "" Then lArgomenti = """{0}"""
        Dim lInfo As New ProcessStartInfo(Impostazioni.ProgrammaFirma, String.Format(lArgomenti, pFile))
        lInfo.UseShellExecute = False
        If Impostazioni.LibreriaPKCS11 <> "" Then lInfo.EnvironmentVariables("PKCS11_LIBRARY") = Impostazioni.LibreriaPKCS11
        If Impostazioni.Lettore <> "" Then lInfo.EnvironmentVariables("PKCS11_READER") = Impostazioni.Lettore
        Try
            Using lProcesso As Process = Process.Start(lInfo)
                lProcesso.WaitForExit()
                If lProcesso.ExitCode <> 0 Then
                    pErrore = "Firma non riuscita (codice " & lProcesso.ExitCode & ")"
                    Return ""
                End If
            End Using
        Catch ex As Exception
            pErrore = ex.Message
            Return ""
        End Try
        Dim lFirmato As String = pFile & ".p7m"
        If Not File.Exists(lFirmato) Then
            pErrore = "Il programma di firma non ha creato " & lFirmato
            Return ""
        End If
        Return lFirmato
    End Function

End Class
