''' <summary>
''' Come la scelta delle anagrafiche si restringe al condominio selezionato: nessun filtro, le persone
''' che hanno quote sulle sue unità, oppure i suoi fornitori.
''' </summary>
Public Enum eFiltroCondominio
    eFC_Nessuno = 0
    eFC_Persone = 1
    eFC_Fornitori = 2
End Enum
