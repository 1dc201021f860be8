''' <summary>
''' Come raggruppare in PDF gli avvisi PagoPA scaricati.
''' </summary>
Public Enum eRaggruppamentoPDFBollettinoPagoPA
    Nessuno = 0
    PerNominativo = 1
End Enum
