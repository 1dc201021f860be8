''' <summary>
''' Updates of the program: whether to look for them, when the update site was last checked and the newest version
''' it offers (first line of ultima_versione.txt in the versions folder of URL_Aggiornamenti). Kept as a set of
''' parameters and edited with the generic editor.
''' </summary>
Public Class CServicePack
    Inherits CSetDiParametri

    Public Const NOME_FILE_VERSIONE As String = "ultima_versione.txt"

    Public Sub New()
        MyBase.New()
        ElencoCampi.CreaEAggiungiCampo("Ricerca_Aggiornamenti", PerFieldType.ftBoolean, 1, False, True)
        ElencoCampi.CreaEAggiungiCampo("Data_Ultimo_Controllo", PerFieldType.ftDateTime, 0, False, True)
        ElencoCampi.CreaEAggiungiCampo("Versione_Piu_Recente_Su_Sito", PerFieldType.ftString, 50, False, True)
        RicercaAggiornamenti = True
    End Sub

    ''' <summary>Whether the update site is checked at start-up (once a day).</summary>
    Public Property RicercaAggiornamenti As Boolean
        Get
            Return getCampo("Ricerca_Aggiornamenti").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Ricerca_Aggiornamenti").AsBoolean = value
        End Set
    End Property

    Public Property DataUltimoControllo As Date
        Get
            Return getCampo("Data_Ultimo_Controllo").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Ultimo_Controllo").AsDateTime = value
        End Set
    End Property

    ''' <summary>The newest version read on the update site (Nothing before the first reading).</summary>
    Public ReadOnly Property VersionePiùRecenteSuSito As Version
        Get
            Dim lVersione As Version = Nothing
            Version.TryParse(getCampo("Versione_Piu_Recente_Su_Sito").AsString, lVersione)
            Return lVersione
        End Get
    End Property

    ''' <summary>
    ''' Address of the versions folder: URL_Aggiornamenti (or the address on this machine ServerSuQuestaMacchina gives
    ''' for it) as it is when it has its scheme, otherwise over https.
    ''' </summary>
    Public Function GetURLVersioni() As String
        Dim lUrl As String = If(gConfigurazioneVersione.File.URL_AggiornamentiSuQuestaMacchina, "").Trim.TrimEnd("/"c)
        If lUrl = "" Then Return ""
        If lUrl.Contains("://") Then Return lUrl & "/versioni"
        Return MainInstaller.Applicazione_GetURLAggiornamenti(True)
    End Function

    ''' <summary>
    ''' Reads the newest version offered by the update site; with pRegistraControllo today becomes the date of the last
    ''' check and the set is saved. False when the site can't be read or gives no version.
    ''' </summary>
    Public Function LeggiVersioneSuSito(pRegistraControllo As Boolean) As Boolean
        Dim lUrl As String = GetURLVersioni()
        If lUrl = "" Then Return False
        Dim lTesto As String = WEBClient_OpenURL(lUrl & "/" & NOME_FILE_VERSIONE, Nothing, "Verifica aggiornamenti")
        Dim lRiga As String = If(lTesto, "").Replace(vbCr, "").Split(CChar(vbLf))(0).Trim
        Dim lVersione As Version = Nothing
        If Not Version.TryParse(lRiga, lVersione) Then Return False
        getCampo("Versione_Piu_Recente_Su_Sito").AsString = lVersione.ToString
        If pRegistraControllo Then
            DataUltimoControllo = Today
            Persisti(True, False)
        End If
        Return True
    End Function

    ''' <summary>True when pVersioneSito is newer than pVersioneAttuale.</summary>
    Public Function AggiornamentoNecessario(pVersioneAttuale As Version, pVersioneSito As Version) As Boolean
        If pVersioneAttuale Is Nothing OrElse pVersioneSito Is Nothing Then Return False
        Return IsVersioneArispettoAVersioneB(pVersioneSito.ToString, pVersioneAttuale.ToString) = StatoVersioneApplicazione.Avanzata
    End Function

    ''' <summary>Key of the set in the parameters.</summary>
    Public Overrides Function GetValoreChiave() As String
        Return "ServicePack"
    End Function

End Class
