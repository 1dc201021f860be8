''' <summary>The older name of the reply parser's outcome; NESSUN_ERRORE equals GS_ElaboraRisposta_CodiciErrore.NessunErrore.</summary>
Public Enum ERR_RISPOSTA_WEBSERVICE
    ''' <summary>
    ''' Each member takes its number from the matching GS_ElaboraRisposta_CodiciErrore member, so a
    ''' plain cast between the two enums keeps the value unchanged.
    ''' </summary>
    NESSUN_ERRORE = GS_ElaboraRisposta_CodiciErrore.NessunErrore
    ERRORE_LOGIN = GS_ElaboraRisposta_CodiciErrore.ErroreLogin
    SERVIZIO_NON_ATTIVO = GS_ElaboraRisposta_CodiciErrore.ServizioNonAttivo
    DATI_NON_VALIDI = GS_ElaboraRisposta_CodiciErrore.DatiNonValidi
    ERRORE_SERVER = GS_ElaboraRisposta_CodiciErrore.ErroreServer
    RISPOSTA_VUOTA = GS_ElaboraRisposta_CodiciErrore.RispostaVuota
    FORMATO_NON_VALIDO = GS_ElaboraRisposta_CodiciErrore.FormatoNonValido
End Enum
