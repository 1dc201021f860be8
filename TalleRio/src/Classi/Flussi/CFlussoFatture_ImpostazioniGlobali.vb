''' <summary>
''' Le impostazioni dei flussi di fatture delle utenze: il fornitore dell'archivio di ogni gestore (ENEL, EON, UNOGAS...), la conferma dei pagamenti e gli allegati.
''' </summary>
Public Class CFlussoFatture_ImpostazioniGlobali
    Inherits CFlussi_Impostazioni

    ''' <summary>
    ''' Registers the general options, then one supplier link per utility provider. All the supplier
    ''' links point to CAnagrafica and default to 0. The saved values are loaded last.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeSingolo = "Impostazioni flussi fatture utenze"
        DescrizioneTabella = "Impostazioni flussi fatture utenze"
        ' Default True, while the related Conferma_Solo_I_Pagamenti_Scaduti starts False. The two
        ' are stored as separate fields.
        ElencoCampi.CreaEAggiungiCampo("Conferma_I_Pagamenti", PerFieldType.ftBoolean, 1, False, True, True)
        ElencoCampi.CreaEAggiungiCampo("Conferma_Solo_I_Pagamenti_Scaduti", PerFieldType.ftBoolean, 1, False, True, False)
        ' A boolean option with default False, stored like the others under its own field name.
        ElencoCampi.CreaEAggiungiCampo("Gecoonline", PerFieldType.ftBoolean, 1, False, True, False)
        ' Together with Conferma_I_Pagamenti, this is the only option that starts as True.
        ElencoCampi.CreaEAggiungiCampo("Importa_PDF", PerFieldType.ftBoolean, 1, False, True, True)
        ElencoCampi.CreaEAggiungiCampo("Separa_Condomini_In_Report", PerFieldType.ftBoolean, 1, False, True, False)
        ' From here on, each provider has its own linker field. Adding a provider needs a field
        ' here and a matching Link property below that uses the same field name.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Fornitore_AM_Casalese", PerFieldType.ftInteger, GetType(CAnagrafica), "", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Fornitore_Dolomiti_Energia", PerFieldType.ftInteger, GetType(CAnagrafica), "", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Fornitore_Duferco", PerFieldType.ftInteger, GetType(CAnagrafica), "", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Fornitore_Enel", PerFieldType.ftInteger, GetType(CAnagrafica), "", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Fornitore_Energrid", PerFieldType.ftInteger, GetType(CAnagrafica), "", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Fornitore_EON", PerFieldType.ftInteger, GetType(CAnagrafica), "", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Fornitore_Erreci", PerFieldType.ftInteger, GetType(CAnagrafica), "", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Fornitore_GeoNordEst", PerFieldType.ftInteger, GetType(CAnagrafica), "", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Fornitore_MBS", PerFieldType.ftInteger, GetType(CAnagrafica), "", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Fornitore_Simecom", PerFieldType.ftInteger, GetType(CAnagrafica), "", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Fornitore_TMAX", PerFieldType.ftInteger, GetType(CAnagrafica), "", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Fornitore_Unogas", PerFieldType.ftInteger, GetType(CAnagrafica), "", 0, True)
        ' Comes after every field is registered. While class models are being initialized, it
        ' returns without reading anything. A read error is logged rather than thrown, so
        ' construction still completes, with the defaults above kept.
        CaricaImpostazioni()
    End Sub

    ''' <summary>
    ''' Each accessor reaches its field through getCampo by the name registered in the constructor.
    ''' Because the name is a string, a misspelling is not caught when compiling.
    ''' </summary>
    Public Property ConfermaIPagamenti As Boolean
        Get
            Return getCampo("Conferma_I_Pagamenti").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Conferma_I_Pagamenti").AsBoolean = value
        End Set
    End Property

    Public Property ConfermaSoloIPagamentiScaduti As Boolean
        Get
            Return getCampo("Conferma_Solo_I_Pagamenti_Scaduti").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Conferma_Solo_I_Pagamenti_Scaduti").AsBoolean = value
        End Set
    End Property

    Public Property Gecoonline As Boolean
        Get
            Return getCampo("Gecoonline").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Gecoonline").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Read and written through AsBoolean like the other options. Only its field name distinguishes
    ''' it.
    ''' </summary>
    Public Property ImportaPDF As Boolean
        Get
            Return getCampo("Importa_PDF").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Importa_PDF").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Default False, like every option except the payment confirmation and the PDF import.
    ''' </summary>
    Public Property SeparaCondominiInReport As Boolean
        Get
            Return getCampo("Separa_Condomini_In_Report").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Separa_Condomini_In_Report").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Each Link property from here on follows the same pattern over its own Id_Fornitore_ field,
    ''' reading and assigning the linked CAnagrafica. Only the field name changes from one property
    ''' to the next.
    ''' </summary>
    Public Property LinkAMCasalese As CAnagrafica
        Get
            Return getCampo("Id_Fornitore_AM_Casalese").LinkedElement
        End Get
        Set(value As CAnagrafica)
            getCampo("Id_Fornitore_AM_Casalese").LinkedElement = value
        End Set
    End Property

    Public Property LinkDolomitiEnergia As CAnagrafica
        Get
            Return getCampo("Id_Fornitore_Dolomiti_Energia").LinkedElement
        End Get
        Set(value As CAnagrafica)
            getCampo("Id_Fornitore_Dolomiti_Energia").LinkedElement = value
        End Set
    End Property

    Public Property LinkDuferco As CAnagrafica
        Get
            Return getCampo("Id_Fornitore_Duferco").LinkedElement
        End Get
        Set(value As CAnagrafica)
            getCampo("Id_Fornitore_Duferco").LinkedElement = value
        End Set
    End Property

    Public Property LinkEnel As CAnagrafica
        Get
            Return getCampo("Id_Fornitore_Enel").LinkedElement
        End Get
        Set(value As CAnagrafica)
            getCampo("Id_Fornitore_Enel").LinkedElement = value
        End Set
    End Property

    Public Property LinkEnergrid As CAnagrafica
        Get
            Return getCampo("Id_Fornitore_Energrid").LinkedElement
        End Get
        Set(value As CAnagrafica)
            getCampo("Id_Fornitore_Energrid").LinkedElement = value
        End Set
    End Property

    Public Property LinkEON As CAnagrafica
        Get
            Return getCampo("Id_Fornitore_EON").LinkedElement
        End Get
        Set(value As CAnagrafica)
            getCampo("Id_Fornitore_EON").LinkedElement = value
        End Set
    End Property

    Public Property LinkErreci As CAnagrafica
        Get
            Return getCampo("Id_Fornitore_Erreci").LinkedElement
        End Get
        Set(value As CAnagrafica)
            getCampo("Id_Fornitore_Erreci").LinkedElement = value
        End Set
    End Property

    Public Property LinkGeoNordEst As CAnagrafica
        Get
            Return getCampo("Id_Fornitore_GeoNordEst").LinkedElement
        End Get
        Set(value As CAnagrafica)
            getCampo("Id_Fornitore_GeoNordEst").LinkedElement = value
        End Set
    End Property

    Public Property LinkMBS As CAnagrafica
        Get
            Return getCampo("Id_Fornitore_MBS").LinkedElement
        End Get
        Set(value As CAnagrafica)
            getCampo("Id_Fornitore_MBS").LinkedElement = value
        End Set
    End Property

    Public Property LinkSimecom As CAnagrafica
        Get
            Return getCampo("Id_Fornitore_Simecom").LinkedElement
        End Get
        Set(value As CAnagrafica)
            getCampo("Id_Fornitore_Simecom").LinkedElement = value
        End Set
    End Property

    Public Property LinkTMAX As CAnagrafica
        Get
            Return getCampo("Id_Fornitore_TMAX").LinkedElement
        End Get
        Set(value As CAnagrafica)
            getCampo("Id_Fornitore_TMAX").LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' The last provider link. Its field name must match the one registered in the constructor
    ''' exactly.
    ''' </summary>
    Public Property LinkUnogas As CAnagrafica
        Get
            Return getCampo("Id_Fornitore_Unogas").LinkedElement
        End Get
        Set(value As CAnagrafica)
            getCampo("Id_Fornitore_Unogas").LinkedElement = value
        End Set
    End Property

End Class
