''' <summary>
''' Window for reviewing data received from the condominium websites, with two panels docked in the
''' same host: items waiting for approval and items already approved. Load takes the backing
''' CGecoonline_DatiRicevuti object from MainController.TrovaCaller and shows the to-approve panel.
''' Shown then sets mFormPronto, which the list-refresh and title methods require before they do
''' anything. AggiornaStatoForm reads the selected row of whichever panel is active and sets the
''' menu items, counters and command buttons. Approve and ignore act on the model's selected set,
''' and then RiscaricaDatiDaSito downloads again, rebuilds both lists and may switch panel.
''' </summary>
Public Class frmGecoonline_DatiRicevuti

    ''' <summary>
    ''' Model behind both lists, assigned in Load; every handler dereferences it without a null
    ''' check.
    ''' </summary>
    Private mDatiRicevuti As CGecoonline_DatiRicevuti
    ''' <summary>
    ''' Stays False until Shown, so refresh and title updates requested during Load are skipped.
    ''' </summary>
    Private mFormPronto As Boolean = False
    Private Enum ePannello
        ePnl_DaApprovare
        ePnl_GiàApprovati
    End Enum

    Private mAbilitaLvwGiàApprovatiChecked As Boolean = True
    ''' <summary>
    ''' Cleared while lvwDatiDaApprovare is rebuilt, so the ItemChecked events raised by
    ''' repopulating the checkboxes do not each call AggiornaStatoForm.
    ''' </summary>
    Private mAbilitaLvwDaApprovareChecked As Boolean = True
    ''' <summary>
    ''' Until VisualizzaPannello runs this holds the enum's first member, ePnl_DaApprovare; the menu
    ''' handlers use it to pick which list's selection to act on.
    ''' </summary>
    Private mPannelloAttivo As ePannello
    ''' <summary>
    ''' Both panels fill the same MsBottomPanel, so bringing one to the front is what makes it
    ''' visible. The field is set before AggiornaStatoForm so that method reads the list just shown.
    ''' </summary>
    Private Sub VisualizzaPannello(pPannello As ePannello)
        Select Case pPannello
            Case ePannello.ePnl_DaApprovare
                pnlDatiRicevutiDaApprovare.BringToFront()
            Case ePannello.ePnl_GiàApprovati
                pnlDatiRicevutiGiàApprovati.BringToFront()
        End Select
        mPannelloAttivo = pPannello
        AggiornaStatoForm()
    End Sub

    Private Sub frmGecoonline_DatiRicevuti_KeyUp(sender As Object, e As KeyEventArgs) Handles MyBase.KeyUp
        ' F5 downloads both the to-approve and the already-approved data again.
        If e.KeyCode = Keys.F5 Then
            e.Handled = True
            RiscaricaDatiDaSito(True, True)
        End If

    End Sub
    Private Sub frmGeCoOnline_DatiRicevuti_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Must come first: VisualizzaPannello and AggiornaStatoForm below read mDatiRicevuti.
        mDatiRicevuti = FunzioniEStampeBralaTix.MainController.TrovaCaller(Me)
        mFormPronto = False

        ' Both panels get the same parent and fill it, so they overlap exactly and only
        ' BringToFront decides which one is seen.
        pnlDatiRicevutiDaApprovare.Parent = MsBottomPanel
        pnlDatiRicevutiDaApprovare.Dock = DockStyle.Fill

        pnlDatiRicevutiGiàApprovati.Parent = MsBottomPanel
        pnlDatiRicevutiGiàApprovati.Dock = DockStyle.Fill

        ' Questi comandi devo essere eseguiti anche nelle sottoclassi
        Me.Text = "RICEZIONE DATI SITI CONDOMINIALI"

        MsTopPanel.Titolo = Me.Text
        MsTopPanel.SottoTitolo = "Lista dei dati aggiunti o modificati sui siti condominiali"

        VisualizzaPannello(ePannello.ePnl_DaApprovare)

        lvwDatiDaApprovare.Cursor = FunzioniEStampeBralaTix.GetCursoreMouseMenuContestuale
        lvwDatiGiàApprovati.Cursor = FunzioniEStampeBralaTix.GetCursoreMouseMenuContestuale

        AggiornaStatoForm()

    End Sub
    Private Sub cmdTuttiDatiRicevutiDaApprovare_Click(sender As Object, e As EventArgs) Handles cmdTuttiDatiRicevutiDaApprovare.Click
        ' Selection lives in the model; the list is rebuilt afterwards so its checkboxes match.
        mDatiRicevuti.DaApprovare.SetTuttiSelezionati(True, sender)
        RefreshlvwDatiDaApprovare()
    End Sub
    Private Sub cmdNessunDatoRicevutoDaApprovare_Click(sender As Object, e As EventArgs) Handles cmdNessunDatoRicevutoDaApprovare.Click
        mDatiRicevuti.DaApprovare.SetTuttiSelezionati(False, sender)
        RefreshlvwDatiDaApprovare()
    End Sub

    ''' <summary>
    ''' Rebuilds the to-approve list through MainController.RefreshControl, then updates the panel
    ''' title and the form state; does nothing before Shown.
    ''' </summary>
    Public Sub RefreshlvwDatiDaApprovare()

        If mFormPronto = False Then Exit Sub

        ' The flag is set back right after the rebuild, and AggiornaStatoForm then runs once at
        ' the end rather than once per checked item.
        mAbilitaLvwDaApprovareChecked = False
        FunzioniEStampeBralaTix.MainController.RefreshControl(lvwDatiDaApprovare, False)
        mAbilitaLvwDaApprovareChecked = True

        AggiornaPnlElencoDatiDaApprovare()

        AggiornaStatoForm()

    End Sub
    Public Sub RefreshlvwDatiGiàApprovati()

        If mFormPronto = False Then Exit Sub

        ' Same pattern as the to-approve list, around the rebuild of the already-approved list.
        mAbilitaLvwGiàApprovatiChecked = False
        FunzioniEStampeBralaTix.MainController.RefreshControl(lvwDatiGiàApprovati, False)
        mAbilitaLvwGiàApprovatiChecked = True

        AggiornaPnlElencoDatiGiàApprovati()

        AggiornaStatoForm()

    End Sub
    Private Sub frmGecoonline_DatiRicevuti_LostFocus(sender As Object, e As EventArgs) Handles MyBase.LostFocus
    End Sub
    Private Sub frmGeCoOnline_DatiRicevuti_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Set before DoVisualizzaPannello so any later refresh is no longer skipped.
        mFormPronto = True
        DoVisualizzaPannello()
    End Sub
    Public Sub AggiornaPnlElencoDatiDaApprovare()
        If mFormPronto = False Then Exit Sub
        ' The title shows the count of items to approve, together with the singular and plural
        ' wording.
        pnlDatiRicevutiDaApprovare.Titolo = FunzioniGlobali.Txt_SingolarePlurale(mDatiRicevuti.DaApprovare.Count, "dato da approvare", "dati da approvare", "", True)
    End Sub
    Public Sub AggiornaPnlElencoDatiGiàApprovati()
        If mFormPronto = False Then Exit Sub
        pnlDatiRicevutiGiàApprovati.Titolo = FunzioniGlobali.Txt_SingolarePlurale(mDatiRicevuti.GiàApprovati.Count, "dato già approvato", "dati già approvati", "", True)
    End Sub
    ''' <summary>
    ''' Recomputes every selection-dependent control. The current row comes from the active panel's
    ''' list, and the Approve and Ignore buttons depend only on the model's selected set.
    ''' </summary>
    Public Sub AggiornaStatoForm()

        Dim lDatoRicevuto As CGecoonline_DatoRicevuto = Nothing

        If mPannelloAttivo = ePannello.ePnl_GiàApprovati Then
            lDatoRicevuto = GetDettaglioGiàApprovato()
        Else
            lDatoRicevuto = GetDettaglioDaApprovare()
        End If

        Dim lOggettoDaVisualizzare As CPerElement = Nothing

        If lDatoRicevuto IsNot Nothing Then
            lOggettoDaVisualizzare = lDatoRicevuto.GetOggettoDBDaVisualizzare
        End If

        ' AndAlso keeps AssignedAndSet from running when no row is selected; the result drives
        ' both the icon and whether mnuMostraPadre is enabled.
        Dim lBoolean As Boolean = lDatoRicevuto IsNot Nothing AndAlso FunzioniFrameWorkMS.AssignedAndSet(lOggettoDaVisualizzare) ' Assegno immediatamente il valore

        If lBoolean = True Then
            mnuMostraPadre.Image = lDatoRicevuto.GetOggettoDBDaVisualizzare.GetIcona16
        Else
            mnuMostraPadre.Image = My.Resources.Info16
        End If

        mnuMostraPadre.Enabled = lBoolean

        ' The button captions carry live counts, for example "DA APPROVARE (3)" when three items
        ' wait.
        cmdDaApprovare.Text = "DA APPROVARE (" & mDatiRicevuti.DaApprovare().Count & ")"
        cmdGiàApprovati.Text = "GIA' APPROVATI (" & mDatiRicevuti.GiàApprovati().Count & ")"

        ' These buttons follow the checked set in DaApprovare, not the highlighted row, so they
        ' stay enabled on the already-approved panel whenever items are checked.
        lBoolean = mDatiRicevuti.DaApprovare.Selezionati.Count > 0
        cmdApprovaDatoRicevuto.Enabled = lBoolean
        cmdIgnoraDatoRicevuto.Enabled = lBoolean

        ' The attachment menu entries show only when a row is selected and its GetTipo is
        ' Download_Allegato_Generico; that case is left empty so lBoolean stays True.
        lBoolean = lDatoRicevuto IsNot Nothing
        If lBoolean = True Then

            With lDatoRicevuto

                Select Case .GetTipo

                    Case eGecoonline_TipoDatoParser.Download_Allegato_Generico

                    Case Else

                        lBoolean = False

                End Select

            End With

        End If

        mnuAllegato_Separatore.Visible = lBoolean
        mnuAllegato_Mostra.Visible = lBoolean
        mnuAllegato_Scarica.Visible = lBoolean

    End Sub
    ''' <summary>
    ''' Returns the model object that TrovaCaller maps to the first selected ListViewItem. It
    ''' returns Nothing when there is no selection or the mapped object is of another type, and
    ''' other selected rows are ignored.
    ''' </summary>
    Public Function GetDettaglioDaApprovare() As CGecoonline_DatoRicevuto

        If lvwDatiDaApprovare.SelectedItems.Count > 0 Then

            Dim lTagItem As Object
            lTagItem = FunzioniEStampeBralaTix.MainController.TrovaCaller(lvwDatiDaApprovare.SelectedItems(0))

            If TypeOf lTagItem Is CGecoonline_DatoRicevuto Then
                Return CType(lTagItem, CGecoonline_DatoRicevuto)
            End If

        End If

        Return Nothing

    End Function
    Public Function GetDettaglioGiàApprovato() As CGecoonline_DatoRicevuto

        If lvwDatiGiàApprovati.SelectedItems.Count > 0 Then
            Dim lTagItem As Object
            lTagItem = FunzioniEStampeBralaTix.MainController.TrovaCaller(lvwDatiGiàApprovati.SelectedItems(0))
            If TypeOf lTagItem Is CGecoonline_DatoRicevuto Then
                Return CType(lTagItem, CGecoonline_DatoRicevuto)
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds an information message in three blocks: the parent reference, then the operation name
    ''' with the lower-cased type name, then the object reference. The first two blocks are each
    ''' followed by a blank line.
    ''' </summary>
    Public Sub VisualizzaDettaglioDaApprovare()

        Dim lTmSchedaLavoro As CGecoonline_DatoRicevuto
        lTmSchedaLavoro = GetDettaglioDaApprovare()

        If lTmSchedaLavoro Is Nothing Then Exit Sub

        Dim lTemp As String
        lTemp = ""

        Dim lTxt As String
        lTxt = ""

        ' lTemp goes to CalcolaRiferimentoPadre and its value afterwards is appended; the same
        ' variable is reused for the object reference below.
        lTmSchedaLavoro.CalcolaRiferimentoPadre(lTemp)
        lTxt = FunzioniGlobali.Txt_ConcatenaStringa(lTxt, lTemp, vbNewLine & vbNewLine, False)

        lTxt = FunzioniGlobali.Txt_ConcatenaStringa(lTxt, FunzioniEStampeBralaTix.Enum_GetNomeItem(GetType(eGecoonline_DatiRicevuti_Operazione), lTmSchedaLavoro.TipoOperazione) & " " & lTmSchedaLavoro.GetNomeTipo.ToLower, vbNewLine & vbNewLine, False)

        lTmSchedaLavoro.CalcolaRiferimentoOggetto(lTemp)
        lTxt = FunzioniGlobali.Txt_ConcatenaStringa(lTxt, lTemp, vbNewLine, False)

        FunzioniGlobali.MSMsgBox(lTxt, , MsgBoxStyle.Information)

    End Sub
    ''' <summary>
    ''' Already-approved rows open their database data through VisualizzaDatoDB instead of a text
    ''' summary.
    ''' </summary>
    Public Sub VisualizzaDettaglioGiàApprovato()

        Dim lTmSchedaLavoro As CGecoonline_DatoRicevuto
        lTmSchedaLavoro = GetDettaglioGiàApprovato()

        If lTmSchedaLavoro Is Nothing Then Exit Sub

        lTmSchedaLavoro.VisualizzaDatoDB()

    End Sub
    Private Sub lvwDatiDaApprovare_DoubleClick(sender As Object, e As EventArgs) Handles lvwDatiDaApprovare.DoubleClick
        VisualizzaDettaglioDaApprovare()
    End Sub
    Private Sub lvwDatiDaApprovare_ItemChecked(sender As Object, e As ItemCheckedEventArgs) Handles lvwDatiDaApprovare.ItemChecked
        ' Skipped during RefreshlvwDatiDaApprovare, which calls AggiornaStatoForm itself once the
        ' rebuild is done.
        If mAbilitaLvwDaApprovareChecked = True Then
            AggiornaStatoForm()
        End If
    End Sub
    Private Sub lvwDatiDaApprovare_KeyUp(sender As Object, e As KeyEventArgs) Handles lvwDatiDaApprovare.KeyUp
        If e.KeyCode = Keys.Enter Then
            VisualizzaDettaglioDaApprovare()
        End If
    End Sub
    Private Sub lvwDatiDaApprovare_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwDatiDaApprovare.SelectedIndexChanged

        ' Evento che scatena la "vista" del contesto selezionato
        AggiornaStatoForm()

    End Sub
    Private Sub cmdApprovaDatoRicevuto_Click(sender As Object, e As EventArgs) Handles cmdApprovaDatoRicevuto.Click

        FunzioniEStampeBralaTix.MainController.IsDebugging()

        ' The confirmation names how many items are checked; any answer but Yes leaves everything
        ' unchanged.
        If FunzioniGlobali.MSMsgBox("Si desidera approvare " & FunzioniGlobali.Txt_SingolarePlurale(mDatiRicevuti.DaApprovare.Selezionati.Count, "elemento ricevuto", "elementi ricevuti", "", True) & " dal sito?", , MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Exit Sub

        Dim lCollection As CPerCollection
        ' ApprovaDatiRicevuti returns the elements it touched; an empty collection means no
        ' download and no summary.
        lCollection = mDatiRicevuti.ApprovaDatiRicevuti(mDatiRicevuti.DaApprovare.Selezionati, False)

        If lCollection.Count > 0 Then

            ' Only the to-approve data is downloaded again. RiscaricaDatiDaSito still rebuilds
            ' both lists, and may then switch to the already-approved panel.
            RiscaricaDatiDaSito(True, False)


            Dim lListaMsg As New List(Of CMessaggio)
            Dim lMessaggio As CMessaggio

            Dim lLinkElement As CPerElement

            ' Each approved element becomes one message with its long description and table
            ' description. Oggetto keeps a reference to the element itself.
            For Each lLinkElement In lCollection
                lMessaggio = New CMessaggio(My.Resources.Lvw_Info16, lLinkElement.SysDescrizioneLunga, lLinkElement.DescrizioneTabella)
                lMessaggio.Oggetto = lLinkElement
                lListaMsg.Add(lMessaggio)
            Next

            If lListaMsg.Count > 0 Then
                Dim lFrmMsg As New frmMessaggio
                With lFrmMsg
                    .Carica(eTipoFrmMessaggio.ListaMessaggi, _
                            lListaMsg, _
                            "RIEPILOGO DATI APPROVATI", _
                            , _
                            "Elenco dati approvati", _
                            "Dettagli", _
                            FunzioniEStampeBralaTix.MainController.MainForm)
                End With
            End If
        End If

    End Sub
    Private Sub cmdIgnoraDatoRicevuto_Click(sender As Object, e As EventArgs) Handles cmdIgnoraDatoRicevuto.Click

        Dim lMotivo As String
        lMotivo = ""

        Dim lFrm As New frmChiediTesto
        ' The dialog offers the annulment catalogue and a default text; an empty result means no
        ' reason was given.
        lMotivo = lFrm.Mostra( _
                    "ANNULLAMENTO MODIFICHE", _
                    "Annullamento modifiche ricevute dal sito internet", _
                    "Indicare il motivo per cui i dati verranno ignorati", , , _
                    eCausaliCatalogoTesti.Annullamento, _
                    "Annullato dall'amministratore", _
                    )

        ' The extra confirmation is asked only for an empty reason, because AndAlso skips the
        ' message box when a reason exists.
        If lMotivo = "" AndAlso FunzioniGlobali.MSMsgBox("Si desidera annullare queste segnalazioni senza indicare una motivazione?", , MsgBoxStyle.Question Or MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Exit Sub

        ' The data is downloaded again only when the annulment reports success.
        If mDatiRicevuti.AnnullaDatiRicevuti(lMotivo, mDatiRicevuti.DaApprovare.Selezionati) = True Then
            RiscaricaDatiDaSito(True, False)
        End If

    End Sub
    Public Sub RiscaricaDatiDaSito(pDaApprovare As Boolean, pGiàApprovati As Boolean)

        ' The log is cleared first, so messages collected afterwards belong only to this
        ' synchronisation.
        FunzioniEStampeBralaTix.MainGecoonline.LOG.Clear()

        ' The two flags choose which data sets are downloaded; both lists are rebuilt below in any
        ' case.
        FunzioniEStampeBralaTix.MainGecoonline.InviaRicevi.Sincronizza_ScaricaDatiModificati(pDaApprovare, pGiàApprovati)

        RefreshlvwDatiDaApprovare()
        RefreshlvwDatiGiàApprovati()

        DoVisualizzaPannello()

    End Sub
    ''' <summary>
    ''' Moves to the already-approved panel through its button whenever that set has items, for
    ''' example a count of 2 after an approval. It never switches back to the to-approve panel.
    ''' </summary>
    Public Sub DoVisualizzaPannello()
        If mDatiRicevuti.GiàApprovati().Count > 0 Then
            cmdGiàApprovati.PerformClick()
        End If
    End Sub
    Private Sub mnuAllegato_Mostra_Click(sender As Object, e As EventArgs) Handles mnuAllegato_Mostra.Click

        ' Attachment items are visible only for Download_Allegato_Generico rows (see
        ' AggiornaStatoForm). The assignment below yields Nothing for any other row type or when
        ' no row is selected.
        Dim lDato As CGecoonline_DatoRicevuto_AllegatoGenerico

        If mPannelloAttivo = ePannello.ePnl_GiàApprovati Then
            lDato = TryCast(GetDettaglioGiàApprovato(), CGecoonline_DatoRicevuto_AllegatoGenerico)
        Else
            lDato = TryCast(GetDettaglioDaApprovare(), CGecoonline_DatoRicevuto_AllegatoGenerico)
        End If

        If lDato Is Nothing Then Exit Sub

        ' The attachment's IdEsterno identifies the web document; the extension taken from
        ' NomeFile includes its leading dot.
        Dim lAllegato As CAllegato = lDato.LinkOggettoDaWeb

        ' The log window is started before the call; afterwards it is either filled with LOG
        ' messages or closed.
        FunzioniEStampeBralaTix.MainGecoonline.InizializzaFrmLog()

        Dim lShw As Boolean = FunzioniEStampeBralaTix.MainGecoonline.MostraDocumentoWeb(lAllegato.IdEsterno, My.Computer.FileSystem.GetFileInfo(lDato.NomeFile).Extension, "Mostra documento")

        ' Any log message is shown as a list. With an empty log, the log window closes only if the
        ' document was shown and the InviaRicevi_ChiudiLogSeOK setting is on.
        If FunzioniEStampeBralaTix.MainGecoonline.LOG.Count > 0 Then
            Dim lFrmMsg As New frmMessaggio
            With lFrmMsg
                .Carica(eTipoFrmMessaggio.ListaMessaggi, _
                              FunzioniEStampeBralaTix.MainGecoonline.LOG, _
                              "ANTEPRIMA ALLEGATO", _
                              , _
                              "Download allegato", _
                              "Dettagli", _
                              )

            End With

        ElseIf lShw = True AndAlso FunzioniEStampeBralaTix.MainGecoonline.ImpostazioniProgramma.InviaRicevi_ChiudiLogSeOK = True Then
            FunzioniEStampeBralaTix.MainGecoonline.TerminaFrmLog()
        End If

    End Sub
    Private Sub mnuAllegato_Scarica_Click(sender As Object, e As EventArgs) Handles mnuAllegato_Scarica.Click

        Dim lDato As CGecoonline_DatoRicevuto_AllegatoGenerico

        If mPannelloAttivo = ePannello.ePnl_GiàApprovati Then
            lDato = TryCast(GetDettaglioGiàApprovato(), CGecoonline_DatoRicevuto_AllegatoGenerico)
        Else
            lDato = TryCast(GetDettaglioDaApprovare(), CGecoonline_DatoRicevuto_AllegatoGenerico)
        End If

        If lDato Is Nothing Then Exit Sub

        Dim lAllegato As CAllegato = lDato.LinkOggettoDaWeb

        Dim lDlg As New SaveFileDialog
        Dim lPath As String = ""

        ' The dialog starts in My Documents with the received file name preselected.
        lDlg.DefaultExt = My.Computer.FileSystem.GetFileInfo(lDato.NomeFile).Extension
        If lDlg.DefaultExt <> "" Then
            lDlg.Filter = String.Concat("*.", lDlg.DefaultExt, "|*.", lDlg.DefaultExt)
        End If
        lDlg.InitialDirectory = FunzioniEStampeBralaTix.GetCartellaMyDocument()
        lDlg.FileName = lDato.NomeFile

        If lDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            If lDlg.FileName <> "" Then
                lPath = lDlg.FileName
            End If
        End If

        ' Cancelling, or confirming an empty name, exits before any download starts.
        If lPath = "" Then Exit Sub

        FunzioniEStampeBralaTix.MainGecoonline.InizializzaFrmLog()

        ' The document is saved at the chosen path. Only after a successful download is the user
        ' offered the containing folder, found with GetParentPath.
        Dim lDwn As Boolean = FunzioniEStampeBralaTix.MainGecoonline.ScaricaDocumento(lAllegato.IdEsterno, lPath, "Download documento", False)

        If lDwn = True Then
            If FunzioniGlobali.MSMsgBox("Si desidera visualizzare la cartella in cui è stato scaricato il file?", , MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                FunzioniEStampeBralaTix.MSShell_ApriCartella(My.Computer.FileSystem.GetParentPath(lPath), AppWinStyle.NormalFocus)
            End If
        End If

        ' Same rule as for showing: log messages win; otherwise the log window closes on success
        ' when the setting asks for it.
        If FunzioniEStampeBralaTix.MainGecoonline.LOG.Count > 0 Then
            Dim lFrmMsg As New frmMessaggio
            With lFrmMsg
                .Carica(eTipoFrmMessaggio.ListaMessaggi, _
                        FunzioniEStampeBralaTix.MainGecoonline.LOG, _
                        "DOWNLOAD DOCUMENTO",
                        , _
                        "Download documento",
                        "Dettagli")
            End With
        ElseIf lDwn = True AndAlso FunzioniEStampeBralaTix.MainGecoonline.ImpostazioniProgramma.InviaRicevi_ChiudiLogSeOK = True Then
            FunzioniEStampeBralaTix.MainGecoonline.TerminaFrmLog()
        End If


    End Sub
    ''' <summary>
    ''' Opens the database object linked to the selected row of the active panel for editing.
    ''' </summary>
    Private Sub mnuMostraPadre_Click(sender As Object, e As EventArgs) Handles mnuMostraPadre.Click
        Dim lTmSchedaLavoro As CGecoonline_DatoRicevuto

        If mPannelloAttivo = ePannello.ePnl_GiàApprovati Then
            lTmSchedaLavoro = GetDettaglioGiàApprovato()
        Else
            lTmSchedaLavoro = GetDettaglioDaApprovare()
        End If

        If lTmSchedaLavoro Is Nothing Then Exit Sub

        Dim lElement As CPerElement = lTmSchedaLavoro.GetOggettoDBDaVisualizzare

        If FunzioniFrameWorkMS.AssignedAndSet(lElement) = True Then

            ' Persistence is forced on the element before RichiamaModifica opens it.
            lElement.ForzaPersistenza = True

            lElement.RichiamaModifica()
            Exit Sub

        End If


    End Sub
    Private Sub cmdDaApprovare_Click(sender As Object, e As EventArgs) Handles cmdDaApprovare.Click
        ' The panel buttons only switch the visible panel; no data is downloaded.
        VisualizzaPannello(ePannello.ePnl_DaApprovare)
    End Sub
    Private Sub cmdGiàApprovati_Click(sender As Object, e As EventArgs) Handles cmdGiàApprovati.Click
        VisualizzaPannello(ePannello.ePnl_GiàApprovati)
    End Sub
    Private Sub lvwDatiGiàApprovati_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwDatiGiàApprovati.SelectedIndexChanged
        ' Keeps the menu state in line with the already-approved list, as the to-approve list's
        ' handler does.
        AggiornaStatoForm()
    End Sub
    Private Sub lvwDatiGiàApprovati_DoubleClick(sender As Object, e As EventArgs) Handles lvwDatiGiàApprovati.DoubleClick
        VisualizzaDettaglioGiàApprovato()
    End Sub
    Private Sub lvwDatiGiàApprovati_KeyUp(sender As Object, e As KeyEventArgs) Handles lvwDatiGiàApprovati.KeyUp
        If e.KeyCode = Keys.Enter Then
            VisualizzaDettaglioGiàApprovato()
        End If
    End Sub

    ''' <summary>
    ''' Adds to the selection every to-approve item that is a work-sheet intervention whose
    ''' PropostaDiIncaricoCompletatoConSuccesso is True. Other items keep their current selection,
    ''' since nothing is deselected.
    ''' </summary>
    Private Sub mnuSelezionaInterventiConclusivi_Click(sender As Object, e As EventArgs) Handles mnuSelezionaInterventiConclusivi.Click

        Dim lDatoRicevuto As CGecoonline_DatoRicevuto

        For Each lDatoRicevuto In mDatiRicevuti.DaApprovare
            If TypeOf lDatoRicevuto Is CGecoonline_DatoRicevuto_SchedaLavoro_Intervento Then
                If CType(lDatoRicevuto, CGecoonline_DatoRicevuto_SchedaLavoro_Intervento).PropostaDiIncaricoCompletatoConSuccesso = True Then
                    mDatiRicevuti.DaApprovare.SettaInSelezionati(lDatoRicevuto, True)
                End If
            End If
        Next

        ' The list is rebuilt so the new selection appears as checkboxes, and AggiornaStatoForm
        ' then updates the Approve and Ignore buttons.
        RefreshlvwDatiDaApprovare()

    End Sub
End Class
