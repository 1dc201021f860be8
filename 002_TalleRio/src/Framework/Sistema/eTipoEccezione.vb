''' <summary>
''' The Valore of the "TipiEccezioni" catalogue rows that the patches create by name
''' (mMSPatch.17.vb:124). 1-3 are taken by the rows of mMSPatch.8.vb:160-176.
''' </summary>
Public Enum eTipoEccezione
    IgnoraCreazioneFatturaDaMesangroREngine = 4
End Enum
