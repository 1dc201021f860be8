' Menu handlers on the agenda form that move the deadline of a whole batch of items to one new
' date. Each handler asks for a date and writes it into every item returned by the matching
' GetScadenze lookup. It saves only the items whose state changed, counting successes and logging
' two messages for each failed save. It then puts a summary at the head of the log, reloads the
' list with CaricaLvwElenco, and shows the log only when it has entries. The policy handler does
' that last step itself; the lift handlers and ModificaScadenzaElementoGenerico pass their log and
' count to DopoAggiornamentoDataScadenza.
Imports CKeyDisp.CKeyDisp

Imports TalleRio.CMSGestoreAgenda
Imports MessaggiTrayGeco

Partial Public Class frmAgenda
    Inherits System.Windows.Forms.Form


    Private Sub mnuModificaScadenzaPolizza_Click(sender As Object, e As EventArgs)
        Dim mfrmSel As New frmChiediData
        ' Comparing a Date with Nothing compares it with the default Date value, so a default
        ' result from the prompt skips the whole update.
        Dim mData As DateTime = mfrmSel.Mostra("AGENDA", "Polizza", "Nuova scadenza polizza da assegnare", Nothing, False, False)
        If mData <> Nothing Then
            Dim mPolizza As CPolizza
            Dim mListaMessaggi As New List(Of CMessaggio)
            Dim mMsg As CMessaggio
            Dim mTitolo As String = "Modifica data scadenza polizza"
            Dim mContatore As Integer = 0

            For Each mPolizza In GetScadenzePolizza()
                mPolizza.Scadenza = mData
                ' An item is saved only when its State is no longer psNoModificato after the
                ' assignment; other items are neither counted nor logged.
                If mPolizza.State <> PerState.psNoModificato Then
                    mPolizza.ForzaPersistenza = True
                    ' A failed save adds two messages: the item's long description with the error
                    ' icon, then a fixed error text. Both carry the item in Oggetto so the detail
                    ' form can link back to it; the loop goes on with the next item.
                    If mPolizza.Persisti(True, True, False, Nothing, False, True, True) <> ErrSalvataggio.ERR_SAL_OK Then
                        mMsg = New CMessaggio(My.Resources.Lvw_Errore16, mPolizza.CreaDescrizioneLunga(False), mTitolo, "", False)
                        mMsg.Oggetto = mPolizza
                        mListaMessaggi.Add(mMsg)
                        mMsg = New CMessaggio(Nothing, "Errore nell'aggiornamento della data di scadenza incarico", mTitolo, "", False)
                        mMsg.Oggetto = mPolizza
                        mListaMessaggi.Add(mMsg)
                    Else
                        mContatore += 1
                    End If
                End If
            Next

            ' The summary goes in at index 0 so it comes before any error pair. For example, 3
            ' saves and 1 failure give a log of 5 messages with the summary first.
            If mContatore > 0 Then
                mMsg = New CMessaggio(My.Resources.Lvw_Ok16, "Aggiornamento " & Txt_SingolarePlurale(mContatore, "polizza", "polizze", "", True), "Risultato", "", False)
                mListaMessaggi.Insert(0, mMsg)
            End If

            ' The list is reloaded before the message form opens, so it shows the new dates even
            ' when nothing is logged.
            CaricaLvwElenco(Nothing)

            If mListaMessaggi.Count <> 0 Then
                Dim mfrm As New frmMessaggio
                mfrm.Carica(eTipoFrmMessaggio.Dettaglio, mListaMessaggi, "Polizza", "Aggiornamento data scadenza", "Dettagli del messaggio", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The earth-test entries share the generic routine and differ only in the eTipoAgenda value,
    ''' which also supplies the displayed name.
    ''' </summary>
    Private Sub mnuModificaScadenzaTerra2_Click(sender As Object, e As EventArgs)
        ModificaScadenzaElementoGenerico(eTipoAgenda.eTA_VerificaMessaTerra2)
    End Sub

    Private Sub mnuModificaScadenzaTerra5_Click(sender As Object, e As EventArgs)
        ModificaScadenzaElementoGenerico(eTipoAgenda.eTA_VerificaMessaTerra5)
    End Sub

    ''' <summary>
    ''' Common date prompt under the "AGENDA" context, used by the lift and generic handlers;
    ''' callers store the result in a Date and test it against Nothing.
    ''' </summary>
    Public Function ChiediDataNuovaScadenza(pTitolo As String, pSottotitolo As String)
        Dim mfrmSel As New frmChiediData
        Return mfrmSel.Mostra("AGENDA", pTitolo, pSottotitolo, Nothing, False, False)
    End Function

    ''' <summary>
    ''' Shared closing step for the batch updates. It adds the singular or plural summary only when
    ''' at least one save succeeded, reloads the list, then shows the log if it has any messages.
    ''' Callers must fill pLog in their own order, since the summary is inserted in front of it.
    ''' </summary>
    Public Sub DopoAggiornamentoDataScadenza(pLog As List(Of CMessaggio), pNumeroAggiornamenti As Integer, pTitolo As String, pTestoSingolare As String, pTestoPlurale As String)
        Dim mMsg As CMessaggio
        If pNumeroAggiornamenti > 0 Then
            mMsg = New CMessaggio(My.Resources.Lvw_Ok16, "Aggiornamento " & Txt_SingolarePlurale(pNumeroAggiornamenti, pTestoSingolare, pTestoPlurale, "", True), "Risultato", "", False)
            pLog.Insert(0, mMsg)
        End If
        CaricaLvwElenco(Nothing)
        If pLog.Count <> 0 Then
            Dim mfrm As New frmMessaggio
            mfrm.Carica(eTipoFrmMessaggio.Dettaglio, pLog, pTitolo, "Aggiornamento data scadenza", "Dettagli del messaggio", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
        End If
    End Sub

    Private Sub mnuModificaScadenzaRevisioneAscensore_Click(sender As Object, e As EventArgs)
        Dim mData As Date = ChiediDataNuovaScadenza("Ascensore", "Nuova scadenza revisione da assegnare")
        If mData <> Nothing Then
            Dim mElement As CAscensore
            Dim mListaMessaggi As New List(Of CMessaggio)
            Dim mMsg As CMessaggio
            Dim mTitolo As String = "Modifica data scadenza revisione"
            Dim mContatore As Integer = 0

            For Each mElement In GetScadenzeRevisioneAscensori()
                ' The old next-revision date is copied into UltimaRevisione before being
                ' overwritten. Swapping these two lines would write the new date into both fields.
                mElement.UltimaRevisione = mElement.ProssimaRevisione
                mElement.ProssimaRevisione = mData
                If mElement.State <> PerState.psNoModificato Then
                    mElement.ForzaPersistenza = True
                    If mElement.Persisti(True, True, False, Nothing, False, True, True) <> ErrSalvataggio.ERR_SAL_OK Then
                        mMsg = New CMessaggio(My.Resources.Lvw_Errore16, mElement.CreaDescrizioneLunga(False), mTitolo, "", False)
                        mMsg.Oggetto = mElement
                        mListaMessaggi.Add(mMsg)
                        mMsg = New CMessaggio(Nothing, "Errore nell'aggiornamento della data di revisione", mTitolo, "", False)
                        mMsg.Oggetto = mElement
                        mListaMessaggi.Add(mMsg)
                    Else
                        mContatore += 1
                    End If
                End If
            Next
            ' Lift revisions and lift contracts both use the title "Ascensori" but pass different
            ' singular and plural texts.
            DopoAggiornamentoDataScadenza(mListaMessaggi, mContatore, "Ascensori", "scadenza revisione", "scadenze revisioni")
        End If
    End Sub

    Private Sub mnuModificaScadenzaContrattoAscensore_Click(sender As Object, e As EventArgs)
        Dim mData As Date = ChiediDataNuovaScadenza("Ascensore", "Nuova scadenza contratto")
        If mData <> Nothing Then
            Dim mElement As CAscensore
            Dim mListaMessaggi As New List(Of CMessaggio)
            Dim mMsg As CMessaggio
            Dim mTitolo As String = "Modifica data scadenza contratto"
            Dim mContatore As Integer = 0
            For Each mElement In GetScadenzeContrattoAscensori()
                ' For contracts only ScadenzaContratto changes; the revision dates stay as they
                ' are.
                mElement.ScadenzaContratto = mData
                If mElement.State <> PerState.psNoModificato Then
                    mElement.ForzaPersistenza = True
                    If mElement.Persisti(True, True, False, Nothing, False, True, True) <> ErrSalvataggio.ERR_SAL_OK Then
                        mMsg = New CMessaggio(My.Resources.Lvw_Errore16, mElement.CreaDescrizioneLunga(False), mTitolo, "", False)
                        mMsg.Oggetto = mElement
                        mListaMessaggi.Add(mMsg)
                        mMsg = New CMessaggio(Nothing, "Errore nell'aggiornamento della data di scadenza contratto", mTitolo, "", False)
                        mMsg.Oggetto = mElement
                        mListaMessaggi.Add(mMsg)
                    Else
                        mContatore += 1
                    End If
                End If
            Next

            DopoAggiornamentoDataScadenza(mListaMessaggi, mContatore, "Ascensori", "scadenza contratto", "scadenze contratti")
        End If
    End Sub

    Private Sub mnuModificaScadenzaCPI_Click(sender As Object, e As EventArgs)
        ModificaScadenzaElementoGenerico(eTipoAgenda.eTA_CPI)
    End Sub

    Public Sub ModificaScadenzaElementoGenerico(pTipo As eTipoAgenda)
        ' The readable enum name is used for the prompt title and subtitle, the log title, the
        ' error text and the summary, so every type shares one wording.
        Dim mNome As String = Enum_GetNomeItem(GetType(eTipoAgenda), pTipo, True, " ", True)
        Dim mData As Date = ChiediDataNuovaScadenza(mNome, "Nuova scadenza " & mNome)
        If mData <> Nothing Then
            Dim mElement As CMSAgenda_Elemento
            Dim mListaMessaggi As New List(Of CMessaggio)
            Dim mMsg As CMessaggio
            Dim mTitolo As String = "Modifica data scadenza " & mNome
            Dim mContatore As Integer = 0

            For Each mElement In GetScadenzeElementoGenericoAgenda(pTipo)
                ' Generic agenda items keep their deadline in DataInizio, so this is the field
                ' that gets overwritten.
                mElement.DataInizio = mData
                If mElement.State <> PerState.psNoModificato Then
                    mElement.ForzaPersistenza = True
                    If mElement.Persisti(True, True, False, Nothing, False, True, True) <> ErrSalvataggio.ERR_SAL_OK Then
                        mMsg = New CMessaggio(My.Resources.Lvw_Errore16, mElement.CreaDescrizioneLunga(False), mTitolo, "", False)
                        mMsg.Oggetto = mElement
                        mListaMessaggi.Add(mMsg)
                        mMsg = New CMessaggio(Nothing, "Errore nell'aggiornamento della data di scadenza " & mNome, mTitolo, "", False)
                        mMsg.Oggetto = mElement
                        mListaMessaggi.Add(mMsg)
                    Else
                        mContatore += 1
                    End If
                End If
            Next
            ' The summary texts are built from the enum name, for example "Scadenza " plus the
            ' name for a single update and "Scadenze " plus the name for several.
            DopoAggiornamentoDataScadenza(mListaMessaggi, mContatore, mNome, "Scadenza " & mNome, "Scadenze " & mNome)
        End If
    End Sub

    Private Sub mnuDettagli_Click(sender As Object, e As EventArgs)
        VisualizzaElementoAgenda(True)
    End Sub

End Class
