''' <summary>
''' A submission of fiscal models (one per condominium) as one telematic file, sent through the services: what the
''' 770, CU, CIR and CLPC submissions share. Each names its service, model, file extension, services folder and supply
''' code.
''' </summary>
Public MustInherit Class CFiscali_Invio_Modelli
    Inherits CFiscali_Invio

    ''' <summary>The code of the condominium service the submission goes through (e.g. "770").</summary>
    Protected MustOverride ReadOnly Property CodiceServizio As String

    ''' <summary>The folder under /servizi that takes the upload and answers on the previous submissions (e.g. "fiscali_cu").</summary>
    Protected MustOverride ReadOnly Property CartellaServizi As String

    ''' <summary>The supply code written in record A (e.g. "77S").</summary>
    Protected MustOverride ReadOnly Property CodiceFornitura As String

    Public Overrides Function GetServizio() As CGestoreServizi_Fiscale
        Return CType(MainGestoreServizi.GetServizioPrincipale_Condominiale(CodiceServizio), CGestoreServizi_Fiscale)
    End Function

    Public Overrides Function GetURL_Upload() As String
        Return MainGestoreServizi.GetURLBase(True) & "/servizi/" & CartellaServizi
    End Function

    Public Overrides Function GetURL_DatiInviiPrecedenti() As String
        Return MainGestoreServizi.GetURLBase(True) & "/servizi/" & CartellaServizi & "/script"
    End Function

    ''' <summary>
    ''' Record A: supply code, supplier type (10 intermediary) and the intermediary's fiscal code.
    ''' </summary>
    Public Overrides Function CreaTesta(pGruppoLog As String) As String
        Return FISCALI_CreaRecordTesta(Me, CodiceFornitura, pGruppoLog)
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
End Class
