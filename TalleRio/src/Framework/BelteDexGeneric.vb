''' <summary>
''' Contenitore dell'enumerazione PerResult, con cui alcuni chiamanti confrontano l'esito di Persisti: PERESULTOK vale
''' come SqlRisultato.srOk.
''' </summary>
Public Class BelteDexGeneric

    Public Enum PerResult
        PERESULTOK = 0
    End Enum

End Class
