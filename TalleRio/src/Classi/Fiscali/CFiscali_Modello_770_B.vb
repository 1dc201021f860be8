''' <summary>
''' Record B of a 770: the record B of the CU with the record D of the ST frame.
''' </summary>
Public Class CFiscali_Modello_770_B
    Inherits CFiscali_Modello_CU_B

    Public Property LinkD As CFiscali_Modello_770_D

    ''' <summary>
    ''' Merges pST into pPrecedente (same tax code, month, year and date).
    ''' </summary>
    Public Sub AccorpaST(ByVal pST As CFiscali_Modello_770_ST, ByVal pPrecedente As CFiscali_Modello_770_ST)
        pPrecedente.Ritenuta += pST.Ritenuta
        pPrecedente.ImportoVersato += pST.ImportoVersato
        pPrecedente.Interessi += pST.Interessi
        pPrecedente.VersamentoInEccesso += pST.VersamentoInEccesso
        pPrecedente.Ravvedimento = pPrecedente.Ravvedimento OrElse pST.Ravvedimento
    End Sub
End Class
