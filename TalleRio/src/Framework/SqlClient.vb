''' <summary>
''' Esito delle operazioni del framework di persistenza. srOk vale 0: i chiamanti trattano ogni
''' valore diverso da 0 come fallimento. Il modulo permette di scrivere sia SqlRisultato sia
''' SqlClient.SqlRisultato sia TalleRio.SqlRisultato.
''' </summary>
Public Module SqlClient

    Public Enum SqlRisultato
        srOk = 0
        OK = 0
        sqlOk = 0
        Eseguito = 0
        srSuccesso = 0
        srNonEseguito = 1
        srErroreGenerico = 2
        srValidazioneFallita = 3
        srErroreCampoTipo = 4
    End Enum

    ''' <summary>Esito positivo di un salvataggio, nella forma usata dall'importazione dati.</summary>
    Public Const EC_DB_OK As SqlRisultato = SqlRisultato.srOk

End Module
