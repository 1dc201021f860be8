''' <summary>
''' A group of rows of an MSListView, at one grouping level (Model). The objects of its own
''' rows are in ListaOggettiCorrelati, its groups of the next level in ListaSottoGruppi; the
''' totals at the end of a group (CalcolaTotali... of the callers) are computed from these two
''' lists. The ListView group that shows its rows holds it in its Tag, so that the list knows
''' the group of the selected row (MSListView.GruppoSelezionato).
''' </summary>
Public Class MSListViewGroup

    Public Sub New(ByVal pLabel As String, ByVal pModel As MSGroupModel)
        Me.Label = pLabel
        Me.Model = pModel
    End Sub

    ''' <summary>The text of the group: the value of Model's field shared by its rows.</summary>
    Public Property Label() As String

    ''' <summary>The grouping level the group belongs to.</summary>
    Public Property Model() As MSGroupModel

    ''' <summary>The objects of the group's own rows (none when it has subgroups).</summary>
    Public ReadOnly Property ListaOggettiCorrelati() As New List(Of Object)

    ''' <summary>The groups of the next level inside this one.</summary>
    Public ReadOnly Property ListaSottoGruppi() As New List(Of MSListViewGroup)

End Class
