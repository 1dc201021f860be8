Imports System.IO

''' <summary>
''' The licence checks in front of the services (CGestoreServizi, CGestoreServizi_LicenzaGeCo_Postazione, CFiscali_Invio)
''' against the services server stand-in, which refuses every licence.
''' </summary>
<Collection("Archivio")>
Public Class ServiziTests
    Implements IDisposable

    ''' <summary>
    ''' Started in the constructor and disposed in Dispose, so each test gets its own server process
    ''' behind the services URL.
    ''' </summary>
    Private ReadOnly mServer As StandIn
    Private ReadOnly mIndirizzo As String
    Private ReadOnly mConfigurazionePrecedente As CConfigurazioneVersione
    Private ReadOnly mStudioPrecedente As CAnagraficaStudio

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this constructor and Dispose bracket every
    ''' test. The global version configuration and the studio are saved, replaced, then put back
    ''' afterwards. The services manager's log and cached services are cleared at both ends, so no
    ''' test sees another's results.
    ''' </summary>
    Public Sub New()
        mConfigurazionePrecedente = gConfigurazioneVersione
        mStudioPrecedente = MainInstaller.AnagraficaStudio
        gConfigurazioneVersione = New CConfigurazioneVersione
        MainGestoreServizi.ServerTest = False
        MainGestoreServizi.LOG.Clear()
        MainGestoreServizi.ResetServizi()
        ' mIndirizzo is handed to the start call, which must fill it, because the next line reads
        ' it as the services URL.
        mServer = StandIn.AvviaServiziServer(mIndirizzo)
        gConfigurazioneVersione.File.URL_Servizi = mIndirizzo
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        gConfigurazioneVersione = mConfigurazionePrecedente
        MainInstaller.AnagraficaStudio = mStudioPrecedente
        MainGestoreServizi.LOG.Clear()
        MainGestoreServizi.ResetServizi()
        mServer.Dispose()
    End Sub

    ''' <summary>
    ''' Replaces the installer's studio with one that carries only the given client code and a fixed
    ''' online check code. Dispose restores the saved studio.
    ''' </summary>
    Private Shared Sub ImpostaStudio(pCodiceCliente As String)
        Dim vStudio As New CAnagraficaStudio
        vStudio.CodiceCliente = pCodiceCliente
        vStudio.CodiceControlloOnline = "prova"
        MainInstaller.AnagraficaStudio = vStudio
    End Sub

    ''' <summary>
    ''' Joins the texts of the non-null log messages with line feeds, so a test can search every
    ''' message at once with Assert.Contains.
    ''' </summary>
    Private Shared Function Testi(pLog As List(Of CMessaggio)) As String
        Return String.Join(vbLf, pLog.Where(Function(m) m IsNot Nothing).Select(Function(m) m.Testo))
    End Function

    <Fact>
    Public Sub LaLicenzaRifiutataDalServerNonAbilitaNessunServizio()
        ImpostaStudio("004711")
        Dim vGestore As CGestoreServizi = MainGestoreServizi

        ' The server is reachable yet refuses the licence. The connection check passes, while
        ' every service check below must fail.
        Assert.True(vGestore.EsisteConnessioneConServer())
        Assert.False(vGestore.ScaricaDatiOnline(False))
        Assert.Contains("Licenza non attiva", Testi(vGestore.LOG))

        Assert.False(vGestore.PuòUsareServizioSuQuestaPostazione(False, "", False, True))
        Assert.False(vGestore.PuòUsareServizioSuQuestaPostazione(True, "CU", False))
        Assert.False(vGestore.GetLicenzaGeCo().GetPostazioneAttuale().PuòUsareQuestaFunzione(0, False))
        Assert.False(vGestore.GetLicenzaGeCo().GetPostazioneAttuale().AggiornaPostazioneSuWeb(False, False))
        Assert.False(vGestore.DoInviaCondomini(True, False, True, True))
    End Sub

    <Fact>
    Public Sub LaLicenzaDemoNonChiedeServiziEPassaSoloDoveLaDemoÈAmmessa()
        ' The demo code is taken from a fresh CAnagraficaStudio instead of being written here, so
        ' the test follows whatever code that class treats as demo.
        ImpostaStudio(New CAnagraficaStudio().GetCodiceDEMO())
        Dim vGestore As CGestoreServizi = MainGestoreServizi

        Assert.False(vGestore.ScaricaDatiOnline(False))
        Assert.Contains("Licenza DEMO", Testi(vGestore.LOG))
        ' In demo the first argument decides the outcome: False refuses CU, and True lets it
        ' through, as the next line asserts.
        Assert.False(vGestore.PuòUsareServizioSuQuestaPostazione(False, "CU", False))
        Assert.True(vGestore.PuòUsareServizioSuQuestaPostazione(True, "CU", False))
    End Sub

    <Fact>
    Public Sub LInvioFiscaleÈRifiutatoAlControlloEDietroIlControlloIlServerScartaICodiciErrati()
        ImpostaStudio("004711")
        Dim vCatalogo As New CPerCollection(GetType(CCatalogo))
        Dim vTipo As New CCatalogo
        vTipo.Valore = "CU"
        vTipo.Descrizione = "Certificazione Unica"
        vTipo.DescrizioneBreve = "CU"
        vCatalogo.AggiungiNuovo(vTipo)
        ' The CU service kind must be in the global "ServiziGeCo" collection for the fiscal check
        ' to find it. Finally removes it, so later tests see the collection without it.
        MainDB.CollezioniGlobali("ServiziGeCo") = vCatalogo
        Try
            Dim vInvio As New CFiscali_Invio_CU
            Dim vLog As New List(Of CMessaggio)
            Assert.Equal(eFiscali_RisultatoVerificaDati.Errore, vInvio.VerificaAbilitazioneFiscale(vLog, "Verifica", True, False, False, False))
            Assert.Contains("Servizio non attivo", Testi(vLog))

            ' Behind the check: the file goes to the server, which refuses it for its wrong fiscal code.
            Dim vFile As String = Path.Combine(mServer.CartellaDati, "cu.txt")
            File.WriteAllText(vFile, "A 80012345678 RSSMRA80A01H501X" & vbCrLf)
            vLog.Clear()
            ' UploadFile is called directly, past VerificaAbilitazioneFiscale, so the server's own
            ' answer to the file reaches the log.
            Assert.False(vInvio.UploadFile(vLog, vFile, False))
            Assert.Equal("Errore nell'invio del file", vLog(0).Testo)
            Assert.Contains("Cond. 80012345678 - soggetto RSSMRA80A01H501X: Codice fiscale RSSMRA80A01H501X errato", Testi(vLog))
        Finally
            MainDB.CollezioniGlobali.Remove("ServiziGeCo")
        End Try
    End Sub

End Class
