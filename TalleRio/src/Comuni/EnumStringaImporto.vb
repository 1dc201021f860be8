''' <summary>Letter case of the amount in words written by NumeroInLettere.</summary>
Public Enum EnumStringaImporto
    AllLCase = 0
    AllUCase = 1
    FirstUCase = 2
End Enum
