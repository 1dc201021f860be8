' Operation a payment of an accounting entry performs.
Public Enum eOperazioneRegistrazioneContabilePagamento
    eORCP_Generale = 0
End Enum
