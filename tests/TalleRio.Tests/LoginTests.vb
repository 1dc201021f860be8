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

    ''' <summary>The installer's user Admin (password Admin), created when the archive has none yet.</summary>
    Private Shared Sub UtenteAdmin()
        If MainInstaller.TrovaUtente("Admin") Is Nothing Then
            Dim lUtenti As New CPerCollection(True, Nothing, MainDB)
            lUtenti.CaricaElementi(GetType(CUtente), "", True, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
            Assert.True(MainInstaller.CreaUtenteAdmin(Nothing, lUtenti), MainDB.UltimoMessaggioErrore)
        End If
    End Sub

    <Fact>
    Public Sub LAccessoRiesceConLaPasswordGiustaEDRifiutatoAltrimenti()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        UtenteAdmin()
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

    ''' <summary>
    ''' The user asked for a confirmation (Utente_GetUtente, as the update's installation asks it): with no support
    ''' password set in the program's parameters, the text the code held as one is a wrong password like any other.
    ''' </summary>
    <Fact>
    Public Sub SenzaPasswordDiAssistenzaImpostataLaVecchiaPasswordDelCodiceNonApreLUtente()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        UtenteAdmin()
        ' User name, then password, typed in the two text windows; the wrong-password box and the "try again?" question
        ' answered No.
        Dim lRisposte As New Queue(Of String)({"Admin", "<password_assistenza>"})
        Dim lViste As New HashSet(Of Windows.Forms.Form)
        Dim lUtente As CUtente
        Using lTimer As New Windows.Forms.Timer With {.Interval = 100}
            AddHandler lTimer.Tick, Sub()
                                        For Each lForm As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
                                            If Not lForm.Modal OrElse Not lViste.Add(lForm) Then Continue For
                                            If TypeOf lForm Is frmChiediTesto Then
                                                MaschereGenerateTests.Discendenti(lForm).OfType(Of Windows.Forms.TextBox).First().Text = lRisposte.Dequeue()
                                                lForm.DialogResult = Windows.Forms.DialogResult.OK
                                            Else
                                                lForm.DialogResult = Windows.Forms.DialogResult.No
                                            End If
                                        Next
                                    End Sub
            lTimer.Start()
            lUtente = Utente_GetUtente()
        End Using
        Assert.Empty(lRisposte)
        Assert.Null(lUtente)
    End Sub

End Class
