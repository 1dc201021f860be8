''' <summary>
''' The administrator keeps the tax agency's password and PIN encrypted in its SysUtils text (CAmministratore.vb).
''' </summary>
Public Class AmministratoreTests

    <Fact>
    Public Sub PasswordEPinDellAgenziaSonoCifratiESeparati()
        Dim vAmm As New CAmministratore
        vAmm.MasterGuid = Guid.NewGuid.ToString
        vAmm.SetADE_Password("Segreta.2026")
        vAmm.SetADE_PIN("4711")

        Assert.DoesNotContain("Segreta.2026", vAmm.SysUtils)
        Assert.Equal("Segreta.2026", vAmm.GetADE_Password())
        Assert.Equal("4711", vAmm.GetADE_PIN())

        Dim vAltro As New CAmministratore
        vAltro.MasterGuid = Guid.NewGuid.ToString
        vAltro.SysUtils = vAmm.SysUtils
        Assert.NotEqual("Segreta.2026", vAltro.GetADE_Password())
    End Sub

End Class
