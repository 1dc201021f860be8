' Runs one-off data patches against the database through the shared MainDB connection, and each
' function returns True when its change went through. Every function takes the same (ByRef
' vSender, vCheckList) pair, which none of them reads, and returns a Boolean. Most of them build
' an SQL statement as a string and pass it to MainDB.EseguiSql, counting success only when the
' result is srOk; they catch exceptions and log them through MainController.ScriviLog. The
' catalogue patches instead add entries to a global catalogue through CatalogoGlobale_Crea and
' report success when Assigned accepts the returned entry. Patches with several steps run a later
' step only after the earlier one returned srOk.
Imports TalleRio.FunzioniEStampeBralaTix

Partial Public Module mMSPatch

    ' Scope: Globale
    ' Data: lun 12-02-2007
    ' Oggetto: imposto a "No" il flag di ignora versamento RA solo se è nullo (caso di fatture precedenti)
    Public Function PatchIgnoraVersamentoRA(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRet As Boolean
        Dim vSQL As String
        ' Only rows whose flag is null are touched, so invoices that already carry 'S' or 'N' keep
        ' it; a second run finds no nulls and changes nothing.
        vSQL = "Update fatture set Ignora_Versamento_RA = 'N' where Ignora_Versamento_RA is null"
        Try
            ' vRet becomes True only for srOk; any other SqlRisultato value gives False, and an
            ' exception is logged with the context "sconosciuto" and also yields False.
            vRet = (MainDB.EseguiSql(vSQL) = SqlRisultato.srOk)
        Catch ex As Exception
            MainController.ScriviLog(TipoLog.Errore, "Impossibile aggiornare il campo Ignora_Versamento_RA nelle fatture", "sconosciuto", ex.Message)
            vRet = False
        End Try
        Return vRet
    End Function

    ''' <summary>
    ''' Classifies each quota by comparing its own period with the period of its esercizio: 'S' when
    ''' both the start and end dates match, 'N' when either differs. For example, a quota with the
    ''' same start date as its esercizio but an earlier end date gets 'N'.
    ''' </summary>
    Public Function PatchUsaDateEsercizioQuotePersona(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRet As Boolean
        Dim vSQL As String

        ' UPDATE ... FROM joins each quota to its esercizio through id_esercizio; quotas whose
        ' id_esercizio finds no esercizi row are left unchanged by both statements.
        vSQL = "update quotepersona set usa_date_esercizio = 'S'"
        vSQL = vSQL & " from esercizi"
        vSQL = vSQL & " where (quotepersona.id_esercizio = esercizi.id)"
        vSQL = vSQL & " and (quotepersona.data_inizio = esercizi.data_inizio)"
        vSQL = vSQL & " and (quotepersona.data_fine = esercizi.data_fine)"
        Try
            vRet = (MainDB.EseguiSql(vSQL) = SqlRisultato.srOk)
        Catch ex As Exception
            MainController.ScriviLog(TipoLog.Errore, "Impossibile aggiornare il campo Usa_Date_Esercizio = 'S' nelle quotepersona", "sconosciuto", ex.Message)
            vRet = False
        End Try

        ' The 'N' pass runs only if the 'S' pass returned srOk, so a failed first step leaves the
        ' flags as they were and the function returns False.
        If vRet = True Then
            ' A row whose data_inizio or data_fine is null satisfies neither the '=' test above
            ' nor this '<>' test under SQL null comparison, so such a row keeps its previous
            ' usa_date_esercizio value.
            vSQL = "update quotepersona set usa_date_esercizio = 'N'"
            vSQL = vSQL & " from esercizi"
            vSQL = vSQL & " where (quotepersona.id_esercizio = esercizi.id)"
            vSQL = vSQL & " and ((quotepersona.data_inizio <> esercizi.data_inizio)"
            vSQL = vSQL & " or (quotepersona.data_fine <> esercizi.data_fine))"
            Try
                vRet = (MainDB.EseguiSql(vSQL) = SqlRisultato.srOk)
            Catch ex As Exception
                MainController.ScriviLog(TipoLog.Errore, "Impossibile aggiornare il campo Usa_Date_Esercizio = 'N' nelle quotepersona", "sconosciuto", ex.Message)
                vRet = False
            End Try
        End If

        Return vRet
    End Function

    ''' <summary>
    ''' Same two-pass classification as for quotepersona, but millesimiui has no direct esercizio
    ''' link, so the esercizio is reached through the row's tabellemillesimali record
    ''' (Id_Tabella_Millesimale, then id_esercizio).
    ''' </summary>
    Public Function PatchUsaDateEsercizioMillesimiUI(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRet As Boolean
        Dim vSQL As String

        vSQL = "update millesimiui set usa_date_esercizio = 'S'"
        vSQL = vSQL & " from esercizi,"
        vSQL = vSQL & " tabellemillesimali"
        vSQL = vSQL & " where (millesimiui.Id_Tabella_Millesimale = tabellemillesimali.id)"
        vSQL = vSQL & " and (tabellemillesimali.id_esercizio = esercizi.id)"
        vSQL = vSQL & " and (millesimiui.data_inizio = esercizi.data_inizio)"
        vSQL = vSQL & " and (millesimiui.data_fine = esercizi.data_fine)"
        Try
            vRet = (MainDB.EseguiSql(vSQL) = SqlRisultato.srOk)
        Catch ex As Exception
            MainController.ScriviLog(TipoLog.Errore, "Impossibile aggiornare il campo Usa_Date_Esercizio = 'S' nelle tabelle millesimali", "sconosciuto", ex.Message)
            vRet = False
        End Try

        ' As above, the 'N' pass depends on the 'S' pass returning srOk.
        If vRet = True Then
            vSQL = "update millesimiui set usa_date_esercizio = 'N'"
            vSQL = vSQL & " from esercizi,"
            vSQL = vSQL & " tabellemillesimali"
            vSQL = vSQL & " where (millesimiui.Id_Tabella_Millesimale = tabellemillesimali.id)"
            vSQL = vSQL & " and (tabellemillesimali.id_esercizio = esercizi.id)"
            vSQL = vSQL & " and ((millesimiui.data_inizio <> esercizi.data_inizio)"
            vSQL = vSQL & " or (millesimiui.data_fine <> esercizi.data_fine))"
            Try
                vRet = (MainDB.EseguiSql(vSQL) = SqlRisultato.srOk)
            Catch ex As Exception
                MainController.ScriviLog(TipoLog.Errore, "Impossibile aggiornare il campo Usa_Date_Esercizio = 'N' nelle tabelle millesimali", "sconosciuto", ex.Message)
                vRet = False
            End Try
        End If

        Return vRet
    End Function


    ' Scope: Globale
    ' Data: 17/01/2012
    ' Oggetto: Imposto a 5 i decimali delle tabelle millesimali, se erano 4 vengono aggiornati a 5
    Public Function PatchImposta5DecimaliTabella(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRet As Boolean
        Dim vSQL As String

        'vSQL è una stringa contenente la query secca da inviare al db
        vSQL = "Update tabellemillesimali set cifre_decimali = 5" & _
           " where cifre_decimali <5"

        ' The WHERE clause only raises values: a table with 4 digits becomes 5, one with 6 keeps
        ' 6, and a null cifre_decimali is not matched by "< 5" and stays null.
        Try
            'chiamata della funzione che esegue le query sul db
            vRet = (MainDB.EseguiSql(vSQL) = SqlRisultato.srOk)
        Catch ex As Exception
            MainController.ScriviLog(TipoLog.Errore, "Impossibile aggiornare il campo cifre_decimali nelle tabelle millesimali", "sconosciuto", ex.Message)
            vRet = False
        End Try

        Return vRet
    End Function

    ''' <summary>
    ''' Runs the same update a second time under another name; rows already brought to 5 no longer
    ''' match "&lt; 5", so only tables that still have fewer than 5 digits change.
    ''' </summary>
    Public Function PatchImposta5DecimaliTabella1(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Return PatchImposta5DecimaliTabella(vSender, vCheckList)
    End Function

    Public Function PatchEliminaDettagliRendicontoInIncassi(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRet As Boolean
        Dim vSQL As String
        ' Used only as a carrier for ids: the query below fills it, and its Id values become the
        ' IN list of the delete.
        Dim vRegistrazioniDettagliDaCancellare As CPerCollection
        Dim vListaIdDettagliIn As String


        ' Prepared for CRegistrazioneContabile_Dettaglio with delegated child loading before
        ' CaricaDaQuery fills it with the query result.
        vRegistrazioniDettagliDaCancellare = New CPerCollection(True, Nothing, MainDB)
        vRegistrazioniDettagliDaCancellare.CaricaElementi(GetType(CRegistrazioneContabile_Dettaglio), , False, TipoCaricamentoFigli.Delegato)
        ' Picks the ids of detail rows that belong to registrations whose catalogue type has
        ' Valore '1' or 'MOV', that have at least one row in registrazionicontabilipagamenti, and
        ' that have no id_quota_persona. The joins to esercizi and condomini also require the
        ' registration's esercizio to belong to an existing condominio.
        vSQL = "Select id from"
        vSQL = vSQL & " ("
        vSQL = vSQL & "select condomini.nome, esercizi.nome, registrazionicontabilidettagli.id, registrazionicontabilidettagli.importo as ImportoDettaglio, registrazionicontabili.numero, registrazionicontabili.data, registrazionicontabili.descrizione from registrazionicontabilidettagli, esercizi, condomini,registrazionicontabili, catalogo, registrazionicontabilipagamenti"
        vSQL = vSQL & " where"
        vSQL = vSQL & " registrazionicontabili.id_esercizio = esercizi.id"
        vSQL = vSQL & " and registrazionicontabilidettagli.id_Registrazione_contabile = registrazionicontabili.id"
        vSQL = vSQL & " and esercizi.id_condominio = condomini.id"
        vSQL = vSQL & " and registrazionicontabili.id_tipo = catalogo.id "
        ' A registration with several payment rows repeats each of its details once per payment in
        ' this join, so one detail id can appear more than once here.
        vSQL = vSQL & " and registrazionicontabilipagamenti.id_registrazione_contabile = registrazionicontabili.id"
        vSQL = vSQL & " and (catalogo.valore = '1' or catalogo.valore = 'MOV')"
        vSQL = vSQL & " and registrazionicontabilidettagli.id_quota_persona is null"
        vSQL = vSQL & ") as dettagli"
        ' Grouping by id collapses those repeats, so each detail id appears once in the IN list.
        vSQL = vSQL & " Group By id"

        vRegistrazioniDettagliDaCancellare.CaricaDaQuery(vSQL, True, MainDB, GetType(CRegistrazioneContabile_Dettaglio))

        ' This keeps the IN list non-empty, since "IN ()" is invalid SQL. When nothing matches,
        ' there is nothing to delete and the patch returns True.
        If vRegistrazioniDettagliDaCancellare.Count > 0 Then
            ' The ids collected by the query are read back from the Id property of the loaded
            ' objects and joined into the text placed inside IN (...).
            vListaIdDettagliIn = vRegistrazioniDettagliDaCancellare.ListaValoriSeparati("Id")
            vSQL = "Delete from registrazionicontabilidettagli Where id IN (" & vListaIdDettagliIn & ")"
            Try
                vRet = (MainDB.EseguiSql(vSQL) = SqlRisultato.srOk)
            Catch ex As Exception
                MainController.ScriviLog(TipoLog.Errore, "Errore nell'eliminazione dei dettagli di rendiconto negli incassi", "Patch", ex.Message)
                vRet = False
            End Try

        Else
            vRet = True
        End If

        Return vRet
    End Function

    ''' <summary>
    ''' Works in three phases on insurance-policy addresses so that, in the end, each address that
    ''' remains carries the residence type. First, a policy with exactly one saved address has that
    ''' address moved to the postal type so the delete does not remove it. Second, every policy
    ''' address that is not postal is deleted. Third, the postal ones are retyped as residence.
    ''' Example: a single residence address goes to postal, survives the delete, then returns to
    ''' residence; for a policy with one postal and one residence address, the residence one is
    ''' deleted and the postal one becomes residence.
    ''' </summary>
    Public Function PatchEliminaIndirizziErratiPolizze(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRet As Boolean
        Dim vSQL As String
        Dim vPolizze As New CPerCollection(False, Nothing, MainDB)
        Dim vPolizza As CPolizza
        Dim vIndirizzo As CIndirizzo
        Dim vTipoIndirizzoErrato As CCatalogo
        Dim vTipoIndirizzoResidenza As CCatalogo

        ' Both catalogue entries are looked up by their Valore in the global TipiIndirizzi
        ' collection; the SQL below uses their Id values.
        vTipoIndirizzoErrato = MainDB.TrovaCollezioneGlobale("TipiIndirizzi").TrovaIlPrimoDalValoreDelCampo("Valore", eTipoIndirizzo.eTI_Postale, False)
        vTipoIndirizzoResidenza = MainDB.TrovaCollezioneGlobale("TipiIndirizzi").TrovaIlPrimoDalValoreDelCampo("Valore", eTipoIndirizzo.eTI_Residenza, False)
        ' All policies are loaded with their addresses before the loop, and each change is saved
        ' one address at a time with Persisti, outside the later SQL statements.
        vPolizze.CaricaElementi(GetType(CPolizza), , False, TipoCaricamentoFigli.Delegato)
        vPolizze.Carica()
        For Each vPolizza In vPolizze
            ' Only policies with exactly one address take part; with zero or several addresses the
            ' policy is skipped here, and its non-postal addresses are deleted below.
            If vPolizza.Indirizzi.Count = 1 Then
                vIndirizzo = vPolizza.Indirizzi.Item(0)
                ' Id <> 0 limits the change to addresses already saved in the database, and
                ' addresses that already have the postal type are not saved again.
                If vIndirizzo.Id <> 0 AndAlso vIndirizzo.LinkTipoIndirizzo.Valore <> vTipoIndirizzoErrato.Valore Then
                    vIndirizzo.LinkTipoIndirizzo = vTipoIndirizzoErrato
                    vIndirizzo.Persisti()
                End If
            End If
        Next

        ' The inner query matches policy addresses by the second '-'-separated part of Id_Oggetto
        ' being 'CPolizza' and keeps those whose type differs from the postal type; the outer
        ' select passes only their id to the delete.
        vSQL = "Select id"
        vSQL = vSQL & " from"
        vSQL = vSQL & " (Select to_number(rtrim(Id_Oggetto,'-CPolizza'), '99999999999') as idPolizza, Indirizzi.id"
        vSQL = vSQL & " From Indirizzi"
        vSQL = vSQL & " Where (Split_Part (Indirizzi.Id_Oggetto, '-', 2) = 'CPolizza')"
        vSQL = vSQL & " and  (indirizzi.id_tipo_indirizzo <> " & CStr(vTipoIndirizzoErrato.Id) & ")"
        vSQL = vSQL & " ) as qryIndirizzo"
        vSQL = "Delete from indirizzi Where id IN (" & vSQL & ")"
        Try
            ' The retyping runs only if the delete returned srOk. If the delete returns any other
            ' value, vRet keeps its Boolean default of False and the function returns False
            ' without logging.
            If MainDB.EseguiSql(vSQL) = SqlRisultato.srOk Then
                vSQL = "Select id"
                vSQL = vSQL & " from"
                vSQL = vSQL & " (Select to_number(rtrim(Id_Oggetto,'-CPolizza'), '99999999999') as idPolizza, Indirizzi.id"
                vSQL = vSQL & " From Indirizzi"
                vSQL = vSQL & " Where (Split_Part (Indirizzi.Id_Oggetto, '-', 2) = 'CPolizza')"
                vSQL = vSQL & " and  (indirizzi.id_tipo_indirizzo = " & CStr(vTipoIndirizzoErrato.Id) & ")"
                vSQL = vSQL & " ) as qryIndirizzo"
                ' Same selection of policy addresses as the delete, but with '=' on the postal
                ' type, so this reaches exactly the addresses that survived the delete.
                vSQL = "Update indirizzi set id_tipo_indirizzo = " & CStr(vTipoIndirizzoResidenza.Id) & " Where id IN (" & vSQL & ")"
                Try
                    vRet = (MainDB.EseguiSql(vSQL) = SqlRisultato.srOk)
                Catch ex As Exception
                    MainController.ScriviLog(TipoLog.Errore, "Errore nell'aggironamento del tipo degli indirizzi errati nelle polizze", "Patch", ex.Message)
                    vRet = False
                End Try

            End If

        Catch ex As Exception
            MainController.ScriviLog(TipoLog.Errore, "Errore nell'eliminazione degli indirizzi errati nelle polizze", "Patch", ex.Message)
            vRet = False
        End Try

        Return vRet
    End Function

    ''' <summary>
    ''' Adds the entry with code "NIB" to TipiImpaginazioneTesto. Unlike the other catalogue
    ''' patches, the outcome of the creation call does not feed into the return value.
    ''' </summary>
    Public Function PatchAggiungiDatiCatalogoModelloNotaIntegrativa(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Assigned(CatalogoGlobale_Crea("TipiImpaginazioneTesto", "NIB", "Nota integrativa bilancio", True, Nothing))
        Return True
    End Function

    ''' <summary>
    ''' Each catalogue patch from here on follows the same pattern: vRetVal starts as srNonEseguito
    ''' and becomes srOk only when Assigned accepts what CatalogoGlobale_Crea returns for the given
    ''' code from COMUNICAZIONI_GetCodiceCatalogoTesto. The Boolean result is that comparison.
    ''' </summary>
    Public Function PatchCatalogoModelloNotiziaRata(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRetVal As SqlRisultato = SqlRisultato.srNonEseguito
        If Assigned(CatalogoGlobale_Crea("TipiImpaginazioneTesto", COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.NotiziaRataScadenza), "Notizia - Rata - Scadenza", True, Nothing)) Then vRetVal = SqlRisultato.srOk
        Return vRetVal = SqlRisultato.srOk
    End Function

    Public Function PatchCatalogoModelloComunicazioneRata(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRetVal As SqlRisultato = SqlRisultato.srNonEseguito
        If Assigned(CatalogoGlobale_Crea("TipiImpaginazioneTesto", COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneRataScadenza), "Postalizzazione - Rata - Scadenza", True, Nothing)) Then vRetVal = SqlRisultato.srOk
        Return vRetVal = SqlRisultato.srOk
    End Function

    Public Function PatchCatalogoModelloNotiziaAssemblea(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRetVal As SqlRisultato = SqlRisultato.srNonEseguito
        If Assigned(CatalogoGlobale_Crea("TipiImpaginazioneTesto", COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.NotiziaAssembleaConvocazione), "Notizia - Assemblea - Convocazione", True, Nothing)) Then vRetVal = SqlRisultato.srOk
        Return vRetVal = SqlRisultato.srOk
    End Function

    Public Function PatchCatalogoModelloComunicazioneAssemblea(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRetVal As SqlRisultato = SqlRisultato.srNonEseguito
        If Assigned(CatalogoGlobale_Crea("TipiImpaginazioneTesto", COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneAssembleaConvocazione), "Postalizzazione - Assemblea - Convocazione", True, Nothing)) Then vRetVal = SqlRisultato.srOk
        Return vRetVal = SqlRisultato.srOk
    End Function

    Public Function PatchCatalogoModelloPromemoriIncarico(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRetVal As SqlRisultato = SqlRisultato.srNonEseguito
        If Assigned(CatalogoGlobale_Crea("TipiImpaginazioneTesto", COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneSchedaLavoroIncaricoSollecito), "Postalizzazione - Scheda lavoro - Incarico - Sollecito", True, Nothing)) Then vRetVal = SqlRisultato.srOk
        Return vRetVal = SqlRisultato.srOk
    End Function

    Public Function PatchCatalogoModelloPubblicaEsportaStampe(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRetVal As SqlRisultato = SqlRisultato.srNonEseguito
        If Assigned(CatalogoGlobale_Crea("TipiImpaginazioneTesto", COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.NotiziaDocumentoOnlinePubblicazione), "Notizia - Documento online - Pubblicazione", True, Nothing)) Then vRetVal = SqlRisultato.srOk
        Return vRetVal = SqlRisultato.srOk
    End Function

    Public Function PatchCatalogoModelloComunicaPubblicazioneNotizia(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRetVal As SqlRisultato = SqlRisultato.srNonEseguito
        If Assigned(CatalogoGlobale_Crea("TipiImpaginazioneTesto", COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneNotiziaPubblicazioneOnline), "Postalizzazione - Notizia - Pubblicazione online", True, Nothing)) Then vRetVal = SqlRisultato.srOk
        Return vRetVal = SqlRisultato.srOk
    End Function

    Public Function PatchCatalogoModelloPromemoriaMorosi(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRetVal As SqlRisultato = SqlRisultato.srNonEseguito
        If Assigned(CatalogoGlobale_Crea("TipiImpaginazioneTesto", COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneMorosoSituazione), "Postalizzazione - Moroso - Situazione", True, Nothing)) Then vRetVal = SqlRisultato.srOk
        Return vRetVal = SqlRisultato.srOk
    End Function

    Public Function PatchCatalogoModelloSchedaLavoroAperturaSegnalatore(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRetVal As SqlRisultato = SqlRisultato.srNonEseguito
        If Assigned(CatalogoGlobale_Crea("TipiImpaginazioneTesto", COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneSchedaLavoroAperturaSegnalatore), "Postalizzazione - Scheda lavoro - Avviso apertura (segnalatore)", True, Nothing)) Then vRetVal = SqlRisultato.srOk
        Return vRetVal = SqlRisultato.srOk
    End Function

    Public Function PatchCatalogoModelloSchedaLavoroAperturaFornitore(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRetVal As SqlRisultato = SqlRisultato.srNonEseguito
        If Assigned(CatalogoGlobale_Crea("TipiImpaginazioneTesto", COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneSchedaLavoroAperturaFornitore), "Postalizzazione - Scheda lavoro - Avviso apertura (fornitore)", True, Nothing)) Then vRetVal = SqlRisultato.srOk
        Return vRetVal = SqlRisultato.srOk
    End Function


    Public Function PatchCatalogoModelloSchedaLavoroChiusura(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRetVal As SqlRisultato = SqlRisultato.srNonEseguito
        If Assigned(CatalogoGlobale_Crea("TipiImpaginazioneTesto", COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneSchedaLavoroChiusura), "Postalizzazione - Scheda lavoro - Avviso chiusura", True, Nothing)) Then vRetVal = SqlRisultato.srOk
        Return vRetVal = SqlRisultato.srOk
    End Function

    Public Function PatchCatalogoModelloPostalizzazionePubblicazioneOnlineDocumento(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRetVal As SqlRisultato = SqlRisultato.srNonEseguito
        If Assigned(CatalogoGlobale_Crea("TipiImpaginazioneTesto", COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneDocumentoOnlinePubblicazione), "Postalizzazione - Documento Online - Pubblicazione", True, Nothing)) Then vRetVal = SqlRisultato.srOk
        Return vRetVal = SqlRisultato.srOk
    End Function

    ''' <summary>
    ''' Creates two entries, and the VISURA entry is attempted only after the DURC entry is accepted
    ''' by Assigned; the patch returns True only when both are.
    ''' </summary>
    Public Function PatchCatalogoModelloPostalizzazioneDURCVISURA(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRetVal As SqlRisultato = SqlRisultato.srNonEseguito
        If Assigned(CatalogoGlobale_Crea("TipiImpaginazioneTesto", COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneScadenzaDURC), "Postalizzazione - Scadenza DURC", True, Nothing)) Then
            If Assigned(CatalogoGlobale_Crea("TipiImpaginazioneTesto", COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneScadenzaVISURA), "Postalizzazione - Scadenza VISURA", True, Nothing)) Then vRetVal = SqlRisultato.srOk
        End If
        Return vRetVal = SqlRisultato.srOk
    End Function

    ''' <summary>
    ''' Copies sezione and mappale from each condominio onto all of its edifici, overwriting
    ''' whatever those buildings held; buildings with no matching condominio row keep their values.
    ''' </summary>
    Public Function PatchSpostaDatiCatastali(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRet As Boolean
        Dim vSQL As String

        vSQL = "UPDATE edifici"
        vSQL = vSQL & " SET sezione = condomini.sezione, mappale = condomini.mappale"
        vSQL = vSQL & " from condomini"
        vSQL = vSQL & " WHERE"
        vSQL = vSQL & " edifici.id_condominio = condomini.id"
        Try
            vRet = (MainDB.EseguiSql(vSQL) = SqlRisultato.srOk)
        Catch ex As Exception
            MainController.ScriviLog(TipoLog.Errore, "Errore nell'aggiornamento dei dati catastali dell'edificio", "Patch", ex.Message)
            vRet = False
        End Try

        Return vRet
    End Function

    Public Function PatchInizializzaNaturaGiuridica(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRet As Boolean
        Dim vSQL As String

        ' There is no WHERE clause, so every condominio gets the code "51", including those that
        ' already had a natura_giuridica.
        vSQL = "UPDATE condomini"
        ' The code is passed through MainDB.SqlString before being joined into the statement,
        ' instead of being added as raw text.
        vSQL = vSQL & " SET natura_giuridica =" & MainDB.SqlString("51")
        Try
            vRet = (MainDB.EseguiSql(vSQL) = SqlRisultato.srOk)
        Catch ex As Exception
            MainController.ScriviLog(TipoLog.Errore, "Errore nell'aggiornamento del campo Natura Giuridica del condominio", "Patch", ex.Message)
            vRet = False
        End Try


        Return vRet
    End Function

    ''' <summary>
    ''' Adds "BOLL" and then "POST" to TipiPagamento; "POST" is attempted only if "BOLL" is accepted
    ''' by Assigned, and success needs both.
    ''' </summary>
    Public Function PatchAggiungiDatiCatalogoPagamento_2(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim vRetVal As SqlRisultato = SqlRisultato.srNonEseguito
        If Assigned(CatalogoGlobale_Crea("TipiPagamento", "BOLL", "Bollettino", True, Nothing, True, False)) Then
            If Assigned(CatalogoGlobale_Crea("TipiPagamento", "POST", "Postagiro", True, Nothing, True, False)) Then vRetVal = SqlRisultato.srOk
        End If
        Return vRetVal = SqlRisultato.srOk
    End Function

    ''' <summary>
    ''' Returns True without running any statement or touching the database.
    ''' </summary>
    Public Function PatchAggiornaPercentualeCatastaleQuotePonteUI(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Return True
    End Function


End Module
