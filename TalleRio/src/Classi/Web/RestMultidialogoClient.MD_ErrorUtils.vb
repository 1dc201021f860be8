Imports System.Reflection

Partial Public Module RestMultidialogoClient

    ''' <summary>
    ''' Lettura dei percorsi degli errori di validazione ("data.attributes.recipients[2].email")
    ''' sull'oggetto spedito.
    ''' </summary>
    Public Class MD_ErrorUtils

        ''' <summary>
        ''' Segue il percorso puntato sull'oggetto spedito e restituisce il valore trovato, Nothing
        ''' se il percorso non esiste.
        ''' </summary>
        Public Shared Function ParseDotNotation(pPercorso As String, pOggetto As Object) As Object
            Dim aCorrente As Object = pOggetto
            ' A null or empty path returns Nothing straight away rather than handing back the
            ' whole object.
            If String.IsNullOrEmpty(pPercorso) Then Return Nothing
            ' For example, "data.attributes.recipients[2].email" splits into "data", "attributes",
            ' "recipients[2]" and "email", and each piece moves one step deeper into the object.
            For Each sParte As String In pPercorso.Split("."c)
                ' If an earlier step found nothing, the walk ends here with Nothing, so GetType is
                ' never called on a missing value.
                If aCorrente Is Nothing Then Return Nothing
                Dim sNome As String = sParte
                Dim iIndice As Integer = -1
                ' A piece such as "recipients[2]" has its bracket at position 10, which gives the
                ' member name "recipients" and the index text "2]".
                Dim iParentesi As Integer = sParte.IndexOf("["c)
                If iParentesi >= 0 Then
                    sNome = sParte.Substring(0, iParentesi)
                    Integer.TryParse(sParte.Substring(iParentesi + 1).TrimEnd("]"c), iIndice)
                End If
                aCorrente = LeggiMembro(aCorrente, sNome)
                ' The index step runs only when the bracket text parsed to a non-negative number;
                ' pieces without a bracket keep the value -1.
                If iIndice >= 0 Then
                    Dim aLista As IList = TryCast(aCorrente, IList)
                    ' A member that is not an IList, or an index at or past Count, ends the walk
                    ' with Nothing instead of throwing.
                    If aLista Is Nothing OrElse iIndice >= aLista.Count Then Return Nothing
                    aCorrente = aLista(iIndice)
                End If
            Next
            Return aCorrente
        End Function

        ''' <summary>
        ''' Looks for a public instance field before a property, matching the name
        ''' case-insensitively; indexed properties are skipped, so only argument-free values are
        ''' read, and anything not found returns Nothing, the same as a missing path.
        ''' </summary>
        Private Shared Function LeggiMembro(pOggetto As Object, pNome As String) As Object
            Dim aTipo As Type = pOggetto.GetType
            Dim aCampo As FieldInfo = aTipo.GetField(pNome, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If aCampo IsNot Nothing Then Return aCampo.GetValue(pOggetto)
            Dim aProp As PropertyInfo = aTipo.GetProperty(pNome, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If aProp IsNot Nothing AndAlso aProp.GetIndexParameters.Length = 0 Then Return aProp.GetValue(pOggetto, Nothing)
            Return Nothing
        End Function

    End Class

End Module
