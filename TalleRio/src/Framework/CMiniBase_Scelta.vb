''' <summary>
''' Modello di una maschera di scelta (senza tabella) con le collezioni dei criteri già create
''' (Anagrafiche, QuotePersona, Esercizi, UI, Ruoli) e un dettaglio di righe (Dettagli).
''' </summary>
Public Class CMiniBase_Scelta
    Inherits CVirtualElement

    Public ReadOnly Property Anagrafiche As New CPerCollection(True)
    Public ReadOnly Property QuotePersona As New CPerCollection(True)
    Public ReadOnly Property Esercizi As New CPerCollection(True)
    Public ReadOnly Property UI As New CPerCollection(True)
    Public ReadOnly Property Ruoli As New CPerCollection(True)

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>Le righe del dettaglio; la base restituisce il primo dettaglio dichiarato.</summary>
    Friend Overridable Function Dettagli(Optional pRicarica As Boolean = False, Optional pTipoOrdinamento As eTipoOrdinamento = eTipoOrdinamento.eTO_UI) As CPerDetails
        If ElencoDettagli.Count = 0 Then Return Nothing
        Return ElencoDettagli(0)
    End Function

End Class
