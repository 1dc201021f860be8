''' <summary>
''' The program's log (menu Log, frmMain.CassettoFiscale.vb:227-231): the entries that
''' MainController.ScriviLog wrote in the XML log from DataInizio onwards. RichiamaModifica
''' opens it in frmLogDB.
''' </summary>
Public Class CLogDB
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        Me.DescrizioneTabella = "Log del programma"
        Me.NomeSingolo = "Log"
        Me.ElencoCampi.CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, Today.Date)
    End Sub

    Public Property DataInizio As Date
        Get
            Return Me.getCampo("Data_Inizio").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Inizio").AsDateTime = value
        End Set
    End Property

    ''' <summary>The log entries from DataInizio: date, kind, user, description, error, dump.</summary>
    Public Function Voci() As List(Of Xml.XmlElement)
        Return MainController.LeggiLog(Me.DataInizio)
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return "Log dal " & Me.DataInizio.ToShortDateString()
    End Function

End Class
