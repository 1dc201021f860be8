''' <summary>
''' Version history of the archive, kept as a set of parameters (nome_classe = 'CParametriDiVersione', read also by
''' FunzioniFrameWorkMS.SelectVersioneDalDb): the version the archive is at, the one it was created with and the one
''' before the last update. VersioneEseguibile is the running program's version and is not stored.
''' </summary>
Public Class CParametriDiVersione
    Inherits CSetDiParametri

    Public Sub New()
        MyBase.New()
        ElencoCampi.CreaEAggiungiCampo("Versione_Attuale_DB", PerFieldType.ftString, 50, False, True)
        ElencoCampi.CreaEAggiungiCampo("Versione_Iniziale", PerFieldType.ftString, 50, False, True)
        ElencoCampi.CreaEAggiungiCampo("Versione_Precedente", PerFieldType.ftString, 50, False, True)
    End Sub

    Public Property VersioneAttualeNelDB As String
        Get
            Return getCampo("Versione_Attuale_DB").AsString
        End Get
        Set(value As String)
            getCampo("Versione_Attuale_DB").AsString = value
        End Set
    End Property

    Public Property VersioneIniziale As String
        Get
            Return getCampo("Versione_Iniziale").AsString
        End Get
        Set(value As String)
            getCampo("Versione_Iniziale").AsString = value
        End Set
    End Property

    Public Property VersionePrecedente As String
        Get
            Return getCampo("Versione_Precedente").AsString
        End Get
        Set(value As String)
            getCampo("Versione_Precedente").AsString = value
        End Set
    End Property

    Public ReadOnly Property VersioneEseguibile As String
        Get
            Return System.Windows.Forms.Application.ProductVersion
        End Get
    End Property

    ''' <summary>
    ''' Records that the archive is now at the program's version: the version it was at becomes VersionePrecedente,
    ''' and an archive with no history gets the program's version as VersioneIniziale.
    ''' </summary>
    Public Sub RegistraVersioneEseguibile()
        If VersioneIniziale = "" Then VersioneIniziale = VersioneEseguibile
        If VersioneAttualeNelDB <> VersioneEseguibile Then
            If VersioneAttualeNelDB <> "" Then VersionePrecedente = VersioneAttualeNelDB
            VersioneAttualeNelDB = VersioneEseguibile
        End If
    End Sub
    ''' <summary>Key of the set in the parameters (one version history for the archive).</summary>
    Public Overrides Function GetValoreChiave() As String
        Return "Versione"
    End Function

End Class
