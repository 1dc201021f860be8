''' <summary>
''' L'esito del salvataggio di un elemento come lo leggono i servizi (uguale a SqlRisultato:
''' OK = salvato).
''' </summary>
Public Enum CCQueryResult
    OK = SqlRisultato.OK
End Enum
