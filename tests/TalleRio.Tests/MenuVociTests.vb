Imports System.Windows.Forms

''' <summary>
''' Entries of frmMain's menus that failed as a new user opened them, through the method the menu handler calls.
''' </summary>
<Collection("Archivio")>
Public Class MenuVociTests

    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    ''' <summary>
    ''' Fiscali > F24 > Lista F24 (frmMain.MostraF24): the F24 list allows a multiple selection but is no choice asked by
    ''' a form, so it opens inside the main window and the handler gets the form back (as a picker it was modal and gave
    ''' a Boolean, which the handler cast to a Form).
    ''' </summary>
    <Fact>
    Public Sub LaListaF24SiApreNellaFinestraPrincipale()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Using lPrincipale As New Form, lMain As New frmMain()
            lPrincipale.IsMdiContainer = True
            lPrincipale.Show()
            ' A list shown modal by mistake is closed, so that the test fails instead of waiting.
            Dim lModale As Boolean = False
            Dim lTimer As New Timer With {.Interval = 3000}
            AddHandler lTimer.Tick, Sub()
                                        For Each lAperta In Application.OpenForms.OfType(Of frmElencoGenerico)().Where(Function(f) f.Modal).ToList()
                                            lModale = True
                                            lAperta.Close()
                                        Next
                                    End Sub
            lTimer.Start()
            Try
                lMain.MostraF24()
            Finally
                lTimer.Stop()
                lTimer.Dispose()
            End Try
            Assert.False(lModale)
            ' The handler gives the first open form as the main window (lPrincipale, or a form another test left open).
            Dim lElenco = Application.OpenForms.OfType(Of frmElencoGenerico)().Single(Function(f) f.Collezione IsNot Nothing AndAlso f.Collezione.ClasseElementi Is GetType(CF24))
            Try
                Assert.True(lElenco.Visible)
                Assert.True(lElenco.Collezione.MultiSelezione)
            Finally
                lElenco.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' TalleRio > Informativa privacy (frmPrivacyOnline): the link to the privacy site is built by the installer's
    ''' Applicazione_GetURLPrivacyOnline, which puts the scheme before URL_Privacy; with the configuration shipped
    ''' beside the program it is one address with one scheme.
    ''' </summary>
    <Fact>
    Public Sub IlCollegamentoAllaPrivacyHaUnSoloSchema()
        Dim lFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "versione", "configurazione.json")
        If gConfigurazioneVersione Is Nothing Then gConfigurazioneVersione = New CConfigurazioneVersione
        Dim lPrima As CFileConfigurazioneVersione = gConfigurazioneVersione.File
        Try
            gConfigurazioneVersione.File = Newtonsoft.Json.JsonConvert.DeserializeObject(Of CFileConfigurazioneVersione)(IO.File.ReadAllText(lFile))
            Dim lIndirizzo As String = MainInstaller.Applicazione_GetURLPrivacyOnline(False, True)
            Assert.True(Uri.IsWellFormedUriString(lIndirizzo, UriKind.Absolute), lIndirizzo)
            Assert.Equal(lIndirizzo.IndexOf("://"), lIndirizzo.LastIndexOf("://"))
        Finally
            gConfigurazioneVersione.File = lPrima
        End Try
    End Sub

    ''' <summary>The collection a link's picker lists, as the generated editor builds it: the linked class with the link's filters.</summary>
    Private Shared Function SceltePerIlCollegamento(pElemento As CPerElement, pCampo As String) As CPerCollection
        Dim lCampo As CField = pElemento.getCampo(pCampo)
        Dim lScelte As New CPerCollection(lCampo.ClasseElemento, pElemento, MainDB)
        For Each lFiltro As CPerFiltro In CType(lCampo.OggettoFiltro, CPerListaFiltriSql)
            lScelte.ListaCondizioni.Add(lFiltro)
        Next
        lScelte.CaricaElementi(lCampo.ClasseElemento, "", False, TipoCaricamentoFigli.Delegato, MainDB)
        Return lScelte
    End Function

    ''' <summary>
    ''' Archivi > Segnalazioni e schede lavori: on a new work order's intervention the unit is chosen among the
    ''' condominium's units, and a unit made new from that list offers the condominium's staircases.
    ''' </summary>
    <Fact>
    Public Sub LaNuovaUnitaDiUnInterventoOffreLeScaleDelCondominio()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCondominio As New CCondominio With {.Nome = "Condominio scale SLV", .Codice = "SLV" & Environment.TickCount Mod 100000}
        lCondominio.GestoreDb = MainDB
        Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, False))
        Dim lEdificio As New CEdificio With {.Nome = "Edificio SLV", .LinkCondominio = lCondominio}
        lEdificio.GestoreDb = MainDB
        Assert.Equal(SqlRisultato.srOk, lEdificio.Persisti(True, False))
        Dim lScala As New CScala With {.Nome = "Scala SLV", .LinkEdificio = lEdificio}
        lScala.GestoreDb = MainDB
        Assert.Equal(SqlRisultato.srOk, lScala.Persisti(True, False))

        Dim lScheda As New CSchedaLavoro With {.LinkCondominio = lCondominio}
        lScheda.GestoreDb = MainDB
        Dim lIncarico As CSchedaLavoro_Incarico = lScheda.Incarichi.AggiungiNuovo()
        Dim lIntervento As CSchedaLavoro_Intervento = lIncarico.Interventi.AggiungiNuovo()

        Dim lUnità As CPerCollection = SceltePerIlCollegamento(lIntervento, "Id_UI")
        Dim lNuova As CUnitàImmobiliare = Assert.IsType(Of CUnitàImmobiliare)(lUnità.AggiungiNuovo())
        Dim lScale As CPerCollection = SceltePerIlCollegamento(lNuova, "Id_Scala")
        Assert.Equal({lScala.Id}, lScale.Cast(Of CPerElement).Select(Function(s) s.Id).ToArray())
    End Sub

End Class
