' Helpers for files, web calls and DURC (contribution certificate) requests. OPENSSL_Decodifica
' unwraps a signed file by calling openssl.exe, with a Base64 fallback. The assignment routines
' link an administrator to chosen condomini or financial years and save each changed record. The
' DURC functions build one choice per supplier/condominio pair, read earlier requests from the
' system parameters table and let the user pick which suppliers to request. Most helpers report
' failure through a returned Boolean or empty string plus a CMessaggio log or message box, rather
' than by throwing.
Imports System.Net
Imports System.IO
Imports Ionic.Zip

Partial Public Module FunzioniEStampeBralaTix

  ''' <summary>
  ''' Returns True only when openssl writes a non-empty output file. On a first failure with
  ''' pProvaDecodifica64 set, the source text is Base64-decoded into a temp file and the function
  ''' recurses once with the fallback off, so the chain stops after two attempts. If the caller
  ''' passed an empty output name, the recursive call derives it from the temp file's path, not from
  ''' the original file.
  ''' </summary>
  Public Function OPENSSL_Decodifica(pFileDaDecodificare As String, ByRef pFileDecodificato As String, Optional ByRef pErroreRestituito As String = "", Optional pProvaDecodifica64 As Boolean = True) As Boolean
    Dim Cmd As String
    Dim Parametri As String
    Dim s As String

    pErroreRestituito = ""
    If My.Computer.FileSystem.FileExists(pFileDaDecodificare) Then
      s = pFileDecodificato
      ' With no output path given, the source path gets an xml extension; the Replace collapses a
      ' doubled ".xml.xml" when the source already ended in .xml.
      If s = "" Then
        s = FILE_SostituisciEstensione(pFileDaDecodificare, "xml")
        s = s.Replace(".xml.xml", ".xml")
      End If
      ' openssl reads DER-encoded CMS, extracts the signed content and skips signer certificate
      ' checking (-noverify), so an untrusted signature still yields output.
      Parametri = "cms -in """ & pFileDaDecodificare & """ -inform DER -verify -noverify -out """ & s & """"
      Cmd = MainInstaller().Applicazione_GetPath & "\openssl.exe"
      Try
        If MSShell_Esegui(Cmd, True, Parametri, vbHide, pErroreRestituito) >= 0 Then
          If FILE_EsisteNonVuoto(s) Then
            pFileDecodificato = s
            OPENSSL_Decodifica = True
            Exit Function
          End If
        End If
      Catch ex As Exception
        pErroreRestituito = ex.Message
      End Try
      If pProvaDecodifica64 Then
        Dim contenuto As String
        contenuto = FILE_ReadAllText(pFileDaDecodificare, True)
        Try
          Dim convertedData() As Byte
          convertedData = System.Convert.FromBase64String(contenuto)
          Dim fileTemp As String
          fileTemp = My.Computer.FileSystem.GetTempFileName
          My.Computer.FileSystem.WriteAllBytes(fileTemp, convertedData, False)
          OPENSSL_Decodifica = OPENSSL_Decodifica(fileTemp, pFileDecodificato, pErroreRestituito, False)
          Exit Function
        Catch ex As Exception
          pErroreRestituito = ex.Message
        End Try
      End If
      ' Reached on every failed path except a successful recursion, so this generic text replaces
      ' any earlier error message.
      pErroreRestituito = "Openssl - impossibile creare il file " & s & ", operazione annullata"
    Else
      pErroreRestituito = "Il file """ & pFileDaDecodificare & """ non esiste, operazione annullata"
      MSMsgBox(pErroreRestituito, , vbExclamation)
    End If
  End Function

  ''' <summary>
  ''' Both Nothing counts as equal, one Nothing as different, and the same instance as equal. Id is
  ''' compared only when both records are saved (non-zero Id) and come from the same table;
  ''' otherwise MasterGuid decides, so two new records with Id 0 match only if they share a
  ''' MasterGuid.
  ''' </summary>
  Public Function CPERELEMENT_RappresentaStessoElemento(ByRef pOggetto1 As CPerElement, ByRef pOggetto2 As CPerElement) As Boolean
    If pOggetto1 Is Nothing AndAlso pOggetto2 Is Nothing Then
      CPERELEMENT_RappresentaStessoElemento = True
    ElseIf pOggetto1 Is Nothing Then
      CPERELEMENT_RappresentaStessoElemento = False
    ElseIf pOggetto2 Is Nothing Then
      CPERELEMENT_RappresentaStessoElemento = False
    ElseIf pOggetto1 Is pOggetto2 Then
      CPERELEMENT_RappresentaStessoElemento = True
    ElseIf pOggetto1.Id = 0 OrElse pOggetto2.Id = 0 OrElse Not pOggetto1.NomeTabella = pOggetto2.NomeTabella Then
      CPERELEMENT_RappresentaStessoElemento = pOggetto1.MasterGuid = pOggetto2.MasterGuid
    Else
      CPERELEMENT_RappresentaStessoElemento = pOggetto1.Id = pOggetto2.Id
    End If
  End Function

  ''' <summary>
  ''' Overwrites an existing destination. On failure it returns False and hands back the error as a
  ''' CMessaggio; pMessaggioRestituito is left untouched on success.
  ''' </summary>
  Public Function MSCopyFile(pOrigine As String, pDestinazione As String, ByRef pMessaggioRestituito As CMessaggio, Optional pGruppoLog As String = "") As Boolean
    Try
      My.Computer.FileSystem.CopyFile(pOrigine, pDestinazione, True)
      MSCopyFile = True
    Catch ex As Exception
      pMessaggioRestituito = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, pGruppoLog, "")
      Exit Function
    End Try
  End Function

  Public Function MSMoveFile(pOrigine As String, pDestinazione As String, ByRef pMessaggioRestituito As CMessaggio) As Boolean
    Try
      My.Computer.FileSystem.MoveFile(pOrigine, pDestinazione, True)
      MSMoveFile = True
    Catch ex As Exception
      pMessaggioRestituito = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message)
      Exit Function
    End Try
  End Function

  ''' <summary>
  ''' Builds a sibling folder of the handover file: its parent path plus the name from
  ''' FILE_GetNomeSenzaEstensione followed by "_allegati". No check that the folder exists.
  ''' </summary>
  Public Function PassaggioConsegne_GetCartellaEsportaGeCoFile(pFilePassaggioConsegne As String) As String
    Dim cartella As String

    cartella = My.Computer.FileSystem.GetParentPath(pFilePassaggioConsegne) & "\" & FILE_GetNomeSenzaEstensione(pFilePassaggioConsegne) & "_allegati"
    Return cartella
  End Function

  ''' <summary>
  ''' Returns True only when the user picks an administrator, confirms, selects condomini and every
  ''' save succeeds. Cancelling any step leaves ris at srNonEseguito, so the result is False.
  ''' </summary>
  Public Function Condomini_AssegnaRappresentanteFiscaleAttuale() As Boolean
    Dim i As Integer
    Dim rappresentante As CAmministratore
    Dim condomini As CPerCollection
    Dim condominio As CCondominio
    Dim Errori As List(Of CMessaggio) = New List(Of CMessaggio)
    Dim Msg As CMessaggio
    Dim ris As SqlRisultato = SqlRisultato.srNonEseguito

    rappresentante = SelezionaAmministratore(Nothing, Nothing, eTipoSceltaCollection.AmministratoreDaAssegnareACondominiComeRappresentanteFiscaleAttuale)
    If AssignedAndSet(rappresentante) AndAlso
       MSMsgBox("Si desidera assegnare " & rappresentante.SysDescrizioneLunga & " come rappresentante fiscale attuale di uno o più condomini?", , vbYesNo + vbQuestion, "Amministratore") = vbYes Then
      condomini = SelezionaCondomini(Nothing, Nothing, True, False, Nothing, Nothing, Nothing, eTipoSceltaCollection.AmministratoreDaAssegnareACondominiComeRappresentanteFiscaleAttuale, False, False, True, Nothing)
      If Assigned(condomini) Then
        For Each condominio In condomini
          condominio.LinkRappresentanteFiscale = rappresentante
          ' Only records whose state changed after the link assignment are saved; condomini that
          ' already had this representative are skipped and still count as success.
          If condominio.State <> PerState.psNoModificato Then
            If condominio.Persisti(False, True, False, Nothing, False, True, True) <> SqlRisultato.srOk Then
              Msg = New CMessaggio(My.Resources.Lvw_Warning16, condominio.SysDescrizioneLunga, "Errore modifica rappresentante fiscale attuale")
              Errori.Add(Msg)
            End If
          End If
        Next
        ' Failures are gathered and shown together in one list form rather than stopping at the
        ' first failed save.
        If Errori.Count <> 0 Then
          Dim frm As frmMessaggio = New frmMessaggio
          Call frm.Carica(eTipoFrmMessaggio.Lista, Errori, "Condomini", "Modifica rappresentante fiscale attuale", "Risultato operazione", "Dettagli")
        Else
          ris = SqlRisultato.srOk
          MSMsgBox("Operazione completata con successo", , vbInformation)
        End If
      End If
    End If
    Condomini_AssegnaRappresentanteFiscaleAttuale = ris = SqlRisultato.srOk
  End Function

  ''' <summary>
  ''' Same flow as Condomini_AssegnaRappresentanteFiscaleAttuale, applied to the administrator link
  ''' of selected financial years.
  ''' </summary>
  Public Function Esercizi_AssegnaAmministratore() As Boolean
    Dim i As Integer
    Dim amministratore As CAmministratore
    Dim esercizi As CPerCollection
    Dim esercizio As CEsercizio
    Dim Errori As List(Of CMessaggio) = New List(Of CMessaggio)
    Dim Msg As CMessaggio
    Dim ris As SqlRisultato = SqlRisultato.srNonEseguito

    amministratore = SelezionaAmministratore(Nothing, Nothing, eTipoSceltaCollection.AmministratoreDaAssegnareAdEsercizi)
    If AssignedAndSet(amministratore) AndAlso
       MSMsgBox("Si desidera assegnare " & amministratore.SysDescrizioneLunga & " come amministratore di uno o più esercizi?", , vbYesNo + vbQuestion, "Amministratore") = vbYes Then
      esercizi = SelezionaEsercizi(Nothing, Nothing, Nothing, False, Nothing, Nothing, "", False, eTipoSceltaCollection.AmministratoreDaAssegnareAdEsercizi)
      If Assigned(esercizi) Then
        For Each esercizio In esercizi
          esercizio.LinkAmministratore = amministratore
          If esercizio.State <> PerState.psNoModificato Then
            If esercizio.Persisti(False, True, False, Nothing, False, True, True) <> SqlRisultato.srOk Then
              Msg = New CMessaggio(My.Resources.Lvw_Warning16, esercizio.SysDescrizioneLunga, "Errore modifica amministratore")
              Errori.Add(Msg)
            End If
          End If
        Next
        If Errori.Count <> 0 Then
          Dim frm As frmMessaggio = New frmMessaggio
          Call frm.Carica(eTipoFrmMessaggio.Lista, Errori, "Amministratore", "Modifica amministratore", "Risultato operazione", "Dettagli")
        Else
          ris = SqlRisultato.srOk
          MSMsgBox("Operazione completata con successo", , vbInformation)
        End If
      End If
    End If
    Esercizi_AssegnaAmministratore = ris = SqlRisultato.srOk
  End Function

  ''' <summary>
  ''' An empty path or a missing file counts as success. On an exception the message is the path, a
  ''' newline, then the error text; it goes to pLog when one is given, otherwise to a message box
  ''' unless pMostraMessaggioSeLogNullo is False.
  ''' </summary>
  Public Function FILE_Delete(pFile As String, Optional ByRef pMessaggioRestituito As String = "", Optional pLog As List(Of CMessaggio) = Nothing, Optional pGruppoLog As String = "", Optional pMostraMessaggioSeLogNullo As Boolean = True) As Boolean
    Try
      If pFile <> "" Then
        If My.Computer.FileSystem.FileExists(pFile) Then
          My.Computer.FileSystem.DeleteFile(pFile)
        End If
      End If
      FILE_Delete = True
    Catch ex As Exception
      pMessaggioRestituito = pFile
      pMessaggioRestituito = Txt_ConcatenaStringa(pMessaggioRestituito, ex.Message, vbNewLine)
      If pLog IsNot Nothing Then
        Dim appoCMsg As CMessaggio

        appoCMsg = New CMessaggio(My.Resources.Lvw_Warning16, pMessaggioRestituito, pGruppoLog)
        Call LOG_AggiungiMessaggio(pLog, appoCMsg, 999, StringSplitOptions.RemoveEmptyEntries, -1)
      ElseIf pMostraMessaggioSeLogNullo Then
        MSMsgBox(pMessaggioRestituito, , vbCritical)
      End If
      Exit Function
    End Try
  End Function

  ''' <summary>
  ''' Lists files directly inside the folder, without subfolders. Errors such as a missing folder
  ''' are not caught here.
  ''' </summary>
  Public Function CARTELLA_GetFiles(ByRef pCartella As String) As List(Of String)
    Dim res As List(Of String) = New List(Of String)
    Dim s As String
    For Each s In My.Computer.FileSystem.GetFiles(pCartella, FileIO.SearchOption.SearchTopLevelOnly)
      res.Add(s)
    Next
    Return res
  End Function

  ''' <summary>
  ''' An empty path and any exception both give False.
  ''' </summary>
  Public Function CARTELLA_Esiste(ByRef pPercorso As String) As Boolean
    Try
      If pPercorso <> "" Then CARTELLA_Esiste = My.Computer.FileSystem.DirectoryExists(pPercorso) : Exit Function
    Catch ex As Exception

    End Try
    CARTELLA_Esiste = False
  End Function

  ''' <summary>
  ''' Process.Start hands the URL to the shell, which opens it with the registered handler. Failures
  ''' go to pLog if supplied, otherwise to a message box.
  ''' </summary>
  Public Function Web_OpenURL(pURL As String, Optional ByRef pLog As List(Of CMessaggio) = Nothing, Optional pGruppoLog As String = "") As Boolean
    Try
      Process.Start(pURL)
      Web_OpenURL = True
    Catch ex As Exception
      If pLog IsNot Nothing Then
        Dim appoCMsg As CMessaggio

        appoCMsg = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, pGruppoLog)
        Call LOG_AggiungiMessaggio(pLog, appoCMsg, 100, StringSplitOptions.RemoveEmptyEntries, -1)
      Else
        MSMsgBox(ex.Message, , vbCritical)
      End If
      Exit Function
    End Try
  End Function

  ''' <summary>
  ''' pLog is used without a Nothing check, both in debug logging and in the error handler, so
  ''' callers must pass a list. On failure the function returns an empty string and logs three
  ''' lines: file, URL and exception text.
  ''' </summary>
  Public Function WEBClient_UploadFile(pURL As String, pFile As String, ByRef pLog As List(Of CMessaggio), Optional pGruppoLog As String = "", Optional pTimeout As Integer = 300000) As String
    Dim client As New MyWebClient
    Dim byte_response() As Byte
    Dim response As String = ""
    Dim appoCMsg As CMessaggio
    Dim log As String = pGruppoLog

    If log = "" Then log = "Invio file sul server"
    Try
      If GlobParametriComuniProgramma.AbilitaDebug Then
        Call pLog.Add(New CMessaggio(My.Resources.Info16, "Inizio chiamata " & pURL, log))
      End If
      ' The timeout applies to MyWebClient's request; the default 300000 is used when the caller
      ' gives none.
      client.Timeout = pTimeout
      byte_response = client.UploadFile(pURL, pFile)
      If byte_response IsNot Nothing Then
        ' The server reply is decoded as UTF-7 text.
        response = System.Text.Encoding.UTF7.GetString(byte_response)
      ElseIf GlobParametriComuniProgramma.AbilitaDebug Then
        Call pLog.Add(New CMessaggio(My.Resources.Info16, "Risposta ricevuta (byte): nothing", log))
      End If
      If GlobParametriComuniProgramma.AbilitaDebug Then
        Call pLog.Add(New CMessaggio(My.Resources.Info16, "Risposta ricevuta (string): " & response, log))
      End If
    Catch ex As Exception
      Call pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, pFile, log))
      Call pLog.Add(New CMessaggio(, " - URL " & pURL, log))
      Call pLog.Add(New CMessaggio(, " - " & ex.Message, log))
    End Try
    Return response
  End Function

  ''' <summary>
  ''' Returns the whole response body as text, or an empty string on failure; unlike the upload
  ''' helper, pLog may be Nothing.
  ''' </summary>
  Public Function WEBClient_OpenURL(pURL As String, ByRef pLog As List(Of CMessaggio), Optional pGruppoLog As String = "") As String
    Dim client As WebClient = New WebClient
    Dim html As String = ""
    Dim appoCMsg As CMessaggio
    Dim log As String = pGruppoLog
    Dim inputStream As Stream = Nothing
    Dim reader As StreamReader = Nothing

    If log = "" Then log = "Apertura pagina " & pURL
    Try
      inputStream = client.OpenRead(pURL)
      reader = New StreamReader(inputStream)
      html = reader.ReadToEnd()
    Catch ex As Exception
      If pLog IsNot Nothing Then
        appoCMsg = New CMessaggio(My.Resources.Lvw_Errore16, pURL, log)
        Call pLog.Add(appoCMsg)
        appoCMsg = New CMessaggio(, " - " & ex.Message, log)
        Call pLog.Add(appoCMsg)
      End If
    Finally
      If inputStream IsNot Nothing Then inputStream.Close()
      If reader IsNot Nothing Then reader.Close()
    End Try
    WEBClient_OpenURL = html
  End Function

  ''' <summary>
  ''' The key is the supplier's fiscal code or VAT number, a dash, then the condominio's fiscal
  ''' code. An existing choice with that key is returned as is. Otherwise a new choice is built only
  ''' for a missing or expired DURC, so a valid DURC yields Nothing.
  ''' </summary>
  Public Function DURC_CreaScelta(ByRef pScelteGiàCreate As CPerCollection, ByRef pFornitore As CAnagrafica, pCondominio As CCondominio, pDataDURC As Date, pAggiungiInScelteSeNonTrovata As Boolean, pTMAX As Boolean) As CScelta
    Dim scelta As CScelta = Nothing
    Dim s As String
    Dim cf_piva_fornit As String
    Dim cf_piva_cond As String
    Dim testo As String
    Dim gruppo1 As String = ""
    Dim statoDurc As eStatoDURC
    Dim ordinamento As String
    Dim richiestaDURC As CParametroSistema
    Dim durcGiaAcquisito As Boolean
    Dim dataRichiestaDURC As String = ""

    cf_piva_fornit = pFornitore.GetCF_IVA_PerFiscali
    cf_piva_cond = pCondominio.CodiceFiscale
    s = cf_piva_fornit & "-" & cf_piva_cond
    durcGiaAcquisito = False
    ' Lookup in the choices already built prevents duplicates when the same supplier/condominio
    ' pair appears in several documents, provided earlier choices were added to the collection.
    scelta = pScelteGiàCreate.TrovaIlPrimoDalValoreDelCampo("chiave", s)
    If scelta Is Nothing Then
      statoDurc = DURC_GetStato(pDataDURC)
      If statoDurc = eStatoDURC.Non_Presente OrElse statoDurc = eStatoDURC.Scaduto Then
        ' Nothing here means no request parameter could be found for the supplier, which the code
        ' labels as supplier fiscal code not set.
        richiestaDURC = pFornitore.GetParametroRichiestaDUCR(pCondominio.CodiceFiscale, pTMAX)
        If richiestaDURC IsNot Nothing Then
          ' A previous request is mentioned only if it is dated on or after the DURC date, so a
          ' request older than the current DURC is ignored.
          If richiestaDURC.ValoreData <> Nothing AndAlso
             richiestaDURC.ValoreData >= pDataDURC Then
            dataRichiestaDURC = "richiesta già effettuata il " & FormattaData(richiestaDURC.ValoreData) & " - " & FormattaOra(richiestaDURC.ValoreData, "HH:mm")
          End If
          If statoDurc = eStatoDURC.Non_Presente Then
            gruppo1 = "DURC non presente"
          ElseIf statoDurc = eStatoDURC.Scaduto Then
            gruppo1 = "DURC scaduto"
          ElseIf MainController.IsDebugging Then
            Stop
          End If
          If dataRichiestaDURC <> "" Then
            gruppo1 = gruppo1 & " (richiesta già effettuata)"
          End If
        Else
          gruppo1 = "C.F. fornitore non impostato"
        End If
      Else
        durcGiaAcquisito = True
      End If
      If Not durcGiaAcquisito Then
        scelta = New CScelta
        With scelta
          .Chiave = s
          .Gruppo = gruppo1
          ' The sort key is the DURC date, formatted with eTFD_AnnoMeseGiornoNoSimboli, followed
          ' by the supplier name; DURC_Seleziona sorts on it as text.
          ordinamento = FormattaData(pDataDURC, eTipoFormatoData.eTFD_AnnoMeseGiornoNoSimboli)
          ordinamento = ordinamento & "-" & pFornitore.RagioneSociale
          .Ordinamento = ordinamento

          .LinkOggetto = pCondominio
          .LinkOggetto1 = pFornitore

          testo = pFornitore.RagioneSociale
          s = pFornitore.GetCF_IVA_PerFiscali
          If s = "" Then
            s = "C.F. non impostato"
          End If
          ' Display text is name (fiscal code), then condominio name with its fiscal code, then
          ' any earlier request note, joined by Txt_ConcatenaStringa.
          testo = Txt_ConcatenaStringa(testo, "(" & s & ")", " ")
          testo = Txt_ConcatenaStringa(testo, pCondominio.Nome & " (C.F. " & pCondominio.CodiceFiscale & ")", " - ")
          testo = Txt_ConcatenaStringa(testo, dataRichiestaDURC, " - ")
          .Testo = testo
        End With
        ' When not added, the choice is still returned, but a later call with the same key will
        ' build another one.
        If pAggiungiInScelteSeNonTrovata Then
          Call pScelteGiàCreate.AggiungiNuovo(scelta)
        End If
      End If
    End If
    Return scelta
  End Function

  ''' <summary>
  ''' Offers the two request types in a combo; if the user cancels, the result is Non_Definito.
  ''' </summary>
  Public Function DURC_ChiediTipoRichiesta() As eStatoDURC
    Dim chAN As New CCmbItem("Richiedi DURC scaduti", eStatoDURC.Scaduto)
    Dim chNO As New CCmbItem("Richiedi DURC non presenti", eStatoDURC.Non_Presente)
    Dim selCh As CCmbItem
    Dim c As List(Of CCmbItem) = New List(Of CCmbItem)
    Dim f As frmChiediConCombo
    Dim r As eStatoDURC

    c.Add(chAN)
    c.Add(chNO)
    r = eStatoDURC.Non_Definito
    f = New frmChiediConCombo
    selCh = f.Mostra("RICHIESTA DURC", "", "Indicare il tipo richiesta da effettuare", c, "", True, Nothing, "TipoRichiestaDURC", 0)
    If selCh IsNot Nothing Then
      ' The combo key holds the enum value as an Integer and is converted back to eStatoDURC here.
      r = CInt(selCh.Chiave)
    End If
    Return r
  End Function

  ''' <summary>
  ''' Loads request records stored as system parameters, newest first, then by property name. An
  ''' invalid supplier fiscal code returns an empty collection that was never loaded.
  ''' </summary>
  Public Function DURC_GetParametriRichiesta(pRichiesteSuccessiveAl As Date, Optional pCF_Fornitore As String = "") As CPerCollection
    Dim res As CPerCollection = New CPerCollection(GetType(CParametroSistema))

    If pCF_Fornitore <> "" AndAlso Not ValidazioneCodiceFiscale(pCF_Fornitore) Then Return res
    res.ListaCondizioni.AggiungiFiltro(, "Gruppo", , MainDB.SqlString("Parametri programma"))
    res.ListaCondizioni.AggiungiFiltro(, "Sotto_gruppo", , MainDB.SqlString("RichiestaDURC"))
    ' Property names are matched case-insensitively. In SQL LIKE, "_" matches any single
    ' character, so the pattern matches the code followed by at least one more character.
    If pCF_Fornitore <> "" Then res.ListaCondizioni.AggiungiFiltro(, MainDB.SqlLower & "(Nome_Proprieta)", "Like", LCase(MainDB.SqlString(pCF_Fornitore & "_%")))
    ' A Nothing date skips the date filter and returns requests of any age.
    If pRichiesteSuccessiveAl <> Nothing Then res.ListaCondizioni.AggiungiFiltro(, "Valore_Data", " >= ", MainDB.SqlDate(pRichiesteSuccessiveAl))
    res.ListaOrdinamenti.Add("Valore_Data DESC")
    res.ListaOrdinamenti.Add("Nome_Proprieta")
    Call res.Carica()
    Return res
  End Function

  ''' <summary>
  ''' Returns Nothing for an empty choice list, without showing a form. Choices are sorted by their
  ''' ordering key, all preselected, and the form mode follows the request type.
  ''' </summary>
  Public Function DURC_Seleziona(pTipoRichiesta As eStatoDURC, ByRef pScelte As CPerCollection) As CPerCollection
    Dim r As CPerCollection = Nothing
    Dim comp As CPerElementItemComparer

    If COLL_IsNotEmpty(pScelte) Then
      comp = New CPerElementItemComparer("ordinamento", SortOrder.Ascending, eCPerElementCompareType.Testo, True)
      Call pScelte.Sort(comp)
      pScelte.StatoDiRicerca = True
      pScelte.MultiSelezione = True
      pScelte.SetTuttiSelezionati(True)
      If pTipoRichiesta = eStatoDURC.Non_Presente Then
        pScelte.TipoScelta = eTipoSceltaCollection.DURC_SelezionaFornitori_Nuovo
      ElseIf pTipoRichiesta = eStatoDURC.Scaduto Then
        pScelte.TipoScelta = eTipoSceltaCollection.DURC_SelezionaFornitori_Aggiorna
      ElseIf pTipoRichiesta = eStatoDURC.Non_Definito Then
        pScelte.TipoScelta = eTipoSceltaCollection.DURC_SelezionaFornitori
      ElseIf MainController.IsDebugging Then
        Stop
      End If
      r = pScelte.SceglineMolti(Nothing, Nothing, frmMain)
    End If
    Return r
  End Function

  ''' <summary>
  ''' Returns the first request whose CF matches pCF ignoring case, or Nothing. pCF must not be
  ''' Nothing, because ToUpper is called on it.
  ''' </summary>
  Public Function DURC_TrovaRichiesta(pRichieste As CPerCollection, pCF As String) As CDURC_Richiesta
    Dim r As CDURC_Richiesta
    For Each r In pRichieste
      If r.CF.ToUpper = pCF.ToUpper Then
        Return r
      End If
    Next
    Return Nothing
  End Function

End Module
