' Menu and toolbar handlers for the fiscal services of the main form. They check suppliers for the
' CU/770 models, prepare and print condominium tax-code attribution or variation forms, and build
' the AA5 telematic file from a semicolon-separated CSV. Other handlers open service licences and
' information messages, or start downloads through the shared service and scraping managers. Most
' results are collected as CMessaggio lists and shown at the end in a grouped frmMessaggio
' summary. Some buttons reuse menu logic through PerformClick instead of repeating it.
Imports System.Drawing
Imports System.Windows.Forms
Imports TalleRio.RIBA
Imports TalleRio.FunzioniEStampeBralaTix
Imports TalleRio.GestioneEventi
Imports MessaggiTrayGeco
Imports TalleRio.Email_Helper
Imports TalleRio.ANACI
Imports TalleRio.Luoghi
Imports TalleRio.GestioneFatture.RitenuteOperate
Imports TalleRio.GestioneFatture.RitenuteTipi
Imports IWshRuntimeLibrary
Imports TalleRio.FatturazioneElettronica_AgenziaEntrate
Imports TalleRio.Cassonetto.PrivacyLogClass
Imports TalleRio.PagamentiElettronici.PostA
Imports TalleRio.ArchivioDocumenti
Imports TalleRio.Azioni
Imports TalleRio.GestioneFatture
Imports TalleRio.GestioneFatture.Spese.GestoreRipartizioni
Imports TalleRio.Cassonetto.OperazioneCambiamentoCassa
Imports TalleRio.GestioneFatture.SoggettoCollegatoPerAnagrafica
Imports TalleRio.GestioneFatture.SoggettoCollegato
Imports TalleRio.RegistroUnicoCondominiale
Imports TalleRio.GestioneFatture.DatiIVA
Imports TalleRio.GestioneFiscale_ANAGE_SRV
Imports MSMatrix
Imports TalleRio.BloccoNextVersion
Imports TalleRio.Preventivi
Imports TalleRio.GestoneSettoriMerceologici
Imports TalleRio.Contratti
Imports TalleRio.Periodico
Imports TalleRio.Mittenti
Imports TalleRio.Wizard
Imports TalleRio.OSitemM
Imports TalleRio.BralaTixUpdate
Imports TalleRio.GestioneServiziAggiuntivi

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Asks for a fiscal year and gathers the suppliers of the invoices that carry withholdings in
    ''' that year. It checks each supplier's fiscal data and lists only the failures, or a single OK
    ''' message when none fail.
    ''' </summary>
    Private Sub mnuCU770_VerificaAnagraficaFornitori_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCU770_VerificaAnagraficaFornitori.Click

        Dim Ritenute As New CRitenuteOperate
        ' The default answer is the previous year. Cancelling returns an empty string, which fails
        ' IsNumeric, so nothing runs.
        Dim Anno As String = InputBox("Anno fiscale in cui verificare l'anagrafica dei fornitori da inserire nei modelli CU e 770?", "Verifica fiscale", Today.Year - 1)
        If IsNumeric(Anno) Then
            Ritenute.AnnoFiscale = Anno
            ' Loads the withholding details for the year, sorted by supplier. Their invoice ids
            ' feed the filter below.
            Ritenute.GetDettagli(True, eTipoOrdinamento.eTO_Fornitore)
            ' "(0)" keeps the In clause syntactically valid when there are no details.
            Dim Fatture As String = "(0)"
            If Ritenute.Dettagli.Count > 0 Then Fatture = "(" & Ritenute.Dettagli.ListaValoriSeparati("Id_Fattura") & ")"

            Dim Nominativi As New CPerCollection(True, Nothing, MainDB)
            Dim Messaggi As New List(Of CMessaggio)
            Dim ErrRisultato As eFiscali_RisultatoVerificaDati
            Dim Fornitore As CAnagrafica
            Dim ErrMsg As CMessaggio
            Dim RaggruppaLog As String = "Nominativi"
            Nominativi.CaricaElementi(GetType(CAnagrafica))
            Dim SubQuery As String = "Select Fatture.Id_Anagrafica"
            SubQuery &= " From Fatture, Anagrafica"
            SubQuery &= " Where"
            SubQuery &= " (Fatture.Id_Anagrafica = Anagrafica.id)"
            SubQuery &= " And (Fatture.Id In " & Fatture & ")"
            ' Restricts the registry to the Ids returned by the subquery, so only suppliers linked
            ' to the selected invoices are loaded.
            Nominativi.ListaCondizioni.AggiungiFiltro("", "Id", " In ", "(" & SubQuery & ")")
            Nominativi.ListaOrdinamenti.Add("Ragione_Sociale")
            Nominativi.Carica(True)
            If Nominativi.Count > 0 Then
                For Each Fornitore In Nominativi
                    ' Anno is reused from here on as the output text of the check, so the fiscal
                    ' year is read back from Ritenute.AnnoFiscale further down.
                    Anno = ""
                    ErrRisultato = Fornitore.IsAnagraficaFiscaleCorretta(Anno)
                    If ErrRisultato <> eFiscali_RisultatoVerificaDati.Ok Then
                        ' The message text is the company name followed by the explanation the
                        ' check wrote into Anno.
                        Anno = Fornitore.RagioneSociale & vbNewLine & Anno
                        Dim Immagine As Image = FISCALI_GetIconaDaRisultatoVerifica(ErrRisultato)
                        ErrMsg = New CMessaggio(Immagine, Anno, RaggruppaLog, "", False)
                        ' Attaches the supplier record to the message.
                        ErrMsg.Oggetto = Fornitore
                        LOG_AggiungiMessaggio(Messaggi, ErrMsg)
                    End If
                Next
            Else
                ' Reached when no supplier matches. It also prevents the OK message below, because
                ' Messaggi is no longer empty.
                ErrMsg = New CMessaggio(Nothing, "Nessun fornitore valido per l'anno fiscale " & Ritenute.AnnoFiscale, RaggruppaLog, "", False)
                LOG_AggiungiMessaggio(Messaggi, ErrMsg)
            End If

            ' The OK message appears only when every loaded supplier passed the check.
            If Messaggi.Count = 0 Then
                ErrMsg = New CMessaggio(Nothing, "I fornitori soggetti a ritenuta d'acconto / regime dei minimi sono tutti inseriti correttamente in archivio" & vbNewLine & vbNewLine & "Risultato OK", RaggruppaLog, "", False)
                LOG_AggiungiMessaggio(Messaggi, ErrMsg)
            End If
            Dim FrmM As New frmMessaggio
            FrmM.Carica(eTipoFrmMessaggio.eRaggruppaInChiudi, Messaggi, "Modello 770 / Certificazione Unica", "Modello 770 / C.U. - verifica fornitori", "Verifica anagrafica fornitori", "Dettagli", Me)
        End If

    End Sub

    Private Sub mnuADE_CodiceFiscale_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuADE_CodiceFiscale.Click


    End Sub

    Private Sub mnuVariazioneDatiCondomini_AttivaServizio_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuVariazioneDatiCondomini_AttivaServizio.Click
        MainGestoreServizi.ApriFormLicenzaServizio("VARDATI")
    End Sub

    Private Sub mnuVariazioneDatiCondomini_Informazioni_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuVariazioneDatiCondomini_Informazioni.Click
        Dim Msg As String
        Msg = "MODIFICA DATI CONDOMINIALI" & vbNewLine & vbNewLine
        Msg &= "Alcune delle funzioni previste dal servizio:" & vbNewLine & vbNewLine
        Msg &= "- l'attribuzione del codice fiscale" & vbNewLine & vbNewLine
        Msg &= "- la modifica dei dati (ad esempio il codice ATECO)" & vbNewLine & vbNewLine
        Msg &= "- la variazione dell'Amministratore" & vbNewLine & vbNewLine
        Msg &= "Per la lista completa delle funzioni disponibili e per informazioni sui costi del servizio si prega di contattare l'assistenza."
        MSMsgBox(Msg, , MsgBoxStyle.Information)
    End Sub

    ''' <summary>
    ''' Lets the user choose between tax-code attribution and data variation, then passes the
    ''' selected condominiums to ChiamaVariazioneDatiCondominiali.
    ''' </summary>
    Private Sub mnuVariazioneDatiCondomini_StampaModello_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuVariazioneDatiCondomini_StampaModello.Click
        Dim Elenco As New List(Of CCmbItem)
        Dim Cmb As New CCmbItem("Attibuzione C.F.", True)
        Elenco.Add(Cmb)
        Cmb = New CCmbItem("Variazione dati", False)
        Elenco.Add(Cmb)
        Dim frm As New frmChiediConCombo
        ' Returns the chosen item, or Nothing when the dialog is cancelled.
        Cmb = frm.Mostra("Modello AA5/6", "Attribuzione C.F. / Variazione dati", "Operazione da effettuare", Elenco)
        If Cmb IsNot Nothing Then
            ' Chiave carries the Boolean given when the item was built: True for attribution,
            ' False for variation.
            Dim AttibuzioneCF As Boolean = CBool(Cmb.Chiave)
            Dim Condomini As CPerCollection = SelezionaCondomini(Me)
            If Condomini IsNot Nothing Then ChiamaVariazioneDatiCondominiali(Condomini, AttibuzioneCF)
        End If
    End Sub

    ''' <summary>
    ''' Validates each condominium, removes those that fail from the caller's collection (it is
    ''' ByRef and changed in place), and then opens the print/export form for the rest.
    ''' </summary>
    Public Sub ChiamaVariazioneDatiCondominiali(ByRef pCondomini As CPerCollection, ByVal pAttibuzioneCF As Boolean)
        If pCondomini IsNot Nothing Then
            Dim Condominio As CCondominio
            Dim Descrizione As String
            Dim FlagErrore As Boolean = False
            Dim Err As List(Of CMessaggio) = New List(Of CMessaggio)
            Dim Errore As CMessaggio
            Dim TitoloRaggruppa As String = "Attribuzione C.F. / Variazione dati"
            Dim CondominiEsclusi As New List(Of CCondominio)
            For Each Condominio In pCondomini
                ' Variation needs a tax code that already passes validation. Attribution excludes
                ' condominiums whose code already passes, since they already have one.
                If pAttibuzioneCF = False Then
                    If ValidazionePartitaIVA(Condominio.CodiceFiscale) = False Then
                        Descrizione = "Codice fiscale " & Condominio.SysDescrizioneBreve & " errato..."
                        Errore = New CMessaggio(My.Resources.Lvw_Errore16, Descrizione, "Verifica C.F. condominio", "", False)
                        Err.Add(Errore)
                        CondominiEsclusi.Add(Condominio)
                        FlagErrore = True
                    End If
                Else
                    If ValidazionePartitaIVA(Condominio.CodiceFiscale) Then
                        Descrizione = Condominio.SysDescrizioneBreve & ": C.F. " & Condominio.CodiceFiscale
                        Errore = New CMessaggio(My.Resources.Lvw_WarningRed16, Descrizione, "Codice fiscale già assegnato", "", False)
                        Err.Add(Errore)
                        CondominiEsclusi.Add(Condominio)
                        FlagErrore = True
                    End If
                End If
                ' Applies in both modes: the fiscal representative must pass the natural-person
                ' check. The text the check returns in Descrizione is replaced by a fixed message.
                If Condominio.LinkRappresentanteFiscale.LinkAnagrafica.IsPersonaFisicaFiscaleCorretta(Descrizione) <> eFiscali_RisultatoVerificaDati.Ok Then
                    Descrizione = Condominio.Nome.ToUpper & ": è necessario indicare una persona fisica"
                    Errore = New CMessaggio(My.Resources.Lvw_Errore16, Descrizione, "Rappresentante fiscale errato", "", False)
                    Err.Add(Errore)
                    CondominiEsclusi.Add(Condominio)
                    FlagErrore = True
                End If
            Next
            ' Exclusions are removed after the loop rather than inside it, so the collection is
            ' not changed while being enumerated.
            For Each Condominio In CondominiEsclusi
                pCondomini.Remove(Condominio)
            Next
            If FlagErrore = True Then
                If Err.Count > 0 Then
                    Dim frm As New frmMessaggio
                    frm.Carica(eTipoFrmMessaggio.eRaggruppaInChiudi, Err, "RIEPILOGO", TitoloRaggruppa.ToUpper, "Risultato verifica", "Dettagli", Nothing, , , , , , Nothing, Nothing)
                End If
                ' When errors occurred but some condominiums remain, the user must confirm, and No
                ' is the default button. If none remain, the operation stops.
                If pCondomini.Count > 0 Then
                    If MSMsgBox("Sono presenti errori, si desidera proseguire ugualmente con la stampa dei modelli?", , MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2) <> MsgBoxResult.Yes Then
                        Exit Sub
                    End If
                Else
                    MSMsgBox("Nessun condominio disponibile per la stampa dei modelli, operazione annullata.", , MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
            End If

            ' The wait cursor covers building the report options and opening the output form.
            Me.Cursor = Cursors.WaitCursor
            Dim Tmp As rptADE_CodiceFiscale = New rptADE_CodiceFiscale
            ' Print options are set up with the studio's registry id and the upper-case group
            ' title.
            Dim rptData As COpzioniStampa = Stampa_InizializzaOpzioni(Tmp, MainInstaller.AnagraficaStudio.Id, Nothing, Nothing, TitoloRaggruppa.ToUpper)
            rptData.SetTitoloEsportazione(TitoloRaggruppa)
            Dim frmOutput As New frmOS_ADE_CodiceFiscale
            frmOutput.Mostra(rptData, Tmp, pCondomini, pAttibuzioneCF)
            Me.Cursor = Cursors.Default
        End If
    End Sub

    Private Sub mnuADE_Incarichi_Servizio_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuADE_Incarichi_Servizio.Click
        MainGestoreServizi.ApriFormLicenzaServizio("ADEINC")
    End Sub

    Private Sub mnuADE_Servizi_Info_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuADE_Servizi_Info.Click
        Dim Msg As String
        Msg = "SERVIZI FISCONLINE" & vbNewLine & vbNewLine
        Msg &= "I servizi permettono di:" & vbNewLine & vbNewLine
        Msg &= " - richiedere l'abilitazione del condominio nella propria utenza Fisconline" & vbNewLine & vbNewLine
        Msg &= " - consultare il cassetto fiscale per verificare le ritenute versate" & vbNewLine & vbNewLine
        Msg &= " - scaricare le fatture elettroniche ricevute dal condominio con SDI 0000000 o con SDI diversi da quello di GECO" & vbNewLine & vbNewLine
        Msg &= "Per ulteriori informazioni sulle funzionalità e sui costi del servizio si prega di contattare l'assistenza."
        MSMsgBox(Msg, , MsgBoxStyle.Information)
    End Sub

    Private Sub mnuADE_Incarichi_Associa_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuADE_Incarichi_Associa.Click
        MainGestoreGeCoWebScaping.AssociaCondomini()
    End Sub

    Private Sub mnuADE_CAFI_Servizio_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuADE_CAFI_Servizio.Click
        MainGestoreServizi.ApriFormLicenzaServizio("ADECAFI")
    End Sub

    Private Sub mnuADE_CAFI_VisualizzaCassetto_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuADE_CAFI_VisualizzaCassetto.Click
        ScaricaCassettoFiscale(sender, e)
    End Sub

    Private Sub mnuIAF_FattureElettroniche_ScaricaEImportaADE_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuIAF_FattureElettroniche_ScaricaEImportaADE.Click
        Dim ADE As CGestoreFattureTelematiche = IAF_GetGestoreDaElaborare_ADE(True, True, False)
        IAF_Scarica(ADE)
    End Sub

    Private Sub mnuADE_EFATT_Servizio_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuADE_EFATT_Servizio.Click
        MainGestoreServizi.ApriFormLicenzaServizio("ADEFT")
    End Sub

    Private Sub mnuADE_EFATT_Scarica_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuADE_EFATT_Scarica.Click
        ' Reuses the ADE download handler, so both menu entries behave the same way.
        mnuIAF_FattureElettroniche_ScaricaEImportaADE.PerformClick()
    End Sub

    Private Sub mnuADE_Incarichi_Verifica_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuADE_Incarichi_Verifica.Click
        ' Runs only when the current workstation may use this function. The last argument is the
        ' description passed to that check.
        If MainGestoreServizi.GetLicenzaGeCo.GetPostazioneAttuale.PuòUsareQuestaFunzione(2022, True, "Verifica associazione condominio/amministratore su sito A.d.E.") Then
            Dim Amm As CAmministratore = SelezionaAmministratore(Me,, eTipoSceltaCollection.Amministratore_ADE_Incarica)
            ' Continues only when an administrator was actually selected.
            If AssignedAndSet(Amm) Then
                MainGestoreGeCoWebScaping.VerificaCondominiPresentiSuSitoADE(Amm, True)
            End If
        End If
    End Sub

    Private Sub mnuADE_EFATT_VerificaStatoCondomini_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuADE_EFATT_VerificaStatoCondomini.Click
        If MainGestoreServizi.GetLicenzaGeCo.GetPostazioneAttuale.PuòUsareQuestaFunzione(2022, True, "Verifica stato condominio (fatturazione elettronica su sito A.d.E.") Then
            Dim Amm As CAmministratore = SelezionaAmministratore(Me,, eTipoSceltaCollection.Amministratore_ADE_VerificaStatoEFATT)
            If AssignedAndSet(Amm) Then
                MainGestoreGeCoWebScaping.VerificaStatoFatturazioneElettronicaSuSitoADE(Amm)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the AA5 telematic file: one A header record, one B record for each CSV data row, and
    ''' a closing Z record. Each record must measure 3503 characters. Any failure is reported in the
    ''' final summary, and then no file is written.
    ''' </summary>
    Private Sub mnuAA6_CreaFileTelematico_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAA6_CreaFileTelematico.Click
        Dim Messaggi As List(Of CMessaggio) = New List(Of CMessaggio)
        Dim Msg As CMessaggio
        Dim Tmp As String
        Dim FileName As String

        Dim Buffer As String
        Dim Testo As String
        Dim Righe As String()
        Dim Pezzi As String()

        Dim ARecord As String
        Dim BRecord As String

        Dim Blocco As List(Of String)
        Dim Fiscali As New CFiscali_Invio

        Dim NumeroRecordB As Integer
        Dim i As Integer

        Const RaggruppaLog As String = "Creazione file AA5"

        dlgOpen.Filter = "File importazione AA5|*.csv"
        dlgOpen.Multiselect = False
        dlgOpen.Title = "Selezionare il file con i dati da importare"
        dlgOpen.FileName = ""
        ' While debugging, the open dialog is preset to a sample file.
        If MainController.IsDebugging Then dlgOpen.FileName = "F:\Progetti\000 - Fiscali\Modello AA5\Esempio da importare.csv"
        If dlgOpen.ShowDialog = DialogResult.OK Then
            FileName = dlgOpen.FileName
            Testo = FILE_ReadAllText(FileName)
            If Testo <> "" Then
                Buffer = ""

                ' The A record is assembled field by field: record type, blanks, today's date in
                ' long format without separators, and fixed codes.
                Blocco = New List(Of String)
                Blocco.Add("A")
                Blocco.Add(Space(6))
                Blocco.Add(FormattaData(Today, eTipoFormatoData.eFTD_LungaNoSimboli))
                Blocco.Add("AA508")
                Blocco.Add("00")
                ' The sender is the intermediary that the records commit to the telematic presentation (column 19,
                ' before the CAF number), read from the first data row.
                Righe = Testo.Split(vbLf)
                ' With only a header line there is no row 1, so an empty array is used and the
                ' sender field becomes blank-padded.
                Pezzi = If(UBound(Righe) > 0, Righe(1).Split(";"), New String() {})
                Blocco.Add(Txt_Fill(If(Pezzi.Length > 19, Pezzi(19), ""), " "c, 16))
                Blocco.Add(Space(591))
                Blocco.Add(Space(1068))
                Blocco.Add(Space(200))
                Blocco.Add(Space(1603))
                Blocco.Add("F")
                ' Joins the fields into the record. Since several fields are appended unpadded,
                ' the length check below is the only guard against a field of the wrong width.
                ARecord = Txt_CreaStringaSeparata(, Blocco)
                ' A wrong A length logs the error together with the raw record and skips
                ' everything else. Only the summary is shown.
                If ARecord.Length <> 3503 Then
                    Msg = New CMessaggio(My.Resources.Lvw_Errore16, "Record A lungo " & ARecord.Length & " caratteri!", RaggruppaLog)
                    LOG_AggiungiMessaggio(Messaggi, Msg)
                    Msg = New CMessaggio(Nothing, " " & ARecord, RaggruppaLog)
                    Messaggi.Add(Msg)
                Else
                    'Prendi record A
                    Buffer &= Fiscali.FixTestoPerFile(ARecord)
                    ' Row 0 is skipped as the header. The last element of the split is empty when
                    ' the file ends with a line feed, and then ends the loop below.
                    Righe = Testo.Split(vbLf)
                    Dim UltimaRiga As Integer = UBound(Righe)
                    NumeroRecordB = 0
                    For i = 1 To UltimaRiga
                        Pezzi = Righe(i).Split(";")
                        ' A blank first field ends the data rows. If row 1 is already blank, only
                        ' A and Z are written and the file reports 0 models.
                        If Pezzi(0).Trim = "" Then Exit For
                        ' At least 23 fields are needed because index 22 is read. A short row
                        ' discards the whole buffer and stops.
                        If Pezzi.Length < 23 Then
                            Msg = New CMessaggio(My.Resources.Lvw_Errore16, "Riga " & i & ": campi insufficienti (" & Pezzi.Length & ")", RaggruppaLog)
                            LOG_AggiungiMessaggio(Messaggi, Msg)
                            Buffer = ""
                            Exit For
                        End If
                        ' Maps CSV columns to B-record fields in fixed order, with zero-filled and
                        ' blank stretches between them. Columns 0, 13, 15 and 21 are inserted as
                        ' they are, so they must already have the expected width.
                        Blocco = New List(Of String)
                        Blocco.Add("B")
                        Blocco.Add(Pezzi(0))
                        Blocco.Add(Pezzi(13))
                        Blocco.Add(FormattaData(Pezzi(14), eTipoFormatoData.eFTD_LungaNoSimboli))
                        Blocco.Add(Pezzi(0))
                        Blocco.Add(Txt_Fill(Pezzi(1), " "c, 150))
                        Blocco.Add(Pezzi(15))
                        Blocco.Add(Space(15))
                        Blocco.Add(StrDup(4, "0"c))
                        Blocco.Add(Txt_Fill(Pezzi(16), " "c, 6))
                        Blocco.Add(Txt_Fill(Pezzi(2), " "c, 35))
                        ' Numeric fields are filled with zeros rather than spaces.
                        Blocco.Add(Txt_Fill(Pezzi(3), "0"c, 5, True))
                        Blocco.Add(Space(4))
                        Blocco.Add(Txt_Fill(Pezzi(4), " "c, 30))
                        Blocco.Add(Txt_Fill(Pezzi(5), " "c, 2))
                        Blocco.Add(Space(35))
                        Blocco.Add(StrDup(5, "0"c))
                        Blocco.Add(Space(4))
                        Blocco.Add(Space(30))
                        Blocco.Add(Space(2))
                        Blocco.Add(Txt_Fill(Pezzi(12), " "c, 16))
                        Blocco.Add(Txt_Fill(Pezzi(17), " "c, 2))
                        Blocco.Add(Space(40))
                        Blocco.Add(Space(40))
                        Blocco.Add(" ")
                        Blocco.Add(StrDup(8, "0"c))
                        Blocco.Add(Space(30))
                        Blocco.Add(Space(2))
                        Blocco.Add(StrDup(333, "0"c))
                        Blocco.Add(StrDup(11, "0"c))
                        Blocco.Add(Space(150))
                        Blocco.Add(StrDup(2, "0"c))
                        Blocco.Add(Space(35))
                        Blocco.Add(StrDup(5, "0"c))
                        Blocco.Add(Space(4))
                        Blocco.Add(Space(30))
                        Blocco.Add(Space(2))
                        Blocco.Add(Space(16))
                        Blocco.Add("001")
                        ' The same column-22 date is written here and again a few fields later.
                        Blocco.Add(FormattaData(Pezzi(22), eTipoFormatoData.eFTD_LungaNoSimboli))
                        Blocco.Add(Txt_Fill(Pezzi(18), " "c, 16))
                        Blocco.Add(Txt_Fill(Pezzi(19), " "c, 16))
                        Blocco.Add(Txt_Fill(Pezzi(20), "0"c, 5, True))
                        Blocco.Add(Pezzi(21))
                        Blocco.Add(FormattaData(Pezzi(22), eTipoFormatoData.eFTD_LungaNoSimboli))
                        Blocco.Add(Space(16))
                        Blocco.Add(Space(1739))
                        Blocco.Add(Space(600))
                        Blocco.Add("F")
                        BRecord = Txt_CreaStringaSeparata(, Blocco)
                        ' A wrong B length logs the raw record, clears the buffer and stops the
                        ' loop, so no partial file is produced.
                        If BRecord.Length <> 3503 Then
                            Msg = New CMessaggio(My.Resources.Lvw_Errore16, "Record B lungo " & BRecord.Length & " caratteri!", RaggruppaLog)
                            LOG_AggiungiMessaggio(Messaggi, Msg)
                            Msg = New CMessaggio(Nothing, " " & BRecord, RaggruppaLog)
                            Messaggi.Add(Msg)
                            Buffer = ""
                            Exit For
                        End If
                        Buffer &= Fiscali.FixTestoPerFile(BRecord)
                        ' Counts the B records written, reported as the number of models in the
                        ' success message.
                        NumeroRecordB += 1
                    Next

                    ' Empty only when a B row failed. A successful run always contains at least
                    ' the A record here.
                    If Buffer <> "" Then
                        'Writing Z-Record
                        Blocco = New List(Of String)
                        Blocco.Add("Z")
                        Blocco.Add(Space(14))
                        Blocco.Add(Space(3485))
                        Blocco.Add("F")
                        Tmp = Txt_CreaStringaSeparata(, Blocco)
                        If Tmp.Length <> 3503 Then
                            Msg = New CMessaggio(My.Resources.Lvw_Errore16, "Record Z lungo " & Tmp.Length & " caratteri!", RaggruppaLog)
                            LOG_AggiungiMessaggio(Messaggi, Msg)
                            Msg = New CMessaggio(Nothing, " " & Tmp, RaggruppaLog)
                            Messaggi.Add(Msg)
                        Else
                            Buffer &= Fiscali.FixTestoPerFile(Tmp)

                            dlgSave.Filter = "File telematico AA5|*.aa5"
                            dlgSave.Title = "Creazione file telematico AA5"
                            ' The save dialog opens in the CSV's folder, suggesting the CSV's name
                            ' passed through FILE_FixNamePerEntratel.
                            dlgSave.InitialDirectory = My.Computer.FileSystem.GetParentPath(FileName)
                            dlgSave.FileName = FILE_FixNamePerEntratel(FILE_GetNomeSenzaEstensione(FileName))
                            If dlgSave.ShowDialog = DialogResult.OK Then
                                ' ASCIIEncoding replaces any character outside 7-bit ASCII with
                                ' "?" in the written file.
                                Dim Encoding As New System.Text.ASCIIEncoding
                                Try
                                    ' Any existing file is deleted first. Deletion problems are
                                    ' logged in the same summary.
                                    FILE_Delete(dlgSave.FileName,, Messaggi, RaggruppaLog)
                                    ' FILE_WriteAllText reports failure through its return value,
                                    ' while exceptions from deleting or writing are caught below
                                    ' and shown with their message.
                                    If FILE_WriteAllText(dlgSave.FileName, Buffer, , , Encoding) Then
                                        Msg = New CMessaggio(My.Resources.Lvw_Ok16, "File creato con successo (" & NumeroRecordB & " modelli)", RaggruppaLog)
                                    Else
                                        Msg = New CMessaggio(My.Resources.Lvw_Errore16, "Errore salvataggio file", RaggruppaLog)
                                    End If
                                    LOG_AggiungiMessaggio(Messaggi, Msg)
                                Catch EX As Exception
                                    Msg = New CMessaggio(My.Resources.Lvw_Errore16, "Errore la creazione del file telematico AA5", RaggruppaLog)
                                    Messaggi.Add(Msg)
                                    Msg = New CMessaggio(My.Resources.Lvw_Errore16, EX.Message, RaggruppaLog)
                                    Messaggi.Add(Msg)
                                End Try
                            End If

                        End If

                    End If
                End If
            End If
        End If

        ' The summary appears only when something was logged. Cancelling a dialog before any
        ' message leaves nothing to show.
        If Messaggi.Count > 0 Then
            Dim frm As New frmMessaggio
            frm.Carica(eTipoFrmMessaggio.eRaggruppaInChiudi, Messaggi, "RIEPILOGO", , "Dettagli del messaggio")
        End If
    End Sub

    ''' <summary>
    ''' The toolbar button forwards to the TMAX menu item so the download logic lives in one place.
    ''' </summary>
    Private Sub cmdIAF_TMAX_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdIAF_DALRINIX.Click
        mnuIAF_FattureElettroniche_ScaricaEImportaTMAX.PerformClick()
    End Sub

    Private Sub cmdIAF_ADE_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdIAF_ADE.Click
        mnuIAF_FattureElettroniche_ScaricaEImportaADE.PerformClick()
    End Sub

    Private Sub mnuIAF_FattureElettroniche_ScaricaEImportaTMAX_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuIAF_FattureElettroniche_ScaricaEImportaTMAX.Click
        Dim TimAX As CGestoreFattureTelematiche = IAF_GetGestoreDaElaborare_TMAX(True, False)
        IAF_Scarica(TimAX)
    End Sub

    ''' <summary>
    ''' In debug mode a fixed folder is imported directly and the PuòImportareDaAltriSoftware check
    ''' is bypassed. Otherwise the import form opens only if that check passes.
    ''' </summary>
    Private Sub mnuImportaCSV_CondominioSicuro_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuImportaCSV_CondominioSicuro.Click
        Dim Percorso As String = ""
        If MainController.IsDebugging Then
            Percorso = "C:\Users\Utente\Documents\test\070525"
            ApriImportazioneCSVAvanzati(New CImportaDati_CSV_Avanzati, Percorso)
        ElseIf PuòImportareDaAltriSoftware() Then
            Dim Importa As New CImportaDati_CSV_Avanzati
            Importa.RichiamaModifica(Nothing)
        End If
    End Sub

    Private Sub mnuServizioCompleanni_Attiva_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuServizioCompleanni_Attiva.Click
        MainGestoreServizi.ApriFormLicenzaServizio("COMPL")
    End Sub

    Private Sub mnuServizioCompleanni_Configurazione_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuServizioCompleanni_Configurazione.Click
        ' Settings are loaded before the edit form opens, so the form shows the current values.
        MainCompleanniImpostazioni.Carica
        MainCompleanniImpostazioni.RichiamaModifica(sender)
    End Sub

    Private Sub mnuServizioCompleanni_Informazioni_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuServizioCompleanni_Informazioni.Click
        MainCompleanniImpostazioni.MostraInfoServizioCompleanni()
    End Sub

    ''' <summary>
    ''' Declared WithEvents so that Handles clauses in this class can bind to their events.
    ''' </summary>
    Friend WithEvents dlgSave As SaveFileDialog
    Friend WithEvents mnuIAF_FattureElettroniche_ScaricaEImportaTMAX As ToolStripMenuItem

    Private Sub cmdTicket_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdTicket.Click
        mnuTicket.PerformClick()
    End Sub

    Private Sub mnuPannelloOnline_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPannelloOnline.Click
        MainGestoreServizi.ApriPannelloCliente
    End Sub

    Private Sub mnuBignaminoSpotify_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuBignaminoSpotify.Click
        MainInstaller.Applicazione_ApriBignaminoSpotify
    End Sub

    Private Sub mnuSitoBignamino_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSitoBignamino.Click
        MainInstaller.Applicazione_ApriBignaminoSito
    End Sub

    Private Sub mnuVerificaDatiCatastali_Servizio_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuVerificaDatiCatastali_Servizio.Click
        MainGestoreServizi.ApriFormLicenzaServizio("VDC")
    End Sub

    Private Sub mnuVerificaDatiCatastali_Esegui_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuVerificaDatiCatastali_Esegui.Click
        ' The service object is fetched first because its type description is part of the prompt
        ' in the workstation check.
        Dim Servizio As CGestoreServizi_VerificaDatiCatastali = MainGestoreServizi.GetServizioPrincipale("VDC")
        If MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(, "VDC", ,, Nothing, True, "SERVIZIO " & Servizio.LinkTipo.Descrizione) Then
            ' Starts the cadastral check asynchronously, and only after the workstation check
            ' passes.
            Servizio.EseguiAsync
        End If
    End Sub

    Private Sub mnuVerificaAggiornamentiADE_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuVerificaAggiornamentiADE.Click
        VerificaVersioneDLLADE(False)
    End Sub

End Class
