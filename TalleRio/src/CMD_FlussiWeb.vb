' Turns a filter held in persisted fields (date range, sending type, state, send code, licence,
' condominium) into a JSON report request, posts it to the sendings service and converts the reply
' into CMD_FlussiWeb_Report rows cached in mReports. GetReports drives the path:
' SetMDReportRequest and SetMDReportRequest_Option build the request,
' MainPostalizzazione.ChiamaAPI sends it, and the reply is decoded into one of three shapes
' depending on which code the options carried. CreaDettaglio maps each report to a row, using
' GetCatalogoStatus for the state and AssegnaRegistrazioneContabile for the accounting record. A
' multisend is assembled by calling GetReportDettagliato on a fresh instance for each of its parts
' and merging the results. The Reports property reuses the cache, while the Cerca procedure forces
' a reload.
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports Newtonsoft.Json

Public Class CMD_FlussiWeb
    Inherits CVirtualElement

    ''' <summary>
    ''' Cached result rows. GetReports binds this to the detail list on every call, clears and
    ''' refills it only on a reload, and returns it in every path.
    ''' </summary>
    Private mReports As CPerDetails
    Private mCondomini As CPerCollection
    ''' <summary>
    ''' Text of the last service or decoding error. GetReports resets it to empty before each call,
    ''' and GetReportDettagliato copies it from its helper instance so callers can read it
    ''' afterwards.
    ''' </summary>
    Private mUltimoErroreAPI As String

#Region "Costruttore"
    ''' <summary>
    ''' Registers the persisted filter fields. Type and state link to catalog entries, and the state
    ''' catalog shares the "MD_Stato" name with the global collection that GetCatalogoStatus
    ''' searches. Timeout defaults to 900000 and is handed unchanged to ChiamaAPI.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), , 0, True, , 0, "MD_Tipo_Flusso")
            .CreaEAggiungiCampoLinker("Id_Stato", PerFieldType.ftInteger, GetType(CCatalogo), , 0, True, , 0, "MD_Stato")
            .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Send_Code", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Escludi_Già_Contabilizzati", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Importi_Ivati", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "", Nothing, "")
            .CreaEAggiungiCampoLinker("Id_Licenza", PerFieldType.ftInteger, GetType(CMultidialogo_Licenza), , 0, True)
            .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), , 0, True)
            .CreaEAggiungiCampo("Nascondi_Invii_Senza_Flusso_Locale", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Timeout", PerFieldType.ftInteger, 0, False, True, 900000, Nothing, "", Nothing, "")
        End With
    End Sub

#End Region

#Region "Proprieta"
    Public Property Timeout As Integer
        Get
            Return getCampo("Timeout").GetControlValueValido()
        End Get
        Set(value As Integer)
            getCampo("Timeout").AsInteger = value
        End Set
    End Property

    Property UltimoErroreAPI As String
        Get
            Return mUltimoErroreAPI
        End Get
        Set(value As String)
            mUltimoErroreAPI = value
        End Set
    End Property

    ''' <summary>
    ''' Licence used for the request's auth and for the API URL. When it is not set, GetReports only
    ''' clears the list and makes no call.
    ''' </summary>
    Property LinkLicenza As CMultidialogo_Licenza
        Get
            Return CType(getCampo("Id_Licenza"), CPerLinkField).GetControlValueValido
        End Get
        Set(value As CMultidialogo_Licenza)
            CType(getCampo("Id_Licenza"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Condominium filter. It is applied only when a list is built (no send code), and only to rows
    ''' that have a local flow.
    ''' </summary>
    Property LinkCondominio As CCondominio
        Get
            Return CType(getCampo("Id_Condominio"), CPerLinkField).GetControlValueValido
        End Get
        Set(value As CCondominio)
            CType(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' ritorna l'indicazione che nella lista risultante solo gli invii che sono stati effettuati utilizzando flussi locali
    ''' </summary>
    ''' <value></value>
    Property NascondiInviiSenzaFlussoLocale As Boolean
        Get
            Return getCampo("Nascondi_Invii_Senza_Flusso_Locale").GetControlValueBooleanoValido
        End Get
        Set(value As Boolean)
            getCampo("Nascondi_Invii_Senza_Flusso_Locale").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' When true, a list fetch drops rows whose local flow has IgnoraContabilizzazione set or that
    ''' already got an accounting record.
    ''' </summary>
    Property EscludiGiàContabilizzati As Boolean
        Get
            Return getCampo("Escludi_Già_Contabilizzati").GetControlValueBooleanoValido
        End Get
        Set(value As Boolean)
            getCampo("Escludi_Già_Contabilizzati").AsBoolean = value
        End Set
    End Property

    Property ImportiIvati As Boolean
        Get
            Return getCampo("Importi_Ivati").GetControlValueValido
        End Get
        Set(value As Boolean)
            getCampo("Importi_Ivati").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Its Valore is translated into the request's action and multisend fields, but only when
    ''' SendCode is empty and the request is not a multisend.
    ''' </summary>
    Property LinkTipo As CCatalogo
        Get
            Return CType(getCampo("Id_Tipo"), CPerLinkField).GetControlValueValido
        End Get
        Set(value As CCatalogo)
            CType(getCampo("Id_Tipo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Sent to the service as status, and also compared by Id against email rows when a list is
    ''' built.
    ''' </summary>
    Property LinkStato As CCatalogo
        Get
            Return CType(getCampo("Id_Stato"), CPerLinkField).GetControlValueValido
        End Get
        Set(value As CCatalogo)
            CType(getCampo("Id_Stato"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' An empty date sends the fixed earliest date instead, so the range has no lower limit.
    ''' </summary>
    Property DataInizio As Date
        Get
            Return getCampo("Data_Inizio").GetControlValueValido
        End Get
        Set(value As Date)
            getCampo("Data_Inizio").AsString = value
        End Set

    End Property

    Property DataFine As Date
        Get
            Return getCampo("Data_Fine").GetControlValueValido()
        End Get
        Set(value As Date)
            getCampo("Data_Fine").AsDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' Empty means a "report_list" request filtered by type and state. Otherwise a single "report"
    ''' is requested for this code.
    ''' </summary>
    Property SendCode As String
        Get
            Return getCampo("Send_Code").GetControlValueValido()
        End Get
        Set(value As String)
            getCampo("Send_Code").AsString = value
        End Set
    End Property

#End Region

#Region "Proprieta Sospese"
    ''' <summary>
    ''' Cancel closes the window through MainController.
    ''' </summary>
    Public Overrides Sub Annulla(vSender As Object)
        MainController.ChiudiForm(Me)
    End Sub

    ''' <summary>
    ''' Overrides the base closing handler with an empty body, so nothing extra runs when the window
    ''' closes.
    ''' </summary>
    Public Overrides Sub DoChiudiMaschera(sender As Object, e As FormClosingEventArgs)

    End Sub

#End Region

#Region "Funzioni private e statiche"
    ''' <summary>
    ''' Builds report_options from the filter fields. Dates are formatted year-month-day, with
    ''' missing bounds replaced by fixed far-past and far-future dates. The send code decides
    ''' between type/state filtering and a single-code request.
    ''' </summary>
    Private Function SetMDReportRequest_Option(pMultisend As Boolean) As JSONReportRequest_Option
        Dim objOp As New JSONReportRequest_Option
        With objOp

            If DataInizio <> nulldate Then
                .from_date = FormattaData(DataInizio, eTipoFormatoData.eTFD_AnnoMeseGiorno)
            Else
                .from_date = FormattaData(#1/1/1800#, eTipoFormatoData.eTFD_AnnoMeseGiorno) 'voglio sicuramente prendere tutto quindi metto all'inizio dei tempi
            End If
            If DataFine <> nulldate Then
                ' The bound is a plain date, so a DataFine of the 10th is sent as the 11th and
                ' sendings made during the 10th fall inside the range.
                .to_date = FormattaData(DataFine.AddDays(+1), eTipoFormatoData.eTFD_AnnoMeseGiorno) 'sommo +1 per fare in modo che prenda anche gli invii del giorno indicato
            Else
                .to_date = FormattaData(#12/31/9998#, eTipoFormatoData.eTFD_AnnoMeseGiorno) 'voglio sicuramente prendere tutto quindi metto alla fine dei tempi
            End If

            ' With no code, type and state are sent only for non-multisend requests. With a code,
            ' pMultisend decides whether it goes into multisendcode with queue_details or into
            ' sendcode with dest_details. GetReports later checks exactly these two fields to pick
            ' the reply shape.
            If Me.SendCode = "" Then
                If Not pMultisend Then  'parametri utilizzabil nei casi SendCode e Sendmail Ma non Multisend
                    If AssignedAndSet(Me.LinkTipo) Then
                        ' Mapping: "multisend" gives action "*" and multisend 3, "sendposta" gives
                        ' 2, "sendemail" gives 1 and "sendsms" gives 2. Any other value is sent as
                        ' the action with multisend left at the request object's default, after a
                        ' debug stop.
                        Select Case LinkTipo.Valore
                            Case "multisend"
                                .action = "*"
                                .multisend = 3
                            Case "sendposta"
                                .action = LinkTipo.Valore
                                .multisend = 2
                            Case "sendemail"
                                .action = LinkTipo.Valore
                                .multisend = 1
                            Case "sendsms"
                                .action = LinkTipo.Valore
                                .multisend = 2 'DA CONFERMARE
                            Case Else
                                If MainController.IsDebugging() Then Stop
                                .action = LinkTipo.Valore
                        End Select
                    Else
                        ' With no type chosen, "*" asks for every kind of sending.
                        .action = "*"
                    End If

                    If AssignedAndSet(Me.LinkStato) Then
                        .status = LinkStato.Valore
                    End If
                End If
            Else
                If pMultisend Then
                    .multisendcode = Me.SendCode
                    .queue_details = True
                Else
                    .sendcode = Me.SendCode
                    .dest_details = True
                End If
            End If
            ' Both flags are set on every path, whatever the code and type.
            .get_child = True
            .apply_iva = Me.ImportiIvati()


        End With

        Return objOp

    End Function

    ''' <summary>
    ''' Wraps the options in the top-level request: "report_list" without a send code, "report" with
    ''' one, auth taken from the licence and JSON I/O. It reads LinkLicenza, which GetReports checks
    ''' before calling.
    ''' </summary>
    Private Function SetMDReportRequest(pMultisend As Boolean) As JSONReportRequest
        Dim objR As New JSONReportRequest


        If Me.SendCode = "" Then
            objR.action = "report_list"
        Else
            objR.action = "report"
        End If
        objR.auth = LinkLicenza.MDJson_SetAuth
        objR.iomode = "json"
        objR.report_options = SetMDReportRequest_Option(pMultisend)

        Return objR

    End Function

    ''' <summary>
    ''' With a collection, links the first record whose MD_Send_Code equals the row's search code.
    ''' The record is removed from the collection only when the row has no MultiSendCode, so a later
    ''' row in the same list can't take it again, while multisend rows leave it available. Without a
    ''' collection, the record is fetched per code from MainPostalizzazione.
    ''' </summary>
    Private Sub AssegnaRegistrazioneContabile(ByRef pDettaglio As CMD_FlussiWeb_Report, Optional ByRef pRegistrazioni As CPerCollection = Nothing)
        If pRegistrazioni IsNot Nothing Then
            Dim reg As CRegistrazioneContabile = pRegistrazioni.TrovaIlPrimoDalValoreDelCampo("MD_Send_Code", pDettaglio.GetSendCodePerRicercaFlusso())
            pDettaglio.LinkRegistrazioneContabile = reg
            If AssignedAndSet(reg) AndAlso pDettaglio.MultiSendCode = "" Then
                pRegistrazioni.Remove(reg)
            End If
        Else
            pDettaglio.LinkRegistrazioneContabile = MainPostalizzazione.GetRegistrazioneContabile(pDettaglio.GetSendCodePerRicercaFlusso())
        End If

    End Sub

    ''' <summary>
    ''' Translates the service's status text, case-insensitively, into a local description, then
    ''' returns the first "MD_Stato" entry with that Descrizione. For example, "WAITING" becomes
    ''' "Attesa", while unknown text such as "Consegnato Parzialmente" passes through unchanged. A
    ''' null status returns Nothing, and a missing entry triggers a debug stop.
    ''' </summary>
    Function GetCatalogoStatus(pStatus As String) As CCatalogo
        Dim cat As CCatalogo = Nothing
        Dim vStatusTrad As String = Nothing
        If pStatus IsNot Nothing Then
            Select Case pStatus.ToLower
                Case "completed", "affidato al vettore postale", "consegnato beta"
                    vStatusTrad = "Consegnato"
                Case "waiting"
                    vStatusTrad = "Attesa"
                Case "running", "preparazione invio preferenziale" 'in questo stato, per la password sendcode, viene ritornata una stringa di ringraziamento... modifica esterna non correggibile subito, quindi tratto cosi lo stato.
                    vStatusTrad = "Preparazione"
                Case Else
                    vStatusTrad = pStatus
            End Select

            cat = MainDB.TrovaCollezioneGlobale("MD_Stato").TrovaIlPrimoDalValoreDelCampo("Descrizione", vStatusTrad)

        End If
        If MainController.IsDebugging AndAlso Not AssignedAndSet(cat) Then Stop
        Return cat

    End Function

    ''' <summary>
    ''' Maps a single or list report to a row: codes, memo, creation and delivery dates formatted in
    ''' Italian style (a delivery that is not a date becomes nulldate), price flags, type, state,
    ''' error flag, invoice fields and amount. The accounting record is attached last.
    ''' </summary>
    Private Function CreaDettaglio(pReport As JSONReport_Common, Optional ByRef pRegistrazioni As CPerCollection = Nothing) As CMD_FlussiWeb_Report

        Dim reg As New CMD_FlussiWeb_Report
        With pReport
            reg.SendCode = .sendcode
            reg.MultiSendCode = .multisendcode
            reg.MultiSendUuId = .multisenduuid
            reg.Descrizione = .memo
            reg.DataCreazione = FormattaData(CDate(.creation), eTipoFormatoData.eTFD_Italiano)
            If IsDate(.delivery) Then
                reg.DataInvio = FormattaData(CDate(.delivery), eTipoFormatoData.eTFD_Italiano)
            Else
                reg.DataInvio = nulldate
            End If
            ' Email queues ("m") take fixed values, confirmed price and no indirect payment. Other
            ' queues copy both flags from the reply.
            If pReport.queue_type.code.ToLower = "m" Then
                reg.IsPriceConfirmed = True
                reg.IndirectPayment = False
            Else
                reg.IsPriceConfirmed = .is_price_confirmed
                reg.IndirectPayment = .indirect_payment
            End If

            ' Queue codes are lowered first: "pa"/"p" are post, "m" is email, "s"/"sp" are SMS.
            ' Any other code leaves LinkTipo unassigned after a debug stop.
            Select Case pReport.queue_type.code.ToLower
                Case "pa", "p"
                    reg.LinkTipo = MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Posta)
                Case "m"
                    reg.LinkTipo = MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Email)
                Case "s", "sp"
                    reg.LinkTipo = MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Sms)
                Case Else
                    If MainController.IsDebugging Then Stop

            End Select
            reg.LinkStato = GetCatalogoStatus(.status)

            ' Errors count only when numeric and positive. For example, status "completed" with
            ' errors "2" first maps to Consegnato and is then replaced by the "Consegnato
            ' Parzialmente" entry, with PresenzaErrori set.
            If IsNumeric(.errors) Then
                If .errors > 0 Then
                    reg.PresenzaErrori = True
                    If reg.LinkStato.Descrizione = "Consegnato" Then reg.LinkStato = GetCatalogoStatus("Consegnato Parzialmente")
                End If
            End If
            reg.InvoiceNumber = .invoice_number
            ' The invoice date is kept only if it parses as a date; otherwise it is nulldate.
            reg.InvoiceData = IIf(IsDate(.invoice_data), .invoice_data, nulldate)
            reg.InvoiceLink = .invoice_link

            reg.Importo = CDec(.total_price)
            ' Runs after SendCode and MultiSendCode are set, because the record lookup and the
            ' removal rule read them.
            AssegnaRegistrazioneContabile(reg, pRegistrazioni)

        End With

        Return reg

    End Function

    ''' <summary>
    ''' Maps a multisend summary. It has no send code, delivery date or type. A numeric
    ''' is_price_confirmed becomes a Boolean (0 is false, any other number true), and a non-numeric
    ''' one counts as confirmed. A non-numeric indirect_payment counts as false. The amount comes
    ''' from global_price and no accounting record is attached.
    ''' </summary>
    Private Function CreaDettaglio(pReport As JSONReportMultisend, Optional ByRef pRegistrazioni As CPerCollection = Nothing) As CMD_FlussiWeb_Report
        Dim reg As New CMD_FlussiWeb_Report
        With pReport
            reg.MultiSendCode = .multisendcode
            reg.MultiSendUuId = .multisenduuid
            reg.Descrizione = .memo
            reg.DataCreazione = FormattaData(CDate(.creation), eTipoFormatoData.eTFD_Italiano)
            If IsNumeric(.is_price_confirmed) Then 'nel caso di Multisend il campo .is_price_confirmed è diverso
                reg.IsPriceConfirmed = CBool(.is_price_confirmed)
            Else
                reg.IsPriceConfirmed = True
            End If
            If IsNumeric(.indirect_payment) Then
                reg.IndirectPayment = .indirect_payment
            Else
                reg.IndirectPayment = False
            End If

            reg.LinkStato = GetCatalogoStatus(.status)


            reg.InvoiceNumber = .invoice_number
            reg.InvoiceData = IIf(IsDate(.invoice_data), .invoice_data, nulldate)
            reg.InvoiceLink = .invoice_link
            reg.Importo = .global_price

        End With

        Return reg

    End Function

    ''' <summary>
    ''' Fetches one report by code through a fresh instance, so this instance's filter and cached
    ''' list stay untouched. Because SendCode is set, the request is a single "report" (or a
    ''' multisend when pMultisend is true). Returns the first row or Nothing, and copies the
    ''' helper's error text here.
    ''' </summary>
    Public Function GetReportDettagliato(pLicenza As CMultidialogo_Licenza, pMultisend As Boolean, pSendCode As String, Optional pFormPerClessidra As Form = Nothing) As CMD_FlussiWeb_Report

        If Assigned(pFormPerClessidra) Then pFormPerClessidra.Cursor = Cursors.WaitCursor

        Dim det As New CMD_FlussiWeb()
        det.SendCode = pSendCode
        det.LinkLicenza = pLicenza
        det.GetReports(True, pMultisend)
        Me.UltimoErroreAPI = det.UltimoErroreAPI

        If Assigned(pFormPerClessidra) Then pFormPerClessidra.Cursor = Cursors.Default
        If det.Reports.Count > 0 Then
            Return det.Reports(0)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Reloads when nothing is cached yet or pRicarica is true; otherwise returns the cached list
    ''' without calling the service.
    ''' </summary>
    Function GetReports(Optional pRicarica As Boolean = False, Optional pMultisend As Boolean = False) As CPerDetails

        ' Or evaluates both sides. The result is true if mReports is Nothing or pRicarica is true.
        Dim mRicarica As Boolean = Not Assigned(mReports) Or pRicarica

        ' Runs on every call, ahead of the Clear and AggiungiNuovo calls below that use mReports.
        ElencoDettagli.Carica(mReports, GetType(CMD_FlussiWeb_Report))

        If mRicarica Then
            ' Cleared before the licence check, so a missing licence leaves an empty list.
            mReports.Clear()
            If AssignedAndSet(LinkLicenza) Then
                Dim currError As String
                Dim currDett As CMD_FlussiWeb_Report
                Dim jReport As JSONReportRequest = SetMDReportRequest(pMultisend)
                Dim jsonReq As String = JsonConvert.SerializeObject(jReport)
                ' The JSON is sent as the value of a form-style "_args" parameter.
                jsonReq = "_args=" & jsonReq
                Me.UltimoErroreAPI = ""
                Dim risp As String
                ' Multisend requests go to the URL that GetURL_API(True) returns.
                If pMultisend Then
                    risp = MainPostalizzazione.ChiamaAPI(LinkLicenza.LinkFornitoreServizio, jsonReq, LinkLicenza.GetURL_API(True), Me.Timeout)
                Else
                    risp = MainPostalizzazione.ChiamaAPI(LinkLicenza.LinkFornitoreServizio, jsonReq, LinkLicenza.GetURL_API(), Me.Timeout)
                End If

                ' This first decoding only reads status and errors. The same reply text is decoded
                ' again below into the full shape for each branch.
                Dim jRisp As JSONReport_RispostaBase = JsonConvert.DeserializeObject(risp, GetType(JSONReport_RispostaBase))
                If jRisp IsNot Nothing Then

                    If jRisp.status <> "ok" Then
                        ' GetUpperBound(0) <> 0 means more than one error. A reply whose single
                        ' error has the "report non presente o non disponibile! [report]" details
                        ' is treated as an empty result: no message, and the list stays empty.
                        If jRisp.errors IsNot Nothing AndAlso (jRisp.errors.GetUpperBound(0) <> 0 OrElse jRisp.errors(0).details.ToLower <> "report non presente o non disponibile! [report]") Then
                            currError = "Errore di collegamento al server." & vbNewLine
                            'leggo gli eventuali errori e li compongo nel messaggio
                            For Each Err As JSON_Error In jRisp.errors

                                ' Each error adds an "ERRORE:" line and a "Dettaglio:" line when
                                ' they are not empty.
                                If Err.msg <> "" Then currError = Txt_ConcatenaStringa(currError, "ERRORE: " & Err.msg, vbNewLine)

                                If Err.details <> "" Then currError = Txt_ConcatenaStringa(currError, "Dettaglio: " & Err.details, vbNewLine)
                            Next
                            MSMsgBox(currError, , MsgBoxStyle.Exclamation)
                            Me.UltimoErroreAPI = currError

                        End If

                    Else
                        ' The branch is chosen from the options that were sent, not from the
                        ' reply: a sendcode gives one report, a multisendcode gives one merged
                        ' multisend, and neither gives a list.
                        If jReport.report_options.sendcode <> "" Then
                            'se presente un sendcode allora voglio ritornare un solo elemento
                            'e perciò procedo decodificando la risposta come JSONReport_Risposta
                            Try
                                Dim jDet As JSONReport_Risposta = JsonConvert.DeserializeObject(risp, GetType(JSONReport_Risposta))

                                ' No collection is passed, so the accounting record is looked up
                                ' by code through MainPostalizzazione.
                                currDett = CreaDettaglio(jDet.report)

                                ' Compared here in uppercase as received. The reply is decoded a
                                ' third time into the typed reply for the queue, to fill the
                                ' matching channel detail.
                                Select Case jDet.report.queue_type.code

                                    Case "S", "SP"
                                        Dim jDetSms As JSONReport_RispostaSMS = JsonConvert.DeserializeObject(risp, GetType(JSONReport_RispostaSMS))
                                        currDett.ReportSMS = jDetSms.report
                                    Case "M"
                                        Dim jDetEmail As JSONReport_RispostaEmail = JsonConvert.DeserializeObject(risp, GetType(JSONReport_RispostaEmail))
                                        currDett.ReportEmail = jDetEmail.report
                                    Case "PA", "P"
                                        Dim jDetPost As JSONReport_RispostaPosta = JsonConvert.DeserializeObject(risp, GetType(JSONReport_RispostaPosta))
                                        currDett.ReportPosta = jDetPost.report
                                    Case Else
                                        If MainController.IsDebugging Then Stop
                                End Select

                                mReports.AggiungiNuovo(currDett)
                            Catch ex As Exception
                                ' Any decoding or mapping failure stores and shows the message,
                                ' and no row is added.
                                Me.UltimoErroreAPI = ex.Message
                                MSMsgBox(Me.UltimoErroreAPI, , MsgBoxStyle.Exclamation)
                            End Try
                        ElseIf jReport.report_options.multisendcode IsNot Nothing Then
                            'se presente un multisendcode allora voglio ritornare un solo elemento
                            'e perciò procedo decodificando la risposta come JSONReport_RispostaMultisend
                            Try
                                'il controllo su Multisend non va qui....
                                If jRisp.errors Is Nothing OrElse jRisp.errors.GetUpperBound(0) <> 0 OrElse jRisp.errors(0).details.ToLower <> "no report found! [report]" Then
                                    ' Reached unless the only error is "no report found!
                                    ' [report]", in which case no row is added.
                                    Dim jDet As JSONReport_RispostaMultisend = JsonConvert.DeserializeObject(risp, GetType(JSONReport_RispostaMultisend))
                                    currDett = CreaDettaglio(jDet.report)
                                    currDett.ReportMultisend = jDet.report
                                    'ricavo i dati relativi ai singoli invii richiamando direttamanete la classe dei Flussi Web
                                    Dim det As New CMD_FlussiWeb
                                    Dim currSend As CMD_FlussiWeb_Report
                                    For Each qDet As JSONReportMultisend_QueueDetail In currDett.ReportMultisend.queue_details
                                        currSend = det.GetReportDettagliato(LinkLicenza, False, qDet.sendcode)
                                        If Assigned(currSend) Then
                                            ' The first post part is taken as it is. Each later
                                            ' part adds its total_price through CDec and appends
                                            ' its dest entries.
                                            If qDet.queue_type_code.ToLower = "pa" Or qDet.queue_type_code.ToLower = "p" Then
                                                If currDett.ReportPosta Is Nothing Then
                                                    currDett.ReportPosta = currSend.ReportPosta
                                                Else
                                                    currDett.ReportPosta.total_price = CDec(currDett.ReportPosta.total_price) + CDec(currSend.ReportPosta.total_price)
                                                    Dim i As Integer = currDett.ReportPosta.dest.Length - 1
                                                    ' Example: existing dest with 3 entries gives i = 2.
                                                    ' Adding 2 entries resizes to upper bound 4, and the
                                                    ' loop fills indexes 3 and 4.
                                                    ReDim Preserve currDett.ReportPosta.dest(i + currSend.ReportPosta.dest.Length)
                                                    For Each cD As JSONReportPosta_Dest In currSend.ReportPosta.dest
                                                        i += 1
                                                        currDett.ReportPosta.dest(i) = cD
                                                    Next
                                                End If
                                            ElseIf qDet.queue_type_code.ToLower = "s" Or qDet.queue_type_code.ToLower = "sp" Then
                                                ' Each SMS part overwrites ReportSMS, so the last
                                                ' part fetched remains.
                                                currDett.ReportSMS = currSend.ReportSMS
                                            ElseIf qDet.queue_type_code.ToLower = "m" Then
                                                If currDett.ReportEmail Is Nothing Then
                                                    currDett.ReportEmail = currSend.ReportEmail
                                                Else
                                                    'mando in errore i dettagli ( al momento la correzione viene sospesa, sarà necessario un flag che tratti l'eccezione in EmailMD_Details
                                                    Dim i As Integer = currDett.ReportEmail.details.Length - 1
                                                    ' Email details are appended the same way.
                                                    ' error_details are adopted from the part when none
                                                    ' exist yet, and appended otherwise.
                                                    ReDim Preserve currDett.ReportEmail.details(i + currSend.ReportEmail.details.Length)
                                                    For Each cD As JSONReportEmail_Details In currSend.ReportEmail.details
                                                        i += 1
                                                        currDett.ReportEmail.details(i) = cD
                                                    Next
                                                    If currSend.ReportEmail.error_details IsNot Nothing Then
                                                        If currDett.ReportEmail.error_details Is Nothing Then
                                                            currDett.ReportEmail.error_details = currSend.ReportEmail.error_details
                                                        Else
                                                            i = currDett.ReportEmail.error_details.Length - 1
                                                            ReDim Preserve currDett.ReportEmail.error_details(i + currSend.ReportEmail.error_details.Length)
                                                            For Each cD As JSONReportEmail_Errori In currSend.ReportEmail.error_details
                                                                i += 1
                                                                currDett.ReportEmail.error_details(i) = cD
                                                            Next
                                                        End If
                                                    End If

                                                End If

                                            Else
                                                If MainController.IsDebugging Then Stop
                                            End If
                                        Else
                                            ' If any part can't be fetched, a message naming
                                            ' qDet.type is shown and the list is returned as it
                                            ' stands, without the multisend row.
                                            MSMsgBox("Errore nel recupero dei dettagli dell'invio " & qDet.type & ", operazione annullata!", , MsgBoxStyle.Exclamation)
                                            GetReports = mReports
                                            Exit Function
                                        End If
                                    Next

                                    ' The row is added only after every part has been merged.
                                    mReports.AggiungiNuovo(currDett)
                                End If
                            Catch ex As Exception
                                Me.UltimoErroreAPI = ex.Message
                                MSMsgBox(Me.UltimoErroreAPI, , MsgBoxStyle.Exclamation)
                            End Try

                        Else
                            'altrimenti mi aspetto una risposta multipla da decodificare con JSONREport_RispostaList
                            Dim risp2 As JSONREport_RispostaList = JsonConvert.DeserializeObject(risp, GetType(JSONREport_RispostaList))

                            ' A list reply with no report array leaves the list empty.
                            If risp2.report IsNot Nothing Then
                                Dim registrazioni As CPerCollection
                                ' Records are fetched once per list and shared by every
                                ' CreaDettaglio call, which removes matched ones as it goes.
                                registrazioni = LinkLicenza.GetRegistrazioniContabili()

                                For Each reg As JSONReport_Common In risp2.report
                                    Dim isEscludi As Boolean = False
                                    currDett = CreaDettaglio(reg, registrazioni)

                                    ' Filters run in order (accounted, condominium, missing local
                                    ' flow, email state), and each one runs only if the row is not
                                    ' already excluded.
                                    If EscludiGiàContabilizzati Then
                                        Dim invio As CMultidialogo_Flusso = currDett.Flusso
                                        If AssignedAndSet(invio) Then
                                            isEscludi = invio.IgnoraContabilizzazione
                                        End If
                                        If Not isEscludi Then isEscludi = AssignedAndSet(currDett.LinkRegistrazioneContabile)
                                    End If
                                    ' Only rows with a local flow are checked. Such a row is
                                    ' excluded when its flow has no condominium or one with a
                                    ' different Id.
                                    If Not isEscludi And AssignedAndSet(LinkCondominio) Then
                                        Dim invio As CMultidialogo_Flusso = currDett.Flusso
                                        If AssignedAndSet(invio) Then
                                            Dim cond As CCondominio = currDett.Flusso.GetCondominio
                                            isEscludi = (Not AssignedAndSet(cond)) OrElse (cond.Id <> LinkCondominio.Id)
                                        End If

                                    End If
                                    If Not isEscludi Then
                                        ' Rows without a local flow are dropped only when
                                        ' NascondiInviiSenzaFlussoLocale is true.
                                        isEscludi = Not (AssignedAndSet(currDett.Flusso)) AndAlso Me.NascondiInviiSenzaFlussoLocale
                                    End If

                                    ' The local state check applies only to rows typed
                                    ' "sendemail", and compares catalog Ids.
                                    If Not isEscludi AndAlso AssignedAndSet(LinkStato) AndAlso currDett.LinkTipo.Valore = "sendemail" Then
                                        'stratto per stato anche per gli invii senza invii precisi (solo per le email perchè le lettere restano troppo a lungo in coda prima di uscire)
                                        isEscludi = LinkStato.Id <> currDett.LinkStato.Id
                                    End If
                                    If Not isEscludi Then

                                        mReports.AggiungiNuovo(currDett)
                                    End If
                                Next
                                ' Newest first, comparing Data_Creazione as dates.
                                mReports.Sort(New CPerElementItemComparer("Data_Creazione", SortOrder.Descending, eCPerElementCompareType.Data))
                            End If
                        End If

                    End If
                Else
                    ' Shown when the reply could not be decoded into an object. The list stays
                    ' empty.
                    MSMsgBox("Impossibile ricevere risposta dal server", , MsgBoxStyle.Exclamation)
                End If
            End If
        End If
        GetReports = mReports
    End Function
    ''' <summary>
    ''' Calls GetReports with defaults, so the first read fetches a non-multisend list (when a
    ''' licence is set) and later reads reuse the cache.
    ''' </summary>
    Public ReadOnly Property Reports As CPerDetails
        Get
            Return GetReports()
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Declares the "Reports" detail collection of CMD_FlussiWeb_Report, joined on Id_Flussi = this
    ''' element's Id. AutoCaricamento is switched off, so its rows come from GetReports.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim cont As CPerCollDetails = CType(vSender, CPerCollDetails)
        Dim joins As New CPerListaJoins
        joins.Add(New CPerJoin("Id_Flussi", getCampo("Id")))
        cont.AggiungiDettagli(0, 0, GetType(CMD_FlussiWeb_Report), joins, "Reports").AutoCaricamento = False
    End Sub

    ''' <summary>The window's command Cerca: reads the sendings the filter selects again from the service (GetReports).</summary>
    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
        MyBase.DoLoadProcedure(Sender)
        Dim lProcedure As CPerProcedureList = Sender
        If Not Assigned(lProcedure) Then Exit Sub
        Dim lProcedura As New CPerProcedura(Me)
        lProcedura.Nome = "Cerca"
        ' The event argument is ignored. The reload always uses pMultisend = False, so it runs a
        ' list or single-code request.
        lProcedura.EventManager.OnEvent = Sub(s) GetReports(True)
        lProcedure.Add(lProcedura)
    End Sub

End Class
