''' <summary>
''' Record 20 di un MAV (CBI): la descrizione del creditore in quattro parti di 24 caratteri (11-34, 35-58, 59-82, 83-106).
''' </summary>
Public Class CMAV_Record20
    Inherits CPerElement

    ''' <summary>
    ''' Maps to table MAVRecord20. Id_Record14 links the line to the MAV it follows in the file, and
    ''' the four 24-character fields match the four slices LeggiRecord reads.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeTabella = "MAVRecord20"
        DescrizioneTabella = "MAV - record 20"
        NomeSingolo = "MAV - creditore"
        NomeSequence = "Seq" & NomeTabella

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Record14", PerFieldType.ftInteger, GetType(CMAV_Record14), "", 0, True)
        ElencoCampi.CreaEAggiungiCampo("Creditore_1", PerFieldType.ftString, 24, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Creditore_2", PerFieldType.ftString, 24, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Creditore_3", PerFieldType.ftString, 24, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Creditore_4", PerFieldType.ftString, 24, False, True, "")
    End Sub

    Public Property LinkRecord14 As CMAV_Record14
        Get
            Return getCampo("Id_Record14").LinkedElement
        End Get
        Set(value As CMAV_Record14)
            getCampo("Id_Record14").LinkedElement = value
        End Set
    End Property

    Public Property Creditore1 As String
        Get
            Return getCampo("Creditore_1").AsString
        End Get
        Set(value As String)
            getCampo("Creditore_1").AsString = value
        End Set
    End Property

    Public Property Creditore2 As String
        Get
            Return getCampo("Creditore_2").AsString
        End Get
        Set(value As String)
            getCampo("Creditore_2").AsString = value
        End Set
    End Property

    Public Property Creditore3 As String
        Get
            Return getCampo("Creditore_3").AsString
        End Get
        Set(value As String)
            getCampo("Creditore_3").AsString = value
        End Set
    End Property

    Public Property Creditore4 As String
        Get
            Return getCampo("Creditore_4").AsString
        End Get
        Set(value As String)
            getCampo("Creditore_4").AsString = value
        End Set
    End Property

    Public Sub LeggiRecord(pRiga As String)
        ' Padding to 120 characters means a line cut short still yields four values, because
        ' slices past its end are read as blanks and trim to empty. Each part is trimmed on its
        ' own, so a part made only of spaces is stored as an empty string. ImportaFile calls this
        ' once for each record 20, on a new child each time.
        Creditore1 = MainGestoreFlussiTelematici.LeggiDaRiga(pRiga.PadRight(120), 11, 34).Trim
        Creditore2 = MainGestoreFlussiTelematici.LeggiDaRiga(pRiga.PadRight(120), 35, 58).Trim
        Creditore3 = MainGestoreFlussiTelematici.LeggiDaRiga(pRiga.PadRight(120), 59, 82).Trim
        Creditore4 = MainGestoreFlussiTelematici.LeggiDaRiga(pRiga.PadRight(120), 83, 106).Trim
    End Sub

End Class
