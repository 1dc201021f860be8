''' <summary>
''' Quale percentuale di un legame persona/unità si usa: quella catastale o quella per la certificazione
''' delle spese (detrazione parti comuni).
''' </summary>
Public Enum eTipoPercentualePonteQuota
    Catastale = 1
    Certificazione = 2
End Enum
