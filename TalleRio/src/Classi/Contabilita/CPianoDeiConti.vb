''' <summary>The chart of accounts of a year: its chapters with their sub-accounts, budget and actual expenses.</summary>
Public Class CPianoDeiConti
    Inherits CVirtualElement

    ''' <summary>
    ''' The chapters detail list; EsercizioCambiato looks it up through ElencoDettagli and reloads
    ''' it only when it is found.
    ''' </summary>
    Private fCollCapitoli As CPerDetails

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Piano dei conti"
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, True)
        ' A change of the year in the editor runs EsercizioCambiato, so the chapters on show
        ' follow the year just chosen.
        Me.getCampo("Id_Esercizio").EventManager.OnControlChange = New CFieldEventManager.ControlChangeEvent(AddressOf EsercizioCambiato)
    End Sub

    ''' <summary>The chapters of the chosen year, by code, shown under it (each with its sub-accounts).</summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim lJoins As New CPerListaJoins
        ' The join matches each chapter's Id_Esercizio to this element's field, so only the
        ' chapters of the chosen year are loaded, sorted by Codice.
        lJoins.Add(New CPerJoin("Id_Esercizio", Me.getCampo("Id_Esercizio")))
        CType(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CCapitolo), lJoins, "Capitoli").ListaOrdinamenti.Add("Codice")
    End Sub

    ''' <summary>A year chosen in the editor: its chapters are read again.</summary>
    Private Sub EsercizioCambiato(ByRef vSender As Object)
        ElencoDettagli.Carica(fCollCapitoli, GetType(CCapitolo))
        ' The list may still be unassigned, for instance before the details are loaded, so it is
        ' reloaded only when present.
        If Assigned(fCollCapitoli) Then fCollCapitoli.Ricarica()
    End Sub

    Public Property LinkEsercizio As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public ReadOnly Property Capitoli As CPerCollection
        Get
            ' With no year an empty collection comes back rather than Nothing, so callers can loop
            ' over it and the totals give zero.
            If AssignedAndSet(Me.LinkEsercizio) Then Return Me.LinkEsercizio.Capitoli(False)
            Return New CPerCollection(GetType(CCapitolo))
        End Get
    End Property

    Public ReadOnly Property Sottocapitoli As CPerCollection
        Get
            If AssignedAndSet(Me.LinkEsercizio) Then Return Me.LinkEsercizio.Sottocapitoli()
            Return New CPerCollection(GetType(CSottocapitolo))
        End Get
    End Property

    ''' <summary>The year's total budget.</summary>
    Public Function TotalePreventivo() As Double
        ' The budget is summed as Double, one sub-account at a time, while TotaleConsuntivo sums
        ' Decimal totals by chapter.
        Dim lTotale As Double = 0
        For Each lSott As CSottocapitolo In Me.Sottocapitoli
            lTotale += lSott.ImportoPreventivo
        Next
        Return lTotale
    End Function

    ''' <summary>The year's total actual expenses on its sub-accounts.</summary>
    Public Function TotaleConsuntivo() As Decimal
        Dim lTotale As Decimal = 0
        For Each lCap As CCapitolo In Me.Capitoli
            lTotale += lCap.TotaleConsuntivo(False, False)
        Next
        Return lTotale
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Without a year the plain NomeSingolo set in New is shown.
        If AssignedAndSet(Me.LinkEsercizio) Then Return "Piano dei conti - " & Me.LinkEsercizio.NomeEsteso
        Return Me.NomeSingolo
    End Function
End Class
