''' <summary>
''' Il codice di un ordine di pagamento (bonifico) scritto dal programma nel riferimento del bonifico e
''' restituito dalla banca nella rendicontazione: "F&lt;id flusso&gt;D&lt;id disposizione&gt;" oppure
''' "F&lt;id flusso&gt;R&lt;id disposizione 10&gt;".
''' </summary>
Public Structure STRUCT_CodiceBollettinoOrdinePagamento
    Public IdFlusso As Integer
    Public IdDisposizione As Integer
    Public IdDisposizione10 As Integer

    ''' <summary>Il codice per la disposizione (D) o per la singola disposizione 10 (R).</summary>
    Public Shared Function Componi(pIdFlusso As Integer, pIdDisposizione As Integer, pIdDisposizione10 As Integer) As String
        If pIdDisposizione10 <> 0 Then Return "F" & pIdFlusso & "R" & pIdDisposizione10
        Return "F" & pIdFlusso & "D" & pIdDisposizione
    End Function

    ''' <summary>Scompone il codice; spazi e maiuscole non contano; un codice d'altra forma dà tutti 0.</summary>
    Public Shared Function Scorpora(pCodice As String) As STRUCT_CodiceBollettinoOrdinePagamento
        Dim vRis As New STRUCT_CodiceBollettinoOrdinePagamento
        Dim vCod As String = If(pCodice, "").Replace(" ", "").ToUpper
        Dim vM As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(vCod, "^F(\d+)([DR])(\d+)$")
        If vM.Success Then
            vRis.IdFlusso = CInt(vM.Groups(1).Value)
            If vM.Groups(2).Value = "D" Then
                vRis.IdDisposizione = CInt(vM.Groups(3).Value)
            Else
                vRis.IdDisposizione10 = CInt(vM.Groups(3).Value)
            End If
        End If
        Return vRis
    End Function
End Structure
