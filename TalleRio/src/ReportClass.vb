' Wraps an embedded Crystal Reports layout as a typed report class, with a companion component
' that hands out fresh instances through Crystal's cached-report interface. rptCatalogo fixes the
' resource names used to load the layout and exposes its sections by position.
' CachedrptCatalogo.CreateReport builds a new rptCatalogo and passes its own Site on. Every
' overridable setting property returns a constant and ignores assignments. Option Strict and
' Option Explicit are on, so narrowing conversions must be written out and every variable
' declared.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports CrystalDecisions.CrystalReports.Engine

Public Class rptCatalogo
    Inherits ReportClass

    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' Constant name of the embedded layout; the setter discards any value, so the report always
    ''' loads the same .rpt.
    ''' </summary>
    Public Overrides Property ResourceName() As String
        Get
            Return "rptCatalogo.rpt"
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

    ''' <summary>
    ''' Root namespace plus file name, the form under which an embedded resource is named. Renaming
    ''' the .rpt or the project's root namespace without updating this string leaves the layout
    ''' unfound.
    ''' </summary>
    Public Overrides Property FullResourceName() As String
        Get
            Return "TalleRio.rptCatalogo.rpt"
        End Get
        Set(ByVal value As String)
            'Do nothing
        End Set
    End Property

    ''' <summary>
    ''' Sections are fetched by fixed index, 0 to 8 across these properties. Adding, removing or
    ''' reordering a section in the layout changes which section each property returns.
    ''' </summary>
    <Browsable(False),  _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section1 As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Return Me.ReportDefinition.Sections(0)
        End Get
    End Property

    <Browsable(False),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section2 As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Return Me.ReportDefinition.Sections(1)
        End Get
    End Property

    <Browsable(False),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property GroupHeaderSection1 As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Return Me.ReportDefinition.Sections(2)
        End Get
    End Property

    <Browsable(False),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property GroupHeaderSection2 As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Return Me.ReportDefinition.Sections(3)
        End Get
    End Property

    <Browsable(False),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section3 As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Return Me.ReportDefinition.Sections(4)
        End Get
    End Property

    <Browsable(False),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property GroupFooterSection2 As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Return Me.ReportDefinition.Sections(5)
        End Get
    End Property

    <Browsable(False),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property GroupFooterSection1 As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Return Me.ReportDefinition.Sections(6)
        End Get
    End Property

    <Browsable(False),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section4 As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Return Me.ReportDefinition.Sections(7)
        End Get
    End Property

    <Browsable(False),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section5 As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Return Me.ReportDefinition.Sections(8)
        End Get
    End Property

End Class

<ToolboxBitmapAttribute(GetType(CrystalDecisions.Shared.ExportOptions), "report.bmp")> _
Public Class CachedrptCatalogo
    Inherits Component
    Implements CrystalDecisions.ReportSource.ICachedReport


    Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a new report on every call and copies this component's Site onto it, so the report
    ''' gets whatever site the component has, Nothing when the component is not sited.
    ''' </summary>
    Public Overridable Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
        Dim report As rptCatalogo

        report = New rptCatalogo

        report.Site = Site

        Return report
    End Function

    ''' <summary>
    ''' IsCacheable reports True, ShareDBLogonInfo False and CacheTimeOut the library default. Each
    ''' setter does nothing, so none of these values can be changed at run time.
    ''' </summary>
    <Browsable(False),  _
     EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
        Get
            Return True
        End Get

        Set(ByVal value As Boolean)
            'do nothing
        End Set
    End Property

    <Browsable(False),  _
     EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Overridable Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
        Get
            Return False
        End Get

        Set(ByVal value As Boolean)
            'do nothing
        End Set
    End Property

    <Browsable(False),  _
     EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Overridable Property CacheTimeOut() As TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
        Get
            Return CrystalDecisions.ReportSource.CachedReportConstants.DEFAULT_TIMEOUT
        End Get

        Set(ByVal value As TimeSpan)
            'do nothing
        End Set
    End Property
End Class
