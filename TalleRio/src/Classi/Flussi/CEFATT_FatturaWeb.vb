''' <summary>
''' Una fattura elettronica di un flusso ricevuto (CEFATT_FlussoWeb): il suo identificativo sul servizio, numero, data e tipo di documento.
''' </summary>
Public Class CEFATT_FatturaWeb
    Inherits CVirtualElement

    ''' <summary>
    ''' Data defaults to the text "null" rather than a date. Id_Tipo links a CCatalogo, and
    ''' "TipiFattura" is passed as the linker's last argument.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Flusso", PerFieldType.ftInteger, GetType(CEFATT_FlussoWeb), "", 0, True)
        ElencoCampi.CreaEAggiungiCampo("Id_Fattura", PerFieldType.ftInteger, 0, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("Numero", PerFieldType.ftString, 50, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, "null")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, 0, "TipiFattura")
    End Sub

    Public Property LinkFlusso As CEFATT_FlussoWeb
        Get
            Return getCampo("Id_Flusso").LinkedElement
        End Get
        Set(value As CEFATT_FlussoWeb)
            getCampo("Id_Flusso").LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' This value, not the element's own Id, is the key that CEFATT_FlussoWeb.GetFatturaWeb
    ''' searches on.
    ''' </summary>
    Public Property IdFattura As Integer
        Get
            Return getCampo("Id_Fattura").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Id_Fattura").AsInteger = value
        End Set
    End Property

    Public Property Numero As String
        Get
            Return getCampo("Numero").AsString
        End Get
        Set(value As String)
            getCampo("Numero").AsString = value
        End Set
    End Property

    Public Property Data As Date
        Get
            Return getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data").AsDateTime = value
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

End Class
