''' <summary>
''' Modello (senza tabella) dell'elenco delle unità immobiliari: i criteri scelti (condomini, scale,
''' nominativi, solo unità attive, anche i nominativi storici) e le righe risultanti (Dettagli, una
''' CUnitàImmobiliari_Dettaglio per unità). Non è l'unità immobiliare (CUnitàImmobiliare), ma l'elenco
''' di unità che si apre in frmUnitàImmobiliari.
''' </summary>
Public Class CUnitàImmobiliari
    Inherits CVirtualElement

    Private ReadOnly fCondomini As New CPerCollection(GetType(CCondominio))
    Private ReadOnly fScale As New CPerCollection(GetType(CScala))
    Private ReadOnly fNominativi As New CPerCollection(GetType(CAnagrafica))
    Private fDettagli As CPerDetails
    Private fDettagliCaricati As Boolean

    Public Sub New()
        MyBase.New()
        NomeTabella = ""
        DescrizioneTabella = "Elenco delle unità immobiliari"
        NomeSingolo = "Unità immobiliari"

        ElencoCampi.CreaEAggiungiCampo("Attivi", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Nominativi_Anche_In_Storico", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
    End Sub

    ''' <summary>
    ''' I condomini dell'elenco (in pratica uno); un condominio nuovo (Id 0) vale "nessun condominio".
    ''' </summary>
    Public ReadOnly Property Condomini As CPerCollection
        Get
            Return fCondomini
        End Get
    End Property

    ''' <summary>
    ''' Le scale a cui restringere l'elenco (nessuna = tutte).
    ''' </summary>
    Public ReadOnly Property Scale As CPerCollection
        Get
            Return fScale
        End Get
    End Property

    ''' <summary>
    ''' Le persone di cui mostrare le unità (nessuna = tutte le unità).
    ''' </summary>
    Public ReadOnly Property Nominativi As CPerCollection
        Get
            Return fNominativi
        End Get
    End Property

    Public Property SoloAttivi As Boolean
        Get
            Return getCampo("Attivi").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Attivi").AsBoolean = value
        End Set
    End Property

    Public Property NominativiAncheInStorico As Boolean
        Get
            Return getCampo("Nominativi_Anche_In_Storico").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Nominativi_Anche_In_Storico").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Il condominio dell'elenco: il primo condominio salvato fra i Condomini, Nothing se non c'è.
    ''' </summary>
    Public Function GetCondominio() As CCondominio
        For Each vCond As CCondominio In fCondomini
            If AssignedAndSet(vCond) Then Return vCond
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' La persona dell'elenco: il primo dei Nominativi, Nothing se non c'è.
    ''' </summary>
    Public Function GetNominativo() As CAnagrafica
        For Each vAna As CAnagrafica In fNominativi
            If AssignedAndSet(vAna) Then Return vAna
        Next
        Return Nothing
    End Function

    Private Function ListaId(ByVal pColl As CPerCollection) As String
        Dim vIds As New List(Of String)
        For Each vEl As CPerElement In pColl
            If AssignedAndSet(vEl) Then vIds.Add(CStr(vEl.Id))
        Next
        Return String.Join(", ", vIds)
    End Function

    ''' <summary>
    ''' Le unità immobiliari che rispondono ai criteri: dei condomini e delle scale scelti, legate ai
    ''' nominativi scelti (con pUsaFiltriElenco, anche solo attive e con i legami attuali se così
    ''' indicato nell'elenco). Senza condominio né nominativi l'elenco è vuoto.
    ''' </summary>
    Public Function UnitàImmobiliari(Optional ByVal pUsaFiltroAttive As Boolean = True, Optional ByVal pUsaFiltroNominativi As Boolean = True) As CPerCollection
        Dim vColl As New CPerCollection(GetType(CUnitàImmobiliare), Me, MainDB)
        Dim vCondomini As String = ListaId(fCondomini)
        Dim vScale As String = ListaId(fScale)
        Dim vNominativi As String = ListaId(fNominativi)
        Dim vSubQuery As String

        If vCondomini = "" AndAlso (vNominativi = "" OrElse Not pUsaFiltroNominativi) Then Return vColl

        vColl.LimitaRecordRisultati = False
        vColl.ListaCondizioni.AggiungiFiltro("Scale", "Id", " = ", "UnitaImmobiliari.Id_Scala")
        vColl.ListaCondizioni.AggiungiFiltro("Edifici", "Id", " = ", "Scale.Id_Edificio")
        If vCondomini <> "" Then
            vColl.ListaCondizioni.AggiungiFiltro("Edifici", "Id_Condominio", " In ", "(" & vCondomini & ")")
        End If
        If vScale <> "" Then
            vColl.ListaCondizioni.AggiungiFiltro("", "Id_Scala", " In ", "(" & vScale & ")")
        End If
        If pUsaFiltroNominativi AndAlso vNominativi <> "" Then
            vSubQuery = "(Select PonteQuoteUI.Id_UI From PonteQuoteUI Where PonteQuoteUI.Id_Anagrafica In (" & vNominativi & ")"
            If Not NominativiAncheInStorico Then vSubQuery &= " And PonteQuoteUI.Data_Fine is null"
            vSubQuery &= ")"
            vColl.ListaCondizioni.AggiungiFiltro("", "Id", " In ", vSubQuery)
        End If
        If pUsaFiltroAttive AndAlso SoloAttivi Then
            vColl.ListaCondizioni.AggiungiFiltro("", "Attivo", " = ", "'S'")
        End If
        vColl.ListaOrdinamenti.Add("Edifici.Posizione")
        vColl.ListaOrdinamenti.Add("Scale.Posizione")
        vColl.ListaOrdinamenti.Add("UnitaImmobiliari.Posizione")
        vColl.Carica()
        Return vColl
    End Function

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        fDettagli = DirectCast(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CUnitàImmobiliari_Dettaglio), New CPerListaJoins, "Dettagli", False)
        fDettagli.AutoCaricamento = False
    End Sub

    ''' <summary>
    ''' Le righe dell'elenco, una per unità; con pRicarica vengono ricostruite dai criteri, ordinate per
    ''' posizione (edificio, scala, unità) o, con eTO_UI, con le pertinenze subito dopo la loro unità
    ''' principale.
    ''' </summary>
    Public Function GetDettagli(ByVal pRicarica As Boolean, Optional ByVal pTipoOrdinamento As eTipoOrdinamento = eTipoOrdinamento.eTO_Posizione) As CPerDetails
        Dim vUnità As CPerCollection
        Dim vOrdinate As New List(Of CUnitàImmobiliare)

        ElencoDettagli.CaricaDalNome(fDettagli, "Dettagli")
        If pRicarica OrElse Not fDettagliCaricati Then
            vUnità = UnitàImmobiliari(True, True)
            If pTipoOrdinamento = eTipoOrdinamento.eTO_UI Then
                For Each vUI As CUnitàImmobiliare In vUnità
                    If Not AssignedAndSet(vUI.LinkUIPrincipale) OrElse vUnità.TrovaConId(vUI.LinkUIPrincipale.Id) Is Nothing Then
                        vOrdinate.Add(vUI)
                        For Each vPert As CUnitàImmobiliare In vUnità
                            If AssignedAndSet(vPert.LinkUIPrincipale) AndAlso vPert.LinkUIPrincipale.Id = vUI.Id Then vOrdinate.Add(vPert)
                        Next
                    End If
                Next
            Else
                For Each vUI As CUnitàImmobiliare In vUnità
                    vOrdinate.Add(vUI)
                Next
            End If

            fDettagli.Clear()
            For Each vUI As CUnitàImmobiliare In vOrdinate
                Dim vRiga As CUnitàImmobiliari_Dettaglio = fDettagli.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
                vRiga.LinkUI = vUI
            Next
            fDettagli.ForzaStatoDopoCaricamentoManuale()
            fDettagliCaricati = True
        End If
        Return fDettagli
    End Function

    Public ReadOnly Property Dettagli As CPerDetails
        Get
            Return GetDettagli(False)
        End Get
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vCond As CCondominio = GetCondominio()
        Dim vAna As CAnagrafica = GetNominativo()
        Dim vRet As String = "Unità immobiliari"
        If vCond IsNot Nothing Then vRet = Txt_ConcatenaStringa(vRet, vCond.CreaDescrizioneBreve, " - ")
        If vAna IsNot Nothing Then vRet = Txt_ConcatenaStringa(vRet, vAna.CreaDescrizioneBreve, " - ")
        Return vRet
    End Function

End Class
