''' <summary>
''' Un documento pubblicato sul sito condominiale: i suoi allegati (con i diritti di chi li
''' vede) e cosa fare dopo la pubblicazione (notizia o comunicazione). Tabella
''' GecoonlineDocumenti.
''' </summary>
Public Class CGecoonline_Documento
    Inherits CPerElement

    Private mAllegati As CPerDetails

    Public Sub New()
        MyBase.New()
        NomeTabella = "GecoonlineDocumenti"
        DescrizioneTabella = "Documenti del sito condominiale"
        NomeSingolo = "Documento del sito condominiale"
        NomeSequence = "Seq" & NomeTabella
        With ElencoCampi
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, Today.Date, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "").CampoDescrittivo = True
            .CreaEAggiungiCampoLinker("Id_Dopo_Pubblicazione", PerFieldType.ftInteger, GetType(CCatalogo), "Dopo la pubblicazione", 0, True, False, 0, "DopoPubblicazioneDocumento", Nothing)
        End With
    End Sub

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim vJoins As New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Oggetto", getCampo("Id")))
        CType(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CAllegato), vJoins, "Allegati")
    End Sub

    Public Property LinkDopoPubblicazione As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Dopo_Pubblicazione"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Dopo_Pubblicazione"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public ReadOnly Property Allegati As CPerDetails
        Get
            ElencoDettagli.Carica(mAllegati, GetType(CAllegato))
            Return mAllegati
        End Get
    End Property

    ''' <summary>Il (primo) allegato del documento, Nothing se non ne ha.</summary>
    Public ReadOnly Property GetAllegato As CAllegato
        Get
            If Allegati.Validi.Count = 0 Then Return Nothing
            Return CType(Allegati.Validi(0), CAllegato)
        End Get
    End Property

    ''' <summary>
    ''' Crea la notizia della pubblicazione (titolo e diritti dell'allegato) e la apre.
    ''' </summary>
    Public Sub DoInviaNotizia()
        Dim vAllegato As CAllegato = GetAllegato
        If vAllegato Is Nothing Then Exit Sub
        Dim vNotizia As New CGecoonline_Notizia
        vNotizia.Data = vAllegato.Data
        vNotizia.Titolo = "Pubblicazione " & vAllegato.Descrizione
        vNotizia.Descrizione = "È stato pubblicato il documento """ & vAllegato.Descrizione & """"
        For Each vDiritto As CDiritto In vAllegato.DirittiGecoonline.Validi(True)
            vNotizia.Diritti.AggiungiNuovo(vDiritto)
        Next
        vNotizia.RichiamaModificaModale(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Prepara un flusso di postalizzazione (email) per avvisare della pubblicazione chi ha
    ''' diritto a vedere l'allegato; con pChiedi lo apre per la conferma.
    ''' </summary>
    Public Sub DoInviaComunicazione(pChiedi As Boolean)
        Dim vAllegato As CAllegato = GetAllegato
        If vAllegato Is Nothing Then Exit Sub
        Dim vFlusso As New CMultidialogo_Flusso
        vFlusso.Inizializza()
        vFlusso.Descrizione = "Pubblicazione " & vAllegato.Descrizione
        vFlusso.OggettoEmail = vFlusso.Descrizione
        vFlusso.TestoEmail = "È stato pubblicato sul sito condominiale il documento """ & vAllegato.Descrizione & """"
        If pChiedi Then vFlusso.RichiamaModifica()
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return getCampo("Descrizione").AsString
    End Function

End Class
