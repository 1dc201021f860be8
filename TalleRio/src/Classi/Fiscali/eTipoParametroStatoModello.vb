' Which status parameter of a fiscal model is read: when its file was created or when it was printed.
Public Enum eTipoParametroStatoModello
    CreazioneFile = 0
    Stampa = 1
End Enum
