''' <summary>
''' The acceptance receipt of an F24 telematic file (part " A4" of the receipt file), kept with its
''' flow: the protocol given, whether the file was accepted and the receipt text.
''' </summary>
Public Class CEsitoAccettazioneF24
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        NomeTabella = "EsitiAccettazioneF24"
        DescrizioneTabella = "Esiti di accettazione F24"
        NomeSingolo = "Esito di accettazione F24"
        NomeSequence = "Seq" & NomeTabella
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Flusso", PerFieldType.ftInteger, GetType(CFlussoF24), "", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Protocollo", PerFieldType.ftString, 17, False, True, "", Nothing, "Protocollo", Nothing, "")
            .CreaEAggiungiCampo("Data_Ricezione", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "Data", Nothing, "")
            .CreaEAggiungiCampo("Accettato", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "Accettato", Nothing, "")
            .CreaEAggiungiCampo("Testo", PerFieldType.ftString, -1, False, True, "", Nothing, "Testo", Nothing, "")
        End With
    End Sub

    ''' <summary>
    ''' Reads the receipt parts: the text is kept, the protocol is the first 17-digit number, the
    ''' date the first dd/mm/yyyy date, and the file is accepted unless the text says it was
    ''' rejected ("SCART").
    ''' </summary>
    Public Function LeggiDati(ByVal pRighe As List(Of String)) As Boolean
        If pRighe Is Nothing OrElse pRighe.Count = 0 Then Return False
        Dim lTesto As String = String.Join(vbCrLf, pRighe)
        Testo = lTesto
        Dim lProt As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(lTesto, "\d{17}")
        If lProt.Success Then Protocollo = lProt.Value
        Dim lData As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(lTesto, "\d{2}/\d{2}/\d{4}")
        Dim lDataLetta As Date
        If lData.Success AndAlso Date.TryParseExact(lData.Value, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, lDataLetta) Then DataRicezione = lDataLetta
        Accettato = lTesto.ToUpper.IndexOf("SCART") < 0
        Return True
    End Function

    Public Property Protocollo As String
        Get
            Return getCampo("Protocollo").AsString
        End Get
        Set(value As String)
            getCampo("Protocollo").AsString = value
        End Set
    End Property

    Public Property DataRicezione As Date
        Get
            Return getCampo("Data_Ricezione").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Ricezione").AsDateTime = value
        End Set
    End Property

    Public Property Accettato As Boolean
        Get
            Return getCampo("Accettato").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Accettato").AsBoolean = value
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

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return "Protocollo " & Protocollo & IIf(Accettato, " - accettato", " - scartato")
    End Function
End Class
