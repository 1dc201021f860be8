''' <summary>
''' Campo di un elemento persistente (una colonna della tabella) o calcolato (Persistente = False).
''' </summary>
Public Class CPerField
    Inherits CField

    Public Sub New(vNome As String, vTipo As PerFieldType)
        MyBase.New(vNome, vTipo)
    End Sub

    ''' <summary>Il tipo PostgreSQL della colonna.</summary>
    Public Function TipoSql() As String
        ' Maps each listed field type to a PostgreSQL column type. Any type not listed falls
        ' through to a character varying column.
        Select Case FieldType
            Case PerFieldType.ftInteger : Return "integer"
            Case PerFieldType.ftDouble : Return "double precision"
            Case PerFieldType.ftCurrency : Return "numeric"
            Case PerFieldType.ftDateTime : Return "timestamp"
            Case PerFieldType.ftDate : Return "date"
            Case PerFieldType.ftTime : Return "time"
            Case PerFieldType.ftBoolean : Return "boolean"
            ' ftStrBool is stored as a one-character string rather than as a native boolean.
            Case PerFieldType.ftStrBool : Return "character varying(1)"
            Case PerFieldType.ftRtf : Return "text"
            Case Else
                ' Lunghezza bounds the column only when it is positive. For example, 40 gives
                ' character varying(40), while 0 or a negative length gives an unbounded character
                ' varying.
                If Lunghezza > 0 Then Return "character varying(" & Lunghezza & ")"
                Return "character varying"
        End Select
    End Function

End Class
