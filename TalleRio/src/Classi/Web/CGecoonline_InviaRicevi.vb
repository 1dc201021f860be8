Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Lo scambio dati col sito condominiale. Invia: i condomini con esercizi pubblicati, con
''' esercizi, unità e nominativi, in JSON a {sito}/sync/invia.php. Ricevi: i dati modificati sul
''' sito da {sito}/sync/ricevi.php (stato da_approvare o approvati). Esito: approvazione o
''' annullamento a {sito}/sync/esito.php. Le risposte sono JSON {esito: "ok" | testo, ...}.
''' </summary>
Public Class CGecoonline_InviaRicevi

    ''' <summary>
    ''' Group name given to every message this class writes to the shared log.
    ''' </summary>
    Public Const GRUPPO_LOG As String = "Sito condominiale"

    ''' <summary>
    ''' Each access returns the same instance, so its two collections keep their items between
    ''' downloads until ScaricaDati refills them.
    ''' </summary>
    Private mDatiRicevuti As New CGecoonline_DatiRicevuti

    Public ReadOnly Property DatiRicevuti As CGecoonline_DatiRicevuti
        Get
            Return mDatiRicevuti
        End Get
    End Property

    ''' <summary>
    ''' Appends the script path and "?" plus the login string to the service base. Callers add
    ''' further parameters with "&amp;", which relies on that "?", as in base + "/sync/ricevi.php?"
    ''' + login + "&amp;stato=approvati".
    ''' </summary>
    Private Function GetURL(pScript As String) As String
        Return MainGecoonline.GetURL_Servizio() & pScript & "?" & WEB_StringaLogin(Nothing)
    End Function

    ''' <summary>
    ''' MainGecoonline.LOG is the same list that ApprovaDatiRicevuti shows and that Applica
    ''' receives.
    ''' </summary>
    Private Sub ScriviLog(pIcona As Image, pTesto As String)
        MainGecoonline.LOG.Add(New CMessaggio(pIcona, pTesto, GRUPPO_LOG, "", False))
    End Sub

    ''' <summary>
    ''' Chiama il sito; restituisce la risposta JSON se "esito" è "ok", altrimenti Nothing con
    ''' il motivo nel log (sito irraggiungibile o risposta di errore).
    ''' </summary>
    Private Function Chiama(pURL As String, pCorpo As String) As JObject
        Dim sRisposta As String
        Try
            ' UTF-8 is set for both the sent body and the read reply.
            Using vClient As New WebClient
                vClient.Encoding = System.Text.Encoding.UTF8
                ' A Nothing body means a GET; any other string, even an empty one, is POSTed as
                ' JSON.
                If pCorpo Is Nothing Then
                    sRisposta = vClient.DownloadString(pURL)
                Else
                    vClient.Headers(HttpRequestHeader.ContentType) = "application/json"
                    sRisposta = vClient.UploadString(pURL, "POST", pCorpo)
                End If
            End Using
        Catch ex As WebException
            ' Only WebException is caught. The message names the service base rather than pURL, so
            ' the login parameters do not appear in the log.
            ScriviLog(My.Resources.Lvw_Errore16, "Impossibile collegarsi al sito " & MainGecoonline.GetURL_Servizio() & ": " & ex.Message)
            Return Nothing
        End Try
        Dim vRisposta As JObject
        Try
            vRisposta = JObject.Parse(sRisposta)
        Catch ex As JsonException
            ' Only the first 200 characters of a reply that is not a JSON object are logged.
            ScriviLog(My.Resources.Lvw_Errore16, "Risposta del sito non valida: " & Left(sRisposta, 200))
            Return Nothing
        End Try
        ' A missing esito counts as empty. The check ignores case, so "OK" also passes, and any
        ' other text is logged as the site's answer.
        Dim sEsito As String = If(vRisposta.Value(Of String)("esito"), "")
        If sEsito.ToLower <> "ok" Then
            ScriviLog(My.Resources.Lvw_Errore16, "Il sito ha risposto: " & If(sEsito = "", "risposta senza esito", sEsito))
            Return Nothing
        End If
        Return vRisposta
    End Function

#Region "Invio"

    ''' <summary>
    ''' I dati da pubblicare: per ogni condominio con esercizi pubblicati sul sito, i suoi dati,
    ''' gli esercizi pubblicati e i nominativi (con utente online) delle quote di quegli esercizi.
    ''' </summary>
    Public Function CreaDatiDaInviare(Optional pCondomini As CPerCollection = Nothing) As JObject
        Dim vRadice As New JObject
        Dim vCondomini As New JArray
        Dim vEsercizi As New CPerCollection(GetType(CEsercizio), Nothing, Nothing)
        ' Only exercises flagged "S" for the site are loaded; they drive which condominiums are
        ' sent.
        vEsercizi.ListaCondizioni.AggiungiFiltro("", "Sito_Gecoonline", " = ", MainDB.SqlString("S"), "", True, " AND ", "", "", Nothing, Nothing)
        vEsercizi.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

        ' Groups exercises by condominium id, so each condominium appears once, in the order its
        ' first published exercise was loaded.
        Dim vPerCondominio As New Dictionary(Of Integer, JObject)
        For Each vEsercizio As CEsercizio In vEsercizi
            Dim vCondominio As CCondominio = vEsercizio.LinkCondominio
            If Not AssignedAndSet(vCondominio) Then Continue For
            ' When pCondomini is given, exercises of condominiums not in it are skipped; Nothing
            ' means all condominiums.
            If pCondomini IsNot Nothing AndAlso pCondomini.TrovaIlPrimoDalValoreDelCampo("Id", vCondominio.Id) Is Nothing Then Continue For
            Dim vJCond As JObject = Nothing
            If Not vPerCondominio.TryGetValue(vCondominio.Id, vJCond) Then
                vJCond = New JObject From {
                    {"id", vCondominio.Id},
                    {"codice", vCondominio.Codice},
                    {"nome", vCondominio.Nome},
                    {"codice_fiscale", vCondominio.CodiceFiscale},
                    {"esercizi", New JArray},
                    {"anagrafiche", New JArray}}
                vPerCondominio.Add(vCondominio.Id, vJCond)
                vCondomini.Add(vJCond)
            End If
            CType(vJCond("esercizi"), JArray).Add(New JObject From {
                {"id", vEsercizio.Id},
                {"nome", vEsercizio.Nome},
                {"data_inizio", FormattaData(vEsercizio.DataInizio, eTipoFormatoData.eTFD_AnnoMeseGiorno)},
                {"data_fine", FormattaData(vEsercizio.DataFine, eTipoFormatoData.eTFD_AnnoMeseGiorno)}})

            ' Runs one query per exercise to load the quotas that list its people.
            Dim vQuote As New CPerCollection(GetType(CQuotaPersona), Nothing, Nothing)
            vQuote.ListaCondizioni.AggiungiFiltro("", "Id_Esercizio", " = ", CStr(vEsercizio.Id), "", True, " AND ", "", "", Nothing, Nothing)
            vQuote.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
            Dim vAnagrafiche As JArray = CType(vJCond("anagrafiche"), JArray)
            For Each vQuota As CQuotaPersona In vQuote
                Dim vAnagrafica As CAnagrafica = vQuota.LinkAnagrafica
                If Not AssignedAndSet(vAnagrafica) Then Continue For
                ' A person already added for this condominium, through an earlier quota or
                ' exercise, is skipped. Their id_esercizio is therefore the first exercise loaded:
                ' person 7 with quotas in exercises 3 and 4, loaded in that order, is sent once
                ' with id_esercizio 3.
                If vAnagrafiche.Any(Function(x) CInt(x("id")) = vAnagrafica.Id) Then Continue For
                vAnagrafiche.Add(New JObject From {
                    {"id", vAnagrafica.Id},
                    {"ragione_sociale", vAnagrafica.RagioneSociale},
                    {"codice_fiscale", vAnagrafica.CodiceFiscale},
                    {"email", vAnagrafica.GetStringaRecapitoEmailPredefinito(False, True, False)},
                    {"utente_online", vAnagrafica.UtenteOnline},
                    {"password_online", vAnagrafica.PasswordOnline},
                    {"id_esercizio", vEsercizio.Id}})
            Next
        Next
        vRadice.Add("condomini", vCondomini)
        Return vRadice
    End Function

    ''' <summary>Invia al sito i dati da pubblicare; False (col motivo nel log) se non accettati.</summary>
    Public Function Sincronizza_InviaDati(Optional pCondomini As CPerCollection = Nothing) As Boolean
        Dim vDati As JObject = CreaDatiDaInviare(pCondomini)
        Dim iCondomini As Integer = CType(vDati("condomini"), JArray).Count
        ' Zero condominiums is not an error: a warning is logged and True is returned without
        ' calling the site.
        If iCondomini = 0 Then
            ScriviLog(My.Resources.Lvw_Warning16, "Nessun esercizio da pubblicare sul sito")
            Return True
        End If
        Dim vRisposta As JObject = Chiama(GetURL("/sync/invia.php"), vDati.ToString(Formatting.None))
        If vRisposta Is Nothing Then Return False
        ScriviLog(My.Resources.Lvw_Ok16, Txt_SingolarePlurale(iCondomini, "condominio inviato", "condomini inviati", "", True) & " al sito")
        Return True
    End Function

#End Region

#Region "Ricezione"

    ''' <summary>
    ''' Scarica dal sito i dati modificati: quelli da approvare e/o quelli già approvati.
    ''' False se il sito non ha risposto.
    ''' </summary>
    Public Function Sincronizza_ScaricaDatiModificati(pDaApprovare As Boolean, pGiàApprovati As Boolean) As Boolean
        Dim bOk As Boolean = True
        ' The download runs before the AndAlso, so a failure of the first download does not skip
        ' the second; bOk ends False if either fails.
        If pDaApprovare Then bOk = ScaricaDati("da_approvare", mDatiRicevuti.DaApprovare) AndAlso bOk
        If pGiàApprovati Then bOk = ScaricaDati("approvati", mDatiRicevuti.GiàApprovati) AndAlso bOk
        Return bOk
    End Function

    Private Function ScaricaDati(pStato As String, pColl As CPerCollection) As Boolean
        Dim vRisposta As JObject = Chiama(GetURL("/sync/ricevi.php") & "&stato=" & pStato, Nothing)
        If vRisposta Is Nothing Then Return False
        ' The collection is cleared only after a valid "ok" reply, so a failed download keeps the
        ' previous items. A reply without a "dati" array leaves the collection empty.
        pColl.Clear()
        Dim vDati As JArray = TryCast(vRisposta("dati"), JArray)
        If vDati Is Nothing Then Return True
        For Each vJ As JObject In vDati
            ' Items downloaded with stato "approvati" are marked as approved.
            pColl.AggiungiNuovo(CreaDatoRicevuto(vJ, pStato = "approvati"))
        Next
        Return True
    End Function

    ''' <summary>
    ''' Un dato ricevuto dal suo JSON: {id, tipo, operazione, id_oggetto, tipo_padre, id_padre,
    ''' descrizione, data, dati, nome_file, id_allegato, completato}; tipo e tipo_padre sono i
    ''' nomi di eGecoonline_TipoDatoParser, operazione di eGecoonline_DatiRicevuti_Operazione.
    ''' </summary>
    Public Shared Function CreaDatoRicevuto(pJ As JObject, pApprovato As Boolean) As CGecoonline_DatoRicevuto
        ' The type decides which class is built: file uploads and work-sheet interventions get
        ' their own subclass with extra values.
        Dim vTipo As eGecoonline_TipoDatoParser = LeggiEnum(Of eGecoonline_TipoDatoParser)(pJ.Value(Of String)("tipo"))
        Dim vDato As CGecoonline_DatoRicevuto
        Select Case vTipo
            Case eGecoonline_TipoDatoParser.Download_Allegato_Generico
                Dim vAll As New CGecoonline_DatoRicevuto_AllegatoGenerico
                vAll.NomeFile = If(pJ.Value(Of String)("nome_file"), "")
                vAll.IdAllegatoWeb = If(pJ.Value(Of String)("id_allegato"), "")
                vDato = vAll
            Case eGecoonline_TipoDatoParser.SchedaLavoro_Intervento
                Dim vInt As New CGecoonline_DatoRicevuto_SchedaLavoro_Intervento
                ' A missing or null "completato" counts as False.
                vInt.PropostaDiIncaricoCompletatoConSuccesso = If(pJ.Value(Of Boolean?)("completato"), False)
                vDato = vInt
            Case Else
                vDato = New CGecoonline_DatoRicevuto
        End Select
        vDato.IdWeb = If(pJ.Value(Of String)("id"), "")
        vDato.SetTipo(vTipo)
        vDato.TipoOperazione = LeggiEnum(Of eGecoonline_DatiRicevuti_Operazione)(pJ.Value(Of String)("operazione"))
        ' Missing ids become 0, which CaricaOggetto treats as no object.
        vDato.IdOggetto = If(pJ.Value(Of Integer?)("id_oggetto"), 0)
        vDato.TipoPadre = LeggiEnum(Of eGecoonline_TipoDatoParser)(pJ.Value(Of String)("tipo_padre"))
        vDato.IdPadre = If(pJ.Value(Of Integer?)("id_padre"), 0)
        vDato.Descrizione = If(pJ.Value(Of String)("descrizione"), "")
        Dim sData As String = If(pJ.Value(Of String)("data"), "")
        Dim dData As Date
        ' Parsed with the invariant culture; on failure Data keeps its default value.
        If Date.TryParse(sData, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dData) Then vDato.Data = dData
        ' Stored only when "dati" is a JSON object, written as compact text, so Applica parses an
        ' object. Any other form leaves Dati empty, and Applica then copies no values.
        If pJ("dati") IsNot Nothing AndAlso pJ("dati").Type = JTokenType.Object Then vDato.Dati = pJ("dati").ToString(Formatting.None)
        vDato.Approvato = pApprovato
        Return vDato
    End Function

    Private Shared Function LeggiEnum(Of T As Structure)(pNome As String) As T
        Dim vValore As T
        ' Spaces become underscores and case is ignored, so "unità immobiliare" matches
        ' Unità_Immobiliare. Enum.TryParse also accepts a numeric string as the raw value. A null
        ' or unknown name gives the enum's zero value.
        If pNome IsNot Nothing AndAlso [Enum].TryParse(pNome.Replace(" ", "_"), True, vValore) Then Return vValore
        Return Nothing
    End Function

    ''' <summary>Comunica al sito l'approvazione ("approva") o l'annullamento ("annulla") di dati.</summary>
    Public Function ComunicaEsito(pAzione As String, pIdWeb As List(Of String), pMotivo As String) As Boolean
        ' Sends {"ids":[...],"motivo":...} and returns True only if the site answers with esito
        ' "ok".
        Dim vCorpo As New JObject From {{"ids", New JArray(pIdWeb.ToArray)}, {"motivo", pMotivo}}
        Return Chiama(GetURL("/sync/esito.php") & "&azione=" & pAzione, vCorpo.ToString(Formatting.None)) IsNot Nothing
    End Function

#End Region

End Class
