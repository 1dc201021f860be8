''' <summary>
''' Holds the settings that vary by brand (names, web addresses, colour, attachment folder, PagoPA
''' flag) and derives from them which features the interface shows. CFileConfigurazioneVersione
''' carries the raw values and maps the update address to one on this machine when
''' ServerSuQuestaMacchina lists it. CConfigurazioneVersione adds the icons and answers visibility
''' questions by combining the brand in File.Versione with whether the service or condominium-site
''' addresses are filled in.
''' </summary>
Public Class CFileConfigurazioneVersione
    Public Versione As eBrand
    Public Nome As String
    Public URL_SitoProdotto As String
    Public URL_Facebook As String
    Public URL_YouTube As String
    Public URL_Servizi As String
    Public URL_Privacy As String
    Public URL_SitoOnlineCondominio As String
    Public URL_PannelloUtente As String
    Public URL_Ticket As String
    Public URL_Aggiornamenti As String
    Public URL_Durc As String
    Public EmailDurc As String
    Public NomeLauncher As String
    Public NomeHub As String
    Public SDI_EFATT As String
    Public AbilitaPagoPA As Boolean = False
    Public ColoreBackground As String
    Public NomeCartellaAllegati As String
    ''' <summary>Server names the code writes (e.g. URL_Aggiornamenti) → the address on this machine that answers for them.</summary>
    Public ServerSuQuestaMacchina As Dictionary(Of String, String)

    ''' <summary>URL_Aggiornamenti, or the address on this machine that ServerSuQuestaMacchina gives for it.</summary>
    Public Function URL_AggiornamentiSuQuestaMacchina() As String
        Dim lIndirizzo As String = Nothing
        If URL_Aggiornamenti IsNot Nothing AndAlso ServerSuQuestaMacchina IsNot Nothing AndAlso ServerSuQuestaMacchina.TryGetValue(URL_Aggiornamenti.Trim.TrimEnd("/"c), lIndirizzo) Then Return lIndirizzo
        Return URL_Aggiornamenti
    End Function
End Class

Public Class CConfigurazioneVersione
    Public Logo16 As Icon
    Public Logo32 As Icon
    Public Logo48 As Icon
    Public File As New CFileConfigurazioneVersione

    Public Function IsVersioneNoBrand() As Boolean
        Return (File.Versione = eBrand.Nessuno)
    End Function

    Function EsisteCRMServizi() As Boolean
        ' In Visual Basic a Nothing string equals "", so an unset address counts as no service.
        Return (File.URL_Servizi <> "")
    End Function

    Function IsOggettoGenericoVisibile() As Boolean
        ' True only for the unbranded version or GeCoMAX.
        Return IsVersioneNoBrand() OrElse File.Versione = eBrand.GeCoMAX
    End Function

    Function IsBackupOnlineVisibile() As Boolean
        ' Backup, birthdays and MRDoc share this rule: generic-object brand plus a service
        ' address.
        Return IsOggettoGenericoVisibile() AndAlso EsisteCRMServizi()
    End Function
    Function IsCompleanniVisibile() As Boolean
        Return IsOggettoGenericoVisibile() AndAlso EsisteCRMServizi()
    End Function
    Function IsMRDocVisibile() As Boolean
        Return IsOggettoGenericoVisibile() AndAlso EsisteCRMServizi()
    End Function
    Function IsPrivacyVisibile() As Boolean
        Return True
    End Function
    Function IsEFattVisibile() As Boolean
        Return True
    End Function
    Function IsLavoriSinistriVisibile() As Boolean
        Return True
    End Function
    Function IsSitoCondominialeVisibile() As Boolean
        ' Other brands still get the site when they configure its address.
        Return IsOggettoGenericoVisibile() OrElse File.URL_SitoOnlineCondominio <> ""
    End Function
    Function IsPostalizzazioneMDVisibile() As Boolean
        ' The licence check runs only when the service is usable, because AndAlso stops at the
        ' first False.
        Return FunzioniEStampeBralaTix.MainPostalizzazione().IsServizioMultidialogoUsabile() AndAlso FunzioniEStampeBralaTix.MainPostalizzazione().EsistonoLicenzeForniteDa(FunzioniEStampeBralaTix.MainPostalizzazione().GetCatalogoFornitoreServizioMD())
    End Function
End Class
