''' <summary>Evento chiamato da CGestoreDB per ogni istruzione SQL eseguita (traccia).</summary>
Public Delegate Sub TraceSqlEvent(vSql As String)
