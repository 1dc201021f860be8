' Keeps the licence record of one workstation, linked to a main licence service through a link
' field, with the machine data held in generic numbered fields of the record.
' PuòUsareQuestaFunzione runs a chain of checks: demo state, then the main licence for the year,
' then its fee, then this station. It shows a warning form for the first check that fails.
' PuòEssereAttivata compares the other non-debug stations of the main licence with its seat count.
' AggiornaPostazioneSuWeb calls it before sending this station's fields, either by downloading a
' query URL or through the launcher. AggiornaConDatiPostazioneAttuale fills those same fields from
' the current computer.
Imports MessaggiTrayGeco
Imports TMaxCommon

Public Class CGestoreServizi_LicenzaGeCo_Postazione
  Inherits CGestoreServizi_Secondario
  'CPEREL_TYPE SINGLE_RECORD

  Public Sub New()
    ' DataAttivazione is a String property, so Now is converted to text in the current culture,
    ' and every new record starts with its creation time as activation date.
    DataAttivazione = Now
  End Sub

  Public Sub AvvisoPostazioneLicenzaNonAttivi()
    MSMsgBox("Per eseguire questo comando è necessario che questa postazione sia correttamente attivata", , MsgBoxStyle.Exclamation)
  End Sub

  ''' <summary>
  ''' Stations use a fixed tolerance of 60 days for their warnings.
  ''' </summary>
  Public Overrides Function GiorniTolleranzaPerMostrareAvviso() As Integer
    Return 60
  End Function

  Public Overrides Function GetTestoRiferimento() As String
    Return GetDescrizioneServizio()
  End Function

  ''' <summary>
  ''' Returns True only when every check passes, in this order: main licence not demo and usable for
  ''' pAnno, main licence fee usable for pAnno, then this station usable for pAnno. The one
  ''' exception is pPermettiUsoConLaDemo with a demo licence, which returns True at once and shows
  ''' nothing.
  ''' </summary>
  Public Function PuòUsareQuestaFunzione(Optional pAnno As Integer = 0, Optional pMostraAvviso As Boolean = True,
                                         Optional pTitolo As String = "", Optional pPermettiUsoConLaDemo As Boolean = False) As Boolean
    Dim vDemo As Boolean

    vDemo = LinkServizioPrincipale.IsLicenzaDemo()
    If pPermettiUsoConLaDemo AndAlso vDemo = True Then
      Return True
    Else
      ' Because of OrElse, a demo licence fails here without asking the main licence about the
      ' year, so it always gets the "active version" message.
      If vDemo OrElse LinkServizioPrincipale.IsUsabilePerAnno(pAnno, pMostraAvviso, pTitolo) = False Then
        If pMostraAvviso Then
          Dim vFrmAvviso As New frmCanoneGeCoNonPagato
          Dim vAvviso As String = "Per l'utilizzo di questa funzione è necessario possedere una versione attiva del programma"
          ' With pAnno = 0 the year suffix is left off. Any other value is appended, e.g. "… del
          ' programma per l'anno " followed by the number.
          If pAnno <> 0 Then vAvviso = vAvviso & " per l'anno " & pAnno
          ' An empty pTitolo selects the default title, which includes the application name.
          vFrmAvviso.Mostra(IIf(pTitolo <> "", pTitolo, "Hey, la licenza di " & MainInstaller.Applicazione_GetNome() & " non sembra attiva..."), vAvviso)
        End If
        Return False
      ElseIf LinkServizioPrincipale.GetCanone.IsUsabilePerAnno(pAnno, pMostraAvviso, pTitolo) = False Then
        If pMostraAvviso Then
          Dim vFrmAvviso As New frmCanoneGeCoNonPagato
          Dim vAvviso As String = "Questa funzione è riservata ai clienti in regola con il pagamento del canone di assistenza"
          If pAnno <> 0 Then vAvviso = vAvviso & " per l'anno " & pAnno
          vFrmAvviso.Mostra(IIf(pTitolo <> "", pTitolo, "Hmmm... hai pagato il canone di assistenza?"), vAvviso)
        End If
        Return False
      ElseIf IsUsabilePerAnno(pAnno, pMostraAvviso, pTitolo) = False Then
        If pMostraAvviso Then
          Dim vFrmAvviso As New frmCanoneGeCoNonPagato
          Dim vAvviso As String = "Per l'utilizzo di questa funzione è necessario attivare il codice di licenza su questo computer"
          vFrmAvviso.Mostra(IIf(pTitolo <> "", pTitolo, "Hey, questo computer non è ancora stato attivato..."), vAvviso)
        End If
        Return False
      Else
        Return True
      End If
    End If
  End Function

  ''' <summary>
  ''' A station that is already usable always qualifies. Otherwise the main licence must be usable
  ''' and have a free seat.
  ''' </summary>
  Public Function PuòEssereAttivata() As Boolean
    If IsUsabile() = True Then
      Return True ' già aggiornata
    Else
      With LinkServizioPrincipale
        If .IsUsabile() Then
          Dim vCounterPostAttive As Integer = 0
          Dim vPostazione As CGestoreServizi_LicenzaGeCo_Postazione
          For Each vPostazione In .Dettagli
            ' The current record and debug stations do not take a seat.
            If vPostazione Is Me OrElse vPostazione.IsDebug Then 'Se sono io ( in effetti è già attivata o è una postazione di debug )
            Else
              vCounterPostAttive += 1
            End If
          Next
          ' Strictly less than: with NumeroPostazioni = 3 and two other counted stations, 2 < 3
          ' gives True. With three others, 3 < 3 gives False.
          If vCounterPostAttive < .NumeroPostazioni Then
            Return True 'C'è un posto libero...
          End If
        End If
      End With
      Return False
    End If
  End Function

  Public Property LinkServizioPrincipale As CGestoreServizi_LicenzaGeCo
    Get
      ' The main licence is whatever element the "Id_Servizio_Principale" link field points to.
      Return CType(getCampo("Id_Servizio_Principale"), CPerLinkField).LinkedElement
    End Get
    Set(value As CGestoreServizi_LicenzaGeCo)
      CType(getCampo("Id_Servizio_Principale"), CPerLinkField).LinkedElement = value
    End Set
  End Property

  Public Overrides Function GetDescrizioneServizio() As String
    ' Also returned by GetTestoRiferimento, so references show "name - code".
    Return NomeMacchina & " - " & CodiceMacchina
  End Function

  Public Function AggiornaPostazioneSuWeb(pMostraLog As Boolean, pScaricaDatiOnline As Boolean) As Boolean
    Const TITOLO As String = "Attivazione postazione"
    Dim vEsito As Boolean = False
    Dim vFile As System.IO.StreamReader = Nothing

    Dim vMsg As CMessaggio
    ' Nothing is sent and False is returned for a demo licence or when no seat is available.
    If LinkServizioPrincipale.IsLicenzaDemo = False AndAlso PuòEssereAttivata() Then

      If pMostraLog Then MainGestoreServizi.LOG.Clear()

      ' When pScaricaDatiOnline is True, online data must download successfully first. Otherwise
      ' the method returns False without contacting the server.
      If pScaricaDatiOnline = False OrElse MainGestoreServizi.ScaricaDatiOnline(pMostraLog) Then
        If Not gLauncherConnesso Then
          Dim vURL As String
          vURL = MainGestoreServizi.GetURL_AggiornaPostazioneGeco(True) & "?cod_cliente=" & MainInstaller.AnagraficaStudio.CodiceCliente &
                 "&pwd=" & MainInstaller.AnagraficaStudio.CodiceControlloOnline
          vURL = vURL & "&nome_macchina=" & NomeMacchina & "&codice_macchina=" & CodiceMacchina
          ' Both dates use the same timestamp format. The activation date is the stored text, and
          ' the last access is the current time.
          vURL = vURL & "&data_attivazione=" & FormattaData(DataAttivazione, eTipoFormatoData.eTFD_TimeStampWithoutTimezone)
          vURL = vURL & "&data_ultimo_accesso=" & FormattaData(Now, eTipoFormatoData.eTFD_TimeStampWithoutTimezone)
          vURL = vURL & "&so=" & SistemaOperativo & "&versione_programma=" & VersioneProgramma & "&versione_db=" & VersioneDB
          vURL = vURL & "&path_db=" & MainDB.DBName & " su " & MainDB.DbPath
          vURL = vURL & "&debug=" & BooleanToInteger(MainController().IsPC_TMAX())
          vURL = vURL & "&versione_postgres=" & MainDB.GetVersionePostgres()

          Try
            Dim vPathFileRisultato As String = MainInstaller.Applicazione_GetPath() & "\Servizi\Risultato_aggiorna_postazione.txt"
            ' Deleting the previous result means the file read below can only come from this
            ' download.
            If My.Computer.FileSystem.FileExists(vPathFileRisultato) Then My.Computer.FileSystem.DeleteFile(vPathFileRisultato)
            My.Computer.Network.DownloadFile(vURL, vPathFileRisultato)
            Dim vRow As String
            Dim vResultArray() As String
            If FILE_EsisteNonVuoto(vPathFileRisultato) Then
              vFile = New System.IO.StreamReader(vPathFileRisultato)
              vRow = vFile.ReadLine
              ' The first line holds "|"-separated fields: "00|OK" is success, "00|" followed by
              ' text is a server error whose text is logged, and any other first field logs the
              ' whole line as a bad format. A line "00" with no separator raises an index error,
              ' which the Catch logs as an activation error.
              vResultArray = vRow.Split("|"c)
              If vResultArray(0) = "00" Then
                If vResultArray(1) = "OK" Then
                  vMsg = New CMessaggio(My.Resources.Lvw_Ok16, "Postazione abilitata con successo", TITOLO)
                  MainGestoreServizi.LOG.Add(vMsg)
                Else
                  vMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Errore nell'abilitazione della postazione", TITOLO)
                  MainGestoreServizi.LOG.Add(vMsg)
                  vMsg = New CMessaggio(Nothing, vResultArray(1), TITOLO)
                  MainGestoreServizi.LOG.Add(vMsg)
                End If
              Else
                vMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Formato del risultato non corretto", TITOLO)
                MainGestoreServizi.LOG.Add(vMsg)
                vMsg = New CMessaggio(Nothing, vRow, TITOLO)
                MainGestoreServizi.LOG.Add(vMsg)
              End If
            Else
              vMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Nessuna risposta dal server...", TITOLO)
              MainGestoreServizi.LOG.Add(vMsg)
            End If
            ' True here means the exchange finished without an exception, even when the server
            ' reported an error or sent nothing. Those cases are logged but do not open the log
            ' window below.
            vEsito = True
          Catch ex As Exception
            vMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Errore durante l'attivazione della postazione", TITOLO)
            MainGestoreServizi.LOG.Add(vMsg)
            vMsg = New CMessaggio(Nothing, ex.Message, TITOLO)
            MainGestoreServizi.LOG.Add(vMsg)
            vEsito = False
          End Try
          ' The reader is closed after both the success and exception paths, releasing the result
          ' file.
          If vFile IsNot Nothing Then
            vFile.Close()
            vFile = Nothing
          End If

        Else

          ' .Result blocks the calling thread until the launcher registration finishes. An
          ' exception from the task arrives wrapped in an AggregateException.
          Dim vEsitoOp As CEsitoOperazione(Of CMessaggioRegistraPostazione) = Task.Run(Async Function() Await Launcher_RegistraPostazione()).Result
          Launcher_MostraEsitoGlobale_Old(vEsitoOp, TITOLO, MainGestoreServizi.LOG, TITOLO)

          vEsito = vEsitoOp.IsOk

        End If

        ' The log window opens only on failure and only when logging was requested.
        If pMostraLog AndAlso vEsito = False Then
          MainGestoreServizi.MostraLogStatoServizi(MainGestoreServizi.GetLicenzaGeCo)
        End If
      End If

    End If
    Return vEsito
  End Function

  Public Overrides Function GetStatoServizio(Optional pIncludiNomeServizioNellaDescrizione As Boolean = True) As Struct_InfoStatoServizio
    ' Devo sovrascrivere la funzione...
    If LinkServizioPrincipale.IsLicenzaDemo() Then
      Return New Struct_InfoStatoServizio With {.Stato = eGestoreServizi_StatoServizio.AttivoConLimitazioni,
                                                .Descrizione = "Servizio attivo in modalità DEMO",
                                                .Icona = My.Resources.Lvw_OkParziale16}
    Else
      Return MyBase.GetStatoServizio(pIncludiNomeServizioNellaDescrizione)
    End If
  End Function

  Public Overrides Function GetStatoServizio(pCodiceDaVerificare As String, pCodiceValido As String, pDataScadenza As Date, Optional pIncludiNomeServizioNellaDescrizione As Boolean = True) As Struct_InfoStatoServizio
    ' In demo mode the codes and expiry date are ignored, and the demo state from the overload
    ' above is returned.
    If LinkServizioPrincipale.IsLicenzaDemo() Then
      Return GetStatoServizio(pIncludiNomeServizioNellaDescrizione)
    Else
      Return MyBase.GetStatoServizio(pCodiceDaVerificare, pCodiceValido, pDataScadenza, pIncludiNomeServizioNellaDescrizione)
    End If
  End Function

  ''' <summary>
  ''' The station's data live in generic record fields. Note that Campo_03 holds the last access and
  ''' Campo_04 the activation date.
  ''' </summary>
  Public Property NomeMacchina As String
    Get
      Return getCampo("Campo_01").GetControlValueValido()
    End Get
    Set(value As String)
      getCampo("Campo_01").AsString = value
    End Set
  End Property

  Public Property CodiceMacchina As String
    Get
      Return getCampo("Campo_02").GetControlValueValido()
    End Get
    Set(value As String)
      getCampo("Campo_02").AsString = value
    End Set
  End Property

  Public Property SistemaOperativo As String
    Get
      Return getCampo("Campo_05").GetControlValueValido()
    End Get
    Set(value As String)
      getCampo("Campo_05").AsString = value
    End Set
  End Property

  Public Property VersioneProgramma As String
    Get
      Return getCampo("Campo_06").GetControlValueValido()
    End Get
    Set(value As String)
      getCampo("Campo_06").AsString = value
    End Set
  End Property

  Public Property VersioneDB As String
    Get
      Return getCampo("Campo_07").GetControlValueValido()
    End Get
    Set(value As String)
      getCampo("Campo_07").AsString = value
    End Set
  End Property

  Public Property DataAttivazione As String
    Get
      Return getCampo("Campo_04").GetControlValueValido()
    End Get
    Set(value As String)
      getCampo("Campo_04").AsString = value
    End Set
  End Property

  Public Property UltimoAccesso As String
    Get
      Return getCampo("Campo_03").GetControlValueValido()
    End Get
    Set(value As String)
      getCampo("Campo_03").AsString = value
    End Set
  End Property

  Public Property PresenteSuWeb As Boolean
    Get
      Return getCampo("Campo_08").GetControlValueBooleanoValido()
    End Get
    Set(value As Boolean)
      ' The Boolean is stored as its text form and read back through the Boolean getter.
      getCampo("Campo_08").AsString = value
    End Set
  End Property

  Public Property IsDebug As Boolean
    Get
      ' Unlike the other values, the debug flag is a "Debug" key inside the SysUtils text with "|"
      ' separators, not a numbered field.
      Return TestoValore_GetValore(SysUtils, "Debug", "|")
    End Get
    Set(value As Boolean)
      SysUtils = TestoValore_SetValore(SysUtils, "Debug", value, "|")
    End Set
  End Property

  Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
    ' Builds the name, then the activation date and last access, each joined with its own label.
    Return Txt_ConcatenaStringa(Txt_ConcatenaStringa(NomeMacchina, DataAttivazione, " - attivazione il "),
                                UltimoAccesso, " - ultimo accesso il ")
  End Function

  ''' <summary>
  ''' Overwrites the identity fields with values from the running computer. An error is only logged,
  ''' so fields assigned before the failure keep their new values.
  ''' </summary>
  Public Sub AggiornaConDatiPostazioneAttuale()
    Try

      ' The computer name is stored in upper case.
      Me.NomeMacchina = MainController().GetComputerName().ToUpper
      Me.CodiceMacchina = MainController.ChiaveUnivocaMacchina
      Me.VersioneDB = MainInstaller.ParametriDiVersione.VersioneAttualeNelDB
      Me.VersioneProgramma = MainInstaller.ParametriDiVersione.VersioneEseguibile
      Me.IsDebug = MainController.IsDebuggingDorrezo()
      Me.SistemaOperativo = GetOSFullName() & " - " & My.Computer.Info.OSVersion & " - " & My.Computer.Info.OSPlatform
      If MainController.IsDebugging() AndAlso Me.Principale Then
        ' Stop breaks into the attached debugger when this record is flagged as principal.
        Stop
      End If
    Catch ex As Exception
      MainController.ScriviLog(TipoLog.Errore, "AggiornaConDatiPostazioneAttuale - lettura dati computer", ex.Message)
    End Try
  End Sub

End Class
