''' <summary>
''' The Valore of the "TipiEccezioni" catalogue rows that the patches create by name
''' (mMSPatch.CatalogoREA.vb:124). 1-3 are taken by the rows of mMSPatch.Eccezioni.vb:160-176.
''' </summary>
Public Enum eTipoEccezione
    IgnoraCreazioneFatturaDaMesangroREngine = 4
End Enum
