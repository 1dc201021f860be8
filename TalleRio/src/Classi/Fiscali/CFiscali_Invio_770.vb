''' <summary>
''' A submission of 770 models (one per condominium) as one telematic file, sent through the services.
''' </summary>
Public Class CFiscali_Invio_770
    Inherits CFiscali_Invio_Modelli

    Protected Overrides ReadOnly Property CodiceServizio As String = "770"
    Protected Overrides ReadOnly Property CartellaServizi As String = "fiscali_cu"
    Protected Overrides ReadOnly Property CodiceFornitura As String = "77S"

    Public Overrides Function GetNomeModello() As String
        Return "Modello 770"
    End Function

    Public Overrides Function GetEstensioneFile() As String
        Return "770"
    End Function
End Class
