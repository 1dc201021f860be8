' Database upgrade patches. The public functions take a sender and a checklist that they do not
' use, and they return True when their step is done or counts as done. Most of them make sure
' catalog rows exist. The domain-level Catalogo row is looked up by query and created if absent,
' then its sub-domain rows are handled the same way, then the leaf values are added through
' CatalogoGlobale_Crea. A failed step logs an error under "Patch" and returns False, and any rows
' created before it stay in place. The rest run SQL through the shared MainDB: they drop or delete
' rows, backfill columns, rebuild metadata or recompute a stored description.
Imports System.Data.Common

Partial Public Module mMSPatch

    ''' <summary>
    ''' Builds the non-conformity state catalog in three levels, then backfills
    ''' storicononconformita.id_tipo_stato. Unsolved rows (data_soluzione null) get the 'AP' entry
    ''' and solved rows get 'CHI'. Both UPDATEs touch only rows whose id_tipo_stato is still null,
    ''' so a rerun leaves states that are already assigned unchanged.
    ''' </summary>
    Public Function PatchCreaCatalogoTipoStatoNonConformità(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Dim sql As String
        Dim Catalogo As CCatalogo
        Dim SottoCatalogo As CCatalogo
        Dim collCat As New CPerCollection(True, Nothing, MainDB)
        Dim sValMemo As String

        'verifco se esiste lo dominio catalogo
        sql = "Select * From Catalogo"
        sql &= " Where Catalogo.Dominio = 'Catalogo'"
        sql &= " And Catalogo.Descrizione = 'Non Conformità'"
        sql &= " And Catalogo.Sotto_Dominio = 'Tipi_Dominio'"
        collCat.CaricaDaQuery(sql, True, MainDB, GetType(CCatalogo), "", True)
        ' When no domain row matches all three fields, a protected one is created with Dominio
        ' 'Catalogo' and SottoDominio 'Tipi_Dominio'. Otherwise the existing row is reused, so a
        ' rerun adds no second domain row.
        If collCat.Count = 0 Then
            Catalogo = New CCatalogo

            Catalogo.Dominio = "Catalogo"
            Catalogo.SottoDominio = "Tipi_Dominio"
            Catalogo.Proteggi = True
            Catalogo.Descrizione = "Non Conformità"
            Catalogo.DescrizioneBreve = "SNC"
            Catalogo.DescrizionePlurale = "Storico Non Conformità"
            If Catalogo.Persisti(True, True, False,, False, True, True) <> SqlRisultato.srOk Then
                MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Non Conformità: dominio 'Catalogo'", "Patch")
                Exit Function
            End If
        Else
            ' If several rows match, only the first is used. Its Descrizione becomes the Dominio
            ' of the sub-domain below.
            Catalogo = collCat.Item(0)
        End If

        sql = "Select * From Catalogo"
        ' The sub-domain is keyed by the parent's Descrizione, quoted through SqlString, so a
        ' reused parent row must carry the same Descrizione that a new one would have.
        sql &= " Where Catalogo.Dominio = " & MainDB.SqlString(Catalogo.Descrizione)
        sql &= " And Catalogo.Descrizione = 'TipiStatoNonConformità'"
        sql &= " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
        collCat.CaricaDaQuery(sql, True, MainDB, GetType(CCatalogo), "", True)
        ' SottoCatalogo is not used after it is saved. The leaf entries are tied to it only
        ' because the first argument of CatalogoGlobale_Crea repeats its Descrizione.
        If collCat.Count = 0 Then
            SottoCatalogo = New CCatalogo

            SottoCatalogo.Dominio = Catalogo.Descrizione
            SottoCatalogo.SottoDominio = "Tipi_Sotto_Dominio"
            SottoCatalogo.Proteggi = True
            SottoCatalogo.Descrizione = "TipiStatoNonConformità"
            SottoCatalogo.DescrizioneBreve = "TSNC"
            SottoCatalogo.DescrizionePlurale = "TipiStatoNonConformità"
            If SottoCatalogo.Persisti(True, True, False,, False, True, True) <> SqlRisultato.srOk Then
                MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Eccezioni: sottodominio " & MainDB.SqlString(SottoCatalogo.Descrizione), "Patch")
                Exit Function
            End If
        End If

        ' The returned object is kept here, not just tested, because its Id goes into the backfill
        ' UPDATE right after.
        Catalogo = CatalogoGlobale_Crea("TipiStatoNonConformità", "Aperta", "Aperta", True, Nothing, False,
                                        pValore:="AP")
        If Not Assigned(Catalogo) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Eccezioni: TipiStatoNonConformità 'AP' ", "Patch")
            Exit Function
        End If
        ' The Id is concatenated as a number. For example, Id 57 gives "set id_tipo_stato = 57
        ' where data_soluzione is null and id_tipo_stato is null". This filter and the 'CHI'
        ' filter below are disjoint on data_soluzione, so their order does not change which rows
        ' each one sets.
        sValMemo = "UPDATE storicononconformita set id_tipo_stato = " & Catalogo.Id & " where data_soluzione is null and id_tipo_stato is null"
        ' Only srErroreGenerico aborts the patch; any other result is treated as success.
        If MainDB.EseguiSql(sValMemo, , , , , , , True) = SqlRisultato.srErroreGenerico Then Exit Function

        ' 'PAR' gets no backfill, so existing rows are never set to it by this patch.
        Catalogo = CatalogoGlobale_Crea("TipiStatoNonConformità", "Parziale", "Parziale", True, Nothing, False,
                                        pValore:="PAR")
        If Not Assigned(Catalogo) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Eccezioni: TipiStatoNonConformità 'INC' ", "Patch")
            Exit Function
        End If

        Catalogo = CatalogoGlobale_Crea("TipiStatoNonConformità", "Chiusa", "Chiusa", True, Nothing, False,
                                        pValore:="CHI")
        If Not Assigned(Catalogo) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Eccezioni: TipiStatoNonConformità 'CHI' ", "Patch")
            Exit Function
        End If
        sValMemo = "UPDATE storicononconformita set id_tipo_stato = " & Catalogo.Id & " where data_soluzione is not null and id_tipo_stato is null"
        If MainDB.EseguiSql(sValMemo, , , , , , , True) = SqlRisultato.srErroreGenerico Then Exit Function

        ' Reached only after every creation returned an object and neither UPDATE reported
        ' srErroreGenerico.
        PatchCreaCatalogoTipoStatoNonConformità = True
    End Function

    ''' <summary>
    ''' Uses the same domain/sub-domain pattern for 'Eccezioni', with two sub-domains under one
    ''' parent: TipiEccezioni with pValore 1 to 3, and AzioniEccezioni with pValore 0 and 20. Unlike
    ''' the non-conformity patch, it updates no existing data.
    ''' </summary>
    Public Function PatchCreaCatalogoEccezioni(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Dim sql As String
        Dim Catalogo As CCatalogo
        Dim SottoCatalogo As CCatalogo
        Dim collCat As New CPerCollection(True, Nothing, MainDB)

        'verifco se esiste lo dominio catalogo
        sql = "Select * From Catalogo"
        sql &= " Where Catalogo.Dominio = 'Catalogo'"
        sql &= " And Catalogo.Descrizione = 'Eccezioni'"
        sql &= " And Catalogo.Sotto_Dominio = 'Tipi_Dominio'"
        collCat.CaricaDaQuery(sql, True, MainDB, GetType(CCatalogo), "", True)
        If collCat.Count = 0 Then
            Catalogo = New CCatalogo

            Catalogo.Dominio = "Catalogo"
            Catalogo.SottoDominio = "Tipi_Dominio"
            Catalogo.Proteggi = True
            Catalogo.Descrizione = "Eccezioni"
            Catalogo.DescrizioneBreve = "ECC"
            Catalogo.DescrizionePlurale = "Eccezioni"
            If Catalogo.Persisti(True, True, False,, False, True, True) <> SqlRisultato.srOk Then
                MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Eccezioni: dominio 'Catalogo'", "Patch")
                Exit Function
            End If
        Else
            ' Catalogo is not reassigned later in this function, so both sub-domain lookups below
            ' use this row's Descrizione as their Dominio.
            Catalogo = collCat.Item(0)
        End If

        sql = "Select * From Catalogo"
        sql &= " Where Catalogo.Dominio = " & MainDB.SqlString(Catalogo.Descrizione)
        sql &= " And Catalogo.Descrizione = 'TipiEccezioni'"
        sql &= " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
        collCat.CaricaDaQuery(sql, True, MainDB, GetType(CCatalogo), "", True)
        If collCat.Count = 0 Then
            SottoCatalogo = New CCatalogo

            SottoCatalogo.Dominio = Catalogo.Descrizione
            SottoCatalogo.SottoDominio = "Tipi_Sotto_Dominio"
            SottoCatalogo.Proteggi = True
            SottoCatalogo.Descrizione = "TipiEccezioni"
            SottoCatalogo.DescrizioneBreve = "TipiEccezioni"
            SottoCatalogo.DescrizionePlurale = "TipiEccezioni"
            If SottoCatalogo.Persisti(True, True, False,, False, True, True) <> SqlRisultato.srOk Then
                MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Eccezioni: sottodominio " & MainDB.SqlString(SottoCatalogo.Descrizione), "Patch")
                Exit Function
            End If
        End If

        ' The object returned by CatalogoGlobale_Crea is discarded; only whether something came
        ' back is checked.
        If Not Assigned(CatalogoGlobale_Crea("TipiEccezioni", "INVSOLL", "Invio sollecito", True, Nothing, False,
                                             pValore:=1)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Eccezioni: TipiEccezioni 'SOLL' ", "Patch")
            Exit Function
        End If

        If Not Assigned(CatalogoGlobale_Crea("TipiEccezioni", "CREAINC", "Creazione incasso", True, Nothing, False,
                                             pValore:=2)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Eccezioni: TipiEccezioni 'INC' ", "Patch")
            Exit Function
        End If

        If Not Assigned(CatalogoGlobale_Crea("TipiEccezioni", "PAGFORN", "Pagamento fornitore", True, Nothing, False,
                                             pValore:=3)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Eccezioni: TipiEccezioni 'PAGFORN' ", "Patch")
            Exit Function
        End If

        ' The second sub-domain lookup reuses collCat and SottoCatalogo. Catalogo still holds the
        ' domain row because the leaf calls above never assign it.
        sql = "Select * From Catalogo"
        sql &= " Where Catalogo.Dominio = " & MainDB.SqlString(Catalogo.Descrizione)
        sql &= " And Catalogo.Descrizione = 'AzioniEccezioni'"
        sql &= " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
        collCat.CaricaDaQuery(sql, True, MainDB, GetType(CCatalogo), "", True)
        If collCat.Count = 0 Then
            SottoCatalogo = New CCatalogo

            SottoCatalogo.Dominio = Catalogo.Descrizione
            SottoCatalogo.SottoDominio = "Tipi_Sotto_Dominio"
            SottoCatalogo.Proteggi = True
            SottoCatalogo.Descrizione = "AzioniEccezioni"
            SottoCatalogo.DescrizioneBreve = "AzioniEccezioni"
            SottoCatalogo.DescrizionePlurale = "AzioniEccezioni"
            If SottoCatalogo.Persisti(True, True, False,, False, True, True) <> SqlRisultato.srOk Then
                MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Eccezioni: sottodominio " & MainDB.SqlString(SottoCatalogo.Descrizione), "Patch")
                Exit Function
            End If
        End If

        If Not Assigned(CatalogoGlobale_Crea("AzioniEccezioni", "AVV", "Avviso semplice", True, Nothing, False,
                                             pValore:=0)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Eccezioni: TipiEccezioni 'AVV' ", "Patch")
            Exit Function
        End If

        If Not Assigned(CatalogoGlobale_Crea("AzioniEccezioni", "BLOC", "Blocca operazione", True, Nothing, False,
                                             pValore:=20)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Eccezioni: TipiEccezioni 'BLOC' ", "Patch")
            Exit Function
        End If

        PatchCreaCatalogoEccezioni = True
    End Function

    ''' <summary>
    ''' Adds two entries to TipiLettereSollecito, each with pValore equal to its short code. Unlike
    ''' the functions above, it creates no domain or sub-domain rows first.
    ''' </summary>
    Public Function PatchCreaCatalogoSolleciti1(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Dim Catalogo As CCatalogo

        Catalogo = CatalogoGlobale_Crea("TipiLettereSollecito", "AVV", "Pratica all'avvocato", True, Nothing, False,
                                             pValore:="AVV")
        If Not Assigned(Catalogo) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo solleciti: 'AVV' ", "Patch")
            Exit Function
        End If

        Catalogo = CatalogoGlobale_Crea("TipiLettereSollecito", "ING", "Decreto ingiuntivo", True, Nothing, False,
                                             pValore:="ING")
        If Not Assigned(Catalogo) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo solleciti: 'ING' ", "Patch")
            Exit Function
        End If

        PatchCreaCatalogoSolleciti1 = True
    End Function

    ''' <summary>
    ''' Skipped when the database was just created. The EseguiSql results are not checked, and True
    ''' is returned either way.
    ''' </summary>
    Public Function PatchEliminaTabelleObsolete4(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        If Not MainInstaller.DBAppenaCreato Then
            Dim sql As String

            sql = "DROP Table ConfermePreventiviFornitori"
            MainDB.EseguiSql(sql)

            sql = "DROP Table SeqConfermePreventiviFornitori"
            MainDB.EseguiSql(sql)

            sql = "DROP Table ConfermePreventiviFornitoriDettagli"
            MainDB.EseguiSql(sql)

            sql = "DROP Table seqconfermepreventivifornitoridettagli"
            MainDB.EseguiSql(sql)

        End If

        PatchEliminaTabelleObsolete4 = True
    End Function

    Public Function PatchFixNuovoCalcoloConsumiInTabelle(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        ' Finds the consumption type by matching Valore to eTTM_Consumo, then resets
        ' Usa_Nuovo_Calcolo_Consumi from 'S' to 'N' on every table of any other type. The lookup
        ' and the Id read happen before the Try, so only exceptions from the UPDATE are caught and
        ' logged.
        Dim oCatTipoConsumi As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiTabelleMillesimale").TrovaIlPrimoDalValoreDelCampo("Valore", eTipoTabellaMillesimale.eTTM_Consumo)
        Dim sql As String = "Update tabellemillesimali set Usa_Nuovo_Calcolo_Consumi = 'N' Where Usa_Nuovo_Calcolo_Consumi = 'S' " &
                            "And Id_Tipo <> " & oCatTipoConsumi.Id

        Try
            ' The comparison makes the result True only for srOk. An exception is logged with its
            ' message and returns False.
            PatchFixNuovoCalcoloConsumiInTabelle = MainDB.EseguiSql(sql) = SqlRisultato.srOk
        Catch ex As Exception
            MainController.ScriviLog(TipoLog.Errore, "Impossibile aggiornare il campo Usa_Nuovo_Calcolo_Consumi nelle tabelle millesimali non a consumo", "sconosciuto", ex.Message)
            PatchFixNuovoCalcoloConsumiInTabelle = False
        End Try
    End Function

    ''' <summary>
    ''' Adds 'RD' to TipiPagamento using only the named arguments. The result is srOk exactly when
    ''' an object comes back. Nothing is logged on failure; the caller sees only False.
    ''' </summary>
    Public Function PatchAggiungiDatiCatalogoPagamento_RimessaDiretta(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Dim rValue As SqlRisultato = SqlRisultato.srNonEseguito
        Dim Catalogo As CCatalogo

        Catalogo = CatalogoGlobale_Crea(pNomeCollezione:="TipiPagamento", pDescrizioneBreve:="RD",
                                             pDescrizione:="Rimessa diretta")
        If Assigned(Catalogo) Then
            rValue = SqlRisultato.srOk
        End If

        PatchAggiungiDatiCatalogoPagamento_RimessaDiretta = rValue = SqlRisultato.srOk
    End Function

    ''' <summary>
    ''' Renames the 'CVS' subfolder of the application path to 'CSV' if it exists. RenameDirectory
    ''' takes just the new name, so the folder stays in the same parent. Any exception, such as one
    ''' raised because 'CSV' already exists, is swallowed, and True is returned regardless.
    ''' </summary>
    Public Function Applicazione_AggiornaPathTracciatiCSV(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Try
            If My.Computer.FileSystem.DirectoryExists(MainInstaller.Applicazione_GetPath & "\CVS") Then
                My.Computer.FileSystem.RenameDirectory(MainInstaller.Applicazione_GetPath & "\CVS", "CSV")
            End If

        Catch ex As Exception

        End Try

        Applicazione_AggiornaPathTracciatiCSV = True
    End Function

    ''' <summary>
    ''' Aligns the DB program parameter IgnoraSostituzioneCaratteriInQry with the PostgreSQL setting
    ''' standard_conforming_strings. The value 'off' gives False and any other value gives True. The
    ''' global GlobParametriComuniProgramma copy is refreshed in both cases.
    ''' </summary>
    Public Function PatchFormatoStringaInQuery(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Dim oParametro As CParametroSistema

        oParametro = GetParametroProgramma("DB", "IgnoraSostituzioneCaratteriInQry")

        Dim vQuery As String = "SELECT * FROM pg_settings WHERE name = 'standard_conforming_strings'"

        ' CaricaDataReader fills MainDB.DataReader, which is used right after. If no row comes
        ' back, the patch only logs an error and still returns True.
        MainDB.CaricaDataReader(vQuery)

        Dim vDataReader As DbDataReader = MainDB.DataReader

        If vDataReader.HasRows Then
            ' ToLower makes the test case-insensitive: 'OFF' and 'off' both give False, while 'on'
            ' gives True.
            If CStr(vDataReader("setting")).ToLower = "off" Then
                If oParametro.ValoreBooleano Then
                    oParametro.ValoreBooleano = False
                End If
            Else
                If Not oParametro.ValoreBooleano Then
                    oParametro.ValoreBooleano = True
                End If
            End If

            ' Persisti runs only when State is not psNoModificato. ValoreBooleano is assigned
            ' above only when it differs, so an unchanged parameter is not touched.
            If oParametro.State <> PerState.psNoModificato Then
                Call oParametro.Persisti(True, True)
            End If

            GlobParametriComuniProgramma.IgnoraSostituzioneCaratteriInQry = oParametro.ValoreBooleano
        Else
            MainController.ScriviLog(TipoLog.Errore, "Impossibile leggere standard_conforming_strings")
        End If

        PatchFormatoStringaInQuery = True
    End Function

    ''' <summary>
    ''' Builds a collection of CParametroSistema rows filtered on the given parameter's Id and on a
    ''' Valore_Stringa equal to pTestoDaCercare, quoted through SqlString. The element type is set
    ''' first with delegated child loading, the two filters are added next, and Carica then runs the
    ''' query. The caller gets the collection back.
    ''' </summary>
    Private Function GetCollTestTestoInQuery(ByVal oParametroDaCercare As CParametroSistema, pTestoDaCercare As String) As CPerCollection
        Dim rValue As New CPerCollection(True, Nothing, MainDB)

        ' il properties non è un elemento parent quindi non carica automaticamente gli elementi figli
        rValue.CaricaElementi(GetType(CParametroSistema),,, TipoCaricamentoFigli.Delegato)
        rValue.ListaCondizioni.AggiungiFiltro("", "Id", " = ", oParametroDaCercare.Id)
        rValue.ListaCondizioni.AggiungiFiltro("", "Valore_Stringa", " = ", MainDB.SqlString(pTestoDaCercare))
        rValue.Carica(, TipoCaricamentoFigli.Delegato, , , , True)

        GetCollTestTestoInQuery = rValue
    End Function

    ''' <summary>
    ''' Raises cifre_decimali to 5 wherever it is below 5 or null; values of 5 or more are left as
    ''' they are. Only srOk gives True, and exceptions are logged and return False.
    ''' </summary>
    Public Function PatchImposta5DecimaliTabella2(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Dim sql As String = "Update tabellemillesimali set cifre_decimali = 5 " &
        "where (cifre_decimali <5 or cifre_decimali is null)"
        Try
            PatchImposta5DecimaliTabella2 = MainDB.EseguiSql(sql) = SqlRisultato.srOk
        Catch ex As Exception
            MainController.ScriviLog(TipoLog.Errore, "Impossibile aggiornare il campo cifre_decimali nelle tabelle millesimali", "sconosciuto", ex.Message)
            PatchImposta5DecimaliTabella2 = False
        End Try
    End Function

    ''' <summary>
    ''' Only the DURC service catalog is acted on. It is removed from the in-memory TipiAllegato
    ''' collection and then its Catalogo row is deleted by Id, so the cached collection and the
    ''' table agree. If AssignedAndSet fails, nothing happens and True is still returned.
    ''' </summary>
    Public Function PatchEliminaCatalogoMrDoc(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Dim sql As String
        Dim vCatalogoMrDoc = MainGestoreMisterDoc.GetCatalogoServizio(eTipoServizioMisterDoc.NonDefinito)
        Dim vCatalogoDurc = MainGestoreMisterDoc.GetCatalogoServizio(eTipoServizioMisterDoc.DURC)

        If AssignedAndSet(vCatalogoDurc) Then
            MainDB.TrovaCollezioneGlobale("TipiAllegato").Remove(vCatalogoDurc)
            sql = "Delete From Catalogo Where Id = " & vCatalogoDurc.Id
            MainDB.ExecuteSqlNow(Nothing, sql)
        End If

        PatchEliminaCatalogoMrDoc = True
    End Function

    ''' <summary>
    ''' Adds a protected 'POL' entry (Polizza/Polizze) to TipiFattura when no element has Valore
    ''' 'POL'. An entry that is already there counts as srOk. If the collection is not found, rValue
    ''' stays srNonEseguito and False is returned.
    ''' </summary>
    Public Function PatchAggiungiDatiCatalogoFattura1(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Dim oCollCatalogoTipiFattura As CPerCollection = MainDB.TrovaCollezioneGlobale("TipiFattura")
        Dim rValue As SqlRisultato = SqlRisultato.srNonEseguito
        Dim oCatPolizza As CCatalogo


        If Assigned(oCollCatalogoTipiFattura) Then
            oCatPolizza = oCollCatalogoTipiFattura.TrovaIlPrimoDalValoreDelCampo("Valore", "POL")
            If Not Assigned(oCatPolizza) Then
                oCatPolizza = oCollCatalogoTipiFattura.AggiungiNuovo
                oCatPolizza.Descrizione = "Polizza"
                oCatPolizza.DescrizionePlurale = "Polizze"
                oCatPolizza.DescrizioneBreve = "POL"
                oCatPolizza.Valore = "POL"
                oCatPolizza.Proteggi = True

                ' The new element comes from the collection's AggiungiNuovo, and the result of
                ' Persisti decides the return value.
                rValue = oCatPolizza.Persisti()
            Else
                rValue = SqlRisultato.srOk
            End If
        End If

        PatchAggiungiDatiCatalogoFattura1 = rValue = SqlRisultato.srOk
    End Function

    ''' <summary>
    ''' Adds three carrier entries to MD_Vettore, keyed by short code. It stops at the first call
    ''' that returns nothing, and entries created before that call remain.
    ''' </summary>
    Public Function PatchAggiornaCatalogoMultidialogo_Vettori(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Dim Catalogo As CCatalogo

        Catalogo = CatalogoGlobale_Crea(pNomeCollezione:="MD_Vettore", pDescrizioneBreve:="PT",
                                             pDescrizione:="Poste Italiane")
        If Not Assigned(Catalogo) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Vettore 'PT' ", "Patch")
            Exit Function
        End If

        ' Catalogo Multidialogo Nexive > "NEXIVE"
        Catalogo = CatalogoGlobale_Crea(pNomeCollezione:="MD_Vettore", pDescrizioneBreve:="NEXIVE",
                                             pDescrizione:="Nexive")
        If Not Assigned(Catalogo) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Vettore 'NEXIVE' ", "Patch")
            Exit Function
        End If

        Catalogo = CatalogoGlobale_Crea(pNomeCollezione:="MD_Vettore", pDescrizioneBreve:="JPOST",
                                             pDescrizione:="JPost")
        If Not Assigned(Catalogo) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Vettore 'JPOST' ", "Patch")
            Exit Function
        End If

        PatchAggiornaCatalogoMultidialogo_Vettori = True
    End Function

    ''' <summary>
    ''' Adds the single entry PRIO1 to MD_Posta_DeliveryTipe with pValore 'PRIORITARIA1', using the
    ''' collection name exactly as written.
    ''' </summary>
    Public Function PatchAggiornaCatalogoMultidialogo_Prioritaria1(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Dim Catalogo As CCatalogo

        Catalogo = CatalogoGlobale_Crea(pNomeCollezione:="MD_Posta_DeliveryTipe", pDescrizioneBreve:="PRIO1",
                                             pDescrizione:="Prioritaria 1", pValore:="PRIORITARIA1")
        If Not Assigned(Catalogo) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Posta_DeliveryTipe 'PRIO1' ", "Patch")
            Exit Function
        End If

        PatchAggiornaCatalogoMultidialogo_Prioritaria1 = True
    End Function

    ''' <summary>
    ''' Drops SeqCodiceBarCodeRate unless the database was just created. The result is not checked,
    ''' and True is always returned.
    ''' </summary>
    Public Function PatchEliminaTabelleObsolete5(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        If Not MainInstaller.DBAppenaCreato Then
            Dim sql As String

            sql = "DROP Table SeqCodiceBarCodeRate"
            MainDB.EseguiSql(sql)

        End If

        PatchEliminaTabelleObsolete5 = True
    End Function

    ''' <summary>
    ''' Deletes every Catalogo row whose Dominio is 'Eccezioni' and whose Descrizione_Breve is
    ''' 'CONF', acting on the table only. Unlike the DURC removal, no in-memory collection is
    ''' updated, and the EseguiSql result is ignored.
    ''' </summary>
    Public Function PatchEliminaCatalogoEccezioni_Chiedi(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        'sostituiti con integrazioneI.S.O.

        Dim sql As String

        sql = "Delete From Catalogo Where Dominio = 'Eccezioni' And Descrizione_Breve = 'CONF'"
        MainDB.EseguiSql(sql)

        PatchEliminaCatalogoEccezioni_Chiedi = True
    End Function

    Public Function PatchIndiciFattureStudio(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Dim oElemento As New CFatturaStudio


        ' The new, unsaved CFatturaStudio only serves as the element passed to CostruisciMetadati,
        ' whose result becomes the return value.
        PatchIndiciFattureStudio = MainDB.CostruisciMetadati(False, False, "", "", True, , oElemento)

    End Function

    ''' <summary>
    ''' Recomputes SysDescrizioneLunga for every CEsercizio. Instead of a full Persisti, it writes
    ''' only the Sys_Long_Desc field, then forces the state back to psNoModificato so the element is
    ''' not left marked as modified.
    ''' </summary>
    Public Function PatchAggiornaDescrizioneLungaEsercizio(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Dim oColl As New CPerCollection(True, Nothing, MainDB)
        Dim oEsercizio As CEsercizio
        Dim oProgresso As New CProgressoOperazione
        Dim i As Integer
        oColl.CaricaElementi(GetType(CEsercizio), , True, TipoCaricamentoFigli.Delegato)
        ' The progress range is 0 to Count. Aggiorna is called before i is incremented, so the
        ' first call reports 0 and the last reports Count-1.
        oProgresso.Inizializza(True, 0, oColl.Count, 10)
        For Each oEsercizio In oColl
            With oEsercizio
                .SysDescrizioneLunga = oEsercizio.CreaDescrizioneLunga(False)

                If oEsercizio.State <> PerState.psNoModificato Then
                    ' Runs only when the new description changed the object's State. If SelfUpdate
                    ' still leaves the state changed, ForzaStato resets it.
                    oEsercizio.getCampo("Sys_Long_Desc").SelfUpdate(False)
                    If oEsercizio.State <> PerState.psNoModificato Then
                        oEsercizio.ForzaStato(PerState.psNoModificato)
                    End If
                End If
            End With
            oProgresso.Aggiorna(i, "Aggiornamento scheda esercizio")
            i += 1
        Next
        oProgresso.Termina()
        PatchAggiornaDescrizioneLungaEsercizio = True
    End Function

End Module
