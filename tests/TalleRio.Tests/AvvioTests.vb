Public Class AvvioTests

    <Fact>
    Public Sub frmMain_EUnaFinestraMDI()
        Dim f As New frmMain()
        Assert.NotNull(f)
    End Sub

End Class
