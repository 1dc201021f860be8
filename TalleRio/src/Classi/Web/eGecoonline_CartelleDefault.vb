''' <summary>
''' Le cartelle predefinite del sito condominiale.
''' </summary>
Public Enum eGecoonline_CartelleDefault
    NonDefinita = 0
    DocumentiCondominio = 1
    Comunicazioni = 2
    Rendiconti = 3
End Enum
