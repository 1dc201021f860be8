''' <summary>
''' Le fatture di un fornitore per il quadro AC della dichiarazione del condominio: quelle con data
''' nell'anno fiscale scelto (AnnoFiscale), per data. La maschera è frmFattureAC, che fa scegliere il
''' fornitore (frmSceltaAnagrafica la riconosce come chiamante).
''' </summary>
Public Class CFattureAC
    Inherits CVirtualElement

    Private fCollFatture As CPerDetails

    Public Sub New()
        MyBase.New()
        NomeTabella = ""
        DescrizioneTabella = "Fatture quadro AC"
        NomeSingolo = "Fatture quadro AC"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Fornitore", 0, True, False, 0, "", "")
            .CreaEAggiungiCampo("Anno_Fiscale", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "Anno fiscale")
        End With
        getCampo("Id_Anagrafica").EventManager.OnControlChange = New CFieldEventManager.ControlChangeEvent(AddressOf FiltroCambiato)
        getCampo("Anno_Fiscale").EventManager.OnControlChange = New CFieldEventManager.ControlChangeEvent(AddressOf FiltroCambiato)
    End Sub

    ''' <summary>Un fornitore o un anno scelto nella maschera: le sue fatture vengono rilette.</summary>
    Private Sub FiltroCambiato(ByRef vSender As Object)
        ElencoDettagli.Carica(fCollFatture, GetType(CFattura))
        If Assigned(fCollFatture) Then fCollFatture.Ricarica()
    End Sub

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property AnnoFiscale As Integer
        Get
            Return getCampo("Anno_Fiscale").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Anno_Fiscale").AsInteger = value
        End Set
    End Property

    ''' <summary>
    ''' Le fatture del fornitore scelto (per Id) con data nell'anno fiscale, lette quando il dettaglio
    ''' viene caricato, per data.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vJoins As New CPerListaJoins
        Dim vDettagli As CPerDetails
        MyBase.DoLoadDetails(vSender)
        vJoins.Add(New CPerJoin("Id_Anagrafica", getCampo("Id_Anagrafica")))
        vDettagli = DirectCast(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CFattura), vJoins, "Fatture")
        vDettagli.ListaCondizioni.AggiungiFiltro("", "Extract(Year From Fatture.Data)", " = ", "", "", True, " AND ", "", "AnnoFiscale", getCampo("Anno_Fiscale"))
        vDettagli.ListaOrdinamenti.Add("Data")
    End Sub

    Public ReadOnly Property Fatture As CPerDetails
        Get
            ElencoDettagli.Carica(fCollFatture, GetType(CFattura))
            Return fCollFatture
        End Get
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vTesto As String = "Fatture quadro AC"
        If AnnoFiscale <> 0 Then vTesto &= " " & AnnoFiscale
        If AssignedAndSet(Me.LinkAnagrafica) Then vTesto &= " di " & Me.LinkAnagrafica.CreaDescrizioneBreve()
        Return vTesto
    End Function
End Class
