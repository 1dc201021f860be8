' Gathers shared helpers for the condominium program: collection filters and de-duplication over
' persisted objects, supplier links saved to the database, fiscal catalogue code tests, text and
' URL normalisation, unit and encoding conversions, and dialogs for fonts, colours and
' confirmations. Most functions take a CPerCollection or a persisted element, read links such as
' LinkEsercizio or LinkAmministratore, and either build a new collection or call Persisti/Elimina
' and check for ErrorCode.NO_PROBLEM. Database changes are reported to the user with MSMsgBox or a
' summary form. Font_CreaStringaValori and Font_InizializzaDaStringaValori form a pair and must
' use the same separator.
Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports TASTE_ANACI.CGM_Tasto
Imports MSWordFinestra
Imports MSFormAValue

Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>
    ''' Builds a new collection typed as CCondominio with only the items whose Ceduto flag is False,
    ''' in input order; the input collection is not changed.
    ''' </summary>
    Public Function CONDOMINI_GetNonCeduti(ByRef pCondomini As CPerCollection) As CPerCollection

        Dim condominio As CCondominio

        CONDOMINI_GetNonCeduti = New CPerCollection(GetType(CCondominio))
        For Each condominio In pCondomini
            If Not condominio.Ceduto Then
                CONDOMINI_GetNonCeduti.AggiungiNuovo(condominio)
            End If
        Next condominio
    End Function

    ''' <summary>
    ''' Sets Ceduto on every item, but saves only items whose state is no longer psNoModificato. A
    ''' failed save does not stop the loop, so the other items are still saved and the result is
    ''' False if at least one save failed.
    ''' </summary>
    Public Function CONDOMINI_ImpostaStatoCeduto(ByRef pCondomini As CPerCollection, ByVal pNuovoValore As Boolean) As Boolean

        Dim condominio As CCondominio

        CONDOMINI_ImpostaStatoCeduto = True
        For Each condominio In pCondomini
            condominio.Ceduto = pNuovoValore
            If Not condominio.State = PerState.psNoModificato Then
                If Not condominio.Persisti(True, , , , , , True) = ErrorCode.NO_PROBLEM Then CONDOMINI_ImpostaStatoCeduto = False
            End If
        Next condominio
    End Function

    ''' <summary>
    ''' Wraps a single element in a collection typed with the element's runtime type. Passing
    ''' Nothing returns Nothing, and the debugger stops only when debugging.
    ''' </summary>
    Public Function COLL_DaElemento(ByRef pElemento As CPerElement) As CPerCollection

        COLL_DaElemento = Nothing
        If pElemento Is Nothing Then
            If MainController.IsDebugging Then Stop
        Else
            COLL_DaElemento = New CPerCollection(pElemento.GetType())
            COLL_DaElemento.AggiungiNuovo(pElemento)
        End If
    End Function

    Public Function COLL_MergeElementi(ByRef pElementiAttuali As CPerCollection, ByRef pElementiDaMantenere As CPerCollection, Optional ByVal pInvalidaElementiNonMantenuti As Boolean = True) As Boolean

        Return True
    End Function


    ''' <summary>
    ''' A No answer to the first question returns Cancel without asking anything else. A Yes answer
    ''' returns the answer from the second question, so callers see Yes, No or Cancel.
    ''' </summary>
    Public Function ESERCIZIO_GirocontoConguaglio_ChiediAssegnaSaldoProprietarioAttuale(ByRef pEsercizioOrigine As CEsercizio, ByRef pEsercizioDestinazione As CEsercizio) As MsgBoxResult

        If MSMsgBox("Si desidera effettuare un giroconto tra esercizi trasportando il conguaglio finale di """ & pEsercizioOrigine.NomeEsteso & """ come spesa personale all'interno di """ & pEsercizioDestinazione.NomeEsteso & """?", , MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            ESERCIZIO_GirocontoConguaglio_ChiediAssegnaSaldoProprietarioAttuale = ESERCIZIO_ChiediAssegnaSaldoProprietarioAttuale(pEsercizioOrigine, pEsercizioDestinazione)
        Else
            ESERCIZIO_GirocontoConguaglio_ChiediAssegnaSaldoProprietarioAttuale = MsgBoxResult.Cancel
        End If
    End Function

    ''' <summary>
    ''' The program parameter decides which button is the default. When it is true the first button
    ''' (Yes) is pre-selected, otherwise the second (No).
    ''' </summary>
    Public Function ESERCIZIO_ChiediAssegnaSaldoProprietarioAttuale(ByRef pEsercizioOrigine As CEsercizio, ByRef pEsercizioDestinazione As CEsercizio) As MsgBoxResult

        Dim para As CParametroSistema
        Dim msg As String
        Dim bottoni As MsgBoxStyle

        para = GetParametroProgramma("Contabilità", "AssegnaSaldiAlProprietario", True)
        msg = "Esercizio origine: " & pEsercizioOrigine.NomeEsteso & vbCrLf & "Esercizio destinazione: " & pEsercizioDestinazione.NomeEsteso & vbCrLf & vbCrLf & _
            "Si desidera assegnare ai proprietari attuali il saldo delle persone non più presenti nel condominio?" & vbCrLf & vbCrLf & _
            "- rispondendo SI il saldo finale sarà assegnato al proprietario attuale" & vbCrLf & _
            "- rispondendo NO il saldo finale rimarrà collegato al nominativo originale"
        ' OkCancel (1) Or AbortRetryIgnore (2) gives 3, the value of YesNoCancel, so the box shows
        ' Yes, No and Cancel. Adding a DefaultButton flag afterwards works because those bits are
        ' still clear.
        bottoni = MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question
        If para.ValoreBooleano Then bottoni += MsgBoxStyle.DefaultButton1 Else bottoni += MsgBoxStyle.DefaultButton2
        ESERCIZIO_ChiediAssegnaSaldoProprietarioAttuale = MSMsgBox(msg, , bottoni)
    End Function

    ''' <summary>
    ''' Queries the database directly for a supplier link row matching both the condominium id and
    ''' the registry id. It returns the first match, or Nothing when there is none, so it works as
    ''' an existence test and a lookup.
    ''' </summary>
    Public Function FornitoriCondominio_Esiste(ByRef pCondominio As CCondominio, ByRef pFornitore As CAnagrafica) As CPerElement

        Dim collFornitori As CPerCollection

        collFornitori = New CPerCollection(GetType(CFornitoreCondominio))
        collFornitori.ListaCondizioni.AggiungiFiltro("", "id_condominio", " = ", pCondominio.Id)
        collFornitori.ListaCondizioni.AggiungiFiltro("", "id_anagrafica", " = ", pFornitore.Id)
        collFornitori.Carica(True)
        If collFornitori.Count > 0 Then
            FornitoriCondominio_Esiste = collFornitori.Item(0)
        Else
            FornitoriCondominio_Esiste = Nothing
        End If
    End Function

    ''' <summary>
    ''' Checks for an existing link first so the same supplier is not linked twice. On success the
    ''' condominium's supplier list is reloaded and the condominium is marked unmodified, because
    ''' the new link is already saved and must not appear as a pending change on the condominium.
    ''' </summary>
    Public Function FornitoriCondominio_Aggiungi(ByRef pCondominio As CCondominio, ByRef pFornitore As CAnagrafica) As Boolean

        Dim fornitore As CFornitoreCondominio

        If AssignedAndSet(FornitoriCondominio_Esiste(pCondominio, pFornitore)) Then
            MSMsgBox("Il fornitore " & pFornitore.RagioneSociale & " è già associato a " & pCondominio.SysDescrizioneBreve, , MsgBoxStyle.Exclamation)
        Else
            fornitore = New CFornitoreCondominio
            fornitore.LinkCondominio = pCondominio
            fornitore.LinkAnagrafica = pFornitore
            If fornitore.Persisti(True, , , , , , True) = ErrorCode.NO_PROBLEM Then
                MSMsgBox("Il fornitore " & pFornitore.RagioneSociale & " è stato inserito tra i principali fornitori di " & pCondominio.SysDescrizioneBreve, , MsgBoxStyle.Information)
                pCondominio.Fornitori.Ricarica()
                If Not pCondominio.State = PerState.psNoModificato Then pCondominio.SetState(PerState.psNoModificato)
                Return True
            Else
                MSMsgBox("Errore durante l'inserimento del fornitore " & pFornitore.RagioneSociale & " tra i principali fornitori di " & pCondominio.SysDescrizioneBreve & ", operazione annullata!", , MsgBoxStyle.Critical)
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns False without any message when the supplier is not linked. ForzaPersistenza is set
    ''' on the found link before Elimina is called; on success the same reload and state reset as in
    ''' FornitoriCondominio_Aggiungi follow.
    ''' </summary>
    Public Function FornitoriCondominio_Rimuovi(ByRef pCondominio As CCondominio, ByRef pFornitore As CAnagrafica) As Boolean

        Dim fornitore As CFornitoreCondominio

        fornitore = FornitoriCondominio_Esiste(pCondominio, pFornitore)
        If AssignedAndSet(fornitore) Then
            fornitore.ForzaPersistenza = True
            If fornitore.Elimina(True, True) = ErrorCode.NO_PROBLEM Then
                MSMsgBox("Il fornitore " & pFornitore.RagioneSociale & " è stato rimosso dai principali fornitori di " & pCondominio.SysDescrizioneBreve, , MsgBoxStyle.Information)
                pCondominio.Fornitori.Ricarica()
                If Not pCondominio.State = PerState.psNoModificato Then pCondominio.SetState(PerState.psNoModificato)
                Return True
            Else
                MSMsgBox("Errore durante la rimozione del fornitore " & pFornitore.RagioneSociale & " tra i principali fornitori di " & pCondominio.SysDescrizioneBreve & ", operazione annullata!", , MsgBoxStyle.Critical)
            End If
        End If
        Return False
    End Function

    Public Function TXT_ContieneSoloCaratteriStandard(ByVal pTesto As String, ByVal pAccettaStringaVuota As Boolean) As Boolean
        Dim indice As Integer
        Dim codiceCarattere As Integer
        'Restituisce VEROFALSO se il testo passato contiene solo caratteri standard
        '(numeri 0..9 o lettere da A..Z), con NB che le lettere accentate NON sono considerate caratteri standard!
        'In pAccettaStringaVuota indica se è da considerare corretto il caso di pTesto vuoto

        If pTesto = "" Then
            If pAccettaStringaVuota Then
                Return True
            Else
                Return False
            End If
        End If
        For indice = 0 To pTesto.Length - 1
            codiceCarattere = Asc(UCase(pTesto.Chars(indice)))
            'Se non è un numero tra 0..9
            If codiceCarattere < 48 OrElse codiceCarattere > 57 Then
                'E neppure una lettera A..Z
                If codiceCarattere < 65 OrElse codiceCarattere > 90 Then Return False
            End If
        Next indice
        Return True
    End Function

    ''' <summary>
    ''' Returns the kept characters upper-cased: "Ab-1 è" gives "AB1", with the hyphen, space and
    ''' accented letter dropped. The result is built by repeated concatenation, one character at a
    ''' time.
    ''' </summary>
    Public Function TXT_GetSoloSoloCaratteriStandard(ByRef pTesto As String) As String
        Dim indice As Integer
        Dim carattere As Char
        Dim codiceCarattere As Integer
        'Restituisce il testo passato privato dei caratteri non standard
        '(numeri 0..9 o lettere da A..Z), con NB che le lettere accentate NON sono considerate caratteri standard!

        TXT_GetSoloSoloCaratteriStandard = ""
        For indice = 0 To pTesto.Length - 1
            carattere = UCase(pTesto.Chars(indice))
            codiceCarattere = Asc(carattere)
            'Se è un numero tra 0..9 o una lettera A..Z
            If (codiceCarattere >= 48 AndAlso codiceCarattere <= 57) OrElse (codiceCarattere >= 65 AndAlso codiceCarattere <= 90) Then
                TXT_GetSoloSoloCaratteriStandard &= CStr(carattere)
            End If
        Next indice
    End Function

    ''' <summary>
    ''' Converts the catalogue's Valore to eSesso and delegates to the enum overload, so both
    ''' overloads give the same mapping.
    ''' </summary>
    Public Function SESSO_GetMF(ByRef pCatalogo As CCatalogo) As String

        Return SESSO_GetMF(CType(pCatalogo.Valore, eSesso))
    End Function

    ''' <summary>
    ''' Any value other than Maschio or Femmina, including an unset one, gives an empty string
    ''' rather than an error.
    ''' </summary>
    Public Function SESSO_GetMF(pTipo As eSesso) As String

        Select Case pTipo
            Case eSesso.Maschio
                Return "M"
            Case eSesso.Femmina
                Return "F"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' A fiscal domicile is treated as foreign exactly when it is not an Italian address; the
    ''' argument must not be Nothing.
    ''' </summary>
    Public Function FISCALI_IsPercipienteEstero(ByRef pDomicilioFiscale As CIndirizzo) As Boolean
        Return Not pDomicilioFiscale.IsIndirizzoItaliano
    End Function

    ''' <summary>
    ''' RF02 or RF19, compared without regard to case, gives True. For any other or missing regime
    ''' the answer falls back to the domicile: a foreign address also returns True. Without a
    ''' domicile the result is False.
    ''' </summary>
    Public Function FISCALI_IsRegimeMinimi(ByRef pRegimeFiscale As CCatalogo, Optional pDomicilioFiscale As CIndirizzo = Nothing) As Boolean
        If AssignedAndSet(pRegimeFiscale) Then
            Select Case pRegimeFiscale.Valore.ToUpper
                Case "RF02", "RF19"
                    Return True
            End Select
        End If
        If Not pDomicilioFiscale Is Nothing Then Return FISCALI_IsPercipienteEstero(pDomicilioFiscale)
        Return False
    End Function

    ''' <summary>
    ''' Every assigned code except TC22 counts as a professional fund, even an unknown code. A
    ''' missing catalogue returns False.
    ''' </summary>
    Public Function FISCALI_IsCassaPrevidenzialeProfessionale(ByRef pTipoCassaPrevidenziale As CCatalogo) As Boolean

        If AssignedAndSet(pTipoCassaPrevidenziale) Then
            Select Case pTipoCassaPrevidenziale.Valore.ToUpper
                Case "TC22" 'Tipo DNN
                    Return False
                Case Else
                    Return True
            End Select
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Test helper used by TestOrdinamento: creates an unsaved flow object with only
    ''' IdentificativoPrestatore filled.
    ''' </summary>
    Public Function Test_CreaCEFATT_FlussoWeb(ByVal pIdentificativo As String) As CEFATT_FlussoWeb

        Test_CreaCEFATT_FlussoWeb = New CEFATT_FlussoWeb
        Test_CreaCEFATT_FlussoWeb.IdentificativoPrestatore = pIdentificativo
    End Function

    ''' <summary>
    ''' Manual sort check: adds 18 objects that share the same identifier, prints the count (18),
    ''' sorts them as text by Identificativo_Prestatore, then stops in the debugger so the order can
    ''' be inspected.
    ''' </summary>
    Public Sub TestOrdinamento()
        Dim coll As CPerCollection
        Dim indice As Integer
        Dim com As CPerElementItemComparer

        coll = New CPerCollection(GetType(CAnagrafica))
        For indice = 0 To 17
            coll.AggiungiNuovo(Test_CreaCEFATT_FlussoWeb("RSSMRA80A01H501U - 12345678901"))
        Next
        Console.WriteLine(coll.Count)

        com = New CPerElementItemComparer("Identificativo_Prestatore", SortOrder.Ascending, eCPerElementCompareType.Testo, True)
        coll.Sort(com)
        If MainController.IsDebugging Then Stop 'guardami
    End Sub

    ''' <summary>
    ''' Both texts must be non-Nothing, because Trim is called on them directly. They are compared
    ''' after trimming, lower-casing and, by default, removing all inner spaces, so " Via Roma 1 "
    ''' equals "viaroma1".
    ''' </summary>
    Public Function TXT_Uguale(ByVal pTesto1 As String, ByVal pTesto2 As String, Optional ByVal pRimuoviSpaziInterni As Boolean = True, _
            Optional ByVal pProvaAncheConIlLike As Boolean = False, Optional ByVal pLunghezzaMinimaPerLike As Integer = 10) As Boolean

        Dim testo1 As String
        Dim testo2 As String

        testo1 = pTesto1.Trim.ToLower
        testo2 = pTesto2.Trim.ToLower
        If pRimuoviSpaziInterni Then
            testo1 = testo1.Replace(" ", "")
            testo2 = testo2.Replace(" ", "")
        End If
        If testo1 = testo2 Then Return True
        ' The containment test only runs when both normalised texts reach the minimum length. With
        ' the default of 10, "condominioalfa" (14) matches "condominioalfabeta" (18), while "alfa"
        ' never matches by containment.
        If pProvaAncheConIlLike AndAlso testo1.Length >= pLunghezzaMinimaPerLike AndAlso testo2.Length >= pLunghezzaMinimaPerLike Then
            If testo1.Contains(testo2) OrElse testo2.Contains(testo1) Then Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' An empty text is rejected up front, because Clipboard.SetText throws on an empty string. Any
    ''' other failure, such as a busy clipboard or a non-STA thread, is swallowed and reported only
    ''' as False.
    ''' </summary>
    Public Function MSClipboard_SetText(ByVal pTesto As String) As Boolean
        If pTesto <> "" Then
            Try
                System.Windows.Forms.Clipboard.SetText(pTesto)
                Return True
            Catch ex As Exception
                'errore nella copia negli appunti
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Lets the user pick units, then turns off the communications flag on their quota links that
    ''' have a zero percentage and the flag set to "S". At the end it shows a per-row summary of
    ''' updated and failed rows.
    ''' </summary>
    Public Sub UI_AnnullaIncludiInComunicazioni(ByRef pFrm As Form, ByRef pCondominio As CCondominio)

        Dim collUI As CPerCollection
        Dim collUTCT As CPerCollection
        Dim ponteQuota As CPonteQuotaUI
        Dim indice As Integer
        Dim lista As List(Of CMessaggio)
        Dim msgDaInviare As CMessaggio
        Dim edificioScalaInterno As String
        Dim frmAttesa As frmAttesa
        Dim errori As Boolean
        Dim nome As String

        MSMsgBox("Selezionare le unità immobiliare in cui annullare l'invio delle comunicazioni (possibile solo per i nominativi con percentuale bilancio uguale a zero)", , MsgBoxStyle.Information)
        collUI = Nothing
        ' A condominium passed in is offered as the starting selection in the unit picker. Without
        ' one, the picker starts empty.
        If AssignedAndSet(pCondominio) Then
            collUI = New CPerCollection(GetType(CCondominio))
            collUI.AggiungiNuovo(pCondominio)
        End If
        collUI = SelezionaUnitàImmobiliari(pFrm, , collUI, , True, , eTipoSceltaCollection.UI_AnnullaIncludiInComunicazioni)
        If COLL_IsNotEmpty(collUI) Then
            lista = New List(Of CMessaggio)
            edificioScalaInterno = ""
            'sono state selezionate delle u.i.
            frmAttesa = New frmAttesa
            collUTCT = New CPerCollection(GetType(CPonteQuotaUI))
            ' Filters on the ids of the selected units, on a zero percentage and on a flag
            ' currently set, so rows already excluded or with a non-zero share are never loaded or
            ' changed.
            collUTCT.ListaCondizioni.AggiungiFiltro("", "Id_UI", " in ", "(" & collUI.ListaValoriSeparati("Id") & ")")
            collUTCT.ListaCondizioni.AggiungiFiltro("", "percentuale", " = ", "0")
            collUTCT.ListaCondizioni.AggiungiFiltro("", "Includi_In_Comunicazioni", " = ", MainDB.SqlString("S"))
            collUTCT.Carica(True)
            ' The rows are sorted descending and then walked from the last index down to 0, so
            ' they are processed in ascending order. Walking backwards also keeps the index valid
            ' if the collection changes while saving.
            collUTCT.Sort(New CPerElementItemComparer("Calc_CondominioConId", SortOrder.Descending, eCPerElementCompareType.Testo, True))
            For indice = collUTCT.Count - 1 To 0 Step -1
                ponteQuota = collUTCT.Item(indice)
                nome = ponteQuota.LinkUI.LinkScala.LinkEdificio.LinkCondominio.Nome & " - " & ponteQuota.LinkUI.LinkScala.LinkEdificio.LinkCondominio.CodiceFiscale
                ponteQuota.LinkUI.CalcolaEdificioScalaInterno(edificioScalaInterno)
                ' The progress counter is Count minus index. With 5 rows, index 4 shows "1/5" and
                ' index 0 shows "5/5".
                frmAttesa.Mostra(collUTCT.Count - indice & "/" & collUTCT.Count & " - " & nome & vbCrLf & edificioScalaInterno & " - " & ponteQuota.LinkAnagrafica.RagioneSociale)
                msgDaInviare = New CMessaggio(Nothing, edificioScalaInterno & " - " & ponteQuota.LinkAnagrafica.RagioneSociale, nome)
                lista.Add(msgDaInviare)
                ' ForzaPersistenza is set before the flag is changed and Persisti is called, so
                ' each row is saved one at a time. A failure only marks that row's message and
                ' sets errori; the loop still handles the other rows.
                ponteQuota.ForzaPersistenza = True
                ponteQuota.IncludiInComunicazioni = False
                If ponteQuota.Persisti(True, , , , , , True) = ErrorCode.NO_PROBLEM Then
                    msgDaInviare.Icona = My.Resources.Lvw_Ok16
                    msgDaInviare.Testo = "Aggiornato - " & msgDaInviare.Testo
                Else
                    msgDaInviare.Testo = "Errore aggiornamento - " & msgDaInviare.Testo
                    msgDaInviare.Icona = My.Resources.Lvw_Errore16
                    errori = True
                End If
            Next indice
            frmAttesa.Close()
            frmAttesa = Nothing
            If errori Then MSMsgBox("Sono presenti errori o avvisi, premere ""OK"" per visualizzare il riepilogo", , MsgBoxStyle.Exclamation)
            If lista.Count > 0 Then
                Call New frmMessaggio().Carica(eTipoFrmMessaggio.Messaggio, lista, "RIEPILOGO", , "Dettagli del messaggio", "Dettagli")
            Else
                MSMsgBox("Nessun nominativo con percentuale bilancio nulla ed invio comunicazioni", , MsgBoxStyle.Information)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the handover export only when the current workstation licence can be used today for
    ''' this feature; otherwise the licence shows its own warning.
    ''' </summary>
    Public Sub PassaggioConsegne_ApriEsportazione()
        Dim licenza As CGestoreServizi_LicenzaGeCo_Postazione
        Dim passaggioConsegne As CPassaggioConsegne
        Dim esporta As CPassaggioConsegne_Esporta

        licenza = MainGestoreServizi.GetLicenzaGeCo.GetPostazioneAttuale
        If licenza.IsUsabile(Today.Date, True, "PASSAGGIO DI CONSEGNE") Then

            'Creiamo il contenitore principale del passaggio di consegne
            passaggioConsegne = New CPassaggioConsegne
            'Creiamo l'oggetto per l'esportazione
            esporta = New CPassaggioConsegne_Esporta
            ' The exporter is attached to the container, and the container is stored in
            ' MainDB.PassaggioConsegne before RichiamaModifica is called, so the edit dialog finds
            ' them already in place.
            passaggioConsegne.Esporta = esporta
            'Prepariamo il contenitore del passaggio di consegne per il processo/dialogo di esportazione
            MainDB.PassaggioConsegne = passaggioConsegne
            ' Only while debugging and for a specific studio setup, one condominium and one
            ' financial year are loaded up front by fixed id, so the dialog opens with data
            ' already selected.
            If MainController.IsDebugging AndAlso Not MainInstaller.AnagraficaStudio.IsMinoVan AndAlso MainInstaller.AnagraficaStudio.IsIxraVo Then
                'Carichiamo da subito delle istanze per il debug
                MainDB.PassaggioConsegne.Condomini.AggiungiNuovo(MainDB.CaricaOggettoDaCampoNumerico(GetType(CCondominio), "id", 4))
                esporta.Esercizi.AggiungiNuovo(MainDB.CaricaOggettoDaCampoNumerico(GetType(CEsercizio), "id", 51))
            End If

            'Richiamiamo la finestra di modifica
            esporta.RichiamaModifica()
        Else
            licenza.AvvisoPostazioneLicenzaNonAttivi()
        End If
    End Sub

    ''' <summary>
    ''' Returns each linked financial year only once, in first-seen order, skipping entries with no
    ''' year. Duplicates are found by a linear id search in the result, so the cost grows with the
    ''' number of entries times the number of distinct years.
    ''' </summary>
    Public Function Esercizi_GetDaRegistrazioni(ByRef pRegistrazioni As CPerCollection) As CPerCollection
        Dim registrazione As CRegistrazioneContabile

        Esercizi_GetDaRegistrazioni = New CPerCollection(GetType(CEsercizio))
        For Each registrazione In pRegistrazioni
            If AssignedAndSet(registrazione.LinkEsercizio) AndAlso Esercizi_GetDaRegistrazioni.TrovaIlPrimoDalValoreDelCampo("id", registrazione.LinkEsercizio.Id) Is Nothing Then
                Esercizi_GetDaRegistrazioni.AggiungiNuovo(registrazione.LinkEsercizio)
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns the administrator shared by all years, or Nothing if any two differ. Years without
    ''' an administrator are skipped once a candidate is set: A, none, A gives A; A, B gives
    ''' Nothing; all none gives Nothing.
    ''' </summary>
    Public Function Amministratore_GetDaEsercizi(ByRef pEsercizi As CPerCollection) As CAmministratore
        Dim esercizio As CEsercizio

        Amministratore_GetDaEsercizi = Nothing
        For Each esercizio In pEsercizi
            If Not AssignedAndSet(Amministratore_GetDaEsercizi) Then
                Amministratore_GetDaEsercizi = esercizio.LinkAmministratore
            ElseIf AssignedAndSet(esercizio.LinkAmministratore) AndAlso Not Amministratore_GetDaEsercizi.Id = esercizio.LinkAmministratore.Id Then
                Amministratore_GetDaEsercizi = Nothing
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Same de-duplication by year id as Esercizi_GetDaRegistrazioni, applied to the years linked
    ''' from millesimal tables.
    ''' </summary>
    Public Function Esercizi_GetDaTabelle(ByRef pTabelle As CPerCollection) As CPerCollection
        Dim tabella As CTabellaMillesimale

        Esercizi_GetDaTabelle = New CPerCollection(GetType(CEsercizio))
        For Each tabella In pTabelle
            If AssignedAndSet(tabella.LinkEsercizio) AndAlso Esercizi_GetDaTabelle.TrovaIlPrimoDalValoreDelCampo("id", tabella.LinkEsercizio.Id) Is Nothing Then
                Esercizi_GetDaTabelle.AggiungiNuovo(tabella.LinkEsercizio)
            End If
        Next
    End Function

    Public Function FISCALI_IsNaturaEsenzione_Imponibile(ByRef pNaturaEsenzione As CCatalogo) As Boolean
        Dim natura As String

        'Torna FALSO se NaturaEsenzione non contiene un'esenzione con imponibile
        If AssignedAndSet(pNaturaEsenzione) Then
            'Codici catalogo TGF, con segno meno quello effettivo del tracciato XML
            'Case N1	            Escluse ex art. 15 del DPR n. 633/1972
            'Case N3.2	        Non imponibili – cessioni a San Marino -SM
            'Case N3.3	        Non imponibili – cessioni verso esportatori abituali
            '0   Non sono presenti p elementi N1 , N3.2, N3.3
            '1   Il documento contiene al meno un elemento N1 e/o N3.2./N3.3
            natura = pNaturaEsenzione.Valore.ToUpper
            ' The prefix test catches every code beginning with N3, not only N3.2 and N3.3. So
            ' "n3.5" returns False, while "N2.1" or a missing catalogue returns True.
            If natura.StartsWith("N1") OrElse natura.StartsWith("N3") Then
                Return False
            End If
        End If
        Return True
    End Function


    ''' <summary>
    ''' An unlisted value falls back to UTF-8. The parameterless UTF8Encoding writes no byte order
    ''' mark, and ASCIIEncoding turns non-ASCII characters into "?", which matters for fixed-width
    ''' bank files.
    ''' </summary>
    Public Function Codifica_CreaEncoding(ByVal pCodifica As eCodificaFile) As System.Text.Encoding

        Select Case pCodifica
            Case eCodificaFile.eTA_ASCII
                Return New System.Text.ASCIIEncoding
            Case eCodificaFile.eTA_UTF7
                Return New System.Text.UTF7Encoding
            Case eCodificaFile.eTA_UTF8
                Return New System.Text.UTF8Encoding
            Case Else
                Return New System.Text.UTF8Encoding
        End Select
    End Function

    Public Sub Codifica_MsgFileHomeBanking()
        MSMsgBox("Per generare il flusso utilizzare il formato predefinito ""UTF-8"" e caricarlo nel vostro sistema Home Banking. Se il flusso dovesse essere rifiutato con " & _
                 " errori relativi alla posizione dei campi oppure alla lunghezza dei record, provare a generare il flusso con l'opzione ""ASCII""", , MsgBoxStyle.Information)
    End Sub


    ''' <summary>
    ''' Centimetres are converted to inches (divided by 2.54) and multiplied by DPI, then rounded by
    ''' CInt. For example, 1 cm at 300 DPI gives 118.11, which rounds to 118 px.
    ''' </summary>
    Public Function CM_ToPixel(ByVal pCentimetri As Double, pDPI As Single) As Integer
        Return CInt(pCentimetri * pDPI / 2.54) 'Pollici per cm
    End Function

    ''' <summary>
    ''' Inverse of CM_ToPixel without rounding: 118 px at 300 DPI gives about 0.999 cm, so a round
    ''' trip can drift by a fraction of a pixel.
    ''' </summary>
    Public Function Pixel_ToCM(ByVal pPixel As Integer, pDPI As Single) As Double
        Return pPixel * 2.54 / pDPI 'Pollici per cm
    End Function

    Public Sub CR_SetTitoliPannelliEditorOggetto(ByRef pOggetto As CCR_Oggetto, ByRef pForm As Form, ByRef pTopPanel As MSControls.MSTopPanel)
        Dim sottotitolo As String

        pForm.Text = "Editor oggetto"
        ' The title combines the report name with the section name. When the object belongs to a
        ' subreport, the subreport name is put in front of the subtitle, giving (subreport "X")
        ' followed by the display text.
        pTopPanel.Titolo = pOggetto.NomeReport & " - sezione " & pOggetto.LinkSezione.Sezione.Name
        sottotitolo = pOggetto.TestoDaVisualizzare
        If Not pOggetto.NomeSottoreport = "" Then sottotitolo = "(sottoreport """ & pOggetto.NomeSottoreport & """) " & sottotitolo
        pTopPanel.SottoTitolo = sottotitolo
    End Sub

    Public Function WEB_InserisciHTTPS(ByVal pURL As String) As String
        'Torna l'URL di un sito web rimuovendo eventuale http

        WEB_InserisciHTTPS = pURL.ToLower
        If Not WEB_InserisciHTTPS = "" Then
            WEB_InserisciHTTPS = WEB_InserisciHTTPS.Replace("http://", "")
            If Not WEB_InserisciHTTPS.StartsWith("https://") Then WEB_InserisciHTTPS = "https://" & WEB_InserisciHTTPS
        End If
    End Function

    ''' <summary>
    ''' Produces family, size and numeric style joined by the separator, for example "Arial%10%1"
    ''' for 10-point bold Arial. The size is written with the current culture's number format.
    ''' </summary>
    Public Function Font_CreaStringaValori(ByRef pFont As System.Drawing.Font, Optional ByVal pSeparatore As String = "%") As String
        Dim lista As List(Of String)

        Font_CreaStringaValori = ""
        If Not pFont Is Nothing Then
            lista = New List(Of String)
            lista.Add(pFont.FontFamily.Name)
            lista.Add(pFont.Size)
            lista.Add(CInt(pFont.Style))
            Font_CreaStringaValori = Txt_CreaStringaSeparata(pSeparatore, lista, " ")
        End If
    End Function

    Public Function Font_InizializzaDaStringaValori(ByRef pStringa As String, Optional ByVal pSeparatore As String = "%") As System.Drawing.Font
        Dim font As System.Drawing.Font
        Dim split() As String
        Dim famiglia As String
        Dim dimensione As Single
        Dim stile As System.Drawing.FontStyle

        font = Nothing
        ' The separator is converted to a single Char, so only its first character is used. The
        ' string must hold family, size and an integer style in that order, as written by
        ' Font_CreaStringaValori; an empty string returns Nothing.
        split = pStringa.Split(New Char() {pSeparatore})
        If Not pStringa = "" Then
            famiglia = split(0)
            dimensione = split(1)
            stile = CType(split(2), System.Drawing.FontStyle)
            font = New System.Drawing.Font(famiglia, dimensione, stile)
        End If
        Font_InizializzaDaStringaValori = font
    End Function

    ''' <summary>
    ''' Builds "Type.Method" from reflection, or only the method name when there is no reflected
    ''' type. Any exception is swallowed, so the result may be partial or empty, but it is never an
    ''' exception.
    ''' </summary>
    Public Function METHOD_GetRiferimento(ByRef pMetodo As Reflection.MethodBase) As String
        Dim nome As String

        nome = ""
        Try
            If pMetodo.ReflectedType IsNot Nothing Then nome = pMetodo.ReflectedType.Name
            nome = Txt_ConcatenaStringa(nome, pMetodo.Name, ".")
        Catch ex As Exception
        End Try
        Return nome
    End Function

    ''' <summary>
    ''' Returns Nothing when the dialog is cancelled, so callers must keep their current font in
    ''' that case.
    ''' </summary>
    Public Function CR_Editor_SceltaFont(ByRef pFontAttuale As System.Drawing.Font) As System.Drawing.Font
        Dim windFont As System.Windows.Forms.FontDialog

        windFont = New System.Windows.Forms.FontDialog
        windFont.Font = pFontAttuale
        If windFont.ShowDialog = Windows.Forms.DialogResult.OK Then
            Return windFont.Font
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Starts from the label's current link colour. Transparent signals a cancelled dialog, so
    ''' callers need to test for it.
    ''' </summary>
    Public Function CR_Editor_SceltaColore(ByRef pLnkLabel As System.Windows.Forms.LinkLabel) As System.Drawing.Color
        Dim windColore As System.Windows.Forms.ColorDialog

        windColore = New System.Windows.Forms.ColorDialog
        windColore.Color = pLnkLabel.LinkColor
        If windColore.ShowDialog = Windows.Forms.DialogResult.OK Then
            Return windColore.Color
        Else
            Return System.Drawing.Color.Transparent
        End If
    End Function

    ''' <summary>
    ''' Shows the font as its converter string, drawn in that font and colour. The colour button and
    ''' the font label are enabled only while the custom-font checkbox is checked.
    ''' </summary>
    Public Sub CR_Editor_AggiornaStatoControlliCarattere(ByVal pColore As System.Drawing.Color, ByRef pFontPersonalizzato As System.Drawing.Font, _
                    ByRef pLnkCarattere As System.Windows.Forms.LinkLabel, ByVal pChkUsaFontPersonalizzato As MSControls.MsCheckBox, ByRef pCmdColore As MSControls.MSButton)
        Dim fontConv As System.Drawing.FontConverter
        Dim usaFontPersonalizzato As Boolean

        usaFontPersonalizzato = pChkUsaFontPersonalizzato.Checked
        pLnkCarattere.LinkColor = pColore
        fontConv = New System.Drawing.FontConverter
        pLnkCarattere.Text = fontConv.ConvertToString(pFontPersonalizzato)
        pLnkCarattere.Font = pFontPersonalizzato
        pCmdColore.Enabled = usaFontPersonalizzato
        pLnkCarattere.Enabled = usaFontPersonalizzato
    End Sub

    ''' <summary>
    ''' Forwards the sub-chapter id, quota id and description of the original detail to the
    ''' four-argument overload. Both links must be set, and the debugger stops here while debugging.
    ''' </summary>
    Public Function RegistrazioniDettagli_GetEquivalente(ByRef pDettagli As CPerCollection, ByRef pDettaglioOriginale As CRegistrazioneContabile_Dettaglio) As CRegistrazioneContabile_Dettaglio

        If MainController.IsDebugging Then Stop
        Return RegistrazioniDettagli_GetEquivalente(pDettagli, pDettaglioOriginale.LinkSottocapitolo.Id, pDettaglioOriginale.LinkQuota.Id, pDettaglioOriginale.Descrizione)
    End Function

End Module
