''' <summary>
''' The fiscal jobs: the withholding of a supplier invoice booked and paid with an F24 whose telematic file is written,
''' the CU and 770 built, checked and written, the bonus-expense certification and its CLPC file, the tax drawer
''' imported into a 770; and the rules they rest on (withholding amounts and due dates, record layouts and lengths).
''' The data is created in code, each test with its own condominium and supplier.
''' </summary>
<Collection("Archivio")>
Public Class FiscaliTests

    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    ''' <summary>A tax code of the catalogue "CodiciTributoF24", created as the patches do when missing.</summary>
    Friend Shared Function Tributo(pCodice As String) As CCatalogo
        Dim lTributo As CCatalogo = CatalogoGlobale_Crea("CodiciTributoF24", pCodice, pCodice, True, Nothing, True, False, pCodice)
        Assert.NotNull(lTributo)
        Return lTributo
    End Function

    ''' <summary>A condominium with its fiscal code and one address, and its year pAnno, saved.</summary>
    Friend Shared Function NuovoEsercizioCondominio(pNome As String, pCodiceFiscale As String, pAnno As Integer) As CEsercizio
        Dim lCondominio As New CCondominio
        lCondominio.GestoreDb = MainDB
        lCondominio.Nome = pNome
        lCondominio.CodiceFiscale = pCodiceFiscale
        Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, False))
        Dim lEsercizio As New CEsercizio
        lEsercizio.GestoreDb = MainDB
        lEsercizio.LinkCondominio = lCondominio
        lEsercizio.Nome = CStr(pAnno)
        lEsercizio.NomeEsteso = "Esercizio ordinario " & pAnno
        lEsercizio.DataInizio = New Date(pAnno, 1, 1)
        lEsercizio.DataFine = New Date(pAnno, 12, 31)
        Assert.Equal(SqlRisultato.srOk, lEsercizio.Persisti(True, False))
        Return lEsercizio
    End Function

    ''' <summary>A supplier with withholding under tax code pTributo, saved.</summary>
    Friend Shared Function NuovoFornitore(pRagioneSociale As String, pCodiceFiscale As String, pTributo As String) As CAnagrafica
        Dim lFornitore As New CAnagrafica
        lFornitore.GestoreDb = MainDB
        lFornitore.RagioneSociale = pRagioneSociale
        lFornitore.CodiceFiscale = pCodiceFiscale
        lFornitore.LinkCodiceRitenutaAcconto = Tributo(pTributo)
        Assert.Equal(SqlRisultato.srOk, lFornitore.Persisti(True, False))
        Return lFornitore
    End Function

    ''' <summary>
    ''' An expense entry of the year with the supplier's invoice (taxable pImponibile, VAT 22%, withholding 20%) and
    ''' a payment of pPagato on pDataPagamento, saved.
    ''' </summary>
    Friend Shared Function NuovaFatturaConRitenuta(pEsercizio As CEsercizio, pFornitore As CAnagrafica, pNumero As String, pData As Date,
                                                   pImponibile As Decimal, pPagato As Decimal, pDataPagamento As Date) As CFattura
        Dim lReg As New CRegistrazioneContabile
        lReg.GestoreDb = MainDB
        lReg.LinkEsercizio = pEsercizio
        lReg.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", CStr(CInt(eTipoRegistrazioneContabile.eTRC_Consuntivo)))
        lReg.Data = pData
        lReg.Descrizione = "Fattura " & pNumero & " " & pFornitore.RagioneSociale
        Dim lIVA As Decimal = Math.Round(pImponibile * 0.22D, 2)
        Dim lRitenuta As Decimal = Math.Round(pImponibile * 0.2D, 2)
        Dim lCapitolo As New CCapitolo
        lCapitolo.GestoreDb = MainDB
        lCapitolo.LinkEsercizio = pEsercizio
        lCapitolo.Nome = "Manutenzioni " & pNumero
        Dim lTabella As CTabellaMillesimale = AnagraficaTests.NuovaTabella(pEsercizio)
        Assert.Equal(SqlRisultato.srOk, lTabella.Persisti(True, False))
        lCapitolo.LinkTabellaMillesimale = lTabella
        Assert.Equal(SqlRisultato.srOk, lCapitolo.Persisti(True, False))
        Dim lSottocapitolo As New CSottocapitolo
        lSottocapitolo.GestoreDb = MainDB
        lSottocapitolo.LinkCapitolo = lCapitolo
        lSottocapitolo.LinkEsercizio = pEsercizio
        lSottocapitolo.Descrizione = "Idraulico " & pNumero
        Assert.Equal(SqlRisultato.srOk, lSottocapitolo.Persisti(True, False))
        Dim lRiga As CRegistrazioneContabile_Dettaglio = lReg.Dettagli.AggiungiNuovo()
        lRiga.LinkSottocapitolo = lSottocapitolo
        lRiga.Importo = pImponibile + lIVA
        lRiga.Descrizione = lReg.Descrizione
        lReg.Importo = pImponibile + lIVA
        Dim lFattura As CFattura = lReg.Fatture.AggiungiNuovo()
        lFattura.LinkAnagrafica = pFornitore
        lFattura.Numero = pNumero
        lFattura.Data = pData
        lFattura.Imponibile = pImponibile
        lFattura.PercentualeIVA = 22
        lFattura.IVA = lIVA
        lFattura.PercentualeRitenutaAcconto = 20
        lFattura.RitenutaAcconto = lRitenuta
        lFattura.Totale = pImponibile + lIVA
        lFattura.Netto = pImponibile + lIVA - lRitenuta
        If pPagato <> 0 Then
            Dim lPagamento As CRegistrazioneContabile_Pagamento = lReg.Pagamenti.AggiungiNuovo()
            lPagamento.LinkEsercizio = pEsercizio
            lPagamento.Data = pDataPagamento
            lPagamento.Importo = pPagato
            lPagamento.Descrizione = "Bonifico"
        End If
        Assert.Equal(SqlRisultato.srOk, lReg.Persisti(True, False))
        Assert.NotEqual(0, lFattura.Id)
        Return lFattura
    End Function

    ''' <summary>The withholding to book as the menu lists them (MostraRitenuteDaContabilizzare), for one invoice.</summary>
    Private Shared Function RitenutaDaContabilizzare(pFattura As CFattura) As CRitenutaDaContabilizzare
        ' The program makes the view once frmMain has started.
        gProgrammaInizializzato = True
        Dim lElenco As New CPerCollection(True, Nothing, MainDB)
        Try
            lElenco.CaricaElementi(GetType(CRitenutaDaContabilizzare), "", False, TipoCaricamentoFigli.Delegato)
            Return lElenco.Cast(Of CRitenutaDaContabilizzare).FirstOrDefault(Function(r) r.LinkFattura.Id = pFattura.Id)
        Finally
            gProgrammaInizializzato = False
        End Try
    End Function

    <Fact>
    Public Sub LaRitenutaDiUnaFatturaPagataSiContabilizzaEVaVersataEntroIl16DelMeseDopo()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEsercizio As CEsercizio = NuovoEsercizioCondominio("Condominio Ritenute 1", "80000010001", 2031)
        Dim lFornitore As CAnagrafica = NuovoFornitore("Idraulica Uno", "RSSMRA80A01H501U", "1040")
        Dim lFattura As CFattura = NuovaFatturaConRitenuta(lEsercizio, lFornitore, "F1", New Date(2031, 2, 10), 1000D, 1020D, New Date(2031, 3, 20))

        Dim lDaContabilizzare As CRitenutaDaContabilizzare = RitenutaDaContabilizzare(lFattura)
        Assert.NotNull(lDaContabilizzare)
        Assert.Equal(200D, lDaContabilizzare.GetRitenutaDaContabilizzare())
        Assert.True(lDaContabilizzare.Contabilizza())
        Assert.Null(RitenutaDaContabilizzare(lFattura))

        Dim lDaVersare As New CRitenuteDaVersare
        lDaVersare.LinkCondominio = lEsercizio.LinkCondominio
        Dim lRitenuta As CRitenutaDaVersare = lDaVersare.Ritenute.Cast(Of CRitenutaDaVersare).Single()
        Assert.Equal(200D, lRitenuta.RitenutaDaVersare)
        Assert.Equal({3, 2031}, {lRitenuta.MeseRiferimento, lRitenuta.AnnoRiferimento})
        Assert.Equal("1040", lRitenuta.GetCatalogoCodiceTributo().Valore)
        Assert.Equal(New Date(2031, 4, 16), lRitenuta.GetDataScadenza())
    End Sub

    <Fact>
    Public Sub LaRitenutaSuUnPagamentoParzialeEProporzionaleELaScadenzaCadeSulPrimoGiornoLavorativo()
        ' 200.00 withheld on a net of 1,020.00: a payment of 333.33 owes 65.36 (rounded half away from zero).
        Assert.Equal(65.36D, CRitenuteOperate_Dettaglio.CalcolaRitenutaOperata(200D, 1020D, 333.33D))
        Assert.Equal(200D, CRitenuteOperate_Dettaglio.CalcolaRitenutaOperata(200D, 1020D, 1020D))
        Assert.Equal(0D, CRitenuteOperate_Dettaglio.CalcolaRitenutaOperata(200D, 1020D, 0D))
        ' July's withholding is due on 16 August; in 2031 that is a Saturday, so Monday the 18th. December's goes
        ' into the next year.
        Assert.Equal(New Date(2031, 8, 18), CRitenutaDaVersare.CalcolaDataScadenza(2031, 7))
        Assert.Equal(New Date(2032, 1, 16), CRitenutaDaVersare.CalcolaDataScadenza(2031, 12))
        Assert.Equal(Date.MinValue, CRitenutaDaVersare.CalcolaDataScadenza(2031, 0))
    End Sub

    <Fact>
    Public Sub SottoLaSogliaMinimaLaRitenutaAttendeSalvoQuellaDiDicembre()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lMarzo As CEsercizio = NuovoEsercizioCondominio("Condominio Soglia Marzo", "80000020000", 2032)
        Dim lDicembre As CEsercizio = NuovoEsercizioCondominio("Condominio Soglia Dicembre", "80000030009", 2032)
        Dim lFornitore As CAnagrafica = NuovoFornitore("Elettricista Due", "VRDLGU75B02F205A", "1040")
        ' Withholding of 40.00 paid in March and of 20.00 paid in December, both under the 100.00 threshold.
        For Each lDato In {(lMarzo, New Date(2032, 3, 5)), (lDicembre, New Date(2032, 12, 5))}
            Dim lImponibile As Decimal = If(lDato.Item2.Month = 3, 200D, 100D)
            Dim lFattura As CFattura = NuovaFatturaConRitenuta(lDato.Item1, lFornitore, "S" & lDato.Item2.Month, lDato.Item2.AddDays(-3),
                                                               lImponibile, lImponibile * 1.02D, lDato.Item2)
            Assert.True(RitenutaDaContabilizzare(lFattura).Contabilizza())
        Next

        For Each lEsercizio In {lMarzo, lDicembre}
            Dim lSenzaSoglia As New CRitenuteDaVersare
            lSenzaSoglia.LinkCondominio = lEsercizio.LinkCondominio
            Assert.Single(lSenzaSoglia.Ritenute)
            Dim lConSoglia As New CRitenuteDaVersare
            lConSoglia.LinkCondominio = lEsercizio.LinkCondominio
            lConSoglia.UsaImportoSoglia = True
            Assert.Equal(If(lEsercizio Is lDicembre, 1, 0), lConSoglia.Ritenute.Count)
        Next
    End Sub

    <Fact>
    Public Sub IRecordDiTestaEDiCodaDelFileF24TelematicoHannoLaLunghezzaEICampiDelTracciato()
        Dim lFlusso As New CFlussoF24
        Dim lFile As New CFileF24Entratel
        Dim lCondominio As New CAnagrafica
        lCondominio.SetId(9101)
        lCondominio.RagioneSociale = "Condominio Via Roma 3"
        lCondominio.CodiceFiscale = "80000040008"
        lFile.Fornitore = lCondominio
        For Each lNumero In {3, 1}
            Dim lRecordM As New CFileF24Entratel_M
            For i As Integer = 1 To lNumero
                lRecordM.Disposizioni10.Add(New CDisposizione10_F24)
            Next
            lFile.ListaRecordM.Add(lRecordM)
        Next

        Dim lTesta As String = lFlusso.CreaTestaEntratel(eTipoF24Entratel.Contribuente, lFile, "Prova")
        Assert.Equal(1900, lTesta.Length)
        ' A taxpayer that is not a person (11-digit code): type 14, the code on 16, the name in the company block.
        Assert.StartsWith("A" & Space(14) & "F24A0" & "14" & "80000040008     ", lTesta)
        Assert.Equal("CONDOMINIO VIA ROMA 3".PadRight(60), lTesta.Substring(38 + 177, 60))
        Assert.Equal(" ", lTesta.Substring(439, 1))
        Assert.Equal("001002", lTesta.Substring(521, 6))
        Assert.EndsWith("A" & vbCrLf, lTesta)
        Assert.Equal("E", lFlusso.CreaTestaEntratel(eTipoF24Entratel.Intermediario, lFile, "Prova").Substring(439, 1))

        ' The tail counts the V records (one per payment order) and the M records.
        Dim lCoda As String = lFlusso.CreaCodaEntratel(eTipoF24Entratel.Contribuente, lFile, "Prova")
        Assert.Equal(1900, lCoda.Length)
        Assert.StartsWith("Z" & Space(14) & "000000004" & "000000002", lCoda)
    End Sub

    <Fact>
    Public Sub LaCUDelCondominioSiCostruisceDalleRitenuteOperateESegnalaIlCodiceFiscaleErrato()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEsercizio As CEsercizio = NuovoEsercizioCondominio("Condominio CU", "80000050007", 2033)
        Dim lBuono As CAnagrafica = NuovoFornitore("Giardini Verdi srl", "01234567897", "1040")
        Dim lErrato As CAnagrafica = NuovoFornitore("Imbianchini Neri srl", "80000060006", "1040")
        ' The code came in wrong with an imported invoice (the registry form refuses it): its check digit is off.
        MainDB.EseguiSqlConParametri("UPDATE anagrafica SET cf = @p0 WHERE id = @p1", "80000060005", lErrato.Id)
        NuovaFatturaConRitenuta(lEsercizio, lBuono, "C1", New Date(2033, 5, 2), 500D, 510D, New Date(2033, 5, 20))
        NuovaFatturaConRitenuta(lEsercizio, lErrato, "C2", New Date(2033, 6, 2), 300D, 306D, New Date(2033, 6, 20))

        ' The kinds of submission (new, replacement, cancellation) as the program's patch makes them.
        mMSPatch.Patch_FiscaliTipologiaInvio(Nothing, Nothing)
        Assert.Equal("0", MainGestoreFiscali.Catalogo_NuovoInvio.Valore)

        ' As the CU menu does: the withholding operated in the year for the condominium, one model per condominium.
        Dim lOperate As New CRitenuteOperate
        lOperate.AnnoFiscale = 2033
        lOperate.IncludiRitenuteOperate = True
        lOperate.Condomini.AggiungiNuovo(lEsercizio.LinkCondominio)
        Dim lDettagli = lOperate.Dettagli.Cast(Of CRitenuteOperate_Dettaglio).OrderBy(Function(d) d.RitenutaOperata).ToList()
        Assert.Equal({60D, 100D}, lDettagli.Select(Function(d) d.RitenutaOperata))
        Dim lModello As CFiscali_Modello_CU = lOperate.InizializzaModelli(lOperate.Dettagli).Cast(Of CFiscali_Modello_CU).Single()

        lModello.ElaboraDati()

        ' The supplier's wrong code is reported under its name; the condominium's numeric code is accepted.
        Dim lTesti As List(Of String) = lModello.Log.Select(Function(m) m.Testo).ToList()
        Dim lIndice As Integer = lTesti.IndexOf("Imbianchini Neri srl")
        Assert.True(lIndice >= 0, String.Join(" | ", lTesti))
        Assert.Equal("Codice fiscale numerico non valido (cifra di controllo errata)", lTesti(lIndice + 1))
        Assert.DoesNotContain(lTesti, Function(t) t.StartsWith("Codice fiscale del condominio errato"))
        Assert.Equal(eFiscali_RisultatoVerificaDati.Errore, lModello.RisultatoVerificaDati)
    End Sub

    <Fact>
    Public Sub IlFileTelematicoDellaCUHaIRecordDelTracciatoESiInviaAlCentroServizi()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        mMSPatch.Patch_FiscaliTipologiaInvio(Nothing, Nothing)
        Dim lEsercizio As CEsercizio = NuovoEsercizioCondominio("Condominio CU tracciato", "80000070005", 2034)
        Dim lFornitore As CAnagrafica = NuovoFornitore("Ascensori Blu srl", "01234567897", "1040")
        NuovaFatturaConRitenuta(lEsercizio, lFornitore, "T1", New Date(2034, 3, 2), 1000D, 1020D, New Date(2034, 3, 20))
        Dim lOperate As New CRitenuteOperate
        lOperate.AnnoFiscale = 2034
        lOperate.IncludiRitenuteOperate = True
        lOperate.Condomini.AggiungiNuovo(lEsercizio.LinkCondominio)
        Dim lModello As CFiscali_Modello_CU = lOperate.InizializzaModelli(lOperate.Dettagli).Cast(Of CFiscali_Modello_CU).Single()
        lModello.ElaboraDati()

        Dim lTesto As String = lModello.CreaTesto("CU")
        ' Records B, D (the supplier) and H (its amounts), each of 1,898 characters and a line end.
        Dim lRecord As String() = lTesto.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(3, lRecord.Length)
        Assert.Equal(3 * 1900, lTesto.Length)
        Assert.All(lRecord, Sub(r) Assert.Equal(1898, r.Length))
        Assert.All(lRecord, Sub(r) Assert.EndsWith("A", r))
        Assert.StartsWith("B80000070005     00000001", lRecord(0))
        Assert.StartsWith("D80000070005     0000000101234567897     00001", lRecord(1))
        Assert.StartsWith("H80000070005     0000000101234567897     00001", lRecord(2))

        ' The submission writes the file: head A (supply CUR of the next year, the intermediary), the model, tail Z.
        Dim lInvio As New CFiscali_Invio_CU
        lInvio.AnnoFiscale = 2034
        lInvio.DatiPresentazione = New CFiscali_DatiPresentazione With {.Intermediario_CF = "RSSMRA80A01H501U"}
        lInvio.Modelli.AggiungiNuovo(lModello)
        Dim lFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "cu_" & Guid.NewGuid.ToString("N") & ".cur")
        Assert.True(lInvio.CreaFile(lFile), String.Join(" | ", lInvio.Log.Select(Function(m) m.Testo)))
        Dim lRighe As String() = IO.File.ReadAllLines(lFile)
        Assert.Equal(5, lRighe.Length)
        Assert.StartsWith("A" & Space(14) & "CUR35" & "10" & "RSSMRA80A01H501U", lRighe(0))
        Assert.StartsWith("Z" & Space(14) & "000000001" & "000000000" & "000000001" & "000000000" & "000000000" & "000000001", lRighe(4))

        ' Sent to the services stand-in, which records it among the sendings of the customer.
        Try
            StandIn.ConCentroServizi("004712", New CCatalogo With {.Valore = "CU", .Descrizione = "Certificazione Unica", .DescrizioneBreve = "CU"}, Sub(lServer As StandIn)
                Dim lLog As New List(Of CMessaggio)
                ' (Its return stays False here: in demo state the service has no reseller, whose contact the success
                ' message reads.)
                lInvio.UploadFile(lLog, lFile, False)
                Assert.Contains(lLog, Function(m) m.Testo.Contains("file ricevuto correttamente dal server ""Certificazione Unica"""))
                Dim lRegistrati As String() = IO.Directory.GetFiles(lServer.CartellaDati, "*_fiscali_cu.txt", IO.SearchOption.AllDirectories)
                Assert.Equal(IO.File.ReadAllText(lFile), IO.File.ReadAllText(Assert.Single(lRegistrati)))
            End Sub)
        Finally
            IO.File.Delete(lFile)
            IO.File.Delete(lInvio.GetPercorsoFileLog(lFile))
        End Try
    End Sub

    ''' <summary>
    ''' Answers the modal windows a job opens, as the user would: a question with Yes, any other window with its accept
    ''' button when it has one, else OK. pCompila runs once on each new window before it is answered (to fill it in).
    ''' The titles seen are kept in Viste.
    ''' </summary>
    Private NotInheritable Class RispostaFinestre
        Implements IDisposable
        Private ReadOnly fTimer As New System.Windows.Forms.Timer With {.Interval = 200}
        Public ReadOnly Viste As New List(Of String)
        Private ReadOnly fViste As New HashSet(Of System.Windows.Forms.Form)
        Public Sub New(pCompila As Action(Of System.Windows.Forms.Form))
            AddHandler fTimer.Tick, Sub()
                                        For Each lForm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
                                            If Not lForm.Modal OrElse Not fViste.Add(lForm) Then Continue For
                                            Viste.Add(lForm.Text)
                                            If pCompila IsNot Nothing Then pCompila(lForm)
                                            Dim lDomanda As Boolean = Pulsanti(lForm.Controls).Any(Function(b) b.Text.Replace("&", "") = "Sì" OrElse b.Text.Replace("&", "") = "Yes")
                                            Dim lConferma As System.Windows.Forms.Button = TryCast(lForm.AcceptButton, System.Windows.Forms.Button)
                                            If lConferma Is Nothing Then lConferma = Pulsanti(lForm.Controls).FirstOrDefault(Function(b) b.Text = "Salva")
                                            Dim lModulo As System.Windows.Forms.Form = lForm
                                            ' Answered after this tick: the answer may open other windows.
                                            If Not lDomanda AndAlso lConferma IsNot Nothing Then
                                                lForm.BeginInvoke(New Action(AddressOf lConferma.PerformClick))
                                            Else
                                                lForm.BeginInvoke(New Action(Sub() lModulo.DialogResult = If(lDomanda, System.Windows.Forms.DialogResult.Yes, System.Windows.Forms.DialogResult.OK)))
                                            End If
                                        Next
                                    End Sub
            fTimer.Start()
        End Sub
        Friend Shared Function Pulsanti(pControlli As System.Windows.Forms.Control.ControlCollection) As IEnumerable(Of System.Windows.Forms.Button)
            Dim lRis As New List(Of System.Windows.Forms.Button)
            For Each c As System.Windows.Forms.Control In pControlli
                If TypeOf c Is System.Windows.Forms.Button Then lRis.Add(CType(c, System.Windows.Forms.Button))
                lRis.AddRange(Pulsanti(c.Controls))
            Next
            Return lRis
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
            fTimer.Stop()
            fTimer.Dispose()
        End Sub
    End Class

    ''' <summary>The condominium's bank account (bank type 1) used for the year and flagged for F24, saved.</summary>
    Private Shared Function NuovoContoF24(pEsercizio As CEsercizio, pABI As String, pIBAN As String) As CPonteEsercizioConto
        Dim lBanca As New CBanca With {.GestoreDb = MainDB, .Nome = "Banca " & pABI, .ABI = pABI}
        lBanca.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiBanca").TrovaIlPrimoDalValoreDelCampo("Valore", "1")
        Assert.Equal(SqlRisultato.srOk, lBanca.Persisti(True, False))
        Dim lFiliale As New CFiliale With {.GestoreDb = MainDB, .Nome = "Filiale " & pABI, .CAB = "01600", .LinkBanca = lBanca}
        Assert.Equal(SqlRisultato.srOk, lFiliale.Persisti(True, False))
        Dim lConto As New CContoCorrente With {.GestoreDb = MainDB, .Numero = pIBAN.Substring(15), .IBAN = pIBAN, .IntestatoA = pEsercizio.LinkCondominio.Nome, .LinkFiliale = lFiliale}
        Assert.Equal(SqlRisultato.srOk, lConto.Persisti(True, False))
        Dim lPonteCondominio As New CPonteCondominioConto With {.GestoreDb = MainDB, .LinkCondominio = pEsercizio.LinkCondominio, .LinkConto = lConto}
        Assert.Equal(SqlRisultato.srOk, lPonteCondominio.Persisti(True, False))
        Dim lPonte As New CPonteEsercizioConto With {.GestoreDb = MainDB, .LinkEsercizio = pEsercizio, .LinkContoCondominio = lPonteCondominio, .PredefinitoF24 = True}
        Assert.Equal(SqlRisultato.srOk, lPonte.Persisti(True, False))
        Return lPonte
    End Function

    <Fact>
    Public Sub LaRitenutaSiVersaConUnF24CreatoDalleRitenuteDaVersareEIlSuoFileTelematico()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' The F24 lists (grouping of the forms and of the Erario lines, cumulative payment) as the program's patch makes them.
        Assert.True(mMSPatch.PatchCreaCatalogoF24(Nothing, Nothing))
        Dim lEsercizio As CEsercizio = NuovoEsercizioCondominio("Condominio F24 telematico", "80000080004", 2035)
        Dim lConto As CPonteEsercizioConto = NuovoContoF24(lEsercizio, "03069", "IT13X0306901600000012345678")
        Dim lIndirizzo As CIndirizzo = CType(lEsercizio.LinkCondominio.Indirizzi.AggiungiNuovo(), CIndirizzo)
        lIndirizzo.Indirizzo = "Via Roma"
        lIndirizzo.NumeroCivico = "3"
        lIndirizzo.Comune = "Torino"
        lIndirizzo.Provincia = "TO"
        lIndirizzo.CAP = "10121"
        Assert.Equal(SqlRisultato.srOk, lEsercizio.LinkCondominio.Persisti(True, False))
        ' The condominium's registry card (same fiscal code): the taxpayer of the telematic file.
        NuovoFornitore("Condominio F24 telematico", "80000080004", "1040")
        Dim lAmministratore As New CAmministratore With {.GestoreDb = MainDB, .LinkAnagrafica = NuovoFornitore("Studio Amministrazioni srl", "01234567897", "1040")}
        Assert.Equal(SqlRisultato.srOk, lAmministratore.Persisti(True, False))
        lEsercizio.LinkCondominio.LinkRappresentanteFiscale = lAmministratore
        Assert.Equal(SqlRisultato.srOk, lEsercizio.LinkCondominio.Persisti(True, False))
        Dim lFornitore As CAnagrafica = NuovoFornitore("Serramenti Gialli srl", "01234567897", "1040")
        Dim lFattura As CFattura = NuovaFatturaConRitenuta(lEsercizio, lFornitore, "V1", New Date(2035, 4, 3), 1000D, 1020D, New Date(2035, 4, 20))
        Assert.True(RitenutaDaContabilizzare(lFattura).Contabilizza())

        ' Fiscali > Ritenute da versare: the user ticks the withholding and presses "Crea F24"; the account grid comes
        ' with the year's F24 account, then the creation form, where the payment date is entered.
        Dim lForm As New frmRitenuteDaVersare
        Using lRisposte As New RispostaFinestre(Sub(f)
                                                    Dim lCrea As CCreaF24 = TryCast(MainController.TrovaCaller(f), CCreaF24)
                                                    If lCrea IsNot Nothing Then
                                                        ' The payment date entered and "use offsets" unticked (no 770 year given).
                                                        lCrea.DataVersamento = New Date(2035, 5, 16)
                                                        lCrea.UsaCompensazioni = False
                                                        lCrea.RefreshControls(f)
                                                    End If
                                                End Sub)
            ' The program makes the F24 creation's options once frmMain has started.
            gProgrammaInizializzato = True
            lForm.Show()
            Dim lGriglia As System.Windows.Forms.DataGridView = lForm.Controls.OfType(Of System.Windows.Forms.DataGridView).Single()
            Dim lRiga As System.Windows.Forms.DataGridViewRow = lGriglia.Rows.Cast(Of System.Windows.Forms.DataGridViewRow).Single(Function(r) CType(r.Tag, CRitenutaDaVersare).LinkFattura.Id = lFattura.Id)
            lRiga.Cells("colScelta").Value = True
            RispostaFinestre.Pulsanti(lForm.Controls).Single(Function(b) b.Text = "Crea F24").PerformClick()
            gProgrammaInizializzato = False
            Assert.True(lRisposte.Viste.Count >= 2, String.Join(" | ", lRisposte.Viste))
        End Using
        lForm.Close()

        Dim lModelli As New CPerCollection(True, Nothing, MainDB)
        lModelli.ListaCondizioni.AggiungiFiltro("", "Id_Condominio", "=", CStr(lEsercizio.LinkCondominio.Id))
        lModelli.CaricaElementi(GetType(CF24), "", False, TipoCaricamentoFigli.Delegato)
        Dim lF24 As CF24 = lModelli.Cast(Of CF24).Single()
        Dim lErario As CF24_Erario_Dettaglio = lF24.Erario.Cast(Of CF24_Erario_Dettaglio).Single()
        Assert.Equal({"1040", "200", "4", "2035"}, {lErario.LinkCodiceTributo.Valore, CStr(CDec(lErario.ImportoVersato)), CStr(lErario.MeseRiferimento), CStr(lErario.AnnoRiferimento)})
        Assert.Equal(lConto.LinkContoCondominio.Id, lF24.LinkPonteCC.Id)

        ' The F24 goes into the bank flow of payment orders, which writes the telematic file for the taxpayer.
        Dim lFlusso As New CFlussoF24 With {.GestoreDb = MainDB}
        lFlusso.LinkTipo = New CCatalogo With {.Valore = "IN"}
        lFlusso.F24Scelti = lModelli
        Dim lFiles As List(Of CFileF24Entratel)
        Using lRisposte As New RispostaFinestre(Nothing)
            lFiles = lFlusso.CreaTestoEntratel(eTipoF24Entratel.Contribuente, Nothing)
        End Using
        Assert.True(lFlusso.LOG.Count = 0, String.Join(" | ", lFlusso.LOG.Select(Function(m) m.Gruppo & ": " & m.Testo)))
        Dim lFile As CFileF24Entratel = Assert.Single(lFiles)
        Dim lRecord As String() = lFile.Testo.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal({"A", "M", "V", "Z"}, lRecord.Select(Function(r) r.Substring(0, 1)).ToArray())
        Assert.All(lRecord, Sub(r) Assert.Equal(1898, r.Length))
        Assert.StartsWith("M80000080004     00000001", lRecord(1))
        ' V: the taxpayer, the payment date, the total in cents, the IBAN debited, then the Erario line: tax code 1040,
        ' month 0004 of 2035, 200.00 owed.
        Assert.StartsWith("V80000080004     00000001" & "16052035" & "000000000020000" & "IT13X0306901600000012345678" & "1040" & "00042035" & "000000000020000", lRecord(2))
        Assert.StartsWith("Z" & Space(14) & "000000001" & "000000001", lRecord(3))
    End Sub

    ''' <summary>
    ''' A condominium (with its fiscal representative) whose supplier's withholding of pImponibile * 20% is booked and then
    ''' paid with an F24 on pDataVersamento under tax code 1040 for month pMese (the F24's confirmation records the payment).
    ''' </summary>
    Private Shared Function NuovoCondominioConRitenutaVersata(pNome As String, pCodiceFiscale As String, pAnno As Integer, pMese As Integer,
                                                             pImponibile As Decimal, pDataVersamento As Date) As CEsercizio
        Dim lEsercizio As CEsercizio = NuovoEsercizioCondominio(pNome, pCodiceFiscale, pAnno)
        Dim lAmministratore As New CAmministratore With {.GestoreDb = MainDB, .LinkAnagrafica = NuovoFornitore("Rossi Mario " & pNome, "RSSMRA80A01H501U", "1040")}
        Assert.Equal(SqlRisultato.srOk, lAmministratore.Persisti(True, False))
        lEsercizio.LinkCondominio.LinkRappresentanteFiscale = lAmministratore
        lEsercizio.LinkCondominio.LinkRappresentanteFiscale770 = lAmministratore
        Assert.Equal(SqlRisultato.srOk, lEsercizio.LinkCondominio.Persisti(True, False))
        Dim lFornitore As CAnagrafica = NuovoFornitore("Fornitore " & pNome, "01234567897", "1040")
        Dim lFattura As CFattura = NuovaFatturaConRitenuta(lEsercizio, lFornitore, "R" & pMese, New Date(pAnno, pMese, 2), pImponibile, pImponibile * 1.02D, New Date(pAnno, pMese, 10))
        Assert.True(RitenutaDaContabilizzare(lFattura).Contabilizza())
        Dim lDaVersare As New CRitenuteDaVersare
        lDaVersare.LinkCondominio = lEsercizio.LinkCondominio
        Dim lReg As CRegistrazioneContabile = lDaVersare.Ritenute.Cast(Of CRitenutaDaVersare).Single().LinkRegistrazioneRA
        ' The F24 paid on pDataVersamento with its Erario line for the withholding; confirming it records the payment.
        Dim lF24 As New CF24 With {.GestoreDb = MainDB, .LinkCondominio = lEsercizio.LinkCondominio, .DataVersamento = pDataVersamento, .Confermato = True}
        Dim lErario As CF24_Erario_Dettaglio = CType(lF24.Erario.AggiungiNuovo(), CF24_Erario_Dettaglio)
        lErario.LinkCodiceTributo = Tributo("1040")
        lErario.LinkRegistrazioneContabile = lReg
        lErario.AnnoRiferimento = pAnno
        lErario.MeseRiferimento = pMese
        lErario.ImportoVersato = pImponibile * 0.2D
        Assert.Equal(SqlRisultato.srOk, lF24.Persisti(True, False))
        Dim lLog As New List(Of CMessaggio)
        Assert.True(lErario.AggiornaCollegamentoInPagamento(True, lLog, False), String.Join(" | ", lLog.Select(Function(m) m.Testo)))
        Return lEsercizio
    End Function

    <Fact>
    Public Sub Il770DelleRitenuteVersateSiVerificaSegnalaIlCodiceFiscaleErratoSiScriveESiInvia()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        mMSPatch.Patch_FiscaliTipologiaInvio(Nothing, Nothing)
        Dim lBuono As CCondominio = NuovoCondominioConRitenutaVersata("Condominio 770 uno", "80000090003", 2036, 4, 1000D, New Date(2036, 5, 16)).LinkCondominio
        Dim lEsercizioErrato As CEsercizio = NuovoCondominioConRitenutaVersata("Condominio 770 due", "80000100000", 2036, 6, 500D, New Date(2036, 7, 16))
        Dim lErrato As CCondominio = lEsercizioErrato.LinkCondominio
        ' Its November withholding is booked but not paid yet.
        Dim lNonVersata As CFattura = NuovaFatturaConRitenuta(lEsercizioErrato, NuovoFornitore("Fornitore novembre", "01234567897", "1040"), "N11", New Date(2036, 11, 2), 300D, 306D, New Date(2036, 11, 10))
        Assert.True(RitenutaDaContabilizzare(lNonVersata).Contabilizza())
        ' The second condominium's code came in wrong (its check digit is off).
        MainDB.EseguiSqlConParametri("UPDATE condomini SET cf = @p0 WHERE id = @p1", "80000100001", lErrato.Id)

        ' Fiscali > Modello 770 telematico > Verifica CU/770 telematico, "Modello 770", year 2036, both condominiums
        ' chosen: the paid withholding of the year, one model per condominium, checked.
        Dim lCondomini As New CPerCollection(GetType(CCondominio))
        lCondomini.AggiungiNuovo(MainDB.CaricaOggettoDaCampoNumerico(GetType(CCondominio), "id", lBuono.Id, True))
        lCondomini.AggiungiNuovo(MainDB.CaricaOggettoDaCampoNumerico(GetType(CCondominio), "id", lErrato.Id, True))
        Dim lInvio As New CFiscali_Invio_770 With {.AnnoFiscale = 2036}
        Dim lPagate As CRitenutePagate = MainGestoreFiscali.GetRitenutePagate(lInvio.AnnoFiscale, lCondomini)
        lInvio.Modelli.AggiungiSottoCollezione(lPagate.InizializzaModelli(lPagate.GetDettagli(False, eTipoOrdinamento.eTO_Data)))
        Assert.Equal(2, lInvio.Modelli.Count)
        Dim lPrincipale As Object = MainController.MainForm
        Using lMain As New frmMain()
            MainController.MainForm = lMain
            Try
                lInvio.ElaboraDati(False, False)
            Finally
                MainController.MainForm = lPrincipale
            End Try
        End Using
        Dim lTesti As List(Of String) = lInvio.Log.Select(Function(m) m.Gruppo & ": " & m.Testo).ToList()
        Assert.Contains(lTesti, Function(t) t.Contains("Codice fiscale del condominio errato: 80000100001"))
        ' The withholding still to pay goes into the ST frame, and the user is told where to see it.
        Assert.Contains(lTesti, Function(t) t.Contains("Presenza di ritenute operate ma non ancora versate (60,00"))
        Assert.Contains(lTesti, Function(t) t.Contains("menu &Fiscali - F24 - Ritenute da versare"))
        Assert.DoesNotContain(lTesti, Function(t) t.Contains("errato: 80000090003"))
        Assert.Equal(eFiscali_RisultatoVerificaDati.Errore, lInvio.RisultatoVerificaDati)

        ' The good condominium's model written as the telematic file: head A (supply 77S of the next year), record B,
        ' record D with the ST line (month 04/2036, 200.00 withheld and paid under 1040 on 16/05/2036), tail Z.
        Dim lModello As CFiscali_Modello_770 = lInvio.Modelli.Cast(Of CFiscali_Modello_770).Single(Function(m) m.LinkCondominio.Id = lBuono.Id)
        Dim lInvioBuono As New CFiscali_Invio_770 With {.AnnoFiscale = 2036}
        lInvioBuono.DatiPresentazione = New CFiscali_DatiPresentazione With {.Intermediario_CF = "RSSMRA80A01H501U"}
        lInvioBuono.Modelli.AggiungiNuovo(lModello)
        Dim lFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "m770_" & Guid.NewGuid.ToString("N") & ".770")
        ' (A log of the creation is shown in a window, which the user closes.)
        Using lRisposte As New RispostaFinestre(Nothing)
            Assert.True(lInvioBuono.CreaFile(lFile), String.Join(" | ", lInvioBuono.Log.Select(Function(m) m.Testo)))
        End Using
        Dim lRighe As String() = IO.File.ReadAllLines(lFile)
        Assert.Equal({"A", "B", "D", "Z"}, lRighe.Select(Function(r) r.Substring(0, 1)).ToArray())
        Assert.All(lRighe, Sub(r) Assert.Equal(1898, r.Length))
        Assert.StartsWith("A" & Space(14) & "77S37" & "10" & "RSSMRA80A01H501U", lRighe(0))
        Assert.StartsWith("B80000090003     00000001", lRighe(1))
        Assert.StartsWith("D80000090003     00000001", lRighe(2))
        Assert.Equal("ST001001" & "042036".PadRight(16) & "ST001002" & "200,00".PadLeft(16) & "ST001009" & "1040".PadRight(16) &
                     "ST001010" & "200,00".PadLeft(16) & "ST001012" & "16052036".PadRight(16), lRighe(2).Substring(89, 5 * 24))
        Assert.StartsWith("Z" & Space(14) & "000000001" & "000000000" & "000000001", lRighe(3))

        ' Sent to the services stand-in, which records it.
        Try
            StandIn.ConCentroServizi("004713", New CCatalogo With {.Valore = "770", .Descrizione = "Modello 770", .DescrizioneBreve = "770"}, Sub(lServer As StandIn)
                Dim lLog As New List(Of CMessaggio)
                lInvioBuono.UploadFile(lLog, lFile, False)
                Assert.Contains(lLog, Function(m) m.Testo.Contains("file ricevuto correttamente dal server ""Modello 770"""))
                Dim lRegistrati As String() = IO.Directory.GetFiles(lServer.CartellaDati, "*.txt", IO.SearchOption.AllDirectories).Where(Function(f) Not f.EndsWith("invii.txt")).ToArray()
                Assert.Equal(IO.File.ReadAllText(lFile), IO.File.ReadAllText(Assert.Single(lRegistrati)))
            End Sub)
        Finally
            IO.File.Delete(lFile)
            IO.File.Delete(lInvioBuono.GetPercorsoFileLog(lFile))
        End Try
    End Sub

    <Fact>
    Public Sub IlCassettoFiscaleScaricatoDalPortaleDiventaIlFile770DelCondominio()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        mMSPatch.Patch_FiscaliTipologiaInvio(Nothing, Nothing)
        ' The drawer import works on the year before the current one.
        Dim lAnno As Integer = Today.Year - 1
        Dim lEsercizio As CEsercizio = NuovoEsercizioCondominio("Condominio cassetto", "80000110009", lAnno)
        Dim lCondominio As CCondominio = lEsercizio.LinkCondominio
        Dim lAmministratore As New CAmministratore With {.GestoreDb = MainDB, .LinkAnagrafica = NuovoFornitore("Rossi Mario cassetto", "RSSMRA80A01H501U", "1040")}
        Assert.Equal(SqlRisultato.srOk, lAmministratore.Persisti(True, False))
        ' The portal credentials on the administrator's card (kept encrypted with the saved card's key).
        lAmministratore.SetADE_Utente("AMMINISTRATORE1")
        lAmministratore.SetADE_Password("Password.2025")
        lAmministratore.SetADE_PIN("1234567890")
        Assert.Equal(SqlRisultato.srOk, lAmministratore.Persisti(True, False))
        lCondominio.LinkRappresentanteFiscale = lAmministratore
        Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, False))

        Dim lCartella As String = IO.Path.Combine(IO.Path.GetTempPath(), "cassetto_" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(lCartella)
        Using lPortale As New PortaleAdE.CPortale(PortaleAdE.CDatiPortale.Predefiniti())
            ' The condominium has delegated its drawer to the administrator: two withholding payments of the year, one of
            ' the year before and a payment of another tax.
            lPortale.Dati.Deleghe.Add(New PortaleAdE.CDelegaPortale With {.CodiceFiscaleCondominio = "80000110009", .Intermediario = "RSSMRA80A01H501U"})
            lPortale.Dati.Versamenti.Add(New PortaleAdE.CVersamentoF24 With {.CodiceFiscale = "80000110009", .Data = New Date(lAnno, 4, 16), .CodiceTributo = "1040", .AnnoRiferimento = CStr(lAnno), .MeseRiferimento = "0003", .ImportoDebito = 1200.5D})
            lPortale.Dati.Versamenti.Add(New PortaleAdE.CVersamentoF24 With {.CodiceFiscale = "80000110009", .Data = New Date(lAnno, 6, 16), .CodiceTributo = "1040", .AnnoRiferimento = CStr(lAnno), .MeseRiferimento = "0005", .ImportoDebito = 150D})
            lPortale.Dati.Versamenti.Add(New PortaleAdE.CVersamentoF24 With {.CodiceFiscale = "80000110009", .Data = New Date(lAnno, 1, 16), .CodiceTributo = "1040", .AnnoRiferimento = CStr(lAnno - 1), .MeseRiferimento = "0012", .ImportoDebito = 90D})
            lPortale.Dati.Versamenti.Add(New PortaleAdE.CVersamentoF24 With {.CodiceFiscale = "80000110009", .Data = New Date(lAnno, 6, 16), .CodiceTributo = "3918", .AnnoRiferimento = CStr(lAnno), .ImportoDebito = 300D})
            MainGestoreGeCoWebScaping.Impostazioni.URL_PortaleAdE = lPortale.Indirizzo
            Try
                ' The service behind the download (ADECAFI) is not active on a demo: the program refuses the login there.
                Dim lCassetto As New CFiscali_Cassetto With {.LinkCondominio = lCondominio}
                Dim lLogin As CGestoreGeCoWebScaping_Login = MainGestoreGeCoWebScaping.InizializzaLogin(lAmministratore, lCassetto.GetServizio())
                Assert.False(MainGestoreGeCoWebScaping.IsLoginValida(lLogin, New List(Of CMessaggio), "Cassetto", False))

                ' Behind that check, as CFiscali_Cassetto.Download goes on: the drawer's F24 file (with the credits) through
                ' the library, its text fixed and read into the drawer's lines.
                lLogin.Servizio = Nothing
                Dim lSessione As CGestoreGeCoWebScaping_Sessione = MainGestoreGeCoWebScaping.GetSessione(lLogin)
                Dim lEsito As GecoWebScraping.Classi.CEsitoOperazione = lSessione.Form.OttieniFileF24Sync(lLogin.Utente, lLogin.Password, lLogin.PIN, "80000110009", lLogin.CodiceSegretoIntermediario,
                                                                                     New Date(lAnno, 1, 1), Today, GecoWebScraping.Classi.TipoFileF24Enum.SaldiEstrail, GecoWebScraping.Classi.FormatoFile.XLS,
                                                                                     New Threading.CancellationTokenSource, "", "", False, lLogin.ModalitàAccesso, lLogin.SuggerisciMostraBrowser, False, 30)
                Assert.True(lEsito.esito = GecoWebScraping.Classi.EsitoOperazioneEnum.Completata, lEsito.descrizione)
                lCassetto.Testo = FISCALI_FixTestoCassetto(Text.Encoding.UTF8.GetString(Convert.FromBase64String(lEsito.datoAggiuntivo)))
                lCassetto.ElaboraTesto()
                ' (The other tax, 3918, is not among the archive's codes.)
                Assert.Equal({"1040 12/" & (lAnno - 1) & " 90,00", "1040 03/" & lAnno & " 1200,50", " 00/" & lAnno & " 300,00", "1040 05/" & lAnno & " 150,00"},
                             lCassetto.Dettagli.Cast(Of CFiscali_Cassetto_Dettaglio).OrderBy(Function(d) d.Data).ThenBy(Function(d) CStr(d.LinkCodiceTributo?.Valore)).
                                 Select(Function(d) d.LinkCodiceTributo?.Valore & " " & Format(d.Mese, "00") & "/" & d.Anno & " " & FISCALI_ImportoNP(d.ImportoVersato)).ToArray())

                ' frmMain's import (Importa cassetto fiscale da AdE) writes the 770 of the year into the chosen folder.
                Using lMain As New frmMain(), lRisposte As New RispostaFinestre(Nothing)
                    Dim lModello As CFiscali_Modello_770 = lMain.ElaboraTestoCassettoFiscale(lAnno, lCassetto, lCartella, "80000110009")
                    Assert.Equal(2, lModello.LinkRecordB.LinkD.ST.Count)
                End Using
            Finally
                MainGestoreGeCoWebScaping.Impostazioni.URL_PortaleAdE = ""
            End Try
        End Using
        Try
            Dim lRighe As String() = IO.File.ReadAllLines(IO.Path.Combine(lCartella, "80000110009.770"))
            Assert.Equal({"A", "B", "D", "Z"}, lRighe.Select(Function(r) r.Substring(0, 1)).ToArray())
            Assert.All(lRighe, Sub(r) Assert.Equal(1898, r.Length))
            Assert.StartsWith("A" & Space(14) & "77S" & Format((lAnno + 1) Mod 100, "00") & "10" & CF_BAIO, lRighe(0))
            ' The two payments of the year, by payment date, as the ST lines of the drawer's 770.
            Assert.Equal("D80000110009     00000001", lRighe(2).Substring(0, 25))
            Assert.Equal("ST001001" & ("03" & lAnno).PadRight(16) & "ST001002" & "1200,50".PadLeft(16) & "ST001009" & "1040".PadRight(16) &
                         "ST001010" & "1200,50".PadLeft(16) & "ST001012" & Format(New Date(lAnno, 4, 16), "ddMMyyyy").PadRight(16) &
                         "ST002001" & ("05" & lAnno).PadRight(16), lRighe(2).Substring(89, 6 * 24))
        Finally
            IO.Directory.Delete(lCartella, True)
        End Try
    End Sub

    ''' <summary>
    ''' Fiscali > Variazione dati condomini > Crea file telematico AA5/AA6: each row of the chosen CSV is a B record, and
    ''' the head record names as sender the intermediary that the rows commit to the telematic presentation.
    ''' </summary>
    <Fact>
    Public Sub IlFileTelematicoAA5HaComeFornitoreLIntermediarioDelleSueRighe()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCampi As String() = Enumerable.Repeat("", 23).ToArray()
        lCampi(0) = "80000130007" : lCampi(1) = "Condominio AA5" : lCampi(13) = "2" : lCampi(14) = "01/03/2025" : lCampi(15) = "51"
        lCampi(12) = "RSSMRA80A01H501U" : lCampi(19) = "BNCGNN70A01L219X" : lCampi(21) = "1" : lCampi(22) = "02/03/2025"
        Dim lFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "aa5_" & Guid.NewGuid.ToString("N"))
        IO.File.WriteAllText(lFile & ".csv", String.Join(";", Enumerable.Range(0, 23)) & vbLf & String.Join(";", lCampi) & vbLf)
        Try
            ' The one name, with no extension, answers both the choice of the CSV and the saving of the file: each dialog
            ' adds its own.
            Using lMain As New frmMain()
                Dim lTesti As List(Of String) = StrumentiTests.RispondiAiDialoghi(System.Windows.Forms.DialogResult.OK, Sub() lMain.mnuAA6_CreaFileTelematico.PerformClick(), lFile)
                Assert.Contains(lTesti, Function(t) t.Contains("File creato con successo (1 modelli)"))
            End Using
            Dim lRighe As String() = IO.File.ReadAllLines(lFile & ".aa5")
            Assert.Equal({"A", "B", "Z"}, lRighe.Select(Function(r) r.Substring(0, 1)).ToArray())
            Assert.Equal("AA508" & "00" & "BNCGNN70A01L219X", lRighe(0).Substring(15, 23))
        Finally
            IO.File.Delete(lFile & ".csv")
            IO.File.Delete(lFile & ".aa5")
        End Try
    End Sub

    <Fact>
    Public Sub IlQuadroSTCheNonStaInUnRecordProsegueNeiRecordDelloStessoModuloEDodiciRigheFannoUnModulo()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        mMSPatch.Patch_FiscaliTipologiaInvio(Nothing, Nothing)
        Dim lModello As New CFiscali_Modello_770 With {.AnnoFiscale = 2037, .LinkCondominio = NuovoEsercizioCondominio("Condominio ST lungo", "80000120008", 2037).LinkCondominio}
        lModello.InizializzaRecordB()
        lModello.InizializzaTipologieInvii(MainGestoreFiscali.Catalogo_NuovoInvio)
        lModello.LinkRecordB.LinkD = New CFiscali_Modello_770_D With {.LinkB = lModello.LinkRecordB}
        ' Thirteen late payments of the year (withholding, interest and "ravvedimento": seven fields a line).
        For lMese As Integer = 1 To 13
            Dim lST As CFiscali_Modello_770_ST = CType(lModello.LinkRecordB.LinkD.ST.AggiungiNuovo(), CFiscali_Modello_770_ST)
            lST.LinkCodiceTributo = Tributo("1040")
            lST.Anno = 2037
            lST.Mese = If(lMese > 12, 12, lMese)
            lST.Data = New Date(2038, 1, 20).AddDays(lMese)
            lST.Ritenuta = 100D
            lST.Interessi = 1.5D
            lST.Ravvedimento = True
            lST.ImportoVersato = 101.5D
        Next
        Dim lInvio As New CFiscali_Invio_770 With {.AnnoFiscale = 2037}
        lInvio.DatiPresentazione = New CFiscali_DatiPresentazione With {.Intermediario_CF = "RSSMRA80A01H501U"}
        lInvio.Modelli.AggiungiNuovo(lModello)
        Dim lFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "m770_" & Guid.NewGuid.ToString("N") & ".770")
        Try
            Using lRisposte As New RispostaFinestre(Nothing)
                Assert.True(lInvio.CreaFile(lFile), String.Join(" | ", lInvio.Log.Select(Function(m) m.Testo)))
            End Using
            Dim lRighe As String() = IO.File.ReadAllLines(lFile)
            Assert.All(lRighe, Sub(r) Assert.Equal(1898, r.Length))
            ' Module 1 holds ST lines 1-12 (12 x 168 characters) in two D records, module 2 the thirteenth, again as line 1.
            Assert.Equal({"A", "B", "D80000120008     00000001", "D80000120008     00000001", "D80000120008     00000002", "Z"},
                         lRighe.Select(Function(r) If(r.StartsWith("D"), r.Substring(0, 25), r.Substring(0, 1))).ToArray())
            Assert.Equal("ST001001" & "012037".PadRight(16), lRighe(2).Substring(89, 24))
            ' The first record is filled with whole fields (75 of them: up to column 1889), the rest go on in the next.
            Assert.Equal("ST011009", lRighe(2).Substring(89 + 74 * 24, 8))
            Assert.Equal("ST011010", lRighe(3).Substring(89, 8))
            Assert.Equal("ST001001" & "122037".PadRight(16), lRighe(4).Substring(89, 24))
            Assert.DoesNotContain("ST013", String.Join("", lRighe))
            Assert.StartsWith("Z" & Space(14) & "000000001" & "000000000" & "000000003", lRighe(5))
        Finally
            IO.File.Delete(lFile)
            IO.File.Delete(lInvio.GetPercorsoFileLog(lFile))
        End Try
    End Sub

    <Fact>
    Public Sub IlCreditoDelQuadroSXEIlResiduoDaCompensareENegativoSeSiUsaPiuDelCredito()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        mMSPatch.Patch_FiscaliTipologiaInvio(Nothing, Nothing)
        Dim lCondominio As CCondominio = NuovoCondominioConRitenutaVersata("Condominio 770 crediti", "80000130007", 2038, 2, 400D, New Date(2038, 3, 16)).LinkCondominio
        Dim lCondomini As New CPerCollection(GetType(CCondominio))
        lCondomini.AggiungiNuovo(MainDB.CaricaOggettoDaCampoNumerico(GetType(CCondominio), "id", lCondominio.Id, True))
        Dim lInvio As New CFiscali_Invio_770 With {.AnnoFiscale = 2038}
        Dim lPagate As CRitenutePagate = MainGestoreFiscali.GetRitenutePagate(lInvio.AnnoFiscale, lCondomini)
        lInvio.Modelli.AggiungiSottoCollezione(lPagate.InizializzaModelli(lPagate.GetDettagli(False, eTipoOrdinamento.eTO_Data)))
        Dim lModello As CFiscali_Modello_770 = lInvio.Modelli.Cast(Of CFiscali_Modello_770).Single()
        ' A credit of 100.00 from last year's 770, 30.00 of it used in F24 (6782) and 80.00 asked back: 10.00 too much.
        With lModello.GetTipologiaInvio()
            .CreditoAnnoPrecedente = 100D
            .CreditoUsatoInF24_6782 = 30D
            .CreditoChiestoComeRimborso = 80D
            Assert.Equal(-10D, .GetTotaleCreditoDaCompensare())
        End With
        Dim lPrincipale As System.Windows.Forms.Form = MainController.MainForm
        MainController.MainForm = New System.Windows.Forms.Form
        Try
            lInvio.ElaboraDati(False, False)
        Finally
            MainController.MainForm.Dispose()
            MainController.MainForm = lPrincipale
        End Try
        Assert.Contains(lModello.Log, Function(m) m.Testo.StartsWith("Impossibile dichiarare il credito da compensare (importo negativo"))
        Assert.Equal(eFiscali_RisultatoVerificaDati.Errore, lModello.RisultatoVerificaDati)

        ' With 20.00 asked back, 50.00 is left to offset: the SX frame of the first record D (numbers right-aligned).
        lModello.GetTipologiaInvio().CreditoChiestoComeRimborso = 20D
        Dim lSX As String = lModello.CreaTestoSX(1, "")
        Assert.Equal("SX004001" & "100,00".PadLeft(16) & "SX004002" & "30,00".PadLeft(16) & "SX004004" & "70,00".PadLeft(16) &
                     "SX004005" & "50,00".PadLeft(16) & "SX004006" & "20,00".PadLeft(16) & "SX033002" & "50,00".PadLeft(16), lSX)
    End Sub

    <Fact>
    Public Sub LoStatoDelModelloCreatoEIlRiepilogoDegliInviiMostranoCioCheIlCentroServiziHaRicevuto()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        mMSPatch.Patch_FiscaliTipologiaInvio(Nothing, Nothing)
        ' (The status of the models created is kept for the fiscal year 2024, as the menu's summary reads it.)
        Dim lInviato As CCondominio = NuovoEsercizioCondominio("Condominio riepilogo uno", "80000140006", 2024).LinkCondominio
        Dim lMaiInviato As CCondominio = NuovoEsercizioCondominio("Condominio riepilogo due", "80000150005", 2024).LinkCondominio
        Dim lModello As New CFiscali_Modello_770 With {.AnnoFiscale = 2024, .LinkCondominio = lInviato}
        lModello.InizializzaRecordB()
        lModello.InizializzaTipologieInvii(MainGestoreFiscali.Catalogo_NuovoInvio)
        lModello.LinkRecordB.LinkD = New CFiscali_Modello_770_D With {.LinkB = lModello.LinkRecordB}
        Dim lST As CFiscali_Modello_770_ST = CType(lModello.LinkRecordB.LinkD.ST.AggiungiNuovo(), CFiscali_Modello_770_ST)
        lST.LinkCodiceTributo = Tributo("1040")
        lST.Anno = 2024
        lST.Mese = 9
        lST.Data = New Date(2024, 10, 16)
        lST.Ritenuta = 80D
        lST.ImportoVersato = 80D
        Dim lInvio As New CFiscali_Invio_770 With {.AnnoFiscale = 2024}
        lInvio.DatiPresentazione = New CFiscali_DatiPresentazione With {.Intermediario_CF = "RSSMRA80A01H501U"}
        lInvio.Modelli.AggiungiNuovo(lModello)
        Dim lFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "m770_" & Guid.NewGuid.ToString("N") & ".770")
        Using lRisposte As New RispostaFinestre(Nothing)
            Assert.True(lInvio.CreaFile(lFile), String.Join(" | ", lInvio.Log.Select(Function(m) m.Testo)))
        End Using

        ' Fiscali > Modello 770 telematico > Stato modelli fiscali creati/stampati: the file's creation is recorded for
        ' the condominium (and for it alone).
        For Each lCondominio In {lInviato, lMaiInviato}
            Dim lStato As CPerCollection = MainGestoreFiscali.GetParametriStatoModelliFiscali(lCondominio, New CFiscali_Modello_770 With {.AnnoFiscale = 2024, .LinkCondominio = lCondominio}, eTipoParametroStatoModello.CreazioneFile)
            Assert.Equal(If(lCondominio Is lInviato, 1, 0), lStato.Count)
        Next

        ' Sent twice (the second replacing the first); the summary of the sendings (Riepilogo invii) asks the services
        ' about both condominiums.
        Try
            StandIn.ConCentroServizi("004714", New CCatalogo With {.Valore = "770", .Descrizione = "Modello 770", .DescrizioneBreve = "770"}, Sub(lServer As StandIn)
                For lVolta As Integer = 1 To 2
                    Dim lLog As New List(Of CMessaggio)
                    lInvio.UploadFile(lLog, lFile, False)
                    Assert.Contains(lLog, Function(m) m.Testo.Contains("file ricevuto correttamente"))
                    Threading.Thread.Sleep(20)
                Next
                Dim lUltimo As String = IO.Path.GetFileNameWithoutExtension(IO.Directory.GetFiles(lServer.CartellaDati, "*_fiscali_cu.txt", IO.SearchOption.AllDirectories).Max())
                Dim lRiepilogo As List(Of CMessaggio)
                Using lRisposte As New RispostaFinestre(Nothing)
                    lRiepilogo = FISCALI_MostraRiepilogoInvii("770", 2024, "RIEPILOGO INVII MODELLO 770", New CCondominio() {lInviato, lMaiInviato})
                End Using
                Assert.Equal({"Condominio riepilogo uno (C.F. 80000140006): Protocollo " & lUltimo & " - tipo 1 - accettato",
                              "Condominio riepilogo due (C.F. 80000150005): Nessun invio per l'anno fiscale 2024"},
                             lRiepilogo.Select(Function(m) m.Gruppo & ": " & m.Testo).ToArray())
            End Sub)
        Finally
            IO.File.Delete(lFile)
            IO.File.Delete(lInvio.GetPercorsoFileLog(lFile))
        End Try
    End Sub

    <Fact>
    Public Sub UnArchivioNuovoHaICodiciTributoDelleRitenuteCheIlProgrammaCercaPerValore()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' The installation's base catalogue (the supplier's withholding code, the CU and 770 checks); no test creates these.
        For Each lCodice As String In {"1038", "1019", "1020"}
            Assert.NotNull(MainDB.TrovaCollezioneGlobale("CodiciTributoF24").TrovaIlPrimoDalValoreDelCampo("Valore", lCodice))
        Next
    End Sub

End Class
