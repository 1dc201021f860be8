' Adds tax-credit cession or invoice-discount options to a common-parts works certification, and
' sets the cession/discount flag on its records, through a chain of selection and prompt dialogs.
' AggiungiOpzioni loads registrations into a working certification and lets the user pick payments
' and an aliquota. It then rebuilds the telematic certification for just those payments and
' computes a bonus per detail. Once the operation, cessionario type, party and date are chosen, it
' saves each selected detail through AggiungiOpzioni_SalvaOpzione. AssegnaFlagCessioneSconto
' applies one chosen flag to the picked records, and both methods call RefreshLvwRecord1 on their
' success path.
Imports MSControls
Imports FrameworkMs
Imports System.Math

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Public Class frmCertificazioneSpeseStraordinarie
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Runs a two-stage wizard. The first stage picks payments and the aliquota. The second stage
    ''' picks per-unit details and the cession or discount data. Any cancel or empty choice ends the
    ''' method without saving, and the form's mCertificazione is touched only after at least one
    ''' option has been saved.
    ''' </summary>
    Public Sub AggiungiOpzioni()
        Dim lCertificazione As CCertificazioneSpeseStraordinarie
        Dim lReg As CCertificazioneSpeseStraordinarie_Registrazione
        Dim lColl As CPerCollection
        Dim lTMP As CScelta
        Dim lValore As String = ""
        Dim lDescrizione As String = ""
        Dim lPercentuale As Double
        Dim lChiediPercentuale As Boolean
        Dim lUltimoValoreRichiesto As Boolean

        ' A working certification separate from mCertificazione, holding the same condomini and
        ' fiscal year, so registrations and telematic data can be rebuilt freely for the
        ' selection.
        lCertificazione = New CCertificazioneSpeseStraordinarie
        lCertificazione.Condomini.AggiungiSottoCollezione(mCertificazione.Condomini, True)
        lCertificazione.AnnoFiscale = mCertificazione.AnnoFiscale

        lCertificazione.GetRegistrazioni(True, eTipoOrdinamento.eTO_Data, , True)
        ' Typed for payments. It stays empty until the chosen payments are copied in, and their
        ' Ids then filter the reload of registrations.
        lColl = New CPerCollection(GetType(CRegistrazioneContabile_Pagamento))

        Dim lOpzioni As CPerCollection = New CPerCollection(GetType(CScelta))
        ' Each registration becomes one choice. Gruppo joins spending type, start-year wording and
        ' supplier with " - ", so payments of the same kind share a group. LinkOggetto keeps the
        ' payment, LinkOggetto1 the registration and TagVirtuale the amount paid.
        For Each lReg In lCertificazione.Registrazioni

            lTMP = lOpzioni.AggiungiNuovo(, , , True)

            ' lValore is reused as the output of each Calcola call, and each value is appended to
            ' the description in turn.
            lDescrizione = ""
            lReg.CalcolaTipologiaSpesa(lValore)
            lDescrizione = Txt_ConcatenaStringa(lDescrizione, lValore, " - ")

            lReg.CalcolaDicituraAnnoInizio(lValore)
            lDescrizione = Txt_ConcatenaStringa(lDescrizione, lValore, " - ")


            lReg.LinkRegistrazioneContabile.CalcolaFornitore(lValore)
            lDescrizione = Txt_ConcatenaStringa(lDescrizione, lValore, " - ")

            lTMP.Gruppo = lDescrizione

            lTMP.Testo = FormattaData(lReg.LinkPagamento.DataValuta, eTipoFormatoData.eTFD_Italiano) & " - " & GetDescrizioneSceltaOpzione(lReg)
            lTMP.LinkOggetto = lReg.LinkPagamento
            lTMP.LinkOggetto1 = lReg
            lTMP.TagVirtuale = lReg.ImportoPagato
        Next


        lPercentuale = 0
        lUltimoValoreRichiesto = False
        lChiediPercentuale = False

        ' With no registrations, no dialog is shown and the method ends.
        If lOpzioni.Count > 0 Then
            lOpzioni.StatoDiRicerca = True
            lOpzioni.MultiSelezione = True
            lOpzioni.TipoScelta = eTipoSceltaCollection.CLPC_CIR_MovimentiDaIncludere


            Dim lScelte As CPerCollection
            ' Loops until the user cancels, accepts the standard rate or enters a valid custom
            ' aliquota. A selection spanning several groups sends the user back to the selection
            ' dialog.
            Do
                lScelte = lOpzioni.SceglineMolti(Me, Nothing, My.Forms.frmMain, Nothing, Me, Me)

                Dim gruppiEseguiti As List(Of String) = New List(Of String)
                If COLL_IsNotEmpty(lScelte) Then
                    ' The standard-rate question is asked only on the first pass. Answering Yes
                    ' leaves lPercentuale at 0 and keeps the current selection, and that 0 is what
                    ' GetDetrazione later receives.
                    If Not lChiediPercentuale Then
                        lDescrizione = "Si desidera calcolare cessioni/sconti applicando l'aliquota standard per il tipo di intervento?"
                        If MSMsgBox(lDescrizione, , MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            Exit Do
                        End If
                    End If
                    lChiediPercentuale = True
                    ' Collects the distinct Gruppo values of the selection. For example, three
                    ' payments from two groups give a count of 2 and trigger the warning below.
                    For Each lTMP In lScelte
                        lDescrizione = lTMP.Gruppo
                        If Not gruppiEseguiti.Contains(lDescrizione) Then gruppiEseguiti.Add(lDescrizione)
                    Next
                    If gruppiEseguiti.Count > 1 Then
                        lDescrizione = "I pagamenti selezionati appartengono ai seguenti gruppi:" & vbNewLine & vbNewLine
                        lDescrizione &= ListOf_CreaStringaSeparata(gruppiEseguiti, vbNewLine & vbNewLine) & vbNewLine & vbNewLine
                        lDescrizione &= "Per poter applicare un'aliquota personalizzata è necessario selezionare una sola tipologia di dati"
                        MSMsgBox(lDescrizione, ,
                                 MsgBoxStyle.Exclamation)
                        ' Continue Do reopens the selection dialog. Because lChiediPercentuale is
                        ' now True, the standard-rate question is not repeated.
                        Continue Do
                    End If
                    ' All selected items share one group, so the first registration stands in for
                    ' the whole selection when proposing the default aliquota.
                    lTMP = lScelte(0)
                    lReg = lTMP.LinkOggetto1

                    ' Keeps asking while the entered aliquota is zero or negative. The default
                    ' offered comes from GetAliquotaDetrazione, using the superbonus percentage of
                    ' the accounting registration when one is linked, else 0.
                    Do
                        Dim percSuperbonus As Decimal = 0
                        If AssignedAndSet(lReg.LinkRegistrazioneContabile) Then
                            percSuperbonus = lReg.LinkRegistrazioneContabile.GetPercentualeSuperbonus()
                        End If
                        Dim frm As New frmChiediImporto


                        lPercentuale = frm.Mostra("Intervento codice " & lReg.CodiceTipoCertificazione,
                                                 "Aliquota da applicare",
                                                 "Aliquota da applicare", lCertificazione.GetAliquotaDetrazione(lReg.LinkTipoIntervento, lCertificazione.AnnoFiscale, lReg.Superbonus, percSuperbonus),
                                                 lReg.DescrizioneTipoCertificazione, lUltimoValoreRichiesto, "Aliquota")
                        frm.Close()

                        ' When the dialog leaves lUltimoValoreRichiesto True, the selection is
                        ' cleared. The emptiness check after the outer loop then finds nothing to
                        ' process.
                        If lUltimoValoreRichiesto Then
                            lScelte.Clear()
                            Exit Do
                        End If

                    Loop While lPercentuale <= 0
                    ' The inner loop ends only with a positive aliquota or the flag set, so this
                    ' exits the outer loop with the chosen selection.
                    If lPercentuale > 0 OrElse lUltimoValoreRichiesto OrElse lScelte.Count = 0 Then
                        Exit Do
                    End If

                Else
                    ' An empty or cancelled selection ends the loop, and the check below skips all
                    ' processing.
                    Exit Do
                End If
            Loop

            If COLL_IsNotEmpty(lScelte) Then
                ' Copies the selected payments into lColl. The registrations are then reloaded so
                ' that only those whose payment Id is in that list remain, in date order.
                For Each lTMP In lScelte
                    lColl.AggiungiNuovo(lTMP.LinkOggetto, , , True)
                Next
                lCertificazione.Registrazioni.Clear()
                lCertificazione.GetRegistrazioni(True, eTipoOrdinamento.eTO_Data, lColl.ListaValoriSeparati("Id"))

                Dim lCertRate As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio
                Dim lSuperBonus As Decimal
                Dim lTelematicaTesta As CCertificazioneSpeseStraordinarie_Telematica_Testa
                Dim lTelematicaIntervento As CCertificazioneSpeseStraordinarie_Telematica_Intervento
                Dim lTelematicaUI As CCertificazioneSpeseStraordinarie_Telematica_UI
                Dim lTotale As Decimal
                Dim lTotaleRate As Decimal
                Dim lOpzioniBonus As Decimal
                ' Builds the telematic heads, interventions, units and details only from the
                ' filtered registrations, so the amounts below cover just the chosen payments.
                lCertificazione.CreaCertificazioneTelematica(lCertificazione.Registrazioni)
                Dim lOpzioniCessioneSconto As CPerCollection = New CPerCollection(GetType(CScelta))
                lSuperBonus = 0
                ' Rescales each unit's ImportoAssegnato so the details keep their proportions but
                ' sum to the unit's total ImportoRipartizione. For example, assigned 30 and 70
                ' with a ripartizione total of 50 become 15 and 35. Each value is rounded by
                ' FormattaValuta, so sums can differ by a cent.
                For Each lTelematicaTesta In lCertificazione.CertificazioneTelematica.Teste
                    For Each lTelematicaIntervento In lTelematicaTesta.Interventi
                        For Each lTelematicaUI In lTelematicaIntervento.UI
                            lTotale = 0
                            lTotaleRate = 0

                            For Each lCertRate In lTelematicaUI.Dettagli
                                lTotale = lTotale + lCertRate.ImportoAssegnato
                                lTotaleRate = lTotaleRate + lCertRate.ImportoRipartizione
                            Next
                            ' A zero assigned total is skipped, which avoids dividing by zero and
                            ' leaves those details unchanged.
                            If lTotale <> 0 Then
                                For Each lCertRate In lTelematicaUI.Dettagli
                                    lCertRate.ImportoAssegnato = FormattaValuta(lTotaleRate * lCertRate.ImportoAssegnato / lTotale, False)
                                Next
                            End If
                        Next
                    Next
                Next

                ' Only details with a linked person and a personal-detail link are offered. A
                ' detail whose deduction at lPercentuale is zero produces no choice.
                For Each lCertRate In lCertificazione.Record1
                    If AssignedAndSet(lCertRate.LinkAnagrafica) AndAlso lCertRate.LinkCLPDettaglioPersonale IsNot Nothing Then
                        lOpzioniBonus = lCertRate.GetDetrazione(lCertRate.ImportoAssegnato, lPercentuale)
                        If lOpzioniBonus <> 0 Then
                            lTMP = lOpzioniCessioneSconto.AggiungiNuovo(, , , True)
                            lCertRate.CalcolaTipoInterventoInizio(lDescrizione)
                            lTMP.Gruppo = lDescrizione
                            lCertRate.CalcolaRiferimentoDettaglio(lDescrizione)
                            lDescrizione = Txt_ConcatenaStringa("Importo da scontare/cedere: " & FormattaValuta(lOpzioniBonus, True), lDescrizione, ": ")
                            lTMP.Testo = lDescrizione
                            lTMP.LinkOggetto = lCertRate
                            ' TagVirtuale carries the bonus amount of this detail. It is summed
                            ' again from the user's final selection and passed to
                            ' AggiungiOpzioni_SalvaOpzione.
                            lTMP.TagVirtuale = lOpzioniBonus
                            lSuperBonus += lOpzioniBonus
                        End If
                    End If
                Next


                If lOpzioniCessioneSconto.Count > 0 Then
                    lOpzioniCessioneSconto.StatoDiRicerca = True
                    lOpzioniCessioneSconto.MultiSelezione = True
                    lOpzioniCessioneSconto.TipoScelta = eTipoSceltaCollection.CLPC_CIR_MovimentiDaIncludere

                    Dim lScelteCedSco As CPerCollection = lOpzioniCessioneSconto.SceglineMolti(Me, cmdGestisciCeditiSconti, My.Forms.frmMain, Nothing, Me, Me)

                    If Assigned(lScelteCedSco) Then
                        Dim lTipoCessionario As CCatalogo
                        Dim lInConflitto As Boolean
                        Dim lAnagrafica As CAnagrafica
                        Dim lCodiceAnagrafico As String
                        Dim lMsg As CMessaggio

                        ' Fiscal code plus year, for example CF_2023. It is passed as the last
                        ' argument of both combo dialogs behind "TipoCessione_" and
                        ' "TipoCessionario_", giving each condominium and year its own key.
                        lCodiceAnagrafico = lCertificazione.GetCondominio.CodiceFiscale & "_" & lCertificazione.AnnoFiscale
                        ' Reset so the total shown in the summary counts only the details the user
                        ' actually selected, not every one offered.
                        lSuperBonus = 0

                        lInConflitto = False
                        Dim lGruppi As List(Of String) = New List(Of String)
                        For Each lTMP In lScelteCedSco
                            lCertRate = lTMP.LinkOggetto
                            lSuperBonus += lTMP.TagVirtuale
                            ' The first detail whose intervention allows neither cession nor
                            ' discount stops the check, and no further dialog is shown.
                            If Not lCertRate.LinkCertificazioneUI.LinkIntervento.IsCessioneOppureScontoPossibile Then

                                lDescrizione = "Sono stati selezionati tipi di intervento che non permettono lo sconto in fattura o la cessione del credito"
                                MSMsgBox(lDescrizione, , MsgBoxStyle.Critical)
                                lInConflitto = True
                                Exit For
                            End If
                        Next

                        If Not lInConflitto Then
                            Dim lFM As New frmChiediConCombo

                            Dim lTitolo As String = "CERTIFICAZIONE LAVORI PARTI COMUNI"

                            Dim lPrompt As String = "Cessione del credito / sconto"
                            Dim lPrompt2 As String = "Tipo di operazione"
                            ' The operation type comes from a global catalog. Its Valore "CES" is
                            ' treated as a cession and "SCO" as a discount, and any other value
                            ' skips the per-type checks.
                            lColl = MainDB.TrovaCollezioneGlobale("CLPC_TipoCessioneCredito")
                            Dim lCedSco As CCatalogo = lFM.Mostra(lTitolo, lPrompt, lPrompt2, lColl,
                                                         , "Sys_Long_Desc", "TipoCessione_" & lCodiceAnagrafico)
                            If AssignedAndSet(lCedSco) Then
                                For Each lTMP In lScelteCedSco
                                    lCertRate = lTMP.LinkOggetto
                                    'Verifica che tipo di intervento sia abilitato a cessione o sconto
                                    If lCedSco.Valore = "CES" Then
                                        'è una cessione
                                        If Not lCertRate.LinkCertificazioneUI.LinkIntervento.IsCessionePossibile Then
                                            lDescrizione = "Tipo intervento """ & lCertRate.LinkCertificazioneUI.LinkIntervento.LinkTipo.Valore & """: non è possibile abilitare la cessione del credito"
                                            ' Messages are de-duplicated by text, so several
                                            ' details of the same intervention type produce one
                                            ' line. Any message marks the whole operation as in
                                            ' conflict.
                                            If Not lGruppi.Contains(lDescrizione) Then lGruppi.Add(lDescrizione)
                                        End If
                                    ElseIf lCedSco.Valore = "SCO" Then
                                        If Not lCertRate.LinkCertificazioneUI.LinkIntervento.IsScontoPossibile Then
                                            lDescrizione = "Tipo intervento """ & lCertRate.LinkCertificazioneUI.LinkIntervento.LinkTipo.Valore & """: non è possibile abilitare il contributo tramite sconto"
                                            If Not lGruppi.Contains(lDescrizione) Then lGruppi.Add(lDescrizione)
                                        End If

                                    End If

                                    If lGruppi.Count > 0 Then
                                        lInConflitto = True
                                    End If

                                Next

                                ' All conflicting intervention types are listed together, and
                                ' nothing is saved.
                                If lInConflitto Then
                                    lDescrizione = ListOf_CreaStringaSeparata(lGruppi, vbNewLine & vbNewLine)
                                    MSMsgBox(lDescrizione, ,
                                     MsgBoxStyle.Exclamation)


                                Else
                                    lFM = New frmChiediConCombo
                                    lTitolo = "CERTIFICAZIONE LAVORI PARTI COMUNI"
                                    lPrompt = lCedSco.Descrizione.ToUpper
                                    lPrompt2 = "Tipo cessionario"
                                    lColl = MainDB.TrovaCollezioneGlobale("CLPC_TipoCessionario")

                                    lTipoCessionario = lFM.Mostra(lTitolo, lPrompt, lPrompt2, lColl,
                                                                 , "Sys_Long_Desc", "TipoCessionario_" & lCodiceAnagrafico)
                                    If lTipoCessionario IsNot Nothing Then
                                        ' The counterparty is picked here. Its fiscal code must
                                        ' pass validation before a date is requested, and on
                                        ' failure the validation text left in lDescrizione is
                                        ' shown.
                                        lAnagrafica = SelezionaAnagrafica(Me, cmdGestisciCeditiSconti)

                                        If AssignedAndSet(lAnagrafica) Then
                                            lDescrizione = "RIEPILOGO" & vbNewLine & vbNewLine
                                            lDescrizione &= lCedSco.Descrizione.ToUpper & vbNewLine
                                            lDescrizione &= lAnagrafica.RagioneSociale & vbNewLine
                                            lDescrizione &= "Importo bonus: " & FormattaValuta(lSuperBonus, True)
                                            lDescrizione &= vbNewLine & vbNewLine
                                            lDescrizione &= "Si desidera procedere con l'operazione?"
                                            If MSMsgBox(lDescrizione, ,
                                                        MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                                lDescrizione = ""
                                                If ValidazioneCodiceFiscale(lAnagrafica.CodiceFiscale, True, lDescrizione) Then
                                                    Dim FM As New frmChiediData
                                                    ' In debug runs the date prompt is prefilled with 31
                                                    ' December of the fiscal year. Otherwise it starts
                                                    ' from the empty Date value.
                                                    Dim data As Date = IIf(MainController.IsDebugging(), CDate("31/12/" & mCertificazione.AnnoFiscale), Nothing)

                                                    data = FM.Mostra("CERTIFICAZIONE LAVORI PARTI COMUNI", lCedSco.Descrizione.ToUpper, "Inserire la data di cessione credito / sconto", data, False)
                                                    ' An unchanged empty Date means the prompt was
                                                    ' dismissed, and nothing is saved.
                                                    If data <> Nothing Then
                                                        ' A date in an earlier year than the fiscal year is
                                                        ' rejected. A later year is accepted.
                                                        If data.Year >= lCertificazione.AnnoFiscale Then
                                                            Dim lLog As New List(Of CMessaggio)
                                                            Dim lLogTMP As List(Of CMessaggio)
                                                            Dim lOperazioneApplicata As Integer = 0
                                                            ' Each detail is saved separately with its own bonus
                                                            ' amount. A non-Nothing result counts as applied,
                                                            ' and each detail's messages are merged into one log
                                                            ' whether or not the save succeeded.
                                                            For Each lTMP In lScelteCedSco
                                                                lCertRate = lTMP.LinkOggetto
                                                                lLogTMP = New List(Of CMessaggio)
                                                                If AggiungiOpzioni_SalvaOpzione(lLogTMP, lCertRate, lAnagrafica, data, lTMP.TagVirtuale, lCedSco, lTipoCessionario) IsNot Nothing Then
                                                                    lOperazioneApplicata += 1
                                                                End If

                                                                LOG_CopiaInAltroLog(lLogTMP, lLog)
                                                            Next
                                                            ' The saves go through the working copy's details,
                                                            ' so every person-linked record of the form's
                                                            ' mCertificazione reloads its data from the cached
                                                            ' personal details. Its special situation is then
                                                            ' reassigned before the list is refreshed.
                                                            Dim lDettagliPersonali As CPerCollection = mCertificazione.GetCacheDettagliPersonali
                                                            For Each lCertRate In mCertificazione.Record1
                                                                If AssignedAndSet(lCertRate.LinkAnagrafica) Then
                                                                    lCertRate.LeggiDatiDaDettaglioCLCP(lDettagliPersonali)
                                                                    lCertRate.AssegnaSituazioneParticolare(True)
                                                                End If
                                                            Next
                                                            If lOperazioneApplicata > 0 Then
                                                                lMsg = New CMessaggio(My.Resources.Lvw_Ok16, "Aggiornate " & lOperazioneApplicata & " comunicazioni", "Riepilogo")
                                                                lLog.Add(lMsg)
                                                            End If

                                                            RefreshLvwRecord1()

                                                            ' Shows the merged log, including the count of
                                                            ' updated communications, only when there is
                                                            ' something to report.
                                                            If lLog.Count > 0 Then

                                                                Dim FM1 As New frmMessaggio
                                                                FM1.Carica(eTipoFrmMessaggio.Err_Esclamativo, lLog, lCedSco.Descrizione.ToUpper, , "Risultato operazione", "Dettagli")
                                                            End If


                                                        Else
                                                            MSMsgBox("La data non può essere riferita ad un anno minore di " & lCertificazione.AnnoFiscale,, MsgBoxStyle.Exclamation)
                                                        End If
                                                    End If
                                                Else
                                                    MSMsgBox("Fornitore / cessionario: " & lDescrizione,, MsgBoxStyle.Exclamation)
                                                End If

                                            End If
                                        End If
                                    End If
                                End If
                            End If


                        End If
                    End If
                Else
                    ' Reached when no detail yields a nonzero deduction, so there is nothing to
                    ' cede or discount.
                    MSMsgBox("Non ci sono dati disponibili...",, MsgBoxStyle.Exclamation)
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Lets the user pick person-linked records of mCertificazione and apply one cession/discount
    ''' flag to all of them. Cancelling either dialog changes nothing.
    ''' </summary>
    Public Sub AssegnaFlagCessioneSconto()
        Dim lScelte As CPerCollection
        Dim lOpzioni As CPerCollection = New CPerCollection(True, Me, MainDB)
        Dim lDescrizione As String = ""
        Dim lTMP As CScelta
        Dim lCertRate As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio

        lOpzioni.CaricaElementi(GetType(CScelta), , , TipoCaricamentoFigli.Delegato, , , True, True)
        For Each lCertRate In mCertificazione.Record1
            If AssignedAndSet(lCertRate.LinkAnagrafica) Then
                lTMP = lOpzioni.AggiungiNuovo(, , , True)
                ' lDescrizione is reused as the output of both Calcola calls. The intervention
                ' type becomes the group and the detail reference the row text.
                lCertRate.CalcolaTipoInterventoInizio(lDescrizione)
                lTMP.Gruppo = lDescrizione
                lCertRate.CalcolaRiferimentoDettaglio(lDescrizione)
                lTMP.Testo = lDescrizione
                lTMP.LinkOggetto = lCertRate
            End If


        Next

        lOpzioni.StatoDiRicerca = True
        lOpzioni.MultiSelezione = True
        lOpzioni.TipoScelta = eTipoSceltaCollection.CLPC_AssegnaFlagCessioneSconto
        lScelte = lOpzioni.SceglineMolti(Me, Nothing, My.Forms.frmMain, Nothing, Me, Me)
        If Assigned(lScelte) Then
            Dim lListaOpzioni As List(Of CCmbItem)
            Dim lItem As CCmbItem
            Dim lFlag As eCLPC_FlagCessioneSconto

            lListaOpzioni = New List(Of CCmbItem)

            ' The first entry, Non_Definito, has fixed text saying values will come from the
            ' cession/discount options. Each of the other five shows "(list value) description"
            ' from MainGestoreFiscali.
            lFlag = eCLPC_FlagCessioneSconto.Non_Definito
            lItem = New CCmbItem("I valori verranno inseriti tramite le opzioni di cessione/sconto", lFlag)
            lListaOpzioni.Add(lItem)

            lFlag = eCLPC_FlagCessioneSconto.Non_Cedibile_O_Applicabile
            lDescrizione = "(" & MainGestoreFiscali.CLPC_GetFlagCessioneSconto_ValorePerElenco(lFlag) & ")" & _
                " " & MainGestoreFiscali.CLPC_GetFlagCessioneSconto_Descrizione(lFlag)
            lItem = New CCmbItem(lDescrizione, lFlag)
            lListaOpzioni.Add(lItem)

            lFlag = eCLPC_FlagCessioneSconto.Non_Ceduto_Non_Scontato
            lDescrizione = "(" & MainGestoreFiscali.CLPC_GetFlagCessioneSconto_ValorePerElenco(lFlag) & ")" & _
                " " & MainGestoreFiscali.CLPC_GetFlagCessioneSconto_Descrizione(lFlag)
            lItem = New CCmbItem(lDescrizione, lFlag)
            lListaOpzioni.Add(lItem)

            lFlag = eCLPC_FlagCessioneSconto.Ceduto_A_Diversi_Dai_Fornitori
            lDescrizione = "(" & MainGestoreFiscali.CLPC_GetFlagCessioneSconto_ValorePerElenco(lFlag) & ")" & _
                " " & MainGestoreFiscali.CLPC_GetFlagCessioneSconto_Descrizione(lFlag)
            lItem = New CCmbItem(lDescrizione, lFlag)
            lListaOpzioni.Add(lItem)

            lFlag = eCLPC_FlagCessioneSconto.Sconto_O_Ceduto_A_Fornitori
            lDescrizione = "(" & MainGestoreFiscali.CLPC_GetFlagCessioneSconto_ValorePerElenco(lFlag) & ")" & _
                " " & MainGestoreFiscali.CLPC_GetFlagCessioneSconto_Descrizione(lFlag)
            lItem = New CCmbItem(lDescrizione, lFlag)
            lListaOpzioni.Add(lItem)

            lFlag = eCLPC_FlagCessioneSconto.Corrisposto_Sia_A_Fornitori_Che_Non_Fornitori
            lDescrizione = "(" & MainGestoreFiscali.CLPC_GetFlagCessioneSconto_ValorePerElenco(lFlag) & ")" & _
                " " & MainGestoreFiscali.CLPC_GetFlagCessioneSconto_Descrizione(lFlag)
            lItem = New CCmbItem(lDescrizione, lFlag)
            lListaOpzioni.Add(lItem)


            Dim lFC As New frmChiediConCombo
            lItem = lFC.Mostra("CERTIFICAZIONE LAVORI PARTI COMUNI",
                                     "", "Impostazione flag ""Credito ceduto o contributo mediante sconto"")",
                                     lListaOpzioni, , , , , 750)
            ' The chosen item's Chiave carries the eCLPC_FlagCessioneSconto value. It is applied
            ' to every selected record before the list is redrawn once.
            If lItem IsNot Nothing Then
                For Each lTMP In lScelte
                    lCertRate = lTMP.LinkOggetto
                    ImpostaFlagCessioneSconto(lCertRate, lItem.Chiave)
                Next
                RefreshLvwRecord1()

            End If


        End If
    End Sub

    Private Sub OptRegistrazioniPerIntervento_CheckedChanged(
    ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles optRegistrazioniPerIntervento.CheckedChanged

    End Sub

    ''' <summary>
    ''' Grouping is reapplied on Click rather than CheckedChanged, so clicking any of the three
    ''' option buttons regroups the registrations list.
    ''' </summary>
    Private Sub optRegistrazioniPerIntervento_Click(
    ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles optRegistrazioniPerIntervento.Click

        ImpostaGruppiLvwRegistrazioni()

    End Sub

    Private Sub OptRegistrazioniPerEsercizio_CheckedChanged(
    ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles optRegistrazioniPerEsercizio.CheckedChanged

    End Sub

    ''' <summary>
    ''' Same regrouping as the other option buttons. ImpostaGruppiLvwRegistrazioni decides the
    ''' grouping from the option state.
    ''' </summary>
    Private Sub optRegistrazioniPerEsercizio_Click(
    ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles optRegistrazioniPerEsercizio.Click

        ImpostaGruppiLvwRegistrazioni()

    End Sub

    Private Sub OptRegistrazioniPerTipoPagamento_CheckedChanged(
    ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles optRegistrazioniPerTipoPagamento.CheckedChanged

    End Sub

    ''' <summary>
    ''' The third option button also regroups the registrations list through the same shared
    ''' routine.
    ''' </summary>
    Private Sub optRegistrazioniPerTipoPagamento_Click(
    ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles optRegistrazioniPerTipoPagamento.Click

        ImpostaGruppiLvwRegistrazioni()

    End Sub
End Class
