' Values of the "Valore" column of the TipiRegistrazione catalogue: "1" collections, "2" expense entries (the
' condominium's own entries); "MOV" (generic movements) and the year-opening types are catalogue values alone.
Public Enum eTipoRegistrazioneContabile
    eTRC_Incasso = 1
    eTRC_Consuntivo = 2
    eTRC_Registrazione_Condominio = eTRC_Consuntivo
    INCASSO = eTRC_Incasso
    BILANCIO_CONSUNTIVO = eTRC_Consuntivo
End Enum
