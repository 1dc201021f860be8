''' <summary>
''' Un'anagrafica di un flusso con un suo modo di essere raggiunta (recapito, indirizzo, vettore,
''' tipo di spedizione, recapito multicerta) e i destinatari del flusso che lo usano.
''' </summary>
Public Class CMD_AnagraficaInviareA
    Inherits CVirtualElement

    ''' <summary>
    ''' Stays Nothing until the first read of Destinatari, which creates it, so other code should go
    ''' through that property rather than this field.
    ''' </summary>
    Private mDestinatari As CPerCollection

    Public Sub New()
        MyBase.New()
        ' Each linker field stores the integer id of the linked element, and the Link* properties
        ' below read and write the linked object by casting the field to CPerLinkField.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Anagrafica", 0, True, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Recapito", PerFieldType.ftInteger, GetType(CRecapito), "Recapito", 0, True, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Indirizzo", PerFieldType.ftInteger, GetType(CIndirizzo), "Indirizzo", 0, True, False, 0, "", Nothing)
        ' "MD_Posta_DeliveryTipe" and "MD_Vettore" are the same catalog names that CMD_Invio uses
        ' for its postal options, so both classes pick shipping type and carrier values from one
        ' list.
        ElencoCampi.CreaEAggiungiCampoLinker("Delivery_Type_Posta", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo spedizione", 0, True, False, 0, "MD_Posta_DeliveryTipe", Nothing)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Vector", PerFieldType.ftInteger, GetType(CCatalogo), "Vettore", 0, True, False, 0, "MD_Vettore", Nothing)
        ' When this is not empty, it takes the place of the computed "send to" text in
        ' GetDettagliTipoInvio.
        ElencoCampi.CreaEAggiungiCampo("Recapito_Multicerta", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
        ' Stored as a one-character ftStrBool field with default "N", and read and written as a
        ' Boolean through RecapitoMulticerta_IsCertificato.
        ElencoCampi.CreaEAggiungiCampo("Recapito_Multicerta_Certificato", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
    End Sub

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkRecapito As CRecapito
        Get
            Return DirectCast(getCampo("Id_Recapito"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRecapito)
            DirectCast(getCampo("Id_Recapito"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkIndirizzo As CIndirizzo
        Get
            Return DirectCast(getCampo("Id_Indirizzo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CIndirizzo)
            DirectCast(getCampo("Id_Indirizzo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkDeliveryTypePosta As CCatalogo
        Get
            Return DirectCast(getCampo("Delivery_Type_Posta"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Delivery_Type_Posta"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkVector As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Vector"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Vector"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property RecapitoMulticerta As String
        Get
            Return getCampo("Recapito_Multicerta").AsString
        End Get
        Set(value As String)
            getCampo("Recapito_Multicerta").AsString = value
        End Set
    End Property

    Public Property RecapitoMulticerta_IsCertificato As Boolean
        Get
            Return getCampo("Recapito_Multicerta_Certificato").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Recapito_Multicerta_Certificato").AsBoolean = value
        End Set
    End Property

    ''' <summary>I destinatari del flusso raggiunti in questo modo.</summary>
    Public ReadOnly Property Destinatari As CPerCollection
        Get
            ' The collection is built on the first read with element type
            ' CMultidialogo_Destinatario, and the same instance is returned after that, so
            ' recipients added by callers build up on it.
            If mDestinatari Is Nothing Then mDestinatari = New CPerCollection(GetType(CMultidialogo_Destinatario))
            Return mDestinatari
        End Get
    End Property

    ''' <summary>Il recapito multicerta se indicato, altrimenti il testo "inviare a".</summary>
    Public ReadOnly Property GetDettagliTipoInvio As String
        Get
            If RecapitoMulticerta <> "" Then Return RecapitoMulticerta
            ' The links are passed in the order recipient, address, carrier, shipping type, which
            ' is not the order of the fields in the constructor.
            Return MainPostalizzazione.CalcolaInviareA(LinkRecapito, LinkIndirizzo, LinkVector, LinkDeliveryTypePosta)
        End Get
    End Property

End Class
