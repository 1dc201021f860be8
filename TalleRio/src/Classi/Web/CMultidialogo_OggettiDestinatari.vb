''' <summary>
''' Un gruppo di un flusso di postalizzazione: degli oggetti (allegati, il testo email o il testo
''' SMS) e i destinatari che li ricevono. Tabella MultidialogoOggettiDestinatari.
''' </summary>
Public Class CMultidialogo_OggettiDestinatari
    Inherits CPerElement

    Private mOggetti As CPerDetails
    Private mDestinatari As CPerDetails

    ''' <summary>Il gruppo va scaricato (non salvato) col flusso quando resta senza dati validi.</summary>
    Public Property Scarica As Boolean = False

    ''' <summary>
    ''' The sequence name is built from the table name, so it becomes
    ''' "SeqMultidialogoOggettiDestinatari". The constructor registers only two columns here: the
    ''' link to the flow and the integer group type. All other data lives in the detail collections
    ''' declared in DoLoadDetails.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeTabella = "MultidialogoOggettiDestinatari"
        DescrizioneTabella = "Multidialogo - oggetti e destinatari"
        NomeSingolo = "Postalizzazione - oggetti e destinatari"
        NomeSequence = "Seq" & NomeTabella

        ' This linker column stores the owning flow. LinkFlusso reads and writes it through the
        ' linked element rather than the raw integer.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Multidialogo_Flusso", PerFieldType.ftInteger, GetType(CMultidialogo_Flusso), "", 0, False, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampo("Tipo_Oggetti", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
    End Sub

    ''' <summary>
    ''' Declares two detail collections, both joined on their Id_Oggetti_Destinatari column to this
    ''' record's Id: "Oggetti" of CMultidialogo_Oggetto and "Destinatari" of
    ''' CMultidialogo_Destinatario. The types passed here match the ones the Oggetti and Destinatari
    ''' getters hand to ElencoDettagli.Carica.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim vDettagli As CPerCollDetails = CType(vSender, CPerCollDetails)
        Dim vJoins As New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Oggetti_Destinatari", getCampo("Id")))
        vDettagli.AggiungiDettagli(0, 0, GetType(CMultidialogo_Oggetto), vJoins, "Oggetti")
        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Oggetti_Destinatari", getCampo("Id")))
        vDettagli.AggiungiDettagli(0, 0, GetType(CMultidialogo_Destinatario), vJoins, "Destinatari")
    End Sub

    Public Property LinkFlusso As CMultidialogo_Flusso
        Get
            Return DirectCast(getCampo("Id_Multidialogo_Flusso"), CPerLinkField).LinkedElement
        End Get
        Set(value As CMultidialogo_Flusso)
            DirectCast(getCampo("Id_Multidialogo_Flusso"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property TipoOggetti As eMD_TipoOggetti
        Get
            ' The stored integer is cast straight to the enum, so a value with no matching member
            ' passes through without an error.
            Return CType(getCampo("Tipo_Oggetti").AsInteger, eMD_TipoOggetti)
        End Get
        Set(value As eMD_TipoOggetti)
            getCampo("Tipo_Oggetti").AsInteger = CInt(value)
        End Set
    End Property

    Public ReadOnly Property Oggetti As CPerDetails
        Get
            ' Each access goes through ElencoDettagli.Carica with the detail type before returning
            ' the field. Use the property rather than mOggetti so that this step is not skipped;
            ' the same holds for Destinatari.
            ElencoDettagli.Carica(mOggetti, GetType(CMultidialogo_Oggetto))
            Return mOggetti
        End Get
    End Property

    Public ReadOnly Property Destinatari As CPerDetails
        Get
            ElencoDettagli.Carica(mDestinatari, GetType(CMultidialogo_Destinatario))
            Return mDestinatari
        End Get
    End Property

    ''' <summary>
    ''' I testi email e SMS sono dati temporanei: il gruppo vale anche senza destinatari.
    ''' </summary>
    Public ReadOnly Property IsTipoConDatiTemporanei As Boolean
        Get
            Return TipoOggetti = eMD_TipoOggetti.TestoEmail OrElse TipoOggetti = eMD_TipoOggetti.Sms
        End Get
    End Property

    ''' <summary>
    ''' Il gruppo ha almeno un oggetto valido e almeno un destinatario valido; con
    ''' pConDatiTemporanei bastano gli oggetti.
    ''' </summary>
    Public Function ContieneDatiValidi(Optional pConDatiTemporanei As Boolean = False) As Boolean
        ' Objects are checked first, so a group with no valid objects is invalid even when
        ' pConDatiTemporanei is True. For example, 2 objects and 0 recipients gives False by
        ' default and True with pConDatiTemporanei; 0 objects and 3 recipients gives False either
        ' way.
        If Oggetti.Validi.Count = 0 Then Return False
        If pConDatiTemporanei Then Return True
        Return Destinatari.Validi.Count > 0
    End Function

    ''' <summary>
    ''' Aggiunge un destinatario con i dati di invio dati; le parole chiave del testo in
    ''' pKeyWords. Restituisce il destinatario aggiunto.
    ''' </summary>
    Public Function AggiungiDestinatario(pAnagrafica As CAnagrafica, pDatiInvio As MD_DatiTipoInvioDestinatario, Optional pKeyWords As String = "", Optional pInviareA As String = "") As CMultidialogo_Destinatario
        ' The recipient is created through the Destinatari collection, so it already belongs to
        ' the group. All its links are copied from pDatiInvio. KeyWords is assigned only when
        ' non-empty, so an empty argument leaves the new recipient's own value.
        Dim vDestinatario As CMultidialogo_Destinatario = Destinatari.AggiungiNuovo()
        vDestinatario.LinkOggettiDestinatari = Me
        vDestinatario.LinkAnagrafica = pAnagrafica
        vDestinatario.LinkRecapito = pDatiInvio.Recapito
        vDestinatario.LinkIndirizzo = pDatiInvio.Indirizzo
        vDestinatario.LinkTipoInvio = pDatiInvio.CatalogoInvio
        vDestinatario.LinkDeliveryTypePosta = pDatiInvio.DeliveryTypePosta
        vDestinatario.LinkVector = pDatiInvio.Vector
        If pKeyWords <> "" Then vDestinatario.KeyWords = pKeyWords
        Return vDestinatario
    End Function

    ''' <summary>Aggiunge un file (o, con percorso vuoto, un oggetto da completare).</summary>
    Public Function AggiungiDocumento(pPercorso As String, pPermettiDocumentiPersonali As Boolean, Optional pVerificaEsistenza As Boolean = True) As CMultidialogo_Oggetto
        ' An empty path skips both the duplicate check and the file check, so several path-less
        ' objects can be added. A path already present among the valid objects returns that object
        ' before the file system is checked. A missing file shows a message and returns Nothing,
        ' which callers must handle.
        If pPercorso <> "" Then
            Dim vEsistente As CMultidialogo_Oggetto = EsisteDocumento(pPercorso)
            If vEsistente IsNot Nothing Then Return vEsistente
            If pVerificaEsistenza AndAlso Not My.Computer.FileSystem.FileExists(pPercorso) Then
                MSMsgBox("Il file """ & pPercorso & """ non esiste", , MsgBoxStyle.Exclamation)
                Return Nothing
            End If
        End If
        Dim vOggetto As CMultidialogo_Oggetto = Oggetti.AggiungiNuovo()
        vOggetto.LinkOggettiDestinatari = Me
        vOggetto.Percorso = pPercorso
        Return vOggetto
    End Function

    Public Function AggiungiTesto(pTesto As String) As CMultidialogo_Oggetto
        ' Unlike AggiungiDocumento, there is no duplicate check here; call EsisteTesto first if
        ' the same text must not be added twice.
        Dim vOggetto As CMultidialogo_Oggetto = Oggetti.AggiungiNuovo()
        vOggetto.LinkOggettiDestinatari = Me
        vOggetto.Testo = pTesto
        Return vOggetto
    End Function

    Public Function EsisteDocumento(pPercorso As String) As CMultidialogo_Oggetto
        For Each vOggetto As CMultidialogo_Oggetto In Oggetti.Validi
            ' The match ignores case with an ordinal comparison, so "C:\A.pdf" matches "c:\a.PDF".
            If String.Equals(vOggetto.Percorso, pPercorso, StringComparison.OrdinalIgnoreCase) Then Return vOggetto
        Next
        Return Nothing
    End Function

    Public Function EsisteTesto(pTesto As String) As CMultidialogo_Oggetto
        For Each vOggetto As CMultidialogo_Oggetto In Oggetti.Validi
            ' Only objects without a path are compared, so a file object that also carries the
            ' same text is not returned.
            If vOggetto.Percorso = "" AndAlso vOggetto.Testo = pTesto Then Return vOggetto
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Il primo destinatario valido per l'anagrafica, col tipo di invio e il testo "inviare a"
    ''' dati (quando indicati).
    ''' </summary>
    Public Function EsisteDestinatario(pAnagrafica As CAnagrafica, Optional pTipoInvio As CCatalogo = Nothing, Optional pInviareA As String = "") As CMultidialogo_Destinatario
        For Each vDestinatario As CMultidialogo_Destinatario In Destinatari.Validi
            ' Each filter applies only when its argument is set. When an anagrafica is given,
            ' recipients with no anagrafica are skipped. The first match in the order of Validi is
            ' returned.
            If AssignedAndSet(pAnagrafica) AndAlso (Not AssignedAndSet(vDestinatario.LinkAnagrafica) OrElse vDestinatario.LinkAnagrafica.Id <> pAnagrafica.Id) Then Continue For
            If AssignedAndSet(pTipoInvio) AndAlso (Not AssignedAndSet(vDestinatario.LinkTipoInvio) OrElse vDestinatario.LinkTipoInvio.Id <> pTipoInvio.Id) Then Continue For
            If pInviareA <> "" AndAlso vDestinatario.GetInviareA <> pInviareA Then Continue For
            Return vDestinatario
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' I destinatari validi del gruppo per anagrafica, canale e testo "inviare a" (ciascuno solo
    ''' se indicato), escluso pDestinatarioDaIgnorare. pCercaIn limita ai gruppi di quel tipo.
    ''' </summary>
    Public Function GetDestinatari(pAnagrafica As CAnagrafica, pTipoInvio As eMD_TipoInvio, Optional pCercaIn As eMD_TipoOggetti = eMD_TipoOggetti.NonDefinito, Optional pDestinatarioDaIgnorare As CMultidialogo_Destinatario = Nothing, Optional pInviareA As String = "") As CPerCollection
        Dim vColl As New CPerCollection(GetType(CMultidialogo_Destinatario))
        ' An invalid group always yields an empty collection rather than Nothing.
        If Not Valido Then Return vColl
        ' Only these four values restrict the group type. SOLO_CONDOMINIO and
        ' SOLO_UNITA_IMMOBILIARI accept any group and filter the recipients further down;
        ' NonDefinito filters nothing.
        Select Case pCercaIn
            Case eMD_TipoOggetti.Allegati, eMD_TipoOggetti.TestoEmail, eMD_TipoOggetti.Sms, eMD_TipoOggetti.Destinatari
                If TipoOggetti <> pCercaIn Then Return vColl
        End Select
        Dim vCatalogo As CCatalogo = Nothing
        ' NonDefinito and Vuoto mean no channel filter. If the catalogue lookup returns nothing
        ' set, the channel check is also skipped.
        If pTipoInvio <> eMD_TipoInvio.NonDefinito AndAlso pTipoInvio <> eMD_TipoInvio.Vuoto Then vCatalogo = MainPostalizzazione.GetCatalogoTipoInvio(pTipoInvio)
        For Each vDestinatario As CMultidialogo_Destinatario In Destinatari.Validi
            ' The exclusion compares references, so a different instance with the same data is
            ' still returned.
            If pDestinatarioDaIgnorare IsNot Nothing AndAlso vDestinatario Is pDestinatarioDaIgnorare Then Continue For
            If AssignedAndSet(pAnagrafica) AndAlso (Not AssignedAndSet(vDestinatario.LinkAnagrafica) OrElse vDestinatario.LinkAnagrafica.Id <> pAnagrafica.Id) Then Continue For
            If AssignedAndSet(vCatalogo) AndAlso (Not AssignedAndSet(vDestinatario.LinkTipoInvio) OrElse vDestinatario.LinkTipoInvio.Id <> vCatalogo.Id) Then Continue For
            If pInviareA <> "" AndAlso vDestinatario.GetInviareA <> pInviareA Then Continue For
            ' SOLO_CONDOMINIO keeps only recipients with no LinkCollegatoA. SOLO_UNITA_IMMOBILIARI
            ' keeps only recipients that have an anagrafica.
            If pCercaIn = eMD_TipoOggetti.SOLO_CONDOMINIO AndAlso AssignedAndSet(vDestinatario.LinkCollegatoA) Then Continue For
            If pCercaIn = eMD_TipoOggetti.SOLO_UNITA_IMMOBILIARI AndAlso Not AssignedAndSet(vDestinatario.LinkAnagrafica) Then Continue For
            vColl.AggiungiNuovo(vDestinatario)
        Next
        Return vColl
    End Function

    ''' <summary>
    ''' Gli altri recapiti email (associazioni recapito-anagrafica) della stessa anagrafica del
    ''' destinatario, per mandare gli allegati anche a loro.
    ''' </summary>
    Public Function GetAssociatoriRecapitiEmail(pDestinatario As CMultidialogo_Destinatario, pDatiInvio As MD_DatiTipoInvioDestinatario) As CPerCollection
        Dim vColl As New CPerCollection(GetType(CAssociaRecapitoAnagrafica))
        ' A recipient without an anagrafica yields an empty collection.
        If Not AssignedAndSet(pDestinatario.LinkAnagrafica) Then Return vColl
        For Each vRecapito As CRecapito In pDestinatario.LinkAnagrafica.Recapiti.Validi
            ' A contact qualifies only if it is an email, is not flagged NonValido, and differs
            ' from both the contact in pDatiInvio and the recipient's own contact. For example,
            ' with emails A, B and C, a recipient on A and pDatiInvio on B, only C is returned.
            If vRecapito.IsEmail AndAlso Not vRecapito.NonValido _
               AndAlso (pDatiInvio.Recapito Is Nothing OrElse vRecapito.Id <> pDatiInvio.Recapito.Id) _
               AndAlso (pDestinatario.LinkRecapito Is Nothing OrElse vRecapito.Id <> pDestinatario.LinkRecapito.Id) Then
                ' The associators are new in-memory objects, added only to the returned
                ' collection; nothing is attached to the recipient or to the anagrafica.
                Dim vAssociatore As New CAssociaRecapitoAnagrafica
                vAssociatore.LinkAnagrafica = pDestinatario.LinkAnagrafica
                vAssociatore.LinkRecapito = vRecapito
                vAssociatore.LinkCategoriaRecapito = vRecapito.LinkTipoRecapito
                vColl.AggiungiNuovo(vAssociatore)
            End If
        Next
        Return vColl
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The short description is just the enum item name of TipoOggetti.
        Return Enum_GetNomeItem(GetType(eMD_TipoOggetti), TipoOggetti, False, , True)
    End Function

End Class
