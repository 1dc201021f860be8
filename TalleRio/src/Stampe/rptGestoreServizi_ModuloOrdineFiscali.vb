Imports CrystalDecisions.CrystalReports.Engine

''' <summary>
''' Typed wrapper over rptGestoreServizi_ModuloOrdineFiscali.rpt: Order form of the tax services (frmOS_Fiscali_ModuloOrdine).
''' The layout is not in the repository; with the report engine's stand-in the tables, subreports and
''' objects below are those the callers fill, and any other name asked for is added when first used.
''' </summary>
Public Class rptGestoreServizi_ModuloOrdineFiscali
    Inherits ReportClass

    Public Sub New()
        MyBase.New
    End Sub

    Public Overrides Property ResourceName() As String
        Get
            Return "rptGestoreServizi_ModuloOrdineFiscali.rpt"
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
            Return "TalleRio.rptGestoreServizi_ModuloOrdineFiscali.rpt"
        End Get
        Set(ByVal value As String)
            'Do nothing
        End Set
    End Property

End Class
