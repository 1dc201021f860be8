' A test form: on load it fills txtTesto with sample words, four buttons set the alignment of its
' selected text, and cmdTestMyKeys runs TestMyKeys. TestMyKeys fills a CJsonKeys with fixed sample
' values, serializes it with Newtonsoft.Json, posts it as UTF-8 JSON and reads the reply back as a
' string.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports System.Text


Public Class frmtest

    Private Sub frmtest_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Words of varied length spread over several lines give the alignment buttons text to act
        ' on.
        txtTesto.Text = "aaaaa bbbb ccccc dddd eeee eeeeeeeee ffffff ffff ggg aaaaa bbbb ccccc dddd eeeeeeeee eeee fffffffffff gggggggggg hhhhhhhhhhh iiiiiiiii ggggggg hhhhhhhhhhh iiiiiiiii aaaaa bbbb ccc cc dddd eeeeeeeee eeee fffffffffff ggggg ggggg hhhhhhhhhhh iiiiiiiii"
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' SelectionAlignment acts on the selected text of txtTesto, not on the whole control;
        ' Buttons 2 to 4 differ from this one only in the TextAlign value.
        txtTesto.SelectionAlignment = TextAlign.Left
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        txtTesto.SelectionAlignment = TextAlign.Center
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        txtTesto.SelectionAlignment = TextAlign.Right
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        txtTesto.SelectionAlignment = TextAlign.Justify
    End Sub

    ''' <summary>
    ''' The handler is named Button5 but is wired to cmdTestMyKeys through Handles; because
    ''' TestMyKeys is an Async Sub, the click returns at its first Await and later errors are caught
    ''' inside it.
    ''' </summary>
    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles cmdTestMyKeys.Click
        TestMyKeys()
    End Sub

    ''' <summary>
    ''' JsonConvert writes public fields under their names as they stand, so these names become the
    ''' JSON keys, and any field left unset goes out as null.
    ''' </summary>
    Public Class CJsonKeys
        Public cmd As String
        Public cfammi As String
        Public codcli As String
        Public pwdcli As String
        Public cfcond As String
        Public nomecond As String
        Public indirizzo As String
        Public citta As String
        Public migrazione As String 'esisitono diverse chiavi per... quanto ne so io'
        Public nomescala As String
        Public serial As String     'seriale  hardware di un noke collegato'
        Public collocazione As String

    End Class

    Public Class CJsonKeys_Risultato
        Public esito As String
        Public reason As String
        Public migrazione As String 'esisitono diverse chiavi per... quanto ne so io'
    End Class

    Public Async Sub TestMyKeys()

        Dim jtosend As New CJsonKeys
        jtosend.cmd = "associachiave"
        jtosend.cfammi = "RSSMRA80A01H501U"
        jtosend.codcli = "000000"
        jtosend.pwdcli = "PASSWORD"
        jtosend.cfcond = "12345678901"
        jtosend.nomecond = "Condominio Catapecchia"
        jtosend.indirizzo = "Via delle Favelas 1"
        jtosend.citta = "Massa"
        jtosend.migrazione = "xxxxx"
        jtosend.nomescala = "Scala 1"
        jtosend.serial = "yyyyy"
        jtosend.collocazione = "Dietro al vaso"


        Dim client As HttpClient = New HttpClient
        Dim Url As Object = "https://mykeys.example/api.php"
        Dim json As String = JsonConvert.SerializeObject(jtosend)
        ' The body is built from bytes, so the Content-Type header has to be set by hand on the
        ' next line.
        Dim data As Object = New ByteArrayContent(Encoding.UTF8.GetBytes(json))
        data.Headers.ContentType = New MediaTypeHeaderValue("application/json")
        Dim response As Object = Nothing
        Try
            response = Await client.PostAsync(CStr(Url), CType(data, HttpContent))

            ' Response is declared as Object, so the cast is needed to reach Content. Awaiting the
            ' POST lets it complete first.
            Dim result As String = Await CType(response, HttpResponseMessage).Content.ReadAsStringAsync
            ' When a debugger is attached, execution stops here so result can be inspected;
            ' without one, nothing further is done with it.
            If System.Diagnostics.Debugger.IsAttached Then System.Diagnostics.Debugger.Break()
        Catch ex As Exception
            ' Errors from the POST or the read are shown as text; a reply with an error status is
            ' not an exception here and is read like any other.
            MessageBox.Show(ex.Message)
        Finally
            ' If PostAsync threw, response is still Nothing, so only the client is disposed.
            If response IsNot Nothing Then CType(response, IDisposable).Dispose()
            client.Dispose()
        End Try

    End Sub

End Class
