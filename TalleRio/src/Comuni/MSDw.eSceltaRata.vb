' Sta al posto dell'enumerazione eSceltaRata della libreria esterna MSDw, che non è disponibile.
' Il valore, salvato come intero nei parametri Rate/SceltaRataPerSubentroVenditore e
' ...Acquirente, è letto come eCriterioSceltaRata: useAttuale = la rata in corso alla data
' (eCriterioSceltaRata.UltimaRataPrimaData = 1).
Namespace MSDw

    Public Enum eSceltaRata
        useAttuale = 1
    End Enum

End Namespace
