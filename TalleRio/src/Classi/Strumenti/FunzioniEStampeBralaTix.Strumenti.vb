''' <summary>Helpers of the import and maintenance tools.</summary>
Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>
    ''' A CSV boolean: S, SI, Y, YES, TRUE, VERO, X and any non-zero number are True; anything else
    ''' (empty text included) is False.
    ''' </summary>
    Function CSV_LeggiCampoBooleano(pValoreLetto As String, Optional pValoreDefaultSeVuoto As Boolean = False) As Boolean
        Dim lTesto As String = If(pValoreLetto, "").Trim.ToUpperInvariant
        If lTesto = "" Then Return pValoreDefaultSeVuoto
        Select Case lTesto
            Case "S", "SI", "SÌ", "Y", "YES", "TRUE", "VERO", "X", "T"
                Return True
            Case "N", "NO", "FALSE", "FALSO", "F"
                Return False
        End Select
        If IsNumeric(lTesto) Then Return CDec(lTesto) <> 0
        Return False
    End Function

    ''' <summary>The program's XML data transfer (made at the first use).</summary>
    Public Function MainElaboratoreDati() As CGecoElaboratoreDati
        If fMainElaboratoreDati Is Nothing Then fMainElaboratoreDati = New CGecoElaboratoreDati
        Return fMainElaboratoreDati
    End Function

End Module
