' Manages the allocation list, the registrations list and the per-person detail records (Record1)
' of the certification held in mCertificazione. Most actions follow the same pattern. They build a
' CPerCollection of CScelta items from the certification's data, each with a group label, a text
' and a LinkOggetto back to the real object, and let the user pick through SceglineMolti. They
' then act on the linked objects and refresh the affected list. Grouping of lvwRiparto and
' lvwSpese follows the current sort type: the field names of the first two group models and one
' column's tag are rewritten together before the refresh. Credit transfers and discounts
' (CCLPC_CreditoCeduto) are reached through each record's personal detail and can be selected,
' described or deleted here.
Partial Public Class frmCertificazioneSpeseStraordinarie
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Pressing Enter on the Record1 list opens the unit view for the current record; other keys do
    ''' nothing.
    ''' </summary>
    Private Sub lvwRecord1_KeyUp(sender As Object, e As KeyEventArgs) Handles lvwRecord1.KeyUp
        If e.KeyCode = Keys.Enter Then
            VisualizzaUIDaRecord1()
        End If
    End Sub

    ''' <summary>
    ''' The form state is re-evaluated on every selection change, so it always follows the current
    ''' record.
    ''' </summary>
    Private Sub lvwRecord1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwRecord1.SelectedIndexChanged
        AggiornaStatoForm()
    End Sub

    Private Sub cmdStampeRiparto_Click(sender As Object, e As EventArgs) Handles cmdStampeRiparto.Click
        ApriStampe()
    End Sub

    ''' <summary>
    ''' Lets the user pick registrations of the certification and stamp their accounting
    ''' registrations with the fiscal year in which the deduction started. Each changed registration
    ''' is saved, failures are gathered into one summary, and the registrations list is reloaded.
    ''' </summary>
    Private Sub cmdAssegnaProsecuzioneLavori_Click(sender As Object, e As EventArgs) Handles cmdAssegnaProsecuzioneLavori.Click
        Dim sc As CPerCollection
        Dim registrazione As CCertificazioneSpeseStraordinarie_Registrazione
        Dim lCol As CPerCollection
        Dim myScelta As CScelta
        Dim s As String
        lCol = New CPerCollection(True, Me, MainDB)
        ' The collection is loaded once and then filled in memory, one CScelta per registration of
        ' the certification.
        lCol.CaricaElementi(GetType(CScelta), , False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        For Each registrazione In Me.mCertificazione.Registrazioni
            myScelta = lCol.AggiungiNuovo(Nothing)
            ' CalcolaTipologiaSpesa returns the expense type through its ByRef argument, and it
            ' becomes the group heading, so choices appear grouped by expense type.
            registrazione.CalcolaTipologiaSpesa(s)
            myScelta.Gruppo = s
            myScelta.Testo = registrazione.Descrizione
            ' The choice links to the accounting registration rather than the certification entry,
            ' so the loop below can set AnnoCLPC and persist it directly.
            myScelta.LinkOggetto = registrazione.LinkRegistrazioneContabile
        Next
        lCol.StatoDiRicerca = True
        lCol.MultiSelezione = True
        sc = lCol.SceglineMolti(Me, cmdAssegnaProsecuzioneLavori, frmMain, , Me, Me)
        ' Nothing is changed unless SceglineMolti hands back an assigned collection.
        If Assigned(sc) Then
            Dim annoFiscale As Integer
            ' The certification's own fiscal year is offered as the default, and any non-numeric
            ' answer ends the action without touching a registration.
            s = InputBox("Anno fiscale in cui è iniziata la detrazione", "CERTIFICAZIONE LAVORI PARTI COMUNI", Me.mCertificazione.AnnoFiscale)
            If IsNumeric(s) Then
                annoFiscale = CInt(s)
                Dim RS As List(Of CMessaggio)
                Dim reg As CRegistrazioneContabile
                RS = New List(Of CMessaggio)
                For Each myScelta In sc
                    reg = myScelta.LinkOggetto
                    reg.AnnoCLPC = annoFiscale
                    ' Only registrations that are no longer in the unmodified state are written,
                    ' so a record whose year did not change causes no save.
                    If reg.State <> PerState.psNoModificato Then
                        ' A failed save does not stop the loop. The registration's long
                        ' description is queued as an error and the remaining ones are still
                        ' processed.
                        If (reg.Persisti(False, True, True) <> eDBResult.dbrOk) Then
                            Dim msg As CMessaggio
                            msg = New CMessaggio(My.Resources.Lvw_Errore16, reg.SysDescrizioneLunga, "Errori")
                            RS.Add(msg)
                        End If
                    End If
                Next
                ' The summary window appears only when at least one save failed.
                If RS.Count > 0 Then
                    Dim fMsg As New frmMessaggio
                    fMsg.Carica(eTipoFrmMessaggio.Normale, RS, "RIEPILOGO", , "Dettagli del messaggio", "Dettagli")
                End If
                ' The list is reloaded whenever a valid year was entered, even if every save was
                ' skipped.
                Me.CaricaLvwRegistrazioni()
            End If
        End If
    End Sub

    Private Sub optRaggruppaRipartoPerUI_CheckedChanged(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Regroups the allocation list by the current sort type, swapping the first two group fields
    ''' and the reference column's tag as a set. With nominative sort, rows group by name then
    ''' intervention/payment type, and the column shows the unit/expense reference. With unit sort
    ''' the unit comes first, and with category sort the intervention type leads and the unit
    ''' follows. Any other sort type keeps the previous grouping, but sorting and refresh still run.
    ''' </summary>
    Public Sub ImpostaGruppiLvwRiparto()
        Dim TipoOrdinamento As eTipoOrdinamento
        TipoOrdinamento = GetTipoOrdinamentoRiparto()
        If TipoOrdinamento = eTipoOrdinamento.eTO_Nominativo Then
            Me.lvwRiparto.ListaModelliGruppi().Item(0).NomeCampo = "Calc_RagioneSocialeConId"
            Me.lvwRiparto.ListaModelliGruppi().Item(1).NomeCampo = "Calc_TipoInterventoPagamento"
            Me.collRiferimentoRiparto.Tag = "Calc_RiferimentoUISpesa"
        ElseIf TipoOrdinamento = eTipoOrdinamento.eTO_UI Then
            Me.lvwRiparto.ListaModelliGruppi().Item(0).NomeCampo = "Calc_RiferimentoUICodId"
            Me.lvwRiparto.ListaModelliGruppi().Item(1).NomeCampo = "Calc_TipoInterventoPagamento"
            Me.collRiferimentoRiparto.Tag = "Calc_RiferimentoRiparto"
        ElseIf TipoOrdinamento = eTipoOrdinamento.eTO_Categoria Then
            Me.lvwRiparto.ListaModelliGruppi().Item(0).NomeCampo = "Calc_TipoInterventoPagamento"
            Me.lvwRiparto.ListaModelliGruppi().Item(1).NomeCampo = "Calc_RiferimentoUICodId"
            Me.collRiferimentoRiparto.Tag = "Calc_RiferimentoRiparto"
        End If
        ' The sort is reapplied before the refresh so rows are ordered within the new groups.
        Me.ApplicaOrdinamentoLvwRiparto()
        Me.RefreshLvwElencoRiparto()
    End Sub

    ''' <summary>
    ''' Regroups the registrations list by the current sort type. The column's header text changes
    ''' together with its Tag so the caption always matches the field shown. For example, category
    ''' sort groups by expense type then start year and shows condominium - exercise in that column.
    ''' An unmatched sort type leaves the grouping as it was.
    ''' </summary>
    Public Sub ImpostaGruppiLvwRegistrazioni()
        Dim TipoOrdinamento As eTipoOrdinamento
        TipoOrdinamento = GetTipoOrdinamentoRegistrazioni()
        If TipoOrdinamento = eTipoOrdinamento.eTO_Esercizio Then
            Me.lvwSpese.ListaModelliGruppi().Item(0).NomeCampo = "Calc_Condominio"
            Me.lvwSpese.ListaModelliGruppi().Item(1).NomeCampo = "Calc_Esercizio"
            Me.colRegistrazioni1.Tag = "Calc_TipologiaSpesa"
            Me.colRegistrazioni1.Text = "Tipologia intervento"
        ElseIf TipoOrdinamento = eTipoOrdinamento.eTO_Categoria Then
            Me.lvwSpese.ListaModelliGruppi().Item(0).NomeCampo = "Calc_TipologiaSpesa"
            Me.lvwSpese.ListaModelliGruppi().Item(1).NomeCampo = "Calc_DicituraAnnoInizio"
            Me.colRegistrazioni1.Tag = "Calc_CodiceCondominioEsercizio"
            Me.colRegistrazioni1.Text = "Condominio - esercizio"
        ElseIf TipoOrdinamento = eTipoOrdinamento.eTO_Tipo Then
            Me.lvwSpese.ListaModelliGruppi().Item(0).NomeCampo = "Calc_TipoPagamento"
            Me.lvwSpese.ListaModelliGruppi().Item(1).NomeCampo = "Calc_TipoBanca"
            Me.colRegistrazioni1.Tag = "Calc_CodiceTipologiaSpesaEsercizio"
            Me.colRegistrazioni1.Text = "Tipo intervento - esercizio"
        End If
        ' Only a refresh follows here; no separate sort step is called for this list.
        Me.RefreshLvwElencoRegistrazioni()
    End Sub

    Private Sub optRaggruppaRipartoPerUI_Click(sender As Object, e As EventArgs) Handles optRaggruppaRipartoPerUI.Click

        ' Regrouping is triggered by the click, through the shared routine that reads the sort
        ' type.
        Me.ImpostaGruppiLvwRiparto()
    End Sub

    Private Sub optRaggruppaRipartoPerNominativo_CheckedChanged(sender As Object, e As EventArgs)

    End Sub

    Private Sub optRaggruppaRipartoPerNominativo_Click(sender As Object, e As EventArgs) Handles optRaggruppaRipartoPerNominativo.Click

        ' Same regrouping as for the other grouping options.
        Me.ImpostaGruppiLvwRiparto()
    End Sub

    ''' <summary>
    ''' Sets the fully-paid (S/N) state of chosen detail records. Only records with a person
    ''' assigned are offered, and when pAnagrafica is passed, only that person's records. The user
    ''' then picks one of four actions for the whole selection, and the list is refreshed once at
    ''' the end.
    ''' </summary>
    Public Sub AssegnaSN(Optional pAnagrafica As CAnagrafica = Nothing)
        Dim sc As CPerCollection
        Dim record1 As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio
        Dim myScelta As CScelta
        Dim ElencoRecord1 As CPerCollection
        Dim s As String = ""
        Dim aAnagrafica As CAnagrafica
        ElencoRecord1 = New CPerCollection(True, Me, MainDB)
        ElencoRecord1.CaricaElementi(GetType(CScelta), , False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)

        For Each record1 In Me.mCertificazione.Record1
            aAnagrafica = record1.LinkAnagrafica
            If AssignedAndSet(record1.LinkAnagrafica) Then
                ' Nothing means every person; otherwise records are matched to the person by Id.
                If pAnagrafica Is Nothing OrElse pAnagrafica.Id = aAnagrafica.Id Then
                    myScelta = ElencoRecord1.AggiungiNuovo(Nothing)
                    ' The single string s is reused: the ByRef calls fill it first with the
                    ' intervention type/start for the group, then with the record reference for
                    ' the text.
                    record1.CalcolaTipoInterventoInizio(s)
                    myScelta.Gruppo = s
                    record1.CalcolaRiferimentoDettaglio(s)
                    myScelta.Testo = s
                    myScelta.LinkOggetto = record1
                End If
            End If
        Next

        ElencoRecord1.StatoDiRicerca = True
        ElencoRecord1.MultiSelezione = True
        sc = ElencoRecord1.SceglineMolti(Me, cmdAssegnaSN, frmMain, , Me, Me)
        If Assigned(sc) Then
            Dim lCol As List(Of CCmbItem)
            Dim cmbItem As CCmbItem
            lCol = New List(Of CCmbItem)
            ' The captions reuse the menu texts so the wording matches the menus. The keys are
            ' True and False for a direct setting, "SI_Tutta_UI" for propagation within a unit,
            ' and "reset" for recalculation.
            cmbItem = New CCmbItem("Imposta come """ & Me.mnuVersatoTutto.Text & """", True)
            lCol.Add(cmbItem)
            cmbItem = New CCmbItem("Imposta come """ & Me.mnuVersatoNulloParziale.Text & """", False)
            lCol.Add(cmbItem)
            cmbItem = New CCmbItem("Imposta come """ & Me.mnuVersatoTutto.Text & """ se almeno un nominativo nell'UI ha versato tutto", "SI_Tutta_UI")
            lCol.Add(cmbItem)
            cmbItem = New CCmbItem("Fai ricalcolare al programma", "reset")
            lCol.Add(cmbItem)
            Dim fCombo As New frmChiediConCombo
            cmbItem = fCombo.Mostra("CERTIFICAZIONE LAVORI PARTI COMUNI", , "Impostazione stato versamenti (S/N)", lCol, "", True, , , 550)
            If cmbItem IsNot Nothing Then
                ' On reset the chosen records are copied into a typed collection.
                ' AssegnaPagatoCompletamenteDaVersamentiInArchivio then sets PagatoCompletamente
                ' from the archived payments, and each record's displayed state is aligned with
                ' that result.
                If cmbItem.Chiave = "reset" Then
                    Dim lColRecord1 As CPerCollection
                    lColRecord1 = New CPerCollection(GetType(CCertificazioneSpeseStraordinarie_Telematica_Dettaglio), Nothing)
                    For Each myScelta In sc
                        lColRecord1.AggiungiNuovo(myScelta.LinkOggetto)
                    Next

                    Me.mCertificazione.AssegnaPagatoCompletamenteDaVersamentiInArchivio(lColRecord1)
                    For Each record1 In lColRecord1
                        Me.ImpostaStatoVersato(record1, record1.PagatoCompletamente, False)
                    Next
                ElseIf cmbItem.Chiave = "SI_Tutta_UI" Then
                    Dim i As Integer
                    Dim record2 As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio
                    Dim j As Integer
                    For i = 0 To sc.Count - 1
                        myScelta = sc(i)
                        record1 = myScelta.LinkOggetto
                        If record1.PagatoCompletamente Then
                            For j = 0 To sc.Count - 1
                                myScelta = sc(j)
                                record2 = myScelta.LinkOggetto
                                ' The paid record itself is never re-marked, because the inner
                                ' test requires a record that is not fully paid.
                                If record2.DetrazionePossibile AndAlso Not record2.PagatoCompletamente AndAlso record2.LinkCertificazioneUI.LinkUI.Id = record1.LinkCertificazioneUI.LinkUI.Id Then
                                    Me.ImpostaStatoVersato(record2, True, False)
                                End If
                            Next
                        End If
                    Next
                Else
                    For Each myScelta In sc
                        record1 = myScelta.LinkOggetto
                        ' The two remaining keys are Boolean, so CBool turns the key directly into
                        ' the state to set.
                        Me.ImpostaStatoVersato(record1, CBool(cmbItem.Chiave), False)
                    Next
                End If
                Me.RefreshLvwRecord1()
            End If

        End If
    End Sub

    Private Sub cmdAssegnaSN_Click(sender As Object, e As EventArgs) Handles cmdAssegnaSN.Click
        AssegnaSN(Nothing)
    End Sub

    ''' <summary>
    ''' Returns the accepted credit transfers/discounts the user picks for the CIR communication.
    ''' Only transfers with a positive amount to declare, on records with a person assigned, are
    ''' offered, and those already in pGiàSelezionati (matched by id) start selected. The result is
    ''' empty when the user cancels, nothing qualifies, or the selection mixes transfer types.
    ''' </summary>
    Public Function SelezionaCessioniCreditoPerCIR(ByRef pGiàSelezionati As CPerCollection) As CPerCollection
        Dim Col As CPerCollection
        Dim colScelta As CPerCollection
        Dim myScelta As CScelta
        Dim mySconto As CCLPC_CreditoCeduto
        Dim record1 As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio
        Dim testo As String
        Dim ritorno As CPerCollection
        Dim s As String = ""

        ritorno = New CPerCollection(GetType(CCLPC_CreditoCeduto), Nothing)
        colScelta = New CPerCollection(GetType(CScelta), Nothing)
        For Each record1 In Me.mCertificazione.Record1()
            If AssignedAndSet(record1.LinkAnagrafica) Then
                For Each mySconto In record1.LinkCLPDettaglioPersonale.CreditiCeduti
                    If mySconto.Accettato Then
                        Dim val As Decimal
                        val = mySconto.GetCIR_ImportoDaDichiarare_Opzione
                        ' Zero amounts are skipped silently; only positive ones become choices.
                        If val > 0 Then
                            myScelta = colScelta.AggiungiNuovo()
                            s = ""
                            record1.CalcolaTipoInterventoInizio(s)
                            ' The group reads cessionario - date - transfer type - intervention,
                            ' and the date part is left out when DataCessione is Date.MinValue.
                            s = mySconto.LinkTipoCessione.DescrizioneBreve & " - " & s
                            If mySconto.DataCessione <> Date.MinValue Then
                                s = Txt_ConcatenaStringa(FormattaData(mySconto.DataCessione, eTipoFormatoData.eFTD_ItalianoCorto), s, " - ")
                            End If
                            myScelta.Gruppo = mySconto.RiferimentoCessionario & " - " & s
                            ' The cessionario is left out of the text because it already heads the
                            ' group.
                            s = GetDescrizioneOpzionePerScelta(mySconto, False)
                            myScelta.Testo = s
                            myScelta.LinkOggetto = mySconto
                            ' The amount to transfer travels with the choice in TagVirtuale.
                            myScelta.TagVirtuale = mySconto.GetImportoDaCedere
                            ' Items already chosen earlier are preselected by matching the
                            ' transfer id.
                            If COLL_IsNotEmpty(pGiàSelezionati) AndAlso pGiàSelezionati.TrovaIlPrimoDalValoreDelCampo("id", mySconto.Id) IsNot Nothing Then
                                colScelta.SettaInSelezionati(myScelta)
                            End If
                        ElseIf val < 0 Then
                            If MainController.IsDebugging Then
                                Stop
                            End If
                        End If
                    End If
                Next
            End If
        Next

        colScelta.StatoDiRicerca = True
        colScelta.MultiSelezione = True
        colScelta.TipoScelta = eTipoSceltaCollection.CLPC_SceltaCessioneSconto

        Col = colScelta.SceglineMolti(Me, , frmMain, , Me, Me)
        If Assigned(Col) Then
            For Each myScelta In Col
                ritorno.AggiungiNuovo(myScelta.LinkOggetto)
            Next
        End If

        ' The distinct transfer types are collected by id. Two choices of the same type give one
        ' entry and are returned. A discount together with a credit transfer gives two entries:
        ' the user is warned and the whole result is cleared, because the communication cannot
        ' hold both.
        If ritorno.Count > 0 Then
            Dim sceltaTipoCessione As CPerCollection
            sceltaTipoCessione = New CPerCollection(GetType(CCatalogo), Nothing)
            For Each mySconto In ritorno
                If sceltaTipoCessione.TrovaIlPrimoDalValoreDelCampo("id", mySconto.LinkTipoCessione.Id) Is Nothing Then
                    sceltaTipoCessione.AggiungiNuovo(mySconto.LinkTipoCessione)
                End If
            Next

            If sceltaTipoCessione.Count > 1 Then
                testo = "Nella comunicazione non possono essere inseriti contemporaneamente sconti e cessioni del credito"
                MSMsgBox(testo, , vbExclamation)
                ritorno.Clear()
            End If
        End If

        Return ritorno
    End Function

    Private Sub chkMostraStringaCatastale_CheckedChanged(sender As Object, e As EventArgs) Handles chkMostraStringaCatastale.CheckedChanged

    End Sub

    Private Sub chkMostraStringaCatastale_Click(sender As Object, e As EventArgs) Handles chkMostraStringaCatastale.Click
        ' Toggling the cadastral string reloads the registrations list so the rows reflect the new
        ' setting.
        Me.CaricaLvwRegistrazioni()
    End Sub

    Private Sub mnuSchedaAnagraficaPersona_Click(sender As Object, e As EventArgs) Handles mnuSchedaAnagraficaPersona.Click
        Dim record1 As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio
        record1 = Me.GetRecord1()
        ' The person's edit window opens only when a record is selected and its person link is
        ' set.
        If record1 IsNot Nothing Then
            If AssignedAndSet(record1.LinkAnagrafica) Then
                record1.LinkAnagrafica.ForzaPersistenza = True
                record1.LinkAnagrafica.RichiamaModifica()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Books the per-communication cost of the telematic submission on an exercise of the
    ''' certification's condominium. The cost must not be zero. Record1 is merged for submission and
    ''' checked, and on errors the log is shown so the user can abort. The first head's Contabilizza
    ''' then creates the registration. Whatever the outcome, the detail records are rebuilt from the
    ''' allocation and the list refreshed.
    ''' </summary>
    Private Sub cmdContabilizza_Click(sender As Object, e As EventArgs) Handles cmdContabilizza.Click
        Dim esercizio As CEsercizio
        Dim dlg As frmChiediImporto
        Dim costoTelematica As Decimal
        Dim annullaComunicazione As Boolean = False
        If MSMsgBox("Si desidera contabilizzare la spesa personale relativa all'invio telematico del file?", , vbYesNo Or vbQuestion) = vbYes Then
            esercizio = SelezionaEsercizio(Me, cmdContabilizza, Me.mCertificazione.GetCondominio)
            If AssignedAndSet(esercizio) Then
                dlg = New frmChiediImporto
                costoTelematica = dlg.Mostra("CERTIFICAZIONE LAVORI PARTI COMUNI", "Contabilizzazione invio telematico", "Indicare il costo da addebitare per ogni comunicazione inviata")
                If costoTelematica <> 0 Then
                    ' Merging must come before verification and booking, which work on the merged
                    ' list.
                    Me.mCertificazione.AccorpaListaRecord1PerInvioTelematico()
                    If Not Me.mCertificazione.CertificazioneTelematica.VerificaInvioTelematico() Then
                        Me.mCertificazione.CertificazioneTelematica.MostraLog_VerificaDatiInvio(True)
                        If MSMsgBox("Sono presenti errori, si desidera proseguire ugualmente con la contabilizzazione delle spese?", , vbYesNo Or vbDefaultButton2 Or vbQuestion) <> vbYes Then
                            annullaComunicazione = True
                        End If
                    End If
                    If Not annullaComunicazione Then
                        Dim msg As CRegistrazioneContabile
                        ' Only the first head of the telematic certification is booked.
                        msg = CType(Me.mCertificazione.CertificazioneTelematica.Teste(0), CCertificazioneSpeseStraordinarie_Telematica_Testa).Contabilizza(esercizio, costoTelematica)
                        Dim fMsg As New frmMessaggio
                        fMsg.Carica(eTipoFrmMessaggio.Normale, Me.mCertificazione.CertificazioneTelematica.LOG, "Contabilizzazione invio telematico", , "Risultato creazione spesa", "Dettagli")
                        ' The created registration is opened for editing only when it has detail
                        ' lines.
                        If msg.Dettagli.Count > 0 Then
                            msg.RichiamaModifica()
                        End If
                    End If
                    ' This runs even when the user aborted, so the list is always rebuilt from the
                    ' allocation after the merge.
                    Me.mCertificazione.CreaCertificazioneTelematica_CreaRecord1DaRiparto()
                    RefreshLvwRecord1()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the selected record's personal detail modally. Only when the edit is confirmed does
    ''' the record reread its data, reassess its particular situation and refresh the list.
    ''' </summary>
    Private Sub mnuPersonalizza_Click(sender As Object, e As EventArgs) Handles mnuPersonalizza.Click
        Dim record1 As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio
        record1 = Me.GetRecord1()
        If record1 IsNot Nothing Then
            If record1.LinkCLPDettaglioPersonale.RichiamaModificaModale() Then
                record1.LeggiDatiDaDettaglioCLCP()
                record1.AssegnaSituazioneParticolare()
                Me.RefreshLvwRecord1()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same merge, verify and rebuild sequence as booking, but shows the cost quote
    ''' instead of creating a registration.
    ''' </summary>
    Private Sub cmdPreventivo_Click(sender As Object, e As EventArgs) Handles cmdPreventivo.Click
        Dim sue As Integer = 0
        Me.mCertificazione.AccorpaListaRecord1PerInvioTelematico()

        Me.mCertificazione.CertificazioneTelematica.VerificaInvioTelematico()
        If sue = 0 Then
            Me.mCertificazione.CertificazioneTelematica.MostraPreventivo()
        End If
        Me.mCertificazione.CreaCertificazioneTelematica_CreaRecord1DaRiparto()
        RefreshLvwRecord1()

    End Sub

    Private Sub optRaggruppaRipartoPerIntervento_CheckedChanged(sender As Object, e As EventArgs) Handles optRaggruppaRipartoPerIntervento.CheckedChanged

    End Sub

    Private Sub optRaggruppaRipartoPerIntervento_Click(sender As Object, e As EventArgs) Handles optRaggruppaRipartoPerIntervento.Click
        Me.ImpostaGruppiLvwRiparto()
    End Sub

    ''' <summary>
    ''' Offers four operations on credit transfers/discounts and dispatches on the chosen key;
    ''' cancelling does nothing.
    ''' </summary>
    Private Sub cmdGestisciCeditiSconti_Click(sender As Object, e As EventArgs) Handles cmdGestisciCeditiSconti.Click
        Dim lCol As List(Of CCmbItem)
        Dim cmbItem As CCmbItem
        Dim fCombo As frmChiediConCombo
        Dim lStato As String
        lCol = New List(Of CCmbItem)
        cmbItem = New CCmbItem("Aggiungi nuove cessioni credito / sconti", "Nuovo")
        lCol.Add(cmbItem)
        cmbItem = New CCmbItem("Elimina cessioni credito / sconti", "Elimina")
        lCol.Add(cmbItem)
        cmbItem = New CCmbItem("Riepilogo cessioni credito / sconti", "Riepilogo")
        lCol.Add(cmbItem)
        cmbItem = New CCmbItem("Imposta flag credito ceduto / sconto", "Flag")
        lCol.Add(cmbItem)

        fCombo = New frmChiediConCombo
        cmbItem = fCombo.Mostra("CERTIFICAZIONE LAVORI PARTI COMUNI", "Cessione credito / sconto in fattura", "Operazione da effettuare", lCol, True, True)
        If Assigned(cmbItem) Then
            lStato = cmbItem.Chiave
            Select Case lStato
                Case "Nuovo"
                    Me.AggiungiOpzioni()
                Case "Elimina"
                    Me.EliminaOpzioni()
                Case "Riepilogo"
                    Me.RiepilogoOpzioni()
                Case "Flag"
                    Me.AssegnaFlagCessioneSconto()
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Builds the choice text as amount to transfer, then ": " and the cessionario type, then " - "
    ''' and the linked record's reference. The cessionario reference is appended only when
    ''' requested. The record is reached through the option's personal detail, not passed in.
    ''' </summary>
    Public Function GetDescrizioneOpzionePerScelta(ByRef pOpzione As CCLPC_CreditoCeduto, Optional pIncludiRiferimentoCessionario As Boolean = True) As String
        Dim s As String = ""
        Dim j As String = ""
        s = Txt_ConcatenaStringa(s, FormattaValuta(pOpzione.GetImportoDaCedere), ": ")
        s = Txt_ConcatenaStringa(s, pOpzione.LinkTipoCessionario.DescrizioneBreve, " - ")
        pOpzione.LinkDettaglioPersonale.LinkRecord1.CalcolaRiferimentoDettaglio(j)
        s = Txt_ConcatenaStringa(s, j, " - ")
        If pIncludiRiferimentoCessionario Then
            s = Txt_ConcatenaStringa(s, pOpzione.RiferimentoCessionario, " - ")
        End If
        Return s
    End Function

    ''' <summary>
    ''' Lists every transfer of every record with a personal detail and deletes the ones the user
    ''' picks after a confirmation. Unlike the CIR selection, there is no acceptance or amount
    ''' filter. Each deletion forces persistence, and the list is refreshed once afterwards.
    ''' </summary>
    Public Sub EliminaOpzioni()
        Dim colScelta As CPerCollection
        Dim sc As CPerCollection
        Dim myScelta As CScelta
        Dim record1 As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio
        Dim cessione As CCLPC_CreditoCeduto
        Dim s As String = ""

        colScelta = New CPerCollection(GetType(CScelta), Nothing)

        For Each record1 In mCertificazione.Record1()
            If Not record1.LinkCLPDettaglioPersonale Is Nothing Then
                For Each cessione In record1.LinkCLPDettaglioPersonale.CreditiCeduti
                    myScelta = colScelta.AggiungiNuovo()
                    record1.CalcolaTipoInterventoInizio(s)
                    If cessione.DataCessione <> Date.MinValue Then
                        s = Txt_ConcatenaStringa(FormattaData(cessione.DataCessione, eTipoFormatoData.eFTD_ItalianoCorto), s, " - ")
                    End If
                    ' Here the group reads transfer type - cessionario - date - intervention,
                    ' unlike the order used in the CIR selection.
                    myScelta.Gruppo = cessione.LinkTipoCessione.DescrizioneBreve & " - " & cessione.RiferimentoCessionario & " - " & s
                    s = GetDescrizioneOpzionePerScelta(cessione, False)
                    myScelta.Testo = s
                    myScelta.LinkOggetto = cessione
                Next
            End If
        Next

        ' With nothing to list, the user is told so and no chooser opens.
        If colScelta.Count > 0 Then
            colScelta.StatoDiRicerca = True
            colScelta.MultiSelezione = True
            colScelta.TipoScelta = eTipoSceltaCollection.CLPC_EliminaCessioneSconto

            sc = colScelta.SceglineMolti(Me, , frmMain, , Me, Me)
            If Assigned(sc) Then
                If MSMsgBox("Si desidera eliminare i dati selezionati?", , vbYesNo Or vbQuestion) = vbYes Then
                    For Each myScelta In sc
                        myScelta.LinkOggetto.ForzaPersistenza = True
                        myScelta.LinkOggetto.Elimina()
                    Next
                    RefreshLvwRecord1()
                End If
            End If
        Else
            MSMsgBox("Non ci sono dati da eliminare", , vbExclamation)
        End If
    End Sub

End Class
