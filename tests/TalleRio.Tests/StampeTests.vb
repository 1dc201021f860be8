Imports System.IO
Imports System.Windows.Forms
Imports CrystalDecisions.Shared

''' <summary>
''' Printing: a circular letter, a payment receipt and an owner's statement prepared by the program's own option forms
''' (frmStampeCircolari, frmOS_RicevutaVersamento, frmOS_SchedaPersonaleRendiconto) and shown in the viewer, then exported by
''' CR_EsportaReportSuDisco (as frmCRPrint_Esporta does) into a PDF that holds the data given; the split of the letter into
''' one PDF per recipient (CPdfService, as frmCRPrint_Esporta's personal files); an export into a folder that cannot be
''' written.
''' </summary>
<Collection("Archivio")>
Public Class StampeTests

    ''' <summary>
    ''' The shared fixture of the "Archivio" collection. Each test first asserts its
    ''' InstallazioneRiuscita, so a failed installation reports its own message rather than a later,
    ''' unrelated error.
    ''' </summary>
    Private ReadOnly fArchivio As ArchivioDiProva

    ''' <summary>
    ''' Shared, so every instance of the class reuses it. xUnit builds a new instance for each test,
    ''' and only the first one saves a studio.
    ''' </summary>
    Private Shared fStudio As CAnagraficaStudio

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
        ' The studio that heads the prints, saved with its address as the installer makes it (other tests set a bare one).
        If fStudio Is Nothing Then fStudio = StudioSalvato("STUDIO DI PROVA", "Via degli Amministratori")
        ' Reassigned on every construction because other tests may put a different studio here.
        ' The prints take their heading from it, and Stampa_InizializzaOpzioni is passed its Id.
        MainInstaller.AnagraficaStudio = fStudio
    End Sub

    ''' <summary>A saved demo studio named pRagioneSociale with its address pIndirizzo, as the installer makes it.</summary>
    Friend Shared Function StudioSalvato(pRagioneSociale As String, pIndirizzo As String) As CAnagraficaStudio
        Dim lStudio As New CAnagraficaStudio With {.GestoreDb = MainDB, .RagioneSociale = pRagioneSociale}
        ' The code is taken from GetCodiceDEMO before the save, so the studio is persisted already
        ' carrying it.
        lStudio.CodiceCliente = lStudio.GetCodiceDEMO()
        ' AggiungiNuovo returns an untyped item, hence the cast. The new address is the studio's
        ' only one set here.
        CType(lStudio.Indirizzi.AggiungiNuovo(), CIndirizzo).Indirizzo = pIndirizzo
        ' A save that does not return srOk stops the test here, before any print reads the studio.
        Assert.Equal(SqlRisultato.srOk, lStudio.Persisti(True, True))
        Return lStudio
    End Function

    ''' <summary>A condominium (code pCodice) with one building, one staircase, one unit per owner and the owners as its proprietors.</summary>
    Friend Shared Function CondominioConProprietari(pCodice As String, ParamArray pProprietari() As String) As CCondominio
        ' The owner role that every unit's bridge below links to.
        Dim lPR As CCatalogo = AnagraficaTests.Ruolo("PR", "Proprietario")
        Dim lCondominio As New CCondominio
        lCondominio.GestoreDb = MainDB
        lCondominio.Nome = "Condominio " & pCodice
        lCondominio.Codice = pCodice
        ' The new condominium's first address is read at index 0 rather than added, so the code
        ' relies on one already being present.
        Dim lIndirizzo As CIndirizzo = CType(lCondominio.Indirizzi(0), CIndirizzo)
        lIndirizzo.Indirizzo = "Via Garibaldi"
        lIndirizzo.NumeroCivico = "10"
        lIndirizzo.Comune = "Torino"
        ' Saved first, then the building, then the staircase, then each unit, because each level
        ' links to the one above it.
        Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, True))
        Dim lEdificio As New CEdificio
        lEdificio.GestoreDb = MainDB
        lEdificio.LinkCondominio = lCondominio
        lEdificio.Nome = "Edificio A"
        Assert.Equal(SqlRisultato.srOk, lEdificio.Persisti(True, False))
        Dim lScala As New CScala
        lScala.GestoreDb = MainDB
        lScala.LinkEdificio = lEdificio
        lScala.Nome = "Scala 1"
        Assert.Equal(SqlRisultato.srOk, lScala.Persisti(True, False))
        ' One person and one unit for each name, in order. With no names, the condominium gets its
        ' building and staircase but no units.
        For i As Integer = 0 To pProprietari.Length - 1
            Dim lPersona As New CAnagrafica
            lPersona.GestoreDb = MainDB
            lPersona.RagioneSociale = pProprietari(i)
            ' A new person has its three addresses, as the editor makes them; the residence is filled.
            Dim lResidenza As CIndirizzoBase = lPersona.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Residenza)
            lResidenza.Indirizzo = "Via Garibaldi"
            ' House numbers start at 10, so the first three owners live at 10, 11 and 12 and no
            ' two residences are equal.
            lResidenza.NumeroCivico = CStr(10 + i)
            lResidenza.Comune = "Torino"
            Assert.Equal(SqlRisultato.srOk, lPersona.Persisti(True, True))
            Dim lUI As New CUnitàImmobiliare
            lUI.GestoreDb = MainDB
            lUI.LinkScala = lScala
            ' Unit i + 1: the first owner gets "Appartamento 1" with Interno "1".
            lUI.Nome = "Appartamento " & (i + 1)
            lUI.Interno = CStr(i + 1)
            ' The bridge makes the person owner of the whole unit: 100 for both the share and the
            ' cadastral share, from DataInizio on.
            Dim lPonte As CPonteQuotaUI = lUI.QuotePonte.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
            lPonte.LinkAnagrafica = lPersona
            lPonte.LinkTipoRuolo = lPR
            lPonte.Percentuale = 100
            lPonte.PercentualeCatastale = 100
            lPonte.DataInizio = New Date(2020, 1, 1)
            Dim lEsito As SqlRisultato
            ' The unit's save may show message boxes, so it runs while they are closed. Their
            ' texts become the assertion's message when the save fails.
            Dim lMessaggi As List(Of String) = ChiudendoIMessaggi(Sub() lEsito = lUI.Persisti(True, True))
            Assert.True(lEsito = SqlRisultato.srOk, String.Join("; ", lMessaggi))
        Next
        Return lCondominio
    End Function

    ''' <summary>The text of every page of a PDF, as PdfPig reads it.</summary>
    Friend Shared Function TestoPdf(pFile As String) As String
        ' Using releases the PDF once its text is read, so the file is not kept open.
        Using lPdf As UglyToad.PdfPig.PdfDocument = UglyToad.PdfPig.PdfDocument.Open(pFile)
            ' Pages are joined with a line feed. Text split across two pages is therefore not
            ' found by Contains as a single phrase.
            Return String.Join(vbLf, lPdf.GetPages().Select(Function(p) p.Text))
        End Using
    End Function

    Friend Shared Function NuovaCartella() As String
        ' Each call yields a fresh folder, named from a GUID in "N" form (32 hex digits, no
        ' dashes). Nothing here deletes it afterwards.
        Dim lCartella As String = Path.Combine(Path.GetTempPath(), "tallerio_stampe_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(lCartella)
        Return lCartella
    End Function

    ''' <summary>
    ''' Runs pAzione while closing every message box it shows (pressing its first button); returns the texts of the
    ''' boxes closed.
    ''' </summary>
    Friend Shared Function ChiudendoIMessaggi(pAzione As Action) As List(Of String)
        Dim lTesti As New List(Of String)
        ' A Windows.Forms.Timer raises Tick on the thread's message loop. A message box shown by
        ' pAzione runs its own modal loop, so the Tick fires inside it and closes the box within
        ' about 200 ms.
        Using lTimer As New Windows.Forms.Timer
            lTimer.Interval = 200
            AddHandler lTimer.Tick, Sub()
                                        For Each lForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                            ' Matched by type name, because the box's form type is
                                            ' not public.
                                            If lForm.GetType.Name = "MessageBoxForm" Then
                                                ' The text is every private instance String field of
                                                ' the box, read by reflection and joined with
                                                ' spaces. Callers therefore check it with Contains,
                                                ' not equality.
                                                lTesti.Add(String.Join(" ", lForm.GetType.GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                                                                       Where(Function(f) f.FieldType Is GetType(String)).Select(Function(f) CStr(f.GetValue(lForm)))))
                                                ' Closing ends the box's modal loop, and control
                                                ' returns to the code inside pAzione that showed it.
                                                lForm.Close()
                                            End If
                                        Next
                                    End Sub
            ' Started before pAzione so the first box is caught. The Using block disposes the
            ' timer even when pAzione throws.
            lTimer.Start()
            pAzione()
            lTimer.Stop()
        End Using
        Return lTesti
    End Function

    ''' <summary>The circulars' form as the menu opens it, which on showing fills subject and text and presses Anteprima.</summary>
    Private Class CircolareDiProva
        Inherits frmStampeCircolari

        ''' <summary>
        ''' Set before Mostra, through With, and read in OnShown.
        ''' </summary>
        Public Oggetto As String
        Public Testo As String

        ''' <summary>
        ''' Exposes the form's protected report so a test can reach it.
        ''' </summary>
        Public ReadOnly Property Report As CrystalDecisions.CrystalReports.Engine.ReportDocument
            Get
                Return mReport
            End Get
        End Property

        ''' <summary>
        ''' The print options the preview filled; the tests export and split from these.
        ''' </summary>
        Public ReadOnly Property Opzioni As COpzioniStampa
            Get
                Return mOpzioniStampa
            End Get
        End Property

        ''' <summary>
        ''' The base runs first, so the option panel's controls exist before they are filled.
        ''' </summary>
        Protected Overrides Sub OnShown(e As EventArgs)
            MyBase.OnShown(e)
            ' Only the TextBoxes placed directly in pnlOpzioni are searched. The first single-line
            ' one takes the subject and the first multiline one takes the text.
            Dim lTesti = pnlOpzioni.Controls.OfType(Of TextBox)().ToList()
            lTesti.First(Function(t) Not t.Multiline).Text = Oggetto
            lTesti.First(Function(t) t.Multiline).Text = Testo
            ' Clicking the form's AcceptButton runs the preview, which opens a frmCRViewer.
            CType(Me.AcceptButton, Button).PerformClick()
        End Sub
    End Class

    <Fact>
    Public Sub LaCircolareAiCondominiFinisceNelPdfESiDivideInUnFilePerCondomino()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' "CIR" plus six hex characters of a new GUID, so condominium codes from repeated runs do
        ' not collide in the shared archive.
        Dim lCondominio As CCondominio = CondominioConProprietari("CIR" & Guid.NewGuid.ToString("N").Substring(0, 6), "Rossi Mario", "Bianchi Anna", "Verdi Luca")
        Dim lCartella As String = NuovaCartella()

        ' Stampe > Circolari postali, with the condominium's owners as recipients.
        Dim lForm As New CircolareDiProva With {.Oggetto = "Pulizia scale", .Testo = "Lunedì 12 verranno pulite le scale."}
        ' (Run from the test assembly's shadow copy, the postal country codes file is not found: that warning is closed.)
        ChiudendoIMessaggi(Sub() lForm.Mostra(lCondominio, Nothing, lCondominio.GetAnagraficheFiltrate(False, Nothing)))
        ' The preview leaves viewers open. They are closed so later scans of Application.OpenForms
        ' do not find them, and ToList copies the list before Close changes it.
        For Each lViewer As frmCRViewer In Application.OpenForms.OfType(Of frmCRViewer).ToList()
            lViewer.Close()
        Next

        ' Export to PDF as frmCRPrint_Esporta does, then its personal files.
        Dim lFile As String = Path.Combine(lCartella, "Circolare.pdf")
        ' The export reads the report held in the options the preview filled.
        Assert.True(CR_EsportaReportSuDisco(lFile, False, ExportFormatType.PortableDocFormat, lForm.Opzioni))
        ' After a successful export, FileEsportati holds exactly the one path just written.
        Assert.Equal({lFile}, lForm.Opzioni.FileEsportati.ToArray())
        Dim lTesto As String = TestoPdf(lFile)
        ' The single PDF must hold the subject, the text and every owner's name.
        For Each lAtteso As String In {"Pulizia scale", "Lunedì 12 verranno pulite le scale.", "Rossi Mario", "Bianchi Anna", "Verdi Luca"}
            Assert.Contains(lAtteso, lTesto)
        Next

        ' The service as frmCRPrint_Esporta.CreaPDFService makes it from the print's options.
        Dim lServizio As New CPdfService() With {.TieniSeparatiCondomini = lForm.Opzioni.EsportaPDFSeparandoCondomini}
        ' On failure, the service's log texts become the assertion's message.
        Assert.True(lServizio.ElaboraFile(lFile, "", False, "", False), String.Join("; ", lServizio.Log.Select(Function(m) m.Testo)))
        Dim lDocumenti = lServizio.Risultato_DocumentiTutti.ToList()
        ' Three documents: one for each of the three owners.
        Assert.Equal(3, lDocumenti.Count)
        For Each lNome As String In {"Rossi Mario", "Bianchi Anna", "Verdi Luca"}
            ' Single requires exactly one created file whose name contains the owner's name. None
            ' or two fail the test.
            Dim lDoc As CPdfServiceDocument = lDocumenti.Single(Function(d) d.NomeFileCreato.Contains(lNome))
            Assert.Equal(lNome, lDoc.Anagrafica.RagioneSociale)
            Dim lTestoDoc As String = TestoPdf(lDoc.NomeFileCreato)
            Assert.Contains(lNome, lTestoDoc)
            Assert.Contains("Pulizia scale", lTestoDoc)
            ' A recipient's file must not carry any other owner's name, which proves the letter
            ' was split.
            For Each lAltro As String In {"Rossi Mario", "Bianchi Anna", "Verdi Luca"}.Where(Function(n) n <> lNome)
                Assert.DoesNotContain(lAltro, lTestoDoc)
            Next
        Next
    End Sub

    ''' <summary>
    ''' An owner's payment of pImporto into a bank account of the condominium's year, as an entry of the year kept in
    ''' memory (with Ids of its own, as the lists read them), with the administrator of the year.
    ''' </summary>
    Private Shared Function Versamento(pCondominio As CCondominio, pPersona As CAnagrafica, pUI As CUnitàImmobiliare, pImporto As Decimal, pData As Date) As CRegistrazioneContabile_Pagamento
        ' Nothing built here is saved. Each object gets its own Id, from 9101 to 9111, so lists
        ' that match by Id can tell them apart.
        Dim lAmministratore As New CAmministratore
        lAmministratore.SetId(9101)
        Dim lPersonaAmministratore As New CAnagrafica With {.RagioneSociale = "Neri Paolo"}
        ' The administrator's postal address, filled on the address the person already holds for
        ' that type.
        lPersonaAmministratore.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale).Indirizzo = "Corso Francia 5"
        lPersonaAmministratore.SetId(9102)
        lAmministratore.LinkAnagrafica = lPersonaAmministratore
        ' The year is taken from pData, so the payment always falls within its own year.
        Dim lEsercizio As CEsercizio = AnagraficaTests.EsercizioInMemoria(pData.Year)
        lEsercizio.SetId(9103)
        lEsercizio.LinkCondominio = pCondominio
        lEsercizio.LinkAmministratore = lAmministratore
        ' The bank type is the entry of the global TipiBanca catalogue whose "Valore" is
        ' eTB_Banca's integer as text.
        Dim lBanca As New CBanca With {.Nome = "Banca del Borgo", .LinkTipo = MainDB.TrovaCollezioneGlobale("TipiBanca").TrovaIlPrimoDalValoreDelCampo("Valore", CStr(CInt(eTipoBanca.eTB_Banca)))}
        lBanca.SetId(9104)
        Dim lFiliale As New CFiliale With {.Nome = "Agenzia 3", .LinkBanca = lBanca}
        lFiliale.SetId(9105)
        ' The chain account → branch → bank, then account ↔ condominium ↔ year. The payment
        ' reaches the bank and IBAN only through LinkContoEsercizio.
        Dim lConto As New CContoCorrente With {.IBAN = "IT60X0542811101000000123456", .LinkFiliale = lFiliale}
        lConto.SetId(9106)
        Dim lContoCondominio As New CPonteCondominioConto With {.LinkCondominio = pCondominio, .LinkConto = lConto}
        lContoCondominio.SetId(9107)
        Dim lContoEsercizio As New CPonteEsercizioConto With {.LinkEsercizio = lEsercizio, .LinkContoCondominio = lContoCondominio}
        lContoEsercizio.SetId(9108)

        ' Given a database manager but never persisted.
        Dim lIncasso As New CRegistrazioneContabile
        lIncasso.GestoreDb = MainDB
        lIncasso.LinkEsercizio = lEsercizio
        lIncasso.LinkAnagraficaIncasso = pPersona
        lIncasso.Numero = 17
        lIncasso.Data = pData
        lIncasso.Descrizione = "Rata di gennaio"
        lIncasso.SetId(9111)
        ' The quota ties the person to the unit within the year. The detail row below carries the
        ' amount against it.
        Dim lQuota As New CQuotaPersona
        lQuota.SetId(9109)
        lQuota.LinkEsercizio = lEsercizio
        lQuota.LinkUI = pUI
        lQuota.LinkAnagrafica = pPersona
        Dim lRiga As CRegistrazioneContabile_Dettaglio = lIncasso.Dettagli.AggiungiNuovo()
        lRiga.LinkQuota = lQuota
        lRiga.Importo = pImporto
        ' The payment is added to the entry's list and also linked back to the entry and the year.
        Dim lPagamento As CRegistrazioneContabile_Pagamento = lIncasso.Pagamenti.AggiungiNuovo()
        lPagamento.SetId(9110)
        lPagamento.LinkRegistrazioneContabile = lIncasso
        lPagamento.LinkEsercizio = lEsercizio
        lPagamento.LinkContoEsercizio = lContoEsercizio
        lPagamento.Data = pData
        ' The payment type "Bonifico", with code "BON", comes from CatalogoGlobale_Crea.
        lPagamento.LinkTipoPagamento = CatalogoGlobale_Crea("TipiPagamento", "Bonifico", "Bonifico", True, Nothing, False, False, "BON")
        lPagamento.Importo = pImporto
        ' Row, payment and entry carry the same amount, so every total the receipt may read
        ' agrees.
        lIncasso.Importo = pImporto
        Return lPagamento
    End Function

    ''' <summary>The Versamento of pCondominio's first owner for the first unit of its first stairway.</summary>
    Private Shared Function VersamentoDelPrimoProprietario(pCondominio As CCondominio, pImporto As Decimal, pData As Date) As CRegistrazioneContabile_Pagamento
        ' The first owner in GetAnagraficheFiltrate's order. A condominium with no owners makes
        ' this index fail.
        Dim lPersona As CAnagrafica = CType(pCondominio.GetAnagraficheFiltrate(False, Nothing)(0), CAnagrafica)
        ' The first unit of the first staircase of the first building. For a single-owner
        ' condominium, that is the owner's own unit.
        Dim lUI As CUnitàImmobiliare = CType(CType(CType(pCondominio.Edifici(0), CEdificio).Scale(0), CScala).UnitàImmobiliari(0), CUnitàImmobiliare)
        Return Versamento(pCondominio, lPersona, lUI, pImporto, pData)
    End Function

    <Fact>
    Public Sub LaRicevutaDiUnVersamentoRiportaChiHaPagatoQuantoEDove()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCondominio As CCondominio = CondominioConProprietari("RIC" & Guid.NewGuid.ToString("N").Substring(0, 6), "Gialli Sara")
        Dim lPagamenti As New CPerCollection(GetType(CRegistrazioneContabile_Pagamento))
        ' A list holding a single payment of 250.50.
        lPagamenti.AggiungiNuovo(VersamentoDelPrimoProprietario(lCondominio, 250.5D, New Date(2031, 1, 15)), -1, Nothing, True, Nothing, True)
        Dim lReport As New rptRicevutaVersamento
        ' Receipt options from the studio's Id and the condominium, with no year and the given
        ' title.
        Dim lOpzioni As COpzioniStampa = Stampa_InizializzaOpzioni(lReport, MainInstaller.AnagraficaStudio.Id, lCondominio, Nothing, "RICEVUTA DI VERSAMENTO")

        ' Printed at once, as the entry's print asks: the standard receipt goes to the viewer.
        ChiudendoIMessaggi(Sub() Call New frmOS_RicevutaVersamento().Mostra("RICEVUTA", lOpzioni, lPagamenti, True))
        For Each lViewer As frmCRViewer In Application.OpenForms.OfType(Of frmCRViewer).ToList()
            lViewer.Close()
        Next

        Dim lFile As String = Path.Combine(NuovaCartella(), "Ricevuta.pdf")
        Assert.True(CR_EsportaReportSuDisco(lFile, False, ExportFormatType.PortableDocFormat, lOpzioni))
        Dim lTesto As String = TestoPdf(lFile)
        ' The receipt shows the amount with a decimal comma ("250,50") and in words with the cents
        ' after a slash. It also shows the date as dd/MM/yyyy, the description, the account's
        ' IBAN, the bank's name and the year's administrator.
        For Each lAtteso As String In {"Gialli Sara", "250,50", "duecentocinquanta/50", "15/01/2031", "Rata di gennaio", "IT60X0542811101000000123456", "Banca del Borgo", "Neri Paolo"}
            Assert.Contains(lAtteso, lTesto)
        Next
    End Sub

    ''' <summary>The receipt's options form, printing at once, for one payment of pCondominio's first owner.</summary>
    Private Sub StampaRicevuta(pCondominio As CCondominio, pOpzioni As COpzioniStampa)
        Dim lPagamenti As New CPerCollection(GetType(CRegistrazioneContabile_Pagamento))
        ' Always a payment of 80 by the first owner. The caller chooses only the condominium and
        ' the options.
        lPagamenti.AggiungiNuovo(VersamentoDelPrimoProprietario(pCondominio, 80D, New Date(2031, 2, 15)), -1, Nothing, True, Nothing, True)
        ChiudendoIMessaggi(Sub() Call New frmOS_RicevutaVersamento().Mostra("RICEVUTA", pOpzioni, lPagamenti, True))
        For Each lViewer As frmCRViewer In Application.OpenForms.OfType(Of frmCRViewer).ToList()
            lViewer.Close()
        Next
    End Sub

    <Fact>
    Public Sub LaRicevutaRiportaIlCondominioDelVersamento()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCodice As String = "RIC" & Guid.NewGuid.ToString("N").Substring(0, 6)
        Dim lCondominio As CCondominio = CondominioConProprietari(lCodice, "Rosa Anna")
        Using lForm As New frmOS_RicevutaVersamento
            ' Builds the receipt row for the payment without printing.
            Dim lRicevuta As CCR_Item2 = lForm.InizializzaRicevuta(VersamentoDelPrimoProprietario(lCondominio, 80D, New Date(2031, 2, 15)), 1, Nothing)
            ' Testo7 is "code - name". For code "RICabc123" that gives "RICabc123 - Condominio
            ' RICabc123", since CondominioConProprietari names the condominium "Condominio " &
            ' code.
            Assert.Equal(lCodice & " - Condominio " & lCodice, lRicevuta.Testo7)
        End Using
    End Sub

    <Fact>
    Public Sub UnaRicevutaSenzaDettagliDopoUnaConIDettagliTornaAlCarattereNormale()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCondominio As CCondominio = CondominioConProprietari("RIC" & Guid.NewGuid.ToString("N").Substring(0, 6), "Viola Ugo")
        Dim lOpzioni As COpzioniStampa = Stampa_InizializzaOpzioni(New rptRicevutaVersamento, MainInstaller.AnagraficaStudio.Id, lCondominio, Nothing, "RICEVUTA DI VERSAMENTO")

        ' The details are offered only with the units' references hidden.
        lOpzioni.TrovaParametroPerNomeProprietà("p_NascondiRiferimentiUI", True, False, True).ValoreStringa = True
        lOpzioni.TrovaParametroPerNomeProprietà("p_DettagliRegistrazione", True, False, True).ValoreStringa = True
        ' The print sets the text-12 size parameter itself. After a receipt with details it reads
        ' "9".
        StampaRicevuta(lCondominio, lOpzioni)
        Assert.Equal("9", lOpzioni.TrovaParametroPerNomeProprietà("p_DimensioneCarattereTesto12", False, Nothing, False).ValoreStringa)

        ' The same options object is reused, so the second print starts from the value the first
        ' one left.
        lOpzioni.TrovaParametroPerNomeProprietà("p_DettagliRegistrazione", True, False, True).ValoreStringa = False
        StampaRicevuta(lCondominio, lOpzioni)
        ' With details off again, the size must return to "12", not stay at 9.
        Assert.Equal("12", lOpzioni.TrovaParametroPerNomeProprietà("p_DimensioneCarattereTesto12", False, Nothing, False).ValoreStringa)
    End Sub

    ''' <summary>The statement's options form, which on showing presses OK (the statement goes to the viewer) and closes.</summary>
    Private Class SchedaPersonaleDiProva
        Inherits frmOS_SchedaPersonaleRendiconto

        Protected Overrides Sub OnShown(e As EventArgs)
            MyBase.OnShown(e)
            ' Controls.Find searches all children. The first match is clicked, and a form without
            ' cmdOK makes the index fail.
            CType(Me.Controls.Find("cmdOK", True)(0), Button).PerformClick()
            ' Closed right after OK, so Mostra returns once the statement is in the viewer.
            Me.Close()
        End Sub
    End Class

    <Fact>
    Public Sub LaSchedaPersonaleRiportaIVersamentiDelCondominoNelPdf()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCondominio As CCondominio = CondominioConProprietari("SCH" & Guid.NewGuid.ToString("N").Substring(0, 6), "Blu Carla")
        Dim lPersona As CAnagrafica = CType(lCondominio.GetAnagraficheFiltrate(False, Nothing)(0), CAnagrafica)
        Dim lUI As CUnitàImmobiliare = CType(CType(CType(lCondominio.Edifici(0), CEdificio).Scale(0), CScala).UnitàImmobiliari(0), CUnitàImmobiliare)
        ' Unlike the receipt's in-memory year, the year, quota and entry here are saved, each
        ' checked for srOk.
        Dim lEsercizio As CEsercizio = AnagraficaTests.EsercizioInMemoria(2032)
        lEsercizio.LinkCondominio = lCondominio
        Assert.Equal(SqlRisultato.srOk, lEsercizio.Persisti(True, False))
        ' Added to the year's quota list, then linked and saved on its own.
        Dim lQuota As CQuotaPersona = lEsercizio.QuotePersona.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
        lQuota.LinkEsercizio = lEsercizio
        lQuota.LinkUI = lUI
        lQuota.LinkAnagrafica = lPersona
        lQuota.LinkTipoRuolo = AnagraficaTests.Ruolo("PR", "Proprietario")
        lQuota.Percentuale = 100
        Assert.Equal(SqlRisultato.srOk, lQuota.Persisti(True, False))
        Dim lIncasso As New CRegistrazioneContabile
        lIncasso.GestoreDb = MainDB
        lIncasso.LinkEsercizio = lEsercizio
        ' The entry type is the TipiRegistrazione entry whose "Valore" is eTRC_Incasso's integer
        ' as text.
        lIncasso.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", CStr(CInt(eTipoRegistrazioneContabile.eTRC_Incasso)))
        lIncasso.Data = New Date(2032, 3, 10)
        lIncasso.Descrizione = "Versamento prima rata"
        Dim lRiga As CRegistrazioneContabile_Dettaglio = lIncasso.Dettagli.AggiungiNuovo()
        lRiga.LinkQuota = lQuota
        lRiga.Importo = 321.45D
        ' The entry's amount matches its only row, 321.45.
        lIncasso.Importo = 321.45D
        Assert.Equal(SqlRisultato.srOk, lIncasso.Persisti(True, False))

        ' The owner's statement of the year, as its options form prints it for the owner's quota.
        Dim lReport As New rptSchedaPersonaleRendiconto
        Dim lOpzioni As COpzioniStampa = Stampa_InizializzaOpzioni(lReport, MainInstaller.AnagraficaStudio.Id, lCondominio, lEsercizio, "SCHEDA PERSONALE")
        ' Without the year's allocated expenses (their allocation is the accounting's, CEsercizio.CreaRipartoConsuntivo): the
        ' owner's payments only.
        lOpzioni.TrovaParametroPerNomeProprietà("p_SpeseCondominiali", True, True, True).ValoreStringa = CStr(False)
        ' The owner and quota collections each hold one item, so the statement covers this owner's
        ' quota alone.
        Dim lAnagrafiche As New CPerCollection(GetType(CAnagrafica))
        lAnagrafiche.AggiungiNuovo(lPersona, -1, Nothing, True, Nothing, True)
        Dim lQuote As New CPerCollection(GetType(CQuotaPersona))
        lQuote.AggiungiNuovo(lQuota, -1, Nothing, True, Nothing, True)
        ChiudendoIMessaggi(Sub() Call New SchedaPersonaleDiProva().Mostra(lOpzioni, lReport, lEsercizio, lAnagrafiche, lQuote))
        For Each lViewer As frmCRViewer In Application.OpenForms.OfType(Of frmCRViewer).ToList()
            lViewer.Close()
        Next

        Dim lFile As String = Path.Combine(NuovaCartella(), "Scheda.pdf")
        Assert.True(CR_EsportaReportSuDisco(lFile, False, ExportFormatType.PortableDocFormat, lOpzioni))
        Dim lTesto As String = TestoPdf(lFile)
        ' The amount appears with a decimal comma and the date as dd/MM/yyyy.
        For Each lAtteso As String In {"Blu Carla", "Versamento prima rata", "321,45", "10/03/2032"}
            Assert.Contains(lAtteso, lTesto)
        Next
    End Sub

    ''' <summary>
    ''' The export form as the viewer opens it, which on showing presses Ctrl+M (the Outlook button appears), then the
    ''' button, answering the subject and text it asks and closing its report of messages; then closes.
    ''' </summary>
    Private Class EsportaConOutlookDiProva
        Inherits frmCRPrint_Esporta

        ''' <summary>
        ''' Answers for the subject and text dialogs, filled through With before Mostra.
        ''' </summary>
        Public Oggetto As String
        Public Testo As String
        ''' <summary>
        ''' The cmdOutlook button's Visible state before and after Ctrl+M: two entries per run.
        ''' </summary>
        Public PulsanteVisibile As New List(Of Boolean)
        ''' <summary>
        ''' The type name and caption of every new window seen, used as the failure message when the
        ''' mail count is wrong.
        ''' </summary>
        Public Finestre As New List(Of String)

        Protected Overrides Sub OnShown(e As EventArgs)
            MyBase.OnShown(e)
            ' BeginInvoke defers Invia until OnShown has returned and the form is running in its
            ' message loop.
            Me.BeginInvoke(New Action(AddressOf Invia))
        End Sub

        Private Sub Invia()
            Dim lPulsante As Button = CType(Me.Controls.Find("cmdOutlook", True)(0), Button)
            PulsanteVisibile.Add(lPulsante.Visible)
            ' OnKeyUp is called directly with Ctrl+M rather than through a real key press.
            Me.OnKeyUp(New KeyEventArgs(Keys.Control Or Keys.M))
            PulsanteVisibile.Add(lPulsante.Visible)
            ' A snapshot of the forms open before the send, so the Tick handles only windows the
            ' send opens.
            Dim lGiàAperti = Application.OpenForms.Cast(Of Form).ToList()
            Using lTimer As New Timer With {.Interval = 200}
                AddHandler lTimer.Tick, Sub()
                                            ' Tag marks a window once it is handled. A window
                                            ' whose close or OK has not finished by the next tick
                                            ' is therefore not handled twice.
                                            For Each lForm As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) Not lGiàAperti.Contains(f) AndAlso f.Visible AndAlso f.Tag Is Nothing).ToList()
                                                lForm.Tag = "visto"
                                                Finestre.Add(lForm.GetType.Name & ": " & lForm.Text)
                                                If TypeOf lForm Is frmChiediTesto Then
                                                    ' The same dialog type is asked for both answers. A
                                                    ' multiline first TextBox gets Testo, otherwise it
                                                    ' gets Oggetto.
                                                    Dim lTesto As TextBox = MaschereGenerateTests.Discendenti(lForm).OfType(Of TextBox).First()
                                                    lTesto.Text = If(lTesto.Multiline, Testo, Oggetto)
                                                    Dim lOK As Button = CType(lForm.AcceptButton, Button)
                                                    ' The click is posted to the dialog so the Tick
                                                    ' handler returns before the dialog's modal loop
                                                    ' ends.
                                                    lForm.BeginInvoke(New Action(Sub() lOK.PerformClick()))
                                                Else
                                                    lForm.Close()
                                                End If
                                            Next
                                        End Sub
                lTimer.Start()
                ' The send runs synchronously, and the timer's Tick fires inside the modal loops
                ' of the dialogs it opens.
                lPulsante.PerformClick()
            End Using
            ' Closing the form ends Mostra once the send has returned.
            Me.Close()
        End Sub
    End Class

    <Fact>
    Public Sub LaCircolareInviataConOutlookDaUnMessaggioPerCondominoColSuoPdf()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCodice As String = "OUT" & Guid.NewGuid.ToString("N").Substring(0, 6)
        ' Each name contains the code, so it is unique to this run and searchable in the mail.
        Dim lCondominio As CCondominio = CondominioConProprietari(lCodice, "Rosa Elena " & lCodice, "Marrone Ugo " & lCodice)
        ' Each owner with an e-mail address (Archivi > Anagrafiche, Recapiti).
        Dim lIndirizzi As New Dictionary(Of String, String)
        For Each lPersona As CAnagrafica In lCondominio.GetAnagraficheFiltrate(False, Nothing)
            Dim lRecapito As CRecapito = CType(lPersona.Recapiti.AggiungiNuovo(), CRecapito)
            lRecapito.LinkTipoRecapito = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "email")
            lRecapito.ValoreVoce = lPersona.RagioneSociale.Split(" "c)(0).ToLower & "." & lCodice.ToLower & "@example.org"
            Assert.Equal(SqlRisultato.srOk, lPersona.Persisti(True, True))
            ' Name → address, used to pair each mail with its owner.
            lIndirizzi.Add(lPersona.RagioneSociale, lRecapito.ValoreVoce)
        Next
        Dim lForm As New CircolareDiProva With {.Oggetto = "Assemblea ordinaria", .Testo = "L'assemblea si terrà il 20 marzo."}
        ChiudendoIMessaggi(Sub() lForm.Mostra(lCondominio, Nothing, lCondominio.GetAnagraficheFiltrate(False, Nothing)))
        For Each lViewer As frmCRViewer In Application.OpenForms.OfType(Of frmCRViewer).ToList()
            lViewer.Close()
        Next

        ' The viewer's export form, its Outlook send (the stand-in writes each mail as an .eml file).
        Dim lCartella As String = NuovaCartella()
        ' The previous value is kept and restored in Finally, so later tests see the variable
        ' unchanged even when Mostra throws.
        Dim lPrima As String = Environment.GetEnvironmentVariable("TALLERIO_OUTLOOK_DIR")
        Environment.SetEnvironmentVariable("TALLERIO_OUTLOOK_DIR", lCartella)
        Dim lEsporta As New EsportaConOutlookDiProva With {.Oggetto = "Convocazione " & lCodice, .Testo = "In allegato la circolare."}
        Try
            Dim lOpzioni As New CPerCollection(GetType(COpzioniStampa))
            ' A one-item list holding the circular's options.
            lOpzioni.Add(lForm.Opzioni)
            lEsporta.Mostra("CIRCOLARE", lOpzioni)
        Finally
            Environment.SetEnvironmentVariable("TALLERIO_OUTLOOK_DIR", lPrima)
        End Try

        ' Hidden before Ctrl+M, shown after it.
        Assert.Equal({False, True}, lEsporta.PulsanteVisibile.ToArray())
        Dim lMessaggi As String() = Directory.GetFiles(lCartella, "*.eml")
        ' Two messages: one per owner.
        Assert.True(lMessaggi.Length = 2, String.Join("; ", lEsporta.Finestre))
        For Each lCoppia In lIndirizzi
            ' The mail is found by its exact "To:" header line ending in CRLF. Single requires
            ' exactly one such mail.
            Dim lMessaggio As String = Assert.Single(lMessaggi.Select(Function(f) File.ReadAllText(f)).Where(Function(t) t.Contains("To: " & lCoppia.Value & vbCrLf)))
            ' The subject is expected as a UTF-8 Base64 encoded word: "=?utf-8?B?" + Base64 of the
            ' text + "?=".
            Assert.Contains("Subject: =?utf-8?B?" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Convocazione " & lCodice)) & "?=", lMessaggio)
            ' One attachment: the owner's own letter.
            Dim lParti As String() = lMessaggio.Split({"Content-Disposition: attachment; filename="}, StringSplitOptions.None)
            Assert.Equal(2, lParti.Length)
            ' The filename runs to the end of its header line and must contain the owner's name.
            Assert.Contains(lCoppia.Key, lParti(1).Substring(0, lParti(1).IndexOf(vbCrLf)))
            ' The Base64 body starts after the blank line that ends the part's headers: 4
            ' characters for CRLF CRLF.
            Dim lBase64 As String = lParti(1).Substring(lParti(1).IndexOf(vbCrLf & vbCrLf) + 4)
            ' Base64 never contains "-", so the first "--" is the boundary that ends the body.
            lBase64 = lBase64.Substring(0, lBase64.IndexOf("--"))
            Dim lPdf As String = Path.Combine(lCartella, lCoppia.Key & ".pdf")
            ' The decoded PDF is written beside the mails, named after the owner, then read back.
            File.WriteAllBytes(lPdf, Convert.FromBase64String(lBase64))
            Dim lTesto As String = TestoPdf(lPdf)
            Assert.Contains(lCoppia.Key, lTesto)
            Assert.Contains("L'assemblea si terrà il 20 marzo.", lTesto)
            ' The other owner, the only other key of two, must be absent from this owner's letter.
            Assert.DoesNotContain(lIndirizzi.Keys.Single(Function(k) k <> lCoppia.Key), lTesto)
        Next
    End Sub

    <Fact>
    Public Sub UnEsportazioneInUnaCartellaNonScrivibileERiferitaENonRegistraFile()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lReport As New rptLetteraCircolare
        Dim lOpzioni As COpzioniStampa = Stampa_InizializzaOpzioni(lReport, MainInstaller.AnagraficaStudio.Id, Nothing, Nothing, "CIRCOLARE")
        ' The report's "anagrafiche" table gets a single record. There is no condominium or year.
        lReport.Database.Tables("anagrafiche").SetDataSource(New List(Of CCR_Anagrafica) From {New CCR_Anagrafica With {.RagioneSociale = "Rossi Mario"}})
        ' /proc takes no new files, not even from root.
        Dim lFile As String = "/proc/tallerio_" & Guid.NewGuid.ToString("N") & "/Circolare.pdf"
        ' Starts True, so the assertion proves the export itself returned False.
        Dim lEsito As Boolean = True

        ' The export reports its failure in a message box, which is closed and captured here.
        Dim lMessaggi As List(Of String) = ChiudendoIMessaggi(Sub() lEsito = CR_EsportaReportSuDisco(lFile, False, ExportFormatType.PortableDocFormat, lOpzioni))

        Assert.False(lEsito)
        ' A failed export adds no path to FileEsportati.
        Assert.Empty(lOpzioni.FileEsportati)
        ' Exactly one box: the error.
        Dim lMessaggio As String = Assert.Single(lMessaggi)
        Assert.Contains("Errore nell'esportazione del report", lMessaggio)
        Assert.Contains("Verificare che il file non sia stato esportato in precedenza", lMessaggio)
        ' The message names the path that failed.
        Assert.Contains(lFile, lMessaggio)
    End Sub

End Class
