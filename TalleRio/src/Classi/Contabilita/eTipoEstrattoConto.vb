' Kind of account statement.
Public Enum eTipoEstrattoConto
    eTEC_Condominiale = 0
    eTEC_Personale = 1
End Enum
