''' <summary>
''' Le parti della maschera del flusso di postalizzazione che il suo codice chiama e che mancavano:
''' pannelli dei canali, stato della maschera, scelta dei dettagli su cui agire, evidenza dei
''' file mancanti, parametri della maschera.
''' </summary>
Partial Public Class frmMultidialogo_Flusso
    Inherits System.Windows.Forms.Form

    Private Const cSOTTOGRUPPO_PARAMETRI As String = "frmMultidialogo_Flusso"

    ''' <summary>Collega i pulsanti dei canali e le liste (chiamato dalla disposizione).</summary>
    Private Sub CollegaEventiCanali()
        AddHandler cmdFlussoPosta.Click, Sub() VisualizzaPannello(ePannello.FlussoPosta, True)
        AddHandler cmdFlussoEmail.Click, Sub() VisualizzaPannello(ePannello.FlussoEmail, True)
        AddHandler cmdFlussoSMS.Click, Sub() VisualizzaPannello(ePannello.FlussoSMS, True)
        For Each vLista As ListView In New ListView() {lvwDettagliPosta, lvwDettagliEmail, lvwDettagliSMS}
            AddHandler vLista.DoubleClick, Sub() VisualizzaDettaglio()
            AddHandler vLista.SelectedIndexChanged, Sub() AggiornaStatoForm()
        Next
        AddHandler optPosta_RaggruppaPerDocumento.CheckedChanged, Sub() If mFormPronto Then ImpostaGruppiLvwDettagli(ePannello.FlussoPosta)
        AddHandler optEmail_RaggruppaPerDocumento.CheckedChanged, Sub() If mFormPronto Then ImpostaGruppiLvwDettagli(ePannello.FlussoEmail)
        AddHandler cmdSitoMultidialogo.Click, Sub() mFlusso.LinkLicenza.DoAutologin()
        AddHandler FormClosed, Sub() GestisciParametri(eGestioneParametri.Salva)
        AddHandler Load, Sub() GestisciParametri(eGestioneParametri.Carica)
    End Sub

    ''' <summary>Porta in primo piano il pannello del canale e segna il pulsante attivo.</summary>
    Private Sub VisualizzaPannello(pPannello As ePannello, pAggiornaStatoForm As Boolean)
        Select Case pPannello
            Case ePannello.FlussoPosta
                pnlFlussoPosta.BringToFront()
            Case ePannello.FlussoEmail
                pnlFlussoEmail.BringToFront()
            Case ePannello.FlussoSMS
                pnlFlussoSMS.BringToFront()
            Case ePannello.FlussoBPP
                pnlFlussoBPP.BringToFront()
                MainController.AssegnaControlliChiamante(mFlusso.BPP, lvwBPP, Me)
        End Select
        mPannelloAttivo = pPannello
        cmdFlussoPosta.Checked = (pPannello = ePannello.FlussoPosta)
        cmdFlussoEmail.Checked = (pPannello = ePannello.FlussoEmail)
        cmdFlussoSMS.Checked = (pPannello = ePannello.FlussoSMS)
        cmdFlussoBPP.Checked = (pPannello = ePannello.FlussoBPP)
        If pAggiornaStatoForm Then AggiornaStatoForm()
    End Sub

    ''' <summary>
    ''' Abilita i comandi secondo lo stato del flusso: modifiche solo finché non è inviato,
    ''' invio solo se salvato e con destinatari, bozza solo per gli invii preferenziali.
    ''' </summary>
    Private Sub AggiornaStatoForm()
        If mFlusso Is Nothing Then Exit Sub
        Dim bInviato As Boolean = (mFlusso.SendCode <> "")
        Dim bSelezione As Boolean = GetDettaglio() IsNot Nothing
        AggiornaStatoToolbar()
        AggiornaLblEsercizio()
        chkMulticerta.Checked = mFlusso.IsMulticerta()
        cmdInviaFlusso.Enabled = Not bInviato AndAlso mFlusso.GetDestinatari().Count > 0
        cmdBozza.Enabled = bInviato AndAlso mFlusso.IsMulticerta()
        txtDescrizione.ReadOnly = bInviato
        txtOggettoEmail.ReadOnly = bInviato
        txtTestoSMS.ReadOnly = bInviato
        For Each vVoce As ToolStripItem In mnuLvw.Items
            If TypeOf vVoce Is ToolStripMenuItem Then vVoce.Enabled = bSelezione OrElse vVoce.Text.StartsWith("Mostra tutti") OrElse vVoce.Text.StartsWith("Rimuovi i destinatari")
        Next
    End Sub

    Private Sub AggiornaTitoloForm()
        Dim sTitolo As String = "POSTALIZZAZIONE"
        If mFlusso IsNot Nothing Then
            sTitolo = Txt_ConcatenaStringa(sTitolo, mFlusso.Descrizione, " - ", False)
            If AssignedAndSet(mFlusso.LinkEsercizio) Then sTitolo = Txt_ConcatenaStringa(sTitolo, mFlusso.LinkEsercizio.NomeEsteso, " - ", False)
        End If
        Text = sTitolo
        MsTopPanel.Titolo = sTitolo
    End Sub

    ''' <summary>I dettagli (righe) della lista del pannello.</summary>
    Private Function GetDettagliAttivi(pPannello As ePannello) As CPerCollection
        Select Case pPannello
            Case ePannello.FlussoPosta
                Return mCollDettagliPosta
            Case ePannello.FlussoEmail
                Return mCollDettagliEmail
            Case ePannello.FlussoSMS
                Return mCollDettagliSMS
            Case Else
                Return New CPerCollection(GetType(CMD_Destinatario))
        End Select
    End Function

    ''' <summary>I dettagli di pDettagli selezionati nella lista del pannello attivo.</summary>
    Private Function GetSelezionatiDaSelezionato(pDettagli As CPerCollection) As CPerCollection
        Dim vRisultato As New CPerCollection(GetType(CMD_Destinatario))
        Dim vLista As ListView = Nothing
        Select Case mPannelloAttivo
            Case ePannello.FlussoPosta
                vLista = lvwDettagliPosta
            Case ePannello.FlussoEmail
                vLista = lvwDettagliEmail
            Case ePannello.FlussoSMS
                vLista = lvwDettagliSMS
        End Select
        If vLista Is Nothing OrElse pDettagli Is Nothing Then Return vRisultato
        For Each vItem As ListViewItem In vLista.SelectedItems
            Dim vDettaglio As CMD_Destinatario = TryCast(MainController.TrovaCaller(vItem), CMD_Destinatario)
            If vDettaglio IsNot Nothing AndAlso pDettagli.Contains(vDettaglio) Then vRisultato.AggiungiNuovo(vDettaglio)
        Next
        Return vRisultato
    End Function

    ''' <summary>
    ''' Fa scegliere all'utente su quali dettagli agire (quelli selezionati nella lista sono già
    ''' scelti). Il testo email conta solo con pIncludiAncheTestoEmail; con pSoloPEC solo i
    ''' recapiti certificati, con pSoloConRecapitoPreferenziale solo chi ne ha uno. Nothing se
    ''' l'utente annulla.
    ''' </summary>
    Private Function SelezionaDettagli(pDettagli As CPerCollection, pOrdinamento As eTipoOrdinamento, pPreselezionati As CPerCollection, pIncludiAncheTestoEmail As Boolean, pSoloEmail As Boolean, pSoloPEC As Boolean, Optional pSoloConRecapitoPreferenziale As Boolean = False) As CPerCollection
        Dim vScelte As New CPerCollection(GetType(CScelta))
        If pDettagli Is Nothing Then Return Nothing
        Dim i As Integer = 0
        For Each vDettaglio As CMD_Destinatario In pDettagli
            Dim vDest As CMultidialogo_Destinatario = vDettaglio.LinkDestinatario
            If vDest Is Nothing Then Continue For
            If Not pIncludiAncheTestoEmail AndAlso vDettaglio.LinkOggettiDestinatari IsNot Nothing AndAlso vDettaglio.LinkOggettiDestinatari.TipoOggetti = eMD_TipoOggetti.TestoEmail Then Continue For
            If pSoloEmail AndAlso MainPostalizzazione.GetEnumTipoInvio(vDest.LinkTipoInvio) <> eMD_TipoInvio.Email Then Continue For
            If pSoloPEC AndAlso Not (AssignedAndSet(vDest.LinkRecapito) AndAlso vDest.LinkRecapito.Certificato) Then Continue For
            If pSoloConRecapitoPreferenziale AndAlso vDest.GetRecapitoMulticerta() = "" Then Continue For
            i += 1
            Dim vScelta As CScelta = vScelte.AggiungiNuovo()
            vScelta.Chiave = CStr(i)
            vScelta.LinkOggetto = vDettaglio
            Dim sNome As String = If(AssignedAndSet(vDest.LinkAnagrafica), vDest.LinkAnagrafica.RagioneSociale, "")
            Dim sDoc As String = vDettaglio.getCampo("Calc_Documento").AsString
            If pOrdinamento = eTipoOrdinamento.eTO_Documento Then
                vScelta.Gruppo = sDoc
                vScelta.Testo = Txt_ConcatenaStringa(sNome, vDest.GetInviareA, " - ", False)
            Else
                vScelta.Gruppo = sNome
                vScelta.Testo = Txt_ConcatenaStringa(sDoc, vDest.GetInviareA, " - ", False)
            End If
            vScelta.Ordinamento = vScelta.Gruppo & "|" & vScelta.Testo
        Next
        If vScelte.Count = 0 Then Return Nothing
        For Each vScelta As CScelta In vScelte
            If pPreselezionati IsNot Nothing AndAlso pPreselezionati.Contains(vScelta.LinkOggetto) Then vScelte.SettaInSelezionati(vScelta, True)
        Next
        Dim vScelti As CPerCollection = vScelte.SceglineMolti(Me, Nothing, Nothing)
        If vScelti Is Nothing Then Return Nothing
        Dim vRisultato As New CPerCollection(GetType(CMD_Destinatario))
        For Each vScelta As CScelta In vScelti
            vRisultato.AggiungiNuovo(vScelta.LinkOggetto)
        Next
        Return vRisultato
    End Function

    ''' <summary>Come SelezionaDettagli, per i destinatari SMS (per nominativo, senza filtri).</summary>
    Private Function SelezionaDettagliSMS(pDettagli As CPerCollection, pPreselezionati As CPerCollection) As CPerCollection
        Return SelezionaDettagli(pDettagli, eTipoOrdinamento.eTO_Nominativo, pPreselezionati, True, False, False)
    End Function

    ''' <summary>Colora di rosso le righe il cui documento non c'è più su disco.</summary>
    Private Sub EvidenziaFileNonEsistenti(pLista As ListView)
        pLista.BeginUpdate()
        For Each vItem As ListViewItem In pLista.Items
            Dim vDettaglio As CMD_Destinatario = TryCast(vItem.Tag, CMD_Destinatario)
            If vDettaglio IsNot Nothing AndAlso AssignedAndSet(vDettaglio.LinkDocumento) AndAlso vDettaglio.LinkDocumento.Percorso <> "" AndAlso Not vDettaglio.LinkDocumento.EsisteAncoraSuDisco() Then
                vItem.ForeColor = Color.Red
            End If
        Next
        pLista.EndUpdate()
    End Sub

    ''' <summary>Salva o rilegge le scelte di raggruppamento delle liste di questa postazione.</summary>
    Private Sub GestisciParametri(pOperazione As eGestioneParametri)
        For Each vOpzione As RadioButton In New RadioButton() {optPosta_RaggruppaPerNominativo, optEmail_RaggruppaPerNominativo}
            Dim vParametro As CParametroSistema = MainInstaller.GetParametroLocale(cSOTTOGRUPPO_PARAMETRI, vOpzione.Name, True)
            If vParametro Is Nothing Then Continue For
            If pOperazione = eGestioneParametri.Salva Then
                If vParametro.ValoreBooleano <> vOpzione.Checked Then
                    vParametro.ValoreBooleano = vOpzione.Checked
                    vParametro.Persisti()
                End If
            Else
                vOpzione.Checked = vParametro.ValoreBooleano
            End If
        Next
    End Sub

    ''' <summary>Aggiorna la lista dei bollettini dopo la modifica di un gruppo di bollettini.</summary>
    Private Sub gf()
        RefreshLvwBPP()
        AggiornaStatoToolbar()
    End Sub

    ''' <summary>Toglie dagli invii email i destinatari il cui recapito è una PEC.</summary>
    Private Sub RimuoviDestinatarioConEmailPEC()
        For Each vDestinatario As CMultidialogo_Destinatario In mFlusso.GetDestinatari(Nothing, eMD_TipoInvio.Email, eMD_TipoOggetti.NonDefinito, "")
            If AssignedAndSet(vDestinatario.LinkRecapito) AndAlso vDestinatario.LinkRecapito.Certificato Then
                mFlusso.RimuoviDestinatario(vDestinatario, vDestinatario.LinkOggettiDestinatari)
            End If
        Next
    End Sub

End Class
