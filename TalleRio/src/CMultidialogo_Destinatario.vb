' Holds one recipient of a Multidialogo flow object: who receives it, by which send type (email,
' post or SMS), and the contact, address, delivery type and carrier used. AssegnaDatiRecapito is
' the main path: it replaces the send data and keeps the flow's shared email-text object in step
' by reassigning, adding or removing recipients there, and for attachments it adds recipients for
' associated contacts. Multicerta values are stored as key/value pairs inside SysUtils. Two
' calculated fields get their display text from CalcolaRagioneSocialeConTipoInvio and
' CalcolaDettagliTipoInvio, which are wired only after the fields are created.
Partial Public Class CMultidialogo_Destinatario
    Inherits CPerElement

    Private mCRModelloTesto As CPerElement

    Sub New()
        DescrizioneTabella = "Multidialogo - destinatari"
        NomeTabella = "MultidialogoDestinatari"
        NomeSingolo = "Postalizzazione - destinatario"
        ' The sequence name is derived from the table name, giving "SeqMultidialogoDestinatari".
        NomeSequence = "Seq" & NomeTabella

        VersioneUltimaModificaStruttura = New Version(2, 28, 0, 0)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Oggetti_Destinatari", PerFieldType.ftInteger, GetType(CMultidialogo_OggettiDestinatari),,, False, False, 0)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica),,, False, False, 0)
        ' The catalog value of Id_Tipo_Invio picks the branch in CalcolaDettagliTipoInvio, and its
        ' enum picks the text in CreaDescrizioneBreve.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo_Invio", PerFieldType.ftInteger, GetType(CCatalogo), , , True, False)

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Recapito", PerFieldType.ftInteger, GetType(CRecapito),,, True, False, 0)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Indirizzo", PerFieldType.ftInteger, GetType(CIndirizzo),,, True, False, 0)
        ElencoCampi.CreaEAggiungiCampoLinker("Delivery_Type_Posta", PerFieldType.ftInteger, GetType(CCatalogo), ,, True, False, 0, "MD_Posta_DeliveryTipe")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Vector", PerFieldType.ftInteger, GetType(CCatalogo), , , True, False, 0, "MD_Vettore")


        ElencoCampi.CreaEAggiungiCampo("KeyWords", PerFieldType.ftString, -1)
        ' Id_Collegato_A is a string link with no element type, so LinkCollegatoA treats an empty
        ' or zero value as no link.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Collegato_A", PerFieldType.ftString, Nothing, , -1, True, False, 0)

    End Sub


    Public Function GetRecapitoMulticerta() As String
        Dim vStr As String = SysUtils
        ' Reads the "RecapitoMulticerta" entry from the "|"-separated key/value text in SysUtils.
        ' The text is passed to the helper and then assigned back, so any change the helper makes
        ' to it is kept.
        Dim vRis As String = TestoValore_GetValore(vStr, "RecapitoMulticerta", "|")
        SysUtils = vStr
        Return vRis
    End Function

    Public Sub SetRecapitoMulticerta(pValore As String)
        ' Stores the value under the same key that GetRecapitoMulticerta reads.
        SysUtils = TestoValore_SetValore(SysUtils, "RecapitoMulticerta", pValore, "|")
    End Sub

    Public Function GetRecapitoMulticertaIsCertificato() As Boolean
        Dim vStr As String = SysUtils
        ' False is passed as the fallback for a missing key, and the String result is converted to
        ' Boolean on return.
        Dim vRis As String = TestoValore_GetValore(vStr, "RecapitoMulticertaIsCertificato", "|", False)
        SysUtils = vStr
        Return vRis
    End Function

    Public Sub SetRecapitoMulticertaIsCertificato(pIsCertificato As Boolean)
        SysUtils = TestoValore_SetValore(SysUtils, "RecapitoMulticertaIsCertificato", pIsCertificato, "|")
    End Sub


    ''' <summary>
    ''' Returns an empty string unless the flow is Multicerta and a Multicerta contact is stored.
    ''' For example, contact "abc" marked certified gives " (Multinvio+ abc PEC: SI)", with a
    ''' leading space for appending to other text. No return type is declared, so callers get an
    ''' Object.
    ''' </summary>
    Public Function GetDescrizioneRecapitoMulticerta()
        Dim vDescrizione As String = ""
        If LinkOggettiDestinatari.LinkFlusso.IsMulticerta Then
            Dim vRecapito As String = GetRecapitoMulticerta()
            If vRecapito <> "" Then
                vDescrizione = vDescrizione & " (Multinvio+ " & vRecapito
                vDescrizione = vDescrizione & " PEC: " & IIf(GetRecapitoMulticertaIsCertificato(), "SI", "NO")
                vDescrizione = vDescrizione & ")"
            End If
        End If
        Return vDescrizione

    End Function

    Public Property LinkCollegatoA() As CPerElement
        Get
            ' Val turns empty or non-numeric text into 0, so that text returns Nothing, just as
            ' "0" does.
            If Val(getCampo("Id_Collegato_A").AsString) = "0" Then
                Return Nothing
            Else
                Return CType(Me.getCampo("Id_Collegato_A"), CPerLinkField).LinkedElement
            End If
        End Get
        Set(ByVal value As CPerElement)
            CType(Me.getCampo("Id_Collegato_A"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkVector() As CCatalogo
        Get
            Return CType(Me.getCampo("Id_Vector"), CPerLinkField).GetControlValueValido()
        End Get
        Set(ByVal value As CCatalogo)
            CType(Me.getCampo("Id_Vector"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Function GetInviareA() As String
        ' Builds the "send to" text from the contact, address, carrier and postal delivery type.
        Return MainPostalizzazione.CalcolaInviareA(LinkRecapito, LinkIndirizzo, LinkVector, LinkDeliveryTypePosta)
    End Function

    ''' <summary>
    ''' Replaces this recipient's send data and keeps the flow's email-text object consistent. With
    ''' the default pIgnoraGestioneAllegati True, recipients for associated contacts are not added;
    ''' callers pass False to include them.
    ''' </summary>
    Public Sub AssegnaDatiRecapito(pDatiInvio As MD_DatiTipoInvioDestinatario, Optional pIgnoraGestioneAllegati As Boolean = True)
        Dim vStrInviareA As String = ""
        ' The previous email address is captured before the links below are overwritten. It is
        ' taken when the new type is email or the current type is already email, and it is used to
        ' find or remove email-text recipients that still hold the old address.
        If pDatiInvio.EnumTipoInvio = eMD_TipoInvio.Email OrElse LinkTipoInvio.Valore = "sendemail" Then
            vStrInviareA = LinkRecapito.ValoreVoce
        End If
        LinkRecapito = pDatiInvio.Recapito
        LinkIndirizzo = pDatiInvio.Indirizzo
        LinkTipoInvio = pDatiInvio.CatalogoInvio
        LinkDeliveryTypePosta = pDatiInvio.DeliveryTypePosta
        LinkVector = pDatiInvio.Vector

        If pDatiInvio.EnumTipoInvio = eMD_TipoInvio.Email Then
            ' Fetched for every email assignment, because this recipient is always added to the
            ' email-text object below.
            Dim vOggettoTestoEmail As CMultidialogo_OggettiDestinatari = LinkOggettiDestinatari.LinkFlusso.GetOggettoDestinatarioSingolo(eMD_TipoOggetti.TestoEmail, True)
            ' Recipients of the email text for the same registry entry that still use the old
            ' address are moved to the new data. This is skipped when this recipient is itself on
            ' the email-text object, so their own calls do not recurse again, and they pass True
            ' so they skip the attachment step.
            If vStrInviareA <> "" AndAlso LinkOggettiDestinatari.TipoOggetti <> eMD_TipoOggetti.TestoEmail Then
                ' aggiorno anche i destinatari del testo email che usavano il recapito precedente
                Dim vDestinatariPosta As CPerCollection = vOggettoTestoEmail.GetDestinatari(LinkAnagrafica, pDatiInvio.EnumTipoInvio, , Nothing, vStrInviareA)
                For Each vMulDestinatario As CMultidialogo_Destinatario In vDestinatariPosta
                    vMulDestinatario.AssegnaDatiRecapito(pDatiInvio, True)
                Next
            End If

            ' The recipient is then added to the email-text object with a send-to string
            ' recomputed from the new links.
            Dim vStrPost As String = MainPostalizzazione.CalcolaInviareA(LinkRecapito, LinkIndirizzo, LinkVector, LinkTipoInvio)
            vOggettoTestoEmail.AggiungiDestinatario(LinkAnagrafica, pDatiInvio, , vStrPost)

            ' aggiungere i destinatari relativi agli allegati
            If LinkOggettiDestinatari.TipoOggetti = eMD_TipoOggetti.Allegati AndAlso pIgnoraGestioneAllegati = False Then
                Dim vAssociatori As CPerCollection = LinkOggettiDestinatari.GetAssociatoriRecapitiEmail(Me, pDatiInvio)
                For Each vAssociatore As CAssociaRecapitoAnagrafica In vAssociatori
                    With vAssociatore
                        Dim vStrPostAnagrafica As String = MainPostalizzazione.CalcolaInviareA(.LinkRecapito, .LinkIndirizzo, LinkVector, LinkTipoInvio)
                        Dim vExMulDestinatario As CMultidialogo_Destinatario = LinkOggettiDestinatari.EsisteDestinatario(.LinkAnagrafica, pDatiInvio.CatalogoInvio, vStrPostAnagrafica)
                        If vExMulDestinatario Is Nothing Then
                            Dim vDatiInvioAssociatore As MD_DatiTipoInvioDestinatario = pDatiInvio.Clona()
                            vDatiInvioAssociatore.Recapito = vAssociatore.LinkRecapito
                            Me.LinkOggettiDestinatari.AggiungiDestinatario(vAssociatore.LinkAnagrafica, vDatiInvioAssociatore, , vStrPostAnagrafica)
                        End If
                    End With

                Next
            End If
        ElseIf pDatiInvio.EnumTipoInvio = eMD_TipoInvio.Posta AndAlso vStrInviareA <> "" Then
            ' passando alla posta, il destinatario va tolto dal testo email
            LinkOggettiDestinatari.LinkFlusso.RimuoviTestoEmail(LinkAnagrafica, vStrInviareA)
        End If
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The send type enum comes from the linked catalog; any other value gives "?????".
        Select Case MainPostalizzazione.GetEnumTipoInvio(LinkTipoInvio)
            Case eMD_TipoInvio.Email
                Return "Email"
            Case eMD_TipoInvio.Posta
                Return "Posta"
            Case eMD_TipoInvio.Sms
                Return "SMS"
            Case Else
                Return "?????"
        End Select
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String

        ' The long description is the same as the short one.
        Return CreaDescrizioneBreve()
    End Function

    Public Property LinkTipoInvio() As CCatalogo
        Get
            Return CType(Me.getCampo("Id_Tipo_Invio"), CPerLinkField).LinkedElement
        End Get
        Set(ByVal value As CCatalogo)
            CType(Me.getCampo("Id_Tipo_Invio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Overrides Sub DoCreaCampiNonPersistenti(vSender As Object)
        MyBase.DoCreaCampiNonPersistenti(vSender)
        ' The calculated fields are created here, and DoAssegnaEventiACampi then looks them up by
        ' these names to attach their handlers.
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_RagioneSocialeConTipoInvio")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_DettagliTipoInvio")
    End Sub

    Public Overrides Sub DoAssegnaEventiACampi(vSender As Object)
        MyBase.DoAssegnaEventiACampi(vSender)
        ElencoCampiNonPersistenti.getCampo("Calc_RagioneSocialeConTipoInvio").EventManager.OnCalcolaCampo = AddressOf CalcolaRagioneSocialeConTipoInvio
        ElencoCampiNonPersistenti.getCampo("Calc_DettagliTipoInvio").EventManager.OnCalcolaCampo = AddressOf CalcolaDettagliTipoInvio
    End Sub

    Public Sub CalcolaRagioneSocialeConTipoInvio(ByRef Sender As Object)
        ' The result is the registry name followed by " - " and the send details; for example,
        ' name "N" sent by SMS to "333" gives "N - 333".
        Sender = LinkAnagrafica.RagioneSociale
        Dim vDettagli As String = ""
        CalcolaDettagliTipoInvio(vDettagli)
        Sender = Txt_ConcatenaStringa(Sender, vDettagli, " - ")
    End Sub

    Public Sub CalcolaDettagliTipoInvio(ByRef Sender As Object)
        Dim vDettagliTipoInvio As String = ""
        ' Only the post case fills the details part, with delivery type and carrier joined by ",".
        ' The final text is the details, ": " and then the address or contact; for example,
        ' delivery "D", carrier "V" and address "A" give "D,V: A".
        Select Case LinkTipoInvio.Valore
            Case "sendposta"
                Sender = LinkIndirizzo.StringaIndirizzo()
                If AssignedAndSet(LinkDeliveryTypePosta) Then vDettagliTipoInvio = Txt_ConcatenaStringa(vDettagliTipoInvio, LinkDeliveryTypePosta.DescrizioneBreve, ",")
                If AssignedAndSet(LinkVector) Then vDettagliTipoInvio = Txt_ConcatenaStringa(vDettagliTipoInvio, LinkVector.DescrizioneBreve, ",")

            Case "sendemail"
                ' Gives empty text when there is no contact or its cleaned value is empty. "(PEC)"
                ' marks a certified contact, and a leading "*** " marks one that IsEmailValida
                ' rejects for the flow's UsaPEC setting.
                If AssignedAndSet(LinkRecapito) AndAlso LinkRecapito.ValoreVoceRipulito() <> "" Then
                    Sender = LinkRecapito.ValoreVoceRipulito()
                    If LinkRecapito.Certificato Then
                        Sender = Sender & " (PEC)"
                    End If
                    If Not LinkRecapito.IsEmailValida(LinkOggettiDestinatari.LinkFlusso.UsaPEC) Then
                        Sender = "*** " & Sender
                    End If
                Else
                    Sender = ""
                End If
            Case "sendsms"
                Sender = LinkRecapito.ValoreVoceRipulito()
            Case Else
                ' An unknown send type halts in the debugger only while debugging; otherwise the
                ' text is empty.
                If MainController.IsDebugging() Then Stop
                Sender = ""
        End Select
        Dim bIsMulticerta As Boolean = LinkOggettiDestinatari.LinkFlusso.IsMulticerta()
        Sender = Txt_ConcatenaStringa(vDettagliTipoInvio, Sender, ": ")
    End Sub

    Public Property KeyWords() As String
        Get
            Return getCampo("KeyWords").AsString
        End Get
        Set(ByVal value As String)
            getCampo("KeyWords").AsString = value
        End Set
    End Property

    Public Property LinkOggettiDestinatari() As CMultidialogo_OggettiDestinatari
        Get
            Return CType(Me.getCampo("Id_Oggetti_Destinatari"), CPerLinkField).LinkedElement
        End Get
        Set(ByVal value As CMultidialogo_OggettiDestinatari)
            CType(Me.getCampo("Id_Oggetti_Destinatari"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkAnagrafica() As CAnagrafica
        Get
            Return CType(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(ByVal value As CAnagrafica)
            CType(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkRecapito() As CRecapito
        Get
            Return CType(Me.getCampo("Id_Recapito"), CPerLinkField).LinkedElement
        End Get
        Set(ByVal value As CRecapito)
            CType(Me.getCampo("Id_Recapito"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkIndirizzo() As CIndirizzo
        Get
            Return CType(Me.getCampo("Id_Indirizzo"), CPerLinkField).LinkedElement
        End Get
        Set(ByVal value As CIndirizzo)
            CType(Me.getCampo("Id_Indirizzo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkDeliveryTypePosta() As CCatalogo
        Get
            Return CType(Me.getCampo("Delivery_Type_Posta"), CPerLinkField).LinkedElement
        End Get
        Set(ByVal value As CCatalogo)
            CType(Me.getCampo("Delivery_Type_Posta"), CPerLinkField).LinkedElement = value
        End Set
    End Property


End Class
