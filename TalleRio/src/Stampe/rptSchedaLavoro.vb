Imports CrystalDecisions.CrystalReports.Engine

''' <summary>
''' Typed wrapper over rptSchedaLavoro.rpt: Work sheet with assignments and interventions (CR_CreaReportSchedaLavoro).
''' The layout is not in the repository; with the report engine's stand-in the tables, subreports and
''' objects below are those the callers fill, and any other name asked for is added when first used.
''' </summary>
Public Class rptSchedaLavoro
    Inherits ReportClass

    Public Sub New()
        MyBase.New
        Me.AddTable("schede")
        Me.AddTable("incarichi")
        Me.AddTable("interventi")
        Me.AddTable("rptSR_FirmaAmministratore.rpt", "immagini")
        Me.AddTable("rptIntestazione.rpt", "intestazioni")
    End Sub

    Public Overrides Property ResourceName() As String
        Get
            Return "rptSchedaLavoro.rpt"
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
            Return "TalleRio.rptSchedaLavoro.rpt"
        End Get
        Set(ByVal value As String)
            'Do nothing
        End Set
    End Property

End Class
