Imports System.IO
Imports System.Windows.Forms
Imports CodicePerDLL.Classi.Dati.ImportDati.TracciatiFiles
Imports Pacchetto = GecoWebScraping.Classi.Dati.ImportDatiDaGC

''' <summary>
''' The tools of the Configurazione menu: CSV import of condominiums (CSV_ImportaCondomini) and of the CSV pack
''' (ApriImportazioneCSVAvanzati with CImportaDati_CSV_Avanzati), the other programs' files (PIGC, Munifex, the SQLite archive
''' items, Gestionale Condominio and the other column layouts), CSV invoices, XML export/import, users and rights, backup and restore
''' (CGestoreBackup), program options (frmOpzioniProgramma), maintenance (Ctrl+M). The menu items' licence check
''' (PuòImportareDaAltriSoftware) refuses a demo licence: the imports are run from the code after it.
''' </summary>
<Collection("Archivio")>
Public Class StrumentiTests

    ''' <summary>
    ''' The archive shared by the "Archivio" collection, passed in by xUnit through the constructor.
    ''' Each database test first asserts its InstallazioneRiuscita, so a failed installation reports
    ''' MessaggioInstallazione rather than a later, unrelated error.
    ''' </summary>
    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

#Region "Aiuti"

    ''' <summary>
    ''' Runs pAzione while every modal window it opens is answered with pRisposta; returns the texts those windows
    ''' showed (title, controls, list rows).
    ''' </summary>
    Friend Shared Function RispondiAiDialoghi(pRisposta As DialogResult, pAzione As Action, Optional pFile As String = Nothing) As List(Of String)
        ' Texts are kept in the order their dialogs are found. An action that opens no modal
        ' window returns an empty list.
        Dim lTesti As New List(Of String)
        ' The forms open before the action are remembered, so only windows opened by pAzione are
        ' answered and the forms already on screen are left alone.
        Dim lPrima As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form))
        ' A Windows Forms timer ticks on the UI thread. ShowDialog runs its own message loop, so
        ' Tick still fires while pAzione is blocked inside a dialog and can close it. The check
        ' repeats every 100 ms, which also catches dialogs opened one after another.
        Using lTimer As New Timer With {.Interval = 100}
            AddHandler lTimer.Tick,
                Sub()
                    ' A copy of OpenForms is walked because closing a form removes it from the
                    ' live collection during the loop.
                    For Each lForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                        ' Hidden and non-modal forms are skipped: only a window shown with
                        ' ShowDialog blocks pAzione.
                        If lPrima.Contains(lForm) OrElse Not lForm.Visible OrElse Not lForm.Modal Then Continue For
                        ' When pFile is set, a file dialog is filled in and confirmed instead of
                        ' being answered with pRisposta, and its texts are not collected.
                        If pFile IsNot Nothing AndAlso lForm.GetType.FullName = "System.Windows.Forms.CommonDialog+DialogForm" Then
                            ' Mono's file dialog: the name typed in its editable combo, then its Open/Save button.
                            Dim lControlli As New List(Of Control)
                            ' The lambda is declared first and assigned after so it can call
                            ' itself. lControlli ends up holding every nested control of the
                            ' dialog, depth-first.
                            Dim lTutti As Action(Of Control) = Nothing
                            lTutti = Sub(c)
                                         For Each lFiglio As Control In c.Controls
                                             lControlli.Add(lFiglio)
                                             lTutti(lFiglio)
                                         Next
                                     End Sub
                            lTutti(lForm)
                            ' The exact type test, rather than TypeOf, leaves out ComboBox
                            ' subclasses; the first editable DropDown combo takes the name. First
                            ' throws if there is none, which fails the test.
                            Dim lNome As ComboBox = lControlli.OfType(Of ComboBox).First(Function(c) c.GetType Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown)
                            lNome.Text = pFile
                            ' The mnemonic ampersand is removed before comparing, so "&Open" and
                            ' "&Save" both match. The click confirms the dialog with the typed
                            ' path.
                            lControlli.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Open" OrElse b.Text.Replace("&", "") = "Save").PerformClick()
                            Continue For
                        End If
                        ' Each answered dialog adds a line made of its type name, ": " and its
                        ' title, followed by its controls' texts.
                        lTesti.Add(lForm.GetType.FullName & ": " & lForm.Text)
                        RaccogliTesti(lForm, lTesti)
                        ' The non-empty String fields of the form's own type (instance,
                        ' non-public) are also collected, which catches message text held in a
                        ' field rather than shown in a control.
                        For Each lCampo In lForm.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Where(Function(c) c.FieldType Is GetType(String))
                            Dim lValore As String = CStr(lCampo.GetValue(lForm))
                            If lValore <> "" Then lTesti.Add(lValore)
                        Next
                        ' Setting DialogResult ends the modal loop with that answer. Close follows
                        ' so the form leaves OpenForms before the next tick.
                        lForm.DialogResult = pRisposta
                        lForm.Close()
                    Next
                End Sub
            ' The timer starts just before pAzione and stops after it returns. Using disposes it
            ' even when pAzione throws.
            lTimer.Start()
            pAzione()
            lTimer.Stop()
        End Using
        Return lTesti
    End Function

    ''' <summary>
    ''' The walk is depth-first: a control's own non-empty text comes before its children's. A
    ''' ListView adds only the main text of each row, not its sub-items.
    ''' </summary>
    Private Shared Sub RaccogliTesti(pControllo As Control, pTesti As List(Of String))
        For Each lFiglio As Control In pControllo.Controls
            If lFiglio.Text <> "" Then pTesti.Add(lFiglio.Text)
            If TypeOf lFiglio Is ListView Then
                For Each lRiga As ListViewItem In CType(lFiglio, ListView).Items
                    pTesti.Add(lRiga.Text)
                Next
            End If
            RaccogliTesti(lFiglio, pTesti)
        Next
    End Sub

    ''' <summary>The number behind the run's tax codes: a random start, then one more each time, so no code comes twice in a run.</summary>
    Private Shared sProgressivo As Integer = (New Random(Guid.NewGuid.GetHashCode)).Next(100000000, 900000000)

    ''' <summary>A tax code of a condominium (eleven digits, the last the check digit) not used before.</summary>
    Friend Shared Function CodiceFiscaleCondominio() As String
        ' sProgressivo starts between 100000000 and 899999999, so "9" followed by the incremented
        ' number gives ten digits. Interlocked keeps each value distinct even when tests run on
        ' several threads.
        Dim lCifre As String = "9" & Threading.Interlocked.Increment(sProgressivo).ToString
        Dim lSomma As Integer = 0
        ' For the check digit, digits at odd indexes are doubled, with 9 subtracted when the
        ' double exceeds 9; the others are added as they are. Example: "9100000001" gives 9 + 1*2
        ' + 1*2 = 13, so the check is (10 - 3) Mod 10 = 7 and the code is "91000000017".
        For i As Integer = 0 To 9
            Dim lCifra As Integer = AscW(lCifre(i)) - 48
            If i Mod 2 = 1 Then lCifra = lCifra * 2 - If(lCifra * 2 > 9, 9, 0)
            lSomma += lCifra
        Next
        ' The outer Mod 10 turns a check of 10 into 0 when the sum is already a multiple of ten.
        Return lCifre & ((10 - lSomma Mod 10) Mod 10).ToString
    End Function

    ''' <summary>A person's tax code, not used before in the run, with its check letter.</summary>
    Friend Shared Function CodiceFiscalePersona() As String
        ' This shares the counter with CodiceFiscaleCondominio, so a person's code and a
        ' condominium's code never come from the same number.
        Dim lNumero As Integer = Threading.Interlocked.Increment(sProgressivo)
        Dim lCodice As String = ""
        ' The six letters write the number in base 26, least significant first. For example 27
        ' gives "BBAAAA". Only the number modulo 26^6 shows in the letters, so consecutive numbers
        ' still give distinct codes.
        For i As Integer = 1 To 6
            lCodice &= ChrW(AscW("A"c) + lNumero Mod 26)
            lNumero \= 26
        Next
        ' A fixed nine-character tail brings the code to fifteen characters before the check
        ' letter.
        lCodice &= "80A01L219"
        Dim lDispari() As Integer = {1, 0, 5, 7, 9, 13, 15, 17, 19, 21, 2, 4, 18, 20, 11, 3, 6, 8, 12, 14, 16, 10, 22, 25, 24, 23}
        Dim lSomma As Integer = 0
        ' For the check letter, each character becomes an index: a digit its value, a letter its
        ' place counted from A = 0. Characters at even indexes add lDispari(index), those at odd
        ' indexes add the index itself, and the sum modulo 26 picks the letter counted from A.
        For i As Integer = 0 To 14
            Dim lIndice As Integer = If(Char.IsDigit(lCodice(i)), AscW(lCodice(i)) - 48, AscW(lCodice(i)) - 65)
            lSomma += If(i Mod 2 = 0, lDispari(lIndice), lIndice)
        Next
        Return lCodice & ChrW(65 + lSomma Mod 26)
    End Function

    Friend Shared Function Unico() As String
        ' Eight upper-case hexadecimal characters from a new GUID. They keep the codes, names and
        ' file names of each test apart from those of other tests that share the archive.
        Return Guid.NewGuid.ToString("N").Substring(0, 8).ToUpperInvariant
    End Function

    ''' <summary>The one administrator of the archive (SelezionaAmministratore takes it without asking).</summary>
    Friend Shared Function Amministratore() As CAmministratore
        ' Every administrator in the archive is loaded and the first one is reused, so repeated
        ' calls across tests never add another.
        Dim lLista As New CPerCollection(True, Nothing, MainDB)
        lLista.CaricaElementi(GetType(CAmministratore), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        lLista.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
        If lLista.Count > 0 Then Return CType(lLista(0), CAmministratore)
        ' An administrator is created and saved only when the archive has none. A failed save
        ' fails the calling test here.
        Dim lAmm As New CAmministratore
        lAmm.GestoreDb = MainDB
        lAmm.FirmaTesto = "STUDIO PROVA AMMINISTRAZIONI"
        Assert.Equal(SqlRisultato.srOk, lAmm.Persisti(True, False))
        Return lAmm
    End Function

    Private Shared Function NuovoCondominio(pCF As String, pCodice As String) As CCondominio
        ' Saves a condominium named "Condominio " followed by pCodice, with the given tax code.
        ' The assertion stops the test if the save fails.
        Dim lCondominio As New CCondominio
        lCondominio.GestoreDb = MainDB
        lCondominio.Nome = "Condominio " & pCodice
        lCondominio.Codice = pCodice
        lCondominio.CodiceFiscale = pCF
        Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, False))
        Return lCondominio
    End Function

    Friend Shared Function Conta(pSql As String, ParamArray pValori() As Object) As Integer
        ' Runs a scalar query, binding @p0, @p1 and so on in order to pValori. CInt needs the
        ' query to return a number, as the COUNT(*) queries here do.
        Return CInt(MainDB.LeggiDaSqlConParametri(pSql, pValori))
    End Function

    ''' <summary>The pack of the web-scraping library (its classes and CSV writer) in a new folder, named as ApriImportazioneCSVAvanzati looks for them (the library writes them in lower case; Mono finds a file only by its exact case).</summary>
    Private Shared Function ScriviPacchetto(pCondomini As List(Of Pacchetto.CCondominio), pNominativi As List(Of Pacchetto.CNominativo),
                                            pUI As List(Of Pacchetto.CUnitaImmobiliare)) As String
        ' Each call gets a folder named after a new GUID, so each pack is read alone and never
        ' picks up another test's files.
        Dim lCartella As String = Path.Combine(Path.GetTempPath(), "pacchetto_csv_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(lCartella)
        ' A list left as Nothing writes no file, which lets a test build a pack with some files
        ' missing. Every file is written with ";" as separator.
        If pCondomini IsNot Nothing Then CGeneratoreCsvImportGeco.GeneraCsvPerGeco(pCondomini, Path.Combine(lCartella, "Condomini.csv"), ";")
        If pNominativi IsNot Nothing Then CGeneratoreCsvImportGeco.GeneraCsvPerGeco(pNominativi, Path.Combine(lCartella, "Nominativi.csv"), ";")
        If pUI IsNot Nothing Then CGeneratoreCsvImportGeco.GeneraCsvPerGeco(pUI, Path.Combine(lCartella, "Ui.csv"), ";")
        Return lCartella
    End Function

    ''' <summary>The pack's folder through ApriImportazioneCSVAvanzati, then the editor's confirmation (salva).</summary>
    Private Shared Function ImportaPacchetto(pCartella As String, pGestore As FunzioniEStampeBralaTix.CImportaDati_CSV_Avanzati) As List(Of String)
        ' The current main form is replaced by a new empty Form during the import. The Finally
        ' block puts the old one back, even when the import or an assertion throws.
        Dim lPrincipale As Form = MainController.MainForm
        Dim lFinta As New Form
        MainController.MainForm = lFinta
        Try
            ' First step: ApriImportazioneCSVAvanzati reads the folder. Any modal dialog it opens
            ' is answered Cancel, and the dialogs' texts are kept.
            Dim lTesti As List(Of String) = RispondiAiDialoghi(DialogResult.Cancel, Sub() ApriImportazioneCSVAvanzati(pCartella, pGestore))
            ' The non-modal generic editors left open are disposed so they do not pile up in
            ' OpenForms for later tests. The empty main form is excluded from this.
            For Each lEditor As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot lFinta AndAlso Not f.Modal).ToList()
                If TypeOf lEditor Is frmEditorGenerico Then lEditor.Dispose()
            Next
            ' Second step: salva on the same handler runs the import and confirms its dialogs with
            ' OK. The texts of both steps are returned together.
            lTesti.AddRange(RispondiAiDialoghi(DialogResult.OK, Sub() pGestore.salva(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)))
            Return lTesti
        Finally
            MainController.MainForm = lPrincipale
            lFinta.Dispose()
        End Try
    End Function

#End Region

#Region "Importazione CSV"

    <Fact>
    Public Sub ICondominiDelCSVGiaInArchivioNonSonoDuplicatiEINuoviSonoFermatiDallaLicenzaDemo()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' lCodice keeps this test's CSV file name and condominium codes apart from those of any
        ' other run.
        Dim lCodice As String = Unico()
        Dim lCFPresente As String = CodiceFiscaleCondominio()
        Dim lCFNuovo As String = CodiceFiscaleCondominio()
        ' Only the first tax code is saved beforehand. The CSV's first row therefore meets a
        ' duplicate, the second a blank tax code and the third a new condominium.
        NuovoCondominio(lCFPresente, "P" & lCodice)
        Dim lFile As String = Path.Combine(Path.GetTempPath(), "condomini_" & lCodice & ".csv")
        ' A header and three rows, each ending in CRLF. The second row's tax code is a single
        ' space.
        File.WriteAllText(lFile, "idted;descrizione;cf;indirizzo;civico;cap;comune;prov" & vbCrLf &
                                 "P" & lCodice & ";Condominio doppio;" & lCFPresente & ";Via Roma;1;10100;Torino;TO" & vbCrLf &
                                 ";Condominio senza codice fiscale; ;Via Po;2;10100;Torino;TO" & vbCrLf &
                                 "N" & lCodice & ";Condominio nuovo;" & lCFNuovo & ";Via Garibaldi;3;10100;Torino;TO" & vbCrLf)

        Dim lEsito As Boolean
        ' CSV_ImportaCondomini runs with every dialog answered OK. Both its Boolean result and the
        ' texts its dialogs showed are checked below.
        Dim lTesti = RispondiAiDialoghi(DialogResult.OK, Sub() lEsito = CSV_ImportaCondomini(lFile, Amministratore(), False))

        Assert.True(lEsito)
        Dim lTutto As String = String.Join(vbLf, lTesti)
        Assert.Contains("Condominio doppio (c.f. " & lCFPresente & ") già presente in archivio", lTutto)
        Assert.Contains("Condominio senza codice fiscale - riga con codice fiscale nullo", lTutto)
        ' The demo licence allows no further condominium: the new one is refused, not saved.
        Assert.Contains("Questa licenza non permette la creazione di ulteriori condomini", lTutto)
        ' None of the three rows is saved: one is a duplicate, one has no tax code and one is
        ' refused by the licence.
        Assert.Contains("Importati 0 condomini su 3", lTutto)
        Assert.Equal(1, Conta("SELECT COUNT(*) FROM Condomini WHERE CF = @p0", lCFPresente))
        ' The refused condominium is not in the archive under its tax code.
        Assert.Equal(0, Conta("SELECT COUNT(*) FROM Condomini WHERE CF = @p0", lCFNuovo))
    End Sub

    <Fact>
    Public Sub LUltimaRigaDelCSVDeiCondominiSenzaACapoFinaleSiLegge()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCodice As String = Unico()
        Dim lCF As String = CodiceFiscaleCondominio()
        ' The file's only row matches this condominium, so the duplicate message naming it proves
        ' the row was read.
        NuovoCondominio(lCF, "U" & lCodice)
        ' The text ends right after the last field, with no CRLF.
        Dim lFile As String = FileDiProva("condomini.csv", "idted;descrizione;cf;indirizzo;civico;cap;comune;prov" & vbCrLf &
                                                           "U" & lCodice & ";Condominio in fondo;" & lCF & ";Via Roma;1;10100;Torino;TO")

        Dim lTesti = RispondiAiDialoghi(DialogResult.OK, Sub() CSV_ImportaCondomini(lFile, Amministratore(), False))

        Dim lTutto As String = String.Join(vbLf, lTesti)
        Assert.Contains("Condominio in fondo (c.f. " & lCF & ") già presente in archivio", lTutto)
        Assert.Contains("Importati 0 condomini su 1", lTutto)
    End Sub

    <Fact>
    Public Sub IlFileDeiCondominiDel770ConUnaRigaVuotaEACapoInFondoSiLeggeTutto()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' Two new tax codes; only the first is saved beforehand.
        Dim lCF() As String = {CodiceFiscaleCondominio(), CodiceFiscaleCondominio()}
        NuovoCondominio(lCF(0), "S" & Unico())
        ' A new condominium's fiscal representative is the studio's first administrator.
        If MainInstaller.AnagraficaStudio.Amministratori.Count = 0 Then MainInstaller.AnagraficaStudio.Amministratori.AggiungiNuovo(Amministratore(), -1, Nothing, True, Nothing, True)
        ' One condominium already in the archive and a new one, a blank line between them and two more line breaks at the end.
        Dim lFile As String = FileDiProva("condomini770.csv", "n;tipo;nome;cf;indirizzo;civico;cap;comune;prov" & vbCrLf &
            "1;C;Condominio 770 uno;" & lCF(0) & ";Via Roma;1;10100;Torino;TO" & vbCrLf & vbCrLf &
            "2;C;Condominio 770 due;" & lCF(1) & ";Via Po;2;10100;Torino;TO" & vbCrLf & vbCrLf & vbCrLf)

        ' CSV_770_ImportaCondomini runs with every dialog answered OK.
        Dim lTesti = RispondiAiDialoghi(DialogResult.OK, Sub() CSV_770_ImportaCondomini(lFile, False))

        ' Only the second row is new, so one condominium is imported. The blank lines add no extra
        ' row and no failed row.
        Assert.Contains(lTesti, Function(t) t.StartsWith("Importati 1 condomini"))
        ' Each tax code appears exactly once: the first is not doubled and the second is created.
        Assert.All(lCF, Sub(c) Assert.Equal(1, Conta("SELECT COUNT(*) FROM Condomini WHERE CF = @p0", c)))
        ' The reloaded new condominium keeps its row's street as its first address.
        Assert.Equal("Via Po", CType(CType(MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", lCF(1), False, True, False), CCondominio).Indirizzi(0), CIndirizzo).Indirizzo)
    End Sub

    <Fact>
    Public Sub IlPacchettoCSVCreaNominativiEUnitaNelCondominioGiaPresenteESoloUnaVolta()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' Makes sure an administrator exists before the pack is imported.
        Amministratore()
        ' The roles of the catalogue, as the program's patches create them.
        AnagraficaTests.Ruolo("PR", "Proprietario")
        AnagraficaTests.Ruolo("IN", "Inquilino")
        Dim lCodice As String = Unico()
        Dim lCF As String = CodiceFiscaleCondominio()
        ' Its code differs from the pack's condominium code ("C" followed by the tax code), so
        ' only the tax code can link the two.
        Dim lCondominio As CCondominio = NuovoCondominio(lCF, "K" & lCodice)
        Dim lCFRossi As String = CodiceFiscalePersona()
        Dim lCFVerdi As String = CodiceFiscalePersona()
        ' The pack holds one condominium, two people (only Rossi has an address and e-mail) and
        ' two units in building A, staircase A. Each unit is owned 100% ("PR") by one person and
        ' is linked through id_condominio and id_nominativo.
        Dim lCartella As String = ScriviPacchetto(
            New List(Of Pacchetto.CCondominio) From {New Pacchetto.CCondominio With {.codice = "C" & lCF, .c_fisc = lCF, .nome = "CONDOMINIO PACCHETTO", .indirizzo = "VIA ROMA", .civico = "1", .cap = "10100", .comune = "TORINO", .provincia = "TO"}},
            New List(Of Pacchetto.CNominativo) From {
                New Pacchetto.CNominativo With {.Id = "N1" & lCodice, .CodiceFiscale = lCFRossi, .Cognome = "ROSSI", .Nome = "MARIO " & lCodice, .Indirizzo = "VIA ROMA", .NumeroCivico = "1", .Cap = "10100", .Citta = "TORINO", .Provincia = "TO", .Email1 = "rossi@example.org"},
                New Pacchetto.CNominativo With {.Id = "N2" & lCodice, .CodiceFiscale = lCFVerdi, .Cognome = "VERDI", .Nome = "LUIGI " & lCodice}},
            New List(Of Pacchetto.CUnitaImmobiliare) From {
                New Pacchetto.CUnitaImmobiliare With {.Id = "U1" & lCodice, .id_condominio = "C" & lCF, .cod_edificio = "A", .nome_edificio = "Edificio", .cod_scala = "A", .nome_scala = "Scala A", .interno = "1", .piano = "1", .ruolo = "PR", .id_nominativo = "N1" & lCodice, .codice_fiscale = lCFRossi, .cognome = "ROSSI", .nome = "MARIO " & lCodice, .percentuale_proprieta = "100"},
                New Pacchetto.CUnitaImmobiliare With {.Id = "U2" & lCodice, .id_condominio = "C" & lCF, .cod_edificio = "A", .cod_scala = "A", .interno = "2", .piano = "2", .ruolo = "PR", .id_nominativo = "N2" & lCodice, .codice_fiscale = lCFVerdi, .cognome = "VERDI", .nome = "LUIGI " & lCodice, .percentuale_proprieta = "100"}})

        Dim lGestore As New FunzioniEStampeBralaTix.CImportaDati_CSV_Avanzati
        Dim lTesti As List(Of String) = ImportaPacchetto(lCartella, lGestore)
        Dim lLog As String = String.Join(vbLf, lGestore.LOG.Select(Function(m) m.Testo))
        ' All three file names being set on the handler shows it found each file of the folder
        ' under its exact name. The log is shown on failure.
        Assert.True(lGestore.FileNominativi <> "" AndAlso lGestore.FileUI <> "" AndAlso lGestore.FileCondomini <> "", lLog)

        ' The condominium of the pack is the one in the archive (by tax code); the people and units come in.
        Assert.Contains("Condominio già presente: " & lCondominio.Nome, lLog)
        Assert.Equal(1, Conta("SELECT COUNT(*) FROM Condomini WHERE CF = @p0", lCF))
        Assert.Equal(1, Conta("SELECT COUNT(*) FROM Anagrafica WHERE CF = @p0", lCFRossi))
        Assert.Equal(1, Conta("SELECT COUNT(*) FROM Anagrafica WHERE CF = @p0", lCFVerdi))
        Dim lRicaricato As CCondominio = CType(MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", lCF, False), CCondominio)
        ' The units are reached through buildings and staircases and flattened into one list.
        Dim lUI = lRicaricato.Edifici.Cast(Of CEdificio).SelectMany(Function(e) e.Scale.Cast(Of CScala)).SelectMany(Function(s) s.UnitàImmobiliari.Cast(Of CUnitàImmobiliare)).ToList()
        Assert.Equal({"1", "2"}, lUI.Select(Function(u) u.Interno).OrderBy(Function(i) i).ToArray())
        Dim lInt1 As CUnitàImmobiliare = lUI.First(Function(u) u.Interno = "1")
        ' Single requires interno 1 to have exactly one share: Rossi's, at 100 to two decimals.
        Dim lPonte As CPonteQuotaUI = lInt1.QuotePonte.Cast(Of CPonteQuotaUI).Single()
        Assert.Equal(lCFRossi, lPonte.LinkAnagrafica.CodiceFiscale)
        Assert.Equal(100.0, lPonte.Percentuale, 2)
        ' "Risultato importazione dati" must equal one of the collected dialog texts exactly, not
        ' just be part of one.
        Assert.Contains("Risultato importazione dati", lTesti)

        ' The same pack again: nothing new.
        Dim lDiNuovo As New FunzioniEStampeBralaTix.CImportaDati_CSV_Avanzati
        ' A new handler runs on the same folder: both people are found already present and no unit
        ' is added.
        ImportaPacchetto(lCartella, lDiNuovo)
        Dim lLog2 As String = String.Join(vbLf, lDiNuovo.LOG.Select(Function(m) m.Testo))
        Assert.Contains("Importati 0 nominativi, 2 già presenti", lLog2)
        Assert.Contains("Importate 0 unità immobiliari", lLog2)
        Assert.Equal(1, Conta("SELECT COUNT(*) FROM Anagrafica WHERE CF = @p0", lCFRossi))
        Dim lDopo As CCondominio = CType(MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", lCF, False), CCondominio)
        Dim lUIDopo = lDopo.Edifici.Cast(Of CEdificio).SelectMany(Function(e) e.Scale.Cast(Of CScala)).SelectMany(Function(s) s.UnitàImmobiliari.Cast(Of CUnitàImmobiliare)).ToList()
        ' There are still two units, and interno 1 still has one share.
        Assert.Equal(2, lUIDopo.Count)
        Assert.Single(lUIDopo.First(Function(u) u.Interno = "1").QuotePonte.Cast(Of CPonteQuotaUI))
    End Sub

    <Fact>
    Public Sub UnFileDelPacchettoSenzaUnaColonnaObbligatoriaERifiutatoConIlMessaggioDelleIntestazioni()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' A folder holding only Ui.csv, whose header lacks the interno column.
        Dim lCartella As String = Path.Combine(Path.GetTempPath(), "pacchetto_csv_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(lCartella)
        File.WriteAllText(Path.Combine(lCartella, "Ui.csv"), "Id;id_condominio;cod_edificio;cod_scala;piano" & vbCrLf & "U1;C1;A;A;1" & vbCrLf)
        Dim lGestore As New FunzioniEStampeBralaTix.CImportaDati_CSV_Avanzati
        ImportaPacchetto(lCartella, lGestore)
        Dim lLog As String = String.Join(vbLf, lGestore.LOG.Select(Function(m) m.Testo))
        ' The log must hold the handler's error code with the header message, then the file name
        ' with the missing column.
        Assert.Contains(lGestore.cCODERR_FileNonConforme & " - mancano le intestazioni di alcune colonne, verificare il file da importare", lLog)
        Assert.Contains("Ui.csv: colonne mancanti interno", lLog)
        ' No "Importate" line appears: the rejected file stops the import of units.
        Assert.DoesNotContain("Importate", lLog)
    End Sub

    <Fact>
    Public Sub LeColonneDelPacchettoSiTrovanoPerNomeSenzaBadareAMaiuscoleTrattiniESpazi()
        ' GetIndiceColonna needs no archive, so this test has no installation check.
        Dim lGestore As New FunzioniEStampeBralaTix.CImportaDati_CSV_Avanzati
        ' Header as the web-scraping library writes it (UTF-8 with its byte-order mark on the first name).
        Dim lIntestazioni() As String = {ChrW(&HFEFF) & "Id", "CodiceFiscale", "PartitaIva", "Cognome", "Nome", "NumeroCivico", "Citta", "Email1", "Tel2"}
        ' The byte-order mark before "Id" must not hide the column: its index is 0.
        Assert.Equal(0, lGestore.GetIndiceColonna(lIntestazioni, "Id"))
        Assert.Equal(1, lGestore.GetIndiceColonna(lIntestazioni, "CodiceFiscale"))
        Assert.Equal(2, lGestore.GetIndiceColonna(lIntestazioni, "PartitaIva"))
        ' Other names lead to the library's columns: "civico" finds "NumeroCivico", "comune" finds
        ' "Citta", "Email" finds "Email1" and "Cell" finds "Tel2". A name with no matching column
        ' gives -1.
        Assert.Equal(5, lGestore.GetIndiceColonna(lIntestazioni, "civico"))
        Assert.Equal(6, lGestore.GetIndiceColonna(lIntestazioni, "comune"))
        Assert.Equal(7, lGestore.GetIndiceColonna(lIntestazioni, "Email"))
        Assert.Equal(8, lGestore.GetIndiceColonna(lIntestazioni, "Cell"))
        Assert.Equal(-1, lGestore.GetIndiceColonna(lIntestazioni, "Pec"))
        ' Other programs' names of the same column.
        Assert.Equal(1, lGestore.GetIndiceColonna({"x", "Codice Fiscale"}, "c_fisc"))
        Assert.Equal(0, lGestore.GetIndiceColonna({"COD_CONDOMINIO", "interno"}, "id_condominio"))
        Assert.Equal(2, lGestore.GetIndiceColonna({"a", "b", "Mill."}, "Mill"))
    End Sub

    ''' <summary>A file in the test's own temp folder.</summary>
    Friend Shared Function FileDiProva(pNome As String, pTesto As String) As String
        ' Each call creates a new folder, so tests can reuse a file name, as the PIGC tests do,
        ' without overwriting an earlier file.
        Dim lCartella As String = Path.Combine(Path.GetTempPath(), "importa_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(lCartella)
        Dim lFile As String = Path.Combine(lCartella, pNome)
        File.WriteAllText(lFile, pTesto)
        Return lFile
    End Function

    ''' <summary>The import window's "Importa" (CGestoreImportaDati.ImportaDati); returns the log's texts.</summary>
    Private Shared Function ImportaDaAltroProgramma(pGestore As CGestoreImportaDati) As String
        ' The same main-form swap as in ImportaPacchetto, undone in Finally.
        Dim lPrincipale As Form = MainController.MainForm
        Dim lFinta As New Form
        MainController.MainForm = lFinta
        Try
            ' ImportaDati runs with every dialog answered OK.
            Dim lTesti As List(Of String) = RispondiAiDialoghi(DialogResult.OK, Sub() pGestore.ImportaDati())
            ' The log's texts come first, then the dialog texts, one per line, so a test can
            ' search both in one string.
            Return String.Join(vbLf, pGestore.LOG.Cast(Of CMessaggio).Select(Function(m) m.Testo).Concat(lTesti))
        Finally
            MainController.MainForm = lPrincipale
            lFinta.Dispose()
        End Try
    End Function

    ''' <summary>A condominium as the PIGC import of condominiums leaves it: one building "_" with the staircase "?".</summary>
    Friend Shared Function CondominioConEdificio(pCodice As String) As CCondominio
        Dim lCondominio As New CCondominio
        lCondominio.GestoreDb = MainDB
        lCondominio.Nome = "Condominio " & pCodice
        lCondominio.Codice = pCodice
        ' The tax code comes from CodiceFiscaleCondominio, so it is new on each call.
        lCondominio.CodiceFiscale = CodiceFiscaleCondominio()
        ' The building and its staircase are added to the unsaved condominium and saved with it in
        ' the single Persisti below.
        Dim lEdificio As CEdificio = lCondominio.Edifici.AggiungiNuovo
        lEdificio.Codice = "_"
        lEdificio.Nome = "EDIFICIO"
        Dim lScala As CScala = lEdificio.Scale.AggiungiNuovo
        lScala.Codice = "?"
        lScala.Nome = "?"
        Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, False))
        Return lCondominio
    End Function

    <Fact>
    Public Sub PIGC_UnitaNominativiEFornitoriArrivanoNelCondominioEInAnagrafica()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' The owner role "PR" is made sure to exist, since the units' shares use it.
        AnagraficaTests.Ruolo("PR", "Proprietario")
        Dim lCodice As String = Unico()
        Dim lCondominio As CCondominio = CondominioConEdificio("PG" & lCodice)
        Dim lGestore As New CImportaDati_PIGC
        lGestore.LinkCondominio = lCondominio
        ' Two units, "Scala A int. 1" and "Scala A int. 2", each with one person named by a
        ' surname plus the run's code.
        lGestore.FileAnagraficheUI = FileDiProva("anagrafiche_ui.csv",
            "Num;Scala e interno;Nominativo;Indirizzo;Recapito" & vbCrLf &
            "1;Scala A int. 1;ROSSI " & lCodice & ";Via Roma, 1;" & vbCrLf &
            "2;Scala A int. 2;BIANCHI " & lCodice & ";Via Roma, 1;" & vbCrLf)
        ' One supplier with a VAT number but an empty tax code, its postcode and town written as
        ' "10100 / Torino (TO)".
        lGestore.FileFornitoriCF = FileDiProva("fornitori.csv",
            "Num;Fornitore;Codice fiscale;Partita IVA;Indirizzo;CAP e città" & vbCrLf &
            "1;IDRAULICA " & lCodice & ";;01234567890;Via Po, 5;10100 / Torino (TO)" & vbCrLf)

        Dim lLog As String = ImportaDaAltroProgramma(lGestore)

        ' The log reports both units with their people and the one supplier.
        Assert.Contains("Importate 2 unità e 2 nominativi", lLog)
        Assert.Contains("Importati 1 fornitori", lLog)
        Dim lRicaricato As CCondominio = CType(MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "Codice", lCondominio.Codice, False), CCondominio)
        Dim lUI = lRicaricato.Edifici.Cast(Of CEdificio).SelectMany(Function(e) e.Scale.Cast(Of CScala)).SelectMany(Function(s) s.UnitàImmobiliari.Cast(Of CUnitàImmobiliare)).ToList()
        Assert.Equal({"1", "2"}, lUI.Select(Function(u) u.Interno).OrderBy(Function(i) i).ToArray())
        ' The person of interno 1 is reached through the unit's single share and is stored under
        ' RagioneSociale.
        Assert.Equal("ROSSI " & lCodice, lUI.First(Function(u) u.Interno = "1").QuotePonte.Cast(Of CPonteQuotaUI).Single().LinkAnagrafica.RagioneSociale)
        ' The supplier is saved with its VAT number and its name.
        Assert.Equal(1, Conta("SELECT COUNT(*) FROM Anagrafica WHERE PIva = @p0 AND Ragione_Sociale = @p1", "01234567890", "IDRAULICA " & lCodice))

        ' The same unit again: found by its tag, the person by name; nothing doubles.
        lGestore.FileAnagraficheUI = FileDiProva("anagrafiche_ui.csv",
            "Num;Scala e interno;Nominativo;Indirizzo;Recapito" & vbCrLf & "1;Scala A int. 1;ROSSI " & lCodice & ";Via Roma, 1;" & vbCrLf)
        lLog = ImportaDaAltroProgramma(lGestore)
        ' The second run adds no person.
        Assert.Contains(" e 0 nominativi", lLog)
        Assert.Equal(1, Conta("SELECT COUNT(*) FROM Anagrafica WHERE Ragione_Sociale = @p0", "ROSSI " & lCodice))
        lRicaricato = CType(MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "Codice", lCondominio.Codice, False), CCondominio)
        lUI = lRicaricato.Edifici.Cast(Of CEdificio).SelectMany(Function(e) e.Scale.Cast(Of CScala)).SelectMany(Function(s) s.UnitàImmobiliari.Cast(Of CUnitàImmobiliare)).ToList()
        ' Still two units, and interno 1 keeps a single share.
        Assert.Equal(2, lUI.Count)
        Assert.Single(lUI.First(Function(u) u.Interno = "1").QuotePonte.Cast(Of CPonteQuotaUI))

        ' The millesimi of the same units (found by "Num"), into a new fiscal year: each new row goes 100% to the owners.
        lGestore.FileAnagraficheUI = ""
        ' The two earlier file properties are emptied, so only the millesimi file is set for this
        ' run.
        lGestore.FileFornitoriCF = ""
        ' A fiscal-year name unique to the run, spanning 2026.
        lGestore.NomeEsercizio = "P" & lCodice
        lGestore.DataInizioEsercizio = New Date(2026, 1, 1)
        lGestore.DataFineEsercizio = New Date(2026, 12, 31)
        ' Table A ("A / Generali") gives 600 to interno 1 and 400 to interno 2. Rows are matched
        ' to the units by Num.
        lGestore.FileMillesimi = FileDiProva("millesimi.csv",
            "Num;Scala;Interno;Condomino;A / Generali" & vbCrLf & "1;A;1;ROSSI;600" & vbCrLf & "2;A;2;BIANCHI;400" & vbCrLf)
        lLog = ImportaDaAltroProgramma(lGestore)
        Assert.Contains("Importate 1 tabelle", lLog)
        Assert.Contains("Esercizio P" & lCodice & " creato", lLog)
        ' The condominium has a single fiscal year, the one just created, and it holds a single
        ' table.
        Dim lTabella As CTabellaMillesimale = CType(MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "Codice", lCondominio.Codice, False), CCondominio).
            Esercizi.Cast(Of CEsercizio).Single().TabelleMillesimali.Cast(Of CTabellaMillesimale).Single()
        Assert.Equal("A", lTabella.Codice)
        Dim lMillesimi As CMillesimiUI = lTabella.Millesimi.Cast(Of CMillesimiUI).Single(Function(m) m.LinkUI.Interno = "1")
        Assert.Equal(600.0, lMillesimi.Millesimi, 2)
        ' There is one role percentage for each role type in the global "TipiRuoli" collection.
        Assert.Equal(MainDB.TrovaCollezioneGlobale("TipiRuoli").Count, lMillesimi.Percentuali.Count)
        Assert.Equal(100.0, lMillesimi.Percentuali.Cast(Of CPercentualeRuoli).Single(Function(p) p.LinkTipoRuolo.Valore = "PR").Percentuale, 2)
        ' The table totals 600 + 400 = 1000 thousandths.
        Assert.Equal(1000.0, lTabella.Millesimi.Cast(Of CMillesimiUI).Sum(Function(m) m.Millesimi), 2)
    End Sub

    ''' <summary>
    ''' The PIGC import into condominium pCondominio (with a building) of year pEsercizio 2026: one unit, Scala A int. 1,
    ''' of owner pCognome (named pCognome pCodice) with all 1000 thousandths of table A.
    ''' </summary>
    Private Function PIGCConUnaUnita(pCondominio As String, pEsercizio As String, pCognome As String, pCodice As String) As CImportaDati_PIGC
        Dim lGestore As New CImportaDati_PIGC
        ' Each call creates and saves a new condominium with building "_" and staircase "?".
        lGestore.LinkCondominio = CondominioConEdificio(pCondominio)
        lGestore.FileAnagraficheUI = FileDiProva("anagrafiche_ui.csv",
            "Num;Scala e interno;Nominativo;Indirizzo;Recapito" & vbCrLf & "1;Scala A int. 1;" & pCognome & " " & pCodice & ";Via Roma, 1;" & vbCrLf)
        lGestore.NomeEsercizio = pEsercizio
        lGestore.DataInizioEsercizio = New Date(2026, 1, 1)
        lGestore.DataFineEsercizio = New Date(2026, 12, 31)
        ' One millesimi row gives all 1000 thousandths of table A to Num 1.
        lGestore.FileMillesimi = FileDiProva("millesimi.csv", "Num;Scala;Interno;Condomino;A / Generali" & vbCrLf & "1;A;1;" & pCognome & ";1000" & vbCrLf)
        Return lGestore
    End Function

    <Fact>
    Public Sub PIGC_PreventivoConUnaVoceSingolaPrimaDiUnCapitoloSiImportaTutto()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        AnagraficaTests.Ruolo("PR", "Proprietario")
        Dim lCodice As String = Unico()
        ' One unit holding all of table A, in fiscal year "V" followed by the code.
        Dim lGestore As CImportaDati_PIGC = PIGCConUnaUnita("PV" & lCodice, "V" & lCodice, "VERDI", lCodice)
        ' A single item with its amount, then a chapter of table A with one item and its closing row.
        lGestore.FilePreventivo = FileDiProva("preventivo.csv",
            "Descrizione delle spese;Totale spese;Totale gruppo;Totale tabella" & vbCrLf &
            "Assicurazione;;;500" & vbCrLf &
            "Pulizia (tabella A);;;" & vbCrLf &
            "Scale;300;;" & vbCrLf &
            ";;300;" & vbCrLf)

        ' ImportaDati runs with the units, millesimi and budget files all set.
        Dim lLog As String = ImportaDaAltroProgramma(lGestore)

        ' The single item before the chapter does not send the reader looking for a closing row.
        ' Both the single item and the chapter "Pulizia" are counted, giving 2 chapters.
        Assert.DoesNotContain("non è stata trovata la riga con la chiusura", lLog)
        Assert.Contains("Aggiornati 2 capitoli", lLog)

        ' Another chapter with one item, and the file ends before its closing row: reported, and the import fails.
        lGestore.FilePreventivo = FileDiProva("preventivo.csv",
            "Descrizione delle spese;Totale spese;Totale gruppo;Totale tabella" & vbCrLf & "Giardino (tabella A);;;" & vbCrLf & "Siepi;200;;" & vbCrLf)
        ' The second run keeps the units and millesimi files set, along with the new budget file.
        lLog = ImportaDaAltroProgramma(lGestore)
        Assert.Contains("Giardino - non è stata trovata la riga con la chiusura del conto di spesa", lLog)
        Assert.Contains("Alcuni dati non sono stati importati", lLog)
        ' After the failed run the handler still holds the budget file's path.
        Assert.NotEqual("", lGestore.FilePreventivo)
    End Sub

    <Fact>
    Public Sub PIGC_LeSpeseDelSottocapitoloEDelNominativoArrivanoConIlLoroImporto()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        AnagraficaTests.Ruolo("PR", "Proprietario")
        Dim lCodice As String = Unico()
        ' One unit owned by GIALLI plus the code, in fiscal year "S" followed by the code.
        Dim lGestore As CImportaDati_PIGC = PIGCConUnaUnita("SP" & lCodice, "S" & lCodice, "GIALLI", lCodice)
        ' A chapter row, a sub-chapter row and one expense of 100 on it; then a person's row and one expense of 40 of that person.
        lGestore.FileSpesePerConto = FileDiProva("spese.csv",
            "Num;Gruppo/Conto di spesa;Prog;Descrizione;Fornitore;N. Fatt;Data doc;Data pag;Importo spesa;Importo conto;Importo gruppo" & vbCrLf &
            "1;Pulizia;;;;;;;;;" & vbCrLf &
            "1;Scale;;;;;;;;;" & vbCrLf &
            ";;7;DETERSIVI " & lCodice & ";;;10/03/2026;;100;;" & vbCrLf &
            ";UTENTE: GIALLI " & lCodice & ";8;QUOTA " & lCodice & ";;;10/03/2026;;0;;" & vbCrLf &
            ";;9;LAMPADINE " & lCodice & ";;;10/03/2026;;40;;" & vbCrLf)

        Dim lLog As String = ImportaDaAltroProgramma(lGestore)

        ' A detail's description joins "Prog" and "Descrizione" with " - ". Row 7 therefore gives
        ' "7 - DETERSIVI " plus the code, with an amount of 100.
        Assert.Equal(1, Conta("SELECT COUNT(*) FROM RegistrazioniContabiliDettagli WHERE Descrizione = @p0 AND Importo = 100", "7 - DETERSIVI " & lCodice))
        ' Row 9, which comes after the "UTENTE:" row, is charged to that person. Its detail
        ' carries a person's quota id (Id_Quota_Persona > 0) and an amount of 40.
        Assert.Equal(1, Conta("SELECT COUNT(*) FROM RegistrazioniContabiliDettagli WHERE Descrizione = @p0 AND Importo = 40 AND Id_Quota_Persona > 0", "9 - LAMPADINE " & lCodice))
        Assert.DoesNotContain("Alcuni dati non sono stati importati", lLog)
    End Sub

    ''' <summary>
    ''' For the CSV invoices: condominium pCodice (with a building) whose fiscal representative is the administrator, and
    ''' supplier pRagioneSociale (pFornitore) with a VAT number of its own, both saved.
    ''' </summary>
    Private Function CondominioEFornitore(pCodice As String, pRagioneSociale As String, ByRef pFornitore As CAnagrafica) As CCondominio
        ' The condominium is saved here and again below, once the administrator is set as its
        ' fiscal representative.
        Dim lCondominio As CCondominio = CondominioConEdificio(pCodice)
        lCondominio.LinkRappresentanteFiscale = Amministratore()
        Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, False))
        pFornitore = New CAnagrafica
        pFornitore.GestoreDb = MainDB
        pFornitore.RagioneSociale = pRagioneSociale
        ' The supplier's VAT number comes from the condominium tax-code generator: eleven digits,
        ' not used before in the run.
        pFornitore.PartitaIva = CodiceFiscaleCondominio()
        ' Flagging the anagraphic record as supplier.
        pFornitore.Fornitore = True
        Assert.Equal(SqlRisultato.srOk, pFornitore.Persisti(True, False))
        Return lCondominio
    End Function

    <Fact>
    Public Sub FattureCSV_LaFatturaDelFornitoreArrivaNelCondominioUnaVoltaSola()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCodice As String = Unico()
        Dim lFornitore As CAnagrafica = Nothing
        Dim lCondominio As CCondominio = CondominioEFornitore("FT" & lCodice, "ELETTRICISTA " & lCodice, lFornitore)
        Dim lPIva As String = lFornitore.PartitaIva
        ' Fields 0-24 as CSV_ImportaFatture reads them: row, condominium tax code, supplier (name, tax code, VAT
        ' number), invoice date and number, amounts (7-13), payments (14-17), interest, tribute code, month,
        ' fiscal year, chapter, subchapter, account.
        Dim lFile As String = FileDiProva("fatture.csv",
            "riga;cf condominio;fornitore;cf;piva;data;numero;non imponibile;imponibile;cassa;iva;netto;ritenuta;totale;data pagamento;pagato;data pagamento ritenuta;ritenuta pagata;interessi;tributo;mese;esercizio;capitolo;sottocapitolo;conto" & vbCr &
            "1;" & lCondominio.CodiceFiscale & ";ELETTRICISTA " & lCodice & ";;" & lPIva & ";10/03/2026;F" & lCodice & ";0;100;0;22;122;0;122;;;;0;0;;;;;;" & vbCr &
            "2;00000000000;ELETTRICISTA " & lCodice & ";;" & lPIva & ";11/03/2026;G" & lCodice & ";0;100;0;22;122;0;122;;;;0;0;;;;;;" & vbCr)

        ' CSV_ImportaFatture runs with every dialog answered OK. The dialog texts hold its summary
        ' and the per-row messages.
        Dim lTesti As String = String.Join(vbLf, RispondiAiDialoghi(DialogResult.OK, Sub() CSV_ImportaFatture(lFile, False, True)))

        ' Row 1 is imported and row 2 is refused for its condominium.
        Assert.Contains("Importate 1 fatture su 2", lTesti)
        Assert.Contains(" - Condominio non trovato (00000000000)", lTesti)
        Assert.Equal(1, Conta("SELECT COUNT(*) FROM Fatture WHERE Numero_Fattura = @p0 AND Id_Anagrafica = @p1", "F" & lCodice, lFornitore.Id))
        ' The invoice goes into the condominium's single fiscal year named "Fatture CSV".
        Assert.Equal(1, Conta("SELECT COUNT(*) FROM Esercizi WHERE Id_Condominio = @p0 AND Nome_Esteso = @p1", lCondominio.Id, "Fatture CSV"))

        ' The same file again: the invoice is found (supplier, date, number), not doubled.
        lTesti = String.Join(vbLf, RispondiAiDialoghi(DialogResult.OK, Sub() CSV_ImportaFatture(lFile, False, True)))
        ' The second run imports nothing, and the invoice number is still found only once.
        Assert.Contains("Importate 0 fatture su 2", lTesti)
        Assert.Equal(1, Conta("SELECT COUNT(*) FROM Fatture WHERE Numero_Fattura = @p0", "F" & lCodice))
    End Sub

    <Fact>
    Public Sub FattureCSV_UnaRigaSenzaFornitoreNonPrendeQuelloPrecedenteELUltimaRigaSenzaACapoSiLegge()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCodice As String = Unico()
        Dim lFornitore As CAnagrafica = Nothing
        Dim lCondominio As CCondominio = CondominioEFornitore("FV" & lCodice, "IDRAULICO " & lCodice, lFornitore)
        Dim lPIva As String = lFornitore.PartitaIva
        ' lRiga builds a row from its second field on; the caller puts the row number in front.
        ' The amounts are 100 taxable, 22 VAT and 122 total.
        Dim lRiga = Function(pFornitore As String, pPIva As String, pNumero As String) ";" & lCondominio.CodiceFiscale & ";" & pFornitore & ";;" & pPIva & ";10/03/2026;" & pNumero & ";0;100;0;22;122;0;122;;;;0;0;;;;;;"
        ' The second row has no supplier at all; the last row has no line break after it.
        Dim lFile As String = FileDiProva("fatture.csv",
            "riga;cf condominio;fornitore;cf;piva;data;numero;non imponibile;imponibile;cassa;iva;netto;ritenuta;totale;data pagamento;pagato;data pagamento ritenuta;ritenuta pagata;interessi;tributo;mese;esercizio;capitolo;sottocapitolo;conto" & vbCr &
            "1" & lRiga("IDRAULICO " & lCodice, lPIva, "A" & lCodice) & vbCr &
            "2" & lRiga("", "", "B" & lCodice) & vbCr &
            "3" & lRiga("IDRAULICO " & lCodice, lPIva, "C" & lCodice))

        ' The same call as in the previous test, on this three-row file.
        Dim lTesti As String = String.Join(vbLf, RispondiAiDialoghi(DialogResult.OK, Sub() CSV_ImportaFatture(lFile, False, True)))

        ' The row with no supplier is refused, with an empty name, VAT number and tax code in the
        ' message, rather than taking row 1's supplier.
        Assert.Contains(" - Fornitore non trovato (Nome:  P.IVA  C.F. )", lTesti)
        Assert.Equal(0, Conta("SELECT COUNT(*) FROM Fatture WHERE Numero_Fattura = @p0", "B" & lCodice))
        ' Row 3, which ends the file with no CR, is read and linked to the right supplier.
        Assert.Equal(1, Conta("SELECT COUNT(*) FROM Fatture WHERE Numero_Fattura = @p0 AND Id_Anagrafica = @p1", "C" & lCodice, lFornitore.Id))
        ' Rows 1 and 3 are imported out of three.
        Assert.Contains("Importate 2 fatture su 3", lTesti)
    End Sub

    <Fact>
    Public Sub SQLite_IFileMessiNellArchivioSQLiteTornanoCSVESiImportanoComeGestionaleCondominio()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Amministratore()
        AnagraficaTests.Ruolo("PR", "Proprietario")
        Dim lCodice As String = Unico()
        Dim lCF As String = CodiceFiscaleCondominio()
        NuovoCondominio(lCF, "SQ" & lCodice)
        Dim lCFPersona As String = CodiceFiscalePersona()
        ' The files with the other program's column names (idcondominio, codfisc, idcondomino, nint).
        Dim lOrigine As String = Path.GetDirectoryName(FileDiProva("condomini.csv",
            "idcondominio;codfisc;denominazione;indirizzo;cap;comune;prov" & vbCrLf & "C" & lCodice & ";" & lCF & ";CONDOMINIO SQLITE;VIA PO;10100;TORINO;TO" & vbCrLf))
        ' The other two files go in the same folder as condomini.csv: one person, and one unit
        ' with interno 7 on floor 3 owned 100% by that person.
        File.WriteAllText(Path.Combine(lOrigine, "nominativi.csv"), "idcondomino;codfisc;cognome;nome" & vbCrLf & "P" & lCodice & ";" & lCFPersona & ";NERI;ANNA " & lCodice & vbCrLf)
        File.WriteAllText(Path.Combine(lOrigine, "unita.csv"), "idcondominio;cod_edificio;cod_scala;nint;piano;ruolo;idcondomino;percentuale" & vbCrLf & "C" & lCodice & ";A;A;7;3;PR;P" & lCodice & ";100" & vbCrLf)
        Dim lArchivio As String = Path.Combine(lOrigine, "gestionale.db")
        Dim lErrore As String = ""
        Using lCrea As New frmCreaSQLLitePIGC
            ' CreaArchivio builds the SQLite archive from the ";" files of lOrigine. The assertion
            ' requires a result of 3, the number of files written.
            Assert.Equal(3, lCrea.CreaArchivio(lOrigine, lArchivio, ";", lErrore))
        End Using

        ' "Elabora SQL": the tables become the pack's files; "No" to importing at once, the pack is then imported as
        ' the same answer "Yes" would (ApriImportazioneCSVAvanzati with the Gestionale Condominio import).
        Dim lCartella As String = Path.Combine(lOrigine, "csv")
        Dim lElabora As New CElaboraSQLLite_GC
        ' "No" answers the questions asked after processing. The assertion inside the action shows
        ' UltimoErrore on failure.
        Dim lTesti = RispondiAiDialoghi(DialogResult.No, Sub() Assert.True(lElabora.ElaboraFileSQLLite(lArchivio, lCartella), lElabora.UltimoErrore))
        Assert.Contains(lTesti, Function(t) t.Contains("Sono stati creati 3 file"))
        ' The files come out named with this exact case, which the pack reader needs.
        Assert.Equal({"Condomini.csv", "Nominativi.csv", "Ui.csv"}, Directory.GetFiles(lCartella).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())

        ' The Gestionale Condominio handler is a CImportaDati_CSV_Avanzati, as ImportaPacchetto's
        ' parameter requires, and reads that program's column names.
        Dim lGestore As New CImportaDati_GestionaleCondominio
        ImportaPacchetto(lCartella, lGestore)
        Dim lLog As String = String.Join(vbLf, lGestore.LOG.Select(Function(m) m.Testo))
        Assert.Equal(1, Conta("SELECT COUNT(*) FROM Anagrafica WHERE CF = @p0", lCFPersona))
        Dim lCondominio As CCondominio = CType(MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", lCF, False), CCondominio)
        Dim lUI = lCondominio.Edifici.Cast(Of CEdificio).SelectMany(Function(e) e.Scale.Cast(Of CScala)).SelectMany(Function(s) s.UnitàImmobiliari.Cast(Of CUnitàImmobiliare)).ToList()
        ' The log is shown if the unit did not arrive.
        Assert.True(lUI.Count = 1, lLog)
        Assert.Equal("7", lUI(0).Interno)
        Assert.Equal(lCFPersona, lUI(0).QuotePonte.Cast(Of CPonteQuotaUI).Single().LinkAnagrafica.CodiceFiscale)
    End Sub

    <Fact>
    Public Sub XML_IlCondominioEsportatoEPoiCancellatoTornaConLImportazioneESoloUnaVolta()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCF As String = CodiceFiscaleCondominio()
        ' A second condominium saved before the export, so the re-import meets at least one row
        ' already present.
        Dim lTenuto As CCondominio = NuovoCondominio(CodiceFiscaleCondominio(), "XT" & Unico())
        Dim lCondominio As CCondominio = NuovoCondominio(lCF, "XM" & Unico())
        ' An empty file in its own folder, which the export overwrites.
        Dim lFile As String = FileDiProva("trasferimento.xml", "")
        Dim lElaboratore As New CGecoElaboratoreDati
        ' "Esporta XML" (the tables of the condominiums only, to keep the test short).
        Assert.True(lElaboratore.CreaXML_PerTrasferimentoLogicoDati({GetType(CCondominio)}, False, lFile), lElaboratore.UltimoMessaggio)
        ' The exported file holds the tax code.
        Assert.Contains(lCF, File.ReadAllText(lFile))
        ' The row is deleted directly by SQL, going around the object layer.
        MainDB.EseguiSqlConParametri("DELETE FROM Condomini WHERE Id = @p0", lCondominio.Id)
        Assert.Equal(0, Conta("SELECT COUNT(*) FROM Condomini WHERE CF = @p0", lCF))

        ' "Importa XML" (mnuDB_ImportaXML, for a system administrator): the missing row comes back with its id, the others stay.
        Assert.True(lElaboratore.ImportaSingoloFileXml(lFile, TipoControlloCloni.GUID_E_PRIMARY, ""), lElaboratore.UltimoMessaggio)
        ' Exactly one row, the deleted one, is imported; the others count as already present.
        Assert.Equal(1, lElaboratore.RigheImportate)
        Assert.True(lElaboratore.RigheGiaPresenti >= 1)
        Dim lRitrovato As CCondominio = CType(MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", lCF, False), CCondominio)
        ' The condominium comes back with the same Id it had before the deletion.
        Assert.Equal(lCondominio.Id, lRitrovato.Id)
        Assert.Equal(lCondominio.Nome, lRitrovato.Nome)
        ' The other condominium is still there once, not doubled.
        Assert.Equal(1, Conta("SELECT COUNT(*) FROM Condomini WHERE CF = @p0", lTenuto.CodiceFiscale))
    End Sub

    <Fact>
    Public Sub Munifex_LaFinestraImportaNominativiUnitaEserciziEMillesimiNelCondominioDelPacchetto()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Amministratore()
        AnagraficaTests.Ruolo("PR", "Proprietario")
        Dim lCodice As String = Unico()
        Dim lCF As String = CodiceFiscaleCondominio()
        Dim lCondominio As CCondominio = NuovoCondominio(lCF, "MU" & lCodice)
        Dim lCFPersona As String = CodiceFiscalePersona()
        ' Four files, each keyed by the text of the label beside its box in the window. The unit
        ' points to the condominium by its code, and the table row points to the unit by id_ui and
        ' to the fiscal year by NomeEsercizio.
        Dim lFile As New Dictionary(Of String, String) From {
            {"Nominativi", FileDiProva("Nominativi.csv", "Id;CodiceFiscale;Cognome;Nome" & vbCrLf & "N" & lCodice & ";" & lCFPersona & ";GIALLI;PIERO " & lCodice & vbCrLf)},
            {"Unità immobiliari", FileDiProva("Ui.csv", "Id;id_condominio;cod_edificio;cod_scala;interno;piano;ruolo;id_nominativo;percentuale_proprieta" & vbCrLf &
                                                        "U" & lCodice & ";" & lCondominio.Codice & ";A;A;4;1;PR;N" & lCodice & ";100" & vbCrLf)},
            {"Esercizi", FileDiProva("Esercizi.csv", "id_condominio;TipoEs;NomeBreve;NomeEsteso;DataInizio;DataFine" & vbCrLf &
                                                      lCondominio.Codice & ";ORD;2026;Ordinario 2026;01/01/2026;31/12/2026" & vbCrLf)},
            {"Tabelle millesimali", FileDiProva("Tabelle_millesimali.csv", "id_condominio;NomeEsercizio;Cod_Tab;Nome_Tab;id_ui;interno;Mill" & vbCrLf &
                                                                             lCondominio.Codice & ";2026;A;Proprietà;U" & lCodice & ";4;1000" & vbCrLf)}}
        ' The same main-form swap as in ImportaPacchetto, undone in Finally.
        Dim lPrincipale As Form = MainController.MainForm
        Dim lFinta As New Form
        MainController.MainForm = lFinta
        Dim lTesti As List(Of String)
        Try
            Using lForm As New frmImportaDatiMunifex
                ' The form is shown so its controls are created.
                lForm.Show()
                ' Only the form's top-level controls are taken, in their Controls order.
                Dim lControlli As List(Of Control) = lForm.Controls.Cast(Of Control).ToList()
                For Each lCoppia In lFile
                    ' Each path goes into the control that follows its label in that order. The
                    ' cast throws if that control is not a TextBox.
                    Dim lEtichetta As Integer = lControlli.FindIndex(Function(c) TypeOf c Is Label AndAlso c.Text = lCoppia.Key)
                    CType(lControlli(lEtichetta + 1), TextBox).Text = lCoppia.Value
                Next
                ' The "Importa" button is clicked and its dialogs are answered OK.
                lTesti = RispondiAiDialoghi(DialogResult.OK, Sub() lControlli.OfType(Of Button).First(Function(b) b.Text = "Importa").PerformClick())
            End Using
        Finally
            MainController.MainForm = lPrincipale
            lFinta.Dispose()
        End Try

        Dim lTutto As String = String.Join(vbLf, lTesti)
        Assert.Contains("IMPORTAZIONE DATI Munifex", lTutto)
        Assert.Contains("Importati 1 esercizi", lTutto)
        Assert.Equal(1, Conta("SELECT COUNT(*) FROM Anagrafica WHERE CF = @p0", lCFPersona))
        Dim lRicaricato As CCondominio = CType(MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", lCF, False), CCondominio)
        Dim lUI As CUnitàImmobiliare = lRicaricato.Edifici.Cast(Of CEdificio).SelectMany(Function(e) e.Scale.Cast(Of CScala)).SelectMany(Function(s) s.UnitàImmobiliari.Cast(Of CUnitàImmobiliare)).Single()
        Assert.Equal("4", lUI.Interno)
        ' The fiscal year is found by its short name "2026" and keeps the end date from its file.
        Dim lEsercizio As CEsercizio = lRicaricato.Esercizi.Cast(Of CEsercizio).Single(Function(e) e.Nome = "2026")
        Assert.Equal(New Date(2026, 12, 31), lEsercizio.DataFine)
        Dim lTabella As CTabellaMillesimale = lEsercizio.TabelleMillesimali.Cast(Of CTabellaMillesimale).Single(Function(t) t.Codice = "A")
        Dim lMillesimi As CMillesimiUI = lTabella.Millesimi.Cast(Of CMillesimiUI).Single()
        ' The thousandths belong to the unit created from the same pack.
        Assert.Equal(lUI.Id, lMillesimi.LinkUI.Id)
        Assert.Equal(1000.0, lMillesimi.Millesimi, 2)
    End Sub

    <Fact>
    Public Sub LeColonneDiOgniProgrammaSiTrovanoConISuoiNomiENonConQuelliDegliAltri()
        Dim lSfera As New CImportaDati_Sfera
        Dim lSferaIntestazioni() As String = {"Cod. Condominio", "Cod. Fiscale", "Unità", "Nominativo condomino"}
        ' Sfera's headers: "codice" and "id_condominio" both map to "Cod. Condominio" at 0, and
        ' the other names follow in order.
        Assert.Equal({0, 0, 1, 2, 3}, {lSfera.GetIndiceColonna(lSferaIntestazioni, "codice"), lSfera.GetIndiceColonna(lSferaIntestazioni, "id_condominio"),
                                       lSfera.GetIndiceColonna(lSferaIntestazioni, "CodiceFiscale"), lSfera.GetIndiceColonna(lSferaIntestazioni, "interno"),
                                       lSfera.GetIndiceColonna(lSferaIntestazioni, "RagioneSociale")})
        Dim lCityIntestazioni() As String = {"IdCondominio", "CodFiscale", "NumeroInterno", "IdAnagrafica"}
        ' The CType on the second element gives the array the base type, so both City programs run
        ' the same checks.
        For Each lCity As FunzioniEStampeBralaTix.CImportaDati_CSV_Avanzati In {New CImportaDati_CityUp, CType(New CImportaDati_CityCloud, FunzioniEStampeBralaTix.CImportaDati_CSV_Avanzati)}
            Assert.Equal({0, 1, 2, 3}, {lCity.GetIndiceColonna(lCityIntestazioni, "id_condominio"), lCity.GetIndiceColonna(lCityIntestazioni, "c_fisc"),
                                        lCity.GetIndiceColonna(lCityIntestazioni, "interno"), lCity.GetIndiceColonna(lCityIntestazioni, "id_nominativo")})
        Next
        Dim lGCIntestazioni() As String = {"IdCondominio", "CodFisc", "NInt", "IdCondomino"}
        ' The same is done for the two Gestionale Condominio handlers, with that program's
        ' headers.
        For Each lGC As FunzioniEStampeBralaTix.CImportaDati_CSV_Avanzati In {New CImportaDati_GestionaleCondominio, CType(New CImportaDati_GestionaleCondominio_Cloud, FunzioniEStampeBralaTix.CImportaDati_CSV_Avanzati)}
            Assert.Equal({0, 1, 2, 3}, {lGC.GetIndiceColonna(lGCIntestazioni, "codice"), lGC.GetIndiceColonna(lGCIntestazioni, "CodiceFiscale"),
                                        lGC.GetIndiceColonna(lGCIntestazioni, "interno"), lGC.GetIndiceColonna(lGCIntestazioni, "Id")})
        Next
        ' One program's names are not another's: the pack alone, and Sfera, know none of these.
        Dim lPacchetto As New FunzioniEStampeBralaTix.CImportaDati_CSV_Avanzati
        ' The base handler returns -1 for the Gestionale Condominio and City names, and so does
        ' Sfera for a City name.
        Assert.Equal({-1, -1, -1}, {lPacchetto.GetIndiceColonna(lGCIntestazioni, "interno"), lPacchetto.GetIndiceColonna(lCityIntestazioni, "c_fisc"), lSfera.GetIndiceColonna(lCityIntestazioni, "interno")})
    End Sub

#End Region

#Region "Passaggio di consegne"

    <Fact>
    Public Sub IlCondominioEsportatoColPassaggioDiConsegneSiRitrovaNeiFileDaConsegnare()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lAmm As CAmministratore = Amministratore()
        Dim lCF As String = CodiceFiscaleCondominio()
        Dim lCondominio As CCondominio = NuovoCondominio(lCF, "PC" & Unico())
        Dim lCartella As String = Path.Combine(Path.GetTempPath(), "passaggio_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(lCartella)
        ' The path of the data file, which RispondiAiDialoghi types into the save dialog.
        Dim lFileSQL As String = Path.Combine(lCartella, "PassaggioConsegne.gcpc")

        ' Export (PassaggioConsegne_ApriEsportazione, then the editor's Esporta).
        Dim lEsporta As New CPassaggioConsegne_Esporta
        ' The export works through MainDB.PassaggioConsegne, which holds this exporter and the
        ' list of condominiums to hand over.
        MainDB.PassaggioConsegne = New CPassaggioConsegne With {.Esporta = lEsporta}
        MainDB.PassaggioConsegne.Condomini.AggiungiNuovo(lCondominio)
        Dim lZip As String = ""
        Dim lEsportato As Boolean
        ' Dialogs are answered Yes and the file dialog gets lFileSQL. lZip receives the path of
        ' the archive produced.
        Dim lTesti = RispondiAiDialoghi(DialogResult.Yes, Sub() lEsportato = lEsporta.Esporta(lZip), lFileSQL)
        Assert.True(lEsportato, String.Join(vbLf, lTesti))
        Assert.True(File.Exists(lZip))
        ' The data file holds SQL inserts into Condomini, with the tax code quoted.
        Dim lDati As String = File.ReadAllText(lFileSQL)
        Assert.Contains("Insert Into Condomini (Id, ", lDati)
        Assert.Contains("'" & lCF & "'", lDati)
        ' The info file, with the same name and the ".gcpi" extension, also contains the tax code.
        Assert.Contains(lCF, File.ReadAllText(Path.ChangeExtension(lFileSQL, ".gcpi")))

        ' Import (mnuPassaggioConsegne_Importa, behind its GECOCAN licence check): ImportaOggetti reads the info file
        ' beside the data file first; after a full import it ends the program (End), so only that first step is run here.
        Dim lImporta As New CPassaggioConsegne_Importa With {.LinkAmministratore = lAmm}
        ' A new PassaggioConsegne holding only the importer.
        MainDB.PassaggioConsegne = New CPassaggioConsegne With {.Importa = lImporta}
        Dim lLog As New List(Of CMessaggio)
        Dim lInfo As String = ""
        ' GetNomeFileInfo derives the info file's path from the data file's path.
        Assert.True(MainDB.PassaggioConsegne.GetNomeFileInfo(lFileSQL, lInfo, False, lLog, "Prova"))
        Assert.True(lImporta.LeggiFileInfo(lInfo, lLog, "Prova"), String.Join(vbLf, lLog.Select(Function(m) m.Testo)))
        Assert.Contains(lImporta.CondominiOrigine, Function(c) c.Contains(lCF))
        ' The info file records this studio's customer code as the origin.
        Assert.Equal(MainInstaller.AnagraficaStudio.CodiceCliente, lImporta.CodiceClienteOrigine)
        ' Cleared so that later tests find no handover set.
        MainDB.PassaggioConsegne = Nothing
    End Sub

#End Region

#Region "Utenti"

    Private Shared Function NuovoUtente(pNome As String) As CUtente
        ' Saves a user with the fixed password "Prova.123", which the login test reuses.
        Dim lUtente As New CUtente
        lUtente.GestoreDb = MainDB
        lUtente.Username = pNome
        lUtente.Password = "Prova.123"
        Assert.Equal(SqlRisultato.srOk, lUtente.Persisti(True, False))
        Return lUtente
    End Function

    <Fact>
    Public Sub UnUtenteSenzaDirittiERifiutatoDallaGestioneUtentiEDallImportazioneXML()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lNome As String = "limitato_" & Unico()
        NuovoUtente(lNome)
        ' The current user is kept so it can be put back in Finally.
        Dim lPrecedente As CUtente = MainController.LinkUtenteCorrente
        ' User management is switched on so that rights are checked.
        MainController.AttivaGestioneUtenti = True
        Try
            Assert.True(MainController.LogIn(lNome, "Prova.123"), MainController.UltimoMessaggio)
            Using lMain As New frmMain()
                ' The forms open before the click, used to tell whether the click opened a new
                ' window.
                Dim lPrima = Application.OpenForms.Cast(Of Form).ToList()
                Dim lTesti = RispondiAiDialoghi(DialogResult.OK, Sub() lMain.mnuUtenti.PerformClick())
                Assert.Contains("L'utente corrente (" & lNome & ") non ha il diritto di gestire utenti / gruppi.", lTesti)
                ' No new form titled "Utenti" was opened.
                Assert.Empty(Application.OpenForms.Cast(Of Form).Except(lPrima).Where(Function(f) f.Text = "Utenti"))

                lTesti = RispondiAiDialoghi(DialogResult.OK, Sub() lMain.mnuDB_ImportaXML.PerformClick())
                Assert.Contains("Operazione disponibile solo per l'utente con permessi di ""Amministratore di sistema""", lTesti)
            End Using
        Finally
            ' User management is switched off and the previous user restored, even when an
            ' assertion fails.
            MainController.AttivaGestioneUtenti = False
            MainController.SetUtenteCorrente(lPrecedente)
        End Try
    End Sub

    <Fact>
    Public Sub IDirittiVengonoDallUtenteODalSuoGruppoEGliAmministratoriLiHannoTutti()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lUtente As CUtente = NuovoUtente("diritti_" & Unico())
        MainController.AttivaGestioneUtenti = True
        Try
            ' A new user, with no group and no rights, cannot manage others.
            Assert.False(lUtente.PuòGestireUtenti(False, False))
            ' Its own record it may always open.
            Assert.True(lUtente.PuòGestireUtenti(False, True))

            ' A group that has only the Gestione_Utenti right.
            Dim lGruppo As New CGruppoUtente
            lGruppo.GestoreDb = MainDB
            lGruppo.Nome = "Gruppo " & Unico()
            lGruppo.AggiornaDiritto(eDirittiUtente.Gestione_Utenti, True)
            Assert.Equal(SqlRisultato.srOk, lGruppo.Persisti(True, False))
            lUtente.LinkGruppo = lGruppo
            Assert.Equal(SqlRisultato.srOk, lUtente.Persisti(True, False))
            ' The user is reloaded by username, so the right must come from the saved group and
            ' not from the object in memory.
            Dim lRiletto As New CUtente
            lRiletto.GestoreDb = MainDB
            Assert.True(lRiletto.CaricaDalloUsername(lUtente.Username, True), "caricamento")
            ' On failure the message shows the group's id and its stored Diritti.
            Assert.True(lRiletto.PuòGestireUtenti(False, False), "gruppo " & If(lRiletto.LinkGruppo Is Nothing, "nessuno", lRiletto.LinkGruppo.Id & " " & lRiletto.LinkGruppo.getCampo("Diritti").AsString))
            Assert.False(lRiletto.IsDirittoAttivo(eDirittiUtente.Visione_Fatture_Studio))
            Assert.False(lRiletto.IsAdmin)

            ' A right set on the user itself is active even though its group lacks it.
            lRiletto.AggiornaDiritto(eDirittiUtente.Visione_Fatture_Studio, True)
            Assert.True(lRiletto.IsDirittoAttivo(eDirittiUtente.Visione_Fatture_Studio))

            ' The group's Administrators flag makes the user IsAdmin.
            lRiletto.LinkGruppo.Amministratori = True
            Assert.True(lRiletto.IsAdmin)
        Finally
            MainController.AttivaGestioneUtenti = False
        End Try
        ' Without user management every user may.
        Assert.True(lUtente.PuòGestireUtenti(False, False))
    End Sub

    <Fact>
    Public Sub UnaDataDiDisattivazioneNonSpuntataNellEditorRestaVuota()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' An unsaved user; only its field's editor and value are exercised.
        Dim lUtente As New CUtente
        lUtente.GestoreDb = MainDB
        ' A DateTimePicker with a check box, left unchecked.
        Dim lData As New DateTimePicker With {.ShowCheckBox = True}
        lData.Checked = False
        ' CheckDato reads the field's value from this editor.
        lUtente.getCampo("Data_Disattivazione").Editor = lData
        Assert.True(lUtente.getCampo("Data_Disattivazione").CheckDato(True, False))
        ' An unchecked picker leaves the date at Date.MinValue, and the user stays active.
        Assert.Equal(Date.MinValue, lUtente.DataDisattivazione)
        Assert.True(lUtente.IsAttivo())
        ' Checked with today's date, the user counts as no longer active.
        lData.Checked = True
        lData.Value = Today
        Assert.True(lUtente.getCampo("Data_Disattivazione").CheckDato(True, False))
        Assert.False(lUtente.IsAttivo())
    End Sub

#End Region

#Region "Backup"

    <Fact>
    Public Sub IlBackupFattoERipristinatoRiportaLArchivioAlloStatoDelBackup()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lGestore As New CGestoreBackup
        ' A backup folder unique to this run.
        Dim lCartella As String = Path.Combine(Path.GetTempPath(), "backup_prove_" & Guid.NewGuid.ToString("N"))
        lGestore.CartellaBackup = lCartella
        lGestore.ParametroBackup_Verboso = False
        ' A condominium saved before the backup, with an empty tax code.
        Dim lPrima As CCondominio = NuovoCondominio("", "BKP" & Unico())
        ' A compressed local backup; UltimoMessaggio explains a failure.
        Assert.True(lGestore.DoBackupLocale(CGestoreBackup.eTipoFileBackupPostgres.eTFB_Compresso, False, False), lGestore.UltimoMessaggio)
        ' The backup file is PercorsoFileBackup with ".zip" added.
        Dim lFile As String = lGestore.PercorsoFileBackup & ".zip"
        Assert.True(File.Exists(lFile))
        Assert.Equal(Today, lGestore.DataUltimoBackupLocale.Date)

        ' A condominium saved after the backup, which the restore must remove.
        Dim lDopo As CCondominio = NuovoCondominio("", "DOPO" & Unico())
        Dim lErrore As String = ""
        Assert.True(lGestore.DoRestore(lFile, lErrore), lErrore)
        Assert.Equal(1, Conta("SELECT COUNT(*) FROM Condomini WHERE Codice = @p0", lPrima.Codice))
        Assert.Equal(0, Conta("SELECT COUNT(*) FROM Condomini WHERE Codice = @p0", lDopo.Codice))

        ' A backup file that does not exist: the restore fails and fills lErrore.
        Assert.False(lGestore.DoRestore(Path.Combine(lCartella, "nessuno.backup"), lErrore))
        Assert.NotEqual("", lErrore)
    End Sub

    <Fact>
    Public Sub IlBackupAutomaticoSiFaQuandoSonoPassatiIGiorniDellIntervallo()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lGestore As New CGestoreBackup
        ' The automatic backup at close sets OperazioneBackUp too (frmMain.EseguiIBackUpSeNecessario).
        lGestore.OperazioneBackUp = True
        ' With an interval of 2 days, a backup taken one day ago is not yet due.
        lGestore.BackupAutomatico = True
        lGestore.GiorniBackupLocale = 2
        lGestore.DataUltimoBackupLocale = Now.AddDays(-1)
        Assert.False(lGestore.IsBackUpDaEseguire(CGestoreBackup.eTipoBackup.eTB_Locale))
        ' A backup taken two days ago is due.
        lGestore.DataUltimoBackupLocale = Now.AddDays(-2)
        Assert.True(lGestore.IsBackUpDaEseguire(CGestoreBackup.eTipoBackup.eTB_Locale))
        ' With automatic backup off it is not due, however many days have passed.
        lGestore.BackupAutomatico = False
        Assert.False(lGestore.IsBackUpDaEseguire(CGestoreBackup.eTipoBackup.eTB_Locale))
        ' The online backup is a service of the licence: a demo licence has none.
        lGestore.BackupAutomatico = True
        ' The online backup is not due, yet GetServizio still returns an object.
        Assert.False(lGestore.IsBackUpDaEseguire(CGestoreBackup.eTipoBackup.eTB_Online, False, False))
        Assert.NotNull(lGestore.GetServizio())
    End Sub

#End Region

#Region "Opzioni"

    Private Shared Function Spunta(pForm As Form, pTesto As String) As CheckBox
        ' Every nested control is searched for a CheckBox with exactly this text. Single throws
        ' unless there is exactly one, so a renamed or duplicated option fails the test.
        Dim lTrovate As New List(Of CheckBox)
        Dim lCerca As Action(Of Control) = Nothing
        lCerca = Sub(c)
                     For Each lFiglio As Control In c.Controls
                         If TypeOf lFiglio Is CheckBox AndAlso lFiglio.Text = pTesto Then lTrovate.Add(CType(lFiglio, CheckBox))
                         lCerca(lFiglio)
                     Next
                 End Sub
        lCerca(pForm)
        Return lTrovate.Single()
    End Function

    <Fact>
    Public Sub LeOpzioniCambiateRestanoInArchivioEDopoLaRiapertura()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Const cTesto As String = "Chiedi conferma alla chiusura del programma"
        Dim lValore As Boolean
        Using lForm As New frmOpzioniProgramma
            Dim lSpunta As CheckBox = Spunta(lForm, cTesto)
            ' The option is set to the opposite of its current value, so the test changes it
            ' whichever way the archive holds it.
            lValore = Not lSpunta.Checked
            lSpunta.Checked = lValore
            Assert.True(lForm.SalvaOpzioni(), MainDB.UltimoMessaggioErrore)
        End Using
        ' The value is stored as "S" or "N" in Parametri, under Interfaccia /
        ' AvvisoChiusuraProgramma.
        Assert.Equal(If(lValore, "S", "N"), CStr(MainDB.LeggiDaSqlConParametri(
            "SELECT Valore_Booleano FROM Parametri WHERE Sotto_Gruppo = @p0 AND Nome_Proprieta = @p1", "Interfaccia", "AvvisoChiusuraProgramma")))
        ' A new options window reads the saved value back.
        Using lDiNuovo As New frmOpzioniProgramma
            Assert.Equal(lValore, Spunta(lDiNuovo, cTesto).Checked)
        End Using
        ' The local parameter matches too.
        Assert.Equal(lValore, MainInstaller.GetParametroLocale("Interfaccia", "AvvisoChiusuraProgramma").ValoreBooleano)
    End Sub

#End Region

#Region "Manutenzione"

    <Fact>
    Public Sub CtrlMMostraGliStrumentiDiManutenzioneNascosti()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Using lMain As New frmMain()
            ' The maintenance items are hidden when the main window opens.
            Assert.False(lMain.mnuFixPatch.Available)
            Assert.False(lMain.cmdCatalogo.Available)
            ' OnKeyUp is protected on Form. Reflection calls it on frmMain as a key release would,
            ' so frmMain's own handling runs.
            Dim lMetodo = GetType(Form).GetMethod("OnKeyUp", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            ' M alone is no shortcut.
            lMetodo.Invoke(lMain, {New KeyEventArgs(Keys.M)})
            Assert.False(lMain.mnuFixPatch.Available)
            ' Ctrl+M shows every maintenance item checked below.
            lMetodo.Invoke(lMain, {New KeyEventArgs(Keys.M Or Keys.Control)})
            Assert.True(lMain.mnuFixPatch.Available)
            Assert.True(lMain.cmdCatalogo.Available)
            Assert.True(lMain.cmdSinteg.Available)
            Assert.True(lMain.mnuImportaPIGC.Available)
        End Using
    End Sub

#End Region

End Class
