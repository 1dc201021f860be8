' Sets up print options for payment receipts and prints them, either through a user-chosen print
' model or through the rptRicevutaVersamento report. Mostra loads the saved options into the check
' boxes and shows the form modally. cmdOK_Click then calls ApplicaOpzioni, which runs Validazione,
' and builds one CCR_Item1 per payer line and one CCR_Item2 receipt per payment or merged group,
' using InizializzaRicevuta, GetNumeroRicevuta and GetQuoteDaStampare. With the cumulative option,
' GetPagamentiDaCumulare reloads related payments so that those sharing payer, date,
' administrator, condominium and bank account merge. The check-box handlers at the end enable or
' clear dependent options, and the fields carry options, payments and the chosen model between
' these steps.
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Drawing.Printing
Imports TalleRio.FunzioniEStampeBralaTix

Public Class frmOS_RicevutaVersamento

#Region "Classi & Form"

    ''' <summary>
    ''' Report instance owned by the form: Mostra hands it to the print options, and cmdOK_Click
    ''' binds its tables and subreports before showing it.
    ''' </summary>
    Private mReport As New rptRicevutaVersamento
    ''' <summary>
    ''' Options object whose parameters are read in Mostra and written back in ApplicaOpzioni under
    ''' the same property names.
    ''' </summary>
    Private mOpzioniStampa As COpzioniStampa
    ''' <summary>
    ''' Payments selected by the caller; Validazione requires at least one before anything is
    ''' printed.
    ''' </summary>
    Private mPagamenti As CPerCollection
    Private mPrinter As PrinterSettings
    ''' <summary>
    ''' Print model chosen in cmbModello; it is Nothing when the standard receipt is used, and
    ''' ApplicaOpzioni then stores 0 as the saved model id.
    ''' </summary>
    Private mModello As CModelloStampa
    ''' <summary>
    ''' When True, the Shown handler presses OK automatically and cmdOK_Click closes the form after
    ''' showing the report.
    ''' </summary>
    Private mStampaImmediata As Boolean

#End Region

    ''' <summary>
    ''' Loads the form's state and blocks until the dialog closes, because ShowDialog is modal.
    ''' </summary>
    Public Sub Mostra(ByVal pTitolo As String, ByVal pOpzioniStampa As COpzioniStampa, ByVal pVersamenti As CPerCollection, ByVal pStampaImmediata As Boolean)

        ' A new PrinterSettings starts on the system default printer, so the print dialog opens
        ' with that printer selected.
        mPrinter = New PrinterSettings
        prnDialog.PrinterSettings.PrinterName = mPrinter.PrinterName

        'salvo le opzioni di stampa ed il report associato
        mOpzioniStampa = pOpzioniStampa
        mPagamenti = pVersamenti
        mStampaImmediata = pStampaImmediata

        'asssegno il report
        Dim mCCR_Report As New CCR_Report(mReport, "", Nothing)

        'carico la combo dei modelli
        Dim mColModelli As CPerCollection
        ' The report is attached to the options so that ApplicaAlReport in cmdOK_Click acts on
        ' this same instance.
        mOpzioniStampa.Report = mReport

        mColModelli = New CPerCollection(False, Me, MainDB)
        ' Loads the print models. The filter added next keeps only models whose
        ' Id_Tipo_Impaginazione matches the TipiImpaginazione entry with Valore "RC", so that
        ' entry must exist or the .Id lookup fails.
        mColModelli.CaricaElementi(GetType(CModelloStampa), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)

        'IMPOSTO IMPOSTAZIONE PAGINA STANDARD
        mColModelli.ListaCondizioni.AggiungiFiltro("", "Id_Tipo_Impaginazione", " = ", MainDB.TrovaCollezioneGlobale("TipiImpaginazione").TrovaIlPrimoDalValoreDelCampo("Valore", "RC", False, "", False, "").Id, "", False, " AND ", "", "", Nothing, Nothing)
        mColModelli.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

        ' The combo is filled only when at least one model matched the filter; otherwise it stays
        ' empty and only the standard receipt can be printed.
        If mColModelli.Count > 0 Then MainController.CaricaComboConColl(cmbModello, mColModelli, False, False)

        'faccio vedere la finestra
        Me.Text = pTitolo
        MsTopPanel.Titolo = pTitolo
        MsTopPanel.SottoTitolo = "Impostazione parametri di stampa ricevuta incasso"

        ' Assigning Checked below raises the CheckedChanged handlers further down, which can
        ' disable and clear dependent boxes, so the order of these loads affects the state the
        ' user finally sees.
        Dim p_par As CParametroSistema
        'cerco il modello
        If cmbModello.SelectedIndex = -1 Then
            mModello = Nothing
            p_par = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_Modello", True, 0, True)
            ' A saved value of 0 means no model, matching what ApplicaOpzioni writes when mModello
            ' is unassigned. If selecting the id changes the combo's selection,
            ' cmbModello_SelectedIndexChanged sets mModello and checks optPersonalizzato.
            If p_par.ValoreStringa <> 0 Then MainController.SelezionaIdInCombo(p_par.ValoreStringa, cmbModello)
        Else
            optStandard.Checked = True
        End If

        p_par = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_AumentaSpazioCausale", True, False, True)
        ' Loading chkRicevutaCumulativa further down goes through its handler, which checks the
        ' licence and can uncheck it and clear chkSoloBarCodeUguale loaded here.
        chkAumentaSpazioCausale.Checked = p_par.ValoreStringa

        p_par = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_BarCodeUguale", True, False, True)
        chkSoloBarCodeUguale.Checked = p_par.ValoreStringa

        p_par = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_RicevutaCumulativa", True, False, True)
        chkRicevutaCumulativa.Checked = p_par.ValoreStringa

        p_par = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_NumeroRiferimentoSemplice", True, False, True)
        chkNumeroRiferimentoSemplice.Checked = p_par.ValoreStringa

        p_par = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_StampaDiSeguito", True, False, True)
        chkStampaDiSeguito.Checked = p_par.ValoreStringa

        p_par = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_CopiaSingola", True, False, True)
        chkSingolaCopia.Checked = p_par.ValoreStringa

        p_par = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_IncludiLettera", True, False, True)
        chkLetteraAccompagnamento.Checked = p_par.ValoreStringa

        p_par = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_IncludiDatiCC", True, False, True)
        chkIncludiDatiCC.Checked = p_par.ValoreStringa

        p_par = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_MostraNumeroRicevuta", True, True, True)
        chkStampaNumeroRicevuta.Checked = p_par.ValoreStringa

        p_par = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_ImportoTestualeGrassetto", True, True, True)
        chkImportoTestualeGrassetto.Checked = p_par.ValoreStringa

        p_par = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_MeseEsteso", True, False, True)
        chkMeseEsteso.Checked = p_par.ValoreStringa

        p_par = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_NascondiRiferimentiUI", True, False, True)
        chkNascondiRiferimentiUI.Checked = p_par.ValoreStringa

        p_par = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_DettagliRegistrazione", True, False, True)
        chkDettagliRegistrazione.Checked = p_par.ValoreStringa

        p_par = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_CausaleACapo", True, False, True)
        chkCausaleACapo.Checked = p_par.ValoreStringa

        p_par = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_NumeroCCInveceDiIBAN", True, False, True)
        chkNumeroCCInveceDiIBAN.Checked = p_par.ValoreStringa

        p_par = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_NascondiBarCode", True, False, True)
        chkNascondiBarCode.Checked = p_par.ValoreStringa

        ' Run after all loads so that the combo's enabled state matches whichever option button
        ' ended up checked.
        AbilitaStatoTipoRicevuta()
        Me.ShowDialog()

    End Sub

    ''' <summary>
    ''' Returns False and shows a message when the personalized option has no model selected, or
    ''' when there are no payments to print.
    ''' </summary>
    Private Function Validazione() As Boolean

        Validazione = True

        'effettuo la verifica se il modello risulta assente e sono direttamente collegato con il database
        If Me.optPersonalizzato.Checked = True AndAlso Not Assigned(mModello) Then
            MSMsgBox("Selezionare il modello di ricevuta da utilizzare", Me, MsgBoxStyle.Exclamation, Nothing)
            cmbModello.Focus()
            Return False
        End If

        If mPagamenti.Count = 0 Then
            MSMsgBox("Non è stato selezionato nessun versamento, impossibile stampare la ricevuta", Me, MsgBoxStyle.Exclamation, Nothing)

            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds a receipt for a payment, or adds the payment to a receipt already in
    ''' pRicevuteGiàCreate whose Id2 equals pIdPagamentoPadre. Header fields are set only when a new
    ''' receipt is created; amount, units, receipt numbers and causale are added on every call, so
    ''' repeated calls accumulate onto the same item.
    ''' </summary>
    Public Function InizializzaRicevuta(ByVal pVersamento As CRegistrazioneContabile_Pagamento, ByVal pPosizione As Integer, ByRef pRicevuteGiàCreate As List(Of CCR_Item2), Optional ByVal pIdPagamentoPadre As Integer = 0) As CCR_Item2
        'funzione di utilità utilizzata per inizializzare la CCR_Item2
        Dim mRes As CCR_Item2 = Nothing
        Dim mAmministratore As CAmministratore
        Dim mDesAmministratore As String
        Dim mPagamentoTrovato As Boolean

        'cerco se nella collection passata c'è già il pagamento che sto processando
        If pRicevuteGiàCreate IsNot Nothing AndAlso pIdPagamentoPadre <> 0 Then
            mPagamentoTrovato = False
            For Each mRes In pRicevuteGiàCreate
                If mRes.Id2 = pIdPagamentoPadre Then
                    mPagamentoTrovato = True
                    Exit For
                Else
                    If Not mPagamentoTrovato Then mRes = Nothing
                End If
            Next
        End If

        If mRes Is Nothing Then
            mRes = New CCR_Item2
            ' Id2 holds the first payment's id. cmdOK_Click passes that same id back as
            ' pIdPagamentoPadre to merge later payments into this receipt.
            mRes.Id2 = pVersamento.Id
            mRes.PosizioneN1 = pPosizione

            mRes.Oggetto1 = New CPerCollection(GetType(CRegistrazioneContabile_Dettaglio), Nothing, Nothing)
            mRes.Oggetto2 = New CPerCollection(GetType(CUnitàImmobiliare), Nothing, Nothing)

            mAmministratore = pVersamento.LinkRegistrazioneContabile.LinkEsercizio.LinkAmministratore
            ' Uses the condominium's first address, so the condominium is expected to have at
            ' least one. Testo8 becomes that address, a line break, then "c/o " with the
            ' administrator's name and postal address.
            mDesAmministratore = CType(pVersamento.LinkRegistrazioneContabile.LinkEsercizio.LinkCondominio.Indirizzi(0), CIndirizzo).StringaIndirizzo(False, False, False) + vbCrLf
            mDesAmministratore += "c/o " & mAmministratore.LinkAnagrafica.RagioneSociale & " " & mAmministratore.LinkAnagrafica.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale).StringaIndirizzo(False, False, False)
            mRes.Testo8 = mDesAmministratore

            mRes.Testo1 = pVersamento.LinkRegistrazioneContabile.LinkAnagraficaIncasso.RagioneSociale
            ' Data1 is the day the receipt is printed, while Data2 and Testo11 carry the payment
            ' date, in long-month or plain Italian format.
            mRes.Data1 = Today.Date
            mRes.Data2 = pVersamento.Data
            mRes.Testo7 = pVersamento.LinkRegistrazioneContabile.LinkEsercizio.LinkCondominio.SysDescrizioneBreve

            If chkMeseEsteso.Checked Then
                mRes.Testo11 = FormattaData(pVersamento.Data, FunzioniGlobali.eTipoFormatoData.eTFD_ItalianoMeseLungo)
            Else
                mRes.Testo11 = FormattaData(pVersamento.Data, FunzioniGlobali.eTipoFormatoData.eTFD_Italiano)
            End If

            ' The incasso code text is added only when grouping by equal barcode is on, the
            ' barcode is not hidden, and the registration actually has a barcode.
            If chkSoloBarCodeUguale.Checked AndAlso Not chkNascondiBarCode.Checked AndAlso pVersamento.LinkRegistrazioneContabile.Barcode <> "" Then
                mRes.Testo13 = " - codice incasso: " & pVersamento.LinkRegistrazioneContabile.Barcode
            End If

            mDesAmministratore = ""
            If MainInstaller.AnagraficaStudio.IsMinoVan Then
                'Su richiesta del cliente invertiamo il nome della banca con la descrizione del conto
                mDesAmministratore = pVersamento.LinkContoEsercizio.LinkContoCondominio.LinkConto.LinkFiliale.LinkBanca.Nome & " - " & pVersamento.LinkContoEsercizio.LinkContoCondominio.LinkConto.LinkFiliale.Nome
            Else
                ' Testo3 builds the bank line: bank name and payment type (or bank and branch
                ' names in the IsMinoVan case), then the cheque reference, then on a new line
                ' either "C/C " with the account number or "IBAN " with the IBAN.
                mDesAmministratore = Txt_ConcatenaStringa(pVersamento.LinkContoEsercizio.LinkContoCondominio.LinkConto.LinkFiliale.LinkBanca.Nome, pVersamento.LinkTipoPagamento.Descrizione, " - ", False)
            End If
            mDesAmministratore = Txt_ConcatenaStringa(mDesAmministratore, pVersamento.Assegno, " ", False)
            If chkNumeroCCInveceDiIBAN.Checked Then
                mDesAmministratore = Txt_ConcatenaStringa(mDesAmministratore, pVersamento.LinkContoEsercizio.LinkContoCondominio.LinkConto.Numero, vbCrLf & "C/C ", False)
            Else
                mDesAmministratore = Txt_ConcatenaStringa(mDesAmministratore, pVersamento.LinkContoEsercizio.LinkContoCondominio.LinkConto.IBAN, vbCrLf & "IBAN ", False)
            End If
            mRes.Testo3 = mDesAmministratore

            ' Tipo1 records the condominium-account link id of the account that received the
            ' payment.
            mRes.Tipo1 = pVersamento.LinkContoEsercizio.LinkContoCondominio.Id
            mRes.Testo12 = "" 'inizializzo causale
            mDesAmministratore = ""
            ' Only for accounts whose bank type value is 3, and only when the option is on, is an
            ' extra IBAN appended to Testo7.
            If chkIncludiDatiCC.Checked AndAlso pVersamento.LinkContoEsercizio.LinkContoCondominio.LinkConto.LinkFiliale.LinkBanca.LinkTipo.Valore = 3 Then
                Dim mPonteEsercizioContoBancoPosta As CPonteEsercizioConto

                'inserico il riferimento all'iban ordinario dell'amministratore
                mPonteEsercizioContoBancoPosta = pVersamento.LinkContoEsercizio.LinkEsercizio.GetPonteEsercizioContoPredefinito_BancaPosta(False, "")
                ' The IBAN of the fiscal year's default BancaPosta link is appended only when that
                ' link exists and is not the account this payment was made to, as " (" plus the
                ' upper-cased IBAN plus ")".
                If AssignedAndSet(mPonteEsercizioContoBancoPosta) AndAlso mPonteEsercizioContoBancoPosta.Id <> pVersamento.LinkContoEsercizio.Id Then
                    mDesAmministratore = mPonteEsercizioContoBancoPosta.LinkContoCondominio.LinkConto.IBAN
                    If mDesAmministratore <> "" Then mDesAmministratore = " (" & mDesAmministratore.ToUpper & ")"
                End If
            End If
            mRes.Testo7 &= mDesAmministratore

        End If

        'aggiungo le UI se stamparle è consentito
        If Not chkNascondiRiferimentiUI.Checked Then
            ' Units are gathered only when unit references are shown. cmdOK_Click later turns
            ' Oggetto2 into the Testo5 string when the receipt has no registration details.
            CType(mRes.Oggetto2, CPerCollection).AggiungiSottoCollezione(pVersamento.LinkRegistrazioneContabile.GetUnitàImmobiliari(), True, False, True, True)
        End If

        ' The amount accumulates across merged payments, and Testo2 is regenerated each time so
        ' the amount in words always matches the running total.
        mRes.Importo1 += pVersamento.Importo

        mRes.Testo2 = NumeroInLettere(FormattaValuta(mRes.Importo1, False, 0, " "), LanguageEnum.langItalian, EnumStringaImporto.AllLCase, True, False, 255, "/")

        mDesAmministratore = GetNumeroRicevuta(pVersamento)
        ' The Contains check keeps a receipt number from being appended twice when several merged
        ' payments produce the same text. Numbers are joined with commas.
        If Not mRes.Testo9.Contains(mDesAmministratore) Then mRes.Testo9 = Txt_ConcatenaStringa(mRes.Testo9, mDesAmministratore, ",", False)

        ' With the line-break option, each distinct causale goes on its own line under the heading
        ' "Causale versamento" in Testo12. Otherwise the causale is joined into Testo4 with " - ".
        If chkCausaleACapo.Checked Then
            If mRes.Testo12 = "" Then mRes.Testo12 = "Causale versamento"
            pVersamento.CalcolaDescrizioneSpesaPagamento(mDesAmministratore)
            mDesAmministratore = Txt_ConcatenaStringa(pVersamento.LinkRegistrazioneContabile.LinkEsercizio.NomeEsteso, mDesAmministratore, " - ", False)
            If Not mRes.Testo12.Contains(mDesAmministratore) Then mRes.Testo12 = Txt_ConcatenaStringa(mRes.Testo12, mDesAmministratore, vbCrLf, False)
        Else
            ' CalcolaDescrizioneSpesaPagamento overwrites mDesAmministratore with the payment's
            ' expense description, which is then prefixed with the fiscal year name.
            pVersamento.CalcolaDescrizioneSpesaPagamento(mDesAmministratore)
            'Bisogna essere sicuri che il tag <movimenti.testo4> " - " <esercizi.anno> sia vuoto altrimenti viene fuori
            ' - Spese pulizia scale
            'che è errato
            mDesAmministratore = Txt_ConcatenaStringa(pVersamento.LinkRegistrazioneContabile.LinkEsercizio.Nome, mDesAmministratore, " - ", False)
            If Not mRes.Testo4.Contains(mDesAmministratore) Then mRes.Testo4 = Txt_ConcatenaStringa(mRes.Testo4, mDesAmministratore, " - ", False)
        End If

        ' Testo6 mirrors Testo4 after every call, so it holds the accumulated causale.
        mRes.Testo6 = mRes.Testo4
        ' Registration details are copied only when the registration has exactly one payment.
        ' Testo12 is cleared because cmdOK_Click rebuilds it from the grouped details in Oggetto1.
        If chkDettagliRegistrazione.Checked AndAlso pVersamento.LinkRegistrazioneContabile.Pagamenti.Count = 1 Then
            CType(mRes.Oggetto1, CPerCollection).AggiungiCollezione(pVersamento.LinkRegistrazioneContabile.Dettagli)
            mRes.Testo12 = ""
        End If

        Return mRes

    End Function

    ''' <summary>
    ''' Takes the plain registration number when that option is on, otherwise the reference numbers
    ''' computed by the payment. In cumulative mode it is prefixed with the fiscal year name and
    ''' "/", so year name E1 and number 15 give "E1/15".
    ''' </summary>
    Public Function GetNumeroRicevuta(ByRef pPagamento As CRegistrazioneContabile_Pagamento) As String
        'determino il testo della ricevuta (numeri dei pagamenti separati dalle virgole con eventuale anno
        'se raggruppo in qualche modo
        GetNumeroRicevuta = ""
        If chkNumeroRiferimentoSemplice.Checked Then
            GetNumeroRicevuta = pPagamento.LinkRegistrazioneContabile.Numero
        Else
            pPagamento.CalcolaNumeriRiferimento(GetNumeroRicevuta)
        End If
        If chkRicevutaCumulativa.Checked Then GetNumeroRicevuta = pPagamento.LinkRegistrazioneContabile.LinkEsercizio.Nome & "/" & GetNumeroRicevuta
    End Function

    ''' <summary>
    ''' Joins the units with " - ". Each unit contributes its building, stair and interior code,
    ''' optionally preceded by its type's short description and a colon, and optionally followed by
    ''' cadastral data.
    ''' </summary>
    Public Function GetStringaUnitàImmobiliari(ByRef pCollUI As CPerCollection) As String
        'genero una stringa con le unità immobiliari
        Dim mUI As CUnitàImmobiliare, mRes As String = "", mAppoggio As String = ""
        For Each mUI In pCollUI
            If mRes <> "" Then mRes += " - "
            If chkIncludiDatiCatastaliUI.Checked AndAlso AssignedAndSet(mUI.LinkTipoUI) Then mRes = Txt_ConcatenaStringa(mRes, mUI.LinkTipoUI.DescrizioneBreve & ":", " ", False)
            ' CalcolaCodiceEdificioCodiceScalaInterno writes into mAppoggio, which is reused for
            ' every unit.
            mUI.CalcolaCodiceEdificioCodiceScalaInterno(mAppoggio)
            mRes = Txt_ConcatenaStringa(mRes, mAppoggio, " ", False)
            If chkIncludiDatiCatastaliUI.Checked Then
                mRes = Txt_ConcatenaStringa(mRes, mUI.GetStringaCatastale(Not GlobParametriComuniProgramma.ConcatenaInternoSubalterno, ""), " ", False)
            End If
        Next
        Return mRes
    End Function

    ''' <summary>
    ''' Sets pScelta.Testo to an optional installment description followed by stair code, interior
    ''' and formatted amount. The description is used only when pIncludiRiferimentoRata is True,
    ''' which GetQuoteDaStampare passes when not grouping by unit.
    ''' </summary>
    Public Sub CompletaScelta_DatoUI(ByRef pScelta As CScelta, ByRef pDettaglio As CRegistrazioneContabile_Dettaglio, ByVal pImportoParziale As Decimal, Optional ByVal pIncludiRiferimentoRata As Boolean = True)
        'funzione di comodo per completare una scelta relativa ad una UI
        Dim mDes As String = ""
        If pIncludiRiferimentoRata Then
            mDes = pDettaglio.Descrizione
            ' A leading "pigc - " is removed in any letter case; its 7 characters are cut, so
            ' "PIGC - Acconto" becomes "Acconto".
            If mDes.ToLower.StartsWith("pigc - ") Then mDes = mDes.Substring(7)
            ' When the detail has no description, the installment group code and installment
            ' number are used instead, as in "G1 - Rata n. 2".
            If mDes = "" AndAlso AssignedAndSet(pDettaglio.LinkGruppoRate) Then
                mDes = pDettaglio.LinkGruppoRate.Codice
                mDes &= " - Rata n. " & pDettaglio.NumeroRata
            End If
        End If
        pScelta.Testo = Txt_ConcatenaStringa(mDes, pDettaglio.LinkQuota.LinkUI.LinkScala.Codice & " - int." & pDettaglio.LinkQuota.LinkUI.Interno & ": " & FormattaValuta(pImportoParziale, True, 0, " "), " - ", False)
    End Sub

    ''' <summary>
    ''' Sets what the printed document is attached to. With exactly one distinct registration among
    ''' the payments, it attaches to that registration. Otherwise, with exactly one fiscal year, it
    ''' attaches to that year. In any other case the setting is left unchanged.
    ''' </summary>
    Public Sub AssegnaAllegaA(ByRef pPagamentiDaStampare As CPerCollection)
        'funzione di comodo
        Dim mColRegCon As New CPerCollection(GetType(CRegistrazioneContabile), Nothing, Nothing), mColEsercizi As New CPerCollection(GetType(CEsercizio), Nothing, Nothing)
        Dim mReg As CRegistrazioneContabile, mEs As CEsercizio
        Dim mPag As CRegistrazioneContabile_Pagamento

        For Each mPag In pPagamentiDaStampare
            ' Lookups by id keep each registration and fiscal year in the lists once, so the
            ' counts below are counts of distinct items.
            mReg = mColRegCon.TrovaIlPrimoDalValoreDelCampo("id", mPag.LinkRegistrazioneContabile.Id, False, "", False, "")
            If mReg Is Nothing Then mColRegCon.AggiungiNuovo(mPag.LinkRegistrazioneContabile, -1, Nothing, True, Nothing, True)
            mEs = mColEsercizi.TrovaIlPrimoDalValoreDelCampo("id", mPag.LinkRegistrazioneContabile.LinkEsercizio.Id, False, "", False, "")
            If mEs Is Nothing Then mColEsercizi.AggiungiNuovo(mPag.LinkRegistrazioneContabile.LinkEsercizio, -1, Nothing, True, Nothing, True)
        Next

        If mColRegCon.Count = 1 Then
            mOpzioniStampa.DatiAllegato.LinkAllegaA = mColRegCon.Item(0)
        ElseIf mColEsercizi.Count = 1 Then
            mOpzioniStampa.DatiAllegato.LinkAllegaA = mColEsercizi.Item(0)
        End If
    End Sub

    ''' <summary>
    ''' Groups consecutive details that share a key into CScelta entries, summing their amounts. It
    ''' also adds each detail's unit to oCollUI unless units are hidden. The key is the unit id when
    ''' pRaggruppaPerUI is True, otherwise the unit-due-date description plus the installment group
    ''' id. Only neighbours are compared, so callers sort the details first.
    ''' </summary>
    Public Function GetQuoteDaStampare(ByRef pCollDettagli As CPerCollection, ByRef oCollUI As CPerCollection, ByVal pRaggruppaPerUI As Boolean) As CPerCollection
        'funzione di comodo per raggruppare le quote
        Dim mDettaglio As CRegistrazioneContabile_Dettaglio = Nothing, mDescrizione As String = ""
        Dim mColScelte As New CPerCollection(GetType(CScelta), Nothing, Nothing), mScelta As CScelta = Nothing
        Dim mNumeroDettagli As Integer = pCollDettagli.Count, A As Integer
        Dim mImportoParziale As Decimal = 0, mUltimoDettaglio As CRegistrazioneContabile_Dettaglio = Nothing

        'effettuo il raggruppamento delle quote (in particolare delle UI)
        For A = 0 To mNumeroDettagli - 1
            mDettaglio = pCollDettagli(A)

            'alimento la collezione delle UI (se richiesto)
            If Not chkNascondiRiferimentiUI.Checked AndAlso oCollUI.TrovaIlPrimoDalValoreDelCampo("id", mDettaglio.LinkQuota.LinkUI.Id, False, "", False, "") Is Nothing Then oCollUI.AggiungiNuovo(mDettaglio.LinkQuota.LinkUI, -1, Nothing, True, Nothing, True)

            'alimento gli altri elementi (scelte)
            If pRaggruppaPerUI Then
                mDescrizione = CStr(mDettaglio.LinkQuota.LinkUI.Id)
            Else
                mDettaglio.CalcolaIdUIScadenzaDescrizione(mDescrizione)
                If AssignedAndSet(mDettaglio.LinkGruppoRate) Then mDescrizione &= "_" & CStr(mDettaglio.LinkGruppoRate.Id)
            End If
            ' A new group starts at the first detail or when the key changes. OrElse matters
            ' because mScelta is still Nothing when A is 0.
            If A = 0 OrElse mDescrizione <> mScelta.Chiave Then 'sono diversi, creo una nuova scelta
                If mScelta IsNot Nothing Then
                    'aggiungo il testo quali descrizione e rate
                    CompletaScelta_DatoUI(mScelta, mUltimoDettaglio, mImportoParziale, Not pRaggruppaPerUI)
                End If
                mImportoParziale = 0
                'se non c'è nessuna scelta con la descrizione che ho trovato la creo
                mScelta = mColScelte.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
                'inizializzo la scelta
                mScelta.Chiave = mDescrizione
                mUltimoDettaglio = mDettaglio
            End If
            ' The last detail closes its own group with its amount plus the running sum. In the
            ' example, K2 closes with 5 + 0 because the sum was reset when K2 started.
            If A = mNumeroDettagli - 1 Then '    Alla fine della ciclata completo l'ultima scelta (o quell'unica)
                CompletaScelta_DatoUI(mScelta, mDettaglio, mDettaglio.Importo + mImportoParziale, Not pRaggruppaPerUI)
            Else '                               per comodità totalizzo l'importo parziale se non è l'ultima iterazione
                mImportoParziale = mImportoParziale + mDettaglio.Importo
            End If
        Next

        Return mColScelte
    End Function

    ''' <summary>
    ''' Applies the options without saving them, then prints either through the chosen model or by
    ''' building the report data. Nothing happens if validation fails.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        'creo la collezione per fare le rotture di stampa
        Dim mRicevutaCumulativa As CCR_ModelloRicevutaIncasso
        Dim mListaIntestazioni As New List(Of CCR_Item1)

        If ApplicaOpzioni(False) Then
            'inserisco l'applicazione delle opzioni
            Dim mPerColl As CPerCollection
            Dim mPagamento As CRegistrazioneContabile_Pagamento
            Dim mCR_Item1 As CCR_Item1
            Dim mNumCopie As Integer
            Dim mI As Integer

            If optPersonalizzato.Checked Then
                'gestione modello personalizzato
                mRicevutaCumulativa = New CCR_ModelloRicevutaIncasso
                mPerColl = New CPerCollection(True, Me, MainDB)
                ' NumeroRighe of the model sets how many times each payment's item is added to the
                ' collection that is printed.
                mNumCopie = mModello.NumeroRighe

                ' Cancelling the printer dialog aborts before the cursor changes or anything is
                ' printed.
                If prnDialog.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub
                Cursor = Cursors.WaitCursor

                For Each mPagamento In mPagamenti
                    'carico la ricevuta
                    mRicevutaCumulativa = New CCR_ModelloRicevutaIncasso
                    ' Each payment gets its own CCR_ModelloRicevutaIncasso item, which is added
                    ' mNumCopie times.
                    mRicevutaCumulativa.Inizializza(mPagamento)
                    For mI = 1 To mNumCopie
                        mPerColl.AggiungiNuovo(mRicevutaCumulativa, -1, Nothing, True, Nothing, True)
                    Next
                Next
                ' The printer settings come from the dialog, whose Landscape flag was set from the
                ' model's orientation in cmbModello_SelectedIndexChanged.
                MainController.StampaModuloDaCollezione(mPerColl, mModello, prnDialog.PrinterSettings)
                Cursor = Cursors.Default
                Exit Sub
            Else
                Cursor = Cursors.WaitCursor

                'creo la collezione iniziale delle intestazioni
                Dim mListaPagamenti As New List(Of CCR_Item1)
                Dim mRicevute As New List(Of CCR_Item2)
                Dim mRicevutaCorr As CCR_Item2 = Nothing

                Dim mListaAmministratori As New List(Of CAmministratore), mAmm As CAmministratore
                Dim mIsAmmTrovato As Boolean, mPagamentoCorrente As CCR_Item1, mAnagrafica As CAnagrafica
                Dim mIndirizzo As CIndirizzo, mTMP As String = ""
                Dim mPagamentiDaCumulare As CPerCollection 'verrà impostato nel for each successivo

                ' In cumulative mode the payments come from the database query, so matching
                ' payments the user did not select also join the receipts. Otherwise only the
                ' selected payments are used.
                If chkRicevutaCumulativa.Checked Then
                    mPagamentiDaCumulare = GetPagamentiDaCumulare()
                Else
                    mPagamentiDaCumulare = mPagamenti
                End If

                'applico l'allega a per le ricevute
                AssegnaAllegaA(mPagamentiDaCumulare)

                ' mI numbers the payment lines. Each new CCR_Item1 and the receipt created with it
                ' share the same PosizioneN1, which pairs them.
                mI = 0
                For Each mPagamento In mPagamentiDaCumulare
                    mAnagrafica = mPagamento.LinkRegistrazioneContabile.LinkAnagraficaIncasso
                    ' Reset for each payment so that, outside cumulative mode, every payment
                    ' always creates a new line and receipt.
                    mPagamentoCorrente = Nothing
                    If chkRicevutaCumulativa.Checked Then
                        'verifico se è già esistente un pagamento con le caratteristiche richieste
                        mIsAmmTrovato = False
                        ' An existing line is reused only when payer, payment date, administrator,
                        ' condominium and bank account all match. With the equal-barcode option
                        ' on, the barcode must match as well.
                        For Each mPagamentoCorrente In mListaPagamenti
                            If mPagamentoCorrente.Tipo1 = mAnagrafica.Id AndAlso mPagamentoCorrente.Data1 = mPagamento.Data AndAlso _
                                mPagamentoCorrente.Id2 = mPagamento.LinkRegistrazioneContabile.LinkEsercizio.LinkAmministratore.Id AndAlso mPagamentoCorrente.Id3 = mPagamento.LinkEsercizio.LinkCondominio.Id AndAlso _
                                mPagamentoCorrente.Tipo1 = mPagamento.LinkRegistrazioneContabile.LinkAnagraficaIncasso.Id AndAlso mPagamentoCorrente.Intero1 = mPagamento.LinkContoEsercizio.LinkContoCondominio.LinkConto.Id Then
                                If Not chkSoloBarCodeUguale.Checked OrElse mPagamentoCorrente.Testo16 = mPagamento.LinkRegistrazioneContabile.Barcode Then
                                    mIsAmmTrovato = True
                                    Exit For
                                End If
                            End If
                        Next
                        ' After a loop without a match, For Each leaves the variable on the last
                        ' element, so it is cleared here to force a new line.
                        If Not mIsAmmTrovato Then mPagamentoCorrente = Nothing
                    End If

                    If mPagamentoCorrente Is Nothing Then

                        mIsAmmTrovato = False
                        ' Headers are collected once per condominium and administrator pair,
                        ' whatever the number of payments.
                        For Each mCR_Item1 In mListaIntestazioni
                            If mCR_Item1.Id1 = mPagamento.LinkEsercizio.LinkCondominio.Id AndAlso mCR_Item1.Id2 = mPagamento.LinkRegistrazioneContabile.LinkEsercizio.LinkAmministratore.Id Then
                                mIsAmmTrovato = True
                                Exit For
                            End If
                        Next

                        If Not mIsAmmTrovato Then mListaIntestazioni.Add(CR_InizializzaIntestazione(mOpzioniStampa, mPagamento.LinkEsercizio.LinkCondominio, mPagamento.LinkRegistrazioneContabile.LinkEsercizio.LinkAmministratore, Nothing, False, Nothing))

                        'creo la pagamento
                        mPagamentoCorrente = New CCR_Item1
                        mI += 1
                        mPagamentoCorrente.PosizioneN1 = mI
                        mPagamentoCorrente.Id1 = mPagamento.Id
                        mPagamentoCorrente.Tipo1 = mPagamento.LinkRegistrazioneContabile.LinkAnagraficaIncasso.Id

                        ' Testo1 below is the addressee block: optional title, a line break, the
                        ' business name, a line break, then the postal address.
                        mPagamentoCorrente.IntestazionePostSang = CR_CreaIntestazioneDocumentoMuldialogo(mAnagrafica, Nothing, Nothing, Nothing, Nothing, False, Nothing)
                        mPagamentoCorrente.Data1 = mPagamento.Data
                        mPagamentoCorrente.Testo16 = mPagamento.LinkRegistrazioneContabile.Barcode
                        mIndirizzo = mAnagrafica.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale)
                        mTMP = ""
                        If AssignedAndSet(mAnagrafica.LinkTitolo) Then mTMP = mAnagrafica.LinkTitolo.Descrizione
                        mTMP &= vbCrLf & mAnagrafica.RagioneSociale & vbCrLf & mIndirizzo.StringaIndirizzo(True, False, False)
                        mPagamentoCorrente.Testo1 = mTMP
                        mPagamentoCorrente.Id3 = mPagamento.LinkEsercizio.LinkCondominio.Id
                        mPagamentoCorrente.Intero1 = mPagamento.LinkContoEsercizio.LinkContoCondominio.LinkConto.Id
                        mAmm = mPagamento.LinkRegistrazioneContabile.LinkEsercizio.LinkAmministratore
                        mPagamentoCorrente.Id2 = mAmm.Id
                        'se non esiste ancora creo un nuovo amministratore
                        If Not mListaAmministratori.Contains(mAmm) Then mListaAmministratori.Add(mAmm)
                        mListaPagamenti.Add(mPagamentoCorrente)

                        'creo la ricevuta principale per il pagamento appena creato
                        mRicevutaCorr = InizializzaRicevuta(mPagamento, mI, Nothing, 0)
                        'aggiungo la ricevuta in coda alla collezione
                        mRicevute.Add(mRicevutaCorr)

                    Else
                        'accodo eventuali piccole modifiche
                        InizializzaRicevuta(mPagamento, mRicevutaCorr.PosizioneN1, mRicevute, mPagamentoCorrente.Id1)
                    End If
                    'gestisco i riferimenti ai pagamenti
                    'faccio un controllo x evitare doppioni
                    mTMP = GetNumeroRicevuta(mPagamento)
                    ' The line collects distinct receipt numbers, a running amount, and that
                    ' amount in words, in the same way as the receipt items.
                    If Not mPagamentoCorrente.Testo3.Contains(mTMP) Then mPagamentoCorrente.Testo3 = Txt_ConcatenaStringa(mPagamentoCorrente.Testo3, mTMP, ",", False)
                    mPagamentoCorrente.Importo1 += mPagamento.Importo
                    mPagamentoCorrente.Testo2 = NumeroInLettere(FormattaValuta(mPagamentoCorrente.Importo1, False, 0, " "), LanguageEnum.langItalian, EnumStringaImporto.AllLCase, True, False, 255, "/")
                Next

                'riordino le scelte prima di comporre le stringhe
                'riporto in descrizione i vari aggregati
                Dim mOrdinamento As New CPerElementItemComparer("Calc_IdUIScadenzaDescrizione", System.Windows.Forms.SortOrder.Ascending, eCPerElementCompareType.Testo, True)
                Dim mWrk As CPerCollection
                Dim mQPDaStampare As CPerCollection
                Dim mCollUI As CPerCollection

                For Each mRicevutaCorr In mRicevute
                    mCollUI = New CPerCollection(GetType(CUnitàImmobiliare), Nothing, Nothing)

                    If COLL_IsNotEmpty(mRicevutaCorr.Oggetto1) Then
                        mWrk = CType(mRicevutaCorr.Oggetto1, CPerCollection)
                        mWrk.Sort(mOrdinamento)
                        mTMP = ""

                        ' A first pass groups by unit and due date. If that yields more than 8
                        ' entries, the details are grouped again by unit alone to shorten the
                        ' causale text.
                        mQPDaStampare = GetQuoteDaStampare(mWrk, mCollUI, False)

                        If mQPDaStampare.Count > 8 Then
                            'raggruppo
                            mCollUI.Clear()
                            mQPDaStampare = GetQuoteDaStampare(mWrk, mCollUI, True)
                        End If

                        mTMP = ""
                        For Each mScelta As CScelta In mQPDaStampare
                            mTMP = Txt_ConcatenaStringa(mTMP, mScelta.Testo, vbCrLf, False)
                        Next
                        ' Testo12 becomes one line per grouped entry, replacing any causale set by
                        ' InizializzaRicevuta.
                        mRicevutaCorr.Testo12 = mTMP
                    Else
                        ' Without registration details, the units come from those collected in
                        ' Oggetto2 by InizializzaRicevuta.
                        mCollUI = CType(mRicevutaCorr.Oggetto2, CPerCollection)
                    End If
                    If mCollUI.Count > 0 Then mRicevutaCorr.Testo5 = GetStringaUnitàImmobiliari(mCollUI)

                Next 'For Each mRicevutaCorr In mRicevute

                'qui sono alla fine e posso stampare
                If mListaPagamenti.Count = 0 Then
                    MSMsgBox("Nessun versamento da stampare", Nothing, MsgBoxStyle.Exclamation, Nothing)
                Else
                    'popolo i sottoreport
                    mReport.Database.Tables("MasterPrj_CCR_Item1").SetDataSource(mListaPagamenti)

                    Dim mListaFirme As List(Of CCR_Immagine) = CR_ImpostaFirme(mListaAmministratori, eDimensioneFirmaAmministratore.Grande, False, False, False, 0, 0)
                    mReport.OpenSubreport("rptSR_FirmaAmministratore.rpt").Database.Tables("immagini").SetDataSource(mListaFirme)
                    mReport.OpenSubreport("rptSR_FirmaAmministratore.rpt - 01").Database.Tables("immagini").SetDataSource(mListaFirme)
                    mReport.OpenSubreport("rptSR_FirmaAmministratore.rpt  - lettera").Database.Tables("immagini").SetDataSource(mListaFirme)
                    mReport.OpenSubreport("rptSR_FirmaAmministratore.rpt  - lettera 2").Database.Tables("immagini").SetDataSource(mListaFirme)

                    mReport.OpenSubreport("rptIntestazione.rpt - lettera").Database.Tables("intestazioni").SetDataSource(mListaIntestazioni)
                    mReport.OpenSubreport("rptIntestazione.rpt - lettera 2").Database.Tables("intestazioni").SetDataSource(mListaIntestazioni)
                    mReport.OpenSubreport("rptIntestazione 1.rpt").Database.Tables("intestazioni").SetDataSource(mListaIntestazioni)
                    mReport.OpenSubreport("rptIntestazione 2.rpt").Database.Tables("intestazioni").SetDataSource(mListaIntestazioni)

                    mReport.OpenSubreport("rptSR_RicevutaVersamento.rpt").Database.Tables("MasterPrj_CCR_Item1").SetDataSource(mRicevute)
                    mReport.OpenSubreport("rptSR_RicevutaVersamento.rpt - 01").Database.Tables("MasterPrj_CCR_Item1").SetDataSource(mRicevute)
                    mReport.OpenSubreport("rptSR_RicevutaVersamento.rpt - lettera").Database.Tables("MasterPrj_CCR_Item1").SetDataSource(mRicevute)

                    CR_AggiornaBoxObject(mReport, "boxNumeroRicevuta", False, Nothing, False)

                    'copio le opzioni nella reportDocument
                    mOpzioniStampa.ApplicaAlReport(mReport, eLingua.Italiano)
                    'faccio vedere il report
                    Dim mviewer As New frmCRViewer
                    mviewer.MostraReport(mReport, mOpzioniStampa)
                End If
                Me.Cursor = Cursors.Default
                ' In immediate-print mode the form closes itself once the report has been handed
                ' to the viewer.
                If mStampaImmediata Then
                    Annulla()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Validates, then writes every check box into the options under the names Mostra reads back.
    ''' The result is saved to the database only when pSalvaNelDB is True. Returns False if
    ''' validation fails or saving does not return srOk.
    ''' </summary>
    Public Function ApplicaOpzioni(ByVal pSalvaNelDB As Boolean) As Boolean
        'qui setto le opzioni nella collezione delle opzioni
        Dim mPar As CParametroSistema

        If Validazione() Then
            'come prima cosa gestisco il parametro dettagli registrazione che modifica il font
            mPar = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_DimensioneCarattereTesto12", True, 12, False)
            ' The registration-details option shrinks the Testo12 font from 12 to 9, making room
            ' for the longer grouped causale text.
            If chkDettagliRegistrazione.Checked Then mPar.ValoreStringa = 9 Else mPar.ValoreStringa = 12

            mPar = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_NumeroRiferimentoSemplice", True, "", True)
            mPar.ValoreStringa = chkNumeroRiferimentoSemplice.Checked

            mPar = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_IncludiLettera", True, "", True)
            mPar.ValoreStringa = chkLetteraAccompagnamento.Checked

            mPar = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_Modello", True, "", True)
            If Not Assigned(mModello) Then
                mPar.ValoreStringa = 0
            Else
                mPar.ValoreStringa = mModello.Id
            End If

            mPar = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_AumentaSpazioCausale", True, "", True)
            mPar.ValoreStringa = chkAumentaSpazioCausale.Checked

            mPar = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_StampaImmediata", True, False, False)
            ' This one is stored through ValoreBooleano, unlike the others, and Mostra does not
            ' read it back.
            mPar.ValoreBooleano = mStampaImmediata

            mPar = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_IncludiDatiCC", True, "", True)
            mPar.ValoreStringa = chkIncludiDatiCC.Checked

            mPar = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_CopiaSingola", True, "", True)
            mPar.ValoreStringa = chkSingolaCopia.Checked

            mPar = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_StampaDiSeguito", True, "", True)
            mPar.ValoreStringa = chkStampaDiSeguito.Checked

            mPar = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_MostraNumeroRicevuta", True, "", True)
            mPar.ValoreStringa = chkStampaNumeroRicevuta.Checked

            mPar = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_ImportoTestualeGrassetto", True, "", True)
            mPar.ValoreStringa = chkImportoTestualeGrassetto.Checked

            mPar = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_MeseEsteso", True, "", True)
            mPar.ValoreStringa = chkMeseEsteso.Checked

            mPar = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_CausaleACapo", True, "", True)
            mPar.ValoreStringa = chkCausaleACapo.Checked

            mPar = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_NascondiRiferimentiUI", True, "", True)
            mPar.ValoreStringa = chkNascondiRiferimentiUI.Checked

            mPar = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_NumeroCCInveceDiIBAN", True, "", True)
            mPar.ValoreStringa = chkNumeroCCInveceDiIBAN.Checked
            mPar = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_NascondiLblDettagli", True, "", False)
            ' p_NascondiLblDettagli follows the IsMinoVan flag of the installation rather than a
            ' check box.
            mPar.ValoreStringa = CBool(MainInstaller.AnagraficaStudio.IsMinoVan)

            mPar = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_DettagliRegistrazione", True, "", True)
            mPar.ValoreStringa = chkDettagliRegistrazione.Checked

            mPar = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_BarCodeUguale", True, "", True)
            mPar.ValoreStringa = chkSoloBarCodeUguale.Checked

            mPar = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_RicevutaCumulativa", True, "", True)
            mPar.ValoreStringa = chkRicevutaCumulativa.Checked

            mPar = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_NascondiBarCode", True, "", True)
            mPar.ValoreStringa = chkNascondiBarCode.Checked

            'salvo nel database
            If pSalvaNelDB Then
                Dim mRes As SqlRisultato
                ' The message tells the user whether saving succeeded, and the return value
                ' reports the same outcome to the caller.
                mRes = mOpzioniStampa.Persisti(True, False, False, Nothing, False, True, True)
                If mRes <> SqlRisultato.srOk Then
                    MSMsgBox("Errore durante il salvataggio dei dati, operazione annullata", Me, MsgBoxStyle.Exclamation, Nothing)
                Else
                    MSMsgBox("Opzioni di stampa memorizzate correttamente", Me, MsgBoxStyle.Information, Nothing)
                End If
                Return (mRes = SqlRisultato.srOk)
            Else
                Return True
            End If
        Else
            Return False
        End If

    End Function

    Public Sub Annulla()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Cancel and Escape both close the form without applying or saving the options.
    ''' </summary>
    Private Sub cmdAnnulla_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAnnulla.Click
        Annulla()
    End Sub

    Private Sub cmdSalva_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSalva.Click
        ApplicaOpzioni(True)
    End Sub

    ''' <summary>
    ''' Opens the general print options on the same options object, so changes made there are
    ''' carried by mOpzioniStampa.
    ''' </summary>
    Private Sub cmdImpostazioniGenerali_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdImpostazioniGenerali.Click
        Dim mFrmOpzioniStampaGenerali As New frmOpzioniStampaGenerali
        mFrmOpzioniStampaGenerali.MostraOpzioniStampaGenerali(CType(Me, Form), mOpzioniStampa, MsTopPanel.Titolo, MsTopPanel.SottoTitolo)
    End Sub

    Private Sub frmStampeRicevutaVersamento_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Annulla()
    End Sub

    Private Sub frmStampeRicevutaVersamento_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    End Sub

    Private Sub cmbModello_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbModello.SelectedIndexChanged
        ' mModello follows the combo and becomes Nothing when the selected item maps to no model.
        mModello = CType(MainController.TrovaCaller(cmbModello.SelectedItem), CModelloStampa)

        If Assigned(mModello) Then
            prnDialog.PrinterSettings.DefaultPageSettings.Landscape = Not mModello.OrientamentoVerticale
            ' Choosing a model switches to the personalized option, which through its
            ' CheckedChanged handler disables the options that do not apply to it.
            If cmbModello.SelectedIndex <> -1 And Not optPersonalizzato.Checked Then optPersonalizzato.Checked = True
        End If
    End Sub

    Private Sub optStandard_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optStandard.CheckedChanged
    End Sub

    Private Sub optStandard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optStandard.Click
        Me.AbilitaStatoTipoRicevuta()
    End Sub

    ''' <summary>
    ''' In standard mode the combo is disabled and cleared, so no model stays selected.
    ''' </summary>
    Public Sub AbilitaStatoTipoRicevuta()
        Dim mOptStandard As Boolean
        mOptStandard = optStandard.Checked

        cmbModello.Enabled = Not mOptStandard
        If mOptStandard Then cmbModello.SelectedIndex = -1
    End Sub

    Private Sub optPersonalizzato_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optPersonalizzato.Click
        AbilitaStatoTipoRicevuta()
        ' With exactly one model available, choosing the personalized option selects that model
        ' automatically.
        If optPersonalizzato.Checked And cmbModello.Items.Count = 1 Then
            cmbModello.SelectedIndex = 0
        End If
    End Sub

    Private Sub frmOS_RicevutaVersamento_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Immediate-print mode runs the OK path as soon as the form is first displayed, since
        ' Mostra is still blocked in ShowDialog.
        If mStampaImmediata Then cmdOK.PerformClick()
    End Sub

    Private Sub optPersonalizzato_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optPersonalizzato.CheckedChanged
        Dim mAbil As Boolean

        mAbil = Not optPersonalizzato.Checked
        chkLetteraAccompagnamento.Enabled = mAbil
        chkNumeroRiferimentoSemplice.Enabled = mAbil
        chkRicevutaCumulativa.Enabled = mAbil
    End Sub

    Private Sub chkNascondiRiferimentiUI_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkNascondiRiferimentiUI.CheckedChanged
        Me.AggiornaStatoCausaleRiferimentiUI()
    End Sub

    Private Sub ChkCausaleACapo_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkCausaleACapo.CheckedChanged
        Me.AggiornaStatoCausaleRiferimentiUI()
    End Sub

    Private Sub ChkDettagliRegistrazione_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkDettagliRegistrazione.CheckedChanged
        Me.AggiornaStatoCausaleRiferimentiUI()
    End Sub

    ''' <summary>
    ''' Returns incasso payments whose date, payer and condominium each appear among the selected
    ''' payments, ordered by date. Each filter is an independent set, so a payment matches when its
    ''' date is any selected date, its payer any selected payer and its condominium any selected
    ''' condominium, not necessarily from the same selected payment. It runs only after Validazione
    ''' has ensured at least one payment, so every list is non-empty.
    ''' </summary>
    Public Function GetPagamentiDaCumulare() As CPerCollection
        'funzione di utilità
        Dim mPagamento As CRegistrazioneContabile_Pagamento
        Dim mQry As String, mOR As String, mAppoggio As String
        Dim mCTR As CCatalogo
        Dim mCodAnagrafica As New List(Of Integer), mCodCondominio As New List(Of Integer)
        mCTR = CType(MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", eTipoRegistrazioneContabile.eTRC_Incasso, False, "", False, ""), CCatalogo)
        mQry = "Select registrazionicontabilipagamenti.id"
        mQry &= " from registrazionicontabilipagamenti,"
        mQry &= " registrazionicontabili,"
        mQry &= " esercizi"
        mQry &= " Where"
        mQry &= " (registrazionicontabilipagamenti.id_registrazione_contabile = registrazionicontabili.id)"
        mQry &= " And (registrazionicontabili.id_tipo = " & mCTR.Id & ")"
        mQry &= " And (registrazionicontabili.id_esercizio = esercizi.id)"

        'creo le condizioni dei filtri
        mOR = ""
        For Each mPagamento In mPagamenti
            mAppoggio = "(registrazionicontabilipagamenti.data = " & MainDB.SqlDate(mPagamento.Data) & ")"
            ' Each distinct date is added once to the OR list of date conditions.
            If Not mOR.Contains(mAppoggio) Then
                mOR = Txt_ConcatenaStringa(mOR, "(registrazionicontabilipagamenti.data = " & MainDB.SqlDate(mPagamento.Data) & ")", " or ", False)
            End If
            If Not mCodAnagrafica.Contains(mPagamento.LinkRegistrazioneContabile.LinkAnagraficaIncasso.Id) Then mCodAnagrafica.Add(mPagamento.LinkRegistrazioneContabile.LinkAnagraficaIncasso.Id)
            If Not mCodCondominio.Contains(mPagamento.LinkRegistrazioneContabile.LinkEsercizio.LinkCondominio.Id) Then mCodCondominio.Add(mPagamento.LinkRegistrazioneContabile.LinkEsercizio.LinkCondominio.Id)
        Next

        mQry &= " And (" & mOR & ")"
        mQry &= " And (registrazionicontabili.id_anagrafica in (" & ListOf_CreaStringaSeparata(mCodAnagrafica, ",") & "))"
        mQry &= " And (esercizi.id_condominio in (" & ListOf_CreaStringaSeparata(mCodCondominio, ",") & "))"

        GetPagamentiDaCumulare = New CPerCollection(GetType(CRegistrazioneContabile_Pagamento), Nothing, Nothing)
        ' The built query is used as an id subquery, so the collection loads complete payment
        ' objects for the matching ids.
        GetPagamentiDaCumulare.ListaCondizioni.AggiungiFiltro("", "id", " In ", "(" & mQry & ")", "", True, " AND ", "", "", Nothing, Nothing)
        GetPagamentiDaCumulare.ListaOrdinamenti.Add("registrazionicontabilipagamenti.data")
        GetPagamentiDaCumulare.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
    End Function

    ''' <summary>
    ''' With the covering letter on, single-copy printing is disabled and unchecked. The
    ''' chkSingolaCopia handler then disables and clears chkStampaDiSeguito as well.
    ''' </summary>
    Private Sub ChkLetteraAccompagnamento_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkLetteraAccompagnamento.CheckedChanged
        Dim mAtt As Boolean
        mAtt = chkLetteraAccompagnamento.Checked
        chkSingolaCopia.Enabled = Not mAtt
        If mAtt Then chkSingolaCopia.Checked = False

    End Sub

    Private Sub chkRicevutaCumulativa_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRicevutaCumulativa.CheckedChanged
        'controllo la licenza
        If chkRicevutaCumulativa.Checked AndAlso Not MainGestoreServizi.GetLicenzaGeCo.GetPostazioneAttuale.PuòUsareQuestaFunzione(2020, True, "RICEVUTA: CUMULA VERSAMENTI", False) Then
            chkRicevutaCumulativa.Checked = False
            Exit Sub
        End If
        Dim mAbil As Boolean
        mAbil = chkRicevutaCumulativa.Checked
        chkSoloBarCodeUguale.Enabled = mAbil
        If Not mAbil Then chkSoloBarCodeUguale.Checked = False
    End Sub

    ''' <summary>
    ''' Printing one after another is possible only for single copies, so unchecking single copy
    ''' also clears it.
    ''' </summary>
    Private Sub chkSingolaCopia_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkSingolaCopia.CheckedChanged
        Dim mAbil As Boolean
        mAbil = chkSingolaCopia.Checked
        chkStampaDiSeguito.Enabled = mAbil
        If Not mAbil Then chkStampaDiSeguito.Checked = False
    End Sub

    Private Sub chkAumentaSpazioCausale_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkAumentaSpazioCausale.CheckedChanged
        Me.AggiornaStatoCausaleRiferimentiUI()
    End Sub

    ''' <summary>
    ''' Registration details and causale on new lines are allowed only when units are hidden and
    ''' extra causale space is off. Cadastral data is allowed only when units are shown, and extra
    ''' causale space only when neither details nor new-line causale is checked. Unchecking a box
    ''' here raises its own handler, which calls this method again. For example, with units hidden
    ''' and extra space off, checking details disables and clears the extra-space option.
    ''' </summary>
    Public Sub AggiornaStatoCausaleRiferimentiUI()
        Dim mAttivo As Boolean, mAttivo2 As Boolean

        mAttivo = chkNascondiRiferimentiUI.Checked
        mAttivo2 = chkAumentaSpazioCausale.Checked

        chkDettagliRegistrazione.Enabled = (mAttivo AndAlso Not mAttivo2)
        chkCausaleACapo.Enabled = (mAttivo AndAlso Not mAttivo2)

        chkIncludiDatiCatastaliUI.Enabled = Not mAttivo
        If Not chkIncludiDatiCatastaliUI.Enabled Then chkIncludiDatiCatastaliUI.Checked = False
        If Not chkDettagliRegistrazione.Enabled Then chkDettagliRegistrazione.Checked = False
        If Not chkCausaleACapo.Enabled Then chkCausaleACapo.Checked = False

        chkAumentaSpazioCausale.Enabled = (chkDettagliRegistrazione.Checked = False AndAlso chkCausaleACapo.Checked = False)
        If Not chkAumentaSpazioCausale.Enabled Then chkAumentaSpazioCausale.Checked = False

    End Sub

End Class
