''' <summary>
''' The kinds of exception (CEccezione.LinkTipo). Each kind is a row of the global catalogue
''' "TipiEccezioni" whose Valore is the member's number, as the patches create them
''' (mMSPatch.Eccezioni.vb:160-176, mMSPatch.CatalogoREA.vb:124); CGestoreEccezioni.GetCatalogoTipo finds it.
''' </summary>
Public Enum eEccezioniTipo
    InvioSollecito = 1
    CreazioneIncasso = 2
    PagamentoFornitore = 3
    IgnoraFattura = eTipoEccezione.IgnoraCreazioneFatturaDaMesangroREngine
    ''' <summary>The exceptions on a supplier registration (frmResidui): the supplier payment kind.</summary>
    eGecoEccezioniTipoRegistrazione = PagamentoFornitore
End Enum
