' Holds the upgrade steps that bring a user database to a given version; each region groups the
' steps for one version. Most steps follow one order: find a parent domain in Catalogo, create its
' sub-domain row if it is absent, add entries through CatalogoGlobale_Crea, then run SQL updates
' that fill or remap existing rows using the new entries' Ids. Every function reads and writes
' through the shared MainDB and logs errors through MainController.ScriviLog. Each returns True on
' success. Most return False at the first failed step, leaving any earlier steps in place.
Partial Public Module mMSPatch
#Region " userDB 2.19.0.2 "

  ''' <summary>
  ''' Makes sure the 'TipologiaImmobiliareAbitativa' sub-domain exists under 'Unità Immobiliari' and
  ''' adds entries A (dwelling) and B (non-dwelling). It then classifies every unit whose
  ''' Id_Tipologia_Abitativa is still null: units of type APP or ATT get A, and all the rest get B.
  ''' </summary>
  Public Function PatchCreaCatalogoTipologiaImmobileAbitativa(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
    Dim lCatImm As CCatalogo
    Dim lCatSott As CCatalogo
    Dim lCatAbitativa As CCatalogo
    Dim lCatNonAbitativa As CCatalogo
    Dim lCollCat As CPerCollection
    Dim lQuery As String

    ' The parent domain row must exist, because the new sub-domain takes its Dominio from the
    ' parent's Descrizione; without it the patch stops with False.
    lCollCat = New CPerCollection(True, Nothing, MainDB)
    lQuery = "Select * From Catalogo"
    lQuery &= " Where Catalogo.Dominio = 'Catalogo'"
    lQuery &= " And Catalogo.Descrizione = 'Unità Immobiliari'"
    lQuery &= " And Catalogo.Sotto_Dominio = 'Tipi_Dominio'"
    Call lCollCat.CaricaDaQuery(lQuery, True, MainDB, GetType(CCatalogo), "", True)
    If lCollCat.Count = 0 Then
      ' Stop only breaks into the debugger during a debug session; otherwise execution goes
      ' straight to the Return.
      If MainController.IsDebugging Then Stop
      Return False
    End If
    lCatImm = lCollCat(0)

    lQuery = "Select * From Catalogo"
    lQuery &= " Where Catalogo.Dominio = 'Unità Immobiliari'"
    lQuery &= " And Catalogo.Descrizione = 'TipologiaImmobiliareAbitativa'"
    lQuery &= " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
    ' The same collection is reloaded with the sub-domain query; lCatImm was already taken from
    ' the first result, and Count now tells whether the sub-domain has to be created.
    Call lCollCat.CaricaDaQuery(lQuery, True, MainDB, GetType(CCatalogo), "", True)
    If lCollCat.Count = 0 Then
      lCatSott = New CCatalogo
      lCatSott.Dominio = lCatImm.Descrizione
      lCatSott.SottoDominio = "Tipi_Sotto_Dominio"
      lCatSott.Proteggi = True
      lCatSott.Descrizione = "TipologiaImmobiliareAbitativa"
      lCatSott.DescrizioneBreve = "TipologiaImmobiliareAbitativa"
      lCatSott.DescrizionePlurale = "TipologiaImmobiliareAbitativa"
      ' Any Persisti result that converts to True is treated as a failure here, so the patch logs
      ' and returns False.
      If lCatSott.Persisti(True, True, False, Nothing, False, True, True) Then
        Call MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo '" & lCatImm.Descrizione & "': sottodominio '" & lCatSott.Descrizione & "'", "Patch", "", Nothing)
        Return False
      End If
    End If


    ' CatalogoGlobale_Crea returns the entry, or Nothing on failure; the returned object's Id is
    ' what the UPDATE statements below write into the units.
    lCatAbitativa = CatalogoGlobale_Crea("TipologiaImmobiliareAbitativa", "A", "Unità abitativa", True, Nothing, True, False, "A", "", 0, False)
    If Not Assigned(lCatAbitativa) Then
      Call MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo '" & lCatImm.Descrizione & "': tipo A", "Patch", "", Nothing)
      Return False
    End If
    lCatNonAbitativa = CatalogoGlobale_Crea("TipologiaImmobiliareAbitativa", "B", "Unità NON abitativa", True, Nothing, True, False, "B", "", 0, False)
    If Not Assigned(lCatNonAbitativa) Then
      Call MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo '" & lCatImm.Descrizione & "': Tipo B", "Patch", "", Nothing)
      Return False
    End If


    Dim LColTipiUI As CPerCollection
    LColTipiUI = New CPerCollection(GetType(CCatalogo), Nothing, Nothing)
    ' Collects the TipiUI entries with Valore APP and ATT so that their Ids can be joined into an
    ' IN list; for example, Ids 12 and 15 produce "12, 15".
    LColTipiUI.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("TipiUI").TrovaIlPrimoDalValoreDelCampo("Valore", "APP", False, "", False, ""), -1, Nothing, True, Nothing, True)
    LColTipiUI.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("TipiUI").TrovaIlPrimoDalValoreDelCampo("Valore", "ATT", False, "", False, ""), -1, Nothing, True, Nothing, True)

    ' This UPDATE must run before the catch-all one below; in reverse order every unit still at
    ' null would become B and none would become A.
    lQuery = "Update unitaimmobiliari Set Id_Tipologia_Abitativa = " & lCatAbitativa.Id
    lQuery &= " Where (Id_Tipologia_Abitativa is null)"
    lQuery &= " And (Id_Tipo_UI In (" & LColTipiUI.ListaValoriSeparati("Id", False, "", "", False, ", ") & "))"
    Try
      ' An EseguiSql result of True counts as failure; an exception is caught, logged with its
      ' message, and also ends the patch with False.
      If MainDB.EseguiSql(lQuery, "", True, True, False, Nothing, Nothing, False, "") Then Return False
    Catch ex As Exception
      Call MainController.ScriviLog(TipoLog.Errore, "Assegnamento tipo abitabile (SI) nelle U.I.", "", ex.Message, Nothing)
      Return False
    End Try

    ' Every unit left at null after the first UPDATE is classed as non-dwelling, whatever its
    ' type.
    lQuery = "Update unitaimmobiliari Set Id_Tipologia_Abitativa = " & lCatNonAbitativa.Id
    lQuery &= " Where (Id_Tipologia_Abitativa is null)"
    Try
      If MainDB.EseguiSql(lQuery, "", True, True, False, Nothing, Nothing, False, "") Then Return False
    Catch ex As Exception
      Call MainController.ScriviLog(TipoLog.Errore, "Assegnamento tipo abitabile (NO) nelle U.I.", "", ex.Message, Nothing)
      Return False
    End Try

    Return True
  End Function

  ''' <summary>
  ''' Relabels the TipologiaSoggettoLavoriPartiComuni entries with Valore 0 and 1, adds entry 2, and
  ''' then moves PonteQuoteUI rows between these three types.
  ''' </summary>
  Public Function PatchAggiornaTipologieSoggettoCLPC(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
    Dim lCatProprietarioNUE As CCatalogo
    Dim lCatProprietario_01 As CCatalogo
    Dim lCatAltro As CCatalogo

    Dim lQuery As String

    ' The new descriptions are assigned, but Persisti runs only when the object's State shows a
    ' change, so a rerun with the texts already in place writes nothing.
    lCatProprietarioNUE = MainDB.TrovaCollezioneGlobale("TipologiaSoggettoLavoriPartiComuni").TrovaIlPrimoDalValoreDelCampo("Valore", "0", False, "", False, "")
    lCatProprietarioNUE.Descrizione = "Proprietario / Nudo proprietario"
    lCatProprietarioNUE.DescrizionePlurale = "Proprietari / Nudi proprietari"
    If lCatProprietarioNUE.State <> PerState.psNoModificato Then
      If lCatProprietarioNUE.Persisti(True, True, True, Nothing, False, True, True) Then Return False
    End If

    lCatProprietario_01 = MainDB.TrovaCollezioneGlobale("TipologiaSoggettoLavoriPartiComuni").TrovaIlPrimoDalValoreDelCampo("Valore", "1", False, "", False, "")
    lCatProprietario_01.Descrizione = "Titolare di un diritto reale o personale di godimento"
    lCatProprietario_01.DescrizionePlurale = "Titolari di un diritto reale o personale di godimento"
    If lCatProprietario_01.State <> PerState.psNoModificato Then
      If lCatProprietario_01.Persisti(True, True, True, Nothing, False, True, True) Then Return False
    End If

    lCatAltro = CatalogoGlobale_Crea("TipologiaSoggettoLavoriPartiComuni", "2", "Altra tipologia di soggetto", True, Nothing, True, False, "2", "", 0, False)
    If Not Assigned(lCatAltro) Then
      Call MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo 'TipologiaSoggettoLavoriPartiComuni': TipologiaSoggettoLavoriPartiComuni - 0", "Patch", "", Nothing)
      Return False
    End If

    ' Order matters: rows already on type 1 move to 2 first, and only then do rows on 0 move into
    ' 1; reversed, rows just moved from 0 to 1 would be carried on to 2.
    lQuery = "Update PonteQuoteUI Set Id_Tipologia_Soggetto_Detrazione_Parti_Comuni = " & lCatAltro.Id
    lQuery &= " Where (Id_Tipologia_Soggetto_Detrazione_Parti_Comuni = " & lCatProprietario_01.Id & ")"
    Try
      If MainDB.EseguiSql(lQuery, "", True, True, False, Nothing, Nothing, False, "") Then Return False
    Catch ex As Exception
      Call MainController.ScriviLog(TipoLog.Errore, "Spostamento in tipologia soggetto CLPC - 2", "", ex.Message, Nothing)
      Return False
    End Try


    Dim LColTipiRuolo As CPerCollection
    LColTipiRuolo = New CPerCollection(GetType(CCatalogo), Nothing, Nothing)
    ' Collects the TipiRuoli entries PR and NP; their Ids form the exclusion list of the next
    ' UPDATE.
    LColTipiRuolo.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("TipiRuoli").TrovaIlPrimoDalValoreDelCampo("Valore", "PR", False, "", False, ""), -1, Nothing, True, Nothing, True)
    LColTipiRuolo.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("TipiRuoli").TrovaIlPrimoDalValoreDelCampo("Valore", "NP", False, "", False, ""), -1, Nothing, True, Nothing, True)

    ' Rows on type 0 whose role is neither PR nor NP move to type 1; PR and NP rows stay on 0,
    ' which now reads "Proprietario / Nudo proprietario".
    lQuery = "Update PonteQuoteUI Set Id_Tipologia_Soggetto_Detrazione_Parti_Comuni = " & lCatProprietario_01.Id
    lQuery &= " Where (Id_Tipologia_Soggetto_Detrazione_Parti_Comuni = " & lCatProprietarioNUE.Id & ")"
    lQuery &= " And (Id_Tipo_Ruolo not in (" & LColTipiRuolo.ListaValoriSeparati("Id", False, "", "", False, ", ") & "))"
    Try
      If MainDB.EseguiSql(lQuery, "", True, True, False, Nothing, Nothing, False, "") Then Return False
    Catch ex As Exception
      Call MainController.ScriviLog(TipoLog.Errore, "Spostamento in tipologia soggetto CLPC - 1", "", ex.Message, Nothing)
      Return False
    End Try

    Return True
  End Function

#End Region

#Region " userDB 2.34.0 "

  ''' <summary>
  ''' Stamps data_agg and time_agg with the current moment on every attachment that has a
  ''' data_fine_val. It returns True only when ExecuteSqlNow reports srOk.
  ''' </summary>
  Public Function Patch_AggiornaDataModificaAllegato(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
    Dim lSql As String

    lSql = "Update allegati Set data_agg = " & MainDB.SqlTimeStamp(Date.Now) & ", time_agg = " & MainDB.SqlTimeStamp(Date.Now)
    lSql = lSql & " Where  not (data_fine_val is null)"
    Return (MainDB.ExecuteSqlNow(Nothing, lSql, -1, Nothing, True, False, True) = SqlRisultato.srOk)
  End Function

#End Region

#Region " userDB 2.36.0 "

  ''' <summary>
  ''' Same sequence as the dwelling-type patch, this time for the 'MD_Fatturazione' sub-domain under
  ''' 'Multidialogo', with entries SI and ST; a missing parent is logged rather than stopping in the
  ''' debugger.
  ''' </summary>
  Public Function PatchCreaCatalogoMultidialogo_Fatturazione(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
    Dim lCatPadre As CCatalogo
    Dim lCatalogo As CCatalogo
    Dim lCollCat As CPerCollection
    Dim lQuery As String

    lCollCat = New CPerCollection(True, Nothing, MainDB)
    lQuery = "Select * From Catalogo"
    lQuery &= " Where Catalogo.Dominio = 'Catalogo'"
    lQuery &= " And Catalogo.Descrizione = 'Multidialogo'"
    lQuery &= " And Catalogo.Sotto_Dominio = 'Tipi_Dominio'"
    Call lCollCat.CaricaDaQuery(lQuery, True, MainDB, GetType(CCatalogo), "", True)
    If lCollCat.Count = 0 Then
      Call MainController.ScriviLog(TipoLog.Errore, "Errore nel recupero del catalogo postalizzazione: dominio 'Catalogo'", "Patch", "", Nothing)
      Return False
    End If
    lCatPadre = lCollCat(0)

    lQuery = "Select * From Catalogo"
    ' The lookup matches the literal 'Multidialogo', while the creation below uses
    ' lCatPadre.Descrizione; the two agree because the parent was found by that same Descrizione.
    lQuery &= " Where Catalogo.Dominio = 'Multidialogo'"
    lQuery &= " And Catalogo.Descrizione = 'MD_Fatturazione'"
    lQuery &= " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
    Call lCollCat.CaricaDaQuery(lQuery, True, MainDB, GetType(CCatalogo), "", True)
    If lCollCat.Count = 0 Then
      lCatalogo = New CCatalogo
      lCatalogo.Dominio = lCatPadre.Descrizione
      lCatalogo.SottoDominio = "Tipi_Sotto_Dominio"
      lCatalogo.Proteggi = True
      lCatalogo.Descrizione = "MD_Fatturazione"
      lCatalogo.DescrizioneBreve = "MD_Fatturazione"
      lCatalogo.DescrizionePlurale = "MD_Fatturazione"
      If lCatalogo.Persisti(True, True, False, Nothing, False, True, True) Then
        Call MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo postalizzazione: sottodominio 'MD_Fatturazione' ", "Patch", "", Nothing)
        Return False
      End If
    End If

    ' Each entry uses the same string as its value and as its eighth argument; a Nothing result
    ' logs the specific code and stops the patch.
    If Not Assigned(CatalogoGlobale_Crea("MD_Fatturazione", "SI", "Singolo invio", True, Nothing, True, False, "SI", "", 0, False)) Then
      Call MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo postalizzazione: MD_Fatturazione 'SI' ", "Patch", "", Nothing)
      Return False
    End If

    If Not Assigned(CatalogoGlobale_Crea("MD_Fatturazione", "ST", "Standard", True, Nothing, True, False, "ST", "", 0, False)) Then
      Call MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo postalizzazione: MD_Fatturazione 'ST' ", "Patch", "", Nothing)
      Return False
    End If

    Return True
  End Function

#End Region

#Region " userDB 2.38.0 "

  ''' <summary>
  ''' Adds the DOCFSC and CAFI entries to ServiziGeCo directly; unlike the patches around it, this
  ''' one neither looks up nor creates a parent sub-domain.
  ''' </summary>
  Public Function PatchCreaCatalogoServiziFiscali02018(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
    If Not Assigned(CatalogoGlobale_Crea("ServiziGeCo", "DOCFSC", "Upload documenti fiscali", True, Nothing, True, False, "DOCFSC", "", 0, False)) Then
      Call MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: DOCFSC", "Patch", "", Nothing)
      Return False
    End If
    If Not Assigned(CatalogoGlobale_Crea("ServiziGeCo", "CAFI", "Cassetto fiscale", True, Nothing, True, False, "CAFI", "", 0, False)) Then
      Call MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: CAFI", "Patch", "", Nothing)
      Return False
    End If
    Return True
  End Function

#End Region

#Region " userDB 2.41.0 "

  ''' <summary>
  ''' Adds four entries, M to P, to TipoSpesaCertificazioneStraordinaria; the first failure is
  ''' logged and ends the patch, leaving any entries already created.
  ''' </summary>
  Public Function PatchAggiungiTipoIntervento_2018(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
    Dim lCatCert As CPerCollection

    lCatCert = New CPerCollection(True, Nothing, MainDB)

    If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "M", "ECOBONUS - detrazione 70%", True, Nothing, True, False, "M", "", 0, False)) Then
      Call MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo 'TipoSpesaCertificazioneStraordinaria': TipoSpesaCertificazioneStraordinaria - M", "Patch", "", Nothing)
      Return False
    End If
    If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "N", "ECOBONUS - detrazione 75%", True, Nothing, True, False, "N", "", 0, False)) Then
      Call MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo 'TipoSpesaCertificazioneStraordinaria': TipoSpesaCertificazioneStraordinaria - N", "Patch", "", Nothing)
      Return False
    End If
    If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "O", "SISMABONUS - detrazione 75%", True, Nothing, True, False, "O", "", 0, False)) Then
      Call MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo 'TipoSpesaCertificazioneStraordinaria': TipoSpesaCertificazioneStraordinaria - O", "Patch", "", Nothing)
      Return False
    End If
    If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "P", "SISMABONUS - detrazione 85%", True, Nothing, True, False, "P", "", 0, False)) Then
      Call MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo 'TipoSpesaCertificazioneStraordinaria': TipoSpesaCertificazioneStraordinaria - P", "Patch", "", Nothing)
      Return False
    End If

    Return True
  End Function

#End Region

#Region " userDB 2.43.0 "

  ''' <summary>
  ''' Removes the NOT NULL constraint from clpcdatipersonali.id_anagrafica. The result of
  ''' ExecuteSqlNow is ignored, so this step returns True even if the statement fails.
  ''' </summary>
  Public Function Patch_CLPCDatiPersonaliIdAnagrafica(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
    Dim lSql As String

    lSql = "ALTER TABLE clpcdatipersonali ALTER COLUMN id_anagrafica DROP NOT NULL;"
    Call MainDB.ExecuteSqlNow(Nothing, lSql, -1, Nothing, True, False, True)
    Return True
  End Function

#End Region

#Region " userDB 2.54.0 "

  ''' <summary>
  ''' Fills servizigeco.principale: general services (no condominium) of any type other than GECO
  ''' get 'S', and every row still null afterwards gets 'N'.
  ''' </summary>
  Public Function Patch_ImpostaServiziPrincipali(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
    Dim lCatGeCo As CCatalogo
    Dim lSql As String

    ' The GECO entry's Id is the one type excluded from being marked principal.
    lCatGeCo = CType(MainDB.TrovaCollezioneGlobale("ServiziGeCo").TrovaIlPrimoDalValoreDelCampo("Valore", "GECO", False, "", False, ""), CCatalogo)

    ' Rows with a null id_tipo are also left out, because a comparison with <> does not match null
    ' in SQL; those rows fall through to the 'N' update.
    lSql = "Update servizigeco Set principale = 'S' "
    lSql = lSql & " Where  (id_condominio is null)"
    lSql = lSql & " and (id_tipo <> " & lCatGeCo.Id & ")"
    Call MainDB.ExecuteSqlNow(Nothing, lSql, -1, Nothing, True, False, True)

    ' This must run after the 'S' update; run first, it would set every null row to 'N', and the
    ' 'S' update, which only filters on condominium and type, would then overwrite it.
    lSql = "Update servizigeco Set principale = 'N' "
    lSql = lSql & " Where  (principale is null)"
    Call MainDB.ExecuteSqlNow(Nothing, lSql, -1, Nothing, True, False, True)

    Return True
  End Function

#End Region

#Region " userDB 2.58.1 "

  ''' <summary>
  ''' Sets the TMAXLab reseller catalog's Valore to the string form of the numeric value of
  ''' eRivenditore.ComercializzaUnaPiattaforma_DraroVel. If no such catalog exists, nothing is
  ''' changed and the patch still succeeds.
  ''' </summary>
  Public Function PatchAggiornaRivenditoreTMAXLab(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
    Dim lCatRiv As CCatalogo

    lCatRiv = MainGestoreServizi.GetCatalogoRivenditore(eRivenditore.TMAXLab, False)

    If lCatRiv IsNot Nothing Then
      lCatRiv.Valore = CStr(eRivenditore.ComercializzaUnaPiattaforma_DraroVel)
      ' AndAlso skips Persisti when nothing changed. Here, unlike the other patches, failure is
      ' any result other than srOk.
      If lCatRiv.State <> PerState.psNoModificato AndAlso lCatRiv.Persisti(False, True, True, Nothing, False, True, True) <> SqlRisultato.srOk Then Return False
    End If

    Return True
  End Function

#End Region

#Region " userDB 2.61.3 "

  ''' <summary>
  ''' Ensures the 'TipiVerificaPagamento' sub-domain under 'Registrazioni Contabili Pagamenti' and
  ''' adds four entries; unlike the Multidialogo patch, the sub-domain lookup builds its Dominio
  ''' from the parent's Descrizione.
  ''' </summary>
  Public Function PatchCreaCatalogoVerificaStatoPagamento(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
    Dim lCatPad As CCatalogo
    Dim lCat As CCatalogo
    Dim lCollCat As CPerCollection
    Dim lQuery As String

    lCollCat = New CPerCollection(True, Nothing, MainDB)
    lQuery = "Select * From Catalogo"
    lQuery &= " Where Catalogo.Dominio = 'Catalogo'"
    lQuery &= " And Catalogo.Descrizione = 'Registrazioni Contabili Pagamenti'"
    lQuery &= " And Catalogo.Sotto_Dominio = 'Tipi_Dominio'"
    Call lCollCat.CaricaDaQuery(lQuery, True, MainDB, GetType(CCatalogo), "", True)
    If lCollCat.Count = 0 Then
      Call MainController.ScriviLog(TipoLog.Errore, "Errore nel recupero del catalogo verifica pagamento: dominio 'Catalogo'", "Patch", "", Nothing)
      Return False
    End If
    lCatPad = lCollCat(0)

    lQuery = "Select * From Catalogo"
    lQuery &= " Where Catalogo.Dominio = '" & lCatPad.Descrizione & "'"
    lQuery &= " And Catalogo.Descrizione = 'TipiVerificaPagamento'"
    lQuery &= " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
    Call lCollCat.CaricaDaQuery(lQuery, True, MainDB, GetType(CCatalogo), "", True)
    If lCollCat.Count = 0 Then
      lCat = New CCatalogo
      lCat.Dominio = lCatPad.Descrizione
      lCat.SottoDominio = "Tipi_Sotto_Dominio"
      lCat.Proteggi = True
      lCat.Descrizione = "TipiVerificaPagamento"
      lCat.DescrizioneBreve = "TipiVerificaPagamento"
      lCat.DescrizionePlurale = "TipiVerificaPagamento"
      If lCat.Persisti(True, True, False, Nothing, False, True, True) Then
        Call MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo verifica pagamento: sottodominio 'TipiVerificaPagamento' ", "Patch", "", Nothing)
        Return False
      End If
    End If

    ' This entry is the only one here whose value ("N.D.") differs from the code in the eighth
    ' argument ("ND").
    If Not Assigned(CatalogoGlobale_Crea("TipiVerificaPagamento", "N.D.", "Indefinito", True, Nothing, True, False, "ND", "", 0, False)) Then
      Call MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo postalizzazione: TipiVerificaPagamento 'ND' ", "Patch", "", Nothing)
      Return False
    End If

    If Not Assigned(CatalogoGlobale_Crea("TipiVerificaPagamento", "ERR", "Errore", True, Nothing, True, False, "ERR", "", 0, False)) Then
      Call MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo postalizzazione: TipiVerificaPagamento 'ERR' ", "Patch", "", Nothing)
      Return False
    End If

    If Not Assigned(CatalogoGlobale_Crea("TipiVerificaPagamento", "?", "Da verificare", True, Nothing, True, False, "?", "", 0, False)) Then
      Call MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo postalizzazione: TipiVerificaPagamento '?' ", "Patch", "", Nothing)
      Return False
    End If

    If Not Assigned(CatalogoGlobale_Crea("TipiVerificaPagamento", "OK", "Verificato", True, Nothing, True, False, "OK", "", 0, False)) Then
      Call MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo postalizzazione: TipiVerificaPagamento 'OK' ", "Patch", "", Nothing)
      Return False
    End If

    Return True
  End Function


#End Region

#Region " userDB 2.67.4.3 "

  ''' <summary>
  ''' Rewrites merge-field placeholders in the RTF text of print models that use the text editor
  ''' (Editor_Testo = 'S'). Old names that contain spaces or follow an older naming scheme are
  ''' replaced with the current names. Returns False if any model fails to save, but still processes
  ''' every model.
  ''' </summary>
  Public Function PatchFixNomeCampiConSpaziModelliStampa(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
    Dim lCollModSt As CPerCollection
    Dim LModSt As CModelloStampa
    Dim lCodKOnei As Boolean
    Dim LTesto As String
    Dim lCollCatalogo As CPerCollection

    lCodKOnei = True

    lCollCatalogo = New CPerCollection(True, Nothing, MainDB)
    lCollCatalogo.CaricaElementi(GetType(CCatalogo), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)

    lCollModSt = New CPerCollection(True, Nothing, MainDB)
    lCollModSt.CaricaElementi(GetType(CModelloStampa), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
    ' The filter is added after CaricaElementi and takes effect through the Carica call that
    ' follows, which reloads the collection with the Editor_Testo condition.
    lCollModSt.ListaCondizioni.AggiungiFiltro("", "Editor_Testo", " = ", "'S'", "", True, " AND ", "", "", Nothing, Nothing)
    Call lCollModSt.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

    For Each LModSt In lCollModSt

      ' Models without a set LinkTipo are skipped entirely, since the CA branch below reads
      ' LinkTipo.Valore.
      If AssignedAndSet(LModSt.LinkTipo) Then
        LTesto = LModSt.TestoRTF

        ' String.Replace is literal and case-sensitive, so only exact spellings are rewritten; the
        ' bank-account fields are renamed for every model type.
        LTesto = LTesto.Replace("<#Conto corrente_BancaFiliale#>", "<#ContoCorrente_BancaFiliale#>")
        LTesto = LTesto.Replace("<#Conto corrente_Banca#>", "<#ContoCorrente_Banca#>")
        LTesto = LTesto.Replace("<#Conto corrente_Filiale#>", "<#ContoCorrente_Filiale#>")
        LTesto = LTesto.Replace("<#Conto corrente_IBAN#>", "<#ContoCorrente_IBAN#>")
        LTesto = LTesto.Replace("<#Conto corrente_IBANNoSpazi#>", "<#ContoCorrente_IBANNoSpazi#>")
        LTesto = LTesto.Replace("<#Conto corrente_IntestatoA#>", "<#ContoCorrente_IntestatoA#>")

        ' The assembly fields are renamed only in models whose type Valore is "CA".
        If LModSt.LinkTipo.Valore = "CA" Then

          ' Two old names map to the same new field; for example, "<#Tipo assemblea#>" and
          ' "<#Tipo_Assemblea#>" both become "<#Assemblea_Tipo_Lungo#>".
          LTesto = LTesto.Replace("<#Tipo assemblea#>", "<#Assemblea_Tipo_Lungo#>")
          LTesto = LTesto.Replace("<#Tipo_Assemblea#>", "<#Assemblea_Tipo_Lungo#>")
          ' A single old field expands into two fields separated by a space, type then name.
          LTesto = LTesto.Replace("<#Nome_Condominio#>", "<#Condominio_Tipo#> <#Condominio_Nome#>")

          LTesto = LTesto.Replace("<#Tabella_Millesimale#>", "<#Assemblea_Tabella_Millesimale#>")

          LTesto = LTesto.Replace("<#Luogo_Prima_Convocazione#>", "<#Assemblea_LuogoPrimaConvocazione#>")
          LTesto = LTesto.Replace("<#Data_Prima_Convocazione#>", "<#Assemblea_DataBrevePrimaConvocazione#>")
          ' Both the spaced label and the Calc_ name map to the same long first-call date field;
          ' the same applies to the second call below.
          LTesto = LTesto.Replace("<#Data 1a conv. (lunga)#>", "<#Assemblea_DataLungaPrimaConvocazione#>")
          LTesto = LTesto.Replace("<#Calc_DataPrimaConvocazioneLunga#>", "<#Assemblea_DataLungaPrimaConvocazione#>")
          LTesto = LTesto.Replace("<#Ora_Prima_Convocazione#>", "<#Assemblea_OraPrimaConvocazione#>")

          LTesto = LTesto.Replace("<#Luogo_Seconda_Convocazione#>", "<#Assemblea_LuogoSecondaConvocazione#>")
          LTesto = LTesto.Replace("<#Data_Seconda_Convocazione#>", "<#Assemblea_DataBreveSecondaConvocazione#>")
          LTesto = LTesto.Replace("<#Data 2a conv. (lunga)#>", "<#Assemblea_DataLungaSecondaConvocazione#>")
          LTesto = LTesto.Replace("<#Calc_DataSecondaConvocazioneLunga#>", "<#Assemblea_DataLungaSecondaConvocazione#>")
          LTesto = LTesto.Replace("<#Ora_Seconda_Convocazione#>", "<#Assemblea_OraSecondaConvocazione#>")

        End If

        LModSt.TestoRTF = LTesto

        ' Only models whose State shows a change are saved, so templates without any of the old
        ' names are not written.
        If LModSt.State <> PerState.psNoModificato Then
          ' A failed save clears the flag instead of returning, so the loop goes on and the other
          ' models are still updated; the function then returns False.
          If LModSt.Persisti(True, True, False, Nothing, False, True, True) Then lCodKOnei = False
        End If
      End If
    Next

    Return lCodKOnei

  End Function
#End Region

End Module
