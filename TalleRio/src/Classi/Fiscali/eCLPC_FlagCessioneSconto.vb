' Credit transfer / invoice discount flag of a bonus-expense certification line (CLPC file).
' Non_Definito means not yet set; eCLPC_FCS_nessun_ordinamento is no flag, only a sort marker.
Public Enum eCLPC_FlagCessioneSconto
    Non_Definito = -1
    Non_Cedibile_O_Applicabile = 0
    Non_Ceduto_Non_Scontato = 1
    Ceduto_A_Diversi_Dai_Fornitori = 2
    Sconto_O_Ceduto_A_Fornitori = 3
    Corrisposto_Sia_A_Fornitori_Che_Non_Fornitori = 4
    eCLPC_FCS_nessun_ordinamento = 99
End Enum
