' Builds F24 payment forms from a set of withholdings to be paid, using the options a user sets on
' this element: payment date, grouping, confirmation and compensation. The modal edit first runs
' UtenteConfermaAssegnazioneConti, which fills fCollAssegnazioniConto with one current-account
' choice per registration exercise and shows it for confirmation. Only then does the base edit
' run, after which CreaF24 places each withholding as an erario row in an existing or new model in
' fModelliF24, keeping each model within MassimoNumeroRigheErario grouped rows. When
' UsaCompensazioni is set, credits per condominium are added as compensation rows and a summary
' log is shown. The models are then saved in one batch and, for confirmed forms, each erario row
' is linked to payments; the element itself is not saved, since Persisti only reports success.
Imports System.Collections.Generic
Imports System.Linq

Imports CFrameworkControls
Imports CFrameWorkGrid
Imports CustomElements

Public Class CCreaF24
  Inherits CVirtualElement

  ''' <summary>
  ''' Withholdings to be paid, the input to every creation step. They are loaded from the main
  ''' database on first read, with children loaded in delegated mode, unless a caller has already
  ''' assigned its own collection through the setter.
  ''' </summary>
  Private fCollRitenute As CPerCollection
  Public Property CollRitenuteDaVersare() As CPerCollection
    Get
      If fCollRitenute Is Nothing Then
        fCollRitenute = New CPerCollection(True, Me, FunzioniEStampeBralaTix.MainDB)
        fCollRitenute.CaricaElementi(GetType(CRitenutaDaVersare), "", False, TipoCaricamentoFigli.Delegato, Nothing)
      End If
      Return fCollRitenute
    End Get
    Set(value As CPerCollection)
      fCollRitenute = value
    End Set
  End Property

  ''' <summary>
  ''' One row per registration exercise, holding the chosen current account. It is built only by
  ''' UtenteConfermaAssegnazioneConti and read by ControllaIConti, VerificaPerCreazioneF24 and
  ''' CreaF24, so that method must have run before any of these.
  ''' </summary>
  Private fCollAssegnazioniConto As CPerCollection
  ''' <summary>
  ''' Filter whose value FiltraConti sets to a parenthesized list of condominium account ids.
  ''' </summary>
  Private fFiltroCondominio As CPerFiltro

  ''' <summary>
  ''' Output models, loaded on first read of ModelliF24. CreaF24 clears them through the property,
  ''' which also makes sure this field exists before the rest of CreaF24 uses it directly.
  ''' </summary>
  Private fModelliF24 As CPerCollection
  Public Property ModelliF24() As CPerCollection
    Get
      If Not Assigned(fModelliF24) Then
        fModelliF24 = New CPerCollection(True, Me, FunzioniEStampeBralaTix.MainDB)
        fModelliF24.CaricaElementi(GetType(CF24), "", False)
      End If
      Return fModelliF24
    End Get
    Set(value As CPerCollection)
      fModelliF24 = value
    End Set
  End Property


  ''' <summary>
  ''' Declares the stored option fields. The three catalog links take the name of the catalog
  ''' collection they choose from: model grouping, erario grouping and cumulative payment type.
  ''' </summary>
  Public Sub New()
    ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), , , False)
    ElencoCampi.CreaEAggiungiCampoLinker("ID_Filiale", PerFieldType.ftInteger, GetType(CFiliale))
    ElencoCampi.CreaEAggiungiCampo("Data_Versamento", PerFieldType.ftDateTime)
    ElencoCampi.CreaEAggiungiCampo("Stampa_Modelli", PerFieldType.ftBoolean, 0, False, True, True)
    ElencoCampi.CreaEAggiungiCampo("Mostra_Modelli", PerFieldType.ftBoolean, 0, False, True, True)
    ElencoCampi.CreaEAggiungiCampo("Crea_Subito_Flussi", PerFieldType.ftBoolean, 0, False, True, False)
    ElencoCampi.CreaEAggiungiCampo("Delega_Automatica", PerFieldType.ftBoolean, 0, False, True, True)
    ElencoCampi.CreaEAggiungiCampo("Confermati", PerFieldType.ftBoolean, 0, False, True, False)
    ElencoCampi.CreaEAggiungiCampoLinker("Id_Raggruppamento_F24", PerFieldType.ftInteger, GetType(CCatalogo), , , , , "RaggruppamentoCreazioneF24")
    ElencoCampi.CreaEAggiungiCampoLinker("Id_Raggruppamento_Erario", PerFieldType.ftInteger, GetType(CCatalogo), , , , , "RaggruppamentoCreazioneF24Erario")
    ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo_Versamento_Cumulativo", PerFieldType.ftInteger, GetType(CCatalogo), , , , , "F24_TipoVersamentoCumulativo")
    ElencoCampi.CreaEAggiungiCampo("Anno_Fiscale_6782", PerFieldType.ftInteger, 0, False, True, 0)

    ' Program parameters under "Creazione F24" act only when set. A false flag or a zero id leaves
    ' the default declared above, so a parameter can switch a default on but never off.
    If gProgrammaInizializzato Then
      Dim mParam As CParametroSistema
      mParam = FunzioniFrameWorkMS.GetParametroProgramma("Creazione F24", "DelegaAutomatica")
      If mParam.ValoreBooleano Then
        DefaultToField(mParam.ValoreBooleano, getCampo("Delega_Automatica"))
      End If
      mParam = FunzioniFrameWorkMS.GetParametroProgramma("Creazione F24", "StampaModelli")
      If mParam.ValoreBooleano Then
        DefaultToField(mParam.ValoreBooleano, getCampo("Stampa_Modelli"))
      End If
      mParam = FunzioniFrameWorkMS.GetParametroProgramma("Creazione F24", "ApriListaModelli")
      If mParam.ValoreBooleano Then
        DefaultToField(mParam.ValoreBooleano, getCampo("Mostra_Modelli"))
      End If
      mParam = FunzioniFrameWorkMS.GetParametroProgramma("Creazione F24", "CreaFlussoTelematico")
      If mParam.ValoreBooleano Then
        DefaultToField(mParam.ValoreBooleano, getCampo("Crea_Subito_Flussi"))
      End If
      mParam = FunzioniFrameWorkMS.GetParametroProgramma("Creazione F24", "RaggruppamentoCreazioneF24")
      If mParam.ValoreNumerico <> 0 Then
        ' The parameter holds a catalog Id, and the entry with that Id in the global collection of
        ' the same name becomes the default link.
        DefaultToField(CType(FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("RaggruppamentoCreazioneF24").TrovaIlPrimoDalValoreDelCampo("Id", mParam.ValoreNumerico), CCatalogo), getCampo("Id_Raggruppamento_F24"))
      End If
      mParam = FunzioniFrameWorkMS.GetParametroProgramma("Creazione F24", "RaggruppamentoCreazioneF24Erario")
      If mParam.ValoreNumerico <> 0 Then
        DefaultToField(CType(FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("RaggruppamentoCreazioneF24Erario").TrovaIlPrimoDalValoreDelCampo("Id", mParam.ValoreNumerico), CCatalogo), getCampo("Id_Raggruppamento_Erario"))
      End If

      ' Usa_Compensazioni is declared only inside this branch, so the field, and with it
      ' UsaCompensazioni, exists only on elements built after program initialization.
      ElencoCampi.CreaEAggiungiCampo("Usa_Compensazioni", PerFieldType.ftBoolean, 0, False, True, True)
    End If
  End Sub

  ''' <summary>
  ''' Returns 0 whatever the state of the element.
  ''' </summary>
  Public Function SuggerisciAnno6782() As Integer
    Return 0
  End Function

  ''' <summary>
  ''' Adds one log message per credit detail, grouped under the condominium label of its
  ''' compensation. The text starts as "&lt;credit description&gt; (anno &lt;year&gt; - tributo
  ''' &lt;short code&gt;): &lt;initial amount&gt;". Unless pSoloValoreIniziale is set, two more
  ''' lines joined by CR/LF follow: the amount placed in F24 and the amount remaining.
  ''' </summary>
  Public Sub AggiornaLogDatiCompensazioniConImporti(ByRef pLog As List(Of CMessaggio), ByRef pDatiCompensazioni As CPerCollection, pSoloValoreIniziale As Boolean)
    For Each mCompensazioneEsternaF24 As CCreaF24_Compensazioni In pDatiCompensazioni
      Dim mGruppoCondominio As String = mCompensazioneEsternaF24.GetGruppoLog_Condominio
      For Each mDettaglioF24 As CCreaF24_Compensazioni_Dettaglio In mCompensazioneEsternaF24.Dettagli
        Dim mElemento As New CMessaggio(Nothing, "", mGruppoCondominio)

        Dim mTesto As String = mDettaglioF24.GetDescrizioneCredito() & " (anno " & mDettaglioF24.Anno & " - tributo " & mDettaglioF24.LinkTributo.DescrizioneBreve & "): " & "" & FunzioniEStampeBralaTix.FormattaValuta(mDettaglioF24.ImportoIniziale, True)

        If Not pSoloValoreIniziale Then
          mTesto = Txt_ConcatenaStringa(mTesto, " - compensazione inserita in F24: " & "" & FunzioniEStampeBralaTix.FormattaValuta(mDettaglioF24.ImportoCompensato, True), vSeparatore:=vbCrLf)
          Dim mImporto As Decimal = mDettaglioF24.Residuo
          mTesto = Txt_ConcatenaStringa(mTesto, " - importo rimanente: " & "" & FunzioniEStampeBralaTix.FormattaValuta(mImporto, True), vSeparatore:=vbCrLf)
        End If
        mElemento.Testo = mTesto

        FunzioniEStampeBralaTix.LOG_AggiungiMessaggio(pLog, mElemento)
      Next
    Next
  End Sub

  ''' <summary>
  ''' Cumulative payment type that InizializzaErarioDaRitenutaDaVersare copies onto erario rows
  ''' whose tribute passes the fiscal threshold check.
  ''' </summary>
  Public Property LinkTipoVersamentoCumulativo As CCatalogo
    Get
      Return CType(getCampo("Id_Tipo_Versamento_Cumulativo"), CPerLinkField).LinkedElement
    End Get
    Set(ByVal value As CCatalogo)
      CType(getCampo("Id_Tipo_Versamento_Cumulativo"), CPerLinkField).LinkedElement = value
    End Set
  End Property

  ''' <summary>
  ''' Builds fCollAssegnazioniConto and shows it in a form where the user picks the current account
  ''' per exercise; returns True only when the form closes with OK. Work runs in two phases: first
  ''' collect the exercises, then preload the choice lists and default accounts. A progress window
  ''' appears only when a phase has more than 30 items.
  ''' </summary>
  Public Function UtenteConfermaAssegnazioneConti() As Boolean
    fCollAssegnazioniConto = New CPerCollection(True, Me, GestoreDb)
    fCollAssegnazioniConto.ClasseElementi = GetType(CAssociaContoAEsercizioxF24)
    Dim mCondominio As CCondominio
    Dim mEsercizio As CEsercizio
    Dim mEsercizioAttivo As CEsercizio
    Dim mCreaNuovo As Boolean
    Dim mCont As Integer = 0
    Dim mNumero As Integer = CollRitenuteDaVersare.Count

    Dim mProgresso As CProgressoOperazione = Nothing
    If mNumero > 30 Then
      mProgresso = New CProgressoOperazione
      mProgresso.Inizializza(True, 0, mNumero, 3)
    End If

    For Each mRitenutaDaVersare As CRitenutaDaVersare In CollRitenuteDaVersare
      mCont += 1
      If Not mProgresso Is Nothing Then mProgresso.Aggiorna(mCont, "Elaborazione ritenute da versare", "Elemento " & mCont & "/" & mNumero)

      mCreaNuovo = False
      ' The condominium is reached through the registration's exercise, whereas FiltraConti and
      ' GetCondomini_DaRitenuteDaVersare reach it through the invoice.
      mCondominio = mRitenutaDaVersare.LinkRegistrazioneRA.LinkEsercizio.LinkCondominio
      mEsercizio = mRitenutaDaVersare.LinkRegistrazioneRA.LinkEsercizio
      'verifica di esercizio coerente (potrei avere l'esercizio chiuso alla data del sistema e 
      'devo usare quello aperto
      mEsercizioAttivo = ESERCIZIO_GetCoerente(mEsercizio, Today.Date)

      ' With an active exercise, a row is created only the first time its registration exercise
      ' appears, so withholdings of the same exercise share one row. Without one, every such
      ' withholding gets its own row, holding whatever ESERCIZIO_GetCoerente returned.
      If AssignedAndSet(mEsercizioAttivo) Then
        mCreaNuovo = Not Assigned(fCollAssegnazioniConto.TrovaIlPrimoDalValoreDelCampo("Id_Esercizio_Registrazione", mEsercizio.Id))
      Else
        mCreaNuovo = True
      End If
      If mCreaNuovo Then
        Dim mAssociatore As CAssociaContoAEsercizioxF24 = CType(fCollAssegnazioniConto.AggiungiNuovo(), CAssociaContoAEsercizioxF24)
        mAssociatore.LinkCondominio = mCondominio
        mAssociatore.LinkEsercizio = mEsercizioAttivo
        mAssociatore.LinkEsercizioRegistrazione = mEsercizio
      End If
    Next
    If Not mProgresso Is Nothing Then
      mProgresso.Termina()
      mProgresso = Nothing
    End If

    ' The second phase works on the rows just built, and their count decides again whether
    ' progress is shown.
    mNumero = fCollAssegnazioniConto.Count
    mCont = 0
    If mNumero > 30 Then
      mProgresso = New CProgressoOperazione
      mProgresso.Inizializza(True, 0, mNumero, 4)
    End If
    Dim mCollToSort As CPerCollection

    For Each mAssociatore As CAssociaContoAEsercizioxF24 In fCollAssegnazioniConto
      mCont += 1
      If Not mProgresso Is Nothing Then mProgresso.Aggiorna(mCont, "Verifica conti correnti", "Elemento " & mCont & "/" & mNumero)
      ' The account field's choice list is loaded only while still new, so the grid combo already
      ' has its entries when the form opens.
      mCollToSort = CType(mAssociatore.getCampo("Id_Conto_da_Usare"), CPerField).ScegliDaCollection
      If mCollToSort.State = PerState.psNuovo Then
        mCollToSort.Carica()
      End If
      ' Preselects the active exercise's default F24 account, which the user can change in the
      ' form.
      mAssociatore.LinkContoScelto = mAssociatore.LinkEsercizio.LinkContoEsercizioPredefinitoF24
    Next

    If Not mProgresso Is Nothing Then
      mProgresso.Termina()
      mProgresso = Nothing
    End If

    ' ControllaIConti runs before the form accepts edits and blocks OK while any row lacks an
    ' account. It is detached after an OK result.
    fCollAssegnazioniConto.EventManager.OnVerificaDatiPrimaDiAccettareModifiche = AddressOf ControllaIConti

    FunzioniEStampeBralaTix.MainController.CreaForm(fCollAssegnazioniConto, Me, , , , , Me)

    ' The form result is read from the controller's LastModalResult after CreaForm returns.
    If FunzioniEStampeBralaTix.MainController.LastModalResult = DialogResult.OK Then
      fCollAssegnazioniConto.EventManager.OnVerificaDatiPrimaDiAccettareModifiche = Nothing
      Return True
    Else
      Return False
    End If


  End Function

  ''' <summary>
  ''' Validation handler for the assignment form. It stops at the first row with no account, selects
  ''' that row's grid cell, warns the user and returns False so the changes are not accepted. The
  ''' cell lookup takes the first active control bound to the field and casts it to a
  ''' DataGridViewComboBoxCell.
  ''' </summary>
  Public Function ControllaIConti(vSender As Object) As Boolean
    For Each mAssocia As CAssociaContoAEsercizioxF24 In fCollAssegnazioniConto
      If Not Assigned(CType(mAssocia.GetControlValue("id_Conto_da_usare", False), CPonteEsercizioConto)) Then
        'seleziono la riga
        CType(FunzioniEStampeBralaTix.MainController.TrovaControlliAttivi(mAssocia.getCampo("id_Conto_da_usare"))(0).ControlloGestito, DataGridViewComboBoxCell).Selected = True
        MSMsgBox("Il conto corrente per l'esercizio " & mAssocia.LinkCondominio.Nome & " -" & mAssocia.LinkEsercizio.CreaDescrizioneLunga(False) & " non è stato assegnato", Me, MsgBoxStyle.Exclamation)
        Return False
      End If
    Next
    Return True
  End Function

  ''' <summary>
  ''' Adds a new model to vColl and fills its header from the assignment row: condominium, account,
  ''' branch and confirmation flag. The branch is the chosen account's bank branch when
  ''' DelegaAutomatica is set, otherwise the branch on this element. Confirmed models take the
  ''' withholding's forced payment date; others take the date entered here. The result is returned
  ''' as Object, so callers cast it to CF24.
  ''' </summary>
  Private Function CreaNuovoF24(ByVal vRitenuta As CRitenutaDaVersare, ByVal vColl As CPerCollection, ByVal pAssociatore As CAssociaContoAEsercizioxF24) As Object
    Dim mF24 As CF24 = CType(vColl.AggiungiNuovo(), CF24)
    With mF24
      ' The condominium's fiscal representative becomes the model's administrator only when the
      ' "Fiscali" parameter is on.
      If GetParametroProgramma("Fiscali", "F24_IndirizzoAmministratore").ValoreBooleano Then
        .LinkAmministratore = pAssociatore.LinkCondominio.LinkRappresentanteFiscale
      End If
      .LinkCondominio = pAssociatore.LinkCondominio
      .LinkPonteCC = pAssociatore.LinkContoScelto.LinkContoCondominio
      If DelegaAutomatica Then
        .LinkFiliale = pAssociatore.LinkContoScelto.LinkContoCondominio.LinkConto.LinkFiliale
      Else
        .LinkFiliale = Me.LinkFiliale
      End If
      .Confermato = Me.Confermati
      If Me.Confermati Then
        .DataVersamento = vRitenuta.DataVersamentoForzata
      Else
        .DataVersamento = Me.DataVersamento
      End If
    End With
    Return mF24
  End Function

  ''' <summary>
  ''' Reads the validated control value, so an edit not yet stored still counts.
  ''' </summary>
  Public Property DataVersamento As Date
    Get
      Return CDate(getCampo("Data_Versamento").GetControlValueValido)
    End Get
    Set(value As Date)
      getCampo("Data_Versamento").AsDateTime = value
    End Set
  End Property

  ''' <summary>
  ''' Collects the distinct default F24 condominium accounts of the withholdings' exercises, skips
  ''' exercises without one, and writes their ids as the filter value.
  ''' </summary>
  Public Sub FiltraConti()
    Dim mColConti As New CPerCollection(True, Me, GestoreDb)
    For Each mRitenuta As CRitenutaDaVersare In CollRitenuteDaVersare
      Dim mConto As CPonteCondominioConto = mRitenuta.LinkFattura.LinkRegistrazioneContabile.LinkEsercizio.LinkContoCondPredefinitoF24
      If Assigned(mConto) Then
        If Not Assigned(mColConti.TrovaIlPrimoDalValoreDelCampo("id", mConto.Id)) Then
          mColConti.AggiungiNuovo(mConto)
        End If
      End If
    Next
    Dim mVal As String = mColConti.ListaValoriSeparati("Id")
    ' An empty id list becomes "(0)", so the filter value is always a non-empty parenthesized
    ' list.
    If mVal <> "" Then mVal = "(" & mVal & ")" Else mVal = "(0)"
    fFiltroCondominio.Valore = mVal
  End Sub

  ''' <summary>
  ''' Stores MsgBoxResult.Cancel in the form's Tag before closing, so code that reads the Tag after
  ''' the form closes sees a cancel.
  ''' </summary>
  Public Overrides Sub Annulla(ByVal vSender As Object)
    Dim mForm As Form = CType(vSender, Form)
    mForm.Tag = MsgBoxResult.Cancel
    mForm.Close()
  End Sub

  Public Function InizializzaRichiamaModifica() As Boolean
    If UtenteConfermaAssegnazioneConti() Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Order matters. The account dialog must succeed first because CreaF24 reads
  ''' fCollAssegnazioniConto; then the base modal edit of the options runs. Models are created only
  ''' if both succeed, and the result of CreaF24 becomes the result here.
  ''' </summary>
  Public Overrides Function RichiamaModificaModale(vSender As Object, vCallerObject As Object) As Boolean
    If InizializzaRichiamaModifica() Then
      If MyBase.RichiamaModificaModale(vSender, vCallerObject) Then
        Return CreaF24()
      End If
    End If
    Return False
  End Function

  ''' <summary>
  ''' Pre-check before creation. It lists suppliers whose registry lacks a withholding tribute code
  ''' and, when flows are to be created at once, accounts whose data are incomplete for the F24
  ''' flow. Each list drops repeated text. Any entry shows one warning covering both sections and
  ''' returns False, so CreaF24 stops before touching the models.
  ''' </summary>
  Private Function VerificaPerCreazioneF24() As Boolean
    Dim mNoTributoStr As String = ""
    Dim mNoContoStr As String = ""

    For Each mRitenuta As CRitenutaDaVersare In CollRitenuteDaVersare
      If Not AssignedAndSet(mRitenuta.LinkFattura.LinkAnagrafica.LinkCodiceRitenutaAcconto) Then
        Dim mDato As String = mRitenuta.LinkFattura.LinkAnagrafica.RagioneSociale & ": nessun codice tributo..."
        If Not mNoTributoStr.Contains(mDato) Then
          mNoTributoStr = Txt_ConcatenaStringa(mNoTributoStr, mRitenuta.LinkFattura.LinkAnagrafica.RagioneSociale & ": nessun codice tributo...", vSeparatore:=vbCrLf)
        End If
      End If
    Next
    Dim mRisultato As String = ""
    If mNoTributoStr <> "" Then
      mRisultato = Txt_ConcatenaStringa(mRisultato, "Fornitori da correggere:" & vbCrLf, vSeparatore:=vbCrLf) & mNoTributoStr
    End If

    mNoTributoStr = ""
    ' Account data matter only for the telematic flow, so accounts are checked only when
    ' CreaSubitoFlussi is set. The error detail is read from the second argument after the call.
    If CreaSubitoFlussi Then
      Dim mDettaglioErroreConto As String
      For Each mAssociazione As CAssociaContoAEsercizioxF24 In fCollAssegnazioniConto
        If Not mAssociazione.LinkContoScelto.LinkContoCondominio.LinkConto.DatiCompletiPerFlussoF24(False, mDettaglioErroreConto) Then
          ' The condominium-name prefix makes the same account error appear once per condominium,
          ' while repeats within one condominium are dropped by the Contains test.
          mDettaglioErroreConto = "Cond. " & mAssociazione.LinkCondominio.Nome & " - " & mDettaglioErroreConto
          If Not mNoContoStr.Contains(mDettaglioErroreConto) Then
            mNoContoStr = Txt_ConcatenaStringa(mNoContoStr, mDettaglioErroreConto, vSeparatore:=vbCrLf)
          End If
        End If
      Next
    End If
    If mNoContoStr <> "" Then
      mRisultato = Txt_ConcatenaStringa(mRisultato, "C/C da correggere:" & vbCrLf, vSeparatore:=vbCrLf & vbCrLf) & mNoContoStr
    End If


    If mRisultato <> "" Then
      MSMsgBox(mRisultato, vIcona:=MsgBoxStyle.Exclamation)
      Return False
    End If
    Return True
  End Function

  ''' <summary>
  ''' verifica che il modulo sia stato compilato con almeno i campi obbligatori
  ''' </summary>
  Friend Overrides Function CheckDati(ByVal vFermaSuErrore As Boolean, ByVal vSender As Object) As Boolean
    ' Runs the base mandatory-field check first and calls VerificaElemento only if it passes, so
    ' no date questions are asked while required fields are missing.
    Dim mRes As Boolean
    mRes = MyBase.CheckDati(vFermaSuErrore, vSender)
    If mRes Then
      mRes = VerificaElemento(vSender)
    End If
    Return mRes
  End Function

  ''' <summary>
  ''' Rules beyond the base check. A missing date needs a Yes to continue. A holiday date needs an
  ''' explicit Yes, with No as the default button. A missing date is refused outright when flows are
  ''' to be created at once, even after a Yes to the first question. With compensations on, the 770
  ''' fiscal year must be non-zero.
  ''' </summary>
  Public Overrides Function VerificaElemento(vSender As Object) As Boolean

    If Not MyBase.VerificaElemento(vSender) Then
      Return False
    End If

    If DataVersamento = Nothing Then
      If MSMsgBox("Si desidera creare i modelli F24 senza indicare la data di versamento?", vIcona:=MsgBoxStyle.Question Or MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
        Return False
      End If
    Else
      If DATA_IsFestiva(DataVersamento) Then
        If MSMsgBox("La data indicata per il versamento è festiva, si desidera proseguire ugualmente?", vIcona:=MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) <> MsgBoxResult.Yes Then
          Return False
        End If
      End If
    End If

    If DataVersamento = Nothing AndAlso CreaSubitoFlussi Then
      MSMsgBox("Per poter creare i file telematici è necessario indicare la data di versamento...", vIcona:=MsgBoxStyle.Exclamation)
      Return False
    End If

    If UsaCompensazioni Then
      If AnnoFiscale6782 = 0 Then
        MSMsgBox("Indicare l'anno fiscale dell'ultimo modello 770...", vIcona:=MsgBoxStyle.Exclamation)
        Return False
      End If
    End If

    Return True
  End Function

  ''' <summary>
  ''' Reports success without writing anything: the options are not stored, and CreaF24 saves the
  ''' models instead.
  ''' </summary>
  Public Overrides Function Persisti(vAncheFigli As Boolean, vLog As Boolean, Optional vNoTrans As Boolean = False, Optional vSender As Object = Nothing, Optional vOptimisticLock As Boolean = False, Optional vRefreshControls As Boolean = True, Optional pCaricaCache As Boolean = True) As SqlRisultato
    Return SqlRisultato.srOk
  End Function

  ''' <summary>
  ''' Grouping that decides how withholdings share a model in CreaF24. With "FATT" or "FORN" the
  ''' search goes by supplier; with any other value it goes by condominium account.
  ''' </summary>
  Public Property LinkRaggruppamentoCreazioneModello As CCatalogo
    Get
      Return CType(getCampo("Id_Raggruppamento_F24"), CPerLinkField).LinkedElement
    End Get
    Set(value As CCatalogo)
      CType(getCampo("Id_Raggruppamento_F24"), CPerLinkField).LinkedElement = value
    End Set
  End Property

  ''' <summary>
  ''' Grouping passed to GetStringaGruppo to build the Gruppo of each withholding erario row.
  ''' </summary>
  Public Property LinkRaggruppamentoCreazioneErario As CCatalogo
    Get
      Return CType(getCampo("Id_Raggruppamento_Erario"), CPerLinkField).LinkedElement
    End Get
    Set(value As CCatalogo)
      CType(getCampo("Id_Raggruppamento_Erario"), CPerLinkField).LinkedElement = value
    End Set
  End Property

  Public Property LinkCondominio As CCondominio
    Get
      Return CType(getCampo("Id_Condominio"), CPerLinkField).LinkedElement
    End Get
    Set(ByVal value As CCondominio)
      CType(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
    End Set
  End Property

  Public Property LinkFiliale As CFiliale
    Get
      Return CType(getCampo("Id_Filiale"), CPerLinkField).LinkedElement
    End Get
    Set(ByVal value As CFiliale)
      CType(getCampo("Id_Filiale"), CPerLinkField).LinkedElement = value
    End Set
  End Property

  Public Property MostraModelli As Boolean
    Get
      Return CBool(getCampo("Mostra_Modelli").GetControlValueBooleanoValido)
    End Get
    Set(value As Boolean)
      getCampo("Mostra_Modelli").AsBoolean = value
    End Set
  End Property


  Public Property StampaModelli As Boolean
    Get
      Return CBool(getCampo("Stampa_Modelli").GetControlValueBooleanoValido)
    End Get
    Set(value As Boolean)
      getCampo("Stampa_Modelli").AsBoolean = value
    End Set
  End Property


  Public Property UsaCompensazioni As Boolean
    Get
      Return CBool(getCampo("Usa_Compensazioni").GetControlValueBooleanoValido)
    End Get
    Set(value As Boolean)
      getCampo("Usa_Compensazioni").AsBoolean = value
    End Set
  End Property

  ''' <summary>
  ''' Reads the stored field value, while most other flags here read the validated control value.
  ''' </summary>
  Public Property Confermati As Boolean
    Get
      Return getCampo("Confermati").AsBoolean
    End Get
    Set(value As Boolean)
      getCampo("Confermati").AsBoolean = value
    End Set
  End Property

  Public Property AnnoFiscale6782 As Integer
    Get
      Return CInt(getCampo("Anno_Fiscale_6782").GetControlValueValido)
    End Get
    Set(value As Integer)
      getCampo("Anno_Fiscale_6782").AsInteger = value
    End Set
  End Property

  ''' <summary>
  ''' Reads the raw control value rather than the validated one.
  ''' </summary>
  Public Property DelegaAutomatica As Boolean
    Get
      Return CBool(getCampo("Delega_Automatica").GetControlValue)
    End Get
    Set(value As Boolean)
      getCampo("Delega_Automatica").AsBoolean = value
    End Set
  End Property

  Public Property CreaSubitoFlussi As Boolean
    Get
      Return CBool(getCampo("Crea_Subito_Flussi").GetControlValueBooleanoValido)
    End Get
    Set(value As Boolean)
      getCampo("Crea_Subito_Flussi").AsBoolean = value
    End Set
  End Property

  ''' <summary>
  ''' Precalcola i dati necessari per il calcolo compenseazioni e imposte alla voce erario
  ''' </summary>
  ''' <param name="pErario">Dettaglio Erario da compilare</param>
  ''' <param name="pRitenuta">Ritenuta da la quale vengono presi i dati da copiare nel modello F24</param>
  Public Sub InizializzaErarioDaRitenutaDaVersare(ByRef pErario As CF24_Erario_Dettaglio, ByVal pRitenuta As CRitenutaDaVersare, pCCEsercizio As CPonteEsercizioConto)
    pErario.AnnoRiferimento = pRitenuta.AnnoRiferimento
    pErario.MeseRiferimento = pRitenuta.MeseRiferimento
    pErario.LinkRegistrazioneContabile = pRitenuta.LinkRegistrazioneRA
    pErario.LinkContoEsercizio = pCCEsercizio
    ' Registrations flagged MoraF24 use the catalog tribute whose Valore is "8948"; all others use
    ' the supplier's own withholding tribute code.
    If pRitenuta.LinkRegistrazioneRA.MoraF24 Then
      Dim mCodiceTributo As CCatalogo = CType(FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("CodiciTributoF24").
                                              TrovaIlPrimoDalValoreDelCampo("Valore", "8948"), CCatalogo)
      pErario.LinkCodiceTributo = mCodiceTributo
    Else
      pErario.LinkCodiceTributo = pRitenuta.LinkRegistrazioneRA.LinkFatturaRitenutaAcconto.LinkAnagrafica.LinkCodiceRitenutaAcconto
    End If
    ' The cumulative payment type is set only for tributes that the fiscal threshold check
    ' includes; other rows are left without it.
    If FunzioniEStampeBralaTix.FISCALI_IsTributoDaIncludereInVerificaSoglia(pErario.LinkCodiceTributo.Valore) Then
      pErario.LinkTipoVersamentoCumulativo = Me.LinkTipoVersamentoCumulativo
    End If

    ' Gruppo is built from the erario grouping setting and the withholding's invoice.
    pErario.Gruppo = pErario.GetStringaGruppo(Me.LinkRaggruppamentoCreazioneErario, pRitenuta.LinkFattura)

  End Sub

  ''' <summary>
  ''' Precalcola i dati necessari la compenseazione degli importi alla voce erario
  ''' </summary>
  ''' <param name="pModelloF24">Modello F24 da compilare</param>
  ''' <param name="pDettaglioCompensazione">Compensazione creditoria esterna da abbinare</param>
  Private Function CreaF24_InizializzaErarioCompensazione(ByRef pModelloF24 As CF24, ByRef pDettaglioCompensazione As CCreaF24_Compensazioni_Dettaglio) As CF24_Erario_Dettaglio
    ' Adds at most one compensation row and returns it. It returns Nothing when the remaining
    ' credit or the model's paid amount is zero or less, or when the model already has
    ' MassimoNumeroRigheErario grouped rows. The row takes the smaller of the two amounts: with
    ' 300 of credit left and 120 paid in the model, it takes 120; with 100 left, it takes 100. The
    ' caller adds the returned amount to the detail's ImportoCompensato.
    Dim mErarioF24 As CF24_Erario_Dettaglio = Nothing
    Dim mImportoResiduoCreditorio As Decimal = pDettaglioCompensazione.Residuo
    Dim mImportoDaCompensare As Decimal = pModelloF24.GetImportoVersato()

    If mImportoResiduoCreditorio > 0 AndAlso mImportoDaCompensare > 0 Then
      'se possibile creo una riga erario
      If pModelloF24.GetErarioRaggruppato.Count < MassimoNumeroRigheErario Then
        mErarioF24 = CType(pModelloF24.Erario.AggiungiNuovo(), CF24_Erario_Dettaglio)

        If mImportoDaCompensare > mImportoResiduoCreditorio Then
          mErarioF24.ImportoCompensato = mImportoResiduoCreditorio
        Else
          mErarioF24.ImportoCompensato = mImportoDaCompensare
        End If
        mErarioF24.AnnoRiferimento = pDettaglioCompensazione.Anno
        mErarioF24.MeseRiferimento = 0
        ' The account is copied from the model's first erario row, so the model must already have
        ' one. Every model CreaF24 opens starts with a withholding row.
        mErarioF24.LinkContoEsercizio = CType(pModelloF24.Erario(0), CF24_Erario_Dettaglio).LinkContoEsercizio
        mErarioF24.LinkCodiceTributo = pDettaglioCompensazione.LinkTributo
        ' Gruppo is the tribute code, so compensation rows group by tribute rather than by
        ' invoice; they carry a year and month 0.
        mErarioF24.Gruppo = mErarioF24.LinkCodiceTributo.Valore
      End If
    End If
    Return mErarioF24
  End Function

  Private Function CreaF24_InizializzaDettaglioCompensazione(pAnno As Integer, ByRef pImporto As Decimal, ByRef pTributo As CCatalogo) As CCreaF24_Compensazioni_Dettaglio
    Dim mDettaglioCreditoF24 As New CCreaF24_Compensazioni_Dettaglio
    mDettaglioCreditoF24.Anno = pAnno
    mDettaglioCreditoF24.LinkTributo = pTributo
    mDettaglioCreditoF24.ImportoIniziale = pImporto
    Return mDettaglioCreditoF24
  End Function

  ''' <summary>
  ''' Distinct condominiums of the withholdings, matched by Id and kept in order of first
  ''' appearance, reached through the invoice registration's exercise.
  ''' </summary>
  Public Function GetCondomini_DaRitenuteDaVersare() As CPerCollection
    Dim mCondomini As New CPerCollection(GetType(CCondominio))
    For Each mRitenuta As CRitenutaDaVersare In CollRitenuteDaVersare
      If mCondomini.TrovaIlPrimoDalValoreDelCampo("id", mRitenuta.LinkRegistrazioneFattura.LinkEsercizio.LinkCondominio.Id) Is Nothing Then
        mCondomini.AggiungiNuovo(mRitenuta.LinkRegistrazioneFattura.LinkEsercizio.LinkCondominio)
      End If
    Next
    Return mCondomini
  End Function

  ''' <summary>
  ''' Fills fModelliF24 from the withholdings, optionally adds compensations, saves all models in
  ''' one call and, for confirmed forms, links the erario rows to payments. Returns True only when
  ''' the save succeeds. A failed pre-check returns False before the existing models are cleared.
  ''' </summary>
  Public Function CreaF24(Optional pAssociaSeUnicoMovimento As Boolean = False) As Boolean
    If VerificaPerCreazioneF24() = False Then Return False

    Dim mModello As CF24 = Nothing
    Dim mErario As CF24_Erario_Dettaglio
    Dim mNuovoErario As CF24_Erario_Dettaglio = Nothing
    Dim mValore As Double
    Dim mCCCondominio As CPonteCondominioConto
    Dim mErarioCreato As Boolean

    Dim mNumero As Integer = CollRitenuteDaVersare.Count

    Dim mProgresso As CProgressoOperazione = Nothing
    ' Previous results are discarded, so each call rebuilds every model from scratch.
    ModelliF24.Clear()
    If mNumero > 30 Then
      mProgresso = New CProgressoOperazione
      ' The last argument is a tenth of the count using integer division: 45 withholdings give 4.
      mProgresso.Inizializza(True, 0, mNumero, mNumero \ 10)
    End If
    Dim mCont As Integer = 0
    For Each mRitenuta As CRitenutaDaVersare In CollRitenuteDaVersare
      mCont += 1
      mValore = CDbl(mRitenuta.RitenutaDaVersare)

      ' With "FATT" or "FORN", an existing model is reused when it already holds a row for the
      ' same supplier and either the same invoice ("FATT") or the same condominium (otherwise).
      ' Any other grouping reuses a model on the same condominium account.
      If LinkRaggruppamentoCreazioneModello.Valore = "FATT" Or LinkRaggruppamentoCreazioneModello.Valore = "FORN" Then
        'recupero il conto da usare nella collection per l'esercizio
        Dim mAssocia As CAssociaContoAEsercizioxF24 = CType(fCollAssegnazioniConto.TrovaIlPrimoDalValoreDelCampo("Id_Esercizio_Registrazione", mRitenuta.LinkRegistrazioneRA.LinkEsercizio.Id), CAssociaContoAEsercizioxF24)
        If mAssocia Is Nothing AndAlso MainController.IsDebugging Then Stop
        ' Both are reset so a match from the previous withholding cannot carry over; mNuovoErario
        ' marks the row whose model was found.
        mModello = Nothing
        mNuovoErario = Nothing
        ' Scans every row of every model. The first matching row whose model accepts the new row
        ' ends both loops.
        For Each mModello In fModelliF24
          For mInt As Integer = 0 To mModello.Erario.Count - 1
            mErario = CType(mModello.Erario(mInt), CF24_Erario_Dettaglio)

            ' A form is reusable for this withholding when the forms are unconfirmed (they all
            ' take the date entered here), when the withholding has no forced date, or when the
            ' form's payment date equals that forced date. This keeps confirmed forms from
            ' mixing different forced dates.
            If Not Me.Confermati OrElse mRitenuta.DataVersamentoForzata = Nothing OrElse mModello.DataVersamento = mRitenuta.DataVersamentoForzata Then
              If mErario.LinkRegistrazioneContabile.LinkFatturaRitenutaAcconto.LinkAnagrafica.Id = mRitenuta.LinkFattura.LinkAnagrafica.Id Then
                If LinkRaggruppamentoCreazioneModello.Valore = "FATT" Then
                  If mErario.LinkRegistrazioneContabile.LinkFatturaRitenutaAcconto.Id = mRitenuta.LinkFattura.Id Then
                    mNuovoErario = mErario
                  End If
                Else
                  'raggruppo per condominio
                  If mErario.LinkF24.LinkCondominio.Id = mRitenuta.LinkRegistrazioneRA.LinkEsercizio.LinkCondominio.Id Then
                    mNuovoErario = mErario
                  End If
                End If
              End If
            End If
            If Assigned(mNuovoErario) Then
              ' The row is added on trial and kept only if the model's grouped count stays within
              ' MassimoNumeroRigheErario. At 6 groups, a new row that joins an existing group
              ' keeps the count at 6 and stays. One that would make a seventh group is removed,
              ' and the scan goes on with the remaining rows.
              If mNuovoErario.LinkF24.GetErarioRaggruppato.Count <= MassimoNumeroRigheErario Then
                mErario = CType(mNuovoErario.LinkF24.Erario.AggiungiNuovo(), CF24_Erario_Dettaglio)
                InizializzaErarioDaRitenutaDaVersare(mErario, mRitenuta, mAssocia.LinkContoScelto)
                If mNuovoErario.LinkF24.GetErarioRaggruppato.Count <= MassimoNumeroRigheErario Then
                  ' Exit For leaves only the row loop, with mNuovoErario still set; the check
                  ' after the row loop uses that to leave the model loop too.
                  Exit For
                Else
                  mNuovoErario.LinkF24.Erario.Remove(mErario)
                End If
              End If
              ' Clearing it lets the scan go on after a match whose model was full or whose trial
              ' row was removed.
              mNuovoErario = Nothing
            End If
          Next
          If Assigned(mNuovoErario) Then Exit For
        Next
        ' No model took the row, so a new model is opened with this withholding as its first row.
        If Not Assigned(mNuovoErario) Then
          'provo a creare un nuovo modello
          mModello = CType(CreaNuovoF24(mRitenuta, fModelliF24, mAssocia), CF24)
          mErario = CType(mModello.Erario.AggiungiNuovo(), CF24_Erario_Dettaglio)
          InizializzaErarioDaRitenutaDaVersare(mErario, mRitenuta, mAssocia.LinkContoScelto)
        End If
      Else
        'raggruppo per conto condominio
        Dim mAssocia As CAssociaContoAEsercizioxF24 = CType(fCollAssegnazioniConto.TrovaIlPrimoDalValoreDelCampo("Id_Esercizio_Registrazione", mRitenuta.LinkRegistrazioneRA.LinkEsercizio.Id), CAssociaContoAEsercizioxF24)
        ' Models are matched on the condominium account behind the account chosen in the
        ' assignment form.
        mCCCondominio = CType(mAssocia.LinkContoScelto.GetControlValue("Id_Conto_Condominio", True), CPonteCondominioConto)
        mErarioCreato = False
        For Each mModello In fModelliF24
          If mModello.LinkPonteCC.Id = mCCCondominio.Id Then
            'mi proteggo dalle ritenute senza data
            If Not Me.Confermati OrElse mRitenuta.DataVersamentoForzata = Nothing OrElse mModello.DataVersamento = mRitenuta.DataVersamentoForzata Then
              If mModello.GetErarioRaggruppato.Count <= MassimoNumeroRigheErario Then
                mErario = CType(mModello.Erario.AggiungiNuovo(), CF24_Erario_Dettaglio)
                InizializzaErarioDaRitenutaDaVersare(mErario, mRitenuta, mAssocia.LinkContoScelto)
                ' Same trial add as the other branch: the row is removed if it would push the
                ' grouped count above MassimoNumeroRigheErario.
                If mModello.GetErarioRaggruppato.Count > MassimoNumeroRigheErario Then
                  mModello.Erario.Remove(mErario)
                Else
                  mErarioCreato = True
                  Exit For
                End If
              End If
            End If
          End If
        Next
        ' After a For Each that ends without Exit For, mModello still holds the last model
        ' scanned. It is cleared here because otherwise a model whose row was refused would count
        ' as found, no new model would be created, and the amount would go to a stale row.
        If Not mErarioCreato Then mModello = Nothing
        If Not Assigned(mModello) Then
          'provo a creare un nuovo modello
          mModello = CType(CreaNuovoF24(mRitenuta, fModelliF24, mAssocia), CF24)
          mErario = CType(mModello.Erario.AggiungiNuovo(), CF24_Erario_Dettaglio)
          InizializzaErarioDaRitenutaDaVersare(mErario, mRitenuta, mAssocia.LinkContoScelto)
        End If
      End If
      ' In every path mErario is the row just added for this withholding, so each withholding adds
      ' its amount to exactly one row.
      mErario.ImportoVersato += mValore
      If Assigned(mProgresso) Then
        If mProgresso.IsValueRefreshed(mCont) Then
          mProgresso.Aggiorna(mCont, "Elaborazione modelli F24", mRitenuta.LinkFattura.LinkRegistrazioneContabile.LinkEsercizio.LinkCondominio.SysDescrizioneBreve)
        End If
      End If
    Next

    If Assigned(mProgresso) Then
      mProgresso.Termina()
      mProgresso = Nothing
    End If


    'ora tento di compensare le pendenze esterne
    If UsaCompensazioni Then
      Dim mElementiDiLog As New List(Of CMessaggio)
      Dim mCompensazioneEsternaF24 As CCreaF24_Compensazioni = Nothing
      Dim mElencoCompensazioniF24 As New CPerCollection(GetType(CCreaF24_Compensazioni))
      mElencoCompensazioniF24 = InizializzaDatiCompensazioni_DaF24(fModelliF24, AnnoFiscale6782)
      If mElencoCompensazioniF24.Count > 0 Then

        Dim mDecimali As Integer = GlobParametriInternazionali.DecimaliValuta
        For Each mCompensazioneEsternaF24 In mElencoCompensazioniF24
          Dim mGruppoCondominio As String = mCompensazioneEsternaF24.GetGruppoLog_Condominio
          For Each mDettaglioCredito As CCreaF24_Compensazioni_Dettaglio In mCompensazioneEsternaF24.Dettagli
            If mDettaglioCredito.Residuo > 0 Then

              'verifica che ci siano righe libere
              Dim mRigaErarioLibera As Boolean = False
              ' A credit detail is placed only if at least one of the condominium's models has a
              ' free grouped row. Otherwise one warning is logged per condominium group, with
              ' duplicates filtered by LOG_TrovaElemento.
              For Each mModello In mCompensazioneEsternaF24.ModelliF24
                If mModello.GetErarioRaggruppato.Count < MassimoNumeroRigheErario Then
                  mRigaErarioLibera = True
                  Exit For
                End If
              Next

              'integro gli importi da versare
              If mRigaErarioLibera Then
                ' Each model can take one compensation row per detail, and the Residuo check
                ' before each model stops adding rows once the detail has nothing left.
                For Each mModello In mCompensazioneEsternaF24.ModelliF24
                  If mDettaglioCredito.Residuo > 0 Then
                    Dim mNuovaRigaErarioF24 As CF24_Erario_Dettaglio = CreaF24_InizializzaErarioCompensazione(mModello, mDettaglioCredito)
                    If Not mNuovaRigaErarioF24 Is Nothing Then
                      mDettaglioCredito.ImportoCompensato += mNuovaRigaErarioF24.ImportoCompensato
                    End If
                  End If
                Next
              Else
                Dim mMessaggio As New CMessaggio(My.Resources.Lvw_Warning16, "Nella sezione ""erario"" del modello F24 non ci sono più righe libere per inserire altre compensazioni", mGruppoCondominio)
                If LOG_TrovaElemento(mElementiDiLog, mMessaggio) Is Nothing Then
                  mElementiDiLog.Add(mMessaggio)
                End If
              End If
            End If
          Next
        Next

        ' Afterwards every detail of every condominium is logged with its initial, compensated and
        ' remaining amounts, including details that got no row.
        AggiornaLogDatiCompensazioniConImporti(mElementiDiLog, mElencoCompensazioniF24, pSoloValoreIniziale:=False)

      Else
        ' When no condominium has any credit, a single warning is logged in its own group.
        Dim mMessaggio As New CMessaggio(My.Resources.Lvw_Warning16, "Non sono stati trovati importi da compensare nell'anno fiscale indicato", "Importi da compensare", "")
        mElementiDiLog.Add(mMessaggio)
      End If
      ' The summary form opens only when there is something to report.
      If mElementiDiLog.Count > 0 Then
        Dim mFrm As New frmMessaggio
        Call mFrm.Carica(eTipoFrmMessaggio.eMSGeventi, mElementiDiLog, "RIEPILOGO COMPENSAZIONI")
      End If
    End If

    ' All models, compensation rows included, are saved in one call; linking to payments happens
    ' only after a successful save.
    Dim mRis As SqlRisultato = fModelliF24.Persisti(False, True, True, False, "Modelli F24")

    If mRis = SqlRisultato.srOk Then
      ' For confirmed forms, each erario row is linked to payment movements, with
      ' pAssociaSeUnicoMovimento passed through. Messages from all rows are collected for a single
      ' summary.
      If Confermati Then
        'devo associare le ritenute senza movimento da versare, ai movimenti effettuati sul conto predefinito per il pagamento delle ritenute
        mCont = 0
        mNumero = fModelliF24.Count
        ' Progress is shown here only above 40 models.
        If mNumero > 40 Then
          mProgresso = New CProgressoOperazione
          mProgresso.Inizializza(True, 0, mNumero, mNumero \ 10)
        End If
        Dim mMessaggi As New List(Of CMessaggio)
        For Each mModello In fModelliF24
          mCont += 1
          For Each mRiga As CF24_Erario_Dettaglio In mModello.Erario
            mRiga.AggiornaCollegamentoInPagamento(True, mMessaggi, pAssociaSeUnicoMovimento)
          Next
          If Assigned(mProgresso) Then
            If mProgresso.IsValueRefreshed(mCont) Then
              mProgresso.Aggiorna(mCont, "Associazione riga Erario del " & FormattaData(mModello.DataVersamento, FunzioniGlobali.eTipoFormatoData.eTFD_Italiano), mModello.LinkCondominio.SysDescrizioneBreve)
            End If
          End If
        Next
        If mMessaggi.Count > 0 Then
          Dim mFrmEventi As New frmMessaggio
          Call mFrmEventi.Carica(eTipoFrmMessaggio.eMSGeventi, mMessaggi, "RIEPILOGO")
        End If
        If Assigned(mProgresso) Then
          mProgresso.Termina()
          mProgresso = Nothing
        End If

      End If
    End If


    Return (mRis = SqlRisultato.srOk)
  End Function

  ''' <summary>
  ''' Recupera i dati di compensazione raggruppati per condominio contraente e importo
  ''' </summary>
  Public Function InizializzaDatiCompensazioni_DaCondomini(ByRef pCondomini As CPerCollection, pAnnoFiscale6782 As Integer) As CPerCollection
    ' Calls InizializzaDatoCompensazioni once per condominium and keeps only those with at least
    ' one credit detail, in input order.
    Dim mCollezioneCompensazioni As New CPerCollection(GetType(CCreaF24_Compensazioni))
    For Each mCondominio As CCondominio In pCondomini
      Dim mCompensazioneCondominioF24 As CCreaF24_Compensazioni = InizializzaDatoCompensazioni(mCondominio, pAnnoFiscale6782)
      If mCompensazioneCondominioF24.Dettagli.Count > 0 Then
        mCollezioneCompensazioni.AggiungiNuovo(mCompensazioneCondominioF24)
      End If
    Next
    Return mCollezioneCompensazioni
  End Function

  ''' <summary>
  ''' Recupera i dati di compensazione per singolo condominio contraente
  ''' </summary>
  ''' <param name="pCondominio">Condominio contraente per il modello F24 raggruppati per saldo da compensare</param>
  Public Function InizializzaDatoCompensazioni(ByRef pCondominio As CCondominio, pAnnoFiscale6782 As Integer) As CCreaF24_Compensazioni

    Dim mCredito As New CPerCollection(GetType(CCreaF24_Compensazioni))
    Dim mDecimali As Integer = FunzioniFrameWorkMS.GlobParametriInternazionali.DecimaliValuta
    ' Tribute catalog entries are looked up by Valore: "1628" is used for the excess-payment
    ' credits and "6782" for the declaration credit.
    Dim mTributoParam As CCatalogo = CType(FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("CodiciTributoF24").TrovaIlPrimoDalValoreDelCampo("Valore", "1628"), CCatalogo)
    Dim mTributo6782 As CCatalogo = CType(FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("CodiciTributoF24").TrovaIlPrimoDalValoreDelCampo("Valore", "6782"), CCatalogo)

    Dim mModello770 As New CFiscali_Modello_770()
    mModello770.LinkCondominio = pCondominio
    ' The 770 is set one year after the given fiscal year. With pAnnoFiscale6782 = N, the details
    ' below carry years N, N+1 and N+2.
    mModello770.AnnoFiscale = pAnnoFiscale6782 + 1

    Dim mCompensazione As New CCreaF24_Compensazioni
    mCompensazione.LinkCondominio = mModello770.LinkCondominio

    'Primo contributo Credito 6782
    Dim mImporto As Decimal = mModello770.GetParametroCreditoDichiarazione(mModello770.AnnoFiscale).ValoreNumerico - mModello770.GetCreditoUsatoInF24DaDB_6782(mModello770.AnnoFiscale - 1, False, mDecimali)
    ' Declaration credit for the 770 year, minus the credit already used in F24 for the year
    ' before. The detail is added only when this is positive, and it carries year N.
    If mImporto > 0 Then
      mCompensazione.Dettagli.AggiungiNuovo(CreaF24_InizializzaDettaglioCompensazione(mModello770.AnnoFiscale - 1, mImporto, mTributo6782))
    End If

    'contributo Credito dalle liquidazioni
    mImporto = mModello770.GetImportoVersamentiInEccessoDaDB(mModello770.AnnoFiscale, mDecimali) - mModello770.GetCreditoUsatoInF24DaDB_1628(mModello770.AnnoFiscale, False)
    ' Excess payments of year N+1, minus the credit already used with the other tribute in that
    ' year; added only when positive.
    If mImporto > 0 Then
      mCompensazione.Dettagli.AggiungiNuovo(CreaF24_InizializzaDettaglioCompensazione(mModello770.AnnoFiscale, mImporto, mTributoParam))
    End If

    'anno prossimo 
    mImporto = mModello770.GetImportoVersamentiInEccessoDaDB(mModello770.AnnoFiscale + 1, mDecimali) - mModello770.GetCreditoUsatoInF24DaDB_1628(mModello770.AnnoFiscale + 1, False)
    ' The same computation one year further on, for year N+2.
    If mImporto > 0 Then
      mCompensazione.Dettagli.AggiungiNuovo(CreaF24_InizializzaDettaglioCompensazione(mModello770.AnnoFiscale + 1, mImporto, mTributoParam))
    End If

    ' A condominium with no positive amount gets an object with no details, which callers use to
    ' skip it.
    Return mCompensazione
  End Function

  ''' <summary>
  ''' Recupera i dati di compensazione raggruppati per condominio contraente e importo
  ''' </summary>
  ''' <param name="pModelliF24">Collezione di modelli F24 da raggruppare per condominio contraente</param>
  Public Function InizializzaDatiCompensazioni_DaF24(ByRef pModelliF24 As CPerCollection, pAnnoFiscale6782 As Integer) As CPerCollection
    ' Groups models by condominium: the credit is computed the first time a condominium appears,
    ' and every model of that condominium is attached to the compensation's ModelliF24. The credit
    ' is computed with this element's AnnoFiscale6782.
    Dim mCompensazione As CCreaF24_Compensazioni = Nothing
    Dim mCollezioneCompensazioni As New CPerCollection(GetType(CCreaF24_Compensazioni))
    For Each mModello As CF24 In pModelliF24
      'recupero il credito
      Dim mCreditoEsistente As Boolean = False
      For Each mCompensazione In mCollezioneCompensazioni
        If mCompensazione.LinkCondominio.Id = mModello.LinkCondominio.Id Then
          mCreditoEsistente = True
          Exit For
        End If
      Next

      'inizializzo il credito solo la prima volta che compare il condominio
      If Not mCreditoEsistente Then
        mCompensazione = InizializzaDatoCompensazioni(mModello.LinkCondominio, AnnoFiscale6782)
        ' A compensation with no details is not added, so the search above does not find it and
        ' the next model of that condominium computes the credit again. Models attached to such an
        ' object are not in the returned collection.
        If mCompensazione.Dettagli.Count > 0 Then
          mCollezioneCompensazioni.AggiungiNuovo(mCompensazione)
        End If
      End If

      mCompensazione.ModelliF24.AggiungiNuovo(mModello)

    Next
    Return mCollezioneCompensazioni
  End Function


  ''' <summary>
  ''' Returns the first model on the given condominium account whose date matches, or the first on
  ''' that account when pDataVersamento is Nothing; returns Nothing when none matches. It reads
  ''' fModelliF24 directly, so it sees only models already loaded or built.
  ''' </summary>
  Public Function EsisteGiàF24(pContoCondominio As CPonteCondominioConto, pDataVersamento As Date) As CF24
    For Each F24 As CF24 In fModelliF24
      If F24.LinkPonteCC.Id = pContoCondominio.Id Then
        If pDataVersamento = Nothing OrElse F24.DataVersamento = pDataVersamento Then
          Return F24
        End If
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Limit on grouped erario rows per model, applied when placing withholdings and compensations.
  ''' </summary>
  Private Const MassimoNumeroRigheErario As Integer = 6
End Class
