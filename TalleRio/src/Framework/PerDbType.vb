''' <summary>Tipo di database gestito da CGestoreDB.</summary>
Public Enum PerDbType
    Postgres = 0
    OleDb = 1
End Enum
