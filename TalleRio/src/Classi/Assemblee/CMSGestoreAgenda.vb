''' <summary>
''' Il gestore dell'agenda (MainAgenda): i tipi di scadenza del catalogo "TipiAgenda", le loro
''' impostazioni predefinite, le impostazioni dell'utente e il timer che cerca i promemoria scaduti
''' e ne mostra il numero sull'etichetta della finestra principale.
''' </summary>
Public Class CMSGestoreAgenda

    Public Const NOME_CATALOGO_TIPI As String = "TipiAgenda"

    ''' <summary>I tipi di scadenza (Valore del catalogo "TipiAgenda").</summary>
    Public Enum eTipoAgenda As Integer
        eTA_Generico = 0
        eTA_Assicurazioni = 1
        eTA_SchedaLavoro_Incarico = 2
        eTA_Esercizi = 3
        eTA_Assemblea = 4
        eTA_GruppoRate_Scadenza = 5
        eTA_Durc = 6
        eTA_Visura = 7
        eTA_RegistroSolleciti = 8
        eTA_Ascensori_Contratto = 9
        eTA_Ascensori_Revisione = 10
        eTA_PagamentoFattura = 11
        eTA_CPI = 12
        eTA_Spurghi = 13
        eTA_AllegatoNonConformita = 14
        eTA_VerificaMessaTerra2 = 15
        eTA_VerificaMessaTerra5 = 16
    End Enum

    ''' <summary>I tipi di scadenza pubblicabili sul sito, per il loro significato.</summary>
    Public Enum TipiAgenda As Integer
        AltraScadenza = 0
        ChiusuraAnno = 3
        RiunioneCondominiale = 4
        RateoScaduto = 5
        InadempienzaPagamenti = 8
        PagamentoFornitore = 11
        RaccomandataInviata = 17
    End Enum

    Private fImpostazioniUtente As CAgenda_ImpostazioniUtente
    Private fEtichettaPromemoria As Object
    Private WithEvents fTimer As Timer

    ''' <summary>Il tipo di scadenza del catalogo "TipiAgenda" con il valore pTipo (Nothing se manca).</summary>
    Public Function GetCatalogoTipo(ByVal pTipo As eTipoAgenda) As CCatalogo
        Return MainDB.TrovaCollezioneGlobale(NOME_CATALOGO_TIPI).TrovaIlPrimoDalValoreDelCampo("Valore", CStr(CInt(pTipo)))
    End Function

    ''' <summary>
    ''' Salva le scadenze in agenda dell'elemento pElemento (quelle che restituisce il suo
    ''' AggiornaInAgenda), da chiamare dopo averlo salvato. srOk anche se non ne ha.
    ''' </summary>
    Public Function AggiornaAgendaDi(ByVal pElemento As CPerElement, Optional ByVal pSender As Object = Nothing) As SqlRisultato
        If pElemento Is Nothing OrElse pElemento.Id = 0 Then Return SqlRisultato.srOk
        Dim vScadenze As CPerCollection = pElemento.AggiornaInAgenda(pSender)
        If vScadenze Is Nothing OrElse vScadenze.Count = 0 Then Return SqlRisultato.srOk
        Return vScadenze.Persisti(True)
    End Function

    ''' <summary>Le impostazioni predefinite salvate per il tipo pTipo (Nothing se non ce ne sono).</summary>
    Public Function DefaultPromemoriaDaTipo(ByVal pTipo As CCatalogo) As CAgenda_DefaultTipo
        If Not Assigned(pTipo) OrElse pTipo.Id = 0 Then Return Nothing
        Dim vTab As DataTable = MainDB.CaricaTabella("SELECT Id FROM AgendaDefaultTipi WHERE Id_Tipo = @p0", pTipo.Id)
        If vTab.Rows.Count = 0 Then Return Nothing
        Return MainDB.CreaECaricaElemento(GetType(CAgenda_DefaultTipo), CInt(vTab.Rows(0)(0)))
    End Function

    ''' <summary>
    ''' Mostra le impostazioni predefinite di tutti i tipi di scadenza, dopo aver creato quelle dei
    ''' tipi che non ne hanno ancora.
    ''' </summary>
    Public Function DefaultPromemoria_MostraLista(ByVal pScelta As Boolean, ByVal pFormChiamante As Form, ByVal pControlloChiamante As Object, ByVal pModale As Boolean) As Object
        For Each vTipo As CCatalogo In MainDB.TrovaCollezioneGlobale(NOME_CATALOGO_TIPI)
            If DefaultPromemoriaDaTipo(vTipo) Is Nothing Then
                Dim vDef As New CAgenda_DefaultTipo
                vDef.LinkTipo = vTipo
                vDef.Persisti(True, True)
            End If
        Next

        Dim vColl As New CPerCollection(True, pFormChiamante, MainDB)
        vColl.CaricaElementi(GetType(CAgenda_DefaultTipo), "Impostazioni delle scadenze", True)
        Return MainController.CreaForm(vColl, pFormChiamante, pControlloChiamante, MainController.MainForm, Nothing, pFormChiamante, Nothing, pScelta, pModale)
    End Function

    Public ReadOnly Property ImpostazioniUtente As CAgenda_ImpostazioniUtente
        Get
            If fImpostazioniUtente Is Nothing Then
                fImpostazioniUtente = New CAgenda_ImpostazioniUtente
                fImpostazioniUtente.Carica(TipoCaricamentoFigli.Immediato, Nothing, Nothing, False)
            End If
            Return fImpostazioniUtente
        End Get
    End Property

    ''' <summary>Collega il timer dei promemoria all'etichetta che ne mostra il numero.</summary>
    Public Sub InizializzaTimerPromemoria(ByVal pEtichetta As Object)
        fEtichettaPromemoria = pEtichetta
        If fTimer Is Nothing Then fTimer = New Timer
    End Sub

    ''' <summary>Applica al timer le impostazioni dell'utente e aggiorna subito l'etichetta.</summary>
    Public Sub ApplicaImpostazioniPromemoriaTimer()
        If fTimer Is Nothing Then fTimer = New Timer
        Dim vMinuti As Integer = ImpostazioniUtente.IntervalloMinuti
        If vMinuti <= 0 Then vMinuti = CAgenda_ImpostazioniUtente.INTERVALLO_MINUTI_PREDEFINITO
        fTimer.Enabled = False
        fTimer.Interval = vMinuti * 60000
        If ImpostazioniUtente.PromemoriaAttivo Then
            AggiornaEtichettaPromemoria()
            fTimer.Enabled = True
        Else
            ImpostaTestoEtichetta("")
        End If
    End Sub

    Private Sub fTimer_Tick(sender As Object, e As EventArgs) Handles fTimer.Tick
        AggiornaEtichettaPromemoria()
    End Sub

    ''' <summary>Le scadenze non completate il cui promemoria è scaduto alla data pData.</summary>
    Public Function GetPromemoriaScaduti(ByVal pData As Date) As CPerCollection
        Dim vColl As New CPerCollection(GetType(CMSAgenda_Elemento), Nothing, MainDB)
        Dim vTab As DataTable = MainDB.CaricaTabella("SELECT * FROM AgendaElementi WHERE Completato = @p0 AND Data_Promemoria IS NOT NULL AND Data_Promemoria <= @p1 ORDER BY Data_Inizio", "N", pData.Date)
        vColl.CaricaDaTabella(vTab, GetType(CMSAgenda_Elemento))
        Return vColl
    End Function

    ''' <summary>Conta i promemoria scaduti oggi e ne scrive il numero sull'etichetta; restituisce il numero.</summary>
    Public Function AggiornaEtichettaPromemoria() As Integer
        Dim vNumero As Integer
        Try
            vNumero = GetPromemoriaScaduti(Today).Count
        Catch ex As Exception
            vNumero = 0
        End Try
        If vNumero > 0 Then
            ImpostaTestoEtichetta(Txt_SingolarePlurale(vNumero, "promemoria scaduto", "promemoria scaduti", "", True))
        Else
            ImpostaTestoEtichetta("")
        End If
        Return vNumero
    End Function

    Private Sub ImpostaTestoEtichetta(ByVal pTesto As String)
        If fEtichettaPromemoria Is Nothing Then Exit Sub
        fEtichettaPromemoria.Text = pTesto
        fEtichettaPromemoria.Visible = (pTesto <> "")
    End Sub

    ''' <summary>Apre l'agenda con i promemoria scaduti, o avvisa che non ce ne sono.</summary>
    Public Sub CercaPromemoriaScaduti()
        If AggiornaEtichettaPromemoria() = 0 Then
            MSMsgBox("Nessun promemoria scaduto.", Nothing, vbInformation)
            Exit Sub
        End If
        Dim vAgenda As New CMSAgenda
        vAgenda.SoloPromemoriaScaduti = True
        vAgenda.DataInizio = Date.MinValue
        vAgenda.RichiamaModifica(Nothing, Nothing)
    End Sub
End Class
