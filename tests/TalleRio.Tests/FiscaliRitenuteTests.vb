Imports System.IO
Imports System.Windows.Forms
Imports CrystalDecisions.Shared

''' <summary>
''' The withholding jobs of the Fiscali and Flussi menus walked through their windows with suppliers who are people
''' (Rossi and Verdi, 20% under code 1040): their names in the withholding lists, the F24 bank flow that finds the F24
''' and writes its Entratel file, the certification of the withholding operated printed per supplier, the Quadro AC
''' invoices of the supplier chosen, the sector studies' list, and the bonus-expense list of the year typed.
''' </summary>
<Collection("Archivio")>
Public Class FiscaliRitenuteTests

    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    ''' <summary>A supplier who is a person (surname and name, no company name) with withholding under code 1040, saved.</summary>
    Private Shared Function NuovaPersona(pCognome As String, pNome As String, pCodiceFiscale As String) As CAnagrafica
        Dim lPersona As New CAnagrafica
        lPersona.GestoreDb = MainDB
        lPersona.Cognome = pCognome
        lPersona.Nome = pNome
        lPersona.CodiceFiscale = pCodiceFiscale
        lPersona.LinkCodiceRitenutaAcconto = FiscaliTests.Tributo("1040")
        ' A new person's card comes with its addresses; the residence filled in.
        Dim lResidenza As CIndirizzo = lPersona.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Residenza)
        lResidenza.Indirizzo = "Via Verdi"
        lResidenza.NumeroCivico = "5"
        lResidenza.Comune = "Roma"
        lResidenza.Provincia = "RM"
        lResidenza.CAP = "00100"
        Assert.Equal(SqlRisultato.srOk, lPersona.Persisti(True, True))
        Return lPersona
    End Function

    Private Shared Function Codice() As String
        Return "R" & Guid.NewGuid.ToString("N").Substring(0, 7).ToUpper
    End Function

    ''' <summary>
    ''' Runs pAzione while each modal window it opens is handed once to pRispondi, on the window's own thread, after it has
    ''' shown; returns the titles of the windows seen.
    ''' </summary>
    Private Shared Function Rispondendo(pAzione As Action, pRispondi As Action(Of Form)) As List(Of String)
        Dim lViste As New HashSet(Of Form)
        Dim lTitoli As New List(Of String)
        Using lTimer As New Timer With {.Interval = 200}
            AddHandler lTimer.Tick, Sub()
                                        For Each lForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                            If Not lForm.Modal OrElse Not lViste.Add(lForm) Then Continue For
                                            lTitoli.Add(lForm.Text & " " & String.Join(" ", lForm.GetType.GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                                                                       Where(Function(f) f.FieldType Is GetType(String)).Select(Function(f) CStr(f.GetValue(lForm)))))
                                            Dim lModulo As Form = lForm
                                            lForm.BeginInvoke(New Action(Sub() pRispondi(lModulo)))
                                        Next
                                    End Sub
            lTimer.Start()
            Try
                pAzione()
            Finally
                lTimer.Stop()
            End Try
        End Using
        Return lTitoli
    End Function


    ''' <summary>Presses the button of pForm whose text is pTesto (a message box's Sì/No, a form's OK); False when it has none.</summary>
    Private Shared Function Premi(pForm As Form, ParamArray pTesti As String()) As Boolean
        Dim lPulsante As Button = MaschereGenerateTests.Discendenti(pForm).OfType(Of Button).FirstOrDefault(Function(b) pTesti.Contains(b.Text.Replace("&", "")))
        If lPulsante Is Nothing Then Return False
        lPulsante.PerformClick()
        Return True
    End Function

    ''' <summary>Answers Mono's save dialog as the user does: the file's name typed into its name box, then its Save button.</summary>
    Private Shared Function SalvaCome(pForm As Form, pFile As String) As Boolean
        Dim lCampoDialogo As Reflection.FieldInfo = pForm.GetType.GetField("owner", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim lDialogo As FileDialog = If(lCampoDialogo Is Nothing, Nothing, TryCast(lCampoDialogo.GetValue(pForm), FileDialog))
        If lDialogo Is Nothing Then Return False
        Dim lTipo As Type = GetType(FileDialog)
        Dim lNome As ComboBox = CType(lTipo.GetField("fileNameComboBox", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lDialogo), ComboBox)
        Dim lSalva As Button = CType(lTipo.GetField("openSaveButton", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lDialogo), Button)
        lNome.Text = pFile
        lSalva.PerformClick()
        Return True
    End Function

    Private Shared Function Griglia(pForm As Form) As DataGridView
        Return MaschereGenerateTests.Discendenti(pForm).OfType(Of DataGridView).Single()
    End Function

    <Fact>
    Public Sub IFornitoriPersoneSiVedonoPerNomeNelleRitenuteDaContabilizzareEDaVersare()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEsercizio As CEsercizio = FiscaliTests.NuovoEsercizioCondominio("Condominio Ritenute Persone", "91000000017", 2025)
        Dim lRossi As CAnagrafica = NuovaPersona("Rossi", "Mario", "RSSMRA80A01H501U")
        Dim lFattura As CFattura = FiscaliTests.NuovaFatturaConRitenuta(lEsercizio, lRossi, "12/A", New Date(2025, 3, 3), 1000D, 1020D, New Date(2025, 3, 20))

        ' Fiscali > Ritenute da contabilizzare: the row of the invoice names the supplier.
        gProgrammaInizializzato = True
        Dim lForm As New frmRitenuteDaContabilizzare
        Try
            Assert.Empty(Rispondendo(AddressOf lForm.Show, Sub(f) f.Close()))
            Dim lRiga As DataGridViewRow = Griglia(lForm).Rows.Cast(Of DataGridViewRow).Single(Function(r) CType(r.Tag, CRitenutaDaContabilizzare).LinkFattura.Id = lFattura.Id)
            Assert.Equal("ROSSI MARIO", CStr(lRiga.Cells("colFornitore").Value).ToUpper)
            Assert.True(CType(lRiga.Tag, CRitenutaDaContabilizzare).Contabilizza())
        Finally
            lForm.Close()
            gProgrammaInizializzato = False
        End Try

        ' Fiscali > Ritenute da versare: so does the withholding booked.
        Dim lDaVersare As New frmRitenuteDaVersare
        Try
            Assert.Empty(Rispondendo(AddressOf lDaVersare.Show, Sub(f) f.Close()))
            Dim lRiga As DataGridViewRow = Griglia(lDaVersare).Rows.Cast(Of DataGridViewRow).Single(Function(r) CType(r.Tag, CRitenutaDaVersare).LinkFattura.Id = lFattura.Id)
            Assert.Equal("ROSSI MARIO", CStr(lRiga.Cells("colFornitore").Value).ToUpper)
        Finally
            lDaVersare.Close()
        End Try
    End Sub

    <Fact>
    Public Sub IlQuadroACMostraLeFattureDelFornitoreSceltoNellAnno()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEsercizio As CEsercizio = FiscaliTests.NuovoEsercizioCondominio("Condominio Quadro AC", "91000000017", 2025)
        Dim lRossi As CAnagrafica = NuovaPersona("Rossi", "Mario", "RSSMRA80A01H501U")
        Dim lVerdi As CAnagrafica = NuovaPersona("Verdi", "Luigi", "VRDLGU75C15F205O")
        Dim lFattura12 As CFattura = FiscaliTests.NuovaFatturaConRitenuta(lEsercizio, lRossi, "12/A", New Date(2025, 3, 3), 1000D, 1020D, New Date(2025, 3, 20))
        Dim lFattura15 As CFattura = FiscaliTests.NuovaFatturaConRitenuta(lEsercizio, lVerdi, "15/B", New Date(2025, 4, 7), 500D, 510D, New Date(2025, 4, 22))

        ' Fiscali > Quadro AC opens on the year; its invoice list is read with no supplier yet.
        Dim lQuadro As New CFattureAC
        lQuadro.AnnoFiscale = 2025
        Assert.Empty(lQuadro.Fatture)

        ' The supplier chosen in the editor (as the controller sets a chosen link): that supplier's invoices, then the other's.
        For Each lScelta In {(lRossi, lFattura12), (lVerdi, lFattura15)}
            Dim lCampo As CField = lQuadro.getCampo("Id_Anagrafica")
            lCampo.LinkedElement = lScelta.Item1
            lCampo.EventManager.OnControlChange.Invoke(CObj(lCampo))
            Assert.Equal({lScelta.Item2.Id}, lQuadro.Fatture.Cast(Of CFattura).Select(Function(f) f.Id).ToArray())
        Next
    End Sub

    <Fact>
    Public Sub LaCertificazioneDelleRitenuteOperateSiStampaPerFornitore()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' A saved studio with its address, which heads the letters and the condominiums created from now on.
        Dim lStudioPrecedente As CAnagraficaStudio = MainInstaller.AnagraficaStudio
        Dim lStudio As CAnagraficaStudio = StampeTests.StudioSalvato("STUDIO DELLE RITENUTE", "Via degli Amministratori")
        MainInstaller.AnagraficaStudio = lStudio
        Try
            Dim lEsercizio As CEsercizio = FiscaliTests.NuovoEsercizioCondominio("Condominio Certificazione RA", "91000000017", 2025)
            Dim lIndirizzo As CIndirizzo = lEsercizio.LinkCondominio.Indirizzi.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
            lIndirizzo.TipoIndirizzo = eTipoIndirizzo.eTI_Residenza
            lIndirizzo.Indirizzo = "Via Roma"
            lIndirizzo.Comune = "ROMA"
            lIndirizzo.Provincia = "RM"
            Assert.Equal(SqlRisultato.srOk, lIndirizzo.Persisti(True, False))
            Dim lRossi As CAnagrafica = NuovaPersona("Rossi", "Mario", "RSSMRA80A01H501U")
            Dim lVerdi As CAnagrafica = NuovaPersona("Verdi", "Luigi", "VRDLGU75C15F205O")
            FiscaliTests.NuovaFatturaConRitenuta(lEsercizio, lRossi, "12/A", New Date(2025, 3, 3), 1000D, 1020D, New Date(2025, 3, 20))
            ' Half of the net of 15/B paid in the year: half of its amount and of its withholding are certified.
            FiscaliTests.NuovaFatturaConRitenuta(lEsercizio, lVerdi, "15/B", New Date(2025, 4, 7), 1000D, 510D, New Date(2025, 4, 22))

            ' Fiscali > Certificazione ritenuta d'acconto, the condominium chosen, Salva.
            Dim lCertificazione As New CRitenuteOperate
            lCertificazione.AnnoFiscale = 2025
            lCertificazione.Condomini.AggiungiNuovo(lEsercizio.LinkCondominio)
            Dim lSalvato As Boolean
            Dim lMessaggi As List(Of String) = Rispondendo(Sub() lSalvato = lCertificazione.salva(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing), Sub(f) f.Close())
            Assert.True(lSalvato)
            ' (Run from the test assembly's shadow copy, the postal country codes file is not found: that warning is closed.)
            Assert.DoesNotContain(lMessaggi, Function(m) m.Contains("Nessuna ritenuta"))

            Dim lViewer As frmCRViewer = Application.OpenForms.OfType(Of frmCRViewer).Last()
            Dim lOpzioni As COpzioniStampa = CType(GetType(frmCRViewer).GetField("mOpzioniStampa", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lViewer), COpzioniStampa)
            lViewer.Close()
            Assert.IsType(Of rptLetteraCertificazioneRitAcc)(lOpzioni.Report)
            Dim lFile As String = Path.Combine(StampeTests.NuovaCartella(), "Certificazioni.pdf")
            Assert.True(CR_EsportaReportSuDisco(lFile, False, ExportFormatType.PortableDocFormat, lOpzioni))
            Dim lTesto As String = StampeTests.TestoPdf(lFile)
            For Each lAtteso As String In {"Rossi Mario", "RSSMRA80A01H501U", "Verdi Luigi", "VRDLGU75C15F205O", "Condominio Certificazione RA", "91000000017", "12/A", "15/B"}
                Assert.Contains(lAtteso, lTesto)
            Next
            ' A letter per supplier: gross and withholding of Rossi (1000, 200) and of the half paid to Verdi (500, 100).
            Dim lRighe As List(Of CCR_Anagrafica) = CType(GetType(CrystalDecisions.CrystalReports.Engine.Table).GetProperty("DataSource", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                GetValue(lOpzioni.Report.Database.Tables("anagrafiche")), IEnumerable).Cast(Of CCR_Anagrafica).ToList()
            Assert.Equal({"RSSMRA80A01H501U 1000 200", "VRDLGU75C15F205O 500 100"},
                         lRighe.Select(Function(r) r.CodiceFiscale & " " & r.Importo1 & " " & r.Importo2).OrderBy(Function(t) t).ToArray())
        Finally
            MainInstaller.AnagraficaStudio = lStudioPrecedente
        End Try
    End Sub

    <Fact>
    Public Sub GliStudiDiSettoreElencanoICondominiDelRappresentanteConLeLoroUnita()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lAmministratore As New CAmministratore With {.GestoreDb = MainDB, .LinkAnagrafica = NuovaPersona("Neri", "Paolo", "NREPLA70A01H501Z")}
        Assert.Equal(SqlRisultato.srOk, lAmministratore.Persisti(True, False))
        Dim lAttivo As CEsercizio = FiscaliTests.NuovoEsercizioCondominio("Condominio Settore Uno", "91000000017", 2025)
        Dim lEscluso As CEsercizio = FiscaliTests.NuovoEsercizioCondominio("Condominio Settore Due", "91000000017", 2025)
        lEscluso.AbilitaStudiDiSettore = False
        Assert.Equal(SqlRisultato.srOk, lEscluso.Persisti(True, False))
        For Each lCondominio As CCondominio In {lAttivo.LinkCondominio, lEscluso.LinkCondominio}
            lCondominio.AbilitaStudiDiSettore = True
            lCondominio.LinkRappresentanteFiscaleStudiDiSettore = lAmministratore
            Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, False))
        Next
        Dim lEdificio As New CEdificio With {.GestoreDb = MainDB, .LinkCondominio = lAttivo.LinkCondominio, .Codice = "A"}
        Assert.Equal(SqlRisultato.srOk, lEdificio.Persisti(True, False))
        Dim lScala As New CScala With {.GestoreDb = MainDB, .LinkEdificio = lEdificio, .Codice = "A"}
        Assert.Equal(SqlRisultato.srOk, lScala.Persisti(True, False))
        Dim lProprietario As CAnagrafica = NuovaPersona("Rossi", "Mario", "RSSMRA80A01H501U")
        For i As Integer = 1 To 3
            Dim lUI As New CUnitàImmobiliare With {.GestoreDb = MainDB, .LinkScala = lScala, .Nome = "Int. " & i, .Interno = CStr(i)}
            Dim lLegame As CPonteQuotaUI = lUI.QuotePonte.AggiungiNuovo()
            lLegame.LinkAnagrafica = lProprietario
            lLegame.LinkTipoRuolo = MainDB.TrovaCollezioneGlobale("TipiRuoli").TrovaIlPrimoDalValoreDelCampo("Valore", "PR")
            lLegame.Percentuale = 100
            lLegame.PercentualeCatastale = 100
            lLegame.PercentualeDetrazionePartiComuni = 100
            Assert.Equal(SqlRisultato.srOk, lUI.Persisti(True, True))
        Next

        ' Fiscali > Studi di settore: the year and the representative chosen, Salva; the list comes up.
        Dim lStudi As New CStudiDiSettore
        lStudi.AnnoFiscale = 2025
        lStudi.LinkRappresentanteFiscale = lAmministratore
        Dim lElenco As List(Of CMessaggio) = Nothing
        Rispondendo(Sub() Assert.True(lStudi.salva(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)),
                    Sub(f)
                        If TypeOf f Is frmMessaggio Then lElenco = CType(GetType(frmMessaggio).GetField("mLista", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f), List(Of CMessaggio))
                        f.Close()
                    End Sub)
        Assert.NotNull(lElenco)
        Assert.Equal({"Condominio Settore Uno - C.F. 91000000017 - unità immobiliari: 3 - esercizi: 2025", "Condomini amministrati: 1", "Unità immobiliari amministrate: 3"},
                     lElenco.Select(Function(m) m.Testo).ToArray())
    End Sub

    <Fact>
    Public Sub LaCertificazioneSpeseStraordinarieMostraLAnnoDigitatoAlPrimoColpo()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEsercizio As CEsercizio = FiscaliTests.NuovoEsercizioCondominio("Condominio Bonus " & Codice(), "91000000017", 2025)
        lEsercizio.LinkCondominio.Codice = Codice()
        Assert.Equal(SqlRisultato.srOk, lEsercizio.LinkCondominio.Persisti(True, False))
        ' An expense of 2025 certified for the bonus, paid in May 2025.
        Dim lReg As CRegistrazioneContabile = FiscaliTests.NuovaFatturaConRitenuta(lEsercizio, NuovaPersona("Rossi", "Mario", "RSSMRA80A01H501U"), "L1",
                                                                                   New Date(2025, 5, 2), 1000D, 1020D, New Date(2025, 5, 10)).LinkRegistrazioneContabile
        lReg.CertificazioneStraordinaria = True
        lReg.LinkTipoCertificazioneStraordinaria = CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "22", "Intervento 22", True, Nothing, True, False, "22")
        Assert.Equal(SqlRisultato.srOk, lReg.Persisti(True, False))

        ' Fiscali > Certificazione spese straordinarie opens on 2024 with the condominium; the user types 2025 and moves on.
        Dim lCertificazione As New CCertificazioneSpeseStraordinarie
        lCertificazione.AnnoFiscale = 2024
        lCertificazione.Condomini.AggiungiNuovo(lEsercizio.LinkCondominio, , , , , True)
        Dim lMessaggi As List(Of String) = Rispondendo(Sub()
                                                           lCertificazione.RichiamaModifica(Nothing, Nothing)
                                                           Application.DoEvents()
                                                       End Sub, Sub(f) f.Close())
        Dim lForm As frmCertificazioneSpeseStraordinarie = Application.OpenForms.OfType(Of frmCertificazioneSpeseStraordinarie).Last()
        Try
            Assert.Empty(lMessaggi)
            Dim lSpese As ListView = CType(lForm.Controls.Find("lvwSpese", True).Single(), ListView)
            Assert.Equal(0, lSpese.Items.Count)
            Dim lAnno As Control = lForm.Controls.Find("txtAnnoFiscale", True).Single()
            lAnno.Text = "2025"
            lMessaggi = Rispondendo(Sub() GetType(Control).GetMethod("OnValidated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lAnno, {EventArgs.Empty}),
                                    Sub(f) f.Close())
            Assert.Empty(lMessaggi)
            Assert.Equal(2025, lCertificazione.AnnoFiscale)
            Assert.Equal({lReg.Id}, lCertificazione.Registrazioni.Cast(Of CCertificazioneSpeseStraordinarie_Registrazione).Select(Function(r) r.LinkRegistrazioneContabile.Id).ToArray())
            Assert.Equal(1, lSpese.Items.Count)
        Finally
            lForm.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Flussi > Modelli F24 telematici, a new sending flow saved with the F24 to pay of the two withholdings (1040, March 200
    ''' and April 100) of a condominium whose bank account has IBAN and SIA.
    ''' </summary>
    Private Function FlussoF24DelleDueRitenute() As CFlussoF24
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Assert.True(mMSPatch.PatchCreaCatalogoF24(Nothing, Nothing))
        Dim lEsercizio As CEsercizio = FiscaliTests.NuovoEsercizioCondominio("Condominio Flusso F24", "91000000017", 2025)
        Dim lIndirizzo As CIndirizzo = CType(lEsercizio.LinkCondominio.Indirizzi.AggiungiNuovo(), CIndirizzo)
        lIndirizzo.Indirizzo = "Via Roma"
        lIndirizzo.NumeroCivico = "3"
        lIndirizzo.Comune = "Torino"
        lIndirizzo.Provincia = "TO"
        lIndirizzo.CAP = "10121"
        ' The condominium's registry card (the taxpayer of the Entratel file) and its fiscal representative.
        FiscaliTests.NuovoFornitore("Condominio Flusso F24", "91000000017", "1040")
        Dim lAmministratore As New CAmministratore With {.GestoreDb = MainDB, .LinkAnagrafica = FiscaliTests.NuovoFornitore("Studio Amministrazioni srl", "01234567897", "1040")}
        Assert.Equal(SqlRisultato.srOk, lAmministratore.Persisti(True, False))
        lEsercizio.LinkCondominio.LinkRappresentanteFiscale = lAmministratore
        Assert.Equal(SqlRisultato.srOk, lEsercizio.LinkCondominio.Persisti(True, False))

        ' The bank account with IBAN and SIA, used for the year's F24.
        Dim lBanca As New CBanca With {.GestoreDb = MainDB, .Nome = "Banca Flussi", .ABI = "03069"}
        lBanca.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiBanca").TrovaIlPrimoDalValoreDelCampo("Valore", "1")
        Assert.Equal(SqlRisultato.srOk, lBanca.Persisti(True, False))
        Dim lFiliale As New CFiliale With {.GestoreDb = MainDB, .Nome = "Filiale Flussi", .CAB = "01600", .LinkBanca = lBanca}
        Assert.Equal(SqlRisultato.srOk, lFiliale.Persisti(True, False))
        Dim lConto As New CContoCorrente With {.GestoreDb = MainDB, .Numero = "000000012345678", .IBAN = "IT13X0306901600000012345678", .CodiceSIA = "A1B2C",
                                               .IntestatoA = lEsercizio.LinkCondominio.Nome, .LinkFiliale = lFiliale}
        Assert.Equal(SqlRisultato.srOk, lConto.Persisti(True, False))
        Dim lPonteCondominio As New CPonteCondominioConto With {.GestoreDb = MainDB, .LinkCondominio = lEsercizio.LinkCondominio, .LinkConto = lConto}
        Assert.Equal(SqlRisultato.srOk, lPonteCondominio.Persisti(True, False))
        Dim lPonte As New CPonteEsercizioConto With {.GestoreDb = MainDB, .LinkEsercizio = lEsercizio, .LinkContoCondominio = lPonteCondominio, .PredefinitoF24 = True}
        Assert.Equal(SqlRisultato.srOk, lPonte.Persisti(True, False))

        ' The F24 to pay of the two withholdings (1040, March 200 and April 100), not confirmed, due in ten days.
        Dim lF24 As New CF24 With {.GestoreDb = MainDB, .LinkCondominio = lEsercizio.LinkCondominio, .LinkPonteCC = lPonteCondominio, .DataVersamento = Today.AddDays(10)}
        For Each lRiga In {(3, 200D), (4, 100D)}
            Dim lErario As CF24_Erario_Dettaglio = CType(lF24.Erario.AggiungiNuovo(), CF24_Erario_Dettaglio)
            lErario.LinkCodiceTributo = FiscaliTests.Tributo("1040")
            lErario.LinkContoEsercizio = lPonte
            lErario.AnnoRiferimento = 2025
            lErario.MeseRiferimento = lRiga.Item1
            lErario.ImportoVersato = lRiga.Item2
        Next
        Assert.Equal(SqlRisultato.srOk, lF24.Persisti(True, True))

        ' Flussi > Modelli F24 telematici, a new sending flow: the F24 to pay are offered and this one is ticked.
        Dim lFlusso As New CFlussoF24 With {.GestoreDb = MainDB}
        lFlusso.LinkTipo = CatalogoGlobale_Crea("TipiFlussiMAV", "IN", "Invio", True, Nothing, True, False, "IN")
        Dim lPrincipale As New Form
        lPrincipale.Show()
        Dim lEsito As String = Nothing
        Try
            Rispondendo(Sub() lEsito = lFlusso.SelezionaF24(lPrincipale, "IN"),
                        Sub(f)
                            Dim lElenco As frmElencoGenerico = TryCast(f, frmElencoGenerico)
                            If lElenco Is Nothing Then Exit Sub
                            For Each lRiga As DataGridViewRow In Griglia(lElenco).Rows
                                If CType(lRiga.Tag, CF24).Id = lF24.Id Then lRiga.Cells("_Scelto").Value = True
                            Next
                            Premi(lElenco, "Scegli")
                        End Sub)
        Finally
            lPrincipale.Close()
        End Try
        Assert.Equal("", lEsito)
        Assert.Equal(SqlRisultato.srOk, lFlusso.Persisti(True, True))
        Return lFlusso
    End Function

    <Fact>
    Public Sub IlFlussoF24TrovaGliF24DaPagareEScriveIlFileEntratelConLeRigheTributo()
        Dim lFlusso As CFlussoF24 = FlussoF24DelleDueRitenute()

        ' Later the flow is opened again from the list (read from the archive) and its "Crea file Entratel" pressed: not
        ' sent by an intermediary (the taxpayer's file), saved where the user says; then the editor is left.
        FunzioniEStampeBralaTix.MainGarbage.Rimuovi()
        Dim lRiletto As CFlussoF24 = MainDB.CaricaOggettoDaCampoNumerico(GetType(CFlussoF24), "id", lFlusso.Id, True)
        Dim lFile As String = Path.Combine(StampeTests.NuovaCartella(), "flusso.f24")
        Dim lViste As List(Of String) = Rispondendo(Sub() lRiletto.RichiamaModificaModale(Nothing, Nothing),
                                                    Sub(f)
                                                        If Not Premi(f, If(TypeOf f Is frmEditorGenerico, "Annulla", "No")) Then Premi(f, "OK")
                                                    End Sub)
        Assert.DoesNotContain(lViste, Function(t) t.Contains("Nessun elemento"))
        Assert.Contains(lViste, Function(t) t.StartsWith("Flusso pagamenti F24"))
        lViste = Rispondendo(Sub() lRiletto.ElencoOperazioni.Cast(Of CPerProcedura).Single(Function(p) p.Nome = "Crea file Entratel").Esegui(),
                             Sub(f)
                                 If Not SalvaCome(f, lFile) AndAlso Not Premi(f, "No") Then Premi(f, "OK")
                             End Sub)
        Assert.True(File.Exists(lFile), String.Join(" | ", lViste))
        Assert.Contains(lViste, Function(t) t.Contains("intermediario"))
        Dim lEntratel As String() = File.ReadAllLines(lFile)
        Assert.Equal({"A", "M", "V", "Z"}, lEntratel.Select(Function(r) r.Substring(0, 1)).ToArray())
        Assert.StartsWith("A" & Space(14) & "F24A0", lEntratel(0))
        Assert.Contains("1040" & "0003" & "2025" & "000000000020000", lEntratel(2))
        Assert.Contains("1040" & "0004" & "2025" & "000000000010000", lEntratel(2))
    End Sub

    <Fact>
    Public Sub IlFlussoF24ScriveIlFileCBIConLeDueRigheTributo()
        ' The flow read again from the archive and its "Crea file CBI" pressed (no bank asked), saved where the user says.
        Dim lFlusso As CFlussoF24 = FlussoF24DelleDueRitenute()
        FunzioniEStampeBralaTix.MainGarbage.Rimuovi()
        Dim lRiletto As CFlussoF24 = MainDB.CaricaOggettoDaCampoNumerico(GetType(CFlussoF24), "id", lFlusso.Id, True)
        Dim lFile As String = Path.Combine(StampeTests.NuovaCartella(), "flusso.txt")
        Dim lViste As List(Of String) = Rispondendo(Sub() lRiletto.ElencoOperazioni.Cast(Of CPerProcedura).Single(Function(p) p.Nome = "Crea file CBI").Esegui(),
                                                    Sub(f)
                                                        If Not SalvaCome(f, lFile) AndAlso Not Premi(f, "No") Then Premi(f, "OK")
                                                    End Sub)
        Assert.True(File.Exists(lFile), String.Join(" | ", lViste))
        ' Its tax records (40): the two 1040 lines, March 200 and April 100 of 2025.
        Dim lTributi As String() = File.ReadAllLines(lFile).Where(Function(r) r.StartsWith(" 40")).ToArray()
        Assert.Equal(2, lTributi.Length)
        Assert.Contains("1040" & "0003" & "2025" & "000000000020000", lTributi(0))
        Assert.Contains("1040" & "0004" & "2025" & "000000000010000", lTributi(1))
    End Sub

    ''' <summary>The withholding entry of an invoice of pFornitore, paid over on each of pDate, saved.</summary>
    Private Shared Function RitenutaVersata(pEsercizio As CEsercizio, pFornitore As CAnagrafica, ParamArray pDate As Date()) As CRegistrazioneContabile
        Dim lFattura As CFattura = FiscaliTests.NuovaFatturaConRitenuta(pEsercizio, pFornitore, Codice(), New Date(2038, 2, 2), 1000D, 1020D, New Date(2038, 2, 10))
        Dim lRA As CRegistrazioneContabile = lFattura.LinkRegistrazioneContabile.InizializzaRegistrazioneConRitenutaAcconto(Nothing, eTipoRitenutaAcconto.eTRA_Ritenuta, 200D)
        For Each lData As Date In pDate
            Dim lPagamento As CRegistrazioneContabile_Pagamento = lRA.Pagamenti.AggiungiNuovo()
            lPagamento.LinkEsercizio = pEsercizio
            lPagamento.Data = lData
            lPagamento.Importo = 100D
            lPagamento.AnnoRitAcc = 2038
        Next
        lRA.GestoreDb = MainDB
        Assert.Equal(SqlRisultato.srOk, lRA.Persisti(True, False))
        Return lRA
    End Function

    <Fact>
    Public Sub LeRitenuteVersateEDaVersareSiLeggonoPerCondominioFornitoreEPeriodo()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lUno As CEsercizio = FiscaliTests.NuovoEsercizioCondominio("Condominio Versate Uno", "91000000017", 2038)
        Dim lRossi As CAnagrafica = NuovaPersona("Rossi", "Mario", "RSSMRA80A01H501U")
        Dim lVerdi As CAnagrafica = NuovaPersona("Verdi", "Luigi", "VRDLGU75C15F205O")
        ' Rossi's withholding in the first condominium paid over in March and in May; the others in March.
        Dim lRossiUno As CRegistrazioneContabile = RitenutaVersata(lUno, lRossi, New Date(2038, 3, 16), New Date(2038, 5, 16))
        Dim lVerdiUno As CRegistrazioneContabile = RitenutaVersata(lUno, lVerdi, New Date(2038, 3, 16))
        RitenutaVersata(FiscaliTests.NuovoEsercizioCondominio("Condominio Versate Due", "91000000017", 2038), lRossi, New Date(2038, 3, 16))
        Dim lId As Integer = lUno.LinkCondominio.Id
        Dim lVersate = Function(pIdFornitore As Integer, pDataI As Date, pDataF As Date) MainDB.CaricaTabella(CreaSQL_RitenuteVersate(lId, pIdFornitore, pDataI, pDataF), lId, pIdFornitore, pDataI, pDataF).
                                                                                           Rows.Cast(Of DataRow).Select(Function(r) CInt(r("idpagamento"))).OrderBy(Function(i) i).ToArray()
        Dim lPagamenti = Function(pRA As CRegistrazioneContabile) pRA.Pagamenti.Cast(Of CRegistrazioneContabile_Pagamento).Select(Function(p) p.Id)

        Assert.Equal({lPagamenti(lRossiUno).Min()}, lVersate(lRossi.Id, New Date(2038, 3, 1), New Date(2038, 3, 31)))
        Assert.Equal(lPagamenti(lRossiUno).Concat(lPagamenti(lVerdiUno)).OrderBy(Function(i) i).ToArray(), lVersate(0, Nothing, Nothing))
        ' The invoices whose withholding is still to pay over (none through F24): Rossi's in the first condominium.
        Assert.Equal({lRossiUno.LinkFatturaRitenutaAcconto.Id}, MainDB.CaricaTabella(CreaSQL_RitenuteDaVersare(lId, lRossi.Id), lId, lRossi.Id).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("idfattura"))).ToArray())
    End Sub

    <Fact>
    Public Sub LaSchedaDelFornitoreSalvaLaRitenutaDAccontoEIl770Spuntati()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' Archivi > Anagrafiche, Aggiungi: a supplier, its fiscal data "Ritenuta d'acconto" 20% and "770 / Certificazione unica" ticked.
        Dim lPersona As New CAnagrafica
        lPersona.GestoreDb = MainDB
        Dim lScheda = CType(MainController.CreaForm(lPersona, vModale:=False), frmAnagrafica)
        lScheda.txtCognome.Text = "Verdi"
        lScheda.txtNome.Text = "Luigi"
        lScheda.txtCodiceFiscale.Text = "VRDLGU75C15F205O"
        lScheda.chkFornitore.Checked = True
        lScheda.chkRitenutaAcconto.Checked = True
        lScheda.txtRitenutaAcconto.Text = "20"
        lScheda.chk770Unico.Checked = False
        lScheda.chk770Unico.Checked = True
        Dim lSalva = CType(GetType(frmAnagrafica).GetField("cmdSalvaEChiudi", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(lScheda), Button)
        EsercizioTests.ChiudendoIMessaggi(Sub() lSalva.PerformClick())
        Assert.NotEqual(0, lPersona.Id)
        Assert.Equal("S", CStr(MainDB.LeggiDaSqlConParametri("SELECT Soggetto_Rit_Acc FROM Anagrafica WHERE Id = @p0", lPersona.Id)))
        Assert.Equal("S", CStr(MainDB.LeggiDaSqlConParametri("SELECT Abilita_Modelli_Fiscali FROM Anagrafica WHERE Id = @p0", lPersona.Id)))
    End Sub

End Class
