''' <summary>
''' A submission of CLPC models (bonus expenses of the common parts, one per condominium) as one telematic file, sent through the services.
''' </summary>
Public Class CFiscali_Invio_CLPC
    Inherits CFiscali_Invio_Modelli

    Protected Overrides ReadOnly Property CodiceServizio As String = "CS"
    Protected Overrides ReadOnly Property CartellaServizi As String = "fiscali_cs"
    Protected Overrides ReadOnly Property CodiceFornitura As String = "CLP"

    Public Overrides Function GetNomeModello() As String
        Return "Certificazione spese straordinarie (CLPC)"
    End Function

    Public Overrides Function GetEstensioneFile() As String
        Return "cdm"
    End Function

    Public Overloads Function VerificaAbilitazioneFiscale(ByRef pLog As List(Of CMessaggio), ByVal pGruppoLog As String) As eFiscali_RisultatoVerificaDati
        Return VerificaAbilitazioneFiscale(pLog, pGruppoLog, False, True, False, False)
    End Function
End Class
