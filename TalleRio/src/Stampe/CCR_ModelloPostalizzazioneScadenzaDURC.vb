''' <summary>
''' I dati dei campi unione della comunicazione di scadenza del DURC a un fornitore.
''' </summary>
Public Class CCR_ModelloPostalizzazioneScadenzaDURC
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Scadenza DURC"
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Fornitore", PerFieldType.ftInteger, GetType(CAnagrafica), "Fornitore", 0, True)
    End Sub

    Public Sub Inizializza(pFornitore As CAnagrafica)
        LinkFornitore = pFornitore
    End Sub

    Public Property LinkFornitore As CAnagrafica
        Get
            Return DirectCast(getCampo("Id_Fornitore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(getCampo("Id_Fornitore"), CPerLinkField).LinkedElement = value
        End Set
    End Property

End Class
