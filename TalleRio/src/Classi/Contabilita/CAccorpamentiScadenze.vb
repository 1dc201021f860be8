''' <summary>
''' The due dates of the chosen groups of instalments arranged into payment slips (Dettagli, in
''' date order): one per due date, or, when gathering, one per date whatever the group, or all on
''' one forced date.
''' </summary>
Public Class CAccorpamentiScadenze

    Private fDettagli As New CPerCollection(GetType(CAccorpamentoScadenze))

    Public ReadOnly Property Dettagli As CPerCollection
        Get
            Return fDettagli
        End Get
    End Property

    ''' <summary>One slip per due date, or with pAccorpa one per date gathering the due dates of all groups on it.</summary>
    Public Sub InizializzaDaScadenze(ByVal pScadenze As CPerCollection, ByVal pAccorpa As Boolean)
        fDettagli.Clear()
        If pScadenze Is Nothing Then Exit Sub
        Dim lOrdinate As New List(Of CGruppoRate_Scadenza)
        For Each lScad As CGruppoRate_Scadenza In pScadenze
            lOrdinate.Add(lScad)
        Next
        lOrdinate.Sort(Function(a, b) a.Data.CompareTo(b.Data))
        For Each lScad As CGruppoRate_Scadenza In lOrdinate
            Dim lAcc As CAccorpamentoScadenze = Nothing
            If pAccorpa Then
                For Each lEsistente As CAccorpamentoScadenze In fDettagli
                    If lEsistente.Data = lScad.Data Then lAcc = lEsistente
                Next
            End If
            If lAcc Is Nothing Then
                lAcc = New CAccorpamentoScadenze
                lAcc.Data = lScad.Data
                fDettagli.AggiungiNuovo(lAcc, -1, Nothing, True, Nothing, True)
            End If
            lAcc.Scadenze.AggiungiNuovo(lScad, -1, Nothing, True, Nothing, True)
        Next
    End Sub

    ''' <summary>A single slip dated pData gathering every due date.</summary>
    Public Sub InizializzaDaScadenze(ByVal pScadenze As CPerCollection, ByVal pData As Date)
        fDettagli.Clear()
        Dim lAcc As New CAccorpamentoScadenze
        lAcc.Data = pData
        If pScadenze IsNot Nothing Then
            For Each lScad As CGruppoRate_Scadenza In pScadenze
                lAcc.Scadenze.AggiungiNuovo(lScad, -1, Nothing, True, Nothing, True)
            Next
        End If
        fDettagli.AggiungiNuovo(lAcc, -1, Nothing, True, Nothing, True)
    End Sub

End Class
