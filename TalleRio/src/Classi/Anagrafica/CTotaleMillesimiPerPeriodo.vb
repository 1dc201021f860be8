''' <summary>
''' Il totale dei millesimi di una tabella valido in un periodo (tabella TotaliMillesimiPerPeriodo),
''' calcolato da CTabellaMillesimale.CreaColTotaleMillesimi.
''' </summary>
Public Class CTotaleMillesimiPerPeriodo
    Inherits CPerElement

    ''' <summary>
    ''' Maps to table TotaliMillesimiPerPeriodo, with sequence "SeqTotaliMillesimiPerPeriodo".
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeTabella = "TotaliMillesimiPerPeriodo"
        DescrizioneTabella = "Totali dei millesimi per periodo"
        NomeSingolo = "Totale millesimi del periodo"
        NomeSequence = "Seq" & NomeTabella

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tabella_Millesimale", PerFieldType.ftInteger, GetType(CTabellaMillesimale), "Tabella millesimale", 0, False, False, 0, "", "")
        ' Both dates default to "null", so a period can lack a start or an end.
        ElencoCampi.CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
        ' The total is a Double that defaults to 0. It is not limited to 1000.
        ElencoCampi.CreaEAggiungiCampo("Millesimi", PerFieldType.ftDouble, 0, False, True, 0, Nothing, "", Nothing, "")
    End Sub

    Public Property DataInizio As Date
        Get
            Return getCampo("Data_Inizio").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Inizio").AsDateTime = value
        End Set
    End Property

    Public Property DataFine As Date
        Get
            Return getCampo("Data_Fine").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Fine").AsDateTime = value
        End Set
    End Property

    Public Property Millesimi As Double
        Get
            Return getCampo("Millesimi").AsDouble
        End Get
        Set(value As Double)
            getCampo("Millesimi").AsDouble = value
        End Set
    End Property

    ''' <summary>
    ''' Points to the millesimal table whose total this row records.
    ''' </summary>
    Public Property LinkTabella As CTabellaMillesimale
        Get
            Return DirectCast(getCampo("Id_Tabella_Millesimale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CTabellaMillesimale)
            DirectCast(getCampo("Id_Tabella_Millesimale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Builds "start - end: total", with both dates formatted by FormattaData. The &amp; operator
    ''' turns the Double into text using the current culture, so 1000.5 shows as "1000,5" under
    ''' Italian settings.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return FormattaData(DataInizio) & " - " & FormattaData(DataFine) & ": " & Millesimi
    End Function

End Class
