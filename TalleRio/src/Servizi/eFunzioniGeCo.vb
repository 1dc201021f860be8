''' <summary>
''' Functions checked with PuòUsareQuestaFunzione in place of a year: their value is passed as the year, so a function
''' with value 0 is checked without a year.
''' </summary>
Public Enum eFunzioniGeCo
    StampaRateEmesse = 0
End Enum
