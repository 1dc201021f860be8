''' <summary>
''' Outcome of CGestoreServizi_ElaboraRisposta.LeggiRisposta. NessunErrore, Nessuno and Ok are the same success value.
''' </summary>
Public Enum GS_ElaboraRisposta_CodiciErrore
    NessunErrore = 0
    Nessuno = 0
    Ok = 0
    ErroreLogin = 1
    ServizioNonAttivo = 2
    DatiNonValidi = 3
    ErroreServer = 4
    RispostaVuota = 10
    FormatoNonValido = 11
End Enum
