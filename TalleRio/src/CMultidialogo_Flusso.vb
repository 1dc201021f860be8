' Models one outgoing mailing batch as a persisted record. Its detail collection
' OggettiDestinatari holds groups, and each group pairs sent objects (PDF attachments, an email
' body or an SMS text) with the recipient entries that receive them. Each entry carries its own
' delivery type, contact, address and postage class. Files enter through AggiungiDocumenti, which
' validates each PDF with VerificaDocumento, splits it per person in GetDestinatariDocumentiDaFile
' and takes each person's delivery data from GetDatiTipoInvioDaFlusso, falling back to
' GetDatiTipoInvioDaAnagrafica; user messages pile up in the shared Log list. Before a send,
' PossibileInviare runs licence and identity checks and ends with VerificaPrimaDiInvio, which
' chains the address, mobile and BPP checks. Persisti recomputes the overall type, while the async
' MD_ methods use the stored send code to query draft state over HTTP.
Imports itextsharp.text.pdf
Imports itextsharp.text
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.IO
Imports TalleRio.RestMultidialogoClient.MD_Utils
Imports TalleRio.RestMultidialogoClient
Imports System.Threading.Tasks

''' <summary>
''' Storage, detail loading and saving come from CPerElement; this class registers its columns in
''' the constructor and reaches every column through getCampo with the same string name, so a column
''' renamed in one place must be renamed in the other.
''' </summary>
Public Class CMultidialogo_Flusso
    Inherits CPerElement

    ''' <summary>
    ''' Shared message list written by AggiungiDocumento, VerificaDocumento and
    ''' GetDestinatariDocumentiDaFile. Each entry's Gruppo is set to the file path without the
    ''' shared-folder prefix, so the summary window can group messages per file. Nothing in this
    ''' class clears it, so messages from earlier additions are still present when AggiungiDocumenti
    ''' shows the summary.
    ''' </summary>
    Public Log As New List(Of CMessaggio)
    Public CondominioTmp As CCondominio

    ''' <summary>
    ''' Sets the table name, a sequence name derived from it (SeqMultidialogoFlussi) and every
    ''' persisted column. Data_Creazione receives Today.Date among its arguments, and the
    ''' one-character StrBool flags receive "N".
    ''' </summary>
    Public Sub New()
        DescrizioneTabella = "Multidialogo - flussi"
        NomeTabella = "MultidialogoFlussi"
        NomeSingolo = "Postalizzazione - flusso"
        NomeSequence = "Seq" & NomeTabella

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Licenza", PerFieldType.ftInteger, GetType(CMultidialogo_Licenza))
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), , , True)
        ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString)
        ElencoCampi.CreaEAggiungiCampo("Oggetto_Email", PerFieldType.ftString, , , True)
        ElencoCampi.CreaEAggiungiCampo("Testo_Email", PerFieldType.ftString, , , True)
        ElencoCampi.CreaEAggiungiCampo("Testo_SMS", PerFieldType.ftString, , , True)
        ElencoCampi.CreaEAggiungiCampo("Data_Creazione", PerFieldType.ftDateTime, 0, , , Today.Date)
        ElencoCampi.CreaEAggiungiCampo("Send_Code", PerFieldType.ftString, , , True)
        ElencoCampi.CreaEAggiungiCampo("Send_Code_Posta", PerFieldType.ftString, , , True)
        ElencoCampi.CreaEAggiungiCampo("Send_Code_Email", PerFieldType.ftString, , , True)
        ElencoCampi.CreaEAggiungiCampo("Send_Code_SMS", PerFieldType.ftString, , , True)
        ElencoCampi.CreaEAggiungiCampo("Ignora_Contabilizzazione", PerFieldType.ftStrBool, 1, , True, "N")
        ElencoCampi.CreaEAggiungiCampo("Usa_PEC", PerFieldType.ftStrBool, 1, , True, "N")
        ' Id_Tipo links to a catalogue entry and passes the catalogue name MD_Tipo_Flusso.
        ' LinkTipoSpecifico reads and writes it, and Persisti overwrites it from the recipients on
        ' every save.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), , , True, , , "MD_Tipo_Flusso")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Modello_Testo_Email", PerFieldType.ftInteger, GetType(CModelloStampa), , , True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Modello_Testo_SMS", PerFieldType.ftInteger, GetType(CModelloStampa), , , True)
        ElencoCampi.CreaEAggiungiCampo("Mono_Destinatario", PerFieldType.ftStrBool, 1, , True, "N")
    End Sub

    ''' <summary>
    ''' Draft flag, stored as a key/value pair inside the SysUtils text with "|" as separator
    ''' instead of a dedicated column. SetBozzaMD writes it, and MD_AggiornaSendCodeDaBozza sets it
    ''' back to False once the draft has become a real send.
    ''' </summary>
    Public Const cNomeSysUtils_BozzaMD As String = "BozzaMD"
    Function IsBozzaMD() As Boolean
        Return TestoValore_GetValore(SysUtils, cNomeSysUtils_BozzaMD, "|", False, "")
    End Function
    Sub SetBozzaMD(pValore As Boolean)
        SysUtils = TestoValore_SetValore(SysUtils, cNomeSysUtils_BozzaMD, pValore, "|")
    End Sub

    ''' <summary>
    ''' The constant name says Multinvio, but the stored key is "Multicerta". IsMulticerta controls
    ''' three things: the contact filling in PossibileInviare, the draft notice at the end of
    ''' VerificaTuttiGliIndirizzi, and whether the Bozza procedure is enabled.
    ''' </summary>
    Public Const cNomeSysUtils_Multinvio As String = "Multicerta"
    Function IsMulticerta() As Boolean
        Return TestoValore_GetValore(SysUtils, cNomeSysUtils_Multinvio, "|", False, "")
    End Function
    Sub SetMulticerta(pValore As Boolean)
        SysUtils = TestoValore_SetValore(SysUtils, cNomeSysUtils_Multinvio, pValore, "|")
    End Sub

    ''' <summary>
    ''' Email contacts are restricted to PEC exactly when the flow's UsaPEC column is set.
    ''' </summary>
    Function CercaSoloEmailPEC() As Boolean
        Return UsaPEC
    End Function

    ''' <summary>
    ''' Sending account kept in SysUtils. MD_ApriBozza stops when it is empty. Both draft requests
    ''' place it in the users/ segment of the URL, and the browser link uses it as owner.
    ''' </summary>
    Public Const cNomeSysUtils_AccountInvio As String = "AccountInvio"
    Function GetAccountInvio() As String
        Return TestoValore_GetValore(SysUtils, cNomeSysUtils_AccountInvio, "|", "", "")
    End Function
    Sub SetAccountInvio(pValore As String)
        SysUtils = TestoValore_SetValore(SysUtils, cNomeSysUtils_AccountInvio, pValore, "|")
    End Sub

    ''' <summary>
    ''' Walks each recipient's owning group and collects its objects. The Contains check keeps an
    ''' object shared by several recipients to a single copy. Empty input yields an empty
    ''' collection.
    ''' </summary>
    Function GetDocumentiDaDestinatari(ByRef pDestinatari As CPerCollection) As CPerCollection
        Dim vDestinatario As CMultidialogo_Destinatario
        Dim vDocumento As CMultidialogo_Oggetto
        Dim vColl As New CPerCollection(GetType(CMultidialogo_Oggetto))

        For Each vDestinatario In pDestinatari
            For Each vDocumento In vDestinatario.LinkOggettiDestinatari.Oggetti
                If Not vColl.Contains(vDocumento) Then vColl.AggiungiNuovo(vDocumento)
            Next
        Next

        Return vColl
    End Function

    ''' <summary>
    ''' Removes a person's entries from the flow's single email-text group. With a destination
    ''' string, every matching entry goes. With an empty one, an entry is kept only when the loop
    ''' below finds a reason to keep it.
    ''' </summary>
    Sub RimuoviTestoEmail(ByRef pAnagrafica As CAnagrafica, pInviareA As String)
        Dim vOggettoDestinatarioTesto As CMultidialogo_OggettiDestinatari

        ' True asks for creation when the group is missing, and for the TestoEmail kind a new
        ' group is then always returned, so the With block never works on Nothing.
        vOggettoDestinatarioTesto = GetOggettoDestinatarioSingolo(eMD_TipoOggetti.TestoEmail, True)

        With vOggettoDestinatarioTesto
            Dim vColl As CPerCollection
            Dim vDestinatario As CMultidialogo_Destinatario
            Dim vAltroDestinatario As CMultidialogo_Destinatario

            vColl = .GetDestinatari(pAnagrafica, eMD_TipoInvio.Email, eMD_TipoOggetti.TestoEmail, , pInviareA)
            For Each vDestinatario In vColl
                If pInviareA <> "" Then
                    RimuoviDestinatario(vDestinatario, vOggettoDestinatarioTesto)
                Else
                    vAltroDestinatario = Nothing
                    Dim vCollAltroDest As CPerCollection
                    ' Looks for the same person's email entries in attachment groups.
                    ' vAltroDestinatario is passed as the entry to ignore and is Nothing at this
                    ' point.
                    vCollAltroDest = Me.GetDestinatari(pAnagrafica, eMD_TipoInvio.Email, eMD_TipoOggetti.Allegati, "", vAltroDestinatario)
                    Dim vVaRimosso As Boolean
                    ' Removal is the default and can only be cancelled inside the loop. If the
                    ' person has no email attachment entries the loop body never runs, and the
                    ' text entry is removed.
                    vVaRimosso = True
                    For Each vAltroDestinatario In vCollAltroDest
                        If vDestinatario.LinkOggettiDestinatari.Oggetti.Validi(True).Count > 0 AndAlso Not AssignedAndSet(vDestinatario.LinkRecapito) Then
                            vVaRimosso = False
                        End If
                    Next
                    If vVaRimosso Then
                        RimuoviDestinatario(vDestinatario, vOggettoDestinatarioTesto)
                    End If
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Adds the computed field Calc_Riferimento after the base fields. Its value is produced by
    ''' CalcolaRiferimento, which DoAssegnaEventiACampi wires to the field.
    ''' </summary>
    Overrides Sub DoCreaCampiNonPersistenti(vSender As Object)
        MyBase.DoCreaCampiNonPersistenti(vSender)

        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Riferimento")
    End Sub

    Overrides Sub DoAssegnaEventiACampi(vSender As Object)
        MyBase.DoAssegnaEventiACampi(vSender)

        ' The field is computed on demand, so it always reflects the currently linked exercise and
        ' description and is never stored.
        ElencoCampiNonPersistenti.getCampo("Calc_Riferimento").EventManager.OnCalcolaCampo = AddressOf CalcolaRiferimento
    End Sub

    ''' <summary>
    ''' Assegna le informazioni relative al tipo di invio a tutti gli elementi già inseriti nel flusso di invio
    ''' </summary>
    ''' <param name="pTipoInvio"></param>
    ''' <param name="pMantieniInvioOriginale">Stabilisce se mantenere l'invio originale o se ricercare un invio
    ''' già presente con quel tipo di invio. In questo secondo caso verranno esclusi i documenti incompatibili (es. una lettera
    ''' indirizzata a due destinatari, di cui uno è stato inserito inviandolo via posta ed uno via sms) ed i destinatari da essi collegati</param>
    ''' <param name="pAssociatoriRecapiti">Elenco di elementi dei quali si dovrà ricercare l'anagrafica nel flusso e assegnare il tipo di invio indicato</param>
    ''' <remarks></remarks>
    Sub AssegnaTipoInvioADocumentiGiàPresenti(pTipoInvio As eMD_TipoInvio, pMantieniInvioOriginale As Boolean, pAssociatoriRecapiti As CPerCollection)
        Dim vRecapito As MD_DatiTipoInvioDestinatario
        Dim vDestinatario As CMultidialogo_Destinatario
        Dim vAssociatoreRecapiti As CAssociaRecapitoAnagrafica
        Dim vColl As CPerCollection
        Dim vOk As Boolean

        ' Each associator ties a chosen contact and address to existing recipient entries through
        ' ElementiCollegati. Every linked entry is compared with the delivery data built below,
        ' and only entries that differ are changed.
        If COLL_IsNotEmpty(pAssociatoriRecapiti) Then
            For Each vAssociatoreRecapiti In pAssociatoriRecapiti
                vColl = vAssociatoreRecapiti.ElementiCollegati
                For Each vDestinatario In vColl
                    ' Assigning Nothing to this structure resets all of its fields. Without it,
                    ' values from the previous recipient, such as DeliveryTypePosta, would carry
                    ' over into this one.
                    vRecapito = Nothing
                    vRecapito.CatalogoInvio = MainPostalizzazione.GetCatalogoTipoInvio(pTipoInvio)
                    vRecapito.Recapito = vAssociatoreRecapiti.LinkRecapito
                    vRecapito.Indirizzo = vAssociatoreRecapiti.LinkIndirizzo
                    vRecapito.EnumTipoInvio = pTipoInvio

                    ' An entry already matches in two cases: for post, when its computed
                    ' destination string equals the new one; for other types, when it already uses
                    ' the same contact Id. Only a mismatch (vOk False) leads to any change.
                    vOk = True
                    If pTipoInvio = eMD_TipoInvio.Posta Then
                        If vDestinatario.GetInviareA <> vRecapito.GetInviareA Then
                            vOk = False

                            ' Keeps the entry's current postage class if it has one. Otherwise it
                            ' takes the class the person's record gives for the licence's service
                            ' provider, so the comparison and merge below use a complete postal
                            ' destination.
                            If Not AssignedAndSet(vDestinatario.LinkDeliveryTypePosta) Then
                                vRecapito.DeliveryTypePosta = vDestinatario.LinkAnagrafica.GetCatalogoAffrancatura(LinkLicenza.LinkFornitoreServizio)
                            Else
                                vRecapito.DeliveryTypePosta = vDestinatario.LinkDeliveryTypePosta
                            End If
                        End If
                    Else
                        If vAssociatoreRecapiti.LinkRecapito.Id <> vDestinatario.LinkRecapito.Id Then
                            vOk = False
                        End If
                    End If
                    If Not vOk Then
                        ' When the original is not kept, the entry moves to the new delivery. If
                        ' the same group already holds an entry for this person with the new type
                        ' and destination, this entry's documents are reattached and the entry is
                        ' removed. Otherwise its own data are overwritten in place by
                        ' AssegnaDatiRecapito.
                        If Not pMantieniInvioOriginale Then
                            'cerca l'anagrafica nel flusso
                            Dim vDestinatarioEsistente As CMultidialogo_Destinatario
                            vDestinatarioEsistente = vDestinatario.LinkOggettiDestinatari.EsisteDestinatario(vDestinatario.LinkAnagrafica, vRecapito.CatalogoInvio, vRecapito.GetInviareA)
                            If vDestinatarioEsistente IsNot Nothing Then
                                Dim vDocumento As CMultidialogo_Oggetto

                                For Each vDocumento In vDestinatario.LinkOggettiDestinatari.Oggetti
                                    If Not vDestinatarioEsistente.LinkOggettiDestinatari.Oggetti.Contains(vDocumento) Then
                                        vDocumento.LinkOggettiDestinatari = vDestinatario.LinkOggettiDestinatari
                                    End If
                                Next

                                ' Switching a person to post also drops their email-text entry.
                                ' The old contact's value is passed as the destination filter, so
                                ' only the text entry tied to that email goes.
                                If vRecapito.EnumTipoInvio = eMD_TipoInvio.Posta Then
                                    vDestinatario.LinkOggettiDestinatari.LinkFlusso.RimuoviTestoEmail(vDestinatario.LinkAnagrafica, vDestinatario.LinkRecapito.ValoreVoce)
                                End If

                                ' RimuoviDestinatario also invalidates the whole group when it is
                                ' left without valid data.
                                RimuoviDestinatario(vDestinatario, vDestinatario.LinkOggettiDestinatari)
                            Else
                                vDestinatario.AssegnaDatiRecapito(vRecapito, False)
                            End If
                        Else
                            'aggiunge nuovo destinatario (non va mai a sostituire il tipo di invio dei destinatari già presenti)
                            vDestinatario.LinkOggettiDestinatari.AggiungiDestinatario(vAssociatoreRecapiti.LinkAnagrafica, vRecapito, vDestinatario.KeyWords, MainPostalizzazione.CalcolaInviareA(vRecapito.Recapito, vRecapito.Indirizzo, vRecapito.Vector, vRecapito.DeliveryTypePosta))
                        End If
                    End If
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' Builds the display reference. Example: condominium code C01, exercise Ordinario and
    ''' description Avviso give "C01 - Ordinario, Avviso". Without exercise and description the
    ''' result is "(nessuna descrizione)". The result goes back through the ByRef Sender, which
    ''' MD_AggiornaSendCodeDaBozza also uses to get a label.
    ''' </summary>
    Sub CalcolaRiferimento(ByRef Sender As Object)
        Dim vRiferimento As String = ""

        If AssignedAndSet(LinkEsercizio) Then
            vRiferimento = LinkEsercizio.LinkCondominio.Codice & " - " & LinkEsercizio.Nome
        End If

        vRiferimento = Txt_ConcatenaStringa(vRiferimento, Descrizione, ", ")
        ' The placeholder keeps the computed field from showing an empty reference in lists.
        If vRiferimento = "" Then vRiferimento = "(nessuna descrizione)"

        Sender = vRiferimento
    End Sub

    ''' <summary>
    ''' Fills defaults for a new flow: a licence, the delivery type Preferenziale when none is set,
    ''' and UsaPEC copied from the licence.
    ''' </summary>
    Sub Inizializza()
        If Not AssignedAndSet(LinkLicenza) Then
            MainPostalizzazione.Licenze.Carica()
            ' With exactly one licence loaded there is nothing to choose. With none or several,
            ' the Id stored as the local parameter IdLicenza of frmMultidialogo_Flusso is tried,
            ' and a stored 0 leaves the licence unset.
            If MainPostalizzazione.Licenze.Count = 1 Then
                LinkLicenza = MainPostalizzazione.Licenze(0)
            Else
                'vede se ce n'è una di default
                Dim vParam As CParametroSistema

                vParam = MainInstaller.GetParametroLocale("frmMultidialogo_Flusso", "IdLicenza")
                If vParam.ValoreNumerico <> 0 Then
                    LinkLicenza = DirectCast(MainPostalizzazione.Licenze.TrovaIlPrimoDalValoreDelCampo("Id", vParam.ValoreNumerico), CMultidialogo_Licenza)
                End If
            End If
        End If

        If Not AssignedAndSet(LinkTipoSpecifico) Then
            LinkTipoSpecifico = MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Preferenziale)
        End If

        ' Runs on every call, so any PEC choice already on the record is replaced by the licence's
        ' EMAIL_InviaConPEC setting.
        UsaPEC = LinkLicenza.EMAIL_InviaConPEC
    End Sub

    ''' <summary>
    ''' A flow stays editable only while SendCode is empty. Once the remote service has returned a
    ''' code, documents and recipients are frozen, and the optional warning quotes the code.
    ''' </summary>
    Function IsModificabile(pMostraAvviso As Boolean) As Boolean
        If SendCode = "" Then
            Return True
        Else
            If pMostraAvviso Then MSMsgBox("Impossibile modificare i documenti o i destinatari, il flusso è già stato spedito ed elaborato con codice di invio " & SendCode & "...", , MsgBoxStyle.Exclamation)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Opens the group's modal editor only on an editable flow. Returns True only when the editor
    ''' confirms, and a group left without valid data after editing is invalidated in the flow.
    ''' </summary>
    Function VisualizzaDestinatariDocumenti(ByRef pDestinatariDocumenti As CMultidialogo_OggettiDestinatari) As Boolean
        Dim vRisultato As Boolean

        vRisultato = False
        If IsModificabile(True) Then

            ' Scarica is turned off only for the duration of the modal edit and set back to True
            ' afterwards, whatever the editor returned.
            pDestinatariDocumenti.Scarica = False
            If pDestinatariDocumenti.RichiamaModificaModale() Then
                If Not pDestinatariDocumenti.ContieneDatiValidi(pDestinatariDocumenti.IsTipoConDatiTemporanei) Then
                    Me.OggettiDestinatari.Invalida(pDestinatariDocumenti)
                End If
                vRisultato = True
            End If
            pDestinatariDocumenti.Scarica = True
        End If

        Return vRisultato
    End Function

    ''' <summary>
    ''' Adds a batch of PDF files. Every path is checked before anything is added, so one missing,
    ''' empty or non-PDF file cancels the whole batch. Files whose recipients are found
    ''' automatically get their own groups, and the rest go together into one attachment group the
    ''' user edits by hand.
    ''' </summary>
    Function AggiungiDocumenti(pListaFile As List(Of String)) As Boolean
        Dim vNomeFile As String
        Dim vRisultato As Boolean
        Dim vDocumentiDaAggiungereInAltraModalita As List(Of String)

        'verifica esistenza file
        For Each vNomeFile In pListaFile
            If Not FILE_EsisteNonVuoto(vNomeFile) Then
                MSMsgBox("Il file " & vNomeFile & " non esiste più...", , MsgBoxStyle.Exclamation)
                Return False
            Else
                If My.Computer.FileSystem.GetFileInfo(vNomeFile).Extension.ToLower <> ".pdf" Then
                    MSMsgBox("I file da inserire nel flusso devono essere di tipo ""PDF""", , MsgBoxStyle.Exclamation)
                    Return False
                End If
            End If
        Next

        vDocumentiDaAggiungereInAltraModalita = New List(Of String)
        vRisultato = False
        Dim vProgresso As CProgressoOperazione = Nothing
        ' The progress window appears only above 10 files, and its step is a tenth of the count.
        ' Example: 25 files gives CInt(2.5), which is 2 because CInt rounds halves to even; 40
        ' files gives 4.
        If pListaFile.Count > 10 Then
            vProgresso = New CProgressoOperazione
            vProgresso.Inizializza(True, 0, pListaFile.Count, CInt(pListaFile.Count / 10))
        End If
        Dim i As Integer = 0
        For Each vNomeFile In pListaFile
            i = i + 1
            If vProgresso IsNot Nothing Then
                vProgresso.Aggiorna(i, "Elaborazione file PDF in corso...", "")
            End If

            ' True as the cancel flag makes AggiungiDocumento return Nothing when validation fails
            ' or no tagged person is found, and such files are deferred to the manual group below.
            If Not Assigned(AggiungiDocumento(vNomeFile, True, PermettiAltriDestinatari)) Then
                vDocumentiDaAggiungereInAltraModalita.Add(vNomeFile)
            Else
                vRisultato = True
            End If
        Next

        If vProgresso IsNot Nothing Then
            vProgresso.Termina()
        End If

        ' Shows the accumulated Log once as a summary window after all files have been processed.
        If Log.Count > 0 Then
            Dim vFrmMessaggio As New frmMessaggio
            frmMessaggio.Carica(eTipoFrmMessaggio.Info, Log, "RIEPILOGO", , "Dettaglio selezione documenti", "Dettagli")
        End If


        ' Deferred files share one new attachment group, built with the flow's
        ' PermettiAltriDestinatari flag. The group is added to the flow before the editor opens,
        ' and it is invalidated again if the user leaves it without valid data. Only a group that
        ' stays valid makes the method return True.
        If vDocumentiDaAggiungereInAltraModalita.Count > 0 Then
            Dim vDocumentiSingoloDestinatario As New CMultidialogo_OggettiDestinatari
            vDocumentiSingoloDestinatario.TipoOggetti = eMD_TipoOggetti.Allegati
            vDocumentiSingoloDestinatario.LinkFlusso = Me

            For Each vNomeFile In vDocumentiDaAggiungereInAltraModalita
                vDocumentiSingoloDestinatario.AggiungiDocumento(vNomeFile, PermettiAltriDestinatari, False)
            Next

            If vDocumentiSingoloDestinatario.Oggetti.Count > 0 Then
                Me.OggettiDestinatari.AggiungiNuovo(vDocumentiSingoloDestinatario)
                VisualizzaDestinatariDocumenti(vDocumentiSingoloDestinatario)
                If Not vDocumentiSingoloDestinatario.ContieneDatiValidi(False) Then
                    Me.OggettiDestinatari.Invalida(vDocumentiSingoloDestinatario)
                Else
                    vRisultato = True
                End If
            End If

        End If

        Return vRisultato
    End Function

    ''' <summary>
    ''' Applies a communication template. The template's RTF becomes plain text. For SMS it becomes
    ''' the SMS object's text and TestoSMS; for email it becomes TestoEmail. Other delivery types
    ''' only change LinkTipoSpecifico.
    ''' </summary>
    Sub AssegnaDatiComunicazione(pDatiComunicazione As STRUCT_DatiComunicazione, Optional pOggettoEmail As String = "")
        Dim vText As String = ""

        Me.LinkTipoSpecifico = MainPostalizzazione.GetCatalogoTipoInvio(pDatiComunicazione.TipoInvioMD)
        If AssignedAndSet(pDatiComunicazione.ModelloStampa) Then
            vText = RTF_ToText(pDatiComunicazione.ModelloStampa.TestoRTF)
        End If

        If pDatiComunicazione.TipoInvioMD = eMD_TipoInvio.Sms Then
            Me.LinkModelloTestoSMS = pDatiComunicazione.ModelloStampa
            Me.AggiungiTestoSMS(vText)
            Me.TestoSMS = vText
        ElseIf pDatiComunicazione.TipoInvioMD = eMD_TipoInvio.Email Then
            Me.LinkModelloTestoEmail = pDatiComunicazione.ModelloStampa
            ' Without an explicit subject, the flow's description is used as the email subject.
            If pOggettoEmail = "" Then
                Me.OggettoEmail = Me.Descrizione
            Else
                Me.OggettoEmail = pOggettoEmail
            End If
            Me.TestoEmail = vText
        End If
    End Sub

    ''' <summary>
    ''' Adds one person to the flow's single email-text or SMS group. The merge keywords computed
    ''' from the template are stored on the new entry, so KeyWords_GetTestoCompleto can later build
    ''' that person's text. The delivery data come from what the flow already uses for that person.
    ''' </summary>
    Sub Comunicazione_AggiornaFlussoConDestinatario(pAnagrafica As CAnagrafica, pCRModello As CPerElement, Optional pCollegatoA As CPerElement = Nothing)
        Dim vTestoRTF As String
        Dim vOggettiDestinatari As CMultidialogo_OggettiDestinatari
        Dim vTipoInvio As eMD_TipoInvio
        Dim vTipoOggetti As eMD_TipoOggetti

        vTipoInvio = MainPostalizzazione.GetEnumTipoInvio(Me.LinkTipoSpecifico)

        'prende il modello scelto dall'utente
        Select Case vTipoInvio

            Case eMD_TipoInvio.Email
                vTipoOggetti = eMD_TipoOggetti.TestoEmail
            Case eMD_TipoInvio.Sms
                vTipoOggetti = eMD_TipoOggetti.Sms
            ' Flows of any other type get no personalised text, so the method returns without
            ' changes; debug builds break here under a debugger.
            Case Else
#If DEBUG Then
                If MainController.IsDebugging Then
                    Debugger.Break()
                End If
#End If
                Exit Sub
        End Select

        ' The keyword string holds the merge fields of pCRModello for this person and is stored as
        ' the entry's KeyWords.
        vTestoRTF = MainPostalizzazione.Keywords_CreaStringa(MainController.ModelliTesto_GetCampiUnione(pCRModello))

        'Verifica se esiste un oggetto del tipo richiesto a cui collegarlo
        vOggettiDestinatari = GetOggettoDestinatarioSingolo(vTipoOggetti, True)
        ' The new entry is linked to pCollegatoA so it can be traced back to the record that
        ' produced it.
        vOggettiDestinatari.AggiungiDestinatario(pAnagrafica, vOggettiDestinatari.LinkFlusso.GetDatiTipoInvioDaFlusso(pAnagrafica, Nothing, vTipoOggetti, vTipoInvio), vTestoRTF).LinkCollegatoA = pCollegatoA
    End Sub

    ''' <summary>
    ''' Removes one person's entries from a single group, or every entry when no person is given.
    ''' The group itself is then invalidated if it holds no valid data, according to the group's own
    ''' temporary-data rule.
    ''' </summary>
    Sub RimuoviAnagrafica(pAnagrafica As CAnagrafica, ByRef pOggettoDestinatario As CMultidialogo_OggettiDestinatari)
        If Not AssignedAndSet(pAnagrafica) Then
            'Rimuove tutti i destinatari
            pOggettoDestinatario.Destinatari.InvalidaTutti(METHOD_GetRiferimento(System.Reflection.MethodBase.GetCurrentMethod()))
        Else
            Dim vColl As CPerCollection
            Dim vDestinatari As CPerCollection
            Dim vDestinatario As CMultidialogo_Destinatario

            ' Wraps the single group in a collection so GetDestinatari searches only this group.
            ' The NonDefinito type and object kind apply no filter on those two criteria.
            vColl = New CPerCollection(GetType(CMultidialogo_OggettiDestinatari))
            vColl.AggiungiNuovo(pOggettoDestinatario)
            vDestinatari = Me.GetDestinatari(pAnagrafica, eMD_TipoInvio.NonDefinito, eMD_TipoOggetti.NonDefinito, "", , vColl)
            If COLL_IsNotEmpty(vDestinatari) Then
                For Each vDestinatario In vDestinatari
                    pOggettoDestinatario.Destinatari.Invalida(vDestinatario)
                Next
            End If
        End If

        If Not pOggettoDestinatario.ContieneDatiValidi(pOggettoDestinatario.IsTipoConDatiTemporanei) Then
            OggettiDestinatari.Invalida(pOggettoDestinatario)
        End If
    End Sub


    ''' <summary>
    ''' A Nothing recipient clears every entry of the group; otherwise only that entry is
    ''' invalidated. In both cases the group is dropped from the flow if it is left without valid
    ''' data.
    ''' </summary>
    Sub RimuoviDestinatario(ByRef pDestinatario As CMultidialogo_Destinatario, ByRef pOggettiDestinatari As CMultidialogo_OggettiDestinatari)
        If pDestinatario Is Nothing Then
            pOggettiDestinatari.Destinatari.InvalidaTutti(METHOD_GetRiferimento(System.Reflection.MethodBase.GetCurrentMethod()))
        ElseIf Assigned(pDestinatario) Then
            pOggettiDestinatari.Destinatari.Invalida(pDestinatario)
        End If

        If Not pOggettiDestinatari.ContieneDatiValidi(pOggettiDestinatari.IsTipoConDatiTemporanei) Then
            OggettiDestinatari.Invalida(pOggettiDestinatari)
        End If
    End Sub

    ''' <summary>
    ''' Iterates from the last index down, so a group removed from the passed collection during the
    ''' call does not shift the indices still to be visited.
    ''' </summary>
    Sub RimuoviAnagrafica(pAnagrafica As CAnagrafica, ByRef pCollOggettiDestinatari As CPerCollection)
        Dim vTestoDestinatario As CMultidialogo_OggettiDestinatari

        For i = pCollOggettiDestinatari.Count - 1 To 0 Step -1
            vTestoDestinatario = pCollOggettiDestinatari(i)
            RimuoviAnagrafica(pAnagrafica, vTestoDestinatario)
        Next
    End Sub

    ''' <summary>
    ''' Invalidates the document in its owning group, then the group itself when nothing valid
    ''' remains in it.
    ''' </summary>
    Sub RimuoviDocumento(ByRef pDocumento As CMultidialogo_Oggetto)
        Dim vTestoDestinatario As CMultidialogo_OggettiDestinatari

        vTestoDestinatario = pDocumento.LinkOggettiDestinatari
        vTestoDestinatario.Oggetti.Invalida(pDocumento)

        If Not vTestoDestinatario.ContieneDatiValidi(vTestoDestinatario.IsTipoConDatiTemporanei) Then
            OggettiDestinatari.Invalida(vTestoDestinatario)
        End If
    End Sub

    ''' <summary>
    ''' Builds a personalised text. The template is the flow's email text for email and the SMS text
    ''' for every other type. The search text comes from each keyword's name member, and for SMS it
    ''' is wrapped as &lt;#name#&gt;. Example: SMS text "Gentile &lt;#NOME#&gt;" with name NOME and
    ''' valore Rossi becomes "Gentile Rossi". For email the bare name is replaced.
    ''' </summary>
    Function KeyWords_GetTestoCompleto(pTipoInvio As eMD_TipoInvio, pKeywords As JSON_Keyword()) As String
        Dim vKeyword As JSON_Keyword
        Dim vKeyWord_TestoDaRimpiazzare As String
        Dim vTestoFlusso As String

        If pTipoInvio = eMD_TipoInvio.Email Then
            vTestoFlusso = TestoEmail
        Else
            vTestoFlusso = TestoSMS
        End If

        ' Without keywords the flow's text is returned as it is.
        If pKeywords IsNot Nothing Then
            For Each vKeyword In pKeywords
                vKeyWord_TestoDaRimpiazzare = vKeyword.nome
                vKeyWord_TestoDaRimpiazzare = vKeyword.name
                If pTipoInvio = eMD_TipoInvio.Sms Then
                    vKeyWord_TestoDaRimpiazzare = "<#" & vKeyWord_TestoDaRimpiazzare & "#>"
                End If
                vTestoFlusso = vTestoFlusso.Replace(vKeyWord_TestoDaRimpiazzare, vKeyword.valore)
                vTestoFlusso = vTestoFlusso.Replace(vKeyWord_TestoDaRimpiazzare, vKeyword.value)
            Next
        End If

        Return vTestoFlusso
    End Function

    ''' <summary>
    ''' Converts a stored keyword string into keyword objects through MainPostalizzazione,
    ''' optionally replacing line breaks, then delegates to the array overload.
    ''' </summary>
    Function KeyWords_GetTestoCompleto(pTipoInvio As eMD_TipoInvio, pStringaKeyWords As String, Optional pSostituisciACAPO As Boolean = False) As String
        Return KeyWords_GetTestoCompleto(pTipoInvio, MainPostalizzazione.Keywords_CreaArrayKeyword(Me, pStringaKeyWords, pTipoInvio, pSostituisciACAPO))
    End Function

    ''' <summary>
    ''' Derives the overall type from the recipients. Only email, only post or only SMS entries
    ''' return that type. A second kind found returns Preferenziale at once. With no entries at all
    ''' the variable was never assigned, so the result is Nothing. Example: email and SMS entries
    ''' without post reach the SMS check with email already set and return Preferenziale.
    ''' </summary>
    Function GetTipoInvioDaDatiFlusso() As CCatalogo
        Dim vCatTipoInvio As CCatalogo

        If Me.GetDestinatari(Nothing, eMD_TipoInvio.Email, eMD_TipoOggetti.NonDefinito, "").Count > 0 Then
            vCatTipoInvio = MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Email)
        End If
        If Me.GetDestinatari(Nothing, eMD_TipoInvio.Posta, eMD_TipoOggetti.NonDefinito, "").Count > 0 Then
            If AssignedAndSet(vCatTipoInvio) Then
                Return MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Preferenziale)
            Else
                vCatTipoInvio = MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Posta)
            End If
        End If
        If Me.GetDestinatari(Nothing, eMD_TipoInvio.Sms, eMD_TipoOggetti.NonDefinito, "").Count > 0 Then
            If AssignedAndSet(vCatTipoInvio) Then
                Return MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Preferenziale)
            Else
                vCatTipoInvio = MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Sms)
            End If
        End If
        Return vCatTipoInvio
    End Function

    ''' <summary>
    ''' Prepares the record before the base save: recomputes the type, decides accounting exclusion
    ''' for new email flows, invalidates empty groups and clears the channel codes of unsent flows.
    ''' </summary>
    Overrides Function Persisti(vAncheFigli As Boolean, vLog As Boolean, Optional ByVal vNoTrans As Boolean = False, Optional ByVal vSender As Object = Nothing, Optional ByVal vOptimisticLock As Boolean = False, Optional ByVal vRefreshControls As Boolean = True, Optional pCaricaCache As Boolean = True) As SqlRisultato
        Dim vOggettoDestinatario As CMultidialogo_OggettiDestinatari

        ' Recomputed on every save, so a type set earlier by Inizializza or
        ' AssegnaDatiComunicazione is replaced by whatever the recipients imply.
        LinkTipoSpecifico = GetTipoInvioDaDatiFlusso()

        ' Decided only for new records (Id 0) whose type value is "sendemail". The flag is only
        ' ever switched on here, never off: either by the licence's email option, or by its no-PEC
        ' option when UsaPEC is False.
        If Id = 0 AndAlso LinkTipoSpecifico.Valore = "sendemail" Then
            If Not IgnoraContabilizzazione Then
                If LinkLicenza.IgnoraContabilizzazioneEmail Then
                    IgnoraContabilizzazione = True
                ElseIf LinkLicenza.IgnoraContabilizzazioneEmailNoPEC AndAlso Not UsaPEC Then
                    IgnoraContabilizzazione = True
                End If
            End If
        End If

        ' Groups emptied by editing are invalidated so they are not saved; False means temporary
        ' data do not count as valid here.
        For Each vOggettoDestinatario In Me.OggettiDestinatari.Validi
            If Not vOggettoDestinatario.ContieneDatiValidi(False) Then
                Me.OggettiDestinatari.Invalida(vOggettoDestinatario)
            End If
        Next

        ' Keeps the four codes consistent: no channel code survives without a main send code.
        If SendCode = "" Then
            SendCodeEmail = ""
            SendCodePosta = ""
            SendCodeSMS = ""
        End If

        Return MyBase.Persisti(vAncheFigli, vLog, vNoTrans, vSender, vOptimisticLock, vRefreshControls, pCaricaCache)
    End Function

    ''' <summary>
    ''' Returns one warning per recipient with no email contact, or with a contact that fails
    ''' IsEmailValida (which also checks PEC when pVerificaPEC is set). LOG_TrovaElemento prevents
    ''' identical messages, so a person with the same bad address in several groups is listed once.
    ''' </summary>
    Function VerificaIndirizziDestinatariEmail(oDestinatari As CPerCollection, pVerificaPEC As Boolean) As List(Of CMessaggio)
        Dim vDestinatario As CMultidialogo_Destinatario
        Dim vCollLogInvio As New List(Of CMessaggio)
        Dim vMsg As CMessaggio
        Dim vMotivo As String

        ' The reason text grows to mention PEC only when PEC is being checked, so the message
        ' matches the rule applied.
        vMotivo = "Indirizzo email errato"
        If pVerificaPEC Then vMotivo = vMotivo & " o non indicato come PEC"

        For Each vDestinatario In oDestinatari
            If Not AssignedAndSet(vDestinatario.LinkRecapito) Then
                vMsg = New CMessaggio(My.Resources.Lvw_WarningRed16, vDestinatario.LinkAnagrafica.RagioneSociale, "Nessun indirizzo email", , False)
                If LOG_TrovaElemento(vCollLogInvio, vMsg) Is Nothing Then
                    vCollLogInvio.Add(vMsg)
                End If
            ElseIf Not vDestinatario.LinkRecapito.IsEmailValida(pVerificaPEC) Then
                vMsg = New CMessaggio(My.Resources.Lvw_WarningRed16, vDestinatario.LinkAnagrafica.RagioneSociale & " - " & vDestinatario.LinkRecapito.ValoreVoce, vMotivo, , False)
                If LOG_TrovaElemento(vCollLogInvio, vMsg) Is Nothing Then
                    vCollLogInvio.Add(vMsg)
                End If
            End If
        Next

        Return vCollLogInvio
    End Function

    ''' <summary>
    ''' Produces an empty list, so the Multicerta step of VerificaTuttiGliIndirizzi adds no messages
    ''' of its own.
    ''' </summary>
    Function VerificaRecapitiMulticertaEmail(oDestinatari As CPerCollection) As List(Of CMessaggio)
        Return New List(Of CMessaggio)
    End Function

    ''' <summary>
    ''' Boolean view of the one-character column. Persisti can switch it on automatically for new
    ''' email flows.
    ''' </summary>
    Property IgnoraContabilizzazione As Boolean
        Set(value As Boolean)
            getCampo("Ignora_Contabilizzazione").AsBoolean = value
        End Set
        Get
            Return getCampo("Ignora_Contabilizzazione").GetControlValueBooleanoValido
        End Get
    End Property

    ''' <summary>
    ''' Drives how email contacts are looked up and validated: GetDatiTipoInvioDaAnagrafica,
    ''' VerificaTuttiGliIndirizzi and the Multicerta contact fill in PossibileInviare all read it.
    ''' </summary>
    Property UsaPEC As Boolean
        Set(value As Boolean)
            getCampo("Usa_PEC").AsBoolean = value
        End Set
        Get
            Return getCampo("Usa_PEC").GetControlValueBooleanoValido
        End Get
    End Property

    ''' <summary>
    ''' When True, PermettiAltriDestinatari returns False, so files that introduce people not
    ''' already in the flow are refused.
    ''' </summary>
    Property MonoDestinatario As Boolean
        Set(value As Boolean)
            getCampo("Mono_Destinatario").AsBoolean = value
        End Set
        Get
            Return getCampo("Mono_Destinatario").GetControlValueBooleanoValido
        End Get
    End Property

    ''' <summary>
    ''' Sender address in priority order: the administrator's postal address when the licence has an
    ''' administrator, then the condominium's first address, then the studio's first address.
    ''' Indexing with (0) expects at least one address to exist.
    ''' </summary>
    Function GetIndirizzoMittente() As CIndirizzo
        If AssignedAndSet(LinkLicenza.LinkAmministratore) Then
            GetIndirizzoMittente = LinkLicenza.LinkAmministratore.LinkAnagrafica.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale)
        ElseIf AssignedAndSet(LinkEsercizio) Then
            GetIndirizzoMittente = LinkEsercizio.LinkCondominio.Indirizzi(0)
        Else
            GetIndirizzoMittente = MainInstaller.AnagraficaStudio.Indirizzi(0)
        End If
    End Function


    ''' <summary>
    ''' Builds the sender lines for post.
    ''' </summary>
    Function GetMDStringaMittentePosta() As Struct_MDStringaMittente
        Dim vRisultato As Struct_MDStringaMittente
        vRisultato = New Struct_MDStringaMittente()

        If AssignedAndSet(LinkLicenza.LinkAmministratore) Then
            If LinkLicenza.MittenteCondominioPressoAmministratore AndAlso AssignedAndSet(LinkEsercizio) Then
                vRisultato.Riga1 = LinkEsercizio.LinkCondominio.SysDescrizioneBreve
                vRisultato.Riga2 = LinkLicenza.LinkAmministratore.LinkAnagrafica.RagioneSociale
                Return vRisultato
            Else
                vRisultato.Riga1 = LinkLicenza.LinkAmministratore.LinkAnagrafica.RagioneSociale
                Return vRisultato
            End If
        Else
            If AssignedAndSet(LinkEsercizio) Then
                vRisultato.Riga1 = LinkEsercizio.LinkCondominio.SysDescrizioneBreve
            Else
                vRisultato.Riga1 = MainInstaller.AnagraficaStudio.RagioneSociale
            End If
            Return vRisultato
        End If
    End Function

    ''' <summary>
    ''' Registers three procedures (AnnullaSendCode, Invia, Bozza). Their enabled state comes from
    ''' the handlers below each time the procedure list asks.
    ''' </summary>
    Friend Overrides Sub DoLoadProcedure(Sender As Object)
        Dim vProcedura As CPerProcedura
        Dim vProcedureList As CPerProcedureList


        MyBase.DoLoadProcedure(Sender)
        vProcedureList = CType(Sender, CPerProcedureList)
        If Assigned(vProcedureList) Then
            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "AnnullaSendCode"
            vProcedura.EventManager.OnEnabled = AddressOf AnnullaSendCodePossibile
            vProcedureList.Add(vProcedura)

            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "Invia"
            vProcedura.EventManager.OnEnabled = AddressOf InviaPossibile
            vProcedureList.Add(vProcedura)

            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "Bozza"
            vProcedura.EventManager.OnEnabled = AddressOf MostraBozzaPossibile
            vProcedureList.Add(vProcedura)
        End If
    End Sub


    ''' <summary>
    ''' Builds the archive folder for the sent files: the licence's archive folder, then "Code -
    ''' Name" of the condominium (or the licence user), then the creation year, then compact
    ''' date_typeShortDescription_Id.
    ''' </summary>
    Function GetCartellaFilePerInvio() As String
        Dim vCondominio As CCondominio
        Dim vIndirizzoMittente As CIndirizzo
        Dim vCartella As String

        vCondominio = Me.GetCondominio
        If AssignedAndSet(vCondominio) Then
            vIndirizzoMittente = vCondominio.Indirizzi(0)
            vCartella = FILE_FixName(vCondominio.Codice & " - " & vCondominio.Nome)
        Else
            vCartella = FILE_FixName(Me.LinkLicenza.Utente)
        End If
        ' Example: condominium C01 named Roma, flow Id 42 gives ...\C01 -
        ' Roma\<year>\<date>_<type>_42. The Id keeps flows of the same day and type apart, which
        ' matters because ArchiviaFilePerInvio deletes and recreates this folder.
        vCartella = vCartella & "\" & Year(DataCreazione) & "\" & FormattaData(DataCreazione, eTipoFormatoData.eFTD_CortaNoSimboli) & "_" & Me.LinkTipoSpecifico.DescrizioneBreve & "_" & Me.Id

        Return Me.LinkLicenza.CartellaArchivio & "\" & vCartella
    End Function

    ''' <summary>
    ''' Sending is enabled only for a record in one of MainDB's resting states that has already been
    ''' saved (Id not 0).
    ''' </summary>
    Sub InviaPossibile(vSender As Object)
        DirectCast(vSender, CPerProcedura).Enabled = MainDB.StatiDiStasiDeiDati.Contains(State) And Id <> 0
    End Sub

    ''' <summary>
    ''' Viewing the draft also needs a send code, which holds the draft id at this stage, and the
    ''' Multicerta flag.
    ''' </summary>
    Private Sub MostraBozzaPossibile(vSender As Object)
        DirectCast(vSender, CPerProcedura).Enabled = MainDB.StatiDiStasiDeiDati.Contains(State) And Id <> 0 And SendCode <> "" AndAlso IsMulticerta()
    End Sub

    ''' <summary>
    ''' The send code can be cancelled only when one exists.
    ''' </summary>
    Private Sub AnnullaSendCodePossibile(vSender As Object)
        DirectCast(vSender, CPerProcedura).Enabled = MainDB.StatiDiStasiDeiDati.Contains(State) And Id <> 0 And SendCode <> ""
    End Sub

    ''' <summary>
    ''' Report outcomes are loaded on first access through ElencoDettagli, and multiple selection is
    ''' enabled right after loading.
    ''' </summary>
    Private mEsiti As CPerDetails
    Property Esiti As CPerCollection
        Get
            If Not Assigned(mEsiti) Then
                ElencoDettagli.Carica(mEsiti, GetType(CMD_FlussiWeb_Report_Esito))
                mEsiti.MultiSelezione = True
            End If
            Return mEsiti
        End Get
        Set(value As CPerCollection)
            mEsiti = value
        End Set
    End Property

    ''' <summary>
    ''' Type passed to the service. It is Nothing when no type is set. When the licence's provider
    ''' is the MD catalogue entry, a "sendemail" flow is sent as Preferenziale; in all other cases
    ''' the stored type is used.
    ''' </summary>
    Function GetTipoFlussoPerInvio() As CCatalogo
        If LinkTipoSpecifico Is Nothing Then
            Return Nothing
        End If
        If LinkLicenza.LinkFornitoreServizio Is MainPostalizzazione.GetCatalogoFornitoreServizioMD Then
            Select Case LinkTipoSpecifico.Valore
                Case "sendemail"
                    Return MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Preferenziale)
            End Select
        End If
        Return Me.LinkTipoSpecifico
    End Function

    Public Property LinkTipoSpecifico() As CCatalogo
        Get
            Return CType(CType(getCampo("Id_Tipo"), CPerLinkField).GetControlValueValido(True), CCatalogo)
        End Get
        Set(ByVal value As CCatalogo)
            CType(getCampo("Id_Tipo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkLicenza() As CMultidialogo_Licenza
        Get
            Return DirectCast(CType(getCampo("Id_Licenza"), CPerLinkField).GetControlValueValido(True), CMultidialogo_Licenza)
        End Get
        Set(ByVal value As CMultidialogo_Licenza)
            CType(getCampo("Id_Licenza"), CPerLinkField).LinkedElement = value
        End Set
    End Property


    ''' <summary>
    ''' Files may bring in new people only when no template is linked and the flow is not
    ''' single-recipient.
    ''' </summary>
    Function PermettiAltriDestinatari() As Boolean
        Return Not TestiPersonalizzatiInUso() AndAlso Not MonoDestinatario
    End Function
    ''' <summary>
    ''' True when either an email or an SMS template is linked. VerificaElemento then requires
    ''' keywords on each text recipient, and PermettiAltriDestinatari becomes False.
    ''' </summary>
    Function TestiPersonalizzatiInUso() As Boolean
        Return AssignedAndSet(LinkModelloTestoEmail) OrElse AssignedAndSet(LinkModelloTestoSMS)
    End Function

    Public Property LinkModelloTestoSMS() As CModelloStampa
        Get
            Return CType(getCampo("Id_Modello_Testo_SMS").GetControlValueValido(True), CModelloStampa)
        End Get
        Set(ByVal value As CModelloStampa)
            CType(getCampo("Id_Modello_Testo_SMS"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkModelloTestoEmail() As CModelloStampa
        Get
            Return CType(getCampo("Id_Modello_Testo_Email").GetControlValueValido(True), CModelloStampa)
        End Get
        Set(ByVal value As CModelloStampa)
            CType(getCampo("Id_Modello_Testo_Email"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkEsercizio() As CEsercizio
        Get
            Return CType(getCampo("Id_Esercizio").GetControlValueValido(True), CEsercizio)
        End Get
        Set(ByVal value As CEsercizio)
            CType(getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Descrizione() As String
        Get
            Return CStr(getCampo("Descrizione").GetControlValueValido(True))
        End Get
        Set(ByVal value As String)
            getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property OggettoEmail() As String
        Get
            Return CStr(getCampo("Oggetto_Email").GetControlValueValido(True))
        End Get
        Set(ByVal value As String)
            getCampo("Oggetto_Email").AsString = value
        End Set
    End Property

    Public Property TestoEmail() As String
        Get
            Return CStr(getCampo("Testo_Email").GetControlValueValido(True))
        End Get
        Set(ByVal value As String)
            getCampo("Testo_Email").AsString = value
        End Set
    End Property

    Public Property TestoSMS() As String
        Get
            Return CStr(getCampo("Testo_SMS").GetControlValueValido(True))
        End Get
        Set(ByVal value As String)
            getCampo("Testo_SMS").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Main code returned by the remote service. A non-empty value blocks editing through
    ''' IsModificabile and resending through PossibileInviare. While the draft flag is set it holds
    ''' the draft id, and MD_AggiornaSendCodeDaBozza replaces it with the generated queue id.
    ''' </summary>
    Public Property SendCode As String
        Set(value As String)
            getCampo("Send_Code").AsString = value
        End Set
        Get
            Return getCampo("Send_Code").GetControlValueValido
        End Get
    End Property

    ''' <summary>
    ''' The per-channel codes are emptied by Persisti whenever SendCode is empty.
    ''' </summary>
    Public Property SendCodePosta As String
        Set(value As String)
            getCampo("Send_Code_Posta").AsString = value
        End Set
        Get
            Return getCampo("Send_Code_Posta").GetControlValueValido
        End Get
    End Property
    Public Property SendCodeEmail As String
        Set(value As String)
            getCampo("Send_Code_Email").AsString = value
        End Set
        Get
            Return getCampo("Send_Code_Email").GetControlValueValido
        End Get
    End Property
    Public Property SendCodeSMS As String
        Set(value As String)
            getCampo("Send_Code_SMS").AsString = value
        End Set
        Get
            Return getCampo("Send_Code_SMS").GetControlValueValido
        End Get
    End Property

    ''' <summary>
    ''' Also sets the year and date parts of the archive folder name in GetCartellaFilePerInvio.
    ''' </summary>
    Public Property DataCreazione() As Date
        Get
            Return CDate(getCampo("Data_Creazione").GetControlValueValido(True))
        End Get
        Set(ByVal value As Date)
            getCampo("Data_Creazione").AsDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' The condominium is reached only through the linked exercise, so a flow without an exercise
    ''' has none.
    ''' </summary>
    Function GetCondominio() As CCondominio
        If AssignedAndSet(LinkEsercizio) Then
            GetCondominio = LinkEsercizio.LinkCondominio
        Else
            GetCondominio = Nothing
        End If
    End Function


    ''' <summary>
    ''' Picks delivery data from the person's own contacts when the flow has nothing to reuse. Sms
    ''' uses the mobile contact. Email uses the email contact, with the PEC filter following UsaPEC.
    ''' Preferenziale may become email, as described below. Every other case ends as post, using the
    ''' postal address and the postage class for the licence's provider.
    ''' </summary>
    Public Function GetDatiTipoInvioDaAnagrafica(pAnagrafica As CAnagrafica, pTipoInvio As eMD_TipoInvio) As MD_DatiTipoInvioDestinatario
        Dim vDatiTipoInvio As New MD_DatiTipoInvioDestinatario()
        Dim vRecapito As CRecapito

        ' The Sms branch returns through the common Return at the end, carrying only the
        ' catalogue, the enum and the mobile contact.
        If pTipoInvio = eMD_TipoInvio.Sms Then
            'Inserisce il cellulare
            vDatiTipoInvio.CatalogoInvio = MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Sms)
            vDatiTipoInvio.EnumTipoInvio = eMD_TipoInvio.Sms
            vRecapito = CType(pAnagrafica.GetRecapito("cell", True), CRecapito)
            vDatiTipoInvio.Recapito = vRecapito
        ElseIf pTipoInvio = eMD_TipoInvio.Email Then
            vRecapito = CType(pAnagrafica.GetRecapito("email", True, , UsaPEC), CRecapito)
            vDatiTipoInvio.CatalogoInvio = MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Email)
            vDatiTipoInvio.EnumTipoInvio = eMD_TipoInvio.Email
            vDatiTipoInvio.Recapito = vRecapito
            Return vDatiTipoInvio
        Else
            ' Email is considered only for Preferenziale when the person uses email. For every
            ' other type, including NonDefinito, the code falls through to the post block.
            If pTipoInvio = eMD_TipoInvio.Preferenziale And pAnagrafica.UtilizzaEmail Then
                Dim vEmail As CRecapito
                vEmail = CType(pAnagrafica.GetRecapito("email", , , UsaPEC), CRecapito)
                If AssignedAndSet(vEmail) Then
                    ' A present email address is used unless the licence falls back to post for
                    ' invalid addresses and this one fails validation. Example: an address that
                    ' fails the check with the fallback on gives post.
                    If LinkLicenza.EMAIL_UsaPostaSeIndirizzoErrato AndAlso Not vEmail.IsEmailValida(UsaPEC) Then
                        'Manda tramite posta tradizionale
                    Else
                        'Manda tramite email
                        vDatiTipoInvio.CatalogoInvio = MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Email)
                        vDatiTipoInvio.EnumTipoInvio = eMD_TipoInvio.Email
                        vDatiTipoInvio.Recapito = vEmail
                        Return vDatiTipoInvio
                    End If
                Else
                    ' No email contact at all: unless the licence falls back to post, email is
                    ' chosen with Recapito Nothing. VerificaIndirizziDestinatariEmail later
                    ' reports that entry as "Nessun indirizzo email".
                    If Not LinkLicenza.EMAIL_UsaPostaSeIndirizzoErrato Then
                        'Manda tramite email
                        vDatiTipoInvio.CatalogoInvio = MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Email)
                        vDatiTipoInvio.EnumTipoInvio = eMD_TipoInvio.Email
                        vDatiTipoInvio.Recapito = Nothing
                        Return vDatiTipoInvio
                    Else
                        'Manda tramite posta tradizionale
                    End If
                End If
            End If


            ' Modalità di invio
            vDatiTipoInvio.CatalogoInvio = MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Posta)
            ' The post case clears the contact and takes the person's postal address and postage
            ' class instead.
            vDatiTipoInvio.Recapito = Nothing
            vDatiTipoInvio.EnumTipoInvio = eMD_TipoInvio.Posta
            vDatiTipoInvio.Indirizzo = CType(pAnagrafica.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale), CIndirizzo)
            vDatiTipoInvio.DeliveryTypePosta = pAnagrafica.GetCatalogoAffrancatura(LinkLicenza.LinkFornitoreServizio)
        End If


        Return vDatiTipoInvio
    End Function

    ''' <summary>
    ''' Funzione per recuperare dati relativi al tipo di invio di default. Cerca l'esistenza di elementi precedentemente inseriti e, 
    ''' se esistono, assegna dati relativi al loro tipo di invio. In caso contrario assegna il tipo di invio dell'anagrafica
    ''' </summary>
    ''' <param name="pAnagrafica"></param>
    ''' <param name="pDestinatarioDaIgnorare">Eventuale elemento di tipo Destinatario da ignorare</param>
    ''' <param name="pCercaIn">Tipo di oggetti in cui cercare l'elemento di cui prendere il tipo di invio</param>
    ''' <param name="pTipoInvio">Permette di assegnare un determinato tipo di invio. A livello predefinito cerca il tipo di invio predefinito</param>
    ''' <param name="pAssegnaValoriPreferenzialiDaAnagrafica"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDatiTipoInvioDaFlusso(pAnagrafica As CAnagrafica,
                                             Optional pDestinatarioDaIgnorare As CMultidialogo_Destinatario = Nothing,
                                             Optional pCercaIn As eMD_TipoOggetti = eMD_TipoOggetti.NonDefinito,
                                             Optional pTipoInvio As eMD_TipoInvio = eMD_TipoInvio.NonDefinito,
                                             Optional pAssegnaValoriPreferenzialiDaAnagrafica As Boolean = True,
                                             Optional pInviareA As String = "") As MD_DatiTipoInvioDestinatario

        Dim vDato As CMultidialogo_Destinatario
        Dim vColl As CPerCollection
        ' Reuses what the flow already does for this person, filtered by delivery type, object
        ' kind and destination string.
        vColl = Me.GetDestinatari(pAnagrafica, pTipoInvio, pCercaIn, pInviareA)

        ' Email attachments with no existing entry borrow the person's email-text entry, so
        ' attachments and body go to the same address.
        If vColl.Count = 0 Then
            If pTipoInvio = eMD_TipoInvio.Email AndAlso pCercaIn = eMD_TipoOggetti.Allegati Then
                vColl = Me.GetDestinatari(pAnagrafica, pTipoInvio, eMD_TipoOggetti.TestoEmail, pInviareA)
            End If
        End If

        ' With no entry to copy, the person's own preferences are used, unless the caller forbids
        ' that; in that case the result is Nothing.
        If vColl.Count = 0 Then
            If pAssegnaValoriPreferenzialiDaAnagrafica Then
                Return Me.GetDatiTipoInvioDaAnagrafica(pAnagrafica, pTipoInvio)
            Else
                Return Nothing
            End If
        End If

        ' The first entry that is not the ignored one fills the result. If every entry is the
        ' ignored one, a new empty structure is returned.
        Dim vRisultato As New MD_DatiTipoInvioDestinatario
        For Each vDato In vColl
            ' The ignored entry is skipped, so an entry being edited does not decide its own
            ' delivery.
            If Not Assigned(pDestinatarioDaIgnorare) OrElse vDato IsNot pDestinatarioDaIgnorare Then
                If vRisultato.EnumTipoInvio = eMD_TipoInvio.NonDefinito Then
                    vRisultato.EnumTipoInvio = MainPostalizzazione.GetEnumTipoInvio(vDato.LinkTipoInvio)
                    vRisultato.CatalogoInvio = vDato.LinkTipoInvio
                    vRisultato.Recapito = vDato.LinkRecapito
                    vRisultato.Indirizzo = vDato.LinkIndirizzo
                    vRisultato.Vector = vDato.LinkVector
                    vRisultato.DeliveryTypePosta = vDato.LinkDeliveryTypePosta
                Else
                    ' A later entry with a different type Id or contact value makes the answer
                    ' ambiguous, and the same fallback as for no entries applies. Example: one
                    ' post entry and one email entry for the same person lead to the person's own
                    ' preference.
                    If vRisultato.CatalogoInvio.Id <> vDato.LinkTipoInvio.Id OrElse vRisultato.Recapito.ValoreVoce <> vDato.LinkRecapito.ValoreVoce Then
#If DEBUG Then
                        If MainController.IsDebugging Then
                            If pInviareA <> "" Then
                                Debugger.Break()
                            End If
                        End If
#End If
                        'Svuota l'elemento perchè esistono contemporaneamente elementi con tipo di invio differenti relativamente all'elemento indicato
                        If pAssegnaValoriPreferenzialiDaAnagrafica Then
                            Return Me.GetDatiTipoInvioDaAnagrafica(pAnagrafica, pTipoInvio)
                        Else
                            Return Nothing
                        End If
                    End If
                End If
            End If
        Next

        Return vRisultato
    End Function


    ''' <summary>
    ''' Groups of this flow, loaded lazily through ElencoDettagli using the join declared in
    ''' DoLoadDetails. The lookup methods below iterate its Validi view.
    ''' </summary>
    Private mOggettiDestinatari As CPerDetails
    Public Property OggettiDestinatari As CPerCollection
        Get
            If Not Assigned(mOggettiDestinatari) Then
                ElencoDettagli.Carica(mOggettiDestinatari, GetType(CMultidialogo_OggettiDestinatari))
            End If
            Return Me.mOggettiDestinatari
        End Get
        Set(ByVal value As CPerCollection)
            mOggettiDestinatari = value
        End Set
    End Property

    ''' <summary>
    ''' BPP records, loaded lazily. VerificaElemento accepts a flow that has only BPP records and no
    ''' groups, and VerificaPrimaDiInvio checks their holders against the flow's people.
    ''' </summary>
    Private mBPP As CPerDetails
    Public Property BPP As CPerCollection
        Get
            If Not Assigned(mBPP) Then
                ElencoDettagli.Carica(mBPP, GetType(CMultidialogo_BPP))
            End If
            Return Me.mBPP
        End Get
        Set(ByVal value As CPerCollection)
            mBPP = value
        End Set
    End Property

    ''' <summary>
    ''' Runs VerificaElemento only when the base checks pass, so flow-specific messages appear only
    ''' for otherwise valid data.
    ''' </summary>
    Friend Overrides Function CheckDati(vFermaSuErrore As Boolean, vSender As Object) As Boolean
        Dim vRisultato As Boolean

        vRisultato = MyBase.CheckDati(vFermaSuErrore, vSender)
        If vRisultato Then
            vRisultato = VerificaElemento(vSender)
        End If

        Return vRisultato
    End Function

    ''' <summary>
    ''' Checks only records that have been modified. It requires groups or BPP records, a licence,
    ''' email subject and body when email entries exist, SMS text when SMS entries exist, and
    ''' keywords on every templated recipient. The first failure shows its message and returns
    ''' False.
    ''' </summary>
    Public Overrides Function VerificaElemento(vSender As Object) As Boolean
        Dim vDestinatarioDocumento As CMultidialogo_OggettiDestinatari
        Dim vDestinatario As CMultidialogo_Destinatario
        If State <> PerState.psNoModificato Then
            ' Invalidated groups are excluded by Validi, but the BPP count includes all records.
            If OggettiDestinatari.Validi.Count = 0 AndAlso BPP.Count = 0 Then
                MSMsgBox("In questo flusso non sono stati inseriti i destinatari delle comunicazioni...", , MsgBoxStyle.Exclamation)
                Return False
            End If

            If Not AssignedAndSet(LinkLicenza) Then
                MSMsgBox("Indicare la licenza con cui inviare questo flusso", , MsgBoxStyle.Exclamation)
                Return False
            End If

            Dim vInvioDaMulticerta As Boolean
            ' The 128-character limit on the subject applies only when the licence's provider is
            ' the MD catalogue entry.
            vInvioDaMulticerta = (LinkLicenza.LinkFornitoreServizio Is MainPostalizzazione.GetCatalogoFornitoreServizioMD)

            ' Reloads the licence with its children so later checks read current data.
            LinkLicenza.Ricarica(TipoCaricamentoFigli.Immediato)
            'Verifica che siano indicati tutti i dati relativi ad email, sms...
            If Me.GetDestinatari(Nothing, eMD_TipoInvio.Email, eMD_TipoOggetti.NonDefinito, "").Count > 0 Then
                'Verifica che ci sia l'oggetto e il testo dell'email
                If OggettoEmail.Trim = "" Then
                    MSMsgBox("Inserire l'oggetto dell'email da inviare", , MsgBoxStyle.Exclamation)
                    Return False
                ElseIf vInvioDaMulticerta AndAlso OggettoEmail.Length > 128 Then
                    MSMsgBox("L'oggetto dell'email deve essere lungo al massimo 128 caratteri", , MsgBoxStyle.Exclamation)
                    Return False
                ElseIf TestoEmail.Trim = "" Then
                    MSMsgBox("Inserire il testo dell'email da inviare", , MsgBoxStyle.Exclamation)
                    Return False
                End If
            Else
                ' Side effect: when no email entry remains, the subject and body are cleared so
                ' leftover text is not saved.
                If OggettoEmail <> "" Or TestoEmail <> "" Then
                    OggettoEmail = ""
                    TestoEmail = ""
                End If
            End If

            If Me.GetDestinatari(Nothing, eMD_TipoInvio.Sms, eMD_TipoOggetti.Sms, "").Count > 0 Then
                If TestoSMS.Trim = "" Then
                    MSMsgBox("Inserire il testo dell'SMS inviare", , MsgBoxStyle.Exclamation)
                    Return False
                End If
            End If

            If TestiPersonalizzatiInUso() Then
                Dim vOkTestiCompletamente As Boolean
                Dim vLog As New List(Of CMessaggio)

                ' Despite the name, this flag becomes True when at least one recipient lacks
                ' keywords, and True makes the check fail after the list is shown.
                vOkTestiCompletamente = False

                'verifica se tutte le anagrafiche hanno il testo
                If AssignedAndSet(LinkModelloTestoEmail) Then

                    For Each vDestinatario In Me.GetDestinatari(Nothing, eMD_TipoInvio.Email, eMD_TipoOggetti.TestoEmail, "")
                        If vDestinatario.KeyWords = "" Then
                            vLog.Add(CreaMessaggioLogKeywordsNonAssegnate(vDestinatario))
                            vOkTestiCompletamente = True
                        End If
                    Next
                End If

                If AssignedAndSet(LinkModelloTestoSMS) Then
                    For Each vDestinatario In Me.GetDestinatari(Nothing, eMD_TipoInvio.Sms, eMD_TipoOggetti.Sms, "")
                        If vDestinatario.KeyWords = "" Then
                            vLog.Add(CreaMessaggioLogKeywordsNonAssegnate(vDestinatario))
                            vOkTestiCompletamente = True
                        End If
                    Next
                End If


                If vOkTestiCompletamente Then
                    Call (New frmMessaggio).Carica(eTipoFrmMessaggio.Info, vLog, "VERIFICA INVIO FLUSSO", , "Verifica testi personalizzati", "Dettagli")

                    Return False
                End If
            End If

        End If

        Return True
    End Function


    ''' <summary>
    ''' Message used when a templated recipient has no keywords, which means their personalised text
    ''' cannot be built.
    ''' </summary>
    Function CreaMessaggioLogKeywordsNonAssegnate(pDestinatario As CMultidialogo_Destinatario) As CMessaggio

        Return New CMessaggio(My.Resources.Lvw_Warning16, pDestinatario.LinkAnagrafica.RagioneSociale & ": ""keywords"" non impostate", "Impossibile calcolare il testo personalizzato")
    End Function

    ''' <summary>
    ''' Pre-send checks, in this order: licence, notification email, sender email (only when email
    ''' entries exist), an email text for each email destination, postal and email addresses,
    ''' mobiles, BPP holders. Each step returns False on failure, or asks the user to confirm.
    ''' </summary>
    Function VerificaPrimaDiInvio() As Boolean
        Dim vErrore As Boolean = False
        Dim vMessage As String
        If Not Assigned(LinkLicenza) Then
            vMessage = "Indicare l'utente che effettuerà la spedizione..."
            MSMsgBox(vMessage, , MsgBoxStyle.Exclamation)
            Return False
        End If
        LinkLicenza.Ricarica(TipoCaricamentoFigli.Immediato)

        ' The licence is reloaded first, so the notification address checked here is the one
        ' currently stored.
        If Not RECAPITO_IsEmailValida(LinkLicenza.NotifyEmail) Then
            vMessage = "L'email di notifica (" & LinkLicenza.NotifyEmail & ") non è valida: modificarla accedendo alle impostazioni dell'utente utilizzato per la spedizione!"
            MSMsgBox(vMessage, , MsgBoxStyle.Exclamation)
            Return False
        End If

        If Me.GetDestinatari(Nothing, eMD_TipoInvio.Email, eMD_TipoOggetti.NonDefinito, "").Count > 0 Then
            If Not RECAPITO_IsEmailValida(LinkLicenza.GetMittenteEmail) Then
                vMessage = "L'indirizzo email (" & LinkLicenza.GetMittenteEmail() & ") indicato nei dati della licenza è errato: modificarlo accedendo alle impostazioni dell'utente utilizzato per la spedizione!"
                MSMsgBox(vMessage, , MsgBoxStyle.Exclamation)
                Return False
            End If
        End If

        Dim vSms As CMultidialogo_OggettiDestinatari = GetOggettoDestinatarioSingolo(eMD_TipoOggetti.Sms)
        Dim vDocumenti As CPerCollection = GetAllegati()
        Dim vTestoEmail As CMultidialogo_OggettiDestinatari = GetOggettoDestinatarioSingolo(eMD_TipoOggetti.TestoEmail)
        Dim vFornitoreEmail = LinkLicenza.LinkFornitoreServizio
        Dim vFornitore = MainPostalizzazione.GetCatalogoFornitoreServizioDP
        ' Groups email entries by person and exact destination. A destination whose entries all
        ' sit in attachment groups has no body, and the send stops with its name and details.
        Dim vAnagrafiche As CPerCollection = Me.GetAnagraficheInviareA(eMD_TipoInvio.Email, eMD_TipoOggetti.NonDefinito)
        For Each vA As CMD_AnagraficaInviareA In vAnagrafiche
            Dim vEsistoTestoEmail = False
            For Each vD As CMultidialogo_Destinatario In vA.Destinatari
                If vD.LinkOggettiDestinatari.TipoOggetti = eMD_TipoOggetti.TestoEmail Then
                    vEsistoTestoEmail = True
                    Exit For
                End If
            Next
            If Not vEsistoTestoEmail Then
                vMessage = "A questo destinatario non è stato assegnato il testo da inviare per email:" & vbCrLf
                vMessage &= vA.LinkAnagrafica.RagioneSociale & " - " & vA.GetDettagliTipoInvio & vbCrLf & vbCrLf
                MSMsgBox(vMessage, , MsgBoxStyle.Exclamation)
                Return False
            End If
        Next

        'Verifica indirizzi errati
        If Not VerificaTuttiGliIndirizzi(Me.UsaPEC) Then
            Return False
        End If

        If Not VerificaCellulari() Then
            Return False
        End If

        ' People in the flow, used to check that each BPP holder is also a recipient.
        Dim vColldestinatari As CPerCollection = Me.GetAnagrafiche
        If Me.BPP.Count > 0 Then
            'Verifica l'intestazione dei bollettini
            Dim vBpp As CMultidialogo_BPP
            Dim vAn As CAnagrafica
            Dim vMsg As CMessaggio
            Dim vLogBPP As New List(Of CMessaggio)
            Dim vBPPErrato As Boolean = False

            ' Every holder not found among the recipients is listed. The user may still proceed;
            ' the message warns that those slips will not be sent, and the default answer is No.
            For Each vBpp In Me.BPP
                For Each vAn In vBpp.LinkBPP.GetAnagrafiche(True, False)
                    If vColldestinatari.TrovaIlPrimoDalValoreDelCampo("id", vAn.Id) Is Nothing Then
                        vMsg = New CMessaggio(My.Resources.Lvw_Warning16, vAn.RagioneSociale & " - " & vBpp.LinkBPP.Descrizione, "Bollettini intestati a nominativi non indicati tra i destinatari")
                        vLogBPP.Add(vMsg)
                        vBPPErrato = True
                    End If
                Next
            Next
            If vLogBPP.Count > 0 Then
                Call (New frmMessaggio).Carica(eTipoFrmMessaggio.Info, vLogBPP, "VERIFICA INVIO FLUSSO", , "Verifica bollettini 896", "Dettagli")
            End If
            If vErrore Then
                Return False
            End If
            If vBPPErrato Then
                If MSMsgBox("Alcuni bollettini 896 non saranno inviati, si desidera procedere ugualmente?", , MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then
                    Return False
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Checks the SMS group. A missing number stops at once. An invalid number, or a person without
    ''' SMS consent when the licence checks consent, is only flagged. Duplicate numbers are checked
    ''' next and stop the send. Flagged problems finally ask the user, with No as the default.
    ''' </summary>
    Public Function VerificaCellulari() As Boolean
        Dim vSmsFlusso As CMultidialogo_OggettiDestinatari
        Dim vDestinatario As CMultidialogo_Destinatario

        vSmsFlusso = GetOggettoDestinatarioSingolo(eMD_TipoOggetti.Sms)
        Dim vUsaSMS As Object = LinkLicenza.SMS_VerificaUtilizzoSMS
        Dim vMsg As String
        Dim vEsisteNumeroCellulareErrato As Boolean = False

        If vSmsFlusso IsNot Nothing Then
            'verifica che tutte le anagrafiche con sms abbiano il cellulare
            For Each vDestinatario In vSmsFlusso.Destinatari.Validi
                ' ValoreVoceRipulito(True) is the cleaned number; an empty result means the entry
                ' has no usable mobile.
                If vDestinatario.LinkRecapito.ValoreVoceRipulito(True) = "" Then
                    vMsg = "Il flusso contiene destinatari con numero di cellulare mancante!"
                    MSMsgBox(vMsg, , MsgBoxStyle.Exclamation)
                    Return False
                ElseIf Not vDestinatario.LinkRecapito.IsNumeroCellulareCorretto(False) OrElse vUsaSMS And Not vDestinatario.LinkAnagrafica.UtilizzaSMS Then
                    vEsisteNumeroCellulareErrato = True
                End If
            Next
        End If

        ' Duplicates are checked before the user is asked about invalid numbers, so a duplicate
        ' always stops the send, whatever the answer would have been.
        If Not VerificaCellulariDoppi() Then
            Return False
        End If

        If vEsisteNumeroCellulareErrato Then
            vMsg = "Il flusso contiene destinatari con numero di cellulare errato"
            If vUsaSMS Then
                vMsg = vMsg & " o che non hanno dato il consenso all'invio di SMS"
            End If
            vMsg = vMsg & ": si desidera proseguire ugualmente?"
            If MSMsgBox(vMsg, , MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Gate run before a send. It checks that the service exists and may run on this workstation,
    ''' that the password is valid, that no send code exists, that all files are present, that the
    ''' archive folder is usable, and that the administrator has valid tax data. It then fills
    ''' Multicerta contacts and finishes with VerificaPrimaDiInvio.
    ''' </summary>
    Function PossibileInviare(pUsaMessaggio As Boolean) As Boolean
        Dim vServ As CGestoreServizi_Principale = Me.LinkLicenza.GetServizio()
        ' Without a service for the licence the method returns False without a message.
        If vServ Is Nothing Then
            Return False
        End If


        'Verifica che la licenza possa effettivamente essere usata da questa postazione
        If Not MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(True, vServ.LinkTipo.Valore) Then
            'Tanto il messaggio lo da di già il metodo precedente...
            Return False
        End If

        'controlla se la password è valida
        LinkLicenza.Ricarica(TipoCaricamentoFigli.Immediato)

        ' The password is checked against the freshly reloaded licence.
        If Not Me.LinkLicenza.VerificaPassword() Then
            Return False
        End If

        ' A non-empty code means the service already accepted this flow, so sending again is
        ' refused.
        If SendCode <> "" Then
            If pUsaMessaggio Then
                MSMsgBox("Il flusso è già stato inviato al server " & LinkLicenza.LinkFornitoreServizio.DescrizioneBreve & " con codice """ & SendCode & """, impossibile inviarlo nuovamente",, MsgBoxStyle.Exclamation)
            End If
            Return False
        End If
        If Not VerificaPresenzaFileSuDisco(pUsaMessaggio) Then
            Return False
        End If
        If Not Me.LinkLicenza.VerificaCartellaArchivio(pUsaMessaggio) Then
            Return False
        End If
        If Not AssignedAndSet(Me.LinkLicenza.LinkAmministratore.LinkAnagrafica) Then
            MSMsgBox("L'amministratore collegato a questa licenza di postalizzazione non è più associato ad un'anagrafica valida", , MsgBoxStyle.Exclamation)
            Return False
        End If

        ' At least one of VAT number and tax code is required, and each one present must pass its
        ' own validator.
        If Me.LinkLicenza.LinkAmministratore.LinkAnagrafica.PartitaIva = "" AndAlso Me.LinkLicenza.LinkAmministratore.LinkAnagrafica.CodiceFiscale = "" Then
            MSMsgBox("Per poter procedere con l'invio del flusso è necessario indicare P.IVA o Codice Fiscale di " & Me.LinkLicenza.LinkAmministratore.LinkAnagrafica.RagioneSociale, , MsgBoxStyle.Exclamation)
            Return False
        End If

        If Me.LinkLicenza.LinkAmministratore.LinkAnagrafica.CodiceFiscale <> "" AndAlso Not ValidazioneCodiceFiscale(Me.LinkLicenza.LinkAmministratore.LinkAnagrafica.CodiceFiscale) Then
            MSMsgBox("Codice fiscale di " & Me.LinkLicenza.LinkAmministratore.LinkAnagrafica.RagioneSociale & " errato, impossibile spedire il flusso", , MsgBoxStyle.Exclamation)
            Return False
        End If

        If Me.LinkLicenza.LinkAmministratore.LinkAnagrafica.PartitaIva <> "" AndAlso Not ValidazionePartitaIVA(Me.LinkLicenza.LinkAmministratore.LinkAnagrafica.PartitaIva) Then
            MSMsgBox("Partita IVA di " & Me.LinkLicenza.LinkAmministratore.LinkAnagrafica.RagioneSociale & " errata, impossibile spedire il flusso", , MsgBoxStyle.Exclamation)
            Return False
        End If
        ' For Multicerta, each email or post entry without a stored contact gets one. Types are
        ' compared by catalogue Valore.
        If IsMulticerta Then
            Dim catEmail As CCatalogo = MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Email)
            Dim catPosta As CCatalogo = MainPostalizzazione.GetCatalogoTipoInvio(eMD_TipoInvio.Posta)
            For Each vDest As CMultidialogo_Destinatario In Me.GetDestinatari
                If vDest.GetRecapitoMulticerta() = "" Then
                    If vDest.LinkTipoInvio.Valore = catEmail.Valore OrElse vDest.LinkTipoInvio.Valore = catPosta.Valore Then
                        Dim vRecapito As CRecapito
                        vRecapito = RECAPITO_GetPrimoMulticerta(vDest.LinkAnagrafica.GetRecapitiPerTipo("email"))
                        If Not AssignedAndSet(vRecapito) Then
                            ' Fallback order: the first contact that RECAPITO_GetPrimoMulticerta
                            ' picks among the person's emails, then an email matching UsaPEC, then
                            ' any email when PEC was asked. The cleaned value and its certified
                            ' flag are stored and later become part of the grouping key in
                            ' GetAnagraficheInviareA.
                            vRecapito = vDest.LinkAnagrafica.GetRecapito("email", , , UsaPEC, True)
                        End If
                        If Not AssignedAndSet(vRecapito) Then
                            If UsaPEC Then
                                vRecapito = vDest.LinkAnagrafica.GetRecapito("email", , , False, True)
                            End If
                        End If
                        If AssignedAndSet(vRecapito) Then
                            vDest.SetRecapitoMulticerta(vRecapito.ValoreVoceRipulito(False))
                            vDest.SetRecapitoMulticertaIsCertificato(vRecapito.Certificato)
                        End If
                    End If
                End If
            Next
        End If
        Return VerificaPrimaDiInvio()
    End Function

    ''' <summary>
    ''' Checks postal addresses of post recipients first, then email contacts. Each set of problems
    ''' shows its list and asks whether to continue, with No as the default.
    ''' </summary>
    Function VerificaTuttiGliIndirizzi(pUsaPEC As Boolean) As Boolean
        Dim vLogErrori As New List(Of CMessaggio)
        Dim vMsg As String

        ' Only people with post entries are checked for postal addresses.
        If Not ANAGRAFICHE_VerificaIndirizziPostali(GetAnagrafiche(eMD_TipoInvio.Posta), vLogErrori) Then
            Call (New frmMessaggio).Carica(eTipoFrmMessaggio.Info, vLogErrori, "Verifica indirizzi", , "Riepilogo indirizzi errati", "Dettagli")
            vMsg = "Il flusso presenta errori negli indirizzi postali, si desidera proseguire ugualmente?" & vbCrLf & vbCrLf
            vMsg &= "Attenzione" & vbCrLf
            vMsg &= "Rispondendo ""SI"" il flusso verrà inviato ma potrebbe essere scartato successivamente a seguito di verifiche da parte del fornitore del servizio!"
            If MSMsgBox(vMsg, , MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then
                Return False
            End If
        End If

        ' Email and Multicerta findings are merged into one log so the user sees and confirms them
        ' together.
        Dim vCollLogInvio = New List(Of CMessaggio)
        Dim vColl As List(Of CMessaggio) = VerificaIndirizziDestinatariEmail(GetDestinatari(Nothing, eMD_TipoInvio.Email, eMD_TipoOggetti.NonDefinito, ""), pUsaPEC)
        LOG_CopiaInAltroLog(vColl, vCollLogInvio, False)
        If IsMulticerta() Then
            vColl = VerificaRecapitiMulticertaEmail(GetDestinatari())
            LOG_CopiaInAltroLog(vColl, vCollLogInvio, False)
        End If
        If vCollLogInvio.Count > 0 Then
            Call (New frmMessaggio).Carica(eTipoFrmMessaggio.Info, vCollLogInvio, "RIEPILOGO", "Indirizzi e-mail con anomalie", "Dettagli del messaggio", "Dettagli")
            vMsg = "Nel flusso ci sono indirizzi email non corretti"
            If UsaPEC Then
                vMsg = vMsg & ", non indicati come ""PEC"""
            End If
            If IsMulticerta() Then
                vMsg = vMsg & " o destinatari senza recapito Multinvio+"
            End If
            vMsg = vMsg & ", si desidera procedere ugualmente?" & vbCrLf & vbCrLf
            vMsg = vMsg & "Attenzione" & vbCrLf
            vMsg = vMsg & "Rispondendo ""SI"" il flusso verrà inviato ma alcuni messaggi email potrebbero non essere inviati correttamente ed il flusso potrebbe essere scartato successivamente a seguito di verifiche da parte del fornitore del servizio!"
            If MSMsgBox(vMsg, , MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then
                Return False
            End If
        End If
        ' Shown whenever Multicerta is set, even when no problems were found: this type of send
        ' only creates a draft that must be confirmed on the portal.
        If IsMulticerta() Then
            vMsg = "NOTA" & vbCrLf & vbCrLf
            vMsg = vMsg & "Avendo impostato l'uso di Multinvio+ verrà creata una BOZZA: per procedere con l'invio vero e proprio sarà necessario confermare l'operazione"
            vMsg = vMsg & " dalla schermata sul portale Mulidialogo che verrà aperta alla fine del caricamento del flusso sui loro server."
            MSMsgBox(vMsg, , MsgBoxStyle.Information)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Applies only when the licence's provider is the MD catalogue entry. The SMS group may not
    ''' hold the same cleaned number twice. The first occurrence is accepted, and each later one is
    ''' listed under its person's name.
    ''' </summary>
    Private Function VerificaCellulariDoppi() As Boolean
        If Me.LinkLicenza.LinkFornitoreServizio Is MainPostalizzazione.GetCatalogoFornitoreServizioMD Then
            Dim vMessaggi As New List(Of CMessaggio)
            Dim vMsg As CMessaggio

            Dim vOggettoDiInvio = GetOggettoDestinatarioSingolo(eMD_TipoOggetti.Sms)
            Dim vCellulariPresenti As New List(Of String)
            If vOggettoDiInvio IsNot Nothing Then
                Dim vDest As CMultidialogo_Destinatario

                'verifica che non ci siano numeri di cellulare ripetuti
                For Each vDest In vOggettoDiInvio.Destinatari.Validi
                    ' Numbers are compared after ValoreVoceRipulito(True), so two spellings that
                    ' clean to the same text count as duplicates.
                    If vCellulariPresenti.Contains(vDest.LinkRecapito.ValoreVoceRipulito(True)) Then
                        vMsg = New CMessaggio(My.Resources.Lvw_Warning16, "", "", "", False)
                        vMsg.Testo = "N. cellulare " & vDest.LinkRecapito.ValoreVoce & " (" & vDest.LinkAnagrafica.RagioneSociale & ") già assegnato ad un altro nominativo..."
                        vMessaggi.Add(vMsg)
                    Else
                        vCellulariPresenti.Add(vDest.LinkRecapito.ValoreVoceRipulito(True))
                    End If
                Next
                If vMessaggi.Count > 0 Then
                    MSMsgBox("Non è possibile inserire nell'invio due destinatari con lo stesso numero di cellulare, premere ""OK"" per visualizzare i numeri di cellulare duplicati", , MsgBoxStyle.Exclamation)
                    Call (New frmMessaggio).Carica(eTipoFrmMessaggio.Info, vMessaggi, "Verifica n. cellulare", , "Riepilogo duplicati", "Dettagli")
                    Return False
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Flattens the flow into one row per group, recipient and document, limited to recipients of
    ''' the given type when a type is passed. Example: a group with 2 recipients and 3 documents
    ''' gives 6 rows.
    ''' </summary>
    Function GetVirtualOggettiDestinatari(pTipoInvio As CCatalogo) As CPerCollection
        Dim vColl As New CPerCollection(GetType(CMD_Destinatario))
        Dim vOg As CMultidialogo_OggettiDestinatari
        Dim vAnag As CMultidialogo_Destinatario
        Dim vDoc As CMultidialogo_Oggetto

        For Each vOg In Me.OggettiDestinatari.Validi
            For Each vAnag In vOg.Destinatari.Validi
                ' Types are compared by catalogue Id. Without a type, every valid recipient is
                ' included.
                If Not Assigned(pTipoInvio) OrElse pTipoInvio.Id = vAnag.LinkTipoInvio.Id Then
                    For Each vDoc In vOg.Oggetti.Validi
                        Dim vVirtual As CMD_Destinatario
                        vVirtual = vColl.AggiungiNuovo()
                        vVirtual.LinkOggettiDestinatari = vOg
                        vVirtual.LinkDestinatario = vAnag
                        vVirtual.LinkDocumento = vDoc
                    Next
                End If
            Next
        Next

        ' Rows are sorted by their computed Calc_Ordinamento field before being returned.
        Dim vSort As New CPerElementItemComparer("Calc_Ordinamento")
        vColl.Sort(vSort)

        Return vColl
    End Function

    ''' <summary>
    ''' Validates one file, splits it per tagged person and adds each resulting group that has both
    ''' documents and recipients to the flow. Returns the split groups, or Nothing when validation
    ''' failed or no tagged person was found, which AggiungiDocumenti treats as needing manual
    ''' assignment.
    ''' </summary>
    Function AggiungiDocumento(pPercorso As String, pAnnullaSeNessunDestinatario As Boolean, pPermettidocumentiPersonali As Boolean, Optional pDestinatariDocumenti As CMultidialogo_OggettiDestinatari = Nothing) As CPerCollection
        Dim vCollDestinatariDocRestituiti As CPerCollection
        Dim vLog As CMessaggio
        Dim vTesto As String
        Dim vPath As String = PERCORSO_TogliCartellaCondivisa(pPercorso)

        ' The file path is passed unchanged, while vPath (without the shared-folder prefix) is
        ' used only as the log group.
        If VerificaDocumento(pPercorso, pPermettidocumentiPersonali, pDestinatariDocumenti) Then
            vCollDestinatariDocRestituiti = Me.GetDestinatariDocumentiDaFile(pPercorso, pDestinatariDocumenti)
            If Assigned(vCollDestinatariDocRestituiti) AndAlso vCollDestinatariDocRestituiti.Count > 0 Then
                Dim vDoc As CMultidialogo_OggettiDestinatari
                For Each vDoc In vCollDestinatariDocRestituiti
                    ' Both branches below add the group to the flow. The flag decides only whether
                    ' a success line naming the first recipient and the channel is logged.
                    If vDoc.Oggetti.Count > 0 AndAlso vDoc.Destinatari.Count > 0 Then
                        If pAnnullaSeNessunDestinatario Then
                            Me.OggettiDestinatari.AggiungiNuovo(vDoc)
                            Dim vDest As CMultidialogo_Destinatario
                            vDest = vDoc.Destinatari(0)
                            If AssignedAndSet(vDest.LinkAnagrafica) Then
                                vTesto = "Assegnato correttamente a " & vDest.LinkAnagrafica.RagioneSociale
                                Dim vTipoInvio As eMD_TipoInvio = MainPostalizzazione.GetEnumTipoInvio(vDest.LinkTipoInvio)
                                If vTipoInvio = eMD_TipoInvio.Email Then
                                    vTesto = vTesto & " (invio EMAIL)"
                                    vLog = New CMessaggio(My.Resources.Email2_16, vTesto)
                                ElseIf vTipoInvio = eMD_TipoInvio.Posta Then
                                    vTesto = vTesto & " (invio POSTA)"
                                    vLog = New CMessaggio(My.Resources.PostaTradizionale16, vTesto)
                                Else
#If DEBUG Then
                                    If MainController.IsDebugging Then
                                        Debugger.Break()
                                    End If
#End If
                                    vLog = New CMessaggio(My.Resources.Lvw_Ok16, vTesto)
                                End If
                            Else
                                vLog = New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile assegnare il documento al destinatario")
                            End If
                            vLog.Gruppo = vPath
                            Me.Log.Add(vLog)
                        Else
#If DEBUG Then
                            If MainController.IsDebugging Then
                                Debugger.Break()
                            End If
#End If
                            Me.OggettiDestinatari.AggiungiNuovo(vDoc)
                        End If
                    Else
#If DEBUG Then
                        If MainController.IsDebugging Then
                            Debugger.Break()
                        End If
#End If

                    End If
                Next
            ElseIf Not pAnnullaSeNessunDestinatario Then
                ' Failure messages are written only when the caller will not defer the file
                ' itself, that is when the flag is False.
                vTesto = "Impossibile selezionare automaticamente i destinatari"
                vLog = New CMessaggio(My.Resources.Lvw_Warning16, vTesto)
                vLog.Gruppo = vPath
                Me.Log.Add(vLog)
            End If
        Else
            If Not pAnnullaSeNessunDestinatario Then
                vTesto = "Impossibile selezionare automaticamente i destinatari"
                vLog = New CMessaggio(My.Resources.Lvw_Warning16, vTesto)
                vLog.Gruppo = vPath
                Me.Log.Add(vLog)
            End If
        End If

        Return vCollDestinatariDocRestituiti
    End Function

    ''' <summary>
    ''' An empty path passes. Otherwise the file must be a non-empty PDF. Unless multi-person
    ''' documents are allowed or pCAFGeCo is set, a file tagged for people must not introduce people
    ''' absent from the flow. Finally the path must not already be in the flow. Each refusal is
    ''' logged under the file's path.
    ''' </summary>
    Function VerificaDocumento(pPercorso As String, pPermettiDocumentiMultipersonali As Boolean, ByRef pDestinatariDocumenti As CMultidialogo_OggettiDestinatari, Optional pCAFGeCo As Boolean = False) As Boolean
        Dim vMsg As CMessaggio
        Dim vColl As CPerCollection
        Dim vColl2 As CPerCollection
        Dim vAn As CAnagrafica
        Dim vAn1 As CAnagrafica
        Dim vAn2 As CAnagrafica
        Dim vPresente As Boolean
        Dim vOk As Boolean
        Dim vMsgTesto As String
        Dim vPercorso As String

        ' An empty path is accepted with no checks; GetOggettoDestinatarioSingolo adds such an
        ' empty-path document to a new email-text group.
        If pPercorso = "" Then Return True
        vPercorso = PERCORSO_TogliCartellaCondivisa(pPercorso)
        ' The extension is tested before existence, so a missing non-PDF file is reported as the
        ' wrong type.
        If My.Computer.FileSystem.GetFileInfo(pPercorso).Extension.ToLower <> ".pdf" Then
            vMsg = New CMessaggio(My.Resources.Lvw_Errore16, "E' possibile inviare solamente file di tipo PDF.")
            vMsg.Gruppo = vPercorso
            Me.Log.Add(vMsg)
            Return False
        End If

        If Not FILE_EsisteNonVuoto(pPercorso) Then
            vMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Il file non esiste / è vuoto")
            vMsg.Gruppo = vPercorso
            Me.Log.Add(vMsg)
            Return False
        End If

        ' The tag check runs only when multi-person documents are not allowed.
        If Not pPermettiDocumentiMultipersonali Then
            vColl = Nothing
            ' IsFilePersonale fills vColl with the people tagged in the file and returns True only
            ' when it found at least one.
            If Not pCAFGeCo AndAlso IsFilePersonale(pPercorso, vColl) Then
                vColl2 = Me.GetAnagrafiche
                vOk = True
                ' vOk stays True only when every person tagged in the file is already a recipient
                ' of the flow, compared by Id.
                For Each vAn1 In vColl
                    vPresente = False
                    For Each vAn2 In vColl2
                        If vAn1.Id = vAn2.Id Then
                            vPresente = True
                            Exit For
                        End If
                    Next
                    If Not vPresente Then
                        vOk = False
                        Exit For
                    End If
                Next
                ' File and flow each name exactly one person, and the file is refused if the two
                ' Ids differ.
                If vOk AndAlso vColl.Count = 1 AndAlso Me.GetAnagrafiche.Count = 1 Then
                    vAn1 = vColl(0)
                    vAn2 = GetAnagrafiche()(0)
                    If vAn1.Id <> vAn2.Id Then
                        vMsgTesto = "Impossibile aggiungere in questo flusso documenti collegati a " & vAn1.RagioneSociale
                        vMsg = New CMessaggio(My.Resources.Lvw_Warning16, vMsgTesto)
                        vMsg.Gruppo = vPercorso
                        Me.Log.Add(vMsg)
                        Return False
                    Else
                        'CI SIAMO: IL DOCUMENTO è COLLEGATO A QUESTA ANAGRAFICA E LO CONSIDERIAMO OK
                    End If
                ElseIf Not vOk OrElse pDestinatariDocumenti IsNot Nothing Then
                    ' New people, or a file aimed at a specific group, are refused. The message
                    ' tells the user whether this flow accepts other recipients at all.
                    If Not PermettiAltriDestinatari() Then
                        vMsgTesto = "Il file contiene uno (o più) nuovi destinatari ma"
                        vMsgTesto = vMsgTesto & " questo tipo di comunicazione può far riferimento solo ai nominativi selezionati automaticamente in precedenza"
                    Else
                        vMsgTesto = "Il file contiene uno (o più) nuovi destinatari: è necessario includerlo nella spedizione utilizzando"
                        vMsgTesto = vMsgTesto & " il comando ""Aggiungi documenti"" presente nella schermata del flusso"
                    End If
                    vMsg = New CMessaggio(My.Resources.Lvw_Warning16, vMsgTesto)
                    vMsg.Gruppo = vPercorso
                    Me.Log.Add(vMsg)
                    Return False

                End If
            End If
        End If

        ' Rejects a path already held by any valid group, whatever the owner.
        If Not Assigned(EsisteDocumento(pPercorso)) Then
            Return True
        Else
            vMsgTesto = "Un file con questo nome è già incluso nel flusso."
            vMsg = New CMessaggio(My.Resources.Lvw_Warning16, vMsgTesto)
            vMsg.Gruppo = vPercorso
            Me.Log.Add(vMsg)
        End If

        Return False

    End Function

    ''' <summary>
    ''' Checks only the documents GetAllegati returns with no filters. Stops at the first missing
    ''' file, with an optional message.
    ''' </summary>
    Function VerificaPresenzaFileSuDisco(pUsaMessaggio As Boolean) As Boolean
        Dim vColl As CPerCollection = GetAllegati()
        Dim vDocumento As CMultidialogo_Oggetto

        For Each vDocumento In vColl
            If Not vDocumento.EsisteAncoraSuDisco() Then
                If pUsaMessaggio Then
                    MSMsgBox("Il flusso contiene documenti che non sono più presenti sul disco, operazione annullata!",, MsgBoxStyle.Exclamation)
                End If
                Return False
            End If
        Next

        Return True
    End Function


    ''' <summary>
    ''' Rebuilds the archive folder from scratch. It deletes the folder with all its content,
    ''' recreates it and copies each attachment to its GetPercorsoDaSpedire path. Any IO exception
    ''' is shown and returns False, which can leave a partly filled folder.
    ''' </summary>
    Function ArchiviaFilePerInvio() As Boolean
        Dim vCartellaFile As String = GetCartellaFilePerInvio()

        Try
            ' Deleting first guarantees that a file found at its target path can only come from
            ' this same run.
            If My.Computer.FileSystem.DirectoryExists(vCartellaFile) Then
                My.Computer.FileSystem.DeleteDirectory(vCartellaFile, FileIO.DeleteDirectoryOption.DeleteAllContents)
            End If

            My.Computer.FileSystem.CreateDirectory(vCartellaFile)

            Dim vColl As CPerCollection = Me.GetAllegati()
            Dim vDocumento As CMultidialogo_Oggetto
            For Each vDocumento In vColl
                ' The target already existing means two documents of this flow share a send name,
                ' which would overwrite one with the other, so the send stops.
                If My.Computer.FileSystem.FileExists(vDocumento.GetPercorsoDaSpedire) Then
                    MSMsgBox("Il file con nome """ & vDocumento.GetSoloNomeFile & """ risulta presente più volte all'interno del flusso, impossibile procedre con la spedizione", , MsgBoxStyle.Exclamation)
                    Return False
                End If
                ' My.Computer.FileSystem.CopyFile with a UIOption copies a directory under Mono's VB runtime: the module's own CopyFile.
                FileIO.FileSystem.CopyFile(vDocumento.Percorso, vDocumento.GetPercorsoDaSpedire, FileIO.UIOption.AllDialogs)
            Next

            Return True
        Catch ex As Exception
            ' The exception is shown as a critical message box and converted to False, so callers
            ' only see the result.
            MSMsgBox(ex.Message, , MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fixed label for documents whose file is missing.
    ''' </summary>
    Function GetTestoFileNonEsistente() As String
        Return "** il file non esiste ** "
    End Function

    ''' <summary>
    ''' Groups valid recipient entries by person and exact destination, filtered by type and object
    ''' kind. Each resulting record collects every matching entry in its Destinatari. A type with no
    ''' catalogue disables the type filter, and pCercaIn equal to 0 disables the kind filter.
    ''' </summary>
    Function GetAnagraficheInviareA(pTipoInvio As eMD_TipoInvio, Optional pCercaIn As eMD_TipoOggetti = eMD_TipoOggetti.NonDefinito) As CPerCollection
        Dim vDestinatario As CMultidialogo_Destinatario
        Dim vDest As CMultidialogo_OggettiDestinatari
        Dim vCatTipoInvio As CCatalogo = MainPostalizzazione.GetCatalogoTipoInvio(pTipoInvio)
        Dim vDatiAnagraficaInviareA As CMD_AnagraficaInviareA = Nothing
        Dim vColl As New CPerCollection(GetType(CMD_AnagraficaInviareA))
        Dim vChiave As String
        Dim vDettagliQuery As New Dictionary(Of String, CMD_AnagraficaInviareA)
        For Each vDest In Me.OggettiDestinatari.Validi
            For Each vDestinatario In vDest.Destinatari.Validi
                If Not AssignedAndSet(vCatTipoInvio) OrElse vDestinatario.LinkTipoInvio.Id = vCatTipoInvio.Id Then
                    If pCercaIn = 0 OrElse vDestinatario.LinkOggettiDestinatari.TipoOggetti = pCercaIn Then
                        ' The key joins with "_" the Ids of person, address, contact, postage
                        ' class and vector, then the Multicerta contact. Example: person 12,
                        ' address 5, contact 7, postage 3, vector 2 and no Multicerta contact give
                        ' 12_5_7_3_2_.
                        vChiave = vDestinatario.LinkAnagrafica.Id
                        vChiave = vChiave & "_" & vDestinatario.LinkIndirizzo.Id
                        vChiave = vChiave & "_" & vDestinatario.LinkRecapito.Id
                        vChiave = vChiave & "_" & vDestinatario.LinkDeliveryTypePosta.Id
                        vChiave = vChiave & "_" & vDestinatario.LinkVector.Id
                        vChiave = vChiave & "_" & vDestinatario.GetRecapitoMulticerta()
                        vDatiAnagraficaInviareA = Nothing
                        ' The dictionary makes each lookup direct, and the collection keeps the
                        ' records in the order their keys first appeared.
                        vDettagliQuery.TryGetValue(vChiave, vDatiAnagraficaInviareA)
                        If vDatiAnagraficaInviareA Is Nothing Then
                            vDatiAnagraficaInviareA = New CMD_AnagraficaInviareA()
                            vDatiAnagraficaInviareA.LinkAnagrafica = vDestinatario.LinkAnagrafica
                            vDatiAnagraficaInviareA.LinkRecapito = vDestinatario.LinkRecapito
                            vDatiAnagraficaInviareA.LinkIndirizzo = vDestinatario.LinkIndirizzo
                            vDatiAnagraficaInviareA.LinkDeliveryTypePosta = vDestinatario.LinkDeliveryTypePosta
                            vDatiAnagraficaInviareA.LinkVector = vDestinatario.LinkVector
                            vDatiAnagraficaInviareA.RecapitoMulticerta = vDestinatario.GetRecapitoMulticerta()
                            vDatiAnagraficaInviareA.RecapitoMulticerta_IsCertificato = vDestinatario.GetRecapitoMulticertaIsCertificato()
                            vDettagliQuery.Add(vChiave, vDatiAnagraficaInviareA)
                            vColl.AggiungiNuovo(vDatiAnagraficaInviareA)
                        End If
                        vDatiAnagraficaInviareA.Destinatari.AggiungiNuovo(vDestinatario)
                    End If
                End If

            Next
        Next

        Return vColl
    End Function

#Region "Lettura lista anagrafiche"
    ''' <summary>
    ''' Distinct people with at least one valid entry of the given type, deduplicated by Id. A type
    ''' with no catalogue includes every entry.
    ''' </summary>
    Function GetAnagrafiche(pTipoInvio As eMD_TipoInvio) As CPerCollection
        Dim vDestinatario As CMultidialogo_Destinatario
        Dim vDest As CMultidialogo_OggettiDestinatari
        Dim vCatTipoInvio As CCatalogo = MainPostalizzazione.GetCatalogoTipoInvio(pTipoInvio)
        Dim vColl As New CPerCollection(True, Me, MainDB)
        vColl.CaricaElementi(GetType(CAnagrafica))

        For Each vDest In Me.OggettiDestinatari.Validi
            For Each vDestinatario In vDest.Destinatari.Validi
                If Not AssignedAndSet(vCatTipoInvio) OrElse vDestinatario.LinkTipoInvio.Id = vCatTipoInvio.Id Then
                    ' TrovaConId keeps a person with entries in several groups to a single record.
                    If Not Assigned(vColl.TrovaConId(vDestinatario.LinkAnagrafica.Id)) Then
                        vColl.AggiungiNuovo(vDestinatario.LinkAnagrafica)
                    End If
                End If
            Next
        Next

        Return vColl
    End Function

    ''' <summary>
    ''' Returns the first SMS recipient whose cleaned, lower-cased number occurs inside the
    ''' lower-cased input. An input with extra characters around the number therefore still matches.
    ''' </summary>
    Function GetAnagraficaInInvioSMS(pCellulare As String) As CAnagrafica
        Dim vDestinatario As CMultidialogo_Destinatario
        Dim vOggettoDestinatario As CMultidialogo_OggettiDestinatari = Me.GetOggettoDestinatarioSingolo(eMD_TipoOggetti.Sms)
        Dim vDestinatarioCell As String
        Dim vCellDaCercare As String = pCellulare.ToLower

        If vOggettoDestinatario IsNot Nothing Then
            For Each vDestinatario In vOggettoDestinatario.Destinatari.Validi
                vDestinatarioCell = vDestinatario.LinkRecapito.ValoreVoceRipulito(False).ToLower
                ' IndexOf looks for a substring, not an exact match, so the first recipient in
                ' group order whose number fits wins.
                If vCellDaCercare.IndexOf(vDestinatarioCell) <> -1 Then
                    Return vDestinatario.LinkAnagrafica
                End If
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Collects the distinct people whose email entry matches the given address case-insensitively,
    ''' after cleaning.
    ''' </summary>
    Function GetAnagraficaInInvioEmail(pEmail As String, pRagioneSociale As String) As CAnagrafica
        Dim vDestinatario As CMultidialogo_Destinatario
        Dim vOggettoDestinatario As CPerCollection = Me.GetDestinatari(Nothing, eMD_TipoInvio.Email, eMD_TipoOggetti.NonDefinito, "")
        Dim vDestinatarioEmail As String
        Dim vColl As New CPerCollection(True, Me, MainDB)
        vColl.CaricaElementi(GetType(CAnagrafica))
        Dim vAn As CAnagrafica
        For Each vDestinatario In vOggettoDestinatario
            vDestinatarioEmail = vDestinatario.LinkRecapito.ValoreVoceRipulito(True).ToLower
            If pEmail.ToLower = vDestinatarioEmail Then
                If Not Assigned(vColl.TrovaConId(vDestinatario.LinkAnagrafica.Id)) Then
                    vColl.AggiungiNuovo(vDestinatario.LinkAnagrafica)
                End If
            End If
        Next

        ' A single match is returned directly. Several matches are narrowed by company name,
        ' case-insensitively, and no match returns Nothing.
        If vColl.Count = 1 Then
            Return DirectCast(vColl(0), CAnagrafica)
        End If

        For Each vAn In vColl
            If vAn.RagioneSociale.ToLower = pRagioneSociale.ToLower Then
                Return vAn
            End If
        Next

        Return Nothing
    End Function
#End Region

#Region "Lettura lista documenti"
    ''' <summary>
    ''' Every valid entry of every valid group. A person appears once per entry, so entries in
    ''' several groups repeat that person.
    ''' </summary>
    Function GetDestinatari() As CPerCollection
        Dim vDestinatario As CMultidialogo_Destinatario
        Dim vDocumento As CMultidialogo_OggettiDestinatari
        Dim vColl As New CPerCollection(True, Me, MainDB)
        vColl.CaricaElementi(GetType(CMultidialogo_Destinatario))

        For Each vDocumento In Me.OggettiDestinatari.Validi
            For Each vDestinatario In vDocumento.Destinatari.Validi
                vColl.AggiungiNuovo(vDestinatario)
            Next
        Next

        Return vColl
    End Function
    ''' <summary>
    ''' Same as the parameterless overload, limited to one person by Id; no person returns every
    ''' entry.
    ''' </summary>
    Function GetDestinatari(pAnagrafica As CAnagrafica) As CPerCollection
        Dim vDestinatario As CMultidialogo_Destinatario
        Dim vDocumento As CMultidialogo_OggettiDestinatari
        Dim vColl As New CPerCollection(True, Me, MainDB)
        vColl.CaricaElementi(GetType(CMultidialogo_Destinatario))

        For Each vDocumento In Me.OggettiDestinatari.Validi
            For Each vDestinatario In vDocumento.Destinatari.Validi
                If Not AssignedAndSet(pAnagrafica) OrElse vDestinatario.LinkAnagrafica.Id = pAnagrafica.Id Then
                    vColl.AggiungiNuovo(vDestinatario)
                End If
            Next
        Next

        Return vColl
    End Function

    ''' <summary>
    ''' Filtering is delegated to each group's own GetDestinatari, and the results are concatenated.
    ''' </summary>
    Function GetDestinatari(pAnagrafica As CAnagrafica, pTipoInvio As eMD_TipoInvio, pCercaIn As eMD_TipoOggetti, pInviareA As String, Optional ByRef pDestinatarioDaIgnorare As CMultidialogo_Destinatario = Nothing, Optional ByRef pOggettiDestinatari As CPerCollection = Nothing) As CPerCollection
        Dim vOggettoDestinatario As CMultidialogo_OggettiDestinatari
        Dim vColl2 As New CPerCollection(GetType(CMultidialogo_Destinatario))
        Dim vColl As CPerCollection = pOggettiDestinatari

        ' When the caller passes groups (as RimuoviAnagrafica does), only those are searched;
        ' otherwise the flow's groups are.
        If vColl Is Nothing Then vColl = OggettiDestinatari
        For Each vOggettoDestinatario In vColl
            vColl2.AggiungiSottoCollezione(vOggettoDestinatario.GetDestinatari(pAnagrafica, pTipoInvio, pCercaIn, pDestinatarioDaIgnorare, pInviareA))
        Next
        Return vColl2
    End Function

    ''' <summary>
    ''' Valid documents of attachment groups whose entries match person, type and destination. A
    ''' group without a matching entry contributes nothing.
    ''' </summary>
    Function GetAllegati(Optional pAnagrafica As CAnagrafica = Nothing, Optional pTipoInvio As CCatalogo = Nothing, Optional pInviareA As String = "") As CPerCollection
        Dim vOggettoDestinatario As CMultidialogo_OggettiDestinatari
        Dim vColl As New CPerCollection(GetType(CMultidialogo_Oggetto))

        For Each vOggettoDestinatario In OggettiDestinatari.Validi
            If vOggettoDestinatario.TipoOggetti = eMD_TipoOggetti.Allegati Then
                If Assigned(vOggettoDestinatario.EsisteDestinatario(pAnagrafica, pTipoInvio, pInviareA)) Then
                    vColl.AggiungiSottoCollezione(vOggettoDestinatario.Oggetti.Validi)
                End If
            End If
        Next

        Return vColl
    End Function
    ''' <summary>
    ''' Objects of SMS groups. With no person given, every SMS group contributes; otherwise only
    ''' groups with an entry for that person.
    ''' </summary>
    Function GetTesti(pAnagrafica As CAnagrafica, Optional pTipoInvio As CCatalogo = Nothing) As CPerCollection
        Dim vOggettoDestinatario As CMultidialogo_OggettiDestinatari
        Dim vColl As New CPerCollection(True, Me, MainDB)
        vColl.CaricaElementi(GetType(CMultidialogo_Oggetto))

        For Each vOggettoDestinatario In OggettiDestinatari.Validi
            If vOggettoDestinatario.TipoOggetti = eMD_TipoOggetti.Sms Then
                If Not Assigned(pAnagrafica) OrElse Assigned(vOggettoDestinatario.EsisteDestinatario(pAnagrafica, pTipoInvio)) Then
                    vColl.AggiungiSottoCollezione(vOggettoDestinatario.Oggetti)
                End If
            End If
        Next

        Return vColl
    End Function

    Function GetOggettoDestinatarioSingolo(pTipoInvio As eMD_TipoOggetti, Optional pCreaSeMancante As Boolean = False) As CMultidialogo_OggettiDestinatari
        'Verifica l'esistenza di un oggetto destinatari. 
        'Al momento viene gestita la casistica relativa ai testi da mandare come email o come SMS, in cui esiste un solo gestore
        'Per gli allegati i limiti della struttura non vengono raggiunti e si continua a far cercare effettivamente al singolo acquisitore
        Dim vOggetto As CMultidialogo_OggettiDestinatari = Nothing
        ' Only SMS and email-text groups are treated as unique within a flow, and the first valid
        ' one of the kind is returned.
        If pTipoInvio = eMD_TipoOggetti.Sms Or pTipoInvio = eMD_TipoOggetti.TestoEmail Then

            For Each vOggetto In OggettiDestinatari.Validi
                If vOggetto.TipoOggetti = pTipoInvio Then
                    Return vOggetto
                End If
            Next

            ' A new group gets a placeholder: an empty text for SMS or an empty-path document for
            ' email text. AggiungiTestoSMS relies on this placeholder when it reads Oggetti(0).
            If pCreaSeMancante Then
                If pTipoInvio = eMD_TipoOggetti.Sms Then
                    vOggetto = OggettiDestinatari.AggiungiNuovo
                    vOggetto.TipoOggetti = eMD_TipoOggetti.Sms
                    vOggetto.AggiungiTesto("")
                ElseIf pTipoInvio = eMD_TipoOggetti.TestoEmail Then
                    vOggetto = OggettiDestinatari.AggiungiNuovo
                    vOggetto.TipoOggetti = eMD_TipoOggetti.TestoEmail
                    vOggetto.AggiungiDocumento("", False, False)
                End If
                Return vOggetto
            Else
                Return Nothing
            End If
        Else
#If DEBUG Then
            If MainController.IsDebugging Then
                Debugger.Break()
            End If
#End If
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Valid groups of one object kind, as a new collection built with False as its first argument.
    ''' </summary>
    Function GetOggettiDestinatari(pTipoInvio As eMD_TipoOggetti) As CPerCollection
        Dim vDocumento As CMultidialogo_OggettiDestinatari
        Dim vColl As New CPerCollection(False, Me, MainDB)
        vColl.CaricaElementi(GetType(CMultidialogo_OggettiDestinatari))

        For Each vDocumento In Me.OggettiDestinatari.Validi
            If vDocumento.TipoOggetti = pTipoInvio Then
                vColl.AggiungiNuovo(vDocumento)
            End If
        Next

        Return vColl
    End Function

    ''' <summary>
    ''' Uses the send path of each document. With pIncludiPercorsoCompleto the full path is kept;
    ''' otherwise only the file name.
    ''' </summary>
    Function GetListOfFileName(pIncludiPercorsoCompleto As Boolean, pDocumenti As CPerCollection) As List(Of String)
        Dim vDocumento As CMultidialogo_Oggetto
        Dim vRisultato As New List(Of String)

        vRisultato = New List(Of String)
        For Each vDocumento In pDocumenti
            If pIncludiPercorsoCompleto Then
                vRisultato.Add(vDocumento.GetPercorsoDaSpedire)
            Else
                vRisultato.Add(My.Computer.FileSystem.GetName(vDocumento.GetPercorsoDaSpedire))
            End If
        Next

        Return vRisultato
    End Function

    ''' <summary>
    ''' Produces the same list as GetListOfFileName, from the send path of each document.
    ''' </summary>
    Function GetListOfFileNameDaSpedire(pIncludiPercorsoCompleto As Boolean, pDocumenti As CPerCollection) As List(Of String)
        Dim vDocumento As CMultidialogo_Oggetto
        Dim vRisultato As New List(Of String)

        vRisultato = New List(Of String)
        For Each vDocumento In pDocumenti
            If pIncludiPercorsoCompleto Then
                vRisultato.Add(vDocumento.GetPercorsoDaSpedire)
            Else
                vRisultato.Add(My.Computer.FileSystem.GetName(vDocumento.GetPercorsoDaSpedire))
            End If
        Next

        Return vRisultato
    End Function


    ''' <summary>
    ''' Reads the file's personal tags and returns the tagged people through the ByRef collection.
    ''' Returns True only when at least one personal document was found. Unlike
    ''' GetDestinatariDocumentiDaFile, it never calls SalvaFile.
    ''' </summary>
    Function IsFilePersonale(pPercorso As String, ByRef pAnagraficheRestituite As CPerCollection) As Boolean
        Dim vPdf As New CPdfService
        Dim vAnagraficheDaCercare As New List(Of Integer)
        Dim vDocumentoPdfPersonale As CPdfServiceDocument

        pAnagraficheRestituite = New CPerCollection(True, Me, MainDB)
        pAnagraficheRestituite.CaricaElementi(GetType(CAnagrafica))

        ' The PDF service's output folder is the file's own folder, the same choice as in
        ' GetDestinatariDocumentiDaFile.
        vPdf.OutputDirectory = My.Computer.FileSystem.GetParentPath(pPercorso)

        ' When the split fails, the method returns False and the returned collection stays empty.
        If vPdf.SplitListaDiFilesDalTag(pPercorso, True) Then
            For Each vDocumentoPdfPersonale In vPdf.Risultato_DocumentiPersonali
                pAnagraficheRestituite.AggiungiNuovo(vDocumentoPdfPersonale.Anagrafica)
            Next
            Return vPdf.Risultato_DocumentiPersonali.Count > 0
        Else
            Return False
        End If



    End Function

    ''' <summary>
    ''' Splits a tagged PDF into one file per person and builds groups from them. Each person
    ''' becomes an entry, with the file created for them, in a new attachment group, or in the
    ''' passed group when one is given. Returns Nothing when the file is untagged, has no personal
    ''' parts or saving fails; each case is logged under the path.
    ''' </summary>
    Function GetDestinatariDocumentiDaFile(pPercorso As String, Optional ByRef pDestinatariDocumenti As CMultidialogo_OggettiDestinatari = Nothing, Optional pSpezzaFile As Boolean = False) As CPerCollection
        Dim vPath As String = My.Computer.FileSystem.GetParentPath(pPercorso)
        Dim vPdf As New CPdfService()
        Dim vNuovoOggetto As CMultidialogo_OggettiDestinatari
        Dim vDocumentoPdfPersonale As CPdfServiceDocument
        Dim vLog As CMessaggio
        Dim vColl As CPerCollection = Nothing
        vPdf.OutputDirectory = vPath
        ' The service's own messages are copied into Log on both outcomes, so split problems reach
        ' the user's summary.
        If vPdf.SplitListaDiFilesDalTag(pPercorso, True) Then
            LOG_CopiaInAltroLog(vPdf.Log, Me.Log, True)
            If vPdf.Risultato_DocumentiPersonali.Count > 0 Then
                'Crea i nuovi file

                If vPdf.SalvaFile(pPercorso, True) Then
                    'Carica un oggetto destinatario per ogni file
                    For Each vDocumentoPdfPersonale In vPdf.Risultato_DocumentiPersonali
                        ' The collection is created only for the first personal document, which is
                        ' why an empty split returns Nothing rather than an empty collection.
                        If Not Assigned(vColl) Then
                            vColl = New CPerCollection(True, Me, MainDB)
                            vColl.CaricaElementi(GetType(CMultidialogo_OggettiDestinatari))
                        End If

                        If Not Assigned(pDestinatariDocumenti) Then
                            vNuovoOggetto = New CMultidialogo_OggettiDestinatari
                            vNuovoOggetto.LinkFlusso = Me
                            vNuovoOggetto.TipoOggetti = eMD_TipoOggetti.Allegati
                        Else
                            vNuovoOggetto = pDestinatariDocumenti
                        End If

                        'Assegna la nuova anagrafica se trovata
                        vNuovoOggetto.AggiungiDestinatario(vDocumentoPdfPersonale.Anagrafica, vNuovoOggetto.LinkFlusso.GetDatiTipoInvioDaFlusso(vDocumentoPdfPersonale.Anagrafica, Nothing, eMD_TipoOggetti.NonDefinito, MainPostalizzazione.GetEnumTipoInvio(LinkTipoSpecifico)), "")
                        ' True is passed to AggiungiDocumento for each generated per-person file.
                        vNuovoOggetto.AggiungiDocumento(vDocumentoPdfPersonale.NomeFileCreato, True)
                        vColl.AggiungiNuovo(vNuovoOggetto)
                    Next

                Else
                    vLog = New CMessaggio(My.Resources.Lvw_Errore16, "Errore durante la creazione dei file personali...")
                    vLog.Gruppo = pPercorso
                    Me.Log.Add(vLog)
                End If
            Else
                vLog = New CMessaggio(My.Resources.Lvw_Info16, "E' necessario indicare manualmente i destinatari per questo documento...")
                vLog.Gruppo = pPercorso
                Me.Log.Add(vLog)
            End If
        Else
            LOG_CopiaInAltroLog(vPdf.Log, Me.Log, True)
            vLog = New CMessaggio(My.Resources.Lvw_Warning16, "Il documento potrà essere spedito ugualmente a tutti i destinatari indicati manualmente in seguito.")
            vLog.Gruppo = pPercorso
            Me.Log.Add(vLog)
            vLog = New CMessaggio(My.Resources.Lvw_Warning16, "N.B. Annullare l'invio se il documento doveva essere ""spezzato"" tra più destinatari")
            vLog.Gruppo = pPercorso
            Me.Log.Add(vLog)
        End If

        Return vColl

    End Function

    ''' <summary>
    ''' Looks up a path across all valid groups and returns the first matching document, or Nothing.
    ''' </summary>
    Function EsisteDocumento(pPercorso As String) As CMultidialogo_Oggetto
        Dim vOggettoDestinatario As CMultidialogo_OggettiDestinatari
        Dim vDocumento As CMultidialogo_Oggetto

        For Each vOggettoDestinatario In OggettiDestinatari.Validi
            vDocumento = vOggettoDestinatario.EsisteDocumento(pPercorso)
            If Assigned(vDocumento) Then Return vDocumento
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Same flattening as the filtered overload, but it fills LinkTesto instead of LinkDocumento,
    ''' has no type filter and leaves the rows unsorted.
    ''' </summary>
    Function GetVirtualOggettiDestinatari() As CPerCollection
        Dim vDestinatario As CMultidialogo_Destinatario
        Dim vDest As CMultidialogo_OggettiDestinatari
        Dim vDoc As CMultidialogo_Oggetto
        Dim vColl As New CPerCollection(True, Nothing, MainDB)
        vColl.CaricaElementi(GetType(CMD_Destinatario))

        For Each vDest In Me.OggettiDestinatari.Validi
            For Each vDestinatario In vDest.Destinatari.Validi
                For Each vDoc In vDest.Oggetti.Validi
                    Dim vDati As CMD_Destinatario
                    vDati = vColl.AggiungiNuovo()
                    vDati.LinkOggettiDestinatari = vDest
                    vDati.LinkDestinatario = vDestinatario
                    vDati.LinkTesto = vDoc
                Next
            Next
        Next

        Return vColl
    End Function
#End Region

    ''' <summary>
    ''' Declares both detail collections, each joined on Id_Multidialogo_Flusso equal to this flow's
    ''' Id, under the names OggettiDestinatari and BPP.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(vSender As Object)
        Dim vDettagli As CPerCollDetails = CType(vSender, CPerCollDetails)
        Dim vJoins As CPerListaJoins

        MyBase.DoLoadDetails(vSender)

        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Multidialogo_Flusso", getCampo("Id")))
        vDettagli.AggiungiDettagli(, , GetType(CMultidialogo_OggettiDestinatari), vJoins, "OggettiDestinatari")

        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Multidialogo_Flusso", getCampo("Id")))
        vDettagli.AggiungiDettagli(, , GetType(CMultidialogo_BPP), vJoins, "BPP")
    End Sub

    ''' <summary>
    ''' Sets the text on the first object of the SMS group.
    ''' </summary>
    Sub AggiungiTestoSMS(pTesto As String)

        Dim vTesto As CMultidialogo_Oggetto

        ' Creation is requested, so a missing group comes with its empty text object, and
        ' Oggetti(0) is that object.
        vTesto = GetOggettoDestinatarioSingolo(eMD_TipoOggetti.Sms, True).Oggetti(0)
        vTesto.Testo = pTesto
    End Sub

    ''' <summary>
    ''' Accepts every text and leaves the group unchanged.
    ''' </summary>
    Function VerificaTestoSMS(pTesto As String, ByRef pDestinatariTesti As CMultidialogo_OggettiDestinatari) As Boolean

        Return True
    End Function

    ''' <summary>
    ''' Distinct people across all valid entries of every type, deduplicated by Id.
    ''' </summary>
    Function GetAnagrafiche() As CPerCollection
        Dim vDestinatario As CMultidialogo_Destinatario
        Dim vDest As CMultidialogo_OggettiDestinatari
        Dim vColl As New CPerCollection(True, Me, MainDB)
        vColl.CaricaElementi(GetType(CAnagrafica))

        For Each vDest In Me.OggettiDestinatari.Validi
            For Each vDestinatario In vDest.Destinatari.Validi

                If Not Assigned(vColl.TrovaConId(vDestinatario.LinkAnagrafica.Id)) Then
                    vColl.AggiungiNuovo(vDestinatario.LinkAnagrafica)
                End If

            Next
        Next

        Return vColl
    End Function

    ''' <summary>
    ''' Objects of every valid group that has an entry for the given person.
    ''' </summary>
    Function GetTestiAnagrafica(pAnagrafica As CAnagrafica) As CPerCollection
        Dim vDestinatario As CMultidialogo_OggettiDestinatari
        Dim vColl As New CPerCollection(True, Me, MainDB)
        vColl.CaricaElementi(GetType(CMultidialogo_Oggetto))

        For Each vDestinatario In Me.OggettiDestinatari.Validi
            If Assigned(vDestinatario.EsisteDestinatario(pAnagrafica)) Then
                vColl.AggiungiSottoCollezione(vDestinatario.Oggetti)
            End If
        Next

        Return vColl
    End Function


    ''' <summary>
    ''' Valid objects deduplicated by their Testo value, so objects with equal text collapse into
    ''' the first one found.
    ''' </summary>
    Function GetTesti() As CPerCollection
        Dim vDestinatario As CMultidialogo_OggettiDestinatari
        Dim vTesto As CMultidialogo_Oggetto
        Dim vColl As New CPerCollection(True, Me, MainDB)
        vColl.CaricaElementi(GetType(CMultidialogo_Oggetto))

        For Each vDestinatario In Me.OggettiDestinatari.Validi
            For Each vTesto In vDestinatario.Oggetti.Validi
                ' The lookup is by field value, not by object, which is what merges distinct
                ' objects with the same text.
                If Not Assigned(vColl.TrovaIlPrimoDalValoreDelCampo("Testo", vTesto.Testo)) Then
                    vColl.AggiungiNuovo(vTesto)
                End If
            Next
        Next

        Return vColl
    End Function

    ''' <summary>
    ''' Returns the first object, in group order, whose group reports the given text.
    ''' </summary>
    Function EsisteTesto(pTesto As String) As CMultidialogo_Oggetto
        Dim vOggettoDestinatario As CMultidialogo_OggettiDestinatari
        Dim vTesto As CMultidialogo_Oggetto

        For Each vOggettoDestinatario In OggettiDestinatari.Validi
            vTesto = vOggettoDestinatario.EsisteTesto(pTesto)
            If Assigned(vTesto) Then Return vTesto
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Sums the SMS parts each recipient of the SMS group needs. This loop reads Destinatari, not
    ''' its Validi view.
    ''' </summary>
    Function GetNumeroSMSDaInviare() As Integer
        Dim vRisultato As Integer
        Dim vDestinatarioFlussi As CMultidialogo_OggettiDestinatari
        Dim vDestinatario As CMultidialogo_Destinatario
        Dim vTestoCompleto As String

        vRisultato = 0
        vDestinatarioFlussi = Me.GetOggettoDestinatarioSingolo(eMD_TipoOggetti.Sms)
        For Each vDestinatario In vDestinatarioFlussi.Destinatari
            ' Recipients with keywords are counted on their personalised text and the rest on the
            ' flow's SMS text. Example: a base text needing 1 part and one personalised text
            ' needing 2 give 3.
            If vDestinatario.KeyWords <> "" Then
                vTestoCompleto = KeyWords_GetTestoCompleto(MainPostalizzazione.GetEnumTipoInvio(vDestinatario.LinkTipoInvio), vDestinatario.KeyWords, False)
            Else
                vTestoCompleto = Me.TestoSMS
            End If

            vRisultato = vRisultato + MainPostalizzazione.GetNumeroSmsNecessari(vTestoCompleto)
        Next


        Return vRisultato
    End Function

    ''' <summary>
    ''' Short description followed by the type's description. It reads LinkTipoSpecifico directly,
    ''' so a type must be set.
    ''' </summary>
    Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Return Me.CreaDescrizioneBreve() & " - " & LinkTipoSpecifico.Descrizione
    End Function

    ''' <summary>
    ''' Condominium code and exercise name when an exercise is linked, otherwise the studio's name.
    ''' </summary>
    Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If AssignedAndSet(LinkEsercizio) Then
            Return LinkEsercizio.LinkCondominio.Codice & " - " & LinkEsercizio.Nome
        Else
            Return MainInstaller.AnagraficaStudio.RagioneSociale
        End If
    End Function

    ''' <summary>
    ''' Apre nel browser la schermata relativa alla visualizzazione della bozza relativa al flusso
    ''' </summary>
    ''' <param name="pGruppoLog"></param>
    ''' <param name="pLog"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Async Function MD_ApriBozza(Optional pGruppoLog As String = "Visualizza bozza", Optional pLog As List(Of CMessaggio) = Nothing) As Task(Of Boolean)

        ' Without a draft code or a sending account the draft cannot be addressed. The error goes
        ' to pLog only when a log is passed.
        If Me.SendCode = "" Then
            Dim vMsg As CMessaggio
            vMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Codice identificativo bozza non assegnato", pGruppoLog)
            If pLog IsNot Nothing Then
                LOG_AggiungiMessaggio(pLog, vMsg)
            End If
            Return False
        End If

        ' The account becomes the owner parameter of the browser link built below.
        If Me.GetAccountInvio = "" Then
            Dim vMsg As CMessaggio
            vMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Account di invio non assegnato", pGruppoLog)
            If pLog IsNot Nothing Then
                LOG_AggiungiMessaggio(pLog, vMsg)
            End If
            Return False
        End If

        ' The token comes from the licence; an empty token leaves the method returning False.
        Dim vTS As String = Await LinkLicenza.MD_GetServiceToken("Lettura service-token", pLog)
        If vTS <> "" Then
            ' The base address is the one for the MD provider, on the test server when the licence
            ' asks for it. Draft code and account are appended as query values, and the result of
            ' opening the link is returned.
            Dim vURL As String = MainPostalizzazione.GetURL_Base(MainPostalizzazione.GetCatalogoFornitoreServizioMD(), True, True, Me.LinkLicenza.ServerTest)
            vURL = vURL & "/senderui/?ts=" & vTS & "&draft=" & Me.SendCode & "&owner=" & Me.GetAccountInvio
            Return Web_OpenURL(vURL, pLog, pGruppoLog)
        End If

        Return False
    End Function
    ''' <summary>
    ''' Legge lo stato della bozza e, se questa è stata convertita in un invio, ne assegna il codice al flusso.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Async Function MD_AggiornaSendCodeDaBozza(pGruppoLog As String, pLog As List(Of CMessaggio)) As Task(Of Boolean)
        Dim vUrl As String
        Dim vAccount As String
        Dim vMsg As CMessaggio
        Dim vRes As HttpResponseMessage

        'recupera informazioni su bozza
        vAccount = Me.GetAccountInvio()

        ' Reads users/{account}/queue-drafts/{SendCode} on the licence's host; while the flow is a
        ' draft, SendCode holds the draft id.
        vUrl = Me.LinkLicenza.GetMultidialogoHost & "/users/" & vAccount & "/queue-drafts/" & Me.SendCode
        Dim vAggiornamentoEffettuato As Boolean = False
        ' The request goes through MainPostalizzazione.SendRequest, which takes the licence and
        ' the log; a Nothing response is handled in the final Else.
        vRes = Await MainPostalizzazione.SendRequest(Me.LinkLicenza, vUrl, Nothing, "Get", pGruppoLog, , pLog)

        If vRes IsNot Nothing AndAlso vRes.Content IsNot Nothing Then
            Dim vBozzaStr As String = Await vRes.Content.ReadAsStringAsync

            ' Only a reply whose status reads OK is deserialized; any other status is reported as
            ' a missing draft.
            If GetResponseStatus(vBozzaStr).Equals("OK") Then
                Dim vBozzaObj As MD_Draft_Response = JsonConvert.DeserializeObject(vBozzaStr, GetType(MD_Draft_Response))

                ' The ?. chain gives Nothing when any part is missing, and in VB, Nothing <> "" is
                ' False for strings, so an incomplete reply counts as not yet converted.
                If vBozzaObj?.data?.attributes?.generatedQueueUuid <> "" Then
                    Dim vDescrizione As String = ""
                    Me.SendCode = vBozzaObj.data.attributes.generatedQueueUuid
                    Me.SetBozzaMD(False)

                    ' CalcolaRiferimento returns the flow's reference through its ByRef parameter,
                    ' and that reference labels the log messages.
                    Me.CalcolaRiferimento(vDescrizione)

                    ' The record is saved only when it changed. If the state is unchanged, nothing
                    ' is logged and the method returns False.
                    If Me.State <> PerState.psNoModificato Then
                        If Me.Persisti(True, True) = SqlRisultato.OK Then
                            vMsg = New CMessaggio(My.Resources.Lvw_Ok16, "La bozza """ & vDescrizione & """ è stata convertita in un invio vero e proprio", pGruppoLog)
                            pLog.Add(vMsg)
                            vAggiornamentoEffettuato = True
                        Else
                            vMsg = New CMessaggio(My.Resources.Lvw_WarningRed16, vDescrizione, pGruppoLog)
                            pLog.Add(vMsg)
                        End If
                    End If
                End If
            Else

                ' Both messages carry the flow as Oggetto, so the log can lead back to it; the
                ' second one lists date, description and code.
                vMsg = New CMessaggio(My.Resources.Lvw_WarningRed16, "Bozza non trovata", pGruppoLog)
                vMsg.Oggetto = Me
                pLog.Add(vMsg)
                vMsg = New CMessaggio(Nothing, " -  " & FormattaData(Me.DataCreazione, eTipoFormatoData.eTFD_Italiano) & " - " & Me.Descrizione & " - " & Me.SendCode, pGruppoLog)
                vMsg.Oggetto = Me
                pLog.Add(vMsg)
            End If
        Else
            ' Without a response or content, the raw response is written to the log under "Lettura
            ' dati bozza".
            MainPostalizzazione.MD_ScriviRispostaInLog(pGruppoLog, "Lettura dati bozza", vRes, Nothing, Nothing, pLog)
        End If

        Return vAggiornamentoEffettuato
    End Function

    ''' <summary>
    ''' Reads the same draft endpoint as MD_AggiornaSendCodeDaBozza and deserializes the reply as
    ''' MD_PhoneNumbers.
    ''' </summary>
    Async Function MD_GetGeneratedQueueUUID(pGruppoLog As String, Optional pLog As List(Of CMessaggio) = Nothing) As Task(Of String)
        Dim vRes As HttpResponseMessage
        Dim vUrl As String = Me.LinkLicenza.GetMultidialogoHost & "/users/" & Me.GetAccountInvio() & "/queue-drafts"
        vUrl = vUrl & "/" & Me.SendCode
        vRes = Await MainPostalizzazione.SendRequest(Me.LinkLicenza, vUrl, Nothing, "Get", pGruppoLog, , pLog)
        Dim vRispostaConversione As String = ""
        If vRes IsNot Nothing AndAlso vRes.Content IsNot Nothing Then
            Dim vRispostaStr As String = Await vRes.Content.ReadAsStringAsync
            Dim vRispostaObj As MD_PhoneNumbers = JsonConvert.DeserializeObject(Of MD_PhoneNumbers)(vRispostaStr)
            ' A status other than ok, compared case-insensitively, sends the raw reply to
            ' MD_ScriviErroriInLog; a missing response is logged through MD_ScriviRispostaInLog
            ' instead.
            If vRispostaObj IsNot Nothing AndAlso vRispostaObj.status.ToLower = "ok" Then

            Else
                MainPostalizzazione.MD_ScriviErroriInLog(pGruppoLog, pGruppoLog, vRispostaStr, Nothing, Nothing, pLog, "")
            End If
        Else
            MainPostalizzazione.MD_ScriviRispostaInLog(pGruppoLog, "GetGeneratedQueueUUID", vRes, Nothing, Nothing, pLog)
        End If
        Return vRispostaConversione
    End Function

End Class
