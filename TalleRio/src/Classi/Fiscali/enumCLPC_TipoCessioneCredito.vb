''' <summary>
''' How the credit of a bonus-expense line was used: not set (Nessuno, same value as
''' eCLPC_FlagCessioneSconto.Non_Definito), transferred (CES) or taken as invoice discount (SCO).
''' </summary>
Public Enum enumCLPC_TipoCessioneCredito
    Nessuno = -1
    Cessione = 1
    Sconto = 2
End Enum
