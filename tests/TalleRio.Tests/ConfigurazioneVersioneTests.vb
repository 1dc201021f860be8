''' <summary>
''' The edition read from the configuration file decides which menus frmMain shows (frmMain.Avvio.vb, CConfigurazioneVersione.vb).
''' </summary>
Public Class ConfigurazioneVersioneTests

    Private Shared Function Configurazione(pBrand As eBrand, pURLServizi As String, pURLSito As String) As CConfigurazioneVersione
        Dim vConf As New CConfigurazioneVersione
        vConf.File.Versione = pBrand
        vConf.File.URL_Servizi = pURLServizi
        vConf.File.URL_SitoOnlineCondominio = pURLSito
        Return vConf
    End Function

    <Fact>
    Public Sub LeVociGenericheSeguonoMarchioEServizi()
        Dim vSenzaMarchio = Configurazione(eBrand.Nessuno, "http://127.0.0.1:18080", Nothing)
        Assert.True(vSenzaMarchio.IsOggettoGenericoVisibile())
        Assert.True(vSenzaMarchio.IsBackupOnlineVisibile())

        Dim vSenzaServizi = Configurazione(eBrand.GeCoMAX, Nothing, Nothing)
        Assert.True(vSenzaServizi.IsOggettoGenericoVisibile())
        Assert.False(vSenzaServizi.EsisteCRMServizi())
        Assert.False(vSenzaServizi.IsBackupOnlineVisibile())

        Dim vAltroMarchio = Configurazione(eBrand.QuiCondominio, "http://127.0.0.1:18080", Nothing)
        Assert.False(vAltroMarchio.IsOggettoGenericoVisibile())
        Assert.False(vAltroMarchio.IsCompleanniVisibile())
        Assert.False(vAltroMarchio.IsSitoCondominialeVisibile())
        vAltroMarchio.File.URL_SitoOnlineCondominio = "http://127.0.0.1:18081"
        Assert.True(vAltroMarchio.IsSitoCondominialeVisibile())
    End Sub

    ''' <summary>
    ''' The configuration shipped with the program, read as frmMain reads it: it enables PagoPA, so that started through
    ''' the launcher (frmMain.Avvio.vb: AbilitaPagoPA and the launcher connected) Flussi > PagoPA opens.
    ''' </summary>
    <Fact>
    Public Sub LaConfigurazioneDistribuitaAbilitaPagoPAColLauncher()
        Dim sFile As String = IO.Path.Combine(StandIn.CartellaRadice(), "TalleRio", "src", "data", "versione", FILECONFIGURAZIONE_NOME)
        Dim vFile As CFileConfigurazioneVersione = Newtonsoft.Json.JsonConvert.DeserializeObject(Of CFileConfigurazioneVersione)(IO.File.ReadAllText(sFile))
        Assert.True(vFile.AbilitaPagoPA)
    End Sub

End Class
