''' <summary>
''' The CU amounts of one payee invoice (gross, not subject, taxable, withholding), as the CU
''' lists them: a normal invoice is taxable less what is not subject; a "minimi" invoice of an
''' Italian payee is all not subject, a foreign payee's all not subject by agreement. The
''' contribution of a professional fund is not part of the compensation.
''' </summary>
Public Class CEntratel_CU_DatiContabiliPercipiente
    Public Property Lordo As Decimal
    Public Property ImportoNonSoggettoRA As Decimal
    Public Property ImportoNonSoggettoRAPerConvenzione As Decimal
    Public Property Imponibile As Decimal
    Public Property ImportoRA As Decimal

    ''' <summary>
    ''' pQuota is the part of the invoice paid (1 = all); amounts are rounded to pDecimali.
    ''' </summary>
    Public Sub Inizializza(ByVal pTipo As eTipoDettaglioRitenutaOperata, ByVal pRitenutaAcconto As Decimal, ByVal pImponibile As Decimal,
                           ByVal pNonImponibile As Decimal, ByVal pRitenutaPrevidenziale As Decimal, ByVal pCassaProfessionale As Boolean,
                           ByVal pQuota As Decimal, ByVal pDecimali As Integer, ByVal pItaliano As Boolean)
        Dim lCompenso As Decimal = pImponibile
        If Not pCassaProfessionale Then lCompenso += pRitenutaPrevidenziale
        Dim lLordo As Decimal = lCompenso + pNonImponibile

        Lordo = Math.Round(lLordo * pQuota, pDecimali, MidpointRounding.AwayFromZero)
        ImportoNonSoggettoRA = 0
        ImportoNonSoggettoRAPerConvenzione = 0
        ImportoRA = 0
        If Not pItaliano Then
            ImportoNonSoggettoRAPerConvenzione = Lordo
        ElseIf pTipo = eTipoDettaglioRitenutaOperata.eMinimo Then
            ImportoNonSoggettoRA = Lordo
        Else
            ImportoNonSoggettoRA = Math.Round(pNonImponibile * pQuota, pDecimali, MidpointRounding.AwayFromZero)
            ImportoRA = Math.Round(pRitenutaAcconto * pQuota, pDecimali, MidpointRounding.AwayFromZero)
        End If
        Imponibile = Lordo - ImportoNonSoggettoRA - ImportoNonSoggettoRAPerConvenzione
    End Sub
End Class
