' Upgrade steps that bring an existing database up to date. They seed catalog domains and entries
' for F24 grouping and advance types, back-fill flags, amounts and descriptions, drop old tables,
' add a column and record version history. All steps but PatchPerStoricoVersioni share the
' (sender, checklist) signature and return a Boolean the caller reads as success;
' PatchPerStoricoVersioni takes the version-parameter set and returns it, or Nothing on failure.
' Catalog steps look for an existing row before inserting one.
' Patch_InizializzaParametriCreazioneF24 depends on the FATT entry that PatchCreaCatalogoF24
' creates, so that step must run first.
Imports TalleRio.FunzioniStringheFW
Imports System.Data.Common
Imports TalleRio.FunzioniEStampeBralaTix

Partial Public Module mMSPatch

    ''' <summary>
    ''' Works in three layers: the F24 domain row under Dominio 'Catalogo', then each sub-domain row
    ''' under F24, then the coded entries of each sub-domain through CatalogoGlobale_Crea. Domain
    ''' and sub-domain rows are inserted only when their lookup finds none. Any failure logs and
    ''' returns False at once, and rows written before that point stay in the database.
    ''' </summary>
    Public Function PatchCreaCatalogoF24(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim lCatalogo As CCatalogo
        Dim lSottoCatalogo1 As CCatalogo
        Dim lQuery As String
        ' Reused for every lookup below; its Count is read right after each CaricaDaQuery.
        Dim listaCatalogo As New CPerCollection(True, Nothing, MainDB)

        lQuery = "Select * From Catalogo"
        lQuery = lQuery & " Where Catalogo.Dominio = 'Catalogo'"
        lQuery = lQuery & " And Catalogo.Descrizione = 'F24'"
        lQuery = lQuery & " And Catalogo.Sotto_Dominio = 'Tipi_Dominio'"

        ' The domain row is identified by Dominio, Descrizione and Sotto_Dominio together; an
        ' empty result means it must be created.
        listaCatalogo.CaricaDaQuery(lQuery, True, MainDB, GetType(CCatalogo))
        If listaCatalogo.Count = 0 Then
            lCatalogo = New CCatalogo
            lCatalogo.Dominio = "Catalogo"
            lCatalogo.SottoDominio = "Tipi_Dominio"
            lCatalogo.Proteggi = True
            lCatalogo.Descrizione = "F24"
            lCatalogo.DescrizioneBreve = "F24"
            lCatalogo.DescrizionePlurale = "F24"

            ' Persisti's result is tested as a Boolean here: a result that converts to True is
            ' taken as failure, the same convention as the other If checks on Persisti and
            ' SelfUpdate in this module.
            If lCatalogo.Persisti() Then
                MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo F24: dominio 'Catalogo'", "Patch")
                PatchCreaCatalogoF24 = False
                Exit Function
            End If
        Else
            ' When several rows match, the first one is reused.
            lCatalogo = listaCatalogo(0)
        End If

        lQuery = "Select * From Catalogo"
        ' The sub-domain's Dominio is the domain's Descrizione, which the query above pins to
        ' 'F24' whether the row was found or created; SqlString turns it into an SQL literal.
        lQuery = lQuery & " Where Catalogo.Dominio = " & MainDB.SqlString(lCatalogo.Descrizione)
        lQuery = lQuery & " And Catalogo.Descrizione = 'RaggruppamentoCreazioneF24'"
        lQuery = lQuery & " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"

        listaCatalogo.CaricaDaQuery(lQuery, True, MainDB, GetType(CCatalogo))

        ' An existing RaggruppamentoCreazioneF24 sub-domain is left untouched; lSottoCatalogo1 is
        ' then never set, and nothing after this block reads it.
        If listaCatalogo.Count = 0 Then
            lSottoCatalogo1 = New CCatalogo
            lSottoCatalogo1.Dominio = lCatalogo.Descrizione
            lSottoCatalogo1.SottoDominio = "Tipi_Sotto_Dominio"
            lSottoCatalogo1.Proteggi = True
            lSottoCatalogo1.Descrizione = "RaggruppamentoCreazioneF24"
            lSottoCatalogo1.DescrizioneBreve = "RaggruppamentoCreazioneF24"
            lSottoCatalogo1.DescrizionePlurale = "RaggruppamentoCreazioneF24"


            If lSottoCatalogo1.Persisti() Then
                MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo F24: sottodominio " + MainDB.SqlString(lSottoCatalogo1.Descrizione), "Patch")
                PatchCreaCatalogoF24 = False
                Exit Function
            End If
        End If

        ' Crea dati catalogo RaggruppamentoCreazioneF24
        If Not Assigned(CatalogoGlobale_Crea("RaggruppamentoCreazioneF24", "COND", "Condominio", True, Nothing, True, False, "COND")) Then
            ' Reached when CatalogoGlobale_Crea returns nothing for the COND entry; the entries
            ' after it are then not attempted.
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo F24: RaggruppamentoCreazioneF24 'COND' ", "Patch")
            PatchCreaCatalogoF24 = False
            Exit Function
        End If
        If Not Assigned(CatalogoGlobale_Crea("RaggruppamentoCreazioneF24", "FORN", "Condominio e fornitore", True, Nothing, True, False, "FORN")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo F24: RaggruppamentoCreazioneF24 'FORN' ", "Patch")
            PatchCreaCatalogoF24 = False
            Exit Function
        End If
        ' An entry with code FATT is what Patch_InizializzaParametriCreazioneF24 later searches
        ' for, by the Valore field, in the RaggruppamentoCreazioneF24 collection.
        If Not Assigned(CatalogoGlobale_Crea("RaggruppamentoCreazioneF24", "FATT", "Condominio e fattura", True, Nothing, True, False, "FATT")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo F24: RaggruppamentoCreazioneF24 'FATT' ", "Patch")
            PatchCreaCatalogoF24 = False
            Exit Function
        End If

        ' Same find-or-create step for a second sub-domain under F24,
        ' RaggruppamentoCreazioneF24Erario, whose entries group by tax code, supplier or invoice.
        lQuery = "Select * From Catalogo"
        lQuery = lQuery & " Where Catalogo.Dominio = " & MainDB.SqlString(lCatalogo.Descrizione)
        lQuery = lQuery & " And Catalogo.Descrizione = 'RaggruppamentoCreazioneF24Erario'"
        lQuery = lQuery & " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"

        listaCatalogo.CaricaDaQuery(lQuery, True, MainDB, GetType(CCatalogo))

        If listaCatalogo.Count = 0 Then
            lSottoCatalogo1 = New CCatalogo
            lSottoCatalogo1.Dominio = lCatalogo.Descrizione
            lSottoCatalogo1.SottoDominio = "Tipi_Sotto_Dominio"
            lSottoCatalogo1.Proteggi = True
            lSottoCatalogo1.Descrizione = "RaggruppamentoCreazioneF24Erario"
            lSottoCatalogo1.DescrizioneBreve = "RaggruppamentoCreazioneF24Erario"
            lSottoCatalogo1.DescrizionePlurale = "RaggruppamentoCreazioneF24Erario"


            If lSottoCatalogo1.Persisti() Then
                MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo F24: sottodominio " + MainDB.SqlString(lSottoCatalogo1.Descrizione), "Patch")
                PatchCreaCatalogoF24 = False
                Exit Function
            End If
        End If


        ' Crea dati catalogo RaggruppamentoCreazioneF24Erario
        If Not Assigned(CatalogoGlobale_Crea("RaggruppamentoCreazioneF24Erario", "TRIB", "Codice tributo", True, Nothing, True, False, "TRIB")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo F24: RaggruppamentoCreazioneF24Erario 'COND' ", "Patch")
            PatchCreaCatalogoF24 = False
            Exit Function
        End If
        If Not Assigned(CatalogoGlobale_Crea("RaggruppamentoCreazioneF24Erario", "FORN", "Fornitore", True, Nothing, True, False, "FORN")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo F24: RaggruppamentoCreazioneF24Erario 'FORN' ", "Patch")
            PatchCreaCatalogoF24 = False
            Exit Function
        End If
        If Not Assigned(CatalogoGlobale_Crea("RaggruppamentoCreazioneF24Erario", "FATT", "Fattura", True, Nothing, True, False, "FATT")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo F24: RaggruppamentoCreazioneF24Erario 'FATT' ", "Patch")
            PatchCreaCatalogoF24 = False
            Exit Function
        End If

        ' Reached only when every lookup, insert and entry creation above has succeeded.
        Return True

    End Function

    ''' <summary>
    ''' Carries an older yes/no setting over to the grouping parameter: when UnF24PerFattura is on
    ''' and RaggruppamentoCreazioneF24 holds a non-zero value, that value is pointed at the Id of
    ''' the FATT entry. Any other combination returns True without writing.
    ''' </summary>
    Public Function Patch_InizializzaParametriCreazioneF24(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim lParametro As CParametroSistema

        lParametro = GetParametroProgramma("Creazione F24", "UnF24PerFattura")
        If lParametro.ValoreBooleano Then
            lParametro = GetParametroProgramma("Creazione F24", "RaggruppamentoCreazioneF24")
            If lParametro.ValoreNumerico <> 0 Then
                ' The FATT entry must already exist, so PatchCreaCatalogoF24 has to run first;
                ' lCatalogo is read without a check.
                Dim lCatalogo As CCatalogo = MainDB.TrovaCollezioneGlobale("RaggruppamentoCreazioneF24").TrovaIlPrimoDalValoreDelCampo("Valore", "FATT")
                ' Writes only when the stored Id differs. For example, stored 12 and FATT Id 37
                ' gives 37, which is saved; stored 37 is skipped, so a second run writes nothing
                ' and returns True.
                If lParametro.ValoreNumerico <> lCatalogo.Id Then
                    lParametro.ValoreNumerico = lCatalogo.Id
                    ' Success here is tested against srOk rather than by the Boolean check used
                    ' elsewhere in the module.
                    Return lParametro.Persisti() = SqlRisultato.srOk
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Recomputes the paid amount of accounting entries changed on or after a fixed cut-off date
    ''' whose stored Importo_Pagato is zero, and writes back any that differ. The first failed save
    ''' stops the loop and makes the result False.
    ''' </summary>
    Public Function Patch_FixResiduoDopoGestioniPagamenti(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim lColl As New CPerCollection(True, Nothing, MainDB)
        Dim lBollo As CRegistrazioneContabile
        Dim lTutto_ok As Boolean = True
        Dim lCount As Integer
        Dim lPagato As Decimal

        Dim lProgresso As New CProgressoOperazione
        lColl.CaricaElementi(GetType(CRegistrazioneContabile), "", False)
        ' Both filters are added before Carica runs the load; the cut-off goes through
        ' MainDB.SqlDate to become an SQL date literal.
        lColl.ListaCondizioni.AggiungiFiltro("", "Data_agg", " >= ", MainDB.SqlDate("30/04/2014"), "", False)
        lColl.ListaCondizioni.AggiungiFiltro("", "Importo_Pagato", " = ", 0, "", False)
        lColl.Carica()

        lCount = 0
        lProgresso.Inizializza(True, 0, lColl.Count)
        lProgresso.Aggiorna(0, "Verifica registrazioni contabili", "Controllo residuo")
        For Each lBollo In lColl
            ' Example: stored ImportoPagato 0 and GetPagato gives 150.00, so the field becomes
            ' 150.00 and is saved; if GetPagato gives 0 the entry is skipped without a write.
            lPagato = lBollo.GetPagato(Nothing, Nothing, True)
            If lBollo.ImportoPagato <> lPagato Then
                lBollo.ImportoPagato = lPagato
                If lBollo.Persisti Then
                    lTutto_ok = False
                    ' Exit For leaves the loop, but Termina below still runs and closes the
                    ' progress display.
                    Exit For
                End If
            End If
            lCount += 1
            ' Progress counts entries examined, changed or not, against the total given to
            ' Inizializza.
            lProgresso.Aggiorna(lCount)
        Next
        lProgresso.Termina()

        Return lTutto_ok

    End Function

    ''' <summary>
    ''' Sets Abilita_Studi_Di_Settore to 'S' only where it is NULL, first in Condomini and then in
    ''' Esercizi; rows that already hold a value keep it.
    ''' </summary>
    Public Function Patch_AbilitaStudiDiSettore(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim lCommand As String
        Dim lRis As SqlRisultato
        lCommand = "Update Condomini Set Abilita_Studi_Di_Settore = 'S' Where Abilita_Studi_Di_Settore Is Null"
        lRis = MainDB.ExecuteSqlNow(Nothing, lCommand)

        ' Esercizi is updated only if the Condomini update returned srOk, and the result is then
        ' the outcome of the second update.
        If lRis = SqlRisultato.srOk Then
            lCommand = "Update Esercizi Set Abilita_Studi_Di_Settore = 'S' Where Abilita_Studi_Di_Settore Is Null"
            lRis = MainDB.ExecuteSqlNow(Nothing, lCommand)
            Return lRis = SqlRisultato.srOk
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Unlike Patch_AbilitaStudiDiSettore, this touches every condominium whatever its current
    ''' value: it turns the flag on and overwrites the sector-study fiscal representative link with
    ''' the general one.
    ''' </summary>
    Public Function Patch_InizializzaImpostazioniStudiDiSettore(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim lListaCondomini As New CPerCollection(True, Nothing, MainDB)
        Dim lCondominio As CCondominio
        Dim lTuttoOK As Boolean

        lTuttoOK = True
        lListaCondomini.CaricaElementi(GetType(CCondominio))
        For Each lCondominio In lListaCondomini
            lCondominio.AbilitaStudiDiSettore = True
            lCondominio.LinkRappresentanteFiscaleStudiDiSettore = lCondominio.LinkRappresentanteFiscale
            ' A failed save only clears the result flag; the loop goes on with the remaining
            ' condominiums.
            If lCondominio.Persisti Then lTuttoOK = False
        Next

        Return lTuttoOK

    End Function

    ''' <summary>
    ''' Rebuilds each MAV header's short description and writes just that column when the value has
    ''' changed.
    ''' </summary>
    Public Function Patch_AggiornaDescrizioneBreveTesteMAV(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim lCollection As New CPerCollection(True, Nothing, MainDB)
        Dim lTestaMAV As CMAV_Testa
        Dim lTuttoOK As Boolean
        Dim lDescrizioneBreve As String

        lTuttoOK = True
        lCollection.CaricaElementi(GetType(CMAV_Testa))
        For Each lTestaMAV In lCollection
            lDescrizioneBreve = lTestaMAV.CreaDescrizioneBreve()
            If lTestaMAV.SysDescrizioneBreve <> lDescrizioneBreve Then
                lTestaMAV.getCampo("Sys_Short_Desc").AsString = lDescrizioneBreve
                ' SelfUpdate writes the single field; a result that converts to True counts as
                ' failure, and the loop still continues.
                If lTestaMAV.getCampo("Sys_Short_Desc").SelfUpdate Then
                    lTuttoOK = False
                Else
                    ' After a successful field write the object is forced to the not-modified
                    ' state, so it is not treated as holding pending changes.
                    lTestaMAV.ForzaStato(PerState.psNoModificato)
                End If
            End If
        Next

        Return lTuttoOK
    End Function

    ''' <summary>
    ''' Same find-or-create pattern as PatchCreaCatalogoF24, applied to an Anticipi domain with
    ''' short description 'ANT', its TipiAnticipi sub-domain and the VAB, CANC and GEN entries.
    ''' </summary>
    Public Function PatchCreaCatalogoAnticipi(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim lCatalogo As CCatalogo

        Dim listaCatalogo As New CPerCollection(True, Nothing, MainDB)

        Dim lQuery As String

        lQuery = "Select * From Catalogo"
        lQuery = lQuery & " Where Catalogo.Dominio = 'Catalogo'"
        lQuery = lQuery & " And Catalogo.Descrizione = 'Anticipi'"
        lQuery = lQuery & " And Catalogo.Sotto_Dominio = 'Tipi_Dominio'"

        listaCatalogo.CaricaDaQuery(lQuery, True, MainDB, GetType(CCatalogo))
        If listaCatalogo.Count = 0 Then
            lCatalogo = New CCatalogo
            lCatalogo.Dominio = "Catalogo"
            lCatalogo.SottoDominio = "Tipi_Dominio"
            lCatalogo.Proteggi = True
            lCatalogo.Descrizione = "Anticipi"
            lCatalogo.DescrizioneBreve = "ANT"
            lCatalogo.DescrizionePlurale = "Anticipi"

            If lCatalogo.Persisti() Then
                MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Anticipi: dominio 'Catalogo'", "Patch")
                PatchCreaCatalogoAnticipi = False
                Exit Function
            End If
        Else
            lCatalogo = listaCatalogo(0)
        End If

        lQuery = "Select * From Catalogo"
        lQuery = lQuery & " Where Catalogo.Dominio = " & MainDB.SqlString(lCatalogo.Descrizione)
        lQuery = lQuery & " And Catalogo.Descrizione = 'TipiAnticipi'"
        lQuery = lQuery & " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"

        listaCatalogo.CaricaDaQuery(lQuery, True, MainDB, GetType(CCatalogo))

        If listaCatalogo.Count = 0 Then
            Dim lSottoCatalogo1 As CCatalogo
            lSottoCatalogo1 = New CCatalogo
            lSottoCatalogo1.Dominio = lCatalogo.Descrizione
            lSottoCatalogo1.SottoDominio = "Tipi_Sotto_Dominio"
            lSottoCatalogo1.Proteggi = True
            lSottoCatalogo1.Descrizione = "TipiAnticipi"
            lSottoCatalogo1.DescrizioneBreve = "TipiAnticipi"
            lSottoCatalogo1.DescrizionePlurale = "TipiAnticipi"


            If lSottoCatalogo1.Persisti() Then
                MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Anticipi: sottodominio " + MainDB.SqlString(lSottoCatalogo1.Descrizione), "Patch")
                PatchCreaCatalogoAnticipi = False
                Exit Function
            End If
        End If

        ' Crea dati catalogo TipiAnticipi
        If Not Assigned(CatalogoGlobale_Crea("TipiAnticipi", "VAB", "Valori bollati", True, Nothing, False, False, "VAB")) Then
            ' These entries pass False as the sixth argument of CatalogoGlobale_Crea, where the
            ' F24 entries pass True.
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Anticipi: TipiAnticipi 'VAB' ", "Patch")
            PatchCreaCatalogoAnticipi = False
            Exit Function
        End If
        If Not Assigned(CatalogoGlobale_Crea("TipiAnticipi", "CANC", "Cancelleria", True, Nothing, False, False, "CANC")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Anticipi: TipiAnticipi 'CANC' ", "Patch")
            PatchCreaCatalogoAnticipi = False
            Exit Function
        End If
        If Not Assigned(CatalogoGlobale_Crea("TipiAnticipi", "GEN", "Generico", True, Nothing, False, False, "GEN")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Anticipi: TipiAnticipi 'GEN' ", "Patch")
            PatchCreaCatalogoAnticipi = False
            Exit Function
        End If

        Return True

    End Function

    Public Function PatchAggiungiDatiCatalogoModelloSPER(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        ' Crea dati catalogo TipiImpaginazioneTesto
        Assigned(CatalogoGlobale_Crea("TipiImpaginazioneTesto", "SPER", "Situazione personale", True, Nothing, True, True))
        ' The value from Assigned above is discarded, so this step returns True even when the SPER
        ' entry is not created.
        Return True

    End Function

    ''' <summary>
    ''' Drops a fixed list of tables, each data table followed by its seq-prefixed companion, but
    ''' only when the database was not created in this run.
    ''' </summary>
    Public Function PatchEliminaTabelleObsolete(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim lComando As String

        If Not MainInstaller.DBAppenaCreato Then

            lComando = "DROP Table backup"
            ' No EseguiSql result is checked, so the step returns True whatever each DROP reports.
            MainDB.EseguiSql(lComando)

            lComando = "DROP Table seqbackup"
            MainDB.EseguiSql(lComando)

            lComando = "DROP Table barcodeanagrafica"
            MainDB.EseguiSql(lComando)

            lComando = "DROP Table seqbarcodeanagrafica"
            MainDB.EseguiSql(lComando)

            lComando = "DROP Table barcodeanagrficadettagli"
            MainDB.EseguiSql(lComando)

            lComando = "DROP Table seqbarcodeanagrficadettagli"
            MainDB.EseguiSql(lComando)

            lComando = "DROP Table postsangdestinatari"
            MainDB.EseguiSql(lComando)

            lComando = "DROP Table seqpostsangdestinatari"
            MainDB.EseguiSql(lComando)

            lComando = "DROP Table postsangdestinataridocumenti"
            MainDB.EseguiSql(lComando)

            lComando = "DROP Table seqpostsangdestinataridocumenti"
            MainDB.EseguiSql(lComando)

            lComando = "DROP Table postsangdocumento"
            MainDB.EseguiSql(lComando)

            lComando = "DROP Table seqpostsangdocumento"
            MainDB.EseguiSql(lComando)

            lComando = "DROP Table postsangflussi"
            MainDB.EseguiSql(lComando)

            lComando = "DROP Table seqpostsangflussi"
            MainDB.EseguiSql(lComando)

        End If
        Return True
    End Function

    ''' <summary>
    ''' Regenerates the long description of each system parameter in group 'Set', sub-group
    ''' 'Parametri', and writes that one column. Any exception is logged and swallowed, so the step
    ''' always returns True.
    ''' </summary>
    Public Function PatchParametriMacchinaInAggiornamento(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim lListaProprieta As CPerCollection

        lListaProprieta = New CPerCollection(True, Nothing, MainDB)
        Try

            ' The filter values are passed already quoted as SQL literals.
            lListaProprieta.ListaCondizioni.AggiungiFiltro("", "gruppo", " = ", "'Set'", "", True)
            lListaProprieta.ListaCondizioni.AggiungiFiltro("", "sotto_gruppo", " = ", "'Parametri'", "", True)

            lListaProprieta.CaricaElementi(GetType(CParametroSistema))
            For Each lProprieta As CParametroSistema In lListaProprieta
                lProprieta.SysDescrizioneLunga = lProprieta.CreaDescrizioneLunga
                lProprieta.getCampo("sys_long_desc").SelfUpdate()
            Next

        Catch ex As Exception
            MainController().ScriviLog(TipoLog.Errore, "PatchParametriMacchinaInAggiornamento", "Impossibile aggiornare le descrizioni", , ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Adds the Nome_Macchina column to Parametri when it is missing.
    ''' </summary>
    Public Function PatchAggiungiNomeMacchinaAParametri(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim lCampo As New CParametroSistema
        Dim lStringaDefinizioneCampo As String
        Dim lNomeMacchina As String

        Try
            ' This read is a probe: if it succeeds the column exists and there is nothing to do,
            ' and any exception is taken to mean the column is missing.
            lNomeMacchina = MainDB.LeggiDaSql("Select Nome_Macchina From Parametri Where Id = 0")
            Return True
        Catch ex As Exception
            ' The column definition is built from CParametroSistema's own Nome_Macchina field, so
            ' the new column matches the class; only srErroreGenerico counts as failure.
            lStringaDefinizioneCampo = MainDB.AggiungiCampo("", lCampo.getCampo("Nome_Macchina"))
            Return MainDB.EseguiSql(lStringaDefinizioneCampo, , False, , , , , True) <> SqlRisultato.srErroreGenerico
        End Try

    End Function

    ''' <summary>
    ''' Fills the version fields of the given parameter set from the stored version, saves the set
    ''' and returns it. It returns Nothing when the column step or the save fails.
    ''' </summary>
    Public Function PatchPerStoricoVersioni(vSetDiParametri As CParametriDiVersione) As CParametriDiVersione
        Dim lParametro As CParametroSistema

        ' Runs the Nome_Macchina column step first, passing Nothing for both arguments, which that
        ' step does not read.
        If Not PatchAggiungiNomeMacchinaAParametri(Nothing, Nothing) Then Return Nothing

        ' The 'Versione' property is tried first, then 'Versione Attuale'; whichever is found
        ' first sets the current, initial and previous versions to the same string.
        lParametro = MainDB.CreaECaricaElementoSQL(GetType(CParametroSistema), "nome_proprieta = 'Versione'")
        If AssignedAndSet(lParametro) Then
            vSetDiParametri.VersioneAttualeNelDB = lParametro.ValoreStringa
            vSetDiParametri.VersioneIniziale = lParametro.ValoreStringa
            vSetDiParametri.VersionePrecedente = lParametro.ValoreStringa
        Else
            lParametro = MainDB.CreaECaricaElementoSQL(GetType(CParametroSistema), "nome_proprieta = 'Versione Attuale'")
            If AssignedAndSet(lParametro) Then
                vSetDiParametri.VersioneAttualeNelDB = lParametro.ValoreStringa
                vSetDiParametri.VersioneIniziale = lParametro.ValoreStringa
                vSetDiParametri.VersionePrecedente = lParametro.ValoreStringa
            Else
                vSetDiParametri.VersioneIniziale = vSetDiParametri.VersioneEseguibile
                vSetDiParametri.VersionePrecedente = vSetDiParametri.VersioneEseguibile

                vSetDiParametri.VersionePrecedente = "0.0.0.0"
            End If
        End If

        ' Any result other than srErroreGenerico counts as saved.
        If vSetDiParametri.Persisti <> SqlRisultato.srErroreGenerico Then
            Return vSetDiParametri
        Else
            MainController.ScriviLog(TipoLog.Errore, "PatchPerStoricoVersioni", MainDB.UltimoMessaggioErrore)
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Deletes the version rows in group 'Applicazione', sub-group 'Versione'; the result is not
    ''' checked and the step returns True.
    ''' </summary>
    Public Function PatchEliminaVecchiParametriVersione(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim lComando As String

        lComando = "Delete From Parametri Where gruppo = 'Applicazione' and sotto_gruppo = 'Versione'"
        MainDB.EseguiSql(lComando)

        Return True

    End Function

    ''' <summary>
    ''' Renames the stored class name CBackup to CGestoreBackup; rows already renamed no longer
    ''' match, so a rerun changes nothing.
    ''' </summary>
    Public Function PatchAggiornaClasseParametriBackup(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim lComando As String

        lComando = "Update Parametri Set Nome_Classe = 'CGestoreBackup' Where Nome_Classe = 'CBackup'"
        MainDB.EseguiSql(lComando, , , , , , , , True)

        Return True

    End Function

    ''' <summary>
    ''' Creates or updates the Catalogo table's primary key from the index list of a new CCatalogo
    ''' instance, which is used only for that definition.
    ''' </summary>
    Public Function PatchRipristinaChiavePrimariaCatalogo(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim lIndice As CPerIndice
        Dim lCatalogo As New CCatalogo

        lIndice = lCatalogo.ElencoIndici.TrovaIlPrimario
        ' When no primary index is defined there is nothing to do and True is returned; only a
        ' False from CreateOrUPdate fails the step.
        If Assigned(lIndice) AndAlso Not lIndice.CreateOrUPdate(Nothing, True, False, MainDB) Then
            Return False
        End If
        Return True
    End Function

End Module
