' Reads a semicolon-separated expense file and turns its rows into chapters, subchapters and
' accounting registrations of the current exercise. ImportaSpesePerConto walks the rows in order
' and keeps the current chapter, subchapter or person quota in local variables, so each expense
' row is booked against whatever the rows above it last selected. Existing registrations of the
' exercise, and of its linked previous exercises, are loaded first so that rows can be matched to
' them before new ones are created. Withholding rows are linked to invoices in two stages: once
' while the rows are read, and again while the collected registrations are saved. A single failure
' flag collects every problem; it decides the return value and whether FileSpesePerConto is
' cleared.
Imports TalleRio.FunzioniGlobali
Partial Public Class CImportaDati_PIGC
    Inherits CGestoreImportaDati


    ''' <summary>
    ''' Importa le spese per conto dal file CSV; la riga di intestazione contiene le colonne
    ''' | Num | Gruppo/Conto di spesa | Prog | Fornitore | N.Fatt | Data doc | Data pag | Importo spesa | Descrizione | Importo conto | Importo gruppo |
    ''' </summary>
    Public Function ImportaSpesePerConto(ByVal pMostraProgresso As Boolean) As Boolean

        ' Column indexes taken from the most recent header row; -1 means the column has not been
        ' seen. ImportoSpesa is one of these indexes, not an amount.
        Dim NdxIntestCapitolo As Integer = -1
        Dim NdxIntestGruppoSpesa As Integer = -1
        Dim NdxIntestGruppoSpesaNum As Integer = -1
        Dim NdxIntestNumeroFattura As Integer = -1
        Dim NdxIntestDataDocumento As Integer = -1
        Dim NdxIntestDataPagamento As Integer = -1
        Dim NdxIntestFornitore As Integer = -1
        Dim ImportoSpesa As Integer = -1
        Dim NdxIntestDescrizione As Integer = -1
        Dim NdxIntestImportoConto As Integer = -1
        Dim NdxIntestImportoGruppo As Integer = -1

        ' contSSC counts subchapters created, contspese counts registrations saved and ok counts
        ' chapters created; all three are reported at the end only when the file was not empty.
        Dim cont As Integer
        Dim contSSC As Integer = 0
        Dim contspese As Integer = 0
        Dim ok As Integer = 0
        Dim MsgErr As String
        Dim AnagFornitore As CAnagrafica = Nothing
        ' Set by any problem on any row and never reset; when it is still False at the end the
        ' file path is cleared and the method returns True.
        Dim pImportazioneSpeseStampaFallito As Boolean = False
        Dim IsStampa As Boolean
        Dim IgnoraRiga As Boolean
        Dim Sc_OLD As CQuotaPersona
        Dim Cap As String
        Dim Do_Add_riga As Boolean
        Dim SpesaPerConto As CRegistrazioneContabile
        Dim SpesePerConto As CPerCollection
        Dim DefNomeCapitolo As String = "Importazione spese per conto"


        GetTagImportazione("?", DefNomeCapitolo)

        Dim Esercizio As CEsercizio
        Dim Indice As Integer
        ' Cap_OLD, SottoCap_OLD and Sc_OLD keep the current chapter, subchapter and person quota
        ' across loop iterations, so expense rows are booked against the target that the rows
        ' above them selected.
        Dim Cap_OLD As CCapitolo = Nothing
        Dim SottoCap_OLD As CSottocapitolo = Nothing
        Dim NumFattura_OLD As String = ""
        Dim Data_Chiave As Date
        Dim DescRA As String
        Dim AggiornaFattura As Boolean
        Dim TabCap As CTabellaMillesimale
        Dim LeggiRitenuta As Boolean

        Dim Tag_TipoRiga As String

        Dim TagSpesaRitenuta As String = ""

        Dim IdFornitore As String
        Dim NomeGruppoSpesa As String
        Dim Desc As String
        Dim Tag As String

        Dim strNomeFornitore As String
        Dim strCodiceDescrizioneCapitolo As String

        Dim InfoAggiuntiva As CGestoreImportaDati_InfoDatoImportato

        Dim SpesePerConto_EserciziPrecedenti As CPerCollection
        Dim strIdEserciziPrecedenti As String

        Dim pFieldsString() As String
        Dim Ritenuta_Import_Tot As Decimal

        Dim pProgresso As CProgressoOperazione = Nothing
        ' Controls how a row with a chapter code, a group name and an empty account amount is
        ' read: while it is True such a row becomes a subchapter of Cap_OLD, and while it is False
        ' the row becomes a new chapter.
        Dim IsCreaCapitoli As Boolean = False
        Dim DatiImportati As List(Of String())

        ' Each list item holds the fields of one file line split on ';'. An empty list stops the
        ' import before any database loading takes place.
        DatiImportati = LeggiFileCSV(FileSpesePerConto, ";", Nothing)

        ' On an empty file the indexes stay at -1, so the header check near the end also logs the
        ' invalid-header message.
        Dim FileVuoto As Boolean = (DatiImportati.Count = 0)
        If FileVuoto Then

            MSMsgBox("Impossibile leggere dal file di importazione...", Nothing, MsgBoxStyle.Exclamation, Nothing)
            pImportazioneSpeseStampaFallito = True

        Else
            ' If no exercise is returned, no row is read and the indexes stay at -1, so the final
            ' header check marks the import as failed.
            Esercizio = GetEsercizio(DefNomeCapitolo)
            If AssignedAndSet(Esercizio) Then

                ' Capitoli(True) is called once before the loops below, which read the chapters
                ' through Capitoli(False).
                Esercizio.Capitoli(True)

                For Each Cap_OLD In Esercizio.Capitoli(False)
                    Cap_OLD.Sottocapitoli.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
                Next

                Esercizio.TabelleMillesimali.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

                SpesePerConto = New CPerCollection(GetType(CRegistrazioneContabile), Nothing, Nothing)
                ' Only registrations of this exercise whose type is the consuntivo catalog entry
                ' are loaded; they are the pool that rows are matched against and to which new
                ' registrations are added.
                SpesePerConto.ListaCondizioni.AggiungiFiltro("", "id_esercizio", " = ", Esercizio.Id, "", False, " AND ", "", "", Nothing, Nothing)
                SpesePerConto.ListaCondizioni.AggiungiFiltro("", "id_tipo", " = ", GetCatalogoConsuntivo.Id, "", False, " AND ", "", "", Nothing, Nothing)
                SpesePerConto.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
                For Each SpesaPerConto In SpesePerConto
                    ' Each loaded registration starts with Ignora False. Only rows that fail later
                    ' set it, and the save loop passes over ignored registrations without
                    ' persisting them.
                    SpesaPerConto.Ignora = False
                Next
                'CARICAMENTO DI TUTTI GLI IMPORTI DEGLI ESERCIZI PRECEDENTI

                SpesePerConto_EserciziPrecedenti = New CPerCollection(GetType(CRegistrazioneContabile), Nothing, Nothing)
                ' The Ids of the linked previous exercises are joined into a list separated by ",
                ' " for the In filter. When there are none, the collection stays unloaded and
                ' lookups in it find nothing.
                strIdEserciziPrecedenti = Esercizio.GetEserciziPrecedentiCollegati(False, False).ListaValoriSeparati("Id", False, "", "", False, ", ")
                If strIdEserciziPrecedenti <> "" Then
                    SpesePerConto_EserciziPrecedenti.ListaCondizioni.AggiungiFiltro("", "id_esercizio", " In ", "(" & strIdEserciziPrecedenti & ")", "", False, " AND ", "", "", Nothing, Nothing)
                    SpesePerConto_EserciziPrecedenti.ListaCondizioni.AggiungiFiltro("", "id_tipo", " = ", GetCatalogoConsuntivo.Id, "", False, " AND ", "", "", Nothing, Nothing)
                    SpesePerConto_EserciziPrecedenti.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
                End If

                'foreach row
                Dim c As Integer = DatiImportati.Count
                contspese = 0

                ' Files of 10 rows or fewer never show the progress window, even if the caller
                ' asked for it.
                If c <= 10 Then pMostraProgresso = False

                If pMostraProgresso Then
                    pProgresso = New CProgressoOperazione
                    pProgresso.Inizializza(True, 0, c, 1, False, Nothing, False, Nothing, ContentAlignment.MiddleCenter)
                End If

                For Indice = 0 To c - 1

                    If Not pProgresso Is Nothing Then
                        ' Adds a 10 ms pause per row while progress is shown; for example, 2,000
                        ' rows add at least 20 seconds.
                        Threading.Thread.Sleep(10)
                        ' Addition binds tighter than &, so with Indice 2 and c 25 the text reads
                        ' "Dato 3/25".
                        pProgresso.Aggiorna(Indice, DefNomeCapitolo, "Dato " & Indice + 1 & "/" & c)
                    End If

                    pFieldsString = DatiImportati.Item(Indice)
                    Dim Lista As List(Of String) = ListOf_ImportaDaVettore(pFieldsString)
                    ' One text line built from all fields of the row; it goes into log references
                    ' and into InfoAggiuntiva.TestoRiga, which is used to identify the row in
                    ' later error messages.
                    Tag = ListOf_CreaStringaSeparata(Lista, " ", False).Trim

                    ' A header row can appear more than once; each one resets every index before
                    ' reading its columns, so later rows use the columns of the latest header.
                    If IsRigaIntestazioni(pFieldsString, "Gruppo/Conto di spesa") Then
                        Dim Intestazioni() As String = pFieldsString
                        ' The chapter code is always taken from the first column, whether or not a
                        ' "num" header is present.
                        NdxIntestCapitolo = 0
                        NdxIntestGruppoSpesa = -1
                        NdxIntestGruppoSpesaNum = -1
                        NdxIntestNumeroFattura = -1
                        NdxIntestDataDocumento = -1
                        NdxIntestDataPagamento = -1
                        NdxIntestFornitore = -1
                        ImportoSpesa = -1
                        NdxIntestDescrizione = -1
                        NdxIntestImportoConto = -1
                        NdxIntestImportoGruppo = -1

                        For cont = 0 To Intestazioni.GetUpperBound(0)
                            Dim strValoreIntestazione As String

                            ' Spaces are removed and the text is lowercased before matching, so "
                            ' Data doc " becomes "datadoc" and still finds its column.
                            strValoreIntestazione = Intestazioni(cont).Replace(" ", "").ToLower
                            Select Case strValoreIntestazione
                                Case "num"
                                    'nulla, serve solo per indicare che la prima colonna è NDX
                                    NdxIntestCapitolo = 0
                                Case "gruppo/contodispesa"
                                    NdxIntestGruppoSpesa = cont
                                Case "fornitore"
                                    NdxIntestFornitore = cont
                                Case "prog"
                                    NdxIntestGruppoSpesaNum = cont
                                Case "n.fatt"
                                    NdxIntestNumeroFattura = cont
                                Case "datadoc"
                                    NdxIntestDataDocumento = cont
                                Case "datapag"
                                    NdxIntestDataPagamento = cont
                                Case "importospesa"
                                    ImportoSpesa = cont
                                Case "descrizione"
                                    NdxIntestDescrizione = cont
                                Case "importoconto"
                                    NdxIntestImportoConto = cont
                                Case "importogruppo"
                                    NdxIntestImportoGruppo = cont
                            End Select
                        Next
                    Else
                        IsStampa = False

                        ' Data rows that come before a header containing the group column are
                        ' passed over without any message.
                        If NdxIntestGruppoSpesa <> -1 Then

                            If UBound(pFieldsString) >= NdxIntestGruppoSpesa Then
                                'controllo se esiste, è totale cap
                                If (Cap_OLD IsNot Nothing) AndAlso TXT_Uguale(pFieldsString(NdxIntestGruppoSpesa), "totale " & Cap_OLD.Nome, True, False, 10) Then
                                    IsCreaCapitoli = False
                                End If

                            End If
                            Dim IsRitenutaAcconto As Boolean = False
                            Dim IsSpesaSingola As Boolean = False


                            ' Rows are classified in this order: code and group set with an empty
                            ' account amount (chapter or subchapter, depending on IsCreaCapitoli),
                            ' then "spese individuali", then code and account amount both set, and
                            ' finally any row with a numeric expense amount.
                            If UBound(pFieldsString) >= NdxIntestImportoGruppo AndAlso pFieldsString(NdxIntestCapitolo) <> "" AndAlso pFieldsString(NdxIntestImportoConto) = "" AndAlso pFieldsString(NdxIntestGruppoSpesa) <> "" Then

                                If IsCreaCapitoli Then
                                    IsRitenutaAcconto = True
                                Else
                                    IsSpesaSingola = True
                                End If

                            ElseIf UBound(pFieldsString) >= NdxIntestGruppoSpesa AndAlso pFieldsString(NdxIntestGruppoSpesa).Trim.ToLower = "spese individuali" Then

                                IsSpesaSingola = True

                            ElseIf UBound(pFieldsString) >= NdxIntestImportoConto AndAlso pFieldsString(NdxIntestCapitolo) <> "" AndAlso pFieldsString(NdxIntestImportoConto) <> "" Then

                                'Ritenuta presente
                                IsRitenutaAcconto = True

                            ElseIf UBound(pFieldsString) >= ImportoSpesa AndAlso IsNumeric(pFieldsString(ImportoSpesa)) Then

                                'controllo che sia importo
                                'STAMPE
                                IsStampa = True
                            End If

                            ' A row with no classification is passed over without any message;
                            ' only classified rows require the full set of headers.
                            If IsSpesaSingola OrElse IsRitenutaAcconto OrElse IsStampa Then
                                'verifico intestazioni: se qualche valore e' non trovato blocco tutto
                                If NdxIntestDescrizione = -1 OrElse NdxIntestCapitolo = -1 OrElse NdxIntestGruppoSpesaNum = -1 OrElse NdxIntestFornitore = -1 _
                                    OrElse NdxIntestDataDocumento = -1 OrElse NdxIntestGruppoSpesa = -1 OrElse NdxIntestNumeroFattura = -1 OrElse NdxIntestDataPagamento = -1 _
                                    OrElse ImportoSpesa = -1 Then

                                    pImportazioneSpeseStampaFallito = True
                                    CreaMessaggioIntestazioniNonValide(DefNomeCapitolo)
                                    Exit For
                                End If

                                IgnoraRiga = False
                                Do_Add_riga = False

                                MainController.IsDebugging()

                                If IsSpesaSingola Then

                                    ' A chapter row clears the current chapter, subchapter and
                                    ' person, so nothing from the previous chapter carries over.
                                    Cap_OLD = Nothing
                                    SottoCap_OLD = Nothing
                                    Sc_OLD = Nothing

                                    Cap = pFieldsString(NdxIntestGruppoSpesa).Trim
                                    Desc = Txt_ConcatenaStringa(pFieldsString(NdxIntestCapitolo), Cap, " ", False)


                                    'COLONNA 1: NOME CAPITOLO PER SPESE PER CONTO
                                    'verifico se il capitolo da importare è spese genereali o capitolo con stampa

                                    If TXT_Uguale(Cap, "spese individuali", True, False, 10) Then
                                        Cap_OLD = Nothing
                                        IgnoraRiga = True

                                    Else

                                        If Cap <> "" Then

                                            ' The chapter is looked up first by its code-plus-name
                                            ' import value against Desc, ignoring spaces, then by
                                            ' its plain Nome against the group text alone.
                                            Cap_OLD = Esercizio.Capitoli(False).TrovaIlPrimoDalValoreDelCampoTestualeSenzaSpazi("Calc_CodiceNomePerImportazionePIGC", Desc, False)

                                            If Not AssignedAndSet(Cap_OLD) Then

                                                Cap_OLD = Esercizio.Capitoli(False).TrovaIlPrimoDalValoreDelCampoTestualeSenzaSpazi("Nome", Cap, False)

                                            End If

                                            'recuperi i capitoli differenziandoli per nome+codice oppure per nome e poi faccio l'assegnazione
                                            If AssignedAndSet(Cap_OLD) Then
                                                'è nuova stampa
                                                IgnoraRiga = True
                                                ' An existing chapter becomes the current one, and
                                                ' the following chapter-shaped rows are read as its
                                                ' subchapters.
                                                IsCreaCapitoli = True

                                            Else

                                                If Cap_OLD Is Nothing Then

                                                    Cap_OLD = New CCapitolo()

                                                    Cap_OLD.Codice = pFieldsString(NdxIntestCapitolo).Trim
                                                    If (MainController.IsDebugging()) AndAlso (Cap_OLD.Codice = "") Then
                                                        Stop
                                                    End If

                                                    Cap_OLD.Nome = Desc

                                                    ' The millesimal table is looked up by Descrizione
                                                    ' equal to the group name, called first with False
                                                    ' and then with True as the third argument. If
                                                    ' neither finds a table, the first table of the
                                                    ' exercise is used.
                                                    TabCap = Esercizio.TabelleMillesimali.TrovaIlPrimoDalValoreDelCampoTestualeSenzaSpazi("Descrizione", Cap, False)

                                                    If (TabCap Is Nothing) Then

                                                        TabCap = Esercizio.TabelleMillesimali.TrovaIlPrimoDalValoreDelCampoTestualeSenzaSpazi("Descrizione", Cap, True)

                                                        If (TabCap Is Nothing) Then

                                                            TabCap = DirectCast(Esercizio.TabelleMillesimali.Item(0), CTabellaMillesimale)

                                                        End If

                                                    End If

                                                    ' Without a table the chapter is not created;
                                                    ' Cap_OLD stays a new, unsaved object, and the
                                                    ' failure flag is set.
                                                    If Not AssignedAndSet(TabCap) Then

                                                        MsgErr = cCODERR_TabellaNonTrovata & " - impossibile selezionare una tabella da associare al conto " & Desc
                                                        Dim ObjMsg As New CMessaggio(My.Resources.Lvw_WarningRed16, MsgErr, DefNomeCapitolo, "", False)
                                                        ObjMsg.RiferimentiAggiuntivi = Tag
                                                        LOG.Add(ObjMsg)
                                                        pImportazioneSpeseStampaFallito = True

                                                    Else

                                                        Cap_OLD.LinkTabellaMillesimale = TabCap

                                                        CompletaCapitolo(Cap_OLD)

                                                        ' On success the log tells the user which table was
                                                        ' attached automatically, because the table choice
                                                        ' may be only a fallback.
                                                        If Cap_OLD.Persisti(True, True, False, Nothing, False, True, True) = ErrorCodes.NO_ERROR Then
                                                            ok += 1
                                                            MsgErr = cCODERR_CollegamentoAutomaticoTabella & " - creato capitolo " & Desc & ": è stato collegato alla tabella " & TabCap.CreaDescrizioneBreve(False)
                                                            MsgErr = MsgErr & " (assegnare manualmente un'altra tabella se necessario)"
                                                            Dim ObjMsg As New CMessaggio(My.Resources.Lvw_OkParziale16, MsgErr, DefNomeCapitolo, "", False)
                                                            ObjMsg.Oggetto = Cap_OLD

                                                            LOG_AggiungiMessaggio(LOG, ObjMsg, 100, StringSplitOptions.RemoveEmptyEntries, -1)

                                                        Else

                                                            MsgErr = cCODERR_PersistiFallito & " - errore creazione capitolo " & Desc
                                                            Dim ObjMsg As New CMessaggio(My.Resources.Lvw_Errore16, MsgErr, DefNomeCapitolo, "", False)
                                                            ObjMsg.RiferimentiAggiuntivi = Tag
                                                            LOG.Add(ObjMsg)

                                                            pImportazioneSpeseStampaFallito = True
                                                            ' Clearing Cap_OLD after a failed save makes the
                                                            ' check below set the failure flag, and keeps later
                                                            ' subchapter rows from being attached to an unsaved
                                                            ' chapter.
                                                            Cap_OLD = Nothing

                                                        End If

                                                    End If

                                                End If

                                                If Cap_OLD Is Nothing Then

                                                    pImportazioneSpeseStampaFallito = True

                                                Else
                                                    IsCreaCapitoli = True
                                                End If

                                            End If

                                        End If

                                        ' Chapter rows are never imported as expenses, whatever
                                        ' the outcome of the lookup or creation above.
                                        IgnoraRiga = True

                                    End If

                                ElseIf IsRitenutaAcconto Then

                                    ' Sc_OLD is cleared so that the expense rows which follow go
                                    ' to the subchapter and not to a person selected earlier.
                                    Sc_OLD = Nothing

                                    If AssignedAndSet(Cap_OLD) Then

                                        ' NomeGruppo is the bare group name and is used for the
                                        ' fallback lookup; DescSottocapitolo joins the code and
                                        ' the group and is used for the exact lookup and as the
                                        ' description of a new subchapter.
                                        Dim NomeGruppo As String = pFieldsString(NdxIntestGruppoSpesa).Trim
                                        Dim DescSottocapitolo As String = Txt_ConcatenaStringa(pFieldsString(NdxIntestCapitolo), pFieldsString(NdxIntestGruppoSpesa), " ", False)

                                        Dim tagCap As String = "Capitolo " & Cap_OLD.Nome & " - sottocapitolo " & DescSottocapitolo

                                        If NomeGruppo <> "" Then

                                            SottoCap_OLD = Cap_OLD.Sottocapitoli.TrovaIlPrimoDalValoreDelCampoTestualeSenzaSpazi("Descrizione", DescSottocapitolo, False)

                                            If (SottoCap_OLD Is Nothing) Then
                                                ' Used when no subchapter has exactly this
                                                ' code-plus-name description; the lookup is by the
                                                ' bare group name.
                                                SottoCap_OLD = GetSottocapitolo_FinisceCon(Cap_OLD.Sottocapitoli, NomeGruppo)
                                            End If

                                            'recuperi i sottocapitolo differenziandoli per nome+codice oppure per nome e poi faccio l'assegnazione
                                            If (Not AssignedAndSet(SottoCap_OLD)) Then

                                                SottoCap_OLD = Cap_OLD.Sottocapitoli.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
                                                ' The code is taken from the subchapter count read
                                                ' after AggiungiNuovo; for example, with a count of
                                                ' 3 the code is 4.
                                                SottoCap_OLD.Codice = Cap_OLD.Sottocapitoli.Count + 1
                                                SottoCap_OLD.Descrizione = DescSottocapitolo
                                                SottoCap_OLD.ImportoPreventivo = 0.0R

                                                CompletaSottocapitolo(SottoCap_OLD)

                                                ' The subchapter is saved by persisting its parent
                                                ' chapter.
                                                If Cap_OLD.Persisti(True, True, False, Nothing, False, True, True) = ErrorCodes.NO_ERROR Then
                                                    contSSC += 1
                                                Else

                                                    MsgErr = cCODERR_PersistiFallito & " - errore creazione sottocapitolo " & SottoCap_OLD.Descrizione & " nel capitolo " & Cap_OLD.Nome
                                                    Dim ObjMsg As New CMessaggio(My.Resources.Lvw_Errore16, MsgErr, DefNomeCapitolo, "", False)
                                                    ObjMsg.RiferimentiAggiuntivi = Tag
                                                    LOG_AggiungiMessaggio(LOG, ObjMsg, 100, StringSplitOptions.RemoveEmptyEntries, -1)

                                                    pImportazioneSpeseStampaFallito = True
                                                    ' Clearing the subchapter after a failed save means
                                                    ' the following expense rows find no target and are
                                                    ' counted as failures.
                                                    SottoCap_OLD = Nothing

                                                End If

                                            End If

                                        End If

                                        ' Subchapter rows are not imported as expenses. When there
                                        ' is no current chapter, this flag is not set and the row
                                        ' goes on to the expense checks below.
                                        IgnoraRiga = True

                                    End If

                                Else

                                    'parto quindi con la spesa per conto

                                    'controllo la prima riga se è spesa o stampa

                                    Tag_TipoRiga = pFieldsString(NdxIntestGruppoSpesa).Trim

                                    ' A group cell starting with "utente" switches the target of
                                    ' the following rows from the subchapter to the quota of a
                                    ' person in the exercise.
                                    If Tag_TipoRiga.ToLower.StartsWith("utente") Then


                                        Cap_OLD = Nothing
                                        SottoCap_OLD = Nothing

                                        ' Only the text after "UTENTE:" is passed on as the name
                                        ' to look up.
                                        Tag_TipoRiga = Txt_GetSubString(Tag_TipoRiga, "UTENTE:", False, True)

                                        AnagFornitore = GetAnagrafica(Tag_TipoRiga, DefNomeCapitolo, True, "", False, Tag)

                                        If (AssignedAndSet(AnagFornitore)) Then

                                            Sc_OLD = Esercizio.GetQuotaPersona(AnagFornitore, Nothing, Nothing)

                                            If Not AssignedAndSet(Sc_OLD) Then

                                                MsgErr = cCODERR_NominativoNonTrovatoInEsercizio & " - " & AnagFornitore.RagioneSociale & " non trovato nell'esercizio " & Esercizio.NomeEsteso
                                                Dim ObjMsg As New CMessaggio(My.Resources.Lvw_Errore16, MsgErr, DefNomeCapitolo, "", False)
                                                LOG.Add(ObjMsg)
                                                ' The person exists but has no quota in this
                                                ' exercise, so this row and the rows after it that
                                                ' keep this target fail until another target is
                                                ' selected.
                                                Do_Add_riga = True

                                            End If

                                        End If

                                    End If

                                End If

                                If Not IgnoraRiga Then

                                    ' Every expense needs a subchapter or a person quota; a row
                                    ' with neither is counted as a failure.
                                    If (Not AssignedAndSet(SottoCap_OLD)) AndAlso (Not AssignedAndSet(Sc_OLD)) Then
                                        Do_Add_riga = True
                                    End If

                                    If Do_Add_riga = False Then

                                        'LO FACCIO DOPO AVER VERIFICATO CHE CÈ IL CAPITOLO
                                        'memorizzo fornitore e numero di fattura per inserire nella riga di distribuzione, se la trovo.
                                        AnagFornitore = Nothing

                                        SpesaPerConto = Nothing

                                        DescRA = pFieldsString(NdxIntestDescrizione).Trim
                                        IdFornitore = pFieldsString(NdxIntestFornitore).Trim
                                        If IdFornitore <> "" Then
                                            AnagFornitore = GetAnagrafica(IdFornitore, DefNomeCapitolo, True, "", True, Tag) 'non ho un codice fiscale
                                            If Not AssignedAndSet(AnagFornitore) Then
                                                Do_Add_riga = True
                                            End If

                                        End If

                                        If Do_Add_riga = False Then

                                            ' Only descriptions that start with "ritenuta" take
                                            ' the withholding path; a description starting with
                                            ' "?ritenuta" does not.
                                            LeggiRitenuta = DescRA.ToLower.StartsWith("ritenuta")

                                            If MainController.IsDebugging Then
                                                If DescRA.ToLower.StartsWith("?ritenuta") Then
                                                    Stop
                                                End If
                                            End If

                                            ' The Prog column is the group number of the expense.
                                            NomeGruppoSpesa = pFieldsString(NdxIntestGruppoSpesaNum).Trim

                                            ' The tag built from "G" plus the group number (for
                                            ' example, Prog "7" gives "G7") is the key searched in
                                            ' SysUtils to find a registration this group already
                                            ' created, whether in an earlier run or on an earlier
                                            ' row.
                                            strNomeFornitore = GetTagImportazione(Esercizio, "G" & NomeGruppoSpesa, DefNomeCapitolo)

                                            NumFattura_OLD = pFieldsString(NdxIntestNumeroFattura).Trim
                                            Data_Chiave = CSV_LeggiCampoData(pFieldsString(NdxIntestDataDocumento), Nothing)

                                            ' For "?ritenuta" rows the invoice number and the
                                            ' supplier are moved into the description text, and
                                            ' the supplier, invoice and date are cleared, so these
                                            ' rows never attach to an invoice.
                                            If DescRA.ToLower.StartsWith("?ritenuta") Then
                                                If NumFattura_OLD <> "" Then
                                                    DescRA = Txt_ConcatenaStringa(DescRA, "fatt. n. " & NumFattura_OLD, " - ", False)
                                                End If

                                                If IdFornitore <> "" Then
                                                    DescRA = Txt_ConcatenaStringa(DescRA, IdFornitore, " - ", False)
                                                End If

                                                IdFornitore = ""
                                                NumFattura_OLD = ""
                                                Data_Chiave = Nothing
                                                AnagFornitore = Nothing
                                            End If



                                            'metto le info aggiuntive
                                            InfoAggiuntiva = New CGestoreImportaDati_InfoDatoImportato()
                                            InfoAggiuntiva.TestoRiga = Tag
                                            InfoAggiuntiva.NumeroFattura = NumFattura_OLD
                                            InfoAggiuntiva.DataFattura = Data_Chiave
                                            InfoAggiuntiva.Fornitore = IdFornitore


                                            Dim SpesaPerContoEsercizioPrecedente As CRegistrazioneContabile

                                            'gestione spesa fattura rateizzata fino dalla seconda volta non riesco ad imporare
                                            If NumFattura_OLD <> "" AndAlso Data_Chiave = Nothing Then

                                                If Not LeggiRitenuta Then

                                                    ' For normal expenses the payment date replaces the
                                                    ' missing document date.
                                                    Data_Chiave = CSV_LeggiCampoData(pFieldsString(NdxIntestDataPagamento), Nothing)

                                                Else

                                                    ' For withholding rows the date is taken from the
                                                    ' first invoice of the matching registration among
                                                    ' the ones loaded for this exercise, searched by the
                                                    ' description stripped of its leading phrase. If
                                                    ' none is found, the date stays unset.
                                                    strCodiceDescrizioneCapitolo = DescRA.ToLower.Replace("ritenuta d'acconto relativa a", "")
                                                    SpesaPerContoEsercizioPrecedente = GetSpesaRendiconto(SpesePerConto, Data_Chiave, NumFattura_OLD, AnagFornitore, DefNomeCapitolo, Tag, strNomeFornitore, strCodiceDescrizioneCapitolo, False, False, eRisultatoRicerca.NonDefinito, NomeGruppoSpesa & " - " & DescRA, False)
                                                    Dim Fattura As CFattura = Nothing
                                                    If (SpesaPerContoEsercizioPrecedente IsNot Nothing AndAlso SpesaPerContoEsercizioPrecedente.Fatture.Count > 0) Then
                                                        Fattura = SpesaPerContoEsercizioPrecedente.Fatture.Item(0)
                                                    End If
                                                    If (Fattura IsNot Nothing) Then
                                                        Data_Chiave = Fattura.Data
                                                    Else
                                                        If MainController.IsDebugging Then
                                                            Stop
                                                        End If
                                                    End If

                                                End If

                                            End If

                                            ' The row amount is read here; it is passed to the
                                            ' detail update and, for withholding rows, it is
                                            ' recomputed when the invoices are saved.
                                            Ritenuta_Import_Tot = CSV_LeggiCampoNumerico(pFieldsString(ImportoSpesa), 0D)

                                            'b - cerco di identificarla come spesa per conto
                                            SpesaPerConto = SpesePerConto.TrovaIlPrimoDalValoreDelCampo("SysUtils", strNomeFornitore, True, "", False, "")

                                            If (SpesaPerConto Is Nothing) Then
                                                'b.2 - cerco di identificarla come spesa per conto
                                                If LeggiRitenuta AndAlso (AnagFornitore IsNot Nothing) Then

                                                    ' A withholding row is matched by a tag built from
                                                    ' the invoice number, the date and the supplier
                                                    ' name, compared ignoring spaces.
                                                    TagSpesaRitenuta = GetTagSpesaRitenuta(Esercizio, NumFattura_OLD, Data_Chiave, AnagFornitore.RagioneSociale, DefNomeCapitolo)
                                                    SpesaPerConto = SpesePerConto.TrovaIlPrimoDalValoreDelCampoTestualeSenzaSpazi("SysUtils", TagSpesaRitenuta, True)
                                                ElseIf (AnagFornitore IsNot Nothing) Then

                                                    SpesaPerConto = GetSpesaRendiconto(SpesePerConto, Data_Chiave, NumFattura_OLD, AnagFornitore, DefNomeCapitolo, Tag, strNomeFornitore, "", False, False, eRisultatoRicerca.NonDefinito, NomeGruppoSpesa & " - " & DescRA, False)

                                                End If
                                                If (SpesaPerConto Is Nothing) Then
                                                    'è una nuova spesa
                                                    SpesaPerConto = CreaSpesaRendiconto(Esercizio, Data_Chiave, NomeGruppoSpesa, DescRA)

                                                End If

                                            End If


                                            'dettaglio del gruppo/conto/spesa (ovvero il dettaglio della registrazione contabile)
                                            If (Not AssignedAndSet(SpesaPerConto)) Then

                                                ' The group tag is stored in the registration's
                                                ' pipe-separated SysUtils, the field the first
                                                ' lookup searches.
                                                SpesaPerConto.SysUtils = TestoValore_SetStringa(SpesaPerConto.SysUtils, strNomeFornitore, "|")

                                                ' A failed detail update marks the row as failed,
                                                ' and the invoice steps below are skipped.
                                                If Not AggiornaSpesaRendiconto_Dettaglio(SpesaPerConto, NomeGruppoSpesa, DescRA, SottoCap_OLD, Sc_OLD, Ritenuta_Import_Tot, DefNomeCapitolo) Then
                                                    Do_Add_riga = True

                                                Else

                                                    ' An invoice is handled only when both the supplier
                                                    ' and a date are known.
                                                    AggiornaFattura = (AssignedAndSet(AnagFornitore) AndAlso (Data_Chiave <> Nothing))

                                                    'creo la/le spese per la ritenuta d'acconto (su esercizio precedente)
                                                    If AggiornaFattura Then
                                                        If NumFattura_OLD = "" Then
                                                            ' "0" stands in for a missing invoice number;
                                                            ' further down it also prevents the erario lookup.
                                                            NumFattura_OLD = "0"
                                                        End If
                                                    End If

                                                    If Not LeggiRitenuta Then

                                                        'aggiorno NUMERO FATTURA per spese che NON sono Ritenute
                                                        '-----------------------------------------------------------
                                                        If AggiornaFattura AndAlso (Not AggiornaSpesaRendiconto_Fattura(SpesaPerConto, Data_Chiave, NumFattura_OLD, AnagFornitore)) Then
                                                            Do_Add_riga = True
                                                        End If

                                                    End If

                                                End If

                                                ' Withholding registrations also carry the
                                                ' withholding tag in SysUtils, and it is through
                                                ' this tag that the save loop finds them.
                                                If Not Do_Add_riga AndAlso LeggiRitenuta Then

                                                    'aggiorno NUMERO FATTURA per le Ritenute d'acconto
                                                    '-----------------------------------------------------------
                                                    SpesaPerConto.SysUtils = TestoValore_SetStringa(SpesaPerConto.SysUtils, TagSpesaRitenuta, "|")

                                                    Dim Fattura As CFattura = Nothing
                                                    If AggiornaFattura Then
                                                        ' The invoice is looked up first in this exercise's
                                                        ' registrations and then in previous exercises
                                                        ' without a date, since a withholding may be paid in
                                                        ' a later exercise than its invoice.
                                                        Dim SpesaRendiconto As CRegistrazioneContabile = GetSpesaRendiconto(SpesePerConto, Data_Chiave, NumFattura_OLD, AnagFornitore, DefNomeCapitolo, Tag, strNomeFornitore, "", False, False, eRisultatoRicerca.NonDefinito, NomeGruppoSpesa & " - " & DescRA, False)
                                                        If SpesaRendiconto Is Nothing Then
                                                            SpesaRendiconto = GetSpesaRendiconto(SpesePerConto_EserciziPrecedenti, Nothing, NumFattura_OLD, AnagFornitore, DefNomeCapitolo, Tag, strNomeFornitore, "", False, False, eRisultatoRicerca.NonDefinito, NomeGruppoSpesa & " - " & DescRA, False)
                                                        End If


                                                        If (SpesaRendiconto IsNot Nothing) Then

                                                            If (SpesaRendiconto.Fatture.Count > 0) Then
                                                                Fattura = SpesaRendiconto.Fatture.Item(0)
                                                            End If

                                                        Else

                                                            If (NumFattura_OLD <> "0") Then
                                                                ' When the invoice cannot be found under the
                                                                ' supplier, previous exercises are searched under
                                                                ' the "erario" registry entry. A match there only
                                                                ' produces a warning for the user and is never
                                                                ' linked.
                                                                Dim AnagErario As CAnagrafica = GetAnagrafica("erario", DefNomeCapitolo, False, "", True, "")
                                                                If AssignedAndSet(AnagErario) Then

                                                                    SpesaRendiconto = GetSpesaRendiconto(SpesePerConto_EserciziPrecedenti, Nothing, NumFattura_OLD, AnagErario, DefNomeCapitolo, Tag, strNomeFornitore, "", False, False, eRisultatoRicerca.NonDefinito, "", False)
                                                                    If (SpesaRendiconto IsNot Nothing) Then

                                                                        Fattura = SpesaRendiconto.GetFattura(True)
                                                                        If (Fattura IsNot Nothing) Then
                                                                            'CONTROLLO SE HO LA SPESA IN UN ESERCIZIO PRECEDENTE (FACCIO PASSARE O EREARIO O PIGC)
                                                                            MsgErr = cCODERR_FatturaPossibileNominativoErrato & " - nell'esercizio " & SpesaRendiconto.LinkEsercizio.NomeEsteso & " esiste una spesa con numero fattura " & NumFattura_OLD & vbCrLf
                                                                            MsgErr = MsgErr & "collegata al fornitore " & AnagErario.RagioneSociale & ": se necessario collegarla a " & AnagFornitore.RagioneSociale & " e ripetere l'importazione "
                                                                            Dim ObjMsg As New CMessaggio(My.Resources.Lvw_Warning16, MsgErr, DefNomeCapitolo, "", False)
                                                                            ObjMsg.RiferimentiAggiuntivi = Tag
                                                                            ObjMsg.Oggetto = SpesaRendiconto
                                                                            LOG_AggiungiMessaggio(LOG, ObjMsg, 999, StringSplitOptions.RemoveEmptyEntries, -1)
                                                                        End If

                                                                    End If

                                                                End If

                                                                ' Both are cleared so the warning case still ends
                                                                ' with the placeholder invoice below.
                                                                SpesaRendiconto = Nothing
                                                                Fattura = Nothing

                                                            End If

                                                        End If

                                                        If (Fattura Is Nothing) Then
                                                            Fattura = New CFattura
                                                            ' Id -1 marks "invoice not found"; the save loop
                                                            ' reports registrations that carry it and does not
                                                            ' save them.
                                                            Fattura.SetId(-1)
                                                        End If

                                                        SpesaPerConto.LinkFatturaRitenutaAcconto = Fattura

                                                    End If

                                                End If

                                                If (SpesaPerConto IsNot Nothing) Then

                                                    'predispongo tutte le info aggiuntive x vedere se l'ho importata come spesa ed eventualmente x messaggi d'errore
                                                    SpesaPerConto.TagVirtuale = InfoAggiuntiva

                                                    If Not Do_Add_riga Then
                                                        ' New registrations (Id 0) are added once; a
                                                        ' registration matched again by a later row is not
                                                        ' added a second time.
                                                        If (SpesaPerConto.Id = 0) AndAlso (Not SpesePerConto.Contains(SpesaPerConto)) Then
                                                            SpesePerConto.AggiungiNuovo(SpesaPerConto, -1, Nothing, True, Nothing, True)
                                                        End If

                                                    Else
                                                        ' A failed row marks the whole registration as
                                                        ' ignored, so none of the data it collected is
                                                        ' saved.
                                                        SpesaPerConto.Ignora = True
                                                        pImportazioneSpeseStampaFallito = True
                                                    End If

                                                End If

                                            End If

                                        End If
                                    End If

                                End If

                                ' Row failures that did not set the flag directly are merged in
                                ' here.
                                pImportazioneSpeseStampaFallito = (pImportazioneSpeseStampaFallito Or Do_Add_riga)
                            End If
                        End If

                    End If
                Next

                If Not pProgresso Is Nothing Then
                    pProgresso.Termina()
                End If

                ' The collection is sorted by Calc_Importazione_IsRA before saving, so the save
                ' order depends on that computed value.
                Dim sortPerCollection As New CPerElementItemComparer("Calc_Importazione_IsRA", SortOrder.Ascending, eCPerElementCompareType.Testo, True)
                SpesePerConto.Sort(sortPerCollection)

                ' All registrations whose description starts with "ritenuta" are collected here so
                ' the save loop can attach each of them to its invoice.
                Dim listaRA_Scritte As New CPerCollection(GetType(CRegistrazioneContabile), Nothing, Nothing)
                For Each rc As CRegistrazioneContabile In SpesePerConto
                    If rc.Descrizione.ToLower.StartsWith("ritenuta") Then
                        listaRA_Scritte.AggiungiNuovo(rc, -1, Nothing, True, Nothing, True)
                    End If
                Next

                'salvataggio di tutte le spese
                If SpesePerConto.Count > 0 Then

                    Dim attesa As New frmAttesa

                    attesa.Mostra("Memorizzazione spese in corso...", "")

                    For Each SpesaPerConto In SpesePerConto

                        ' Only registrations changed or created during this run are checked and
                        ' saved.
                        If SpesaPerConto.State <> PerState.psNoModificato Then

                            InfoAggiuntiva = DirectCast(SpesaPerConto.TagVirtuale, CGestoreImportaDati_InfoDatoImportato)

                            ' The placeholder invoice set during row reading has Id -1; such
                            ' registrations are reported with their invoice, supplier and row
                            ' text, and are then ignored.
                            If (Not SpesaPerConto.Ignora) AndAlso (SpesaPerConto.LinkFatturaRitenutaAcconto.Id = -1) Then

                                'se non trova la fattura la marchio con lo stesso messaggio
                                MsgErr = cCODERR_DocumentoNonTrovato & " - impossibile trovare la spesa con la fattura"
                                If InfoAggiuntiva.NumeroFattura <> "" Then
                                    MsgErr = MsgErr & " n. " & InfoAggiuntiva.NumeroFattura
                                End If

                                If InfoAggiuntiva.Fornitore <> "" Then
                                    MsgErr = MsgErr & " emessa da " & InfoAggiuntiva.Fornitore
                                End If
                                MsgErr = MsgErr & vbCrLf
                                MsgErr = MsgErr & "collegata a: " & InfoAggiuntiva.TestoRiga

                                Dim ObjMsg As New CMessaggio(My.Resources.Lvw_Errore16, MsgErr, DefNomeCapitolo, "", False)
                                LOG_AggiungiMessaggio(LOG, ObjMsg, 999, StringSplitOptions.RemoveEmptyEntries, -1)

                                SpesaPerConto.Ignora = True
                                pImportazioneSpeseStampaFallito = True

                            End If

                            If Not SpesaPerConto.Ignora Then

                                Desc = SpesaPerConto.GetDescrizione(True, " - ")
                                attesa.Mostra(Desc, "")

                                Dim Fattura As CFattura = Nothing
                                If (SpesaPerConto.Fatture.Count > 0) Then
                                    Fattura = SpesaPerConto.Fatture.Item(0)

                                    ' Only new invoices (Id 0) get their totals computed here;
                                    ' invoices already saved keep their stored values.
                                    If Fattura.Id = 0 Then

                                        ' Netto is the sum of the detail amounts. The matching
                                        ' withholding registration is found by its tag, compared
                                        ' lowercase and without spaces, and then linked to this
                                        ' invoice.
                                        Fattura.Netto = SpesaPerConto.Dettagli.SommaDiCampo("Importo", False)
                                        Ritenuta_Import_Tot = 0

                                        TagSpesaRitenuta = GetTagSpesaRitenuta(Esercizio, Fattura.Numero, Fattura.Data, Fattura.LinkAnagrafica.RagioneSociale, DefNomeCapitolo)
                                        TagSpesaRitenuta = TagSpesaRitenuta.ToLower.Replace(" ", "")
                                        For Each rarc As CRegistrazioneContabile In listaRA_Scritte
                                            If rarc.SysUtils.ToLower.Replace(" ", "").Contains(TagSpesaRitenuta) Then
                                                Ritenuta_Import_Tot = rarc.Dettagli.SommaDiCampo("Importo", False)
                                                rarc.LinkFatturaRitenutaAcconto = Fattura
                                                Exit For
                                            End If
                                        Next

                                        ' With no matching withholding the amount stays 0. For
                                        ' example, a Netto of 1000 and a withholding of 200 give a
                                        ' Totale of 1200.
                                        Fattura.RitenutaAcconto = Ritenuta_Import_Tot
                                        Fattura.Totale = Fattura.Netto + Fattura.RitenutaAcconto
                                        CompletaFattura(Fattura)


                                    End If
                                End If

                                If MainController().IsDebugging Then
                                    If (SpesaPerConto.Descrizione.ToLower.StartsWith("ritenuta")) AndAlso (Not AssignedAndSet(SpesaPerConto.LinkFatturaRitenutaAcconto)) Then
                                        Stop
                                    End If
                                End If


                                ' A failed save stops the loop at once: the registrations after it
                                ' are not saved, the summary counts are not logged, and False is
                                ' returned.
                                If SpesaPerConto.Persisti(True, True, False, Nothing, False, True, True) = ErrorCodes.NO_ERROR Then

                                    contspese += 1

                                Else

                                    MsgErr = cCODERR_PersistiFallito & " -  errore salvataggio spesa: " & Desc
                                    Dim ObjMsg As New CMessaggio(My.Resources.Lvw_Errore16, MsgErr, DefNomeCapitolo, "", False)
                                    LOG.Add(ObjMsg)

                                    attesa.Close()
                                    If Not pProgresso Is Nothing Then pProgresso.Termina()
                                    Return False
                                End If

                            Else

                                ' Ignored registrations are passed to Ricarica instead of
                                ' Persisti, so the changes made to them in this run are not saved.
                                SpesaPerConto.Ricarica(TipoCaricamentoFigli.Immediato)

                            End If

                        End If
                    Next

                    attesa.Close()

                End If

            End If

        End If 'fine check file csv non vuoto

        ' Closes the progress window on the paths that reach this point.
        If Not pProgresso Is Nothing Then
            pProgresso.Termina()
        End If

        ' Counts are logged even when the exercise was missing; in that case they are all zero.
        If Not FileVuoto Then

            MsgErr = "Aggiornati " & ok & " capitoli"

            Dim ObjMsg As New CMessaggio(My.Resources.Lvw_Info16, MsgErr, DefNomeCapitolo, "", False)
            LOG.Add(ObjMsg)

            MsgErr = "Aggiornati " & contSSC & " sottocapitoli"
            ObjMsg = New CMessaggio(My.Resources.Lvw_Info16, MsgErr, DefNomeCapitolo, "", False)
            LOG.Add(ObjMsg)

            MsgErr = "Aggiornate " & contspese & " spese"
            ObjMsg = New CMessaggio(My.Resources.Lvw_Info16, MsgErr, DefNomeCapitolo, "", False)
            LOG.Add(ObjMsg)

        End If

        ' Fires when no header row with a group column was ever read, including when the file was
        ' empty or there was no exercise.
        If (NdxIntestCapitolo = -1 Or NdxIntestGruppoSpesa = -1) Then

            CreaMessaggioIntestazioniNonValide(DefNomeCapitolo)
            pImportazioneSpeseStampaFallito = True

        End If

        If pImportazioneSpeseStampaFallito Then

            Dim ObjMsg As New CMessaggio(My.Resources.Lvw_Errore16, "Alcuni dati non sono stati importati", DefNomeCapitolo, "", False)
            LOG.Add(ObjMsg)

        Else
            ' The file path is cleared only on a fully successful import; after any failure it
            ' stays set so the file can be imported again.
            FileSpesePerConto = ""
        End If

        ' True only when no row, header, lookup or save failed.
        Return (Not pImportazioneSpeseStampaFallito)

    End Function


End Class
