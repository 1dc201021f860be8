''' <summary>
''' Una riga della vista di un flusso: un destinatario di un gruppo con uno dei documenti (o
''' testi) del gruppo.
''' </summary>
Public Class CMD_Destinatario
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        ' There are four links: the group row, the recipient, and a document or a text, both of
        ' type CMultidialogo_Oggetto. When both a document and a text are set, GetNomeOggetto
        ' shows the document.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Oggetti_Destinatari", PerFieldType.ftInteger, GetType(CMultidialogo_OggettiDestinatari), "", 0, True, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Destinatario", PerFieldType.ftInteger, GetType(CMultidialogo_Destinatario), "Destinatario", 0, True, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Documento", PerFieldType.ftInteger, GetType(CMultidialogo_Oggetto), "Documento", 0, True, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Testo", PerFieldType.ftInteger, GetType(CMultidialogo_Oggetto), "Testo", 0, True, False, 0, "", Nothing)
    End Sub

    ''' <summary>
    ''' The names created here must match, string for string, the names looked up with getCampo in
    ''' DoAssegnaEventiACampi. A field missing here has no handler to bind there.
    ''' </summary>
    Public Overrides Sub DoCreaCampiNonPersistenti(vSender As Object)
        MyBase.DoCreaCampiNonPersistenti(vSender)
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Ordinamento")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Destinatario")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Documento")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_InviareA")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_RagioneSocialeConMulticerta")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_RagioneSocialeInviareAConNumeroDocumenti")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_PercorsoDocumentoConControlloPath")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_DocumentoConNumeroDestinatariConControlloPath")
    End Sub

    ''' <summary>
    ''' The base is called first, then each calculated field gets a handler. Each handler writes its
    ''' result into the ByRef Sender argument.
    ''' </summary>
    Public Overrides Sub DoAssegnaEventiACampi(vSender As Object)
        MyBase.DoAssegnaEventiACampi(vSender)
        ElencoCampiNonPersistenti.getCampo("Calc_Ordinamento").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaOrdinamento)
        ElencoCampiNonPersistenti.getCampo("Calc_Destinatario").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaDestinatario)
        ElencoCampiNonPersistenti.getCampo("Calc_Documento").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaDocumento)
        ElencoCampiNonPersistenti.getCampo("Calc_InviareA").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaInviareA)
        ElencoCampiNonPersistenti.getCampo("Calc_RagioneSocialeConMulticerta").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaRagioneSocialeConMulticerta)
        ElencoCampiNonPersistenti.getCampo("Calc_RagioneSocialeInviareAConNumeroDocumenti").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaRagioneSocialeInviareAConNumeroDocumenti)
        ElencoCampiNonPersistenti.getCampo("Calc_PercorsoDocumentoConControlloPath").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaPercorsoDocumentoConControlloPath)
        ' The field's name ends in "ConControlloPath", but it is bound to
        ' CalcolaDocumentoConNumeroDestinatari, which also checks whether the file is still on
        ' disk.
        ElencoCampiNonPersistenti.getCampo("Calc_DocumentoConNumeroDestinatariConControlloPath").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaDocumentoConNumeroDestinatari)
    End Sub

    ''' <summary>Vero se il collegamento pCampo indica un elemento, anche di un flusso non ancora salvato (Id 0, in memoria).</summary>
    Private Function Collegato(pCampo As String) As Boolean
        ' Every calculation below checks this before it reads the matching Link* property. An
        ' unset link then gives an empty or fallback text.
        Return Not DirectCast(getCampo(pCampo), CPerLinkField).Vuoto
    End Function

    Private Function GetNominativo() As String
        ' Both the recipient link and that recipient's anagrafica must be set; otherwise the name
        ' is "".
        If Collegato("Id_Destinatario") AndAlso AssignedAndSet(LinkDestinatario.LinkAnagrafica) Then Return LinkDestinatario.LinkAnagrafica.RagioneSociale
        Return ""
    End Function

    ''' <summary>Il recapito (email o cellulare) o l'indirizzo del destinatario; "*" se manca.</summary>
    Private Sub CalcolaInviareA(ByRef Sender As Object)
        Dim sInviareA As String = ""
        If Collegato("Id_Destinatario") Then sInviareA = LinkDestinatario.GetInviareA
        ' An unlinked recipient and a recipient with no "send to" value look the same here: both
        ' show "* mancante".
        Sender = If(sInviareA = "", "* mancante", sInviareA)
    End Sub

    ''' <summary>Il nominativo, col recapito preferenziale se assegnato.</summary>
    Private Sub CalcolaRagioneSocialeConMulticerta(ByRef Sender As Object)
        Dim sTesto As String = GetNominativo()
        If Collegato("Id_Destinatario") AndAlso LinkDestinatario.GetRecapitoMulticerta() <> "" Then sTesto &= " [" & LinkDestinatario.GetRecapitoMulticerta() & "]"
        Sender = sTesto
    End Sub

    ''' <summary>Nominativo e "inviare a", col numero di documenti che riceve nel gruppo.</summary>
    Private Sub CalcolaRagioneSocialeInviareAConNumeroDocumenti(ByRef Sender As Object)
        Dim iDocumenti As Integer = 0
        ' This counts the valid objects of the whole group, not of this row. Every row of the same
        ' group therefore shows the same number.
        If Collegato("Id_Oggetti_Destinatari") Then iDocumenti = LinkOggettiDestinatari.Oggetti.Validi.Count
        Dim sInviareA As String = If(Collegato("Id_Destinatario"), LinkDestinatario.GetInviareA, "")
        ' The name and the "send to" value are joined with " - ", then the count follows in
        ' parentheses, worded with "documento" or "documenti" according to iDocumenti.
        Sender = Txt_ConcatenaStringa(GetNominativo(), sInviareA, " - ", False) & " (" & Txt_SingolarePlurale(iDocumenti, "documento", "documenti", "", True) & ")"
    End Sub

    ''' <summary>Il percorso del documento, segnalando se non esiste più.</summary>
    Private Sub CalcolaPercorsoDocumentoConControlloPath(ByRef Sender As Object)
        ' The path is shown only when a document is linked and its path is not empty. Otherwise
        ' the row falls back to the file name or the text. The disk check runs again on every
        ' calculation.
        If Collegato("Id_Documento") AndAlso LinkDocumento.Percorso <> "" Then
            Sender = LinkDocumento.Percorso & If(LinkDocumento.EsisteAncoraSuDisco(), "", " (FILE NON TROVATO)")
        Else
            Sender = GetNomeOggetto()
        End If
    End Sub

    ''' <summary>Il documento col numero dei suoi destinatari, segnalando se non esiste più.</summary>
    Private Sub CalcolaDocumentoConNumeroDestinatari(ByRef Sender As Object)
        Dim iDestinatari As Integer = 0
        ' This is the count of valid recipients in the group, the counterpart of the document
        ' count in CalcolaRagioneSocialeInviareAConNumeroDocumenti.
        If Collegato("Id_Oggetti_Destinatari") Then iDestinatari = LinkOggettiDestinatari.Destinatari.Validi.Count
        Dim sTesto As String = GetNomeOggetto()
        ' The missing-file mark goes right after the name and before the recipient count, under
        ' the same conditions as in CalcolaPercorsoDocumentoConControlloPath.
        If Collegato("Id_Documento") AndAlso LinkDocumento.Percorso <> "" AndAlso Not LinkDocumento.EsisteAncoraSuDisco() Then sTesto &= " (FILE NON TROVATO)"
        Sender = sTesto & " (" & Txt_SingolarePlurale(iDestinatari, "destinatario", "destinatari", "", True) & ")"
    End Sub

    ''' <summary>Ordinamento per nominativo del destinatario e poi per documento.</summary>
    Private Sub CalcolaOrdinamento(ByRef Sender As Object)
        Dim sDest As String = ""
        If Collegato("Id_Destinatario") AndAlso AssignedAndSet(LinkDestinatario.LinkAnagrafica) Then sDest = LinkDestinatario.LinkAnagrafica.RagioneSociale
        ' Both parts are lowercased and joined with "|", so the key sorts by recipient and then by
        ' document without regard to case. For example: "rossi mario|verbale.pdf". A row without
        ' an anagrafica gets an empty first part.
        Sender = sDest.ToLower & "|" & GetNomeOggetto().ToLower
    End Sub

    Private Sub CalcolaDestinatario(ByRef Sender As Object)
        If Collegato("Id_Destinatario") Then
            ' The short description comes from the recipient itself, so it does not depend on an
            ' anagrafica being linked, unlike GetNominativo.
            Sender = LinkDestinatario.CreaDescrizioneBreve(False)
        Else
            Sender = ""
        End If
    End Sub

    Private Sub CalcolaDocumento(ByRef Sender As Object)
        Sender = GetNomeOggetto()
    End Sub

    Private Function GetNomeOggetto() As String
        ' The document wins over the text. A text is shown only when no document is linked.
        If Collegato("Id_Documento") Then Return LinkDocumento.GetSoloNomeFile
        If Collegato("Id_Testo") Then Return LinkTesto.Testo
        Return ""
    End Function

    Public Property LinkOggettiDestinatari As CMultidialogo_OggettiDestinatari
        Get
            Return DirectCast(getCampo("Id_Oggetti_Destinatari"), CPerLinkField).LinkedElement
        End Get
        Set(value As CMultidialogo_OggettiDestinatari)
            DirectCast(getCampo("Id_Oggetti_Destinatari"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkDestinatario As CMultidialogo_Destinatario
        Get
            Return DirectCast(getCampo("Id_Destinatario"), CPerLinkField).LinkedElement
        End Get
        Set(value As CMultidialogo_Destinatario)
            DirectCast(getCampo("Id_Destinatario"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkDocumento As CMultidialogo_Oggetto
        Get
            Return DirectCast(getCampo("Id_Documento"), CPerLinkField).LinkedElement
        End Get
        Set(value As CMultidialogo_Oggetto)
            DirectCast(getCampo("Id_Documento"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTesto As CMultidialogo_Oggetto
        Get
            Return DirectCast(getCampo("Id_Testo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CMultidialogo_Oggetto)
            DirectCast(getCampo("Id_Testo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

End Class
