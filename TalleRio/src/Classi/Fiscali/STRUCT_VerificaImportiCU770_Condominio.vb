''' <summary>
''' The CU totals of a condominium as the service reports them (row "02"), with the withholding
''' per supplier (rows "03") in Dettagli.
''' </summary>
Public Structure STRUCT_VerificaImportiCU770_Condominio
    Public CF As String
    Public Nome As String
    Public Anno As Integer
    Public ImportoRitenuteOperate As Decimal
    Public ImportoImponibile As Decimal
    Public ImportoLordo As Decimal
    Public ImportoNonSoggetto As Decimal
    Public ImportoNonSoggettoConvenzione As Decimal
    Public DataAggiornamento As Date
    Public Dettagli As List(Of STRUCT_VerificaImportiCU770_Fornitore)
End Structure
