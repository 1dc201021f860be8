''' <summary>
''' Tipo di indirizzo: è il Valore del catalogo "TipiIndirizzi" (Dominio Indirizzi, Sotto_Dominio Id_Tipo_Indirizzo).
''' </summary>
Public Enum eTipoIndirizzo
    eTI_Invalido = -1
    eTI_Nessuno = 0
    eTI_Residenza = 1
    eTI_Domicilio = 2
    eTI_Postale = 3
End Enum
