''' <summary>
''' Record 51 di un MAV (CBI): il numero della disposizione (11-20), cioè il codice del bollettino emesso.
''' </summary>
Public Class CMAV_Record51
    Inherits CPerElement

    ''' <summary>
    ''' Maps to table MAVRecord51, linked by Id_Record14. The 10-character number has the same
    ''' length as the codes BARCODE_GeneraStringaBarcodeMAV builds.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeTabella = "MAVRecord51"
        DescrizioneTabella = "MAV - record 51"
        NomeSingolo = "MAV - disposizione"
        NomeSequence = "Seq" & NomeTabella

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Record14", PerFieldType.ftInteger, GetType(CMAV_Record14), "", 0, True)
        ElencoCampi.CreaEAggiungiCampo("Numero_Disposizione", PerFieldType.ftString, 10, False, True, "")
    End Sub

    Public Property LinkRecord14 As CMAV_Record14
        Get
            Return getCampo("Id_Record14").LinkedElement
        End Get
        Set(value As CMAV_Record14)
            getCampo("Id_Record14").LinkedElement = value
        End Set
    End Property

    Public Property NumeroDisposizione As String
        Get
            Return getCampo("Numero_Disposizione").AsString
        End Get
        Set(value As String)
            getCampo("Numero_Disposizione").AsString = value
        End Set
    End Property

    Public Sub LeggiRecord(pRiga As String)
        ' Padding to 120 lets a short line give an empty or shortened number. The slice is trimmed
        ' before it is stored.
        NumeroDisposizione = MainGestoreFlussiTelematici.LeggiDaRiga(pRiga.PadRight(120), 11, 20).Trim
    End Sub

End Class
