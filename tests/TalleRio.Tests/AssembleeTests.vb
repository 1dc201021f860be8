Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' The jobs of assemblies, work orders, agenda, templates and policies, through the classes frmMain's handlers open, and
''' the rules they rest on: the quorum and the vote totals by millesimi, the refusal of a vote with nobody present, the
''' agenda reminders falling due.
''' </summary>
<Collection("Archivio")>
Public Class AssembleeTests

    ''' <summary>
    ''' The archive shared by every test of the "Archivio" collection; each test first checks that
    ''' its installation succeeded and shows its message if not, so a broken archive fails at once
    ''' instead of as a later save error.
    ''' </summary>
    Private ReadOnly fArchivio As ArchivioDiProva

    ''' <summary>
    ''' xUnit hands in the same collection fixture instance to every test class of the collection,
    ''' so all tests here work on one archive and see each other's records.
    ''' </summary>
    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    ''' <summary>
    ''' Creates and saves a person on MainDB. The save result is asserted here, so a failed insert
    ''' stops the test at its source rather than at a later link to an unsaved person.
    ''' </summary>
    Private Shared Function NuovaPersona(pNome As String) As CAnagrafica
        Dim lPersona As New CAnagrafica
        lPersona.GestoreDb = MainDB
        lPersona.RagioneSociale = pNome
        Assert.Equal(SqlRisultato.srOk, lPersona.Persisti(True, False))
        Return lPersona
    End Function

    ''' <summary>A saved condominium with no year.</summary>
    Private Shared Function NuovoCondominio(pCodice As String) As CCondominio
        Dim lCondominio As New CCondominio
        lCondominio.GestoreDb = MainDB
        ' The name is built from the code, so NuovoCondominio("ASM1") gives "Condominio ASM1";
        ' each test in this class passes a code of its own.
        lCondominio.Nome = "Condominio " & pCodice
        lCondominio.Codice = pCodice
        Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, False))
        Return lCondominio
    End Function

    ''' <summary>A saved condominium with a saved year of pAnno.</summary>
    Private Shared Function NuovoEsercizio(pCodice As String, pAnno As Integer) As CEsercizio
        ' The condominium is created and saved first, so the year is saved already linked to a
        ' stored condominium.
        Dim lCondominio As CCondominio = NuovoCondominio(pCodice)
        ' The year comes in memory from AnagraficaTests with its dates for pAnno; only the link,
        ' the extended name and the save are added here.
        Dim lEsercizio As CEsercizio = AnagraficaTests.EsercizioInMemoria(pAnno)
        lEsercizio.LinkCondominio = lCondominio
        lEsercizio.NomeEsteso = "Ordinario " & pAnno
        Assert.Equal(SqlRisultato.srOk, lEsercizio.Persisti(True, False))
        Return lEsercizio
    End Function

    ''' <summary>A present person with one delegation (pRappresentato) on the unit pUI, millesimi left to the table.</summary>
    Private Shared Function Presente(pVerbale As CVerbale, pPersona As CAnagrafica, pRappresentato As CAnagrafica, pUI As CUnitàImmobiliare) As CPresenzaAssemblea
        ' The presence is added to the minutes' own collection, so it is saved along with them;
        ' nothing is persisted here.
        Dim lPresenza As CPresenzaAssemblea = pVerbale.PresenzeAssemblea.AggiungiNuovo()
        lPresenza.LinkAnagrafica = pPersona
        ' Only the time of day is set; the date part is the minimal year 1.
        lPresenza.OraArrivo = New Date(1, 1, 1, 18, 30, 0)
        ' Each presence carries one delegation with one unit, and the unit's Millesimi is not set,
        ' so the test below expects the millesimi to be read from the minutes' table.
        Dim lDelega As CDelegheAssemblea = lPresenza.Deleghe.AggiungiNuovo()
        lDelega.LinkAnagrafica = pRappresentato
        Dim lUI As CDelegheAssemblea_UI = lDelega.UnitàImmobiliari.AggiungiNuovo()
        lUI.LinkUI = pUI
        Return lPresenza
    End Function

    <Fact>
    Public Sub UnAssembleaConOrdineDelGiornoPresenzeDelegaEDueVotazioniSiSalvaESiStampaIlVerbale()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEsercizio As CEsercizio = NuovoEsercizio("ASM1", 2042)
        Dim lTabella As CTabellaMillesimale = AnagraficaTests.NuovaTabella(lEsercizio)
        ' Set on the table before its millesimi are added and saved; nothing further is asserted
        ' about it here.
        lTabella.IgnoraCalcoloTotali = True
        Dim lUI1 As CUnitàImmobiliare = AnagraficaTests.NuovaUI(9101, "Int. 1")
        Dim lUI2 As CUnitàImmobiliare = AnagraficaTests.NuovaUI(9102, "Int. 2")
        ' 600 on unit 1 plus 400 on unit 2 makes the 1000 that the read-back expects as present,
        ' both rows spanning the whole year.
        AnagraficaTests.AggiungiMillesimi(lTabella, lUI1, 600, lEsercizio.DataInizio, lEsercizio.DataFine)
        AnagraficaTests.AggiungiMillesimi(lTabella, lUI2, 400, lEsercizio.DataInizio, lEsercizio.DataFine)
        Assert.Equal(SqlRisultato.srOk, lTabella.Persisti(True, True))
        Dim lRossi As CAnagrafica = NuovaPersona("Rossi Mario")
        Dim lBianchi As CAnagrafica = NuovaPersona("Bianchi Anna")

        Dim lAssemblea As New CAssemblea
        lAssemblea.GestoreDb = MainDB
        lAssemblea.LinkEsercizio = lEsercizio
        lAssemblea.Descrizione = "Ordinaria di primavera"
        ' The first call is the day before the assembly date, which the minutes take as their own
        ' date below.
        lAssemblea.DataPrimaConvocazione = New Date(2042, 4, 9)
        lAssemblea.Data = New Date(2042, 4, 10)
        lAssemblea.Luogo = "Sala condominiale"
        ' The agenda points are numbered by hand; GetTestoOrdineDelGiorno is expected to write
        ' "Numero. Titolo" per point, joined by CRLF.
        Dim lPunto1 As COrdineDelGiorno = lAssemblea.OrdineDelGiorno.AggiungiNuovo()
        lPunto1.Numero = 1
        lPunto1.Titolo = "Approvazione rendiconto"
        Dim lPunto2 As COrdineDelGiorno = lAssemblea.OrdineDelGiorno.AggiungiNuovo()
        lPunto2.Numero = 2
        lPunto2.Titolo = "Rifacimento facciata"
        ' The first save stores the assembly and its agenda before any minutes exist; the second
        ' save below adds the minutes and everything under them as children of the same assembly.
        Assert.Equal(SqlRisultato.srOk, lAssemblea.Persisti(True, False))
        ' Worked out: points 1 and 2 give "1. Approvazione rendiconto", a CRLF, then "2.
        ' Rifacimento facciata", with no trailing line break.
        Assert.Equal("1. Approvazione rendiconto" & vbCrLf & "2. Rifacimento facciata", lAssemblea.GetTestoOrdineDelGiorno())

        ' Rossi is present for himself on unit 1 (600) and Bianchi for herself on unit 2 (400).
        Dim lVerbale As CVerbale = lAssemblea.Verbali.AggiungiNuovo()
        lVerbale.LinkAssemblea = lAssemblea
        ' The table linked here is where the unit millesimi come from once the minutes are read
        ' back.
        lVerbale.LinkTabellaMillesimale = lTabella
        lVerbale.Data = lAssemblea.Data
        lVerbale.LinkPresidente = lRossi
        lVerbale.LinkSegretario = lBianchi
        ' Each person is present and represents only themselves: Rossi on unit 1 (600), Bianchi on
        ' unit 2 (400).
        Dim lPresRossi As CPresenzaAssemblea = Presente(lVerbale, lRossi, lRossi, lUI1)
        Dim lPresBianchi As CPresenzaAssemblea = Presente(lVerbale, lBianchi, lBianchi, lUI2)
        ' Only the second agenda point is discussed; the first has no discussion in these minutes.
        Dim lDiscussione As CDiscussioneOrdineDelGiorno = lVerbale.Discussioni.AggiungiNuovo()
        lDiscussione.LinkOrdineDelGiorno = lPunto2
        lDiscussione.Testo = "Si discute del preventivo."
        ' Two votes on the same point. On "Preventivo A" both are in favour (600 + 400). On
        ' "Preventivo B" Rossi is against (600) and Bianchi in favour (400).
        For Each lOggetto As String In {"Preventivo A", "Preventivo B"}
            Dim lVotazione As CVotazioneVerbale = lDiscussione.Votazioni.AggiungiNuovo()
            lVotazione.Descrizione = lOggetto
            Dim lVotoRossi As CDettaglioVotazioneVerbale = lVotazione.Dettagli.AggiungiNuovo()
            lVotoRossi.LinkPresenza = lPresRossi
            lVotoRossi.Voto = If(lOggetto = "Preventivo A", eVotoAssemblea.Favorevole, eVotoAssemblea.Contrario)
            Dim lVotoBianchi As CDettaglioVotazioneVerbale = lVotazione.Dettagli.AggiungiNuovo()
            lVotoBianchi.LinkPresenza = lPresBianchi
            lVotoBianchi.Voto = eVotoAssemblea.Favorevole
        Next
        ' Saving the assembly again writes the minutes, presences, delegations, discussion and
        ' both votes through the parent.
        Assert.Equal(SqlRisultato.srOk, lAssemblea.Persisti(True, False))

        ' Read back from the archive: the millesimi come from the minutes' table.
        Dim lRiletta = DirectCast(MainDB.CreaECaricaElemento(GetType(CAssemblea), lAssemblea.Id, TipoCaricamentoFigli.Immediato), CAssemblea)
        ' After reloading with children loaded at once, both agenda points are found as valid.
        Assert.Equal(2, lRiletta.OrdineDelGiorno.Validi(True).Count)
        ' Single asserts that exactly one set of minutes was stored for the assembly.
        Dim lVerbaleRiletto As CVerbale = lRiletta.Verbali.Validi(True).Cast(Of CVerbale).Single()
        ' The delegation units hold no millesimi of their own, so 1000 can only come from the
        ' table: 600 + 400.
        Assert.Equal(1000.0, lVerbaleRiletto.GetMillesimiPresenti(), 6)
        ' Two heads, one for each presence with its single delegation.
        Assert.Equal(2, lVerbaleRiletto.GetTestePresenti())
        ' The votes are ordered by description so that index 0 is "Preventivo A" and index 1 is
        ' "Preventivo B", whatever order the archive returns them in.
        Dim lVotazioni = lVerbaleRiletto.Discussioni.Validi(True).Cast(Of CDiscussioneOrdineDelGiorno).Single().Votazioni.Validi(True).Cast(Of CVotazioneVerbale).OrderBy(Function(v) v.Descrizione).ToList()
        Assert.Equal(2, lVotazioni.Count)
        ' Vote A: 600 + 400 = 1000 in favour, and with nobody against it is expected to pass.
        Assert.Equal(1000.0, lVotazioni(0).GetTotaleMillesimi(eVotoAssemblea.Favorevole), 6)
        Assert.True(lVotazioni(0).IsApprovata())
        ' Vote B: Bianchi's 400 in favour and Rossi's 600 against, each taken from the table.
        Assert.Equal(400.0, lVotazioni(1).GetTotaleMillesimi(eVotoAssemblea.Favorevole), 6)
        Assert.Equal(600.0, lVotazioni(1).GetTotaleMillesimi(eVotoAssemblea.Contrario), 6)

        ' The minutes go to the report engine and out as a file.
        Dim lFile As String = Path.Combine(Path.GetTempPath(), "verbale_" & Guid.NewGuid.ToString("N") & ".pdf")
        ' The file name carries a new Guid, so repeated runs never write to the same file, and the
        ' Finally removes it even when an assertion fails.
        Try
            ' Stampa is expected to return True and to leave a file at the given path.
            Assert.True(lVerbaleRiletto.Stampa(lFile))
            Assert.True(File.Exists(lFile))
        Finally
            If File.Exists(lFile) Then File.Delete(lFile)
        End Try
    End Sub

    ''' <summary>A present person in memory with one delegation for each millesimi value given (one unit each).</summary>
    Private Shared Function PresenteInMemoria(pVerbale As CVerbale, pNome As String, ParamArray pMillesimiDeleghe() As Double) As CPresenzaAssemblea
        ' An unsaved presence for a person who is never stored. Each value passed becomes its own
        ' delegation with one unit holding that value directly, so no table is needed; for example
        ' 300 and 150 give two delegations totalling 450.
        Dim lPresenza As CPresenzaAssemblea = pVerbale.PresenzeAssemblea.AggiungiNuovo()
        Dim lPersona As New CAnagrafica
        lPersona.RagioneSociale = pNome
        lPresenza.LinkAnagrafica = lPersona
        For Each lMillesimi As Double In pMillesimiDeleghe
            Dim lDelega As CDelegheAssemblea = lPresenza.Deleghe.AggiungiNuovo()
            Dim lUI As CDelegheAssemblea_UI = lDelega.UnitàImmobiliari.AggiungiNuovo()
            lUI.Millesimi = lMillesimi
        Next
        Return lPresenza
    End Function

    ''' <summary>
    ''' pVoti must alternate a presence and its vote, e.g. (lRossi, Contrario, lBianchi,
    ''' Favorevole); the loop steps by 2 and reads the vote at i + 1. pMaggioranza is the millesimi
    ''' threshold the vote must reach.
    ''' </summary>
    Private Shared Function Votazione(pMaggioranza As Double, ParamArray pVoti() As Object) As CVotazioneVerbale
        Dim lVotazione As New CVotazioneVerbale
        lVotazione.MillesimiMaggioranza = pMaggioranza
        For i As Integer = 0 To pVoti.Length - 1 Step 2
            Dim lVoto As CDettaglioVotazioneVerbale = lVotazione.Dettagli.AggiungiNuovo()
            ' Elements of the Object array are assigned to typed variables without a cast, relying
            ' on implicit conversion.
            Dim lPresenza As CPresenzaAssemblea = pVoti(i)
            lVoto.LinkPresenza = lPresenza
            lVoto.Voto = pVoti(i + 1)
            ' Each vote takes the millesimi its presence represents at the moment the vote is
            ' built, so later changes to the delegations do not reach it.
            lVoto.Millesimi = lPresenza.GetMillesimiRappresentati()
        Next
        Return lVotazione
    End Function

    <Fact>
    Public Sub IlQuorumSiContaSuiMillesimiDelleDelegheELaVotazioneVuoleLaMaggioranzaPerTesteEPerMillesimi()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lVerbale As New CVerbale
        ' With nobody present the minutes are not constituted, even against a requirement of 0
        ' millesimi.
        Assert.False(lVerbale.IsCostituita(0))

        ' Rossi holds 300 of his own and 150 by delegation from Verdi; Bianchi 400; Neri 100.
        Dim lRossi As CPresenzaAssemblea = PresenteInMemoria(lVerbale, "Rossi", 300, 150)
        Dim lBianchi As CPresenzaAssemblea = PresenteInMemoria(lVerbale, "Bianchi", 400)
        Dim lNeri As CPresenzaAssemblea = PresenteInMemoria(lVerbale, "Neri", 100)
        Assert.Equal(450.0, lRossi.GetMillesimiRappresentati(), 6)
        ' 450 + 400 + 100 = 950 present.
        Assert.Equal(950.0, lVerbale.GetMillesimiPresenti(), 6)
        ' Heads are counted by delegation, not by presence: Rossi's two delegations plus one each
        ' for Bianchi and Neri make 4 from 3 people present.
        Assert.Equal(4, lVerbale.GetTestePresenti())
        ' 667 is within the 950 present, so the minutes are constituted. 950.5 is over it by half
        ' a millesimo, so they are not.
        Assert.True(lVerbale.IsCostituita(667))
        Assert.False(lVerbale.IsCostituita(950.5))

        ' Two heads of three with exactly the 500 millesimi required.
        Dim lA As CVotazioneVerbale = Votazione(500, lRossi, eVotoAssemblea.Contrario, lBianchi, eVotoAssemblea.Favorevole, lNeri, eVotoAssemblea.Favorevole)
        Assert.Equal(500.0, lA.GetTotaleMillesimi(eVotoAssemblea.Favorevole), 6)
        Assert.Equal(450.0, lA.GetTotaleMillesimi(eVotoAssemblea.Contrario), 6)
        Assert.True(lA.IsApprovata())
        ' Counts and millesimi per outcome, with three decimals and a decimal comma as the
        ' expected text has it, in the order in favour, against, abstained, after the verdict.
        Assert.Equal("APPROVATA - Favorevole: 2 (500,000 millesimi); Contrario: 1 (450,000 millesimi); Astenuto: 0 (0,000 millesimi)", lA.DescriviRisultato())
        ' Enough millesimi, but one head of three: the abstainer counts among the voters.
        Dim lB As CVotazioneVerbale = Votazione(334, lRossi, eVotoAssemblea.Favorevole, lBianchi, eVotoAssemblea.Contrario, lNeri, eVotoAssemblea.Astenuto)
        Assert.Equal(1, lB.GetTotaleTeste(eVotoAssemblea.Astenuto))
        Assert.False(lB.IsApprovata())
        ' Two heads of three, 500 millesimi short of the 667 required.
        Dim lC As CVotazioneVerbale = Votazione(667, lRossi, eVotoAssemblea.Astenuto, lBianchi, eVotoAssemblea.Favorevole, lNeri, eVotoAssemblea.Favorevole)
        Assert.False(lC.IsApprovata())
        ' A vote with no details at all is not approved.
        Assert.False(New CVotazioneVerbale().IsApprovata())
    End Sub

    <Fact>
    Public Sub UnaVotazioneInUnAssembleaSenzaPresentiERifiutata()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEsercizio As CEsercizio = NuovoEsercizio("ASM2", 2043)
        Dim lAssemblea As New CAssemblea
        lAssemblea.GestoreDb = MainDB
        lAssemblea.LinkEsercizio = lEsercizio
        lAssemblea.Data = New Date(2043, 5, 5)
        Dim lPunto As COrdineDelGiorno = lAssemblea.OrdineDelGiorno.AggiungiNuovo()
        lPunto.Numero = 1
        lPunto.Titolo = "Nomina amministratore"
        Assert.Equal(SqlRisultato.srOk, lAssemblea.Persisti(True, False))

        ' The minutes get a discussion and a vote but no presence, which is the case the save must
        ' refuse.
        Dim lVerbale As CVerbale = lAssemblea.Verbali.AggiungiNuovo()
        lVerbale.Data = lAssemblea.Data
        Dim lDiscussione As CDiscussioneOrdineDelGiorno = lVerbale.Discussioni.AggiungiNuovo()
        lDiscussione.LinkOrdineDelGiorno = lPunto
        Dim lVotazione As CVotazioneVerbale = lDiscussione.Votazioni.AggiungiNuovo()
        lVotazione.Descrizione = "Conferma dell'amministratore"
        ' The whole assembly save is expected to fail because of the vote in minutes with nobody
        ' present.
        Assert.NotEqual(SqlRisultato.srOk, lAssemblea.Persisti(True, False))
        ' The reason shows up in MainDB's last error message as the constant exposed by
        ' CVotazioneVerbale.
        Assert.Contains(CVotazioneVerbale.MESSAGGIO_SENZA_PRESENTI, MainDB.UltimoMessaggioErrore)
        ' No row of Verbali exists for the assembly, so the refused save wrote none of the
        ' minutes.
        Assert.Equal(0, CInt(MainDB.LeggiDaSqlConParametri("SELECT count(*) FROM Verbali WHERE Id_Assemblea = @p0", lAssemblea.Id)))

        ' With somebody present the same minutes are saved, vote and all.
        Dim lPresenza As CPresenzaAssemblea = lVerbale.PresenzeAssemblea.AggiungiNuovo()
        ' One presence with no delegations is enough for the same save to succeed.
        lPresenza.LinkAnagrafica = NuovaPersona("Gialli Carla")
        Assert.Equal(SqlRisultato.srOk, lAssemblea.Persisti(True, False))
        ' The vote built before the failed save now has its row, found by the Id it got on this
        ' save.
        Assert.Equal(1, CInt(MainDB.LeggiDaSqlConParametri("SELECT count(*) FROM VerbaliVotazioni WHERE Id = @p0", lVotazione.Id)))
    End Sub

    <Fact>
    Public Sub IlVotoSalvatoDalSuoEditorPrendeIMillesimiDelleDelegheDelPresente()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' Minutes saved on their own, with no assembly, to give the presence and its delegations
        ' ids.
        Dim lVerbale As New CVerbale
        lVerbale.GestoreDb = MainDB
        lVerbale.Data = New Date(2043, 6, 1)
        Dim lPresenza As CPresenzaAssemblea = lVerbale.PresenzeAssemblea.AggiungiNuovo()
        lPresenza.LinkAnagrafica = NuovaPersona("Verdi Luca")
        ' Two delegations of 180.5 and 70 millesimi, which the vote must add up to 250.5.
        For Each lMillesimi As Double In {180.5, 70}
            Dim lDelega As CDelegheAssemblea = lPresenza.Deleghe.AggiungiNuovo()
            ' Both delegations represent the present person himself.
            lDelega.LinkAnagrafica = lPresenza.LinkAnagrafica
            Dim lUI As CDelegheAssemblea_UI = lDelega.UnitàImmobiliari.AggiungiNuovo()
            lUI.Millesimi = lMillesimi
        Next
        Assert.Equal(SqlRisultato.srOk, lVerbale.Persisti(True, False))

        ' The millesimi box is left at 0 in the editor: saving fills it from the delegations.
        Dim lVoto As New CDettaglioVotazioneVerbale
        ' The vote belongs to no votation collection; it is saved on its own through its editor.
        lVoto.GestoreDb = MainDB
        lVoto.LinkPresenza = lPresenza
        lVoto.Voto = eVotoAssemblea.Contrario
        ' The editors already open are noted first, so the one opened by RichiamaModifica is found
        ' as the only new form.
        Dim lPrecedenti = Application.OpenForms.OfType(Of frmEditorGenerico).ToList()
        lVoto.RichiamaModifica()
        Dim lEditor As frmEditorGenerico = Application.OpenForms.OfType(Of frmEditorGenerico).Except(lPrecedenti).Single()
        Try
            ' salva runs the editor's save path with only the editor given, while the vote's
            ' Millesimi is still 0.
            Assert.True(lVoto.salva(Nothing, lEditor, Nothing, Nothing, Nothing, Nothing))
        Finally
            ' Closed as confirmed, so a form that still sees changes asks nothing.
            lEditor.ChiusuraConfermata = True
            ' Closed and disposed in the Finally, so a failing save does not leave a form open for
            ' the next test.
            lEditor.Close()
            lEditor.Dispose()
        End Try
        ' 180.5 + 70 = 250.5, both on the object and in the saved row.
        Assert.Equal(250.5, lVoto.Millesimi, 6)
        Assert.Equal(250.5, CDbl(MainDB.LeggiDaSqlConParametri("SELECT Millesimi FROM VerbaliVotazioniDettagli WHERE Id = @p0", lVoto.Id)), 6)
    End Sub

    ''' <summary>The open reminders of the agenda for the element pOggetto (by class and id).</summary>
    Private Shared Function ScadenzeDi(pOggetto As CPerElement) As List(Of CMSAgenda_Elemento)
        ' Reminders are found by the runtime class name and the id of the object, e.g. an
        ' assignment's reminders by the name of CSchedaLavoro_Incarico and its Id; the collection
        ' is filled straight from the table.
        Dim lColl As New CPerCollection(GetType(CMSAgenda_Elemento), Nothing, MainDB)
        lColl.CaricaDaTabella(MainDB.CaricaTabella("SELECT * FROM AgendaElementi WHERE Nome_Classe = @p0 AND Id_Oggetto = @p1", pOggetto.GetType.Name, pOggetto.Id), GetType(CMSAgenda_Elemento))
        Return lColl.Cast(Of CMSAgenda_Elemento).ToList()
    End Function

    ''' <summary>
    ''' Builds an unsaved card whose dates derive from the planned completion. For 20 March 2044 the
    ''' card and the assignment are dated 29 February 2044 (a leap year), and the intervention 2
    ''' March.
    ''' </summary>
    Private Shared Function NuovaScheda(pEsercizio As CEsercizio, pFornitore As CAnagrafica, pPrevisto As Date, pUI As CUnitàImmobiliare) As CSchedaLavoro
        Dim lScheda As New CSchedaLavoro
        lScheda.GestoreDb = MainDB
        lScheda.LinkCondominio = pEsercizio.LinkCondominio
        lScheda.Data = pPrevisto.AddDays(-20)
        lScheda.Descrizione = "Infiltrazione dal tetto"
        Dim lIncarico As CSchedaLavoro_Incarico = lScheda.Incarichi.AggiungiNuovo()
        lIncarico.LinkFornitore = pFornitore
        lIncarico.DataIncarico = lScheda.Data
        lIncarico.DataCompletamentoPrevisto = pPrevisto
        lIncarico.Descrizione = "Ripassatura coppi"
        Dim lIntervento As CSchedaLavoro_Intervento = lIncarico.Interventi.AggiungiNuovo()
        lIntervento.Data = lScheda.Data.AddDays(2)
        lIntervento.LinkUI = pUI
        lIntervento.Descrizione = "Sopralluogo nell'unità"
        Return lScheda
    End Function

    <Fact>
    Public Sub UnaSchedaLavoroConIncaricoEInterventoSuUnUnitaVaInAgendaESiChiude()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEsercizio As CEsercizio = NuovoEsercizio("SDL1", 2044)
        Dim lFornitore As CAnagrafica = NuovaPersona("Edilizia Tetti srl")
        Dim lScheda As CSchedaLavoro = NuovaScheda(lEsercizio, lFornitore, New Date(2044, 3, 20), AnagraficaTests.NuovaUI(9201, "Int. 4"))
        ' Saving the card writes the assignment and its intervention through it.
        Assert.Equal(SqlRisultato.srOk, lScheda.Persisti(True, False))
        Dim lIncarico As CSchedaLavoro_Incarico = lScheda.Incarichi(0)
        ' The intervention's unit is stored by the id given to NuovaUI, 9201.
        Assert.Equal(9201, CInt(MainDB.LeggiDaSqlConParametri("SELECT Id_UI FROM SchedeLavoriInterventi WHERE Id_Scheda_Lavoro_Incarico = @p0", lIncarico.Id)))

        ' The assignment's due date is in the agenda, open, for the condominium.
        Dim lScadenza As CMSAgenda_Elemento = ScadenzeDi(lIncarico).Single()
        ' The reminder falls on the assignment's planned completion date and belongs to the card's
        ' condominium.
        Assert.Equal(New Date(2044, 3, 20), lScadenza.DataInizio)
        Assert.Equal(lEsercizio.LinkCondominio.Id, lScadenza.LinkCondominio.Id)
        Assert.False(lScadenza.Completato)
        ' Cards from 1 January 2044, open only, of this condominium: the new card must be the only
        ' one.
        Dim lElenco As New CSchedeLavori
        lElenco.DataInizio = New Date(2044, 1, 1)
        lElenco.SoloAperte = True
        lElenco.Condomini.AggiungiNuovo(lEsercizio.LinkCondominio)
        Assert.Equal(1, lElenco.GetDettagli(True).Count)

        ' Closing the card closes its open assignment and completes its reminder.
        Assert.True(lScheda.ChiudiScheda(New Date(2044, 3, 18)))
        Assert.False(lScheda.ChiudiScheda(New Date(2044, 3, 19)))
        ' The close is only in memory until this save, which writes the card, the assignment and
        ' the reminder.
        Assert.Equal(SqlRisultato.srOk, lScheda.Persisti(True, False))
        Assert.True(lScheda.IsChiusa)
        ' The open assignment takes the card's closing date as its completion date.
        Assert.Equal(New Date(2044, 3, 18), lIncarico.DataCompletamento)
        Assert.True(ScadenzeDi(lIncarico).Single().Completato)
        ' The same open-only list now finds nothing for the condominium.
        Assert.Equal(0, lElenco.GetDettagli(True).Count)
    End Sub

    <Fact>
    Public Sub UnIncaricoSalvatoDalSuoEditorSenzaLaDataDiCompletamentoRestaAperto()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lScheda As New CSchedaLavoro
        lScheda.GestoreDb = MainDB
        lScheda.LinkCondominio = NuovoCondominio("SDL2")
        lScheda.Descrizione = "Citofono guasto"
        ' The card is saved without assignments; the assignment is added afterwards and saved only
        ' through its editor.
        Assert.Equal(SqlRisultato.srOk, lScheda.Persisti(True, False))
        Dim lIncarico As CSchedaLavoro_Incarico = lScheda.Incarichi.AggiungiNuovo()
        lIncarico.LinkFornitore = NuovaPersona("Elettrica Sud snc")
        lIncarico.DataCompletamentoPrevisto = New Date(2045, 2, 10)

        ' "Completato il" is left unticked in the editor.
        Dim lPrecedenti = Application.OpenForms.OfType(Of frmEditorGenerico).ToList()
        ' As with the vote, the editor opened here is found by comparing the open forms before and
        ' after.
        lIncarico.RichiamaModifica()
        Dim lEditor As frmEditorGenerico = Application.OpenForms.OfType(Of frmEditorGenerico).Except(lPrecedenti).Single()
        Try
            Assert.True(lIncarico.salva(Nothing, lEditor, Nothing, Nothing, Nothing, Nothing))
        Finally
            ' Closed as confirmed, so a form that still sees changes asks nothing.
            lEditor.ChiusuraConfermata = True
            lEditor.Close()
            lEditor.Dispose()
        End Try
        ' Date.MinValue in memory stands for no completion; the row must hold NULL, not a date.
        Assert.Equal(Date.MinValue, lIncarico.DataCompletamento)
        Assert.Equal(1, CInt(MainDB.LeggiDaSqlConParametri("SELECT count(*) FROM SchedeLavoriIncarichi WHERE Id = @p0 AND Data_Completamento IS NULL", lIncarico.Id)))
        ' The planned date set in memory survives the editor's save unchanged.
        Assert.Equal(New Date(2045, 2, 10), CDate(MainDB.LeggiDaSqlConParametri("SELECT Data_Completamento_Previsto FROM SchedeLavoriIncarichi WHERE Id = @p0", lIncarico.Id)))
        ' Saving through the editor also creates the assignment's reminder, still open.
        Assert.False(ScadenzeDi(lIncarico).Single().Completato)
    End Sub

    <Fact>
    Public Sub LaFineDellEsercizioELaScadenzaDiUnIncaricoSonoInAgendaEIlPromemoriaArrivaSullaFinestraPrincipale()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' A year ending in four days and an assignment due in two (one reading of Today): both within the default notice of 7 days.
        Dim lOggi As Date = Today, lAnno As Integer = lOggi.AddDays(4).Year
        Dim lEsercizio As CEsercizio = AnagraficaTests.EsercizioInMemoria(lAnno)
        ' The year ends four days from today and starts a year earlier plus one day; an end on 10
        ' March gives a start on 11 March of the year before.
        lEsercizio.DataInizio = lOggi.AddDays(4).AddYears(-1).AddDays(1)
        lEsercizio.DataFine = lOggi.AddDays(4)
        Dim lCondominio As CCondominio = NuovoCondominio("AGE1")
        lEsercizio.LinkCondominio = lCondominio
        lEsercizio.NomeEsteso = "Ordinario in chiusura"
        Assert.Equal(SqlRisultato.srOk, lEsercizio.Persisti(True, False))
        Dim lScheda As CSchedaLavoro = NuovaScheda(lEsercizio, NuovaPersona("Idraulica Rapida snc"), lOggi.AddDays(2), AnagraficaTests.NuovaUI(9301, "Int. 9"))
        Assert.Equal(SqlRisultato.srOk, lScheda.Persisti(True, False))

        Dim lAgenda As New CMSAgenda
        lAgenda.DataInizio = lOggi
        lAgenda.LinkCondominio = lCondominio
        ' From today for this condominium the rows come in date order: the assignment due in two
        ' days, then the year ending in four.
        Dim lRighe = lAgenda.GetDettagli(True).Cast(Of CMSAgenda_VirtualDettaglio).ToList()
        Assert.Equal({lOggi.AddDays(2), lOggi.AddDays(4)}, lRighe.Select(Function(r) r.Data).ToArray())
        Assert.Equal(lScheda.Incarichi(0).Id, lRighe(0).LinkElementoAgenda.LinkOggetto.Id)
        ' The second row's linked object is the year itself, same type and same id.
        Assert.Same(lEsercizio.GetType, lRighe(1).LinkElementoAgenda.LinkOggetto.GetType)
        Assert.Equal(lEsercizio.Id, lRighe(1).LinkElementoAgenda.LinkOggetto.Id)

        ' The reminder label of frmMain counts them, and only those.
        Dim lScaduti As Integer = MainAgenda.GetPromemoriaScaduti(Today).Count
        Assert.True(lScaduti >= 2)
        Using lMain As New frmMain()
            ' The timer writes to this form's label; applying the settings is expected to fill the
            ' label with the count at once.
            MainAgenda.InizializzaTimerPromemoria(lMain.lblPromemoriaAgenda)
            MainAgenda.ApplicaImpostazioniPromemoriaTimer()
            Assert.Equal(lScaduti & " promemoria scaduti", lMain.lblPromemoriaAgenda.Text)
            ' With no condominium and no start date, the only-due filter must give the same count
            ' the label shows.
            lAgenda.SoloPromemoriaScaduti = True
            lAgenda.LinkCondominio = Nothing
            lAgenda.DataInizio = Date.MinValue
            Assert.Equal(lScaduti, lAgenda.GetDettagli(True).Count)
            ' The label is detached before the form is disposed at the end of the Using.
            MainAgenda.InizializzaTimerPromemoria(Nothing)
        End Using
    End Sub

    <Fact>
    Public Sub IlPromemoriaScadeDalPreavvisoDelTipoESoloPerLeScadenzeAperte()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lTipo As CCatalogo = MainAgenda.GetCatalogoTipo(CMSGestoreAgenda.eTipoAgenda.eTA_Visura)
        Assert.NotNull(lTipo)
        Dim lData As New Date(2046, 6, 30)
        ' No settings for the type: the default notice.
        Assert.Null(MainAgenda.DefaultPromemoriaDaTipo(lTipo))
        Assert.Equal(lData.AddDays(-CAgenda_DefaultTipo.GIORNI_PREAVVISO_PREDEFINITI), CMSAgenda_Elemento.CalcolaDataPromemoria(lData, lTipo))
        ' An empty due date gives an empty reminder date.
        Assert.Equal(Date.MinValue, CMSAgenda_Elemento.CalcolaDataPromemoria(Date.MinValue, lTipo))

        Dim lImpostazioni As New CAgenda_DefaultTipo
        lImpostazioni.LinkTipo = lTipo
        lImpostazioni.GiorniPreavviso = 30
        Assert.Equal(SqlRisultato.srOk, lImpostazioni.Persisti(True, False))
        ' With 30 days of notice: 30 June 2046 minus 30 days is 31 May 2046.
        Assert.Equal(New Date(2046, 5, 31), CMSAgenda_Elemento.CalcolaDataPromemoria(lData, lTipo))

        Dim lScadenza As New CMSAgenda_Elemento
        lScadenza.Inizializza(Nothing, lData, Date.MinValue, "Visura camerale del fornitore", lTipo)
        ' The reminder falls due on its own date, not the day before: the 30th is false, the 31st
        ' true.
        Assert.False(lScadenza.IsPromemoriaScaduto(New Date(2046, 5, 30)))
        Assert.True(lScadenza.IsPromemoriaScaduto(New Date(2046, 5, 31)))
        lScadenza.Completato = True
        ' A completed item is never due, even on its due date.
        Assert.False(lScadenza.IsPromemoriaScaduto(lData))

        ' A type with the reminder turned off is never recalled.
        lImpostazioni.Promemoria = False
        Assert.Equal(SqlRisultato.srOk, lImpostazioni.Persisti(True, False))
        Assert.Equal(Date.MinValue, CMSAgenda_Elemento.CalcolaDataPromemoria(lData, lTipo))
        lScadenza.Completato = False
        ' Initialised again after the type's reminder is turned off, the item is expected never to
        ' fall due, even a year after its date.
        lScadenza.Inizializza(Nothing, lData, Date.MinValue, "Visura camerale del fornitore", lTipo)
        Assert.False(lScadenza.IsPromemoriaScaduto(lData.AddYears(1)))
    End Sub

    <Fact>
    Public Sub UnTestoDelCatalogoEUnAvvisoDelCondominioSiSalvanoESiRitrovanoNeiLoroElenchi()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lTesto As New CCatalogoTesti
        lTesto.Tipo = eCausaliCatalogoTesti.Nessuna
        lTesto.Descrizionebreve = "CHIAVI"
        lTesto.Descrizione = "Si ricorda di lasciare le chiavi della cantina al portiere."
        Assert.Equal(SqlRisultato.srOk, lTesto.Persisti(True, False))
        ' Filtered by Id, as other texts of the same kind may exist in the shared archive.
        Dim lTrovati = CatalogoTesti_GetCollection(eCausaliCatalogoTesti.Nessuna).Cast(Of CCatalogoTesti).Where(Function(t) t.Id = lTesto.Id).ToList()
        Assert.Equal(lTesto.Descrizione, lTrovati.Single().Descrizione)

        Dim lCondominio As CCondominio = NuovoCondominio("AVV1")
        Dim lTipo As CCatalogo = CatalogoGlobale_Crea(CModelloAvviso.NOME_CATALOGO_TIPI, "AVV", "Avviso ai condomini", True, Nothing, True, False, "AVV")
        Assert.NotNull(lTipo)
        Dim lAvviso As New CModelloAvviso
        lAvviso.LinkCondominio = lCondominio
        lAvviso.LinkTipo = lTipo
        lAvviso.Data = New Date(2047, 2, 1)
        lAvviso.Titolo = "Lavori in cantina"
        ' The notice text is the text found in the catalogue, which the list below must return
        ' unchanged.
        lAvviso.Testo = lTrovati.Single().Descrizione
        Dim lAttivita As CModelloAvviso_Attività = lAvviso.Attività.AggiungiNuovo()
        lAttivita.Descrizione = "Affiggere in bacheca"
        ' The activity is dated two days after the notice and saved with it.
        lAttivita.Data = New Date(2047, 2, 3)
        Assert.Equal(SqlRisultato.srOk, lAvviso.Persisti(True, False))

        Dim lElenco As New CModelliAvvisi
        ' Notices from 1 January 2047 for this condominium: exactly the new one.
        lElenco.DataInizio = New Date(2047, 1, 1)
        lElenco.LinkCondominio = lCondominio
        Dim lAvvisi = lElenco.GetDettagli(True).Cast(Of CModelloAvviso).ToList()
        Assert.Equal(lAvviso.Id, lAvvisi.Single().Id)
        Assert.Equal(lTesto.Descrizione, lAvvisi.Single().Testo)
        Assert.Equal("Affiggere in bacheca", lAvvisi.Single().Attività.Cast(Of CModelloAvviso_Attività).Single().Descrizione)
        ' Any other notice type already in the global collection; if there is one, filtering by it
        ' must exclude this notice.
        Dim lAltroTipo As CCatalogo = MainDB.TrovaCollezioneGlobale(CModelloAvviso.NOME_CATALOGO_TIPI).Cast(Of CCatalogo).FirstOrDefault(Function(c) c.Id <> lTipo.Id)
        If lAltroTipo IsNot Nothing Then
            lElenco.LinkTipo = lAltroTipo
            Assert.Equal(0, lElenco.GetDettagli(True).Count)
        End If
    End Sub

    <Fact>
    Public Sub UnaPolizzaSiSalvaConLaSuaScadenzaInAgendaCheSiCompletaQuandoNonEPiuAttiva()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCondominio As CCondominio = NuovoCondominio("POL1")
        Dim lPolizza As New CPolizza
        lPolizza.LinkCondominio = lCondominio
        lPolizza.LinkCompagnia = NuovaPersona("Assicurazioni Prudenti spa")
        lPolizza.Numero = "GF-778812"
        lPolizza.DataDecorrenza = New Date(2048, 1, 1)
        lPolizza.Scadenza = New Date(2048, 12, 31)
        lPolizza.Premio = 1250.5D
        Assert.Equal(SqlRisultato.srOk, lPolizza.Persisti(True, False))

        ' The policy's save alone creates one reminder on its due date.
        Dim lScadenza As CMSAgenda_Elemento = ScadenzeDi(lPolizza).Single()
        Assert.Equal(New Date(2048, 12, 31), lScadenza.DataInizio)
        ' The type is compared by its Valore, which holds the integer of the insurance agenda type
        ' as a string.
        Assert.Equal(CStr(CInt(CMSGestoreAgenda.eTipoAgenda.eTA_Assicurazioni)), lScadenza.LinkTipo.Valore)
        ' The description is "Scadenza polizza ", the number, " - " and the company's name.
        Assert.Equal("Scadenza polizza GF-778812 - Assicurazioni Prudenti spa", lScadenza.Descrizione)
        ' The company is the only person linked to the reminder.
        Assert.Equal(lPolizza.LinkCompagnia.Id, lScadenza.GetAnagrafiche().Cast(Of CAnagrafica).Single().Id)
        Assert.False(lScadenza.Completato)

        ' A new due date moves the same reminder; a policy no longer in force completes it.
        lPolizza.Scadenza = New Date(2049, 12, 31)
        lPolizza.Attiva = False
        Assert.Equal(SqlRisultato.srOk, lPolizza.Persisti(True, False))
        ' Single again: the new due date moves the existing reminder instead of adding one, and
        ' the inactive policy completes it.
        lScadenza = ScadenzeDi(lPolizza).Single()
        Assert.Equal(New Date(2049, 12, 31), lScadenza.DataInizio)
        Assert.True(lScadenza.Completato)
        ' The decimal premium reloads unchanged, 1250.5.
        Assert.Equal(1250.5D, DirectCast(MainDB.CreaECaricaElemento(GetType(CPolizza), lPolizza.Id), CPolizza).Premio)
    End Sub

End Class
