' Imports receipt rows from a GeCo2000 database as accounting registrations, and holds helpers for
' building payments, import log messages, holiday-aware dates and assembly attendance rows for a
' report. GeCo2000_ImportaIncassi reads rows from a stored procedure. It matches each row to an
' exercise and a person's share through SysUtils keys built from CODICE_ImportaGeCo2000. It then
' builds a registration with one detail and at most one payment from
' GeCo2000_InizializzaPagamentoRegistrazioneContabile, persists it and reports through the log
' factories. DATA_IsFestiva depends on Data_GetPasqua, and both the working-day counter and the
' next-working-day search call DATA_IsFestiva.
Imports TalleRio.FunzioniGlobali
Imports TalleRio.FunzioniModuloRate
Imports Microsoft.VisualBasic

Partial Module FunzioniEStampeBralaTix

  ''' <summary>
  ''' Prefix of every SysUtils key this import reads or writes, in the form "GeCo2000=&lt;id&gt;",
  ''' optionally followed by a type letter.
  ''' </summary>
  Public Const CODICE_ImportaGeCo2000 As String = "GeCo2000"

  ''' <summary>
  ''' Returns False only when a registration fails to persist, which also stops the loop; missing
  ''' exercises or shares are logged as warnings and do not change the result.
  ''' </summary>
  Public Function GeCo2000_ImportaIncassi(ByRef pLog As List(Of CMessaggio), ByVal pDBGeCo2000 As CGestoreDB, ByVal pDal As Date, ByVal pCodiciCondominiDaImportare As List(Of String)) As Boolean
    Dim FRM As frmProgressBar = Nothing
    Dim vRIS As Boolean = True
    Dim msg As CMessaggio
    Dim quanti As Integer = 0
    Dim quantiImportati As Integer = 0
    Dim j As Integer

    Dim vIdEsercizio As Integer
    Dim vEsercizio As CEsercizio = Nothing
    Dim vPONTE As CPonteEsercizioConto = Nothing
    Dim vPONTEBANCA As CPonteEsercizioConto = Nothing

    Dim vIdTabPersLocEse As Integer
    Dim vQuotaPersona As CQuotaPersona = Nothing

    Dim ERR_Condominio As Boolean = False

    Dim vCollezioneRegistrazioni As CRegistrazioniIncassi = Nothing

    Dim Reg As CRegistrazioneContabile = Nothing
    Dim Rig As CRegistrazioneContabile_Dettaglio
    Dim Pag As CRegistrazioneContabile_Pagamento = Nothing

    Dim vSysUtils As String

    ' Catalog entries are resolved once, before the loop, and shared by every registration and
    ' payment created below.
    Dim vTipoRegistrazione As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", eTipoRegistrazioneContabile.eTRC_Incasso, False, "", False, "")
    Dim vTipoOperazione As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiOperazioniPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", eOperazioneRegistrazioneContabilePagamento.eORCP_Generale, False, "", False, "")
    Dim vTipoBancaCassa As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiBanca").TrovaIlPrimoDalValoreDelCampo("Valore", eTipoBanca.eTB_Cassa, False, "", False, "")
    Dim vTipoBancaBanca As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiBanca").TrovaIlPrimoDalValoreDelCampo("Valore", eTipoBanca.eTB_Banca, False, "", False, "")

    Dim myCommand As OleDb.OleDbCommand
    Dim vDS As New DataSet

    myCommand = New OleDb.OleDbCommand

    myCommand.Connection = pDBGeCo2000.Connection
    myCommand.CommandType = CommandType.StoredProcedure
    myCommand.CommandText = "qry_Imp2010_Versamenti"
    myCommand.Parameters.AddWithValue("p_Dal", IIf(IsDate(pDal), pDal, DBNull.Value))
    vDS = RiempiOleDBDataSet(pDBGeCo2000.Connection, "", myCommand)
    ' The count of rows read is kept for the final summary, which treats everything not imported
    ' as discarded.
    quanti = vDS.Tables(0).Rows.Count

    Dim docantare As Boolean = False
    ' The progress window exists only for more than 10 rows, and docantare guards every later use
    ' of FRM, which stays Nothing otherwise.
    If quanti > 10 Then
      FRM = New frmProgressBar
      FRM.Inizializza(0, quanti, Nothing)
      FRM.Show()
      FRM.Aggiorna(0, "Incassi...", "")
      docantare = True
    End If

    quantiImportati = 0
    j = 0

    vIdEsercizio = 0
    vIdTabPersLocEse = 0

    ' The single-entry filters limit GetPontiContiCorrenti to bank-type or cash-type accounts, so
    ' the two calls below yield separate bank and cash bridges.
    Dim vListaPontiBanca As New CPerCollection(True, Nothing, MainDB)
    vListaPontiBanca.AggiungiNuovo(vTipoBancaBanca, -1, Nothing, True, Nothing, True)
    Dim vListaPontiCassa As New CPerCollection(True, Nothing, MainDB)
    vListaPontiCassa.AggiungiNuovo(vTipoBancaCassa, -1, Nothing, True, Nothing, True)

    Rig = New CRegistrazioneContabile_Dettaglio

    If (quanti > 0) Then
      For Each myrow As DataRow In vDS.Tables(0).Rows

        ERR_Condominio = False

        Dim stringalog As String = myrow("NomeCondominio") & " - " & myrow("NomeEsercizio")
        j += 1

        ' Rows whose condominium code is rejected go straight to the progress step and count among
        ' the discarded ones.
        If Not GeCo2000_VerificaCondominioDaImportare(CStr(myrow("CodCond")), pCodiciCondominiDaImportare) Then
          GoTo prossimo
        End If

        ' The exercise is reloaded only when IdEsercizio differs from the previous row's, so
        ' consecutive rows of one exercise share the lookup, the bridges and the registration
        ' collection.
        If myrow("IdEsercizio") <> vIdEsercizio Then
          vIdEsercizio = myrow("IdEsercizio")
          ' The exercise is found by its SysUtils text, e.g. IdEsercizio 12 is looked up as
          ' "GeCo2000=12".
          vEsercizio = MainDB.CaricaOggettoDaCampoTesto(GetType(CEsercizio), NameOf(vEsercizio.SysUtils), CODICE_ImportaGeCo2000 & "=" & myrow("IdEsercizio"), False, True, False)

          If Assigned(vEsercizio) Then

            ' The collection is replaced on each exercise change, so the duplicate check below
            ' only sees registrations added since the last change; if the new exercise is not
            ' found, the old collection stays but is not used because vEsercizio is Nothing.
            If Assigned(vCollezioneRegistrazioni) Then
              vCollezioneRegistrazioni.EliminamiDallaMemoria(Nothing)
              vCollezioneRegistrazioni = Nothing
            End If

            vCollezioneRegistrazioni = New CRegistrazioniIncassi
            vCollezioneRegistrazioni.Esercizi.AggiungiNuovo(vEsercizio, -1, Nothing, True, Nothing, True)

            Dim vListaDiPonti As CPerCollection

            ' Only the first matching bridge of each kind is used.
            vListaDiPonti = vEsercizio.GetPontiContiCorrenti(False, vListaPontiBanca, True, False, "")
            If vListaDiPonti.Count > 0 Then
              vPONTEBANCA = vListaDiPonti.Item(0)
            Else
              vPONTEBANCA = Nothing
            End If

            ' The cash account or the bank account may be missing, leaving vPONTE or vPONTEBANCA
            ' as Nothing.
            vListaDiPonti = vEsercizio.GetPontiContiCorrenti(False, vListaPontiCassa, True, False, "")
            If vListaDiPonti.Count > 0 Then
              vPONTE = vListaDiPonti.Item(0)
            Else
              vPONTE = Nothing
            End If

          End If

        End If

        If Assigned(vEsercizio) Then

          ' Key for both the registration and its detail, e.g. row Id 57 gives "GeCo2000=57I"; the
          ' payment builder produces the same text from Id 57 and type "I".
          vSysUtils = CODICE_ImportaGeCo2000 & "=" & myrow("Id") & "I"

          'Controllo se la registrazione è già stata importata ad uno dei giri precedenti
          Reg = vCollezioneRegistrazioni.Registrazioni.TrovaIlPrimoDalValoreDelCampo(NameOf(Reg.SysUtils), vSysUtils, False, "", False, "")

          ' A registration with the same key in the collection means this row was already handled,
          ' so it is skipped without logging.
          If Assigned(Reg) Then
            GoTo prossimo
          End If

          ' The share is cached like the exercise; if the lookup for an id fails, following rows
          ' with the same id reuse the Nothing result and are logged as missing too.
          If myrow("IdTabPersLocEse") <> vIdTabPersLocEse Then
            vIdTabPersLocEse = myrow("IdTabPersLocEse")
            vQuotaPersona = MainDB.CaricaOggettoDaCampoTesto(GetType(CQuotaPersona), NameOf(vQuotaPersona.SysUtils), CODICE_ImportaGeCo2000 & "=" & myrow("IdTabPersLocEse"), False, True, False)
          End If

          If Assigned(vQuotaPersona) Then

            Reg = New CRegistrazioneContabile
            Reg.SysUtils = vSysUtils
            Reg.LinkEsercizio = vEsercizio
            Reg.LinkAnagraficaIncasso = vQuotaPersona.LinkAnagrafica
            Reg.Descrizione = myrow("Descrizione") & ""

            ' Numero is set only for numeric references and otherwise keeps its default; the
            ' trimmed text is also passed to the payment as its number.
            If IsNumeric(myrow("NumRif")) Then
              Reg.Numero = Trim(myrow("NumRif"))
            End If

            Reg.Data = myrow("Data")
            Reg.LinkTipo = vTipoRegistrazione
            Reg.Importo = myrow("Importo")
            Reg.IgnoraResiduo = True
            Rig = Reg.Dettagli.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
            Rig.SysUtils = vSysUtils
            Rig.Importo = myrow("Importo")
            Rig.LinkQuota = vQuotaPersona

            ' A non-numeric Banca value, such as a null, leaves the registration without any
            ' payment; otherwise a true value selects the bank bridge and false the cash bridge.
            If IsNumeric(myrow("Banca")) Then

              Dim VPON As CPonteEsercizioConto

              If myrow("Banca") = True Then
                VPON = vPONTEBANCA
              Else
                VPON = vPONTE
              End If

              Pag = GeCo2000_InizializzaPagamentoRegistrazioneContabile(pLog,
              Reg, myrow("Id"), "I", "", Reg.Data, Rig.Importo,
              vTipoOperazione, Nothing, "", VPON, Reg.Numero, vEsercizio, 0)

              Reg.Pagamenti.AggiungiNuovo(Pag, -1, Nothing, True, Nothing, True)

            End If

          Else
            msg = GeCo2000_LOG_InizializzaElementoCorrelatoNonTrovato("Incasso: impossibile trovare il riferimento a " & myrow("Nominativo") & " in " & stringalog)
            pLog.Add(msg)

            ERR_Condominio = True
          End If

          If Not ERR_Condominio Then

            ' Only a successful save adds the registration to the collection, so a failed row is
            ' never found by the duplicate check.
            Dim res As EScrivi = Reg.Persisti(True, False, False, Nothing, False, True, True)
            If res = EScrivi.Ok Then
              quantiImportati += 1
              vCollezioneRegistrazioni.Registrazioni.AggiungiNuovo(Reg, -1, Nothing, True, Nothing, True)
            Else
              msg = GeCo2000_LOG_InizializzaErrore("Incassi: n.rif. " & myrow("NumRif") & " " & myrow("Descrizione") & " - " & myrow("Nominativo") & " in " & stringalog)
              pLog.Add(msg)
              vRIS = False
              ' A save failure ends the whole import; unread rows are then included in the
              ' discarded count of the summary.
              Exit For
            End If

          End If

        Else
          msg = GeCo2000_LOG_InizializzaElementoCorrelatoNonTrovato("Incassi: impossibile trovare l'esercizio " & myrow("NomeEsercizio") & " del condominio " & myrow("NomeCondominio") & " da associare all'incasso (" & myrow("id") & ")")
          pLog.Add(msg)
        End If

prossimo:

        ' The progress label is refreshed every 10 rows read, counting skipped rows as well.
        If (docantare AndAlso (j Mod 10 = 0)) Then
          FRM.Aggiorna(j, FRM.lblAttesaSuperiore.Text, "Letti " & j & " elementi...")
        End If

      Next myrow
    End If

    If docantare Then FRM.Close()

    ' Example: 25 rows read and 20 saved gives "scartati 5", which mixes filtered, duplicate,
    ' unmatched and unreached rows.
    msg = GeCo2000_LOG_InizializzaRisultato("Importati " & quantiImportati & " incassi, scartati " & quanti - quantiImportati & " elementi")
    pLog.Add(msg)

    Return vRIS

  End Function

  ''' <summary>
  ''' Builds an unsaved payment from the given values; the caller attaches it to the registration.
  ''' </summary>
  Public Function GeCo2000_InizializzaPagamentoRegistrazioneContabile(ByRef pLog As List(Of CMessaggio),
    ByVal pRegistrazione As CRegistrazioneContabile, ByVal pIdPagamento As Integer, ByVal pTipoId As String,
    ByVal pDescrizione As String, ByVal pData As Date, ByVal pImporto As Double, ByVal pTipoOperazione As CCatalogo,
    ByVal pTipoPagamento As CCatalogo, ByVal pAssegno As String, ByVal pContoEsercizio As CPonteEsercizioConto,
    ByVal pNumero As String, ByVal pEsercizio As CEsercizio, ByVal pAnnoRitAcc As Integer) As CRegistrazioneContabile_Pagamento

    Dim Pag As New CRegistrazioneContabile_Pagamento
    With Pag
      .SysUtils = CODICE_ImportaGeCo2000
      ' With id 0 the key is the bare prefix; otherwise it becomes e.g. "GeCo2000=57I".
      If pIdPagamento <> 0 Then .SysUtils &= "=" & pIdPagamento & pTipoId
      .Descrizione = pDescrizione
      .Data = pData
      .DataValuta = pData
      .Importo = pImporto
      .Descrizione = pDescrizione
      .LinkTipoOperazione = pTipoOperazione
      .LinkTipoPagamento = pTipoPagamento
      .NumeroPagamento = pNumero
      .LinkEsercizio = pEsercizio
      .LinkContoEsercizio = pContoEsercizio
      .Assegno = pAssegno

      ' Month and year for the withholding tax are guessed only when the registration is linked to
      ' a withholding invoice and no year was given.
      If AssignedAndSet(pRegistrazione.LinkFatturaRitenutaAcconto) AndAlso pAnnoRitAcc = 0 Then

        'se è legato ad una fattura con ritenuta, cerco di indovinare mese e anno
        Dim vAnno As Integer = 0
        Dim vMese As Integer = -1
        pRegistrazione.SuggerisciMeseAnnoRiferimentoRitAcc(pRegistrazione.LinkFatturaRitenutaAcconto.LinkRegistrazioneContabile, False, vMese, vAnno, Nothing, Date.MinValue)
        ' 0 and -1 act as "not found" markers: both must have changed before the guess is kept,
        ' otherwise AnnoRitAcc and MeseRiferimento keep their defaults.
        If (vAnno <> 0 And vMese <> -1) Then
          .AnnoRitAcc = vAnno
          .MeseRiferimento = vMese
        End If
      Else
        ' When there is no linked invoice the given year is stored as is, including 0.
        .AnnoRitAcc = pAnnoRitAcc
      End If

    End With

    Return Pag

  End Function

  ''' <summary>
  ''' The factories below differ only in icon and Gruppo label, so messages of one kind are grouped
  ''' together in the log.
  ''' </summary>
  Public Function GeCo2000_LOG_InizializzaImportazioneManuale(ByVal pMsg As String) As CMessaggio
    Return New CMessaggio(My.Resources.Lvw_Warning16, pMsg, "", "", False) With {.Gruppo = "Valori da inserire o aggiornare manualmente"}
  End Function

  Public Function GeCo2000_LOG_InizializzaElementoCorrelatoNonTrovato(ByVal pMsg As String) As CMessaggio
    Return New CMessaggio(My.Resources.Lvw_Warning16, pMsg, "", "", False) With {.Gruppo = "Elementi non trovati o non ancora importati"}
  End Function

  Public Function GeCo2000_LOG_InizializzaErrore(ByVal pMsg As String) As CMessaggio
    Return New CMessaggio(My.Resources.Lvw_Errore16, pMsg, "", "", False) With {.Gruppo = "Errori durante il salvataggio nell'archivio"}
  End Function

  Public Function GeCo2000_LOG_InizializzaNonImportato(ByVal pMsg As String) As CMessaggio
    Return New CMessaggio(My.Resources.Lvw_Info16, pMsg, "", "", False) With {.Gruppo = "Non importati"}
  End Function

  Public Function GeCo2000_LOG_InizializzaGiàImportato(ByVal pMsg As String) As CMessaggio
    Return New CMessaggio(My.Resources.Lvw_Warning16, pMsg, "", "", False) With {.Gruppo = "Già presenti o già importati"}
  End Function

  Public Function GeCo2000_LOG_InizializzaRisultato(ByVal pMsg As String) As CMessaggio
    Return New CMessaggio(My.Resources.Lvw_Ok16, pMsg, "", "", False) With {.Gruppo = "RISULTATO"}
  End Function


#Region "DATA"
  ''' <summary>
  ''' Counts the days from start to end, both included, that DATA_IsFestiva does not mark as
  ''' holidays.
  ''' </summary>
  Function DATA_ContaGiorniLavorativiInPeriodo(ByVal vDataInizio As Date, ByVal vDataFine As Date, Optional ByVal pSabatoFestivo As Boolean = True) As Integer

    Dim vNumFerie As Integer = 0

    ' Adding one day to the end makes the range inclusive; if the end precedes the start the total
    ' is zero or negative, the loop does not run, and that total is returned.
    Dim vNumGiorniTotali As Integer = DateDiff(DateInterval.Day, vDataInizio, vDataFine.AddDays(1))

    Dim data As Date = vDataInizio
    For i As Integer = 0 To vNumGiorniTotali - 1
      data = vDataInizio.AddDays(i)

      If (DATA_IsFestiva(data, pSabatoFestivo)) Then
        vNumFerie += 1
      End If


    Next

    ' Example: Monday 1 to Sunday 7 January 2024 spans 7 days; the 1st, the 6th (a Saturday) and
    ' the 7th are holidays, leaving 4 working days.
    Return vNumGiorniTotali - vNumFerie

  End Function


  ''' <summary>
  ''' Returns the start date itself when it is not a holiday; Date.MinValue is never a holiday, so
  ''' it is returned unchanged.
  ''' </summary>
  Function DATA_TrovaNonFestiva(ByVal pDataDiPartenza As Date, Optional ByVal pSabatoFestivo As Boolean = True) As Date

    Dim vData As Date = pDataDiPartenza

    While DATA_IsFestiva(vData, pSabatoFestivo)
      vData = vData.AddDays(1)
    End While


    Return vData

  End Function

  ''' <summary>
  ''' Years outside 1583 to 2499 in the Gregorian branch return Nothing, which for a Date is
  ''' Date.MinValue; the Julian branch uses fixed constants for any year.
  ''' </summary>
  Function Data_GetPasqua(Year As Short, Optional ByVal CalendarType As eCalendarType = eCalendarType.Gregorian) As Date

    ' CALCULATES EASTER SUNDAY

    Dim intA As Byte
    Dim intB As Byte
    Dim intC As Byte
    Dim intD As Byte
    Dim intE As Byte
    Dim intM As Byte
    Dim intN As Byte
    Dim intOutDay As Byte
    Dim intOutMonth As Byte

    ' CALCULATE INTERMEDIATE NUMBERS

    If CalendarType = eCalendarType.Julian Then
      ' intM and intN are the century constants that shift the two remainders computed below.
      intM = 15
      intN = 6

    ElseIf Year >= 1583 And Year <= 1699 Then
      intM = 22
      intN = 2

    ElseIf Year >= 1700 And Year <= 1799 Then
      intM = 23
      intN = 3

    ElseIf Year >= 1800 And Year <= 1899 Then
      intM = 23
      intN = 4

    ElseIf Year >= 1900 And Year <= 2099 Then
      intM = 24
      intN = 5

    ElseIf Year >= 2100 And Year <= 2199 Then
      intM = 24
      intN = 6

    ElseIf Year >= 2200 And Year <= 2299 Then
      intM = 25
      intN = 0

    ElseIf Year >= 2300 And Year <= 2399 Then
      intM = 26
      intN = 1

    ElseIf Year >= 2400 And Year <= 2499 Then
      intM = 25
      intN = 1

    Else
      ' Date.MinValue flows into DATA_IsFestiva as an ordinary Easter date.
      Return Nothing

    End If

    ' CALCULATE OTHER NUMBERS

    intA = Year Mod 19
    intB = Year Mod 4
    intC = Year Mod 7
    ' Example for 2024: A = 10, B = 0, C = 1, with M = 24 and N = 5, gives D = 214 Mod 30 = 4 and
    ' E = 33 Mod 7 = 5.
    intD = ((19 * intA) + intM) Mod 30
    intE = ((2 * intB) + (4 * intC) + (6 * intD) + intN) Mod 7

    ' CALCULATE DAY AND MONTH

    If CByte(intD + intE) < 10 Then
      intOutDay = intD + intE + 22
      intOutMonth = 3
    Else
      intOutDay = intD + intE - 9
      intOutMonth = 4
    End If

    ' CORRECT EXCEPTIONS

    If intOutDay = 26 And intOutMonth = 4 Then
      intOutDay = 19
      intOutMonth = 4

    ElseIf intOutDay = 25 And intOutMonth = 4 And intD = 28 And intE = 6 And intA > 10 Then
      intOutDay = 18
      intOutMonth = 4

    End If

    Return New Date(Year, intOutMonth, intOutDay)

  End Function

  ''' <summary>
  ''' Sundays, Saturdays when pSabatoFestivo is set, a fixed list of calendar dates and the Monday
  ''' after Easter count as holidays.
  ''' </summary>
  Function DATA_IsFestiva(ByVal pData As Date, Optional ByVal pSabatoFestivo As Boolean = True) As Boolean

    ' Date.MinValue always counts as a working day.
    If pData <> Date.MinValue Then

      ' Plain And is used here, but both operands are simple comparisons, so evaluating both
      ' changes nothing.
      If pData.DayOfWeek = DayOfWeek.Sunday OrElse (pData.DayOfWeek = DayOfWeek.Saturday And pSabatoFestivo) Then
        Return True
      End If

      Dim vM As Integer = pData.Month
      Dim vG As Integer = pData.Day
      If vM = 1 And (vG = 1 Or vG = 6) Then
        Return True
      ElseIf vM = 4 And vG = 25 Then
        Return True
      ElseIf vM = 5 And vG = 1 Then
        Return True
      ElseIf vM = 6 And vG = 2 Then
        Return True
      ElseIf vM = 8 And vG = 15 Then
        Return True
      ElseIf vM = 11 And vG = 1 Then
        Return True
      ElseIf vM = 12 And vG = 8 Then
        Return True
      ElseIf vM = 12 And (vG = 25 Or vG = 26) Then
        Return True
      Else
        ' Easter Sunday is already covered by the Sunday test, so only the following Monday needs
        ' checking.
        Dim vPasqua As Date = FunzioniEStampeBralaTix.Data_GetPasqua(pData.Year)
        If pData = vPasqua.AddDays(1) Then
          Return True
        End If
      End If

    End If

    Return False

  End Function
#End Region

#Region "CR_SR"
  ''' <summary>
  ''' Appends one row per delegation of each attendance, so a person holding two delegations gets
  ''' two rows; the list is appended to, not cleared.
  ''' </summary>
  Public Sub CR_SR_InizializzaPresenzeAssemblea(ByVal pVerbale As CVerbale, ByRef pPresenze As List(Of CCR_Item1), ByVal pOrarioPresenti As Boolean, Optional ByVal pNumeroDecimali As Integer = 5, Optional ByVal pOrdinaPerInterno As Boolean = False)
    Dim aux As CCR_Item1
    For Each cPA As CPresenzaAssemblea In pVerbale.PresenzeAssemblea
      For Each cDA As CDelegheAssemblea In cPA.Deleghe

        aux = New CCR_Item1

        ' Without pOrarioPresenti Testo1 stays unset; the end time falls back from the person's
        ' exit to the meeting end, e.g. "09:00-11:30", and "09:00- n.d." when neither is known.
        If pOrarioPresenti Then
          Dim STR As String = FormattaOra(cPA.OraArrivo, "HH:mm")
          If cPA.OraUscita <> Date.MinValue Then
            STR &= "-" & FormattaOra(cPA.OraUscita, "HH:mm")
          ElseIf pVerbale.OraFine <> Date.MinValue Then
            STR &= "-" & FormattaOra(pVerbale.OraFine, "HH:mm")
          Else
            STR &= "- n.d."
          End If
          aux.Testo1 = STR
        End If


        Dim MIL As Double
        cDA.CalcolaMillesimiAppello(MIL)

        ' The decimal count defaults to 5 and the decimal separator is a comma.
        aux.Testo2 = FormattaNumero(MIL, pNumeroDecimali, False, True, ",")

        Dim STR2 As String
        STR2 = cDA.LinkAnagrafica.RagioneSociale
        ' Delegated shares are labelled with the represented party followed by the present
        ' person's name in brackets.
        If cDA.LinkAnagrafica.Id <> cPA.LinkAnagrafica.Id Then
          STR2 &= " (" & cPA.Nominativo & ")"
        End If

        aux.Testo3 = STR2

        'Posizione importantissima
        aux.PosizioneC1 = aux.Testo3

        ' With pOrdinaPerInterno the sort key is prefixed with the position of the delegator's
        ' first unit in the assembly's condominium, followed by "_".
        If pOrdinaPerInterno Then
          Dim vUI As CUnitàImmobiliare = cDA.LinkAnagrafica.GetPrimaUI(pVerbale.LinkAssemblea.LinkEsercizio.LinkCondominio, True, Nothing, True)
          If AssignedAndSet(vUI) Then
            aux.PosizioneC1 = vUI.StringaPosizione(True, True, True, True, True) & "_" & aux.PosizioneC1
          Else
            ' Delegators without a unit still get a prefix, so every key keeps the same
            ' prefix-underscore-name shape.
            aux.PosizioneC1 = "xxxxx n.d._" & aux.PosizioneC1
          End If
        End If

        pPresenze.Add(aux)
      Next
    Next

    ' An empty placeholder row is added when there are no attendances, so the list handed back
    ' always holds at least one row.
    If pPresenze.Count = 0 Then pPresenze.Add(New CCR_Item1())

  End Sub

#End Region
End Module
