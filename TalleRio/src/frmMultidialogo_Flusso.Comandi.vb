' Event handlers for the form that edits a multi-channel mailing flow (email, postal mail, SMS)
' held in mFlusso, whose recipient groups (OggettiDestinatari) pair objects (documents or texts)
' with destinatari. Most handlers read the current list row through GetDettaglio, or the active
' panel through mPannelloAttivo, and then call methods on mFlusso or its groups. Any handler that
' changes the recipients or the documents calls RefreshLvw afterwards so the lists show the new
' state. Summaries and import logs are collected as CMessaggio lists and shown in frmMessaggio.
' Two buttons work on batches of PDF files whose names carry a tax code before the first dash: one
' attaches each file to the matching anagrafica's recipient group, and the other renames the files
' by swapping the two parts of the name.
Partial Public Class frmMultidialogo_Flusso
    Inherits System.Windows.Forms.Form

    Friend WithEvents txtDescrizione As MSControls.MSTextBox
    Friend WithEvents dlgOpen As System.Windows.Forms.OpenFileDialog
    Friend WithEvents chkPEC As MSControls.MsCheckBox
    Friend WithEvents txtOggettoEmail As MSControls.MSTextBox
    Friend WithEvents cmdIncollaOggettoDaDescrizione As MSControls.MSButton

    ''' <summary>
    ''' Removes the selected row's anagrafica and address from every group that sends to it on the
    ''' channel of the active panel, after the user confirms. Panels that are not email, postal or
    ''' SMS flow panels hit Case Else and leave without asking anything.
    ''' </summary>
    Private Sub mnuRimuoviDestinatarioDaInvioSpecifico_Click(sender As Object, e As EventArgs)
        Dim mDettaglio As CMD_Destinatario = GetDettaglio()
        If Assigned(mDettaglio) Then
            Dim mDestinatariInvio As CPerCollection
            Dim mDestinatario As CMultidialogo_Destinatario
            Dim mOggettoRimuovere As String

            Select Case mPannelloAttivo
                Case ePannello.FlussoEmail
                    ' The lookup is narrowed by anagrafica, channel, Destinatari groups and the
                    ' exact address (GetInviareA), so several group entries can match and all of
                    ' them get removed.
                    mDestinatariInvio = mFlusso.GetDestinatari(mDettaglio.LinkDestinatario.LinkAnagrafica, eMD_TipoInvio.Email, eMD_TipoOggetti.Destinatari, mDettaglio.LinkDestinatario.GetInviareA)
                    mOggettoRimuovere = "email"

                Case ePannello.FlussoPosta
                    mDestinatariInvio = mFlusso.GetDestinatari(mDettaglio.LinkDestinatario.LinkAnagrafica, eMD_TipoInvio.Posta, eMD_TipoOggetti.Destinatari, mDettaglio.LinkDestinatario.GetInviareA)
                    mOggettoRimuovere = "posta"

                Case ePannello.FlussoSMS
                    mDestinatariInvio = mFlusso.GetDestinatari(mDettaglio.LinkDestinatario.LinkAnagrafica, eMD_TipoInvio.Sms, eMD_TipoOggetti.Destinatari, mDettaglio.LinkDestinatario.GetInviareA)
                    mOggettoRimuovere = "sms"

                Case Else
                    Exit Sub
            End Select


            Dim mDomanda As String = "Si desidera rimuovere "
            mDomanda &= mDettaglio.LinkDestinatario.LinkAnagrafica.RagioneSociale
            mDomanda &= " (" & mDettaglio.LinkDestinatario.GetInviareA & ")"
            mDomanda &= " dai destinatari dell'invio tramite " & mOggettoRimuovere & "?"
            If MSMsgBox(mDomanda, , vbYesNo Or vbQuestion) = vbYes Then
                For Each mDestinatario In mDestinatariInvio
                    ' Each match is removed through the flusso linked to its own group, so it is
                    ' taken out of the group it actually belongs to.
                    mDestinatario.LinkOggettiDestinatari.LinkFlusso.RimuoviDestinatario(mDestinatario, mDestinatario.LinkOggettiDestinatari)
                Next
                RefreshLvw()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds a plain-text summary of the whole flow for frmMessaggio. Each group gets a heading
    ''' line with its type name and flags for cancellation or missing valid data, followed by
    ''' indented lines for its objects and then for its recipients.
    ''' </summary>
    Private Sub cmdDatiValidi_Click(sender As Object, e As EventArgs)
        Dim mList As New List(Of CMessaggio)
        Dim O As CMessaggio
        Dim D As CMultidialogo_Destinatario
        Dim OD As CMultidialogo_Oggetto
        Dim ODs As CMultidialogo_OggettiDestinatari
        Dim mTesto As String

        For Each ODs In mFlusso.OggettiDestinatari
            mTesto = vbCrLf & "" & Enum_GetNomeItem(GetType(eMD_TipoOggetti), ODs.TipoOggetti, False, , True)
            If Not ODs.Valido Then mTesto &= " - IN ANNULLAMENTO"
            If Not ODs.ContieneDatiValidi Then mTesto &= " - NON CONTIENE DATI VALIDI"
            mTesto &= vbCrLf
            O = New CMessaggio(, mTesto)
            Call mList.Add(O)
            For Each OD In ODs.Oggetti
                mTesto = "  "
                If Not OD.Valido Then mTesto &= " - IN ANNULLAMENTO"
                ' An object is described by its file path if it has one, otherwise by its text;
                ' when both are empty it is reported as an object still to be completed.
                If OD.Percorso <> "" Then
                    mTesto &= " " & OD.Percorso
                Else
                    If OD.Testo <> "" Then
                        mTesto &= " Testo: " & OD.Testo
                    Else
                        mTesto &= " oggetto da completare"
                    End If
                End If
                mTesto &= vbCrLf
                O = New CMessaggio(, mTesto)
                Call mList.Add(O)
            Next
            For Each D In ODs.Destinatari
                mTesto = "  "
                If Not D.Valido Then mTesto &= " - IN ANNULLAMENTO"
                mTesto &= " - " & Enum_GetNomeItem(GetType(eMD_TipoInvio), MainPostalizzazione.GetEnumTipoInvio(D.LinkTipoInvio), False, , True)
                mTesto &= " - " & D.LinkAnagrafica.RagioneSociale
                ' The contact value is added only when the recipient has a recapito linked, so
                ' postal recipients without one show just the channel and the name.
                If AssignedAndSet(D.LinkRecapito) Then mTesto &= " - " & D.LinkRecapito.ValoreVoceRipulito
                O = New CMessaggio(, mTesto)
                Call mList.Add(O)
            Next
        Next

        ' The window opens whenever at least one group exists, because every group adds a heading
        ' entry even when it is empty.
        If mList.Count > 0 Then
            Dim F As New frmMessaggio
            F.Carica(eTipoFrmMessaggio.eTFM_Information, mList, "RIEPILOGO", , "Dettagli del messaggio", "Dettagli")
        End If


    End Sub

    ''' <summary>
    ''' Redraws the email list so that it shows whether PEC addresses are in use.
    ''' </summary>
    Private Sub chkPEC_CheckedChanged(sender As Object, e As EventArgs)
        RefreshLvwEmail()
    End Sub

    Private Sub mnuMostraDocumento_Click(sender As Object, e As EventArgs)
        Dim mDettaglio As CMD_Destinatario = GetDettaglio()
        If mDettaglio.LinkDocumento.Percorso <> "" Then
            If My.Computer.FileSystem.FileExists(mDettaglio.LinkDocumento.Percorso) Then
                Process.Start(mDettaglio.LinkDocumento.Percorso)
            Else
                MSMsgBox("Il documento non esiste...", , vbExclamation)
            End If
        End If
    End Sub

    Private Sub txtDescrizione_TextChanged(sender As Object, e As EventArgs)
        ' Pasting the description as the email subject only makes sense when there is a
        ' description.
        Me.cmdIncollaOggettoDaDescrizione.Enabled = (txtDescrizione.Text <> "")
    End Sub

    Private Sub cmdIncollaOggettoDaDescrizione_Click(sender As Object, e As EventArgs)
        ' OrElse means the confirmation box appears only when the subject already holds a
        ' different, non-empty text. An empty subject, or one equal to the description, is
        ' overwritten without asking.
        If txtOggettoEmail.Text = "" OrElse txtOggettoEmail.Text = txtDescrizione.Text OrElse MSMsgBox("Si desidera utilizzare la descrizione del flusso come oggetto dell'email?", , vbQuestion Or vbYesNo) = vbYes Then
            txtOggettoEmail.Text = txtDescrizione.Text
        End If
    End Sub

    Private Sub cmdOggettoEmail_Click(sender As Object, e As EventArgs)
        Txt_AssegnaCausaleDaCatalogoTesti(eCausaliCatalogoTesti.eCT_MultidialogoOggetto, txtOggettoEmail, True)
    End Sub

    Private Sub cmdTestoEmail_Click(sender As Object, e As EventArgs)
        ' A read-only text box means the body comes from the flow's email template. It is edited
        ' in the text editor and the returned RTF is turned into plain text. An empty result
        ' leaves the current body untouched.
        If txtTestoEmail.ReadOnly Then
            Dim mTesto As String = RTF_ToText(MainController.ModificaInEditorDiTesto(mFlusso.LinkModelloTestoEmail, "", txtTestoEmail.Text))
            If mTesto <> "" Then txtTestoEmail.Text = mTesto
        Else
            Txt_AssegnaCausaleDaCatalogoTesti(eCausaliCatalogoTesti.eCT_MultidialogoMessaggioEmail, txtTestoEmail, True)
        End If
    End Sub

    Private Sub MsPanel6_Paint(sender As Object, e As PaintEventArgs)

    End Sub

    ''' <summary>
    ''' Shows the last raw API reply kept in mUltimaRispostaAPI, or a notice when no reply has been
    ''' stored yet.
    ''' </summary>
    Private Sub cmdRispostaAPI_Click(sender As Object, e As EventArgs)
        If mUltimaRispostaAPI <> "" Then
            Dim O As CMessaggio
            Dim mList As New List(Of CMessaggio)
            O = New CMessaggio
            O.Testo = mUltimaRispostaAPI
            mList.Add(O)
            Dim F As New frmMessaggio
            F.Carica(eTipoFrmMessaggio.eTFM_Information, mList, "RIEPILOGO", , "Dettagli del messaggio", "Dettagli")
        Else
            MSMsgBox("Nessuna risposta API", , vbInformation)
        End If
    End Sub

    Private Sub cmdInviaFlusso_Click(sender As Object, e As EventArgs)
        Call Invia()
    End Sub

    Private Sub mnuModificaSendcode_Click(sender As Object, e As EventArgs)
        Dim mChiediTesto As New frmChiediTesto
        Dim mRsp As String

        mRsp = mChiediTesto.Mostra("CODICE INVIO", "Modifica codice invio", "Inserire il codice di invio da assegnare a questo flusso", "")
        ' An empty reply leaves the current send code untouched, so the field cannot be cleared
        ' this way.
        If mRsp <> "" Then
            txtSendCode.Text = mRsp
        End If
    End Sub

    ''' <summary>
    ''' Shows the personalised text of each given recipient. Recipients with keywords get a banner
    ''' with their name and channel followed by the full text built from the keywords. Recipients
    ''' without keywords get a log message from the flow instead.
    ''' </summary>
    Public Sub MostraTestiPersonalizzati(ByRef pDestinatari As CPerCollection)
        Dim mList As New List(Of CMessaggio)
        Dim mMessaggio As CMessaggio
        Dim mDestinatario As CMultidialogo_Destinatario
        Dim mTM As String = ""
        Dim mText As String
        Dim mFrase As String
        Dim mNumSms As Integer
        Dim mLenMaxSMS As Integer = 0
        Dim mTipoInvio As eMD_TipoInvio

        For Each mDestinatario In pDestinatari
            If mDestinatario.KeyWords <> "" Then
                mTipoInvio = MainPostalizzazione.GetEnumTipoInvio(mDestinatario.LinkTipoInvio)
                mFrase = mFlusso.KeyWords_GetTestoCompleto(mTipoInvio, mDestinatario.KeyWords)

                ' The banner heading is built from mText after this call.
                mDestinatario.CalcolaRagioneSocialeConTipoInvio(mText)
                If mTipoInvio = eMD_TipoInvio.Sms Then
                    ' For SMS, the banner also gives the text length and the number of SMS it
                    ' needs. mLenMaxSMS keeps the highest count found, despite its name.
                    mNumSms = MainPostalizzazione.GetNumeroSmsNecessari(mFrase)
                    If mNumSms > mLenMaxSMS Then mLenMaxSMS = mNumSms
                    mText &= " (" & mFrase.Length & " caratteri, " & mNumSms & " SMS)"
                End If
                mText = "===================================" & vbCrLf & mText & vbCrLf
                mText &= "===================================" & vbCrLf
                mTM = Txt_ConcatenaStringa(mTM, mText, vbCrLf & vbCrLf & vbCrLf)
                mTM = Txt_ConcatenaStringa(mTM, mFrase, vbCrLf)
            Else
                mList.Add(mFlusso.CreaMessaggioLogKeywordsNonAssegnate(mDestinatario))
            End If
        Next
        If mList.Count > 0 Or mTM <> "" Then
            ' The note appears only when some text needs more than one SMS. For example, if the
            ' counts are 1 and 3, mLenMaxSMS ends at 3 and the note says that 3 SMS are needed.
            If mLenMaxSMS > 1 Then
                mTM = "NOTE INVIO SMS" & vbCrLf & "N.B. Per alcuni destinatari sono necessari " & mLenMaxSMS & " SMS" & vbCrLf & vbCrLf & mTM
            End If
            ' The combined text is always added as the last entry, even when it is empty because
            ' every recipient lacked keywords.
            mMessaggio = New CMessaggio(, mTM)
            mList.Add(mMessaggio)
            Dim F As New frmMessaggio
            F.Carica(eTipoFrmMessaggio.eTFM_Information, mList, "TESTO PERSONALIZZATO", , "Visualizzazione testo personalizzato", "Dettagli")
        End If
    End Sub

    Private Sub mnuMostraTestoPersonalizzato_Click(sender As Object, e As EventArgs)
        ' Wraps the single recipient of the selected row in a collection so the shared display
        ' routine can be reused.
        Dim mDestinatari As New CPerCollection(GetType(CMultidialogo_Destinatario))
        mDestinatari.AggiungiNuovo(GetDettaglio.LinkDestinatario)
        MostraTestiPersonalizzati(mDestinatari)
    End Sub

    Private Sub mnuMostraTestiPersonalizzati_Click(sender As Object, e As EventArgs)
        Dim mDestinatari As New CPerCollection(GetType(CMultidialogo_Destinatario))
        ' Email texts are collected only when the flow has an email template, and only from
        ' TestoEmail groups. SMS texts are collected only with an SMS template, from Sms groups.
        If AssignedAndSet(mFlusso.LinkModelloTestoEmail) Then mDestinatari.AggiungiSottoCollezione(mFlusso.GetDestinatari(Nothing, eMD_TipoInvio.Email, eMD_TipoOggetti.TestoEmail, ""), True)
        If AssignedAndSet(mFlusso.LinkModelloTestoSMS) Then mDestinatari.AggiungiSottoCollezione(mFlusso.GetDestinatari(Nothing, eMD_TipoInvio.Sms, eMD_TipoOggetti.Sms, ""), True)
        ' Sorting on the combined name-and-channel value keeps each recipient's email and SMS
        ' entries next to each other.
        Call mDestinatari.Sort(New CPerElementItemComparer("Calc_RagioneSocialeConTipoInvio"))
        If mDestinatari.Count > 0 Then
            MostraTestiPersonalizzati(mDestinatari)
        End If
    End Sub

    Private Sub cmdEsercizio_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub lblEsercizio_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)

    End Sub

    Private Sub lblEsercizio_TextChanged(sender As Object, e As EventArgs)
        ' The form title includes the fiscal year shown in this label, so it is rebuilt whenever
        ' the label changes.
        AggiornaTitoloForm()
    End Sub

    ''' <summary>
    ''' Linear search of the tax-code associations made during the current import. When nothing
    ''' matches, the function reaches End Function and returns the default structure, whose CF
    ''' compares equal to "" in VB. Callers test for that to detect a miss.
    ''' </summary>
    Private Function GetAssociazioneCF_Anagrafica(pCF As String, ByRef pAssociazioni As List(Of STRUCT_CF_Anagrafica)) As STRUCT_CF_Anagrafica
        For Each mT In pAssociazioni
            If mT.CF = pCF Then
                Return mT
            End If
        Next
    End Function

    ''' <summary>
    ''' Imports PDF files named with a tax code before the first dash and attaches each file to the
    ''' matching anagrafica in the flow. The log is cleared first, so the final summary lists only
    ''' the problems of this import.
    ''' </summary>
    Private Sub cmdAggiungiDocumentiCAFGECO_Click(sender As Object, e As EventArgs)
        dlgOpen.DefaultExt = "pdf"
        dlgOpen.Multiselect = True
        dlgOpen.FileName = ""
        dlgOpen.Filter = "Documenti PDF|*.pdf"
        If dlgOpen.ShowDialog() = Windows.Forms.DialogResult.OK Then
            mFlusso.Log.Clear()
            Dim mProgresso As CProgressoOperazione = Nothing
            ' UBound gives the last index, which is one less than the file count. A progress
            ' window appears only for more than six files: for example, 7 files give mN = 6, and
            ' the progress runs from 1 to 7.
            Dim mN = UBound(dlgOpen.FileNames)
            If mN > 5 Then
                mProgresso = New CProgressoOperazione
                mProgresso.Inizializza(True, 1, mN + 1)
            End If
            Dim mPercorso = dlgOpen.FileNames(0)
            Dim mNfile = 0
            Dim mList As New List(Of STRUCT_CF_Anagrafica)
            For Each mPercorso In dlgOpen.FileNames
                Dim mFile = My.Computer.FileSystem.GetName(mPercorso)
                Dim mCF As String
                mNfile += 1
                If mProgresso IsNot Nothing Then
                    mProgresso.Aggiorna(mNfile, "IMPORTAZIONE FILE CAF GECO", mPercorso)
                End If
                Dim mPos = mFile.IndexOf("-")
                If mPos <> -1 Then
                    mCF = mFile.Substring(0, mPos)
                    Dim mAnag As CPerCollection

                    mAnag = New CPerCollection(GetType(CAnagrafica))
                    ' The tax code is matched case-insensitively, by lowercasing both the column
                    ' and the value.
                    mAnag.ListaCondizioni.AggiungiFiltro("", MainDB.SqlLower & "(CF)", " = ", LCase(MainDB.SqlString(mCF)))
                    mAnag.ListaOrdinamenti.Add("Ragione_Sociale")
                    mAnag.Carica()
                    Dim mA As CAnagrafica = Nothing
                    Dim mAssociazione As STRUCT_CF_Anagrafica
                    ' One match is used directly. With several matches, a choice made earlier in
                    ' this import for the same code is reused; otherwise the user picks one from a
                    ' combo. If the user cancels, the file is logged and skipped.
                    If mAnag.Count = 1 Then
                        mA = mAnag(0)
                    Else
                        If mAnag.Count > 1 Then
                            mAssociazione = GetAssociazioneCF_Anagrafica(mCF, mList)
                            If mAssociazione.CF = "" Then
                                'chiedo quale associare
                                Dim mListCmb As New List(Of CCmbItem)
                                For Each mA In mAnag
                                    Dim mI As New CCmbItem(Txt_ConcatenaStringa(mA.RagioneSociale, mA.Codice, " - "), mA.Id, mA)
                                    mListCmb.Add(mI)
                                Next
                                Dim mfrmC As New frmChiediConCombo
                                Dim mRspCmb As CCmbItem = mfrmC.Mostra("ASSOCIAZIONE CF / P.IVA - NOMINATIVO", "", "Indicare il nominativo da associare a " & mCF.ToUpper, mListCmb, , , , "CAFGECO-" & mCF)
                                If mRspCmb IsNot Nothing Then
                                    mA = mRspCmb.Oggetto
                                Else
                                    mA = Nothing
                                    Dim mMsg As New CMessaggio(My.Resources.Lvw_Warning16, mPercorso, "Fornitori non associati")
                                    mFlusso.Log.Add(mMsg)
                                End If
                            Else
                                'lavoro a mA
                                mA = mAssociazione.LinkAnagrafica
                            End If
                        Else
                            ' With no match, a warning is added only once per tax code, even when
                            ' several files share that code.
                            Dim mMsg As New CMessaggio(My.Resources.Lvw_Warning16, "Necessario fornitore con C.F. uguale a " & mCF.ToUpper, "Fornitori non trovati")
                            If LOG_TrovaElemento(mFlusso.Log, mMsg) Is Nothing Then
                                mFlusso.Log.Add(mMsg)
                            End If
                        End If
                    End If
                    ' The association is cached the first time, so later files with the same code
                    ' skip both the lookup dialog and the combo.
                    If AssignedAndSet(mA) Then
                        mAssociazione = GetAssociazioneCF_Anagrafica(mCF, mList)
                        If mAssociazione.CF = "" Then
                            mAssociazione = New STRUCT_CF_Anagrafica
                            mAssociazione.LinkAnagrafica = mA
                            mAssociazione.CF = mCF
                            mList.Add(mAssociazione)
                        End If
                        'cerco i destinatari relativi a questo cliente
                        Dim mDestinatari = mFlusso.GetDestinatari(mAssociazione.LinkAnagrafica)
                        Dim mLink As CMultidialogo_OggettiDestinatari
                        ' The document joins the group of the anagrafica's first existing
                        ' recipient. Without one, a new Allegati group is created, with the
                        ' anagrafica added as a recipient using the channel data derived from the
                        ' flow's specific send type.
                        If mDestinatari.Count > 0 Then
                            mLink = DirectCast(mDestinatari(0), CMultidialogo_Destinatario).LinkOggettiDestinatari
                        Else
                            mLink = mFlusso.OggettiDestinatari.AggiungiNuovo
                            mLink.TipoOggetti = eMD_TipoOggetti.Allegati
                            mLink.AggiungiDestinatario(mA, mLink.LinkFlusso.GetDatiTipoInvioDaFlusso(mAssociazione.LinkAnagrafica, , eMD_TipoOggetti.Allegati, MainPostalizzazione.GetEnumTipoInvio(mLink.LinkFlusso.LinkTipoSpecifico)))
                        End If
                        mLink.AggiungiDocumento(mPercorso, False)
                    End If
                Else
                    ' Names without a dash carry no tax code and are logged as errors.
                    Dim mMsg As New CMessaggio(My.Resources.Lvw_Errore16, mPercorso, "File non riconosciuti")
                    mFlusso.Log.Add(mMsg)
                End If
            Next
            If mProgresso IsNot Nothing Then mProgresso.Termina()
            If mFlusso.Log.Count > 0 Then
                Dim F As New frmMessaggio
                frmMessaggio.Carica(eTipoFrmMessaggio.eTFM_Warning, mFlusso.Log, "RIEPILOGO", , "Dettaglio selezione documenti", "Dettagli")
            End If
            RefreshLvw()
        End If

    End Sub

    ''' <summary>
    ''' Renames each selected PDF from "code-name.pdf" to "name-code.pdf", with the name part
    ''' lowercased. Files without a dash are left alone.
    ''' </summary>
    Private Sub cmdOrdinaPDFCAFGECO_Click(sender As Object, e As EventArgs)
        dlgOpen.DefaultExt = "pdf"
        dlgOpen.Multiselect = True
        dlgOpen.FileName = ""
        dlgOpen.Filter = "Documenti PDF|*.pdf"
        If dlgOpen.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim mFile As String
            mFlusso.Log.Clear()
            Dim mProgresso As CProgressoOperazione = Nothing
            Dim mN = UBound(dlgOpen.FileNames)
            If mN > 5 Then
                mProgresso = New CProgressoOperazione
                mProgresso.Inizializza(True, 1, mN + 1)
            End If

            Dim N As Integer = 0
            For Each mPercorso In dlgOpen.FileNames
                N += 1
                mFile = My.Computer.FileSystem.GetName(mPercorso)
                If mProgresso IsNot Nothing Then
                    mProgresso.Aggiorna(N, "ORDINAMENTO FILE CAF GECO", mFile)
                End If
                Dim mPos = mFile.IndexOf("-")
                Dim mNewFile As String
                If mPos <> -1 Then
                    ' Example: "ABC-Rossi.pdf" gives mPos = 3 and a dot at 9, so the substring
                    ' starts at 4 with length 5 and yields "rossi". The new name is
                    ' "rossi-ABC.pdf".
                    mNewFile = mFile.Substring(mPos + 1, mFile.IndexOf(".", mPos) - mPos - 1).ToLower & "-" & mFile.Substring(0, mPos) & ".pdf"
                    My.Computer.FileSystem.RenameFile(mPercorso, mNewFile)
                End If
            Next
            If mProgresso IsNot Nothing Then mProgresso.Termina()
        End If

    End Sub

    Private Sub mnuSchedaAnagrafica_Click(sender As Object, e As EventArgs)
        Dim mDettaglio As CMD_Destinatario = GetDettaglio()
        If mDettaglio IsNot Nothing Then
            Dim mAnagrafica = mDettaglio.LinkDestinatario.LinkAnagrafica
            If AssignedAndSet(mAnagrafica) Then
                ' After the anagrafica form closes, the lists are refreshed, because names and
                ' contacts shown in them may have changed.
                Call mAnagrafica.RichiamaModificaModale()
                RefreshLvw()
            End If
        End If

    End Sub

    Private Sub mnuAncheEmail_Click(sender As Object, e As EventArgs)
        AssegnaTipoInvioADocumentiGiàPresenti(eMD_TipoInvio.Email, True)
    End Sub

    Private Sub mnuAnchePosta_Click(sender As Object, e As EventArgs)
        AssegnaTipoInvioADocumentiGiàPresenti(eMD_TipoInvio.Posta, True)
    End Sub


    ''' <summary>
    ''' Sends documents already in the flow to another address on the active panel's channel as
    ''' well. The user first selects the rows, then associates each chosen recipient with an
    ''' alternative address, and the flow then assigns the channel to the existing documents for
    ''' those associations.
    ''' </summary>
    Private Sub mnuInviaAdAltroIndirizzo_Click(sender As Object, e As EventArgs)
        Dim mTipoInvio As eMD_TipoInvio = eMD_TipoInvio.NonDefinito

        If mPannelloAttivo = ePannello.FlussoEmail Then
            mTipoInvio = eMD_TipoInvio.Email
        ElseIf mPannelloAttivo = ePannello.FlussoPosta Then
            mTipoInvio = eMD_TipoInvio.Posta
        ElseIf mPannelloAttivo = ePannello.FlussoSMS Then
            mTipoInvio = eMD_TipoInvio.Sms
        End If
        Dim mAssociatori As CPerCollection = Nothing
        If mTipoInvio <> eMD_TipoInvio.NonDefinito Then
            Dim mDestinatari As CPerCollection
            If mTipoInvio = eMD_TipoInvio.Sms Then
                ' SMS rows use their own selection routine. Email and postal rows go through the
                ' general one, which also receives the list order and, for email, the PEC setting
                ' of the flow.
                mDestinatari = SelezionaDettagliSMS(GetDettagliAttivi(mPannelloAttivo), GetSelezionatiDaSelezionato(GetDettagliAttivi(mPannelloAttivo)))
            Else
                mDestinatari = SelezionaDettagli(GetDettagliAttivi(mPannelloAttivo), GetTipoOrdinamento(mPannelloAttivo), GetSelezionatiDaSelezionato(GetDettagliAttivi(mPannelloAttivo)), mTipoInvio = eMD_TipoInvio.Email, mTipoInvio = eMD_TipoInvio.Email, mFlusso.UsaPEC)
            End If
            If COLL_IsNotEmpty(mDestinatari) Then
                mAssociatori = GetAssociatori(mTipoInvio, GetDestinatariDaDettagli(mDestinatari))
                If COLL_IsNotEmpty(mAssociatori) Then
                    mFlusso.AssegnaTipoInvioADocumentiGiàPresenti(mTipoInvio, True, mAssociatori)
                    RefreshLvw()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the address association for the channel: email addresses (honouring the flow's
    ''' PEC-only search and the PEC checkbox), postal addresses, or mobile numbers. Any other
    ''' channel returns Nothing, which the caller checks with COLL_IsNotEmpty before using the
    ''' result.
    ''' </summary>
    Public Function GetAssociatori(pTipoInvio As eMD_TipoInvio, ByRef pDestinatari As CPerCollection) As CPerCollection
        If pTipoInvio = eMD_TipoInvio.Email Then
            Return RECAPITI_AssociaDestinatariPostalizzazione(Me, "email", pDestinatari, mFlusso.CercaSoloEmailPEC(), , chkPEC.Checked)
        ElseIf pTipoInvio = eMD_TipoInvio.Posta Then
            Return INDIRIZZI_AssociaDestinatariPostalizzazione(Me, eTipoIndirizzo.eTI_Postale, pDestinatari)
        ElseIf pTipoInvio = eMD_TipoInvio.Sms Then
            Return RECAPITI_AssociaDestinatariPostalizzazione(Me, "cell", pDestinatari)
        Else
            Return Nothing
        End If
    End Function
End Class
