''' <summary>
''' Tipo di oggetto su cui un utente ha un diritto (CDiritto.TipoOggetto).
''' </summary>
Public Enum eTipoDiritto
    Condomini = 1
    Esercizi = 2
    Anagrafiche = 3
    Ruoli = 4
    Categorie_fornitori = 5
End Enum
