''' <summary>
''' Cache a tempo degli elementi caricati (MainGarbage): gli elementi vi restano per i secondi di
''' vita impostati e i campi di collegamento li trovano qui prima di leggerli dal database. I
''' metodi CACHE_* vi caricano in blocco gli elementi collegati a una collezione.
''' </summary>
Public Class CPerGarbage

    Private Class CVoce
        Public Elemento As CPerElement
        Public Scadenza As Date
    End Class

    Private ReadOnly fVoci As New Dictionary(Of String, CVoce)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Durata delle voci secondo le impostazioni del programma.</summary>
    Public Property SecondiDiVita_DaImpostazioni As Integer = 60
    ''' <summary>Durata temporanea che, se diversa da 0, prevale su quella delle impostazioni.</summary>
    Public Property SecondiDiVita_Temporaneo As Integer
    ''' <summary>Le righe di log della cache ancora da scrivere.</summary>
    Public ReadOnly Property LogDaScrivere As New List(Of String)

    Public Sub New()
    End Sub

    Private ReadOnly Property SecondiDiVita As Integer
        Get
            If SecondiDiVita_Temporaneo <> 0 Then Return SecondiDiVita_Temporaneo
            Return SecondiDiVita_DaImpostazioni
        End Get
    End Property

    ''' <summary>I secondi di vita corrispondenti a una percentuale (0-100) di un'ora.</summary>
    Public Function GetSecondiDaPercentualeCache(vPercentuale As Integer) As Integer
        If vPercentuale <= 0 Then Return 0
        Return CInt(3600L * Math.Min(vPercentuale, 100) \ 100)
    End Function

    Private Shared Function Chiave(vEl As CPerElement) As String
        Return FunzioniEStampeBralaTix.Global_GetKeyMainGarbage(vEl.Id, vEl.GetType.Name, vEl.MasterGuid)
    End Function

    Public Sub Aggiungi(vEl As CPerElement)
        If vEl Is Nothing OrElse SecondiDiVita <= 0 Then Return
        fVoci(Chiave(vEl)) = New CVoce With {.Elemento = vEl, .Scadenza = Now.AddSeconds(SecondiDiVita)}
    End Sub

    ''' <summary>L'elemento in cache della classe e id dati, se non scaduto; altrimenti Nothing.</summary>
    Public Function Trova(vClasse As Type, vId As Integer) As CPerElement
        If vClasse Is Nothing OrElse vId = 0 Then Return Nothing
        Dim vVoce As CVoce = Nothing
        If Not fVoci.TryGetValue(FunzioniEStampeBralaTix.Global_GetKeyMainGarbage(vId, vClasse.Name, ""), vVoce) Then Return Nothing
        If vVoce.Scadenza < Now Then
            fVoci.Remove(FunzioniEStampeBralaTix.Global_GetKeyMainGarbage(vId, vClasse.Name, ""))
            Return Nothing
        End If
        Return vVoce.Elemento
    End Function

    ''' <summary>Svuota la cache.</summary>
    Public Sub Rimuovi()
        fVoci.Clear()
    End Sub

    ''' <summary>Scrive nel log del programma le righe accumulate e le toglie.</summary>
    Public Sub ScriviLog()
        For Each vRiga As String In LogDaScrivere
            FunzioniEStampeBralaTix.MainController.ScriviLog(TipoLog.Notifica, vRiga)
        Next
        LogDaScrivere.Clear()
    End Sub

    ''' <summary>
    ''' Carica in cache gli elementi della classe vNomeClasse il cui campo vCampoDestinazione vale
    ''' uno dei valori di vCampoSorgente negli elementi di vSorgente. Se la classe o i campi non ci
    ''' sono il risultato è vuoto.
    ''' </summary>
    Private Function CaricaCollegati(vNomeClasse As String, vCampoDestinazione As String, vSorgente As CPerCollection, vCampoSorgente As String) As CPerCollection
        Dim vTipo As Type = CGestoreDB.TrovaTipoElemento(vNomeClasse)
        Dim vRis As New CPerCollection(If(vTipo, GetType(CPerElement)), Nothing, Nothing)
        If vTipo Is Nothing OrElse vSorgente Is Nothing Then Return vRis
        Dim vValori As New List(Of Integer)
        For Each vEl As CPerElement In vSorgente
            Dim c As CField = vEl.getCampo(vCampoSorgente)
            If c IsNot Nothing AndAlso c.AsInteger <> 0 AndAlso Not vValori.Contains(c.AsInteger) Then vValori.Add(c.AsInteger)
        Next
        If vValori.Count = 0 Then Return vRis
        vRis.ListaCondizioni.AggiungiFiltro("", vCampoDestinazione, " IN ", "(" & String.Join(", ", vValori) & ")")
        If vRis.Carica() <> SqlRisultato.srOk Then
            LogDaScrivere.Add("Cache " & vNomeClasse & ": " & vRis.GestoreDb.UltimoMessaggioErrore)
            vRis.Clear()
            Return vRis
        End If
        For Each vEl As CPerElement In vRis
            Aggiungi(vEl)
        Next
        LogDaScrivere.Add("Cache " & vNomeClasse & ": " & vRis.Count & " elementi")
        Return vRis
    End Function

    Public Function CACHE_UI_DaCondomini(vCondomini As CPerCollection) As CPerCollection
        Return CaricaCollegati("CUnitàImmobiliare", "Id_Condominio", vCondomini, "Id")
    End Function

    Public Function CACHE_PonteQuoteUI_DaUI(vUI As CPerCollection) As CPerCollection
        Return CaricaCollegati("CPonteQuotaUI", "Id_UI", vUI, "Id")
    End Function

    Public Function CACHE_Anagrafiche_DaUI(vUI As CPerCollection) As CPerCollection
        Dim vPonti As CPerCollection = CACHE_PonteQuoteUI_DaUI(vUI)
        Dim vQuote As CPerCollection = CaricaCollegati("CQuotaPersona", "Id", vPonti, "Id_Quota_Persona")
        Return CaricaCollegati("CAnagrafica", "Id", vQuote, "Id_Anagrafica")
    End Function

    Public Function CACHE_Recapiti_DaAnagrafiche(vAnagrafiche As CPerCollection, Optional vTipi As CPerCollection = Nothing) As CPerCollection
        Dim vRecapiti As CPerCollection = CaricaCollegati("CRecapito", "Id_Oggetto", vAnagrafiche, "Id")
        If vTipi Is Nothing OrElse vTipi.Count = 0 Then Return vRecapiti
        Dim vRis As New CPerCollection(vRecapiti.ClasseElementi, Nothing, Nothing)
        For Each vTipo As CPerElement In vTipi
            If vTipo Is Nothing Then Continue For
            vRis.AggiungiSottoCollezione(vRecapiti.TrovaDalValoreDelCampo("Id_Tipo", vTipo.Id))
        Next
        Return vRis
    End Function

    Public Function CACHE_RegistrazioniContabili_DaPagamenti(vPagamenti As CPerCollection) As CPerCollection
        Return CaricaCollegati("CRegistrazioneContabile", "Id", vPagamenti, "Id_Registrazione_Contabile")
    End Function

    ''' <summary>Carica in cache condomini, unità, quote e anagrafiche degli esercizi (per il riparto).</summary>
    Public Sub CACHE_PerRiparto_DaEsercizi(vEsercizi As CPerCollection, Optional vAncheContabilità As Boolean = False)
        Dim vCondomini As CPerCollection = CaricaCollegati("CCondominio", "Id", vEsercizi, "Id_Condominio")
        Dim vUI As CPerCollection = CACHE_UI_DaCondomini(vCondomini)
        CACHE_Anagrafiche_DaUI(vUI)
        If vAncheContabilità Then CaricaCollegati("CRegistrazioneContabile", "Id_Esercizio", vEsercizi, "Id")
    End Sub

End Class
