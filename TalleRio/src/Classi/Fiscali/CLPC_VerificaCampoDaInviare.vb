''' <summary>
''' The outcome of one check of a bonus-expense certification field: which check (Tipo), the field
''' name and its current value, the message (empty when the check passed), the icon to show and
''' whether it is only a warning.
''' </summary>
Public Class CLPC_VerificaCampoDaInviare
    Public Property Tipo As eCLPC_TipoCampo = eCLPC_TipoCampo.Generico
    Public Property Nome As String = ""
    Public Property ValoreAttuale As Object
    Public Property MessaggioErrore As String = ""
    Public Property Icona As Image
    Public Property Warning As Boolean

    Public Overrides Function ToString() As String
        Return Txt_ConcatenaStringa(Nome, MessaggioErrore.Trim, ": ")
    End Function
End Class
