''' <summary>
''' The program the imported data come from. The name of the item (underscores read as spaces) is the
''' reference shown in the import log and the prefix of the import tags (CGestoreImportaDati.GetPrefissoTAG).
''' </summary>
Public Enum eImportazioneDati_Origine
    Non_Definito = 0
    PIGC = 1
    Munifex = 2
    Sfera = 3
    CityUp = 4
    CityCloud = 5
    Gestionale_Condominio = 6
    Gestionale_Condominio_Cloud = 7
    Condominio_Sicuro = 8
    CSV = 9
End Enum
