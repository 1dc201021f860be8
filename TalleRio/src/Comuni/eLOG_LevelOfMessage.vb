''' <summary>
''' Detail level of a log message. Callers hand it to LOG_AggiungiMessaggio in the place of the
''' row width, so each value is also the number of characters a row of that level may hold.
''' </summary>
Public Enum eLOG_LevelOfMessage
    Standard = 100
    Debug = 200
End Enum
