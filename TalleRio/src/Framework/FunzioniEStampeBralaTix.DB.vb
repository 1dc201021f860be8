' Parte del modulo FunzioniEStampeBralaTix con gli accessori globali del framework di persistenza,
' sui campi dichiarati in FunzioniEStampeBralaTix.vb.
Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>Il gestore del database dell'applicazione, creato al primo uso.</summary>
    Public Function MainDB() As CGestoreDB
        If fMainDb Is Nothing Then fMainDb = New CGestoreDB
        Return fMainDb
    End Function

    ''' <summary>Il gestore del database modello di PostgreSQL ("postgres"), in cui si crea quello dell'applicazione.</summary>
    Public Function PostgresModelDB() As CGestoreDB
        If fPostgresBaseDB Is Nothing Then fPostgresBaseDB = New CGestoreDB
        Return fPostgresBaseDB
    End Function

    ''' <summary>Il gestore del database di sistema; se non impostato è quello dell'applicazione.</summary>
    Public Function MSDB() As CGestoreDB
        If fMSDb Is Nothing Then fMSDb = MainDB()
        Return fMSDb
    End Function

    ''' <summary>La cache degli elementi caricati.</summary>
    Public Function MainGarbage() As CPerGarbage
        If fMainGarbage Is Nothing Then fMainGarbage = New CPerGarbage
        Return fMainGarbage
    End Function

End Module
