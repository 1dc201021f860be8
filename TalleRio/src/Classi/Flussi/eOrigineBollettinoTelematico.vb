''' <summary>
''' Origine di un bollettino/flusso telematico di incasso (catalogo OrigineBarcode: MAV, PPA, FR, BOL, RH, CSV, BPP).
''' </summary>
Public Enum eOrigineBollettinoTelematico
    NonDefinito = 0
    MAV = 1
    PagoPA = 2
    Freccia = 3
    ProspettoRateTriplo = 4
    RendicontazioneRH = 5
    ListaIncassiCSV = 6
    BollettinoPostalePremarcato = 7
End Enum
