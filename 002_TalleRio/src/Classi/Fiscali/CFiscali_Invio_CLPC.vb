''' <summary>
''' A submission of CLPC models (bonus expenses of the common parts, one per condominium) as one telematic file, sent through the services.
''' </summary>
Public Class CFiscali_Invio_CLPC
    Inherits CFiscali_Invio

    Public Overrides Function GetServizio() As CGestoreServizi_Fiscale
        Return CType(MainGestoreServizi.GetServizioPrincipale_Condominiale("CS"), CGestoreServizi_Fiscale)
    End Function

    Public Overrides Function GetNomeModello() As String
        Return "Certificazione spese straordinarie (CLPC)"
    End Function

    Public Overrides Function GetEstensioneFile() As String
        Return "cdm"
    End Function

    Public Overrides Function GetURL_Upload() As String
        Return MainGestoreServizi.GetURLBase(True) & "/servizi/fiscali_cs"
    End Function

    Public Overrides Function GetURL_DatiInviiPrecedenti() As String
        Return MainGestoreServizi.GetURLBase(True) & "/servizi/fiscali_cs/script"
    End Function

    ''' <summary>
    ''' Record A: supply code, supplier type (10 intermediary) and the intermediary's fiscal code.
    ''' </summary>
    Public Overrides Function CreaTesta(pGruppoLog As String) As String
        Return FISCALI_CreaRecordTesta(Me, "CLP", pGruppoLog)
    End Function

    ''' <summary>
    ''' Record Z: the number of records of each type written.
    ''' </summary>
    Public Overrides Function CreaCoda(pGruppoLog As String) As String
        Return FISCALI_CreaRecordCoda(Me)
    End Function

    Public Overrides Function ChiediTipologiaInvio(ByRef pTipologieInvii As CPerCollection, pPuòModificareTipo As Boolean) As Boolean
        Return FISCALI_ChiediTipologieInvio(Me, pTipologieInvii, pPuòModificareTipo)
    End Function

    Public Overrides Sub AggiornaTipologieInvioConDatiInvioPrecedente(ByRef pTipologieDaAggiornare As CPerCollection, ByRef pDatiInviiPrecedenti As List(Of String), ByRef pSuggerisciTipologiaInvio As Boolean)
        FISCALI_AggiornaTipologieDaInviiPrecedenti(Me, pTipologieDaAggiornare, pDatiInviiPrecedenti, pSuggerisciTipologiaInvio)
    End Sub

    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
        MyBase.DoLoadProcedure(Sender)
        FISCALI_AggiungiProcedureInvio(Me, TryCast(Sender, CPerProcedureList))
    End Sub

    Public Overloads Overrides Sub ElaboraDati(pMostraLog As Boolean, pDisabilitaCorrezioneErrori As Boolean)
        FISCALI_CollegaModelliAInvio(Me)
        MyBase.ElaboraDati(pMostraLog, pDisabilitaCorrezioneErrori)
    End Sub

    Public Overrides Function CreaFile(pPercorso As String, Optional pCreaFileLog As Boolean = True) As Boolean
        FISCALI_CollegaModelliAInvio(Me)
        Return MyBase.CreaFile(pPercorso, pCreaFileLog)
    End Function

    Public Overloads Overrides Function VerificaAbilitazioneFiscale(ByRef pLog As List(Of CMessaggio), pGruppoLog As String, pVerificaInvio As Boolean, pVerificaContratto As Boolean, pVerificaAcconto As Boolean, pVerificaSaldo As Boolean) As eFiscali_RisultatoVerificaDati
        FISCALI_CollegaModelliAInvio(Me)
        Return MyBase.VerificaAbilitazioneFiscale(pLog, pGruppoLog, pVerificaInvio, pVerificaContratto, pVerificaAcconto, pVerificaSaldo)
    End Function

    Public Overloads Function VerificaAbilitazioneFiscale(ByRef pLog As List(Of CMessaggio), ByVal pGruppoLog As String) As eFiscali_RisultatoVerificaDati
        Return VerificaAbilitazioneFiscale(pLog, pGruppoLog, False, True, False, False)
    End Function
End Class
