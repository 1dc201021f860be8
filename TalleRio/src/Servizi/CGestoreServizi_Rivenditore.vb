''' <summary>
''' The reseller of the licence and its contacts, as the licence server reported them (rows "06" of the services
''' download). Contacts are kept as program parameters: Sotto_Gruppo "Rivenditore_&lt;value&gt;", Nome_Oggetto = kind
''' (eTipoRecapitoRivenditore), Nome_Proprieta = item ("email", "telefono"...), Valore_Stringa = the contact.
''' </summary>
Public Class CGestoreServizi_Rivenditore

    Public Const PREFISSO_SOTTOGRUPPO As String = "Rivenditore_"

    ''' <summary>The reseller's catalogue value (an eRivenditore number).</summary>
    Public ReadOnly Codice As String

    Public Sub New(pCodice As String)
        Codice = If(pCodice, "")
    End Sub

    ''' <summary>
    ''' The contact pVoce of kind pTipo, or else of kind pTipoAlternativo; a contact with an empty ValoreVoce when the
    ''' server gave none.
    ''' </summary>
    Public Function GetRecapitoRivenditore(pVoce As String, pTipo As eTipoRecapitoRivenditore, Optional pTipoAlternativo As eTipoRecapitoRivenditore = eTipoRecapitoRivenditore.NonDefinito) As CRecapito
        Dim lValore As String = LeggiRecapito(pVoce, pTipo)
        If lValore = "" AndAlso pTipoAlternativo <> pTipo Then lValore = LeggiRecapito(pVoce, pTipoAlternativo)
        Dim lRecapito As New CRecapito
        lRecapito.ValoreVoce = lValore
        Return lRecapito
    End Function

    Private Function LeggiRecapito(pVoce As String, pTipo As eTipoRecapitoRivenditore) As String
        Dim lParametro As CParametroSistema = FunzioniFrameWorkMS.GetParametroProgramma(PREFISSO_SOTTOGRUPPO & Codice, pVoce, False, "", pTipo.ToString)
        If lParametro Is Nothing Then Return ""
        Return lParametro.ValoreStringa
    End Function

    ''' <summary>Records a contact of reseller pCodice received from the licence server.</summary>
    Public Shared Sub SalvaRecapito(pCodice As String, pTipo As String, pVoce As String, pValore As String)
        Dim lTipo As eTipoRecapitoRivenditore
        If Not [Enum].TryParse(pTipo, True, lTipo) Then lTipo = eTipoRecapitoRivenditore.NonDefinito
        Dim lParametro As CParametroSistema = FunzioniFrameWorkMS.GetParametroProgramma(PREFISSO_SOTTOGRUPPO & pCodice, pVoce, True, "", lTipo.ToString)
        If lParametro Is Nothing Then Exit Sub
        lParametro.NomeOggetto = lTipo.ToString
        lParametro.ValoreStringa = pValore
        lParametro.Persisti(True, False)
    End Sub

End Class
