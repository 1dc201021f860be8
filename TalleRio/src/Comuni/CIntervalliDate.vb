''' <summary>A set of periods (CIntervalloData), e.g. the parts of a financial year covered by each role.</summary>
Public Class CIntervalliDate

    Private ReadOnly mLista As New List(Of CIntervalloData)

    ''' <summary>The periods, in the order they were added.</summary>
    Public ReadOnly Property Lista As List(Of CIntervalloData)
        Get
            Return mLista
        End Get
    End Property

    Public Sub Add(ByVal pIntervallo As CIntervalloData)
        If pIntervallo IsNot Nothing Then mLista.Add(pIntervallo)
    End Sub

    ''' <summary>The first period that contains pData, or Nothing.</summary>
    Public Function GetIntervalloData(ByVal pData As Date) As CIntervalloData
        Return mLista.FirstOrDefault(Function(i) i.Contiene(pData))
    End Function

    ''' <summary>
    ''' The parts of [pInizio, pFine] that no period of the set covers, in date order; the whole
    ''' range when the set is empty, none when it is fully covered.
    ''' </summary>
    Public Function ListaIntervalliMancanti(ByVal pInizio As Date, ByVal pFine As Date) As List(Of CIntervalloData)
        Dim vMancanti As New List(Of CIntervalloData)
        Dim vCorrente As Date = pInizio.Date
        Dim vFine As Date = pFine.Date
        For Each vIntervallo As CIntervalloData In mLista.Where(Function(i) i.DataF.Date >= pInizio.Date AndAlso i.DataI.Date <= vFine).OrderBy(Function(i) i.DataI)
            If vCorrente > vFine Then Exit For
            If vIntervallo.DataI.Date > vCorrente Then vMancanti.Add(New CIntervalloData(vCorrente, vIntervallo.DataI.Date.AddDays(-1)))
            If vIntervallo.DataF.Date >= vCorrente Then
                If vIntervallo.DataF.Date >= vFine Then
                    vCorrente = vFine.AddDays(1)
                Else
                    vCorrente = vIntervallo.DataF.Date.AddDays(1)
                End If
            End If
        Next
        If vCorrente <= vFine Then vMancanti.Add(New CIntervalloData(vCorrente, vFine))
        Return vMancanti
    End Function

End Class
