Imports System.IO

''' <summary>
''' The telematic flows: e-invoices read from FatturaPA XML and signed P7M files, matched to their supplier and
''' posted as expenses; utility invoice flows; bank flows (transfers, F24, MAV, reporting of collections, PagoPA). The
''' per-service licence checks stay in force and the program runs in demo: each job is called from behind its check.
''' </summary>
<Collection("Archivio")>
Public Class FlussiTests

    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    Private Shared Function CartellaProva() As String
        Dim lCartella As String = Path.Combine(Path.GetTempPath(), "tallerio_flussi_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(lCartella)
        Return lCartella
    End Function

    ''' <summary>A FatturaPA invoice (one body) from the supplier to the condominium, for pImponibile + 22% VAT.</summary>
    Friend Shared Function XMLFatturaPA(pPIVAFornitore As String, pFornitore As String, pCFCondominio As String, pNumero As String, pData As Date,
                                        pImponibile As Decimal, pDescrizione As String, Optional pIBAN As String = "IT60X0542811101000000123456") As String
        Dim lIva As Decimal = Math.Round(pImponibile * 0.22D, 2)
        Dim lInv = Globalization.CultureInfo.InvariantCulture
        Return "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf &
            "<p:FatturaElettronica versione=""FPR12"" xmlns:p=""http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2"">" &
            "<FatturaElettronicaHeader>" &
            "<DatiTrasmissione><IdTrasmittente><IdPaese>IT</IdPaese><IdCodice>" & pPIVAFornitore & "</IdCodice></IdTrasmittente><ProgressivoInvio>" & pNumero.Replace("/", "") & "</ProgressivoInvio><FormatoTrasmissione>FPR12</FormatoTrasmissione><CodiceDestinatario>0000000</CodiceDestinatario></DatiTrasmissione>" &
            "<CedentePrestatore><DatiAnagrafici><IdFiscaleIVA><IdPaese>IT</IdPaese><IdCodice>" & pPIVAFornitore & "</IdCodice></IdFiscaleIVA><CodiceFiscale>" & pPIVAFornitore & "</CodiceFiscale>" &
            "<Anagrafica><Denominazione>" & pFornitore & "</Denominazione></Anagrafica><RegimeFiscale>RF01</RegimeFiscale></DatiAnagrafici>" &
            "<Sede><Indirizzo>Via Milano 5</Indirizzo><CAP>20100</CAP><Comune>Milano</Comune><Provincia>MI</Provincia><Nazione>IT</Nazione></Sede></CedentePrestatore>" &
            "<CessionarioCommittente><DatiAnagrafici><CodiceFiscale>" & pCFCondominio & "</CodiceFiscale><Anagrafica><Denominazione>Condominio prova</Denominazione></Anagrafica></DatiAnagrafici>" &
            "<Sede><Indirizzo>Via Roma 1</Indirizzo><CAP>20100</CAP><Comune>Milano</Comune><Provincia>MI</Provincia><Nazione>IT</Nazione></Sede></CessionarioCommittente>" &
            "</FatturaElettronicaHeader>" &
            "<FatturaElettronicaBody><DatiGenerali><DatiGeneraliDocumento><TipoDocumento>TD01</TipoDocumento><Divisa>EUR</Divisa><Data>" & pData.ToString("yyyy-MM-dd") & "</Data>" &
            "<Numero>" & pNumero & "</Numero><ImportoTotaleDocumento>" & (pImponibile + lIva).ToString("0.00", lInv) & "</ImportoTotaleDocumento></DatiGeneraliDocumento></DatiGenerali>" &
            "<DatiBeniServizi><DettaglioLinee><NumeroLinea>1</NumeroLinea><Descrizione>" & pDescrizione & "</Descrizione><Quantita>1.00</Quantita><PrezzoUnitario>" & pImponibile.ToString("0.00", lInv) & "</PrezzoUnitario>" &
            "<PrezzoTotale>" & pImponibile.ToString("0.00", lInv) & "</PrezzoTotale><AliquotaIVA>22.00</AliquotaIVA></DettaglioLinee>" &
            "<DatiRiepilogo><AliquotaIVA>22.00</AliquotaIVA><ImponibileImporto>" & pImponibile.ToString("0.00", lInv) & "</ImponibileImporto><Imposta>" & lIva.ToString("0.00", lInv) & "</Imposta><EsigibilitaIVA>I</EsigibilitaIVA></DatiRiepilogo></DatiBeniServizi>" &
            "<DatiPagamento><CondizioniPagamento>TP02</CondizioniPagamento><DettaglioPagamento><ModalitaPagamento>MP05</ModalitaPagamento><DataScadenzaPagamento>" & pData.AddDays(30).ToString("yyyy-MM-dd") & "</DataScadenzaPagamento>" &
            "<ImportoPagamento>" & (pImponibile + lIva).ToString("0.00", lInv) & "</ImportoPagamento><IBAN>" & pIBAN & "</IBAN></DettaglioPagamento></DatiPagamento>" &
            "</FatturaElettronicaBody></p:FatturaElettronica>"
    End Function

    ''' <summary>Signs pXml as CMS (DER, content attached) with a self-made certificate, through openssl, as the supplier's signing tool makes a .p7m.</summary>
    Friend Shared Function FirmaP7M(pXml As String, pCartella As String) As String
        Dim lChiave As String = Path.Combine(pCartella, "firma.key")
        Dim lCert As String = Path.Combine(pCartella, "firma.pem")
        Dim lP7M As String = pXml & ".p7m"
        Esegui("openssl", "req -x509 -newkey rsa:2048 -nodes -days 2 -subj ""/CN=Firma di prova"" -keyout """ & lChiave & """ -out """ & lCert & """")
        Esegui("openssl", "cms -sign -binary -nodetach -outform DER -in """ & pXml & """ -signer """ & lCert & """ -inkey """ & lChiave & """ -out """ & lP7M & """")
        Return lP7M
    End Function

    Private Shared Sub Esegui(pProgramma As String, pArgomenti As String)
        Dim lInfo As New ProcessStartInfo(pProgramma, pArgomenti) With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True}
        Using lProc As Process = Process.Start(lInfo)
            Dim lErr As String = lProc.StandardError.ReadToEnd()
            lProc.StandardOutput.ReadToEnd()
            lProc.WaitForExit()
            Assert.True(lProc.ExitCode = 0, pProgramma & " " & pArgomenti & ": " & lErr)
        End Using
    End Sub

    Friend Shared Function NuovoFornitore(pRagioneSociale As String, pPIVA As String) As CAnagrafica
        Dim lFornitore As New CAnagrafica
        lFornitore.GestoreDb = MainDB
        lFornitore.RagioneSociale = pRagioneSociale
        lFornitore.PartitaIva = pPIVA
        lFornitore.CodiceFiscale = pPIVA
        lFornitore.Fornitore = True
        Assert.Equal(SqlRisultato.srOk, lFornitore.Persisti(True, False))
        Return lFornitore
    End Function

    Friend Shared Function NuovoCondominio(pCodice As String, pCF As String, pAnno As Integer) As CEsercizio
        Dim lCondominio As New CCondominio
        lCondominio.GestoreDb = MainDB
        lCondominio.Nome = "Condominio " & pCodice
        lCondominio.Codice = pCodice
        lCondominio.CodiceFiscale = pCF
        Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, False))
        Dim lEsercizio As CEsercizio = AnagraficaTests.EsercizioInMemoria(pAnno)
        lEsercizio.LinkCondominio = lCondominio
        lEsercizio.Attivo = True
        lEsercizio.LinkTipo = CatalogoGlobale_Crea("TipiEsercizi", "ORD", "Ordinario", True, Nothing, True, False, "ORD")
        Assert.Equal(SqlRisultato.srOk, lEsercizio.Persisti(True, False))
        Return lEsercizio
    End Function

    Private Shared Function NuovoConto(pABI As String, pCAB As String, pNumero As String, pIBAN As String, pIntestatario As String) As CContoCorrente
        Dim lBanca As New CBanca
        lBanca.GestoreDb = MainDB
        lBanca.Nome = "Banca " & pABI
        lBanca.ABI = pABI
        Assert.Equal(SqlRisultato.srOk, lBanca.Persisti(True, False))
        Dim lFiliale As New CFiliale
        lFiliale.GestoreDb = MainDB
        lFiliale.Nome = "Filiale " & pCAB
        lFiliale.CAB = pCAB
        lFiliale.LinkBanca = lBanca
        Dim lConto As New CContoCorrente
        lConto.GestoreDb = MainDB
        lConto.Numero = pNumero
        lConto.IBAN = pIBAN
        lConto.IntestatoA = pIntestatario
        lConto.LinkFiliale = lFiliale
        Return lConto
    End Function

    ''' <summary>
    ''' A flow of payments with one CBI transfer order: pCodice's condominium (year 2046) pays from its account invoice
    ''' pNumeroFattura of supplier pFornitore, to the supplier's account; disposition 10 filled from the payment by RecuperaDati.
    ''' </summary>
    Private Function BonificoAFornitore(pCodice As String, pCodiceFiscale As String, pFornitore As String, pNumeroFattura As String, pImporto As Decimal, pDescrizione As String) As CFlussoPagamento
        Dim lEsercizio As CEsercizio = NuovoCondominio(pCodice, pCodiceFiscale, 2046)
        Dim lFornitore As CAnagrafica = NuovoFornitore(pFornitore, "09876543217")
        ' The condominium's account at bank 03069 and the supplier's at bank 05428.
        Dim lContoCondominio As CContoCorrente = NuovoConto("03069", "01600", "000012345678", "IT40S0306901600000012345678", "Condominio " & pCodice)
        Dim lPonteCondominio As New CPonteCondominioConto
        lPonteCondominio.LinkCondominio = lEsercizio.LinkCondominio
        lPonteCondominio.LinkConto = lContoCondominio
        Dim lPonteEsercizio As New CPonteEsercizioConto
        lPonteEsercizio.LinkEsercizio = lEsercizio
        lPonteEsercizio.LinkContoCondominio = lPonteCondominio
        Dim lContoFornitore As New CPonteAnagraficaConto
        lContoFornitore.LinkAnagrafica = lFornitore
        lContoFornitore.LinkConto = NuovoConto("05428", "11101", "000000123456", "IT60X0542811101000000123456", pFornitore)
        Dim lFattura As New CFattura
        lFattura.GestoreDb = MainDB
        lFattura.LinkAnagrafica = lFornitore
        lFattura.LinkContoCorrente = lContoFornitore
        lFattura.Numero = pNumeroFattura
        Dim lPagamento As New CRegistrazioneContabile_Pagamento
        lPagamento.GestoreDb = MainDB
        lPagamento.LinkEsercizio = lEsercizio
        lPagamento.LinkContoEsercizio = lPonteEsercizio
        lPagamento.Importo = pImporto
        lPagamento.DataScadenza = Today.AddDays(20)
        lPagamento.Descrizione = pDescrizione
        Dim lFlusso As New CFlussoPagamento
        lFlusso.GestoreDb = MainDB
        Dim lTipo As New CCatalogo
        lTipo.Valore = "BON"
        lFlusso.LinkTipo = lTipo
        Dim lDistinta As CDisposizionePagamento = lFlusso.Disposizioni.AggiungiNuovo()
        lDistinta.LinkFlusso = lFlusso
        lDistinta.Mittente = "A1B2C"
        lDistinta.LinkBanca = lContoCondominio.LinkFiliale.LinkBanca
        lDistinta.DataCreazione = New Date(2046, 5, 4)
        Dim lD10 As CDisposizione10 = lDistinta.Disposizioni10.AggiungiNuovo()
        lD10.LinkDisposizione = lDistinta
        Assert.True(lD10.RecuperaDati(1, lPagamento, lFattura))
        Return lFlusso
    End Function

    ''' <summary>
    ''' Transfers: a supplier's invoice paid from the condominium's account becomes a CBI transfer order (flow of
    ''' payments, order to the bank, disposition 10 filled from the payment by RecuperaDati) and the CBI text the flow
    ''' writes to its file: PC header, records 10-70 of the disposition, EF footer, every record 120 characters.
    ''' </summary>
    <Fact>
    Public Sub UnPagamentoAFornitoreDiventaUnBonificoCBIConIRecordDelTracciato()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lFlusso As CFlussoPagamento = BonificoAFornitore("BO1", "90012345683", "Idraulica Verdi Snc", "77", 1234.56D, "Riparazione colonna acqua")

        Dim lRighe As String() = lFlusso.CreaTesto().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim lTesto As String = String.Join(vbLf, lRighe)
        Assert.Equal({" PC", " 10", " 16", " 17", " 20", " 30", " 40", " 50", " 70", " EF"}, lRighe.Select(Function(r) r.Substring(0, 3)).ToArray())
        Assert.All(lRighe, Sub(r) Assert.True(r.Length = 120, r.Length & ": " & r))
        ' Header: sender (SIA) and receiving bank (ABI); the order: causal 48000, amount in cents, sign, ordering and
        ' beneficiary bank coordinates; the IBANs in 16 (orderer) and 17 (beneficiary).
        Assert.Equal(" PCA1B2C03069040546", lRighe(0).Substring(0, 19))
        Assert.Equal("48000" & "0000000123456" & "+", lRighe(1).Substring(28, 19))
        Assert.Equal("0306901600000012345678" & "0542811101000000123456", lRighe(1).Substring(47, 44))
        Assert.Contains("IT40S0306901600000012345678", lRighe(2))
        Assert.Contains("IT60X0542811101000000123456", lRighe(3))
        Assert.Contains("IDRAULICA VERDI SNC", lRighe(5).ToUpper)
        ' Footer: one disposition, 0 negative, 1,234.56 positive, 10 records.
        Assert.Equal("0000001" & "000000000000000" & "000000000123456" & "0000010", lRighe(9).Substring(45, 44))
    End Sub

    ''' <summary>
    ''' Transfers > Crea file with the name typed in the save dialog in upper case: "Bonifici.XML" still writes the CBI
    ''' file as Bonifici.txt, and "Bonifici.TXT" keeps the CBI text, the SEPA file (on by default) going beside it as .xml.
    ''' </summary>
    <Fact>
    Public Sub IlFileCBIColNomeInMaiuscoloNonLoSovrascriveIlSEPA()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lFlusso As CFlussoPagamento = BonificoAFornitore("BO2", "90012345725", "Idraulica Blu Snc", "78", 100D, "Riparazione")

        For Each lNome As String In {"Bonifici.XML", "Bonifici.TXT"}
            Dim lCartella As String = CartellaProva()
            ' The save dialog answered as the user does: the name typed, then Save; any message closed with OK.
            Using lTimer As New System.Windows.Forms.Timer With {.Interval = 200}
                AddHandler lTimer.Tick, Sub()
                                            For Each lForm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
                                                If Not lForm.Modal Then Continue For
                                                Dim lCampo As Reflection.FieldInfo = lForm.GetType.GetField("owner", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                                Dim lDialogo As System.Windows.Forms.FileDialog = If(lCampo Is Nothing, Nothing, TryCast(lCampo.GetValue(lForm), System.Windows.Forms.FileDialog))
                                                If lDialogo Is Nothing Then
                                                    lForm.DialogResult = System.Windows.Forms.DialogResult.OK
                                                    Continue For
                                                End If
                                                Dim lTipoDialogo As Type = GetType(System.Windows.Forms.FileDialog)
                                                CType(lTipoDialogo.GetField("fileNameComboBox", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lDialogo), System.Windows.Forms.ComboBox).Text = Path.Combine(lCartella, lNome)
                                                CType(lTipoDialogo.GetField("openSaveButton", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lDialogo), System.Windows.Forms.Button).PerformClick()
                                            Next
                                        End Sub
                lTimer.Start()
                lFlusso.CreaFile("", Nothing, lCartella, False)
            End Using

            Dim lCBI As String = Path.Combine(lCartella, If(lNome = "Bonifici.XML", "Bonifici.txt", lNome))
            Assert.True(File.Exists(lCBI), lNome & ": " & String.Join(", ", Directory.GetFiles(lCartella)))
            Assert.StartsWith(" PC", File.ReadAllText(lCBI))
            Assert.True(File.Exists(Path.Combine(lCartella, "Bonifici.xml")), lNome & ": " & String.Join(", ", Directory.GetFiles(lCartella)))
        Next
    End Sub

    ''' <summary>
    ''' Answers the program's modal windows while a job runs, as the user would: a question with pRispostaDomande (Yes or
    ''' No), any other window (message list, settings list) with OK. The titles and texts seen are kept in Viste.
    ''' </summary>
    Private NotInheritable Class RispostaFinestre
        Implements IDisposable
        Private ReadOnly fTimer As New System.Windows.Forms.Timer With {.Interval = 150}
        Public ReadOnly Viste As New List(Of String)
        Private ReadOnly fPremuti As New HashSet(Of System.Windows.Forms.Form)
        ''' <param name="pPulsante">A window with a button of this text has that button pressed instead.</param>
        Public Sub New(pRispostaDomande As System.Windows.Forms.DialogResult, Optional pPulsante As String = Nothing)
            AddHandler fTimer.Tick, Sub()
                                        For Each lForm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
                                            If Not lForm.Modal Then Continue For
                                            Viste.Add(lForm.Text & ": " & String.Join(" ", Testi(lForm.Controls)))
                                            Dim lPulsante As System.Windows.Forms.Button = Pulsante(lForm.Controls, pPulsante)
                                            If lPulsante IsNot Nothing Then
                                                ' Pressed once: the job it starts may open other windows meanwhile.
                                                If fPremuti.Add(lForm) Then lForm.BeginInvoke(New Action(AddressOf lPulsante.PerformClick))
                                                Continue For
                                            End If
                                            Dim lDomanda As Boolean = lForm.Controls.Cast(Of System.Windows.Forms.Control).Any(Function(c) TypeOf c Is System.Windows.Forms.Button AndAlso (c.Text.Replace("&", "") = "Sì" OrElse c.Text.Replace("&", "") = "Yes"))
                                            lForm.DialogResult = If(lDomanda, pRispostaDomande, System.Windows.Forms.DialogResult.OK)
                                        Next
                                    End Sub
            fTimer.Start()
        End Sub
        Private Shared Function Pulsante(pControlli As System.Windows.Forms.Control.ControlCollection, pTesto As String) As System.Windows.Forms.Button
            If pTesto Is Nothing Then Return Nothing
            For Each c As System.Windows.Forms.Control In pControlli
                If TypeOf c Is System.Windows.Forms.Button AndAlso c.Visible AndAlso c.Text = pTesto Then Return CType(c, System.Windows.Forms.Button)
                Dim lDentro As System.Windows.Forms.Button = Pulsante(c.Controls, pTesto)
                If lDentro IsNot Nothing Then Return lDentro
            Next
            Return Nothing
        End Function
        ''' <summary>The texts of the controls, inner ones and list rows included.</summary>
        Private Shared Function Testi(pControlli As System.Windows.Forms.Control.ControlCollection) As IEnumerable(Of String)
            Dim lRis As New List(Of String)
            For Each c As System.Windows.Forms.Control In pControlli
                lRis.Add(c.Text)
                If TypeOf c Is System.Windows.Forms.ListView Then
                    For Each lRiga As System.Windows.Forms.ListViewItem In CType(c, System.Windows.Forms.ListView).Items
                        lRis.AddRange(lRiga.SubItems.Cast(Of System.Windows.Forms.ListViewItem.ListViewSubItem).Select(Function(si) si.Text))
                    Next
                End If
                lRis.AddRange(Testi(c.Controls))
            Next
            Return lRis.Where(Function(t) t <> "")
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
            fTimer.Stop()
            fTimer.Dispose()
        End Sub
    End Class

    Private Shared Function FileFlussoGenerico(pCartella As String, ParamArray pRighe() As String) As String
        Dim lFile As String = Path.Combine(pCartella, "flusso_" & Guid.NewGuid.ToString("N").Substring(0, 6) & ".csv")
        File.WriteAllText(lFile, "Codice;Condominio;CF condominio;Data;Numero;Descrizione;Non imponibile;Imponibile;Rit. prev.;IVA;Netto;Rit. acc.;Totale;Dal;Al;PDF;Pagamento" & vbCrLf &
                          String.Join(vbCrLf, pRighe) & vbCrLf)
        Return lFile
    End Function

    ''' <summary>
    ''' Generic utility flow (mnuFlussoFattureGenerico): a supplier's CSV with two invoices for the condominium is
    ''' read (ImportaFile), each row finds its rule by its flow code, and the confirmed settings post them as expenses
    ''' (Contabilizza). The supplier is the one the user picks in VerificaRequisitiFlusso.
    ''' </summary>
    <Fact>
    Public Sub UnFlussoDiFattureDiUnFornitoreSiImportaESiContabilizza()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEsercizio As CEsercizio = NuovoCondominio("UT1", "90012345717", 2047)
        Dim lFornitore As CAnagrafica = NuovoFornitore("Luce e Gas Spa", "01122334459")
        NuovaRegola(lEsercizio, "Luce scale", "POD-IT001E1234")
        Dim lFile As String = FileFlussoGenerico(CartellaProva(),
            "POD-IT001E1234;Condominio UT1;90012345717;15/02/2047;L-101;Luce scale gennaio;0,00;100,00;0,00;10,00;110,00;0,00;110,00;01/01/2047;31/01/2047;;",
            "POD-IT001E1234;Condominio UT1;90012345717;15/03/2047;L-102;Luce scale febbraio;0,00;50,50;0,00;5,05;55,55;0,00;55,55;01/02/2047;28/02/2047;;")

        Dim lFlusso As New CFlussoFatture
        lFlusso.CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.SingoloFornitore
        lFlusso.LinkFornitore = lFornitore
        Using lRisposte As New RispostaFinestre(System.Windows.Forms.DialogResult.Yes)
            Assert.True(lFlusso.ImportaFile(Nothing, lFile), String.Join(" | ", lFlusso.Log.Select(Function(m) m.Gruppo & ": " & m.Testo)))
            Assert.Equal(2, lFlusso.Dettagli.Count)
            Assert.True(lFlusso.Contabilizza(), String.Join(" | ", lFlusso.Log.Select(Function(m) m.Testo)) & " / " & String.Join(" | ", lRisposte.Viste))
        End Using
        Dim lImporti = MainDB.LeggiDaSqlConParametri("SELECT string_agg(importo::text, ';' ORDER BY importo) FROM registrazionicontabili WHERE id_esercizio = @p0", lEsercizio.Id)
        Assert.Equal("55.55;110.00", CStr(lImporti))
    End Sub

    ''' <summary>
    ''' A flow file with faults is reported row by row as ImportaFile groups them: the condominium of an unknown fiscal
    ''' code, the code without a rule, the invoice already posted; with some rows still good the user is asked whether to
    ''' go on, and No stops before posting. Nothing is posted.
    ''' </summary>
    <Fact>
    Public Sub UnFlussoConRigheErrateSiSegnalaRigaPerRigaENonSiContabilizza()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEsercizio As CEsercizio = NuovoCondominio("UT2", "80012345676", 2048)
        Dim lFornitore As CAnagrafica = NuovoFornitore("Acqua Chiara Spa", "02233445564")
        NuovaRegola(lEsercizio, "Acqua", "ACQ-77")
        Dim lFile As String = FileFlussoGenerico(CartellaProva(),
            "ACQ-77;Condominio UT2;80012345676;10/04/2048;A-1;Acqua marzo;0,00;80,00;0,00;8,00;88,00;0,00;88,00;01/03/2048;31/03/2048;;",
            "ACQ-77;Condominio sconosciuto;11111111115;10/04/2048;A-2;Acqua marzo;0,00;10,00;0,00;1,00;11,00;0,00;11,00;01/03/2048;31/03/2048;;",
            "ACQ-99;Condominio UT2;80012345676;10/04/2048;A-3;Acqua box;0,00;20,00;0,00;2,00;22,00;0,00;22,00;01/03/2048;31/03/2048;;")

        Dim lFlusso As New CFlussoFatture
        lFlusso.CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.SingoloFornitore
        lFlusso.LinkFornitore = lFornitore
        Using lRisposte As New RispostaFinestre(System.Windows.Forms.DialogResult.No)
            Assert.False(lFlusso.ImportaFile(Nothing, lFile))
            ' The list of the rows, then the question whether to go on with the good ones.
            Assert.Equal(2, lRisposte.Viste.Count)
            Assert.StartsWith("FLUSSO FATTURE Acqua Chiara Spa", lRisposte.Viste(0))
        End Using
        Dim lRighe = lFlusso.Log.Select(Function(m) m.Gruppo & ": " & m.Testo).ToList()
        Assert.Contains("Documenti pronti per la registrazione: Condominio UT2 - codice ACQ-77 - Acqua marzo", lRighe)
        Assert.Contains("Condomini non trovati: C.F. 11111111115 - Condominio sconosciuto: non presente in archivio", lRighe)
        Assert.Contains("Documenti che necessitano di intervento manuale per essere elaborati: Condominio UT2 - codice ACQ-99: in data 10/04/2048 impossibile selezionare una regola di ripartizione", lRighe)
        Assert.Equal(0, CInt(MainDB.LeggiDaSqlConParametri("SELECT count(*) FROM registrazionicontabili WHERE id_esercizio = @p0", lEsercizio.Id)))
    End Sub

    ''' <summary>
    ''' A supplier's flow is read byte by byte: a plus sign followed by letters in a row ("Luce+Gas") stays as written.
    ''' </summary>
    <Fact>
    Public Sub UnPiuNellaDescrizioneDelFlussoDiFattureRestaComeScritto()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEsercizio As CEsercizio = NuovoCondominio("UT3", "90012345725", 2047)
        Dim lFornitore As CAnagrafica = NuovoFornitore("Energia Spa", "01122334475")
        NuovaRegola(lEsercizio, "Luce e gas", "POD-IT002E5678")
        Dim lFile As String = FileFlussoGenerico(CartellaProva(),
            "POD-IT002E5678;Condominio UT3;90012345725;15/02/2047;LG-1;Luce+Gas scale gennaio;0,00;100,00;0,00;10,00;110,00;0,00;110,00;01/01/2047;31/01/2047;;")

        Dim lFlusso As New CFlussoFatture
        lFlusso.CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.SingoloFornitore
        lFlusso.LinkFornitore = lFornitore
        Using lRisposte As New RispostaFinestre(System.Windows.Forms.DialogResult.No)
            lFlusso.ImportaFile(Nothing, lFile)
        End Using
        Assert.Equal("Luce+Gas scale gennaio", CType(Assert.Single(lFlusso.Dettagli), CFlussoFatture_Dettaglio).Descrizione)
    End Sub

    ''' <summary>
    ''' The P7M unwrap (OPENSSL_Decodifica, through the system's openssl): a signed DER file gives back the signed XML,
    ''' named after it without the .p7m; a signed file sent as base64 text is decoded first and unwrapped the same way;
    ''' a file that is no signed data is refused with the code's message and no XML.
    ''' </summary>
    <Fact>
    Public Sub UnFileP7MSiSbustaAncheInBase64EUnFileNonFirmatoSiRifiuta()
        Dim lCartella As String = CartellaProva()
        Dim lXml As String = Path.Combine(lCartella, "IT03456789019_A1.xml")
        Dim lTesto As String = XMLFatturaPA("03456789019", "Giardini Srl", "91012345673", "G-5", New Date(2049, 6, 1), 40D, "Potatura")
        File.WriteAllText(lXml, lTesto)
        Dim lP7M As String = FirmaP7M(lXml, lCartella)
        File.Delete(lXml)

        Dim lUscita As String = ""
        Dim lErrore As String = ""
        Assert.True(OPENSSL_Decodifica(lP7M, lUscita, lErrore), lErrore)
        Assert.Equal(lXml, lUscita)
        Assert.Equal(lTesto, File.ReadAllText(lUscita))

        Dim lBase64 As String = Path.Combine(lCartella, "IT03456789019_A2.xml.p7m")
        File.WriteAllText(lBase64, Convert.ToBase64String(File.ReadAllBytes(lP7M), Base64FormattingOptions.InsertLineBreaks))
        Dim lUscita64 As String = Path.Combine(lCartella, "A2.xml")
        Assert.True(OPENSSL_Decodifica(lBase64, lUscita64, lErrore), lErrore)
        Assert.Equal(lTesto, File.ReadAllText(lUscita64))

        Dim lFalso As String = Path.Combine(lCartella, "falso.xml.p7m")
        File.WriteAllText(lFalso, "non è un file firmato")
        Dim lUscitaFalso As String = Path.Combine(lCartella, "falso.xml")
        Assert.False(OPENSSL_Decodifica(lFalso, lUscitaFalso, lErrore))
        Assert.Equal("Openssl - impossibile creare il file " & lUscitaFalso & ", operazione annullata", lErrore)
        Assert.False(File.Exists(lUscitaFalso) AndAlso New FileInfo(lUscitaFalso).Length > 0)
    End Sub

    ''' <summary>
    ''' Invoice-to-supplier matching as the manual import does it (ScaricaFornitoriDisponibili, GetFornitoriGeCo): a
    ''' supplier whose fiscal code differs from the VAT number is still found by the VAT number alone; a VAT number of no
    ''' supplier asks the user to name the supplier (only suppliers count, not other people); one held by two suppliers is
    ''' reported as duplicated.
    ''' </summary>
    <Fact>
    Public Sub LaFatturaSiAbbinaAlFornitorePerPartitaIVAESegnalaFornitoriMancantiODoppi()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCartella As String = CartellaProva()
        Dim lConCF As CAnagrafica = NuovoFornitore("Elettrica Blu Srl", "04567890126")
        lConCF.CodiceFiscale = "92012345671"
        Assert.Equal(SqlRisultato.srOk, lConCF.Persisti(True, False))
        Dim lNonFornitore As New CAnagrafica
        lNonFornitore.GestoreDb = MainDB
        lNonFornitore.RagioneSociale = "Pulizie Rapide Srl"
        lNonFornitore.PartitaIva = "05678901231"
        lNonFornitore.CodiceFiscale = "05678901231"
        Assert.Equal(SqlRisultato.srOk, lNonFornitore.Persisti(True, False))
        NuovoFornitore("Vernici Uno Srl", "91012345673")
        NuovoFornitore("Vernici Uno Srl (sede 2)", "91012345673")
        Dim lFile As New List(Of String)
        For Each f In {("04567890126", "Elettrica Blu Srl"), ("05678901231", "Pulizie Rapide Srl"), ("91012345673", "Vernici Uno Srl")}
            Dim lXml As String = Path.Combine(lCartella, "IT" & f.Item1 & "_1.xml")
            File.WriteAllText(lXml, XMLFatturaPA(f.Item1, f.Item2, "90012345675", "1", New Date(2049, 2, 1), 10D, "Intervento"))
            lFile.Add(lXml)
        Next

        Dim lGestore As New CFattureTelematiche_FatturazioneElettronica
        lGestore.AggiungiFilesManuale(lFile)
        Assert.True(lGestore.ScaricaFornitoriDisponibili(Nothing, Nothing, "Verifica fornitori"))

        Dim lTrovato As CFattureTelematiche_Fornitore = Assert.Single(lGestore.FornitoriDisponibili.Cast(Of CFattureTelematiche_Fornitore))
        Assert.Equal(lConCF.Id, lTrovato.LinkAnagrafica.Id)
        Dim lLog = lGestore.LOG.Select(Function(m) m.Testo).ToList()
        Assert.Contains("Indicare il fornitore che rappresenta Pulizie Rapide Srl", lLog)
        Assert.Contains(" - Necessario fornitore con C.F. 05678901231 - P.IVA 05678901231 o con P.IVA 05678901231", lLog)
        Assert.Contains("Sono presenti più fornitori con C.F. 91012345673 - P.IVA 91012345673 o con C.F. 91012345673 / P.IVA 91012345673", lLog)
    End Sub

    ''' <summary>
    ''' PagoPA, through the launcher: the request for the state of the PagoPA slips goes over the pipe to the
    ''' launcher (its stand-in), and its answer comes back to the user in the PagoPA summary; the stand-in grants no
    ''' licensed service, so the answer is the refusal and nothing is updated.
    ''' </summary>
    <Fact>
    Public Sub LaRichiestaDelloStatoPagoPAVaAlLauncherETornaLaSuaRisposta()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lNomePipe As String = "TalleRioTest_" & Guid.NewGuid.ToString("N")
        Dim lIdClient As Guid = Guid.NewGuid
        Using lLauncher As New StandIn("Launcher", "--NPName " & lNomePipe & " --NPClientID " & lIdClient.ToString)
            Try
                Assert.True(NP_RichiediDatiServer(lNomePipe, lIdClient.ToString).Result)
                Using lRisposte As New RispostaFinestre(System.Windows.Forms.DialogResult.No)
                    Assert.False(PagoPA_AggiornaStatoDisposizioni(Now, False))
                    Dim lVista As String = Assert.Single(lRisposte.Viste)
                    Assert.Contains("Servizio non disponibile", lVista)
                End Using
            Finally
                If gMainNamedPipes IsNot Nothing Then gMainNamedPipes.Chiudi()
                gMainNamedPipes = Nothing
                gLauncherConnesso = False
            End Try
        End Using
    End Sub

    ''' <summary>A CBI record of 120 characters: the text padded with spaces.</summary>
    Private Shared Function Record(pTesto As String) As String
        Return pTesto.PadRight(120)
    End Function

    ''' <summary>
    ''' Bank reporting (Flussi telematici > Rendicontazione RH, CFlussoTelematicoRendicontazioneRH): a movement report is read back
    ''' into its group and movements, each movement with the payment code of its 63 ID1 record (the slip's barcode);
    ''' a file whose lines break the record sequence is refused at the line that breaks it, and one that does not start
    ''' with its header is refused at its first line, with the messages of the code.
    ''' </summary>
    <Fact>
    Public Sub LaRendicontazioneRHSiRileggeConICodiciDeiBollettiniEUnaRigaFuoriSequenzaSiSegnala()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCartella As String = CartellaProva()
        Dim lTesta As String = Record(" RHA1B2C03069150649RH0001")
        Dim lMov1 As String = Record(" 620000001001150649150649C000000012345" & "48")
        Dim lId1 As String = Record(" 630000001001ID1" & "000000000001234567")
        Dim lMov2 As String = Record(" 620000001002150649150649C000000067890" & "48")
        Dim lId2 As String = Record(" 630000001002ID1" & "000000000007654321")
        Dim lCoda As String = Record(" EFA1B2C03069150649RH0001")
        Dim lBuono As String = Path.Combine(lCartella, "rh_buono.txt")
        File.WriteAllText(lBuono, String.Join(vbCrLf, {lTesta, lMov1, lId1, Record(" 64000000100115064900000001234500"), lMov2, lId2, lCoda}) & vbCrLf)

        Using lRisposte As New RispostaFinestre(System.Windows.Forms.DialogResult.No)
            Dim lFlusso As New CFlussoTelematicoRendicontazioneRH
            Assert.True(lFlusso.ImportaFlusso(lBuono, False, False), String.Join(" | ", lFlusso.LOG.Select(Function(m) m.Testo)))
            Dim lGruppo As CFlussoTelematicoRendicontazioneRH_Gruppo = Assert.Single(lFlusso.Gruppi.Cast(Of CFlussoTelematicoRendicontazioneRH_Gruppo))
            Assert.Equal(lTesta, lGruppo.Testa)
            Assert.Equal(lCoda, lGruppo.Coda)
            Assert.Equal({"000000000001234567", "000000000007654321"},
                         lGruppo.Disposizioni.Cast(Of CFlussoTelematico_Disposizione).Select(Function(d) d.CodiceBollettino).ToArray())

            Dim lFuoriSequenza As String = Path.Combine(lCartella, "rh_sequenza.txt")
            Dim lEstranea As String = Record(" 99 riga estranea")
            File.WriteAllText(lFuoriSequenza, String.Join(vbCrLf, {lTesta, lEstranea, lMov1, lId1, lCoda}) & vbCrLf)
            Dim lErrato As New CFlussoTelematicoRendicontazioneRH
            Assert.False(lErrato.ImportaFlusso(lFuoriSequenza, False, False))
            Assert.Equal("Sequenza delle righe non corretta alla riga: " & lEstranea, Assert.Single(lErrato.LOG).Testo)

            Dim lSenzaTesta As String = Path.Combine(lCartella, "rh_senzatesta.txt")
            File.WriteAllText(lSenzaTesta, String.Join(vbCrLf, {lMov1, lId1, lCoda}) & vbCrLf)
            Dim lSenza As New CFlussoTelematicoRendicontazioneRH
            Assert.False(lSenza.ImportaFlusso(lSenzaTesta, False, False))
            Assert.Equal("Attesa una riga di testa (RH) e trovata la riga: " & lMov1, Assert.Single(lSenza.LOG).Testo)
            Assert.Empty(lRisposte.Viste)
        End Using
    End Sub

    ''' <summary>A rule of the year for the flow code, all on one expense item of a chapter of its own.</summary>
    Friend Shared Function NuovaRegola(pEsercizio As CEsercizio, pNome As String, pCodiceFlusso As String) As CRegolaDiRipartizione
        Dim lCapitolo As New CCapitolo
        lCapitolo.GestoreDb = MainDB
        lCapitolo.LinkEsercizio = pEsercizio
        lCapitolo.Nome = pNome
        lCapitolo.Codice = Txt_Tronca(pNome, 3)
        lCapitolo.UsaDateEsercizio = True
        Dim lTabella As CTabellaMillesimale = AnagraficaTests.NuovaTabella(pEsercizio)
        lTabella.IgnoraCalcoloTotali = True
        Assert.Equal(SqlRisultato.srOk, lTabella.Persisti(True, True))
        lCapitolo.LinkTabellaMillesimale = lTabella
        Assert.Equal(SqlRisultato.srOk, lCapitolo.Persisti(True, False))
        Dim lSottocapitolo As New CSottocapitolo
        lSottocapitolo.GestoreDb = MainDB
        lSottocapitolo.LinkCapitolo = lCapitolo
        lSottocapitolo.LinkEsercizio = pEsercizio
        lSottocapitolo.Descrizione = pNome
        lSottocapitolo.Codice = "1"
        Assert.Equal(SqlRisultato.srOk, lSottocapitolo.Persisti(True, False))
        Dim lRegola As New CRegolaDiRipartizione
        lRegola.GestoreDb = MainDB
        lRegola.Nome = pNome
        lRegola.CodiceFlusso = pCodiceFlusso
        lRegola.LinkEsercizio = pEsercizio
        Dim lDettaglio As CRegolaDiRipartizione_Dettaglio = lRegola.Dettagli.AggiungiNuovo()
        lDettaglio.LinkSottocapitolo = lSottocapitolo
        lDettaglio.Quota = 1
        lDettaglio.Descrizione = pNome
        Assert.Equal(SqlRisultato.srOk, lRegola.Persisti(True, True))
        pEsercizio.RegoleDiRipartizione.Ricarica(Nothing, True)
        Return lRegola
    End Function

    Private Shared Function TestoLog(pLog As List(Of CMessaggio)) As String
        Return String.Join(" | ", pLog.Select(Function(m) m.Testo))
    End Function

    ''' <summary>
    ''' Two FatturaPA invoices chosen by hand (frmMain's manual import through IAF_FatturaElettronica_ImportaFiles),
    ''' one of them signed as P7M, are read, matched to the supplier of the archive by VAT number and posted as expenses
    ''' of the condominium's year. The import starts after its licence check (Inizializza), as the program runs in demo.
    ''' </summary>
    <Fact>
    Public Sub DueFattureElettronicheUnaFirmataSiLegganoSiAbbinanoAlFornitoreESiRegistrano()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCartella As String = CartellaProva()
        Dim lFornitore As CAnagrafica = NuovoFornitore("Ascensori Rapidi Srl", "01234567897")
        Dim lEsercizio As CEsercizio = NuovoCondominio("EF1", "90012345675", 2045)
        NuovaRegola(lEsercizio, "Ascensore", "*ASCENSORE*")
        Dim lXml1 As String = Path.Combine(lCartella, "IT01234567897_00001.xml")
        File.WriteAllText(lXml1, XMLFatturaPA("01234567897", "Ascensori Rapidi Srl", "90012345675", "A/17", New Date(2045, 3, 10), 100D, "Manutenzione ascensore marzo"))
        Dim lXml2 As String = Path.Combine(lCartella, "IT01234567897_00002.xml")
        File.WriteAllText(lXml2, XMLFatturaPA("01234567897", "Ascensori Rapidi Srl", "90012345675", "A/18", New Date(2045, 4, 10), 250D, "Riparazione porta ascensore"))
        Dim lP7M As String = FirmaP7M(lXml2, lCartella)
        File.Delete(lXml2)

        Using lMain As New frmMain()
            Dim lGestori As CPerCollection = lMain.IAF_FatturaElettronica_ImportaFiles({lXml1, lP7M})
            Dim lGestore As CFattureTelematiche_FatturazioneElettronica = lGestori.Item(0)
            ' The payments the invoices call for are not posted as made (the studio's option "do not create payments").
            lGestore.LinkImpostazioniGlobali.NonCrearePagamenti = True
            ' ScaricaDatiDisponibili after Inizializza (the licence check).
            Assert.True(lGestore.PulisciCartellaLavoro())
            Assert.True(lGestore.ScaricaFornitoriDisponibili(Nothing, Nothing, "Verifica fornitori"), TestoLog(lGestore.LOG))
            Assert.True(lGestore.FornitoriDisponibili.Count = 1, TestoLog(lGestore.LOG))
            Dim lDisponibile As CFattureTelematiche_Fornitore = lGestore.FornitoriDisponibili.Item(0)
            Assert.True(lDisponibile.VerificaFornitoreGeCo(""), TestoLog(lGestore.LOG))
            Assert.Equal(lFornitore.Id, lDisponibile.LinkAnagrafica.Id)
            Assert.True(lGestore.ScaricaFattureDisponibili(lDisponibile, 1, ""), TestoLog(lGestore.LOG))
            Assert.True(lGestore.FattureDisponibili.Count = 2, TestoLog(lGestore.LOG))

            Dim lFatture = lGestore.FattureDisponibili.Cast(Of CFattureTelematiche_Fattura).OrderBy(Function(f) f.NumeroDocumento).ToList()
            Assert.Equal({"A/17", "A/18"}, lFatture.Select(Function(f) f.NumeroDocumento).ToArray())
            Assert.Equal({122D, 305D}, lFatture.Select(Function(f) CDec(f.ImportoTotale)).ToArray())
            ' The condominium by its fiscal code, the rule by the line description (flow code DESC).
            Assert.All(lFatture, Sub(f) Assert.Equal(eFattureTelematiche_Stato.NessunErrore, f.Stato))
            Assert.All(lFatture, Sub(f) Assert.Equal(lEsercizio.LinkCondominio.Id, f.LinkCondominio.Id))

            ' As IAF_Scarica goes on: the state of the documents (accepted), then the selection list
            ' (ApriSelezioneFattureDaElaborare) with both documents ticked, and its "Registra" posts them.
            Using lRisposte As New RispostaFinestre(System.Windows.Forms.DialogResult.Yes, "Registra")
                Assert.True(lGestore.MostraStatoFattureDisponibili(""))
                lGestore.ApriSelezioneFattureDaElaborare("", True)
                Assert.Contains(lRisposte.Viste, Function(v) v.StartsWith("Documenti da registrare: "))
            End Using
            Assert.All(lFatture, Sub(f) Assert.True(f.Seleziona))
            Dim lImporti = MainDB.LeggiDaSqlConParametri("SELECT string_agg(importo::text, ';' ORDER BY importo) FROM registrazionicontabili WHERE id_esercizio = @p0", lEsercizio.Id)
            Assert.Equal("122.00;305.00", CStr(lImporti))
        End Using
    End Sub

    ''' <summary>
    ''' A FatturaPA invoice whose VAT rate is written "22.00", as the format has it, read on an Italian system: the
    ''' invoice's rate is 22%, kept as the fraction 0.22.
    ''' </summary>
    <Fact>
    Public Sub LAliquotaIVAColPuntoDecimaleSiLeggeComePercentuale()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCartella As String = CartellaProva()
        NuovoFornitore("Giardini Verdi Srl", "07654321012")
        NuovoCondominio("EF3", "90023456784", 2045)
        Dim lXml As String = Path.Combine(lCartella, "IT07654321012_00001.xml")
        File.WriteAllText(lXml, XMLFatturaPA("07654321012", "Giardini Verdi Srl", "90023456784", "G/5", New Date(2045, 5, 10), 100D, "Potatura alberi"))

        Dim lGestore As New CFattureTelematiche_FatturazioneElettronica
        lGestore.AggiungiFilesManuale(New List(Of String) From {lXml})
        Assert.True(lGestore.ScaricaFornitoriDisponibili(Nothing, Nothing, "Verifica fornitori"), TestoLog(lGestore.LOG))
        Dim lDisponibile As CFattureTelematiche_Fornitore = Assert.Single(lGestore.FornitoriDisponibili.Cast(Of CFattureTelematiche_Fornitore))
        Assert.True(lDisponibile.VerificaFornitoreGeCo(""), TestoLog(lGestore.LOG))
        Assert.True(lGestore.ScaricaFattureDisponibili(lDisponibile, 1, ""), TestoLog(lGestore.LOG))
        Assert.Equal(0.22D, Assert.Single(lGestore.FattureDisponibili.Cast(Of CFattureTelematiche_Fattura)).PercentualeIVA)
    End Sub

    ''' <summary>
    ''' A condominium of year 2047 with one unit (interno 1) of 1000 millesimi owned by pProprietario, a budget of 720.00
    ''' and two instalments of 50% (1 March, 1 September); the first instalment is given back.
    ''' </summary>
    Friend Shared Function CondominoConDueRate(pCodice As String, pCF As String, pProprietario As String) As (Esercizio As CEsercizio, Anagrafica As CAnagrafica, Quota As CQuotaPersona, Gruppo As CGruppoRate, Rata As CRata)
        Dim lEsercizio As CEsercizio = NuovoCondominio(pCodice, pCF, 2047)
        Dim lCondominio As CCondominio = lEsercizio.LinkCondominio
        ' One unit of 1000 millesimi owned by the given owner, a budget of 720.00 and two instalments of 50%.
        Dim lTabella As CTabellaMillesimale = AnagraficaTests.NuovaTabella(lEsercizio)
        Assert.Equal(SqlRisultato.srOk, lTabella.Persisti(True, False))
        Dim lEdificio As New CEdificio With {.Nome = "Edificio " & pCodice, .LinkCondominio = lCondominio}
        lEdificio.GestoreDb = MainDB
        Assert.Equal(SqlRisultato.srOk, lEdificio.Persisti(True, False))
        Dim lScala As New CScala With {.Nome = "Scala " & pCodice, .LinkEdificio = lEdificio}
        lScala.GestoreDb = MainDB
        Assert.Equal(SqlRisultato.srOk, lScala.Persisti(True, False))
        Dim lVerdi As CAnagrafica = NuovoFornitore(pProprietario, "")
        Dim lUI As New CUnitàImmobiliare With {.Nome = "Int. 1", .Interno = "1", .AggiornaNome = False, .LinkScala = lScala}
        lUI.GestoreDb = MainDB
        Dim lPonte As CPonteQuotaUI = lUI.QuotePonte.AggiungiNuovo()
        lPonte.LinkAnagrafica = lVerdi
        lPonte.LinkTipoRuolo = AnagraficaTests.Ruolo("PR", "Proprietario")
        lPonte.Percentuale = 100
        lPonte.PercentualeCatastale = 100
        lPonte.DataInizio = New Date(2000, 1, 1)
        Assert.Equal(SqlRisultato.srOk, lUI.Persisti(True, True))
        AnagraficaTests.AggiungiMillesimi(lTabella, lUI, 1000.0, lEsercizio.DataInizio, lEsercizio.DataFine, "PR", 100)
        Assert.Equal(SqlRisultato.srOk, lTabella.Persisti(True, True))
        lEsercizio.ImportaQuotePersona(Nothing)
        Assert.Equal(SqlRisultato.srOk, lEsercizio.Persisti(True, True))
        Dim lQuota As CQuotaPersona = Assert.Single(lEsercizio.QuotePersona.Validi(True).Cast(Of CQuotaPersona))
        Dim lCapitolo As CCapitolo = lTabella.CreaCapitolo()
        lCapitolo.GestoreDb = MainDB
        Assert.Equal(SqlRisultato.srOk, lCapitolo.Persisti(True, False))
        Dim lSotto As CSottocapitolo = lCapitolo.Sottocapitoli.AggiungiNuovo()
        lSotto.LinkEsercizio = lEsercizio
        lSotto.LinkTabellaMillesimale = lTabella
        lSotto.Codice = "A01"
        lSotto.Descrizione = "Pulizia scale"
        lSotto.ImportoPreventivo = 720.0
        Assert.Equal(SqlRisultato.srOk, lCapitolo.Persisti(True, True))
        Dim lGruppo As New CGruppoRate
        lGruppo.GestoreDb = MainDB
        lGruppo.LinkEsercizio = lEsercizio
        For Each s In {(1, New Date(2047, 3, 1)), (2, New Date(2047, 9, 1))}
            Dim lScadenza As CGruppoRate_Scadenza = lGruppo.Scadenze.AggiungiNuovo()
            lScadenza.Tipo = eTipoScadenzaRata.eTSR_Normale
            lScadenza.Numero = s.Item1
            lScadenza.Data = s.Item2
            lScadenza.Percentuale = 50
            lScadenza.Causale = "Rata " & s.Item1
        Next
        lGruppo.CalcolaRate(Nothing, Nothing, eTipoSpalmaImportoSuRate.eTSISR_Equamente)
        Assert.Equal(SqlRisultato.srOk, lGruppo.Persisti(True, True))
        Dim lRata As CRata = lGruppo.GetRate(False).Cast(Of CRata).First(Function(r) r.Numero = 1)
        Return (lEsercizio, lVerdi, lQuota, lGruppo, lRata)
    End Function

    ''' <summary>
    ''' Bank reporting, collections of Freccia slips (Flussi telematici > Rendicontazione RH, "Incassa Freccia",
    ''' IncassaFreccia then IncassaBollettini): a ZT movement whose payment code is the code of a saved slip for an
    ''' owner's instalment becomes, once confirmed, the collection of that instalment; the instalment is then paid.
    ''' </summary>
    <Fact>
    Public Sub LaRendicontazioneRHDiUnBollettinoFrecciaIncassaLaRataDelBollettino()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCartella As String = CartellaProva()
        Dim lRate = CondominoConDueRate("RF1", "90012345691", "Verdi Luigi RF1")
        Dim lCondominio As CCondominio = lRate.Esercizio.LinkCondominio
        Dim lVerdi As CAnagrafica = lRate.Anagrafica
        Dim lQuota As CQuotaPersona = lRate.Quota
        Dim lGruppo As CGruppoRate = lRate.Gruppo
        Dim lRata As CRata = lRate.Rata
        ' The Freccia slip printed for the first instalment (360.00).
        Dim lCodice As String = "8864" & (Now.Ticks Mod 1000000).ToString("000000")
        Dim lBollettino As New CBarCodeRata
        lBollettino.GestoreDb = MainDB
        lBollettino.Inizializza(lVerdi, lCondominio, lRata.Importo, New Date(2047, 2, 20), Now, Nothing, Nothing, lCodice, lRata.Data, "Rata 1")
        Dim lRiga As CBarCodeRata_Dettaglio = lBollettino.Dettagli.AggiungiNuovo()
        lRiga.Inizializza(lGruppo, lQuota, lRata.Importo, lRata.Codice, lRata.Data, "Rata 1", lRata)
        Assert.Equal(SqlRisultato.srOk, lBollettino.Persisti(True, True))

        ' The condominium's account (bank 03104, branch 77001, SIA R7F1S), where the report comes from.
        Dim lConto As CContoCorrente = NuovoConto("03104", "77001", "000000770011", "IT15Q0310477001000000770011", "Condominio RF1")
        lConto.CodiceSIA = "R7F1S"
        Assert.Equal(SqlRisultato.srOk, lConto.LinkFiliale.Persisti(True, False))
        Assert.Equal(SqlRisultato.srOk, lConto.Persisti(True, False))
        Dim lContoCondominio As New CPonteCondominioConto With {.LinkCondominio = lCondominio, .LinkConto = lConto}
        lContoCondominio.GestoreDb = MainDB
        Assert.Equal(SqlRisultato.srOk, lContoCondominio.Persisti(True, False))
        ' The CBI causal of Freccia collections, as the installer's catalogue holds it (the test archive stops before it).
        CatalogoGlobale_Crea("CausaliCBI", "ZT", "Incasso bollettino Freccia", True, Nothing, True, False, "ZT")
        ' The bank's report: one credit of 360,00 with causal ZT, value and operation date 05/03/47, the slip's code.
        Dim lFile As String = Path.Combine(lCartella, "rh_freccia.txt")
        File.WriteAllText(lFile, String.Join(vbCrLf, {Record(" RH03104R7F1S050347RH0002"),
                                                      Record(" 610000001".PadRight(51) & "Q".PadRight(6) & "77001" & "000000770011"),
                                                      Record(" 620000001001050347050347C000000000360,00ZT"),
                                                      Record(" 630000001001ID1" & lCodice),
                                                      Record(" EF03104R7F1S050347RH0002")}) & vbCrLf)
        Using lRisposte As New RispostaFinestre(System.Windows.Forms.DialogResult.Yes)
            Dim lFlusso As New CFlussoTelematicoRendicontazioneRH
            Assert.True(lFlusso.ImportaFlusso(lFile, False, True), TestoLog(lFlusso.LOG))
            Dim lMovimenti As New CPerCollection(GetType(CFlussoTelematico_Disposizione))
            For Each lDisp As CFlussoTelematico_Disposizione In lFlusso.GetDisposizioni()
                lMovimenti.AggiungiNuovo(lDisp, -1, Nothing, True, Nothing, True)
            Next
            Assert.True(lFlusso.IncassaFreccia(lMovimenti), TestoLog(lFlusso.LOG) & " / " & String.Join(" / ", lRisposte.Viste))
        End Using
        Assert.Equal(360D, lRata.Versato)
    End Sub

    ''' <summary>
    ''' F24 telematic file (Modelli F24 telematici, CFlussoF24): the delegation of an F24 for withholdings paid from
    ''' the condominium's account is the CBI record 10 (taxpayer, date, balance in cents), one record 40/01 per tax line
    ''' (code, month, year, debit and credit in cents) and the record 50/01 of the debited account, 120 characters each;
    ''' the balance is the debits less the credits offset. For the revenue agency file the same delegation is one V
    ''' record of 1900 characters.
    ''' </summary>
    <Fact>
    Public Sub LaDelegaF24DiventaIRecordCBI1040E50ConIlSaldoInCentesimi()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCondominio As CCondominio = NuovoCondominio("F24", "90012345691", 2047).LinkCondominio
        ' The debited account, saved as the F24 window links it.
        Dim lConto As CContoCorrente = NuovoConto("05428", "11101", "000000123456", "IT60X0542811101000000123456", "Condominio F24")
        Assert.Equal(SqlRisultato.srOk, lConto.LinkFiliale.Persisti(True, False))
        Assert.Equal(SqlRisultato.srOk, lConto.Persisti(True, False))
        Dim lPonte As New CPonteCondominioConto With {.LinkCondominio = lCondominio, .LinkConto = lConto}
        lPonte.GestoreDb = MainDB
        Assert.Equal(SqlRisultato.srOk, lPonte.Persisti(True, False))
        Dim lF24 As New CF24 With {.LinkCondominio = lCondominio, .LinkPonteCC = lPonte, .DataVersamento = New Date(2047, 4, 16)}
        Dim lTributo As CCatalogo = CatalogoGlobale_Crea("CodiciTributoF24", "1040", "Ritenute su redditi di lavoro autonomo", True, Nothing, True, False, "1040")
        For Each r In {(200D, 0D), (0D, 50.5D)}
            Dim lRiga As CF24_Erario_Dettaglio = lF24.Erario.AggiungiNuovo()
            lRiga.LinkCodiceTributo = lTributo
            lRiga.MeseRiferimento = 3
            lRiga.AnnoRiferimento = 2047
            lRiga.ImportoVersato = r.Item1
            lRiga.ImportoCompensato = r.Item2
        Next

        lF24.GestoreDb = MainDB
        Assert.Equal(SqlRisultato.srOk, lF24.Persisti(True, True))

        Dim lDelega As New CDisposizione10_F24
        lDelega.NumeroProgressivo = 1
        Assert.True(lDelega.RecuperaDatiDaF24(lF24))
        Assert.Equal(149.5D, lDelega.GetSaldo())
        Dim lRighe As String() = lDelega.CreaTesto().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal({" 10", " 40", " 40", " 50"}, lRighe.Select(Function(r) r.Substring(0, 3)).ToArray())
        Assert.All(lRighe, Sub(r) Assert.True(r.Length = 120, r.Length & ": " & r))
        Assert.Equal("0000001" & "90012345691".PadRight(16) & "160447" & "000000000014950", lRighe(0).Substring(3, 44))
        Assert.Equal("0000001" & "01" & "1040" & "0003" & "2047" & "000000000020000" & "000000000000000", lRighe(1).Substring(3, 51))
        Assert.Equal("000000000000000" & "000000000005050", lRighe(2).Substring(24, 30))
        Assert.Contains("0542811101000000123456", lRighe(3))

        Dim lErrore As String = ""
        Dim lProgressivo As Integer = 1
        Dim lV As String = lDelega.CreaTestoV(eTipoF24Entratel.Contribuente, lProgressivo, lErrore)
        Assert.Equal("", lErrore)
        Assert.Equal(1900, lV.Length)
        Assert.Equal("V" & "90012345691".PadRight(16) & "00000001" & "16042047" & "000000000014950" & "IT60X0542811101000000123456", lV.Substring(0, 75))
        Assert.Equal(2, lProgressivo)
    End Sub

    ''' <summary>
    ''' The header (record A) of the revenue agency's F24 file for a supplier who is a person whose gender is not set:
    ''' the gender is left blank and the record keeps its 1900 characters, so the file is written.
    ''' </summary>
    <Fact>
    Public Sub IlRecordADelFileF24DiUnaPersonaSenzaSessoLasciaIlSessoVuoto()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lPersona As New CAnagrafica With {.GestoreDb = MainDB, .Cognome = "Rossi", .Nome = "Mario", .CodiceFiscale = "RSSMRA80A01H501U",
                                              .DataNascita = New Date(1980, 1, 1), .LuogoNascita = "Roma", .ProvinciaNascita = "RM"}
        Assert.Equal(SqlRisultato.srOk, lPersona.Persisti(True, False))
        Dim lFlusso As New CFlussoF24 With {.GestoreDb = MainDB}
        Dim lTesta As String = lFlusso.CreaTestaEntratel(eTipoF24Entratel.Intermediario, New CFileF24Entratel With {.Fornitore = lPersona}, "")
        Assert.True(lFlusso.LOG.Count = 0, String.Join(" | ", lFlusso.LOG.Select(Function(m) m.Testo)))
        Assert.Equal(1900, lTesta.Length)
        Assert.Equal("04" & "RSSMRA80A01H501U" & "ROSSI".PadRight(24) & "MARIO".PadRight(20) & " " & "01011980" & "ROMA", lTesta.Substring(20, 75))
    End Sub

    ''' <summary>
    ''' MAV (Contabilità > MAV, mnuMAV: frmMAV_Teste, "Importa flusso" through CMAV_Flusso.ImportaFile): a bank's MAV
    ''' return file is read into one flow (record IM) with its MAVs (record 14: due date, causal, amount in cents) and
    ''' their creditor (20), debtor (30) and slip code (51), saved, read back and listed in the MAV window as the menu
    ''' opens it. A record 20 before any record 14 refuses the file at its line.
    ''' </summary>
    <Fact>
    Public Sub IlFlussoMAVDiRitornoSiLeggeSiSalvaESiElencaNellaFinestraMAV()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCartella As String = CartellaProva()
        Dim lNome As String = "mav_" & Guid.NewGuid.ToString("N").Substring(0, 8) & ".txt"
        Dim lFile As String = Path.Combine(lCartella, lNome)
        File.WriteAllText(lFile, String.Join(vbCrLf, {Record(" IMA1B2C03069150647MAV001"),
                                                      Record(" 140000001" & Space(12) & "010347" & "07000" & "0000000012345" & "+"),
                                                      Record(" 200000001" & "CONDOMINIO MAV1".PadRight(24) & "VIA ROMA 1".PadRight(24)),
                                                      Record(" 300000001" & "ROSSI".PadRight(30) & "MARIO".PadRight(30) & "RSSMRA70A01H501U"),
                                                      Record(" 510000001" & "4712340001"),
                                                      Record(" 140000002" & Space(12) & "010947" & "07000" & "0000000067890" & "-"),
                                                      Record(" 510000002" & "4712340002"),
                                                      Record(" EFA1B2C03069150647MAV001")}) & vbCrLf)
        ' The return type of the MAV flows, as the installer's catalogue holds it (the test archive stops before it).
        CatalogoGlobale_Crea("TipiFlussiMAV", "RIT", "Ritorno", True, Nothing, True, False, "RIT")
        Using lRisposte As New RispostaFinestre(System.Windows.Forms.DialogResult.OK)
            Dim lFlusso As New CMAV_Flusso
            Assert.True(lFlusso.ImportaFile(Nothing, lFile), TestoLog(lFlusso.LOG))

            Dim lTesta As CMAV_Testa = CType(MainDB.CaricaOggettoDaCampoTesto(GetType(CMAV_Testa), "Nome_File", lNome, False, True, False), CMAV_Testa)
            Assert.NotNull(lTesta)
            Assert.Equal("RIT", lTesta.LinkTipo.Valore)
            Dim lMAV As CMAV_Record14() = lTesta.R14.Cast(Of CMAV_Record14).OrderBy(Function(r) r.Progressivo).ToArray()
            Assert.Equal({123.45D, -678.9D}, lMAV.Select(Function(r) r.Importo).ToArray())
            Assert.Equal(New Date(2047, 3, 1), lMAV(0).DataScadenza)
            Assert.Equal("07000", lMAV(0).Causale)
            Assert.Equal("CONDOMINIO MAV1", CType(lMAV(0).R20(0), CMAV_Record20).Creditore1)
            Assert.Equal("ROSSI MARIO", CType(lMAV(0).R30(0), CMAV_Record30).Debitore)
            Assert.Equal({"4712340001", "4712340002"}, lMAV.Select(Function(r) CType(r.R51(0), CMAV_Record51).NumeroDisposizione).ToArray())

            ' The window as mnuMAV opens it lists the flow.
            Using lPrincipale As New System.Windows.Forms.Form
                lPrincipale.IsMdiContainer = True
                lPrincipale.Show()
                Dim lRiferimento As New CPerCollection(True, Nothing, MainDB)
                lRiferimento.CaricaElementi(GetType(CMAV_Testa))
                Dim lFinestra As frmMAV_Teste = Assert.IsType(Of frmMAV_Teste)(MainController.CreaForm(lRiferimento, Nothing, Nothing, lPrincipale))
                Try
                    Assert.Contains(lRiferimento.Cast(Of CMAV_Testa), Function(t) t.Id = lTesta.Id)
                    Dim lElenco As System.Windows.Forms.ListView = CType(lFinestra.Controls.Find("lvwElenco", True).Single(), System.Windows.Forms.ListView)
                    Assert.Contains(lElenco.Items.Cast(Of System.Windows.Forms.ListViewItem), Function(i) i.SubItems.Cast(Of System.Windows.Forms.ListViewItem.ListViewSubItem).Any(Function(si) si.Text = lTesta.SysDescrizioneBreve))
                Finally
                    lFinestra.Close()
                End Try
            End Using

            Dim lErrato As String = Path.Combine(lCartella, "mav_errato.txt")
            File.WriteAllText(lErrato, String.Join(vbCrLf, {Record(" IMA1B2C03069150647MAV002"), Record(" 200000001CONDOMINIO"), Record(" EFA1B2C03069150647MAV002")}) & vbCrLf)
            Dim lRifiutato As New CMAV_Flusso
            Assert.False(lRifiutato.ImportaFile(Nothing, lErrato))
            Assert.Equal("Riga 2: record 20 prima di un record 14", Assert.Single(lRifiutato.LOG).Testo)
        End Using
    End Sub

    ''' <summary>
    ''' Collections from a CSV list (Flussi telematici, origin "Incassi CSV": CFlussoTelematicoIncassiCSV.ImportaFlusso):
    ''' each row after the header finds its condominium by tax code (column 0), the year by name (2), the owner by name
    ''' (1) and the unit by its number (10); with the owner's share in that unit it is ready to be collected (amount in
    ''' column 4, decimal comma) and the user is asked to create the collections; rows whose condominium, owner or unit
    ''' are not found are discarded. Declining the question ends the import without collections.
    ''' </summary>
    <Fact>
    Public Sub IlFlussoCSVDegliIncassiSiRileggeESiChiedeDiIncassareLeRigheDeiCondomini()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lRate = CondominoConDueRate("CS1", "80012345668", "Bianchi Anna CS1")
        Dim lNomeEsercizio As String = lRate.Esercizio.NomeEsteso
        Dim lFile As String = Path.Combine(CartellaProva(), "incassi.csv")
        File.WriteAllText(lFile, String.Join(vbCrLf, {
            "CF condominio;Nominativo;Esercizio;Data;Importo;Rif. spesa;Descrizione;Banca/cassa;Rif. pagamento;;Unità",
            "80012345668;Bianchi Anna CS1;" & lNomeEsercizio & ";05/03/2047;360,00;;Rata 1;;P1;;1",
            "99999999999;Bianchi Anna CS1;" & lNomeEsercizio & ";05/03/2047;10,00;;Rata 1;;P2;;1",
            "80012345668;Nessuno CS1;" & lNomeEsercizio & ";05/03/2047;10,00;;Rata 1;;P3;;1",
            "80012345668;Bianchi Anna CS1;" & lNomeEsercizio & ";05/03/2047;10,00;;Rata 1;;P4;;9"}) & vbCrLf)
        Dim lOrigine As CCatalogo = CatalogoGlobale_Crea("OrigineBarcode", "CSV", "Incassi CSV", True, Nothing, True, False, "CSV")
        CatalogoGlobale_Crea("TipiFlussiMAV", "RIT", "Ritorno", True, Nothing, True, False, "RIT")
        Using lRisposte As New RispostaFinestre(System.Windows.Forms.DialogResult.No)
            ' As the flows window imports a file of its origin (frmFlussoTelematico.cmdImporta_Click).
            Dim lFlusso As CFlussoTelematico = CType(Activator.CreateInstance(CFlussiTelematici.GetClasseFlusso(lOrigine)), CFlussoTelematico)
            Assert.IsType(Of CFlussoTelematicoIncassiCSV)(lFlusso)
            lFlusso.LinkOrigine = lOrigine
            lFlusso.LinkTipo = MainGestoreFlussiTelematici.GetCatalogoTipo(eTipoBollettinoTelematico.Ritorno)
            Assert.False(lFlusso.ImportaFlusso(lFile, False, True))
            Dim lRighe = lFlusso.Gruppi.Cast(Of CFlussoTelematico_Gruppo).SelectMany(Function(g) g.Disposizioni.Cast(Of CFlussoTelematicoIncassoCSV_Disposizione)).ToArray()
            Assert.Equal({eFlussoTelematicoStatoDisposizione.Elaborabile, eFlussoTelematicoStatoDisposizione.Scartata,
                          eFlussoTelematicoStatoDisposizione.Scartata, eFlussoTelematicoStatoDisposizione.Scartata}, lRighe.Select(Function(d) d.Stato).ToArray())
            Assert.Equal(360D, lRighe(0).GetImporto())
            Assert.Equal(lRate.Anagrafica.Id, lRighe(0).LinkAnagrafica.Id)
            ' The one question asked: whether to create the collection (declined).
            Assert.Single(lRisposte.Viste)
        End Using
    End Sub

    ''' <summary>
    ''' ENEL flow (mnuImportaENEL, CFlussoFatture with the ENEL layout): each row after the header is an invoice by
    ''' its columns (0 number, 2 date, 3 due date, 4 period, 6 supply code, 10 condominium tax code, 22 total, 31 taxable,
    ''' 32 VAT, 35 out of VAT scope); the supply code finds the rule of its meter, and the invoice is posted for its total.
    ''' </summary>
    <Fact>
    Public Sub UnFlussoENELSiLeggeDalleSueColonneESiContabilizza()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEsercizio As CEsercizio = NuovoCondominio("EN1", "80076543216", 2047)
        Dim lFornitore As CAnagrafica = NuovoFornitore("Enel Energia EN1", "06655971007")
        ' The supply's meter, linked to the rule: utility flows find the rule through it.
        Dim lContatore As New CContatore With {.Nome = "Luce scale EN1", .NumeroUtenza = "IT001E5678", .LinkCondominio = lEsercizio.LinkCondominio}
        lContatore.GestoreDb = MainDB
        Assert.Equal(SqlRisultato.srOk, lContatore.Persisti(True, False))
        Dim lRegola As CRegolaDiRipartizione = NuovaRegola(lEsercizio, "Luce scale EN1", "")
        lRegola.LinkContatore = lContatore
        Assert.Equal(SqlRisultato.srOk, lRegola.Persisti(True, True))
        Dim lCampi(39) As String
        For i As Integer = 0 To 39
            lCampi(i) = ""
        Next
        lCampi(0) = "E-201" : lCampi(2) = "15/02/2047" : lCampi(3) = "15/03/2047" : lCampi(4) = "gennaio 2047"
        lCampi(6) = "IT001E5678" : lCampi(8) = "Condominio EN1" : lCampi(10) = "80076543216" : lCampi(19) = "RID_BANCA"
        lCampi(22) = "122,00" : lCampi(31) = "100,00" : lCampi(32) = "22,00" : lCampi(35) = "0,00"
        Dim lFile As String = Path.Combine(CartellaProva(), "enel.csv")
        File.WriteAllText(lFile, String.Join(";", Enumerable.Range(0, 40).Select(Function(i) "C" & i)) & vbCr & String.Join(";", lCampi) & vbCr)

        Dim lFlusso As New CFlussoFatture
        lFlusso.CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.ENEL
        lFlusso.LinkFornitore = lFornitore
        Using lRisposte As New RispostaFinestre(System.Windows.Forms.DialogResult.Yes)
            Assert.True(lFlusso.ImportaFile(Nothing, lFile), String.Join(" | ", lFlusso.Log.Select(Function(m) m.Gruppo & ": " & m.Testo)))
            Dim lFattura As CFlussoFatture_Dettaglio = Assert.Single(lFlusso.Dettagli.Cast(Of CFlussoFatture_Dettaglio))
            Assert.Equal("E-201", lFattura.NumeroDocumento)
            Assert.Equal(New Date(2047, 3, 15), lFattura.DataScadenza)
            Assert.Equal(22D, CDec(lFattura.ImportoIva))
            Assert.True(lFattura.AbilitaPagamento)
            Assert.True(lFlusso.Contabilizza(), String.Join(" | ", lFlusso.Log.Select(Function(m) m.Testo)) & " / " & String.Join(" | ", lRisposte.Viste))
        End Using
        Dim lImporti = MainDB.LeggiDaSqlConParametri("SELECT string_agg(importo::text, ';' ORDER BY importo) FROM registrazionicontabili WHERE id_esercizio = @p0", lEsercizio.Id)
        Assert.Equal("122.00", CStr(lImporti))
    End Sub

    ''' <summary>
    ''' Scarica da BancoPosta: the code typed on the condominium's card (Codice azienda BancoPosta) is what the download finds
    ''' the condominium by among the administrator's Poste accounts and sends to the portal; shown again when the card opens, and
    ''' cleared on the card it leaves the condominium out.
    ''' </summary>
    <Fact>
    Public Sub IlCodiceBancoPostaScrittoNellaSchedaDelCondominioLoPortaNelloScaricoDaBancoPosta()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lAmministratore As New CAmministratore With {.GestoreDb = MainDB, .LinkAnagrafica = NuovoFornitore("Studio Poste srl", "01234567897")}
        Assert.Equal(SqlRisultato.srOk, lAmministratore.Persisti(True, False))
        Dim lCondomini As New List(Of CCondominio)
        For Each lCodice As String In {"BPA", "BPB"}
            Dim lCondominio As CCondominio = NuovoCondominio(lCodice, "80012345676", 2049).LinkCondominio
            lCondominio.LinkRappresentanteFiscale = lAmministratore
            Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, False))
            Dim lConto As CContoCorrente = NuovoConto("07601", "03200", "000012345678", "IT66X0760103200000012345678", "Condominio " & lCodice)
            lConto.LinkFiliale.LinkBanca.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiBanca").TrovaIlPrimoDalValoreDelCampo("Valore", CStr(CInt(eTipoBanca.eTB_Posta)))
            Dim lPonte As New CPonteCondominioConto With {.LinkCondominio = lCondominio, .LinkConto = lConto}
            For Each lEl As CPerElement In New CPerElement() {lConto.LinkFiliale.LinkBanca, lConto.LinkFiliale, lConto, lPonte}
                lEl.GestoreDb = MainDB
                Assert.Equal(SqlRisultato.srOk, lEl.Persisti(True, False))
            Next
            lCondomini.Add(lCondominio)
        Next
        Dim lSchedaSalvata = Function(pCondominio As CCondominio, pCodice As String) As String
                                 Dim lScheda = CType(MainController.CreaForm(MainDB.CreaECaricaElemento(GetType(CCondominio), pCondominio.Id), vModale:=False), frmCondominio)
                                 Dim lControlli = MaschereGenerateTests.Discendenti(lScheda).ToList()
                                 Dim lEtichetta = lControlli.OfType(Of System.Windows.Forms.Label).Single(Function(l) l.Text = "Codice azienda BancoPosta")
                                 Dim lTesto = CType(lControlli(lControlli.IndexOf(lEtichetta) + 1), System.Windows.Forms.TextBox)
                                 Dim lPrima As String = lTesto.Text
                                 lTesto.Text = pCodice
                                 lControlli.OfType(Of System.Windows.Forms.Button).Single(Function(b) b.Text = "Salva").PerformClick()
                                 Assert.True(lScheda.IsDisposed)
                                 Return lPrima
                             End Function
        Assert.Equal("", lSchedaSalvata(lCondomini(0), " A0012345 "))
        Assert.Equal("", lSchedaSalvata(lCondomini(1), "B0099999"))
        ' Opened again, each card shows its code; the second is cleared (a mistake undone).
        Assert.Equal("A0012345", lSchedaSalvata(lCondomini(0), "A0012345"))
        Assert.Equal("B0099999", lSchedaSalvata(lCondomini(1), ""))
        Assert.DoesNotContain("AziendaBP", CStr(MainDB.LeggiDaSqlConParametri("SELECT SysUtils FROM Condomini WHERE Id = @p0", lCondomini(1).Id)))

        Dim lPonti As CPerCollection = MainGestoreFlussiTelematici().GetPontiContiCondominioPerBancoPosta(lAmministratore, True)
        Assert.Equal({lCondomini(0).Id}, lPonti.Cast(Of CPonteCondominioConto).Select(Function(p) p.LinkCondominio.Id).ToArray())
        Assert.Equal("A0012345", CType(lPonti(0), CPonteCondominioConto).LinkCondominio.GetCodiceAziendaBP())
    End Sub

End Class
