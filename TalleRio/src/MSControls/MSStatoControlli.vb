Imports System.IO

''' <summary>
''' Stores the state of the controls whose SalvaStatoControllo is True (check marks, chosen
''' item, column widths) between one run of the program and the next. Each state is a line
''' "form.control=value" of the file StatoControlli.txt in the user's local application-data
''' folder. Example: "frmIncassoRateBarcode.chkDataIncasso=True".
''' </summary>
Friend Module MSStatoControlli

    Private mValori As Dictionary(Of String, String)

    Private ReadOnly Property NomeFile() As String
        Get
            Return Path.Combine(Application.LocalUserAppDataPath, "StatoControlli.txt")
        End Get
    End Property

    Private Sub Carica()
        If mValori IsNot Nothing Then Exit Sub
        mValori = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Try
            If File.Exists(NomeFile) Then
                For Each lRiga As String In File.ReadAllLines(NomeFile)
                    Dim lPos As Integer = lRiga.IndexOf("="c)
                    If lPos > 0 Then mValori(lRiga.Substring(0, lPos)) = lRiga.Substring(lPos + 1)
                Next
            End If
        Catch ex As IOException
            ' An unreadable file leaves every control with its designer state.
        End Try
    End Sub

    ''' <summary>The key of a control: the name of its form and its own name.</summary>
    Private Function Chiave(ByVal pControllo As Control) As String
        Dim lForm As Form = pControllo.FindForm()
        If lForm Is Nothing OrElse pControllo.Name = "" Then Return ""
        Return lForm.Name & "." & pControllo.Name
    End Function

    ''' <summary>The saved state of the control, or Nothing when none was saved.</summary>
    Public Function LeggiStato(ByVal pControllo As Control) As String
        Dim lChiave As String = Chiave(pControllo)
        If lChiave = "" Then Return Nothing
        Carica()
        Dim lValore As String = Nothing
        If mValori.TryGetValue(lChiave, lValore) Then Return lValore
        Return Nothing
    End Function

    ''' <summary>Saves the state of the control and writes the file at once.</summary>
    Public Sub ScriviStato(ByVal pControllo As Control, ByVal pValore As String)
        Dim lChiave As String = Chiave(pControllo)
        If lChiave = "" Then Exit Sub
        Carica()
        mValori(lChiave) = pValore
        Try
            File.WriteAllLines(NomeFile, mValori.Select(Function(k) k.Key & "=" & k.Value).ToArray())
        Catch ex As IOException
            ' The state is kept in memory for this run.
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

End Module
