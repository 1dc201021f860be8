''' <summary>
''' Le impostazioni delle fatture telematiche di questo computer: scaricamento all'avvio (anche escludendo l'Agenzia delle Entrate) e la licenza del servizio usata.
''' </summary>
Public Class CFattureTelematiche_ImpostazioniPC
    Inherits CFlussi_Impostazioni

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Impostazioni fatture telematiche del computer"
        DescrizioneTabella = "Impostazioni fatture telematiche del computer"
        ElencoCampi.CreaEAggiungiCampo("Scarica_All_Avvio", PerFieldType.ftBoolean, 1, False, True, False)
        ElencoCampi.CreaEAggiungiCampo("Scarica_All_Avvio_Escludi_ADE", PerFieldType.ftBoolean, 1, False, True, False)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Licenza", PerFieldType.ftInteger, GetType(CMultidialogo_Licenza), "", 0, True)
        CaricaImpostazioni()
    End Sub

    Public Property ScaricaAllAvvio As Boolean
        Get
            Return getCampo("Scarica_All_Avvio").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Scarica_All_Avvio").AsBoolean = value
        End Set
    End Property

    Public Property ScaricaAllAvvio_EscludiADE As Boolean
        Get
            Return getCampo("Scarica_All_Avvio_Escludi_ADE").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Scarica_All_Avvio_Escludi_ADE").AsBoolean = value
        End Set
    End Property

    Public Property LinkLicenza As CMultidialogo_Licenza
        Get
            Return getCampo("Id_Licenza").LinkedElement
        End Get
        Set(value As CMultidialogo_Licenza)
            getCampo("Id_Licenza").LinkedElement = value
        End Set
    End Property

    ''' <summary>Le impostazioni sono per computer: la chiave è il nome del computer.</summary>
    Public Overrides Function GetValoreChiave() As String
        Return Environment.MachineName
    End Function

End Class
