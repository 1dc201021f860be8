''' <summary>
''' A chi viene fatturata una richiesta MisterDoc.
''' </summary>
Public Enum eMisterDoc_TipoFatturazione
    NonDefinito = 0
    Amministratore = 1
    Condominio = 2
End Enum
