Imports System.Globalization

''' <summary>
''' The notices the services server publishes for the customer since DataInizio (avvisi.php); GetVistiFinoA is the date
''' up to which this computer has already shown them.
''' </summary>
Public Class CAvvisiWeb

    Public Const PERCORSO_AVVISI As String = "/servizi/avvisi/avvisi.php"
    Public Const SOTTOGRUPPO_PARAMETRI As String = "AvvisiWeb"

    Public DataInizio As Date
    Public ServerTest As Boolean
    Private mAvvisi As List(Of CAvvisiWeb_Dettaglio)

    ''' <summary>The notices from DataInizio, read from the services server on first use (none when it can't be read).</summary>
    Public ReadOnly Property Avvisi As List(Of CAvvisiWeb_Dettaglio)
        Get
            If mAvvisi Is Nothing Then mAvvisi = ScaricaAvvisi()
            Return mAvvisi
        End Get
    End Property

    Private Function ScaricaAvvisi() As List(Of CAvvisiWeb_Dettaglio)
        Dim lLista As New List(Of CAvvisiWeb_Dettaglio)
        Dim lGestore As CGestoreServizi = MainGestoreServizi()
        Dim lServerTestPrecedente As Boolean = lGestore.ServerTest
        lGestore.ServerTest = ServerTest
        Dim lBase As String = lGestore.GetURLBase(True)
        lGestore.ServerTest = lServerTestPrecedente
        If lBase = "" Then Return lLista

        Dim lTesto As String = WEBClient_OpenURL(lBase & PERCORSO_AVVISI & "?" & WEB_StringaLogin(Nothing) & "&data_inizio=" & DataInizio.ToString("yyyy-MM-dd"), Nothing)
        Dim lRisposta As New CGestoreServizi_ElaboraRisposta
        If lRisposta.LeggiRisposta(lTesto, Nothing, "Avvisi") <> GS_ElaboraRisposta_CodiciErrore.NessunErrore Then Return lLista
        For Each lRiga As String In lRisposta.RighePersonalizzate
            Dim lCampi() As String = lRiga.Split("|"c)
            If lCampi(0) <> "02" OrElse lCampi.Length < 5 Then Continue For
            Dim lAvviso As New CAvvisiWeb_Dettaglio
            lAvviso.Id = lCampi(1)
            Date.TryParseExact(lCampi(2), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, lAvviso.Data)
            lAvviso.Titolo = lCampi(3)
            lAvviso.Testo = lCampi(4)
            If lCampi.Length > 5 Then lAvviso.Link = lCampi(5)
            If lCampi.Length > 6 Then lAvviso.InEvidenza = (lCampi(6) = "1")
            If lAvviso.Data >= DataInizio.Date Then lLista.Add(lAvviso)
        Next
        Return lLista
    End Function

    Private Shared Function GetParametroVistiFinoA() As CParametroSistema
        Return MainInstaller.GetParametroLocale(SOTTOGRUPPO_PARAMETRI, "VistiFinoA", True, False)
    End Function

    ''' <summary>The date up to which the notices were already shown on this computer (MinValue if never).</summary>
    Public Function GetVistiFinoA() As Date
        Dim lParametro As CParametroSistema = GetParametroVistiFinoA()
        If lParametro Is Nothing Then Return Date.MinValue
        Return lParametro.ValoreData
    End Function

    ''' <summary>Records that the notices were shown up to pData.</summary>
    Public Shared Sub SetVistiFinoA(pData As Date)
        Dim lParametro As CParametroSistema = GetParametroVistiFinoA()
        If lParametro Is Nothing Then Exit Sub
        lParametro.ValoreData = pData
        lParametro.Persisti(True, False)
    End Sub

    ''' <summary>
    ''' The highlighted notices as notifications. pSoloPropri leaves out those not addressed to this customer's brand
    ''' (the ones whose link points outside the product site).
    ''' </summary>
    Public Function GetNotificheInEvidenza(pSoloPropri As Boolean) As CPerCollection
        Dim lNotifiche As New CPerCollection(GetType(CNotifica), Nothing, Nothing)
        Dim lSito As String = If(gConfigurazioneVersione.File.URL_SitoProdotto, "")
        For Each lAvviso As CAvvisiWeb_Dettaglio In Avvisi
            If Not lAvviso.InEvidenza Then Continue For
            If pSoloPropri AndAlso lAvviso.Link <> "" AndAlso lSito <> "" AndAlso Not lAvviso.Link.Contains(lSito) Then Continue For
            lNotifiche.AggiungiNuovo(lAvviso.CreaNotifica())
        Next
        Return lNotifiche
    End Function

End Class
