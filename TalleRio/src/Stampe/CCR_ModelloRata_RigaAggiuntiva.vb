''' <summary>
''' Una riga aggiuntiva (data, testo, importo) da stampare sui bollettini delle rate.
''' </summary>
Public Class CCR_ModelloRata_RigaAggiuntiva
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Riga aggiuntiva"
        ' Each property below reads and writes the field of the same name, so the values live in
        ' ElencoCampi and the names passed to getCampo must match these.
        ElencoCampi.CreaEAggiungiCampo("Data", PerFieldType.ftDate, 0, False, True, "null", Nothing, "Data", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Testo", PerFieldType.ftString, 250, False, True, "", Nothing, "Descrizione", Nothing, "")
        ' Importo is a currency field with default 0, exposed to callers as a Double through
        ' AsDouble.
        ElencoCampi.CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Importo", Nothing, "")
    End Sub

    Public Property Data As Date
        Get
            Return getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data").AsDateTime = value
        End Set
    End Property

    Public Property Testo As String
        Get
            Return getCampo("Testo").AsString
        End Get
        Set(value As String)
            getCampo("Testo").AsString = value
        End Set
    End Property

    Public Property Importo As Double
        Get
            Return getCampo("Importo").AsDouble
        End Get
        Set(value As Double)
            getCampo("Importo").AsDouble = value
        End Set
    End Property

End Class
