Imports CrystalDecisions.CrystalReports.Engine

''' <summary>
''' Typed wrapper over rptCampiIncrociati.rpt: Cross-field summary of the condominiums (frmOS_CI_RiepilogoCondomini).
''' The layout is not in the repository; with the report engine's stand-in the tables, subreports and
''' objects below are those the callers fill, and any other name asked for is added when first used.
''' </summary>
Public Class rptCampiIncrociati
    Inherits ReportClass

    Public Sub New()
        MyBase.New
    End Sub

    Public Overrides Property ResourceName() As String
        Get
            Return "rptCampiIncrociati.rpt"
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
            Return "TalleRio.rptCampiIncrociati.rpt"
        End Get
        Set(ByVal value As String)
            'Do nothing
        End Set
    End Property

End Class
