''' <summary>
''' Le impostazioni del servizio fatture elettroniche di questo computer: la cartella di lavoro dei file scaricati.
''' </summary>
Public Class CFattureTelematiche_FattureElettroniche_ImpostazioniServizio_PC
    Inherits CFlussi_Impostazioni

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Impostazioni fatture elettroniche del computer"
        DescrizioneTabella = "Impostazioni fatture elettroniche del computer"
        ElencoCampi.CreaEAggiungiCampo("Cartella_Lavoro", PerFieldType.ftString, -1, False, True, "")
        CaricaImpostazioni()
    End Sub

    Public Property CartellaLavoro As String
        Get
            Return getCampo("Cartella_Lavoro").AsString
        End Get
        Set(value As String)
            getCampo("Cartella_Lavoro").AsString = value
        End Set
    End Property

    Public Overrides Function GetValoreChiave() As String
        Return Environment.MachineName
    End Function

End Class
