''' <summary>
''' Un codice (per esempio il codice cliente o il POD di una utenza) letto nel flusso di una fattura telematica, con il suo tipo.
''' </summary>
Public Class CFattureTelematiche_CodiceFlusso
    Inherits CVirtualElement

    ''' <summary>
    ''' Each code is tied to its electronic invoice through Id_Fattura_Telematica and to a type
    ''' taken from a catalog.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Fattura_Telematica", PerFieldType.ftInteger, GetType(CFattureTelematiche_Fattura), "", 0, True)
        ' The last argument names the global catalog the type is chosen from, just as the IVA
        ' exemption link in the invoice line uses NaturaEsenzioneIVA.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, 0, "TipoCodiceFlussoFattureTelematiche")
        ElencoCampi.CreaEAggiungiCampo("Valore", PerFieldType.ftString, -1, False, True, "")
    End Sub

    Public Property LinkFattura As CFattureTelematiche_Fattura
        Get
            Return getCampo("Id_Fattura_Telematica").LinkedElement
        End Get
        Set(value As CFattureTelematiche_Fattura)
            getCampo("Id_Fattura_Telematica").LinkedElement = value
        End Set
    End Property

    Public Property LinkTipo As CCatalogo
        Get
            Return getCampo("Id_Tipo").LinkedElement
        End Get
        Set(value As CCatalogo)
            getCampo("Id_Tipo").LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' The code is held as text exactly as it was read from the flow, and is empty by default.
    ''' </summary>
    Public Property Valore As String
        Get
            Return getCampo("Valore").AsString
        End Get
        Set(value As String)
            getCampo("Valore").AsString = value
        End Set
    End Property

End Class
