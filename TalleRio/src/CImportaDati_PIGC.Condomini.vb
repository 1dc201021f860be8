' Imports condominiums from CSV files in two steps, each reading the file with LeggiFileCSV and
' logging its outcome to LOG. ChiediCondominiDaImportare lists the data rows of the condominium
' file and lets the user pick which ones to import. ImportaCondomini calls it, checks the pick
' against the licence, then reads the file again and creates a new condominium for each picked
' row. ImportaCondominiIBAN reads a separate file and attaches bank accounts to condominiums that
' already exist, matching them by name. In all three methods a row whose first cell is "num" is a
' header that sets the column positions, and only rows whose first cell is numeric are data.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports MSControls

Partial Public Class CImportaDati_PIGC
 Inherits CGestoreImportaDati

#Region "Condomini"
 ''' <summary>
 ''' Returns True only when no error flag was raised. Header problems and the licence instance limit
 ''' end the row loop early; other row errors are logged and the loop goes on.
 ''' </summary>
 Public Function ImportaCondomini(pMostraProgresso As Boolean) As Boolean
  ' Column positions come from the latest header row; -1 means the title was not found, which
  ' rejects every later data row at the check below.
  Dim NumIdxNum As Integer = -1
  Dim NumIdxCondominio As Integer = -1
  Dim NumIdxIndirizzo As Integer = -1
  Dim NumIdxCAP_Citta As Integer = -1
  Dim NumIdxCF As Integer = -1
  Dim Riga As String = ""
  Dim DatoL As String = ""
  Dim Messaggio As String = ""
  Dim i As Integer = 0
  Dim u As Integer = 0
  Dim IsImportaErrore As Boolean = False
  Dim Vettore() As String = Nothing
  Dim TitoloOperazione As String = "Importazione condomini"
  ' A chosen administrator is required before anything is read; it becomes the
  ' LinkRappresentanteFiscale of each new condominium, and without it the import only logs an
  ' error.
  Dim tmpCls As Object = FunzioniEStampeBralaTix.SelezionaAmministratore(Nothing, Nothing,
                                              FunzioniEStampeBralaTix.eTipoSceltaCollection.NonDefinito, Nothing)
  Dim c As CMessaggio

  If FunzioniFrameWorkMS.AssignedAndSet(tmpCls) Then
   ' The user picks rows from the same file; each pick's Chiave is the Num cell of its row.
   Dim Sc As CPerCollection = ChiediCondominiDaImportare(True)
   If FunzioniEStampeBralaTix.COLL_IsNotEmpty(Sc) Then
    Dim CollCondomini As New CPerCollection(GetType(CCondominio))
    CollCondomini.Carica(, TipoCaricamentoFigli.Delegato)

    Dim lic As CGestoreServizi_LicenzaGeCo = FunzioniEStampeBralaTix.MainGestoreServizi().GetLicenzaGeCo
    ' Selected plus archived condominiums must fit the licence: e.g. 8 selected and 45 archived
    ' make 53 against a limit of 50, so Sc is cleared and nothing is imported.
    Dim TotCondomini As Integer = Sc.Count + CollCondomini.Count
    If TotCondomini > lic.NumeroCondomini Then
     Messaggio = cCODERR_TroppiCondomini & " - sono stati selezionati " & Sc.Count &
            " condomini per l'importazione ed in archivio ne esistono già " & CollCondomini.Count & vbNewLine
     Messaggio = Messaggio & ": la licenza attuale ne permette al massimo " & lic.NumeroCondomini
     c = New CMessaggio(My.Resources.Lvw_Errore16, Messaggio, TitoloOperazione)
     FunzioniEStampeBralaTix.LOG_AggiungiMessaggio(LOG, c)
     Sc.Clear() ' svuota la collection in modo che non verrà importato nulla
     IsImportaErrore = True
    End If
   End If

   ' An empty pick, including one emptied by the licence check, falls to the Else below and flags
   ' an error.
   If Sc.Count > 0 Then
    ' Keys are compared as text with the trimmed first cell. A header row needs "num" in cell 0,
    ' so the Num column sits there.
    Dim CliK As New List(Of String)
    For Each Scelta As CScelta In Sc
     CliK.Add(Scelta.Chiave)
    Next
    ' Apre la Tabella dei condomini da esportare  
    Dim Corte As List(Of String()) = Nothing
    ' The file is read again, because the pick kept only keys and labels and no row data.
    Corte = FunzioniEStampeBralaTix.LeggiFileCSV(Me.FileCondomini)
    If Corte.Count > 0 Then
     Dim TagIban As String
     Dim CntTotali As Integer = Corte.Count
     Dim CntCorrente As Integer = 0
     ' With five rows or fewer no progress window is shown.
     If CntTotali <= 5 Then
      pMostraProgresso = False
     End If
     Dim CondProgress As CProgressoOperazione = Nothing
     If pMostraProgresso Then
      CondProgress = New CProgressoOperazione()
      CondProgress.Inizializza(True, 0, CntTotali, , , , , , ContentAlignment.MiddleCenter)
     End If
     ' Header rows are walked too, and progress is updated for every row, data or not.
     For i = 0 To CntTotali - 1
      Vettore = Corte(i)
      Riga = FunzioniEStampeBralaTix.ListOf_CreaStringaSeparata(FunzioniEStampeBralaTix.ListOf_ImportaDaVettore(Vettore), " ").Trim()
      DatoL = Vettore(0).Trim()
      If DatoL <> "" Then
       ' Header titles must match exactly after lowercasing; indexes are reset first, so a later
       ' header row in the file replaces the layout.
       If DatoL.ToLower = "num" Then
        NumIdxNum = -1
        NumIdxCondominio = -1
        NumIdxIndirizzo = -1
        NumIdxCAP_Citta = -1
        NumIdxCF = -1
        For u = 0 To Vettore.GetUpperBound(0)
         Select Case Vettore(u).ToLower
          Case "num"
           NumIdxNum = u

          Case "condominio"
           NumIdxCondominio = u

          Case "indirizzo"
           NumIdxIndirizzo = u

          Case "cap e città"
           NumIdxCAP_Citta = u

          Case "codice fiscale"
           NumIdxCF = u
         End Select
        Next
       ElseIf IsNumeric(DatoL) Then
        ' memorizzo
        If NumIdxNum = -1 OrElse NumIdxCondominio = -1 OrElse NumIdxIndirizzo = -1 OrElse NumIdxCAP_Citta = -1 OrElse NumIdxCF = -1 Then
         IsImportaErrore = True
         CreaMessaggioIntestazioniNonValide(TitoloOperazione)
         Exit For
        End If
        ' Rows the user did not pick are skipped without a message.
        If CliK.Contains(DatoL) Then
         DatoL = Vettore(NumIdxCF).Trim
         If DatoL <> "" Then
          ' prima controllo se lo devo inserire o meno
          ' aggiungo il tag che dice il perche......
          TagIban = GetTagImportazione((Vettore(NumIdxCF) & "_" & Vettore(NumIdxCondominio)).Replace(" ", ""), TitoloOperazione)
          ' The name lookup runs first and the CF lookup only when it finds nothing. A found
          ' condominium is left as it is and is not counted.
          Dim Cnd As CCondominio = GetOggettoDaCampoTesto(GetType(CCondominio), "nome", Vettore(NumIdxCondominio).Trim, False, TitoloOperazione, Riga)
          If Not FunzioniFrameWorkMS.AssignedAndSet(Cnd) Then
           Cnd = FunzioniEStampeBralaTix.MainDB().CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", DatoL, False, True)
          End If
          If Cnd Is Nothing Then
           Cnd = New CCondominio()
           ' The instance limit stops the whole loop unless debugging; rows already persisted stay
           ' saved.
           If Cnd.LimiteIstanzeSuperato(FunzioniEStampeBralaTix.MainDB) AndAlso Not FunzioniEStampeBralaTix.MainController.IsDebugging() Then
            Messaggio = "Questa licenza non permette la creazione di ulteriori condomini: contattare il rivenditore del programma!"
            c = New CMessaggio(My.Resources.Lvw_Errore16, Messaggio, TitoloOperazione)
            LOG.Add(c)
            Exit For
           End If
           Cnd.CodiceFiscale = Vettore(NumIdxCF).Trim()
           ' Codice takes the Num cell, or the CF when that cell is blank. Posizione is set when
           ' Num is numeric after removing spaces, e.g. " 12" gives 12.
           DatoL = Vettore(NumIdxNum).Trim()
           If DatoL <> "" Then
            Cnd.Codice = DatoL
           Else
            Cnd.Codice = Cnd.CodiceFiscale
           End If
           DatoL = DatoL.Replace(" ", "")
           If IsNumeric(DatoL) Then
            Cnd.getCampo("Posizione").AsInteger = CInt(DatoL)
           End If
           Cnd.Nome = Vettore(NumIdxCondominio).Trim

           Cnd.LinkAnagraficaStudio = FunzioniEStampeBralaTix.MainInstaller().AnagraficaStudio
           Cnd.LinkRappresentanteFiscale = tmpCls

           Cnd.SysUtils = FunzioniEStampeBralaTix.TestoValore_SetStringa(Cnd.SysUtils, TagIban)

           ' Takes the first address of the new condominium as the one to fill.
           Dim Ind As CIndirizzo = CType(Cnd.Indirizzi(0), CIndirizzo)
           With Ind
            ' The address cell is split at "," into street and civic number, e.g. "Via Roma, 5".
            .Indirizzo = FunzioniEStampeBralaTix.Txt_GetSubString(Vettore(NumIdxIndirizzo).Trim, ",", True, True).Trim
            .NumeroCivico = FunzioniEStampeBralaTix.Txt_GetSubString(Vettore(NumIdxIndirizzo).Trim, ",", False, False).Trim

            ' The "cap e città" cell is split at "/"; the part after it yields the comune and,
            ' with help from the CAP, the province.
            .CAP = FunzioniEStampeBralaTix.Txt_GetSubString(Vettore(NumIdxCAP_Citta).Trim, "/", True, False).Trim
            Dim PROV As String = FunzioniEStampeBralaTix.Txt_GetSubString(Vettore(NumIdxCAP_Citta).Trim, "/", False, True).Trim
            .Comune = ScorporaComuneProvinciaConParentesi(PROV).Nome
            .Provincia = GetProvincia(PROV, .CAP)

            ' Parte pescata da CImportaDati_OAC
            CompletaIndirizzo(Ind, Cnd.Nome, TitoloOperazione, Riga)

            ' Vecchio archivio PIGC solo collggamenti da centro, per cui aggiungo un edificio....
            Dim nEdifico As CEdificio = Cnd.Edifici.AggiungiNuovo
            nEdifico.Codice = "_"
            nEdifico.Nome = "EDIFICIO"
            Dim nScala As CScala = nEdifico.Scale.AggiungiNuovo
            nScala.Codice = "?"
            nScala.Nome = "?"

           End With
           CompletaCondominio(Cnd)
           ' Only successful saves are counted in CntCorrente, which feeds the summary message
           ' after the loop.
           If Cnd.Persisti(True) = FunzioniEStampeBralaTix.eErrore.Nessuno Then
            CntCorrente += 1
           Else
            Messaggio = cCODERR_PersistiFallito & " - errrore memorizzazione " & Cnd.Nome
            c = New CMessaggio(My.Resources.Lvw_Errore16, Messaggio, TitoloOperazione)
            c.RiferimentiAggiuntivi = Riga
            FunzioniEStampeBralaTix.LOG_AggiungiMessaggio(LOG, c)
            IsImportaErrore = True
           End If
          End If
         Else
          Messaggio = cCODERR_DatiIncompleti & " - " & Vettore(NumIdxCondominio).Trim & ": codice fiscale nullo, impossibile importare il dato"
          c = New CMessaggio(My.Resources.Lvw_Errore16, Messaggio, TitoloOperazione)
          c.RiferimentiAggiuntivi = Riga
          LOG.Add(c)
          IsImportaErrore = True
         End If
        End If
       End If
      End If
      If CondProgress IsNot Nothing Then
       ' Each row adds a 30 ms pause while the window is shown, e.g. 1000 rows add about 30
       ' seconds.
       System.Threading.Thread.Sleep(30)
       CondProgress.Aggiorna(i, "Importazione condomini", "Dettaglio " & i)
      End If
     Next
     If CondProgress IsNot Nothing Then
      CondProgress.Termina()
     End If
     Messaggio = "Importati " & CntCorrente & " condomini"
     c = New CMessaggio(My.Resources.Lvw_Info16, Messaggio, "Risultato importazione condomini")
     LOG.Add(c)
    Else
     FunzioniGlobali.MSMsgBox("Impossibile leggere dal file di importazione...", , MsgBoxStyle.Exclamation)
     Return False
    End If
   Else
    IsImportaErrore = True
   End If
  Else
   c = New CMessaggio(My.Resources.Lvw_Errore16, cCODERR_NessunAmministratore & " - non è stato selezionato l'amministratore a cui collegare questi condomini", TitoloOperazione)
   LOG.Add(c)
   IsImportaErrore = True
  End If
  ' On any error FileCondomini keeps its value, so a later call reads the same file again.
  If IsImportaErrore Then
   c = New CMessaggio(My.Resources.Lvw_Errore16, "Alcuni dati non sono stati importati", TitoloOperazione)
   LOG.Add(c)
  Else
   Me.FileCondomini = ""
  End If

  Return Not IsImportaErrore
 End Function

 ''' <summary>
 ''' Needs only the Num and Condominio columns. Returns a CScelta collection holding the user's
 ''' picks; it is empty when there are no data rows, the headers are invalid or nothing is picked.
 ''' </summary>
 Public Function ChiediCondominiDaImportare(pMostraProgresso As Boolean) As CPerCollection
  Dim NumIdxNum As Integer = -1
  Dim NumIdxCondominio As Integer = -1
  Dim Riga As String = ""
  Dim DatoL As String = ""
  Dim i As Integer = 0
  Dim u As Integer = 0
  Dim Vettore() As String = Nothing
  Dim TitoloOperazione As String = "Scelta condomini da importare"
  Dim Sc As New CPerCollection(GetType(CScelta)) ' Ritorna le chiavi degli elementi selezionati.....
  Dim x As CScelta

  Dim Cors As List(Of String()) = Nothing
  Cors = FunzioniEStampeBralaTix.LeggiFileCSV(Me.FileCondomini)
  If Cors.Count > 0 Then
   For i = 0 To Cors.Count - 1
    Vettore = Cors(i)
    Riga = FunzioniEStampeBralaTix.ListOf_CreaStringaSeparata(FunzioniEStampeBralaTix.ListOf_ImportaDaVettore(Vettore), " ").Trim()
    DatoL = Vettore(0).Trim()
    If DatoL <> "" Then
     If DatoL.ToLower = "num" Then
      NumIdxNum = -1
      NumIdxCondominio = -1
      For u = 0 To Vettore.GetUpperBound(0)
       Select Case Vettore(u).ToLower
        Case "num"
         NumIdxNum = u

        Case "condominio"
         NumIdxCondominio = u
       End Select
      Next
     ElseIf IsNumeric(DatoL) Then
      ' memorizzo
      If NumIdxNum = -1 OrElse NumIdxCondominio = -1 Then
       CreaMessaggioIntestazioniNonValide(TitoloOperazione)
       Exit For
      End If
      x = New CScelta
      x.Chiave = Vettore(NumIdxNum).Trim
      ' Label shown in the list, e.g. "7 - Aurora".
      x.Testo = x.Chiave & " - " & Vettore(NumIdxCondominio).Trim
      Sc.Add(x)
     End If
    End If
   Next
  End If

  If Sc.Count > 0 Then
   Sc.StatoDiRicerca = True
   Sc.MultiSelezione = True
   Sc.TipoScelta = FunzioniEStampeBralaTix.eTipoSceltaCollection.CondominiDaImportare
   ' Sc is emptied and refilled with the picks, so the same collection object is returned.
   Dim Cls2 As CPerCollection = Sc.SceglineMolti(, , , , , Me)
   Sc.Clear()
   If FunzioniEStampeBralaTix.COLL_IsNotEmpty(Cls2) Then
    For Each x In Cls2
     Sc.AggiungiNuovo(x)
    Next
   End If
  End If

  Return Sc
 End Function

 ''' <summary>
 ''' Adds each listed IBAN to the matching condominium unless that IBAN is already linked, and
 ''' counts the condominiums saved.
 ''' </summary>
 Public Function ImportaCondominiIBAN(pMostraProgresso As Boolean) As Boolean
  ' Questa richiede che siano già stati memorizzati i condomini
  Dim NumIdxNum As Integer = -1
  Dim NumIdxCondominio As Integer = -1
  Dim NumIdxIban As Integer = -1
  Dim DatoL As String
  Dim Messaggio As String
  Dim i As Integer = 0
  Dim u As Integer = 0
  Dim CntCorrente As Integer
  Dim CC As CContoCorrente
  Dim Cnd As CCondominio
  Dim Vettore() As String = Nothing
  Dim c As CMessaggio
  Dim TitoloOperazione As String = "Importazione condomini (IBAN)"
  Dim Riga As String
  Dim ErrImporta As Boolean = False

  Dim Vcor As List(Of String()) = Nothing
  Vcor = FunzioniEStampeBralaTix.LeggiFileCSV(Me.FileCondominiIBAN)
  If Vcor.Count > 0 Then
   Dim CntTotali As Integer = Vcor.Count
   CntCorrente = 0
   If CntTotali <= 5 Then
    pMostraProgresso = False
   End If
   Dim CondProgress As CProgressoOperazione = Nothing
   If pMostraProgresso Then
    CondProgress = New CProgressoOperazione()
    CondProgress.Inizializza(True, 0, CntTotali, , , , , , ContentAlignment.MiddleCenter)
   End If

   For i = 0 To CntTotali - 1
    Vettore = Vcor(i)
    Riga = FunzioniEStampeBralaTix.ListOf_CreaStringaSeparata(FunzioniEStampeBralaTix.ListOf_ImportaDaVettore(Vettore), " ").Trim()
    DatoL = Vettore(0).Trim()
    If DatoL <> "" Then
     If DatoL.ToLower = "num" Then
      NumIdxNum = -1
      NumIdxCondominio = -1
      NumIdxIban = -1
      For u = 0 To Vettore.GetUpperBound(0)
       Select Case Vettore(u).ToLower
        Case "num"
         NumIdxNum = u

        Case "denominazione"
         NumIdxCondominio = u

        Case "iban"
         NumIdxIban = u

       End Select
      Next
     ElseIf IsNumeric(DatoL) Then
      ' memorizzo
      If NumIdxNum = -1 OrElse NumIdxCondominio = -1 OrElse NumIdxIban = -1 Then
       ErrImporta = True
       CreaMessaggioIntestazioniNonValide(TitoloOperazione)
       Exit For
      End If
      DatoL = Vettore(NumIdxNum).Trim
      If IsNumeric(DatoL) Then
       ' The name is lowercased and a leading "condominio" (10 characters) is cut, e.g.
       ' "Condominio Aurora" becomes "aurora" before the "Nome" lookup.
       DatoL = Vettore(NumIdxCondominio).ToLower.Trim
       If DatoL.StartsWith("condominio") Then
        DatoL = DatoL.Substring(10).Trim()
       End If
       Cnd = GetOggettoDaCampoTesto(GetType(CCondominio), "Nome", DatoL, False, TitoloOperazione, Riga)
       If Cnd IsNot Nothing Then
        ' The IBAN is uppercased, stripped of spaces and cleaned before an account is built; if no
        ' account comes back an error is flagged, but the condominium is still saved when it holds
        ' changes.
        CC = FunzioniEStampeBralaTix.CC_CreaNuovoDaIBAN(FunzioniEStampeBralaTix.IBAN_GetPulito(Vettore(NumIdxIban).ToUpper.Trim.Replace(" ", "")), Cnd.Nome, LOG, TitoloOperazione)
        If CC IsNot Nothing Then
         Dim Trovato As Boolean = False
         ' numerazione dei punti fatta a caso.....
         Cnd.PontiContiCorrenti.Carica(, TipoCaricamentoFigli.Delegato)
         ' Bridges are loaded first so the duplicate check sees linked accounts; IBANs are
         ' compared without regard to case.
         For Each pp As CPonteCondominioConto In Cnd.PontiContiCorrenti
          If pp.LinkConto.IBAN.ToUpper = CC.IBAN.ToUpper Then
           Trovato = True
           Exit For
          End If
         Next
         If Not Trovato Then
          Dim nPonte As CPonteCondominioConto = Cnd.PontiContiCorrenti.AggiungiNuovo
          nPonte.LinkConto = CC
          nPonte.LinkConto.IntestatoA = Cnd.Nome
         End If
        Else
         ErrImporta = True
        End If
        ' Saving only changed condominiums keeps rows with already linked IBANs out of the
        ' "Aggiornati" count.
        If Cnd.State <> PerState.psNoModificato Then
         If Cnd.Persisti(True) = FunzioniEStampeBralaTix.eErrore.Nessuno Then
          CntCorrente += 1
         Else
          Messaggio = cCODERR_PersistiFallito & " - memorizzazione c/c" & Cnd.Nome & " - IBAN " & Vettore(NumIdxIban).ToUpper.Trim
          c = New CMessaggio(My.Resources.Lvw_Errore16, Messaggio, TitoloOperazione)
          c.RiferimentiAggiuntivi = Riga
          FunzioniEStampeBralaTix.LOG_AggiungiMessaggio(LOG, c)
          ErrImporta = True
         End If
        End If
       Else
        ' An unmatched name is only a warning and sets no error flag; i + 1 gives the 1-based row,
        ' e.g. index 4 reports "Riga 5".
        Messaggio = "Riga " & i + 1 & ": " & DatoL & " non trovato in archivio..."
        c = New CMessaggio(My.Resources.Lvw_WarningRed16, Messaggio, TitoloOperazione)
        LOG.Add(c)
       End If
      End If
     End If
    End If
    If CondProgress IsNot Nothing Then
     System.Threading.Thread.Sleep(30)
     CondProgress.Aggiorna(i, "Elaborazione C/C", "Dettaglio " & i)
    End If
   Next
   If CondProgress IsNot Nothing Then
    CondProgress.Termina()
   End If
   Messaggio = "Aggiornati " & CntCorrente & " conti correnti"
   c = New CMessaggio(My.Resources.Lvw_Info16, Messaggio, TitoloOperazione)
   LOG.Add(c)

   ' As in ImportaCondomini, the file path is cleared only when the import raised no error.
   If ErrImporta Then
    c = New CMessaggio(My.Resources.Lvw_Errore16, "Alcuni dati non sono stati importati", TitoloOperazione)
    LOG.Add(c)
   Else
    Me.FileCondominiIBAN = ""
   End If
   Return Not ErrImporta
  Else
   FunzioniGlobali.MSMsgBox("Impossibile leggere dal file di importazione...", , MsgBoxStyle.Exclamation)
   Return False
  End If
 End Function
#End Region


End Class
