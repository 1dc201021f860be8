''' <summary>
''' Lets the user choose which premarked postal bills a postal dispatch object sends and, when its
''' licence's service provider is the MD catalogue provider, which postal authorization it uses.
''' Load fetches the object from the main controller, shows the authorization controls only for that
''' provider and fills their combo. cmdBPP filters telematic flows by one condominium and a start
''' date, offers them as choices and stores the pick in mBPP.LinkBPP, which the link label mirrors.
''' The combo writes the chosen uuid into mBPP.Autorizzazione, and mFormPronto, set on Shown, stops
''' it enabling OK before the form is shown.
''' </summary>
Public Class frmMultidialogo_BPP
    ''' <summary>
    ''' Set in Load and read or written by every handler, so no handler works before Load has run.
    ''' </summary>
    Private mBPP As CMultidialogo_BPP
    Private mFormPronto As Boolean = False

    Private Sub frmMultidialogo_BPP_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Later code dereferences mBPP.LinkFlusso and its licence without checks, so the caller
        ' must supply a fully linked object.
        mBPP = FunzioniEStampeBralaTix.MainController.TrovaCaller(Me)
        Me.Text = "POSTALIZZAZIONE"
        Me.MsTopPanel.Titolo = Me.Text
        Me.MsTopPanel.SottoTitolo = "Selezione bollettini da inviare"

        Me.cmbAutorizzazioni.Visible = False
        Me.cmbAutorizzazioni.Visible = False
        Me.cmdRefreshAutorizzazione.Visible = False
        Me.cmdInfoAutorizzazione.Visible = False
        Me.Label1.Visible = False

        ' Is compares references, so the controls appear only when the provider is the very
        ' catalogue instance; otherwise they stay hidden and the combo is never filled.
        If mBPP.LinkFlusso.LinkLicenza.LinkFornitoreServizio Is FunzioniEStampeBralaTix.MainPostalizzazione.GetCatalogoFornitoreServizioMD() Then
            Me.cmbAutorizzazioni.Visible = True
            Me.cmdRefreshAutorizzazione.Visible = True
            Me.cmdInfoAutorizzazione.Visible = True
            Me.Label1.Visible = True
            ' RefreshCmbAutorizzazioni is Async Sub, so Load does not wait for the download and
            ' goes on to update the label.
            Me.RefreshCmbAutorizzazioni(False)
        End If


        Me.AggiornaLnkBPP()
    End Sub

    Private Sub frmMultidialogo_BPP_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Me.mFormPronto = True
    End Sub

    Public Sub AggiornaLnkBPP()
        Dim Testo As String = "Nessun bollettino selezionato"
        ' Shown whenever no bill flow is linked yet.
        If FunzioniFrameWorkMS.AssignedAndSet(mBPP.LinkBPP) Then
            Testo = mBPP.LinkBPP.Descrizione
        End If
        Me.lnkBollettini.Text = Testo
    End Sub

    Private Sub lnkBollettini_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkBollettini.LinkClicked
        ' With a bill already linked, the click edits it modally and then refreshes the label,
        ' since the edit may change its description; without one it starts the selection through
        ' cmdBPP.
        If FunzioniFrameWorkMS.AssignedAndSet(mBPP.LinkBPP) Then
            mBPP.LinkBPP.RichiamaModificaModale(Nothing, Nothing)
            Me.AggiornaLnkBPP()
        Else
            Me.cmdBPP.PerformClick()
        End If
    End Sub

    Private Sub cmdRefreshAutorizzazione_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRefreshAutorizzazione.Click
        Me.RefreshCmbAutorizzazioni(True)
        Return
    End Sub

    Private Sub cmdBPP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBPP.Click
        Dim FlussiBPP As CFlussiTelematici
        Dim FlussoBPP As CFlussiTelematici_Dettaglio
        Dim FormDate As frmChiediData
        Dim Si As Boolean
        Dim Data As Date
        Dim Scelta As CScelta
        Dim Scelte As CPerCollection

        Dim Condominio As CCondominio
        ' The condominium comes from the flow's exercise when there is one, else the user picks
        ' it; if nothing comes back the handler does nothing.
        If FunzioniFrameWorkMS.AssignedAndSet(mBPP.LinkFlusso.LinkEsercizio) Then
            Condominio = mBPP.LinkFlusso.LinkEsercizio.LinkCondominio
        Else
            Condominio = FunzioniEStampeBralaTix.SelezionaCondominio(Me)
        End If
        If FunzioniFrameWorkMS.AssignedAndSet(Condominio) Then
            FlussiBPP = New CFlussiTelematici()
            ' Filter: the flow type whose Valore field is "IN" in the global TipiFlussiMAV
            ' collection, the premarked postal bill origin, and this one condominium.
            FlussiBPP.Tipi.AggiungiNuovo(FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("TipiFlussiMAV").TrovaIlPrimoDalValoreDelCampo("Valore", "IN"))
            FlussiBPP.Origini.AggiungiNuovo(FunzioniEStampeBralaTix.MainGestoreFlussiTelematici.GetCatalogoOrigine(eOrigineBollettinoTelematico.BollettinoPostalePremarcato))
            FlussiBPP.Condomini.AggiungiNuovo(Condominio)
            FormDate = New frmChiediData()
            ' Defaults to one month before today, e.g. 15 March proposes 15 February; a Nothing
            ' result is treated as cancel below.
            FlussiBPP.DataInizio = FormDate.Mostra("POSTALIZZAZIONE", "Bollettini", "Permetti la scelta tra i bollettini emessi dopo il", Today.Date.AddMonths(-1))
            If FlussiBPP.DataInizio <> Nothing Then

                Scelte = New CPerCollection(GetType(CScelta))
                Dim LinkID As Integer = 0
                ' LinkID stays 0 when no bill is linked; otherwise the linked flow is left out of
                ' the list so the user picks a different one.
                If FunzioniFrameWorkMS.AssignedAndSet(mBPP.LinkBPP) Then LinkID = mBPP.LinkBPP.Id

                ' The message appears only when the filter matches nothing; if the only match is
                ' the already linked flow, no choice is built and nothing is shown.
                If FlussiBPP.Dettagli.Count > 0 Then
                    For Each FlussoBPP In FlussiBPP.Dettagli
                        If LinkID = 0 OrElse LinkID <> FlussoBPP.LinkFlusso.Id Then
                            'Aggiungo il dettaglio a sceltra da mostrare in un combo...
                            Dim Esercizio As CEsercizio
                            Dim Gruppo As String
                            ' Choices are grouped by exercise name, with a shared group for flows
                            ' spanning several exercises.
                            Esercizio = FlussoBPP.LinkFlusso.GetEsercizio()
                            If FunzioniFrameWorkMS.AssignedAndSet(Esercizio) Then
                                Gruppo = Esercizio.Nome
                            Else
                                Gruppo = "Bollettini relativi a più esercizi"
                            End If
                            Scelta = Scelte.AggiungiNuovo()
                            ' The choice text is the short Italian date joined to the description
                            ' with " - ".
                            Dim Testo As String = FunzioniGlobali.FormattaData(FlussoBPP.Data, FunzioniGlobali.eTipoFormatoData.eFTD_ItalianoCorto)
                            Testo = FunzioniGlobali.Txt_ConcatenaStringa(Testo, FlussoBPP.Descrizione, " - ", False)
                            Scelta.Testo = Testo
                            Scelta.Gruppo = Gruppo
                            Scelta.LinkOggetto = FlussoBPP.LinkFlusso
                        End If
                    Next
                    If Scelte.Count > 0 Then
                        Scelte.StatoDiRicerca = True
                        Scelte.MultiSelezione = False
                        Scelte.TipoScelta = FunzioniEStampeBralaTix.eTipoSceltaCollection.Postalizzazione_SceltaBPP
                        ' Single selection only; Nothing means the user cancelled and LinkBPP
                        ' keeps its old value.
                        Scelta = Scelte.SceglineUno(Me, Nothing, My.Forms.frmMain, Nothing, Me, Me)
                        If Scelta IsNot Nothing Then
                            mBPP.LinkBPP = Scelta.LinkOggetto
                            Me.AggiornaLnkBPP()
                        End If
                    End If
                Else
                    FunzioniGlobali.MSMsgBox("Nessun bollettino trovato...", , MsgBoxStyle.Exclamation)
                End If
            End If
        End If
    End Sub

    Private Sub cmdInfoAutorizzazione_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdInfoAutorizzazione.Click
        Dim Testo As String
        ' The info text depends on the same service provider that decided whether these controls
        ' are visible.
        Testo = FunzioniEStampeBralaTix.MainPostalizzazione.GetTestoInfoAutorizzazioneStampaInProprio(mBPP.LinkFlusso.LinkLicenza.LinkFornitoreServizio)
        FunzioniGlobali.MSMsgBox(Testo, , MsgBoxStyle.Information)
    End Sub

    Private Sub cmbAutorizzazioni_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbAutorizzazioni.SelectedIndexChanged
        Dim vAutorizzazione As MD_AutorizzazioneBollettino
        ' Index -1, as when the combo is cleared during a refresh, blanks the stored
        ' authorization.
        If cmbAutorizzazioni.SelectedIndex <> -1 Then
            vAutorizzazione = DirectCast(DirectCast(cmbAutorizzazioni.SelectedItem, CCmbItem).Oggetto, MD_AutorizzazioneBollettino)
            mBPP.Autorizzazione = vAutorizzazione.uuid
            If Me.mFormPronto Then
                Me.cmdOK.Enabled = True

                Me.cmdOK.Enabled = True
            End If
        Else
            mBPP.Autorizzazione = ""
        End If
    End Sub

    Private Sub chkAutorizzazioniCondominio_CheckedChanged(sender As Object, e As EventArgs)

    End Sub

    Private Sub chkAutorizzazioniCondominio_Click(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    ''' <summary>
    ''' Rebuilds the authorization combo from downloaded data, keeping the current choice where it
    ''' still exists.
    ''' </summary>
    Public Async Sub RefreshCmbAutorizzazioni(ByVal pDownloadDati As Boolean)
        Dim vAutorizzazioni As List(Of MD_AutorizzazioneBollettino)
        Dim vAutorizzazione As MD_AutorizzazioneBollettino = Nothing
        Dim IsSelected As Boolean
        Dim ChiaveSel As String
        Dim Chiave As String
        Dim Testo As String
        Dim Item As CCmbItem
        Dim ContoCorrente As CContoCorrente
        Dim VecchioCC As String
        Dim NuovoCC As String
        Dim ContiCorrenti As CPerCollection

        Dim Messaggi As New List(Of CMessaggio)
        'GET AUTORIZZAZIONI
        vAutorizzazioni = New List(Of MD_AutorizzazioneBollettino)
        ' The list is created empty just above, so the download runs on every call whatever
        ' pDownloadDati says.
        If vAutorizzazioni.Count = 0 Or pDownloadDati Then
            vAutorizzazioni = Await mBPP.LinkFlusso.LinkLicenza.MD_GetAutorizzazioniBollettini("Download autorizzazioni postali", , Messaggi, mBPP.LinkFlusso.GetCondominio)
        End If
        ' Any returned message is shown and the rebuild is skipped, so the combo keeps its
        ' previous items and selection.
        If Messaggi.Count > 0 Then
            Dim FormMessaggio As New frmMessaggio
            FormMessaggio.Carica(eTipoFrmMessaggio.MSMsg, Messaggi, "RIEPILOGO", , "Dettagli del messaggio", "Dettagli")
        Else
            ' The key is read before the reset because setting the index to -1 fires the change
            ' handler, which blanks mBPP.Autorizzazione.
            ChiaveSel = FunzioniFrameWorkMS.Cmb_ItemSelezionato(cmbAutorizzazioni, "").Chiave
            cmbAutorizzazioni.SelectedIndex = -1
            cmbAutorizzazioni.Items.Clear()
            ContiCorrenti = New CPerCollection(GetType(CContoCorrente))
            If FunzioniFrameWorkMS.AssignedAndSet(mBPP.LinkFlusso.LinkEsercizio) Then
                ' Accounts are loaded only when the flow has an exercise; with none the list stays
                ' empty and every authorization is offered.
                ContiCorrenti = mBPP.LinkFlusso.LinkEsercizio.LinkCondominio.GetCContiCorrenti(True)
            End If
            For Each vAutorizzazione In vAutorizzazioni
                ' Non-approved authorizations get their status in brackets before the account
                ' text, so the user sees they are not yet usable.
                If vAutorizzazione.attributes.statusCode.ToLower <> "approved" Then
                    Testo = "(" & vAutorizzazione.attributes.statusCode & ")"
                Else
                    Testo = ""
                End If
                Testo = FunzioniGlobali.Txt_ConcatenaStringa(Testo, vAutorizzazione.attributes.postalAccount & " - " & vAutorizzazione.attributes.postalAccountHolder, " - ", False)

                ' Esiste turns False on a match, so an item is added when its postal account
                ' matches one of the condominium's accounts, or always when the condominium has no
                ' accounts.
                Dim Esiste As Boolean = False
                If ContiCorrenti.Count > 0 Then
                    Esiste = True
                    NuovoCC = vAutorizzazione.attributes.postalAccount.ToLower
                    For Each ContoCorrente In ContiCorrenti
                        ' The stored number is padded with zeros to the authorization account's
                        ' length before a case-insensitive compare, e.g. a 6-digit number against
                        ' a 12-digit account gets 6 leading zeros.
                        VecchioCC = ContoCorrente.GetNumeroPulitoRiempitoConZeri(ContoCorrente.Numero, NuovoCC.Length)
                        VecchioCC = VecchioCC.ToLower
                        If VecchioCC = NuovoCC Then
                            Esiste = False
                            Exit For
                        End If
                    Next
                End If
                If Not Esiste Then
                    Item = New CCmbItem(Testo, vAutorizzazione.uuid, vAutorizzazione)
                    cmbAutorizzazioni.Items.Add(Item)
                End If
            Next
            ' The previous on-screen choice wins; otherwise the authorization already saved on the
            ' object is reselected.
            If ChiaveSel <> "" Then
                FunzioniFrameWorkMS.Cmb_TrovaPerChiave(cmbAutorizzazioni, ChiaveSel)
            Else
                FunzioniFrameWorkMS.Cmb_TrovaPerChiave(cmbAutorizzazioni, Me.mBPP.Autorizzazione)
            End If
            ' For a new object with nothing selected and exactly one candidate, that candidate is
            ' chosen automatically, which also stores its uuid through the change handler.
            If Me.mBPP.State = PerState.psNuovo AndAlso Me.cmbAutorizzazioni.SelectedIndex = -1 AndAlso Me.cmbAutorizzazioni.Items.Count = 1 Then Me.cmbAutorizzazioni.SelectedIndex = 0
        End If
    End Sub

 
End Class
