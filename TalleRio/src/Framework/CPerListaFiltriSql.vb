''' <summary>Elenco delle condizioni di una collezione (ListaCondizioni), tradotto in una clausola WHERE.</summary>
Public Class CPerListaFiltriSql
    Implements IEnumerable(Of CPerFiltro)

    ''' <summary>
    ''' Filters stay in insertion order, and ToSql joins them in that order, so the first written
    ''' condition's connector is never used.
    ''' </summary>
    Private ReadOnly fFiltri As New List(Of CPerFiltro)

    Public Sub New()
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return fFiltri.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(i As Integer) As CPerFiltro
        Get
            Return fFiltri(i)
        End Get
    End Property

    Public Sub Add(vFiltro As CPerFiltro)
        fFiltri.Add(vFiltro)
    End Sub

    Public Sub Remove(vFiltro As CPerFiltro)
        fFiltri.Remove(vFiltro)
    End Sub

    Public Sub Clear()
        fFiltri.Clear()
    End Sub

    ''' <summary>Aggiunge una condizione e la restituisce; il valore entra nell'SQL così com'è.</summary>
    Public Function AggiungiFiltro(Optional TableName As String = "", Optional FieldName As String = "", Optional FieldCompareOperator As String = " = ",
                                   Optional FieldValue As Object = "", Optional p5 As String = "", Optional p6 As Boolean = True,
                                   Optional vConnettore As String = " AND ", Optional p8 As String = "", Optional vNome As String = "",
                                   Optional vCampoValore As CField = Nothing, Optional p11 As Object = Nothing) As CPerFiltro
        Dim vFiltro As New CPerFiltro(TableName, FieldName, FieldCompareOperator, FieldValue, p6, p5, vNome, vCampoValore)
        ' An empty or Nothing connector falls back to " AND ", so ToSql never puts two conditions
        ' side by side with nothing between them.
        vFiltro.Connettore = If(String.IsNullOrEmpty(vConnettore), " AND ", vConnettore)
        fFiltri.Add(vFiltro)
        Return vFiltro
    End Function

    Public Function TrovaPerNome(vNome As String) As CPerFiltro
        For Each vFiltro As CPerFiltro In fFiltri
            ' Names are compared ignoring case; with duplicate names the first one added is found,
            ' and RimuoviFiltroPerNome removes only that one.
            If String.Equals(vFiltro.Nome, vNome, StringComparison.OrdinalIgnoreCase) Then Return vFiltro
        Next
        Return Nothing
    End Function

    Public Sub RimuoviFiltroPerNome(vNome As String)
        Dim vFiltro As CPerFiltro = TrovaPerNome(vNome)
        If vFiltro IsNot Nothing Then fFiltri.Remove(vFiltro)
    End Sub

    ''' <summary>Le tabelle nominate dai filtri, diverse da quella principale, da aggiungere alla FROM.</summary>
    Public Function TabelleAggiuntive(vTabellaPrincipale As String) As List(Of String)
        Dim vLista As New List(Of String)
        For Each vFiltro As CPerFiltro In fFiltri
            ' Placeholder filters are skipped here as in ToSql, so a table named only by a
            ' placeholder never reaches the FROM.
            If vFiltro.Segnaposto Then Continue For
            ' Tables are compared ignoring case, so filters on "Conti" and "CONTI" add one table;
            ' a filter with no table, or with the main table, adds none.
            If vFiltro.Tabella <> "" AndAlso Not String.Equals(vFiltro.Tabella, vTabellaPrincipale, StringComparison.OrdinalIgnoreCase) AndAlso
               Not vLista.Exists(Function(x) String.Equals(x, vFiltro.Tabella, StringComparison.OrdinalIgnoreCase)) Then
                vLista.Add(vFiltro.Tabella)
            End If
        Next
        Return vLista
    End Function

    ''' <summary>Le condizioni (non i segnaposto) unite dai loro connettori, senza "WHERE"; "" se non ce ne sono.</summary>
    Public Function ToSql(vTabellaPrincipale As String) As String
        Dim vSb As New System.Text.StringBuilder
        For Each vFiltro As CPerFiltro In fFiltri
            If vFiltro.Segnaposto Then Continue For
            ' The separator goes only before the second and later conditions, its connector
            ' trimmed and padded with one space: conditions a, b (" OR "), c (" AND ") give "a OR
            ' b AND c", ungrouped, so SQL's AND-before-OR precedence decides the meaning.
            If vSb.Length > 0 Then vSb.Append(" " & vFiltro.Connettore.Trim & " ")
            vSb.Append(vFiltro.ToSql(vTabellaPrincipale))
        Next
        Return vSb.ToString()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of CPerFiltro) Implements IEnumerable(Of CPerFiltro).GetEnumerator
        Return fFiltri.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return fFiltri.GetEnumerator()
    End Function

End Class
