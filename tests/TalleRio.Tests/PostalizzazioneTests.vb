Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Documents and their postal dispatch: the attachments list (Contabilità > Allegati > Elenco completo, CAllegati) with its
''' Cerca and Postalizza commands, a letter for two owners put into a flow (ALLEGATI_Postalizza) and sent to the postal
''' stand-in (the licence's Host_API), whose report/credit API lists it with its state.
''' </summary>
<Collection("Archivio")>
Public Class PostalizzazioneTests

    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    ''' <summary>The attachments list as the menu opens it: from a month back, barcode contained.</summary>
    Private Shared Function ElencoAllegati() As CAllegati
        Dim lElenco As New CAllegati
        lElenco.UsaLikeInBarcode = True
        lElenco.DataInizio = Today.AddMonths(-1)
        Return lElenco
    End Function

    ''' <summary>Presses the button pNome of the window that shows pElemento (its editor, opened as the menu opens it).</summary>
    Private Shared Sub Comando(pElemento As CPerElement, pNome As String)
        Dim lFinestra As Form = MainController.TrovaMascheraDiUnOggetto(pElemento)
        If lFinestra Is Nothing Then
            pElemento.RichiamaModifica()
            lFinestra = MainController.TrovaMascheraDiUnOggetto(pElemento)
        End If
        Dim lPulsante As Button = Pulsanti(lFinestra).SingleOrDefault(Function(b) b.Text = pNome)
        Assert.True(lPulsante IsNot Nothing, "Comando " & pNome & " assente")
        lPulsante.PerformClick()
    End Sub

    Private Shared Function Pulsanti(pControllo As Control) As List(Of Button)
        Dim lRis As New List(Of Button)
        For Each c As Control In pControllo.Controls
            If TypeOf c Is Button Then lRis.Add(CType(c, Button))
            lRis.AddRange(Pulsanti(c))
        Next
        Return lRis
    End Function

    Private Shared Sub ChiudiFinestra(pElemento As CPerElement)
        Dim lFinestra As Form = MainController.TrovaMascheraDiUnOggetto(pElemento)
        If lFinestra IsNot Nothing Then lFinestra.Dispose()
    End Sub

    ''' <summary>The rows the window shows in its list pNome.</summary>
    Private Shared Function Righe(pElemento As CPerElement, pNome As String) As List(Of CPerElement)
        Return pElemento.ElencoDettagli.TrovaDalNome(pNome).Cast(Of CPerElement).ToList()
    End Function

    ''' <summary>A postal licence of the MD provider, saved.</summary>
    Private Shared Function NuovaLicenza(pUtente As String, Optional pHostAPI As String = "", Optional pCartella As String = "") As CMultidialogo_Licenza
        Dim lLicenza As New CMultidialogo_Licenza
        lLicenza.GestoreDb = MainDB
        lLicenza.LinkFornitoreServizio = MainPostalizzazione.GetCatalogoFornitoreServizioMD
        lLicenza.Utente = pUtente
        lLicenza.Password = "segreta"
        lLicenza.HostAPI = pHostAPI
        lLicenza.CartellaArchivio = pCartella
        Assert.Equal(SqlRisultato.srOk, lLicenza.Persisti(True, False))
        Return lLicenza
    End Function

    Private Shared Function NuovoAllegato(pOggetto As CPerElement, pDescrizione As String, pPercorso As String) As CAllegato
        Dim lAllegato As New CAllegato
        lAllegato.GestoreDb = MainDB
        lAllegato.LinkOggetto = pOggetto
        lAllegato.Descrizione = pDescrizione
        lAllegato.Data = Today
        lAllegato.Percorso = pPercorso
        Assert.Equal(SqlRisultato.srOk, lAllegato.Persisti(True, False))
        Return lAllegato
    End Function

    ''' <summary>A condominium with its year and an owner (with his postal address) per name, saved.</summary>
    Private Function NuovoCondominio(ParamArray pNomi() As String) As (Condominio As CCondominio, Esercizio As CEsercizio, Proprietari As List(Of CAnagrafica))
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim sSuffisso As String = Guid.NewGuid.ToString("N").Substring(0, 6)
        Dim lCondominio As New CCondominio
        lCondominio.GestoreDb = MainDB
        lCondominio.Nome = "Condominio Posta " & sSuffisso
        lCondominio.Codice = "P" & sSuffisso
        Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, False))
        Dim lEsercizio As CEsercizio = AnagraficaTests.EsercizioInMemoria(2042)
        lEsercizio.LinkCondominio = lCondominio
        Assert.Equal(SqlRisultato.srOk, lEsercizio.Persisti(True, False))
        Dim lProprietari As New List(Of CAnagrafica)
        Dim iCivico As Integer = 1
        For Each sNome As String In pNomi
            Dim lPersona As New CAnagrafica
            lPersona.GestoreDb = MainDB
            lPersona.RagioneSociale = sNome & " " & sSuffisso
            Dim lIndirizzo As CIndirizzo = lPersona.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale)
            lIndirizzo.Indirizzo = "Via Verdi"
            lIndirizzo.NumeroCivico = CStr(iCivico)
            lIndirizzo.CAP = "10100"
            lIndirizzo.Comune = "Torino"
            lIndirizzo.Provincia = "TO"
            Assert.Equal(SqlRisultato.srOk, lPersona.Persisti(True, False))
            lProprietari.Add(lPersona)
            iCivico += 1
        Next
        Return (lCondominio, lEsercizio, lProprietari)
    End Function

    ''' <summary>
    ''' A PDF of one page per text (Helvetica, uncompressed), as a printed letter: each page carries the text given,
    ''' e.g. a recipient's tag.
    ''' </summary>
    Private Shared Sub ScriviPdf(pFile As String, ParamArray pPagine() As String)
        Dim lOggetti As New List(Of String)
        Dim iPagine As Integer = pPagine.Length
        Dim lFiglie As String = String.Join(" ", Enumerable.Range(0, iPagine).Select(Function(i) (4 + i * 2) & " 0 R"))
        lOggetti.Add("<< /Type /Catalog /Pages 2 0 R >>")
        lOggetti.Add("<< /Type /Pages /Kids [" & lFiglie & "] /Count " & iPagine & " >>")
        lOggetti.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>")
        For Each sTesto As String In pPagine
            Dim sFlusso As String = "BT /F1 8 Tf 30 800 Td (" & sTesto.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") Tj ET"
            lOggetti.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (lOggetti.Count + 2) & " 0 R >>")
            lOggetti.Add("<< /Length " & sFlusso.Length & " >>" & vbLf & "stream" & vbLf & sFlusso & vbLf & "endstream")
        Next
        Dim lTesto As New Text.StringBuilder("%PDF-1.4" & vbLf)
        Dim lPosizioni As New List(Of Integer)
        For i As Integer = 0 To lOggetti.Count - 1
            lPosizioni.Add(lTesto.Length)
            lTesto.Append((i + 1) & " 0 obj" & vbLf & lOggetti(i) & vbLf & "endobj" & vbLf)
        Next
        Dim iXref As Integer = lTesto.Length
        lTesto.Append("xref" & vbLf & "0 " & (lOggetti.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each iPos As Integer In lPosizioni
            lTesto.Append(iPos.ToString("D10") & " 00000 n " & vbLf)
        Next
        lTesto.Append("trailer" & vbLf & "<< /Size " & (lOggetti.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & iXref & vbLf & "%%EOF" & vbLf)
        File.WriteAllText(pFile, lTesto.ToString, Text.Encoding.ASCII)
    End Sub

    ''' <summary>
    ''' Answers the windows a job opens: a choice list has every row ticked and chosen, any other modal window (summary,
    ''' message) is closed; their titles are kept.
    ''' </summary>
    Private NotInheritable Class SceltaEChiusura
        Implements IDisposable
        Private ReadOnly fTimer As New Timer With {.Interval = 150}
        Private ReadOnly fViste As New HashSet(Of Form)
        Public ReadOnly Titoli As New List(Of String)

        Public Sub New()
            AddHandler fTimer.Tick, Sub()
                                        For Each lForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                            If Not lForm.Modal OrElse Not lForm.Visible OrElse Not fViste.Add(lForm) Then Continue For
                                            Titoli.Add(lForm.Text)
                                            Dim lModulo As Form = lForm
                                            Dim lElenco As frmElencoGenerico = TryCast(lForm, frmElencoGenerico)
                                            If lElenco IsNot Nothing Then
                                                lForm.BeginInvoke(New Action(Sub()
                                                                                 Dim lGriglia As DataGridView = lModulo.Controls.OfType(Of DataGridView).First()
                                                                                 For Each lRiga As DataGridViewRow In lGriglia.Rows
                                                                                     lRiga.Cells("_Scelto").Value = True
                                                                                 Next
                                                                                 lElenco.cmdScegli.PerformClick()
                                                                             End Sub))
                                            Else
                                                lForm.BeginInvoke(New Action(Sub() lModulo.Close()))
                                            End If
                                        Next
                                    End Sub
            fTimer.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            fTimer.Stop()
            fTimer.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Contabilità > Allegati > Elenco completo: its Cerca lists the attachments of the period (two dated today); one
    ''' dated before the period is left out.
    ''' </summary>
    <Fact>
    Public Sub LElencoDegliAllegatiMostraConCercaQuelliDelPeriodo()
        Dim lDati = NuovoCondominio("Sala")
        Dim lPrimo As CAllegato = NuovoAllegato(lDati.Condominio, "Verbale assemblea " & lDati.Condominio.Codice, "verbale.pdf")
        Dim lSecondo As CAllegato = NuovoAllegato(lDati.Proprietari(0), "Lettera " & lDati.Condominio.Codice, "lettera.pdf")
        Dim lVecchio As CAllegato = NuovoAllegato(lDati.Condominio, "Preventivo " & lDati.Condominio.Codice, "preventivo.pdf")
        lVecchio.Data = Today.AddMonths(-3)
        Assert.Equal(SqlRisultato.srOk, lVecchio.Persisti(True, False))

        Dim lElenco As CAllegati = ElencoAllegati()
        lElenco.Descrizione = lDati.Condominio.Codice
        Comando(lElenco, "Cerca")
        Dim lTrovati = Righe(lElenco, "Dettagli").Cast(Of CAllegati_Dettaglio).Select(Function(d) d.LinkAllegato.Id).ToList()
        ChiudiFinestra(lElenco)
        Assert.Equal(2, lTrovati.Count)
        Assert.Contains(lPrimo.Id, lTrovati)
        Assert.Contains(lSecondo.Id, lTrovati)
    End Sub

    ''' <summary>
    ''' A circular letter for two owners, each one's copy (with its recipient's tag) attached to him: from the attachments
    ''' list Postalizza puts both into a new flow, each owner with his copy at his postal address; the
    ''' flow is sent as a letter to the postal stand-in (its Host_API, credit read from it), and the web sendings' list
    ''' (Cerca) shows it with its state, read from the stand-in's report API with both recipients.
    ''' </summary>
    <Fact>
    Public Sub LaLetteraADueCondominiAllegataSiPostalizzaESiElencaColSuoStato()
        Dim lDati = NuovoCondominio("Gatti", "Neri")
        Dim lIndirizzo As String = Nothing
        Using lServer As StandIn = StandIn.AvviaServiziServer(lIndirizzo)
            ' The kinds of flow and states, as the program's patches create them at installation.
            CatalogoGlobale_Crea("MD_Tipo_Flusso", "POSTA", "Posta tradizionale", True, Nothing, True, False, "sendposta", "", 0, False)
            CatalogoGlobale_Crea("MD_Tipo_Flusso", "EMAIL", "Email semplice", True, Nothing, True, False, "sendemail", "", 0, False)
            CatalogoGlobale_Crea("MD_Tipo_Flusso", "SMS", "SMS", True, Nothing, True, False, "sendsms", "", 0, False)
            CatalogoGlobale_Crea("MD_Tipo_Flusso", "MULTI", "Invio multiplo", True, Nothing, True, False, "multisend", "", 0, False)
            CatalogoGlobale_Crea("MD_Stato", "A", "Attesa", True, Nothing, True, False, "", "", 0, False)
            CatalogoGlobale_Crea("MD_Stato", "C", "Consegnato", True, Nothing, True, False, "", "", 0, False)
            Dim lLicenza As CMultidialogo_Licenza = NuovaLicenza("studio" & lDati.Condominio.Codice, lIndirizzo & "/md", Path.Combine(lServer.CartellaDati, "archivio"))
            MainPostalizzazione.Licenze.Carica()

            ' The letter as the print's export attaches it: split per owner, each owner's copy attached to him.
            For Each lProprietario As CAnagrafica In lDati.Proprietari
                Dim sLettera As String = Path.Combine(lServer.CartellaDati, "Circolare " & lProprietario.RagioneSociale & ".pdf")
                ScriviPdf(sLettera, CR_CreaIntestazioneDocumentoMuldialogo(lProprietario, lDati.Condominio, lDati.Esercizio) & " Gentile condomino, lunedi si pulisce la scala.")
                NuovoAllegato(lProprietario, "Circolare " & lDati.Condominio.Codice, sLettera)
            Next

            ' Elenco completo > Cerca > Postalizza, choosing both copies.
            Dim lElenco As CAllegati = ElencoAllegati()
            lElenco.Descrizione = "Circolare " & lDati.Condominio.Codice
            Comando(lElenco, "Cerca")
            Using New SceltaEChiusura
                Comando(lElenco, "Postalizza")
            End Using
            ChiudiFinestra(lElenco)
            Dim lFinestra As frmMultidialogo_Flusso = Application.OpenForms.OfType(Of frmMultidialogo_Flusso).Single()
            Dim lFlusso As CMultidialogo_Flusso = MainController.TrovaCaller(lFinestra)
            Try
                Assert.Equal(lLicenza.Id, lFlusso.LinkLicenza.Id)
                Dim lGruppi = lFlusso.OggettiDestinatari.Validi.Cast(Of CMultidialogo_OggettiDestinatari).ToList()
                Assert.Equal(lDati.Proprietari.Select(Function(p) p.Id).OrderBy(Function(i) i), lGruppi.Select(Function(g) CType(g.Destinatari(0), CMultidialogo_Destinatario).LinkAnagrafica.Id).OrderBy(Function(i) i))
                Assert.All(lGruppi, Sub(g) Assert.Single(g.Oggetti.Validi.Cast(Of CMultidialogo_Oggetto)))

                ' Sent as letters, after the credit read from the stand-in.
                lFlusso.LinkTipoSpecifico = MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Posta)
                Dim lCredito As MD_Json_Get = lLicenza.GetInfoLicenzaMultidialogo(Nothing)
                Assert.Equal("ok", lCredito.status)
                Assert.Equal(100D, lCredito.dest(0).credit)
                Dim lInvio As New CMD_Invio
                lInvio.Inizializza(lFlusso)
                lInvio.CreditoAutorizzato = True
                ' The sending's continuations run on the thread pool: the window context the test thread got from the
                ' windows it opened is not a pumped window thread (under Mono, after other tests, it loses them).
                Dim lContesto As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
                Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
                Using lFinestre As New SceltaEChiusura
                    Dim lCompito As Task(Of Boolean) = lInvio.InviaFlusso()
                    Dim lLimite As Date = Now.AddSeconds(60)
                    Do Until lCompito.IsCompleted OrElse Now > lLimite
                        Application.DoEvents()
                        Threading.Thread.Sleep(20)
                    Loop
                    Assert.True(lCompito.IsCompleted AndAlso lCompito.Result, lInvio.UltimaRispostaAPI & String.Join(" / ", lFinestre.Titoli))
                End Using
                Threading.SynchronizationContext.SetSynchronizationContext(lContesto)
                Assert.NotEqual("", lFlusso.SendCodePosta)

                ' Postalizzazione > Flussi web: Cerca lists the sending with its state; its report has both owners.
                Dim lWeb As New CMD_FlussiWeb
                lWeb.LinkLicenza = lLicenza
                lWeb.DataInizio = Today.AddDays(-1)
                lWeb.NascondiInviiSenzaFlussoLocale = False
                Comando(lWeb, "Cerca")
                Dim lReport As CMD_FlussiWeb_Report = Righe(lWeb, "Reports").Cast(Of CMD_FlussiWeb_Report).Single()
                ChiudiFinestra(lWeb)
                Assert.Equal(lFlusso.SendCodePosta, lReport.SendCode)
                Assert.Equal("Consegnato", lReport.LinkStato.Descrizione)
                Dim lDettaglio As CMD_FlussiWeb_Report = lWeb.GetReportDettagliato(lLicenza, False, lFlusso.SendCodePosta)
                Assert.Equal(lDati.Proprietari.Select(Function(p) p.RagioneSociale).OrderBy(Function(s) s), lDettaglio.ReportPosta.dest.Select(Function(d) d.label).OrderBy(Function(s) s))
                Assert.All(lDettaglio.ReportPosta.dest, Sub(d) Assert.Equal("completed", d.status))
                Assert.Equal(97D, lLicenza.GetInfoLicenzaMultidialogo(Nothing).dest(0).credit)
            Finally
                lFinestra.Close()
                lLicenza.Elimina()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Postalizzazione > Licenza: a licence saved while the window is open, then the window saved (it closes); Postalizzazione >
    ''' Nuovo flusso opens the flow's window on that licence. With a second licence, the one set as this computer's default
    ''' (IdLicenza) is taken.
    ''' </summary>
    <Fact>
    Public Sub NuovoFlussoApreIlFlussoSullaLicenzaSalvataNellaSessione()
        ' The demo studio, as the program runs here: it may use the postal service, so a licence enables the menu.
        Dim lStudio As CAnagraficaStudio = MainInstaller.AnagraficaStudio
        Dim lDemo As New CAnagraficaStudio
        lDemo.CodiceCliente = lDemo.GetCodiceDEMO()
        MainInstaller.AnagraficaStudio = lDemo
        Dim lDefault As CParametroSistema = MainInstaller.GetParametroLocale("frmMultidialogo_Flusso", "IdLicenza")
        Dim lLicenze As New List(Of CMultidialogo_Licenza)
        Using lMain As New frmMain()
            Dim lNuovoFlusso As Func(Of String) = Function()
                                                      lMain.mnuMultidialogo_NuovoFlusso.PerformClick()
                                                      Dim lFinestra As frmMultidialogo_Flusso = Application.OpenForms.OfType(Of frmMultidialogo_Flusso).Single()
                                                      Dim lFlusso As CMultidialogo_Flusso = MainController.TrovaCaller(lFinestra)
                                                      lFinestra.Close()
                                                      Return lFlusso.LinkLicenza.Utente
                                                  End Function
            Try
                lMain.mnuMultidialogo_Licenza.PerformClick()
                lLicenze.Add(NuovaLicenza("prima"))
                Comando(MainPostalizzazione, "Salva")
                Assert.Equal("prima", lNuovoFlusso())

                lLicenze.Add(NuovaLicenza("seconda"))
                lDefault.ValoreNumerico = lLicenze(1).Id
                Assert.Equal("seconda", lNuovoFlusso())
            Finally
                lDefault.ValoreNumerico = 0
                lLicenze.ForEach(Sub(l) l.Elimina())
                MainInstaller.AnagraficaStudio = lStudio
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Elenco completo > Cerca > Postalizza of two people's letters: the flow's window, the flow not saved yet, lists each
    ''' recipient by name with his postal address (not "* mancante").
    ''' </summary>
    <Fact>
    Public Sub IlFlussoNonAncoraSalvatoMostraNomeEIndirizzoDiOgniDestinatario()
        Dim lDati = NuovoCondominio("Rossi", "Gialli")
        ' The kinds of flow, as the program's patches create them at installation.
        CatalogoGlobale_Crea("MD_Tipo_Flusso", "POSTA", "Posta tradizionale", True, Nothing, True, False, "sendposta", "", 0, False)
        CatalogoGlobale_Crea("MD_Tipo_Flusso", "EMAIL", "Email semplice", True, Nothing, True, False, "sendemail", "", 0, False)
        CatalogoGlobale_Crea("MD_Tipo_Flusso", "SMS", "SMS", True, Nothing, True, False, "sendsms", "", 0, False)
        CatalogoGlobale_Crea("MD_Tipo_Flusso", "MULTI", "Invio multiplo", True, Nothing, True, False, "multisend", "", 0, False)
        Dim sCartella As String = Path.Combine(Path.GetTempPath, "Avvisi " & lDati.Condominio.Codice)
        Directory.CreateDirectory(sCartella)
        For Each lProprietario As CAnagrafica In lDati.Proprietari
            Dim sAvviso As String = Path.Combine(sCartella, lProprietario.RagioneSociale & ".pdf")
            ScriviPdf(sAvviso, CR_CreaIntestazioneDocumentoMuldialogo(lProprietario, lDati.Condominio, lDati.Esercizio) & " Avviso di pulizia.")
            NuovoAllegato(lProprietario, "Avviso " & lDati.Condominio.Codice, sAvviso)
        Next
        Dim lElenco As CAllegati = ElencoAllegati()
        lElenco.Descrizione = "Avviso " & lDati.Condominio.Codice
        Comando(lElenco, "Cerca")
        Using New SceltaEChiusura
            Comando(lElenco, "Postalizza")
        End Using
        ChiudiFinestra(lElenco)
        Dim lFinestra As frmMultidialogo_Flusso = Application.OpenForms.OfType(Of frmMultidialogo_Flusso).Single()
        Try
            Dim lRighe = lFinestra.lvwDettagliPosta.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(0).Text & " | " & i.SubItems(1).Text).OrderBy(Function(r) r)
            Assert.Equal({lDati.Proprietari(1).RagioneSociale & " | Via Verdi 2 - 10100 Torino (TO)", lDati.Proprietari(0).RagioneSociale & " | Via Verdi 1 - 10100 Torino (TO)"}, lRighe)
        Finally
            lFinestra.Close()
            Directory.Delete(sCartella, True)
        End Try
    End Sub

    ''' <summary>
    ''' A call the postal stand-in refuses (401) although the licence logs in, another account's dispatch: after one new
    ''' login the refusal comes back to the caller, instead of calling and logging in again without end.
    ''' </summary>
    <Fact>
    Public Sub UnaChiamataRifiutataNonostanteLAccessoTornaColRifiuto()
        Dim lIndirizzo As String = Nothing
        Using lServer As StandIn = StandIn.AvviaServiziServer(lIndirizzo)
            Dim lLicenza As New CMultidialogo_Licenza
            lLicenza.Utente = "studio"
            lLicenza.Password = "segreta"
            lLicenza.HostAPI = lIndirizzo & "/md"
            Dim lContesto As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
            Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
            ' Late bound: the tests do not reference System.Net.Http, the type of the answer.
            Dim lCompito As Object = CallByName(MainPostalizzazione, "SendRequest", CallType.Method, lLicenza, lLicenza.HostAPI & "/users/altro/queues/x", Nothing, "Get", "Prova")
            Dim bFinito As Boolean = lCompito.Wait(30000)
            Threading.SynchronizationContext.SetSynchronizationContext(lContesto)
            Assert.True(bFinito, "La chiamata non finisce")
            Assert.Equal(401, CInt(lCompito.Result.StatusCode))
        End Using
    End Sub

    ''' <summary>
    ''' A sending job's call to a provider that takes the connection and never answers: with the job's send timeout
    ''' (300 ms) the call ends cancelled, instead of waiting for ever.
    ''' </summary>
    <Fact>
    Public Sub UnaChiamataSenzaRispostaFinisceColTimeoutDellInvio()
        Dim lServer As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        lServer.Start()
        Try
            Dim sUrl As String = "http://127.0.0.1:" & CType(lServer.LocalEndpoint, Net.IPEndPoint).Port & "/md/users/studio/queues"
            Dim lContesto As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
            Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
            Dim lCompito As Threading.Tasks.Task = CallByName(MainPostalizzazione, "ExecuteCall", CallType.Method, New CMultidialogo_Licenza, sUrl, "{}", "Post", 300)
            Dim bFinito As Boolean = Threading.Tasks.Task.WhenAny(lCompito).Wait(10000)
            Threading.SynchronizationContext.SetSynchronizationContext(lContesto)
            Assert.True(bFinito, "La chiamata senza risposta non finisce")
            Assert.True(lCompito.IsCanceled)
        Finally
            lServer.Stop()
        End Try
    End Sub

End Class
