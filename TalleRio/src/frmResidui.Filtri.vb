' Drives the filter controls and row actions of the form that lists outstanding balances
' (residui). Most filter checkboxes and grouping options call CaricaLvw or ImpostaGruppiLvwElenco,
' and the display options call RefreshLvwElenco or ApplicaFormatoLvwElenco. The bulk actions all
' start from mResidui.Residui.Selezionati: a staged payment order, removal of unconfirmed
' payments, and a DURC request. Each of these actions goes through modal dialogs and can be
' cancelled at each one. Context menu actions work on mResiduo, the current row, and do nothing
' when it is Nothing. Two pairs of checkboxes are kept mutually exclusive by handlers that disable
' and clear the opposite box.
Imports Dylog.Zendesk4.DAL
Imports Dylog.Zendesk4.Model

Partial Public Class frmResidui
  Inherits System.Windows.Forms.Form

#Region "Dichiarazioni"

  ''' <summary>
  ''' Holds the filter state, such as LinkAmministratore, and the Residui list whose Selezionati
  ''' subset feeds every bulk action below.
  ''' </summary>
  Private mResidui As CResidui
  ''' <summary>
  ''' The single row the context menu handlers act on; each of those handlers checks it for Nothing
  ''' before using it.
  ''' </summary>
  Private mResiduo As CResiduo

  Friend WithEvents txtCondominio As MSControls.MSTextBox
  Friend WithEvents chkSelezioneMultipla As MSControls.MsCheckBox
  Friend WithEvents pnlCondominio As System.Windows.Forms.Panel
  Friend WithEvents chkTuttiCondomini As MSControls.MsCheckBox
  Friend WithEvents cmbEsercizi As MSControls.MSComboBox
  ''' <summary>
  ''' Kept mutually exclusive with chkEscludiCertificazioneStraordinaria by AggiornaStatoFiltriCLPC.
  ''' </summary>
  Friend WithEvents chkCertificazioneStraordinaria As MSControls.MsCheckBox
  Friend WithEvents cmdAmministratore As MSControls.MSButton
  Friend WithEvents lblAmministratore As System.Windows.Forms.Label
  Friend WithEvents cmdAnnullaAmministratore As MSControls.MSButton
  ''' <summary>
  ''' The Tag of this column holds the name of the field it displays, switched by AssegnaCampoCC
  ''' between the IBAN and the account number.
  ''' </summary>
  Friend WithEvents colCC As System.Windows.Forms.ColumnHeader
  Friend WithEvents chkMostraIBAN As MSControls.MsCheckBox
  ''' <summary>
  ''' chkMostraEccezioni and chkDurc are kept mutually exclusive by their CheckedChanged handlers:
  ''' checking one disables the other, and unchecking one clears the other.
  ''' </summary>
  Friend WithEvents chkMostraEccezioni As MSControls.MsCheckBox
  Friend WithEvents chkDurc As MSControls.MsCheckBox
  Friend WithEvents chkEscludiCertificazioneStraordinaria As MSControls.MsCheckBox

#End Region

#Region "Funzioni Classe Private"

  ''' <summary>
  ''' The work is done on Click, while the CheckedChanged twin of this box is empty.
  ''' </summary>
  Private Sub chkSpese_Click(ByVal sender As Object, ByVal e As EventArgs)
    CaricaLvw()
  End Sub

  Private Sub chkRitenute_Click(ByVal sender As Object, ByVal e As EventArgs)
    CaricaLvw()
  End Sub

  Private Sub optRaggruppaPerEsercizio_CheckedChanged(sender As Object, e As EventArgs)

  End Sub

  Private Sub optRaggruppaPerEsercizio_Click(sender As Object, e As EventArgs)
    ImpostaGruppiLvwElenco()
  End Sub

  Private Sub optNessunGruppo_CheckedChanged(sender As Object, e As EventArgs)

  End Sub

  Private Sub optNessunGruppo_Click(sender As Object, e As EventArgs)
    ImpostaGruppiLvwElenco()
  End Sub


  ''' <summary>
  ''' Ticking "all condominiums" disables the condominium panel and empties its text, so no leftover
  ''' name remains behind a disabled panel; the list is reloaded in both states.
  ''' </summary>
  Private Sub chkTuttiCondomini_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
    Dim pAbilitato As Boolean

    pAbilitato = Not chkTuttiCondomini.Checked
    pnlCondominio.Enabled = pAbilitato
    If pAbilitato = False Then
      txtCondominio.Text = ""
    End If
    CaricaLvw()
  End Sub

  Private Sub chkAltreRegistrazioni_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
    CaricaLvw()
  End Sub


  ''' <summary>
  ''' Maps the selected combo item back to its CEsercizio through TrovaCaller and hands it to
  ''' AssegnaEsercizio; after cmdAnnullaEsercizi the index is -1 and SelectedItem is Nothing.
  ''' </summary>
  Private Sub cmbEsercizi_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
    AssegnaEsercizio(DirectCast(MainController().TrovaCaller(cmbEsercizi.SelectedItem), CEsercizio))
  End Sub

  Private Sub cmdAnnullaEsercizi_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
    ' Clearing works only through SelectedIndexChanged, which fires only when the index actually
    ' changes, so clicking this when nothing is selected does nothing.
    cmbEsercizi.SelectedIndex = -1
  End Sub

  Private Sub chkSpese_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)

  End Sub


  Private Sub chkAttivi_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
    CaricaLvw()
  End Sub


  ''' <summary>
  ''' Builds a payment order in three modal stages: amounts per registration, then bank accounts per
  ''' condominium year, then a CPagamentiMultipli editor. Cancelling any stage stops without
  ''' creating anything.
  ''' </summary>
  Private Sub cmdOrdiniDiPagamento_Click(ByVal sender As Object, ByVal e As EventArgs)
    Dim pResiduo As CResiduo
    Dim pCollAppoggio As CPerCollection
    Dim pCollAssocImporti As CPerCollection
    Dim pCollAssociazioniContiEsercizi As CPerCollection
    Dim pAssoc As CAssociaRegistrazioneAdImporto
    Dim pAssocPag As CAssociaContoAEsercizio

    Dim pPonte As CPonteEsercizioConto

    Dim pEsercizio As CEsercizio
    Dim pEsercizioCoerente As CEsercizio
    Dim pCondominio As CCondominio
    Dim pFlagOK As Boolean
    Dim pFlagUgualmente As Boolean
    Dim pTestoMessaggio As String
    Dim pTestoTemp As String

    ' With no selection the user is warned and multi-select is switched on, so rows can be picked
    ' before retrying.
    If mResidui.Residui.Selezionati.Count = 0 Then
      FunzioniGlobali.MSMsgBox("Selezionare i residui da includere nell'ordine di bonifico", , MsgBoxStyle.Exclamation)
      chkSelezioneMultipla.Checked = True
      Exit Sub
    End If

    'VERIFICA ECCEZIONI
    pFlagOK = VerificaEccezioni(mResidui.Residui.Selezionati)
    ' Everything below runs only when the exception check for the selected rows passes; otherwise
    ' the handler ends with no further message of its own.
    If pFlagOK Then
      Dim pFlagCS As Boolean
      Dim pFlagAS As Boolean
      Dim pFlagNE As Boolean
      Dim pImportoPagare As Decimal

      'istanzio i vari flag utilizzati per "catalogare" le diverse tipologie di messaggi di errore da veicolare
      pFlagCS = False
      ' The flags collect warnings: CS for extraordinary certification expenses, AS for rows
      ' already settled or fully covered by pending payments, NE for negative amounts.
      pFlagAS = False
      pFlagNE = False

      pCollAssocImporti = New CPerCollection(GetType(CAssociaRegistrazioneAdImporto))
      For Each pResiduo In mResidui.Residui.Selezionati
        'ripresa valore residuo di registrazione da condizioni presenti
        pImportoPagare = pResiduo.Saldo - pResiduo.DaConfermare
        ' The amount still to pay is Saldo minus DaConfermare. For example, 1000 and 400 give 600,
        ' which is added. 500 and 500 give 0, which sets AS and skips the row. 100 and 300 give
        ' -200, which sets NE but is still added.
        If pImportoPagare <> 0 Then
          If pImportoPagare < 0 Then pFlagNE = True

          pAssoc = DirectCast(pCollAssocImporti.AggiungiNuovo, CAssociaRegistrazioneAdImporto) 'crea automaticamente elemento collezione
          ' Setting the registration link before the amount ties the association to its
          ' registration.
          pAssoc.LinkRegistrazioneContabile = pResiduo.LinkRegistrazioneContabile  'cosi facendo carica in automatico tutto il collegato ...
          pAssoc.Importo = pImportoPagare

          If pAssoc.Importo <> 0 Then
            ' Or accumulates the flag, so a single certified registration among many raises the
            ' warning.
            pFlagCS = pFlagCS Or pResiduo.LinkRegistrazioneContabile.CertificazioneStraordinaria
          End If

        Else
          pFlagAS = True
        End If
      Next

      'verifico se non ci sono scelte da proporre e informo adeguatamente l'utente
      If pCollAssocImporti.Count = 0 Then
        ' An empty collection means every selected row had nothing left to pay, so there is
        ' nothing to offer.
        FunzioniGlobali.MSMsgBox("Queste registrazioni sono già state saldate / esistono già pagamenti in scadenza", , MsgBoxStyle.Exclamation)
        Exit Sub
      End If

      ' Warnings are appended with blank-line separators, and the question is only asked if at
      ' least one flag was raised.
      pTestoMessaggio = ""

      'visualizzare eventuali avvisi
      If pFlagCS Then
        pTestoMessaggio = Txt_ConcatenaStringa(pTestoMessaggio, "- sono state selezionate spese relative a ""Certificazione dei Lavori sulle Parti Comuni Condominiali: ", _
                                               ControlChars.NewLine & ControlChars.NewLine, False)

        pTestoMessaggio = pTestoMessaggio & "per questo genere di spese non sarà possibile generare il file per il bonifico telematico"

      End If

      If pFlagAS Then
        pTestoMessaggio = Txt_ConcatenaStringa(pTestoMessaggio, "- alcune spese risultano già saldate o con sufficienti pagamenti in attesa di conferma e non saranno incluse tra quelle selezionate", _
                                               ControlChars.NewLine & ControlChars.NewLine, False)
      End If
      If pFlagNE Then
        pTestoTemp = "- sono presenti importi negativi" & ControlChars.NewLine
        pTestoTemp = pTestoTemp & "(N.B. per generare i bonifici telematici è necessario accorpare questi ""importi negativi"" con pagamenti di importo superiore)"

        pTestoMessaggio = Txt_ConcatenaStringa(pTestoMessaggio, pTestoTemp, ControlChars.NewLine & ControlChars.NewLine, False)
      End If

      If pTestoMessaggio <> "" Then
        pTestoMessaggio = "Verifica spese selezionate" & ControlChars.NewLine & ControlChars.NewLine & pTestoMessaggio
        pTestoMessaggio = Txt_ConcatenaStringa(pTestoMessaggio, "Si desidera proseguire ugualmente?", ControlChars.NewLine & ControlChars.NewLine, False)
        ' DefaultButton2 makes No the default, so pressing Enter cancels. Any answer other than
        ' Yes exits.
        pFlagUgualmente = MSMsgBox(pTestoMessaggio, , MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.Yes
        If pFlagUgualmente = False Then Exit Sub
      End If

      'apri collezione di associazioni registrazione importo
      MainController.CreaForm(pCollAssocImporti, Me, Nothing, Nothing, Nothing, Nothing, Me, False, True, False)
      ' The first modal form edits the amount associations; the next stage continues only on OK.
      If MainController.LastModalResult = DialogResult.OK Then

        'per ogni associazione registrazione importo cerca l'elenco di righe esercizio del condominio e filtra per quelle senza conto (massimo una per condominio)

        pCollAssociazioniContiEsercizi = New CPerCollection(GetType(CAssociaContoAEsercizio))
        'per ogni residuo selezionato
        For Each pResiduo In mResidui.Residui.Selezionati

          'verifichiamo la presenza in collezione degli associati a pagare
          Dim pAssociato As Boolean = False
          ' The second pass loops over all selected residues again, including rows that were
          ' skipped above for a zero amount.
          pCondominio = pResiduo.LinkRegistrazioneContabile.LinkEsercizio.LinkCondominio

          pEsercizio = pResiduo.LinkRegistrazioneContabile.LinkEsercizio
          ' Finds the year that applies to today for the registration's year. Its
          ' Id_Esercizio_Registrazione is used to add at most one account association per
          ' registration year.
          pEsercizioCoerente = FunzioniEStampeBralaTix.ESERCIZIO_GetCoerente(pEsercizio, Today.Date)
          ' When an applicable year exists, a row is added only if no entry yet has this
          ' registration year's Id. Three residues in the same year therefore give one entry. When
          ' no applicable year is found, an entry is always added.
          If AssignedAndSet(pEsercizioCoerente) = True Then
            pAssociato = Not Assigned(pCollAssociazioniContiEsercizi.TrovaIlPrimoDalValoreDelCampo("Id_Esercizio_Registrazione", pEsercizio.Id))
          Else
            pAssociato = True
          End If

          If pAssociato Then

            ' LinkEsercizio receives the applicable year, while LinkEsercizioRegistrazione keeps
            ' the registration's own year, which the duplicate lookup above searches on.
            pAssocPag = DirectCast(pCollAssociazioniContiEsercizi.AggiungiNuovo, CAssociaContoAEsercizio)     'crea automaticamente elemento collezione
            pAssocPag.LinkCondominio = pCondominio
            pAssocPag.LinkEsercizio = pEsercizioCoerente
            pAssocPag.LinkEsercizioRegistrazione = pEsercizio

          End If


        Next

        'completamento elementi pagamento (ove possibile)
        For Each pAssocPag In pCollAssociazioniContiEsercizi

          ' Loads the choice list behind the Id_Conto_da_Usare field only while it is still in the
          ' new state, so it is never loaded twice.
          pCollAppoggio = DirectCast(pAssocPag.getCampo("Id_Conto_da_Usare"), CPerField).ScegliDaCollection
          If pCollAppoggio.State = PerState.psNuovo Then
            pCollAppoggio.Carica()
          End If

          ' Pre-fills the chosen account with the year's default postal bank link when one exists;
          ' otherwise the user must pick one in the next form.
          pPonte = pAssocPag.LinkEsercizio.GetPonteEsercizioContoPredefinito_BancaPosta()
          If AssignedAndSet(pPonte) = True Then
            pAssocPag.LinkContoScelto = pPonte
          End If

        Next

        'richiama collezione per eventuale integrazione da parte utente (se tutto OK torna un minimo di elementi da gestire)
        MainController.CreaForm(pCollAssociazioniContiEsercizi, Me, Nothing, Nothing, Nothing, Nothing, Me, False, True, False)
        ' On OK, both association collections are handed to CPagamentiMultipli, which is edited
        ' modally; the list is then reloaded.
        If MainController.LastModalResult = DialogResult.OK Then

          Dim pPagamento As CPagamentiMultipli
          pPagamento = New CPagamentiMultipli
          pPagamento.AssociazioniContiEsercizi = pCollAssociazioniContiEsercizi
          pPagamento.AssociazioniRegistrazioniImporti = pCollAssocImporti

          pPagamento.RichiamaModificaModale()
          CaricaLvw()
        End If
      End If
    End If

  End Sub


  Private Sub optRaggruppaPerTipo_CheckedChanged(sender As Object, e As EventArgs)

  End Sub

  Private Sub optRaggruppaPerTipo_Click(sender As Object, e As EventArgs)
    ImpostaGruppiLvwElenco()
  End Sub


  Private Sub chkIgnoraResiduo_CheckedChanged(sender As Object, e As EventArgs)

  End Sub

  Private Sub chkIgnoraResiduo_Click(sender As Object, e As EventArgs)
    CaricaLvw()
  End Sub

  Private Sub chkCertificazioneStraordinaria_CheckedChanged(sender As Object, e As EventArgs)

  End Sub

  ''' <summary>
  ''' Updates the exclusive pair before reloading, so the list is never filtered by both "only" and
  ''' "exclude" at once.
  ''' </summary>
  Private Sub chkCertificazioneStraordinaria_Click(sender As Object, e As EventArgs)
    AggiornaStatoFiltriCLPC()
    CaricaLvw()
  End Sub

  Private Sub MsPanel6_Paint(sender As Object, e As PaintEventArgs)

  End Sub

#End Region

#Region "Gestione Amministratori"

  Private Sub cmdAmministratore_Click(sender As Object, e As EventArgs)
    Dim pAmministratore As CAmministratore

    ' The picker is anchored to the button. A Nothing result, such as a cancelled pick, leaves the
    ' current administrator unchanged.
    pAmministratore = FunzioniEStampeBralaTix.SelezionaAmministratore(Me, cmdAmministratore)

    If Assigned(pAmministratore) Then
      AssegnaAmministratore(pAmministratore)
    End If
    pAmministratore = Nothing
  End Sub

  Private Sub lblAmministratore_TextChanged(sender As Object, e As EventArgs)
    ' This is the single reload point for administrator changes, since AssegnaAmministratore only
    ' sets the label. If the new administrator has the same name as the old one, the text does not
    ' change, so neither the reload nor this update happens.
    cmdAnnullaAmministratore.Enabled = (lblAmministratore.Text <> "")
    CaricaLvw()
  End Sub

  Private Sub cmdAnnullaAmministratore_Click(sender As Object, e As EventArgs)
    AssegnaAmministratore(Nothing)
  End Sub

  ''' <summary>
  ''' Stores the administrator in the filter object first, then mirrors its company name into the
  ''' label, whose TextChanged event starts the reload. Passing Nothing clears the filter.
  ''' </summary>
  Public Sub AssegnaAmministratore(pAmministratore As CAmministratore)
    mResidui.LinkAmministratore = pAmministratore
    If Not Assigned(mResidui.LinkAmministratore) Then
      lblAmministratore.Text = ""
    Else
      lblAmministratore.Text = mResidui.LinkAmministratore.LinkAnagrafica.RagioneSociale
    End If
  End Sub

#End Region

#Region "Gestione Eccezioni"


  ''' <summary>
  ''' Gathers the exceptions linked to the given residues, skipping unassigned ones, and asks the
  ''' exception manager to check them under the supplier payment type. The messages it fills stay in
  ''' a local list and are then discarded. The result is the manager's verdict, and the manager is
  ''' called even when no exception was gathered.
  ''' </summary>
  Public Function VerificaEccezioni(ByRef pColl As CPerCollection) As Boolean
    Dim pResiduo As CResiduo
    Dim pEccezione As CEccezione
    Dim pCollEccezioni As CPerCollection
    Dim pCollMessaggi As List(Of CMessaggio)
    Dim pFlag As Boolean

    pCollMessaggi = New List(Of CMessaggio)
    pCollEccezioni = New CPerCollection(GetType(CEccezione))
    For Each pResiduo In pColl
      pEccezione = pResiduo.LinkEccezione
      If AssignedAndSet(pEccezione) = True Then
        pCollEccezioni.AggiungiNuovo(pEccezione)
      End If
    Next

    pFlag = FunzioniEStampeBralaTix.MainGestoreEccezioni.VerificaEccezioni(FunzioniEStampeBralaTix.MainGestoreEccezioni.GetCatalogoTipo(eEccezioniTipo.PagamentoFornitore), pCollEccezioni, pCollMessaggi)
    Return pFlag
  End Function

#End Region

#Region "Gestione Codici Conto"

    ''' <summary>
    ''' The Tag carries the field name read by the column, so the list is refreshed to show the
    ''' other field without a reload.
    ''' </summary>
    Public Sub AssegnaCampoCC()
        'imposto il testo da mostrare nell'intestazione della colonna + il campo da cui prendere i dati 
        If chkMostraIBAN.Checked Then
            colCC.Tag = "Calc_IBANContoCorrenteFattura" 'assegno come ID il campo
            colCC.Text = "IBAN"
        Else
            colCC.Tag = "Calc_NumeroContoCorrenteFattura"
            colCC.Text = "C/C"
        End If
        RefreshLvwElenco()
    End Sub

    Private Sub chkMostraIBAN_CheckedChanged(sender As Object, e As EventArgs)

    End Sub

    Private Sub chkMostraIBAN_Click(sender As Object, e As EventArgs)
        AssegnaCampoCC()
    End Sub

#End Region

#Region "Gestione Eccezioni GRAFICA"

    ''' <summary>
    ''' When chkMostraEccezioni is checked, chkDurc is disabled. When it is unchecked, chkDurc is
    ''' re-enabled and cleared, so the two can never both be on.
    ''' </summary>
    Private Sub chkNascondiEccezioni_CheckedChanged(sender As Object, e As EventArgs)
        Dim pFlag As Boolean
        pFlag = chkMostraEccezioni.Checked
        chkDurc.Enabled = Not pFlag
        If pFlag = False Then
            chkDurc.Checked = False
        End If
    End Sub

    Private Sub chkNascondiEccezioni_Click(sender As Object, e As EventArgs)
        ' Only the formatting is reapplied; the rows themselves are not reloaded.
        ApplicaFormatoLvwElenco()
    End Sub


#End Region

    ''' <summary>
    ''' Offers every unconfirmed payment of the selected residues as a choice, grouped by
    ''' "condominium - year". All choices start selected, and the payments the user keeps selected
    ''' are deleted.
    ''' </summary>
    Private Sub cmdEliminaPagamentiNonConfermati_Click(sender As Object, e As EventArgs)
        'dichiarazioni
        Dim pResiduo As CResiduo
        Dim pNumeroFattura As String = ""
        Dim pChiave1 As String
        Dim pCollScelte As CPerCollection
        Dim pScelta As CScelta
        Dim pPagamento As CRegistrazioneContabile_Pagamento
        Dim pTesto As String = ""
        Dim pScelte As CPerCollection

        'carico collezione di scelta da elenco visualizzato
        pCollScelte = New CPerCollection(GetType(CScelta))

        For Each pResiduo In mResidui.Residui.Selezionati
            ' This group key puts each condominium and year together in the choice list.
            pChiave1 = pResiduo.NomeCondominio & " - " & pResiduo.NomeEsercizioEsteso

            For Each pPagamento In pResiduo.LinkRegistrazioneContabile.Pagamenti

                If pPagamento.Confermato = False Then

                    pTesto = ""
                    'nuova scelta
                    pScelta = DirectCast(pCollScelte.AggiungiNuovo, CScelta)
                    'impostazione testo richiesta
                    pTesto = Txt_ConcatenaStringa(pTesto, FormattaData(pPagamento.DataScadenza, eTipoFormatoData.eFTD_ItalianoCorto), " ")
                    pTesto = Txt_ConcatenaStringa(pTesto, FormattaValuta(pPagamento.Importo, True), " ", False)

                    ' pNumeroFattura is reused as an output buffer for three values in turn: type
                    ' and number, then invoice date, then name. Each call overwrites it before it
                    ' is appended.
                    pResiduo.CalcolaTipoNumeroFattura(pNumeroFattura)
                    pTesto = Txt_ConcatenaStringa(pTesto, pNumeroFattura, " - ", False)
                    pResiduo.CalcolaDataFattura(pNumeroFattura)
                    ' The resulting text reads: due date, amount, " - " number, " del " invoice
                    ' date, " - " name, " - " registration description.
                    pTesto = Txt_ConcatenaStringa(pTesto, pNumeroFattura, " del ", False)
                    pResiduo.CalcolaNominativo(pNumeroFattura)
                    pTesto = Txt_ConcatenaStringa(pTesto, pNumeroFattura, " - ", False)
                    pTesto = Txt_ConcatenaStringa(pTesto, pResiduo.Registrazione_Descrizione, " - ", False)

                    pScelta.Testo = pTesto
                    'impostazione scelta
                    pScelta.LinkOggetto = pPagamento
                    ' LinkOggetto keeps the payment itself, so the choices the user confirms map
                    ' straight back to the records to delete.
                    pScelta.Gruppo = pChiave1
                End If
            Next
        Next


        ' When no selected row has an unconfirmed payment, the handler ends without any message.
        If pCollScelte.Count > 0 Then
            Dim pSorter As New CPerElementItemComparer("testo", SortOrder.Ascending, eCPerElementCompareType.Testo)
            ' Sorting by the composed text puts choices in due-date string order within the list
            ' before it is shown.
            pCollScelte.Sort(pSorter)
            pCollScelte.StatoDiRicerca = True
            pCollScelte.MultiSelezione = True
            pCollScelte.TipoScelta = FunzioniEStampeBralaTix.eTipoSceltaCollection.EliminaPagamentiNonConfermati
            pCollScelte.SetTuttiSelezionati(True, Me)

            'visulizzazione richiesta posizioni
            pScelte = pCollScelte.SceglineMolti(, , frmMain)
            ' Only the confirmed choices are turned into a payment collection for
            ' PAGAMENTI_Elimina; the list is then reloaded.
            If FunzioniEStampeBralaTix.COLL_IsNotEmpty(pScelte) Then
                Dim pCollPagamenti As CPerCollection
                pCollPagamenti = New CPerCollection(GetType(CRegistrazioneContabile_Pagamento))
                For Each pScelta In pScelte
                    pCollPagamenti.AggiungiNuovo(pScelta.LinkOggetto)
                Next
                FunzioniEStampeBralaTix.PAGAMENTI_Elimina(pCollPagamenti)
                CaricaLvw()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Builds DURC request choices from the selected residues whose condominium and supplier are
    ''' both in the include lists and whose DURC can be checked. Non_Definito skips rows whose DURC
    ''' date is today or later, and keeps those with no date or an earlier one. Non_Presente keeps
    ''' only rows with no date. Scaduto keeps any row that has a date. For example, with
    ''' Non_Definito, a DURC ending in five days is skipped and one that ended yesterday is offered.
    ''' The result is Nothing, after a warning, when nothing qualifies.
    ''' </summary>
    Public Function SelezionaSceltePerDURC(ByVal pStatoDUCR As eStatoDURC,
                                           ByRef pCondominiDaIncludere As CPerCollection,
                                           ByRef pFornitoriDaIncludere As CPerCollection,
                                           pTMAX As Boolean) As CPerCollection
        Dim pRadd As CResiduo
        Dim pColl As CPerCollection
        Dim pCollSceltaDURC As CPerCollection

        pCollSceltaDURC = New CPerCollection(GetType(CScelta))

        Dim pScelta As CScelta

        For Each pRadd In GetResiduiSelezionati(True)
            If pCondominiDaIncludere.TrovaIlPrimoDalValoreDelCampo("id", pRadd.LinkEsercizio.LinkCondominio.Id) IsNot Nothing AndAlso
            pFornitoriDaIncludere.TrovaIlPrimoDalValoreDelCampo("id", pRadd.LinkFornitore.Id) IsNot Nothing AndAlso
            pRadd.IsDURCVerificabile(True) Then
                If pStatoDUCR = eStatoDURC.Non_Definito Then
                    If pRadd.DataDURC <> Date.MinValue AndAlso
                    pRadd.DataDURC >= Today.Date Then
                        Continue For
                    End If
                    pScelta = FunzioniEStampeBralaTix.DURC_CreaScelta(pCollSceltaDURC, pRadd.LinkFornitore, pRadd.LinkEsercizio.LinkCondominio, pRadd.DataDURC, True, pTMAX)
                ElseIf (pStatoDUCR = eStatoDURC.Non_Presente AndAlso pRadd.DataDURC = Date.MinValue) _
          OrElse (pStatoDUCR = eStatoDURC.Scaduto AndAlso pRadd.DataDURC <> Date.MinValue) Then
                    pScelta = FunzioniEStampeBralaTix.DURC_CreaScelta(pCollSceltaDURC, pRadd.LinkFornitore, pRadd.LinkEsercizio.LinkCondominio, pRadd.DataDURC, True, pTMAX)
                End If
            End If
        Next

        If pCollSceltaDURC.Count = 0 Then
            FunzioniGlobali.MSMsgBox("Nessun fornitore soddisfa i requisiti per procedere con questa richiesta", , MsgBoxStyle.Exclamation)
            pColl = Nothing
        Else
            pColl = FunzioniEStampeBralaTix.DURC_Seleziona(pStatoDUCR, pCollSceltaDURC)
        End If
        ' The function returns through its own name.
        SelezionaSceltePerDURC = pColl         'visualizza solo sceglione multiplo di fornitore

    End Function

    ''' <summary>
    ''' Checks that this station may use the DURC service, then checks each DURC-verifiable residue.
    ''' The condominium must have a usable service, a fiscal representative and a valid tax code,
    ''' and the supplier must have a valid tax code. Every failure goes to the shared service log
    ''' without duplicates.
    ''' </summary>
    Private Sub cmdDurc_Click(sender As Object, e As EventArgs)
        Dim pGestore As CGestoreServizi
        Dim pDURC As CGestoreServizi_DURC
        Dim pCondominio As CCondominio
        Dim pCondomini As CPerCollection
        Dim pFornitori As CPerCollection
        Dim pServizio As CGestoreServizi_Secondario_Condominiale
        Dim pNomeServizio As String
        Dim pResiduo As CResiduo
        Dim pMsgBox As frmMessaggio
        Dim pMessaggio As CMessaggio
        Dim pTesto1 As String
        Dim pFlag As Boolean
        Dim pResidui As CPerCollection
        Dim pScelte As CPerCollection
        Dim pStatoDURC As eStatoDURC

        pGestore = MainGestoreServizi()
        If pGestore.PuòUsareServizioSuQuestaPostazione(True, "DURC", True, False, pCondominio,
                                                       True, "SERVIZIO RICHIESTA DURC") Then

            pDURC = DirectCast(FunzioniEStampeBralaTix.MainGestoreServizi.GetServizioPrincipale_Condominiale("DURC"), CGestoreServizi_DURC)
            pNomeServizio = "RICHIESTA DURC"
            pCondomini = New CPerCollection(GetType(CCondominio))
            pFornitori = New CPerCollection(GetType(CAnagrafica))

            ' The state stays Non_Definito, so the request covers both missing and expired DURCs.
            pStatoDURC = eStatoDURC.Non_Definito

            pResidui = GetResiduiSelezionati(True)
            If pResidui.Count = 0 Then
                FunzioniGlobali.MSMsgBox("Nessun fornitore selezionato...", , MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            ' The shared log is cleared here, so it holds only the problems from this run.
            FunzioniEStampeBralaTix.MainGestoreServizi.LOG.Clear()
            'verifico se il servizio risulta usabile
            For Each pResiduo In pResidui
                If pResiduo.IsDURCVerificabile(True) Then

                    pServizio = pDURC.GetServizioCondominio(pResiduo.LinkEsercizio.LinkCondominio)
                    If pServizio.IsUsabile(False, pNomeServizio) = False Then
                        'visualizzo motivazione messaa a livello di log
                        pMessaggio = FunzioniEStampeBralaTix.MainGestoreServizi.MostraLogStatoServizi_CreaMessaggioStato(pServizio, pNomeServizio, "    ", True)
                        If pMessaggio IsNot Nothing Then

                            ' LOG_TrovaElemento stops the same message from being logged twice
                            ' when several residues share a condominium or supplier.
                            If LOG_TrovaElemento(MainGestoreServizi.LOG, pMessaggio) Is Nothing Then
                                FunzioniEStampeBralaTix.MainGestoreServizi.LOG.Add(pMessaggio)
                            End If
                        End If

                    Else

                        'verifico presenza rappresentante fiscale (indispensabile)
                        If AssignedAndSet(pResiduo.LinkEsercizio.LinkCondominio.LinkRappresentanteFiscale) = False Then

                            'non attribuito rappremnte fiscale
                            pTesto1 = pResiduo.LinkEsercizio.LinkCondominio.Nome & " - C.F. " & pResiduo.LinkEsercizio.LinkCondominio.CodiceFiscale
                            pMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, pTesto1, "Non è stato indicato il rappresentante fiscale")
                            If LOG_TrovaElemento(MainGestoreServizi.LOG, pMessaggio) Is Nothing Then
                                FunzioniEStampeBralaTix.MainGestoreServizi.LOG.Add(pMessaggio)
                            End If

                        ElseIf FunzioniGlobali.ValidazionePartitaIVA(pResiduo.LinkEsercizio.LinkCondominio.CodiceFiscale) Then
                            If pCondomini.TrovaIlPrimoDalValoreDelCampo("id", pResiduo.LinkEsercizio.LinkCondominio.Id) Is Nothing Then
                                pCondomini.AggiungiNuovo(pResiduo.LinkEsercizio.LinkCondominio)
                            End If
                        Else
                            pTesto1 = pResiduo.LinkEsercizio.LinkCondominio.Nome & " - C.F. " & pResiduo.LinkEsercizio.LinkCondominio.CodiceFiscale
                            pMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, pTesto1, "C.F. condominio non valido")
                            If LOG_TrovaElemento(MainGestoreServizi.LOG, pMessaggio) Is Nothing Then
                                FunzioniEStampeBralaTix.MainGestoreServizi.LOG.Add(pMessaggio)
                            End If
                        End If

                        ' pTesto1 is reset because ValidazioneCodiceFiscale writes its reason for
                        ' failure into it. The supplier is checked even when its condominium was
                        ' rejected above.
                        pTesto1 = ""
                        pFlag = ValidazioneCodiceFiscale(pResiduo.LinkFornitore.GetCF_IVA_PerFiscali, True, pTesto1)
                        If pFlag = False Then
                            pTesto1 = Txt_ConcatenaStringa(pResiduo.LinkFornitore.RagioneSociale & " - C.F. " & pResiduo.LinkFornitore.GetCF_IVA_PerFiscali,
                                                                pTesto1, ": ")
                            pMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, pTesto1, "C.F. fornitore non valido")
                            If LOG_TrovaElemento(MainGestoreServizi.LOG, pMessaggio) Is Nothing Then
                                FunzioniEStampeBralaTix.MainGestoreServizi.LOG.Add(pMessaggio)
                            End If

                        Else
                            If pFornitori.TrovaIlPrimoDalValoreDelCampo("id", pResiduo.LinkFornitore.Id) Is Nothing Then
                                pFornitori.AggiungiNuovo(pResiduo.LinkFornitore)
                            End If
                        End If
                    End If
                End If

            Next

            ' Showing the log does not stop the flow, so valid pairs still go ahead after the user
            ' sees the problems.
            If FunzioniEStampeBralaTix.MainGestoreServizi.LOG.Count > 0 Then
                pMsgBox = New frmMessaggio
                pMsgBox.Carica(eTipoFrmMessaggio.Log, FunzioniEStampeBralaTix.MainGestoreServizi.LOG, pNomeServizio, , "Verifica attivazione servizio")
            End If

            'se non ci sono condomini e fornitori esco
            If pCondomini.Count > 0 AndAlso pFornitori.Count > 0 Then
                pScelte = SelezionaSceltePerDURC(pStatoDURC, pCondomini, pFornitori, False)
                If FunzioniEStampeBralaTix.COLL_IsNotEmpty(pScelte) Then
                    FunzioniEStampeBralaTix.DURC_InviaEmailRichiesta(pDURC, pStatoDURC, pScelte)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' The mirror of the chkMostraEccezioni handler: checking DURC disables the exceptions box, and
    ''' unchecking it re-enables that box and clears it.
    ''' </summary>
    Private Sub chkDurc_CheckedChanged(sender As Object, e As EventArgs)
        Dim pFlag As Boolean
        pFlag = chkDurc.Checked
        chkMostraEccezioni.Enabled = Not pFlag
        If pFlag = False Then
            chkMostraEccezioni.Checked = False
        End If
    End Sub

    Private Sub chkDurc_Click(sender As Object, e As EventArgs)
        ApplicaFormatoLvwElenco()
    End Sub

    Private Sub mnuSchedaFornitore_Click(sender As Object, e As EventArgs)
        Dim pAnagrafica As CAnagrafica
        If mResiduo IsNot Nothing Then
            pAnagrafica = mResiduo.LinkFornitore
            If AssignedAndSet(pAnagrafica) = True Then
                ' ForzaPersistenza is set before the modal edit of the current row's supplier.
                pAnagrafica.ForzaPersistenza = True
                pAnagrafica.RichiamaModificaModale()
            End If
        End If
    End Sub

    Private Sub cmdSincronizzaDURC_Click(sender As Object, e As EventArgs)

        ScaricaDURC()

    End Sub

    Private Sub chkEscludiCertificazioneStraordinaria_CheckedChanged(sender As Object, e As EventArgs)

    End Sub

    Private Sub chkEscludiCertificazioneStraordinaria_Click(sender As Object, e As EventArgs)
        AggiornaStatoFiltriCLPC()
        CaricaLvw()
    End Sub

    ''' <summary>
    ''' Keeps the two certification filters exclusive: each box is enabled only while the other is
    ''' unchecked, and a disabled box is unchecked. For example, ticking "exclude" disables and
    ''' clears "only", while "exclude" itself stays enabled.
    ''' </summary>
    Public Sub AggiornaStatoFiltriCLPC()
        chkCertificazioneStraordinaria.Enabled = Not chkEscludiCertificazioneStraordinaria.Checked
        chkEscludiCertificazioneStraordinaria.Enabled = Not chkCertificazioneStraordinaria.Checked
        If chkCertificazioneStraordinaria.Enabled = False Then chkCertificazioneStraordinaria.Checked = False
        If chkEscludiCertificazioneStraordinaria.Enabled = False Then chkEscludiCertificazioneStraordinaria.Checked = False
    End Sub

    ''' <summary>
    ''' Finds the attachment type whose Valore is "DURC" in the global catalogue and filters the
    ''' supplier's attachments by that type. It sorts them by Data_fine_Val in descending order, so
    ''' item 0 is the one with the latest end of validity, and opens it.
    ''' </summary>
    Private Sub mnuVisualizzaDURC_Click(sender As Object, e As EventArgs)
        Dim pAnagrafica As CAnagrafica
        Dim pCollAllegati As CPerCollection
        Dim pCollTipiAllegato As CPerCollection
        Dim pCatalogo As CCatalogo
        Dim pComparer As CPerElementItemComparer

        If mResiduo IsNot Nothing Then
            pAnagrafica = mResiduo.LinkFornitore

            If AssignedAndSet(pAnagrafica) = True Then

                'individuo il tipo allegato
                pCollTipiAllegato = MainDB.TrovaCollezioneGlobale("TipiAllegato")
                pCatalogo = DirectCast(pCollTipiAllegato.TrovaIlPrimoDalValoreDelCampo("Valore", "DURC"), CCatalogo)

                'cerco l'allegato specifico
                'se ne trovo di piu prendo quello piu recente
                pCollAllegati = pAnagrafica.Allegati.TrovaDalValoreDelCampo("Id_Tipo", pCatalogo.Id, , False)

                If pCollAllegati.Count > 0 Then
                    pComparer = New CPerElementItemComparer("Data_fine_Val", SortOrder.Descending, eCPerElementCompareType.Data)
                    pCollAllegati.Sort(pComparer)
                    pCollAllegati(0).RichiamaModifica()
                Else
                    FunzioniGlobali.MSMsgBox("Negli allegati di questo fornitore non è stato trovato nessun DURC", , MsgBoxStyle.Exclamation)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens an accounting register for the current row's condominium. The register is limited to
    ''' the accounts returned by GetCContiCorrenti with the postal bank/cash catalogue, starts from
    ''' today and has attachment checking on.
    ''' </summary>
    Private Sub mnuSaldoContoCorrenteCondominiale_Click(sender As Object, e As EventArgs)
        Dim pCondominio As CCondominio
        Dim pRegistroCont As CRegistroContabilità
        Dim pConto As CContoCorrente

        If mResiduo IsNot Nothing Then

            pCondominio = mResiduo.LinkRegistrazioneContabile.LinkEsercizio.LinkCondominio
            pRegistroCont = New CRegistroContabilità
            pRegistroCont.Condomini.AggiungiNuovo(pCondominio)
            For Each pConto In pCondominio.GetCContiCorrenti(True, FunzioniEStampeBralaTix.Catalogo_GetBancaPostaCassa(True))
                pRegistroCont.ContiCorrenti.AggiungiNuovo(pConto)
            Next

            pRegistroCont.VerificaAllegati = True
            pRegistroCont.DataInizio = Today.Date

            pRegistroCont.RichiamaModifica(Me, Me)
        End If

    End Sub

    Private Sub mnuLegendaDURC_Click(sender As Object, e As EventArgs)
        FunzioniEStampeBralaTix.DURC_MostraLegendaIcone()

    End Sub

End Class
