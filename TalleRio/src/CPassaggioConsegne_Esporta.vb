''' <summary>
''' Holds the options of a data export as one-character "S"/"N" fields, decides object by object
''' which records go into the export, and writes the export file's side sections. Esporta runs the
''' steps in order: it validates the selection, refreshes and persists the options, replaces the
''' exported-data and modified-field holders with fresh ones, and then calls EsportaOggetti with the
''' merge flag. PuòEssereEsportato is the filter. It branches on the runtime type and usually
''' recurses up a parent link until it reaches a selected condominium, a selected year or an option
''' flag. Every check reads the same shared selection: the condominiums in
''' MainDB.PassaggioConsegne.Condomini and the years in Esercizi. The Salva* methods each append one
''' tagged block to a file, using the encoding from MainPassaggioConsegne.
''' </summary>
Public Class CPassaggioConsegne_Esporta
  Inherits CSetDiParametri
  ''' <summary>
  ''' Exported-data holder. Esporta swaps in a new instance before each export, so nothing is
  ''' carried over from an earlier run.
  ''' </summary>
  Private mDatiEsportati As New CPassaggioConsegne_DatiEsportati
  ''' <summary>
  ''' Modified-field entries, enumerated as KeyValuePair(Of String,
  ''' CPassaggioConsegne_CampoModificato). Esporta resets it before each export, and
  ''' SalvaCampiModificati writes it out.
  ''' </summary>
  Private mCampiModificati As New CPassaggioConsegne_CampiModificati
  ''' <summary>
  ''' Selected financial years, typed as CEsercizio. It may be empty if the user confirms in
  ''' Validazione. IsEserciziDaEsportare, GetEserciziDiQuestoCondominio and GetEsercizio all read
  ''' it.
  ''' </summary>
  Private mEsercizi As New CPerCollection(GetType(CEsercizio))


  ''' <summary>
  ''' Every option is registered as a one-character boolean field with a default. Only piano dei
  ''' conti, rate and solo-schede-gecoonline start as "S"; all the others start as "N".
  ''' </summary>
  Public Sub New()
    MyBase.New()
    ElencoCampi.CreaEAggiungiCampo("includi_recapiti_privati", PerFieldType.ftStrBool, 1, False, True, "N")
    ElencoCampi.CreaEAggiungiCampo("includi_numeri_utili", PerFieldType.ftStrBool, 1, False, True, "N")
    ElencoCampi.CreaEAggiungiCampo("includi_piano_dei_conti", PerFieldType.ftStrBool, 1, False, True, "S")
    ElencoCampi.CreaEAggiungiCampo("includi_rate", PerFieldType.ftStrBool, 1, False, True, "S")
    ElencoCampi.CreaEAggiungiCampo("includi_incassi", PerFieldType.ftStrBool, 1, False, True, "N")
    ElencoCampi.CreaEAggiungiCampo("includi_spese", PerFieldType.ftStrBool, 1, False, True, "N")
    ElencoCampi.CreaEAggiungiCampo("includi_mav_freccia", PerFieldType.ftStrBool, 1, False, True, "N")
    ElencoCampi.CreaEAggiungiCampo("includi_assemblee", PerFieldType.ftStrBool, 1, False, True, "N")
    ElencoCampi.CreaEAggiungiCampo("includi_beni_comuni", PerFieldType.ftStrBool, 1, False, True, "N")
    ElencoCampi.CreaEAggiungiCampo("includi_schede_lavoro", PerFieldType.ftStrBool, 1, False, True, "N")
    ElencoCampi.CreaEAggiungiCampo("includi_solo_schede_lavoro_gecoonline", PerFieldType.ftStrBool, 1, False, True, "S")
    ElencoCampi.CreaEAggiungiCampo("errore", PerFieldType.ftStrBool, 1, False, True, "N")
    ' This is the only option placed in the separate non-persistent field list. It still defaults
    ' to "N" and is read through UnioneArchivi.
    ElencoCampiNonPersistenti.CreaEAggiungiCampo("unione_archivi", PerFieldType.ftStrBool, 1, False, True, "N")
    ' Carica runs only after every field has been created, so each loaded value finds its field.
    Me.Carica()
  End Sub
  Public Overrides Sub Annulla(vSender As System.Object)
    ' Cancelling closes the form through MainController, passing this instance.
    MainController.ChiudiForm(Me)
  End Sub
  ''' <summary>
  ''' Nothing extra is done when the form closes.
  ''' </summary>
  Public Overrides Sub DoChiudiMaschera(sender As Object, e As FormClosingEventArgs)
  End Sub
  ''' <summary>
  ''' The zip name is the name from FILE_GetNomeSenzaEstensione(pFileConDatiSQL, True) with ".zip"
  ''' appended. It is returned through pFileRestituito, together with True. If an existing file has
  ''' to be deleted and the deletion fails, the function returns False and leaves pFileRestituito
  ''' untouched.
  ''' </summary>
  Public Function GetNomeFileZip(pFileConDatiSQL As String, ByRef pFileRestituito As String, pEliminaSeEsistente As Boolean, ByRef pLog As List(Of CMessaggio), pGruppoLog As String) As Boolean
    Dim lRet As Boolean
    Dim lNomeFile As String
    lNomeFile = FILE_GetNomeSenzaEstensione(pFileConDatiSQL, True)
    lNomeFile &= ".zip"
    If pEliminaSeEsistente Then
      ' Deletion is tried only when pEliminaSeEsistente is set. FILE_Delete receives pLog and
      ' pGruppoLog, so any failure report goes to the caller's log.
      If Not FILE_Delete(lNomeFile, "", pLog, pGruppoLog, True) Then
        lRet = False
        GoTo EXITPOINT
      End If
    End If
Pulisci:
    ' This point is reached only when no deletion was requested or the deletion succeeded.
    pFileRestituito = lNomeFile
    lRet = True
EXITPOINT:
    GetNomeFileZip = lRet
  End Function
  ''' <summary>
  ''' Each option property works the same way. The setter writes the field through AsBoolean, and
  ''' the getter reads it through GetControlValueBooleanoValido(True).
  ''' </summary>
  Public Property IncludiSchedeLavoro As Boolean
    Set(value As Boolean)
      Me.getCampo("includi_schede_lavoro").AsBoolean = value
    End Set
    Get
      IncludiSchedeLavoro = Me.getCampo("includi_schede_lavoro").GetControlValueBooleanoValido(True)
    End Get
  End Property
  ''' <summary>
  ''' The merge flag gates administrators, attachments, privacy managers, study invoices, rights,
  ''' and online documents and news in PuòEssereEsportato.
  ''' </summary>
  Public Property UnioneArchivi As Boolean
    Set(value As Boolean)
      Me.getCampo("unione_archivi").AsBoolean = value
    End Set
    Get
      UnioneArchivi = Me.getCampo("unione_archivi").GetControlValueBooleanoValido(True)
    End Get
  End Property
  ''' <summary>
  ''' This option matters only when IncludiSchedeLavoro is on. It then drops work sheets whose
  ''' NonSpedireSuSito is set.
  ''' </summary>
  Public Property IncludiSoloSchedeLavoroGecoonline As Boolean
    Set(value As Boolean)
      Me.getCampo("includi_solo_schede_lavoro_gecoonline").AsBoolean = value
    End Set
    Get
      IncludiSoloSchedeLavoroGecoonline = Me.getCampo("includi_solo_schede_lavoro_gecoonline").GetControlValueBooleanoValido(True)
    End Get
  End Property
  Public Property Errore As Boolean
    Set(value As Boolean)
      Me.getCampo("errore").AsBoolean = value
    End Set
    Get
      Errore = Me.getCampo("errore").GetControlValueBooleanoValido(True)
    End Get
  End Property

  ''' <summary>
  ''' Gates CNumeroUtile records directly; no parent link is checked for them.
  ''' </summary>
  Public Property IncludiNumeriUtili As Boolean
    Set(value As Boolean)
      Me.getCampo("includi_numeri_utili").AsBoolean = value
    End Set
    Get
      IncludiNumeriUtili = Me.getCampo("includi_numeri_utili").GetControlValueBooleanoValido(True)
    End Get
  End Property

  ''' <summary>
  ''' Gates CCapitolo. Sub-chapters and their details reach that branch through their links, so they
  ''' follow it too.
  ''' </summary>
  Public Property IncludiPianoDeiConti As Boolean
    Set(value As Boolean)
      Me.getCampo("includi_piano_dei_conti").AsBoolean = value
    End Set
    Get
      IncludiPianoDeiConti = Me.getCampo("includi_piano_dei_conti").GetControlValueBooleanoValido(True)
    End Get
  End Property
  ''' <summary>
  ''' Gates CBeneComune. CStoricoNonConformità inherits the result through LinkBeneComune.
  ''' </summary>
  Public Property IncludiBeniComuni As Boolean
    Set(value As Boolean)
      Me.getCampo("includi_beni_comuni").AsBoolean = value
    End Set
    Get
      IncludiBeniComuni = Me.getCampo("includi_beni_comuni").GetControlValueBooleanoValido(True)
    End Get
  End Property
  ''' <summary>
  ''' Gates only CRata. Rate groups and their other child records depend on the year alone.
  ''' </summary>
  Public Property IncludiRate As Boolean
    Set(value As Boolean)
      Me.getCampo("includi_rate").AsBoolean = value
    End Set
    Get
      IncludiRate = Me.getCampo("includi_rate").GetControlValueBooleanoValido(True)
    End Get
  End Property
  ''' <summary>
  ''' Applies to accounting entries whose type value is "1".
  ''' </summary>
  Public Property IncludiIncassi As Boolean
    Set(value As Boolean)
      Me.getCampo("includi_incassi").AsBoolean = value
    End Set
    Get
      IncludiIncassi = Me.getCampo("includi_incassi").GetControlValueBooleanoValido(True)
    End Get
  End Property
  ''' <summary>
  ''' Applies to accounting entries whose type value is "2".
  ''' </summary>
  Public Property IncludiSpese As Boolean
    Set(value As Boolean)
      Me.getCampo("includi_spese").AsBoolean = value
    End Set
    Get
      IncludiSpese = Me.getCampo("includi_spese").GetControlValueBooleanoValido(True)
    End Get
  End Property
  Public Property IncludiMavFreccia As Boolean
    Set(value As Boolean)
      Me.getCampo("includi_mav_freccia").AsBoolean = value
    End Set
    Get
      IncludiMavFreccia = Me.getCampo("includi_mav_freccia").GetControlValueBooleanoValido(True)
    End Get
  End Property
  ''' <summary>
  ''' Gates CAssemblea. Minutes, attendance, delegations, discussions and votes reach that branch
  ''' through their links.
  ''' </summary>
  Public Property IncludiAssemblee As Boolean
    Set(value As Boolean)
      Me.getCampo("includi_assemblee").AsBoolean = value
    End Set
    Get
      IncludiAssemblee = Me.getCampo("includi_assemblee").GetControlValueBooleanoValido(True)
    End Get
  End Property
  ''' <summary>
  ''' When this is off, only contacts not marked Privato pass.
  ''' </summary>
  Public Property IncludiRecapitiPrivati As Boolean
    Set(value As Boolean)
      Me.getCampo("includi_recapiti_privati").AsBoolean = value
    End Set
    Get
      IncludiRecapitiPrivati = Me.getCampo("includi_recapiti_privati").GetControlValueBooleanoValido(True)
    End Get
  End Property
  Public Overrides Function GetValoreChiave() As String
    ' Fixed key that identifies this parameter set.
    Return "PassaggioConsegne_Esporta"
  End Function
  ''' <summary>
  ''' Returns a condominium only when exactly one is selected. Zero or several selected condominiums
  ''' give Nothing.
  ''' </summary>
  Public Function GetCondominio() As CCondominio
    If MainDB.PassaggioConsegne.Condomini.Count = 1 Then
      GetCondominio = MainDB.PassaggioConsegne.Condomini.Item(0)
    Else
      GetCondominio = Nothing
    End If
  End Function
  ''' <summary>
  ''' Returns a year only when exactly one is selected; otherwise it gives Nothing.
  ''' </summary>
  Public Function GetEsercizio() As CEsercizio
    If Esercizi.Count = 1 Then
      GetEsercizio = Esercizi.Item(0)
    Else
      GetEsercizio = Nothing
    End If
  End Function
  Public Property DatiEsportati As CPassaggioConsegne_DatiEsportati
    Set(value As CPassaggioConsegne_DatiEsportati)
      mDatiEsportati = value
    End Set
    Get
      DatiEsportati = mDatiEsportati
    End Get
  End Property
  Public Property CampiModificati As CPassaggioConsegne_CampiModificati
    Set(value As CPassaggioConsegne_CampiModificati)
      mCampiModificati = value
    End Set
    Get
      CampiModificati = mCampiModificati
    End Get
  End Property
  Public Property Esercizi As CPerCollection
    Get
      Esercizi = mEsercizi
    End Get
    Set(value As CPerCollection)
      mEsercizi = value
    End Set
  End Property
  ''' <summary>
  ''' Returns True only if validation passes, the options are persisted with result 0, and
  ''' EsportaOggetti succeeds. pFileDaConsegnare is passed by reference straight to EsportaOggetti.
  ''' </summary>
  Public Function Esporta(ByRef pFileDaConsegnare As String) As Boolean
    Dim lRet As Boolean = False

    If Me.Validazione Then
      ' RefreshDati runs before Persisti, so the persisted options are the refreshed ones.
      RefreshDati()
      ' Any non-zero result from Persisti is treated as a failure. The export is cancelled with a
      ' critical message and the holders are left as they were.
      Select Case Persisti(True, True)
        Case 0
          'tutto bene
          DatiEsportati = New CPassaggioConsegne_DatiEsportati
          CampiModificati = New CPassaggioConsegne_CampiModificati
          If EsportaOggetti(True, pFileDaConsegnare, Me.UnioneArchivi) Then
            lRet = True
          End If
        Case Else
          MSMsgBox("Errore nel salvataggio delle opzioni di esportazione, operazione annullata",, MsgBoxStyle.Critical)
      End Select
    End If

    Esporta = lRet

  End Function
  ''' <summary>
  ''' At least one condominium must be selected, otherwise the user is warned. No selected years is
  ''' allowed, but only if the user confirms. Either stop returns False.
  ''' </summary>
  Public Function Validazione() As Boolean

    If Not COLL_IsNotEmpty(MainDB.PassaggioConsegne.Condomini) Then
      MSMsgBox("Selezionare i condomini da esportare",, MsgBoxStyle.Exclamation)
      Validazione = False
      GoTo EXITPOINT
    End If
    If Not COLL_IsNotEmpty(Esercizi) Then
      ' Any answer other than Yes, including No, cancels the export.
      If MSMsgBox("Non sono stati selezionati esercizi da esportare, si desidera proseguire ugualmente?",, MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then
        Return False
      End If
    End If

    Validazione = True

EXITPOINT:
  End Function

  Public Function IsAmministratoreCollegatoACondominioDaEsportare(pIdAmministratore As Integer) As Boolean
    ' An administrator counts as linked if any selected condominium has its id in the
    ' Id_Rappresentante_Fiscale field.
    IsAmministratoreCollegatoACondominioDaEsportare = MainDB.PassaggioConsegne.Condomini.TrovaIlPrimoDalValoreDelCampo("Id_Rappresentante_Fiscale", pIdAmministratore) IsNot Nothing
  End Function

  Public Function IsCondominioDaEsportare(pIdCondominio As Integer) As Boolean
    ' Looks up the id among the selected condominiums; any match gives True.
    IsCondominioDaEsportare = MainDB.PassaggioConsegne.Condomini.TrovaIlPrimoDalValoreDelCampo("id", pIdCondominio) IsNot Nothing
  End Function

  Public Function IsEserciziDaEsportare(pIdEsercizio As Integer) As Boolean
    ' Looks up the id among the selected years in Esercizi.
    IsEserciziDaEsportare = Esercizi.TrovaIlPrimoDalValoreDelCampo("id", pIdEsercizio) IsNot Nothing
  End Function
  ''' <summary>
  ''' Returns the selected years whose LinkCondominio.Id equals the condominium's id. A condominium
  ''' that is not assigned and set gives an empty collection. The result is always a new collection,
  ''' even when the list of years is empty.
  ''' </summary>
  Public Function GetEserciziDiQuestoCondominio(ByRef pCondominio As CCondominio) As CPerCollection
    Dim lRet As New CPerCollection(GetType(CEsercizio))
    Dim lEs As CEsercizio
    If AssignedAndSet(pCondominio) Then
      For Each lEs In Esercizi
        If lEs.LinkCondominio.Id = pCondominio.Id Then
          lRet.AggiungiNuovo(lEs)
        End If
      Next
    End If
    GetEserciziDiQuestoCondominio = lRet
  End Function
  ''' <summary>
  ''' Returns the earliest DataInizio among the given years. If the collection is empty, the
  ''' far-future starting value is returned. Callers that compare "start &lt;= date" then reject
  ''' every real date.
  ''' </summary>
  Public Function GetDataInizioDiQuestiEsercizi(ByRef pEsercizi As CPerCollection) As Date
    ' This start value is later than any real year start, so the first real date replaces it.
    Dim lRet As Date = #12/31/9998#
    Dim lEs As CEsercizio
    If COLL_IsNotEmpty(pEsercizi) Then
      For Each lEs In pEsercizi
        ' The comparison is strict, so when two years share the earliest start the first one is
        ' kept; the value is the same either way.
        If lEs.DataInizio < lRet Then
          lRet = lEs.DataInizio
        End If
      Next
    End If
    GetDataInizioDiQuestiEsercizi = lRet
  End Function
  ''' <summary>
  ''' Decides whether one element belongs in the export. A child type usually delegates to its
  ''' parent link and passes itself as pRichiestoDa. For example, a CUnitàImmobiliare goes to its
  ''' staircase, then its building, then its condominium, so its result equals
  ''' IsCondominioDaEsportare for that condominium. Branches are tested in order and TypeOf also
  ''' matches derived types, so the first matching branch decides. An unknown type gives False.
  ''' </summary>
  Public Function PuòEssereEsportato(ByRef pEl As CPerElement, ByRef pRichiestoDa As CPerElement) As Boolean
    Dim lRet As Boolean = False
    Dim lCondominio As CCondominio
    Dim lCondominioX As CCondominio
    Dim lEsercizio As CEsercizio
    Dim lEsercizi As CPerCollection
    Dim lTesto As String

    ' An element that fails Assigned gives False. This includes a missing parent link reached
    ' through recursion, so a child without a parent is excluded. The debugger halts only when
    ' MainController.IsDebugging is set.
    If Not Assigned(pEl) Then
      If MainController.IsDebugging Then
        Stop
      End If
    ElseIf TypeOf pEl Is CCondominio Then
      lRet = IsCondominioDaEsportare(pEl.Id)
    ElseIf TypeOf pEl Is CAnagraficaStudio Then
    ElseIf TypeOf pEl Is CAmministratore Then
      ' An administrator needs the merge flag and must be the fiscal representative of a selected
      ' condominium.
      lRet = Me.UnioneArchivi
      If lRet Then
        lRet = IsAmministratoreCollegatoACondominioDaEsportare(pEl.Id)
      End If
    ElseIf TypeOf pEl Is CIndirizzo Then
      lRet = True ' gli indirizzi vanno sempre esportati, altrimenti si perdono link
    ElseIf TypeOf pEl Is CRecapito Then
      With CType(pEl, CRecapito)
        ' Non-private contacts always pass; private ones pass only when the option is on.
        lRet = Me.IncludiRecapitiPrivati OrElse (Not .Privato)
      End With
    ElseIf TypeOf pEl Is CCatalogo Then
      lRet = True

    ElseIf TypeOf pEl Is CEdificio Then
      With CType(pEl, CEdificio)
        lRet = PuòEssereEsportato(.LinkCondominio, pEl)
      End With

    ElseIf TypeOf pEl Is CScala Then
      With CType(pEl, CScala)
        lRet = PuòEssereEsportato(.LinkEdificio, pEl)
      End With

    ElseIf TypeOf pEl Is CUnitàImmobiliare Then
      With CType(pEl, CUnitàImmobiliare)
        lRet = PuòEssereEsportato(.LinkScala, pEl)
      End With

    ElseIf TypeOf pEl Is CQuotaPersona Then
      With CType(pEl, CQuotaPersona)
        lRet = PuòEssereEsportato(.LinkEsercizio, pEl)
      End With

    ElseIf TypeOf pEl Is CPonteQuotaUI Then
      With CType(pEl, CPonteQuotaUI)
        lRet = PuòEssereEsportato(.LinkUI, pEl)
      End With

    ElseIf TypeOf pEl Is CAnagrafica Then
      ' Reached only by CAnagrafica elements that no earlier branch matched, and always included.
      lRet = True

    ElseIf TypeOf pEl Is CEsercizio Then
      lRet = IsEserciziDaEsportare(pEl.Id)

    ElseIf TypeOf pEl Is CRegistrazioneContabile Then
      With CType(pEl, CRegistrazioneContabile)
        ' An accounting entry without an assigned type is excluded. Type "2" also needs
        ' IncludiSpese and type "1" needs IncludiIncassi. Any other type value goes straight to
        ' the year check. For example, a type "1" entry with IncludiIncassi off gives False
        ' without the year being checked.
        lRet = (AssignedAndSet(.LinkTipo))
        If lRet Then
          lTesto = .LinkTipo.Valore
          Select Case lTesto
            Case CStr(2)
              lRet = Me.IncludiSpese
            Case CStr(1)
              lRet = Me.IncludiIncassi
          End Select
          If lRet Then
            lRet = PuòEssereEsportato(.LinkEsercizio, pEl)
          End If
        End If
      End With

    ElseIf TypeOf pEl Is CRegistrazioneContabile_Dettaglio Then
      With CType(pEl, CRegistrazioneContabile_Dettaglio)
        ' Details, payments and invoices follow their accounting entry, which in turn follows its
        ' year.
        lRet = PuòEssereEsportato(.LinkRegistrazioneContabile, pEl)
      End With
    ElseIf TypeOf pEl Is CRegistrazioneContabile_Pagamento Then
      With CType(pEl, CRegistrazioneContabile_Pagamento)
        lRet = PuòEssereEsportato(.LinkRegistrazioneContabile, pEl)
      End With
    ElseIf TypeOf pEl Is CFattura Then
      With CType(pEl, CFattura)
        lRet = PuòEssereEsportato(.LinkRegistrazioneContabile, pEl)
      End With

    ElseIf TypeOf pEl Is CGruppoRate_Anagrafica Then
      With CType(pEl, CGruppoRate_Anagrafica)
        lRet = PuòEssereEsportato(.LinkGruppoRate, pEl)
      End With

    ElseIf TypeOf pEl Is CGruppoRate Then
      With CType(pEl, CGruppoRate)
        lRet = PuòEssereEsportato(.LinkEsercizio, pEl)
      End With

    ElseIf TypeOf pEl Is CPresenzaAssemblea Then
      With CType(pEl, CPresenzaAssemblea)
        lRet = PuòEssereEsportato(.LinkVerbale, pEl)
      End With

    ElseIf TypeOf pEl Is CVerbale Then
      With CType(pEl, CVerbale)
        lRet = PuòEssereEsportato(.LinkAssemblea, pEl)
      End With

    ElseIf TypeOf pEl Is CAssemblea Then
      ' The assembly needs the option and a selected year. Agenda items, minutes, discussions,
      ' votes, vote details, attendance and delegations all end here through their links.
      lRet = Me.IncludiAssemblee
      If lRet Then
        With CType(pEl, CAssemblea)
          lRet = PuòEssereEsportato(.LinkEsercizio, pEl)
        End With
      End If

    ElseIf TypeOf pEl Is COrdineDelGiorno Then
      With CType(pEl, COrdineDelGiorno)
        lRet = PuòEssereEsportato(.LinkAssemblea, pEl)
      End With

    ElseIf TypeOf pEl Is CDettaglioVotazioneVerbale Then
      With CType(pEl, CDettaglioVotazioneVerbale)
        lRet = PuòEssereEsportato(.LinkVotazione, pEl)
      End With

    ElseIf TypeOf pEl Is CVotazioneVerbale Then
      With CType(pEl, CVotazioneVerbale)
        lRet = PuòEssereEsportato(.LinkDiscussione, pEl)
      End With

    ElseIf TypeOf pEl Is CDelegheAssemblea Then
      With CType(pEl, CDelegheAssemblea)
        lRet = PuòEssereEsportato(.LinkPresenza, pEl)
      End With

    ElseIf TypeOf pEl Is CPresenzaAssemblea Then
      With CType(pEl, CPresenzaAssemblea)
        lRet = PuòEssereEsportato(.LinkVerbale, pEl)
      End With

    ElseIf TypeOf pEl Is CDelegheAssemblea_UI Then
      With CType(pEl, CDelegheAssemblea_UI)
        lRet = PuòEssereEsportato(.LinkDelega, pEl)
      End With

    ElseIf TypeOf pEl Is CDiscussioneOrdineDelGiorno Then
      With CType(pEl, CDiscussioneOrdineDelGiorno)
        lRet = PuòEssereEsportato(.LinkVerbale, pEl)
      End With

    ElseIf TypeOf pEl Is CAllegato Then
      ' Attachments go in only when archives are merged.
      lRet = Me.UnioneArchivi

    ElseIf TypeOf pEl Is CPonteCondominioConto Then
      With CType(pEl, CPonteCondominioConto)
        lRet = PuòEssereEsportato(.LinkCondominio, pEl)
      End With

    ElseIf TypeOf pEl Is CContoCorrente Then
      ' Bank accounts, banks, branches and role percentages are always included, with no link
      ' check.
      lRet = True

    ElseIf TypeOf pEl Is CPonteEsercizioConto Then
      With CType(pEl, CPonteEsercizioConto)
        lRet = PuòEssereEsportato(.LinkEsercizio, pEl)
      End With

    ElseIf TypeOf pEl Is CBanca Then
      lRet = True

    ElseIf TypeOf pEl Is CFiliale Then
      lRet = True

    ElseIf TypeOf pEl Is CNumeroUtile Then
      lRet = Me.IncludiNumeriUtili

    ElseIf TypeOf pEl Is CTabellaMillesimale Then
      With CType(pEl, CTabellaMillesimale)
        ' Millesimal tables follow their year. Unit millesimals and period totals follow their
        ' table.
        lRet = PuòEssereEsportato(.LinkEsercizio, pEl)
      End With

    ElseIf TypeOf pEl Is CMillesimiUI Then
      With CType(pEl, CMillesimiUI)
        lRet = PuòEssereEsportato(.LinkTabella, pEl)
      End With
    ElseIf TypeOf pEl Is CPercentualeRuoli Then
      lRet = True

    ElseIf TypeOf pEl Is CTotaleMillesimiPerPeriodo Then
      With CType(pEl, CTotaleMillesimiPerPeriodo)
        lRet = PuòEssereEsportato(.LinkTabella, pEl)
      End With

    ElseIf TypeOf pEl Is CGruppoRate Then
      With CType(pEl, CGruppoRate)
        lRet = PuòEssereEsportato(.LinkEsercizio, pEl)
      End With

    ElseIf TypeOf pEl Is CGruppoRate_Anagrafica Then
      With CType(pEl, CGruppoRate_Anagrafica)
        lRet = PuòEssereEsportato(.LinkGruppoRate, pEl)
      End With

    ElseIf TypeOf pEl Is CGruppoRate_QuotaPersona Then
      With CType(pEl, CGruppoRate_QuotaPersona)
        ' A per-person rate quota follows its rate-group registry entry, which follows its group
        ' and then the year.
        lRet = PuòEssereEsportato(.LinkGruppoRate_Anagrafica, pEl)
      End With

    ElseIf TypeOf pEl Is CGruppoRate_RateAcconto Then
      With CType(pEl, CGruppoRate_RateAcconto)
        ' An advance rate passes if either its own group or its advance group passes. The second
        ' link is checked only when the first fails.
        lRet = PuòEssereEsportato(.LinkGruppoRate, pEl)
        If Not lRet Then
          lRet = PuòEssereEsportato(.LinkGruppoRateAcconto, pEl)
        End If
      End With

    ElseIf TypeOf pEl Is CGruppoRate_Ripartizione Then
      With CType(pEl, CGruppoRate_Ripartizione)
        lRet = PuòEssereEsportato(.LinkGruppoRate, pEl)
      End With

    ElseIf TypeOf pEl Is CGruppoRate_Scadenza Then
      With CType(pEl, CGruppoRate_Scadenza)
        lRet = PuòEssereEsportato(.LinkGruppoRate, pEl)
      End With

    ElseIf TypeOf pEl Is CRata Then
      ' A rate needs IncludiRate and then follows its quota chain: quota, registry entry, group,
      ' year.
      lRet = Me.IncludiRate
      If lRet Then
        With CType(pEl, CRata)
          lRet = PuòEssereEsportato(.LinkGruppoRate_QuotaPersona, pEl)
        End With
      End If

    ElseIf TypeOf pEl Is CCapitolo Then
      ' A chapter needs the chart-of-accounts option and a table in a selected year. Sub-chapters,
      ' their preventive details and staircase splits follow the chapter.
      lRet = Me.IncludiPianoDeiConti
      If lRet Then
        With CType(pEl, CCapitolo)
          lRet = PuòEssereEsportato(.LinkTabellaMillesimale, pEl)
          If Not lRet AndAlso MainController.IsDebugging Then
            Stop
          End If
        End With
      End If

    ElseIf TypeOf pEl Is CSottocapitolo Then
      With CType(pEl, CSottocapitolo)
        lRet = PuòEssereEsportato(.LinkCapitolo, pEl)
      End With

    ElseIf TypeOf pEl Is CSottocapitoloDettaglioPreventivo Then
      With CType(pEl, CSottocapitoloDettaglioPreventivo)
        lRet = PuòEssereEsportato(.LinkSottocapitolo, pEl)
      End With

    ElseIf TypeOf pEl Is CSottocapitoloScala Then
      With CType(pEl, CSottocapitoloScala)
        lRet = PuòEssereEsportato(.LinkSottocapitolo, pEl)
      End With

    ElseIf TypeOf pEl Is CRegolaDiRipartizione Then
      With CType(pEl, CRegolaDiRipartizione)
        ' Allocation rules follow their year, and rule details follow their rule.
        lRet = PuòEssereEsportato(.LinkEsercizio, pEl)
      End With

    ElseIf TypeOf pEl Is CRegolaDiRipartizione_Dettaglio Then
      With CType(pEl, CRegolaDiRipartizione_Dettaglio)
        lRet = PuòEssereEsportato(.LinkRegolaDiRipartizione, pEl)
      End With

    ElseIf TypeOf pEl Is CPonteAnagraficaConto Then
      ' Account links and secondary categories are always included; suppliers follow their
      ' condominium.
      lRet = True

    ElseIf TypeOf pEl Is CFornitoreCondominio Then
      With CType(pEl, CFornitoreCondominio)
        lRet = PuòEssereEsportato(.LinkCondominio, pEl)
      End With

    ElseIf TypeOf pEl Is CAnagrafica_CategoriaSecondaria Then
      lRet = True

    ElseIf TypeOf pEl Is CF24 Then
      With CType(pEl, CF24)
        ' An F24 without a payment date stays False. With a date, its condominium must be selected
        ' and the date must not be earlier than the first start among that condominium's selected
        ' years. If the condominium has no selected years, the far-future start rejects it.
        If .DataVersamento <> Nothing Then
          lRet = PuòEssereEsportato(.LinkCondominio, pEl)
          If lRet Then
            lEsercizi = GetEserciziDiQuestoCondominio(.LinkCondominio)
            lRet = GetDataInizioDiQuestiEsercizi(lEsercizi) <= .DataVersamento
          End If
        End If
      End With

    ElseIf TypeOf pEl Is CF24_Erario_Dettaglio Then
      With CType(pEl, CF24_Erario_Dettaglio)
        ' F24 tax details follow their F24.
        lRet = PuòEssereEsportato(.LinkF24, pEl)
      End With

    ElseIf TypeOf pEl Is CContatore Then
      With CType(pEl, CContatore)
        lRet = PuòEssereEsportato(.LinkCondominio, pEl)
      End With

    ElseIf TypeOf pEl Is CContatore_Lettura Then
      With CType(pEl, CContatore_Lettura)
        ' A reading needs its meter's condominium to be selected. If the reading has a millesimal
        ' table, the table's year decides. Otherwise the reading date must not be earlier than the
        ' first start of the condominium's selected years.
        lRet = PuòEssereEsportato(.LinkContatore, pEl)
        If lRet Then
          If AssignedAndSet(.LinkTabellaMillesimale) Then
            lRet = PuòEssereEsportato(.LinkTabellaMillesimale, pEl)
          Else
            lEsercizi = GetEserciziDiQuestoCondominio(.LinkContatore.LinkCondominio)
            lRet = GetDataInizioDiQuestiEsercizi(lEsercizi) <= .Data
          End If
        End If
      End With

    ElseIf TypeOf pEl Is CContatore_Lettura_Fascia Then
      With CType(pEl, CContatore_Lettura_Fascia)
        ' Reading bands and per-unit readings follow their reading.
        lRet = PuòEssereEsportato(.LinkContatore_Lettura, pEl)
      End With

    ElseIf TypeOf pEl Is CContatore_Lettura_UI Then
      With CType(pEl, CContatore_Lettura_UI)
        lRet = PuòEssereEsportato(.LinkContatore_Lettura, pEl)
      End With

    ElseIf TypeOf pEl Is CSchedaLavoro Then
      With CType(pEl, CSchedaLavoro)
        ' A work sheet needs a condominium link, the work-sheet option and a selected condominium.
        ' With the online-only option, sheets marked NonSpedireSuSito are also dropped. Incarichi,
        ' units and claims follow the sheet; interventions follow the incarico.
        If AssignedAndSet(.LinkCondominio) Then
          lRet = Me.IncludiSchedeLavoro
          If lRet Then
            lRet = PuòEssereEsportato(.LinkCondominio, pEl)
            If lRet Then
              If Me.IncludiSoloSchedeLavoroGecoonline Then
                lRet = Not .NonSpedireSuSito
              End If
            End If
          End If
        End If
      End With

    ElseIf TypeOf pEl Is CSchedaLavoro_Incarico Then
      With CType(pEl, CSchedaLavoro_Incarico)
        lRet = PuòEssereEsportato(.LinkSchedaLavoro, pEl)
      End With

    ElseIf TypeOf pEl Is CSchedaLavoro_Intervento Then
      With CType(pEl, CSchedaLavoro_Intervento)
        lRet = PuòEssereEsportato(.LinkSchedaLavoroIncarico, pEl)
      End With
    ElseIf TypeOf pEl Is CSchedaLavoro_UI Then
      With CType(pEl, CSchedaLavoro_UI)
        lRet = PuòEssereEsportato(.LinkSchedaLavoro, pEl)
      End With
    ElseIf TypeOf pEl Is CSchedaLavoro_Sinistro Then
      With CType(pEl, CSchedaLavoro_Sinistro)
        lRet = PuòEssereEsportato(.LinkSchedaLavoro, pEl)
      End With

    ElseIf TypeOf pEl Is CAscensore Then
      With CType(pEl, CAscensore)
        ' Lifts and insurance policies follow their condominium.
        lRet = PuòEssereEsportato(.LinkCondominio, pEl)
      End With

    ElseIf TypeOf pEl Is CPolizza Then
      With CType(pEl, CPolizza)
        lRet = PuòEssereEsportato(.LinkCondominio, pEl)
      End With

    ElseIf TypeOf pEl Is CAltriResponsabiliPrivacyCondominio Then
      lRet = UnioneArchivi
    ElseIf TypeOf pEl Is CBeneComune Then
      ' Common goods need both the option and a selected condominium; otherwise they stay False.
      If IncludiBeniComuni Then
        With CType(pEl, CBeneComune)
          lRet = PuòEssereEsportato(.LinkCondominio, pEl)
        End With
      End If

    ElseIf TypeOf pEl Is CStoricoNonConformità Then
      With CType(pEl, CStoricoNonConformità)
        lRet = PuòEssereEsportato(.LinkBeneComune, pEl)
      End With
    ElseIf TypeOf pEl Is CCatalogoBeneComuni Then
      lRet = Me.UnioneArchivi
    ElseIf TypeOf pEl Is CFatturaStudio Then
      ' A study invoice needs the merge flag and an administrator linked to a selected
      ' condominium. If the invoice's registry entry has a condominium, that condominium's
      ' selection replaces the administrator result. For example, a linked administrator with an
      ' unselected condominium gives False.
      lRet = Me.UnioneArchivi
      If lRet Then
        With CType(pEl, CFatturaStudio)
          If lRet Then
            lRet = IsAmministratoreCollegatoACondominioDaEsportare(.LinkAmministratore.Id)
            If AssignedAndSet(.LinkAnagrafica.LinkCondominio) Then
              lRet = IsCondominioDaEsportare(.LinkAnagrafica.LinkCondominio.Id)
            End If
          Else
            If MainController.IsDebugging Then
              Stop
            End If
          End If
        End With
      End If
    ElseIf TypeOf pEl Is CFatturaStudio_Dettaglio Then
      ' Study invoice details and due dates depend only on the merge flag.
      lRet = Me.UnioneArchivi
    ElseIf TypeOf pEl Is CEmail_Account Then
      ' Email accounts are never exported.
      lRet = False
    ElseIf TypeOf pEl Is CFatturaStudio_Scadenza Then
      lRet = Me.UnioneArchivi
    ElseIf TypeOf pEl Is CDiritto Then
      With CType(pEl, CDiritto)
        ' A right whose IdOggetto is -1, or whose type is neither condominium nor year, follows
        ' the merge flag. Condominium and year rights follow the selection of the object they
        ' point to.
        If .IdOggetto = -1 Then
          lRet = Me.UnioneArchivi
        Else
          If .TipoOggetto = eTipoDiritto.Condomini Then
            lRet = IsCondominioDaEsportare(.IdOggetto)
          ElseIf .TipoOggetto = eTipoDiritto.Esercizi Then
            lRet = IsEserciziDaEsportare(.IdOggetto)
          Else
            lRet = Me.UnioneArchivi
          End If
        End If
      End With
    ElseIf TypeOf pEl Is CGecoonline_Documento Then
      If Me.UnioneArchivi Then
        ' An online document needs the merge flag and an attachment whose rights pass
        ' VerificaDirittiGeCoOnline. A document with no attachment stays False.
        Dim lAll As CAllegato = CType(pEl, CGecoonline_Documento).GetAllegato
        If lAll IsNot Nothing Then
          lRet = VerificaDirittiGeCoOnline(lAll.DirittiGecoonline)
        End If
      End If
    ElseIf TypeOf pEl Is CGecoonline_Notizia Then
      If Me.UnioneArchivi Then
        With CType(pEl, CGecoonline_Notizia)
          ' Online news items are checked on their own rights collection, under the same merge
          ' condition.
          lRet = VerificaDirittiGeCoOnline(.Diritti)
        End With
      End If
    Else
      ' Any type not listed above is excluded, and the debugger halts when debugging.
      lRet = False
      If MainController.IsDebugging Then
        Stop
      End If
    End If

    PuòEssereEsportato = lRet

  End Function
  ''' <summary>
  ''' The check has two stages. First, at least one condominium right must have IdOggetto -1 or
  ''' point to a selected condominium; with no condominium rights the result is False. Then, if any
  ''' year rights exist, at least one must be -1 or point to a selected year. With no year rights
  ''' the first result stands. For example, a selected condominium plus one unselected year gives
  ''' False.
  ''' </summary>
  Private Function VerificaDirittiGeCoOnline(ByRef pDiritti As CPerCollection) As Boolean
    Dim lRet As Boolean = False
    Dim lDiritto As CDiritto
    Dim lCol As CPerCollection
    lCol = DIRITTI_GetOggettiPerTipo(pDiritti, eTipoDiritto.Condomini)
    For Each lDiritto In lCol
      If lDiritto.IdOggetto = -1 OrElse IsCondominioDaEsportare(lDiritto.IdOggetto) Then
        lRet = True
      End If
    Next

    If lRet Then
      lCol = DIRITTI_GetOggettiPerTipo(pDiritti, eTipoDiritto.Esercizi)
      If lCol.Count > 0 Then
        lRet = False
        For Each lDiritto In lCol
          If lDiritto.IdOggetto = -1 OrElse IsEserciziDaEsportare(lDiritto.IdOggetto) Then
            lRet = True
          End If
        Next
      End If
    End If

    VerificaDirittiGeCoOnline = lRet
  End Function

  ''' <summary>
  ''' Appends a start tag, one line per modified-field entry, and an end tag. WriteAllText is called
  ''' with append True, so the calling order decides where this block falls in the file. On any
  ''' exception, two log entries are added (the text being written, then the exception message) and
  ''' False is returned. Lines already written stay in the file.
  ''' </summary>
  Public Function SalvaCampiModificati(pFile As String, ByRef pLog As List(Of CMessaggio), pGruppoLog As String) As Boolean
    Dim lEnc As System.Text.Encoding = MainPassaggioConsegne.GetEncoding
    Dim lEl As CPassaggioConsegne_CampoModificato
    Dim lText As String
    Dim lMsgErr As CMessaggio
    Dim lRet As Boolean
    Dim lP As New CProgressoOperazione

    Try
      lText = MainPassaggioConsegne.GetTagInizioCampiModificati() & vbCrLf
      My.Computer.FileSystem.WriteAllText(pFile, lText, True, lEnc)

      ' The progress total is the entry count. The step is 1 below 10 entries and Count \ 10
      ' otherwise; for example, 250 entries update every 25.
      lP.Inizializza(,, Me.CampiModificati.Count, IIf(Me.CampiModificati.Count < 10, 1, Me.CampiModificati.Count \ 10))
      lP.Aggiorna(0, "Creazione file", "Esportazione dati campi modificati")
      Dim lCont As Integer = 0
      For Each lKeyEl As KeyValuePair(Of String, CPassaggioConsegne_CampoModificato) In Me.CampiModificati
        lCont += 1
        lEl = lKeyEl.Value
        ' Line layout: element id | element table | external id | external table | field |
        ' text-linker flag.
        lText = lEl.IdElemento & "|" & lEl.TabellaElemento & "|" & lEl.IdEsterno & "|" & lEl.TabellaEsterna
        ' The text-linker flag is written as an integer through BooleanToInteger.
        lText &= "|" & lEl.Campo & "|" & BooleanToInteger(lEl.IsLinkerTestuale)
        lText &= vbCrLf
        My.Computer.FileSystem.WriteAllText(pFile, lText, True, lEnc)
        lP.Aggiorna(lCont)
      Next

      lText = MainPassaggioConsegne.GetTagFineCampiModificati() & vbCrLf
      My.Computer.FileSystem.WriteAllText(pFile, lText, True, lEnc)
      lRet = True
    Catch ex As Exception
      lMsgErr = New CMessaggio(My.Resources.Lvw_Errore16, "Riferimento: " & lText, pGruppoLog)
      pLog.Add(lMsgErr)
      lMsgErr = New CMessaggio(Nothing, " - " & ex.Message, pGruppoLog)
      pLog.Add(lMsgErr)
    End Try
    ' Progress is ended after the Try block, so it is closed whether writing succeeded or not.
    If lP IsNot Nothing Then
      lP.Termina()
      lP = Nothing
    End If
    SalvaCampiModificati = lRet
  End Function

  ''' <summary>
  ''' Writes a block with one line: client code | company name | database version from
  ''' MainInstaller. On failure it logs the same two entries and returns False.
  ''' </summary>
  Public Function SalvaDatiLicenzaOrigine(pFile As String, ByRef pLog As List(Of CMessaggio), pGruppoLog As String) As Boolean
    Dim lEnc As System.Text.Encoding = MainPassaggioConsegne.GetEncoding
    Dim lText As String = ""
    Dim lMsgErr As CMessaggio
    Dim lRet As Boolean = False

    Try
      lText = MainPassaggioConsegne.GetTagInizioDatiLicenza() & vbCrLf
      My.Computer.FileSystem.WriteAllText(pFile, lText, True, lEnc)

      With MainInstaller.AnagraficaStudio
        lText = .CodiceCliente & "|" & .RagioneSociale & "|" & MainInstaller.ParametriDiVersione.VersioneAttualeNelDB
        lText &= vbCrLf
      End With
      My.Computer.FileSystem.WriteAllText(pFile, lText, True, lEnc)

      lText = MainPassaggioConsegne.GetTagFineDatiLicenza() & vbCrLf
      My.Computer.FileSystem.WriteAllText(pFile, lText, True, lEnc)
      lRet = True
    Catch ex As Exception
      lMsgErr = New CMessaggio(My.Resources.Lvw_Errore16, "Riferimento: " & lText, pGruppoLog)
      pLog.Add(lMsgErr)
      lMsgErr = New CMessaggio(Nothing, " - " & ex.Message, pGruppoLog)
      pLog.Add(lMsgErr)
    End Try

    SalvaDatiLicenzaOrigine = lRet

  End Function

  Public Function SalvaDatiCondominiEsportati(pFile As String, ByRef pLog As List(Of CMessaggio), pGruppoLog As String) As Boolean
    Dim lEnc As System.Text.Encoding = MainPassaggioConsegne.GetEncoding
    Dim lText As String = ""
    Dim lMsgErr As CMessaggio
    Dim lRet As Boolean = False

    Try
      lText = MainPassaggioConsegne.GetTagInizioDatiCondomini() & vbCrLf
      My.Computer.FileSystem.WriteAllText(pFile, lText, True, lEnc)

      ' One line per selected condominium: name | fiscal code, written in the order of the
      ' collection.
      For Each lCondominio As CCondominio In MainDB.PassaggioConsegne.Condomini
        With lCondominio
          lText = .Nome & "|" & .CodiceFiscale
          lText &= vbCrLf
        End With
        My.Computer.FileSystem.WriteAllText(pFile, lText, True, lEnc)
      Next

      lText = MainPassaggioConsegne.GetTagFineDatiCondomini & vbCrLf
      My.Computer.FileSystem.WriteAllText(pFile, lText, True, lEnc)
      lRet = True
    Catch ex As Exception
      lMsgErr = New CMessaggio(My.Resources.Lvw_Errore16, "Riferimento: " & lText, pGruppoLog)
      pLog.Add(lMsgErr)
      lMsgErr = New CMessaggio(Nothing, " - " & ex.Message, pGruppoLog)
      pLog.Add(lMsgErr)
    End Try

    SalvaDatiCondominiEsportati = lRet

  End Function
  ''' <summary>
  ''' Writes one line per active secondary service for the selected condominiums: main service type
  ''' value | type description | condominium fiscal code | condominium name. Errors are logged as in
  ''' the other Salva* methods.
  ''' </summary>
  Public Function SalvaDatiServiziAttivi(pFile As String, ByRef pLog As List(Of CMessaggio), pGruppoLog As String) As Boolean
    Dim lEnc As System.Text.Encoding = MainPassaggioConsegne.GetEncoding
    Dim lText As String = ""
    Dim lMsgErr As CMessaggio
    Dim lRet As Boolean = False
    Dim lLista As CPerCollection

    Try
      lText = MainPassaggioConsegne.GetTagInizioDatiServizi() & vbCrLf
      My.Computer.FileSystem.WriteAllText(pFile, lText, True, lEnc)

      ' The list comes from MainGestoreServizi for the selected condominiums, called with True. If
      ' this call throws, the logged reference is the start-tag text.
      lLista = MainGestoreServizi.GetServiziSecondariCondominiali(MainDB.PassaggioConsegne.Condomini, True)
      lText = ""
      For Each lServizioSecondario As CGestoreServizi_Secondario_Condominiale In lLista
        With lServizioSecondario
          lText = .LinkServizioPrincipale.LinkTipo.Valore & "|" & .LinkServizioPrincipale.LinkTipo.Descrizione & "|" & .LinkCondominio.CodiceFiscale & "|" & .LinkCondominio.Nome
          lText &= vbCrLf
        End With
        My.Computer.FileSystem.WriteAllText(pFile, lText, True, lEnc)
      Next

      lText = MainPassaggioConsegne.GetTagFineDatiServizi & vbCrLf
      My.Computer.FileSystem.WriteAllText(pFile, lText, True, lEnc)
      lRet = True
    Catch ex As Exception
      lMsgErr = New CMessaggio(My.Resources.Lvw_Errore16, "Riferimento: " & lText, pGruppoLog)
      pLog.Add(lMsgErr)
      lMsgErr = New CMessaggio(Nothing, " - " & ex.Message, pGruppoLog)
      pLog.Add(lMsgErr)
    End Try

    SalvaDatiServiziAttivi = lRet

  End Function
End Class
