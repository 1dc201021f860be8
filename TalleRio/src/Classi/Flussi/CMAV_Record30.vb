''' <summary>
''' Record 30 di un MAV (CBI): il debitore (11-40 e 41-70) e il suo codice fiscale (71-86).
''' </summary>
Public Class CMAV_Record30
    Inherits CPerElement

    ''' <summary>
    ''' Maps to table MAVRecord30, linked by Id_Record14 to its MAV. Debitore has room for the two
    ''' 30-character halves of the name read by LeggiRecord.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeTabella = "MAVRecord30"
        DescrizioneTabella = "MAV - record 30"
        NomeSingolo = "MAV - debitore"
        NomeSequence = "Seq" & NomeTabella

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Record14", PerFieldType.ftInteger, GetType(CMAV_Record14), "", 0, True)
        ElencoCampi.CreaEAggiungiCampo("Debitore", PerFieldType.ftString, 60, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Codice_Fiscale", PerFieldType.ftString, 16, False, True, "")
    End Sub

    Public Property LinkRecord14 As CMAV_Record14
        Get
            Return getCampo("Id_Record14").LinkedElement
        End Get
        Set(value As CMAV_Record14)
            getCampo("Id_Record14").LinkedElement = value
        End Set
    End Property

    Public Property Debitore As String
        Get
            Return getCampo("Debitore").AsString
        End Get
        Set(value As String)
            getCampo("Debitore").AsString = value
        End Set
    End Property

    Public Property CodiceFiscale As String
        Get
            Return getCampo("Codice_Fiscale").AsString
        End Get
        Set(value As String)
            getCampo("Codice_Fiscale").AsString = value
        End Set
    End Property

    Public Sub LeggiRecord(pRiga As String)
        Dim vRiga As String = pRiga.PadRight(120)
        ' The two halves are trimmed and joined with one space. The outer Trim removes that space
        ' when the second half is blank, so a name that fits in the first half is stored without a
        ' trailing space.
        Debitore = (MainGestoreFlussiTelematici.LeggiDaRiga(vRiga, 11, 40).Trim & " " & MainGestoreFlussiTelematici.LeggiDaRiga(vRiga, 41, 70).Trim).Trim
        ' Because the line was padded to 120, a short line yields an empty code here instead of a
        ' slice past its end.
        CodiceFiscale = MainGestoreFlussiTelematici.LeggiDaRiga(vRiga, 71, 86).Trim
    End Sub

End Class
