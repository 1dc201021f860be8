''' <summary>
''' Record 14 di un MAV (CBI): 2-3 "14", 4-10 progressivo, 23-28 data di scadenza o di pagamento (GGMMAA), 29-33 causale, 34-46 importo in centesimi, 47 segno; con i suoi record 20 (creditore), 30 (debitore) e 51 (numero della disposizione).
''' </summary>
Public Class CMAV_Record14
    Inherits CPerElement

    ''' <summary>
    ''' Maps to table MAVRecord14 with sequence SeqMAVRecord14. Id_Testa links each MAV to its
    ''' CMAV_Testa, Causale is 5 characters like the slice it receives, and Testo keeps the whole
    ''' 120-character line.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeTabella = "MAVRecord14"
        DescrizioneTabella = "MAV - record 14"
        NomeSingolo = "MAV"
        NomeSequence = "Seq" & NomeTabella

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Testa", PerFieldType.ftInteger, GetType(CMAV_Testa), "", 0, True)
        ElencoCampi.CreaEAggiungiCampo("Progressivo", PerFieldType.ftInteger, 0, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("Data_Scadenza", PerFieldType.ftDateTime, 0, False, True, "null")
        ElencoCampi.CreaEAggiungiCampo("Causale", PerFieldType.ftString, 5, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("Testo", PerFieldType.ftString, 120, False, True, "")
    End Sub

    Public Property LinkTesta As CMAV_Testa
        Get
            Return getCampo("Id_Testa").LinkedElement
        End Get
        Set(value As CMAV_Testa)
            getCampo("Id_Testa").LinkedElement = value
        End Set
    End Property

    Public Property Progressivo As Integer
        Get
            Return getCampo("Progressivo").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Progressivo").AsInteger = value
        End Set
    End Property

    Public Property DataScadenza As Date
        Get
            Return getCampo("Data_Scadenza").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Scadenza").AsDateTime = value
        End Set
    End Property

    Public Property Causale As String
        Get
            Return getCampo("Causale").AsString
        End Get
        Set(value As String)
            getCampo("Causale").AsString = value
        End Set
    End Property

    Public Property Importo As Decimal
        Get
            Return getCampo("Importo").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo").AsCurrency = value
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

    Private fCollR20 As CPerDetails
    Private fCollR30 As CPerDetails
    Private fCollR51 As CPerDetails

    ''' <summary>
    ''' Registers three detail collections, each with its own join list matching Id_Record14 to this
    ''' record's Id. The names given here are the ones R20, R30 and R51 look up, so both sides must
    ''' stay identical.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim vDove As CPerCollDetails = CType(vSender, CPerCollDetails)
        Dim vJoin As New CPerListaJoins
        vJoin.Add(New CPerJoin("Id_Record14", getCampo("Id")))
        vDove.AggiungiDettagli(0, 0, GetType(CMAV_Record20), vJoin, "Record 20")
        vJoin = New CPerListaJoins
        vJoin.Add(New CPerJoin("Id_Record14", getCampo("Id")))
        vDove.AggiungiDettagli(0, 0, GetType(CMAV_Record30), vJoin, "Record 30")
        vJoin = New CPerListaJoins
        vJoin.Add(New CPerJoin("Id_Record14", getCampo("Id")))
        vDove.AggiungiDettagli(0, 0, GetType(CMAV_Record51), vJoin, "Record 51")
    End Sub

    Public ReadOnly Property R20 As CPerDetails
        Get
            ' Fetches the detail registered as "Record 20" into fCollR20 on every read and returns
            ' it. ImportaFile adds creditor records through it, and R30 and R51 work the same way.
            ElencoDettagli.CaricaDalNome(fCollR20, "Record 20")
            Return fCollR20
        End Get
    End Property

    Public ReadOnly Property R30 As CPerDetails
        Get
            ElencoDettagli.CaricaDalNome(fCollR30, "Record 30")
            Return fCollR30
        End Get
    End Property

    Public ReadOnly Property R51 As CPerDetails
        Get
            ElencoDettagli.CaricaDalNome(fCollR51, "Record 51")
            Return fCollR51
        End Get
    End Property

    ''' <summary>Legge il record 14 (120 caratteri).</summary>
    Public Sub LeggiRecord(pRiga As String)
        ' The raw line is stored before any slice is parsed, so it is kept even when the numeric
        ' slices are not valid.
        Testo = pRiga
        Dim vProgr As String = MainGestoreFlussiTelematici.LeggiDaRiga(pRiga, 4, 10)
        ' Progressivo is set only when the slice is numeric; otherwise it keeps its default of 0.
        If IsNumeric(vProgr) Then Progressivo = CInt(vProgr)
        Dim vData As String = MainGestoreFlussiTelematici.LeggiDaRiga(pRiga, 23, 28)
        ' The date is six digits in day, month, year order, and the year is 2000 plus the last
        ' pair, so every year falls in 2000–2099. A slice that is shorter or not numeric leaves
        ' the date unset. A day or month out of range makes New Date throw, and ImportaFile
        ' reports that against the line.
        If vData.Length = 6 AndAlso IsNumeric(vData) Then DataScadenza = New Date(2000 + CInt(vData.Substring(4, 2)), CInt(vData.Substring(2, 2)), CInt(vData.Substring(0, 2)))
        Causale = MainGestoreFlussiTelematici.LeggiDaRiga(pRiga, 29, 33)
        Dim vImporto As String = MainGestoreFlussiTelematici.LeggiDaRiga(pRiga, 34, 46)
        ' The amount is in cents: a slice of 0000000012345 becomes 123.45. A non-numeric slice
        ' leaves Importo at its default of 0.
        If IsNumeric(vImporto) Then Importo = CDec(vImporto) / 100
        ' A minus sign in position 47 negates the amount just parsed. Any other character leaves
        ' it positive.
        If MainGestoreFlussiTelematici.LeggiDaRiga(pRiga, 47, 47) = "-" Then Importo = -Importo
    End Sub

End Class
