''' <summary>
''' One choice offered in a pick list: a key, the text shown, the group it is listed under, an
''' ordering text and up to two program objects it stands for. Collections of CScelta may be
''' filled from a query whose columns are named like its fields (testo, gruppo, ...).
''' </summary>
Public Class CScelta
    Inherits CVirtualElement

    Private mLinkOggetto As CPerElement
    Private mLinkOggetto1 As CPerElement

    Public Sub New()
        Me.ElencoCampi.CreaEAggiungiCampo("Chiave", PerFieldType.ftString, -1, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Testo", PerFieldType.ftString, -1, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Gruppo", PerFieldType.ftString, -1, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Ordinamento", PerFieldType.ftString, -1, False, True, "")
    End Sub

    Public Property Chiave As String
        Get
            Return Me.getCampo("Chiave").AsString
        End Get
        Set(value As String)
            Me.getCampo("Chiave").AsString = value
        End Set
    End Property

    Public Property Testo As String
        Get
            Return Me.getCampo("Testo").AsString
        End Get
        Set(value As String)
            Me.getCampo("Testo").AsString = value
        End Set
    End Property

    Public Property Gruppo As String
        Get
            Return Me.getCampo("Gruppo").AsString
        End Get
        Set(value As String)
            Me.getCampo("Gruppo").AsString = value
        End Set
    End Property

    ''' <summary>Text the choices are sorted by (e.g. a yyyyMMdd date followed by a name).</summary>
    Public Property Ordinamento As String
        Get
            Return Me.getCampo("Ordinamento").AsString
        End Get
        Set(value As String)
            Me.getCampo("Ordinamento").AsString = value
        End Set
    End Property

    ''' <summary>The program object the choice stands for. Kept in memory only.</summary>
    Public Property LinkOggetto As CPerElement
        Get
            Return mLinkOggetto
        End Get
        Set(value As CPerElement)
            mLinkOggetto = value
        End Set
    End Property

    ''' <summary>A second object tied to the choice (e.g. the supplier beside the building). Kept in memory only.</summary>
    Public Property LinkOggetto1 As CPerElement
        Get
            Return mLinkOggetto1
        End Get
        Set(value As CPerElement)
            mLinkOggetto1 = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return Testo
    End Function

End Class
