''' <summary>
''' The rules the registry rests on: the totals of a millesimal table per period, the share of each role and person,
''' the decimals of the millesimi, the default condominium and year, the fiscal-code and name checks on a person.
''' </summary>
<Collection("Archivio")>
Public Class AnagraficaTests

    Private ReadOnly fArchivio As ArchivioDiProva

    ''' <summary>
    ''' xUnit passes the one ArchivioDiProva shared by the "Archivio" collection to the constructor,
    ''' so every test in this class uses the same installed archive and the global MainDB it set up.
    ''' </summary>
    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    ''' <summary>A role of the catalogue "TipiRuoli" by its Valore, created as the patches do when missing.</summary>
    Friend Shared Function Ruolo(pValore As String, pDescrizione As String) As CCatalogo
        ' The Assert stops a test right here if the role cannot be found or created in
        ' "TipiRuoli", instead of failing later when the null role is used.
        Dim lRuolo As CCatalogo = CatalogoGlobale_Crea("TipiRuoli", pValore, pDescrizione, True, Nothing, True, False, pValore)
        Assert.NotNull(lRuolo)
        Return lRuolo
    End Function

    Friend Shared Function NuovaUI(pId As Integer, pNome As String) As CUnitàImmobiliare
        ' The unit is never saved: SetId gives it an id directly, and each test uses its own id
        ' (8001, 8002, 8011, …) so the units can be told apart.
        Dim lUI As New CUnitàImmobiliare
        lUI.GestoreDb = MainDB
        lUI.SetId(pId)
        lUI.Nome = pNome
        Return lUI
    End Function

    ''' <summary>A row of millesimi of the table for the unit from pDal to pAl, with its role percentages (Valore, %, ...).</summary>
    Friend Shared Function AggiungiMillesimi(pTabella As CTabellaMillesimale, pUI As CUnitàImmobiliare, pMillesimi As Double, pDal As Date, pAl As Date,
                                             ParamArray pPercentuali() As Object) As CMillesimiUI
        ' The row is created inside the table's own Millesimi collection, which is the collection
        ' that the totals and the per-person calculations later read.
        Dim lRiga As CMillesimiUI = pTabella.Millesimi.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
        lRiga.LinkUI = pUI
        lRiga.Millesimi = pMillesimi
        lRiga.DataInizio = pDal
        lRiga.DataFine = pAl
        ' The percentages come in pairs of role Valore and percentage. For example, "PR", 70,
        ' "IN", 30 runs with i = 0 and i = 2. An odd count fails on pPercentuali(i + 1). With no
        ' pairs, the row keeps the percentages it was created with.
        For i As Integer = 0 To pPercentuali.Length - 1 Step 2
            lRiga.Percentuali.TrovaPerTipo(CStr(pPercentuali(i))).Percentuale = CDbl(pPercentuali(i + 1))
        Next
        Return lRiga
    End Function

    Friend Shared Function NuovaTabella(pEsercizio As CEsercizio) As CTabellaMillesimale
        Dim lTabella As New CTabellaMillesimale
        lTabella.GestoreDb = MainDB
        lTabella.LinkEsercizio = pEsercizio
        lTabella.Descrizione = "Proprietà generale"
        ' The table type is looked up by its Valore field, which holds the number of
        ' eTTM_Millesimi written as text.
        lTabella.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiTabelleMillesimale").TrovaIlPrimoDalValoreDelCampo("Valore", CStr(CInt(eTipoTabellaMillesimale.eTTM_Millesimi)))
        Return lTabella
    End Function

    Friend Shared Function EsercizioInMemoria(pAnno As Integer) As CEsercizio
        ' The year runs from 1 January to 31 December of pAnno and is named after it. It is kept
        ' only in memory and has no condominium unless a test adds one.
        Dim lEsercizio As New CEsercizio
        lEsercizio.GestoreDb = MainDB
        lEsercizio.Nome = CStr(pAnno)
        lEsercizio.DataInizio = New Date(pAnno, 1, 1)
        lEsercizio.DataFine = New Date(pAnno, 12, 31)
        Return lEsercizio
    End Function

    <Fact>
    Public Sub ITotaliPerPeriodoSiSpezzanoQuandoUnaUnitaEsceDallaTabella()
        ' The installer's own message is the failure text, so a failed installation shows its
        ' cause here and not as a puzzling failure further on.
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lTabella As CTabellaMillesimale = NuovaTabella(EsercizioInMemoria(2031))
        AggiungiMillesimi(lTabella, NuovaUI(8001, "Int. 1"), 600, New Date(2031, 1, 1), New Date(2031, 12, 31), "PR", 100)
        ' Unit 2 leaves the table on 30 June while unit 1 stays all year, so the year's totals
        ' must split at that date.
        AggiungiMillesimi(lTabella, NuovaUI(8002, "Int. 2"), 399.99999, New Date(2031, 1, 1), New Date(2031, 6, 30), "PR", 100)

        ' The table's type as CreaColTotaleMillesimi reads it, through the field of the editor.
        Assert.IsType(Of CCatalogo)(lTabella.getCampo("Id_Tipo").GetControlValueValido(True))
        lTabella.CreaColTotaleMillesimi()

        ' The periods are sorted by start date because the test makes no assumption about the
        ' order of the collection.
        Dim lPeriodi = lTabella.TotaliMillesimiPerPeriodo.Validi(True).Cast(Of CTotaleMillesimiPerPeriodo).OrderBy(Function(p) p.DataInizio).ToList()
        Assert.Equal(2, lPeriodi.Count)
        Assert.Equal({New Date(2031, 1, 1), New Date(2031, 6, 30)}, {lPeriodi(0).DataInizio, lPeriodi(0).DataFine})
        ' The second period begins on 1 July, the day after unit 2's DataFine, and runs to the end
        ' of the year.
        Assert.Equal({New Date(2031, 7, 1), New Date(2031, 12, 31)}, {lPeriodi(1).DataInizio, lPeriodi(1).DataFine})
        ' 600 + 399.99999 = 999.99999 in the first period; the comparison is to 5 decimals, so the
        ' fraction of unit 2 must survive into the period's total.
        Assert.Equal(999.99999, lTabella.GetTotaleMillesimi_DaTotaliMillesimiPeriodo(New Date(2031, 3, 15)), 5)
        ' On 1 July only unit 1 remains, so the total is 600.
        Assert.Equal(600.0, lTabella.GetTotaleMillesimi_DaTotaliMillesimiPeriodo(New Date(2031, 7, 1)), 5)
    End Sub

    <Fact>
    Public Sub IDecimaliDeiMillesimiTornanoIntattiDallArchivio()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lTabella As CTabellaMillesimale = NuovaTabella(RegolaDiRipartizioneTests.NuovoEsercizio("2036"))
        lTabella.IgnoraCalcoloTotali = True
        ' These rows pass no role pairs; only the millesimi and their decimals are under test
        ' here.
        AggiungiMillesimi(lTabella, NuovaUI(8021, "Int. 5"), 999.99, New Date(2036, 1, 1), New Date(2036, 12, 31))
        AggiungiMillesimi(lTabella, NuovaUI(8022, "Int. 6"), 0.12345, New Date(2036, 1, 1), New Date(2036, 12, 31))
        Assert.Equal(SqlRisultato.srOk, lTabella.Persisti(True, True))

        ' The table is read back with its children loaded at once. NotSame shows it is a fresh
        ' object, so the values really come from the archive.
        Dim lRiletta = DirectCast(MainDB.CreaECaricaElemento(GetType(CTabellaMillesimale), lTabella.Id, TipoCaricamentoFigli.Immediato), CTabellaMillesimale)
        Assert.NotSame(lTabella, lRiletta)
        Dim lValori = lRiletta.Millesimi.Validi(True).Cast(Of CMillesimiUI).Select(Function(m) m.Millesimi).OrderBy(Function(v) v).ToArray()
        ' Sorting ascending puts 0.12345 before 999.99. Both must come back exactly, with five and
        ' two decimals kept.
        Assert.Equal({0.12345, 999.99}, lValori)
        ' The saved table and the one read back must give the same totals.
        Assert.True(TestMillesimi_ConfrontaTotaliDopoDuplicazione(lTabella, lRiletta))
    End Sub

    <Fact>
    Public Sub UnaUnitaIlCuiProprietarioHaCedutoSenzaSubentroNonHaProprietariMaLeQuoteDellEsercizioSi()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lPR As CCatalogo = Ruolo("PR", "Proprietario")
        Dim lUI As CUnitàImmobiliare = NuovaUI(8051, "Int. 5")
        Dim lCeduta As CPonteQuotaUI = lUI.QuotePonte.AggiungiNuovo()
        lCeduta.LinkTipoRuolo = lPR
        lCeduta.Percentuale = 100
        ' The owner's quota ends on 30 June 2024 and nobody takes over, so the unit's bridge
        ' quotas have no owner in force.
        lCeduta.DataInizio = New Date(2020, 1, 1)
        lCeduta.DataFine = New Date(2024, 6, 30)
        Dim lLog As New List(Of CMessaggio)
        Assert.False(lUI.VerificaRuolo(lPR, lUI.QuotePonte, Nothing, True, lLog))
        ' The first logged message is the one that names the missing owner.
        Assert.Contains("Non risulta alcun proprietario", lLog(0).Testo)

        ' The quotas of a year all end with it: the owner in force to the year's end is an owner.
        Dim lEsercizio As CEsercizio = EsercizioInMemoria(2045)
        ' The year is given a condominium before it is passed to VerificaRuolo along with its
        ' quotas.
        lEsercizio.LinkCondominio = New CCondominio With {.Nome = "Condominio 8050"}
        Dim lQuota As CQuotaPersona = lEsercizio.QuotePersona.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
        lQuota.LinkUI = lUI
        lQuota.LinkTipoRuolo = lPR
        lQuota.Percentuale = 100
        lQuota.DataInizio = lEsercizio.DataInizio
        lQuota.DataFine = lEsercizio.DataFine
        lLog.Clear()
        ' The log texts are joined into the failure message, so a refusal shows the reason
        ' VerificaRuolo gave.
        Assert.True(lUI.VerificaRuolo(lPR, lEsercizio.QuotePersona, lEsercizio, True, lLog), String.Join("; ", lLog.Select(Function(m) m.Testo)))
    End Sub

    <Fact>
    Public Sub IMillesimiSiDividonoPerRuoloEPerQuotaDellaPersona()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lPR As CCatalogo = Ruolo("PR", "Proprietario")
        Dim lIN As CCatalogo = Ruolo("IN", "Inquilino")
        Dim lEsercizio As CEsercizio = EsercizioInMemoria(2032)
        Dim lTabella As CTabellaMillesimale = NuovaTabella(lEsercizio)
        Dim lUI As CUnitàImmobiliare = NuovaUI(8011, "Int. 3")
        ' Unit 3 has 200 millesimi split between owner (70%) and tenant (30%); unit 4 has 800, all
        ' to the owner. The total is 1000, owners get 140 + 800 = 940, and the tenant gets 60.
        AggiungiMillesimi(lTabella, lUI, 200, lEsercizio.DataInizio, lEsercizio.DataFine, "PR", 70, "IN", 30)
        AggiungiMillesimi(lTabella, NuovaUI(8012, "Int. 4"), 800, lEsercizio.DataInizio, lEsercizio.DataFine, "PR", 100)
        ' Two owners at 50% each and one tenant of unit 3.
        Dim lQuote = {(8111, lPR, 50.0), (8112, lPR, 50.0), (8113, lIN, 100.0)}
        For Each q In lQuote
            Dim lPersona As New CAnagrafica
            ' The persons are never saved; they only need an id, which is what
            ' CalcolaMillesimiPersona is given.
            lPersona.SetId(q.Item1)
            Dim lQuota As CQuotaPersona = lEsercizio.QuotePersona.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
            lQuota.LinkUI = lUI
            lQuota.LinkAnagrafica = lPersona
            lQuota.LinkTipoRuolo = q.Item2
            lQuota.Percentuale = q.Item3
        Next

        Dim lGiorno As New Date(2032, 5, 1)
        Assert.Equal(1000.0, lTabella.GetTotaleMillesimi_DaMillesimiUI(lGiorno), 6)
        Assert.Equal(940.0, lTabella.GetTotaleMillesimi_DaMillesimiUI(lGiorno, lPR), 6)
        Assert.Equal(60.0, lTabella.GetTotaleMillesimi_DaMillesimiUI(lGiorno, lIN), 6)
        ' Person 8111 owns 50% of unit 3's owner share: 200 × 70% × 50% = 70.
        Assert.Equal(70.0, lTabella.CalcolaMillesimiPersona(lGiorno, 8111), 6)
        Assert.Equal(60.0, lTabella.CalcolaMillesimiPersona(lGiorno, 8113), 6)
        ' With True the result for 8112 is 140, the whole owner share of unit 3 (200 × 70%), not
        ' the 70 of its half.
        Assert.Equal(140.0, lTabella.CalcolaMillesimiPersona(lGiorno, 8112, True), 6)
        ' On 1 January 2033 the day falls outside every row's dates, so the person gets 0.
        Assert.Equal(0.0, lTabella.CalcolaMillesimiPersona(New Date(2033, 1, 1), 8111), 6)
    End Sub

    <Fact>
    Public Sub IlCodiceDelCondominioSceglieIlCondominioELUnicoEsercizioAttivoDiDefault()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lCondominio As New CCondominio
        lCondominio.GestoreDb = MainDB
        lCondominio.Nome = "Condominio Via Roma 1"
        lCondominio.Codice = "VR1"
        ' The condominium is saved first so that its code VR1 can be found from the main form.
        Assert.Equal(SqlRisultato.srOk, lCondominio.Persisti(True, False))
        Dim lEsercizi As New List(Of CEsercizio)
        For Each lAnno As Integer In {2037, 2038}
            Dim lEsercizio As CEsercizio = EsercizioInMemoria(lAnno)
            lEsercizio.LinkCondominio = lCondominio
            lEsercizio.Attivo = True
            Assert.Equal(SqlRisultato.srOk, lEsercizio.Persisti(True, False))
            lEsercizi.Add(lEsercizio)
        Next
        ' Only 2038 stays active, which is the case of a single open year.
        lEsercizi(0).Attivo = False
        Assert.Equal(SqlRisultato.srOk, lEsercizi(0).Persisti(True, False))

        ' Each assignment to the code box below is followed at once by checks on
        ' gCondominioDefault, gEsercizioDefault and the combo, so the form reacts to the change of
        ' text itself. Using disposes the form at the end.
        Using lMain As New frmMain()
            ' One open year: it becomes the default with the condominium.
            lMain.txtCodiceCondominio.Text = "VR1"
            ' The ?. turns a missing default into Nothing, so a wrong result fails the equality
            ' instead of throwing.
            Assert.Equal(lCondominio.Id, gCondominioDefault?.Id)
            Assert.Equal(1, lMain.cmbEsercizi.Items.Count)
            Assert.Equal(lEsercizi(1).Id, gEsercizioDefault?.Id)

            ' Two open years: the user has to choose.
            lEsercizi(0).Attivo = True
            Assert.Equal(SqlRisultato.srOk, lEsercizi(0).Persisti(True, False))
            lMain.txtCodiceCondominio.Text = ""
            Assert.Null(gCondominioDefault)
            ' No default condominium: only years of no condominium are offered (other tests leave some), none of VR1.
            Assert.DoesNotContain(gEsercizioDefault?.Id, lEsercizi.Select(Function(e) CType(e.Id, Integer?)))
            lMain.txtCodiceCondominio.Text = "VR1"
            ' With both years active the combo lists two and no default is chosen.
            Assert.Equal(2, lMain.cmbEsercizi.Items.Count)
            Assert.Null(gEsercizioDefault)

            ' A code of no condominium leaves no default condominium, and none of its years.
            lMain.txtCodiceCondominio.Text = "XX9"
            Assert.Null(gCondominioDefault)
            ' Each combo item carries its year in Oggetto; only the ids are compared.
            Dim lInCombo = lMain.cmbEsercizi.Items.Cast(Of CCmbItem).Select(Function(i) CType(i.Oggetto, CEsercizio).Id).ToList()
            Assert.DoesNotContain(lEsercizi(0).Id, lInCombo)
            Assert.DoesNotContain(lEsercizi(1).Id, lInCombo)
        End Using
    End Sub

    <Fact>
    Public Sub ICodiciFiscaliSbagliatiEIlNomeMancanteSonoRifiutatiConIlMessaggioDelProgramma()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lPersona As New CAnagrafica
        lPersona.GestoreDb = MainDB
        Dim lProblema As Object = Nothing

        ' Sixteen characters with a wrong check character give the check-character message.
        lPersona.CodiceFiscale = "RSSMRA80A01H501X"
        ' lProblema is filled by the call with the program's own message, which the next line
        ' compares word for word.
        Assert.Equal(eFiscali_RisultatoVerificaDati.Errore, lPersona.IsPersonaFisicaFiscaleCorretta(lProblema))
        Assert.Equal("Codice fiscale non valido (carattere di controllo errato)", CStr(lProblema))

        ' The same code without its last character fails first on its length of 15.
        lPersona.CodiceFiscale = "RSSMRA80A01H501"
        Assert.Equal(eFiscali_RisultatoVerificaDati.Errore, lPersona.IsAnagraficaFiscaleCorretta(lProblema))
        Assert.Equal("Il codice fiscale deve essere di 16 caratteri", CStr(lProblema))

        ' A well-formed code with no surname and name.
        lPersona.CodiceFiscale = "rssmra80a01h501u"
        Assert.Equal(eFiscali_RisultatoVerificaDati.Errore, lPersona.IsAnagraficaFiscaleCorretta(lProblema))
        Assert.Equal("Cognome e nome mancanti per una persona fisica", CStr(lProblema))
    End Sub

    ''' <summary>Runs pAzione closing each message box it opens; the texts of the boxes are returned.</summary>
    Private Shared Function MessaggiDi(pAzione As Action) As List(Of String)
        Dim lTesti As New List(Of String)
        ' The forms open before the action are recorded, so only boxes the action opens are read
        ' and closed.
        Dim lGiàAperti = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
        ' A Windows Forms timer ticks on the UI thread's message loop, so it fires while a modal
        ' box pumps messages during pAzione. If the action opens no box, nothing is recorded and
        ' the list comes back empty. Disposal stops the timer.
        Using lTimer As New System.Windows.Forms.Timer With {.Interval = 200}
            AddHandler lTimer.Tick, Sub()
                                        ' OpenForms is copied with ToList because closing a form
                                        ' changes that collection while it is being enumerated.
                                        For Each lForm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
                                            If lGiàAperti.Contains(lForm) OrElse Not lForm.Visible Then Continue For
                                            ' The text is read from the box's private msgbox_text
                                            ' field when that field exists; otherwise the form's
                                            ' title is used.
                                            Dim lCampo = lForm.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                            lTesti.Add(If(lCampo IsNot Nothing, CStr(lCampo.GetValue(lForm)), lForm.Text))
                                            ' Setting DialogResult ends ShowDialog for a modal
                                            ' box; other forms are simply closed.
                                            If lForm.Modal Then lForm.DialogResult = System.Windows.Forms.DialogResult.OK Else lForm.Close()
                                        Next
                                    End Sub
            lTimer.Start()
            pAzione()
        End Using
        Return lTesti
    End Function

    ''' <summary>A person saved by code, as the imports make them: no address.</summary>
    Private Shared Function NominativoSalvatoSenzaIndirizzi(pNome As String) As CAnagrafica
        Dim lPersona As New CAnagrafica
        lPersona.GestoreDb = MainDB
        ' Eight hex characters from a new GUID keep the names apart between tests and runs.
        lPersona.RagioneSociale = pNome & " " & Guid.NewGuid.ToString("N").Substring(0, 8)
        Assert.Equal(SqlRisultato.srOk, lPersona.Persisti(True, False))
        Return lPersona
    End Function

    Private Shared Function Riletto(pPersona As CAnagrafica) As CAnagrafica
        ' The person is read back with its children loaded at once, so the addresses come from the
        ' archive.
        Return DirectCast(MainDB.CreaECaricaElemento(GetType(CAnagrafica), pPersona.Id, TipoCaricamentoFigli.Immediato), CAnagrafica)
    End Function

    <Fact>
    Public Sub LaQuotaDiUnaPersonaSiAggiungeAllaNuovaUnitaNonAncoraSalvata()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lPersona As CAnagrafica = NominativoSalvatoSenzaIndirizzi("Proprietaria")
        Dim lUI As New CUnitàImmobiliare
        lUI.GestoreDb = MainDB
        ' "Quote Persone > Aggiungi" in the new unit's editor: a new quota of the unit's details, the person chosen.
        Dim lQuota As CQuotaPersona = lUI.ElencoDettagli.TrovaDalNome("Quote Persone").AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
        lQuota.LinkAnagrafica = lPersona
        Dim lEsito As Boolean
        ' No message box may open, and the check must pass.
        Assert.Empty(MessaggiDi(Sub() lEsito = lQuota.VerificaElemento(Nothing)))
        Assert.True(lEsito)
        Assert.Same(lUI, lQuota.LinkUI)

        ' A quota of no unit, or of no person, is still refused with the program's message.
        Dim lSenzaUnità As New CQuotaPersona With {.GestoreDb = MainDB}
        lSenzaUnità.LinkAnagrafica = lPersona
        Dim lSenzaPersona As CQuotaPersona = lUI.ElencoDettagli.TrovaDalNome("Quote Persone").AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
        For Each lQ As CQuotaPersona In {lSenzaUnità, lSenzaPersona}
            Assert.Equal({"Indicare il nominativo e l'unità immobiliare della quota"}, MessaggiDi(Sub() lEsito = lQ.VerificaElemento(Nothing)))
            Assert.False(lEsito)
        Next
    End Sub

    <Fact>
    Public Sub AUnNominativoSenzaIndirizzoPostaleSeNeAggiungeUnoNuovoDaCompilare()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lPersona As CAnagrafica = Riletto(NominativoSalvatoSenzaIndirizzi("Senza indirizzi"))
        Assert.Null(lPersona.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale))

        ' What the card's postal-address link gives the person (and opens): a new postal address, filled in the editor.
        Dim lIndirizzo As CIndirizzo = lPersona.AggiungiIndirizzo(eTipoIndirizzo.eTI_Postale)
        Assert.Equal(eTipoIndirizzo.eTI_Postale, lIndirizzo.TipoIndirizzo)
        lIndirizzo.Indirizzo = "Via Roma"
        lIndirizzo.Comune = "Milano"
        ' The new address is the same object that the type lookup returns from then on.
        Assert.Same(lIndirizzo, lPersona.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale))
        Assert.Equal(SqlRisultato.srOk, lPersona.Persisti(True, False))

        Dim lRiletta As CAnagrafica = Riletto(lPersona)
        Assert.Equal("Via Roma - Milano", lRiletta.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale).CreaDescrizioneBreve(False))
        ' Only the postal address was added; the residence is still missing after the reload.
        Assert.Null(lRiletta.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Residenza))
    End Sub

    <Fact>
    Public Sub LaResidenzaCopiataNelDomicilioENellIndirizzoPostaleDaITreIndirizzi()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        ' As the imports and the installer make a person: the residence filled, then cloned into the other two.
        Dim lPersona As New CAnagrafica With {.GestoreDb = MainDB, .RagioneSociale = "Importata " & Guid.NewGuid.ToString("N").Substring(0, 8)}
        Dim lResidenza As CIndirizzo = lPersona.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Residenza)
        lResidenza.Indirizzo = "Via Verdi"
        lResidenza.Comune = "Torino"
        ' Clona copies the residence into the domicile and then into the postal address, so after
        ' saving and reloading all three read "Via Verdi - Torino".
        lResidenza.Clona(False, lPersona.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Domicilio))
        lResidenza.Clona(False, lPersona.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale))
        Assert.Equal(SqlRisultato.srOk, lPersona.Persisti(True, False))

        Dim lRiletta As CAnagrafica = Riletto(lPersona)
        For Each lTipo As eTipoIndirizzo In {eTipoIndirizzo.eTI_Residenza, eTipoIndirizzo.eTI_Domicilio, eTipoIndirizzo.eTI_Postale}
            ' The ?. makes a missing address fail the equality instead of throwing.
            Assert.Equal("Via Verdi - Torino", lRiletta.GetIndirizzoPerTipo(lTipo)?.CreaDescrizioneBreve(False))
        Next
    End Sub

    <Fact>
    Public Sub LImportazioneCSVDaLaResidenzaAUnNominativoGiaInArchivioCheNonLHa()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lEsistente As CAnagrafica = NominativoSalvatoSenzaIndirizzi("Da CSV")
        ' Adding the id to 90000000000 gives each person its own 11-digit VAT number; for example,
        ' Id 42 gives "90000000042".
        Dim lPIva As String = (90000000000L + lEsistente.Id).ToString
        lEsistente.PartitaIva = lPIva
        Assert.Equal(SqlRisultato.srOk, lEsistente.Persisti(True, False))

        ' The three columns map field 0 to the VAT number, field 1 to the address and field 2 to
        ' the town.
        Dim lColonne As New List(Of CCSV_AssociaCampo) From {New CCSV_AssociaCampo(TCSV_AssociaCampo.eTC_PiVa, 0),
            New CCSV_AssociaCampo(TCSV_AssociaCampo.eTC_Indirizzo, 1), New CCSV_AssociaCampo(TCSV_AssociaCampo.eTC_Comune, 2)}
        Dim lLetta As New CAnagrafica With {.GestoreDb = MainDB}
        Dim lLog As List(Of CMessaggio) = Nothing
        Assert.True(lLetta.CSV_Importa(Nothing, "T", lPIva & ";Via Po;Asti", lColonne, ";", lLog, False, "Prova"))
        Assert.Equal(lEsistente.Id, lLetta.Id)
        Assert.Equal(SqlRisultato.srOk, lLetta.Persisti(True, False))

        ' Saving the imported object wrote the residence onto the existing person, which had none
        ' before.
        Assert.Equal("Via Po - Asti", Riletto(lEsistente).GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Residenza)?.CreaDescrizioneBreve(False))
    End Sub

End Class
