Imports CrystalDecisions.CrystalReports.Engine

''' <summary>
''' Typed wrapper over rptFatturaStudio.rpt: Invoice of the administrator's office (CR_CreaReportFatturaStudio).
''' The layout is not in the repository; with the report engine's stand-in the tables, subreports and
''' objects below are those the callers fill, and any other name asked for is added when first used.
''' </summary>
Public Class rptFatturaStudio
    Inherits ReportClass

    Public Sub New()
        MyBase.New
        Me.AddTable("fattura")
        Me.AddTable("dettagli")
        Me.AddTable("intestataa")
        Me.AddTable("rptIntestazione.rpt", "intestazioni")
    End Sub

    Public Overrides Property ResourceName() As String
        Get
            Return "rptFatturaStudio.rpt"
        End Get
        Set(ByVal value As String)
            'Do nothing
        End Set
    End Property

    Public Overrides Property NewGenerator() As Boolean
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)
            'Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Return "TalleRio.rptFatturaStudio.rpt"
        End Get
        Set(ByVal value As String)
            'Do nothing
        End Set
    End Property

End Class
