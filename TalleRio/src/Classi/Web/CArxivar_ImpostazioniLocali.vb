''' <summary>
''' Le impostazioni di Arxivar di questa postazione (un set di parametri per macchina): il
''' programma da avviare e la cartella in cui esportare i documenti da archiviare.
''' </summary>
Public Class CArxivar_ImpostazioniLocali
    Inherits CSetDiParametri

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Impostazioni Arxivar di questa postazione"
        ElencoCampi.CreaEAggiungiCampo("Exe_Arxivar_Locale", PerFieldType.ftPath, -1, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Cartella_Esporta_Arxivar_Locale", PerFieldType.ftPath, -1, False, True, "", Nothing, "", Nothing, "")
    End Sub

    Public Overrides Function GetValoreChiave() As String
        Return "Arxivar_" & Environment.MachineName
    End Function

    Public Property ExeArxivarLocale As String
        Get
            Return getCampo("Exe_Arxivar_Locale").AsString
        End Get
        Set(value As String)
            getCampo("Exe_Arxivar_Locale").AsString = value
        End Set
    End Property

    Public Property CartellaEsportaArxivarLocale As String
        Get
            Return getCampo("Cartella_Esporta_Arxivar_Locale").AsString
        End Get
        Set(value As String)
            getCampo("Cartella_Esporta_Arxivar_Locale").AsString = value
        End Set
    End Property

    Public Overrides Sub Annulla(vSender As Object)
    End Sub

End Class
