Imports CrystalDecisions.CrystalReports.Engine

''' <summary>
''' Typed wrapper over rptRicevutaVersamento.rpt: Payment receipt (frmOS_RicevutaVersamento).
''' The layout is not in the repository; with the report engine's stand-in the tables, subreports and
''' objects below are those the callers fill, and any other name asked for is added when first used.
''' </summary>
Public Class rptRicevutaVersamento
    Inherits ReportClass

    Public Sub New()
        MyBase.New
        Me.AddTable("MasterPrj_CCR_Item1")
        Me.AddTable("rptSR_FirmaAmministratore.rpt", "immagini")
        Me.AddTable("rptSR_FirmaAmministratore.rpt - 01", "immagini")
        Me.AddTable("rptSR_FirmaAmministratore.rpt  - lettera", "immagini")
        Me.AddTable("rptSR_FirmaAmministratore.rpt  - lettera 2", "immagini")
        Me.AddTable("rptIntestazione.rpt - lettera", "intestazioni")
        Me.AddTable("rptIntestazione.rpt - lettera 2", "intestazioni")
        Me.AddTable("rptIntestazione 1.rpt", "intestazioni")
        Me.AddTable("rptIntestazione 2.rpt", "intestazioni")
        Me.AddTable("rptSR_RicevutaVersamento.rpt", "MasterPrj_CCR_Item1")
        Me.AddTable("rptSR_RicevutaVersamento.rpt - 01", "MasterPrj_CCR_Item1")
        Me.AddTable("rptSR_RicevutaVersamento.rpt - lettera", "MasterPrj_CCR_Item1")
        Me.AddBoxObject(4, "boxNumeroRicevuta")
    End Sub

    Public Overrides Property ResourceName() As String
        Get
            Return "rptRicevutaVersamento.rpt"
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
            Return "TalleRio.rptRicevutaVersamento.rpt"
        End Get
        Set(ByVal value As String)
            'Do nothing
        End Set
    End Property

End Class
