''' <summary>
''' Una cartella del sito condominiale in cui pubblicare documenti o notizie: identificativo sul
''' sito, nome e tipo.
''' </summary>
Public Class CGecoonline_Cartella
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Cartella del sito"
        ' Id_Web holds the site's identifier as text; a placeholder folder built by GetCartellaWeb
        ' leaves it empty.
        ElencoCampi.CreaEAggiungiCampo("Id_Web", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Nome", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "").CampoDescrittivo = True
        ' Tipo and Default store enum values as integers, and the properties below cast them back,
        ' so an integer with no matching enum member reads back unchanged.
        ElencoCampi.CreaEAggiungiCampo("Tipo", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Default", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
    End Sub

    Public Property IdCartellaWeb As String
        Get
            Return getCampo("Id_Web").AsString
        End Get
        Set(value As String)
            getCampo("Id_Web").AsString = value
        End Set
    End Property

    Public Property Nome As String
        Get
            Return getCampo("Nome").AsString
        End Get
        Set(value As String)
            getCampo("Nome").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' ScaricaElencoCartelle sets this from the JSON "tipo" value: "notizia" gives Notizia, and any
    ''' other value gives Allegati.
    ''' </summary>
    Public Property Tipo As eGecoonline_TipoCartella
        Get
            Return CType(getCampo("Tipo").AsInteger, eGecoonline_TipoCartella)
        End Get
        Set(value As eGecoonline_TipoCartella)
            getCampo("Tipo").AsInteger = CInt(value)
        End Set
    End Property

    ''' <summary>
    ''' GetCartellaWeb returns the first folder whose value equals the requested default, unless
    ''' NonDefinita is requested.
    ''' </summary>
    Public Property CartellaDefault As eGecoonline_CartelleDefault
        Get
            Return CType(getCampo("Default").AsInteger, eGecoonline_CartelleDefault)
        End Get
        Set(value As eGecoonline_CartelleDefault)
            getCampo("Default").AsInteger = CInt(value)
        End Set
    End Property

    ''' <summary>
    ''' The folder's short description is its Nome alone.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Nome
    End Function

End Class
