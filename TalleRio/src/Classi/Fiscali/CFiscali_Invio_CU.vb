''' <summary>
''' A submission of CU models (one per condominium) as one telematic file, sent through the services.
''' </summary>
Public Class CFiscali_Invio_CU
    Inherits CFiscali_Invio_Modelli

    Protected Overrides ReadOnly Property CodiceServizio As String = "CU"
    Protected Overrides ReadOnly Property CartellaServizi As String = "fiscali_cu"
    Protected Overrides ReadOnly Property CodiceFornitura As String = "CUR"

    Public Overrides Function GetNomeModello() As String
        Return "Certificazione Unica"
    End Function

    Public Overrides Function GetEstensioneFile() As String
        Return "cur"
    End Function
End Class
