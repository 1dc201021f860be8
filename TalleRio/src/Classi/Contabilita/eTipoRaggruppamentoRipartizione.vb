' How the lines of an allocation (CRipartizioni) are grouped.
Public Enum eTipoRaggruppamentoRipartizione
    eTRR_Normale = 0
    eTRR_PerQuotaPersona = 1
    eTRR_PerAnagrafica = 2
    eTRR_TotalePerAnagrafica = 3
    eTRR_TotalePerAnagraficaUI = 4
    eTRR_PerTabellaMillesimale = 5
End Enum
