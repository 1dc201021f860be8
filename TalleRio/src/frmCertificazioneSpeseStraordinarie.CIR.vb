' Handles the form's commands for the telematic side of the extraordinary-expense certification:
' generating the CLPC file, creating and sending CIR communications, giving many registrations one
' intervention-18 type, opening the CIR models and exporting a semicolon-separated file for the
' visto. Every handler reads the form-level mCertificazione, and the CLPC and CIR paths reload the
' registration list with CaricaLvwRegistrazioni before working on it. The CLPC path runs as a
' fixed chain on one CFiscali_Invio_CLPC object: models, presentation data, enablement check,
' sending type, processing, then modal edit. The export builds the whole file text in memory,
' either from existing credit cession options or from a simulated distribution of an amount the
' user enters, and writes it only after the save dialog.
Imports System.Windows.Forms
Imports TalleRio.FunzioniEStampeBralaTix

Partial Public Class frmCertificazioneSpeseStraordinarie
    Inherits System.Windows.Forms.Form

    Private Sub cmdGeneraFileCLPC_Click(sender As System.Object, e As System.EventArgs) Handles cmdGeneraFileCLPC.Click
        Dim vIsArchivioCAF As Boolean

        If MainController.IsDebugging = False Then
            vIsArchivioCAF = MainInstaller.AnagraficaStudio.IsArchivioCAF
        Else
            vIsArchivioCAF = True
        End If

        ' Outside debugging only fiscal year 2024 is accepted; under the debugger this check is
        ' skipped, so any year can be run.
        If MainController.IsDebugging = False AndAlso mCertificazione.AnnoFiscale <> 2024 Then
            MSMsgBox("Il programma può generare i file telematici CLPC solamente per l'anno fiscale " & 2024 & ", operazione annullata", , MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' DefaultButton2 makes No the default, so pressing Enter cancels the whole generation.
        If MSMsgBox("Si conferma la correttezza dei dati presenti in elenco (in particolare lo stato ""Versato S/N"")?", , MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) = MsgBoxResult.Yes Then
            ' Reloads registrations and the list view before the models are built from
            ' mCertificazione, except under the debugger.
            If MainController.IsDebugging = False Then CaricaLvwRegistrazioni()

            Dim vCLPC As New CFiscali_Invio_CLPC
            Dim vCFIntermediario As String

            vCLPC.AnnoFiscale = mCertificazione.AnnoFiscale

            ' The intermediary tax code read on the next step comes from these models, so they
            ' must be added first.
            vCLPC.Modelli.AggiungiSottoCollezione(mCertificazione.CertificazioneTelematica.InizializzaModelliCLPC, True)

            vCFIntermediario = vCLPC.GetCFIntermediarioDaModelli
            ' When the intermediary tax code taken from the models equals CF_CALNEZO, the
            ' presentation data come from AssegnaDatiPresentazione_CAFGECO instead of being loaded
            ' for that code.
            If vCFIntermediario = CF_CALNEZO Then
                vCLPC.AssegnaDatiPresentazione_CAFGECO()
            Else
                vCLPC.CaricaDatiPresentazione(vCFIntermediario)
            End If

            ' Any result other than True from ChiediDatiPresentazione ends the handler without a
            ' message.
            If vCLPC.ChiediDatiPresentazione = True Then
                Dim vListaMessaggi As New List(Of CMessaggio)

                ' Verification writes its problems into vListaMessaggi; only Ok goes on, and any
                ' other result shows those messages in the Else branch.
                If vCLPC.VerificaAbilitazioneFiscale(vListaMessaggi, vCLPC.GetGruppoLogInformazioni) = eFiscali_RisultatoVerificaDati.Ok Then
                    Dim vTipologieInvio As CPerCollection = vCLPC.GetTipologieInvii
                    ' Data of previous sends is read for the offered types and merged into
                    ' vTipologieInvio before the user picks one, so the choice reflects earlier
                    ' transmissions.
                    Dim vListaDatiPrecedentiInvii As List(Of String) = vCLPC.GetDatiPrecedentiInvii(vTipologieInvio)
                    vCLPC.AggiornaTipologieInvioConDatiInvioPrecedente(vTipologieInvio, vListaDatiPrecedentiInvii, True)
                    If vCLPC.ChiediTipologiaInvio(vTipologieInvio, True) Then
                        ' The Record1 list is merged for the telematic send before ElaboraDati
                        ' processes it; it is recreated from the distribution further down.
                        mCertificazione.AccorpaListaRecord1PerInvioTelematico()

                        Dim vBlocca As Boolean

                        vBlocca = False
                        vCLPC.ElaboraDati(True, True)
                        ' Errore always blocks; any other non-Ok result blocks only if the user
                        ' declines to go on despite the errors, and Ok never asks.
                        If vCLPC.RisultatoVerificaDati = eFiscali_RisultatoVerificaDati.Errore Then
                            vBlocca = True
                        Else
                            If vCLPC.RisultatoVerificaDati <> eFiscali_RisultatoVerificaDati.Ok Then
                                If vCLPC.ChiediConfermaInPresenzaDiErrori_FileTelematico(vCLPC.RisultatoVerificaDati) = False Then vBlocca = True
                            End If
                        End If
                        If vBlocca = False Then
                            ' Given the check above, the result here is never Errore, so sending
                            ' is allowed exactly when a sending service is present.
                            vCLPC.PermettiInvioFile = vCLPC.RisultatoVerificaDati <> eFiscali_RisultatoVerificaDati.Errore AndAlso vCLPC.IsPresenteServizioInvio
                            vCLPC.RichiamaModificaModale()
                            vCLPC.Log.Clear()
                        End If

                        ' Runs whether or not vBlocca was set, so once a sending type has been
                        ' chosen the merged Record1 list is always recreated and the grid
                        ' refreshed.
                        mCertificazione.CreaCertificazioneTelematica_CreaRecord1DaRiparto()
                        RefreshLvwRecord1()
                    End If

                Else
                    ' With an empty list the failed verification shows nothing.
                    If vListaMessaggi.Count > 0 Then
                        Dim vfrm As New frmMessaggio

                        vfrm.Carica(eTipoFrmMessaggio.Errori, vListaMessaggi, "FILE TELEMATICO CLPC.", , "Verifica dati", "Dettagli")
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a CIR communication from credit cessions the user selects and sends it; outside
    ''' debugging only fiscal years 2024 and 2025 pass, e.g. 2023 stops here.
    ''' </summary>
    Private Sub cmdCIR_Comunicazione_Click(sender As Object, e As EventArgs) Handles cmdCIR_Comunicazione.Click
        If MainController.IsDebugging = False AndAlso (mCertificazione.AnnoFiscale <> 2024 AndAlso mCertificazione.AnnoFiscale <> 2025) Then
            MSMsgBox("Il programma può generare i file telematici CIR solamente per l'anno fiscale " & 2024 & " o " & 2025 & ", operazione annullata", , MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Dim vListaMessaggi As New List(Of CMessaggio)
        ' The log group is read from the first telematic header, so Teste must hold at least one
        ' item, and the cast needs it to be a CCertificazioneSpeseStraordinarie_Telematica_Testa.
        Dim vGruppoLog As String = CType(mCertificazione.CertificazioneTelematica.Teste.Item(0), CCertificazioneSpeseStraordinarie_Telematica_Testa).GetGruppoLog

        If MainController.IsDebugging = False Then CaricaLvwRegistrazioni()

        ' mOpzioniSelezionate is handed to the selection and, when the new result is not empty,
        ' overwritten by it, so after a non-empty choice it holds that choice for the next call.
        Dim vCessioni As CPerCollection = SelezionaCessioniCreditoPerCIR(mOpzioniSelezionate)
        If COLL_IsNotEmpty(vCessioni) = True Then
            mOpzioniSelezionate = vCessioni
            ' CreaCIR_Comunicazione returns Nothing on failure and adds the reasons to
            ' vListaMessaggi, which are shown only if any were added.
            Dim vCIR_Comunicazione As CCIR_Comunicazione = mCertificazione.CreaCIR_Comunicazione(vCessioni, vListaMessaggi, vGruppoLog)
            If Not vCIR_Comunicazione Is Nothing Then
                vCIR_Comunicazione.InviaModello(mCertificazione.CertificazioneTelematica)

                ' The list is reloaded after sending, so the grid reflects what InviaModello did.
                CaricaLvwRegistrazioni()
            Else
                If vListaMessaggi.Count > 0 Then
                    Dim vfrm As New frmMessaggio
                    vfrm.Carica(eTipoFrmMessaggio.Errori, vListaMessaggi, "COMUNICAZIONE CESSIONE CREDITO, SCONTO, SUPERBONUS", , "Verifica dati", "Dettagli")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick registrations whose certification type value is "18" and give all of them
    ''' one intervention-18 type, saving each changed registration.
    ''' </summary>
    Private Sub cmdTipoIntervento18_Click(sender As Object, e As EventArgs) Handles cmdTipoIntervento18.Click
        Dim vRegistrazioni_TipoIntervento18 As New CPerCollection(GetType(CScelta))
        Dim vRegistrazione As CRegistrazioneContabile
        Dim vDescrizione As String

        For Each vRegistrazione In mCertificazione.GetRegistrazioniContabili
            If vRegistrazione.LinkTipoCertificazioneStraordinaria.Valore = "18" Then
                Dim vScelta As CScelta

                ' One CScelta per matching registration; LinkOggetto keeps the registration so the
                ' chosen items can be mapped back after the selection.
                vScelta = vRegistrazioni_TipoIntervento18.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
                ' Group label: the intervention-18 short description, or "Tipo Intervento 18 non
                ' definito - " when it is unset, followed by the certification type's short and
                ' full descriptions.
                If AssignedAndSet(vRegistrazione.LinkTipoIntervento18) Then
                    vDescrizione = vRegistrazione.LinkTipoIntervento18.DescrizioneBreve & " - "
                Else
                    vDescrizione = "Tipo Intervento 18 non definito - "
                End If
                vScelta.Gruppo = vDescrizione & vRegistrazione.LinkTipoCertificazioneStraordinaria.DescrizioneBreve & " - " & vRegistrazione.LinkTipoCertificazioneStraordinaria.Descrizione
                vScelta.Testo = vRegistrazione.LinkEsercizio.Nome & " - " & vRegistrazione.CreaDescrizioneBreve
                vScelta.LinkOggetto = vRegistrazione
            End If
        Next

        ' Search mode and multi-selection are set before SceglineMolti; an unassigned result means
        ' nothing was chosen and no registration changes.
        vRegistrazioni_TipoIntervento18.StatoDiRicerca = True
        vRegistrazioni_TipoIntervento18.MultiSelezione = True
        vRegistrazioni_TipoIntervento18.TipoScelta = eTipoSceltaCollection.CLPC_TipoIntervento18
        Dim vRegistrazioni = vRegistrazioni_TipoIntervento18.SceglineMolti(Me, , frmMain, , Me, Me)

        If Assigned(vRegistrazioni) = True Then
            Dim vfrm As New frmChiediConCombo
            Dim vTipiIntervento18 As New CPerCollection(GetType(CCatalogo))
            ' The type is chosen from the global TipoIntervento18 collection showing
            ' Sys_Long_Desc; the last argument is a key built from the form name.
            Dim vTipoIntervento18 As CCatalogo = vfrm.Mostra("TIPO INTERVENTO 18", "Certificazione spese straordinarie", "Selezionare la tipologia di intervento 18", MainDB.TrovaCollezioneGlobale("TipoIntervento18"), , "Sys_Long_Desc", Me.Name & "_TipoIntervento18")

            If AssignedAndSet(vTipoIntervento18) Then
                Dim vListaMessaggi As New List(Of CMessaggio)

                For Each vScelta As CScelta In vRegistrazioni
                    vRegistrazione = vScelta.LinkOggetto
                    vRegistrazione.LinkTipoIntervento18 = vTipoIntervento18
                    ' AndAlso makes Persisti run only for registrations whose state is not
                    ' psNoModificato; each failed save adds an error message with the
                    ' registration's long description and the loop goes on with the rest.
                    If vRegistrazione.State <> PerState.psNoModificato AndAlso vRegistrazione.Persisti(, True, True) <> eEsitoPersistenza.peOK Then
                        vListaMessaggi.Add(New CMessaggio(My.Resources.Lvw_Errore16, vRegistrazione.SysDescrizioneLunga))
                    End If
                Next

                If vListaMessaggi.Count > 0 Then
                    Dim vfrm2 As New frmMessaggio

                    vfrm2.Carica(eTipoFrmMessaggio.Errori, vListaMessaggi, "RIEPILOGO", , "Dettagli del messaggio", "Dettagli")
                End If

                'Ricarico le registrazioni e il lvw
                CaricaLvwRegistrazioni()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the CIR communications editor for the certification's fiscal year, with the
    ''' certification's condominiums added to the models.
    ''' </summary>
    Private Sub mnuModelliCIR_Click(sender As Object, e As EventArgs) Handles mnuModelliCIR.Click
        Dim vModelli As New CCIR_Comunicazioni

        vModelli.AnnoFiscale = mCertificazione.AnnoFiscale
        vModelli.Condomini.AggiungiSottoCollezione(mCertificazione.Condomini, True)

        vModelli.RichiamaModifica()
    End Sub

    ''' <summary>
    ''' Writes a semicolon-separated file: a heading line, a column header line, then one row per
    ''' selected credit option or per simulated distribution record, all kept in vTestaOpzione until
    ''' the save.
    ''' </summary>
    Private Sub cmdEsportaPerVisto_Click(sender As Object, e As EventArgs) Handles cmdEsportaPerVisto.Click
        Dim vMessaggio As String = ""
        Dim vAnnoFiscale As Integer

        vAnnoFiscale = mCertificazione.AnnoFiscale
        ' Applies under the debugger too: only 2024 and 2025 pass, so 2023 or 2026 stop here.
        If vAnnoFiscale < 2024 OrElse vAnnoFiscale > 2025 Then
            MSMsgBox("Il programma può esportare i dati necessari al CAF GECO solamente per l'anno fiscale " & 2024 & " o " & 2025 & ", operazione annullata", , MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Dim vTesto As String = ""
        Dim vTestaOpzione As String

        ' Heading line, e.g. "Anno fiscale 2024" followed by the licence code, studio name,
        ' condominium name and tax code, each joined with the separator passed to
        ' Txt_ConcatenaStringa.
        vTestaOpzione = "Anno fiscale " & mCertificazione.AnnoFiscale
        vTestaOpzione = Txt_ConcatenaStringa(vTestaOpzione, "Licenza " & MainInstaller.AnagraficaStudio.CodiceCliente, " - ")
        vTestaOpzione = Txt_ConcatenaStringa(vTestaOpzione, MainInstaller.AnagraficaStudio.RagioneSociale, " ")
        vTestaOpzione = Txt_ConcatenaStringa(vTestaOpzione, "Condominio " & mCertificazione.GetCondominio.Nome, " - ")
        vTestaOpzione = Txt_ConcatenaStringa(vTestaOpzione, "CF " & mCertificazione.GetCondominio.CodiceFiscale, " - ")


        ' Nineteen column names; both row builders below add values in this same order, so a
        ' column added here needs a value in each of them.
        Dim vCabellone As New List(Of String)
        vCabellone.Add("Tipo_UI")
        vCabellone.Add("Foglio")
        vCabellone.Add("Sezione")
        vCabellone.Add("Particella")
        vCabellone.Add("Est. particella")
        vCabellone.Add("Subalterno")
        vCabellone.Add("Interno")
        vCabellone.Add("Tipo_Soggetto")
        vCabellone.Add("S.P.")
        vCabellone.Add("Nominativo")
        vCabellone.Add("CF")
        vCabellone.Add("Intervento")
        vCabellone.Add("Spesa")
        vCabellone.Add("Bonus")
        vCabellone.Add("Data")
        vCabellone.Add("TipoBonus")
        vCabellone.Add("TipoCessione")
        vCabellone.Add("CF_Cessionario")
        vCabellone.Add("Cessionario")
        ' The header row is joined with ";" and appended after a line break.
        vTestaOpzione = Txt_ConcatenaStringa(vTestaOpzione, Txt_CreaStringaSeparata(";", vCabellone), vbCrLf)

        vMessaggio = "Si desidera esportare i dati prendendoli dalle opzioni di Cessione/Sconto già create?" & vbCrLf & vbCrLf
        vMessaggio &= "In caso di risposta ""NO"" verrà chiesto di specificare importo e tabella millesimale da utilizzare per ""simulare"" la ripartizione"
        ' Yes reads existing credit options from Record1; No builds a separate in-memory
        ' certification to simulate the distribution.
        If MSMsgBox(vMessaggio, , MsgBoxStyle.Question + MsgBoxStyle.YesNo, "ORIGINE DATI PER VISTO") = MsgBoxResult.Yes Then
            Dim vCessioni As New CPerCollection(GetType(CScelta))
            Dim vCCLPC As CCLPC_CreditoCeduto

            Dim vScelta As CScelta
            Dim vDatiRecord As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio

            ' Only Record1 entries with a personal CLP detail contribute, and each of its ceded
            ' credits becomes one choice.
            For Each vDatiRecord In mCertificazione.Record1
                If Not vDatiRecord.LinkCLPDettaglioPersonale Is Nothing Then
                    For Each vCCLPC In vDatiRecord.LinkCLPDettaglioPersonale.CreditiCeduti
                        vScelta = vCessioni.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)

                        ' vMessaggio is reused as an output buffer: CalcolaTipoInterventoInizio
                        ' fills it, the cession date is put in front when set (Date.MinValue means
                        ' no date), and the result ends the group label; it is then overwritten
                        ' with the option description for Testo.
                        vDatiRecord.CalcolaTipoInterventoInizio(vMessaggio)

                        If vCCLPC.DataCessione <> Date.MinValue Then
                            vMessaggio = Txt_ConcatenaStringa(FormattaData(vCCLPC.DataCessione, eTipoFormatoData.eFTD_ItalianoCorto), vMessaggio, " - ")
                        End If

                        vScelta.Gruppo = vCCLPC.LinkTipoCessione.DescrizioneBreve & " - " & vCCLPC.RiferimentoCessionario & " - " & vMessaggio

                        vMessaggio = GetDescrizioneOpzionePerScelta(vCCLPC)
                        vScelta.Testo = vMessaggio
                        vScelta.LinkOggetto = vCCLPC
                        ' The amount to cede is stored in TagVirtuale with the choice.
                        vScelta.TagVirtuale = vCCLPC.GetImportoDaCedere
                    Next
                End If
            Next

            If vCessioni.Count > 0 Then
                Dim vMottivi As CPerCollection
                Dim vMotivo As CScelta

                vCessioni.StatoDiRicerca = True
                vCessioni.MultiSelezione = True
                vCessioni.TipoScelta = eTipoSceltaCollection.CLPC_CIR_MovimentiDaIncludere
                ' An unassigned result skips the row building but still reaches the save dialog,
                ' so the file then holds only the heading lines.
                vMottivi = vCessioni.SceglineMolti(Me, , frmMain, , Me, Me)

                If Assigned(vMottivi) Then
                    Dim vOpzioniSelezionate As New CPerCollection(GetType(CCLPC_CreditoCeduto))

                    For Each vMotivo In vMottivi
                        vOpzioniSelezionate.AggiungiNuovo(vMotivo.LinkOggetto)
                    Next

                    ' Only an empty converted selection ends the handler without the save dialog.
                    If COLL_IsNotEmpty(vOpzioniSelezionate) = True Then
                        Dim vRecord1 As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio

                        For Each vCCLPC In vOpzioniSelezionate
                            ' Each selected credit leads back to its Record1 through its personal
                            ' detail, which supplies the unit and subject columns.
                            vRecord1 = vCCLPC.LinkDettaglioPersonale.LinkRecord1

                            vCabellone = New List(Of String)
                            vCabellone.Add(vRecord1.LinkCertificazioneUI.LinkUI.LinkTipoUI.Descrizione) 'Tipo_UI
                            vCabellone.Add(vRecord1.LinkCertificazioneUI.LinkUI.GetFoglio) 'Foglio
                            vCabellone.Add(vRecord1.LinkCertificazioneUI.LinkUI.GetSezione) 'Sezione
                            vCabellone.Add(vRecord1.LinkCertificazioneUI.LinkUI.GetMappale) 'Particella
                            vCabellone.Add(vRecord1.LinkCertificazioneUI.LinkUI.GetEstensioneParticella) 'Estensione
                            vCabellone.Add(vRecord1.LinkCertificazioneUI.LinkUI.Subalterno) 'Subalterno
                            vCabellone.Add(vRecord1.LinkCertificazioneUI.LinkUI.Interno) 'Interno
                            ' Both calls write their result into vMessaggio, which is added right
                            ' after each one.
                            vRecord1.CalcolaCodiceTipologiaSoggetto(vMessaggio)
                            vCabellone.Add(vMessaggio) 'Tipo_Soggetto
                            vRecord1.CalcolaSituazioneParticolare(vMessaggio)
                            vCabellone.Add(vMessaggio) 'S.P.
                            vCabellone.Add(vRecord1.Soggetto_Nominativo) 'Nominativo
                            vCabellone.Add(vRecord1.Soggetto_CodiceFiscale) 'CF 
                            vCabellone.Add(vRecord1.LinkCertificazioneUI.LinkIntervento.LinkTipo.Valore) 'Intervento
                            ' In this branch Spesa and Bonus come from the credit option, not from
                            ' the record.
                            vCabellone.Add(vCCLPC.GetImportoSpesa) 'Spesa
                            vCabellone.Add(vCCLPC.GetImportoDaCedere) 'Bonus
                            vCabellone.Add(vCCLPC.DataCessione) 'Data
                            vCabellone.Add(vCCLPC.LinkTipoCessionario.DescrizioneBreve) 'TipoBonus
                            vCabellone.Add(vCCLPC.LinkTipoCessione.DescrizioneBreve) 'TipoCessione
                            vCabellone.Add(vCCLPC.CodiceFiscaleCessionario) 'CF_Cessionario
                            vCabellone.Add(vCCLPC.RiferimentoCessionario) 'Cessionario

                            ' The file name uses the intervention type value of the first exported
                            ' row only.
                            If vTesto = "" Then
                                vTesto = vRecord1.LinkCertificazioneUI.LinkIntervento.LinkTipo.Valore
                            End If
                            vTestaOpzione = Txt_ConcatenaStringa(vTestaOpzione, Txt_CreaStringaSeparata(";", vCabellone), vbCrLf)
                        Next

                    Else
                        Exit Sub
                    End If
                End If
            End If
        Else
            ' Simulation branch: the filter form collects certification type, intervention 18,
            ' superbonus, CLPC year and pulling registration for a registration that exists only
            ' in memory.
            Dim vfrmFiltri As New frmFattureTelematiche_CLPC
            Dim vFiltro As New CFattureTelematiche_Fattura

            ' Under the debugger the certification type is preset to the entry with value "17".
            If MainController.IsDebugging = True Then
                vFiltro.LinkTipoCertificazioneStraordinaria = MainDB.TrovaCollezioneGlobale("TipoSpesaCertificazioneStraordinaria").TrovaIlPrimoDalValoreDelCampo("Valore", "17")
            End If

            ' If the filter form, the amount or the exercise is cancelled, the handler still
            ' reaches the save dialog with the heading lines only; only a missing subchapter
            ' exits.
            If vfrmFiltri.Mostra(vFiltro, mCertificazione.AnnoFiscale, True) = True Then
                vTesto = vFiltro.LinkTipoCertificazioneStraordinaria.Valore

                Dim vImporto As Decimal
                Dim vfrmImporto As New frmChiediImporto

                If MainController.IsDebugging = True Then
                    vImporto = 600
                Else
                    vImporto = vfrmImporto.Mostra("IMPORTO SPESA", "Importo su cui calcolare credito/cessione", "Importo su cui calcolare credito/cessione", 0D, , , "Importo")
                End If
                ' Zero is the dialog's default, so a positive amount must be entered; with 600
                ' (the debug value) all 600 goes on one detail line and is also marked as paid.
                If vImporto > 0 Then
                    ' A separate certification holds the simulation, sharing the condominiums and
                    ' fiscal year, so the simulated records are built outside mCertificazione.
                    Dim vCertificazioneSpese As New CCertificazioneSpeseStraordinarie

                    vCertificazioneSpese.Condomini.AggiungiSottoCollezione(mCertificazione.Condomini, True)
                    vCertificazioneSpese.AnnoFiscale = mCertificazione.AnnoFiscale

                    Dim vCondominio As CCondominio = mCertificazione.GetCondominio
                    Dim vfrm As New frmChiediConCombo
                    Dim vEsercizio As CEsercizio
                    Dim vSottocapitolo As CSottocapitolo

                    ' The condominium's exercises are reloaded before they are offered for
                    ' selection.
                    vCondominio.Esercizi.Ricarica(, True)
                    If MainController.IsDebugging = True Then
                        vEsercizio = MainDB.CaricaOggettoDaCampoNumerico(GetType(CEsercizio), "id", 170)
                    Else
                        vEsercizio = vfrm.Mostra("ESERCIZIO", "Seleziona l'esercizio", "Esercizio in cui ripartire l'importo", vCondominio.Esercizi)
                    End If

                    If AssignedAndSet(vEsercizio) = True Then
                        If MainController.IsDebugging = True Then
                            vSottocapitolo = MainDB.CaricaOggettoDaCampoNumerico(GetType(CSottocapitolo), "id", 1663)
                        Else
                            vSottocapitolo = SelezionaSottocapitolo(Me, Nothing, vEsercizio, eTipoSceltaCollection.Sottocapitolo_VistoCIR)
                        End If
                        If AssignedAndSet(vSottocapitolo) = True Then
                            Dim vRegistrazione_CS As New CCertificazioneSpeseStraordinarie_Registrazione
                            Dim vRegistrazione_CC As New CRegistrazioneContabile
                            Dim vRegistrazioneDettaglio_CC As CRegistrazioneContabile_Dettaglio

                            ' The accounting registration gets a single detail on the chosen
                            ' subchapter for the full amount, with paid amount equal to amount, so
                            ' the whole sum is distributed.
                            vRegistrazioneDettaglio_CC = vRegistrazione_CC.Dettagli.AggiungiNuovo(, -1, , True, , True)
                            vRegistrazioneDettaglio_CC.LinkSottocapitolo = vSottocapitolo
                            vRegistrazioneDettaglio_CC.Importo = vImporto

                            vRegistrazione_CC.Importo = vImporto
                            vRegistrazione_CC.ImportoPagato = vImporto
                            vRegistrazione_CC.LinkEsercizio = vEsercizio
                            vRegistrazione_CC.AnnoCLPC = vFiltro.AnnoCLPC
                            vRegistrazione_CC.LinkTipoCertificazioneStraordinaria = vFiltro.LinkTipoCertificazioneStraordinaria
                            vRegistrazione_CC.Superbonus = vFiltro.Superbonus

                            ' The intervention-18 description is set here and again below together
                            ' with its code.
                            If AssignedAndSet(vFiltro.LinkTipoIntervento18) Then
                                vRegistrazione_CC.LinkTipoIntervento18 = vFiltro.LinkTipoIntervento18
                                vRegistrazione_CS.DescrizioneTipoIntervento18 = vFiltro.LinkTipoIntervento18.Descrizione
                            End If
                            vRegistrazione_CC.LinkRegistrazioneCLPCTrainante = vFiltro.LinkRegistrazioneCLPCTrainante

                            vRegistrazione_CS.LinkRegistrazioneContabile = vRegistrazione_CC
                            vRegistrazione_CS.LinkCertificazioneStraordinaria = vCertificazioneSpese
                            vRegistrazione_CS.CodiceTipoCertificazione = vFiltro.LinkTipoCertificazioneStraordinaria.DescrizioneBreve
                            vRegistrazione_CS.DescrizioneTipoCertificazione = vFiltro.LinkTipoCertificazioneStraordinaria.Descrizione

                            vRegistrazione_CS.ImportoPagato = vImporto

                            vRegistrazione_CS.CondominioNome = vCondominio.Nome
                            ' Bank type and payment method are looked up in the global
                            ' collections, so the simulated registration carries them into
                            ' CreaCertificazioneTelematica.
                            vRegistrazione_CS.LinkTipoBanca = MainDB.TrovaCollezioneGlobale("TipiBanca").TrovaIlPrimoDalValoreDelCampo("Valore", eTipoBanca.eTB_Banca)
                            vRegistrazione_CS.LinkTipoPagamento = MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", "MP05")
                            If AssignedAndSet(vFiltro.LinkTipoIntervento18) Then
                                vRegistrazione_CS.CodiceTipoIntervento18 = vFiltro.LinkTipoIntervento18.DescrizioneBreve
                                vRegistrazione_CS.DescrizioneTipoIntervento18 = vFiltro.LinkTipoIntervento18.Descrizione
                            End If
                            vRegistrazione_CS.Superbonus = vFiltro.Superbonus
                            ' Registrations is cleared first so the generation works only on this
                            ' one simulated registration.
                            vCertificazioneSpese.Registrazioni.Clear()
                            vCertificazioneSpese.Registrazioni.AggiungiNuovo(vRegistrazione_CS)

                            Me.Cursor = Cursors.WaitCursor
                            ' CreaCertificazioneTelematica fills vCertificazioneSpese.Record1,
                            ' which the loop below turns into rows.
                            vCertificazioneSpese.CreaCertificazioneTelematica(vCertificazioneSpese.Registrazioni, True)
                            Me.Cursor = Cursors.Default


                            For Each vRecord1 As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio In vCertificazioneSpese.Record1
                                vCabellone = New List(Of String)
                                vCabellone.Add(vRecord1.LinkCertificazioneUI.LinkUI.LinkTipoUI.Descrizione) 'Tipo_UI
                                vCabellone.Add(vRecord1.LinkCertificazioneUI.LinkUI.GetFoglio) 'Foglio
                                vCabellone.Add(vRecord1.LinkCertificazioneUI.LinkUI.GetSezione) 'Sezione
                                vCabellone.Add(vRecord1.LinkCertificazioneUI.LinkUI.GetMappale) 'Particella
                                vCabellone.Add(vRecord1.LinkCertificazioneUI.LinkUI.GetEstensioneParticella) 'Estensione
                                vCabellone.Add(vRecord1.LinkCertificazioneUI.LinkUI.Subalterno) 'Subalterno
                                vCabellone.Add(vRecord1.LinkCertificazioneUI.LinkUI.Interno) 'Interno
                                vRecord1.CalcolaCodiceTipologiaSoggetto(vMessaggio)
                                vCabellone.Add(vMessaggio) 'Tipo_Soggetto
                                vRecord1.CalcolaSituazioneParticolare(vMessaggio)
                                vCabellone.Add(vMessaggio) 'S.P.
                                vCabellone.Add(vRecord1.Soggetto_Nominativo) 'Nominativo
                                vCabellone.Add(vRecord1.Soggetto_CodiceFiscale) 'CF 
                                vCabellone.Add(vRecord1.LinkCertificazioneUI.LinkIntervento.LinkTipo.Valore) 'Intervento
                                ' Spesa is the share the simulated distribution gives to this
                                ' record; the cession columns stay empty because no option exists.
                                vCabellone.Add(vRecord1.ImportoAssegnato) 'Spesa
                                vCabellone.Add("") 'Bonus
                                vCabellone.Add("") 'Data
                                vCabellone.Add("") 'TipoBonus
                                vCabellone.Add("") 'TipoCessione
                                vCabellone.Add("") 'CF_Cessionario
                                vCabellone.Add("") 'Cessionario

                                vTestaOpzione = Txt_ConcatenaStringa(vTestaOpzione, Txt_CreaStringaSeparata(";", vCabellone), vbCrLf)
                            Next
                        Else
                            Exit Sub
                        End If
                    End If
                End If
            End If
        End If

        Dim vMsgBox As DialogResult

        dlgSave.Filter = "File CAF GECO|*.csv|Tutti i file|*.*"
        dlgSave.DefaultExt = "csv"
        ' Suggested name, e.g. "Visto_" plus the intervention type value, licence code and
        ' condominium tax code, joined by underscores.
        dlgSave.FileName = "Visto_" & vTesto & "_" & MainInstaller.AnagraficaStudio.CodiceCliente & "_" & mCertificazione.GetCondominio.CodiceFiscale
        vMsgBox = dlgSave.ShowDialog
        If vMsgBox = Windows.Forms.DialogResult.OK Then
            Dim vNomeFile As String

            vNomeFile = dlgSave.FileName

            Try
                ' The existing file is deleted first because WriteAllText is called with append
                ' True; without the delete the new rows would follow the old content.
                If My.Computer.FileSystem.FileExists(vNomeFile) Then My.Computer.FileSystem.DeleteFile(vNomeFile)
                My.Computer.FileSystem.WriteAllText(vNomeFile, vTestaOpzione, True, New System.Text.UTF8Encoding)

                If MSMsgBox("Dati esportati con successo, si desidera aprire la cartella dove è stato creato il file?", , MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    MSShell_ApriCartella(My.Computer.FileSystem.GetParentPath(vNomeFile), AppWinStyle.NormalFocus)
                End If
            Catch ex As Exception
                ' Any error while writing or opening the folder is shown in a critical message box
                ' and the handler ends normally.
                MSMsgBox(ex.Message, , MsgBoxStyle.Critical)
            End Try

        End If

    End Sub

    Private Sub mnuRecuperaDatiDaCIR_Click(sender As Object, e As EventArgs) Handles mnuRecuperaDatiDaCIR.Click
        CostruisciOpzioniDaCIR_Orfani()
    End Sub

End Class
