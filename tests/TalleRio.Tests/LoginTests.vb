''' <summary>
''' Login (CBaseController.LogIn, as frmMain.Avvio.vb calls it with user management on) against the user the installer
''' creates (CMSInstaller.CreaUtenteAdmin): the right password logs the user in, a wrong one or an unknown user is refused.
''' </summary>
<Collection("Archivio")>
Public Class LoginTests

    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    <Fact>
    Public Sub LAccessoRiesceConLaPasswordGiustaEDRifiutatoAltrimenti()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        If MainInstaller.TrovaUtente("Admin") Is Nothing Then
            Dim lUtenti As New CPerCollection(True, Nothing, MainDB)
            lUtenti.CaricaElementi(GetType(CUtente), "", True, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
            Assert.True(MainInstaller.CreaUtenteAdmin(Nothing, lUtenti), MainDB.UltimoMessaggioErrore)
        End If
        ' The password is kept encrypted, not in clear.
        Assert.NotEqual("Admin", MainDB.LeggiDaSqlConParametri("SELECT Password_ FROM Utenti WHERE Username_ = @p0", "Admin"))

        MainController.AttivaGestioneUtenti = True
        Try
            MainController.SetUtenteCorrente(Nothing)
            Assert.False(MainController.LogIn("Admin", "admin"))
            Assert.Contains("Password errata", MainController.UltimoMessaggio)
            Assert.Equal("", MainController.LinkUtenteCorrente.Username)

            Assert.False(MainController.LogIn("Ospite", "Admin"))
            Assert.Contains("non trovato", MainController.UltimoMessaggio)

            Assert.True(MainController.LogIn("Admin", "Admin"), MainController.UltimoMessaggio)
            Assert.Equal("", MainController.UltimoMessaggio)
            Assert.Equal("Admin", MainController.LinkUtenteCorrente.Username)
            Assert.NotEqual(0, MainController.LinkUtenteCorrente.Id)
        Finally
            MainController.AttivaGestioneUtenti = False
        End Try
    End Sub

End Class
