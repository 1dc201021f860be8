''' <summary>Esito di un salvataggio: peOK vale come SqlRisultato.srOk.</summary>
Public Enum eEsitoPersistenza
    peOK = 0
End Enum
