''' <summary>
''' A submission of CIR communications (credit transfer / invoice discount options) as one telematic file, sent through the services.
''' </summary>
Public Class CFiscali_Invio_CIR
    Inherits CFiscali_Invio_Modelli

    Protected Overrides ReadOnly Property CodiceServizio As String = "CIR"
    Protected Overrides ReadOnly Property CartellaServizi As String = "fiscali_cir"
    Protected Overrides ReadOnly Property CodiceFornitura As String = "CIR"

    Public Overrides Function GetNomeModello() As String
        Return "Comunicazione opzioni CIR"
    End Function

    Public Overrides Function GetEstensioneFile() As String
        Return "cir"
    End Function

    ''' <summary>Raises the result of the submission (see FunzioniEStampeBralaTix).</summary>
    Public Sub FISCALI_AggiornaRisultatoVerificaDati(ByRef pRisultatoAttuale As eFiscali_RisultatoVerificaDati, ByVal pRisultatoDaAssegnare As eFiscali_RisultatoVerificaDati)
        FunzioniEStampeBralaTix.FISCALI_AggiornaRisultatoVerificaDati(pRisultatoAttuale, pRisultatoDaAssegnare)
    End Sub

    Public Overloads Sub ElaboraDati()
        ElaboraDati(True, False)
    End Sub

    Public Overloads Function VerificaAbilitazioneFiscale(ByRef pLog As List(Of CMessaggio), ByVal pGruppoLog As String, ByVal pVerificaInvio As Boolean, ByVal pVerificaContratto As Boolean) As eFiscali_RisultatoVerificaDati
        Return VerificaAbilitazioneFiscale(pLog, pGruppoLog, pVerificaInvio, pVerificaContratto, False, False)
    End Function
End Class
