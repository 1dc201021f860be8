''' <summary>Language of the words written by NumeroInLettere.</summary>
Public Enum LanguageEnum
    langItalian = 0
End Enum
