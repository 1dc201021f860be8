''' <summary>
''' Processing entry for an F24 payment. It adds the Id_F24 link field to the base fields and
''' exposes the linked CF24 through LinkF24.
''' </summary>
Public Class CFlussoTelematico_Disposizione_DaElaborare_PagamentoF24
    Inherits CFlussoTelematico_Disposizione_DaElaborare
    Sub New()
        ElencoCampi.CreaEAggiungiCampoLinker("Id_F24", PerFieldType.ftInteger, GetType(CF24), "", 0, True, False, Nothing, "", Nothing)
    End Sub

    Public Property LinkF24 As CF24
        Get
            Return CType(getCampo("Id_F24"), CPerLinkField).LinkedElement
        End Get
        Set(value As CF24)
            CType(getCampo("Id_F24"), CPerLinkField).LinkedElement = value
        End Set
    End Property
End Class
