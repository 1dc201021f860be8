Imports System.Collections.ObjectModel
Imports System.ComponentModel

''' <summary>
''' The grouping levels of an MSListView, outermost first: Item(0) groups the rows, Item(1)
''' groups the rows of each group again, and so on. A window's resources hold it as text, the
''' field names separated by ";" (see MSGroupModelCollectionConverter); "" is no grouping.
''' </summary>
<Serializable, TypeConverter(GetType(MSGroupModelCollectionConverter))>
Public Class MSGroupModelCollection
    Inherits Collection(Of MSGroupModel)

    ''' <summary>The collection as text: "Calc_NomeCondominioEdificio;Calc_Scala_Attivo".</summary>
    Public Overrides Function ToString() As String
        Return String.Join(";", Me.Select(Function(m) m.NomeCampo))
    End Function

    ''' <summary>The collection from its text; "" gives an empty collection.</summary>
    Public Shared Function DaTesto(ByVal pTesto As String) As MSGroupModelCollection
        Dim lLista As New MSGroupModelCollection
        If pTesto IsNot Nothing Then
            For Each lNome As String In pTesto.Split(";"c)
                If lNome.Trim() <> "" Then lLista.Add(New MSGroupModel(lNome.Trim()))
            Next
        End If
        Return lLista
    End Function

End Class
