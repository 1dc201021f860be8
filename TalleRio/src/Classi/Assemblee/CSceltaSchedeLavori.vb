''' <summary>
''' La scelta di una o più schede lavori (SelezionaSchedeLavori): l'elenco con i filtri dati si
''' apre come lista di scelta; le schede scelte restano in Dettagli.Selezionati.
''' </summary>
Public Class CSceltaSchedeLavori
    Inherits CSchedeLavori

    Public Sub New()
        MyBase.New()
        Me.NomeSingolo = "Scelta schede lavori"
    End Sub

    Public Property SelezioneMultipla As Boolean
        Get
            Return Me.Dettagli.MultiSelezione
        End Get
        Set(value As Boolean)
            Me.Dettagli.MultiSelezione = value
        End Set
    End Property

    ''' <summary>Mostra l'elenco come lista di scelta; True se l'utente ha scelto almeno una scheda.</summary>
    Public Overrides Function RichiamaModificaModale(vSender As Object, vCallerObject As Object) As Boolean
        Dim vElenco As CPerDetails = Me.GetDettagli(True)
        vElenco.StatoDiRicerca = True
        Dim vRis As Object = MainController.CreaForm(vElenco, vSender, Nothing, MainController.MainForm, Nothing, TryCast(vSender, Form), Me, True, True)
        vElenco.StatoDiRicerca = False
        If vElenco.MultiSelezione Then Return CBool(vRis) AndAlso vElenco.Selezionati.Count > 0
        Return vRis IsNot Nothing
    End Function
End Class
