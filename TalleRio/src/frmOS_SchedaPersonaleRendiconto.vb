''' <summary>
''' Lets the user set the print options for the personal statement based on the rendiconto, then
''' builds and shows the Crystal report. Mostra copies each stored option of mOpzioniStampa into its
''' control and blocks in ShowDialog. ApplicaOpzioni writes the controls back into the same option
''' objects, and saves them to the database only when asked. cmdOK_Click applies the options in
''' memory, has FunzioniEStampeBralaTix fill the lists for the main report and its subreports, binds
''' each list to its table and opens the viewer. mContiCorrenti holds the bank accounts to print and
''' is shared by the lnkCC picker, its label and the report build.
''' </summary>
Public Class frmOS_SchedaPersonaleRendiconto

    ''' <summary>
    ''' Report received in Mostra; cmdOK_Click binds data to it and its subreports, then passes it
    ''' to the viewer.
    ''' </summary>
    Private mReport As CrystalDecisions.CrystalReports.Engine.ReportDocument
    ''' <summary>
    ''' Option set shared with the caller: Mostra reads from it, ApplicaOpzioni writes to it, and
    ''' ApplicaAlReport pushes it into the report.
    ''' </summary>
    Private mOpzioniStampa As COpzioniStampa
    Private mEsercizio As CEsercizio
    Private mQuotePersona As CPerCollection
    Private mAnagrafiche As CPerCollection
    ''' <summary>
    ''' Accounts listed in the conto corrente subreport. It starts as the esercizio's full list and
    ''' is replaced only through lnkCC.
    ''' </summary>
    Private mContiCorrenti As CPerCollection

    ''' <summary>
    ''' Stores the inputs in fields, loads every option into its control, then shows the form
    ''' modally, so it returns only after the form closes.
    ''' </summary>
    Friend Sub Mostra(pOpzioniStampa As COpzioniStampa, pReport As rptSchedaPersonaleRendiconto, pEsercizio As CEsercizio, ByRef pAnagrafiche As CPerCollection, ByRef pQuotePersona As CPerCollection)
        mReport = pReport
        mOpzioniStampa = pOpzioniStampa
        mEsercizio = pEsercizio
        mAnagrafiche = pAnagrafiche
        mQuotePersona = pQuotePersona
        ' Same call that SelezionaContiCorrentiPerStampare uses to reload the full list, so by
        ' default every account is included.
        mContiCorrenti = mEsercizio.GetContiCorrenti_BancaPosta(False, True)

        Me.Text = "STAMPA SCHEDA PERSONALE - RENDICONTO"
        MsTopPanel.Titolo = Me.Text
        MsTopPanel.SottoTitolo = "Scheda personale basata sul rendiconto"

        Dim OpzionePerStampa As CParametroSistema

        ' Each option is kept as a string and assigned to Checked, which relies on VB's implicit
        ' String-to-Boolean conversion. A stored value that is not a Boolean text would fail here.
        OpzionePerStampa = mOpzioniStampa.TrovaParametroPerNomeProprietà("IntestatarioCC", True, False, True)
        chkIntestatarioCC.Checked = OpzionePerStampa.ValoreStringa

        OpzionePerStampa = mOpzioniStampa.TrovaParametroPerNomeProprietà("RaggruppaInterni", True, True, True)
        chkRaggruppaInterni.Checked = OpzionePerStampa.ValoreStringa

        ' This is loaded before chkInterni on purpose. If loading chkInterni changes it to
        ' unchecked, chkInterni_CheckedChanged clears and disables this box, overriding the stored
        ' value.
        OpzionePerStampa = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_MostraPeriodiInTesto", True, True, True)
        chkPeriodoNelTesto.Checked = OpzionePerStampa.ValoreStringa

        OpzionePerStampa = mOpzioniStampa.TrovaParametroPerNomeProprietà("MostraInterni", True, True, True)
        chkInterni.Checked = OpzionePerStampa.ValoreStringa

        ' Loaded before chkSpeseCondominiali, so an unchecked condominium-expenses option will
        ' then clear and disable this box through its CheckedChanged handler.
        OpzionePerStampa = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_Sottocapitoli", True, False, True)
        chkSottoconti.Checked = OpzionePerStampa.ValoreStringa

        OpzionePerStampa = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_Versamenti", True, True, True)
        chkMostraVersamenti.Checked = OpzionePerStampa.ValoreStringa

        OpzionePerStampa = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_SaldoPrecedente", True, True, True)
        chkSaldoPrecedente.Checked = OpzionePerStampa.ValoreStringa

        ' Setting this fires chkContiCorrenti_CheckedChanged when the value changes, which enables
        ' or disables lnkCC to match.
        OpzionePerStampa = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_ContiCorrenti", True, True, True)
        chkContiCorrenti.Checked = OpzionePerStampa.ValoreStringa

        ' Registrations are hidden and forced off; ApplicaOpzioni still writes this False value to
        ' p_Registrazioni.
        chkRegistrazioni.Visible = False
        chkRegistrazioni.Checked = False

        OpzionePerStampa = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_DescrizioneAutosize", True, True, True)
        chkDescrizioniLunghe.Checked = OpzionePerStampa.ValoreStringa

        OpzionePerStampa = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_SpesePersonali", True, True, True)
        chkSpesePersonali.Checked = OpzionePerStampa.ValoreStringa

        OpzionePerStampa = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_SpeseCondominiali", True, True, True)
        chkSpeseCondominiali.Checked = OpzionePerStampa.ValoreStringa

        OpzionePerStampa = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_TotaleDaVersare", True, True, True)
        chkMostraTotaleDaVersare.Checked = OpzionePerStampa.ValoreStringa

        OpzionePerStampa = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_SaldoFinale", True, True, True)
        chkMostraSaldoFinale.Checked = OpzionePerStampa.ValoreStringa

        OpzionePerStampa = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_MostraSempreMillesimi", True, False, True)
        chkMostraSempreMillesimi.Checked = OpzionePerStampa.ValoreStringa

        OpzionePerStampa = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_EscludiIVA", True, False, True)
        chkEscludiIVA.Checked = OpzionePerStampa.ValoreStringa

        OpzionePerStampa = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_NoteUI", True, False, True)
        chkNoteUI.Checked = OpzionePerStampa.ValoreStringa

        OpzionePerStampa = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_StampaSchedeVuote", True, False, True)
        chkStampaSchedeVuote.Checked = OpzionePerStampa.ValoreStringa


        ' The only text option: its value is shown as is in the notes box instead of being
        ' converted to Boolean.
        OpzionePerStampa = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_Note", True, "", True)
        txtNote.Text = OpzionePerStampa.ValoreStringa

        OpzionePerStampa = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_MostraDicituraSaldi", True, False, True)
        chkDicituraSaldi.Checked = OpzionePerStampa.ValoreStringa

        ' Shows the initial account count on the link before the form appears.
        AggiornaLnkCC()

        ' Modal: control comes back to the caller only after the user closes the form with
        ' Annulla, Escape or the close box.
        Me.ShowDialog()

    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        'Creo le diverse collezioni di dati

        Dim CRAnagrafiche As New List(Of CCR_Anagrafica)
        Dim CRRipartizioni As New List(Of CCR_Item1)
        Dim CRSpesePersonali As New List(Of CCR_Item1)
        Dim CRVersamentiPersonali As New List(Of CCR_Item1)
        Dim CRIntestazione As New List(Of CCR_Item1)
        Dim CRContiCorrenti As New List(Of CStampaGenerica_Dettaglio)

        ' Validazione returns True, so this check never stops the build.
        If Not Validazione() Then Exit Sub

        ' The wait cursor stays on while the report is built and the viewer is opened, and is
        ' reset at the end.
        Me.Cursor = Cursors.WaitCursor


        ' Passing False copies the control values into mOpzioniStampa only in memory, so the
        ' report uses the current choices without saving them.
        If Not ApplicaOpzioni(False) Then
            Exit Sub
        End If

        Dim DataDa1, DataDa2, DataA1 As Date
        ' End date of the data: the "Al" picker, or the esercizio's end date when it is empty.
        DataA1 = FunzioniFrameWorkMS.Dtp_GetData(dtpAl, mEsercizio.DataFine)
        ' Start date: the "Dal" picker, or 1/1/1800 when empty, so no earlier movement is
        ' excluded.
        DataDa1 = FunzioniFrameWorkMS.Dtp_GetData(dtpDal, #1/1/1800#)
        ' Read from the "Al" picker, with 12/31/9998 as its fallback when that picker is empty.
        DataDa2 = FunzioniFrameWorkMS.Dtp_GetData(dtpAl, #12/31/9998#)

        ' Header data is built once from the condominium and administrator of the esercizio and is
        ' bound to the header subreport further down.
        CRIntestazione.Add(FunzioniEStampeBralaTix.CR_InizializzaIntestazione(mOpzioniStampa, mEsercizio.LinkCondominio, mEsercizio.LinkAmministratore, Nothing, False, Nothing))

        ' Fills the four lists passed in: anagrafiche for the main report, plus ripartizioni,
        ' versamenti and spese personali for the subreports. Whether the previous balance is
        ' included comes straight from the checkbox.
        FunzioniEStampeBralaTix.CR_InizializzaSchedaPersonaleRendiconto(mOpzioniStampa, mReport, mEsercizio, DataA1, DataDa1, DataDa2, chkSaldoPrecedente.Checked, Nothing, mAnagrafiche, mQuotePersona, CRAnagrafiche, CRRipartizioni, CRVersamentiPersonali, CRSpesePersonali)

        ' Every table below follows the same rule: an empty list gets one blank item, so each
        ' table is bound with at least one row.
        If CRAnagrafiche.Count = 0 Then
            CRAnagrafiche.Add(New CCR_Anagrafica)
        End If

        ' The table names given to Tables.Item must match the names inside the .rpt files, or the
        ' lookup fails.
        mReport.Database.Tables.Item("anagrafiche").SetDataSource(CRAnagrafiche)
        Dim sr1 As CrystalDecisions.CrystalReports.Engine.ReportDocument

        ' Each subreport is opened by its .rpt file name and sr1 is reused for the next one, so
        ' every binding has to happen right after its OpenSubreport call.
        sr1 = mReport.OpenSubreport("rptSR_RipartizionePersonale.rpt")
        If CRRipartizioni.Count = 0 Then
            CRRipartizioni.Add(New CCR_Item1)
        End If
        sr1.Database.Tables.Item("ripartizioni").SetDataSource(CRRipartizioni)

        sr1 = mReport.OpenSubreport("rptSR_SpesePersonali1.rpt")
        If CRSpesePersonali.Count = 0 Then
            CRSpesePersonali.Add(New CCR_Item1)
        End If
        sr1.Database.Tables.Item("spesepersonali").SetDataSource(CRSpesePersonali)

        sr1 = mReport.OpenSubreport("rptSR_VersamentiPersonali1.rpt")
        If CRVersamentiPersonali.Count = 0 Then
            CRVersamentiPersonali.Add(New CCR_Item1)
        End If
        sr1.Database.Tables.Item("versamenti").SetDataSource(CRVersamentiPersonali)

        Dim lCC As CContoCorrente
        ' Account detail rows are built only when the option is ticked. Otherwise the list stays
        ' empty and only the blank padding row is bound.
        If chkContiCorrenti.Checked Then
            For Each lCC In mContiCorrenti
                CRContiCorrenti.Add(FunzioniEStampeBralaTix.CR_CreaDettaglioContoCorrente(lCC, Nothing, mEsercizio, chkIntestatarioCC.Checked, False, False))
            Next
        End If

        ' The conto corrente subreport is bound even when the option is off, so the report always
        ' finds its data table.
        sr1 = mReport.OpenSubreport("rptSR_ContiCorrenti.rpt")
        If CRContiCorrenti.Count = 0 Then
            CRContiCorrenti.Add(New CCR_Item1)
        End If
        sr1.Database.Tables.Item("MasterPrj_CStampaGenerica_Dettaglio").SetDataSource(CRContiCorrenti)


        '-------------------
        'sezione intestazione
        '-------------------------

        sr1 = mReport.OpenSubreport("rptIntestazione.rpt")
        ' No padding here, because CRIntestazione always holds the single item added above.
        sr1.Database.Tables.Item("intestazioni").SetDataSource(CRIntestazione)

        ' Applied after all data is bound, so the options set by ApplicaOpzioni reach the report
        ' and its subreports.
        mOpzioniStampa.ApplicaAlReport(mReport, FunzioniEStampeBralaTix.eLingua.Italiano)

        ' A new viewer form is created for each run of OK, so the user can press OK again with
        ' other options.
        Dim frmVw As New frmCRViewer
        frmVw.MostraReport(mReport, mOpzioniStampa)

        Me.Cursor = Cursors.Default


    End Sub


    ''' <summary>
    ''' Turns one instalment element into a report row. Testo1 holds the business name plus, when
    ''' not grouped, the unit code. Testo2 holds the instalment-group description joined to the
    ''' causale with " - ". PosizioneC1 is a key made of Testo1 plus the anagrafica Id.
    ''' </summary>
    Public Function InizializzaItemRata(pRata As CRata, pRaggruppata As Boolean) As CCR_Item1
        'row = (testo1,testo2, posizionec1, data1, importo1)
        Dim lItem As Object = New CCR_Item1
        ' Filled by CalcolaCodiceEdificioCodiceScalaInterno and appended to Testo1 only in the
        ' ungrouped case.
        Dim pTestoUI As String

        lItem.Testo1 = pRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.LinkAnagrafica.RagioneSociale      'ragione soc. unificata...
        If Not pRaggruppata Then
            pRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(pTestoUI)
            lItem.Testo1 = lItem.Testo1 & pTestoUI                                                    'codice dell'unità (solo se non devo raggruppare)
        End If
        ' When grouping, the causale of the single element may not fit the grouped row, so the
        ' causale is handled later.
        lItem.Testo2 = Txt_ConcatenaStringa(pRata.LinkGruppoRate_QuotaPersona.LinkGruppoRate_Anagrafica.LinkGruppoRate.Descrizione, pRata.Causale, " - ", False) 'descrizione rata; se raggruppo, la causale non ce l'ho qua, va fatta successivamente
        ' Example: grouped row for "Rossi" with anagrafica Id 42 gives "Rossi42". Ungrouped, the
        ' unit code sits between the name and the Id, so each unit gets its own key.
        lItem.PosizioneC1 = lItem.Testo1 & pRata.LinkGruppoRate_QuotaPersona.LinkGruppoRate_Anagrafica.LinkAnagrafica.Id   'devo farlo così xche lo devo aumentare nel caso di raggruppate (per la causale)

        lItem.Data1 = pRata.Data                                                                'data scadenza della rata
        lItem.Importo1 = pRata.Importo                                                          'importo dello specifico elemento della rata (non importo totale della rata)

        InizializzaItemRata = lItem

    End Function


    ''' <summary>
    ''' Writes each control into its named parameter of mOpzioniStampa. Only when pSalvaNelDB is
    ''' True is the set persisted and the outcome shown to the user. It returns False only when that
    ''' save does not return srOk.
    ''' </summary>
    Public Function ApplicaOpzioni(pSalvaNelDB As Boolean) As Boolean
        mOpzioniStampa.TrovaParametroPerNomeProprietà("RaggruppaInterni", True, True, True).ValoreStringa = chkRaggruppaInterni.Checked
        mOpzioniStampa.TrovaParametroPerNomeProprietà("MostraInterni", True, True, True).ValoreStringa = chkInterni.Checked
        mOpzioniStampa.TrovaParametroPerNomeProprietà("p_Sottocapitoli", True, False, True).ValoreStringa = chkSottoconti.Checked
        mOpzioniStampa.TrovaParametroPerNomeProprietà("p_Registrazioni", True, False, True).ValoreStringa = chkRegistrazioni.Checked
        mOpzioniStampa.TrovaParametroPerNomeProprietà("p_Versamenti", True, False, True).ValoreStringa = chkMostraVersamenti.Checked
        mOpzioniStampa.TrovaParametroPerNomeProprietà("p_SaldoPrecedente", True, False, True).ValoreStringa = chkSaldoPrecedente.Checked
        mOpzioniStampa.TrovaParametroPerNomeProprietà("p_ContiCorrenti", True, True, True).ValoreStringa = chkContiCorrenti.Checked
        mOpzioniStampa.TrovaParametroPerNomeProprietà("p_DescrizioneAutosize", True, True, True).ValoreStringa = chkDescrizioniLunghe.Checked
        mOpzioniStampa.TrovaParametroPerNomeProprietà("p_SpesePersonali", True, True, True).ValoreStringa = chkSpesePersonali.Checked
        mOpzioniStampa.TrovaParametroPerNomeProprietà("p_SpeseCondominiali", True, True, True).ValoreStringa = chkSpeseCondominiali.Checked
        mOpzioniStampa.TrovaParametroPerNomeProprietà("p_TotaleDaVersare", True, True, True).ValoreStringa = chkMostraTotaleDaVersare.Checked
        mOpzioniStampa.TrovaParametroPerNomeProprietà("p_SaldoFinale", True, True, True).ValoreStringa = chkMostraSaldoFinale.Checked
        mOpzioniStampa.TrovaParametroPerNomeProprietà("p_EscludiIVA", True, False, True).ValoreStringa = chkEscludiIVA.Checked
        mOpzioniStampa.TrovaParametroPerNomeProprietà("p_NoteUI", True, False, True).ValoreStringa = chkNoteUI.Checked
        mOpzioniStampa.TrovaParametroPerNomeProprietà("p_Note", True, "", True).ValoreStringa = txtNote.Text
        mOpzioniStampa.TrovaParametroPerNomeProprietà("p_MostraPeriodiInTesto", True, True, True).ValoreStringa = chkPeriodoNelTesto.Checked
        mOpzioniStampa.TrovaParametroPerNomeProprietà("p_StampaSchedeVuote", True, "", True).ValoreStringa = chkStampaSchedeVuote.Checked
        mOpzioniStampa.TrovaParametroPerNomeProprietà("p_MostraSempreMillesimi", True, "", True).ValoreStringa = chkMostraSempreMillesimi.Checked
        mOpzioniStampa.TrovaParametroPerNomeProprietà("IntestatarioCC", True, "", True).ValoreStringa = chkIntestatarioCC.Checked

        Dim lOpzione As CParametroSistema
        ' p_Periodo stores the readable period text, not a flag. Empty pickers are passed as
        ' Date.MinValue to Data_TestoPeriodo, which builds the text with the "dal " and " al "
        ' separators.
        lOpzione = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_Periodo", True, "", False)
        lOpzione.ValoreStringa = Data_TestoPeriodo(Dtp_GetData(dtpDal, Date.MinValue), Dtp_GetData(dtpAl, Date.MinValue), "dal ", " al ", "", FunzioniGlobali.eTipoFormatoData.eTFD_Italiano)

        mOpzioniStampa.TrovaParametroPerNomeProprietà("p_MostraDicituraSaldi", True, "", True).ValoreStringa = chkDicituraSaldi.Checked


        If pSalvaNelDB Then
            ' Only srOk counts as success. Any other result shows the error message and returns
            ' False without changing the in-memory values already set above.
            Select Case mOpzioniStampa.Persisti(True, False, False, Nothing, False, True, True)
                Case SqlRisultato.srOk
                    MSMsgBox("Opzioni di stampa memorizzate correttamente", Me, MsgBoxStyle.Information, Nothing)
                Case Else
                    MSMsgBox("Errore durante il salvataggio dei dati, operazione annullata", Me, MsgBoxStyle.Exclamation, Nothing)
                    Return False
            End Select
        End If

        Return True

    End Function


    ''' <summary>
    ''' Returns True, so cmdOK_Click always goes on to build the report.
    ''' </summary>
    Public Function Validazione() As Boolean

        Return True

    End Function


    ''' <summary>
    ''' Shared by the Annulla button and the Escape key. Closing the form ends the ShowDialog call
    ''' in Mostra.
    ''' </summary>
    Public Sub Annulla()

        Me.Close()

    End Sub

    Private Sub cmdAnnulla_Click(sender As Object, e As EventArgs) Handles cmdAnnulla.Click

        Annulla()

    End Sub


    ''' <summary>
    ''' Saves the options without printing. The returned flag is not used because ApplicaOpzioni
    ''' already shows the outcome.
    ''' </summary>
    Private Sub cmdSalva_Click(sender As Object, e As EventArgs) Handles cmdSalva.Click

        ApplicaOpzioni(True)

    End Sub

    ''' <summary>
    ''' The general options form works on the same mOpzioniStampa object and reuses this form's
    ''' title and subtitle.
    ''' </summary>
    Private Sub cmdImpostazioniGenerali_Click(sender As Object, e As EventArgs) Handles cmdImpostazioniGenerali.Click
        Dim lForm As New frmOpzioniStampaGenerali

        lForm.MostraOpzioniStampaGenerali(Me, mOpzioniStampa, MsTopPanel.Titolo, MsTopPanel.SottoTitolo)

    End Sub

    Private Sub frmOS_SchedaPersonaleRendiconto_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Annulla()
        End If
    End Sub

    ''' <summary>
    ''' The IVA-exclusion and unit-notes boxes are shown only while debugging or for the one
    ''' installation whose client code matches the literal. Their values are still loaded and saved
    ''' when hidden.
    ''' </summary>
    Private Sub frmOS_SchedaPersonaleRendiconto_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim lDebug As Boolean = MainController.IsDebugging
        lDebug = lDebug Or (MainInstaller.AnagraficaStudio.CodiceCliente = "000165")
        chkEscludiIVA.Visible = lDebug
        chkNoteUI.Visible = lDebug

    End Sub

    Private Sub chkSottoconti_CheckedChanged(sender As Object, e As EventArgs) Handles chkSottoconti.CheckedChanged
    End Sub

    ''' <summary>
    ''' When the user leaves the start date with no end date set, and the rendiconto is monthly, the
    ''' end date is filled with DATA_GetFineMese of the start date. An existing end date is never
    ''' overwritten.
    ''' </summary>
    Private Sub dtpDal_Leave(sender As Object, e As EventArgs) Handles dtpDal.Leave
        Dim DataDal As Date

        If dtpDal.IsEmpty Then Exit Sub
        If dtpAl.IsEmpty Then
            If mEsercizio.IsRendicontoMensile Then
                DataDal = Dtp_GetData(dtpDal, Date.MinValue)
                dtpAl.Value = DATA_GetFineMese(DataDal)
            End If
        End If

    End Sub

    Private Sub dtpDal_Load(sender As Object, e As EventArgs) Handles dtpDal.Load

    End Sub

    ''' <summary>
    ''' The clear button is enabled only while a date is set. Clearing through cmdAnnullaDal raises
    ''' this event and disables the button again.
    ''' </summary>
    Private Sub dtpDal_ValueChanged(vSender As Object, e As EventArgs) Handles dtpDal.ValueChanged
        cmdAnnullaDal.Enabled = (dtpDal.Value <> "")

    End Sub


    Private Sub dtpAl_Load(sender As Object, e As EventArgs) Handles dtpAl.Load

    End Sub

    Private Sub dtpAl_ValueChanged(vSender As Object, e As EventArgs) Handles dtpAl.ValueChanged
        cmdAnnullaAl.Enabled = (dtpAl.Value <> "")

    End Sub

    Private Sub cmdAnnullaDal_Click(sender As Object, e As EventArgs) Handles cmdAnnullaDal.Click
        dtpDal.Value = ""

    End Sub

    Private Sub cmdAnnullaAl_Click(sender As Object, e As EventArgs) Handles cmdAnnullaAl.Click
        dtpAl.Value = ""

    End Sub

    ''' <summary>
    ''' Sottoconti make sense only together with condominium expenses, so unchecking expenses also
    ''' unchecks and locks the sottoconti box.
    ''' </summary>
    Private Sub chkSpeseCondominiali_CheckedChanged(sender As Object, e As EventArgs) Handles chkSpeseCondominiali.CheckedChanged
        Dim lEnabled As Boolean

        lEnabled = chkSpeseCondominiali.Checked

        chkSottoconti.Enabled = lEnabled
        If Not lEnabled Then
            chkSottoconti.Checked = False
        End If

    End Sub


    ''' <summary>
    ''' Lets the user pick a note from the text catalog for the general rendiconto and put it in
    ''' txtNote.
    ''' </summary>
    Private Sub cmdNote_Click(sender As Object, e As EventArgs) Handles cmdNote.Click
        FunzioniFrameWorkMS.Txt_AssegnaCausaleDaCatalogoTesti(eCausaliCatalogoTesti.CatTes_RendicontoGenerale, txtNote, True, Nothing, "", False)

    End Sub

    ''' <summary>
    ''' Putting the period in the text depends on showing the units, so unchecking chkInterni clears
    ''' and locks chkPeriodoNelTesto.
    ''' </summary>
    Private Sub chkInterni_CheckedChanged(sender As Object, e As EventArgs) Handles chkInterni.CheckedChanged
        Dim lEnabled As Boolean

        lEnabled = chkInterni.Checked

        chkPeriodoNelTesto.Enabled = lEnabled
        If Not lEnabled Then
            chkPeriodoNelTesto.Checked = False
        End If

    End Sub

    ''' <summary>
    ''' Returns the accounts to print. With zero or one account, it returns the reloaded full list
    ''' without asking. With more, it opens the selection dialog with the current choice
    ''' preselected. If the dialog returns nothing, the previous choice is kept.
    ''' </summary>
    Private Function SelezionaContiCorrentiPerStampare() As CPerCollection
        Dim lReturn As CPerCollection

        lReturn = mEsercizio.GetContiCorrenti_BancaPosta(False, True)
        If lReturn.Count > 1 Then
            Dim lSelezionati As CPerCollection
            Dim C As CContoCorrente
            Dim I As Integer

            ' Preselects only accounts of the current choice that still exist in the reloaded
            ' list, matched by Id.
            For I = 0 To mContiCorrenti.Count - 1
                C = CType(mContiCorrenti(I), CContoCorrente)
                If Assigned(lReturn.TrovaConId(C.Id)) Then
                    lReturn.SettaInSelezionati(C, True)
                End If
            Next
            lSelezionati = FunzioniEStampeBralaTix.SelezionaContiCorrenti(Me, Nothing, mEsercizio.LinkCondominio, lReturn, True, Nothing, Nothing)
            If Assigned(lSelezionati) Then
                lReturn = lSelezionati.Selezionati
            Else
                ' The dialog returned nothing, so the previous choice is kept.
                lReturn = mContiCorrenti
            End If
        End If

        SelezionaContiCorrentiPerStampare = lReturn
    End Function

    ''' <summary>
    ''' The label shows the count of chosen accounts, for example three accounts give "3 C/C".
    ''' </summary>
    Public Sub AggiornaLnkCC()
        lnkCC.Text = mContiCorrenti.Count & " C/C"

    End Sub

    ''' <summary>
    ''' Replaces the shared account choice, then refreshes the label so it matches what cmdOK_Click
    ''' will print.
    ''' </summary>
    Private Sub lnkCC_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkCC.LinkClicked
        mContiCorrenti = SelezionaContiCorrentiPerStampare()
        AggiornaLnkCC()

    End Sub

    ''' <summary>
    ''' The account picker is usable only while the conto corrente section is requested.
    ''' </summary>
    Private Sub chkContiCorrenti_CheckedChanged(sender As Object, e As EventArgs) Handles chkContiCorrenti.CheckedChanged
        lnkCC.Enabled = chkContiCorrenti.Checked

    End Sub

    Private Sub Label1_Click(sender As Object, e As EventArgs) Handles Label1.Click

    End Sub
End Class
