''' <summary>
''' Una riga dell'elenco dei bonifici telematici (CBonificiTelematici): la disposizione 10 con importo e data di
''' esecuzione, se i suoi pagamenti sono confermati, il flusso (data e riferimento) e il condominio.
''' </summary>
Public Class CBonificiTelematici_Dettaglio
    Inherits CVirtualElement

    ''' <summary>
    ''' Defines the columns of one row. The properties below read them by these exact names through
    ''' getCampo, so a renamed field must be renamed in both places.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Links the row to its parent list of telematic transfers.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Bonifici", PerFieldType.ftInteger, GetType(CBonificiTelematici), "", 0, True)
        ' The linked disposition 10 is read and written through LinkDisposizione10.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Disposizione_10", PerFieldType.ftInteger, GetType(CDisposizione10), "Disposizione", 0, True)
        ElencoCampi.CreaEAggiungiCampo("Importo", PerFieldType.ftDouble, 0, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("Data_Esecuzione", PerFieldType.ftDateTime, 0, False, True, "null")
        ' Stored as a string-boolean with default "N" and read as a Boolean by Confermato.
        ElencoCampi.CreaEAggiungiCampo("Confermato", PerFieldType.ftStrBool, 1, False, True, "N")
        ElencoCampi.CreaEAggiungiCampo("Data_Flusso", PerFieldType.ftDateTime, 0, False, True, "null")
        ElencoCampi.CreaEAggiungiCampo("Riferimento_Flusso", PerFieldType.ftString, -1, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Codice_Condominio", PerFieldType.ftString, 50, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Nome_Condominio", PerFieldType.ftString, -1, False, True, "")
    End Sub

    ''' <summary>
    ''' Gets and sets the linked element of Id_Disposizione_10 rather than the raw id.
    ''' </summary>
    Public Property LinkDisposizione10 As CDisposizione10
        Get
            Return getCampo("Id_Disposizione_10").LinkedElement
        End Get
        Set(value As CDisposizione10)
            getCampo("Id_Disposizione_10").LinkedElement = value
        End Set
    End Property

    Public ReadOnly Property Importo As Double
        Get
            Return getCampo("Importo").AsDouble
        End Get
    End Property

    Public ReadOnly Property DataEsecuzione As Date
        Get
            Return getCampo("Data_Esecuzione").AsDateTime
        End Get
    End Property

    Public ReadOnly Property Confermato As Boolean
        Get
            Return getCampo("Confermato").AsBoolean
        End Get
    End Property

    Public ReadOnly Property RiferimentoFlusso As String
        Get
            Return getCampo("Riferimento_Flusso").AsString
        End Get
    End Property

    ''' <summary>
    ''' Joins the short execution date, the condominium name and the amount, in that order, with " -
    ''' ". The Double amount is converted to Decimal for FormattaValuta.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Txt_ConcatenaStringa(Txt_ConcatenaStringa(FormattaData(DataEsecuzione, eTipoFormatoData.eFTD_ItalianoCorto), getCampo("Nome_Condominio").AsString, " - "), FormattaValuta(CDec(Importo), True), " - ")
    End Function

End Class
