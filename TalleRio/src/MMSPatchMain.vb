' Runs one-off database upgrade steps, each a function taking the sender and a checklist and
' returning whether the step succeeded. Some steps seed catalogue entries: the Agenda domain with
' its 'TipiAgenda' values and its protection flag, and the agenda time units. Others rebuild
' agenda entries from existing records, fill null columns with defaults, or move older parameters
' into newer settings objects. The Agenda steps build on each other: the domain and sub-domain
' rows come before the 'TipiAgenda' values, and the protect step walks that collection. Several
' steps only touch rows or entries still missing, so running them again changes nothing new.
Partial Public Module mMSPatch

  ''' <summary>
  ''' Builds a three-level catalogue: a domain row named 'Agenda', a sub-domain row 'TipiAgenda'
  ''' that points back to it, and then the agenda type values. Each level is looked up first and
  ''' created only if absent. The first failing save returns False, and rows already written stay in
  ''' place.
  ''' </summary>
  Public Function PatchCreaCatalogoAgenda(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
    Dim mCatalogo As CCatalogo
    Dim vSottoDominio As CCatalogo
    Dim mSQL As String

    ' The same collection is reused for both lookups, so each Count test reads the result of the
    ' query loaded just before it.
    Dim mCollectionCatalogo As New CPerCollection(True, , MainDB)

    '
    ' Controlliamo se esiste il catalogo
    '
    mSQL = "Select * From Catalogo"
    mSQL &= " Where Catalogo.Dominio = 'Catalogo'"
    mSQL &= " And Catalogo.Descrizione = 'Agenda'"
    mSQL &= " And Catalogo.Sotto_Dominio = 'Tipi_Dominio'"
    mCollectionCatalogo.CaricaDaQuery(mSQL, True, MainDB, GetType(CCatalogo), "", True)

    ' With no match a protected domain row is created; otherwise the first row found is used, so
    ' duplicates beyond it are ignored.
    If mCollectionCatalogo.Count = 0 Then
      mCatalogo = New CCatalogo
      mCatalogo.Dominio = "Catalogo"
      mCatalogo.SottoDominio = "Tipi_Dominio"
      mCatalogo.Proteggi = True
      mCatalogo.Descrizione = "Agenda"
      mCatalogo.DescrizioneBreve = "AGE"
      mCatalogo.DescrizionePlurale = "Agenda"
      If mCatalogo.Persisti(True, True, False, , False, True, True) <> SQL_RISULTATO.SR_OK Then
        MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: dominio 'Catalogo'", "Patch")
        Return False
      End If
    Else
      mCatalogo = mCollectionCatalogo(0)
    End If

    '
    'AGENDA
    '
    '
    'SottoDominio
    '
    mSQL = "Select * From Catalogo"
    ' The sub-domain's Dominio is the parent's Descrizione, 'Agenda' whether the parent was just
    ' created or loaded, so the parent must be resolved first.
    mSQL &= " Where Catalogo.Dominio = " & MainDB.SqlString(mCatalogo.Descrizione)
    mSQL &= " And Catalogo.Descrizione = 'TipiAgenda'"
    mSQL &= " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
    mCollectionCatalogo.CaricaDaQuery(mSQL, True, MainDB, GetType(CCatalogo), "", True)
    If mCollectionCatalogo.Count = 0 Then
      vSottoDominio = New CCatalogo
      vSottoDominio.Dominio = mCatalogo.Descrizione
      vSottoDominio.SottoDominio = "Tipi_Sotto_Dominio"
      vSottoDominio.Proteggi = True
      vSottoDominio.Descrizione = "TipiAgenda"
      vSottoDominio.DescrizioneBreve = "TipiAgenda"
      vSottoDominio.DescrizionePlurale = "TipiAgenda"
      If vSottoDominio.Persisti(True, True, False, , False, True, True) <> SQL_RISULTATO.SR_OK Then
        MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: sottodominio " & MainDB.SqlString(vSottoDominio.Descrizione), "Patch")
        Return False
      End If
    End If

    '
    ' Valori del catalogo
    '
    If Not Assigned(CatalogoGlobale_Crea("TipiAgenda", "GEN", "Scadenza generica", True, , , , CStr(0))) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: TipiAgenda 'GEN' ", "Patch")
      Return False
    End If
    If Not Assigned(CatalogoGlobale_Crea("TipiAgenda", "POLI", "Polizza assicurazione", True, , , , TipoElementoAgenda.evPolizzaAssicurazione)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: TipiAgenda 'POLI' ", "Patch")
      Return False
    End If
    If Not Assigned(CatalogoGlobale_Crea("TipiAgenda", "SINC", "Scadenza lavoro - incarico", True, , , , TipoElementoAgenda.evSinistro)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: TipiAgenda 'SINC' ", "Patch")
      Return False
    End If
    If Not Assigned(CatalogoGlobale_Crea("TipiAgenda", "ESE", "Chiusura esercizio", True, , , , TipoElementoAgenda.evEsercizio)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: TipiAgenda 'ESE' ", "Patch")
      Return False
    End If
    If Not Assigned(CatalogoGlobale_Crea("TipiAgenda", "CONV", "Convocazione assemblea", True, , , , TipoElementoAgenda.evAssemblea)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: TipiAgenda 'CONV' ", "Patch")
      Return False
    End If
    If Not Assigned(CatalogoGlobale_Crea("TipiAgenda", "RAT", "Scadenza rate", True, , , , TipoElementoAgenda.evGruppoRate_Scadenza)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: TipiAgenda 'RAT' ", "Patch")
      Return False
    End If
    If Not Assigned(CatalogoGlobale_Crea("TipiAgenda", "DURC", "Scadenza DURC", True, , , , TipoElementoAgenda.evDurc)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: TipiAgenda 'DURC' ", "Patch")
      Return False
    End If

    If Not Assigned(CatalogoGlobale_Crea("TipiAgenda", "VIS", "Scadenza visura", True, , , , TipoElementoAgenda.evVisura)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: TipiAgenda 'VIS' ", "Patch")
      Return False
    End If

    If Not Assigned(CatalogoGlobale_Crea("TipiAgenda", "RSOLL", "Registro solleciti", True, , , , TipoElementoAgenda.evRegistroSolleciti)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: TipiAgenda 'RSOLL' ", "Patch")
      Return False
    End If

    If Not Assigned(CatalogoGlobale_Crea("TipiAgenda", "ASCCO", "Ascensori - manutenzioni", True, , , , TipoElementoAgenda.evAscensori)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: TipiAgenda 'ASCCO' ", "Patch")
      Return False
    End If
    If Not Assigned(CatalogoGlobale_Crea("TipiAgenda", "ASCRE", "Ascensori - revisioni", True, , , , TipoElementoAgenda.evAscensori_Ministero)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: TipiAgenda 'ASCRE' ", "Patch")
      Return False
    End If

    If Not Assigned(CatalogoGlobale_Crea("TipiAgenda", "PAGFATT", "Fatture - pagamenti", True, , , , TipoElementoAgenda.evFattura_PagamentoPrevisto)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: TipiAgenda 'PAGFATT' ", "Patch")
      Return False
    End If

    Return True
  End Function

  ''' <summary>
  ''' Sets Proteggi on every 'TipiAgenda' entry that lacks it and saves only those. The save results
  ''' are not checked, so the function returns True even if a save fails.
  ''' </summary>
  Public Function PatchProteggiCatalogoAgenda(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
    Dim mTipoAgenda As CCatalogo

    For Each mTipoAgenda In MainDB.TrovaCollezioneGlobale("TipiAgenda")
      If Not mTipoAgenda.Proteggi Then
        mTipoAgenda.Proteggi = True
        mTipoAgenda.Persisti(True, True, True)
      End If
    Next

    Return True
  End Function

  ''' <summary>
  ''' Rebuilds agenda entries from existing records: policies, assemblies, instalment due dates,
  ''' financial years, open work assignments, reminder register entries and lifts. Each source has
  ''' its own Try block whose exceptions are swallowed, so one failing source does not stop the
  ''' rest, and the function always returns True.
  ''' </summary>
  Public Function PatchCreaSistemaAgenda(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
    Dim mSQL As String

    Dim mCollection As CPerCollection
    Dim vCollectionAgenda As CPerCollection

    Dim myProgresso As New CProgressoOperazione


    '
    ' Creiamo le unità di misura
    '
    CatalogoGlobale_Crea("Tipi Unità Misura Agenda", "GG", "Giorno", True, , , , , "Giorni")
    CatalogoGlobale_Crea("Tipi Unità Misura Agenda", "MM", "Mese", True, , , , , "Mesi")
    CatalogoGlobale_Crea("Tipi Unità Misura Agenda", "WK", "Settimana", True, , , , , "Settimane")

    CatalogoGlobale_Crea("Tipi Unità Misura Agenda", "HH", "Ora", True, , , , , "Ore")
    CatalogoGlobale_Crea("Tipi Unità Misura Agenda", "MIN", "Minuto", True, , , , , "Minuti")

    ' Inizializziamo l'oggetto di stato
    myProgresso.Inizializza(True, 0, 8, 1,)

    ' ASSICURAZIONE
    myProgresso.Aggiorna(1, "Creazione agenda", "Assicurazioni")
    Try
      ' Each section follows the same pattern: load the type, add join or filter conditions, and
      ' load. For each record, AggiornaInAgenda returns the agenda entries it needs, and they are
      ' saved only when the collection is assigned and not empty.
      vCollectionAgenda = New CPerCollection(True, vSender)
      vCollectionAgenda.CaricaElementi(GetType(CPolizza), , , , , , , True)

      ' Joins each policy to its condominium and keeps only active policies ('S').
      vCollectionAgenda.ListaCondizioni.AggiungiFiltro("Condomini", "Id", " = ", "Polizze.Id_Condominio", , True, " AND ")
      vCollectionAgenda.ListaCondizioni.AggiungiFiltro("", "Attiva", " = ", "'S'", , True, " AND ")

      vCollectionAgenda.Carica(True)

      If vCollectionAgenda.Count > 0 Then
        For Each vElement In vCollectionAgenda
          mCollection = DirectCast(vElement, CPolizza).AggiornaInAgenda(vSender)
          If Assigned(mCollection) AndAlso mCollection.Count > 0 Then mCollection.Persisti(True)
        Next vElement
      End If
    Catch ex As Exception
    End Try

    ' ASSEMBLEA
    Try
      myProgresso.Aggiorna(2, "Creazione agenda", "Assemblee")
      vCollectionAgenda = New CPerCollection(True, vSender)
      vCollectionAgenda.CaricaElementi(GetType(CAssemblea), , , , , , , True)

      ' Only the join to Esercizi is added, so assemblies are not filtered by any state.
      vCollectionAgenda.ListaCondizioni.AggiungiFiltro("Esercizi", "Id", " = ", "Assemblee.Id_Esercizio", , True, " AND ")

      vCollectionAgenda.Carica(True)

      If vCollectionAgenda.Count > 0 Then
        For Each vElement In vCollectionAgenda
          mCollection = DirectCast(vElement, CAssemblea).AggiornaInAgenda(vSender)
          If Assigned(mCollection) AndAlso mCollection.Count > 0 Then mCollection.Persisti(True)
        Next vElement
      End If
    Catch ex As Exception
    End Try

    '
    ' rate
    Try
      myProgresso.Aggiorna(3, "Creazione agenda", "Rate")
      vCollectionAgenda = New CPerCollection(True, vSender)
      vCollectionAgenda.CaricaElementi(GetType(CGruppoRate_Scadenza), , , , , , , True)
      ' Two joins chain each instalment due date through its instalment group to the group's
      ' financial year.
      vCollectionAgenda.ListaCondizioni.AggiungiFiltro("GruppiRate", "Id", " = ", "GruppiRateScadenze.Id_Gruppo_Rate", , True, " AND ")
      vCollectionAgenda.ListaCondizioni.AggiungiFiltro("Esercizi", "Id", " = ", "GruppiRate.Id_Esercizio", , True, " AND ")
      vCollectionAgenda.Carica(True)
      If vCollectionAgenda.Count > 0 Then
        For Each vElement In vCollectionAgenda
          mCollection = DirectCast(vElement, CGruppoRate_Scadenza).AggiornaInAgenda(vSender)
          If Assigned(mCollection) AndAlso mCollection.Count > 0 Then mCollection.Persisti(True)
        Next vElement
      End If
    Catch ex As Exception
    End Try


    ' ESERCIZI
    Try
      myProgresso.Aggiorna(4, "Creazione agenda", "Esercizi")
      vCollectionAgenda = New CPerCollection(True, vSender)
      vCollectionAgenda.CaricaElementi(GetType(CEsercizio), , , , , , , True)
      vCollectionAgenda.ListaCondizioni.AggiungiFiltro("Condomini", "Id", " = ", "Esercizi.Id_Condominio", , True, " AND ")
      vCollectionAgenda.Carica(True)
      If vCollectionAgenda.Count > 0 Then
        For Each vElement In vCollectionAgenda
          mCollection = DirectCast(vElement, CEsercizio).AggiornaInAgenda(vSender)
          If Assigned(mCollection) AndAlso mCollection.Count > 0 Then mCollection.Persisti(True)
        Next vElement
      End If
    Catch ex As Exception
    End Try

    ' LAVORI - INCARICHI
    Try
      myProgresso.Aggiorna(5, "Creazione agenda", "Lavori - Incarichi")
      ' A subquery selects the Ids of assignments whose work sheet has no outcome and is not
      ' archived; the clauses below add that the assignment itself has no outcome and does have an
      ' expected completion date.
      mSQL = "SELECT SchedelavoriIncarichi.Id From Schedelavori, SchedelavoriIncarichi"
      mSQL &= " WHERE"
      mSQL &= " (Schedelavori.Id_Esito Is Null)"
      mSQL &= " And (Schedelavori.Archiviato = 'N')"
      mSQL &= " And (SchedelavoriIncarichi.Id_Scheda_Lavoro = Schedelavori.Id)"

      ' tutti quelli dove non c'è l'esito  e hanno una data di scadenza
      mSQL &= " And (SchedelavoriIncarichi.Id_Esito Is Null)"
      mSQL &= " And (SchedelavoriIncarichi.Data_Completamento_Previsto Is Not Null)"

      vCollectionAgenda = New CPerCollection(True, vSender)
      vCollectionAgenda.CaricaElementi(GetType(CSchedaLavoro_Incarico), , , , , , , True)
      ' The subquery text is passed as the value of an ' In ' filter on Id, so the outer load only
      ' gets the assignments it selects.
      vCollectionAgenda.ListaCondizioni.AggiungiFiltro("", "Id", " In ", "(" & mSQL & ")", , True, " AND ")
      vCollectionAgenda.Carica(True)
      If vCollectionAgenda.Count > 0 Then
        For Each vElement In vCollectionAgenda
          mCollection = DirectCast(vElement, CSchedaLavoro_Incarico).AggiornaInAgenda(vSender)
          If Assigned(mCollection) AndAlso mCollection.Count > 0 Then mCollection.Persisti(True)
        Next vElement
      End If
    Catch ex As Exception
    End Try

    '
    ' Registro Solleciti
    Try
      myProgresso.Aggiorna(7, "Creazione agenda", "Registro solleciti")
      vCollectionAgenda = New CPerCollection(True, vSender)
      vCollectionAgenda.CaricaElementi(GetType(CRegistroSolleciti_Inviato), , , , , , , True)

      ' Only reminder entries not archived ('N') produce agenda entries.
      vCollectionAgenda.ListaCondizioni.AggiungiFiltro("", "Archiviato", " = ", "'N'", , True, " AND ")

      vCollectionAgenda.Carica(True)
      If vCollectionAgenda.Count > 0 Then
        For Each vElement In vCollectionAgenda
          mCollection = DirectCast(vElement, CRegistroSolleciti_Inviato).AggiornaInAgenda(vSender)
          If Assigned(mCollection) AndAlso mCollection.Count > 0 Then mCollection.Persisti(True)
        Next vElement
      End If

    Catch ex As Exception

    End Try

    '
    ' ASCENSORI
    Try
      myProgresso.Aggiorna(8, "Creazione agenda", "Asensori")
      ' Picks active lifts that have at least one date to schedule: either the next revision or
      ' the contract expiry.
      mSQL = "Select Id From Ascensori Where"
      mSQL &= " Attivo = 'S'"
      mSQL &= " And (Prossima_Revisione Is Not Null Or Scadenza_Contratto Is Not Null)"
      vCollectionAgenda = New CPerCollection(True, vSender)
      vCollectionAgenda.CaricaElementi(GetType(CAscensore), , , , , , , True)
      vCollectionAgenda.ListaCondizioni.AggiungiFiltro("", "Id", " IN ", "(" & mSQL & ")", , True, " AND ")
      vCollectionAgenda.Carica(True)
      If vCollectionAgenda.Count > 0 Then
        For Each vElement In vCollectionAgenda
          mCollection = DirectCast(vElement, CAscensore).AggiornaInAgenda(vSender)
          If Assigned(mCollection) AndAlso mCollection.Count > 0 Then mCollection.Persisti(True)
        Next vElement
      End If
    Catch ex As Exception
    End Try

    ' Segnaliamo la conclusione dell'operazione
    myProgresso.Termina()

    Return True
  End Function


  ''' <summary>
  ''' Clears the three role-specific online flags on every record whose general Online flag is 'N'.
  ''' Rows where Online is NULL do not match the equality test and are left as they are. The result
  ''' is True only when the statement reports srOk.
  ''' </summary>
  Public Function Patch_AggiornaFlagOnlineAnagrafica(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
    Dim mSQL As String

    mSQL = "Update Anagrafica Set Fornitore_Online = 'N', Amministratore_Online = 'N', Condomino_Online = 'N' Where Online = 'N'"
    Return MainDB.ExecuteSqlNow(Nothing, mSQL, -1, Nothing, True, False, True) = SqlRisultato.srOk
  End Function

  Public Function Patch_AggiornaStatoBarcodeAllegati(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
    Dim mSQL As String

    ' Only rows with no barcode state get the value 5, so rows that already have a state keep it
    ' and a second run finds nothing to change.
    mSQL = "Update Allegati Set Stato_Barcode = " & CStr(5) & " Where Stato_Barcode Is Null"
    Return MainDB.ExecuteSqlNow(Nothing, mSQL, -1, Nothing, True, False, True) = SqlRisultato.srOk
  End Function


  Public Function Patch_AggiornaSitoGecoOnlineEsercizio(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
    Dim mSQL As String

    ' Fills only NULLs with 'S'; years with an explicit 'N' keep it.
    mSQL = "Update Esercizi Set Sito_Gecoonline = 'S' Where Sito_Gecoonline Is Null"
    Return MainDB.ExecuteSqlNow(Nothing, mSQL, -1, Nothing, True, False, True) = SqlRisultato.srOk
  End Function

  Public Function PatchCatalogoModelloBarcodeAllegati(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
    ' The result starts as srNonEseguito, so the function returns False unless
    ' CatalogoGlobale_Crea returns an assigned entry.
    Dim mIstruzioneSql As SqlRisultato = SqlRisultato.srNonEseguito

    If Assigned(CatalogoGlobale_Crea("TipiImpaginazione", "BC", "Codice a barre allegati", True)) Then mIstruzioneSql = SqlRisultato.srOk

    Return mIstruzioneSql = SqlRisultato.srOk
  End Function

  ''' <summary>
  ''' Moves the two local Arxivar settings into LinkImpostazioniLocali. The old parameters are
  ''' deleted only after LinkImpostazioniLocali has been persisted below.
  ''' </summary>
  Public Function Patch_ArxivarUpgradeImpostazioniLocali(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
    Dim vParametro As CParametroSistema
    Dim vParametroCartella As CParametroSistema

    ' The False argument is passed on both lookups; each value is copied only when AssignedAndSet
    ' accepts the parameter, so a missing one leaves the current setting untouched.
    vParametro = MainInstaller().GetParametroLocale("Arxivar", "FileExe", False)
    If AssignedAndSet(vParametro) Then
      MainArxivar.LinkImpostazioniLocali.ExeArxivarLocale = vParametro.ValorePath
    End If

    vParametroCartella = MainInstaller().GetParametroLocale("Arxivar", "CartellaEsporta", False)
    If AssignedAndSet(vParametroCartella) Then
      MainArxivar.LinkImpostazioniLocali.CartellaEsportaArxivarLocale = vParametroCartella.ValorePath
    End If

    ' AndAlso means a save is attempted only when the settings object is no longer psNoModificato.
    ' If neither parameter was copied and the state is unchanged, the save is skipped and the code
    ' goes on to the deletes.
    If MainArxivar.LinkImpostazioniLocali.State <> PerState.psNoModificato AndAlso
       MainArxivar.LinkImpostazioniLocali.Persisti(True, True, True) <> SQL_RISULTATO.SR_OK Then
      ' The Stop breaks into the debugger only under debugging; otherwise the failure just returns
      ' False and both old parameters are left in place.
      If MainController.IsDebugging Then Stop
      Return False
    End If

    If AssignedAndSet(vParametro) Then vParametro.Elimina(True, True, Nothing)
    If AssignedAndSet(vParametroCartella) Then vParametroCartella.Elimina(True, True, Nothing)

    Return True
  End Function

  ''' <summary>
  ''' Copies the 770 Entratel program parameters into the global fiscal settings and records their
  ''' Ids. The settings are saved, and only if the save returns srOk are those parameter rows
  ''' deleted, so a failed save keeps the old values available. GetParametroProgramma must return an
  ''' object for each name, since its properties are read with no check.
  ''' </summary>
  Public Function Patch_CreaParamentriFlussoEntratel(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
    Dim r As Boolean
    Dim x As String
    Dim vList As New List(Of Integer)
    Dim vParametro As CParametroSistema

    vParametro = GetParametroProgramma("770 Entratel", "Causale_H_1040")
    MainFiscali_ImpostazioniGlobali.CausaleH_1040 = vParametro.ValoreStringa
    ' Each migrated parameter's Id goes into vList, which later becomes the delete list.
    vList.Add(vParametro.Id)

    vParametro = GetParametroProgramma("770 Entratel", "Causale_H_1019_1020")
    MainFiscali_ImpostazioniGlobali.CausaleH_1019_1020 = vParametro.ValoreStringa
    vList.Add(vParametro.Id)

    vParametro = GetParametroProgramma("770 Entratel", "Usa_Recapiti_Rappresentate_Fiscale")
    MainFiscali_ImpostazioniGlobali.UsaRecapitiRappresentanteFiscale = vParametro.ValoreBooleano
    vList.Add(vParametro.Id)

    ' For this parameter only the Id is recorded, and no value is copied into the settings.
    vParametro = GetParametroProgramma("770 Entratel", "Data_Scadenza_770")
    vList.Add(vParametro.Id)
    vParametro = GetParametroProgramma("770 Entratel", "Data_Scadenza_CU")

    ' r carries the save result, and the delete statement then overwrites it, so the function
    ' returns True only if both the save and the delete succeed.
    r = MainFiscali_ImpostazioniGlobali.Persisti(True, True, True) = SqlRisultato.srOk
    If r Then
      Dim vSQL As String
      ' The Ids are joined with commas by ListOf_CreaStringaSeparata; for example, Ids 12, 15, 20
      ' and 31 give "Delete From Parametri Where Id In (12,15,20,31)".
      x = ListOf_CreaStringaSeparata(vList, ",")
      vSQL = "Delete From Parametri Where Id In (" & x & ")"
      r = MainDB.ExecuteSqlNow(Nothing, vSQL, -1, Nothing, True, False, False) = SqlRisultato.srOk
    End If

    Return r
  End Function

End Module
