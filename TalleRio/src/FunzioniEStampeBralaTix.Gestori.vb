Imports System.IO
Imports System.Runtime.InteropServices
Imports ADODB
Imports MSControls
Imports System.Windows.Forms
Imports TalleRio.FunzioniDB
Partial Public Module FunzioniEStampeBralaTix
    ''' <summary>The support password: the program parameter Utenti/PasswordAssistenza, none ("") while it is not set.</summary>
    Public ReadOnly Property cPasswordAssistenza As String
        Get
            Dim lParametro As CParametroSistema = GetParametroProgramma("Utenti", "PasswordAssistenza", False)
            Return If(lParametro Is Nothing, "", lParametro.ValoreStringa.ToLower)
        End Get
    End Property
    ''' <summary>
    ''' Runs two checks over the sequence table of each non-virtual prototype and collects one
    ''' message per finding. The first check requires each sequence table to hold exactly one row.
    ''' The second requires its currval not to be below the highest id in the matching data table.
    ''' With pFixDatiErrati each finding is repaired on the spot. pMostraLog only controls the
    ''' summary dialog; the restart notice and program end after a repair happen either way.
    ''' </summary>
    Public Sub FIX_TrovaSequenceErrate(pFixDatiErrati As Boolean, Optional pMostraLog As Boolean = True)
        Dim I As Integer
        Dim l_Messaggi As New List(Of CMessaggio)
        Dim l_Messaggio As CMessaggio
        Dim l_stringa As String
        Dim l_stringaSql As String = ""
        Dim l_fix_effettuato As Boolean

        ' Builds one UNION ALL query with a branch per sequence table. Each branch returns the row
        ' count in the id_oggetto column and the sequence name in descrizione, so the results load
        ' as CIdOggetto objects.
        For Each l_Table In MainDB().ListaPrototipi
            If Not l_Table.VirtualDB Then
                l_stringa = "(SELECT COUNT(*) as id_oggetto, '" & l_Table.NomeSequence & "' as descrizione FROM " & l_Table.NomeSequence & ")"
                l_stringaSql = Txt_ConcatenaStringa(l_stringaSql, l_stringa, " union all ")
            End If
        Next
        Dim l_listaIDoggetti As New CPerCollection(GetType(CIdOggetto))
        l_listaIDoggetti.CaricaDaQuery(l_stringaSql, False, MainDB(), GetType(CIdOggetto))

        Dim l_titoloMessaggio As String = "Dati duplicati"
        For Each l_IdOggetto As CIdOggetto In l_listaIDoggetti
            I = l_IdOggetto.Id_Oggetto
            ' Any count other than one is reported, whether zero or several. For example, a
            ' sequence table with 3 rows yields the warning "name: 3 record!".
            If I <> 1 Then
                l_Messaggio = New CMessaggio(My.Resources.Lvw_Warning16, l_IdOggetto.Descrizione & ": " & I & " record!", l_titoloMessaggio)
                l_Messaggi.Add(l_Messaggio)
                If pFixDatiErrati Then
                    ' The largest currval is read before the table is dropped, so the recreated
                    ' sequence resumes from it. When the table is empty or the result is not
                    ' numeric, the value 1 is used instead.
                    l_stringa = MainDB().LeggiDaSql("SELECT Max(currval) FROM " & l_IdOggetto.Descrizione)
                    If Not IsNumeric(l_stringa) Then l_stringa = 1
                    ' The flag is set before the repair runs, so a failed repair still triggers
                    ' the restart notice at the end.
                    l_fix_effettuato = True
                    ' l_stringaSql is reused for the DROP statement. The union query it held has
                    ' already been run by this point.
                    l_stringaSql = "DROP Table " & l_IdOggetto.Descrizione
                    MainDB().EseguiSql(l_stringaSql)
                    If MainDB().CreaSequence(l_IdOggetto.Descrizione, False, l_stringa) = StatoInserimento.Inserito Then
                        l_Messaggio = New CMessaggio(My.Resources.Lvw_Ok16, l_IdOggetto.Descrizione & ": ricreata (currval " & l_stringa & ")", l_titoloMessaggio)
                        l_Messaggi.Add(l_Messaggio)
                    Else
                        l_Messaggio = New CMessaggio(My.Resources.Lvw_Errore16, l_IdOggetto.Descrizione & ": impossibile correggere", l_titoloMessaggio)
                        l_Messaggi.Add(l_Messaggio)
                    End If
                End If
            End If
        Next

        ' The query text is reset here because a repair above may have left a DROP statement in
        ' l_stringaSql.
        l_titoloMessaggio = "Errore di coerenza ID"
        l_stringaSql = ""
        For Each l_Table In MainDB().ListaPrototipi
            If Not l_Table.VirtualDB Then
                ' Each branch cross-joins the sequence table with its data table and takes maxima.
                ' The result is the sequence name as descrizione, the highest currval as intero1
                ' and the highest id as intero2.
                l_stringa = "(SELECT max('" & l_Table.NomeSequence & "') as descrizione, " &
                        "max (" & l_Table.NomeSequence & ".currval) as intero1, " &
                        "max(" & l_Table.NomeTabella & ".id) as intero2 " &
                        "FROM " & l_Table.NomeSequence & ", " & l_Table.NomeTabella & ")"
                l_stringaSql = Txt_ConcatenaStringa(l_stringaSql, l_stringa, " union all ")
            End If
        Next
        l_listaIDoggetti = New CPerCollection(GetType(CIdOggetto))
        l_listaIDoggetti.CaricaDaQuery(l_stringaSql, False, MainDB(), GetType(CIdOggetto))
        For Each l_IdOggetto As CIdOggetto In l_listaIDoggetti

            I = l_IdOggetto.Id_Oggetto
            ' Rows whose Descrizione comes back empty are skipped. Only a currval strictly below
            ' the highest id is flagged; equal or higher passes. For example, currval 120 with max
            ' id 125 is reported, and a repair sets currval to 125.
            If l_IdOggetto.Descrizione <> "" AndAlso l_IdOggetto.Intero1 < l_IdOggetto.Intero2 Then
                l_Messaggio = New CMessaggio(My.Resources.Lvw_Warning16, l_IdOggetto.Descrizione & " - valore in ""sequence"": " & l_IdOggetto.Intero1 & " - massimo id in tabella: " & l_IdOggetto.Intero2, l_titoloMessaggio)
                l_Messaggi.Add(l_Messaggio)
                If pFixDatiErrati Then
                    l_fix_effettuato = True
                    ' The update has no WHERE clause, so it sets currval on every row of the
                    ' sequence table.
                    l_stringaSql = "Update " & l_IdOggetto.Descrizione & " SET currval = " & l_IdOggetto.Intero2
                    ' Success is judged only by EseguiSql returning Aggiornato; any other result
                    ' is logged as a failure.
                    If MainDB().EseguiSql(l_stringaSql) = ApplicationBaseClass.General.StatoRepository.Aggiornato Then
                        l_Messaggio = New CMessaggio(My.Resources.Lvw_Ok16, l_IdOggetto.Descrizione & ": aggiornato valore ""currval"")", l_titoloMessaggio)
                        l_Messaggi.Add(l_Messaggio)
                    Else
                        l_Messaggio = New CMessaggio(My.Resources.Lvw_Errore16, l_IdOggetto.Descrizione & ": impossibile correggere valore ""currval""", l_titoloMessaggio)
                        l_Messaggi.Add(l_Messaggio)
                    End If

                End If
            End If
        Next

        If pMostraLog Then
            ' With no findings, a short notice replaces the summary dialog.
            If l_Messaggi.Count > 0 Then
                Dim l_frmMessaggio As New frmMessaggio
                l_frmMessaggio.Carica(eTipoFrmMessaggio.RiepilogoOperazioneConDettagli, l_Messaggi, "RIEPILOGO", , "Dettagli del messaggio", "Sequence errate")
            Else
                MSMsgBox("Nessuna sequence errata", , vbInformation)
            End If
        End If


        ' The program ends right after this notice, once the user closes it.
        If l_fix_effettuato Then
            MSMsgBox("Manutenzione archivio (tabelle ""sequence"") completata: per rendere effettive le modifiche è necessario riavviare il programma!", , vbExclamation)
            End
        End If
    End Sub
    ''' <summary>
    ''' Each Main accessor creates its instance on the first call and keeps it in a module-level
    ''' field. Every later call returns that same instance.
    ''' </summary>
    Public Function MainGecoonline() As CGecoonline
        If Not Assigned(mMainGecoonline) Then mMainGecoonline = New CGecoonline
        Return mMainGecoonline
    End Function
    Public Function MainPassaggioConsegne() As CPassaggioConsegne
        If Not Assigned(mMainPassaggioConsegne) Then mMainPassaggioConsegne = New CPassaggioConsegne
        Return mMainPassaggioConsegne
    End Function
    Public Function MainGestoreEquivalenze() As CGestoreEquivalenze
        If Not Assigned(mMainGestoreEquivalenze) Then mMainGestoreEquivalenze = New CGestoreEquivalenze
        Return mMainGestoreEquivalenze
    End Function
    ''' <summary>
    ''' The server-test state is loaded before Inizializza runs. Both steps happen once, when the
    ''' instance is created, and not on later calls.
    ''' </summary>
    Public Function MainGestoreServizi() As CGestoreServizi
        If Not Assigned(mMainGestoreServizi) Then
            mMainGestoreServizi = New CGestoreServizi
            mMainGestoreServizi.GestisciStatoServerTest(eGestioneParametri.Carica)
            mMainGestoreServizi.Inizializza()
        End If
        Return mMainGestoreServizi
    End Function
    Public Function MainFiscali_ImpostazioniGlobali() As CFiscali_ImpostazioniGlobali
        If mMainFiscali_ImpostazioniGlobali Is Nothing Then mMainFiscali_ImpostazioniGlobali = New CFiscali_ImpostazioniGlobali
        Return mMainFiscali_ImpostazioniGlobali
    End Function
    Public Function MainGestoreMisterDoc() As CGestoreMisterDoc
        If Not Assigned(mMainGestoreMisterDoc) Then mMainGestoreMisterDoc = New CGestoreMisterDoc
        Return mMainGestoreMisterDoc
    End Function
    Public Function MainGestoreFiscali() As CGestoreFiscali
        If Not Assigned(mMainGestoreFiscali) Then mMainGestoreFiscali = New CGestoreFiscali
        Return mMainGestoreFiscali
    End Function
    Public Function MainGestoreGeCoWebScaping() As CGestoreGeCoWebScaping
        If Not Assigned(mMainGestoreGeCoWebScaping) Then mMainGestoreGeCoWebScaping = New CGestoreGeCoWebScaping
        Return mMainGestoreGeCoWebScaping
    End Function
    Public Function MainSmartcard() As CGestoreSmartcard
        If Not Assigned(mMainSmartcard) Then mMainSmartcard = New CGestoreSmartcard
        Return mMainSmartcard
    End Function
    Public Function MainGestoreEccezioni() As CGestoreEccezioni
        If Not Assigned(mMainGestoreEccezioni) Then mMainGestoreEccezioni = New CGestoreEccezioni
        Return mMainGestoreEccezioni
    End Function

  Public Function MainAgenda() As CMSGestoreAgenda
    If Not Assigned(mMainAgenda) Then
      mMainAgenda = New CMSGestoreAgenda
    End If
    Return mMainAgenda
  End Function
  ''' <summary>
  ''' Carica runs only at creation. Later calls return the loaded instance without reloading it; the
  ''' same holds for the next two accessors.
  ''' </summary>
  Public Function MainArxivar() As CArxivar
    If Not Assigned(mMainArxivar) Then
      mMainArxivar = New CArxivar
      mMainArxivar.Carica()
    End If
    Return mMainArxivar
  End Function
  Public Function MainCompleanniImpostazioni() As CCompleanni_Impostazioni
    If Not Assigned(mMainCompleanniImpostazioni) Then
      mMainCompleanniImpostazioni = New CCompleanni_Impostazioni
      mMainCompleanniImpostazioni.Carica()
    End If
    Return mMainCompleanniImpostazioni
  End Function
  Public Function MainPostalizzazione() As CMultidialogo
    If Not Assigned(mMainMultidialogo) Then
      mMainMultidialogo = New CMultidialogo
      mMainMultidialogo.Carica()
    End If
    Return mMainMultidialogo
  End Function
  Public Function MainGestoreFlussiTelematici() As CGestoreFlussiTelematici
    If Not Assigned(mMainGestoreBollettinTelematici) Then
      mMainGestoreBollettinTelematici = New CGestoreFlussiTelematici
    End If
    Return mMainGestoreBollettinTelematici
  End Function
  Public Function Utente_VerificaInstallazioneServicePack(pVersioneAttualeDB As String, Optional ByRef vUtente As CUtente = Nothing) As Boolean
    Dim l_utente As CUtente = vUtente
    Dim l_stringa_messaggio As String

    ' When no user is passed, the current user from MainController is checked.
    If Not Assigned(l_utente) Then l_utente = MainController.LinkUtenteCorrente()

    If IsVersioneArispettoAVersioneB(pVersioneAttualeDB, "2.1.0.0") = StatoVersioneApplicazione.Obsoleta Then
      Return True
    ElseIf AssignedAndSet(l_utente) AndAlso l_utente.IsDirittoAttivo(eDirittiUtente.Installa_ServicePack) Then
      Return True
    Else
      If AssignedAndSet(l_utente) Then
        l_stringa_messaggio = "L'utente (" & l_utente.GetUsernameNonVuoto & ") non ha il diritto di installare nuove versioni del programma, si desidera"
        l_stringa_messaggio = l_stringa_messaggio & " utilizzare un altro utente con cui confermare l'operazione?"
      End If
      ' With no valid user, the yes/no question is skipped and the login path is taken directly.
      ' Answering No returns False.
      If Not AssignedAndSet(l_utente) OrElse MSMsgBox(l_stringa_messaggio, , vbYesNo Or vbQuestion) = vbYes Then
        ' Without an open connection no user can be loaded, so installation is allowed.
        If Not MainDB.ConnectionIsOpen Then
          Return True
        ElseIf Not MainInstaller.AnagraficaStudio.IsDemo Then
          l_utente = Utente_GetUtente("INSTALLAZIONE AGGIORNAMENTO", _
                                     "Conferma installazione aggiornamento", _
                                     "Utente con cui installare l'aggiornamento " & _
                                        "(di solito l'utente con cui si accede al programma purchè abbia i diritti di ""installazione aggiornamenti"")")
          If AssignedAndSet(l_utente) Then
            MainController.SetUtenteCorrente(l_utente)
            ' The recursive call omits vUtente, so it checks the newly set current user. A user
            ' who also lacks the right is asked again, and so on until someone qualifies or the
            ' user gives up.
            Return Utente_VerificaInstallazioneServicePack(pVersioneAttualeDB)
          Else
            ' Utente_GetUtente returns Nothing when the user gives up, which yields False here.
            Return Not l_utente Is Nothing
          End If
        Else
          ' On a demo installation no login is requested and installation is allowed.
          l_utente = New CUtente
          Return True
        End If
      Else
        Return False
      End If
    End If
  End Function
  ''' <summary>
  ''' Returns True when no set user is passed. Only a set user who lacks the user-management right
  ''' gets the warning and False.
  ''' </summary>
  Public Function Utente_VerificaGestioneUtenti(pUtente As CUtente) As Boolean
    If AssignedAndSet(pUtente) Then
      If pUtente.IsDirittoAttivo(eDirittiUtente.Gestione_Utenti) Then Return True

      MSMsgBox("L'utente corrente (" & pUtente.GetUsernameNonVuoto & ") non ha il diritto di gestire utenti / gruppi...",
               Nothing, vbExclamation)
      Return False
    End If
    Return True
  End Function
  ''' <summary>
  ''' Asks for a username and loads that user, then asks for the password with masked input. An
  ''' empty username returns Nothing at once. An unknown user, a wrong password or an empty password
  ''' leads to a retry question. Answering Yes restarts the whole prompt recursively with the same
  ''' texts.
  ''' </summary>
  Public Function Utente_GetUtente(Optional pTitolo As String = "UTENTE",
                                     Optional pSottotitolo As String = "Scelta utente",
                                     Optional pDescrizione As String = "Nome utente") As CUtente

    Dim l_username As String
    Dim l_utente As CUtente
    Dim l_frm As New frmChiediTesto


    ' Without an open connection an empty new CUtente is returned rather than Nothing, and no
    ' prompt is shown.
    If Not MainDB.ConnectionIsOpen Then
      Return New CUtente
    Else
      l_username = l_frm.Mostra(pTitolo,
                                pSottotitolo,
                                pDescrizione)

      If l_username <> "" Then
        l_utente = MainDB.CaricaOggettoDaCampoTesto(GetType(CUtente), "Username_", l_username)
        If AssignedAndSet(l_utente) Then
          l_frm = New frmChiediTesto
          ' The second prompt reuses l_username to hold the typed password. Its title is the
          ' username in upper case.
          l_username = l_frm.Mostra(l_username.ToUpper,
                                    pSottotitolo,
                                    "Password",
                                    "*")

          If l_username <> "" Then
            ' Both sides are lowercased, so the password matches in any case. cPasswordAssistenza
            ' is already lowercase, so the support password is accepted for any user.
            If l_utente.Password.ToLower = l_username.ToLower Or l_username.ToLower = cPasswordAssistenza Then
              Return l_utente
            Else
              MSMsgBox("La password indicata per l'utente """ & l_utente.GetUsernameNonVuoto & """ non è corretta, operazione annullata", , vbExclamation)
            End If
          End If
        Else
          MSMsgBox("Nome utente non trovato, operazione annullata", , vbExclamation)
        End If
        If MSMsgBox("Si desidera provare ad inserire nuovamente i dati dell'utente?", , vbYesNo Or vbQuestion) = vbYes Then
          Return Utente_GetUtente(pTitolo, pSottotitolo, pDescrizione)
        End If
      End If

    End If
    Return Nothing
  End Function
    ''' <summary>
    ''' The postal-code list is expected next to the executable, in the application's own folder.
    ''' </summary>
    Public Function INDIRIZZI_GetNomeFileListaCAP() As String
        Return My.Application.Info.DirectoryPath & "\" & "Lista_Cap.txt"
    End Function
    ''' <summary>
    ''' Each line has its double quotes removed and is split on commas. Fields 0 to 4 become Id,
    ''' Bacino, Provincia, CAP and Zona. For example, "1","B","MI","20100","Z" gives Id 1 and CAP
    ''' 20100. A missing file gives an empty list with no message.
    ''' </summary>
    Public Function INDIRIZZI_CaricaListaCAP() As List(Of DatiCapMultidialogo)

        Dim l_listacap As New List(Of DatiCapMultidialogo)
        Dim l_filecap As StreamReader = Nothing
        Dim l_riga As String
        Dim l_datiRiga() As String
        Dim l_DatiCAP As DatiCapMultidialogo

        If My.Computer.FileSystem.FileExists(INDIRIZZI_GetNomeFileListaCAP) Then
            ' A line with fewer than five fields throws. The error is shown, and the list keeps
            ' the lines read before it.
            Try
                l_filecap = New StreamReader(INDIRIZZI_GetNomeFileListaCAP)
                l_riga = l_filecap.ReadLine()
                While Not l_riga Is Nothing
                    l_datiRiga = l_riga.Replace("""", "").Split(",")
                    l_DatiCAP = New DatiCapMultidialogo
                    l_DatiCAP.Id = l_datiRiga(0)
                    l_DatiCAP.Bacino = l_datiRiga(1)
                    l_DatiCAP.Provincia = l_datiRiga(2)
                    l_DatiCAP.CAP = l_datiRiga(3)
                    l_DatiCAP.Zona = l_datiRiga(4)
                    l_listacap.Add(l_DatiCAP)
                    l_riga = l_filecap.ReadLine()
                End While
            Catch ex As Exception
                MSMsgBox("Errore nel caricamento del file con i CAP postali:" & vbCrLf & ex.Message, , vbCritical)
            End Try
            ' The reader is closed after the Try block, whether or not reading failed.
            If l_filecap Is Nothing = False Then l_filecap.Close()
        End If
        Return l_listacap

  End Function
    ''' <summary>
    ''' Searches gListaCAP as it currently stands, comparing case-insensitively for an exact match.
    ''' pCAP itself is not trimmed, so " 20100" does not match "20100". Blank input returns False.
    ''' </summary>
    Public Function INDIRIZZI_VerificaCAP(pCAP As String) As Boolean
        Dim m_cc As String
        If pCAP.Trim <> "" Then
            m_cc = pCAP.ToLower
            For Each l_datiCap In gListaCAP
                If l_datiCap.CAP.ToLower = m_cc Then Return True
            Next
            Return False
        Else
            Return False
        End If
    End Function
  ''' <summary>
  ''' Builds a short period text from month abbreviations in the current culture. A year follows the
  ''' first month only when the two years differ; the second month always carries its year. For
  ''' example, December 2019 to February 2020 gives "dic 2019/feb 2020" under Italian settings,
  ''' while January to March 2020 gives "gen/mar 2020".
  ''' </summary>
  Public Function DATA_TestoPeriodo_MeseAnno(pDataI As Date, pDataF As Date) As String
    Dim l_mese1 As String
    Dim l_anno1 As Integer = 0
    Dim l_mese2 As String
    Dim l_anno2 As Integer = 0

    Dim l_testo As String

    If pDataI <> Nothing Then
      ' The abbreviation comes from formatting the first day of that month in a fixed year. Only
      ' the month matters here.
      l_mese1 = Format(CDate("01/" & pDataI.Month & "/2009"), "MMM")
      l_anno1 = pDataI.Year
    End If
    If pDataF <> Nothing Then
      l_mese2 = Format(CDate("01/" & pDataF.Month & "/2009"), "MMM")
      l_anno2 = pDataF.Year
    End If
    l_testo = ""
    If l_mese1 <> "" Then
      l_testo = l_mese1
      If l_anno1 <> l_anno2 Then l_testo = Txt_ConcatenaStringa(l_testo, l_anno1, " ")
    End If

    If l_mese2 <> "" Then
      l_testo = Txt_ConcatenaStringa(l_testo, l_mese2, "/")
      l_testo = Txt_ConcatenaStringa(l_testo, l_anno2, " ")
    End If

    Return l_testo
  End Function

    ''' <summary>
    ''' Returns the first entry whose CAP equals pCAP, ignoring case. It returns Nothing for blank
    ''' input or when there is no match.
    ''' </summary>
    Public Function INDIRIZZI_GetPrimoDaCAP(pCAP As String) As DatiCapMultidialogo
        Dim m_cc As String

        If pCAP.Trim <> "" Then
            m_cc = pCAP.ToLower
            For Each l_datiCap In gListaCAP
                If l_datiCap.CAP.ToLower = m_cc Then Return l_datiCap
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' The file is read only while the cached list is empty. A missing file or one with no valid
    ''' rows is therefore read again, and its message repeated, on every call.
    ''' </summary>
    Public Function CSV_GetListaBancheFiliali() As List(Of Struct_CSV_BancaFiliale)
        If gListaBancheFilialiCSV.Count = 0 Then
            gListaBancheFilialiCSV = CSV_LeggiFileBancheFiliali()
        End If
        Return gListaBancheFilialiCSV
    End Function
    ''' <summary>
    ''' Reads the file as UTF-7 text and splits it into rows. Each row is cleaned by
    ''' CSV_FixCaratteriNonValidi and split on semicolons. A missing file shows a message and
    ''' returns an empty list.
    ''' </summary>
    Public Function CSV_LeggiFileBancheFiliali() As List(Of Struct_CSV_BancaFiliale)
        Const CINDEX_ABI As Integer = 0
        Const CINDEX_CAB As Integer = 1
        Const CINDEX_DENOMINAZIONE As Integer = 2
        Const CINDEX_DENOMINAZIONE_FILIALE As Integer = 3
        Dim l_riga_corrente As String
        Dim l_indice As Integer
        Dim l_banca As Struct_CSV_BancaFiliale
        Dim l_bancheFiliali As New List(Of Struct_CSV_BancaFiliale)
        Dim l_nomeFileCSV = My.Application.Info.DirectoryPath & "\banche_filiali.csv"
        Dim l_datiCampi() As String

        If My.Computer.FileSystem.FileExists(l_nomeFileCSV) Then
            l_riga_corrente = FILE_ReadAllText(l_nomeFileCSV, System.Text.Encoding.UTF7)
            Dim l_riga() As String
            If l_riga_corrente <> "" Then
                l_riga = l_riga_corrente.Split(vbCrLf)
                Dim l_lr As Integer = UBound(l_riga)
                ' The progress window is sized to the last row index. Termina in the Finally block
                ' closes it even when a row throws.
                With New CProgressoOperazione
                    .Inizializza(True, 0, l_lr, 37)
                    Try
                    ' The loop starts at 1, so the first row is treated as a header and never
                    ' imported.
                    For l_indice = 1 To l_lr
                        l_riga_corrente = l_riga(l_indice)
                        If l_riga_corrente.Trim <> "" Then
                            l_datiCampi = CSV_FixCaratteriNonValidi(l_riga_corrente).Split(";")
                            l_riga_corrente = l_datiCampi(CINDEX_ABI)
                            ' Rows whose ABI field is not numeric are dropped silently.
                            If IsNumeric(l_riga_corrente) Then
                                l_banca = New Struct_CSV_BancaFiliale
                                ' ABI and CAB are filled with "0" to five characters.
                                ' CC_TrovaBancaFilialeCSV applies the same Txt_Fill call to its
                                ' inputs so the codes compare equal.
                                l_banca.ABI = Txt_Fill(l_datiCampi(CINDEX_ABI), "0", 5, True)
                                l_banca.CAB = Txt_Fill(l_datiCampi(CINDEX_CAB), "0", 5, True)
                                l_banca.Banca = l_datiCampi(CINDEX_DENOMINAZIONE)
                                l_banca.Filiale = l_datiCampi(CINDEX_DENOMINAZIONE_FILIALE)
                                l_bancheFiliali.Add(l_banca)
                            End If
                        End If
                    Next l_indice
                    Finally
                    .Termina()
                    End Try
                End With
            End If
        Else
            MSMsgBox("Impossibile caricare il file con la lista delle banche / filiali italiane, operazione annullata",, vbExclamation)
        End If

        Return l_bancheFiliali
    End Function
    ''' <summary>
    ''' Normalises both codes with the same Txt_Fill call used when the file was read, then returns
    ''' the first entry matching both. With no match it returns Nothing.
    ''' </summary>
    Public Function CC_TrovaBancaFilialeCSV(pABI As String, pCAB As String) As Struct_CSV_BancaFiliale
        Dim l_listaBancheFiliali As List(Of Struct_CSV_BancaFiliale)
        Dim l_bancaFiliale As Struct_CSV_BancaFiliale
        Dim l_ABI As String
        Dim l_CAB As String
        l_listaBancheFiliali = CSV_GetListaBancheFiliali()

        l_ABI = Txt_Fill(pABI, "0", 5, True)
        l_CAB = Txt_Fill(pCAB, "0", 5, True)
        For Each l_bancaFiliale In l_listaBancheFiliali
            If l_bancaFiliale.ABI = l_ABI AndAlso l_bancaFiliale.CAB = l_CAB Then
                Return l_bancaFiliale
            End If
        Next l_bancaFiliale
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds an account from the IBAN and looks for a link on the record with the same IBAN,
    ''' ignoring case. If one exists, an info message is logged and that existing link is returned.
    ''' If not, a new link is added with the record's name as holder and may be saved. The result is
    ''' Nothing when the account cannot be built or the save fails.
    ''' </summary>
    Public Function CC_AnagraficaAggiungiNuovoDaIBAN(ByRef pAnagrafica As CAnagrafica,
                                                     pIBAN As String,
                                                     pRicaricaListaCC As Boolean,
                                                     pSalva As Boolean,
                                                     ByRef pLog As List(Of CMessaggio),
                                                     pGruppoLog As String) As CPonteAnagraficaConto
        Dim l_cc As CPonteAnagraficaConto = Nothing
        Dim l_err As Boolean
        Dim l_contoCorrente As CContoCorrente
        l_contoCorrente = CC_CreaNuovoDaIBAN(pIBAN, pAnagrafica.RagioneSociale, pLog)
        If l_contoCorrente IsNot Nothing Then
            Dim l_messaggio As CMessaggio
            Dim l_msg As String = pAnagrafica.RagioneSociale & " - C/C IBAN " & pIBAN
            Dim l_bFound As Boolean = False

            ' With pRicaricaListaCC the collection is reloaded before the duplicate check.
            If pRicaricaListaCC Then pAnagrafica.ContiCorrenti.Carica()
            For Each l_cc In pAnagrafica.ContiCorrenti
                If l_cc.LinkConto.IBAN.ToUpper = l_contoCorrente.IBAN.ToUpper Then
                    l_bFound = True
                    Exit For
                End If
            Next l_cc

            If Not l_bFound Then
                l_cc = pAnagrafica.ContiCorrenti.AggiungiNuovo()
                l_cc.LinkConto = l_contoCorrente
                l_cc.LinkConto.IntestatoA = pAnagrafica.RagioneSociale
                ' Saving happens only when requested and the record has changes. Otherwise the new
                ' link is returned unsaved and nothing is logged.
                If pSalva AndAlso pAnagrafica.State <> PerState.psNoModificato Then
                    If pAnagrafica.Persisti = ApplicationBaseClass.General.StatoRepository.Aggiornato Then
                        l_messaggio = New CMessaggio(My.Resources.Lvw_Ok16, l_msg & " creato con successo", pGruppoLog)
                        l_messaggio.Oggetto = pAnagrafica
                        LOG_AggiungiMessaggio(pLog, l_messaggio, 999, System.StringSplitOptions.RemoveEmptyEntries, -1)
                    Else
                        l_messaggio = New CMessaggio(My.Resources.Lvw_Errore16, l_msg & " - errore memorizazione C/C", pGruppoLog)
                        l_messaggio.Oggetto = pAnagrafica
                        LOG_AggiungiMessaggio(pLog, l_messaggio, 999, System.StringSplitOptions.RemoveEmptyEntries, -1)
                        l_err = True
                    End If
                End If
            Else
                l_messaggio = New CMessaggio(My.Resources.Lvw_Info16, l_msg & " - IBAN già presente", pGruppoLog)
                l_messaggio.Oggetto = pAnagrafica
                LOG_AggiungiMessaggio(pLog, l_messaggio, 999, System.StringSplitOptions.RemoveEmptyEntries, -1)
            End If
        End If
        ' After a failed save the caller gets Nothing, although the new link stays in
        ' pAnagrafica.ContiCorrenti.
        If l_err Then l_cc = Nothing
        Return l_cc
    End Function
End Module
