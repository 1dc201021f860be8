''' <summary>
''' La struttura di un report: le sue sezioni con i loro oggetti e i sottoreport (ciascuno un
''' CCR_Report figlio, con il nome del sottoreport).
''' </summary>
Public Class CCR_Report

    Public Property Report As CrystalDecisions.CrystalReports.Engine.ReportDocument
    Public Property NomeSottoreport As String = ""
    Public Property LinkPadre As CCR_Report
    Public ReadOnly Property Sezioni As New List(Of CCR_Sezione)
    Public ReadOnly Property Sottoreport As New List(Of CCR_Report)

    Public Sub New(pReport As CrystalDecisions.CrystalReports.Engine.ReportDocument, pNomeSottoreport As String, pPadre As CCR_Report)
        Report = pReport
        NomeSottoreport = If(pNomeSottoreport, "")
        LinkPadre = pPadre
        If pReport Is Nothing Then Exit Sub

        For Each lSez As CrystalDecisions.CrystalReports.Engine.Section In pReport.ReportDefinition.Sections
            Dim lSezione As New CCR_Sezione(lSez, Me)
            For Each lOgg As CrystalDecisions.CrystalReports.Engine.ReportObject In lSez.ReportObjects
                lSezione.Oggetti.Add(New CCR_Oggetto(lOgg, lSezione, NomeReport, NomeSottoreport))
            Next
            Sezioni.Add(lSezione)
        Next
        If Not pReport.IsSubreport Then
            For Each lSub As CrystalDecisions.CrystalReports.Engine.ReportDocument In pReport.Subreports
                Sottoreport.Add(New CCR_Report(lSub, lSub.Name, Me))
            Next
        End If
    End Sub

    ''' <summary>Il nome del report principale (la sua classe).</summary>
    Public ReadOnly Property NomeReport As String
        Get
            If LinkPadre IsNot Nothing Then Return LinkPadre.NomeReport
            Return Report.GetType.Name
        End Get
    End Property

End Class
