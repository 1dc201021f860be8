' Patch steps for catalogs, records and database objects, all sharing the signature (ByRef sender,
' CheckedListBox) and returning a Boolean for success. They create global catalog entries through
' CatalogoGlobale_Crea, fill or rewrite fields on common-goods catalog records, drop stored
' functions and views, deactivate online access, and import base data from XML. All of them use
' the shared MainDB connection, and failures are written through MainController.ScriviLog. Most
' steps stop at the first failed creation and return False, so entries written before that point
' stay in place. The two domain-based catalog steps must create the domain record first, then the
' subdomain record, and only then the global entries under that subdomain.
Partial Public Module mMSPatch
  ''' <summary>
  ''' Adds two entries to the TipiAgenda global catalog. CatalogoGlobale_Crea returning Nothing
  ''' counts as failure. The first failure is logged and ends the step, so SPUR is never tried if
  ''' CPI fails.
  ''' </summary>
  Public Function PatchAgendaAggiungiTipi(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
    'Tipi di appuntamenti in agenda
    Dim vCatalogoId As String = "TipiAgenda"
    Dim vCodice As String = "CPI"
    Dim vDescrizione As String = "Certificati prevenzione incendio"
    Dim vGlobale As Boolean = True
    ' The enum member TipoAgenda.CPI is passed as the entry's value, which ties the catalog row to
    ' the matching agenda type in code.
    If Not Assigned(CatalogoGlobale_Crea(vCatalogoId, vCodice, vDescrizione, vGlobale, Nothing, True, False, TipoAgenda.CPI, "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: 'CPI' ", "Patch", "", Nothing)
      Return False
    End If

    ' The locals are simply reassigned for the second entry. The catalog id and the global flag
    ' keep the same values as before.
    vCatalogoId = "TipiAgenda"
    vCodice = "SPUR"
    vDescrizione = "Spurghi"
    vGlobale = True
    If Not Assigned(CatalogoGlobale_Crea(vCatalogoId, vCodice, vDescrizione, vGlobale, Nothing, True, False, TipoAgenda.Spurghi, "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: 'SPUR' ", "Patch", "", Nothing)
      Return False
    End If

    Return True
  End Function

  ''' <summary>
  ''' Loads every CCatalogoBeneComuni record and gives a fixed code to each one whose Codice is
  ''' still empty, choosing the code by its exact Descrizione. The results of Persisti are not
  ''' checked, so the step always returns True.
  ''' </summary>
  Public Function PatchCreaCodiceCatalogoBeniComuni(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

    Dim vCondCatologoBeniComuni As New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)
    vCondCatologoBeniComuni.CaricaElementi(GetType(CCatalogoBeneComuni), "", True, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)

    'scorro i cataloghi dei beni comuni
    Dim vCatCatBeni As CCatalogoBeneComuni
    For Each vCatCatBeni In vCondCatologoBeniComuni
      ' Records that already have a code are skipped. A rerun therefore touches only records that
      ' are still empty.
      If vCatCatBeni.Codice = "" Then
        ' The match is on the whole description string. For example, a record described as "Tetti"
        ' with an empty code receives "TET", and one described as "Impianto Elettrico" receives
        ' "IMPELE".
        Select Case vCatCatBeni.Descrizione
          Case "Suolo"
            vCatCatBeni.Codice = "SUO"
          Case "Fondazioni"
            vCatCatBeni.Codice = "FON"
          Case "Muro Maestro"
            vCatCatBeni.Codice = "MURMA"
          Case "Tetti"
            vCatCatBeni.Codice = "TET"
          Case "Scale"
            vCatCatBeni.Codice = "SCA"
          Case "Portone"
            vCatCatBeni.Codice = "PORT"
          Case "Locali di Lavanderia"
            vCatCatBeni.Codice = "LOCLAV"
          Case "Locali di Portineria"
            vCatCatBeni.Codice = "LOCPOR"
          Case "Impianto Termico"
            vCatCatBeni.Codice = "IMPTER"
          Case "Impianto Elettrico"
            vCatCatBeni.Codice = "IMPELE"
          Case "Impianto di Sollevamento"
            vCatCatBeni.Codice = "IMPSOLL"
          Case "Apparecchi di pressione per il sollevamento H2O"
            vCatCatBeni.Codice = "IMPSOLLH2O"
          Case "Cancello Automatico"
            vCatCatBeni.Codice = "CANCAUT"
          Case Else
            ' An unrecognised description leaves the code empty. When MainController.IsDebugging
            ' is true, Stop breaks into the debugger so the new description can be seen.
            If MainController.IsDebugging Then Stop
        End Select
        ' Only records whose state changed are written. A record that fell into Case Else and
        ' stayed unmodified is not persisted.
        If vCatCatBeni.State <> PerState.psNoModificato Then vCatCatBeni.Persisti(True, True, False, Nothing, False, True, True)
      End If
    Next

    Return True
  End Function

  ''' <summary>
  ''' Drops two stored functions from an existing database. A freshly created database is skipped,
  ''' since DBAppenaCreato marks that case. The EseguiSql results are not checked, so the step
  ''' returns True either way.
  ''' </summary>
  Public Function PatchEliminaFunzioniDBObsolete(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
    If Not FunzioniEStampeBralaTix.MainInstaller.DBAppenaCreato Then
      ' The function is named together with its argument types, because the database identifies a
      ' function by name plus signature. The double quotes keep the mixed-case name as written.
      MainDB.EseguiSql("DROP FUNCTION ""Sp_RecapitiConcatenatiDiUnOggetto""(character varying, boolean, character varying)", "", True, True, False, Nothing, Nothing, False, "")
      MainDB.EseguiSql("DROP FUNCTION ""Sp_GetStringaCF_PIVA""(character varying, character varying, boolean, boolean)", "", True, True, False, Nothing, Nothing, False, "")
    End If

    Return True
  End Function

  ''' <summary>
  ''' Same pattern as the function drop, here for three views. It is skipped on a freshly created
  ''' database, and it returns True whatever EseguiSql reports.
  ''' </summary>
  Public Function PatchEliminaViewDBObsolete(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
    If Not FunzioniEStampeBralaTix.MainInstaller.DBAppenaCreato Then
      MainDB.EseguiSql("DROP VIEW benicomunidettagli", "", True, True, False, Nothing, Nothing, False, "")
      MainDB.EseguiSql("DROP VIEW view_intestazionestampecondomini", "", True, True, False, Nothing, Nothing, False, "")
      MainDB.EseguiSql("DROP VIEW view_intestazionestampestudio", "", True, True, False, Nothing, Nothing, False, "")
    End If

    Return True
  End Function

  ''' <summary>
  ''' Sets Online to 'N' on every anagrafica row whose Attivo is 'N'. Running it again gives the
  ''' same result.
  ''' </summary>
  Public Function PatchTogliAccessoOnlineAnagraficheDisattivate(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
    'Procedo a disattivare l'accesso online degli utenti disattivati
    Dim vSql As String

    vSql = "Update anagrafica Set Online = 'N' Where Attivo = 'N'"
    Try
      ' The step succeeds only when EseguiSql reports srOk. Any other result gives False without a
      ' log entry, while an exception is logged and also gives False.
      Return (MainDB.EseguiSql(vSql, "", True, True, False, Nothing, Nothing, False, "") = SqlRisultato.srOk)
    Catch ex As Exception
      MainController.ScriviLog(TipoLog.Errore, "Dirattivazione online per nominativi non attivi", "", ex.Message, Nothing)
      Return False
    End Try
  End Function
  
  ''' <summary>
  ''' Ensures a three-level catalog structure. First comes a domain record under Dominio 'Catalogo'.
  ''' Next comes a subdomain record whose Dominio is that domain's Descrizione. Last come three
  ''' global entries. Each of the first two levels is looked up before it is created, so a rerun
  ''' does not add them twice.
  ''' </summary>
  Public Function PatchCreaCatalogoDopoPubblicazioneDocumento(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
    Dim vCat As CCatalogo
    Dim vSubCat As CCatalogo
    Dim vCollection As New CPerCollection(True, Nothing, MainDB)
    Dim vSql As String


    'Creo se non esiste 
    vSql = "Select * From Catalogo"
    vSql &= " Where Catalogo.Dominio = 'Catalogo'"
    vSql &= " And Catalogo.Descrizione = 'PubblicazioneSuGecoonline'"
    vSql &= " And Catalogo.Sotto_Dominio = 'Tipi_Dominio'"
    ' Looks for the domain record by Dominio, Descrizione and Sotto_Dominio together, which are
    ' the same three fields the creation branch sets.
    vCollection.CaricaDaQuery(vSql, True, MainDB, GetType(CCatalogo), "", True)

    If vCollection.Count = 0 Then
      vCat = New CCatalogo
      vCat.Dominio = "Catalogo"
      vCat.SottoDominio = "Tipi_Dominio"
      ' Proteggi is set on the new domain record. The subdomain record at 145 gets the same flag.
      vCat.Proteggi = True
      vCat.Descrizione = "PubblicazioneSuGecoonline"
      vCat.DescrizioneBreve = "PubblicazioneSuGecoonline"
      vCat.DescrizionePlurale = "PubblicazioneSuGecoonline"
      If vCat.Persisti(True, True, False, Nothing, False, True, True) <> RisultatoOperazione.Corretta Then
        MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo '" & vCat.Descrizione & "': dominio 'Catalogo'", "Patch", "", Nothing)
        Return False
      End If
    Else
      ' When the domain record already exists, the first match is used. Its Descrizione feeds the
      ' subdomain lookup below.
      vCat = vCollection(0)
    End If

    'Creo se non esiste 
    vSql = "Select * From Catalogo"
    ' The subdomain is found through the domain's Descrizione, passed through MainDB.SqlString.
    ' This links the two levels by value, not by key.
    vSql &= " Where Catalogo.Dominio = " & MainDB.SqlString(vCat.Descrizione)
    vSql &= " And Catalogo.Descrizione = 'DopoPubblicazioneDocumento'"
    vSql &= " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
    vCollection.CaricaDaQuery(vSql, True, MainDB, GetType(CCatalogo), "", True)

    If vCollection.Count = 0 Then
      vSubCat = New CCatalogo
      ' Setting Dominio to the domain's Descrizione is what the query at 136 searches for, so a
      ' rerun finds this record again.
      vSubCat.Dominio = vCat.Descrizione
      vSubCat.SottoDominio = "Tipi_Sotto_Dominio"
      vSubCat.Proteggi = True
      vSubCat.Descrizione = "DopoPubblicazioneDocumento"
      vSubCat.DescrizioneBreve = "DopoPubblicazioneDocumento"
      vSubCat.DescrizionePlurale = "DopoPubblicazioneDocumento"
      If vSubCat.Persisti(True, True, False, Nothing, False, True, True) <> RisultatoOperazione.Corretta Then
        MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo '" & vCat.Descrizione & "': sottodominio '" & vSubCat.Descrizione & "'", "Patch", "", Nothing)
        Return False
      End If
    End If


    'Riscrivo i valori standard
    If Not Assigned(CatalogoGlobale_Crea("DopoPubblicazioneDocumento", "Notizia", "Pubblica una notizia", True, Nothing, True, False, "NOT", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo '" & vCat.Descrizione & "': DopoPubblicazioneDocumento 'NOT' ", "Patch", "", Nothing)
      Return False
    End If

    If Not Assigned(CatalogoGlobale_Crea("DopoPubblicazioneDocumento", "Comunicazione", "Invia una comunicazione", True, Nothing, True, False, "COM", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo '" & vCat.Descrizione & "': DopoPubblicazioneDocumento 'COM' ", "Patch", "", Nothing)
      Return False
    End If

    If Not Assigned(CatalogoGlobale_Crea("DopoPubblicazioneDocumento", "Nessuna operazione", "Non inviare nulla", True, Nothing, True, False, "NULL", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo '" & vCat.Descrizione & "': DopoPubblicazioneDocumento 'SOSPIDR' ", "Patch", "", Nothing)
      Return False
    End If

    Return True
  End Function

  ''' <summary>
  ''' Same three-level pattern as the publication catalog step. It ensures the domain record, then
  ''' the TipoSpesaCertificazioneStraordinaria subdomain record, then ten global spending-type
  ''' entries.
  ''' </summary>
  Public Function PatchCreaCatalogoTipoCertificazioneStraordinaria(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
    Dim vCat As CCatalogo
    Dim vSubCat As CCatalogo
    Dim vCollection As New CPerCollection(True, Nothing, MainDB)
    Dim vSql As String

    'Creo se non esiste il catalogo
    vSql = "Select * From Catalogo"
    vSql &= " Where Catalogo.Dominio = 'Catalogo'"
    vSql &= " And Catalogo.Descrizione = 'CertificazioneStraordinaria'"
    vSql &= " And Catalogo.Sotto_Dominio = 'Tipi_Dominio'"
    vCollection.CaricaDaQuery(vSql, True, MainDB, GetType(CCatalogo), "", True)

    If vCollection.Count = 0 Then
      vCat = New CCatalogo
      vCat.Dominio = "Catalogo"
      vCat.SottoDominio = "Tipi_Dominio"
      vCat.Proteggi = True
      vCat.Descrizione = "CertificazioneStraordinaria"
      vCat.DescrizioneBreve = "CertificazioneStraordinaria"
      vCat.DescrizionePlurale = "CertificazioneStraordinaria"
      If vCat.Persisti(True, True, False, Nothing, False, True, True) <> RisultatoOperazione.Corretta Then
        MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo '" & vCat.Descrizione & "': dominio 'Catalogo'", "Patch", "", Nothing)
        Return False
      End If
    Else
      ' An existing domain record is reused, and only its Descrizione is read afterwards.
      vCat = vCollection(0)
    End If

    'Creo se non esiste la spesa 
    vSql = "Select * From Catalogo"
    vSql &= " Where Catalogo.Dominio = " & MainDB.SqlString(vCat.Descrizione)
    vSql &= " And Catalogo.Descrizione = 'TipoSpesaCertificazioneStraordinaria'"
    vSql &= " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
    vCollection.CaricaDaQuery(vSql, True, MainDB, GetType(CCatalogo), "", True)

    If vCollection.Count = 0 Then
      vSubCat = New CCatalogo
      ' The subdomain's Dominio takes the domain's Descrizione, which is the value matched by the
      ' lookup at 206.
      vSubCat.Dominio = vCat.Descrizione
      vSubCat.SottoDominio = "Tipi_Sotto_Dominio"
      vSubCat.Proteggi = True
      vSubCat.Descrizione = "TipoSpesaCertificazioneStraordinaria"
      vSubCat.DescrizioneBreve = "TipoSpesaCertificazioneStraordinaria"
      vSubCat.DescrizionePlurale = "TipoSpesaCertificazioneStraordinaria"
      If vSubCat.Persisti(True, True, False, Nothing, False, True, True) <> RisultatoOperazione.Corretta Then
        MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo '" & vCat.Descrizione & "': sottodominio '" & vSubCat.Descrizione & "'", "Patch", "", Nothing)
        Return False
      End If
    End If


    'Riscrivo i valori standard
    If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "A", "Intervento di recupero del patrimonio edilizio", True, Nothing, True, False, "A", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo '" & vCat.Descrizione & "': TipoSpesaCertificazioneStraordinaria - A", "Patch", "", Nothing)
      Return False
    End If

    If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "B", "Arredo degli immobili ristrutturati", True, Nothing, True, False, "B", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo '" & vCat.Descrizione & "': TipoSpesaCertificazioneStraordinaria - B", "Patch", "", Nothing)
      Return False
    End If

    If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "C", "Intervento di riqualificazione energetica su edificio esistente", True, Nothing, True, False, "C", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo '" & vCat.Descrizione & "': TipoSpesaCertificazioneStraordinaria - C", "Patch", "", Nothing)
      Return False
    End If

    If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "D", "Intervento su involucro di edificio esistente", True, Nothing, True, False, "D", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo '" & vCat.Descrizione & "': TipoSpesaCertificazioneStraordinaria - 4", "Patch", "", Nothing)
      Return False
    End If

    If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "E", "Intervento di installazione di pannelli solari", True, Nothing, True, False, "E", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo '" & vCat.Descrizione & "': TipoSpesaCertificazioneStraordinaria - 5", "Patch", "", Nothing)
      Return False
    End If

    If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "F", "Intervento di sostituzione di impianti di climatizzazione invernale", True, Nothing, True, False, "F", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo '" & vCat.Descrizione & "': TipoSpesaCertificazioneStraordinaria - F", "Patch", "", Nothing)
      Return False
    End If

    If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "G", "Acquisto e posa in opera di schermature solari", True, Nothing, True, False, "G", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo '" & vCat.Descrizione & "': TipoSpesaCertificazioneStraordinaria - G", "Patch", "", Nothing)
      Return False
    End If

    If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "H", "Acquisto e posa in opera di impianti di climatizzazione invernale a biomasse", True, Nothing, True, False, "H", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo '" & vCat.Descrizione & "': TipoSpesaCertificazioneStraordinaria - H", "Patch", "", Nothing)
      Return False
    End If

    If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "I", "Acquisto, installazione e messa in opera di dispositivi multimediali per il controllo da remoto", True, Nothing, True, False, "I", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo '" & vCat.Descrizione & "': TipoSpesaCertificazioneStraordinaria - I", "Patch", "", Nothing)
      Return False
    End If

    If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "L", "Intervento antisismico in zona ad alta pericolosità", True, Nothing, True, False, "L", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo '" & vCat.Descrizione & "': TipoSpesaCertificazioneStraordinaria - L", "Patch", "", Nothing)
      Return False
    End If

    Return True
  End Function

  ''' <summary>
  ''' Creates the ALLCONF agenda type, then imports the common-goods catalog from an XML file in the
  ''' application path. The import runs only when that table is empty.
  ''' </summary>
  Public Function PatchImportaDatiBaseCatalogoBeniComuni(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
    Dim vFileName As String = ""
    'creo il TipiAgenda ALLCONF
    If Not Assigned(CatalogoGlobale_Crea("TipiAgenda", "ALLCONF", "Allegato a Non Conformità", True, Nothing, True, False, TipoAgenda.ALLCONF, "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Agenda: TipiAgenda 'ALLCONF' ", "Patch", "", Nothing)
      Return False
    End If


    ' The file name is built by appending to RegPathApplicazione. Any trailing separator on that
    ' path is kept as it stands.
    vFileName = MainInstaller.RegPathApplicazione & "\8_CatalogoBeniComuni.xml"
    ' The progress line is inserted at index 0. This is why Items(0) and SetItemChecked(0) below
    ' refer to this same line.
    vCheckList.Items.Insert(0, "Importazione dati da " & vFileName)
    ' Lets the form repaint the new progress line before the import, which can take time, blocks
    ' the thread.
    Application.DoEvents()
    Dim vCollection As New CPerCollection()
    vCollection.GestoreDb = MainDB
    vCollection.ClasseElementi = GetType(CCatalogoBeneComuni)
    ' GetDBCount = 0 keeps the import from running on a table that already holds data. A non-empty
    ' table returns True with the progress line left unchecked.
    If vCollection.GetDBCount = 0 Then
      ' If ImportaSingoloFileXml returns False, no Return statement is reached. The function then
      ' ends with the Boolean default, False, and the progress line keeps no "OK".
      If MainElaboratoreDati.ImportaSingoloFileXml(vFileName, TipoControlloCloni.GUID_E_PRIMARY, "") Then
        vCheckList.Items(0) = "Importazione dati da " & vFileName & ": OK"
        vCheckList.SetItemChecked(0, True)
        Return True
      End If
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' Deletes only rows where both descrizione and annotazioni equal 'prova'. The EseguiSql result
  ''' is not checked, so the step always returns True.
  ''' </summary>
  Public Function PatchEliminaCatalogoProvaBeniComuni(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
    'Tolgo il Catalogo Prova che era servito per il test
    MainDB.EseguiSql("Delete From catalogotipibenecomuni Where descrizione = 'prova' and annotazioni = 'prova'", "", True, True, False, Nothing, Nothing, False, "")
    Return True
  End Function

  Public Function PatchAggiungiCatalogoAutospurgo(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
    ' Adds the AUTSP entry to TipiCategorie with an empty value string. A failure is logged and
    ' returns False.
    If Not Assigned(CatalogoGlobale_Crea("TipiCategorie", "AUTSP", "Autospurgo", True, Nothing, True, False, "", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: 'AUTSP' ", "Patch", "", Nothing)
      Return False
    End If

    Return True
  End Function

  ''' <summary>
  ''' Works in three stages. First it ensures the BCM entry, with plural "Mobili". Then it protects
  ''' every TipiCategorieBeniComuni entry and rewrites the BCA and BCN descriptions. Last it resets
  ''' and regenerates every common-goods catalog record. After the BCM entry exists, Persisti
  ''' results are not checked and the step returns True.
  ''' </summary>
  Function PatchFixCataloghiBeniComuni(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
    'Riso la descrizione anche per TipiCategorieBeniComuni

    If Not Assigned(CatalogoGlobale_Crea("TipiCategorieBeniComuni", "BCM", "Mobile", True, Nothing, True, False, "BCM", "Mobili", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo TipiCategorieBeniComuni: 'BCM'", "Patch", "", Nothing)
      Return False
    End If
    Dim vCat As CCatalogo
    For Each vCat In MainDB.TrovaCollezioneGlobale("TipiCategorieBeniComuni")
      ' Every entry in the collection gets Proteggi, not only BCA and BCN. Any entry that was not
      ' already protected therefore changes state and is persisted.
      vCat.Proteggi = True
      ' Entries are chosen by Valore, not by description. This lets the rewrite run even after the
      ' descriptions themselves have changed.
      If vCat.Valore = "BCA" Then
        vCat.Descrizione = "Accessorio / Impianto"
        vCat.DescrizionePlurale = "Accessori / Impianti"
      ElseIf vCat.Valore = "BCN" Then
        vCat.Descrizione = "Necessario / Stutturale"
        vCat.DescrizionePlurale = "Necessari / Strutturali"
      End If
      ' The third Persisti argument is True here and at 351, while the earlier steps in this
      ' module pass False.
      If vCat.State <> PerState.psNoModificato Then vCat.Persisti(True, True, True, Nothing, False, True, True)
    Next

    Dim vCta As New CPerCollection(True, Nothing, MainDB)
    ' The common-goods records are loaded in two calls, CaricaElementi with the record type and
    ' then Carica, before the loop reads them.
    vCta.CaricaElementi(GetType(CCatalogoBeneComuni), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
    vCta.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

    Dim vCb As CCatalogoBeneComuni
    For Each vCb In vCta
      ' Each record is forced to Attivo = True, and its Predefinito field is set to False through
      ' getCampo, so after this no record is the default.
      vCb.Attivo = True
      vCb.getCampo("Predefinito").AsBoolean = False
      ' Both system descriptions are rebuilt after the field changes above, so the stored values
      ' match each record's final state.
      vCb.SysDescrizioneBreve = vCb.CreaDescrizioneBreve(False)
      vCb.SysDescrizioneLunga = vCb.CreaDescrizioneLunga(False)
      ' Only changed records are written. A record that already had every value set here is left
      ' alone.
      If vCb.State <> PerState.psNoModificato Then vCb.Persisti(True, True, True, Nothing, False, True, True)
    Next

    Return True
  End Function

  ''' <summary>
  ''' Adds a TipiAllegato entry for the VerificaRegistroAnagrafe service. The service manager
  ''' supplies the code, which is used both as the entry's code and as its value.
  ''' </summary>
  Function PatchAggiungiCatalogoVerificaRegistroAnagrafe(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
    'PatchAggiungiCatalogoVerificaRegistroAnagrafe
    Dim vLabelCodiceServizio As String = FunzioniEStampeBralaTix.MainGestoreMisterDoc().GetCodiceServizio(eTipoServizioMisterDoc.VerificaRegistroAnagrafe)

    ' Because the code comes from GetCodiceServizio at run time, the catalog entry follows
    ' whatever code that service reports.
    If Not Assigned(CatalogoGlobale_Crea("TipiAllegato", vLabelCodiceServizio, "Verifica Registro Anagrafe", True, Nothing, True, False, vLabelCodiceServizio, "Verifica Registro Anagrafe", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Allegati: TipiAllegato '" & vLabelCodiceServizio & "'", "Patch", "", Nothing)
      Return False
    End If

    Return True
  End Function

End Module
