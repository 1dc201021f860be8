''' <summary>
''' Le impostazioni dell'importazione delle fatture Energrid: il fornitore dell'archivio e la cartella dei file.
''' </summary>
Public Class CFattureTelematiche_Energrid_ImpostazioniGlobali
    Inherits CFlussi_Impostazioni

    ''' <summary>
    ''' Both fields are declared before CaricaImpostazioni runs, so the stored settings have fields
    ''' to load into.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeSingolo = "Impostazioni Energrid"
        DescrizioneTabella = "Impostazioni Energrid"
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Fornitore_Energrid", PerFieldType.ftInteger, GetType(CAnagrafica), "", 0, True)
        ElencoCampi.CreaEAggiungiCampo("Cartella_File", PerFieldType.ftString, -1, False, True, "")
        CaricaImpostazioni()
    End Sub

    ''' <summary>
    ''' This is the registry record linked through Id_Fornitore_Energrid, read and set as the linked
    ''' element rather than as its id.
    ''' </summary>
    Public Property LinkEnergrid As CAnagrafica
        Get
            Return getCampo("Id_Fornitore_Energrid").LinkedElement
        End Get
        Set(value As CAnagrafica)
            getCampo("Id_Fornitore_Energrid").LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' This is the folder of the files to import, and it is empty by default.
    ''' </summary>
    Public Property CartellaFile As String
        Get
            Return getCampo("Cartella_File").AsString
        End Get
        Set(value As String)
            getCampo("Cartella_File").AsString = value
        End Set
    End Property

End Class
