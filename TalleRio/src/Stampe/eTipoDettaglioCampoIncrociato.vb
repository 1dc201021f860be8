''' <summary>
''' Il tipo di un dato di una stampa a campi incrociati: per le colonne (unità immobiliare,
''' anagrafica) e per le righe (letture, fasce, versamenti, spese, rate e i totali calcolati).
''' </summary>
Public Enum eTipoDettaglioCampoIncrociato
    eTDCI_Nessuno = 0
    eTDCI_UI = 1
    eTDCI_Anagrafica = 2
    eTDCI_Lettura_Consumo = 10
    eTDCI_Fascia_Consumo = 11
    eTDCI_Fascia_Importo = 12
    eTDCI_Fascia_Totale = 13
    eTDCI_Versamento = 20
    eTDCI_SpesaPersonale = 21
    eTDCI_ScadenzaRata = 22
    eTDCI_TotaleRate = 30
    eTDCI_TotaleDaVersare = 31
    eTDCI_TotaleColonna = 40
End Enum
