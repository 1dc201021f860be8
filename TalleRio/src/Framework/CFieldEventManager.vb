''' <summary>
''' Eventi di un campo: calcolo del valore dei campi calcolati, chiusura dei gruppi e select distinct
''' nelle liste, cambio di valore e cambio del controllo nell'editor.
''' </summary>
Public Class CFieldEventManager

    ''' <summary>Il gestore scrive in Sender il valore calcolato del campo.</summary>
    Public Delegate Sub CalcolaCampoEvent(ByRef Sender As Object)
    Public Delegate Sub CalcolaChiusuraGruppoEvent(ByRef vGruppo As Object, ByRef vList As Object, ByRef vOutStringList As List(Of String))
    Public Delegate Sub GetSelectDistinctGruppoEvent(ByRef vOutString As String, VFiltri As CPerListaFiltriSql)
    Public Delegate Sub ControlChangeEvent(ByRef vSender As Object)
    Public Delegate Sub ChangeEvent(ByRef Sender As Object)

    Public Property OnCalcolaCampo As CalcolaCampoEvent
    Public Property OnCalcolaChiusuraGruppo As CalcolaChiusuraGruppoEvent
    Public Property OnGetSelectDistinctGruppo As GetSelectDistinctGruppoEvent
    Public Property OnControlChange As ControlChangeEvent
    Public Property OnChange As ChangeEvent

End Class
