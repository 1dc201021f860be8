''' <summary>Esito del salvataggio di un elemento: stOK vale come SqlRisultato.srOk.</summary>
Public Enum TMaxItemSaveTypeResult
    stOK = 0
End Enum
