Imports CrystalDecisions.CrystalReports.Engine

''' <summary>
''' Typed wrapper over rptSchedaPersonaleRendiconto.rpt: Personal statement of an owner (frmOS_SchedaPersonaleRendiconto).
''' The layout is not in the repository; with the report engine's stand-in the tables, subreports and
''' objects below are those the callers fill, and any other name asked for is added when first used.
''' </summary>
Public Class rptSchedaPersonaleRendiconto
    Inherits ReportClass

    Public Sub New()
        MyBase.New
        Me.AddTable("anagrafiche")
        Me.AddTable("rptSR_RipartizionePersonale.rpt", "ripartizioni")
        Me.AddTable("rptSR_SpesePersonali1.rpt", "spesepersonali")
        Me.AddTable("rptSR_VersamentiPersonali1.rpt", "versamenti")
        Me.AddTable("rptSR_ContiCorrenti.rpt", "MasterPrj_CStampaGenerica_Dettaglio")
        Me.AddTable("rptIntestazione.rpt", "intestazioni")
    End Sub

    Public Overrides Property ResourceName() As String
        Get
            Return "rptSchedaPersonaleRendiconto.rpt"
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
            Return "TalleRio.rptSchedaPersonaleRendiconto.rpt"
        End Get
        Set(ByVal value As String)
            'Do nothing
        End Set
    End Property

End Class
