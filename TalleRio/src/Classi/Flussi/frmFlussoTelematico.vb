''' <summary>
''' I flussi telematici di una origine (rendicontazione RH, liste incassi CSV, Freccia, premarcati, PagoPA) o un
''' solo flusso: in alto i flussi, sotto le disposizioni del flusso scelto. Da qui si importa un file, si elimina un
''' flusso e si elaborano le disposizioni selezionate (incassi, spese, ordini di pagamento, PagoPA).
''' L'oggetto mostrato (CFlussiTelematici o CFlussoTelematico) viene dal controller.
''' </summary>
Public Class frmFlussoTelematico
    Inherits Form

    ''' <summary>
    ''' Shown sets at most one of mElenco and mFlussoSingolo, according to the caller's type. If the
    ''' caller is neither type, both stay Nothing and the form shows no flows.
    ''' </summary>
    Private mElenco As CFlussiTelematici
    Private mFlussoSingolo As CFlussoTelematico
    ''' <summary>
    ''' Flows shown in the upper list. CaricaFlussi rebuilds it from whichever of the two fields is
    ''' set, and cmdAggiorna walks it to reset each flow's cache.
    ''' </summary>
    Private mFlussi As New List(Of CFlussoTelematico)

    Friend WithEvents lblTitolo As Label
    Friend WithEvents pnlPulsanti As Panel
    Friend WithEvents cmdImporta As Button
    Friend WithEvents cmdAggiorna As Button
    Friend WithEvents cmdElimina As Button
    Friend WithEvents splFlussi As SplitContainer
    Friend WithEvents lvwFlussi As ListView
    Friend WithEvents lvwDisposizioni As ListView
    Friend WithEvents pnlElabora As Panel
    Friend WithEvents cmdIncassi As Button
    Friend WithEvents cmdSpese As Button
    Friend WithEvents cmdOrdiniPagamento As Button
    Friend WithEvents cmdPagoPA As Button
    Friend WithEvents cmdFreccia As Button
    Friend WithEvents cmdChiudi As Button

    Public Sub New()
        MyBase.New()
        Me.Text = "Flussi telematici"
        Me.Size = New Size(980, 640)
        Me.StartPosition = FormStartPosition.CenterScreen

        lblTitolo = New Label With {.Dock = DockStyle.Top, .Height = 28, .Font = New Font(Me.Font.FontFamily, 11, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft}

        pnlPulsanti = New Panel With {.Dock = DockStyle.Top, .Height = 34}
        cmdImporta = New Button With {.Text = "Importa file...", .Width = 120, .Left = 4, .Top = 4}
        cmdAggiorna = New Button With {.Text = "Aggiorna", .Width = 100, .Left = 130, .Top = 4}
        cmdElimina = New Button With {.Text = "Elimina flusso", .Width = 110, .Left = 236, .Top = 4}
        pnlPulsanti.Controls.AddRange(New Control() {cmdImporta, cmdAggiorna, cmdElimina})

        ' MultiSelect is off, so GetFlussoSelezionato can take SelectedItems(0) as the one flow in
        ' use.
        lvwFlussi = New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False, .MultiSelect = False}
        lvwFlussi.Columns.Add("Data", 120)
        lvwFlussi.Columns.Add("Descrizione", 360)
        lvwFlussi.Columns.Add("File", 260)
        lvwFlussi.Columns.Add("Disposizioni", 90, HorizontalAlignment.Right)

        ' Multiple selection lets an elaboration be limited to some disposizioni.
        ' GetDisposizioniSelezionate falls back to all rows when none is selected.
        lvwDisposizioni = New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False, .MultiSelect = True, .CheckBoxes = False}
        lvwDisposizioni.Columns.Add("Nominativo", 200)
        lvwDisposizioni.Columns.Add("Data valuta", 90)
        lvwDisposizioni.Columns.Add("Importo", 100, HorizontalAlignment.Right)
        lvwDisposizioni.Columns.Add("Causale", 160)
        lvwDisposizioni.Columns.Add("Descrizione", 300)
        lvwDisposizioni.Columns.Add("Stato", 90)

        splFlussi = New SplitContainer With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal}
        splFlussi.Panel1.Controls.Add(lvwFlussi)
        splFlussi.Panel2.Controls.Add(lvwDisposizioni)

        pnlElabora = New Panel With {.Dock = DockStyle.Bottom, .Height = 38}
        cmdIncassi = New Button With {.Text = "Registra incassi", .Width = 130, .Left = 4, .Top = 6}
        cmdSpese = New Button With {.Text = "Crea spese", .Width = 110, .Left = 140, .Top = 6}
        cmdOrdiniPagamento = New Button With {.Text = "Conferma ordini di pagamento", .Width = 200, .Left = 256, .Top = 6}
        cmdPagoPA = New Button With {.Text = "Incassa PagoPA", .Width = 120, .Left = 462, .Top = 6}
        cmdFreccia = New Button With {.Text = "Incassa Freccia", .Width = 120, .Left = 588, .Top = 6}
        cmdChiudi = New Button With {.Text = "Chiudi", .Width = 90, .Top = 6, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        ' Left is computed from the panel's width at construction. The right anchor then keeps
        ' that gap to the right edge when docking resizes the panel.
        cmdChiudi.Left = pnlElabora.Width - cmdChiudi.Width - 6
        pnlElabora.Controls.AddRange(New Control() {cmdIncassi, cmdSpese, cmdOrdiniPagamento, cmdPagoPA, cmdFreccia, cmdChiudi})

        ' Docked controls added later are laid out first. So lblTitolo takes the top edge,
        ' pnlPulsanti sits under it, pnlElabora takes the bottom and splFlussi fills the rest;
        ' changing this order changes the layout.
        Me.Controls.Add(splFlussi)
        Me.Controls.Add(pnlElabora)
        Me.Controls.Add(pnlPulsanti)
        Me.Controls.Add(lblTitolo)
        Me.CancelButton = cmdChiudi
    End Sub

    ''' <summary>
    ''' Runs on Shown, after construction, to ask the controller which object the form was opened
    ''' for. Import is offered only when the form shows a list of flows.
    ''' </summary>
    Private Sub frmFlussoTelematico_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Dim vOggetto As Object = MainController.TrovaCaller(Me)
        If TypeOf vOggetto Is CFlussiTelematici Then
            mElenco = CType(vOggetto, CFlussiTelematici)
            lblTitolo.Text = mElenco.CreaDescrizioneBreve
        ElseIf TypeOf vOggetto Is CFlussoTelematico Then
            mFlussoSingolo = CType(vOggetto, CFlussoTelematico)
            lblTitolo.Text = mFlussoSingolo.CreaDescrizioneBreve
            cmdImporta.Visible = False
        End If
        CaricaFlussi()
    End Sub

    ''' <summary>L'origine dei flussi dell'elenco (la prima scelta), o Nothing.</summary>
    Private Function GetOrigine() As CCatalogo
        ' Only the first of the list's origins is used, so a list with several origins imports
        ' with the class and folder of the first.
        If mElenco IsNot Nothing AndAlso mElenco.Origini.Count > 0 Then Return CType(mElenco.Origini.Element(0), CCatalogo)
        If mFlussoSingolo IsNot Nothing Then Return mFlussoSingolo.LinkOrigine
        Return Nothing
    End Function

    Private Sub CaricaFlussi()
        mFlussi.Clear()
        If mElenco IsNot Nothing Then
            ' Each detail row of the list contributes its linked flow, in the list's order.
            For Each vDett As CFlussiTelematici_Dettaglio In mElenco.Dettagli
                mFlussi.Add(vDett.LinkFlusso)
            Next
        ElseIf mFlussoSingolo IsNot Nothing Then
            mFlussi.Add(mFlussoSingolo)
        End If
        lvwFlussi.BeginUpdate()
        lvwFlussi.Items.Clear()
        For Each vFlusso As CFlussoTelematico In mFlussi
            Dim vItem As New ListViewItem(FormattaData(vFlusso.Data, eTipoFormatoData.eFTD_ItalianoCorto))
            vItem.SubItems.Add(vFlusso.Descrizione)
            vItem.SubItems.Add(vFlusso.NomeFile)
            ' The count calls GetDisposizioni on every flow while the list is filled.
            vItem.SubItems.Add(vFlusso.GetDisposizioni().Count.ToString)
            vItem.Tag = vFlusso
            lvwFlussi.Items.Add(vItem)
        Next
        lvwFlussi.EndUpdate()
        ' Selecting the first row raises SelectedIndexChanged, which loads that flow's
        ' disposizioni. With no rows no event fires, so CaricaDisposizioni is called directly to
        ' empty the lower grid and disable the buttons.
        If lvwFlussi.Items.Count > 0 Then lvwFlussi.Items(0).Selected = True Else CaricaDisposizioni()
    End Sub

    Private Function GetFlussoSelezionato() As CFlussoTelematico
        If lvwFlussi.SelectedItems.Count = 0 Then Return Nothing
        Return CType(lvwFlussi.SelectedItems(0).Tag, CFlussoTelematico)
    End Function

    Private Sub CaricaDisposizioni()
        lvwDisposizioni.BeginUpdate()
        lvwDisposizioni.Items.Clear()
        Dim vFlusso As CFlussoTelematico = GetFlussoSelezionato()
        If vFlusso IsNot Nothing Then
            For Each vDisp As CFlussoTelematico_Disposizione In vFlusso.GetDisposizioni()
                Dim vItem As New ListViewItem(vDisp.GetRagioneSociale)
                Dim vData As Date = vDisp.GetDataValuta(False)
                ' A value date equal to Date.MinValue is shown as an empty cell, not as a date.
                vItem.SubItems.Add(If(vData = Date.MinValue, "", FormattaData(vData, eTipoFormatoData.eFTD_ItalianoCorto)))
                vItem.SubItems.Add(FormattaValuta(vDisp.GetImporto, True))
                vItem.SubItems.Add(Txt_ConcatenaStringa(vDisp.GetCausale, vDisp.GetDescrizioneCausale, " - "))
                vItem.SubItems.Add(vDisp.GetDescrizioneCompleta)
                ' Underscores in the state name become spaces, so a name such as Già_Elaborata
                ' reads Già Elaborata.
                vItem.SubItems.Add(vDisp.Stato.ToString.Replace("_", " "))
                vItem.Tag = vDisp
                lvwDisposizioni.Items.Add(vItem)
            Next
        End If
        lvwDisposizioni.EndUpdate()
        ' Incassi works on any selected flow; the other elaborations work only on rendicontazione
        ' flows. Deletion is offered only when the form shows a list, not a single flow.
        Dim vRendicontazione As Boolean = TypeOf vFlusso Is CFlussoTelematicoRendicontazione
        cmdIncassi.Enabled = vFlusso IsNot Nothing
        cmdSpese.Enabled = vRendicontazione
        cmdOrdiniPagamento.Enabled = vRendicontazione
        cmdPagoPA.Enabled = vRendicontazione
        cmdFreccia.Enabled = vRendicontazione
        cmdElimina.Enabled = vFlusso IsNot Nothing AndAlso mElenco IsNot Nothing
    End Sub

    ''' <summary>Le disposizioni selezionate (tutte se nessuna è selezionata).</summary>
    Private Function GetDisposizioniSelezionate() As CPerCollection
        Dim vRis As New CPerCollection(GetType(CFlussoTelematico_Disposizione))
        ' Both collections are cast to IEnumerable so the two branches of If share one type. With
        ' nothing selected, every row of the grid is taken.
        Dim vItems As IEnumerable = If(lvwDisposizioni.SelectedItems.Count > 0, CType(lvwDisposizioni.SelectedItems, IEnumerable), CType(lvwDisposizioni.Items, IEnumerable))
        For Each vItem As ListViewItem In vItems
            vRis.AggiungiNuovo(CType(vItem.Tag, CFlussoTelematico_Disposizione), -1, Nothing, True, Nothing, True)
        Next
        Return vRis
    End Function

    Private Sub lvwFlussi_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwFlussi.SelectedIndexChanged
        CaricaDisposizioni()
    End Sub

    Private Sub cmdAggiorna_Click(sender As Object, e As EventArgs) Handles cmdAggiorna.Click
        ' Each flow's cache is reset before the rebuild, so counts and disposizioni are read again
        ' rather than reused.
        For Each vFlusso As CFlussoTelematico In mFlussi
            vFlusso.ResettaCache()
        Next
        CaricaFlussi()
    End Sub

    ''' <summary>Importa un file dell'origine dell'elenco con la classe di flusso di quella origine.</summary>
    Private Sub cmdImporta_Click(sender As Object, e As EventArgs) Handles cmdImporta.Click
        Dim vOrigine As CCatalogo = GetOrigine()
        If Not AssignedAndSet(vOrigine) Then
            MSMsgBox("Origine dei flussi non indicata", Me, MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        ' GetClasseFlusso chooses the flow class from the origin, and reflection builds it. The
        ' class must derive from CFlussoTelematico, or the CType fails.
        Dim vFlusso As CFlussoTelematico = CType(Activator.CreateInstance(CFlussiTelematici.GetClasseFlusso(vOrigine)), CFlussoTelematico)
        vFlusso.LinkOrigine = vOrigine
        ' The type is set to Ritorno only when the new flow has none, so a class that sets its own
        ' type keeps it.
        If Not AssignedAndSet(vFlusso.LinkTipo) Then vFlusso.LinkTipo = MainGestoreFlussiTelematici.GetCatalogoTipo(eTipoBollettinoTelematico.Ritorno)
        Using vDlg As New OpenFileDialog
            vDlg.Title = "Selezionare il flusso da importare"
            vDlg.Filter = "Flussi|*.txt;*.csv;*.cbi;*.rh|Tutti i file|*.*"
            vDlg.InitialDirectory = vFlusso.GetCartellaImportaFlusso
            If vDlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ' The wait cursor is restored in Finally even when the import throws. The exception
            ' then propagates, and the lists are not reloaded.
            Me.Cursor = Cursors.WaitCursor
            Try
                vFlusso.ImportaFlusso(vDlg.FileName, True)
            Finally
                Me.Cursor = Cursors.Default
            End Try
        End Using
        CaricaFlussi()
    End Sub

    Private Sub cmdElimina_Click(sender As Object, e As EventArgs) Handles cmdElimina.Click
        Dim vFlusso As CFlussoTelematico = GetFlussoSelezionato()
        If vFlusso Is Nothing Then Exit Sub
        ' Every disposizione is checked before confirmation is asked. A single one that cannot be
        ' deleted stops the whole deletion.
        For Each vDisp As CFlussoTelematico_Disposizione In vFlusso.GetDisposizioni()
            If Not vDisp.PuòEssereCancellata Then
                MSMsgBox("Il flusso ha disposizioni già registrate e non si può eliminare", Me, MsgBoxStyle.Exclamation)
                Exit Sub
            End If
        Next
        ' DefaultButton2 makes No the default answer, so pressing Enter does not delete.
        If MSMsgBox("Si desidera eliminare il flusso " & vFlusso.CreaDescrizioneBreve & "?", Me, MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.Yes Then
            vFlusso.Elimina(True, False)
            CaricaFlussi()
        End If
    End Sub

    ''' <summary>
    ''' Shared path of the rendicontazione buttons. The action gets the selected flow and the
    ''' selected (or all) disposizioni. A flow of another class is skipped silently, and the
    ''' action's Boolean result is not used here.
    ''' </summary>
    Private Sub Elabora(pAzione As Func(Of CFlussoTelematicoRendicontazione, CPerCollection, Boolean))
        Dim vFlusso As CFlussoTelematicoRendicontazione = TryCast(GetFlussoSelezionato(), CFlussoTelematicoRendicontazione)
        If vFlusso Is Nothing Then Exit Sub
        Me.Cursor = Cursors.WaitCursor
        Try
            pAzione(vFlusso, GetDisposizioniSelezionate())
        Finally
            Me.Cursor = Cursors.Default
        End Try
        ' After the action, the flow's cache is reset and the lower grid reloaded so the Stato
        ' column shows the new states. If the action throws, this refresh is skipped.
        vFlusso.ResettaCache()
        CaricaDisposizioni()
    End Sub

    ''' <summary>
    ''' A rendicontazione flow creates incassi from the chosen disposizioni. Any other flow runs
    ''' AzioneDopoImportazione on the whole flow, ignoring the selection, and is reloaded without
    ''' resetting its cache.
    ''' </summary>
    Private Sub cmdIncassi_Click(sender As Object, e As EventArgs) Handles cmdIncassi.Click
        Dim vFlusso As CFlussoTelematico = GetFlussoSelezionato()
        If TypeOf vFlusso Is CFlussoTelematicoRendicontazione Then
            Elabora(Function(f, d) f.CreaIncassi(d))
        ElseIf vFlusso IsNot Nothing Then
            vFlusso.AzioneDopoImportazione(True, True)
            CaricaDisposizioni()
        End If
    End Sub

    Private Sub cmdSpese_Click(sender As Object, e As EventArgs) Handles cmdSpese.Click
        ' The spese are created only from the chosen disposizioni, with the same refresh as the
        ' other elaborations.
        Elabora(Function(f, d) f.CreaRendiconto(d, True))
    End Sub

    Private Sub cmdOrdiniPagamento_Click(sender As Object, e As EventArgs) Handles cmdOrdiniPagamento.Click
        Elabora(Function(f, d) f.ConfermaOrdiniDiPagamento(d))
    End Sub

    Private Sub cmdPagoPA_Click(sender As Object, e As EventArgs) Handles cmdPagoPA.Click
        Elabora(Function(f, d) f.IncassaBollettiniPagoPA(d))
    End Sub

    Private Sub cmdFreccia_Click(sender As Object, e As EventArgs) Handles cmdFreccia.Click
        Elabora(Function(f, d) f.IncassaFreccia(d))
    End Sub

    Private Sub cmdChiudi_Click(sender As Object, e As EventArgs) Handles cmdChiudi.Click
        Me.Close()
    End Sub

End Class
