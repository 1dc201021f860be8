' Holds one-time data patches for the database. Each takes the same sender and CheckedListBox
' parameters and returns a Boolean for success. Some add global catalog entries through
' CatalogoGlobale_Crea. Others rewrite existing catalog records and save them only when their
' State shows a change, and others run SQL directly through MainDB.EseguiSql. Creation failures
' are logged through MainController.ScriviLog with the source "Patch" and end the patch with
' False. Most SQL-only patches return True whatever EseguiSql reports; the payment-confirmation
' patch is the exception. PatchFixTipoNumeriUtili_Categorie reads whatever TipiNumeriUtili entries
' exist when it runs, so entries added by the NumeriUtili patches are migrated only if those
' patches ran before it.
Partial Public Module mMSPatch

    ''' <summary>
    ''' Adds 17 entries to the TipiNumeriUtili catalog, one call per code. The checks run in
    ''' sequence, and the first creation that fails to return an assigned result is logged and
    ''' returns False, so the entries after it are never attempted.
    ''' </summary>
    Public Function PatchAggiungiCatalogoNumeriUtili1(ByRef vSender As Object, vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        If Not Assigned(CatalogoGlobale_Crea("TipiNumeriUtili", "CITOF", "Manutenzione citofoni", True, Nothing)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo Numero Utile: 'CITOF' ", "Patch")
            Return False
        End If
        If Not Assigned(CatalogoGlobale_Crea("TipiNumeriUtili", "MANCAR", "Manutenzione carraio", True, Nothing)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo Numero Utile: 'MANCAR' ", "Patch")
            Return False
        End If
        If Not Assigned(CatalogoGlobale_Crea("TipiNumeriUtili", "DIS", "Disinfestazione", True, Nothing)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo Numero Utile: 'DIS' ", "Patch")
            Return False
        End If
        If Not Assigned(CatalogoGlobale_Crea("TipiNumeriUtili", "MANPOM", "Manutenzione pompe", True, Nothing)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo Numero Utile: 'MANPOM' ", "Patch")
            Return False
        End If
        If Not Assigned(CatalogoGlobale_Crea("TipiNumeriUtili", "SERRA", "Serramentista", True, Nothing)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo Numero Utile: 'SERRA' ", "Patch")
            Return False
        End If
        If Not Assigned(CatalogoGlobale_Crea("TipiNumeriUtili", "SMAL", "Smaltimento", True, Nothing)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo Numero Utile: 'SMAL' ", "Patch")
            Return False
        End If
        If Not Assigned(CatalogoGlobale_Crea("TipiNumeriUtili", "ARCH", "Architetto", True, Nothing)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo Numero Utile: 'ARCH' ", "Patch")
            Return False
        End If
        If Not Assigned(CatalogoGlobale_Crea("TipiNumeriUtili", "CER", "Ente certificatore", True, Nothing)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo Numero Utile: 'CER' ", "Patch")
            Return False
        End If
        If Not Assigned(CatalogoGlobale_Crea("TipiNumeriUtili", "FAL", "Falegname", True, Nothing)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo Numero Utile: 'FAL' ", "Patch")
            Return False
        End If
        If Not Assigned(CatalogoGlobale_Crea("TipiNumeriUtili", "ING", "Ingegnere", True, Nothing)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo Numero Utile: 'ING' ", "Patch")
            Return False
        End If
        If Not Assigned(CatalogoGlobale_Crea("TipiNumeriUtili", "SPU", "Spurgo fognature", True, Nothing)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo Numero Utile: 'SPU' ", "Patch")
            Return False
        End If
        If Not Assigned(CatalogoGlobale_Crea("TipiNumeriUtili", "VIGI", "Vigilanza", True, Nothing)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo Numero Utile: 'VIGI' ", "Patch")
            Return False
        End If
        If Not Assigned(CatalogoGlobale_Crea("TipiNumeriUtili", "AUTSP", "Autospurgo", True, Nothing)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo Numero Utile: 'AUTSP' ", "Patch")
            Return False
        End If
        If Not Assigned(CatalogoGlobale_Crea("TipiNumeriUtili", "CALD", "Caldaista", True, Nothing)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo Numero Utile: 'CALD' ", "Patch")
            Return False
        End If
        If Not Assigned(CatalogoGlobale_Crea("TipiNumeriUtili", "ESTINT", "Controllo Estintori", True, Nothing)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo Numero Utile: 'ESTINT' ", "Patch")
            Return False
        End If
        If Not Assigned(CatalogoGlobale_Crea("TipiNumeriUtili", "AVV", "Avvocato", True, Nothing)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo Numero Utile: 'AVV' ", "Patch")
            Return False
        End If
        If Not Assigned(CatalogoGlobale_Crea("TipiNumeriUtili", "COMM", "Commercialista", True, Nothing)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo Numero Utile: 'COMM' ", "Patch")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Adds two more TipiNumeriUtili entries with the same stop-on-first-failure rule as
    ''' PatchAggiungiCatalogoNumeriUtili1.
    ''' </summary>
    Public Function PatchAggiungiCatalogoNumeriUtili2(ByRef vSender As Object, vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        If Not Assigned(CatalogoGlobale_Crea("TipiNumeriUtili", "ANTENNA", "Antennista", True, Nothing)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo Numero Utile: 'ANTENNA' ", "Patch")
            Return False
        End If

        ' Unlike ANTENNA, this call passes three extra arguments and ends with "GA". That is the
        ' position where the other calls in this module pass the catalog Valore.
        If Not Assigned(CatalogoGlobale_Crea("TipiNumeriUtili", "GIARD", "Giardiniere", True, Nothing, True, False, "GA")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo Numero Utile: 'GIARD' ", "Patch")
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Turns on the Gecooonline flag in the agenda default of each listed TipiAgenda type, creating
    ''' the default when the type has none. Types not listed in the Select are left untouched.
    ''' </summary>
    Public Function PatchDefaultPubblicaAgendaGecoonline(ByRef vSender As Object, vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim vDef As CAgenda_DefaultTipo
        Dim vCalcolaPubblica As Boolean

        ' Catalog Valore is a string, so each enum member is converted with CStr before
        ' comparison. A type stored as the enum's numeric text matches its Case, and any other
        ' text falls to Case Else.
        For Each vCat As CCatalogo In MainDB.TrovaCollezioneGlobale("TipiAgenda")
            Select Case vCat.Valore
                ' The three Case groups all give the same result. Together they select seven
                ' agenda types.
                Case CStr(CMSGestoreAgenda.TipiAgenda.AltraScadenza), CStr(CMSGestoreAgenda.TipiAgenda.RiunioneCondominiale), CStr(CMSGestoreAgenda.TipiAgenda.ChiusuraAnno)
                    vCalcolaPubblica = True
                Case CStr(CMSGestoreAgenda.TipiAgenda.InadempienzaPagamenti), CStr(CMSGestoreAgenda.TipiAgenda.RaccomandataInviata), CStr(CMSGestoreAgenda.TipiAgenda.RateoScaduto)
                    vCalcolaPubblica = True
                Case CStr(CMSGestoreAgenda.TipiAgenda.PagamentoFornitore)
                    vCalcolaPubblica = True
                Case Else
                    vCalcolaPubblica = False
            End Select

            If vCalcolaPubblica Then
                vDef = MainAgenda.DefaultPromemoriaDaTipo(vCat)
                ' A type with no stored default gets a new CAgenda_DefaultTipo linked to it only
                ' through IdTipo.
                If vDef Is Nothing Then
                    vDef = New CAgenda_DefaultTipo
                    vDef.IdTipo = vCat.Id
                End If
                vDef.Gecooonline = True
                ' The save is skipped when State still reports psNoModificato after the flag is
                ' set. A default already marked Gecooonline therefore causes no write.
                If vDef.State <> PerState.psNoModificato Then
                    vDef.Persisti(True, True, True, , , True)
                End If
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Adds five TipiAllegato entries. The short code is reused as the Valore argument, and the
    ''' last argument gives a plural description (CONS keeps the singular form). The first failure
    ''' is logged and returns False.
    ''' </summary>
    Public Function PatchAggiungiTipiAllegato_1(ByRef vSender As Object, vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim vNomeCatalogo As String

        vNomeCatalogo = "ESTCON"
        If Not Assigned(CatalogoGlobale_Crea("TipiAllegato", vNomeCatalogo, "Estratto conto", True, Nothing, True, , vNomeCatalogo, "Estratti conto")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Allegati: '" & vNomeCatalogo & "'", "Patch")
            Return False
        End If

        vNomeCatalogo = "RITACC"
        If Not Assigned(CatalogoGlobale_Crea("TipiAllegato", vNomeCatalogo, "Ritenuta acconto", True, Nothing, True, , vNomeCatalogo, "Ritenute acconto")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Allegati: '" & vNomeCatalogo & "'", "Patch")
            Return False
        End If

        vNomeCatalogo = "VERBIEN"
        If Not Assigned(CatalogoGlobale_Crea("TipiAllegato", vNomeCatalogo, "Verifica biennale", True, Nothing, True, , vNomeCatalogo, "Verifiche biennali")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Allegati: '" & vNomeCatalogo & "'", "Patch")
            Return False
        End If

        vNomeCatalogo = "CONS"
        If Not Assigned(CatalogoGlobale_Crea("TipiAllegato", vNomeCatalogo, "Consuntivo", True, Nothing, True, , vNomeCatalogo, "Consuntivo")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Allegati: '" & vNomeCatalogo & "'", "Patch")
            Return False
        End If

        vNomeCatalogo = "VERB"
        If Not Assigned(CatalogoGlobale_Crea("TipiAllegato", vNomeCatalogo, "Verbale", True, Nothing, True, , vNomeCatalogo, "Verbali")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Allegati: '" & vNomeCatalogo & "'", "Patch")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Moves NumeriUtili rows from their TipiNumeriUtili type to a matching TipiCategorie entry. A
    ''' match is looked up by Valore, then by Descrizione, and as a last resort a new category is
    ''' created. Two table-wide cleanups follow the loop.
    ''' </summary>
    Public Function PatchFixTipoNumeriUtili_Categorie(ByRef vSender As Object, vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim vColl As CPerCollection
        Dim vCollTNU As New CPerCollection(GetType(CCatalogo))
        Dim vSql As String

        vColl = MainDB.TrovaCollezioneGlobale("TipiCategorie")
        vCollTNU = MainDB.TrovaCollezioneGlobale("TipiNumeriUtili")

        For Each vCat As CCatalogo In vCollTNU
            Dim vNuovoCat As CCatalogo = Nothing


            ' Only the value "gen" is mapped, compared in any letter case. For example, a type
            ' with Valore "GEN" is looked up as category Valore "01", and every other type is
            ' looked up by its own Valore.
            If vCat.Valore.ToLower = "gen" Then
                vNuovoCat = vColl.TrovaIlPrimoDalValoreDelCampo("Valore", "01")
            Else
                vNuovoCat = vColl.TrovaIlPrimoDalValoreDelCampo("Valore", vCat.Valore)
            End If

            If Not AssignedAndSet(vNuovoCat) Then
                vNuovoCat = vColl.TrovaIlPrimoDalValoreDelCampo("Descrizione", vCat.Descrizione)
            End If
            If Not AssignedAndSet(vNuovoCat) Then
                ' The new category's code is the type's DescrizioneBreve in upper case. It keeps
                ' the type's Description, Protetto flag and Valore, so a later run of this lookup
                ' finds it by Valore.
                vNuovoCat = CatalogoGlobale_Crea("TipiCategorie", vCat.DescrizioneBreve.ToUpper, vCat.Descrizione, True, Nothing, vCat.Protetto, , vCat.Valore)
            End If

            ' When no category could be found or created, the NumeriUtili rows for this type keep
            ' their old Id_Tipo_NumeroUtile.
            If AssignedAndSet(vNuovoCat) Then
                ' The Ids are concatenated into the SQL as numbers. Every NumeriUtili row pointing
                ' at the old type Id is repointed in a single statement.
                vSql = "Update NumeriUtili Set Id_Tipo_NumeroUtile = " & vNuovoCat.Id & " Where Id_Tipo_NumeroUtile = " & vCat.Id
                MainDB.EseguiSql(vSql, "")
            End If
        Next

        ' Runs once after the loop and covers every NumeriUtili row with a null in_evidenza,
        ' whatever its type.
        vSql = "Update numeriutili Set in_evidenza = 'S' where in_evidenza is null"
        MainDB.EseguiSql(vSql, "")

        ' Touches every catalog, not only the two used above. A plural description still holding
        ' the placeholder text is replaced by the singular one.
        vSql = "Update catalogo Set Descrizione_Plurale = descrizione Where Descrizione_Plurale = 'Da definire'"
        MainDB.EseguiSql(vSql, "")


        Return True

    End Function

    ''' <summary>
    ''' Adds the CSV_INC entry to the OrigineBarcode catalog, and the result is True only if
    ''' creation returned an assigned object.
    ''' </summary>
    Public Function PatchAggiungiCatalogoIncassiCSV(ByRef vSender As Object, vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        If Not Assigned(CatalogoGlobale_Crea("OrigineBarcode", "CSV_INC", "Incassi CSV", True, Nothing)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo ""Incassi CSV"": 'CSV_INC' ", "Patch")
            Return False
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Both DROP statements run only on an existing database; the Then branch is empty, so a
    ''' database flagged as just created skips them. The EseguiSql results are not checked, and the
    ''' patch returns True either way.
    ''' </summary>
    Public Function PatchEliminaTabelleObsolete6(ByRef vSender As Object, vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim vSql As String

        If MainInstaller.DBAppenaCreato Then
        Else

            vSql = "DROP Table RegistrazioniContabiliPagamentoRate"
            MainDB.EseguiSql(vSql, "")

            vSql = "DROP Table SeqRegistrazioniContabiliPagamentoRate"
            MainDB.EseguiSql(vSql, "")

        End If

        Return True
    End Function

    ''' <summary>
    ''' Marks every payment with a null Confermato as confirmed. Unlike the other SQL patches here,
    ''' the result follows EseguiSql: only ERR_NESSUNO gives True.
    ''' </summary>
    Public Function PatchImpostaConfermaPagamenti(ByRef vSender As Object, vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim vSql As String
        vSql = "Update RegistrazioniContabiliPagamenti SET Confermato = " & MainDB.SqlString("S")
        vSql = vSql & " Where (Confermato is null)"

        If MainDB.EseguiSql(vSql, "") = ErroreDB.ERR_NESSUNO Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Renumbers existing TipiPagamento entries into the MP code series and creates the missing
    ''' codes. The lookups use the old Valore, and a new value goes in only when a record with that
    ''' old value is found. The collection is fetched again before each lookup, and the results of
    ''' the creation calls are ignored, so the patch always returns True.
    ''' </summary>
    Public Function PatchAggiornaTipoPagamentoPerFatturaElettronica(ByRef vSender As Object, vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim vCat As CCatalogo

        ' For example, the entry with Valore "2" becomes "MP01" with short code "CON". The save is
        ' skipped if State shows no change.
        vCat = MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", "2")
        If vCat IsNot Nothing Then
            vCat.Valore = "MP01"
            vCat.DescrizioneBreve = "CON"
            If vCat.State <> PerState.psNoModificato Then
                vCat.Persisti(True, True)
            End If
        End If

        vCat = MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", "1")
        If vCat IsNot Nothing Then
            vCat.Valore = "MP02"
            If vCat.State <> PerState.psNoModificato Then
                vCat.Persisti(True, True)
            End If
        End If

        ' Creates MP03 between the renumbered MP02 and MP05 entries. The new values never equal
        ' the old lookup values "1", "2", "3", "5", "6" and "RID", so a renamed entry cannot be
        ' matched again by a later lookup.
        CatalogoGlobale_Crea("TipiPagamento", "AS_C", "Assegno circolare", True, , True,, "MP03")

        vCat = MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", "3")
        If vCat IsNot Nothing Then
            vCat.Valore = "MP05"
            vCat.DescrizioneBreve = "BON"
            If vCat.State <> PerState.psNoModificato Then
                vCat.Persisti(True, True)
            End If
        End If

        ' Besides its value, this entry also gets a new description and short code.
        vCat = MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", "6")
        If vCat IsNot Nothing Then
            vCat.Valore = "MP07"
            vCat.Descrizione = "Bollettino bancario"
            vCat.DescrizioneBreve = "BOLL_B"
            If vCat.State <> PerState.psNoModificato Then
                vCat.Persisti(True, True)
            End If
        End If

        ' The lookup is on Valore "RID", not on a short code. Descrizione is set to "RID" as well.
        vCat = MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", "RID")
        If vCat IsNot Nothing Then
            vCat.Valore = "MP09"
            vCat.Descrizione = "RID"
            If vCat.State <> PerState.psNoModificato Then
                vCat.Persisti(True, True)
            End If
        End If

        ' These three codes and those created after MP13 have no old entry to convert, so they are
        ' only created.
        CatalogoGlobale_Crea("TipiPagamento", "RID_U", "RID Utenze", True, , True, , "MP10")
        CatalogoGlobale_Crea("TipiPagamento", "RID_V", "RID Veloce", True, , True, , "MP11")
        CatalogoGlobale_Crea("TipiPagamento", "RIBA", "RIBA", True, , True, , "MP12")

        vCat = MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", "5")
        If vCat IsNot Nothing Then
            vCat.Valore = "MP13"
            If vCat.State <> PerState.psNoModificato Then
                vCat.Persisti(True, True)
            End If
        End If

        CatalogoGlobale_Crea("TipiPagamento", "ERARIO", "Quietanza erario stato", True, , True, , "MP14")
        CatalogoGlobale_Crea("TipiPagamento", "DOM_B", "Domiciliazione bancaria", True, , True, , "MP16")
        CatalogoGlobale_Crea("TipiPagamento", "DOM_P", "Domiciliazione postale", True, , True, , "MP17")
        CatalogoGlobale_Crea("TipiPagamento", "BOLLP", "Bollettino postale", True, , True, , "MP18")

        Return True
    End Function

    ''' <summary>
    ''' Loads the payments that are not confirmed ('N') and whose Data_Scadenza is strictly after
    ''' today, then saves each one again. For example, a payment due today is excluded by the " &gt;
    ''' " filter, while one due tomorrow is saved.
    ''' </summary>
    Public Function PatchCreaScadenzaAgendaPagamentiNonConfermati(ByRef vSender As Object, vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim vColl As New CPerCollection(GetType(CRegistrazioneContabile_Pagamento))
        Dim vDesc As String

        vColl.ListaCondizioni.AggiungiFiltro("", "Confermato", " = ", MainDB.SqlString("N"))
        vColl.ListaCondizioni.AggiungiFiltro("", "Data_Scadenza", " > ", MainDB.SqlDate(Today.Date))

        vColl.Carica()
        For Each vRegPag As CRegistrazioneContabile_Pagamento In vColl
            vDesc = vRegPag.Descrizione
            ' The description is set to a different value and then back to its original, so each
            ' record goes through the property setter twice. It ends unchanged before Persisti is
            ' called.
            vRegPag.Descrizione = "xysndpfjpijekjrltjl"
            vRegPag.Descrizione = vDesc
            vRegPag.Persisti(True, True, True)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Marks every intervention with a null approvato as approved. The EseguiSql result is ignored,
    ''' and the patch returns True.
    ''' </summary>
    Public Function PatchImpostaInterventiApprovati(ByRef vSender As Object, vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim vSql As String
        vSql = "update schedelavoriinterventi set approvato = " & MainDB.SqlString("S") & " Where approvato is null"
        MainDB.EseguiSql(vSql, "")

        Return True
    End Function

    ''' <summary>
    ''' Renames the nome_tabella value 'Generale' to 'Generali' in every modellomodulidettagli row.
    ''' Rows with any other value are untouched, and the patch returns True whatever the SQL result.
    ''' </summary>
    Public Function PatchAggiornaDettagliModelloModuli(ByRef vSender As Object, vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim vSql As String
        vSql = "update modellomodulidettagli set nome_tabella = 'Generali' Where nome_tabella = 'Generale'"
        MainDB.EseguiSql(vSql, "")

        Return True
    End Function


End Module
