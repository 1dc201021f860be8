''' <summary>
''' A record of the services table: the licence, its support fee, its workstations and every service bought with it
''' (per studio or per condominium). Records are written only from the licence server's answers
''' (CGestoreServizi.ScaricaDatiOnline); Codice is the service code (e.g. "GECO", "CAFI", "EFATT"), Campo_01..08 hold
''' the data of the single kinds (e.g. the workstation's name and machine code).
''' </summary>
Public Class CGestoreServizio
    Inherits CPerElement

    Public Const NUMERO_CAMPI_GENERICI As Integer = 8

    Private mSeleziona As Boolean

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "GestoreServizi"
        Me.DescrizioneTabella = "Licenza, postazioni e servizi"
        Me.NomeSingolo = "Servizio"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        Me.VersioneUltimaModificaStruttura = New Version(2, 62)
        Me.ElencoCampi.CreaEAggiungiCampo("Codice", PerFieldType.ftString, 20, False, True)
        Me.ElencoCampi.CreaEAggiungiCampo("Descrizione_Servizio", PerFieldType.ftString, MainDB.MaxStringLength, False, True)
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo))
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Rivenditore", PerFieldType.ftInteger, GetType(CCatalogo))
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Servizio_Principale", PerFieldType.ftInteger, GetType(CGestoreServizi_Principale))
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio))
        Me.ElencoCampi.CreaEAggiungiCampo("In_Uso", PerFieldType.ftBoolean, 1, False, True)
        Me.ElencoCampi.CreaEAggiungiCampo("Principale", PerFieldType.ftBoolean, 1, False, True)
        Me.ElencoCampi.CreaEAggiungiCampo("Data_Scadenza", PerFieldType.ftDateTime, 0, False, True)
        Me.ElencoCampi.CreaEAggiungiCampo("Codice_Attivazione", PerFieldType.ftString, MainDB.MaxStringLength, False, True)
        Me.ElencoCampi.CreaEAggiungiCampo("Codice_Verifica", PerFieldType.ftString, MainDB.MaxStringLength, False, True)
        Me.ElencoCampi.CreaEAggiungiCampo("Numero_Postazioni", PerFieldType.ftInteger, 0, False, True)
        Me.ElencoCampi.CreaEAggiungiCampo("Numero_Condomini", PerFieldType.ftInteger, 0, False, True)
        Me.ElencoCampi.CreaEAggiungiCampo("Data_Ultimo_Aggiornamento", PerFieldType.ftDateTime, 0, False, True)
        For lIndice As Integer = 1 To NUMERO_CAMPI_GENERICI
            Me.ElencoCampi.CreaEAggiungiCampo("Campo_" & lIndice.ToString("00"), PerFieldType.ftString, MainDB.MaxStringLength, False, True)
        Next
    End Sub

    ''' <summary>The service code ("GECO" licence, "CAN" support fee, "PDL" workstation, "CAFI", "EFATT"...).</summary>
    Public Property Codice As String
        Get
            Return getCampo("Codice").AsString
        End Get
        Set(value As String)
            getCampo("Codice").AsString = value
        End Set
    End Property

    Public Property DescrizioneServizio As String
        Get
            Return getCampo("Descrizione_Servizio").AsString
        End Get
        Set(value As String)
            getCampo("Descrizione_Servizio").AsString = value
        End Set
    End Property

    ''' <summary>The service type in the catalogue (Valore = service code, DescrizioneBreve = folder name).</summary>
    Public Property LinkTipo As CCatalogo
        Get
            Return CType(getCampo("Id_Tipo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            CType(getCampo("Id_Tipo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>The reseller of the service (its Valore is an eRivenditore).</summary>
    Public Property LinkRivenditore As CCatalogo
        Get
            Return CType(getCampo("Id_Rivenditore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            CType(getCampo("Id_Rivenditore"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return CType(getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            CType(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>True when the server reports the service as bought and in use.</summary>
    Public Property InUso As Boolean
        Get
            Return getCampo("In_Uso").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("In_Uso").AsBoolean = value
        End Set
    End Property

    ''' <summary>For a workstation: the studio's main workstation.</summary>
    Public Property Principale As Boolean
        Get
            Return getCampo("Principale").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Principale").AsBoolean = value
        End Set
    End Property

    Public Property DataScadenza As Date
        Get
            Return getCampo("Data_Scadenza").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Scadenza").AsDateTime = value
        End Set
    End Property

    ''' <summary>The activation code the licence server issued for this service.</summary>
    Public Property CodiceAttivazione As String
        Get
            Return getCampo("Codice_Attivazione").AsString
        End Get
        Set(value As String)
            getCampo("Codice_Attivazione").AsString = value
        End Set
    End Property

    ''' <summary>The code the licence server confirmed at the last download; it must equal CodiceAttivazione.</summary>
    Public Property CodiceVerifica As String
        Get
            Return getCampo("Codice_Verifica").AsString
        End Get
        Set(value As String)
            getCampo("Codice_Verifica").AsString = value
        End Set
    End Property

    Public Property NumeroPostazioni As Integer
        Get
            Return getCampo("Numero_Postazioni").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Numero_Postazioni").AsInteger = value
        End Set
    End Property

    Public Property NumeroCondomini As Integer
        Get
            Return getCampo("Numero_Condomini").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Numero_Condomini").AsInteger = value
        End Set
    End Property

    Public Property DataUltimoAggiornamento As Date
        Get
            Return getCampo("Data_Ultimo_Aggiornamento").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Ultimo_Aggiornamento").AsDateTime = value
        End Set
    End Property

    ''' <summary>Marks the record in an order form (not stored).</summary>
    Public Property Seleziona As Boolean
        Get
            Return mSeleziona
        End Get
        Set(value As Boolean)
            mSeleziona = value
        End Set
    End Property

End Class
