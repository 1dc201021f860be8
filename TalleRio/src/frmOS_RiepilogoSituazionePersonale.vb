' Shows a modal options dialog for a personal-situation summary and, on OK, turns each person's
' installments, payments and personal expenses into cross-tab detail rows that feed a Crystal
' Reports document. Mostra must run first: it stores the report, options and collections in
' fields, restores the saved choices into the controls, and opens the dialog. cmdOK_Click copies
' the controls back into the options through ApplicaOpzioni. It then builds one column per person
' and one row per installment or category, adds row and column totals, sets the title and opens
' the viewer. The selected mode option decides which installment amounts appear and whether
' payments can be listed.
#Region "Imports"
Imports MSControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Math
Imports System.Drawing
#End Region

Public Class frmOS_RiepilogoSituazionePersonale

#Region "Variabili"
    Private mReport As ReportDocument
    Private mOpzioniStampa As COpzioniStampa
    Private mGruppiRate As CPerCollection
    ''' <summary>
    ''' Quotes chosen by the caller. When this is Nothing or empty, cmdOK_Click uses every quote of
    ''' each person instead of filtering by Id.
    ''' </summary>
    Private mQuotePersona As CPerCollection
    Private mAnagraficaConRate As CPerCollection
    Private mContiCorrenti As CPerCollection
    ''' <summary>
    ''' Esercizio shared by every rate group, or Nothing when the groups belong to different
    ''' esercizi. It decides whether the report header also names the administrator.
    ''' </summary>
    Private mSingoloEsercizio As CEsercizio
    ''' <summary>
    ''' Condominio of the first rate group, used for the header when the groups do not share one
    ''' esercizio.
    ''' </summary>
    Private mCondominio As CCondominio = New CCondominio
    ''' <summary>
    ''' Base report title. cmdOK_Click resets the title parameter to this value before adding the
    ''' mode suffix, so repeated prints do not stack suffixes.
    ''' </summary>
    Private mTitoloBaseReport As String
#End Region

#Region "Metodi di mostra report"
    ''' <summary>
    ''' Entry point. It needs at least one rate group, because the first group is read by index.
    ''' pAnagraficaConRate holds the persons that become report columns. The call returns only after
    ''' the modal dialog closes.
    ''' </summary>
    Public Sub Mostra(pOpzioniStampa As COpzioniStampa, pReport As rptRiepilogoSituazionePersonale, pGruppiRate As CPerCollection, ByRef pAnagraficaConRate As CPerCollection, pQuotePersona As CPerCollection, pContiCorrenti As CPerCollection, Optional pTitoloBase As String = "RIEPILOGO SITUAZIONE PERSONALE")
        mReport = pReport
        mOpzioniStampa = pOpzioniStampa
        mGruppiRate = pGruppiRate
        mQuotePersona = pQuotePersona
        mAnagraficaConRate = pAnagraficaConRate
        mContiCorrenti = pContiCorrenti
        mTitoloBaseReport = pTitoloBase
        Me.Text = "STAMPA RIEPILOGO SITUAZIONE PERSONALE"
        Me.MsTopPanel.Titolo = Me.Text
        Me.MsTopPanel.SottoTitolo = "Stampa della situazione relativa a rate e versamenti"
        Dim lParametro As CParametroSistema
        ' Each saved option is looked up with a default: True for the check boxes and "Importo"
        ' for the mode. The stored string is converted implicitly to the Boolean of the check box.
        lParametro = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_MostraCC", True, CStr(True), True)
        Me.chkCC.Checked = lParametro.ValoreStringa
        lParametro = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_Versamenti", True, CStr(True), True)
        Me.chkMostraVersamenti.Checked = lParametro.ValoreStringa
        lParametro = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_SpesePersonali", True, CStr(True), True)
        Me.chkMostraSpesePersonali.Checked = lParametro.ValoreStringa
        lParametro = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_TipoRate", True, "Importo", True)
        ' A stored value that matches none of the three names leaves the option buttons as they
        ' were.
        If lParametro.ValoreStringa = "Importo" Then
            Me.optRateImporto.Checked = True
        ElseIf lParametro.ValoreStringa = "Saldo" Then
            Me.optRateSaldo.Checked = True
        ElseIf lParametro.ValoreStringa = "ImportoVersatoSaldo" Then
            Me.optRateImportoVersatoSaldo.Checked = True
        End If
        ' A fresh CEsercizio with Id 0 means "none found yet". The first group's esercizio is
        ' taken, and the first group with a different Id clears the field and stops the loop.
        ' Example: groups in esercizi 7, 7, 9 end with Nothing, while 7, 7 keep esercizio 7.
        mSingoloEsercizio = New CEsercizio
        For Each lGruppoRate As CGruppoRate In mGruppiRate
            If mSingoloEsercizio.Id = 0 Then
                mSingoloEsercizio = lGruppoRate.LinkEsercizio
            ElseIf mSingoloEsercizio.Id <> lGruppoRate.LinkEsercizio.Id Then
                mSingoloEsercizio = Nothing
                Exit For
            End If
        Next
        ' The condominio always comes from the first group, even when the groups span several
        ' esercizi.
        Dim lPrimoGruppo As CGruppoRate = mGruppiRate.Item(0)
        mCondominio = lPrimoGruppo.LinkEsercizio.LinkCondominio
        ' The dialog is modal, so the OK, save and cancel handlers run while this call waits.
        Me.ShowDialog()
    End Sub
#End Region

#Region "Bottoni comuni"
    ''' <summary>
    ''' Builds the whole cross-tab. Each person gives a column. Rows are keyed by a code: 01
    ''' installments, 02 installment total, 03 personal expenses, 04 payments, 05 total to pay. The
    ''' rows are then bound to the report and shown in the viewer.
    ''' </summary>
    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click

        Dim lCampiIncrociati = New CCampiIncrociati
        Dim lTestoTipoDettaglio As String
        Dim lListaDettagliIncrociati = New List(Of CStampaCampoIncrociato)
        Dim lListaTotaliDiColonna = New List(Of eTipoDettaglioCampoIncrociato)
        Dim lListaTotaliDiRiga = New List(Of eTipoDettaglioCampoIncrociato)
        Dim lListaTotaliDiRigaDaSottrarre = New List(Of eTipoDettaglioCampoIncrociato)
        Dim lTesto, lTestoFriendly As String
        Dim lDettaglioIncrociato As CStampaCampoIncrociato
        Dim lQuotaPersona As CQuotaPersona
        Dim lAnagrafica As CAnagrafica
        Dim lAnagraficaInfos As New List(Of CCR_Item1)
        Dim lSegno As Integer = IIf(GlobParametriComuniProgramma.InvertiSegno, -1, 1)
        Dim lRata As CRata
        Dim lDettaglio As CRegistrazioneContabile_Dettaglio
        Dim lIDRigaStampata, lIDRiga As String
        Dim lDescrizioneRiga As String
        ' True when no quote filter was given. In that case every quote is used, and the OrElse
        ' below skips the lookup, so mQuotePersona is never read while it is Nothing.
        Dim lMostraerrore = (Not Assigned(mQuotePersona)) OrElse (mQuotePersona.Count = 0)
        Me.Cursor = Cursors.WaitCursor
        ' Passing False only copies the control states into the options without saving them, so
        ' this call returns True.
        If Me.ApplicaOpzioni(False) Then
            ' With a single esercizio the header includes its administrator; otherwise only the
            ' condominio is used.
            If AssignedAndSet(mSingoloEsercizio) Then
                lAnagraficaInfos.Add(CR_InizializzaIntestazione(mOpzioniStampa, mSingoloEsercizio.LinkCondominio, mSingoloEsercizio.LinkAmministratore, Nothing, False, Nothing))
            Else
                lAnagraficaInfos.Add(CR_InizializzaIntestazione(mOpzioniStampa, mCondominio, Nothing, Nothing, False, Nothing))
            End If
            For Each lAnagrafica In mAnagraficaConRate
                ' Quotes are reloaded before they are read so the totals reflect the current data.
                lAnagrafica.QuotePersona("").Ricarica(Me, True)

                lTestoFriendly = lAnagrafica.RagioneSociale
                ' The column key joins the name and the ID, so two persons with the same name stay
                ' in separate columns. lTestoFriendly is the name that is shown.
                lTesto = lAnagrafica.RagioneSociale & lAnagrafica.ID
                Dim lTotaleVersato As Decimal = 0
                Dim lResiduo As Decimal = 0
                ' Payment rows (code 04) are added only when the box is checked. In saldo mode the
                ' payments are only summed, to compute the unallocated-payment row after the
                ' installments.
                If Me.chkMostraVersamenti.Checked Then
                    'Versamenti
                    For Each lQuotaPersona In lAnagrafica.QuotePersona("")
                        If lMostraerrore OrElse Assigned(mQuotePersona.TrovaConId(lQuotaPersona.Id)) Then
                            lTestoTipoDettaglio = "04"
                            lIDRiga = "VERSAMENTI" & vbCrLf & "EFFETTUATI"
                            lQuotaPersona.Versamenti.Ricarica(Me, True)
                            For Each lDettaglio In lQuotaPersona.Versamenti
                                lDettaglioIncrociato = lCampiIncrociati.CreaDettaglio(eTipoDettaglioCampoIncrociato.eTDCI_Anagrafica, eTipoDettaglioCampoIncrociato.eTDCI_Versamento, lDettaglio.Importo, "", lTesto, lTestoFriendly, lTestoTipoDettaglio, lIDRiga, True, True, "", "", Nothing, Nothing, Nothing, Nothing, Nothing, 2, "", "", "", "", eTipoColoreCI.Nessuno, 0)
                                lListaDettagliIncrociati.Add(lDettaglioIncrociato)
                                lTotaleVersato += lDettaglio.Importo
                            Next
                        End If
                    Next
                ElseIf optRateSaldo.Checked Then
                    'Solo saldo
                    For Each lQuotaPersona In lAnagrafica.QuotePersona("")
                        If lMostraerrore OrElse Assigned(mQuotePersona.TrovaConId(lQuotaPersona.Id)) Then
                            lQuotaPersona.Versamenti.Ricarica(Me, True)
                            For Each lDettaglio In lQuotaPersona.Versamenti
                                lTotaleVersato += lDettaglio.Importo
                            Next
                        End If
                    Next

                End If

                'Spese personali
                If Me.chkMostraSpesePersonali.Checked Then
                    For Each lQuotaPersona In lAnagrafica.QuotePersona("")
                        If lMostraerrore OrElse Assigned(mQuotePersona.TrovaConId(lQuotaPersona.Id)) Then
                            lTestoTipoDettaglio = "03"
                            lIDRiga = "SPESE" & vbCrLf & "PERSONALI"
                            lQuotaPersona.SpesePersonali.Ricarica(Me, True)
                            For Each lDettaglio In lQuotaPersona.SpesePersonali
                                ' Expenses whose registration is marked IgnoraNeiSolleciti are
                                ' left out of the report.
                                If Not lDettaglio.LinkRegistrazioneContabile.IgnoraNeiSolleciti Then
                                    lDettaglioIncrociato = lCampiIncrociati.CreaDettaglio(eTipoDettaglioCampoIncrociato.eTDCI_Anagrafica, eTipoDettaglioCampoIncrociato.eTDCI_SpesaPersonale, lDettaglio.Importo, "", lTesto, lTestoFriendly, lTestoTipoDettaglio, lIDRiga, True, True, "", "", Nothing, Nothing, Nothing, Nothing, Nothing, 2, "", "", "", "", eTipoColoreCI.Nessuno, 0)
                                    lListaDettagliIncrociati.Add(lDettaglioIncrociato)
                                End If
                            Next
                        End If
                    Next
                End If

                'Rate
                For Each lRata In lAnagrafica.GetRateFiltrate(Not lMostraerrore, Nothing, mQuotePersona)
                    lTestoTipoDettaglio = "01"
                    ' Displayed label: the group code, the date and the causale on separate lines.
                    lIDRiga = lRata.LinkGruppoRate_QuotaPersona.LinkGruppoRate_Anagrafica.LinkGruppoRate.Codice & vbCrLf & FunzioniGlobali.FormattaData(lRata.Data, eTipoFormatoData.eTFD_Italiano) & vbCrLf & lRata.Causale
                    ' Row key: code 01, the date as yyyy/MM/dd so that keys compare in date order
                    ' as strings, then the causale and the group ID. The suffixes 1, 2 and 3 added
                    ' below keep the due, paid and residual rows of one installment apart and in
                    ' that order.
                    lIDRigaStampata = lTestoTipoDettaglio & "-" & Format(lRata.Data, "yyyy/MM/dd") & lRata.Causale & lRata.LinkGruppoRate_QuotaPersona.LinkGruppoRate_Anagrafica.LinkGruppoRate.ID
                    lDescrizioneRiga = lIDRiga
                    'Rate dovute
                    If optRateImporto.Checked OrElse optRateImportoVersatoSaldo.Checked Then
                        If optRateImportoVersatoSaldo.Checked Then
                            lDescrizioneRiga = lIDRiga & vbCrLf & "(da versare)"
                        End If
                        lDettaglioIncrociato = lCampiIncrociati.CreaDettaglio(eTipoDettaglioCampoIncrociato.eTDCI_Anagrafica, eTipoDettaglioCampoIncrociato.eTDCI_ScadenzaRata, lRata.Importo, "", lTesto, lTestoFriendly, lIDRigaStampata & "1", lDescrizioneRiga, optRateImporto.Checked, True, "", "", Nothing, Nothing, Nothing, Nothing, Nothing, 2, "", "", "", "", eTipoColoreCI.Nessuno, 0)
                        lListaDettagliIncrociati.Add(lDettaglioIncrociato)
                    End If
                    'Rate versate
                    If optRateImportoVersatoSaldo.Checked Then
                        ' The paid part is Importo minus SaldoRata. Example: an installment of 300
                        ' with 120 still open shows 180 as paid.
                        lDescrizioneRiga = lIDRiga & vbCrLf & "(versato)"
                        lDettaglioIncrociato = lCampiIncrociati.CreaDettaglio(eTipoDettaglioCampoIncrociato.eTDCI_Anagrafica, eTipoDettaglioCampoIncrociato.eTDCI_ScadenzaRata, lRata.Importo - lRata.SaldoRata, "", lTesto, lTestoFriendly, lIDRigaStampata & "2", lDescrizioneRiga, False, True, "", "", Nothing, Nothing, Nothing, Nothing, Nothing, 2, "", "", "", "", eTipoColoreCI.Nessuno, 0)
                        lListaDettagliIncrociati.Add(lDettaglioIncrociato)
                    End If

                    If optRateSaldo.Checked OrElse optRateImportoVersatoSaldo.Checked Then
                        If (optRateImportoVersatoSaldo.Checked) Then
                            lDescrizioneRiga = lIDRiga & vbCrLf & "(residuo)"
                        End If
                        ' The residual row is the only one that passes CStr(True) as the eleventh
                        ' argument.
                        lDettaglioIncrociato = lCampiIncrociati.CreaDettaglio(eTipoDettaglioCampoIncrociato.eTDCI_Anagrafica, eTipoDettaglioCampoIncrociato.eTDCI_ScadenzaRata, lRata.SaldoRata, "", lTesto, lTestoFriendly, lIDRigaStampata & "3", lDescrizioneRiga, optRateSaldo.Checked Or optRateImportoVersatoSaldo.Checked, True, CStr(True), "", Nothing, Nothing, Nothing, Nothing, Nothing, 2, "", "", "", "", eTipoColoreCI.Nessuno, 0)
                        lListaDettagliIncrociati.Add(lDettaglioIncrociato)
                        ' Despite its name, lResiduo sums the amounts recorded as paid on the
                        ' installments (Versato). It accumulates in both saldo modes, but only
                        ' Saldo mode uses it.
                        lResiduo += lRata.Versato
                    End If
                Next

                If optRateSaldo.Checked Then
                    ' Payments not allocated to any installment are the total paid on the quotes
                    ' minus the amount the installments record as paid. Example: 500 paid and 450
                    ' allocated gives a row of 50. The saldo rows already exclude the 450, so only
                    ' this remainder is subtracted later.
                    Dim lTotaleDaVersare As Decimal = lTotaleVersato - lResiduo

                    ' A zero difference adds no row.
                    If lTotaleDaVersare <> 0 Then

                        lTestoTipoDettaglio = "04"
                        lIDRiga = "VERSAMENTI" & vbCrLf & "SENZA RATA"
                        lDettaglioIncrociato = lCampiIncrociati.CreaDettaglio(eTipoDettaglioCampoIncrociato.eTDCI_Anagrafica, eTipoDettaglioCampoIncrociato.eTDCI_Versamento, lTotaleDaVersare, "", lTesto, lTestoFriendly, lTestoTipoDettaglio, lIDRiga, True, True, "", "", Nothing, Nothing, Nothing, Nothing, Nothing, 2, "", "", "", "", eTipoColoreCI.Nessuno, 0)
                        lListaDettagliIncrociati.Add(lDettaglioIncrociato)
                    End If
                End If
            Next
            ' Row total 02 sums the installment rows of each column into eTDCI_TotaleRate. The
            ' subtract list is still empty at this point.
            lListaTotaliDiRiga.Clear()
            lListaTotaliDiRiga.Add(eTipoDettaglioCampoIncrociato.eTDCI_ScadenzaRata)
            lTestoTipoDettaglio = "02"
            If optRateImporto.Checked Then
                lDescrizioneRiga = "TOTALE" & vbCrLf & "RATE"
            ElseIf optRateSaldo.Checked Then
                lDescrizioneRiga = "SALDO" & vbCrLf & "RATE"
            ElseIf optRateImportoVersatoSaldo.Checked Then
                lDescrizioneRiga = "RESIDUO" & vbCrLf & "DA PAGARE"
            Else
                If MainController.IsDebugging Then Stop
            End If
            ' Only the label depends on the mode; the summed kind is the same in every mode.
            lCampiIncrociati.InserisciTotaleDiRiga(lListaDettagliIncrociati, lListaTotaliDiRiga, lListaTotaliDiRigaDaSottrarre, eTipoDettaglioCampoIncrociato.eTDCI_TotaleRate, lTestoTipoDettaglio, lDescrizioneRiga, "", "", True)

            'Totale da versare
            lListaTotaliDiRiga.Clear()
            ' Total to pay (code 05) is the installment total plus personal expenses minus
            ' payments. It depends on the 02 total having been inserted first.
            lListaTotaliDiRiga.Add(eTipoDettaglioCampoIncrociato.eTDCI_TotaleRate)
            lListaTotaliDiRiga.Add(eTipoDettaglioCampoIncrociato.eTDCI_SpesaPersonale)
            lListaTotaliDiRigaDaSottrarre.Clear()
            lListaTotaliDiRigaDaSottrarre.Add(eTipoDettaglioCampoIncrociato.eTDCI_Versamento)
            lTestoTipoDettaglio = "05"
            lCampiIncrociati.InserisciTotaleDiRiga(lListaDettagliIncrociati, lListaTotaliDiRiga, lListaTotaliDiRigaDaSottrarre, eTipoDettaglioCampoIncrociato.eTDCI_TotaleDaVersare, lTestoTipoDettaglio, "TOTALE" & vbCrLf & "DA VERSARE", "", "", True)

            'Totale di colonna
            lCampiIncrociati.InserisciTotaliDiColonna(lListaDettagliIncrociati, False, True, False, "TOTALE", True, True)

            ' The "dati" table gets the detail list, and the header subreport's "intestazioni"
            ' table gets the single header item built above.
            If lListaDettagliIncrociati.Count > 0 Then
                mReport.Database.Tables("dati").SetDataSource(lListaDettagliIncrociati)
                mReport.OpenSubreport("rptIntestazione.rpt").Database.Tables("intestazioni").SetDataSource(lAnagraficaInfos)
                ' The title parameter is kept in the shared options, so it is reset to the base
                ' title on every print before the mode suffix is appended.
                Dim lTitoloreportParametro As CParametroSistema = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_TitoloReport", True, mTitoloBaseReport, False)
                lTitoloreportParametro.ValoreStringa = mTitoloBaseReport
                If optRateImporto.Checked Then
                    lTitoloreportParametro.ValoreStringa = lTitoloreportParametro.ValoreStringa & ": IMPORTO RATE"
                ElseIf optRateSaldo.Checked Then
                    lTitoloreportParametro.ValoreStringa = lTitoloreportParametro.ValoreStringa & ": SALDO RATE"
                ElseIf optRateImportoVersatoSaldo.Checked Then
                    lTitoloreportParametro.ValoreStringa = lTitoloreportParametro.ValoreStringa & ": RIEPILOGO RATE"
                Else
                    If MainController.IsDebugging Then Stop
                End If
                ' The options, including the title just set, are applied to the report before the
                ' viewer opens it.
                mOpzioniStampa.ApplicaAlReport(mReport, FunzioniEStampeBralaTix.eLingua.Italiano)
                frmCRViewer.MostraReport(mReport, mOpzioniStampa)
            Else
                MSMsgBox("Nessun dato da stampare...", Me, MsgBoxStyle.Exclamation, Nothing)
            End If
        Else
            MSMsgBox("Nessun dato da stampare...", Me, MsgBoxStyle.Exclamation, Nothing)
        End If
        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Writes the control states into the print options, storing Booleans as strings, and always
    ''' rebuilds the bank-account text. Only when pSalvaNelDB is True does it persist the options
    ''' and tell the user the result; the return value is then the persist outcome. Otherwise it
    ''' returns True.
    ''' </summary>
    Public Function ApplicaOpzioni(pSalvaNelDB As Boolean) As Boolean
        Dim lListaParametriDiCondominio = New CPerCollection(True, Me, MainDB)
        Dim lParametro As CParametroSistema
        lParametro = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_MostraCC", True, "", True)
        lParametro.ValoreStringa = chkCC.Checked
        lParametro = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_SpesePersonali", True, CStr(True), True)
        lParametro.ValoreStringa = chkMostraSpesePersonali.Checked
        lParametro = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_Versamenti", True, CStr(True), True)
        lParametro.ValoreStringa = chkMostraVersamenti.Checked
        lParametro = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_TipoRate", True, "", True)
        If optRateImporto.Checked Then
            lParametro.ValoreStringa = "Importo"
        ElseIf optRateSaldo.Checked Then
            lParametro.ValoreStringa = "Saldo"
        ElseIf optRateImportoVersatoSaldo.Checked Then
            lParametro.ValoreStringa = "ImportoVersatoSaldo"
        Else
            If MainController.IsDebugging Then Stop
        End If
        ' The text stays empty when the box is unchecked, so any previously stored bank-account
        ' text is cleared rather than kept.
        Dim lTesto As String = ""
        If Me.chkCC.Checked Then
            lTesto = CR_CreaTestoContiCorrenti(mContiCorrenti, False, True, "I versamenti vanno effettuati su:")
        End If
        lParametro = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_ContoCorrente", True, "", True)
        lParametro.ValoreStringa = lTesto
        If pSalvaNelDB Then
            ' The result is checked against srOk. Any other value shows the error message and
            ' makes the function return False.
            Dim lStato As SqlRisultato = mOpzioniStampa.Persisti(True, False, False, Nothing, False, True, True)
            If lStato <> SqlRisultato.srOk Then
                MSMsgBox("Errore durante il salvataggio dei dati, operazione annullata", Me, MsgBoxStyle.Exclamation, Nothing)
            Else
                MSMsgBox("Opzioni di stampa memorizzate correttamente", Me, MsgBoxStyle.Information, Nothing)
            End If
            ApplicaOpzioni = (lStato = SqlRisultato.srOk)
        Else
            ApplicaOpzioni = True
        End If
    End Function

    ''' <summary>
    ''' Closes the dialog, which ends the modal ShowDialog call in Mostra.
    ''' </summary>
    Public Sub Annulla()
        Me.Close()
    End Sub

    Private Sub cmdAnnulla_Click(sender As Object, e As EventArgs) Handles cmdAnnulla.Click
        Me.Annulla()
    End Sub

    Private Sub cmdSalva_Click(sender As Object, e As EventArgs) Handles cmdSalva.Click
        ' Stores the current choices in the database without printing.
        Me.ApplicaOpzioni(True)
    End Sub

    Private Sub cmdImpostazioniGenerali_Click(sender As System.Object, e As System.EventArgs) Handles cmdImpostazioniGenerali.Click
        ' The general options dialog receives the same options object and the current panel
        ' titles.
        Dim lForm = New frmOpzioniStampaGenerali()
        lForm.MostraOpzioniStampaGenerali(Me, mOpzioniStampa, MsTopPanel.Titolo, MsTopPanel.SottoTitolo)
    End Sub
#End Region

#Region "Metodi form specifici"
    Private Sub optNessunRaggruppamento_CheckedChanged(sender As Object, e As EventArgs)

    End Sub

    Private Sub frmOS_RiepilogoSituazionePersonale_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
#End Region

#Region "Metodi locali"
    ''' <summary>
    ''' Enables the payments box only in Importo mode and unchecks it in the other modes, so payment
    ''' rows cannot be listed next to saldo figures.
    ''' </summary>
    Public Sub AggiornaStatoMostraRate()
        Dim lAbilitato As Boolean = optRateImporto.Checked
        Me.chkMostraVersamenti.Enabled = lAbilitato
        If Not lAbilitato Then Me.chkMostraVersamenti.Checked = False
    End Sub

#End Region

    Private Sub optRateSaldo_CheckedChanged(sender As Object, e As EventArgs) Handles optRateSaldo.CheckedChanged
    End Sub

    Private Sub optRateImporto_CheckedChanged(sender As Object, e As EventArgs) Handles optRateImporto.CheckedChanged

    End Sub

    Private Sub optRateImportoVersatoSaldo_CheckedChanged(sender As Object, e As EventArgs) Handles optRateImportoVersatoSaldo.CheckedChanged

    End Sub

    ''' <summary>
    ''' The refresh runs on Click. Mostra does not call it, so after loading, the payments box keeps
    ''' its stored state until a mode option is clicked.
    ''' </summary>
    Private Sub optRateSaldo_Click(sender As Object, e As EventArgs) Handles optRateSaldo.Click
        Me.AggiornaStatoMostraRate()
    End Sub

    Private Sub optRateImporto_Click(sender As Object, e As EventArgs) Handles optRateImporto.Click
        Me.AggiornaStatoMostraRate()
    End Sub

    Private Sub optRateImportoVersatoSaldo_Click(sender As Object, e As EventArgs) Handles optRateImportoVersatoSaldo.Click
        Me.AggiornaStatoMostraRate()
    End Sub
End Class
