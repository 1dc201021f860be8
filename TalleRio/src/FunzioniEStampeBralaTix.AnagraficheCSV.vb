' Helpers for personal-expense print rows, person selection, link-label captions, catalogue lookup
' and creation, text file reading, and CSV people import. Most helpers stand alone. The CSV import
' chains them: CSV_ImportaAnagrafiche uses CSV_GetValoreCampo, which uses CSV_GetIndiceCampo, to
' pull key fields from each row, then hands the row to the person object and saves it.
' CSV_GSI_ImportaAnagrafiche instead reads a multi-line layout in which each person spans several
' lines. Its loop flags carry state from one line to the next, so the order of lines matters.
Imports MSControls

Partial  Public Module FunzioniEStampeBralaTix



    ''' <summary>
    ''' Builds one print detail row from a personal expense line, taking person, unit, entry and
    ''' amount data through the LinkQuota and LinkRegistrazioneContabile links. When the expense is
    ''' not assigned, the empty detail is returned as is.
    ''' </summary>
    Public Function CR_CreaDettaglioSpesaPersonale(pSpesaPersonale As CRegistrazioneContabile_Dettaglio, Optional pIdCollegamento As Integer = 0, Optional pIncludiNumRif As Boolean = True) As CStampaGenerica_Dettaglio
        Dim ris As New CStampaGenerica_Dettaglio

        If Assigned(pSpesaPersonale) Then
            Dim idAnagrafica As Integer = pSpesaPersonale.LinkQuota.LinkAnagrafica.Id
            ' The first column is the person's name followed by the person id, so two people with
            ' the same name stay distinct.
            ris.PosizioneC1 = pSpesaPersonale.LinkQuota.LinkAnagrafica.RagioneSociale & " " & idAnagrafica

            ris.PosizioneC2 = pSpesaPersonale.LinkQuota.LinkUI.StringaPosizione(True, True, True, True, True)
            ris.Intero1 = idAnagrafica
            ris.Intero2 = pSpesaPersonale.LinkQuota.Id
            pSpesaPersonale.LinkQuota.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(ris.Testo1)
            ris.Testo2 = pSpesaPersonale.LinkRegistrazioneContabile.Numero
            ris.Testo3 = pSpesaPersonale.LinkRegistrazioneContabile.Descrizione
            Dim numRif As String = ""
            ' With pIncludiNumRif set, Testo4 is built from "n. rif. " plus the entry number and
            ' then the line description, joined by a space; with it cleared, only the description
            ' is passed in.
            If pIncludiNumRif Then
                numRif = "n. rif. " & pSpesaPersonale.LinkRegistrazioneContabile.Numero
            End If
            ris.Testo4 = Txt_ConcatenaStringa(numRif, pSpesaPersonale.Descrizione, " ", False)
            ris.Data1 = pSpesaPersonale.LinkRegistrazioneContabile.Data
            ris.Importo1 = pSpesaPersonale.Importo
            ' Id1 carries whatever link id the caller passed, 0 by default.
            ris.Id1 = pIdCollegamento
        End If

        Return ris
    End Function

    ''' <summary>
    ''' Mostra l'elenco delle anagrafiche 
    ''' </summary>
    ''' <param name="pFormChiamante"></param>
    ''' <param name="pControlChiamante"></param>
    ''' <param name="pCondominio"></param>
    ''' <param name="pAnagraficheGiàSelezionate"></param>
    ''' <returns></returns>
    Public Function SelezionaAnagrafiche(pFormChiamante As Form, pControlChiamante As Control, Optional pCondominio As CCondominio = Nothing, Optional pEsercizio As CEsercizio = Nothing, Optional pSender As Object = Nothing, Optional pAnagraficheGiàSelezionate As CPerCollection = Nothing, Optional pTipoScelta As eTipoSceltaCollection = eTipoSceltaCollection.NonDefinito) As CPerCollection
        ' Opens a multi-select search list over all people and returns the ones the user picked,
        ' or Nothing when the form does not report confirmation.
        Dim mRis As New CPerCollection(True, pFormChiamante, MainDB)
        Dim mSelezionati As CPerCollection

        Dim condominio As CCondominio = pCondominio

        mRis.CaricaElementi(GetType(CAnagrafica), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        mRis.StatoDiRicerca = True
        mRis.MultiSelezione = True
        ' Starts with nothing selected. Earlier choices are passed to the form only through the
        ' Parametri string built below.
        mRis.SetTuttiSelezionati(False, pFormChiamante)
        mRis.TipoScelta = pTipoScelta
        Dim parametri As String = ""
        ' Parametri is a single pipe-joined sequence of key|value pairs. For example, year 12,
        ' building code A01 and already chosen ids 5 and 7 give
        ' "Esercizio|12|CodCond|A01|id|5|id|7".
        If AssignedAndSet(pEsercizio) Then
            parametri = Txt_ConcatenaStringa(parametri, "Esercizio|" & pEsercizio.Id, "|", False)
            ' A financial year overrides any building passed in, because the building is taken
            ' from the year itself.
            condominio = pEsercizio.LinkCondominio
        End If
        If AssignedAndSet(condominio) Then
            parametri = Txt_ConcatenaStringa(parametri, "CodCond|" & condominio.Codice, "|", False)
        End If
        If Assigned(pAnagraficheGiàSelezionate) Then
            For Each anagrafica As CAnagrafica In pAnagraficheGiàSelezionate
                parametri = Txt_ConcatenaStringa(parametri, "id|" & anagrafica.Id, "|", False)
            Next
        End If
        mRis.Parametri = parametri
        ' The selection is read only when CreaForm returns True; any other outcome yields Nothing
        ' rather than an empty collection.
        If MainController.CreaForm(mRis, pSender, pControlChiamante, Application.OpenForms.Item(0), Nothing, pFormChiamante, pFormChiamante, True, True, False) Then
            mSelezionati = mRis.Selezionati()
        Else
            mSelezionati = Nothing
        End If

        ' The list is freed and taken out of search state before returning, so callers must use
        ' only the returned collection of selected items.
        mRis.Free(pFormChiamante)
        mRis.StatoDiRicerca = False
        Return mSelezionati
    End Function

    ''' <summary>
    ''' Returns the distinct people behind a set of person-share records, loaded from the database
    ''' and sorted by company name.
    ''' </summary>
    Public Function Anagrafica_GetDaQuotePersona(ByRef pQuotePersona As CPerCollection) As CPerCollection
        Dim mRet As New CPerCollection(GetType(CAnagrafica), Nothing, Nothing)
        Dim lista As String
        ' An empty input uses "0" as the id list, which keeps the IN clause well formed.
        If pQuotePersona.Count = 0 Then
            lista = "0"
        Else
            lista = pQuotePersona.ListaValoriSeparati("Id", False, "", "", False, ", ")
        End If
        ' The sub-query maps share ids to person ids. Its DISTINCT, together with the outer IN
        ' filter, makes each person appear once even when several shares belong to them.
        Dim condizioneSottoQuery As String = "(Select distinct Id_Anagrafica From QuotePersona Where Id In (" & lista & "))"
        mRet.ListaCondizioni.AggiungiFiltro("", "Id", " IN ", condizioneSottoQuery, "", True, " AND ", "", "", Nothing, Nothing)
        mRet.ListaOrdinamenti.Add("Ragione_Sociale")
        mRet.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
        Return mRet
    End Function

    ''' <summary>
    ''' Sets the link-label caption for the selected roles. No roles shows the placeholder text, one
    ''' role shows its full description, and several show their short descriptions joined by commas.
    ''' </summary>
    Public Sub frm_LnkRuoli_Aggiorna(pFrm As Form, ByRef pLnkLabel As MSLinkLabel, ByRef pRuoli As CPerCollection, Optional pTestoNessunRuolo As String = "Nessun ruolo selezionato")
        Dim testo As String = ""
        If pRuoli.Count = 0 Then
            testo = pTestoNessunRuolo
        ElseIf pRuoli.Count = 1 Then
            Dim ruolo As CCatalogo = CType(pRuoli.Item(0), CCatalogo)
            testo = ruolo.Descrizione
        Else
            For Each ruolo As CCatalogo In pRuoli
                testo = Txt_ConcatenaStringa(testo, ruolo.DescrizioneBreve, ", ", False)
            Next
        End If
        pLnkLabel.Text = testo
    End Sub

    ''' <summary>
    ''' Sets the link-label caption for selected stairways. Nothing or an empty set means all
    ''' stairways, one shows its name, and up to pElencaFinoA are listed by name. Larger sets show
    ''' only a count.
    ''' </summary>
    Public Sub frm_LnkLabelScale_Aggiorna(pFrm As Form, ByRef pLnkLabel As MSLinkLabel, ByRef pScale As CPerCollection, Optional pElencaFinoA As Integer = 1)
        Dim numElementi As Integer = 0
        If Assigned(pScale) Then numElementi = pScale.Count
        Dim testo As String
        If numElementi = 0 Then
            testo = "Tutte le scale disponibili"
        ElseIf numElementi = 1 Then
            Dim scala As CScala = CType(pScale.Item(0), CScala)
            testo = scala.Nome
        ElseIf numElementi <= pElencaFinoA Then
            For Each scala As CScala In pScale
                testo = Txt_ConcatenaStringa(testo, scala.Nome, ", ", False)
            Next
        Else
            testo = numElementi & " Scale selezionate"
        End If
        pLnkLabel.Text = testo
    End Sub

    ''' <summary>
    ''' Sets the link-label caption for selected chapters. An empty set means all chapters, one
    ''' shows "code - name", and more show only their count.
    ''' </summary>
    Public Sub frm_LnkLabelCapitoli_Aggiorna(pFrm As Form, ByRef pLnkLabel As MSLinkLabel, ByRef pCapitoli As CPerCollection)
        Dim numElementi As Integer = 0
        Dim testo As String = ""
        If Assigned(pCapitoli) Then numElementi = pCapitoli.Count
        If numElementi = 0 Then
            testo = "Tutti i capitoli disponibili"
        ElseIf numElementi = 1 Then
            Dim capitolo As CCapitolo = CType(pCapitoli.Item(0), CCapitolo)
            testo = capitolo.Codice & " - " & capitolo.Nome
        Else
            testo = numElementi & " capitoli selezionati"
        End If
        pLnkLabel.Text = testo
    End Sub

    ''' <summary>
    ''' Returns the column position of the first mapping whose identifier matches, or -1 when there
    ''' is none. It also hands that mapping back through the ByRef parameter, which is reset to
    ''' Nothing on every call.
    ''' </summary>
    Public Function CSV_GetIndiceCampo(pIdentificativo As String, pAssociazioni As List(Of CCSV_AssociaCampo), Optional ByRef pAssociazioneTrovata As CCSV_AssociaCampo = Nothing) As Integer
        Dim res As Integer = -1
        pAssociazioneTrovata = Nothing
        For Each associazione As CCSV_AssociaCampo In pAssociazioni
            If associazione.IdentificativoCampo = pIdentificativo Then
                res = associazione.Posizione
                pAssociazioneTrovata = associazione
                Exit For
            End If
        Next
        Return res
    End Function

    ''' <summary>
    ''' Returns the trimmed value of a mapped field from a split row, or an empty string when the
    ''' field is not mapped or its column lies past the end of the row.
    ''' </summary>
    Public Function CSV_GetValoreCampo(pIdentificativo As String, pAssociazioni As List(Of CCSV_AssociaCampo), pDati() As String) As String
        Dim mRis As String = ""
        Dim associazione As CCSV_AssociaCampo = Nothing
        Dim indice As Integer = CSV_GetIndiceCampo(pIdentificativo, pAssociazioni, associazione)
        If indice = -1 Then Return mRis
        ' The column bound is checked before the forced value, so a forced value is used only when
        ' the row reaches the mapped column. For example, a row of 3 fields has upper bound 2, so
        ' index 3 gives 3 <= 3 and the result is an empty string.
        If pDati.GetUpperBound(0) + 1 <= indice Then Return mRis

        ' A non-empty forced value on the mapping takes the place of the row's data.
        If associazione.ValoreForzato <> "" Then
            mRis = associazione.ValoreForzato
        Else
            mRis = pDati(indice)
        End If
        mRis = mRis.Trim
        Return mRis
    End Function

    ''' <summary>
    ''' Finds the first contact type in the global "TipiRecapiti" collection whose Valore field
    ''' equals the text given.
    ''' </summary>
    Public Function Catalogo_GetTipoRecapito(pTipo As String) As CCatalogo
        Return CType(MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", pTipo, False, "", False, ""), CCatalogo)
    End Function

    ''' <summary>
    ''' Returns the global "Sesso" collection as is.
    ''' </summary>
    Public Function Catalogo_GetCollSesso() As CPerCollection
        Dim mRis As CPerCollection

        mRis = MainDB.TrovaCollezioneGlobale("Sesso")
        Return mRis

    End Function

    ''' <summary>
    ''' Builds a new collection holding the global bank types filtered by Valore. Values 1 and 2 are
    ''' included through pIncludiBancaPosta, and value 3 through pIncludiCassa.
    ''' </summary>
    Public Function Catalogo_GetBancaPostaCassa(Optional pIncludiBancaPosta As Boolean = True, Optional pIncludiCassa As Boolean = True) As CPerCollection
        Dim mRis As New CPerCollection(True, Nothing, MainDB)

        Dim coll As CPerCollection = MainDB.TrovaCollezioneGlobale("TipiBanca")
        ' Under the debugger, when the global collection holds more than 4 entries and neither of
        ' the two studio flags is set, execution pauses here.
        If MainController.IsDebugging() AndAlso coll.Count > 4 AndAlso Not MainInstaller.AnagraficaStudio.IsFentatix AndAlso Not MainInstaller.AnagraficaStudio.IsSolbetro Then System.Diagnostics.Debugger.Break()
        For Each tipoBanca As CCatalogo In coll
            If AssignedAndSet(tipoBanca) Then
                ' AndAlso binds tighter than OrElse, so this reads (bank flag and value 1 or 2) or
                ' (cash flag and value 3). For example, with pIncludiBancaPosta False and
                ' pIncludiCassa True, only value 3 passes.
                If pIncludiBancaPosta AndAlso (tipoBanca.Valore = 1 Or tipoBanca.Valore = 2) OrElse pIncludiCassa AndAlso tipoBanca.Valore = 3 Then
                    mRis.AggiungiNuovo(tipoBanca, -1, Nothing, True, Nothing, True)
                End If
            End If

        Next

        Return mRis
    End Function

    ''' <summary>
    ''' Returns the first item of the named global collection marked as default, or Nothing when
    ''' none is marked.
    ''' </summary>
    Public Function Catalogo_TrovaPredefinito(pNomeCollezione As String) As CCatalogo
        Dim coll As CPerCollection = MainDB.TrovaCollezioneGlobale(pNomeCollezione)
        For Each catalogo As CCatalogo In coll
            If catalogo.GetPredefinito(Nothing) Then
                Return catalogo
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a common-property catalogue item and saves it only when pSalva is set. The object is
    ''' returned either way, so callers that pass False get an unsaved item.
    ''' </summary>
    Public Function CreaCatalogoBeneComune(pSalva As Boolean, pTipo As CCatalogo, pCodice As String, pDescrizione As String, pAttivo As Boolean) As CCatalogoBeneComuni
        Dim res As New CCatalogoBeneComuni
        res.Descrizione = pDescrizione
        res.Codice = pCodice
        res.LinkTipo = pTipo
        res.Attivo = pAttivo
        If pSalva Then

            res.Persisti(True, True, False, Nothing, False, True, True)
        End If
        Return res
    End Function

    ''' <summary>
    ''' cerca se il CCatalogo esiste. Se non esiste lo crea.
    ''' Si noti che non puoi avere valori uguali, anche di descrizioni diverse.
    ''' ES: non puoi avere  Fatture Altro (descr breve = Altro) che viene inserita ad un gruppo diverso da sol o fatt
    ''' </summary>
    ''' <param name="pNomeCollezione"></param>
    ''' <param name="pDescrizioneBreve"></param>
    ''' <param name="pDescrizione"></param>
    ''' <param name="pVerificaEsistenza">Se impostato a false, crea senza verificare prima se esiste. Attenzione alla coerenza dei dati!</param>
    ''' <returns></returns>
    Public Function CatalogoGlobale_Crea(pNomeCollezione As String, pDescrizioneBreve As String, pDescrizione As String, Optional pVerificaEsistenza As Boolean = True, Optional ByRef pLog As List(Of CMessaggio) = Nothing, Optional pProtetto As Boolean = False, Optional pModelloDiTesto As Boolean = False, Optional pValore As String = "", Optional pDescrizionePlurale As String = "", Optional pPosizione As Integer = 0, Optional pScriviLogSeErrore As Boolean = False) As CCatalogo
        ' The existence lookup uses one key only, chosen in priority order: Valore if given,
        ' otherwise the short description, otherwise the full description.
        Dim res As CCatalogo = Nothing
        If pVerificaEsistenza Then
            If pValore <> "" Then
                res = CatalogoGlobale_Esiste(pNomeCollezione, pValore, "Valore", False, Nothing, False, 5)
            ElseIf pDescrizioneBreve <> "" Then
                res = CatalogoGlobale_Esiste(pNomeCollezione, pDescrizioneBreve, "Descrizione_Breve", False, Nothing, False, 5)
            Else
                res = CatalogoGlobale_Esiste(pNomeCollezione, pDescrizione, "Descrizione", False, Nothing, False, 5)
            End If
        End If

        If Not Assigned(res) Then
            ' A new item is created only when the lookup found nothing or was skipped. Under the
            ' debugger, an empty description pauses execution.
            If MainController.IsDebugging AndAlso pDescrizione = "" Then System.Diagnostics.Debugger.Break()
            ' The new item is added to the global collection before it is saved.
            res = MainDB.TrovaCollezioneGlobale(pNomeCollezione).AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
            res.DescrizioneBreve = pDescrizioneBreve
            res.Descrizione = pDescrizione
            ' The plural description falls back to the singular one when none is given.
            res.DescrizionePlurale = IIf(pDescrizionePlurale <> "", pDescrizionePlurale, pDescrizione)
            res.Proteggi = pProtetto
            res.Valore = pValore
            ' A position of 0 means none was given. Any other value is written both to the raw
            ' "posizione" field and to the Posizione property.
            If pPosizione <> 0 Then
                res.getCampo("posizione").AsInteger = pPosizione
                res.Posizione = pPosizione
            End If
            If pModelloDiTesto Then res.SysUtils = "Testo"
            ' A non-zero result from Persisti is taken as failure, and the function then returns
            ' Nothing. A success message is added to pLog only when the save succeeds and a log
            ' list was passed.
            If res.Persisti(False, False, True, Nothing, False, True, True) <> 0 Then
                res = Nothing
            Else
                If Assigned(pLog) Then
                    Dim tmp As New CMessaggio(Nothing, "", "", "", False)
                    tmp.Icona = My.Resources.Lvw_Ok16
                    tmp.Testo = "Creato """ & pDescrizione & """"
                    tmp.Gruppo = pNomeCollezione
                    pLog.Add(tmp)
                End If
            End If
        End If
        ' The error log entry is written only on request, and it covers both a failed save and any
        ' other path that leaves no usable result.
        If pScriviLogSeErrore AndAlso Not AssignedAndSet(res) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: " & pNomeCollezione & " - " & pValore, "Crea catalogo", "", Nothing)
        End If
        Return res
    End Function


    ''' <summary>
    ''' Imports people from CSV lines and returns False when at least one processed person could not
    ''' be saved. Empty or missing input returns True without doing anything.
    ''' </summary>
    Public Function CSV_ImportaAnagrafiche(ByRef pLog As List(Of CMessaggio), ByRef pGestoreImportazione As CGestoreImportaDati, pCodiceImportazione As String, ByRef pRighe() As String, pAssociazioni As List(Of CCSV_AssociaCampo), pIgnoraPrimaRiga As Boolean, Optional pMostraProgresso As Boolean = True, Optional pSeparatore As String = "|", Optional pInterpretaRecapiti As Boolean = False, Optional pRichiamaScorporoCF As Boolean = False) As Boolean
        Dim mConferma As Boolean = True
        If Not pRighe Is Nothing AndAlso UBound(pRighe) >= 0 Then
            Dim num As Integer = UBound(pRighe)

            Dim elencoAnagrafiche As New CPerCollection(True, Nothing, MainDB)
            ' Loads all existing people into a collection. Newly saved people are added to it, and
            ' the whole set is passed to the tax-code split step at the end when requested.
            elencoAnagrafiche.CaricaElementi(GetType(CAnagrafica), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
            Dim i As Integer
            Dim anagrafica As New CAnagrafica
            Dim inizio As Integer = 0
            ' With pIgnoraPrimaRiga set, the first line is skipped as a header.
            If pIgnoraPrimaRiga Then inizio = 1
            ' Inputs whose last index is 20 or less get no progress window. Larger ones refresh it
            ' every 20 rows.
            If num <= 20 Then pMostraProgresso = False
            Dim lp As frmProgressBar = Nothing
            If pMostraProgresso Then
                lp = New frmProgressBar
                lp.Inizializza(0, num, Nothing)
                lp.Show()
                lp.Aggiorna(0, "Importazione dati", "Elaborazione...")
            End If
            For i = inizio To num

                Dim riga As String = pRighe(i)
                ' Lines made only of separators and spaces are skipped.
                If riga.Replace(pSeparatore, "").Trim = "" Then Continue For
                anagrafica = New CAnagrafica
                Dim dati() As String = riga.Split(pSeparatore)

                Dim cf As String = CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_CodiceFiscale, pAssociazioni, dati)
                Dim pi As String = CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_PiVa, pAssociazioni, dati)
                Dim ragSoc As String = CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_RagioneSociale, pAssociazioni, dati)
                ' A row is skipped when tax code, VAT number and company name are all empty, since
                ' none of them can identify a person.
                If cf & pi & ragSoc = "" Then
                    Continue For
                End If
                If anagrafica.CSV_Importa(pGestoreImportazione, pCodiceImportazione, riga, pAssociazioni, pSeparatore, pLog, pInterpretaRecapiti, "") Then
                    ' Only people whose state shows a change are saved. An unchanged result is
                    ' neither saved nor logged.
                    If anagrafica.State <> PerState.psNoModificato Then
                        Dim descr As String
                        Dim img As Image
                        Dim msg As CMessaggio
                        If anagrafica.Persisti(True, False, False, Nothing, False, True, True) = 0 Then
                            descr = anagrafica.RagioneSociale & " - OK"
                            img = My.Resources.Lvw_Ok16
                            msg = New CMessaggio(img, descr, "", "", False)
                            msg.Gruppo = "Importati"
                            pLog.Add(msg)
                            ' Only successfully saved people join the list passed to the tax-code
                            ' split step.
                            elencoAnagrafiche.AggiungiNuovo(anagrafica, -1, Nothing, True, Nothing, True)
                        Else
                            descr = anagrafica.RagioneSociale & " è stato elaborato ma non è stato salvato nel database"
                            img = My.Resources.Lvw_Errore16
                            msg = New CMessaggio(img, descr, "", "", False)
                            msg.Gruppo = "Errori"
                            pLog.Add(msg)
                            mConferma = False
                        End If
                    End If
                End If

                If pMostraProgresso Then
                    If i Mod 20 = 0 Then lp.Aggiorna(i, "Importazione dati", "Elaborati " & i & " elementi...")
                End If
            Next
            If pMostraProgresso Then lp.Close()
            If pRichiamaScorporoCF Then
                ScorporaCodiceFiscaleAnagrafiche(elencoAnagrafiche, pLog, "Scorporo codici fiscali")
            End If
        End If
        Return mConferma
    End Function

    ''' <summary>
    ''' Reads a whole file and splits it into lines, returning Nothing for a file whose text is
    ''' empty.
    ''' </summary>
    Public Function FILE_GetRigheTestoComeVettore(pPercorsoFile As String, Optional pSeparators() As Char = Nothing) As String()
        Dim testo As String = FILE_ReadAllText(pPercorsoFile, True, "")
        If testo <> "" Then
            Return TESTO_GetVettoreStringa(testo, pSeparators, StringSplitOptions.RemoveEmptyEntries)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads a file line by line, changing each line to upper or lower case when asked. Unlike the
    ''' array version above, blank lines are kept.
    ''' </summary>
    Public Function File_GetRigheTestoComeLista(pFile As String, Optional pTrasformaTesto As eMaiuscoloMinuscolo = eMaiuscoloMinuscolo.NonDefinito) As List(Of String)
        Dim mRis As New List(Of String)
        Dim file As System.IO.StreamReader
        Dim line As String
        file = New System.IO.StreamReader(pFile)
        line = file.ReadLine
        Do While Not (line Is Nothing)
            Dim trasf As String = line
            If pTrasformaTesto = eMaiuscoloMinuscolo.Maiuscolo Then
                trasf = trasf.ToUpper
            ElseIf pTrasformaTesto = eMaiuscoloMinuscolo.Minuscolo Then
                trasf = trasf.ToLower

            End If
            mRis.Add(trasf)
            line = file.ReadLine
        Loop
        file.Close()
        Return mRis
    End Function

    ''' <summary>
    ''' Splits text on the given separators, or on CR and LF when none are given, and returns
    ''' Nothing for empty text. With the default RemoveEmptyEntries, "a" CR LF CR LF "b" gives just
    ''' "a" and "b".
    ''' </summary>
    Public Function TESTO_GetVettoreStringa(pTesto As String, Optional pSeparators() As Char = Nothing, Optional pOpzioni As StringSplitOptions = StringSplitOptions.RemoveEmptyEntries) As String()
        Dim righe() As String = Nothing
        If pTesto <> "" Then
            If pSeparators Is Nothing Then
                pSeparators = {ControlChars.Cr, ControlChars.Lf}
            End If
            righe = pTesto.Split(pSeparators, pOpzioni)

        End If
        Return righe
    End Function

    ''' <summary>
    ''' Imports people from a pipe-separated text file in which each person spans several lines: an
    ''' upper-case name line, then optional street lines, then a numeric postcode line with town and
    ''' province that completes and saves the person. The results are then shown in a message
    ''' window.
    ''' </summary>
    Public Sub CSV_GSI_ImportaAnagrafiche(pPercorsoFile As String, Optional pMostraProgresso As Boolean = True)
        Dim testo As String
        Dim messaggio As CMessaggio
        Dim log As New List(Of CMessaggio)

        Dim anagrafica As New CAnagrafica
        Dim anagrAttiva As Boolean
        Dim i As Integer, cc As Integer
        Dim msg As String

        Dim indirizzoResidenza As CIndirizzo
        Dim indirizzoDomicilio As CIndirizzo
        Dim indirizzoCorrispondenza As CIndirizzo

        Dim anagrInCompilazione As Boolean

        ' The catalogue item with id 180 is used as the title for every newly created person.
        Dim catVecchioProp As CCatalogo = MainDB.CaricaOggettoDaCampoNumerico(GetType(CCatalogo), "id", 180, True)
        Dim righeFile() As String
        Dim righe() As String
        testo = FILE_ReadAllText(pPercorsoFile, True, "")
        If testo <> "" Then
            ' The text is split on CR only, so the LF and tab characters left on each line are
            ' removed below.
            righeFile = testo.Split(ControlChars.Cr)
            Dim max As Integer = UBound(righeFile)
            cc = 0
            If max <= 20 Then pMostraProgresso = False
            Dim lp As frmProgressBar = Nothing
            If pMostraProgresso Then
                lp = New frmProgressBar
                lp.Inizializza(0, max, Nothing)
                lp.Show()
                lp.Aggiorna(0, "Importazione dati", "Creazione quote...")
            End If
            ' The Finally block closes the progress window even if a line throws, for example a
            ' name line with fewer than three fields, where righe(2) does not exist.
            Try
            For i = 0 To max
                testo = righeFile(i)
                testo = testo.Replace(vbCrLf, "")
                testo = testo.Replace(vbLf, "")
                testo = testo.Replace(vbTab, "")
                righe = testo.Split("|"c)
                If Trim(righe(0)) <> "" Then
                    ' A first field that is not numeric and already equals its upper-case form
                    ' starts a new person. An all-capitals street line would also be read this
                    ' way.
                    If Not IsNumeric(righe(0).Trim) AndAlso Trim(righe(0)).ToUpper = Trim(righe(0)) Then
                        ' A new name arriving while the previous person is still waiting for a
                        ' postcode line logs the previous one as incomplete; that person is never
                        ' saved.
                        If anagrInCompilazione Then
                            msg = anagrafica.RagioneSociale & " non è stato completato, mancano dati (es. indirizzo)?"
                            messaggio = New CMessaggio(My.Resources.Lvw_Errore16, msg, "", "", False)
                            messaggio.Gruppo = "Errori"
                            log.Add(messaggio)
                            anagrInCompilazione = False
                        End If
                        ' The name is the first and third fields joined by a space. A person with
                        ' that name already in the database is marked active, so the address lines
                        ' that follow are ignored and that person is not changed.
                        anagrafica = MainDB.CaricaOggettoDaCampoTesto(GetType(CAnagrafica), "Ragione_Sociale", Trim(righe(0) & " " & righe(2)), False, True, False)
                        If anagrafica Is Nothing Then
                            anagrafica = New CAnagrafica
                            indirizzoResidenza = Nothing
                            anagrAttiva = False
                            anagrInCompilazione = True
                            anagrafica.RagioneSociale = Trim(righe(0) & " " & righe(2))
                            anagrafica.LinkTitolo = catVecchioProp
                        Else
                            anagrAttiva = True
                        End If
                    Else
                        ' Address lines are applied only to a new person still waiting for its
                        ' postcode line. A numeric line for an active person, or one with no
                        ' pending person, is ignored.
                        If Not anagrAttiva Then
                            If Not IsNumeric(righe(0).Trim) Then
                                indirizzoResidenza = anagrafica.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Residenza)
                                ' Each non-numeric line replaces the residence street, so only the
                                ' last street line before the postcode line is kept.
                                indirizzoResidenza.Indirizzo = righe(0).Trim
                            ElseIf IsNumeric(righe(0).Trim) Then
                                If indirizzoResidenza Is Nothing Then indirizzoResidenza = anagrafica.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Residenza)
                                indirizzoResidenza.CAP = righe(0).Trim
                                indirizzoResidenza.Comune = righe(1).Trim
                                indirizzoResidenza.Provincia = righe(2).Trim
                                ' The completed residence address is copied into the domicile and
                                ' postal addresses, so all three match.
                                indirizzoDomicilio = anagrafica.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Domicilio)
                                indirizzoResidenza.Clona(False, indirizzoDomicilio, "", True, False, False, Nothing)
                                indirizzoCorrispondenza = anagrafica.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale)
                                indirizzoResidenza.Clona(False, indirizzoCorrispondenza, "", True, False, False, Nothing)
                                If anagrafica.Persisti(True, False, False, Nothing, False, True, True) = 0 Then
                                    ' cc counts only people that were saved successfully, and that
                                    ' count appears in the final summary.
                                    cc += 1
                                    msg = anagrafica.RagioneSociale & " - OK"
                                    messaggio = New CMessaggio(My.Resources.Lvw_Ok16, msg, "", "", False)
                                    messaggio.Gruppo = "Importati"
                                    log.Add(messaggio)
                                Else
                                    msg = anagrafica.RagioneSociale & " è stato importato ma non è stato salvato nel database"
                                    messaggio = New CMessaggio(My.Resources.Lvw_Errore16, msg, "", "", False)
                                    messaggio.Gruppo = "Errori"
                                    log.Add(messaggio)
                                End If
                                ' After a save attempt, whether it succeeded or failed, further
                                ' address lines are ignored until the next name line.
                                anagrAttiva = True
                                anagrInCompilazione = False
                            End If
                        End If
                    End If
                End If
                If pMostraProgresso Then
                    If i Mod 20 = 0 Then lp.Aggiorna(i, "Importazione dati", "Importati " & i & " elementi...")
                End If
            Next
            Finally
            If pMostraProgresso Then lp.Close()
            End Try

            ' The summary window opens only when at least one message was logged.
            If log.Count > 0 Then
                msg = "Importate " & cc & " anagrafiche"
                frmMessaggio.Carica(eTipoFrmMessaggio.ScegliAzione, log, "IMPOSTAZIONE ANAGRAFICHE GSI", "", "Risultato importazione anagrafiche", msg, Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
            End If
        End If
    End Sub


End Module
