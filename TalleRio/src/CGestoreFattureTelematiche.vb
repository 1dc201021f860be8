''' <summary>
''' Manages importing telematic supplier invoices for one partner into condominium accounting. Four
''' detail lists (available and to-be-processed suppliers and invoices) are registered in
''' DoLoadDetails and loaded by name on first access, and a shared LOG collects messages where most
''' methods would otherwise throw. ScaricaDatiDisponibili cleans the work folder, empties the lists
''' and LOG, then calls the overridable hooks Inizializza, ScaricaFornitoriDisponibili and
''' ScaricaFattureDisponibili. AssegnaStatoFattura sets each document's Stato against the archive,
''' and the display, selection and saving methods branch on that Stato. Downloaded documents are
''' tracked as EFATT/DocumentiScaricati system parameters, and skipped ones as IgnoraFattura
''' exceptions.
''' </summary>
Public Class CGestoreFattureTelematiche
    Inherits CVirtualElement

    ''' <summary>
    ''' Backing list for LOG. Methods here add CMessaggio entries grouped by a text label.
    ''' ScaricaDatiDisponibili, ElaboraDatiSelezionati and MostraStatoFattureDisponibili clear it,
    ''' and MostraLog displays it, so messages from one phase are lost when the next phase starts
    ''' unless they are shown first.
    ''' </summary>
    Private mLog As List(Of CMessaggio) = New List(Of CMessaggio)

#Region "Gestione Dettagli"
    ''' <summary>
    ''' Backing fields for the four detail lists registered in DoLoadDetails. They stay Nothing
    ''' until the matching property is read. Because they are Friend, other code in the assembly can
    ''' read them directly and would see Nothing before that first property access.
    ''' </summary>
    Friend mFornitoriDisponibili As CPerDetails
    Friend mFattureDisponibili As CPerDetails
    Friend mFornitoriDaElaborare As CPerDetails
    Friend mFattureDaElaborare As CPerDetails
    ''' <summary>
    ''' Plain in-memory collections, not registered as details. The properties create them empty on
    ''' demand, and ScaricaDatiDisponibili clears them at the start of each search.
    ''' </summary>
    Friend mFattureGiàRegistrate As CPerCollection
    Friend mFattureIgnorate As CPerCollection
    Private mAmministratori As CPerCollection
    ''' <summary>
    ''' Created on first read of ImpostazioniDefault. Unlike the other settings objects, it is not
    ''' tied to any persisted link field.
    ''' </summary>
    Private mImpostazioniDefault As CFattureTelematiche_ImpostazioniDefault
    Private mListaFileDaImportare As String()

    ''' <summary>
    ''' Removes from FattureDisponibili every invoice whose GetChiaveDocumentoPerConfronto key also
    ''' occurs at a higher index, so of each group of equal keys only the last one in list order
    ''' survives. The comparison is pairwise over the whole list, so its cost grows with the square
    ''' of the number of invoices.
    ''' </summary>
    Public Sub RimuoviDuplicatiDaFattureDisponibili()
        'Memorizzo le fatture da cancellare
        Dim vCount As Integer = FattureDisponibili.Count - 1
        Dim vElem1 As CFattureTelematiche_Fattura
        Dim vElem2 As CFattureTelematiche_Fattura
        Dim vIndexExt As Integer
        Dim vIndexint As Integer
        Dim vKey1 As String
        Dim vElementiDaRimuovere As CPerCollection = New CPerCollection(GetType(CFattureTelematiche_Fattura))

        ' The outer index runs from the end and the inner one only over earlier positions, so an
        ' element is marked only when an equal key sits after it. Example: keys at positions 0, 2
        ' and 5 are equal; with the outer index at 5, positions 2 and 0 are marked, and position 5
        ' never is.
        For vIndexExt = vCount To 0 Step -1
            vElem1 = FattureDisponibili(vIndexExt)
            vKey1 = vElem1.GetChiaveDocumentoPerConfronto
            For vIndexint = vIndexExt - 1 To 0 Step -1
                vElem2 = FattureDisponibili(vIndexint)
                If vKey1 = vElem2.GetChiaveDocumentoPerConfronto Then
                    ' The same element can be found again from a later outer position (position 0
                    ' above is found again when the outer index reaches 2). This check keeps it in
                    ' the removal list only once.
                    If Not vElementiDaRimuovere.Contains(vElem2) Then
                        vElementiDaRimuovere.AggiungiNuovo(vElem2)
                    End If
                End If
            Next
        Next
        'Rimozione degli elementi marcati per la rimozione
        For Each vElem1 In vElementiDaRimuovere
            ' Removal is deferred until both scans finish, so the index-based reads above never
            ' see the list shrink under them.
            FattureDisponibili.Remove(vElem1)
        Next
    End Sub
    ''' <summary>
    ''' Invoices chosen for processing. CreaSpeseConsuntive and SalvaSpeseConsuntive iterate this
    ''' list, and SalvaSpeseConsuntive removes the ones it saved.
    ''' </summary>
    Public ReadOnly Property FattureDaElaborare As CPerDetails
        Get
            If mFattureDaElaborare Is Nothing Then
                ' Loads the detail registered under this exact name in DoLoadDetails. The getter
                ' returns the field right after the call, so it depends on the call assigning it;
                ' if the field stays Nothing, the next read tries again.
                ElencoDettagli.CaricaDalNome(mFattureDaElaborare, "FattureDaElaborare", True)
            End If
            Return mFattureDaElaborare
        End Get
    End Property

    ''' <summary>
    ''' Created empty and typed for CFattura on first read. Assigning Nothing makes the next read
    ''' create a fresh empty collection, so the getter never returns Nothing.
    ''' </summary>
    Public Property FattureGiàRegistrate As CPerCollection
        Get
            If mFattureGiàRegistrate Is Nothing Then
                mFattureGiàRegistrate = New CPerCollection(GetType(CFattura))
            End If
            Return mFattureGiàRegistrate
        End Get
        Set(value As CPerCollection)
            mFattureGiàRegistrate = value
        End Set
    End Property


    ''' <summary>
    ''' Holds CEccezione items. Like FattureGiàRegistrate, it is built empty on demand and the
    ''' getter never returns Nothing.
    ''' </summary>
    Public Property FattureIgnorate As CPerCollection
        Get
            If mFattureIgnorate Is Nothing Then
                mFattureIgnorate = New CPerCollection(GetType(CEccezione))
            End If
            Return mFattureIgnorate
        End Get
        Set(value As CPerCollection)
            mFattureIgnorate = value
        End Set
    End Property

    ''' <summary>
    ''' Central working list. The download hooks fill it, and AssegnaStatoFatture,
    ''' MostraStatoFattureDisponibili, ApriSelezioneFattureDaElaborare and the duplicate and lookup
    ''' helpers all read it. The first read triggers the load by name.
    ''' </summary>
    Public ReadOnly Property FattureDisponibili As CPerDetails
        Get
            If mFattureDisponibili Is Nothing Then
                ElencoDettagli.CaricaDalNome(mFattureDisponibili, "FattureDisponibili", True)
            End If
            Return mFattureDisponibili
        End Get
    End Property

    ''' <summary>
    ''' Suppliers returned by the download step. ScaricaDatiDisponibili iterates this list, and
    ''' GetFornitoreDisponibile searches it by Identificatore.
    ''' </summary>
    Public ReadOnly Property FornitoriDisponibili As CPerDetails
        Get
            If mFornitoriDisponibili Is Nothing Then
                ElencoDettagli.CaricaDalNome(mFornitoriDisponibili, "FornitoriDisponibili", True)
            End If
            Return mFornitoriDisponibili
        End Get
    End Property

    ''' <summary>
    ''' Suppliers selected for processing. VerificaFornitoriDaElaborare runs each one's archive
    ''' check.
    ''' </summary>
    Public ReadOnly Property FornitoriDaElaborare As CPerDetails
        Get
            If mFornitoriDaElaborare Is Nothing Then
                ElencoDettagli.CaricaDalNome(mFornitoriDaElaborare, "FornitoriDaElaborare", True)
            End If
            Return mFornitoriDaElaborare
        End Get
    End Property


    ''' <summary>
    ''' Carica i dettagli collegati all'oggetto
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub DoLoadDetails(vSender As Object)
        Dim vDetails As CPerCollDetails
        Dim vDettaglio As CPerDetail
        Dim vJoins As CPerListaJoins

        ' The base implementation runs first, so its own details are registered before the four
        ' lists below.
        MyBase.DoLoadDetails(vSender)

        ' vSender is taken as the CPerCollDetails collection that receives the registrations; an
        ' object of another type fails at this conversion.
        vDetails = vSender

        vJoins = New CPerListaJoins
        ' Each list gets its own join object keyed on Id_Gestore equal to this object's Id field,
        ' so detail rows belong to one manager record. The same pattern repeats for all four
        ' lists.
        vJoins.Add(New CPerJoin("Id_Gestore", getCampo("Id")))
        ' The last argument is the name the lazy properties pass to CaricaDalNome. Renaming it
        ' here without renaming it there makes the property load fail.
        vDettaglio = vDetails.AggiungiDettagli(0, 0, GetType(CFattureTelematiche_Fornitore), vJoins, "FornitoriDisponibili")
        ' Automatic loading is off, so the four lists are not read together with the manager. Each
        ' loads only when its property is first accessed.
        vDettaglio.AutoCaricamento = False

        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Gestore", getCampo("Id")))
        vDettaglio = vDetails.AggiungiDettagli(0, 0, GetType(CFattureTelematiche_Fornitore), vJoins, "FornitoriDaElaborare")
        vDettaglio.AutoCaricamento = False

        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Gestore", getCampo("Id")))
        vDettaglio = vDetails.AggiungiDettagli(0, 0, GetType(CFattureTelematiche_Fattura), vJoins, "FattureDisponibili")
        vDettaglio.AutoCaricamento = False

        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Gestore", getCampo("Id")))
        vDettaglio = vDetails.AggiungiDettagli(0, 0, GetType(CFattureTelematiche_Fattura), vJoins, "FattureDaElaborare")
        vDettaglio.AutoCaricamento = False
    End Sub


#End Region

#Region "Impostazioni dello script"
    ''' <summary>
    ''' Indica la data più vecchia che può essere scelta per scaricare gli articoli
    ''' </summary>
    Public Overridable Function GetDataMinimaPossibile() As Date
        ' InizializzaLog compares DataInizio against this same literal to print TUTTI, so both
        ' must change together.
        Return #1/1/1800#
    End Function


    ''' <summary>
    ''' Registers the persisted fields, which the property accessors below read back through
    ''' getCampo by these exact names. Partner defaults to Non_Definito and both dates default to an
    ''' empty Date.
    ''' </summary>
    Public Sub New()
        ElencoCampi.CreaEAggiungiCampo("Partner", PerFieldType.ftInteger, 0, False, True, eFattureTelematiche_Partner.Non_Definito)
        ElencoCampi.CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, Nothing)
        ElencoCampi.CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, Nothing)
        ' The three settings objects are link fields whose LinkedElement is exposed by the
        ' LinkImpostazioni properties.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Impostazioni_Globali", PerFieldType.ftInteger, GetType(CFattureTelematiche_ImpostazioniGlobali), "", 0, True, False, 0)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Impostazioni_PC", PerFieldType.ftInteger, GetType(CFattureTelematiche_ImpostazioniPC), "", 0, True, False, 0)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Impostazioni_Download", PerFieldType.ftInteger, GetType(CFattureTelematiche_ImpostazioniDownload), "", 0, True, False, 0)
        ElencoCampi.CreaEAggiungiCampo("File_Da_Importare", PerFieldType.ftString, -1, False, True, "")
    End Sub

    ''' <summary>
    ''' Replaces the linked global and PC settings with new instances. The download settings link is
    ''' left as it is, so its supplier, condominium and administrator filters survive the reload.
    ''' </summary>
    Public Overridable Sub RicaricaImpostazioni()
        LinkImpostazioniGlobali = New CFattureTelematiche_ImpostazioniGlobali
        LinkImpostazioniPC = New CFattureTelematiche_ImpostazioniPC
    End Sub

    ''' <summary>
    ''' Resolves a document type code to its TipiFattura catalog entry and reports, through
    ''' pMoltiplicatoreRestituito, the sign to apply to amounts. Lookup is by Valore against the
    ''' upper-cased code. Example: "td08" missing from the catalog gives multiplier -1 and the TD04
    ''' entry; "TD01" gives multiplier 1 and its own entry; an unknown code gives 1 and the TD01
    ''' entry. A Nothing code fails at ToUpper.
    ''' </summary>
    Public Overridable Function GetCatalogoTipoDocumento(pTipo As String, Optional ByRef pMoltiplicatoreRestituito As Integer = 1) As CCatalogo
        Dim vRis As CCatalogo
        vRis = FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", pTipo.ToUpper)
        ' The multiplier is reset before the Select so a value supplied by the caller never leaks
        ' through. Only the two sign-reversing codes change it.
        pMoltiplicatoreRestituito = 1
        Select Case pTipo.ToUpper
            Case "TD04", "TD08"
                'va trovata la nota di debito
                'è un documento che va a scomputo di fatture precedenti o a storno
                pMoltiplicatoreRestituito = -1
                ' When the exact code has no catalog row, the TD04 entry is used for both
                ' reversing codes. If that entry is missing too, the check below falls back to
                ' TD01 while the multiplier stays -1.
                If Not AssignedAndSet(vRis) Then
                    vRis = Me.LinkCatalogoNotaCredito
                    If FunzioniEStampeBralaTix.MainController.IsDebugging Then Stop
                End If
        End Select
        If Not AssignedAndSet(vRis) Then
            vRis = Me.LinkCatalogoFattura
        End If
        Return vRis
    End Function


    ''' <summary>
    ''' Indica il titolo abbinato al gestore
    ''' </summary>
    Public Overridable Function GetRiferimentoGestore() As String
        ' Returns the enum member name of Partner, formatted by Enum_GetNomeItem with a space
        ' argument. It titles dialogs and log groups and is one level of the folder path in
        ' GetCartellaLavoro, so changing the enum names moves the work folder.
        Return Enum_GetNomeItem(GetType(eFattureTelematiche_Partner), Me.Partner, False, " ", False)
    End Function

    ''' <summary>
    ''' Reports the outcome of a save to the user. The failure text announces a detailed report,
    ''' which this method does not show itself.
    ''' </summary>
    Public Sub MsgBoxRisultatoSalvaSpese(ByVal pRisultato As Boolean)
        If pRisultato Then
            MSMsgBox("Dati memorizzati con successo", , MsgBoxStyle.Information)
        Else
            MSMsgBox("Impossibile memorizzare alcuni dati, premere OK per visualizzare il resoconto dettagliato", , MsgBoxStyle.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Builds the Nome_Oggetto key for a downloaded document: the partner's numeric value, an
    ''' underscore and the web id. Equal web ids from different partners therefore get different
    ''' keys. Example: partner value 7 and id "A1" give "7_A1".
    ''' </summary>
    Public Function GetIdentificativoParametroDocumentoScaricato(ByVal pIdDocumentoWeb As String) As String
        Return Partner & "_" & pIdDocumentoWeb
    End Function

    ''' <summary>
    ''' Loads this partner's EFATT/DocumentiScaricati system parameters, filtered by the download
    ''' settings, as a CParametroSistema collection ordered by id. The SQL left-joins the same
    ''' partner's fatture rows on id_web equal to the parameter's descrizione, so a parameter with a
    ''' matching invoice counts as registered. Without a date, only unregistered parameters are
    ''' returned. With a date, registered ones are also included when their valore_data is on or
    ''' after that date or is null.
    ''' </summary>
    Public Function GetParametriDocumentiScaricati(Optional ByVal pDataInizioPerGiàcontabilizzate As Date = Nothing) As CPerCollection
        'Analogo alla restituzione dei parametri che memorizzano i flussi già registrati
        'Trova i parametri di sistema che contengono gli identificativi dei flussi e delle fatture (per la multidialogo) già scaricati/registrati
        Dim vSqlText As String
        Dim vRis As CPerCollection
        Dim vFornitore As CAnagrafica
        Dim vListFornitori As String
        Dim vCondominio As CCondominio
        Dim vListCondomini As String
        vSqlText = "Select parametri.id"
        vSqlText &= " From parametri left join"
        'Importo solo i webid dei fornitori
        vSqlText &= " (select fatture.id_web, fatture.id_anagrafica, fatture.gestore from fatture where (fatture.gestore = " & CInt(Me.Partner) & ")) as qryFatture on qryFatture.id_web = parametri.descrizione"
        ' valore_numerico carries the partner value, the same value GetParametroDocumentoScaricato
        ' writes into ValoreNumerico when it creates a parameter.
        vSqlText &= " Where (parametri.valore_numerico = " & Me.Partner & ")" 'numerico perché è l'identificativo del gestore
        vSqlText &= " and (parametri.Gruppo = " & MainDB.SqlString("EFATT") & ")"
        vSqlText &= " and (parametri.Sotto_Gruppo = " & MainDB.SqlString("DocumentiScaricati") & ")"


        'Filtro sui fornitori
        If Me.LinkImpostazioniDownload.Fornitori.Count > 0 Then
            ' Each supplier becomes Or-joined LIKE conditions on the lowered valore_stringa, which
            ' SalvaParametroDocumentoScaricato fills with the row text. A parameter therefore
            ' passes when its row contains any configured fiscal code or VAT number. A supplier
            ' with neither code adds nothing, and if no supplier adds anything, no filter is
            ' applied.
            vListFornitori = ""
            For Each vFornitore In Me.LinkImpostazioniDownload.Fornitori
                If vFornitore.CodiceFiscale <> "" Then
                    ' Example: fiscal code ABC produces a condition of the form <SqlLower>
                    ' (parametri.valore_stringa) Like '%abc%'. LCase lowers the quoted pattern so
                    ' that it matches the lowered column.
                    vListFornitori = Txt_ConcatenaStringa(vListFornitori, "(" & MainDB.SqlLower & " (parametri.valore_stringa) Like " & LCase(MainDB.SqlString("%" & vFornitore.CodiceFiscale & "%")) & ")", " Or ")
                End If
                If vFornitore.PartitaIva <> "" Then
                    vListFornitori = Txt_ConcatenaStringa(vListFornitori, "(" & MainDB.SqlLower & " (parametri.valore_stringa) Like " & LCase(MainDB.SqlString("%" & vFornitore.PartitaIva & "%")) & ")", " Or ")
                End If
            Next
            If vListFornitori <> "" Then
                vSqlText &= " and (" & vListFornitori & ")"
            End If
        End If

        'Filtro sui condomini
        If Me.LinkImpostazioniDownload.Condomini.Count > 0 Then
            ' Condominium conditions are built the same way and appended with And. When both lists
            ' are set, a parameter must mention at least one supplier and at least one
            ' condominium.
            vListCondomini = ""
            For Each vCondominio In Me.LinkImpostazioniDownload.Condomini
                If vCondominio.CodiceFiscale <> "" Then
                    vListCondomini = Txt_ConcatenaStringa(vListCondomini, "(" & MainDB.SqlLower & " (parametri.valore_stringa) Like " & LCase(MainDB.SqlString("%" & vCondominio.CodiceFiscale & "%")) & ")", " Or ")
                End If
                If vCondominio.PartitaIva <> "" Then
                    vListCondomini = Txt_ConcatenaStringa(vListCondomini, "(" & MainDB.SqlLower & " (parametri.valore_stringa) Like " & LCase(MainDB.SqlString("%" & vCondominio.PartitaIva & "%")) & ")", " Or ")
                End If
            Next

            If vListCondomini <> "" Then
                vSqlText &= " and (" & vListCondomini & ")"
            End If
        End If


        ' An unset Date equals Nothing in Visual Basic, so both an omitted argument and the
        ' minimum Date value take this branch.
        If pDataInizioPerGiàcontabilizzate = Nothing Then
            'Si considerano anche i documenti non registrati
            vSqlText &= " and (qryFatture.id_web is null)"

        Else
            'I documenti registrati vengono considerati da visualizzare
            ' 1. in base alla data di creazione del documento (indipendente dal flusso in cui sono stati inclusi)
            ' 2. in base alla data in cui sono stati inclusi nei flussi (i documenti disponibili sono quelli che si sono accumulati dopo la "data di riferimento")
            ' Quindi ho messo la condizione che, anche se il dato è già registrato, deve comunque essere visualizzato se uno dei flussi in cui è contenuto soddisfa le condizioni
            vSqlText &= " and ((qryFatture.id_web is null)"
            ' With a reference date the condition becomes: unregistered, or flow date on or after
            ' the reference, or no flow date recorded.
            vSqlText &= " Or ((parametri.valore_data >= " & MainDB.SqlDate(pDataInizioPerGiàcontabilizzate) & ")"
            vSqlText &= " or (parametri.valore_data is null)))"
        End If

        ' Keeps only parameters whose matched invoice belongs to an anagrafica whose SysUtils text
        ' contains Proforme=True, tested with a LIKE on that text.
        If LinkImpostazioniDownload.SoloFornitoriProforme Then
            vSqlText &= " And (qryFatture.id_anagrafica in (select anagrafica.id from anagrafica where anagrafica.SysUtils like " & MainDB.SqlString("%Proforme=True%") & "))"
        End If

        vRis = New CPerCollection(GetType(CParametroSistema))

        ' The hand-built SQL is used as an Id In subquery, so the collection loader still builds
        ' the CParametroSistema objects.
        vRis.ListaCondizioni.AggiungiFiltro("", "Id", " In ", "(" & vSqlText & ")")
        vRis.ListaOrdinamenti.Add("id")
        vRis.Carica(True)

        Return vRis
    End Function

    ''' <summary>
    ''' Returns the stored parameter for a downloaded document. When none exists, it returns a new
    ''' unsaved one pre-filled for this partner, which only reaches the database when a caller
    ''' persists it, as SalvaParametroDocumentoScaricato does.
    ''' </summary>
    Public Function GetParametroDocumentoScaricato(pIdDocumentoWeb As String, pNomefile As String) As CParametroSistema
        Dim vRis As CParametroSistema
        Dim vCollParam As CPerCollection
        ' Two String arguments select the lookup overload below, not the date-based one above.
        vCollParam = GetParametriDocumentiScaricati(pIdDocumentoWeb, pNomefile)
        If vCollParam.Count = 0 Then
            ' AggiungiNuovo adds the new parameter to the temporary collection and returns it; the
            ' question-mark texts fill the descriptive fields.
            vRis = vCollParam.AggiungiNuovo
            vRis.ValoreNumerico = Partner 'Serve per individuare il gestore che ha usato il parametro (ad es. Plurile e Proforme abilitato su multidialogo possono usare gli stessi nomi di file)
            vRis.Descrizione = pIdDocumentoWeb
            vRis.NomeProprietà = "?"
            vRis.SysDescrizioneBreve = "?"
            vRis.SysDescrizioneLunga = "???"
            vRis.NomeClasse = "?"
        Else
            ' Results are ordered by id, so with duplicates the oldest parameter is the one
            ' returned and updated. The extra ones are left untouched and only halt a debugging
            ' session.
            vRis = vCollParam.Item(0)
            If vCollParam.Count > 1 Then
                If FunzioniEStampeBralaTix.MainController.IsDebugging Then Stop
            End If
        End If
        Return vRis
    End Function
    ''' <summary>
    ''' Loads EFATT/DocumentiScaricati parameters by document key and by file name, applying each
    ''' filter only when its argument is not empty. The partner appears only inside the key, so with
    ''' both arguments empty every downloaded-document parameter of every partner is returned.
    ''' </summary>
    Public Function GetParametriDocumentiScaricati(pIdDocumentoWeb As String, pNomefile As String) As CPerCollection
        Dim vRis As CPerCollection
        vRis = New CPerCollection(GetType(CParametroSistema))
        vRis.ListaCondizioni.AggiungiFiltro("", "Gruppo", " = ", MainDB.SqlString("EFATT"))
        vRis.ListaCondizioni.AggiungiFiltro("", "Sotto_Gruppo", " = ", MainDB.SqlString("DocumentiScaricati"))
        If pIdDocumentoWeb <> "" Then
            ' Matches the exact key from GetIdentificativoParametroDocumentoScaricato, which
            ' embeds the current Partner.
            vRis.ListaCondizioni.AggiungiFiltro("", "Nome_Oggetto", " = ", MainDB.SqlString(GetIdentificativoParametroDocumentoScaricato(pIdDocumentoWeb)))
        End If
        If pNomefile <> "" Then
            ' Case-insensitive substring match of the file name inside valore_stringa.
            vRis.ListaCondizioni.AggiungiFiltro("", MainDB.SqlLower & "(Valore_Stringa)", " Like ", MainDB.SqlString("%" & pNomefile.ToLower & "%"))
        End If

        vRis.ListaOrdinamenti.Add("id")
        vRis.Carica(True)
        Return vRis
    End Function

    ''' <summary>
    ''' Records that a web document was downloaded by storing the flow id, the source row and the
    ''' flow date on its parameter, creating the parameter if needed. Returns True on success or
    ''' when nothing changed. The row text is what the supplier and condominium filters of the
    ''' date-based GetParametriDocumentiScaricati search, and the flow date is what its date
    ''' condition compares.
    ''' </summary>
    Public Function SalvaParametroDocumentoScaricato(pIdFatturaWeb As String, pIdFlusso As String, pDataFlusso As Date, pRiga As String) As Boolean
        Dim vParametriAttuali As CParametroSistema
        Dim vRis As Boolean
        vParametriAttuali = GetParametroDocumentoScaricato(pIdFatturaWeb, "")
        vParametriAttuali.NomePadreOggetto = pIdFlusso
        vParametriAttuali.ValoreStringa = pRiga
        vParametriAttuali.ValoreData = pDataFlusso
        If FunzioniEStampeBralaTix.MainController.IsDebugging Then
            If vParametriAttuali.ValoreNumerico <> 999 Then
                Stop
            End If
        End If
        ' If these assignments left an existing parameter unmodified, no write is needed and
        ' success is reported.
        If vParametriAttuali.State = PerState.psNoModificato Then
            vRis = True
        Else
            ' Persisti returns 0 on success, as CreaEccezioneIgnoraDocumento also relies on, so
            ' the negated conversion gives True for 0 and False for any error code.
            vRis = Not CBool(vParametriAttuali.Persisti(True, True, True))
        End If
        Return vRis
    End Function

    ''' <summary>
    ''' Stores an IgnoraFattura exception for the document so that it is recognised as one to skip.
    ''' If one already exists, it is returned unchanged with a warning in pLog. Otherwise a new
    ''' exception is built and persisted, and on success the document is removed from
    ''' pRimuoviFatturaDa. pLog is the caller's list, not LOG. The new exception is returned even
    ''' when persisting failed, so callers must read pLog to know the outcome.
    ''' </summary>
    Public Function CreaEccezioneIgnoraDocumento(ByRef pFattura As CFattureTelematiche_Fattura, ByRef pLog As List(Of CMessaggio), Optional ByRef pRimuoviFatturaDa As CPerCollection = Nothing) As CEccezione
        Dim vMsg As CMessaggio
        Dim vEcc As CEccezione
        Dim vRifDocumento As String = ""

        'Verifica la presenza dell'eccezione
        vEcc = EsisteEccezioneIgnoraDocumento(pFattura)

        ' The lookup key (condominium, supplier anagrafica, GetIdentificativoPerIgnoraDocumento)
        ' is the same triple used to build the exception below, which keeps detection and creation
        ' consistent.
        If AssignedAndSet(vEcc) Then
            vMsg = New CMessaggio(My.Resources.Lvw_Warning16, pFattura.CreaDescrizioneLunga(False) _
                                  , "Eccezione già presente", "", False)
            pLog.Add(vMsg)
        Else
            'Non esiste un'eccezione
            vEcc = New CEccezione
            vEcc.LinkCondominio = pFattura.LinkCondominio
            vEcc.LinkAnagrafica = pFattura.LinkFornitore.LinkAnagrafica
            ' Riferimento, condominium and anagrafica together form the key
            ' EsisteEccezioneIgnoraDocumento searches on. Changing any of them here breaks
            ' detection of existing exceptions.
            vEcc.Riferimento = pFattura.GetIdentificativoPerIgnoraDocumento

            ' The end date is a fixed far-future literal, so the exception does not lapse in
            ' ordinary use.
            vEcc.DataFine = #12/31/9998#
            vEcc.LinkTipo = MainGestoreEccezioni.GetCatalogoTipo(eEccezioniTipo.IgnoraFattura)

            pFattura.CalcolaRiferimentoFattura(vRifDocumento)
            vEcc.Descrizione = vRifDocumento

            vEcc.LinkAzione = FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("AzioniEccezioni").TrovaIlPrimoDalValoreDelCampo("Valore", eEccezioniAzione.Nessuna)

            ' The document is removed from the caller's list only after a successful save. A
            ' failed save leaves it in place and logs an error.
            If vEcc.Persisti(, , , ) = 0 Then
                'Memorizzazione riuscita
                If COLL_IsNotEmpty(pRimuoviFatturaDa) Then
                    pRimuoviFatturaDa.Remove(pFattura)
                End If
            Else
                vMsg = New CMessaggio(My.Resources.Lvw_Errore16, pFattura.CreaDescrizioneLunga(False) _
                                        , "Errore nella creazione dell'eccezione", "", False)
                pLog.Add(vMsg)
            End If

        End If
        Return vEcc
    End Function
    ''' <summary>
    ''' Returns the first IgnoraFattura exception matching the document's condominium, supplier
    ''' anagrafica and ignore identifier. Returns Nothing when there is no match or pFattura is
    ''' Nothing. MostraStatoFattureDisponibili uses it to annotate ignored documents.
    ''' </summary>
    Public Function EsisteEccezioneIgnoraDocumento(ByRef pFattura As CFattureTelematiche_Fattura) As CEccezione
        Dim vRis As CEccezione = Nothing
        Dim vColl As CPerCollection

        If pFattura IsNot Nothing Then
            vColl = New CPerCollection(GetType(CEccezione))
            ' The document must have a LinkFornitore; a Nothing supplier fails here when its
            ' anagrafica is read.
            vColl = MainGestoreEccezioni.GetEccezioni(eEccezioniTipo.IgnoraFattura _
                                    , Nothing, pFattura.LinkCondominio, pFattura.LinkFornitore.LinkAnagrafica, pFattura.GetIdentificativoPerIgnoraDocumento)
            If vColl.Count > 0 Then
                vRis = vColl.Item(0)
            End If
        End If
        Return vRis
    End Function

#Region "Funzioni ed autorizzazioni"


    ''' <summary>
    ''' Upper-cases the description when the global DescrizioniMaiuscole option is set, and
    ''' otherwise returns it as given. CreaImpostazioneDaFattura routes every description through
    ''' here.
    ''' </summary>
    Public Function ApplicaOpzioniADescrizione(pDescrizione As String) As String
        Dim vRis As String
        vRis = pDescrizione
        If Me.LinkImpostazioniGlobali.DescrizioniMaiuscole Then
            vRis = vRis.ToUpper
        End If
        Return vRis
    End Function
#End Region


    ''' <summary>
    ''' Looks up the TipiAllegato entry whose Valore is FT on each call; nothing is cached.
    ''' </summary>
    Public Function LinkCatalogoAllegato_Fattura() As CCatalogo
        Return MainDB.TrovaCollezioneGlobale("TipiAllegato").TrovaIlPrimoDalValoreDelCampo("Valore", "FT")
    End Function

    ''' <summary>
    ''' Reading FornitoriDisponibili here loads the list if it was not loaded yet. Returns the first
    ''' supplier whose Identificatore matches.
    ''' </summary>
    Public Function GetFornitoreDisponibile(pIdentificatore As String) As CFattureTelematiche_Fornitore
        Return FornitoriDisponibili.TrovaIlPrimoDalValoreDelCampo("Identificatore", pIdentificatore)
    End Function

    ''' <summary>
    ''' Marker text stored in CodiceFlusso. AssegnaStatoFattura compares CodiceFlusso with this
    ''' exact string and, when the global option allows it, adds a code derived from the supplier's
    ''' fiscal data.
    ''' </summary>
    Public Function GetDicituraCodiceFlussoNonValido() As String
        Return "documento riferito a più codici oppure codice flusso non fornito"
    End Function

    ''' <summary>
    ''' Overridable hook; the base returns an empty URL.
    ''' </summary>
    Public Overridable Function GetURL_ListaFatture(pFornitore As CFattureTelematiche_Fornitore) As String
        Return ""
    End Function

    ''' <summary>
    ''' Overridable hook; the base returns an empty URL whatever the document.
    ''' </summary>
    Public Overridable Function GetURL_DownloadFatture(ByRef pFatturaImportata As CFattureTelematiche_Fattura) As String
        Return ""
    End Function

    Public Property ListaFileDaImportare As String()
        Get
            Return mListaFileDaImportare
        End Get
        Set(value As String())
            mListaFileDaImportare = value
        End Set
    End Property

    ''' <summary>
    ''' Stored in the persisted File_Da_Importare field, unlike ListaFileDaImportare, which exists
    ''' only in memory.
    ''' </summary>
    Public Property FileDaImportare As String
        Get
            Return getCampo("File_Da_Importare").AsString
        End Get
        Set(value As String)
            getCampo("File_Da_Importare").AsString = value
        End Set
    End Property


#End Region

#Region "Partner"

    ''' <summary>
    ''' Stored as an integer field and converted back to the enum on read. Integer values outside
    ''' the enum still convert, and the Select statements in this class send them to their Case
    ''' Else.
    ''' </summary>
    Public Property Partner As eFattureTelematiche_Partner
        Get
            Return CType(getCampo("Partner").GetControlValueValido(True, True), eFattureTelematiche_Partner)
        End Get
        Set(value As eFattureTelematiche_Partner)
            getCampo("Partner").AsInteger = value
        End Set
    End Property

    ''' <summary>
    ''' Read through GetControlValueValido and CDate. InizializzaLog treats the
    ''' GetDataMinimaPossibile date as no lower bound.
    ''' </summary>
    Public Property DataInizio As Date
        Get
            Return CDate(getCampo("Data_Inizio").GetControlValueValido(True, True))
        End Get
        Set(value As Date)
            getCampo("Data_Inizio").AsDateTime = value
        End Set
    End Property

    Public Property DataFine As Date
        Get
            Return CDate(getCampo("Data_Fine").GetControlValueValido(True, True))
        End Get
        Set(value As Date)
            getCampo("Data_Fine").AsDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' Link fields created in the constructor: reading returns the linked settings object, and
    ''' assigning replaces the link. The download settings provide the supplier, condominium and
    ''' administrator filters used by the query and verification methods.
    ''' </summary>
    Public Property LinkImpostazioniGlobali As CFattureTelematiche_ImpostazioniGlobali
        Get
            Return CType(getCampo("Id_Impostazioni_Globali"), CPerLinkField).LinkedElement
        End Get
        Set(value As CFattureTelematiche_ImpostazioniGlobali)
            CType(getCampo("Id_Impostazioni_Globali"), CPerLinkField).LinkedElement = value
        End Set
    End Property
    Public Property LinkImpostazioniPC As CFattureTelematiche_ImpostazioniPC
        Get
            Return CType(getCampo("Id_Impostazioni_PC"), CPerLinkField).LinkedElement
        End Get
        Set(value As CFattureTelematiche_ImpostazioniPC)
            CType(getCampo("Id_Impostazioni_PC"), CPerLinkField).LinkedElement = value
        End Set
    End Property
    Public Property LinkImpostazioniDownload As CFattureTelematiche_ImpostazioniDownload
        Get
            Return CType(getCampo("Id_Impostazioni_Download"), CPerLinkField).LinkedElement
        End Get
        Set(value As CFattureTelematiche_ImpostazioniDownload)
            CType(getCampo("Id_Impostazioni_Download"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Each read looks up the TipiFattura catalog again. GetCatalogoTipoDocumento uses these two
    ''' entries as fallbacks.
    ''' </summary>
    Public ReadOnly Property LinkCatalogoFattura As CCatalogo
        Get
            Return MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD01")
        End Get
    End Property
    Public ReadOnly Property LinkCatalogoNotaCredito As CCatalogo
        Get
            Return MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD04")
        End Get
    End Property

    ''' <summary>
    ''' Cancelling closes the form bound to this manager through the controller.
    ''' </summary>
    Public Overrides Sub Annulla(vSender As Object)
        MainController.ChiudiForm(Me, 2)
    End Sub
    ''' <summary>
    ''' Overrides the closing handler with an empty body and no call to MyBase, so the base class's
    ''' closing logic does not run for this manager.
    ''' </summary>
    Public Overrides Sub DoChiudiMaschera(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs)

    End Sub
    ''' <summary>
    ''' Overridable readiness check that ScaricaDatiDisponibili calls before any download. Returning
    ''' False skips the supplier and invoice downloads, and the search then ends reporting no
    ''' document found.
    ''' </summary>
    Public Overridable Function Inizializza(Optional pVerificaServizio As Boolean = True) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Created on first read if not assigned, so the getter never returns Nothing.
    ''' </summary>
    Public Property ImpostazioniDefault As CFattureTelematiche_ImpostazioniDefault
        Get
            If mImpostazioniDefault Is Nothing Then
                mImpostazioniDefault = New CFattureTelematiche_ImpostazioniDefault
            End If
            Return Me.mImpostazioniDefault
        End Get
        Set(value As CFattureTelematiche_ImpostazioniDefault)
            mImpostazioniDefault = value
        End Set
    End Property

    ''' <summary>
    ''' Lets the user pick an invoice file and returns its full path. Returns an empty string when
    ''' the dialog is cancelled or the chosen path is not an existing file.
    ''' </summary>
    Public Function SelezionaFileFatture(Optional pFiltroDlg As String = "Flussi|*.csv") As String
        Dim vRis As String = ""
        Dim vFilePathOpenDialog As OpenFileDialog
        Dim vPercorso As String = ""
        Dim vElem As CParametroSistema

        'apre una finestra per la scelta del file delle fatture da caricare
        vFilePathOpenDialog = New OpenFileDialog
        ' The initial folder comes from the local parameter Cartelle/Utenze, which is read before
        ' the debug check even when it is not used.
        vElem = FunzioniEStampeBralaTix.MainInstaller.GetParametroLocale("Cartelle", "Utenze", True, False)
        ' Under one debugging flag, a fixed development folder replaces the configured one.
        If FunzioniEStampeBralaTix.MainController.IsDebuggingDorrezo Then
            vFilePathOpenDialog.InitialDirectory = "c:\progetti\clienti"
        Else
            vFilePathOpenDialog.InitialDirectory = vElem.ValorePath
        End If

        ' The caller's filter gets an all-files entry appended. Example: the default becomes
        ' Flussi|*.csv|Tutti i file|*.*, so CSV files are listed first.
        vFilePathOpenDialog.Filter = pFiltroDlg + "|" + "Tutti i file|*.*"
        vFilePathOpenDialog.Title = GetRiferimentoGestore() & " - selezionare il file con le fatture da importare"

        If vFilePathOpenDialog.ShowDialog = DialogResult.OK Then
            vPercorso = vFilePathOpenDialog.FileName
        Else
            Return ""
        End If
        'verifica la presenza del file
        If Not (My.Computer.FileSystem.FileExists(vPercorso)) Then
            ' A path that is not an existing file is reported to the user and treated like a
            ' cancel.
            MSMsgBox("Il percorso " & vPercorso & " non è un file valido...", , MsgBoxStyle.Exclamation)
            Return ""
        Else
            vRis = vPercorso
        End If

        Return vRis
    End Function

    ''' <summary>
    ''' Group label under which InizializzaLog files its summary lines.
    ''' </summary>
    Public Function GetGruppoLogInizializzaDati() As String
        Return "Importazione fatture - informazioni generali"
    End Function
    ''' <summary>
    ''' Inizializza il log della gestione dei documenti
    ''' </summary>
    ''' <param name="pGestorePrincipale">Indica il gestore base da cu prendere i valori di default</param>
    ''' <param name="pGestori">Indica l'elenco dei gestori su cui memorizzare i log (se nothing viene ignorato questo parametro)</param>
    ''' <remarks></remarks>
    Public Sub InizializzaLog(ByVal pGestorePrincipale As CGestoreFattureTelematiche, Optional ByVal pGestori As CPerCollection = Nothing)
        Dim vMsg As CMessaggio
        Dim vCF As String
        Dim vGestoreGen As CGestoreFattureTelematiche
        Dim vConfermaIPagamenti As Boolean
        Dim vConfermaSoloIPagamentiScaduti As Boolean
        Dim vGecoOnline As Boolean
        Dim vImportaPDF As Boolean
        Dim vGruppoLogInizializzaDati As String

        ' All summary lines below go into this manager's LOG, not into the principal manager's.
        vGruppoLogInizializzaDati = GetGruppoLogInizializzaDati()

        ' No summary is written for the CAF_Pagamenti_F24 partner; for it, only the per-manager
        ' copy at the end runs.
        If pGestorePrincipale.Partner <> eFattureTelematiche_Partner.CAF_Pagamenti_F24 Then
            If pGestorePrincipale.Partner = eFattureTelematiche_Partner.Italia_Power Then
                'Italia Power è un sottotipo di Flusso Fatture
                Dim vDatiIP As CFlussoFatture_ImpostazioniGlobali = New CFlussoFatture_ImpostazioniGlobali
                ' For this partner, the four switches come from a freshly loaded
                ' CFlussoFatture_ImpostazioniGlobali. For every other partner, they come from the
                ' principal manager's linked global settings.
                vDatiIP.Carica()
                vConfermaIPagamenti = vDatiIP.ConfermaIPagamenti
                vConfermaSoloIPagamentiScaduti = vDatiIP.ConfermaSoloIPagamentiScaduti
                vGecoOnline = vDatiIP.Gecoonline
                vImportaPDF = vDatiIP.ImportaPDF
            Else
                vConfermaIPagamenti = pGestorePrincipale.LinkImpostazioniGlobali.ConfermaIPagamenti
                vConfermaSoloIPagamentiScaduti = pGestorePrincipale.LinkImpostazioniGlobali.ConfermaSoloIPagamentiScaduti
                vGecoOnline = pGestorePrincipale.LinkImpostazioniGlobali.Gecoonline
                vImportaPDF = pGestorePrincipale.LinkImpostazioniGlobali.ImportaPDF
            End If

            ' Only-expired takes precedence: when it is set, the all-payments flag is not reported
            ' at all.
            If vConfermaSoloIPagamentiScaduti Then
                vMsg = New CMessaggio(My.Resources.Lvw_Info16, "Conferma solo i pagamenti scaduti: SI", vGruppoLogInizializzaDati)
                LOG.Add(vMsg)
            Else
                vMsg = New CMessaggio(My.Resources.Lvw_Info16, "Conferma tutti i pagamenti: " & IIf(vConfermaIPagamenti, "SI", "NO"), vGruppoLogInizializzaDati)
                LOG.Add(vMsg)
            End If
            ' Icon and text are completed by the branch below. The result is NO when PDF import is
            ' off, SI with the shared folder path when the folder check passes, and a warning NO
            ' when PDF import is on but no shared folder is set.
            vMsg = New CMessaggio(Nothing, "Importazione allegati: ", vGruppoLogInizializzaDati)
            'Precedentemente per i fornitori reali non venivano importati gli allegati
            If Not vImportaPDF Then
                vMsg.Icona = My.Resources.Lvw_Info16
                vMsg.Testo &= "NO"
            ElseIf VerificaCartellaCondivisa(False) Then
                vMsg.Icona = My.Resources.Lvw_Info16
                vMsg.Testo &= "SI " & "(" & CartellaCondivisa_GetPercorso(False, "") & ")"
            Else
                vMsg.Icona = My.Resources.Lvw_Warning16
                vMsg.Testo &= "NO (nessuna cartella impostata)"
            End If
            LOG.Add(vMsg)

            vCF = "Pubblicazione del documento sul sito condominiale: "
            If vGecoOnline Then
                vCF &= "SI"
                ' Publication can be on while the online service is not active; the line then
                ' carries a hint rather than switching to NO.
                If Not (MainGecoonline.VerificaServizio()) Then
                    vCF &= " (è necessario attivare il servizio)"
                End If
            Else
                vCF &= "NO"
            End If
            vMsg = New CMessaggio(My.Resources.Lvw_Info16, vCF, vGruppoLogInizializzaDati)
            LOG.Add(vMsg)




            vCF = "Verifica documenti dal: "
            ' The GetDataMinimaPossibile date is shown as TUTTI; any other date, including an
            ' unset one, is formatted.
            If pGestorePrincipale.DataInizio = #1/1/1800# Then
                vCF &= "TUTTI"
            Else
                vCF &= FormattaData(pGestorePrincipale.DataInizio, eTipoFormatoData.eTFD_Italiano)

            End If
            vMsg = New CMessaggio(My.Resources.Lvw_Info16, vCF, vGruppoLogInizializzaDati)
            LOG.Add(vMsg)


            ' The filter descriptions come from this manager's download settings, while the
            ' switches above come from pGestorePrincipale. The two sources differ when another
            ' manager is passed as principal.
            vCF = "Condomini da verificare: " & Me.LinkImpostazioniDownload.GetDescrizioneCondomini(2)
            vMsg = New CMessaggio(My.Resources.Lvw_Info16, vCF, vGruppoLogInizializzaDati)
            LOG.Add(vMsg)

            vCF = "Fornitori da verificare: " & Me.LinkImpostazioniDownload.GetDescrizioneFornitori(2)
            vMsg = New CMessaggio(My.Resources.Lvw_Info16, vCF, vGruppoLogInizializzaDati)
            LOG.Add(vMsg)

            If Me.LinkImpostazioniDownload.SoloFornitoriProforme Then
                vCF = "  - solo fornitori che usano ""proforme"""
                vMsg = New CMessaggio(Nothing, vCF, vGruppoLogInizializzaDati)
                LOG.Add(vMsg)
            End If

            vCF = "Amministratori da verificare: " & Me.LinkImpostazioniDownload.GetDescrizioneAmministratori(2)
            vMsg = New CMessaggio(My.Resources.Lvw_Info16, vCF, vGruppoLogInizializzaDati)
            LOG.Add(vMsg)

        End If

        If pGestori IsNot Nothing Then
            ' Each listed manager gets a header line followed by a copy of its own LOG, merging
            ' several managers' messages into this one.
            For Each vGestoreGen In pGestori
                'Messaggio intestazione
                vCF = "Elabora dati in: " & vGestoreGen.GetRiferimentoGestore
                vMsg = New CMessaggio(My.Resources.Lvw_Info16, vCF, vGruppoLogInizializzaDati)
                LOG.Add(vMsg)

                'Copia in LOG tutti gli elementi caricati dal flusso
                FunzioniEStampeBralaTix.LOG_CopiaInAltroLog(vGestoreGen.LOG, Me.LOG)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Overridable single-document download; the base returns Nothing.
    ''' </summary>
    Public Overridable Function ScaricaFattura(pFornitore As CAnagrafica, ByVal pGruppoLog As String, ByVal pTipo As CCatalogo, Optional ByVal pIdentificativo As String = "", Optional ByVal pNumero As String = "", Optional ByVal pData As Date = Nothing) As CFattureTelematiche_Fattura
        Return Nothing
    End Function

#End Region


#Region "Ricerca nuovi documenti"

    ''' <summary>
    ''' Builds a collection of available suppliers, accepted or not, that have at least one
    ''' available invoice not in state FatturaGiàRegistrata. For each supplier,
    ''' GetFattureNonRegistrate scans the whole invoice list.
    ''' </summary>
    Public Function GetFornitoriConFattureNonAncoraRegistrate() As CPerCollection
        'Scorre tutti i fornitori disponibili (ANCHE SE NON ANCORA ACCETTATI DALL'UTENTE)
        'E crea un elenco dei fornitori con fatture da accettare
        Dim vFornitore As CFattureTelematiche_Fornitore
        Dim vRis As CPerCollection

        ' Created bound to this manager and the main database; CaricaElementi is called with the
        ' element type before any item is added, as in GetFattureNonRegistrate.
        vRis = New CPerCollection(True, Me, MainDB)
        vRis.CaricaElementi(GetType(CFattureTelematiche_Fornitore))
        For Each vFornitore In Me.FornitoriDisponibili
            If GetFattureNonRegistrate(vFornitore).Count > 0 Then
                vRis.AggiungiNuovo(vFornitore)
            End If
        Next
        Return vRis
    End Function

    ''' <summary>
    ''' Makes sure the per-user work folder exists and deletes the files at its top level.
    ''' Subfolders and their contents are kept, because GetFiles with no search option lists only
    ''' top-level files. Returns False and logs the error when a deletion fails. When
    ''' GetCartellaLavoro fails it returns an empty path, which DirectoryExists reports as missing,
    ''' so the result is True without any cleaning.
    ''' </summary>
    Public Function PulisciCartellaLavoro() As Boolean
        Dim vGruppoLog As String = "Inizializzazione"
        Dim vCartellaLavoro As String
        Dim vMsg As CMessaggio

        vCartellaLavoro = GetCartellaLavoro()
        Try
            If My.Computer.FileSystem.DirectoryExists(vCartellaLavoro) Then
                For Each vFile As String In My.Computer.FileSystem.GetFiles(vCartellaLavoro)
                    My.Computer.FileSystem.DeleteFile(vFile)
                Next
            End If
            Return True

        Catch ex As Exception
            vMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Svuotamento cartella """ & vCartellaLavoro, vGruppoLog, "")
            LOG.Add(vMsg)

            ' The exception text has the folder path stripped out, since the preceding line
            ' already names the folder.
            vMsg = New CMessaggio(Nothing, " - " & ex.Message.Replace(vCartellaLavoro, ""), vGruppoLog)
            LOG.Add(vMsg)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Runs a full search for new documents. It returns True when at least one supplier passed its
    ''' archive verification and no invoice download failed. Steps: clean the work folder, reset LOG
    ''' and all six lists, call Inizializza and ScaricaFornitoriDisponibili, then call
    ''' ScaricaFattureDisponibili for each verified supplier. A failing download stops the loop and
    ''' makes the result False. An exception is logged and leaves the result as it was when thrown.
    ''' </summary>
    Public Function ScaricaDatiDisponibili(Optional ByRef pFornitore As CAnagrafica = Nothing, Optional ByRef pCondominio As CCondominio = Nothing _
                                           , Optional pGruppoLog As String = "" _
                                           , Optional pVerificaServizio As Boolean = True) As Boolean
        'Contatori
        Dim vFornitore As CFattureTelematiche_Fornitore
        Dim vRis As String = ""
        Dim vGruppoLog As String = pGruppoLog
        Dim vMsg As CMessaggio
        Dim vNuovaFornituraTrovata As Boolean = False
        Dim vContFattFornitore As Integer
        Dim vFrmAttesa As frmAttesa = Nothing

        'Crea la cartella di lavoro (ed eventualmente la svuota) per recuperare i dati della fornitura
        If PulisciCartellaLavoro() Then

            ' A cleanup failure skips everything below, so LOG keeps the cleanup error instead of
            ' being cleared.
            If vGruppoLog = "" Then
                vGruppoLog = GetRiferimentoGestore() & " - ricerca dati disponibili"
            End If

            'Svuota l'elenco dei messaggi relativi alla ricerca e gli elenchi delle fatture da elaborare
            LOG.Clear()
            ' Clearing through the properties forces the detail lists to load first, so each
            ' search starts from empty lists whatever was loaded before.
            Me.FornitoriDaElaborare.Clear()
            Me.FornitoriDisponibili.Clear()
            Me.FattureDisponibili.Clear()
            Me.FattureDaElaborare.Clear()
            Me.FattureGiàRegistrate.Clear()
            Me.FattureIgnorate.Clear()

            ' Only the Fatturazione_Elettronica partner gets a waiting form. It is passed to each
            ' invoice download and closed after the Try block, even on error.
            If Me.Partner = eFattureTelematiche_Partner.Fatturazione_Elettronica Then
                vFrmAttesa = New frmAttesa
            End If
            Try

                'Prima di importare verifica che sia tutto allineato prima di continuare
                'a tal fine scarica i dati sugli Amministratori che usano il servizio, i condomini gestiti ecc.
                If Inizializza(pVerificaServizio) Then
                    'Scarica elenco dei fornitorie salva in un apposito flusso i dati
                    vContFattFornitore = 0
                    ' The supplier download receives the optional supplier and condominium
                    ' filters. When it returns False, no invoices are downloaded and the result
                    ' stays False.
                    If ScaricaFornitoriDisponibili(pFornitore, pCondominio, "Verifica fornitori") Then
                        For Each vFornitore In Me.FornitoriDisponibili
                            ' The counter counts every available supplier, verified or not, so the
                            ' value passed to ScaricaFattureDisponibili is the supplier's position
                            ' in the list. Example: with three suppliers of which only the second
                            ' and third verify, the downloads receive 2 and 3.
                            vContFattFornitore += 1
                            ' 1. ricerca tra i fornitori presenti in archivio
                            If vFornitore.VerificaFornitoreGeCo(vGruppoLog) Then
                                'scarica le spese ed inserisce i dati da elaborare negli elenchi opportuni
                                vNuovaFornituraTrovata = True
                                ' The log group is passed as an empty string, not vGruppoLog, so
                                ' the hook chooses its own.
                                If Not ScaricaFattureDisponibili(vFornitore, vContFattFornitore, "", vFrmAttesa) Then
                                    vNuovaFornituraTrovata = False
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                ' Errors from any hook end up here as two log lines. LOG is not shown by this
                ' method, so the caller must display it.
                vRis = "Errore nella ricerca dei dati disponibili (" & GetRiferimentoGestore() & ")"
                vMsg = New CMessaggio(My.Resources.Lvw_Errore16, vRis, vGruppoLog)
                LOG.Add(vMsg)

                vMsg = New CMessaggio(Nothing, " - " & ex.Message, vGruppoLog)
                LOG.Add(vMsg)
            End Try
        End If

        ' The waiting form is closed on every path, including after exceptions; when cleanup
        ' failed it was never created.
        If vFrmAttesa IsNot Nothing Then
            vFrmAttesa.Close()
            vFrmAttesa = Nothing
        End If
        Return vNuovaFornituraTrovata
    End Function


    ''' <summary>
    ''' Clears LOG and delegates to CreaSpeseConsuntive with saving enabled. Saved documents are
    ''' appended to pDocumentiElaborati and removed from FattureDaElaborare.
    ''' </summary>
    Public Overridable Function ElaboraDatiSelezionati(ByRef pDocumentiElaborati As List(Of CFattureTelematiche_Fattura)) As Boolean
        LOG.Clear()
        If Me.CreaSpeseConsuntive(pDocumentiElaborati) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Overridable supplier download. The base halts a debugging session and returns True, so
    ''' ScaricaDatiDisponibili iterates FornitoriDisponibili, which it has just cleared, and
    ''' downloads nothing.
    ''' </summary>
    Public Overridable Function ScaricaFornitoriDisponibili(Optional ByRef pFornitore As CAnagrafica = Nothing, Optional ByRef pCondominio As CCondominio = Nothing, Optional pGruppoLog As String = "") As Boolean
        'Per i gestori che devono inviare richieste per condomini/anagrafiche
        If FunzioniEStampeBralaTix.MainController.IsDebugging Then
            Stop
        End If
        Return True
    End Function

    ''' <summary>
    ''' Overridable per-supplier invoice download; returning False stops the supplier loop in
    ''' ScaricaDatiDisponibili. The base does nothing and returns True.
    ''' </summary>
    Public Overridable Function ScaricaFattureDisponibili(pFornitore As CFattureTelematiche_Fornitore, pContatoreFornitore As Integer, pGruppoLog As String _
                                                          , Optional ByRef pFrmAttesa As frmAttesa = Nothing _
                                                          ) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Collects this supplier's available invoices whose state is not FatturaGiàRegistrata. Every
    ''' other state is included, among them errors, ignored documents and possibly registered ones.
    ''' </summary>
    Public Function GetFattureNonRegistrate(pFornitore As CFattureTelematiche_Fornitore) As CPerCollection
        'Restituisce l'elenco delle fatture valide ANCORA DA REGISTRARE di un fornitore
        Dim vDoc As CFattureTelematiche_Fattura
        Dim vRis As CPerCollection
        vRis = New CPerCollection(True, Me, MainDB)
        vRis.CaricaElementi(GetType(CFattureTelematiche_Fattura))

        For Each vDoc In Me.FattureDisponibili
            ' Suppliers are matched by object identity, so an invoice whose LinkFornitore is a
            ' different object with the same data is not counted.
            If vDoc.LinkFornitore Is pFornitore Then
                If vDoc.Stato <> eFattureTelematiche_Stato.FatturaGiàRegistrata Then
                    vRis.AggiungiNuovo(vDoc)
                End If
            End If
        Next
        Return vRis
    End Function


    ''' <summary>
    ''' Shared message list. Assigning another list redirects all following messages, and MostraLog
    ''' always shows the current one.
    ''' </summary>
    Public Property LOG As List(Of CMessaggio)
        Get
            Return mLog
        End Get
        Set(value As List(Of CMessaggio))
            mLog = value
        End Set
    End Property

    ''' <summary>
    ''' Prepares an available invoice for the selection form and returns it. vImpostazione is the
    ''' same object as pFattura, not a copy, so selection, description, amounts, fiscal year and
    ''' generated details are written onto the available invoice itself.
    ''' </summary>
    Public Function CreaImpostazioneDaFattura(ByRef pFattura As CFattureTelematiche_Fattura) As CFattureTelematiche_Fattura
        Dim vImpostazione As CFattureTelematiche_Fattura

        vImpostazione = pFattura

        'di default inserisce tutto quello con una regola valida da inserire
        If pFattura.Stato = eFattureTelematiche_Stato.TrovataSpesaSimile Then
            'Se è stata trovata una spesa molto simile metto il documento come "da verificare" in quando potrebbe essere identica 
            'ed in tal caso non sarebbe utile importare lo stesso documento 2 volte
            vImpostazione.Seleziona = False
        Else
            vImpostazione.Seleziona = True
        End If

        ' For the CAF_Pagamenti_F24 partner, the row shows the withholding registration's
        ' description and the total and first date of the payments. The document must already have
        ' a registration with a withholding sub-registration, or reading its Descrizione fails.
        If pFattura.Partner = eFattureTelematiche_Partner.CAF_Pagamenti_F24 Then
            'Nel caso dell'F24 ritenute inserisce una spesa fittizia che rappresenta i pagamenti scaricati con la descrizione originale e data e importo PAGATI
            Dim vReg As CRegistrazioneContabile
            vReg = pFattura.LinkRegistrazioneContabile.GetRegistrazioneConRitenutaAcconto(eTipoRitenutaAcconto.eTRA_Ritenuta)
            vImpostazione.Descrizione = ApplicaOpzioniADescrizione(vReg.Descrizione)
            vImpostazione.ImportoTotale = pFattura.GetImportoPagamenti
            vImpostazione.ImportoNetto = pFattura.GetImportoPagamenti
            vImpostazione.DataDocumento = pFattura.GetPrimaDataPagamento

            'Rimuove il filtro sugli esercizi attivi, altrimenti può non trovare l'esercizio di incasso
            Dim vColl As CPerListaFiltriSql
            Dim vFiltro As CPerFiltro
            ' The Id_Esercizio link field carries a list of SQL filters. Removing the one named
            ' FiltroAttivo lets the fiscal-year choice include years that are not active.
            vColl = CType(CType(vImpostazione.getCampo("Id_Esercizio"), CPerLinkField).OggettoFiltro, CPerListaFiltriSql)
            For Each vFiltro In vColl
                If vFiltro.Nome = "FiltroAttivo" Then
                    ' Exit For right after removing stops the For Each from continuing over the
                    ' list it has just changed.
                    vColl.Remove(vFiltro)
                    Exit For
                End If
            Next

        Else
            vImpostazione.Descrizione = ApplicaOpzioniADescrizione(pFattura.Descrizione)
        End If

        ' A fiscal year is filled in only when missing: first from the existing registration,
        ' otherwise by searching the condominium's years covering the document date across all
        ' competence types.
        If pFattura.Partner <> eFattureTelematiche_Partner.CAF_Pagamenti_F24 Then
            If Not AssignedAndSet(pFattura.LinkEsercizio) Then
                If AssignedAndSet(pFattura.LinkRegistrazioneContabile) Then
                    vImpostazione.LinkEsercizio = pFattura.LinkRegistrazioneContabile.LinkEsercizio
                Else
                    vImpostazione.LinkEsercizio = ESERCIZIO_Trova(pFattura.LinkCondominio, vImpostazione.DataDocumento, ESERCIZIO_GetTipiCoerenti(eCompetenzaEsercizio.Tutti))
                    If AssignedAndSet(vImpostazione.LinkEsercizio) Then
                        ' Once a year is known, documents of the MD or DP flow kind that have no
                        ' expense distribution yet get their details generated. Only the
                        ' FatturazioneElettronica invoice subclass can do this; other types are
                        ' left as they are.
                        If vImpostazione.IsFatturaFlussoMD Then
                            If Not vImpostazione.EsisteDistribuzioneSpesa(False) Then
                                If TypeOf (vImpostazione) Is CFattureTelematiche_FatturazioneElettronica_Fattura Then
                                    CType(vImpostazione, CFattureTelematiche_FatturazioneElettronica_Fattura).CreaDettagliDaFlussoMultidialogo()
                                End If
                            End If

                        ElseIf vImpostazione.IsFatturaFlussoDP Then
                            If Not vImpostazione.EsisteDistribuzioneSpesa(False) Then
                                If TypeOf (vImpostazione) Is CFattureTelematiche_FatturazioneElettronica_Fattura Then
                                    CType(vImpostazione, CFattureTelematiche_FatturazioneElettronica_Fattura).CreaDettagliDaFlussoDocumentiPostali()
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        'Copia tutti i log dal documento sorgente al documento destinazione
        FunzioniEStampeBralaTix.LOG_CopiaInAltroLog(pFattura.LOG, vImpostazione.LOG)

        ' Returns the same object it received, now marked and completed.
        Return vImpostazione
    End Function

    ''' <summary>
    ''' Returns True when the document's condominium passes the administrator filter of the download
    ''' settings. This is always so when no administrators are configured or the document has no
    ''' condominium; otherwise the condominium's fiscal representative must be one of the configured
    ''' administrators. A condominium without a representative fails and is logged once.
    ''' </summary>
    Public Function VerificaAmministratore(ByRef pFattura As CFattureTelematiche_Fattura) As Boolean
        Dim vMsg As CMessaggio
        If LinkImpostazioniDownload.Amministratori.Count = 0 Then
            Return True
        Else
            If Not AssignedAndSet(pFattura.LinkCondominio) Then
                Return True
            Else
                If Not AssignedAndSet(pFattura.LinkCondominio.LinkRappresentanteFiscale) Then
                    vMsg = New CMessaggio(My.Resources.Lvw_Errore16, "" & pFattura.LinkCondominio.Nome & ": rappresentante fiscale mancante", "Dati incompleti")
                    vMsg.Oggetto = pFattura.LinkCondominio
                    ' The error is added only when an equal message is not already in LOG, so
                    ' several documents of the same condominium produce a single line.
                    If FunzioniEStampeBralaTix.LOG_TrovaElemento(LOG, vMsg) Is Nothing Then
                        LOG.Add(vMsg)
                    End If
                    Return False
                Else
                    Return LinkImpostazioniDownload.Amministratori.Contains(pFattura.LinkCondominio.LinkRappresentanteFiscale)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Opens the selection form on a new collection built from the available invoices that are
    ''' DatoElaborabile. For Registrazioni_Manuali the form opens even when the collection is empty;
    ''' for other partners it opens only when at least one document qualifies.
    ''' </summary>
    Public Sub ApriSelezioneFattureDaElaborare(Optional pGruppoLog As String = "", Optional pModale As Boolean = False)

        ' An empty FattureDisponibili skips everything, except for Registrazioni_Manuali.
        If Me.Partner = eFattureTelematiche_Partner.Registrazioni_Manuali OrElse Me.FattureDisponibili.Count <> 0 Then

            'Riflette il flusso delle fatture da elaborare in un nuovo flusso
            Dim vFattura As CFattureTelematiche_Fattura
            Dim vColl As CPerCollection
            vColl = New CPerCollection(GetType(CFattureTelematiche_Fattura))
            For Each vFattura In Me.FattureDisponibili
                ' Each qualifying invoice is prepared by CreaImpostazioneDaFattura, which returns
                ' the same object, so the form's collection shares its items with
                ' FattureDisponibili.
                If vFattura.DatoElaborabile Then
                    vColl.AggiungiNuovo(CreaImpostazioneDaFattura(vFattura))
                    ' The partition is rebuilt from the invoice's details into its condominium
                    ' distribution. For flow-based documents, CreaImpostazioneDaFattura may have
                    ' just created those details.
                    vFattura.CreaRipartizioneDaDettagli(vFattura.LinkDistribuzioneSpesa_Condominiale, True)
                End If
            Next

            ' Sorted in descending order on the calculated received-date key, compared as text, so
            ' the key's text format decides the order.
            vColl.Sort(New CPerElementItemComparer("Calc_OrdinamentoRicevutaIl", SortOrder.Descending, eCPerElementCompareType.Testo, True))

            Dim vLog As New List(Of CMessaggio)
            If Me.Partner = eFattureTelematiche_Partner.Registrazioni_Manuali OrElse vColl.Count > 0 Then
                MainController.CreaForm(vColl, Me, Nothing, Nothing, Nothing, Nothing, Me, False, pModale)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps a document state to its list icon. For the CAF_Pagamenti_F24 partner, already
    ''' registered is shown as information rather than OK, matching MostraStatoFattureDisponibili,
    ''' which treats those documents as invoices to link to the payment. Unknown states get the
    ''' error icon and halt a debugging session.
    ''' </summary>
    Public Function GetIconaStatoFattura(ByRef pFattura As CFattureTelematiche_Fattura) As Bitmap
        Dim vRis As Bitmap
        Select Case pFattura.Stato
            Case eFattureTelematiche_Stato.NessunErrore
                vRis = My.Resources.Lvw_Info16
            Case eFattureTelematiche_Stato.ImportiNonCorretti
                vRis = My.Resources.Lvw_Errore16
            Case eFattureTelematiche_Stato.SpesaNonRendicontata
                vRis = My.Resources.Lvw_Errore16
            Case eFattureTelematiche_Stato.RegolaNonTrovata
                vRis = My.Resources.Lvw_Warning16
            Case eFattureTelematiche_Stato.CondominioNonTrovato, eFattureTelematiche_Stato.CondominioDuplicato
                vRis = My.Resources.Lvw_Errore16
            Case eFattureTelematiche_Stato.PagamentoGiàPresente
                vRis = My.Resources.Lvw_Ok16
            Case eFattureTelematiche_Stato.SpesaGiàPagata
                vRis = My.Resources.Lvw_Warning16
            Case eFattureTelematiche_Stato.FatturaGiàRegistrata
                If pFattura.Partner = eFattureTelematiche_Partner.CAF_Pagamenti_F24 Then
                    vRis = My.Resources.Lvw_Info16
                Else
                    vRis = My.Resources.Lvw_Ok16
                End If
            Case eFattureTelematiche_Stato.FatturaNonTrovata
                vRis = My.Resources.Lvw_Errore16
            Case eFattureTelematiche_Stato.SpesaRitenutaAccontoNonTrovata
                vRis = My.Resources.Lvw_Errore16
            Case eFattureTelematiche_Stato.TrovataSpesaSimile
                vRis = My.Resources.Lvw_Warning16
            Case eFattureTelematiche_Stato.FatturaIgnorata
                vRis = My.Resources.Annulla16
            Case eFattureTelematiche_Stato.FatturaForseGiàRegistrata
                vRis = My.Resources.Lvw_OkParziale16
            Case Else
                If FunzioniEStampeBralaTix.MainController.IsDebugging Then
                    Stop
                End If
                vRis = My.Resources.Lvw_Errore16
        End Select
        Return vRis
    End Function

    ''' <summary>
    ''' Short tag shown before each document in MostraStatoFattureDisponibili when the list mixes
    ''' partners. It is declared As Object but returns a String in every case, empty for partners
    ''' without a tag, which then get no prefix.
    ''' </summary>
    Public Function GetCodicePartner(pPartner As eFattureTelematiche_Partner) As Object
        Dim vRis As String
        Select Case pPartner
            Case eFattureTelematiche_Partner.ADE
                vRis = "ADE"
            Case eFattureTelematiche_Partner.Documenti_Postali
                vRis = "DP"
            Case eFattureTelematiche_Partner.Multifatture_By_Multidialogo
                vRis = "MD"
            Case eFattureTelematiche_Partner.Gorla_Energia
                vRis = "GE"
            Case eFattureTelematiche_Partner.MBS
                vRis = "MBS"
            Case eFattureTelematiche_Partner.Gecoonline
                vRis = "ONL"
            Case eFattureTelematiche_Partner.CAF_Pagamenti_F24
                vRis = "CAF"
            Case eFattureTelematiche_Partner.Italia_Power
                vRis = "IP"
            Case eFattureTelematiche_Partner.Fatturazione_Elettronica
                vRis = "EFATT"
            Case Else
                vRis = ""
        End Select
        Return vRis
    End Function

    ''' <summary>
    ''' Writes a parent line and child lines to LOG for every available document, grouped by state,
    ''' then shows the log and asks whether to continue. Returns False when anomalies exist and the
    ''' user declines or nothing is importable, and True otherwise. It also changes data: registered
    ''' CAF_Pagamenti_F24 documents are reset to NessunErrore, missing attachments are dropped, and
    ''' report groups may be assigned.
    ''' </summary>
    Public Function MostraStatoFattureDisponibili(Optional pGruppoLog As String = "") As Boolean
        Dim vAnomalie As Boolean = False
        Dim vFattura As CFattureTelematiche_Fattura
        Dim vFatturaRegistrata As CFattura
        Dim vMsgPadre As CMessaggio
        Dim vMsg As CMessaggio
        Dim vGruppoLog As String = pGruppoLog
        Dim vTxt As String
        Dim vDomanda As String
        Dim vGruppo As String = ""
        Dim vDescrizione As String
        Dim vFlusso As String
        Dim vPagamentoRA As String
        Dim vDataPagamento As Date
        Dim vPartnerMultipli As Boolean = False
        Dim vPartner As eFattureTelematiche_Partner = eFattureTelematiche_Partner.Non_Definito
        Dim vEccezione As CEccezione

        If vGruppoLog = "" Then
            vGruppoLog = GetRiferimentoGestore() & " - verifica fatture"
        End If

        ' The CAF_Pagamenti_F24 list is sorted in place by condominium name, which also changes
        ' the order of FattureDisponibili for later steps.
        If Partner = eFattureTelematiche_Partner.CAF_Pagamenti_F24 Then
            FattureDisponibili.Sort(New CPerElementItemComparer("Nome_Condominio", SortOrder.Ascending, eCPerElementCompareType.Testo, True))
        End If

        'Verifica se i documenti provengono da più gestori
        For Each vFattura In FattureDisponibili
            ' Non_Definito stands for no partner seen yet, so the first defined partner becomes
            ' the reference and any different one sets the flag. Example: partners X, X, Y give
            ' reference X, then Y flags multiple partners. A Non_Definito document before any
            ' defined one leaves the reference unset; one after it counts as a different partner.
            If vFattura.Partner <> vPartner Then
                If vPartner = eFattureTelematiche_Partner.Non_Definito Then
                    vPartner = vFattura.Partner
                Else
                    vPartnerMultipli = True
                    Exit For
                End If
            End If
        Next

        ' This second pass builds the messages. Each Case sets vGruppo and vMsgPadre, which the
        ' attachment check after the Select reuses.
        For Each vFattura In FattureDisponibili
            vDescrizione = ""
            If vPartnerMultipli Then
                vTxt = GetCodicePartner(vFattura.Partner)
                If vTxt <> "" Then
                    vDescrizione = Txt_ConcatenaStringa(vDescrizione, "(" & vTxt & ")", " - ")
                End If
            End If
            ' The description joins an optional tag in parentheses, the supplier and the reference
            ' with " - ", and appends the formatted total after ": ".
            vDescrizione = Txt_ConcatenaStringa(vDescrizione, vFattura.LinkFornitore.RagioneSociale, " - ")
            vDescrizione = Txt_ConcatenaStringa(vDescrizione, vFattura.GetDescrizioneRiferimento(True), " - ")
            vDescrizione = Txt_ConcatenaStringa(vDescrizione, FormattaValuta(vFattura.ImportoTotale, True, 0, " "), ": ")

            vFlusso = ""
            If vFattura.CodiceFlusso <> "" Then
                vFlusso = "codice flusso """ & vFattura.CodiceFlusso & """"
            End If

            ' Payment text for the CAF_Pagamenti_F24 partner only: the date of the first payment
            ' when there is one, then the total. Several Cases below use it.
            vPagamentoRA = ""
            If vFattura.Partner = eFattureTelematiche_Partner.CAF_Pagamenti_F24 Then
                vPagamentoRA = "Pagamento R.A."
                vDataPagamento = vFattura.GetPrimaDataPagamento
                If vDataPagamento <> Nothing Then
                    vPagamentoRA &= " del " & FormattaData(vDataPagamento, eTipoFormatoData.eTFD_Italiano)
                End If
                vPagamentoRA &= " di " & FormattaValuta(vFattura.ImportoTotale, True, 0, " ")
            End If

            Select Case vFattura.Stato
                Case eFattureTelematiche_Stato.NessunErrore
                    vGruppo = "Documenti pronti per la registrazione"
                    vMsgPadre = New CMessaggio(GetIconaStatoFattura(vFattura), vDescrizione, vGruppo, "", False)
                    vMsgPadre.Oggetto = vFattura
                    LOG.Add(vMsgPadre)
                    vTxt = vFattura.NomeCondominio
                    vTxt = Txt_ConcatenaStringa(vTxt, vFlusso, " - ")
                    vMsg = New CMessaggio(Nothing, " - " & vTxt, vGruppo, "", False)
                    vMsg.Oggetto = vFattura
                    LOG.Add(vMsg)

                Case eFattureTelematiche_Stato.ImportiNonCorretti
                    vGruppo = "Importi non corretti: totale documento non coerente"
                    vMsgPadre = New CMessaggio(GetIconaStatoFattura(vFattura), vDescrizione, vGruppo, "", False)
                    vMsgPadre.Oggetto = vFattura
                    LOG.Add(vMsgPadre)
                    vTxt = vFattura.NomeCondominio
                    vTxt = Txt_ConcatenaStringa(vTxt, vFlusso, " - ")
                    vMsg = New CMessaggio(Nothing, " - " & vTxt, vGruppo, "", False)
                    vMsg.Oggetto = vFattura
                    LOG.Add(vMsg)

                Case eFattureTelematiche_Stato.SpesaNonRendicontata
                    ' The group label depends on the manager's Partner, not on the document's.
                    If Partner = eFattureTelematiche_Partner.Multifatture_By_Multidialogo Then
                        vGruppo = "Invii non ancora contabilizzati"
                    Else
                        vGruppo = "Spesa non ancora rendicontata"
                    End If
                    vMsgPadre = New CMessaggio(GetIconaStatoFattura(vFattura), vDescrizione, vGruppo, "", False)
                    vMsgPadre.Oggetto = vFattura
                    LOG.Add(vMsgPadre)
                    vTxt = vFattura.NomeCondominio
                    vTxt = Txt_ConcatenaStringa(vTxt, vFlusso, " - ")
                    vMsg = New CMessaggio(Nothing, " - " & vTxt, vGruppo, "", False)
                    vMsg.Oggetto = vFattura
                    LOG.Add(vMsg)

                Case eFattureTelematiche_Stato.RegolaNonTrovata
                    vGruppo = "Documenti che necessitano di intervento manuale per essere elaborati"
                    vMsgPadre = New CMessaggio(GetIconaStatoFattura(vFattura), vDescrizione, vGruppo, "", False)
                    vMsgPadre.Oggetto = vFattura
                    LOG.Add(vMsgPadre)
                    vTxt = vFattura.NomeCondominio
                    vTxt = Txt_ConcatenaStringa(vTxt, vFlusso, " - ")
                    ' The date shown falls back to the first payment date when the document has no
                    ' date.
                    vTxt = vTxt & ": in data " & IIf(vFattura.DataDocumento <> Nothing, FormattaData(vFattura.DataDocumento, eTipoFormatoData.eTFD_Italiano), FormattaData(vFattura.GetPrimaDataPagamento, eTipoFormatoData.eTFD_Italiano)) & " impossibile selezionare automaticamente una regola di ripartizione"
                    vMsg = New CMessaggio(Nothing, " - " & vTxt, vGruppo, "", False)
                    vMsg.Oggetto = vFattura
                    LOG.Add(vMsg)

                Case eFattureTelematiche_Stato.CondominioNonTrovato
                    vGruppo = "Condomini non trovati"
                    vMsgPadre = New CMessaggio(GetIconaStatoFattura(vFattura), vDescrizione, vGruppo, "", False)
                    vMsgPadre.Oggetto = vFattura
                    LOG.Add(vMsgPadre)
                    ' The not-found and duplicate cases show the condominium fiscal code, the
                    ' value the lookup in AssegnaStatoFattura used.
                    vTxt = vFattura.NomeCondominio & " - C.F. " & vFattura.CodiceFiscaleCondominio
                    vTxt = Txt_ConcatenaStringa(vTxt, vFlusso, " - ")
                    vMsg = New CMessaggio(Nothing, " - " & vTxt, vGruppo, "", False)
                    vMsg.Oggetto = vFattura
                    LOG.Add(vMsg)

                Case eFattureTelematiche_Stato.CondominioDuplicato
                    vGruppo = "Condomini duplicati (presenza in archivio di più condomini con lo stesso C.F.)"
                    vMsgPadre = New CMessaggio(GetIconaStatoFattura(vFattura), vDescrizione, vGruppo, "", False)
                    vMsgPadre.Oggetto = vFattura
                    LOG.Add(vMsgPadre)
                    vTxt = "Condominio con C.F. " & vFattura.CodiceFiscaleCondominio
                    vTxt = Txt_ConcatenaStringa(vTxt, vFlusso, " - ")
                    vMsg = New CMessaggio(Nothing, " - " & vTxt, vGruppo, "", False)
                    vMsg.Oggetto = vFattura
                    LOG.Add(vMsg)

                Case eFattureTelematiche_Stato.PagamentoGiàPresente
                    vGruppo = "Pagamenti già registrati"
                    vMsgPadre = New CMessaggio(GetIconaStatoFattura(vFattura), vDescrizione, vGruppo, "", False)
                    vMsgPadre.Oggetto = vFattura
                    LOG.Add(vMsgPadre)
                    vTxt = vFattura.NomeCondominio & " - C.F. " & vFattura.CodiceFiscaleCondominio
                    vTxt = Txt_ConcatenaStringa(vTxt, "già pagato il " & FormattaData(vFattura.GetPrimaDataPagamento, eTipoFormatoData.eTFD_Italiano), " - ")
                    vMsg = New CMessaggio(Nothing, " - " & vTxt, vGruppo, "", False)
                    vMsg.Oggetto = vFattura
                    LOG.Add(vMsg)

                Case eFattureTelematiche_Stato.SpesaGiàPagata
                    vGruppo = "Spese già pagate o pagamento in eccesso"
                    vMsgPadre = New CMessaggio(GetIconaStatoFattura(vFattura), vDescrizione, vGruppo, "", False)
                    vMsgPadre.Oggetto = vFattura
                    LOG.Add(vMsgPadre)
                    vTxt = vFattura.NomeCondominio & " - C.F. " & vFattura.CodiceFiscaleCondominio
                    If vFattura.Partner = eFattureTelematiche_Partner.CAF_Pagamenti_F24 Then
                        vTxt = Txt_ConcatenaStringa(vTxt, vPagamentoRA, " - ")
                    Else
                        vTxt = Txt_ConcatenaStringa(vTxt, "la spesa risulta già totalmente/parzialmente pagata", " - ")
                    End If
                    vMsg = New CMessaggio(Nothing, " - " & vTxt, vGruppo, "", False)
                    vMsg.Oggetto = vFattura
                    LOG.Add(vMsg)

                Case eFattureTelematiche_Stato.FatturaGiàRegistrata
                    ' For CAF_Pagamenti_F24, a registered invoice is what the payment must be
                    ' linked to, so it is treated as ready. The icon is taken first, then the
                    ' state is reset to NessunErrore, which keeps the document out of the anomaly
                    ' count below and lets the save methods process it.
                    If vFattura.Partner = eFattureTelematiche_Partner.CAF_Pagamenti_F24 Then
                        vGruppo = "Trovate fatture da associare al pagamento di R.A."
                        vMsgPadre = New CMessaggio(GetIconaStatoFattura(vFattura), vDescrizione, vGruppo, "", False)
                        vMsgPadre.Oggetto = vFattura
                        vFattura.Stato = eFattureTelematiche_Stato.NessunErrore
                    Else
                        vGruppo = "Documenti già registrati"
                        vMsgPadre = New CMessaggio(GetIconaStatoFattura(vFattura), vDescrizione, vGruppo, "", False)
                        vMsgPadre.Oggetto = vFattura
                    End If
                    LOG.Add(vMsgPadre)
                    ' Both registered cases read the first invoice of the linked registration,
                    ' which AssegnaStatoFattura set from the rendiconto match.
                    vFatturaRegistrata = vFattura.LinkRegistrazioneContabile.Fatture.Item(0)
                    vTxt = vFattura.NomeCondominio
                    vTxt &= " (registrazione n.rif " & vFatturaRegistrata.LinkRegistrazioneContabile.Numero & " del " & FormattaData(vFatturaRegistrata.LinkRegistrazioneContabile.Data, eTipoFormatoData.eTFD_Italiano)
                    vTxt &= " esercizio " & vFatturaRegistrata.LinkRegistrazioneContabile.LinkEsercizio.Nome & ")"
                    vMsg = New CMessaggio(Nothing, " - " & vTxt, vGruppo, "", False)
                    vMsg.Oggetto = vFattura
                    LOG.Add(vMsg)

                Case eFattureTelematiche_Stato.FatturaForseGiàRegistrata
                    vGruppo = "Documenti ""simili"""
                    vMsgPadre = New CMessaggio(GetIconaStatoFattura(vFattura), vDescrizione, vGruppo, "", False)
                    ' Here the messages point at the registration and are also copied into the
                    ' document's own LOG, so the match stays visible with the document.
                    vMsgPadre.Oggetto = vFattura.LinkRegistrazioneContabile
                    LOG.Add(vMsgPadre)
                    vFattura.LOG.Add(vMsgPadre)
                    vFatturaRegistrata = vFattura.LinkRegistrazioneContabile.Fatture.Item(0)
                    vTxt = "N.doc. " & vFatturaRegistrata.Numero & " - " & vFattura.NomeCondominio
                    vTxt &= " (registrazione n.rif " & vFatturaRegistrata.LinkRegistrazioneContabile.Numero & " del " & FormattaData(vFatturaRegistrata.LinkRegistrazioneContabile.Data, eTipoFormatoData.eTFD_Italiano)
                    vTxt &= " esercizio " & vFatturaRegistrata.LinkRegistrazioneContabile.LinkEsercizio.Nome & ")"
                    vMsg = New CMessaggio(Nothing, " - " & vTxt, vGruppo, "", False)
                    vMsg.Oggetto = vFattura.LinkRegistrazioneContabile
                    vFattura.LOG.Add(vMsg)
                    LOG.Add(vMsg)

                Case eFattureTelematiche_Stato.FatturaNonTrovata
                    vGruppo = "Fatture non trovate"
                    vMsgPadre = New CMessaggio(GetIconaStatoFattura(vFattura), vDescrizione, vGruppo, "", False)
                    vMsgPadre.Oggetto = vFattura
                    LOG.Add(vMsgPadre)
                    vTxt = vFattura.NomeCondominio
                    If vFattura.Partner = eFattureTelematiche_Partner.CAF_Pagamenti_F24 Then
                        vTxt = Txt_ConcatenaStringa(vTxt, vPagamentoRA, " - ")
                    End If
                    vMsg = New CMessaggio(Nothing, " - " & vTxt, vGruppo, "", False)
                    vMsg.Oggetto = vFattura
                    LOG.Add(vMsg)

                Case eFattureTelematiche_Stato.SpesaRitenutaAccontoNonTrovata
                    vGruppo = "Spese con R.A. non presenti In archivio"
                    vMsgPadre = New CMessaggio(GetIconaStatoFattura(vFattura), vDescrizione, vGruppo, "", False)
                    vMsgPadre.Oggetto = vFattura
                    LOG.Add(vMsgPadre)
                    vTxt = vFattura.NomeCondominio
                    If vFattura.Partner = eFattureTelematiche_Partner.CAF_Pagamenti_F24 Then
                        vTxt = Txt_ConcatenaStringa(vTxt, vPagamentoRA, " - ")
                    End If
                    vMsg = New CMessaggio(Nothing, " - " & vTxt, vGruppo, "", False)
                    vMsg.Oggetto = vFattura
                    LOG.Add(vMsg)

                Case eFattureTelematiche_Stato.TrovataSpesaSimile
                    vGruppo = "Presenza di registrazione ""simile"""
                    vTxt = vFattura.NomeCondominio
                    ' The parent line is the condominium name and the document description becomes
                    ' the child, the reverse of the other Cases.
                    vMsgPadre = New CMessaggio(GetIconaStatoFattura(vFattura), vTxt, vGruppo, "", False)
                    vMsgPadre.Oggetto = vFattura
                    LOG.Add(vMsgPadre)
                    vMsg = New CMessaggio(Nothing, " - " & vDescrizione, vGruppo, "", False)
                    vMsg.Oggetto = vFattura
                    LOG.Add(vMsg)

                Case eFattureTelematiche_Stato.FatturaIgnorata
                    vGruppo = "Documento impostato come ""da ignorare"""
                    vMsgPadre = New CMessaggio(GetIconaStatoFattura(vFattura), vDescrizione, vGruppo, "", False)
                    vMsgPadre.Oggetto = vFattura
                    LOG.Add(vMsgPadre)
                    vTxt = vFattura.NomeCondominio
                    vTxt = Txt_ConcatenaStringa(vTxt, vFlusso, " - ")
                    vMsg = New CMessaggio(Nothing, " - " & vTxt, vGruppo, "", False)
                    vMsg.Oggetto = vFattura
                    LOG.Add(vMsg)
                    ' The exception is looked up again only to mention it; a document in the
                    ' ignored state with no stored exception simply lacks this line.
                    vEccezione = EsisteEccezioneIgnoraDocumento(vFattura)
                    If AssignedAndSet(vEccezione) Then
                        vMsg = New CMessaggio(Nothing, " - è presente un'eccezione", vGruppo, "", False)
                        vMsg.Oggetto = vEccezione
                        LOG.Add(vMsg)
                    End If

                Case Else
                    If FunzioniEStampeBralaTix.MainController.IsDebugging Then
                        Stop
                    End If
                    vGruppo = "Dato non riconosciuto"
                    vMsgPadre = New CMessaggio(GetIconaStatoFattura(vFattura), vDescrizione, vGruppo, "", False)
                    vMsgPadre.Oggetto = vFattura
                    LOG.Add(vMsgPadre)
                    vTxt = vFattura.NomeCondominio
                    vTxt = Txt_ConcatenaStringa(vTxt, vFlusso, " - ")
                    vMsg = New CMessaggio(Nothing, " - " & vTxt, vGruppo, "", False)
                    vMsg.Oggetto = vFattura
                    LOG.Add(vMsg)
            End Select

            ' Attachments are checked only for documents that can be imported. Missing files are
            ' dropped from the document and turn the parent icon into a warning.
            If vFattura.DatoElaborabile Then
                AggiornaLogAllegato(vMsgPadre, vFattura, vGruppo)
            End If

            ' With the SeparaCondominiInReport option, documents without a group get one per
            ' condominium and fiscal code. SalvaSpeseConsuntive later uses Gruppo as the page
            ' separator of its messages.
            If vFattura.Gruppo = "" AndAlso LinkImpostazioniGlobali.SeparaCondominiInReport Then
                vFattura.Gruppo = vFattura.NomeCondominio & " - C.F. " & vFattura.CodiceFiscaleCondominio
            End If

            ' Any state other than NessunErrore counts as an anomaly, including already registered
            ' and ignored documents.
            If vFattura.Stato <> eFattureTelematiche_Stato.NessunErrore Then
                vAnomalie = True
            End If
        Next

        ' An empty list still produces a message, so LOG is never empty at the check below.
        If FattureDisponibili.Count = 0 Then
            vMsg = New CMessaggio(My.Resources.Lvw_Warning16, "Nessun documento disponibile", vGruppoLog, "", False)
            LOG.Add(vMsg)
        End If

        ' LOG always has entries by this point, so the log form is shown and LOG is then cleared.
        If LOG.Count > 0 Then
            MostraLog(eTipoFrmMessaggio.eTFM_Listview, "REGISTRAZIONE AUTOMATICA", "Dati disponibili per la registrazione", "Dettagli documenti")
            LOG.Clear()
            ' In a debugging session the questions are skipped and True is returned.
            If FunzioniEStampeBralaTix.MainController.IsDebugging Then
                Return True
            End If
            If vAnomalie Then
                vDomanda = "Sono stati trovati errori o anomalie durante la verifica"
                ' Continuing is offered only when at least one document is DatoElaborabile;
                ' otherwise the user is told and False is returned.
                If EsistonoDatiElaborabili(FattureDisponibili) Then
                    vDomanda &= " ma alcuni dati sono stati letti correttamente e possono essere importati, si desidera continuare ugualmente?"
                    If MSMsgBox(vDomanda, , MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then
                        Return False
                    End If
                Else
                    vDomanda &= " e non sono stati trovati dati validi da importare, l'operazione verrà annullata."
                    MSMsgBox(vDomanda, , MsgBoxStyle.Exclamation)
                    Return False
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Assigns a state to each available document with default options: no inverse LIKE rule search
    ''' and no current-account restriction.
    ''' </summary>
    Public Sub AssegnaStatoFatture(pGruppoLog As String)
        Dim vFattura As CFattureTelematiche_Fattura
        'Verifica i dati disponibili
        For Each vFattura In Me.FattureDisponibili
            AssegnaStatoFattura(vFattura, pGruppoLog)
        Next
    End Sub

    ''' <summary>
    ''' Restituisce la collezione degli id_web dei documenti acquisiti da un gestore 
    ''' </summary>
    ''' <param name="pTipoGestore">Ricerca i documenti acquisiti per il gestore indicato (OBBLIGATORIO)</param>
    ''' <param name="pDataI">Ricerca i documenti contabilizzati a partire da questa data</param>
    ''' <param name="pDataF">Ricerca i documenti contabilizzati fino a questa data</param>
    ''' <returns></returns>
    ''' <remarks>Può essere utilizzare per verificare se un documento è già stato inserito tramite uno specifico gestore</remarks>
    Public Function GetIdWebGiàcontabilizzati(ByVal pTipoGestore As eFattureTelematiche_Partner, Optional pDataI As Date = Nothing, Optional pDataF As Date = Nothing) As List(Of String)
        Dim vColl As CPerCollection
        Dim vSqlText As String
        Dim vCont As Integer
        Dim vElem As CIdOggetto


        vColl = New CPerCollection(GetType(CIdOggetto))
        vSqlText = "Select fatture.id_web as Descrizione From"
        vSqlText &= " fatture"
        ' Only the gestore and the optional date bounds filter the invoices. An omitted bound,
        ' being an unset Date, adds no condition.
        vSqlText &= " Where (Gestore = " & CInt(pTipoGestore) & ")"
        If pDataI <> Nothing Then vSqlText &= " and (data >= " & MainDB.SqlDate(pDataI) & ")"
        If pDataF <> Nothing Then vSqlText &= " and (data <= " & MainDB.SqlDate(pDataF) & ")"
        vColl.ListaCondizioni.AggiungiFiltro("", "Id", " In ", "(" & vSqlText & ")")


        ' Rows are loaded directly from the SQL text as CIdOggetto, whose Descrizione receives the
        ' aliased id_web. Each row adds one entry, so repeated web ids appear more than once.
        vColl.CaricaDaQuery(vSqlText, False, MainDB, GetType(CIdOggetto))

        Dim vRis As New List(Of String)
        For vCont = 0 To vColl.Count - 1
            vElem = vColl.Item(vCont)
            vRis.Add(vElem.Descrizione)
        Next
        Return vRis

    End Function

    ''' <summary>
    ''' Delegates the lookup by partner, web id and document year to the shared rendiconto search.
    ''' </summary>
    Public Function GetFatturaInRendiconto(pTipoGestore As eFattureTelematiche_Partner, pIdWeb As String, pAnnoDocumento As Integer) As CFattura
        Return FunzioniEStampeBralaTix.FATTURA_EsisteInRendiconto(pTipoGestore, pIdWeb, pAnnoDocumento)
    End Function
    ''' <summary>
    ''' Searches registered invoices by the document's supplier, date, type and condominium fiscal
    ''' code. With a document number, the match is on the number; when allowed, it falls back to a
    ''' search by total that also receives the number. Without a number, the total is used from the
    ''' start.
    ''' </summary>
    Public Function GetFatturaInRendiconto(ByRef pFattura As CFattureTelematiche_Fattura, Optional pCercaAncheSenzaNumero As Boolean = False) As CFattura
        Dim vRis As CFattura
        If pFattura.NumeroDocumento <> "" Then
            vRis = FunzioniEStampeBralaTix.FATTURA_EsisteInRendiconto(pFattura.LinkFornitore.LinkAnagrafica, pFattura.DataDocumento, pFattura.LinkTipoDocumento, pFattura.NumeroDocumento, 0, pFattura.CodiceFiscaleCondominio, False)
            If vRis Is Nothing Then
                If pCercaAncheSenzaNumero Then
                    vRis = FunzioniEStampeBralaTix.FATTURA_EsisteInRendiconto(pFattura.LinkFornitore.LinkAnagrafica, pFattura.DataDocumento, pFattura.LinkTipoDocumento, "", pFattura.ImportoTotale, pFattura.CodiceFiscaleCondominio, True, pFattura.NumeroDocumento)
                End If
            End If
        Else
            vRis = FunzioniEStampeBralaTix.FATTURA_EsisteInRendiconto(pFattura.LinkFornitore.LinkAnagrafica, pFattura.DataDocumento, pFattura.LinkTipoDocumento, "", pFattura.ImportoTotale, pFattura.CodiceFiscaleCondominio, False)
        End If
        Return vRis
    End Function
    ''' <summary>
    ''' Classifies one document still in state NessunErrore against the archive; documents in any
    ''' other state are left untouched. It first looks for a registered invoice and sets
    ''' FatturaGiàRegistrata or FatturaForseGiàRegistrata. Otherwise it resolves the condominium by
    ''' fiscal code and, for partners other than CAF_Pagamenti_F24 and Documenti_Postali, finds a
    ''' partition rule and pre-applies it. The last two parameters go straight to the rule search.
    ''' </summary>
    Public Sub AssegnaStatoFattura(ByRef pFattura As CFattureTelematiche_Fattura, pGruppoLog As String, Optional pTrovaRegolaAncheConLikeInverso As Boolean = False, Optional pSoloEserciziConQuestoCC As CContoCorrente = Nothing)
        Dim vFattura As CFattura
        Dim vRegRipartizione As CRegolaDiRipartizione
        Dim vCatalogo As CCatalogo
        Dim vColl As CPerCollection
        Dim vDaVerificare As CPerCollection
        Dim vReg As CRegistrazioneContabile
        Dim vMsg As CMessaggio
        Dim vTxt As String
        Dim vGruppoLog As String
        If pFattura.Stato = eFattureTelematiche_Stato.NessunErrore Then
            'verifica che non sia già registrata. Questa verifica vale solo per la Multidialogo (e non si può fare per F24 perché sono fatture cumulative)

            vFattura = GetFatturaInRendiconto(pFattura, LinkImpostazioniDownload.AbilitaAssociazioneFattureNumeroSimile)
            ' The AbilitaAssociazioneFattureNumeroSimile option of the download settings decides
            ' whether a number mismatch may still match by total.
            If AssignedAndSet(vFattura) Then
                ' A match with the same number is a sure registration. A match found through the
                ' by-total fallback carries a different number and is only flagged as possible.
                ' Example: document 15 against archive invoice 15 gives already registered;
                ' against archive invoice 15/A it gives possibly registered.
                If vFattura.Numero = pFattura.NumeroDocumento Then
                    pFattura.Stato = eFattureTelematiche_Stato.FatturaGiàRegistrata
                Else
                    pFattura.Stato = eFattureTelematiche_Stato.FatturaForseGiàRegistrata
                End If
                pFattura.LinkFatturaRendiconto = vFattura
                ' The condominium is taken from the matched registration's fiscal year, overriding
                ' anything the download set.
                pFattura.LinkCondominio = vFattura.LinkRegistrazioneContabile.LinkEsercizio.LinkCondominio
                pFattura.LinkRegistrazioneContabile = vFattura.LinkRegistrazioneContabile
                If pFattura.NumeroDocumento = "" Then
                    'Evita la riassegnazione dei valori nella prima fase dell'elaborazione
                    pFattura.NumeroDocumento = vFattura.Numero
                End If

                ' Other partners copy the registered data back into the document, while the
                ' CAF_Pagamenti_F24 partner keeps its own payment data.
                If Partner <> eFattureTelematiche_Partner.CAF_Pagamenti_F24 Then
                    pFattura.ImportaDaRendiconto(pFattura.LinkRegistrazioneContabile, False)
                End If
            Else
                ' The condominium lookup runs only when the download did not link one; fiscal
                ' codes are compared case-insensitively.
                If Not AssignedAndSet(pFattura.LinkCondominio) Then
                    vColl = New CPerCollection(GetType(CCondominio))
                    vColl.ListaCondizioni.AggiungiFiltro("", MainDB.SqlLower & "(CF)", " = ", LCase(MainDB.SqlString(pFattura.CodiceFiscaleCondominio)))
                    vColl.Carica(True)
                    If vColl.Count = 1 Then
                        '18/03/2019 La fattuarzione elettronica può contenere anche bollettini dell'acqua a nome del gestore stesso
                        pFattura.LinkCondominio = vColl.Item(0)
                    ElseIf vColl.Count > 1 Then
                        'trovati più condomini con lo stesso CF
                        pFattura.Stato = eFattureTelematiche_Stato.CondominioDuplicato
                    Else
                        ' With no CF match, the same value is tried against the PIVA column. Here
                        ' more than one match is also reported as not found, unlike in the CF
                        ' search.
                        vColl = New CPerCollection(GetType(CCondominio))
                        vColl.ListaCondizioni.AggiungiFiltro("", MainDB.SqlLower & "(PIVA)", " = ", LCase(MainDB.SqlString(pFattura.CodiceFiscaleCondominio)))
                        vColl.Carica(True)
                        If vColl.Count = 1 Then
                            'Questa verifica serve per le Registrazioni campione di GeCo dove non è previsto un CF
                            pFattura.LinkCondominio = vColl.Item(0)
                        Else
                            pFattura.Stato = eFattureTelematiche_Stato.CondominioNonTrovato
                        End If
                    End If
                End If
                ' The duplicate and not-found outcomes leave LinkCondominio empty, so those
                ' documents skip the rule search.
                If AssignedAndSet(pFattura.LinkCondominio) Then

                    'Verifica se la fattura è già inserita in elenco
                    If Partner = eFattureTelematiche_Partner.CAF_Pagamenti_F24 Then
                        'Non c'è l'elenco delle fatture
                        pFattura.Stato = eFattureTelematiche_Stato.FatturaNonTrovata
                    ElseIf Partner <> eFattureTelematiche_Partner.Documenti_Postali Then
                        'Verifica se ho la regola per l'elaborazione
                        If ((pFattura.CodiceFlusso = "") Or (pFattura.CodiceFlusso = GetDicituraCodiceFlussoNonValido)) AndAlso (LinkImpostazioniGlobali.SelezionaRegolaAncheaDaPIVAoCF = True) Then
                            'Se la presentazione non porta un codice flusso riesce comunque a trovare la regola per flusso usando il CF coe flusso
                            vCatalogo = FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("TipoCodiceFlussoFattureTelematiche").TrovaIlPrimoDalValoreDelCampo("Valore", "PIVACF")
                            'Se non trova un codice flusso usa il CF ma non la PIVA
                            If pFattura.LinkFornitore.CodiceFiscale <> "" Then
                                ' The fiscal code is preferred; the VAT number is used only when
                                ' the supplier has no fiscal code.
                                pFattura.AggiungiCodiceFlusso(vCatalogo, pFattura.LinkFornitore.CodiceFiscale)
                            ElseIf pFattura.LinkFornitore.PartitaIVA <> "" Then
                                pFattura.AggiungiCodiceFlusso(vCatalogo, pFattura.LinkFornitore.PartitaIVA)
                            End If
                        End If

                        ' Without a code, every available flow code is offered to the rule search;
                        ' with a code, only that one is.
                        If pFattura.CodiceFlusso = "" Then
                            vRegRipartizione = FunzioniEStampeBralaTix.REGOLARIPARTIZIONE_Trova(pFattura.LinkCondominio, pFattura.CodiciFlussoDisponibili, pFattura.LinkEsercizio, , pTrovaRegolaAncheConLikeInverso, pFattura.DataDocumento, pSoloEserciziConQuestoCC)
                        Else
                            vRegRipartizione = FunzioniEStampeBralaTix.REGOLARIPARTIZIONE_Trova(pFattura.LinkCondominio, pFattura.CodiceFlusso, pFattura.LinkEsercizio, , pTrovaRegolaAncheConLikeInverso, pFattura.DataDocumento, pSoloEserciziConQuestoCC)
                        End If
                        ' RegolaNonTrovata can still be replaced below by TrovataSpesaSimile for
                        ' Registrazioni_Manuali.
                        If Not AssignedAndSet(vRegRipartizione) Then
                            'Codice flusso errato oppure non ci sono regole!
                            If Not AssignedAndSet(vRegRipartizione) Then
                                pFattura.Stato = eFattureTelematiche_Stato.RegolaNonTrovata
                            End If
                        End If

                        If AssignedAndSet(vRegRipartizione) Then
                            pFattura.LinkEsercizio = vRegRipartizione.LinkEsercizio 'l'esercizio serve a capire chi sono i condomini e magari a gestire documenti vecchi
                            If pFattura.CodiceFlusso = "" Then
                                'Se cerco la regola per PIVACF setto il record associato alla regola di ripartizione
                                pFattura.CodiceFlusso = vRegRipartizione.CodiceFlusso
                                'Imposta la regola di ripartizione per poter ripartire la spesa rispettando la regola che poi verrà usata in automatico
                            End If
                            ' The rule is applied to the net amount so that the distribution is
                            ' ready before selection. Forcing the unmodified state keeps this
                            ' pre-computed distribution from counting as a pending change.
                            pFattura.LinkDistribuzioneSpesa_Condominiale.Importo = pFattura.ImportoNetto
                            pFattura.LinkDistribuzioneSpesa_Condominiale.LinkRegolaScelta = vRegRipartizione
                            pFattura.LinkDistribuzioneSpesa_Condominiale.ApplicaRegola(Nothing)
                            pFattura.LinkDistribuzioneSpesa_Condominiale.ForzaStato(PerState.psNoModificato)
                        ElseIf pFattura.CodiceFlusso = "" AndAlso pFattura.CodiciFlussoDisponibili.Count = 1 Then
                            'al condominio è sempre associato un solo flusso, il sistema lo riconos e lo inserisce (non metto l'elemento in stato non modificato perché mi servirebbe per memorizzare comunque il codice)
                            pFattura.CodiceFlusso = CType(pFattura.CodiciFlussoDisponibili.Item(0), CFattureTelematiche_CodiceFlusso).Valore
                        End If

                        ' Registrazioni_Manuali documents are compared with registrations on the
                        ' same date that have the same description or the same total. Any hit sets
                        ' the state to TrovataSpesaSimile, which CreaImpostazioneDaFattura turns
                        ' into an unselected row.
                        If Partner = eFattureTelematiche_Partner.Registrazioni_Manuali Then
                            vDaVerificare = GeteRegistrazioniSimili(pFattura.LinkCondominio, pFattura.LinkEsercizio, pFattura.DataDocumento, pFattura.Descrizione, pFattura.ImportoTotale)
                            If vDaVerificare.Count > 0 Then
                                pFattura.Stato = eFattureTelematiche_Stato.TrovataSpesaSimile
                                vGruppoLog = pGruppoLog
                                If vGruppoLog = "" Then
                                    vGruppoLog = "Movimenti ""simili"""
                                End If
                                ' The header is added only when the document's log has no lines
                                ' yet.
                                If pFattura.LOG.Count = 0 Then
                                    vMsg = New CMessaggio(My.Resources.Lvw_Warning16, "Presenza di registrazioni ""simili""", vGruppoLog)
                                    pFattura.LOG.Add(vMsg)
                                End If
                                For Each vReg In vDaVerificare
                                    vTxt = vReg.SysDescrizioneLunga
                                    vMsg = New CMessaggio(Nothing, vTxt, vGruppoLog)
                                    vMsg.Oggetto = vReg
                                    pFattura.LOG.Add(vMsg)
                                Next
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

#End Region

#Region "Importazione fatture"
    ''' <summary>
    ''' Creates the accounting expense for each ready document in FattureDaElaborare, logging
    ''' failures and carrying on. With pSalva set, it then saves through SalvaSpeseConsuntive and
    ''' reloads the registrations of the documents still in the list. The result is False if any
    ''' creation or save failed.
    ''' </summary>
    Private Function CreaSpeseConsuntive(ByRef pDocumentiElaborati As List(Of CFattureTelematiche_Fattura), Optional pSalva As Boolean = True) As Boolean
        Dim vFattura As CFattureTelematiche_Fattura
        Dim vRis As Boolean = True
        For Each vFattura In Me.FattureDaElaborare
            If vFattura.Stato = eFattureTelematiche_Stato.NessunErrore Then
                ' A document that already has a registration is skipped, unless it comes from
                ' Fatturazione_Elettronica, whose expense is always rebuilt.
                If Not AssignedAndSet(vFattura.LinkRegistrazioneContabile) OrElse vFattura.Partner = eFattureTelematiche_Partner.Fatturazione_Elettronica Then
                    'verifica se è una fattura flusso MULTIDIALOGO o Documenti postali.
                    If Not vFattura.CreaSpesaConsuntiva Then
                        Dim vMsg As CMessaggio
                        vMsg = New CMessaggio(My.Resources.Lvw_Warning16)
                        vMsg.Gruppo = "Errore nella creazione delle registrazioni contabili"
                        vMsg.Testo = vFattura.NomeCondominio & " - codice " & vFattura.CodiceFlusso & " - " & vFattura.Descrizione
                        vMsg.SeparatorePagina = vFattura.Gruppo
                        LOG.Add(vMsg)
                        ' The failure is logged under a fixed group, and the loop continues with
                        ' the next document.
                        vRis = False
                    End If
                End If
            End If
        Next

        If pSalva Then
            ' The save runs whatever the creation result was, and And combines both outcomes.
            vRis = SalvaSpeseConsuntive(pDocumentiElaborati) And vRis
            For Each vFattura In Me.FattureDaElaborare
                ' SalvaSpeseConsuntive has already removed the saved documents from
                ' FattureDaElaborare, so this loop touches only unsaved ones whose registrations
                ' still carry changes. It reloads them and their attachments from the database and
                ' clears Ignora.
                If vFattura.LinkRegistrazioneContabile.State <> PerState.psNoModificato Then
                    vFattura.LinkRegistrazioneContabile.Ricarica(TipoCaricamentoFigli.Immediato)  'Aggiunto per velocizzare il processo di creazione delle spese consuntive con un elevato numero di fatture
                    vFattura.LinkRegistrazioneContabile.Allegati.Ricarica(Nothing, True)      'Ricarica gli allegati (per verificare la presenza dell'allegato automatico
                    vFattura.LinkRegistrazioneContabile.Ignora = False
                    'Non esegue la Ripartizione della spesa automatica perché già fatta in precedenza
                End If
            Next
        Else
            Return vRis
        End If
        Return vRis
    End Function
    ''' <summary>
    ''' Persists the registration of every ready document in FattureDaElaborare and reports each one
    ''' in LOG under a per-document heading. CAF_Pagamenti_F24 documents go through SalvaSpesaConRA
    ''' only. Other documents get suggested numbers, a valid-details check, a duplicate check, the
    ''' save and, when they carry a withholding amount, the withholding registration. Saved
    ''' documents are appended to pDocumentiElaborati and finally removed from FattureDaElaborare;
    ''' the result is False if any document failed.
    ''' </summary>
    Private Function SalvaSpeseConsuntive(ByRef pDocumentiElaborati As List(Of CFattureTelematiche_Fattura)) As Boolean
        Dim vFatt As CFattureTelematiche_Fattura
        Dim vReg As CRegistrazioneContabile
        Dim vRis As Boolean = True
        Dim vMsgPadre As CMessaggio
        Dim vMsg As CMessaggio
        Dim vTxtDescrizione As String
        Dim vTxtDettaglio As String
        Dim vPagamento As CRegistrazioneContabile_Pagamento
        Dim vFattura As CFattura
        Dim vTxt As String
        Dim vIndex As Integer
        Dim vCount As Integer
        Dim vDettagliVuoti As Boolean
        Dim vFatturaTrovata As CFattura = Nothing
        Dim vCartellaLavoro As String = "" : FunzioniEStampeBralaTix.CartellaCondivisa_GetPercorso(False, vCartellaLavoro)
        'Salva i documenti (a breve verranno tmeporaneamente salvati nella nuova cartella 
        Dim vProgressoOperazione As CProgressoOperazione = Nothing
        vFatturaTrovata = Nothing
        vCount = Me.FattureDaElaborare.Count
        ' A progress window appears only above ten documents and is updated once per document,
        ' skipped ones included.
        If vCount > 10 Then
            vProgressoOperazione = New CProgressoOperazione
            vProgressoOperazione.Inizializza(True, 0, vCount, 3)
        End If
        vIndex = 0

        For Each vFatt In Me.FattureDaElaborare
            vIndex += 1
            If vFatt.Stato = eFattureTelematiche_Stato.NessunErrore Then
                vReg = vFatt.LinkRegistrazioneContabile
                ' Documents with no registration, or whose registration is marked Ignora, are
                ' skipped without a log line.
                If Assigned(vReg) AndAlso (Not vReg.Ignora) Then
                    ' Heading format: condominium code and name, then the supplier, then " -
                    ' flusso " and the flow code. Every line about this document uses the heading
                    ' as its group.
                    vTxtDescrizione = vReg.LinkEsercizio.LinkCondominio.Codice & " - " & vReg.LinkEsercizio.LinkCondominio.Nome
                    vTxtDescrizione = Txt_ConcatenaStringa(vTxtDescrizione, vFatt.LinkFornitore.RagioneSociale)
                    vTxtDescrizione = Txt_ConcatenaStringa(vTxtDescrizione, vFatt.CodiceFlusso, " - flusso ")
                    ' The amount shown is the payments total for CAF_Pagamenti_F24 documents and
                    ' the document total otherwise.
                    If vFatt.Partner = eFattureTelematiche_Partner.CAF_Pagamenti_F24 Then
                        vTxtDettaglio = FormattaValuta(vFatt.GetImportoPagamenti, True, 0, " ")
                    Else
                        vTxtDettaglio = FormattaValuta(vFatt.ImportoTotale, True, 0, " ")
                    End If

                    vTxtDettaglio &= " - " & vFatt.GetDescrizioneRiferimento(False)

                    'Memorizza le fatture/spesa
                    If vFatt.Partner = eFattureTelematiche_Partner.CAF_Pagamenti_F24 Then
                        vMsgPadre = New CMessaggio(Nothing, vTxtDettaglio, vTxtDescrizione)
                        vMsgPadre.SeparatorePagina = vFatt.Gruppo
                        'Crea la registrazione con le spese ed i pagamenti
                        LOG.Add(vMsgPadre)
                        ' For CAF_Pagamenti_F24, only the withholding part and its payments are
                        ' created and saved on the document's registration.
                        If Not SalvaSpesaConRA(vFatt, vFatt.LinkRegistrazioneContabile, vTxtDescrizione) Then
                            vMsgPadre.Icona = My.Resources.Lvw_Errore16
                            vRis = False
                        Else
                            vMsgPadre.Icona = My.Resources.Lvw_Ok16
                            If pDocumentiElaborati IsNot Nothing Then
                                pDocumentiElaborati.Add(vFatt)  'per segnalare documenti che possono essere "nascosti allo stato iniziale"
                            End If
                        End If
                    Else
                        vMsgPadre = New CMessaggio(Nothing, vTxtDettaglio, vTxtDescrizione)
                        vMsgPadre.SeparatorePagina = vFatt.Gruppo
                        LOG.Add(vMsgPadre)

                        'Setta il numero di spesa (se non già fatto)
                        If vReg.Id = 0 Then
                            ' New registrations (Id 0) get a suggested number before saving, and
                            ' new payments get one in the loop below.
                            vReg.DoSuggerisciNumeroRegistrazione(vReg.getCampo("Numero"))
                        End If

                        For Each vPagamento In vReg.Pagamenti
                            If vPagamento.Id = 0 Then
                                vPagamento.DoSuggerisciNumeroPagamento(vPagamento.getCampo("Numero_Pagamento"))
                            End If
                        Next


                        vFattura = Nothing
                        ' The first invoice of the registration, used only to print its type on
                        ' success.
                        If vReg.Fatture.Count > 0 Then
                            vFattura = vReg.Fatture.Item(0)
                        End If

                        vTxt = vReg.Descrizione
                        vReg.Descrizione = "dsfsdfsd"
                        vReg.Descrizione = vTxt

                        ' A registration with no valid detail line is not saved and counts as a
                        ' failure.
                        If vReg.Dettagli.Validi(True).Count = 0 Then
                            'non c'è un sottocapitolo o un addebito diretto, quindi non registra
                            vRis = False
                            vMsgPadre.Icona = My.Resources.Lvw_Errore16
                            vMsg = New CMessaggio(Nothing, " - nessun sottocapitolo o nominativo a cui addebitare questa registrazione", vTxtDescrizione)
                            vMsg.SeparatorePagina = vFatt.Gruppo
                            LOG.Add(vMsg)
                        Else
                            vDettagliVuoti = False
                            'Crea il dettaglio della spesa per la RITENUTA di ACCONTO SI CREA IN AUTOMATICO
                            If Not AssignedAndSet(vFatt.LinkRegistrazioneContabile) Then
                                If vFatt.ImportoRitenutaAcconto <> 0 Then
                                    'Nelle importazioni da Italia Power, se c'è la ritenuta la crea
                                    vDettagliVuoti = Not vReg.ValidazioneCreaRegistrazioneRitenuta(False, eTipoRitenutaAcconto.eTRA_Ritenuta, LOG, vTxtDescrizione, False)
                                End If
                            End If
                            ' The duplicate check runs right before saving, so a document
                            ' registered in the meantime is caught. It is then reported with the
                            ' registration found and marked FatturaForseGiàRegistrata instead of
                            ' being saved.
                            If vFatt.IsDocumentoGiàPresente(False, vFatturaTrovata) Then
                                vRis = False
                                vMsgPadre.Icona = My.Resources.Lvw_WarningRed16
                                vTxt = " - fattura già presente in archivio"
                                vTxt &= " (" & vFatturaTrovata.LinkRegistrazioneContabile.LinkEsercizio.Nome & " - n. rif. " & vFatturaTrovata.LinkRegistrazioneContabile.Numero
                                vTxt &= ") " & vbCrLf
                                vTxt &= "   - potrebbe essere stata appena registrata da un altro utente su un altro PC" & vbCrLf
                                vTxt &= "   - potrebbe essere stata scaricata da diversi servizi di fornitura documenti (documento ricevuto più volte)"
                                vMsg = New CMessaggio(Nothing, vTxt, vTxtDescrizione)
                                vMsg.SeparatorePagina = vFatt.Gruppo
                                vMsg.Oggetto = vFatturaTrovata.LinkRegistrazioneContabile
                                FunzioniEStampeBralaTix.LOG_AggiungiMessaggio(LOG, vMsg, , , -1)

                                vFatt.Stato = eFattureTelematiche_Stato.FatturaForseGiàRegistrata
                            ElseIf vDettagliVuoti OrElse vReg.Persisti(True, True, False) <> 0 Then
                                vRis = False
                                vMsgPadre.Icona = My.Resources.Lvw_Errore16
                                vMsg = New CMessaggio(Nothing, " - errore nella memorizzazione della spesa", vTxtDescrizione)
                                vMsg.SeparatorePagina = vFatt.Gruppo
                                LOG.Add(vMsg)
                            Else
                                If pDocumentiElaborati IsNot Nothing Then
                                    pDocumentiElaborati.Add(vFatt)  'per segnalare documenti che possono essere "nascosti allo stato iniziale"
                                End If

                                vMsgPadre.Icona = My.Resources.Lvw_Ok16
                                vMsgPadre.Oggetto = vReg

                                vTxt = " -"
                                If Not vFattura Is Nothing Then
                                    vTxt &= " " & vFattura.LinkTipoFattura.DescrizioneBreve.ToUpper
                                End If
                                ' The confirmation includes the registration date only when the
                                ' installer's studio record has this flag set.
                                If FunzioniEStampeBralaTix.MainInstaller.AnagraficaStudio.IsFentatix Then
                                    vTxt = Txt_ConcatenaStringa(vTxt, "memorizzata in " & vReg.LinkEsercizio.NomeEsteso & " - rif. spesa " & vReg.Numero & " del " & FormattaData(vReg.Data, eTipoFormatoData.eTFD_Italiano), " ")
                                Else
                                    vTxt = Txt_ConcatenaStringa(vTxt, "memorizzata in " & vReg.LinkEsercizio.NomeEsteso & " - rif. spesa " & vReg.Numero, " ")
                                End If
                                vMsg = New CMessaggio(Nothing, vTxt, vTxtDescrizione)
                                vMsg.Oggetto = vReg
                                vMsg.SeparatorePagina = vFatt.Gruppo

                                LOG.Add(vMsg)

                                'Salva la spesa con la relativa RITENUTA
                                If vFatt.ImportoRitenutaAcconto <> 0 Then
                                    ' The withholding registration is saved after the main one. A
                                    ' failure there turns the heading into an error even though
                                    ' the main expense is stored.
                                    If SalvaSpesaConRA(vFatt, vReg, vTxtDescrizione) Then
                                        vMsgPadre.Icona = My.Resources.Lvw_Ok16
                                    Else
                                        vMsgPadre.Icona = My.Resources.Lvw_Errore16
                                        vRis = False
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            If vProgressoOperazione IsNot Nothing Then
                vProgressoOperazione.Aggiorna(vIndex, "Memorizzazione dati", "Operazione " & vIndex & " di " & vCount)
            End If
        Next
        If vProgressoOperazione IsNot Nothing Then
            vProgressoOperazione.Termina()
        End If

        ' Saved documents are removed only after the loop, because removing from
        ' FattureDaElaborare inside the For Each above would break the enumeration. Any document
        ' the caller had already placed in pDocumentiElaborati is removed too.
        If pDocumentiElaborati.Count > 0 Then
            For Each vFatt In pDocumentiElaborati
                'Un documento con la stessa data ed importo del "realmente salvato sul server" originale è nello stesso gruppo
                Me.FattureDaElaborare.Remove(vFatt)
            Next
        End If
        Return vRis
    End Function

    ''' <summary>
    ''' Creates or updates the withholding registration attached to pRegistrazioneConFattura and
    ''' saves it when it changed. For CAF_Pagamenti_F24 documents, one payment is added to it for
    ''' each downloaded payment. Returns False only when the save fails, logging under pGruppoLog.
    ''' </summary>
    Private Function SalvaSpesaConRA(ByRef pFattura As CFattureTelematiche_Fattura, ByRef pRegistrazioneConFattura As CRegistrazioneContabile, pGruppoLog As String) As Boolean
        Dim vRegRA As CRegistrazioneContabile
        Dim vMsg As CMessaggio
        Dim vPagamento As CRegistrazioneContabile_Pagamento = Nothing
        Dim vTxt As String

        vRegRA = pRegistrazioneConFattura.GetRegistrazioneConRitenutaAcconto(eTipoRitenutaAcconto.eTRA_Ritenuta)
        If Not AssignedAndSet(vRegRA) Then
            ' A new withholding registration is initialised with the document's withholding amount
            ' and the main registration's date, and gets a suggested number when it has none.
            vRegRA = pRegistrazioneConFattura.InizializzaRegistrazioneConRitenutaAcconto(Nothing, eTipoRitenutaAcconto.eTRA_Ritenuta, CDbl(pFattura.ImportoRitenutaAcconto), pRegistrazioneConFattura.Data, "", Nothing)
            If vRegRA.Numero = 0 Then
                vRegRA.DoSuggerisciNumeroRegistrazione(vRegRA.getCampo("Numero"))
            End If
        ElseIf pFattura.Partner <> eFattureTelematiche_Partner.CAF_Pagamenti_F24 Then
            ' An existing one is re-initialised with the current amount, except for
            ' CAF_Pagamenti_F24, where it is kept as found and only receives payments.
            pRegistrazioneConFattura.InizializzaRegistrazioneConRitenutaAcconto(Nothing, eTipoRitenutaAcconto.eTRA_Ritenuta, CDbl(pFattura.ImportoRitenutaAcconto), pRegistrazioneConFattura.Data, "", vRegRA)
        End If

        If pFattura.Partner = eFattureTelematiche_Partner.CAF_Pagamenti_F24 Then
            'Crea i pagamenti della ritenuta
            Dim vDettaglioF24 As CFattureTelematiche_CAF_PagamentiF24_Dettaglio = pFattura.LinkOggettoSpecifico
            ' Each downloaded payment becomes a new payment on the withholding registration, with
            ' month and year taken from the F24 detail and the fiscal year from the payment's
            ' account. The document's LinkOggettoSpecifico must be an F24 detail object.
            For Each vPagamentoF24 As CFattureTelematiche_Pagamento In pFattura.Pagamenti
                vPagamento = New CRegistrazioneContabile_Pagamento
                vPagamento.LinkRegistrazioneContabile = vRegRA
                vPagamento.InizializzaDaRegistrazioneContabile(Nothing, Nothing, Nothing, Nothing, Nothing, -999999)
                vPagamento.MeseRiferimento = vDettaglioF24.MeseRiferimento
                vPagamento.AnnoRitAcc = vDettaglioF24.AnnoRiferimento
                vPagamento.LinkEsercizio = vPagamentoF24.LinkContoEsercizio.LinkEsercizio
                vPagamento.LinkContoEsercizio = vPagamentoF24.LinkContoEsercizio
                vPagamento.Data = vPagamentoF24.Data
                vPagamento.Valuta = vPagamentoF24.Data
                vPagamento.Importo = vPagamentoF24.Importo
                vRegRA.Pagamenti.AggiungiNuovo(vPagamento)
                ' An unmodified parent is raised to details-modified, so the save below includes
                ' the new payments.
                If vRegRA.State = PerState.psNoModificato Then
                    vRegRA.SetState(PerState.psDettagliModificati)
                End If
            Next
        End If

        ' Nothing is saved or logged when the withholding registration did not change.
        If vRegRA.State <> PerState.psNoModificato Then
            If vRegRA.Persisti(True, True, False) <> 0 Then
                vMsg = New CMessaggio(Nothing, " - errore nella memorizzazione della spesa con la R.A.", pGruppoLog, "", False)
                vMsg.SeparatorePagina = pFattura.Gruppo
                LOG.Add(vMsg)
                Return False
            End If
            vMsg = New CMessaggio(Nothing, " - R.A. memorizzata in " & vRegRA.LinkEsercizio.NomeEsteso & " - rif. spesa " & vRegRA.Numero, pGruppoLog, "", False)
            vMsg.Oggetto = vRegRA
            vMsg.SeparatorePagina = pFattura.Gruppo
            LOG.Add(vMsg)

            ' vPagamento holds the last payment created, so only that one is reported. The
            ' fiscal-year note appears when its account belongs to a different year than the
            ' withholding registration.
            If AssignedAndSet(vPagamento) Then
                vTxt = " - Pagamento effettuato il " & FormattaData(vPagamento.Data, eTipoFormatoData.eTFD_Italiano)
                If vPagamento.LinkContoEsercizio.LinkEsercizio.Id <> vRegRA.LinkEsercizio.Id Then
                    vTxt &= " - competenza movimento " & vPagamento.LinkContoEsercizio.LinkContoCondominio.LinkConto.LinkFiliale.LinkBanca.LinkTipo.Descrizione.ToLower & ": esercizio " & vPagamento.LinkContoEsercizio.LinkEsercizio.Nome
                End If
                vMsg = New CMessaggio(Nothing, vTxt, pGruppoLog, "", False)
                vMsg.SeparatorePagina = pFattura.Gruppo
                LOG.Add(vMsg)
            End If
        End If
        Return True
    End Function
#End Region

#Region "Funzioni di supporto"

    ''' <summary>
    ''' True as soon as one document is DatoElaborabile; an empty collection gives False.
    ''' </summary>
    Public Function EsistonoDatiElaborabili(ByRef pFatture As CPerCollection) As Boolean
        Dim vFattura As CFattureTelematiche_Fattura
        For Each vFattura In pFatture
            If vFattura.DatoElaborabile Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function GetCartellaSalvaAllegatiFlusso(pFornitore As CAnagrafica, pData As Date, pMessaggioAggiuntivo As String, Optional ByRef pMessaggioRestituito As String = "") As String
        Dim vRis As String = ""
        Dim vCartellaCondivisa As String = "" : Dim vRichiediPercorsoSeNonImpostata As Boolean = False
        vRichiediPercorsoSeNonImpostata = False
        vCartellaCondivisa = FunzioniEStampeBralaTix.CartellaCondivisa_GetPercorso(vRichiediPercorsoSeNonImpostata, vCartellaCondivisa)

        Try
            vRis = vCartellaCondivisa & "\Fornitori"
            'cartella fornitore
            If Not My.Computer.FileSystem.DirectoryExists(vRis) Then
                My.Computer.FileSystem.CreateDirectory(vRis)
            End If
            ' FILE_FixName makes the supplier's company name usable as a folder name, so documents
            ' of one supplier and year share a folder.
            vRis &= "\" & FILE_FixName(pFornitore.RagioneSociale)
            If Not My.Computer.FileSystem.DirectoryExists(vRis) Then
                My.Computer.FileSystem.CreateDirectory(vRis)
            End If
            vRis &= "\" & pData.Year
            If Not My.Computer.FileSystem.DirectoryExists(vRis) Then
                My.Computer.FileSystem.CreateDirectory(vRis)
            End If
            Return vRis
        Catch ex As Exception
            pMessaggioRestituito = ex.Message
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Al messaggio padre associa i vari allegati
    ''' </summary>
    ''' <param name="pMessaggioPadre"></param>
    ''' <param name="pFattura"></param>
    ''' <remarks></remarks>
    Public Sub AggiornaLogAllegato(ByVal pMessaggioPadre As CMessaggio, ByRef pFattura As CFattureTelematiche_Fattura, pGruppoLog As String)
        Dim vMsg As CMessaggio
        Dim vPercorso As String
        Dim vFattTelemAll As CFattureTelematiche_Allegato
        ' Walks the attachments backwards because missing ones are removed by index. Example: with
        ' a valid file at 0 and a missing one at 1, index 1 is removed first and index 0 still
        ' refers to the valid file.
        For vIndex As Integer = pFattura.Allegati.Count - 1 To 0 Step -1
            vFattTelemAll = CType(pFattura.Allegati.Item(vIndex), CFattureTelematiche_Allegato)
            vPercorso = My.Computer.FileSystem.GetName(vFattTelemAll.Percorso)
            vMsg = New CMessaggio(Nothing, , pGruppoLog)
            vMsg.Oggetto = pFattura
            '16/01/2018 Aggiunto controllo sulle dimensioni del file (non deve essere vuoto)
            If FunzioniEStampeBralaTix.FILE_EsisteNonVuoto(vFattTelemAll.Percorso) Then
                vMsg.Testo = " - verrà allegato il file " & vPercorso
            Else
                ' A missing or empty file turns the parent message into a warning and is dropped
                ' from the document's attachments.
                pMessaggioPadre.Icona = My.Resources.Lvw_Warning16
                vMsg.Testo = " - impossibile trovare il documento (FT/NC/ecc.) da allegare automaticamente: " & vPercorso
                pFattura.Allegati.RemoveAt(vIndex)
            End If
            LOG.Add(vMsg)
        Next
    End Sub

    ''' <summary>
    ''' Shows LOG in a message form only when it has entries, passing the title both as window title
    ''' and as heading. LOG is not cleared here.
    ''' </summary>
    Public Sub MostraLog(ByVal pTipoVisualizzazione As eTipoFrmMessaggio, ByVal pTitolo As String, ByVal pSottotitolo As String, ByVal pDescrizione As String, Optional pMDIParent As Form = Nothing)
        If LOG.Count > 0 Then
            Dim vFrmMsg As New frmMessaggio()
            vFrmMsg.Carica(pTipoVisualizzazione, LOG, pTitolo, pTitolo, pSottotitolo, pDescrizione, pMDIParent)
        End If
    End Sub

    ''' <summary>
    ''' Returns the per-partner, per-user work folder &lt;application path&gt;\Fatture
    ''' telematiche\&lt;GetRiferimentoGestore&gt;\&lt;user name&gt;, creating it when missing. On
    ''' failure it logs, shows a critical message box and returns an empty string.
    ''' </summary>
    Public Function GetCartellaLavoro(Optional pGruppoLog As String = "") As String
        Dim vRis As String
        Dim vGruppoLog As String = pGruppoLog
        Dim vMsg As CMessaggio
        Dim vPercorso As String

        If vGruppoLog = "" Then
            vGruppoLog = GetRiferimentoGestore() & " - verifica cartella lavoro"
        End If

        'Crea la cartella dedicata per i file e gli allegati delle fatture
        vPercorso = MainInstaller.Applicazione_GetPath & "\Fatture telematiche\" & GetRiferimentoGestore() & "\" & MainController.LinkUtenteCorrente.GetUsernameNonVuoto
        Try

            If Not My.Computer.FileSystem.DirectoryExists(vPercorso) Then
                My.Computer.FileSystem.CreateDirectory(vPercorso)
            End If
            vRis = vPercorso
        Catch ex As Exception
            Dim vTxt As String = "Errore nella creazione della cartella """ & vPercorso & """ collegata alla gestione delle fatture telematiche:" & vbCrLf & vbCrLf
            vMsg = New CMessaggio(My.Resources.Lvw_Errore16, vTxt, vGruppoLog)
            LOG.Add(vMsg)
            MSMsgBox(vTxt & ex.Message, , MsgBoxStyle.Critical)
            Return ""
        End Try
        Return vRis
    End Function

    ''' <summary>
    ''' Wraps the archive matches for one downloaded supplier into a one-item collection. No match
    ''' gives an unlinked supplier, one match links its anagrafica, and several matches give an
    ''' unlinked supplier whose name carries the count. Example: three matches turn the name into
    ''' Name (presente in archivio 3 volte).
    ''' </summary>
    Public Overridable Function CreaFornitori(pIdentificatore As String, pRagioneSociale As String, pCodiceFiscale As String, pPartitaIVA As String, pFornitoriGeCo As CPerCollection) As CPerCollection
        Dim vAnagrafica As CAnagrafica
        Dim vRis As CPerCollection = New CPerCollection(GetType(CFattureTelematiche_Fornitore))
        If pFornitoriGeCo.Count = 0 Then
            vRis.AggiungiNuovo(CreaFornitore(pIdentificatore, pRagioneSociale, pCodiceFiscale, pPartitaIVA, Nothing))
        ElseIf pFornitoriGeCo.Count = 1 Then
            vAnagrafica = pFornitoriGeCo.Item(0)
            vRis.AggiungiNuovo(CreaFornitore(pIdentificatore, pRagioneSociale, pCodiceFiscale, pPartitaIVA, vAnagrafica))
        Else
            vRis.AggiungiNuovo(CreaFornitore(pIdentificatore, pRagioneSociale & " (presente in archivio " & pFornitoriGeCo.Count & " volte)", pCodiceFiscale, pPartitaIVA, Nothing))
        End If
        Return vRis
    End Function

    ''' <summary>
    ''' Puts the given anagrafica, if set, into a collection and delegates. The result is a linked
    ''' or unlinked supplier, never the multiple-match case.
    ''' </summary>
    Public Overridable Function CreaFornitori(pIdentificatore As String, pRagioneSociale As String, pCodiceFiscale As String, pPartitaIVA As String, pAnagrafica As CAnagrafica) As CPerCollection
        Dim vColl As CPerCollection = New CPerCollection(True, Me, MainDB)
        vColl.CaricaElementi(GetType(CAnagrafica))
        If AssignedAndSet(pAnagrafica) Then
            vColl.AggiungiNuovo(pAnagrafica)
        End If
        Return CreaFornitori(pIdentificatore, pRagioneSociale, pCodiceFiscale, pPartitaIVA, vColl)
    End Function

    ''' <summary>
    ''' Creates an unsaved supplier object; the anagrafica link is set only when one is given.
    ''' </summary>
    Public Function CreaFornitore(pIdentificatore As String, pRagioneSociale As String, pCodiceFiscale As String, pPartitaIVA As String, pFornitoreGeCo As CAnagrafica) As CFattureTelematiche_Fornitore
        Dim vRis As CFattureTelematiche_Fornitore = New CFattureTelematiche_Fornitore
        vRis.Identificatore = pIdentificatore
        vRis.RagioneSociale = pRagioneSociale
        vRis.CodiceFiscale = pCodiceFiscale
        vRis.PartitaIVA = pPartitaIVA
        If AssignedAndSet(pFornitoreGeCo) Then
            vRis.LinkAnagrafica = pFornitoreGeCo
        End If
        Return vRis
    End Function

    ''' <summary>
    ''' Finds registrations on the given date that share the lower-cased description or the exact
    ''' amount, optionally limited to one fiscal year and one condominium. Results are ordered by
    ''' condominium, then newest fiscal year first. Example: a registration on the same day with the
    ''' same amount but another description is returned; one with the same description on another
    ''' day is not.
    ''' </summary>
    Public Function GeteRegistrazioniSimili(ByVal pCondominio As CCondominio, ByVal pEsercizio As CEsercizio, ByVal pData As Date, ByVal pDescrizione As String, ByVal pImporto As Decimal) As CPerCollection
        'Verifica se la spesa è già stata importata
        'Stabilisce anche se la Fattura è già stata registrata nell'esercizio selezionato
        Dim vSottoQuery As String
        Dim vRis As CPerCollection
        'Ho modificato la query perché non è possibile iterare i risultati dell'istanza e poi iterare lo stesso risultato come collezione

        vSottoQuery = "Select registrazionicontabili.id"
        vSottoQuery &= " From registrazionicontabili,"
        vSottoQuery &= " esercizi"
        vSottoQuery &= " Where"
        vSottoQuery &= " (registrazionicontabili.Data = " & MainDB.SqlDate(pData) & ")"
        vSottoQuery &= " And (registrazionicontabili.id_esercizio = esercizi.id)"
        vSottoQuery &= " And ((" & MainDB.SqlLower & "(registrazionicontabili.descrizione) = " & LCase(MainDB.SqlString(pDescrizione)) & ")"
        vSottoQuery &= " Or (registrazionicontabili.importo = " & MainDB.SqlDouble(pImporto) & "))"

        vRis = New CPerCollection(True, Me, MainDB)
        vRis.CaricaElementi(GetType(CRegistrazioneContabile))
        ' The id subquery picks the candidates. The join filters tie registrations to fiscal years
        ' and fiscal years to condominiums, so the condominium filter and the ordering below can
        ' refer to those tables.
        vRis.ListaCondizioni.AggiungiFiltro("registrazionicontabili", "Id", " In ", "(" & vSottoQuery & ")")
        vRis.ListaCondizioni.AggiungiFiltro("registrazionicontabili", "Id_esercizio", " = ", "esercizi.id")
        vRis.ListaCondizioni.AggiungiFiltro("esercizi", "Id_condominio", " = ", "condomini.id")

        If AssignedAndSet(pEsercizio) Then
            vRis.ListaCondizioni.AggiungiFiltro("esercizi", "Id", " = ", pEsercizio.Id)
        End If

        If AssignedAndSet(pCondominio) Then
            vRis.ListaCondizioni.AggiungiFiltro("condomini", "Id", " = ", pCondominio.Id)
        End If
        vRis.ListaOrdinamenti.Add("Condomini.Posizione")
        vRis.ListaOrdinamenti.Add("Condomini.Nome")
        vRis.ListaOrdinamenti.Add("Esercizi.data_inizio desc")
        vRis.ListaOrdinamenti.Add("Esercizi.nome")

        vRis.Carica(True)

        Return vRis
    End Function
#End Region

#Region "Funzioni di caricamento"
    ''' <summary>
    ''' Ricerca tutti i fornitori che hanno come codice fiscale CF e/o PI
    ''' </summary>
    ''' <param name="pCF"></param>
    ''' <param name="pPIVA"></param>
    ''' <param name="pUsaOR">Se pari a FALSE cerca il fornitore che ha SIA il cf CHE la piva uguali, se vero usa OR</param>
    ''' <returns>L'elenco dei fornitori trovati</returns>
    ''' <remarks></remarks>
    Public Function GetFornitoriGeCo(ByVal pCF As String, ByVal pPIVA As String, Optional pUsaOR As Boolean = False) As CPerCollection
        'Cerca fornitori con quel CF o PIVA (in OR perché è più probabile trovare qecosa)
        Dim vSQL As String
        Dim vRis As CPerCollection
        Dim vColl As CPerCollection
        Dim vTxtCF As String = ""
        Dim vTxtPIVA As String = ""
        vColl = New CPerCollection(True, Me, MainDB)
        vRis = New CPerCollection(True, Me, MainDB)

        vSQL = "Select anagrafica.id"
        vSQL &= " From anagrafica"
        vSQL &= " Where"
        ' Only suppliers that are active are searched.
        vSQL &= " (Fornitore = 'S')"
        vSQL &= " And (Attivo = 'S')"

        ' With neither code given, the id = 0 condition makes the query return no rows.
        If pCF = "" AndAlso pPIVA = "" Then
            vSQL &= " And (id = 0)"
        Else
            If pCF <> "" Then
                vTxtCF = "(" & MainDB.SqlLower & "(cf) = " & MainDB.SqlString(pCF).ToLower & ")"
            Else
                If pUsaOR = False Then
                    ' In AND mode, a missing fiscal code accepts anagrafiche with no CF or whose
                    ' CF equals the VAT number.
                    vTxtCF = "((cf is null) or  (" & MainDB.SqlLower & "(cf) = " & MainDB.SqlString(pPIVA).ToLower & "))"
                End If
            End If

            If pPIVA <> "" Then
                vTxtPIVA = "(" & MainDB.SqlLower & "(piva) = " & MainDB.SqlString(pPIVA).ToLower & ")"
            Else
                If pUsaOR = False Then
                    ' In AND mode, a missing VAT number requires the stored one to be null too. In
                    ' OR mode, missing codes add no condition.
                    vTxtPIVA = "(piva is null)"
                End If
            End If
            Dim vTxt As String
            ' Example for CF X and PIVA Y: AND mode needs cf = x and piva = y, while OR mode
            ' accepts either one.
            If pUsaOR Then
                vTxt = Txt_ConcatenaStringa(vTxtCF, vTxtPIVA, " OR ")
            Else
                vTxt = Txt_ConcatenaStringa(vTxtCF, vTxtPIVA, " AND ")
            End If

            vSQL &= " And (" & vTxt & ")"
        End If

        vColl.CaricaElementi(GetType(CAnagrafica))
        ' The SQL is used as an Id In subquery, so the loader builds the CAnagrafica objects,
        ' ordered by company name, code and postal address.
        vColl.ListaCondizioni.AggiungiFiltro("", "id", " in ", "(" & vSQL & ")", "", False)
        vColl.ListaOrdinamenti.Add("ragione_sociale")
        vColl.ListaOrdinamenti.Add("codice")
        vColl.ListaOrdinamenti.Add("indirizzo_postale")
        vColl.Carica(True)

        ' An AND search with no result and a VAT number retries in OR mode. The retry passes True,
        ' so it never recurses again. Example: CF X and PIVA Y against an archive supplier with CF
        ' Z and PIVA Y: the AND search finds nothing, and the OR retry finds it by VAT number.
        If Not pUsaOR AndAlso vColl.Count = 0 AndAlso pPIVA <> "" Then
            'Not pUsaOR: serve ad evitare ricorsività indefinita
            'Se non lo ha trovato con il Cf e la P.I prova solo con la P.I.
            vColl = GetFornitoriGeCo(pCF, pPIVA, True)
        End If
        Return vColl
    End Function

    ''' <summary>
    ''' Loads one anagrafica by its numeric id.
    ''' </summary>
    Public Function GetFornitoriGeCo(pIdGeCo As Integer) As CAnagrafica
        Return MainDB.CaricaOggettoDaCampoNumerico(GetType(CAnagrafica), "id", pIdGeCo)
    End Function

#End Region


    ''' <summary>
    ''' Checks every selected supplier against the archive, each supplier's own check writing to the
    ''' log. Returns True only when the list is non-empty and every check passed. All suppliers are
    ''' checked even after a failure, so every problem gets logged.
    ''' </summary>
    Public Function VerificaFornitoriDaElaborare(Optional pGruppoLog As String = "") As Boolean
        Dim vFornIt As CFattureTelematiche_Fornitore
        Dim vGruppoLog As String = pGruppoLog
        Dim vVisualizzaMsg As CMessaggio
        Dim vRis As Boolean = False

        If vGruppoLog = "" Then
            vGruppoLog = GetRiferimentoGestore() & " - verifica fornitori da elaborare"
        End If

        If Me.FornitoriDaElaborare.Count > 0 Then
            vRis = True
            For Each vFornIt In Me.FornitoriDaElaborare
                If Not vFornIt.VerificaFornitoreGeCo(vGruppoLog) Then
                    vRis = False
                End If
            Next
        Else
            'Nessun fornitore trovato
            vVisualizzaMsg = New CMessaggio(My.Resources.Lvw_Warning16, "Nessun fornitore selezionato", vGruppoLog)
            LOG.Add(vVisualizzaMsg)
        End If
        Return vRis
    End Function

End Class
