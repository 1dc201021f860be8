' Scope of an account statement.
Public Enum eAmbitoEstrattoConto
    eAEC_Consuntivo = 0
    eAEC_Preventivo = 1
End Enum
