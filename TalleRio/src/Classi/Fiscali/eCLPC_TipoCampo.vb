' Which check of a bonus-expense certification field failed (see CLPC_VerificaCampoDaInviare).
Public Enum eCLPC_TipoCampo
    ''' <summary>
    ''' Only Generico has an explicit value, and each later member is one more than the one above
    ''' it, so CIR_ImportoDichiaratoNonCoerente is 20. Inserting a member in the middle renumbers
    ''' every member after it.
    ''' </summary>
    Generico = 0
    Intervento_Tipo
    Intervento_AnnoInizio
    Intervento_SommaImporti
    Intervento_ImportoNonBonificoDaVerificare
    ImportoInterventoErrato_Bonifici
    ImportoInterventoErrato_Altri
    CodiceInterventoObsoleto
    FlagIntervento18
    IncoerenzaStatoSuperbonus
    Superbonus_NonUsufruisce
    Superbonus_Percentuale
    TipoPagamentoMancante
    TipoPagamentoObsoleto
    PagamentoSuTipoContoErrato
    CessioneCredito_Mancante
    CessioneCreditoSconto_NonAbilitatoPerQuestoNominativo
    CessioneSconto_PresenzaFlagPersonalizzato
    CreditoCedutoNonCoerente
    ScontoInterventoScontoPersoneNonCoerenti
    CIR_ImportoDichiaratoNonCoerente
End Enum
