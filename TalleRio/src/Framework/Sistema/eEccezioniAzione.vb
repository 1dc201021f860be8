''' <summary>
''' The action tied to an exception (CEccezione.LinkAzione), a row of the global catalogue
''' "AzioniEccezioni" whose Valore is the member's number (mMSPatch.Eccezioni.vb:199-209,
''' mMSPatch.CatalogoREA.vb:118).
''' </summary>
Public Enum eEccezioniAzione
    Nessuna = -1
    AvvisoSemplice = 0
    BloccaOperazione = 20
End Enum
