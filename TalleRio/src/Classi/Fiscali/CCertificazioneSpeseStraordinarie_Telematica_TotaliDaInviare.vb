''' <summary>
''' The counts of a bonus-expense telematic file (interventions, units, fiscal codes,
''' communications, particular situations) and the cost of the service for them.
''' </summary>
Public Class CCertificazioneSpeseStraordinarie_Telematica_TotaliDaInviare
    Public Property TotaleInterventi As Integer
    Public Property TotaleUI_Coinvolte As Integer
    Public Property TotaleUI_AbitativeENon As Integer
    Public Property TotaleCF As Integer
    Public Property TotaleComunicazioni As Integer
    Public Property TotaleSituazioniParticolari As Integer
    Public Property Costo As Decimal

    ''' <summary>
    ''' The cost of the service: a fixed part per condominium plus a part per communication; with
    ''' pSoloGenerazione only the file is made (no sending). Prices are program parameters
    ''' (group CLPC).
    ''' </summary>
    Public Shared Function CalcolaCosto(ByVal pComunicazioni As Integer, ByVal pSoloGenerazione As Boolean) As Decimal
        If pComunicazioni <= 0 Then Return 0
        Dim lFisso As Decimal = CDec(GetParametroProgramma("CLPC", "CostoFissoCondominio").ValoreNumerico)
        Dim lUnitario As Decimal
        If pSoloGenerazione Then
            lUnitario = CDec(GetParametroProgramma("CLPC", "CostoComunicazioneGenerazione").ValoreNumerico)
        Else
            lUnitario = CDec(GetParametroProgramma("CLPC", "CostoComunicazioneInvio").ValoreNumerico)
        End If
        Return lFisso + lUnitario * pComunicazioni
    End Function
End Class
