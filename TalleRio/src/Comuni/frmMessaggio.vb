Imports System.IO

''' <summary>
''' Shows a log (List(Of CMessaggio)) as a list grouped by each message's Gruppo, with the
''' message icons; the selected message's text and references appear in the details pane.
''' With an MDI parent the window opens as a child of it and the code goes on (so the user can
''' correct the listed objects meanwhile); without one it is modal.
''' </summary>
Public Class frmMessaggio
    Inherits Form

    ''' <summary>Action offered by the window's "Procedi" button, called with the data given to Carica.</summary>
    Public Delegate Sub DelegatoAzione(ByVal pDato As Object)

    Private ReadOnly lblTitolo As New Label
    Private ReadOnly lblSottotitolo As New Label
    ''' <summary>
    ''' Third header line, shown in italics; it carries pIntestazione.
    ''' </summary>
    Private ReadOnly lblIntestazione As New Label
    Private ReadOnly lvwMessaggi As New ListView
    Private ReadOnly imlIcone As New ImageList
    Private ReadOnly grpDettagli As New GroupBox
    Private ReadOnly txtDettagli As New TextBox
    Private ReadOnly cmdChiudi As New Button
    Private ReadOnly cmdCopia As New Button
    Private ReadOnly cmdSalva As New Button
    ''' <summary>
    ''' Hidden until Carica receives an action.
    ''' </summary>
    Private ReadOnly cmdAzione As New Button

    ''' <summary>
    ''' The log given to Carica. CaricaLista builds the list view from it, and GetTesto reads it
    ''' again for copy and save, so the copied text follows the log's order.
    ''' </summary>
    Private mLista As List(Of CMessaggio)
    Private mNomeFile As String = ""
    ''' <summary>
    ''' Written by GetTesto before every group heading except the first. It is added with no line
    ''' break of its own.
    ''' </summary>
    Private mSeparatoreGruppi As String = ""
    Private mDisabilitaCorrezioneErrori As Boolean
    ''' <summary>
    ''' Action and argument stored by Carica and used only by cmdAzione_Click.
    ''' </summary>
    Private mAzione As DelegatoAzione
    Private mDatoAzione As Object

    Public Sub New()
        Me.Text = "Messaggi"
        Me.Size = New Size(760, 520)
        Me.MinimumSize = New Size(420, 300)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ShowInTaskbar = False
        Me.KeyPreview = True

        ' Header panel: the three labels are stacked at y = 6, 26 and 42 inside its 62 pixels.
        Dim pnlTesta As New Panel With {.Dock = DockStyle.Top, .Height = 62, .BackColor = Color.White}
        lblTitolo.Font = New Font(Me.Font.FontFamily, 11, FontStyle.Bold)
        lblTitolo.SetBounds(10, 6, 700, 20)
        lblSottotitolo.SetBounds(10, 26, 700, 16)
        lblIntestazione.SetBounds(10, 42, 700, 16)
        lblIntestazione.Font = New Font(Me.Font, FontStyle.Italic)
        For Each l As Label In {lblTitolo, lblSottotitolo, lblIntestazione}
            ' Anchored left and right so the labels stretch with the window. AutoEllipsis cuts
            ' text that does not fit.
            l.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
            l.AutoEllipsis = True
            pnlTesta.Controls.Add(l)
        Next

        imlIcone.ImageSize = New Size(16, 16)
        imlIcone.ColorDepth = ColorDepth.Depth32Bit
        lvwMessaggi.Dock = DockStyle.Fill
        lvwMessaggi.View = View.Details
        lvwMessaggi.FullRowSelect = True
        lvwMessaggi.HideSelection = False
        lvwMessaggi.MultiSelect = False
        ' The list has a single column and no header row.
        lvwMessaggi.HeaderStyle = ColumnHeaderStyle.None
        lvwMessaggi.SmallImageList = imlIcone
        lvwMessaggi.ShowGroups = True
        lvwMessaggi.Columns.Add("Messaggio", 700)
        AddHandler lvwMessaggi.SelectedIndexChanged, AddressOf lvwMessaggi_SelectedIndexChanged
        AddHandler lvwMessaggi.DoubleClick, AddressOf lvwMessaggi_DoubleClick
        ' Keeps the one column as wide as the list minus 4 pixels, so no horizontal scroll bar
        ' appears, but never narrower than 100. For example, a client width of 600 gives a column
        ' of 596.
        AddHandler lvwMessaggi.Resize, Sub() If lvwMessaggi.Columns.Count > 0 Then lvwMessaggi.Columns(0).Width = Math.Max(100, lvwMessaggi.ClientSize.Width - 4)

        grpDettagli.Dock = DockStyle.Bottom
        grpDettagli.Height = 110
        grpDettagli.Text = "Dettagli"
        txtDettagli.Multiline = True
        ' Sized from the group box's initial size; the four-side anchor then makes it follow the
        ' box once the box is docked.
        txtDettagli.SetBounds(6, 18, grpDettagli.Width - 12, grpDettagli.Height - 24)
        txtDettagli.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom
        txtDettagli.ReadOnly = True
        txtDettagli.ScrollBars = ScrollBars.Vertical
        grpDettagli.Controls.Add(txtDettagli)

        Dim pnlPulsanti As New Panel With {.Dock = DockStyle.Bottom, .Height = 40}
        cmdChiudi.Text = "Chiudi"
        cmdCopia.Text = "Copia"
        cmdSalva.Text = "Salva..."
        cmdAzione.Text = "Procedi"
        cmdAzione.Visible = False
        ' Copia and Salva are placed from the left at x = 8 and x = 104, a step of 96.
        Dim vX As Integer = 8
        For Each b As Button In {cmdCopia, cmdSalva}
            b.SetBounds(vX, 8, 90, 26)
            pnlPulsanti.Controls.Add(b)
            vX += 96
        Next
        ' Positions are worked out from the panel's width before it is docked. The right anchor
        ' then keeps the same gap from the right edge as the panel widens.
        cmdChiudi.SetBounds(pnlPulsanti.Width - 98, 8, 90, 26)
        cmdChiudi.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        cmdAzione.SetBounds(pnlPulsanti.Width - 194, 8, 90, 26)
        cmdAzione.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlPulsanti.Controls.Add(cmdAzione)
        pnlPulsanti.Controls.Add(cmdChiudi)
        AddHandler cmdChiudi.Click, Sub() Me.Close()
        AddHandler cmdCopia.Click, Sub() Clipboard.SetText(GetTesto())
        AddHandler cmdSalva.Click, AddressOf cmdSalva_Click
        AddHandler cmdAzione.Click, AddressOf cmdAzione_Click
        ' Esc closes the window through Chiudi.
        Me.CancelButton = cmdChiudi

        ' Docking is laid out from the last control added to the first. The header and the button
        ' bar therefore take their edges first, the details box goes just above the buttons, and
        ' the filled list gets the space left over.
        Me.Controls.Add(lvwMessaggi)
        Me.Controls.Add(grpDettagli)
        Me.Controls.Add(pnlPulsanti)
        Me.Controls.Add(pnlTesta)
    End Sub

    ''' <summary>
    ''' Fills the window with the log and shows it.
    ''' pTitolo/pSottotitolo/pIntestazione head the window; pTitoloDettagli labels the details
    ''' pane; with pMDIParent the window is an MDI child, else modal. pNomeFile is the name
    ''' proposed when the log is saved; pSempreInPrimoPiano keeps the window on top;
    ''' pMostraDettagliSempre shows the details pane also for the list-only kinds;
    ''' pSeparatoreGruppi is written between groups in the copied/saved text; pSoloLettura hides
    ''' the save button. pCondominio/pEsercizio, when given, are named in the subtitle.
    ''' Double-clicking a message opens its Oggetto for correction unless
    ''' pDisabilitaCorrezioneErrori. pAzione, when given, is run with pDatoAzione by "Procedi".
    ''' </summary>
    Public Sub Carica(ByVal pTipo As eTipoFrmMessaggio, ByVal pLista As List(Of CMessaggio),
                      Optional ByVal pTitolo As String = "", Optional ByVal pSottotitolo As String = "",
                      Optional ByVal pIntestazione As String = "", Optional ByVal pTitoloDettagli As String = "Dettagli",
                      Optional ByVal pMDIParent As Form = Nothing, Optional ByVal pNomeFile As String = "",
                      Optional ByVal pSempreInPrimoPiano As Boolean = False, Optional ByVal pMostraDettagliSempre As Boolean = False,
                      Optional ByVal pSeparatoreGruppi As String = "", Optional ByVal pSoloLettura As Boolean = False,
                      Optional ByVal pCondominio As Object = Nothing, Optional ByVal pEsercizio As Object = Nothing,
                      Optional ByVal pDisabilitaCorrezioneErrori As Boolean = False,
                      Optional ByVal pAzione As DelegatoAzione = Nothing, Optional ByVal pDatoAzione As Object = Nothing)
        ' A Nothing log becomes an empty list, so CaricaLista and GetTesto can loop over it
        ' without checks.
        mLista = If(pLista, New List(Of CMessaggio))
        mNomeFile = If(pNomeFile, "")
        mSeparatoreGruppi = If(pSeparatoreGruppi, "")
        mDisabilitaCorrezioneErrori = pDisabilitaCorrezioneErrori
        mAzione = pAzione
        mDatoAzione = pDatoAzione

        ' The caption falls back to "Messaggi", while lblTitolo shows pTitolo even when it is
        ' empty.
        Me.Text = If(pTitolo <> "", pTitolo, "Messaggi")
        lblTitolo.Text = pTitolo
        Dim vSottotitolo As String = pSottotitolo
        If pCondominio IsNot Nothing Then vSottotitolo = Txt_ConcatenaStringa(vSottotitolo, pCondominio.ToString, " - ")
        If pEsercizio IsNot Nothing Then vSottotitolo = Txt_ConcatenaStringa(vSottotitolo, pEsercizio.ToString, " - ")
        lblSottotitolo.Text = vSottotitolo
        lblIntestazione.Text = pIntestazione
        grpDettagli.Text = If(pTitoloDettagli <> "", pTitoloDettagli, "Dettagli")
        ' The details pane is hidden only for TreeSenzaAnteprima, and only when
        ' pMostraDettagliSempre is off.
        grpDettagli.Visible = pMostraDettagliSempre OrElse pTipo <> eTipoFrmMessaggio.TreeSenzaAnteprima
        cmdSalva.Visible = Not pSoloLettura
        cmdAzione.Visible = pAzione IsNot Nothing
        Me.TopMost = pSempreInPrimoPiano

        ' The listed error kinds get the error icon and the listed warning kinds the warning icon;
        ' every other kind gets the information icon.
        Select Case pTipo
            Case eTipoFrmMessaggio.Errore, eTipoFrmMessaggio.Errori, eTipoFrmMessaggio.eTFM_Errore, eTipoFrmMessaggio.Eccezione, eTipoFrmMessaggio.Err_Esclamativo
                Me.Icon = SystemIcons.Error
            Case eTipoFrmMessaggio.Warning, eTipoFrmMessaggio.eTFM_Warning, eTipoFrmMessaggio.Avvertimento, eTipoFrmMessaggio.Verifica
                Me.Icon = SystemIcons.Warning
            Case Else
                Me.Icon = SystemIcons.Information
        End Select

        ' The list is filled before the window is shown, so the first message is already selected
        ' and its details shown when the window appears.
        CaricaLista()

        ' With an MDI container, Show returns at once and Carica ends while the window stays open.
        ' A visible non-MDI form becomes the owner of a modal dialog. A hidden form, or none,
        ' gives a modal dialog with no owner.
        If pMDIParent IsNot Nothing AndAlso pMDIParent.IsMdiContainer Then
            Me.MdiParent = pMDIParent
            Me.Show()
        ElseIf pMDIParent IsNot Nothing AndAlso pMDIParent.Visible Then
            Me.ShowDialog(pMDIParent)
        Else
            Me.ShowDialog()
        End If
    End Sub

    ''' <summary>Number of messages listed.</summary>
    Public ReadOnly Property NumeroMessaggi As Integer
        Get
            ' Counts list rows, which leave out Nothing entries of the log, so the count can be
            ' lower than the log's length.
            Return lvwMessaggi.Items.Count
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds everything from mLista. Items, groups and icons are all cleared first, so icon
    ''' indexes start again from 0.
    ''' </summary>
    Private Sub CaricaLista()
        lvwMessaggi.BeginUpdate()
        lvwMessaggi.Items.Clear()
        lvwMessaggi.Groups.Clear()
        imlIcone.Images.Clear()
        ' Keyed by the Image object itself, so an image shared by many messages is added to the
        ' image list once and reused by index.
        Dim vIndiciIcone As New Dictionary(Of Image, Integer)
        ' One ListViewGroup per Gruppo name, with Nothing treated as "". Groups are added in the
        ' order they first appear.
        Dim vGruppi As New Dictionary(Of String, ListViewGroup)

        For Each vMsg As CMessaggio In mLista
            If vMsg Is Nothing Then Continue For
            Dim vGruppo As ListViewGroup = Nothing
            Dim vNomeGruppo As String = If(vMsg.Gruppo, "")
            If Not vGruppi.TryGetValue(vNomeGruppo, vGruppo) Then
                ' The group key is the name; the unnamed group gets a blank header.
                vGruppo = New ListViewGroup(vNomeGruppo, If(vNomeGruppo = "", " ", vNomeGruppo))
                vGruppi.Add(vNomeGruppo, vGruppo)
                lvwMessaggi.Groups.Add(vGruppo)
            End If
            ' Messages in groups A, B, A give two groups, and the third message joins A. GetTesto,
            ' by contrast, writes a new A heading for it.
            Dim vItem As New ListViewItem(vMsg.Testo, vGruppo)
            If vMsg.Icona IsNot Nothing Then
                Dim vIndice As Integer
                If Not vIndiciIcone.TryGetValue(vMsg.Icona, vIndice) Then
                    imlIcone.Images.Add(vMsg.Icona)
                    vIndice = imlIcone.Images.Count - 1
                    vIndiciIcone.Add(vMsg.Icona, vIndice)
                End If
                vItem.ImageIndex = vIndice
            End If
            ' Bold messages get a bold copy of the list's font; the other items keep the default.
            If vMsg.Bold Then vItem.Font = New Font(lvwMessaggi.Font, FontStyle.Bold)
            ' An empty color means no background of its own, so the item keeps the list's default.
            If Not vMsg.Backcolor.IsEmpty Then vItem.BackColor = vMsg.Backcolor
            ' The Tag carries the message to the selection and double-click handlers.
            vItem.Tag = vMsg
            lvwMessaggi.Items.Add(vItem)
        Next
        lvwMessaggi.EndUpdate()
        ' Selecting the first item raises SelectedIndexChanged, which fills the details pane.
        If lvwMessaggi.Items.Count > 0 Then lvwMessaggi.Items(0).Selected = True
    End Sub

    Private Sub lvwMessaggi_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' With nothing selected the details pane is emptied.
        If lvwMessaggi.SelectedItems.Count = 0 Then
            txtDettagli.Text = ""
            Exit Sub
        End If
        Dim vMsg As CMessaggio = CType(lvwMessaggi.SelectedItems(0).Tag, CMessaggio)
        ' The details show the group on the first line, then the text, then "Importo: " with the
        ' currency amount when it is not zero, then the extra references, each on its own line.
        Dim vTesto As String = vMsg.Testo
        If vMsg.Gruppo <> "" Then vTesto = vMsg.Gruppo & vbCrLf & vTesto
        If vMsg.Importo <> 0 Then vTesto &= vbCrLf & "Importo: " & FormattaValuta(vMsg.Importo, True)
        If vMsg.RiferimentiAggiuntivi <> "" Then vTesto &= vbCrLf & vMsg.RiferimentiAggiuntivi
        txtDettagli.Text = vTesto
    End Sub

    Private Sub lvwMessaggi_DoubleClick(sender As Object, e As EventArgs)
        ' Double-click does nothing when correction is disabled or no message is selected.
        If mDisabilitaCorrezioneErrori OrElse lvwMessaggi.SelectedItems.Count = 0 Then Exit Sub
        Dim vMsg As CMessaggio = CType(lvwMessaggi.SelectedItems(0).Tag, CMessaggio)
        ' Messages whose Oggetto is missing or only a string have nothing to open.
        If vMsg.Oggetto Is Nothing OrElse TypeOf vMsg.Oggetto Is String Then Exit Sub
        ' When the object has no RichiamaModifica, the call raises MissingMemberException, which
        ' is caught here so the double-click has no effect.
        Try
            ' The listed objects are program records; their editor opens from here.
            vMsg.Oggetto.RichiamaModifica(Me, Me)
        Catch ex As MissingMemberException
        End Try
    End Sub

    ''' <summary>
    ''' Walks the log in order and writes a heading each time Gruppo changes, putting the separator
    ''' before every heading but the first. Lines inside a named group are indented four spaces. For
    ''' example, (A,"x"), (A,"y"), (B,"z") gives "A", "    x", "    y", then the separator, "B", "
    ''' z".
    ''' </summary>
    Private Function GetTesto() As String
        Dim vSb As New System.Text.StringBuilder
        Dim vGruppoPrecedente As String = Nothing
        For Each vMsg As CMessaggio In mLista
            If vMsg Is Nothing Then Continue For
            If vGruppoPrecedente Is Nothing OrElse vMsg.Gruppo <> vGruppoPrecedente Then
                If vGruppoPrecedente IsNot Nothing Then vSb.Append(mSeparatoreGruppi)
                If vMsg.Gruppo <> "" Then vSb.AppendLine(vMsg.Gruppo)
                vGruppoPrecedente = vMsg.Gruppo
            End If
            vSb.AppendLine(If(vMsg.Gruppo <> "", "    ", "") & vMsg.Testo)
        Next
        Return vSb.ToString
    End Function

    Private Sub cmdSalva_Click(sender As Object, e As EventArgs)
        Using vDlg As New SaveFileDialog
            vDlg.Filter = "File di testo (*.txt)|*.txt|Tutti i file (*.*)|*.*"
            ' The proposed name comes from mNomeFile, or from the window caption when it is empty.
            ' It is passed through FILE_FixName, and ".txt" is added.
            vDlg.FileName = FILE_FixName(If(mNomeFile <> "", mNomeFile, Me.Text)) & ".txt"
            If vDlg.ShowDialog(Me) = DialogResult.OK Then
                Dim vErrore As String = ""
                ' A failed write is reported with the error text returned by FILE_WriteAllText.
                If Not FILE_WriteAllText(vDlg.FileName, GetTesto(), False, vErrore) Then MSMsgBox(vErrore, Me, MsgBoxStyle.Exclamation)
            End If
        End Using
    End Sub

    Private Sub cmdAzione_Click(sender As Object, e As EventArgs)
        If mAzione Is Nothing Then Exit Sub
        ' The window closes only after the action returns. If the action throws, Close is not
        ' reached.
        mAzione.Invoke(mDatoAzione)
        Me.Close()
    End Sub

End Class
