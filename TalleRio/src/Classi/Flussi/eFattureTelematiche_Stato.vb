''' <summary>
''' Esito dell'abbinamento di una fattura telematica a condominio, fornitore e spese.
''' </summary>
Public Enum eFattureTelematiche_Stato
    NonDefinito = -1
    NessunErrore = 0
    CondominioNonTrovato = 1
    CondominioDuplicato = 2
    RegolaNonTrovata = 3
    FatturaGiàRegistrata = 4
    FatturaForseGiàRegistrata = 5
    FatturaNonTrovata = 6
    FatturaIgnorata = 7
    ImportiNonCorretti = 8
    PagamentoGiàPresente = 9
    SpesaGiàPagata = 10
    SpesaNonRendicontata = 11
    SpesaRitenutaAccontoNonTrovata = 12
    TrovataSpesaSimile = 13
End Enum
