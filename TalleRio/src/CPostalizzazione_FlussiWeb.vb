' Queries a remote reporting API for postal, email and SMS sends, turns each returned report into
' a detail record, and filters those records by the criteria stored in this element's fields.
' GetDettagli drives the flow: SetMDReportRequest and SetMDReportRequest_Option build the request
' from the fields, the JSON is posted through MainPostalizzazione.ChiamaAPI, and the response is
' read once as a base type to check its status. It is then read again as a more specific type,
' chosen by whether a send code, a multisend code or neither was requested. CreaDettaglio maps
' each report, GetCatalogoStatus maps status text to catalog entries, and
' AssegnaRegistrazioneContabile links accounting records. Results are cached in mDettagli and are
' fetched again only on the first call or when a reload is requested.
Imports MessaggiTrayGeco
Imports TalleRio.FunzioniGlobali
Imports TMaxLabCommon
Imports TalleRio.FunzioniFrameWorkMS
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports System.Windows.Forms
Public Class CPostalizzazione_FlussiWeb
    Inherits CVirtualElement

    ''' <summary>
    ''' Cached result of GetDettagli, prepared through ElencoDettagli.Carica; it is cleared and
    ''' refilled only when a fetch is needed, otherwise it is returned as it is.
    ''' </summary>
    Private mDettagli As CPerDetails
    Private mCondomini As CPerCollection

    ''' <summary>
    ''' Text of the last API or parsing error; GetDettagli clears it before each call, and
    ''' GetReportDettagliato copies it from the separate instance it uses.
    ''' </summary>
    Public Property UltimoErroreAPI As String

    Public Sub New()

        MyBase.New()
        ' Each field registered here backs one of the properties below; the type and status links
        ' resolve against the "MD_Tipo_Flusso" and "MD_Stato" catalog collections, which
        ' GetCatalogoStatus also searches.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, 0, "MD_Tipo_Flusso")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Stato", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, 0, "MD_Stato")
        ElencoCampi.CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0)
        ElencoCampi.CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0)
        ElencoCampi.CreaEAggiungiCampo("Send_Code", PerFieldType.ftString, -1, False, True, "")
        ' Both accounting-exclusion and VAT-inclusive amounts default to True, so a new element
        ' hides already recorded sends and asks for amounts with VAT unless changed.
        ElencoCampi.CreaEAggiungiCampo("Escludi_Già_Contabilizzati", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Importi_Ivati", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Licenza", PerFieldType.ftInteger, GetType(CMultidialogo_Licenza), "", 0, True, False, 0)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "", 0, True, False, 0)
        ElencoCampi.CreaEAggiungiCampo("Nascondi_Invii_Senza_Flusso_Locale", PerFieldType.ftBoolean, 1, False, True, True)
        ' Default of 900000, passed unchanged as the timeout argument of every ChiamaAPI call in
        ' GetDettagli.
        ElencoCampi.CreaEAggiungiCampo("Timeout", PerFieldType.ftInteger, 0, False, True, 900000, Nothing)
    End Sub

    ''' <summary>
    ''' The getters return the field's current valid control value, so they reflect what is on
    ''' screen as well as what is stored; the setters write the field directly.
    ''' </summary>
    Public Property Timeout As Integer
        Get
            Return getCampo("Timeout").GetControlValueValido
        End Get
        Set(value As Integer)
            getCampo("Timeout").AsInteger = value
        End Set
    End Property

    Public Property LinkLicenza As CMultidialogo_Licenza
        Get
            Return CType(getCampo("Id_Licenza"), CPerLinkField).GetControlValueValido
        End Get
        Set(value As CMultidialogo_Licenza)
            CType(getCampo("Id_Licenza"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return CType(getCampo("Id_Condominio"), CPerLinkField).GetControlValueValido
        End Get
        Set(value As CCondominio)
            CType(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property NascondiInviiSenzaFlussoLocale As Boolean
        Get
            Return getCampo("Nascondi_Invii_Senza_Flusso_Locale").GetControlValueBooleanoValido
        End Get
        Set(value As Boolean)
            getCampo("Nascondi_Invii_Senza_Flusso_Locale").AsBoolean = value
        End Set
    End Property

    Public Property EscludiGiàContabilizzati As Boolean
        Get
            Return getCampo("Escludi_Già_Contabilizzati").GetControlValueBooleanoValido
        End Get
        Set(value As Boolean)
            getCampo("Escludi_Già_Contabilizzati").AsBoolean = value
        End Set
    End Property

    Public Property ImportiIvati As Boolean
        Get
            Return getCampo("Importi_Ivati").GetControlValueValido
        End Get
        Set(value As Boolean)
            getCampo("Importi_Ivati").AsBoolean = value
        End Set
    End Property

    Public Property LinkTipo As CCatalogo
        Get
            Return CType(getCampo("Id_Tipo"), CPerLinkField).GetControlValueValido
        End Get
        Set(value As CCatalogo)
            CType(getCampo("Id_Tipo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkStato As CCatalogo
        Get
            Return CType(getCampo("Id_Stato"), CPerLinkField).GetControlValueValido
        End Get
        Set(value As CCatalogo)
            CType(getCampo("Id_Stato"), CPerLinkField).LinkedElement = value
        End Set
    End Property


    Public Property DataInizio As Date
        Get
            Return getCampo("Data_Inizio").GetControlValueValido
        End Get
        Set(value As Date)
            getCampo("Data_Inizio").AsString = value
        End Set
    End Property

    Public Property DataFine As Date
        Get
            Return getCampo("Data_Fine").GetControlValueValido
        End Get
        Set(value As Date)
            getCampo("Data_Fine").AsDateTime = value
        End Set
    End Property

    Public Property SendCode As String
        Get
            Return getCampo("Send_Code").GetControlValueValido
        End Get
        Set(value As String)
            getCampo("Send_Code").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Cancelling closes the form hosting this element through the main controller instead of
    ''' undoing edits.
    ''' </summary>
    Public Overrides Sub Annulla(vSender As Object)

        MainController.ChiudiForm(Me, 2)
    End Sub

    ''' <summary>
    ''' Overridden with an empty body, so closing the form runs no extra logic at this level.
    ''' </summary>
    Public Overrides Sub DoChiudiMaschera(sender As Object, e As FormClosingEventArgs)

    End Sub

    ''' <summary>
    ''' Builds the report_options block; GetDettagli later reads its sendcode and multisendcode back
    ''' to decide how to parse the response.
    ''' </summary>
    Private Function SetMDReportRequest_Option(pMultisend As Boolean) As JSONReportRequest_Option

        Dim mRequest_option As New JSONReportRequest_Option

        ' An unset start date is replaced by a far-past bound, so the range is never open at the
        ' start.
        If DataInizio <> Nothing Then
            mRequest_option.from_date = FormattaData(DataInizio, eTipoFormatoData.eTFD_AnnoMeseGiorno)
        Else
            mRequest_option.from_date = FormattaData(#1/1/1800#, eTipoFormatoData.eTFD_AnnoMeseGiorno)
        End If

        If DataFine <> Nothing Then
            ' One day is added to the end date so the whole last day falls in the range: an end
            ' date of the 10th is sent as the 11th. An unset end date becomes a far-future bound.
            mRequest_option.to_date = FormattaData(DataFine.AddDays(1), eTipoFormatoData.eTFD_AnnoMeseGiorno)
        Else
            mRequest_option.to_date = FormattaData(#12/31/9998#, eTipoFormatoData.eTFD_AnnoMeseGiorno)
        End If

        ' Without a send code, only a non-multisend request carries type and status filters, and a
        ' multisend list request sends no action at all. With a send code, the code goes into
        ' multisendcode plus queue_details or into sendcode plus dest_details, and type and status
        ' are ignored.
        If SendCode = "" Then
            If Not pMultisend Then
                If AssignedAndSet(LinkTipo) Then
                    ' Maps the catalog value of the chosen send type to an action and a multisend
                    ' mode: "multisend" becomes the wildcard action with mode All, "sendsms" gets
                    ' the same PostaEmail mode as "sendposta", and any other value is passed
                    ' through as the action with no mode set.
                    Select Case LinkTipo.Valore

                        Case "multisend"
                            mRequest_option.action = "*"
                            mRequest_option.multisend = eMultiSend.All

                        Case "sendposta"
                            mRequest_option.action = LinkTipo.Valore
                            mRequest_option.multisend = eMultiSend.PostaEmail

                        Case "sendemail"
                            mRequest_option.action = LinkTipo.Valore
                            mRequest_option.multisend = eMultiSend.EmailFirst

                        Case "sendsms"
                            mRequest_option.action = LinkTipo.Valore
                            mRequest_option.multisend = eMultiSend.PostaEmail

                        Case Else
                            If MainController.IsDebugging Then Stop
                            mRequest_option.action = LinkTipo.Valore
                    End Select
                Else
                    ' With no type selected, the wildcard action asks for every kind of send.
                    mRequest_option.action = "*"
                End If
                If AssignedAndSet(LinkStato) Then mRequest_option.status = LinkStato.Valore
            End If
        Else
            If pMultisend Then
                mRequest_option.multisendcode = SendCode
                mRequest_option.queue_details = True
            Else
                mRequest_option.sendcode = SendCode
                mRequest_option.dest_details = True
            End If
        End If
        ' Child records are always requested, and the VAT option follows ImportiIvati.
        mRequest_option.get_child = True
        mRequest_option.apply_iva = ImportiIvati
        Return mRequest_option
    End Function

    ''' <summary>
    ''' Uses "report_list" when no send code is set and "report" for one specific send. LinkLicenza
    ''' must be assigned, because it supplies the authentication block; GetDettagli checks this
    ''' before calling.
    ''' </summary>
    Private Function SetMDReportRequest(pMultisend As Boolean) As JSONReportRequest
        Dim mRequest As New JSONReportRequest

        If SendCode = "" Then
            mRequest.action = "report_list"
        Else
            mRequest.action = "report"
        End If
        mRequest.auth = LinkLicenza.MDJson_SetAuth
        mRequest.iomode = "json"
        mRequest.report_options = SetMDReportRequest_Option(pMultisend)

        Return mRequest
    End Function

    ''' <summary>
    ''' With a preloaded collection, finds the first registration whose MD_Send_Code matches the
    ''' detail's search code. When the detail has no multisend code, that registration is removed
    ''' from the shared collection, so later details in the same list cannot match it again. Without
    ''' a collection, each detail makes its own lookup through MainPostalizzazione.
    ''' </summary>
    Private Sub AssegnaRegistrazioneContabile(ByRef pDettaglio As CPostalizzazione_FlussiWeb_DettaglioMD, Optional ByRef pRegistrazioni As CPerCollection = Nothing)
        Dim mRegistrazioneContabile As CRegistrazioneContabile
        If pRegistrazioni IsNot Nothing Then
            mRegistrazioneContabile = CType(
                                       pRegistrazioni.TrovaIlPrimoDalValoreDelCampo("MD_Send_Code",
                                                                                    pDettaglio.GetSendCodePerRicercaFlusso),
                                       CRegistrazioneContabile)

            pDettaglio.LinkRegistrazioneContabile = mRegistrazioneContabile
            If AssignedAndSet(mRegistrazioneContabile) AndAlso pDettaglio.MultiSendCode = "" Then
                pRegistrazioni.Remove(mRegistrazioneContabile)
            End If
        Else
            pDettaglio.LinkRegistrazioneContabile = MainPostalizzazione.GetRegistrazioneContabile(pDettaglio.GetSendCodePerRicercaFlusso)
        End If
    End Sub

    ''' <summary>
    ''' Normalises the API's status text, compared in lower case, to a description in the MD_Stato
    ''' catalog. Several delivery and handover texts all become "Consegnato", Nothing becomes
    ''' "Errore", and unknown text is looked up unchanged. For example, "Consegnato Parzialmente"
    ''' matches no case, so it is searched as written. The result can be Nothing when no catalog
    ''' entry has that description.
    ''' </summary>
    Public Function GetCatalogoStatus(pStatus As String) As CCatalogo
        Dim mStatus As String
        Dim mNewCatalogoStatus As CCatalogo

        If pStatus Is Nothing Then
            mStatus = "Errore"
        Else
            Select Case pStatus.ToLower
                Case "completed", "affidato al vettore postale", "consegnato beta", "evasa"
                    mStatus = "Consegnato"
                Case "presso il vettore"
                    mStatus = "Consegnato"

                Case "waiting"
                    mStatus = "Attesa"
                Case "da confermare"
                    mStatus = "Bloccato"
                Case "in giacenza"
                    mStatus = "Consegnato"
                Case "running", "preparazione invio preferenziale", "in lavorazione"
                    mStatus = "Preparazione"
                Case "annullata"
                    mStatus = "Rifiutato"
                Case Else
                    mStatus = pStatus
            End Select
        End If
        mNewCatalogoStatus = CType(MainDB.TrovaCollezioneGlobale("MD_Stato").TrovaIlPrimoDalValoreDelCampo("Descrizione", mStatus), CCatalogo)
        If MainController.IsDebugging AndAlso Not AssignedAndSet(mNewCatalogoStatus) Then Stop
        Return mNewCatalogoStatus
    End Function

    ''' <summary>
    ''' Maps one report from a single-send response or a list entry. The queue code decides the send
    ''' type and the price and payment flags, and the error count can lower the status.
    ''' </summary>
    Private Function CreaDettaglio(pReport As JSONReport_Common, Optional ByRef pRegistrazioni As CPerCollection = Nothing) As CPostalizzazione_FlussiWeb_DettaglioMD
        Dim mDettaglio As New CPostalizzazione_FlussiWeb_DettaglioMD

        mDettaglio.SendCode = pReport.sendcode
        mDettaglio.MultiSendCode = pReport.multisendcode
        mDettaglio.Descrizione = pReport.memo
        mDettaglio.DataCreazione = FormattaData(CDate(pReport.creation))
        ' A delivery value that does not parse as a date leaves DataInvio at Date.MinValue instead
        ' of failing.
        If IsDate(pReport.delivery) Then
            mDettaglio.DataInvio = FormattaData(CDate(pReport.delivery))
        Else
            mDettaglio.DataInvio = Date.MinValue
        End If
        ' Email queues ("m") are always treated as price-confirmed and not indirectly paid,
        ' whatever the report says; other queues take both values from the report.
        If pReport.queue_type.code.ToLower = "m" Then
            mDettaglio.IsPriceConfirmed = True
            mDettaglio.IndirectPayment = False
        Else
            mDettaglio.IsPriceConfirmed = pReport.is_price_confirmed
            mDettaglio.IndirectPayment = pReport.indirect_payment
        End If

        ' Postal codes "p" and "pa" map to Posta, "m" to Email, and "s" and "sp" to Sms; any other
        ' code leaves LinkTipo unset.
        Select Case pReport.queue_type.code.ToLower
            Case "pa", "p"
                mDettaglio.LinkTipo = MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Posta)
            Case "m"
                mDettaglio.LinkTipo = MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Email)
            Case "s", "sp"
                mDettaglio.LinkTipo = MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Sms)
            Case Else
                If MainController.IsDebugging Then Stop
        End Select

        mDettaglio.LinkStato = GetCatalogoStatus(pReport.status)
        ' IsNumeric guards the comparison. A report with errors is flagged, and a "Consegnato"
        ' status is lowered to "Consegnato Parzialmente", so a send that was delivered but had 2
        ' errors shows as partially delivered.
        If IsNumeric(pReport.errors) AndAlso pReport.errors > 0 Then
            mDettaglio.PresenzaErrori = True
            If mDettaglio.LinkStato.Descrizione = "Consegnato" Then mDettaglio.LinkStato = GetCatalogoStatus("Consegnato Parzialmente")
        End If
        mDettaglio.InvoiceNumber = pReport.invoice_number
        ' IIf keeps invoice_data only when it parses as a date, otherwise Date.MinValue.
        mDettaglio.InvoiceData = IIf(IsDate(pReport.invoice_data), pReport.invoice_data, Date.MinValue)
        mDettaglio.InvoiceLink = pReport.invoice_link
        mDettaglio.Importo = pReport.total_price
        ' Passing the shared collection lets list loading consume matches; passing nothing
        ' triggers a per-detail lookup.
        AssegnaRegistrazioneContabile(mDettaglio, pRegistrazioni)

        Return mDettaglio
    End Function


    ''' <summary>
    ''' Maps a multisend summary. It sets no send code, type or accounting link, and it takes the
    ''' amount from global_price instead of total_price.
    ''' </summary>
    Private Function CreaDettaglio(pReport As JSONReportMultisend, Optional ByRef pRegistrazioni As CPerCollection = Nothing) As CPostalizzazione_FlussiWeb_DettaglioMD
        Dim mDettaglio As New CPostalizzazione_FlussiWeb_DettaglioMD

        mDettaglio.MultiSendCode = pReport.multisendcode
        mDettaglio.Descrizione = pReport.memo
        mDettaglio.DataCreazione = FormattaData(CDate(pReport.creation))
        ' A non-numeric price-confirmed value defaults to True and a non-numeric indirect-payment
        ' value defaults to False, the same values forced for email queues in the other overload.
        If IsNumeric(pReport.is_price_confirmed) Then
            mDettaglio.IsPriceConfirmed = pReport.is_price_confirmed
        Else
            mDettaglio.IsPriceConfirmed = True
        End If
        If IsNumeric(pReport.indirect_payment) Then
            mDettaglio.IndirectPayment = pReport.indirect_payment
        Else
            mDettaglio.IndirectPayment = False
        End If
        mDettaglio.LinkStato = GetCatalogoStatus(pReport.status)
        mDettaglio.InvoiceNumber = pReport.invoice_number
        mDettaglio.InvoiceData = IIf(IsDate(pReport.invoice_data), pReport.invoice_data, Date.MinValue)
        mDettaglio.InvoiceLink = pReport.invoice_link
        mDettaglio.Importo = pReport.global_price

        Return mDettaglio
    End Function


    ''' <summary>
    ''' Fetches one send's report through a separate CMD_FlussiWeb instance, so this element's own
    ''' fields and cache stay untouched. It shows a wait cursor on the given form meanwhile, copies
    ''' that instance's last error here, and returns the first report or Nothing when none came
    ''' back.
    ''' </summary>
    Public Function GetReportDettagliato(pLicenza As CMultidialogo_Licenza, pMultisend As Boolean, pSendCode As String, Optional pFormPerClessidra As Form = Nothing) As CMD_FlussiWeb_Report
        Dim mRep As CMD_FlussiWeb_Report

        If Assigned(pFormPerClessidra) Then pFormPerClessidra.Cursor = Cursors.WaitCursor

        Dim mFlusso As New CMD_FlussiWeb
        mFlusso.SendCode = pSendCode
        mFlusso.LinkLicenza = pLicenza
        mFlusso.GetReports(True, pMultisend)
        UltimoErroreAPI = mFlusso.UltimoErroreAPI
        If Assigned(pFormPerClessidra) Then pFormPerClessidra.Cursor = Cursors.Default
        If mFlusso.Reports.Count > 0 Then
            mRep = CType(mFlusso.Reports(0), CMD_FlussiWeb_Report)
        Else
            mRep = Nothing
        End If

        Return mRep

    End Function

    ''' <summary>
    ''' Returns True only when EscludiGiàContabilizzati is set and either the local flow is marked
    ''' to ignore accounting or the detail already has an accounting registration. For example, with
    ''' the option on, an unmarked flow and a linked registration, the result is True.
    ''' </summary>
    Public Function IsDaEscluderePerContabilizzato(pDettaglio As CPostalizzazione_FlussiWeb_Dettaglio) As Boolean
        Dim mDaEscludere As Boolean = False
        Dim mFlusso As CMultidialogo_Flusso

        If EscludiGiàContabilizzati Then
            mFlusso = pDettaglio.GetFlusso
            If AssignedAndSet(mFlusso) Then
                mDaEscludere = mFlusso.IgnoraContabilizzazione
            End If
            If Not mDaEscludere Then
                mDaEscludere = AssignedAndSet(pDettaglio.LinkRegistrazioneContabile)
            End If
        End If

        Return mDaEscludere
    End Function

    ''' <summary>
    ''' Returns the cached details unless they were never loaded or pRicarica is True; pMultisend
    ''' selects the multisend endpoint and request shape.
    ''' </summary>
    Public Function GetDettagli(Optional pRicarica As Boolean = False, Optional pMultisend As Boolean = False) As CPerDetails
        ' Evaluated before ElencoDettagli.Carica, so the first call still fetches even though
        ' Carica prepares mDettagli.
        Dim mPerGetReport As Boolean = Not Assigned(mDettagli) Or pRicarica
        Dim mStrPostJson As String
        Dim mStrResponton As String
        Dim mReportJson As JSONReportRequest
        Dim mErrore As String
        Dim mRisposta As JSONReport_RispostaBase
        Dim mRispostaDett As JSONReport_Risposta
        Dim mDettaglio As CPostalizzazione_FlussiWeb_DettaglioMD
        Dim mDaEscludere As Boolean
        Dim mRispostaList As JSONREport_RispostaList
        Dim mRegistrazioni As CPerCollection
        Dim mCondomino As CCondominio

        ElencoDettagli.Carica(mDettagli, GetType(CPostalizzazione_FlussiWeb_Dettaglio), True)

        If mPerGetReport Then
            mDettagli.Clear()
            If AssignedAndSet(LinkLicenza) Then
                ' Only the MD service provider is queried; the catalog objects are compared by
                ' reference with Is, not by value.
                If LinkLicenza.LinkFornitoreServizio Is MainPostalizzazione.GetCatalogoFornitoreServizioMD Then
                    mReportJson = SetMDReportRequest(pMultisend)
                    mStrPostJson = JsonConvert.SerializeObject(mReportJson)
                    ' The API expects the JSON as a form field named _args, not as a raw JSON
                    ' body.
                    mStrPostJson = "_args=" & mStrPostJson
                    UltimoErroreAPI = ""
                    If pMultisend Then
                        ' Multisend requests use the license's own URL when HostAPI is set,
                        ' otherwise the shared multisend URL, choosing production or test from
                        ' ServerTest.
                        mStrResponton = MainPostalizzazione.ChiamaAPI(LinkLicenza.LinkFornitoreServizio, mStrPostJson, If(LinkLicenza.HostAPI <> "", LinkLicenza.GetURL_API(True), MainPostalizzazione.GetURL_MD_API_Multisend(True, LinkLicenza.ServerTest = False, False)), Timeout)
                    Else
                        mStrResponton = MainPostalizzazione.ChiamaAPI(LinkLicenza.LinkFornitoreServizio, mStrPostJson, LinkLicenza.GetURL_API(), Timeout)
                    End If

                    ' The base type is read first only to get status and errors; the same text is
                    ' deserialized again below into the shape that matches the request.
                    mRisposta = JsonConvert.DeserializeObject(mStrResponton, GetType(JSONReport_RispostaBase))

                    If mRisposta IsNot Nothing Then

                        If mRisposta.status <> "ok" Then

                            ' A single error whose details say the report is not present is
                            ' treated as an empty result and shown to nobody. More than one error,
                            ' or any other single error, is concatenated into one message, shown
                            ' and stored.
                            If mRisposta.errors IsNot Nothing AndAlso (mRisposta.errors.GetUpperBound(0) <> 0 OrElse mRisposta.errors(0).details.ToLower <> "report non presente o non disponibile! [report]") Then
                                mErrore = "Errore di collegamento al server." & vbCrLf
                                For Each mErr As JSON_Error In mRisposta.errors
                                    If mErr.msg <> "" Then mErrore = Txt_ConcatenaStringa(mErrore, "ERRORE: " & mErr.msg, vbCrLf, False)
                                    If mErr.details <> "" Then mErrore = Txt_ConcatenaStringa(mErrore, "Dettaglio: " & mErr.details, vbCrLf, False)
                                Next
                                MSMsgBox(mErrore, , MsgBoxStyle.Exclamation)
                                UltimoErroreAPI = mErrore
                            End If

                        Else
                            ' The request options decide the branch: a send code gives one
                            ' detailed report, a multisend code gives one summary with its queues,
                            ' and neither gives a list.
                            If mReportJson.report_options.sendcode <> "" Then

                                Try

                                    mRispostaDett = JsonConvert.DeserializeObject(mStrResponton, GetType(JSONReport_Risposta))
                                    mDettaglio = CreaDettaglio(mRispostaDett.report)

                                    ' The same response is parsed a third time into the
                                    ' channel-specific type, chosen by the upper-case queue code,
                                    ' and the result is attached to the matching Report property.
                                    Select Case mRispostaDett.report.queue_type.code
                                        Case "S", "SP"
                                            Dim mrisB As JSONReport_RispostaSMS = JsonConvert.DeserializeObject(mStrResponton, GetType(JSONReport_RispostaSMS))
                                            mDettaglio.ReportSMS = mrisB.report
                                        Case "M"
                                            Dim mrisB As JSONReport_RispostaEmail = JsonConvert.DeserializeObject(mStrResponton, GetType(JSONReport_RispostaEmail))
                                            mDettaglio.ReportEmail = mrisB.report
                                        Case "PA", "P"
                                            Dim mrisB As JSONReport_RispostaPosta = JsonConvert.DeserializeObject(mStrResponton, GetType(JSONReport_RispostaPosta))
                                            mDettaglio.ReportPosta = mrisB.report
                                        Case Else
                                            If MainController.IsDebugging Then Stop
                                    End Select
                                    mDettagli.AggiungiNuovo(mDettaglio)

                                Catch ex As Exception
                                    UltimoErroreAPI = ex.Message
                                    MSMsgBox(UltimoErroreAPI, , MsgBoxStyle.Exclamation)
                                End Try
                            ElseIf mReportJson.report_options.multisendcode <> "" Then
                                Try
                                    ' Skipped when the only error says no report was found; a
                                    ' missing errors array lets parsing go ahead.
                                    If mRisposta.errors Is Nothing OrElse (mRisposta.errors.GetUpperBound(0) <> 0 OrElse mRisposta.errors(0).details.ToLower <> "no report found! [report]") Then
                                        Dim mRispostam As JSONReport_RispostaMultisend = JsonConvert.DeserializeObject(mStrResponton, GetType(JSONReport_RispostaMultisend))
                                        mDettaglio = CreaDettaglio(mRispostam.report)
                                        mDettaglio.ReportMultisend = mRispostam.report
                                        Dim mFlussoWeblibero As New CMD_FlussiWeb
                                        ' Each queue in the multisend is fetched as its own
                                        ' single-send report. Only one report per channel is kept,
                                        ' so a later queue of the same channel overwrites an
                                        ' earlier one.
                                        For Each mqueq As JSONReportMultisend_QueueDetail In mDettaglio.ReportMultisend.queue_details
                                            Dim mSendCode As String = mqueq.sendcode
                                            Dim mTestReport As CMD_FlussiWeb_Report = mFlussoWeblibero.GetReportDettagliato(LinkLicenza, False, mSendCode)
                                            If Assigned(mTestReport) Then

                                                Select Case mqueq.queue_type_code.ToLower
                                                    Case "pa", "p"
                                                        mDettaglio.ReportPosta = mTestReport.ReportPosta
                                                    Case "s", "sp"
                                                        mDettaglio.ReportSMS = mTestReport.ReportSMS
                                                    Case "m"
                                                        mDettaglio.ReportEmail = mTestReport.ReportEmail
                                                    Case Else
                                                        If MainController.IsDebugging Then Stop
                                                End Select
                                            Else
                                                ' A single failed queue fetch aborts the whole
                                                ' multisend: the method returns at once, without
                                                ' adding the summary detail.
                                                MSMsgBox("Errore nel recupero dei dettagli dell'invio " & mqueq.type & ", operazione annullata!", , MsgBoxStyle.Exclamation)
                                                Return mDettagli
                                            End If
                                        Next
                                        mDettagli.AggiungiNuovo(mDettaglio)
                                    End If

                                Catch ex As Exception
                                    UltimoErroreAPI = ex.Message
                                    MSMsgBox(UltimoErroreAPI, , MsgBoxStyle.Exclamation)
                                End Try
                            Else
                                mRispostaList = JsonConvert.DeserializeObject(mStrResponton, GetType(JSONREport_RispostaList))
                                If mRispostaList.report IsNot Nothing Then
                                    ' Registrations are loaded once and shared by every entry, so
                                    ' AssegnaRegistrazioneContabile can remove each single-send
                                    ' match after its first use.
                                    mRegistrazioni = LinkLicenza.GetRegistrazioniContabili
                                    For Each mReportBase As JSONReport_Common In mRispostaList.report
                                        mDaEscludere = False
                                        mDettaglio = CreaDettaglio(mReportBase, mRegistrazioni)
                                        mDaEscludere = IsDaEscluderePerContabilizzato(mDettaglio)
                                        ' Filters apply in order: already accounted, then
                                        ' condominium, then missing local flow, then status. Each
                                        ' one runs only if the entry is still included.
                                        If Not mDaEscludere And AssignedAndSet(LinkCondominio) Then
                                            mCondomino = Nothing
                                            If AssignedAndSet(mDettaglio.GetFlusso) AndAlso AssignedAndSet(mDettaglio.GetFlusso.GetCondominio) Then
                                                mCondomino = mDettaglio.GetFlusso.GetCondominio
                                            End If
                                            ' With a condominium filter set, an entry whose local
                                            ' flow has no condominium is excluded, as is one whose
                                            ' condominium Id differs.
                                            mDaEscludere = Not AssignedAndSet(mCondomino) OrElse mCondomino.Id <> LinkCondominio.Id
                                        End If
                                        If Not mDaEscludere Then
                                            ' Entries with no local flow are hidden only when
                                            ' NascondiInviiSenzaFlussoLocale is set.
                                            mDaEscludere = Not AssignedAndSet(mDettaglio.GetFlusso) AndAlso NascondiInviiSenzaFlussoLocale
                                        End If
                                        If Not mDaEscludere AndAlso AssignedAndSet(LinkStato) Then
                                            ' The status filter applies only to email sends;
                                            ' entries of other types pass regardless of the
                                            ' selected status.
                                            If mDettaglio.LinkTipo.Valore = "sendemail" Then
                                                mDaEscludere = Not LinkStato.Id = mDettaglio.LinkStato.Id
                                            End If
                                        End If
                                        If Not mDaEscludere Then mDettagli.AggiungiNuovo(mDettaglio)
                                    Next
                                    ' The list is shown newest first, ordered by Data_Creazione.
                                    mDettagli.Sort(New CPerElementItemComparer("Data_Creazione", SortOrder.Descending, eCPerElementCompareType.Data))
                                End If
                            End If
                        End If
                    Else
                        ' Reached when the response text deserializes to Nothing; the details stay
                        ' empty.
                        MSMsgBox("Impossibile ricevere risposta dal server", , MsgBoxStyle.Exclamation)
                    End If

                Else
                    Dim mCatalgoFornPa As CCatalogo = LinkLicenza.LinkFornitoreServizio
                    Dim mCatalgoFornDP As CCatalogo = MainPostalizzazione.GetCatalogoFornitoreServizioDP
                End If

            End If
        End If

        Return mDettagli
    End Function

    ''' <summary>
    ''' Uses GetDettagli's defaults, so reading it returns the cache after the first load and never
    ''' uses the multisend path.
    ''' </summary>
    Public ReadOnly Property Dettagli As CPerDetails
        Get
            Return GetDettagli
        End Get
    End Property

    ''' <summary>
    ''' Registers the "Reports" detail collection, joined on Id_Flussi to this element's Id, with
    ''' AutoCaricamento switched off.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(vSender As Object)
        Dim mColl As CPerCollDetails = vSender
        Dim mJoin As CPerListaJoins

        MyBase.DoLoadDetails(vSender)

        mJoin = New CPerListaJoins
        mJoin.Add(New CPerJoin("Id_Flussi", getCampo("Id")))
        mColl.AggiungiDettagli(0, 0, GetType(CPostalizzazione_FlussiWeb_Dettaglio), mJoin, "Reports").AutoCaricamento = False

    End Sub
End Class
