''' <summary>
''' Archive patches that bring columns and data up to date (parameterised SQL). A statement on a table or
''' column that the archive doesn't hold is skipped: the entity that declares it creates it already filled.
''' </summary>
Partial Public Module mMSPatch

    ''' <summary>Runs a parameterised statement; logs and returns False on error.</summary>
    Private Function Dati_Esegui(pSql As String, ParamArray pValori() As Object) As Boolean
        ' Any result other than srOk counts as failure. The log records the statement text
        ' together with MainDB.UltimoMessaggioErrore, which is read right after the call so that
        ' it still refers to this statement.
        If MainDB.EseguiSqlConParametri(pSql, pValori) = SqlRisultato.srOk Then Return True
        MainController.ScriviLog(TipoLog.Errore, "Errore nell'aggiornamento dati: " & pSql, "Patch", MainDB.UltimoMessaggioErrore, Nothing)
        Return False
    End Function

    ''' <summary>True when the table pTabella has the column pColonna.</summary>
    Private Function Dati_EsisteColonna(pTabella As String, pColonna As String) As Boolean
        ' Table and column names are compared through lower() on both sides, so "Condomini"
        ' matches "condomini". They travel as @p0 and @p1 in that order, and no schema filter is
        ' applied, so a match in any schema counts.
        Dim lRis As String = MainDB.LeggiDaSqlConParametri("select count(*) from information_schema.columns where lower(table_name) = lower(@p0) and lower(column_name) = lower(@p1)", pTabella, pColonna)
        ' The text of count(*) is converted with Val, and a count above zero means the column
        ' exists.
        Return Val(lRis) > 0
    End Function

    ''' <summary>Runs pSql when every "table.column" of pColonne exists; else nothing to do (True).</summary>
    Private Function Dati_EseguiSeEsistono(pColonne As String(), pSql As String, ParamArray pValori() As Object) As Boolean
        ' Each entry must have the form "table.column". Split gives, for example, {"Condomini",
        ' "Ceduto"}, and an entry without a dot has no lParti(1), which throws.
        For Each lTabCol As String In pColonne
            Dim lParti() As String = lTabCol.Split("."c)
            ' The first missing column ends the check with True: the statement is not run and the
            ' remaining columns are not checked.
            If Not Dati_EsisteColonna(lParti(0), lParti(1)) Then Return True
        Next
        ' pValori is handed on as one array, so its first value still binds to @p0, its second to
        ' @p1, and so on.
        Return Dati_Esegui(pSql, pValori)
    End Function

    ''' <summary>Adds the missing columns of the given classes to their tables.</summary>
    Private Function Dati_AggiornaStruttura(ParamArray pClassi() As Type) As Boolean
        ' The flag starts True and only ever turns False, so one failing class makes the whole
        ' call fail.
        Dim lOk As Boolean = True
        For Each lClasse As Type In pClassi
            ' Every class is processed, even after an earlier one failed.
            If Not MainDB.CostruisciMetadati(False, False, "", "", True, lClasse) Then lOk = False
        Next
        Return lOk
    End Function

    ''' <summary>Sets (creating it when missing) the system parameter Gruppo/Sotto_Gruppo/Nome_Proprieta.</summary>
    Private Function Dati_ImpostaParametro(pGruppo As String, pSottoGruppo As String, pProprietà As String, pValoreStringa As String, pValoreNumerico As Double, pValoreBooleano As Boolean) As Boolean
        ' A fresh collection on MainDB is used to find the parameter by its three-part key.
        Dim lParametri As New CPerCollection(True, Nothing, MainDB)
        ' The three filters are joined with AND and each value is quoted through SqlString, so
        ' only a row matching group, sub-group and property name is loaded.
        lParametri.ListaCondizioni.AggiungiFiltro("", "Gruppo", "=", MainDB.SqlString(pGruppo), "", True, " AND ", "", "", Nothing, Nothing)
        lParametri.ListaCondizioni.AggiungiFiltro("", "Sotto_Gruppo", "=", MainDB.SqlString(pSottoGruppo), "", True, " AND ", "", "", Nothing, Nothing)
        lParametri.ListaCondizioni.AggiungiFiltro("", "Nome_Proprieta", "=", MainDB.SqlString(pProprietà), "", True, " AND ", "", "", Nothing, Nothing)
        ' The matching CParametroSistema rows are loaded into lParametri.
        lParametri.CaricaElementi(GetType(CParametroSistema), "", True, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        Dim lParametro As CParametroSistema
        ' When several rows match, the first one loaded is updated and the others are left as they
        ' are.
        If lParametri.Count > 0 Then
            lParametro = CType(lParametri(0), CParametroSistema)
        Else
            ' A missing parameter is built with the three key parts and takes its property name as
            ' Descrizione too. It is added to the collection before being persisted.
            lParametro = New CParametroSistema
            lParametro.Gruppo = pGruppo
            lParametro.SottoGruppo = pSottoGruppo
            lParametro.NomeProprietà = pProprietà
            lParametro.Descrizione = pProprietà
            lParametri.AggiungiNuovo(lParametro, -1, Nothing, True, Nothing, True)
        End If
        ' All three values are always overwritten. For example, PatchTimeoutBackup writes "" as
        ' text, 600 as number and True as boolean.
        lParametro.ValoreStringa = pValoreStringa
        lParametro.ValoreNumerico = pValoreNumerico
        lParametro.ValoreBooleano = pValoreBooleano
        ' Only srErroreGenerico counts as failure here, whereas Dati_Esegui accepts nothing but
        ' srOk, so other non-Ok results pass as success.
        Return lParametro.Persisti(True, False) <> SqlRisultato.srErroreGenerico
    End Function

#Region "Nuovi campi di versione"

    Public Function PatchNuoviCampiV223(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Each version patch names the classes whose tables receive the columns they declare,
        ' through Dati_AggiornaStruttura.
        Return Dati_AggiornaStruttura(GetType(CCatalogo), GetType(CParametroSistema))
    End Function

    Public Function PatchNuoviCampiV224(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The condominium and person tables are brought up to date; a failure on either one fails
        ' the patch.
        Return Dati_AggiornaStruttura(GetType(CCondominio), GetType(CAnagrafica))
    End Function

    Public Function PatchNuoviCampiV228_17(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Return Dati_AggiornaStruttura(GetType(CRegistrazioneContabile), GetType(CRegistrazioneContabile_Pagamento))
    End Function

    Public Function PatchNuoviCampiV228_18(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Only the table of real-estate units is brought up to date here.
        Return Dati_AggiornaStruttura(GetType(CUnitàImmobiliare))
    End Function

    Public Function PatchNuoviCampiV228_19(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Return Dati_AggiornaStruttura(GetType(CRegistrazioneContabile_Dettaglio))
    End Function

    Public Function PatchNuoviCampiV229_1(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Return Dati_AggiornaStruttura(GetType(CAllegato))
    End Function

#End Region

#Region "Contabilità"

    ''' <summary>Receipts with no person take the person of their details' shares.</summary>
    Public Function PatchAggiornaIdAnagraficaNullaInIncassi(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The receipt type is the TipiRegistrazione entry whose Valore is "1". If there is no such
        ' entry, there is nothing to fix and the patch returns True.
        Dim lTipoIncasso As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", "1", False)
        If lTipoIncasso Is Nothing Then Return True
        ' The subquery takes the lowest Id_Anagrafica among the shares reached through a receipt's
        ' details. Shares 7 and 12 give 7, and a receipt with no details gets NULL. Only receipts
        ' of that type with a NULL or 0 person are changed.
        Return Dati_EseguiSeEsistono({"RegistrazioniContabili.Id_Anagrafica", "QuotePersona.Id_Anagrafica"},
            "update RegistrazioniContabili r set Id_Anagrafica = (select min(q.Id_Anagrafica) from RegistrazioniContabiliDettagli d " &
            "join QuotePersona q on q.Id = d.Id_Quota_Persona where d.Id_Registrazione_Contabile = r.Id) " &
            "where (r.Id_Anagrafica is null or r.Id_Anagrafica = 0) and r.Id_Tipo = @p0", lTipoIncasso.Id)
    End Function

    ''' <summary>Payments take the fiscal year of their entry.</summary>
    Public Function PatchAggiornaIdEsercizioPagamenti(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The update ... from form joins each payment to its entry, and only payments whose year
        ' is NULL or 0 are overwritten, so rerunning changes nothing.
        Return Dati_EseguiSeEsistono({"RegistrazioniContabiliPagamenti.Id_Esercizio"},
            "update RegistrazioniContabiliPagamenti p set Id_Esercizio = r.Id_Esercizio from RegistrazioniContabili r " &
            "where r.Id = p.Id_Registrazione_Contabile and (p.Id_Esercizio is null or p.Id_Esercizio = 0)")
    End Function

    ''' <summary>Details of instalment 0 stored as NULL get 0.</summary>
    Public Function PatchRateZeroInRegistrazioni(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The value 0 is passed as @p0 rather than written into the SQL text.
        Return Dati_EseguiSeEsistono({"RegistrazioniContabiliDettagli.Numero_Rata"},
            "update RegistrazioniContabiliDettagli set Numero_Rata = @p0 where Numero_Rata is null", 0)
    End Function

    ''' <summary>F24 default-interest entries get the interest payment type.</summary>
    Public Function PatchImpostaMoraF24(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The codes are joined with ";" and match the three CodiciTributoF24 entries that
        ' PatchAggiungiDatiCatalogoF24_Mora adds.
        Return Dati_ImpostaParametro("F24", "Mora", "Codici mora", "1989;1991;8906", 0, True)
    End Function

    Public Function PatchInizializzaOpzioniPagamentiMultipli(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The flag is stored as the boolean True, with empty text and 0 as number.
        Return Dati_ImpostaParametro("Pagamenti", "Pagamenti multipli", "Conferma singolo pagamento", "", 0, True)
    End Function

    ''' <summary>Chapters and sub-chapters left without their fiscal year / chapter are removed.</summary>
    Public Function PatchNormalizzaDatiPerTrasferimentiXML(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Sub-chapters are checked first, against the chapters that exist before this patch. Rows
        ' whose Id_Capitolo is NULL are kept.
        Dim lOk As Boolean = Dati_EseguiSeEsistono({"Sottocapitoli.Id_Capitolo"},
            "delete from Sottocapitoli where Id_Capitolo is not null and Id_Capitolo not in (select Id from Capitoli)")
        ' The chapter cleanup runs only when the first step succeeded; chapters with a NULL
        ' Id_Esercizio are kept.
        If lOk Then lOk = Dati_EseguiSeEsistono({"Capitoli.Id_Esercizio"},
            "delete from Capitoli where Id_Esercizio is not null and Id_Esercizio not in (select Id from Esercizi)")
        Return lOk
    End Function

    ''' <summary>The flow code of the CAF distribution rule ("CAF"), kept as a program parameter for the rules.</summary>
    Public Function PatchCreaRegolaRipartizioneCAF(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The flow code "CAF" is stored as text together with 0 and True.
        Return Dati_ImpostaParametro("Ripartizioni", "Regola CAF", "Codice flusso", "CAF", 0, True)
    End Function

#End Region

#Region "Anagrafiche, condomini, unità"

    Public Function PatchInizializzaCondominioCeduto(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Only NULL values become "N"; existing values are kept.
        Return Dati_EseguiSeEsistono({"Condomini.Ceduto"}, "update Condomini set Ceduto = @p0 where Ceduto is null", "N")
    End Function

    Public Function PatchFixCodiceAtecoCondominio(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' @p0 is the value written, and @p1 and @p2 are the two values it replaces besides NULL. A
        ' row holding "970000" is therefore also rewritten to "970002".
        Return Dati_EseguiSeEsistono({"Condomini.Codice_Attivita"},
            "update Condomini set Codice_Attivita = @p0 where Codice_Attivita is null or Codice_Attivita in (@p1, @p2)", "970002", "", "970000")
    End Function

    ' The column of the activity code is added and filled with the condominium code 970000 where empty.
    Public Function PatchCondominio_CodiceAttività(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The structure update comes first so that Codice_Attivita exists before the update below.
        ' If it fails, no data is changed.
        If Not Dati_AggiornaStruttura(GetType(CCondominio)) Then Return False
        ' Only NULL or empty codes get "970000". If PatchFixCodiceAtecoCondominio runs afterwards,
        ' these rows become "970002".
        Return Dati_EseguiSeEsistono({"Condomini.Codice_Attivita"},
            "update Condomini set Codice_Attivita = @p0 where Codice_Attivita is null or Codice_Attivita = @p1", "970000", "")
    End Function

    Public Function PatchFixSchedeAnagraficheCondominio(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' NULL Attivo becomes "S"; other values are left alone.
        Return Dati_EseguiSeEsistono({"Condomini.Attivo"}, "update Condomini set Attivo = @p0 where Attivo is null", "S")
    End Function

    ''' <summary>Condominiums with no code take their id as code.</summary>
    Public Function PatchFixSchedeAnagraficheCondominio_2(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' cast(Id as varchar) turns Id 42 into the code "42". Rows with Id of 0 or less are
        ' excluded.
        Return Dati_EseguiSeEsistono({"Condomini.Codice"},
            "update Condomini set Codice = cast(Id as varchar) where (Codice is null or Codice = @p0) and Id > 0", "")
    End Function

    Public Function PatchUIStatoAccatastato(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' NULL Accatastato becomes "S".
        Return Dati_EseguiSeEsistono({"UnitaImmobiliari.Accatastato"}, "update UnitaImmobiliari set Accatastato = @p0 where Accatastato is null", "S")
    End Function

    Public Function PatchImpostaFlagCasseProfessionali(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' NULL Cassa_Professionale becomes "N".
        Return Dati_EseguiSeEsistono({"Anagrafica.Cassa_Professionale"},
            "update Anagrafica set Cassa_Professionale = @p0 where Cassa_Professionale is null", "N")
    End Function

    ''' <summary>DURC / register extract expiry dates left at the empty date become NULL.</summary>
    Public Function PatchDataScadenzaDURCVisura(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The limit is 2 January 1900, so only dates on or before 1 January 1900 become NULL. A
        ' missing DURC column returns True, which still lets the register-extract step run.
        Dim lOk As Boolean = Dati_EseguiSeEsistono({"Anagrafica.Data_Scadenza_DURC"},
            "update Anagrafica set Data_Scadenza_DURC = null where Data_Scadenza_DURC < @p0", New Date(1900, 1, 2))
        ' This step runs only when the DURC step did not fail.
        If lOk Then lOk = Dati_EseguiSeEsistono({"Anagrafica.Data_Scadenza_Visura"},
            "update Anagrafica set Data_Scadenza_Visura = null where Data_Scadenza_Visura < @p0", New Date(1900, 1, 2))
        Return lOk
    End Function

    ''' <summary>The tags of shares imported from PIGC are made uniform (prefix upper case).</summary>
    Public Function Patch_AggiornaTAGQuotaPersonaPIGC(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' replace() changes every "pigc=" inside a value, so "x;pigc=5" becomes "x;PIGC=5". The
        ' like pattern selects only the rows that contain the lower-case text.
        Return Dati_EseguiSeEsistono({"QuotePersona.SysUtils"},
            "update QuotePersona set SysUtils = replace(SysUtils, @p0, @p1) where SysUtils like @p2", "pigc=", "PIGC=", "%pigc=%")
    End Function

#End Region

#Region "Fiscali, CLPC, CIR"

    ''' <summary>Entries whose intervention needs no sub-type 18 lose it.</summary>
    Public Function PatchAnnullaSottotipo18QuandoNonNecessario(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The sub-type is cleared only when the extraordinary certification is NULL or "N", and
        ' both columns must exist for anything to run.
        Return Dati_EseguiSeEsistono({"RegistrazioniContabili.Id_Tipo_Intervento_18", "RegistrazioniContabili.Certificazione_Straordinaria"},
            "update RegistrazioniContabili set Id_Tipo_Intervento_18 = null where Id_Tipo_Intervento_18 is not null and (Certificazione_Straordinaria is null or Certificazione_Straordinaria = @p0)", "N")
    End Function

    Public Function PatchCIR_PercentualeCessione(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' NULL percentages become 100.
        Return Dati_EseguiSeEsistono({"comunicazionicir.Percentuale_Cessione"},
            "update comunicazionicir set Percentuale_Cessione = @p0 where Percentuale_Cessione is null", 100)
    End Function

    ''' <summary>The fixed subject text of the CLPC letter is dropped (the letter builds it).</summary>
    Public Function PatchEliminaOggettoLetteraCLPC(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The Nome_Proprieta check serves to confirm that the Parametri table exists before the
        ' delete runs.
        Return Dati_EseguiSeEsistono({"Parametri.Nome_Proprieta"},
            "delete from Parametri where Gruppo = @p0 and Nome_Proprieta = @p1", "CLPC", "Oggetto lettera")
    End Function

    Public Function PatchParametriFiscali770_2021(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The year goes in twice: as the text "2021" and as the number 2021.
        Return Dati_ImpostaParametro("Fiscali", "770", "Anno parametri", "2021", 2021, True)
    End Function

    Public Function PatchModelloISA_CriteriCalcoloSpeseAmministrate(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Catalogo_AggiungiVoci belongs to the same partial module, so catalogue entries can be
        ' added from this part as well.
        Return Catalogo_AggiungiVoci("ISA_CriterioCalcoloSpeseAmministrate", New String(,) {
            {"CONS", "Spese a consuntivo", "1"},
            {"PREV", "Spese a preventivo", "2"}})
    End Function

    Public Function PatchAggiornaSDI_CFPIVA_FattureStudio(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim lStudio As CAnagraficaStudio = MainInstaller.AnagraficaStudio
        ' Without the studio's record there are no values to copy, and the patch succeeds with no
        ' change.
        If lStudio Is Nothing Then Return True
        ' Only invoices whose SDI_CF_Prestatore is NULL are filled, and both columns are set
        ' together from the studio's "CF" and "PIva" fields.
        Return Dati_EseguiSeEsistono({"FattureStudio.SDI_CF_Prestatore", "FattureStudio.SDI_PIVA_Prestatore"},
            "update FattureStudio set SDI_CF_Prestatore = @p0, SDI_PIVA_Prestatore = @p1 where SDI_CF_Prestatore is null",
            CStr(lStudio.getCampo("CF").AsString), CStr(lStudio.getCampo("PIva").AsString))
    End Function

#End Region

#Region "Servizi, opzioni, parametri"

    Public Function PatchAgenda_AggiornaScadenzeUtenti(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' All three columns must exist. The reminder date is copied from the element's start date,
        ' and only where it is NULL.
        Return Dati_EseguiSeEsistono({"AgendaElementiUtenti.Data_Promemoria", "AgendaElementi.Data_Inizio", "AgendaElementiUtenti.Id_Elemento"},
            "update AgendaElementiUtenti u set Data_Promemoria = e.Data_Inizio from AgendaElementi e where e.Id = u.Id_Elemento and u.Data_Promemoria is null")
    End Function

    Public Function PatchAllegati_CartellaGeCoOnline(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' NULL folder ids become 0.
        Return Dati_EseguiSeEsistono({"Allegati.Id_Cartella_GeCoOnline"},
            "update Allegati set Id_Cartella_GeCoOnline = @p0 where Id_Cartella_GeCoOnline is null", 0)
    End Function

    Public Function PatchGeCoOnline_NotizieDataInizioFine(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Data_Inizio takes the value of Data only where it is NULL.
        Return Dati_EseguiSeEsistono({"GecoonlineNotizie.Data_Inizio", "GecoonlineNotizie.Data"},
            "update GecoonlineNotizie set Data_Inizio = Data where Data_Inizio is null")
    End Function

    Public Function PatchDisattivaIAFGecoonline(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The feature's parameter is stored with the boolean False.
        Return Dati_ImpostaParametro("ModuloOnline", "ImportaFatture", "Attivo", "", 0, False)
    End Function

    Public Function PatchHttpsFattureGecoonline(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The parameter is stored with the boolean True.
        Return Dati_ImpostaParametro("ModuloOnline", "Fatture", "Https", "", 0, True)
    End Function

    Public Function PatchOpzioniEFatt(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The group is renamed from "Opzioni EFATT" to "Servizio EFATT". A second run finds no
        ' rows and still succeeds.
        Return Dati_EseguiSeEsistono({"Parametri.Gruppo"},
            "update Parametri set Gruppo = @p0 where Gruppo = @p1", "Servizio EFATT", "Opzioni EFATT")
    End Function

    Public Function PatchResetArchiviazioneFlussiEFatt(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The delete removes every parameter of that group and sub-group.
        Return Dati_EseguiSeEsistono({"Parametri.Gruppo"},
            "delete from Parametri where Gruppo = @p0 and Sotto_Gruppo = @p1", "EFATT", "Archiviazione flussi")
    End Function

    Public Function PatchOpzioniStampaBollettinoTriplo(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The parameter is stored with False, empty text and 0.
        Return Dati_ImpostaParametro("Stampa bollettino rate triplo", "Report", "Luogo e data", "", 0, False)
    End Function

    ''' <summary>Online backup waits longer for the server (seconds).</summary>
    Public Function PatchTimeoutBackup(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The timeout lives in ValoreNumerico as 600.
        Return Dati_ImpostaParametro("Backup", "Backup online", "Timeout", "", 600, True)
    End Function

    Public Function Patch_CambiaNomeParametroCartellaBonifici(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The property name is renamed; a second run finds nothing to rename.
        Return Dati_EseguiSeEsistono({"Parametri.Nome_Proprieta"},
            "update Parametri set Nome_Proprieta = @p0 where Nome_Proprieta = @p1", "FlussiDisposizioniPagamenti", "CartellaBonifici")
    End Function

    Public Function Patch_CreaImpostazioniProgrammaMultidialogo(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The parameter is stored with True.
        Return Dati_ImpostaParametro("Postalizzazione", "Parametri programma", "Attivo", "", 0, True)
    End Function

    Public Function Patch_TipoInvioDestinatariMultidialogo(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' NULL sending types become 0.
        Return Dati_EseguiSeEsistono({"MultidialogoDestinatari.Tipo_Invio"},
            "update MultidialogoDestinatari set Tipo_Invio = @p0 where Tipo_Invio is null", 0)
    End Function

    ''' <summary>Reminder letter templates: the sollecito types get their text models.</summary>
    Public Function PatchAggiungiModelliTestuali_Sollecito(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Passing False makes these entries unprotected, unlike every other catalogue patch, which
        ' keeps the default of True.
        Return Catalogo_AggiungiVoci("TipiLettereSollecito", New String(,) {
            {"SOLL1", "Primo sollecito", "SOLL1"},
            {"SOLL2", "Secondo sollecito", "SOLL2"},
            {"DIFF", "Diffida", "DIFF"}}, False)
    End Function

#End Region

#Region "Tabelle e cataloghi obsoleti"

    ''' <summary>
    ''' Each name is concatenated into the statement, and "if exists" makes an absent table succeed.
    ''' All names are attempted even after a failure.
    ''' </summary>
    Private Function Dati_EliminaTabelle(ParamArray pTabelle() As String) As Boolean
        Dim lOk As Boolean = True
        For Each lTabella As String In pTabelle
            If MainDB.EseguiSql("drop table if exists " & lTabella) <> SqlRisultato.srOk Then lOk = False
        Next
        Return lOk
    End Function

    Public Function PatchEliminaTabelleObsolete1(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Two tables are dropped; the result is False if either drop fails.
        Return Dati_EliminaTabelle("TabelleTemporanee", "LogImportazioni")
    End Function

    Public Function PatchEliminaTabelleObsolete2(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Two more tables are dropped in the same way.
        Return Dati_EliminaTabelle("ParametriObsoleti", "StampeTemporanee")
    End Function

    ''' <summary>
    ''' Catalogue entries duplicated (same Dominio and Valore): references of every table's Id_ columns that
    ''' point at a duplicate move to the first entry, then the duplicates are deleted.
    ''' </summary>
    Public Function PatchFixDuplicatiCatalogo1(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Entries sharing Dominio and Valore are grouped, leaving out NULL and empty Valore, and
        ' min(Id) is kept. Ids 5, 9 and 14 with the same pair give rows (9, 5) and (14, 5).
        Dim lDuplicati As DataTable = MainDB.CaricaTabella(
            "select c.Id as id_doppio, k.id_buono from Catalogo c join (select Dominio, Valore, min(Id) as id_buono from Catalogo " &
            "where Valore is not null and Valore <> @p0 group by Dominio, Valore having count(*) > 1) k on k.Dominio = c.Dominio and k.Valore = c.Valore where c.Id <> k.id_buono", "")
        ' A failed load or no duplicates means there is nothing to do, and the patch returns True.
        If lDuplicati Is Nothing OrElse lDuplicati.Rows.Count = 0 Then Return True
        ' The columns are those in the current schema named "id_…" of type integer or bigint. The
        ' underscore is escaped because "_" is a wildcard in LIKE.
        Dim lColonne As DataTable = MainDB.CaricaTabella(
            "select table_name, column_name from information_schema.columns where table_schema = current_schema() and lower(column_name) like @p0 and data_type in ('integer', 'bigint')", "id\_%")
        Dim lOk As Boolean = True
        ' For each duplicate, every listed column of every table is updated first, and then the
        ' duplicate row is deleted.
        For Each lRiga As DataRow In lDuplicati.Rows
            For Each lColonna As DataRow In lColonne.Rows
                ' Column 1 of the row (id_buono) binds to @p0 as the new value, and column 0
                ' (id_doppio) binds to @p1 as the value searched.
                If Not Dati_Esegui("update " & CStr(lColonna(0)) & " set " & CStr(lColonna(1)) & " = @p0 where " & CStr(lColonna(1)) & " = @p1", lRiga(1), lRiga(0)) Then lOk = False
            Next
            ' The delete is attempted even if some reference update failed; in that case lOk is
            ' already False.
            If Not Dati_Esegui("delete from Catalogo where Id = @p0", lRiga(0)) Then lOk = False
        Next
        ' The loops never stop early, so every duplicate is processed and any single failure is
        ' reported as False.
        Return lOk
    End Function

#End Region

End Module
