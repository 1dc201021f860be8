''' <summary>Tipo di un campo di un elemento persistente.</summary>
Public Enum PerFieldType
    ftString = 0
    ftInteger = 1
    ftInt = 1
    ftDateTime = 2
    ftStrBool = 3
    ftCurrency = 4
    ftBoolean = 5
    ftDouble = 6
    ftPath = 7
    ftDate = 8
    ftTime = 9
    ftRtf = 10
End Enum
