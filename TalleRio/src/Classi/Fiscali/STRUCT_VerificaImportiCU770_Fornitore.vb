''' <summary>
''' The withholding of one supplier in the CU totals of a condominium (row "03").
''' </summary>
Public Structure STRUCT_VerificaImportiCU770_Fornitore
    Public Condominio As STRUCT_VerificaImportiCU770_Condominio
    Public CF As String
    Public ImportoRitenuteOperate As Decimal
End Structure
