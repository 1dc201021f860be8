' Which fiscal representative of a condominium is taken: the current administrator, or the one
' in office for the fiscal year.
Public Enum eTipoRappresentanteFiscale
    eAttuale = 0
    eDellAnnoFiscale = 1
End Enum
