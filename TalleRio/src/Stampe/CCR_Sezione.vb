''' <summary>
''' Una sezione di un report (o di un suo sottoreport) con i suoi oggetti.
''' </summary>
Public Class CCR_Sezione

    Public Property Sezione As CrystalDecisions.CrystalReports.Engine.Section
    Public Property LinkReport As CCR_Report
    Public ReadOnly Property Oggetti As New List(Of CCR_Oggetto)

    Public Sub New(pSezione As CrystalDecisions.CrystalReports.Engine.Section, pReport As CCR_Report)
        Sezione = pSezione
        LinkReport = pReport
    End Sub

End Class
