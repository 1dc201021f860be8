''' <summary>
''' Le impostazioni dell'importazione delle fatture Multidialogo: se è attiva, il fornitore dell'archivio e la conferma dei pagamenti.
''' </summary>
Public Class CFattureTelematiche_Multidialogo_ImpostazioniGlobali
    Inherits CFlussi_Impostazioni

    ''' <summary>
    ''' These settings form a record of their own, separate from
    ''' CFattureTelematiche_ImpostazioniGlobali, even where the field names repeat.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeSingolo = "Impostazioni fatture Multidialogo"
        DescrizioneTabella = "Impostazioni fatture Multidialogo"
        ' Attiva defaults to False, so the Multidialogo import starts switched off.
        ElencoCampi.CreaEAggiungiCampo("Attiva", PerFieldType.ftBoolean, 1, False, True, False)
        ' The supplier is stored as an integer id linked to CAnagrafica, with 0 meaning none
        ' chosen.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Fornitore", PerFieldType.ftInteger, GetType(CAnagrafica), "", 0, True)
        ' Declared here with a default of False, while the field of the same name in the global
        ' settings defaults to True.
        ElencoCampi.CreaEAggiungiCampo("Conferma_I_Pagamenti", PerFieldType.ftBoolean, 1, False, True, False)
        ' Called after the three fields exist, so the load can fill each of them.
        CaricaImpostazioni()
    End Sub

    Public Property Attiva As Boolean
        Get
            Return getCampo("Attiva").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Attiva").AsBoolean = value
        End Set
    End Property

    Public Property LinkFornitore As CAnagrafica
        Get
            Return getCampo("Id_Fornitore").LinkedElement
        End Get
        Set(value As CAnagrafica)
            getCampo("Id_Fornitore").LinkedElement = value
        End Set
    End Property

    Public Property ConfermaIPagamenti As Boolean
        Get
            Return getCampo("Conferma_I_Pagamenti").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Conferma_I_Pagamenti").AsBoolean = value
        End Set
    End Property

End Class
