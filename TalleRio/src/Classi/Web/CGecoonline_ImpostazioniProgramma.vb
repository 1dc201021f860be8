''' <summary>
''' Le opzioni del programma per il sito condominiale (un set di parametri per applicazione):
''' indirizzi del servizio, cosa pubblicare, come trattare i nominativi e il log.
''' </summary>
Public Class CGecoonline_ImpostazioniProgramma
    Inherits CSetDiParametri

    ''' <summary>
    ''' Declares the stored options with their defaults. Closing the log on success, notifying only
    ''' enabled users and publishing new exercises start as True; the other flags start as False and
    ''' the addresses as empty. Each property below reads its field by the same name string.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeSingolo = "Opzioni del sito condominiale"
        With ElencoCampi
            .CreaEAggiungiCampo("URL_Servizio", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("URL_Login", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("URL_IAF", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Disabilita_Nominativi_Senza_UI", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Disabilita_Nominativi_Senza_UI_Senza_Perc", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Attiva_Importa_Fatture", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Invia_Ricevi_Chiudi_Log_Se_OK", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Comunicazioni_Avvisa_Pubblicazione_Notizia", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Comunicazioni_Solo_Utenti_Abilitati", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Pubblica_Nuovi_Allegati", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Pubblica_Nuovi_Esercizi", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "", Nothing, "")
            ' Uses the same catalog key, DopoPubblicazioneDocumento, as the Id_Dopo_Pubblicazione
            ' field of CGecoonline_Documento.
            .CreaEAggiungiCampoLinker("Id_Dopo_Pubblicazione_Documento", PerFieldType.ftInteger, GetType(CCatalogo), "Dopo la pubblicazione", 0, True, False, 0, "DopoPubblicazioneDocumento", Nothing)
        End With
    End Sub

    ''' <summary>
    ''' The key includes the application name, so each application reads its own set of options. An
    ''' application named X uses the key Gecoonline_X.
    ''' </summary>
    Public Overrides Function GetValoreChiave() As String
        Return "Gecoonline_" & MainInstaller.Applicazione_GetNome
    End Function

    Public Property URL_Servizio As String
        Get
            Return getCampo("URL_Servizio").AsString
        End Get
        Set(value As String)
            getCampo("URL_Servizio").AsString = value
        End Set
    End Property

    Public Property URL_Login As String
        Get
            Return getCampo("URL_Login").AsString
        End Get
        Set(value As String)
            getCampo("URL_Login").AsString = value
        End Set
    End Property

    Public Property URL_IAF As String
        Get
            Return getCampo("URL_IAF").AsString
        End Get
        Set(value As String)
            getCampo("URL_IAF").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' This flag and the others with only a getter are changed only through their fields, not
    ''' through properties.
    ''' </summary>
    Public ReadOnly Property DisabilitaNominativiSenzaUI As Boolean
        Get
            Return getCampo("Disabilita_Nominativi_Senza_UI").AsBoolean
        End Get
    End Property

    Public ReadOnly Property DisabilitaNominativiSenzaUISenzaPercentualeBilancio As Boolean
        Get
            Return getCampo("Disabilita_Nominativi_Senza_UI_Senza_Perc").AsBoolean
        End Get
    End Property

    Public ReadOnly Property AttivaImportaFatture As Boolean
        Get
            Return getCampo("Attiva_Importa_Fatture").AsBoolean
        End Get
    End Property

    Public ReadOnly Property InviaRicevi_ChiudiLogSeOK As Boolean
        Get
            Return getCampo("Invia_Ricevi_Chiudi_Log_Se_OK").AsBoolean
        End Get
    End Property

    Public Property Comunicazioni_AvvisaPubblicazione_Notizia As Boolean
        Get
            Return getCampo("Comunicazioni_Avvisa_Pubblicazione_Notizia").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Comunicazioni_Avvisa_Pubblicazione_Notizia").AsBoolean = value
        End Set
    End Property

    Public Property Comunicazioni_SoloUtentiAbilitati As Boolean
        Get
            Return getCampo("Comunicazioni_Solo_Utenti_Abilitati").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Comunicazioni_Solo_Utenti_Abilitati").AsBoolean = value
        End Set
    End Property

    Public ReadOnly Property PubblicaNuoviAllegati As Boolean
        Get
            Return getCampo("Pubblica_Nuovi_Allegati").AsBoolean
        End Get
    End Property

    Public ReadOnly Property PubblicaNuoviEsercizi As Boolean
        Get
            Return getCampo("Pubblica_Nuovi_Esercizi").AsBoolean
        End Get
    End Property

    ''' <summary>
    ''' Reads the linked catalog entry through the link field; there is no setter here.
    ''' </summary>
    Public ReadOnly Property LinkDopoPubblicazioneDocumento As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Dopo_Pubblicazione_Documento"), CPerLinkField).LinkedElement
        End Get
    End Property

    ''' <summary>Le opzioni di pubblicazione di un esercizio (lette dall'archivio).</summary>
    Public Function GetOpzioniEsercizio(pEsercizio As CEsercizio) As CGecoonline_OpzioniEsercizio
        ' Only binds the exercise to a new options object; nothing else is set here, so any values
        ' come from CGecoonline_OpzioniEsercizio once LinkEsercizio is assigned.
        Dim vOpzioni As New CGecoonline_OpzioniEsercizio
        vOpzioni.LinkEsercizio = pEsercizio
        Return vOpzioni
    End Function

    ''' <summary>
    ''' The empty override means that calling Annulla on these options does nothing, and the base
    ''' behaviour is not run.
    ''' </summary>
    Public Overrides Sub Annulla(vSender As Object)
    End Sub

End Class
