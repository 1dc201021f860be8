''' <summary>
''' I dati dei campi unione dell'avviso di bonifico disposto a un beneficiario: il beneficiario e
''' la disposizione.
''' </summary>
Public Class CCR_ModelloPostalizzazioneCreazioneBonifico
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Avviso di bonifico"
        ' Both fields are linker fields that hold an integer id and are typed to the linked class.
        ' The Link properties below read and set the element through them.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Beneficiario", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Disposizione10", PerFieldType.ftInteger, GetType(CDisposizione10), "Bonifico", 0, True)
    End Sub

    ''' <summary>
    ''' Copies both links from the beneficiary. pBeneficiario must not be Nothing, or the first line
    ''' throws.
    ''' </summary>
    Public Sub Inizializza(pBeneficiario As CFlussoPagamento_Comunicazione_Beneficiario)
        LinkAnagrafica = pBeneficiario.LinkAnagrafica
        LinkDisposizione10 = pBeneficiario.LinkDisposizione10
    End Sub

    Public Property LinkAnagrafica As CAnagrafica
        Get
            ' DirectCast requires the field named "Id_Anagrafica" to be the CPerLinkField created
            ' in the constructor, so the name here must match exactly.
            Return DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkDisposizione10 As CDisposizione10
        Get
            ' Like LinkAnagrafica, this goes through the "Id_Disposizione10" linker field, and a
            ' changed field name breaks both getter and setter.
            Return DirectCast(getCampo("Id_Disposizione10"), CPerLinkField).LinkedElement
        End Get
        Set(value As CDisposizione10)
            DirectCast(getCampo("Id_Disposizione10"), CPerLinkField).LinkedElement = value
        End Set
    End Property

End Class
