' Which list the tax drawer (cassetto fiscale) gives: F24 payments or offset credits.
Public Enum eTipoCassettoFiscale
    Versamenti = 0
    Compensazioni = 1
End Enum
