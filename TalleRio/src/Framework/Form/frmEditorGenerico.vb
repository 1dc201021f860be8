''' <summary>
''' The editor that CreaForm builds for an element whose class has no form of its own. It is
''' made from the element's declaration: one row per field of ElencoCampi after the eight system
''' fields, captioned with the field's Descrizione (or its name), a combo for the links to a
''' catalogue or global list and a text with a choice button for the other links, a check box
''' for flags, a date picker for dates, a text box otherwise; then the calculated fields of
''' ElencoCampiNonPersistenti, read only; one grid per detail list of ElencoDettagli, with
''' buttons to add, open and remove rows; one button per procedure of ElencoOperazioni. For a
''' new element the fields of ElencoChiediCampi are asked first in a small form of the same
''' kind. Saving writes the controls into the fields and calls the element's salva; cancelling
''' calls Annulla; closing calls DoChiudiMaschera.
''' </summary>
Public Class frmEditorGenerico
    Inherits Form

    ''' <summary>
    ''' ElencoCampi index of the first field shown: indices 0 to 7 are the system fields, skipped
    ''' both in the editor's rows and in RiempiGriglia's columns.
    ''' </summary>
    Private Const cPrimoCampoUtente As Integer = 8

    Private fElemento As CPerElement
    ''' <summary>
    ''' True for the small form built by InizializzaCampiRichiesti: its save only closes with OK,
    ''' and the extra rows, the element's save and its closing are left out.
    ''' </summary>
    Private fSoloCampiRichiesti As Boolean
    ''' <summary>
    ''' The fields that have a row, in row order; AggiornaControlli shows them and ScriviTuttiICampi
    ''' writes them in this order.
    ''' </summary>
    Private ReadOnly fCampi As New List(Of CField)
    ''' <summary>
    ''' Each detail grid with the list it shows; RiempiGriglia(grid) and the detail buttons read the
    ''' list from here, and AggiornaSeMostra looks among its values.
    ''' </summary>
    Private ReadOnly fGriglie As New Dictionary(Of DataGridView, CPerCollection)
    ''' <summary>
    ''' Each procedure button with its procedure, so that AggiornaControlli can enable every button
    ''' from the procedure's Enabled.
    ''' </summary>
    Private ReadOnly fProcedure As New Dictionary(Of Button, CPerProcedura)
    ''' <summary>
    ''' Set while AggiornaControlli puts values into the controls, so that Validated events raised
    ''' meanwhile do not write them back into the fields.
    ''' </summary>
    Private fAggiornamentoInCorso As Boolean
    ''' <summary>The values of the fields when the editor opened: an element left as it was (its fields, no detail row left to save) is closed without asking.</summary>
    Private fValoriIniziali As List(Of Object)

    Private ReadOnly pnlCampi As New TableLayoutPanel
    Private ReadOnly tabDettagli As New TabControl
    Private ReadOnly pnlProcedure As New FlowLayoutPanel
    Private ReadOnly pnlPulsanti As New FlowLayoutPanel
    Friend WithEvents cmdSalva As New Button
    Friend WithEvents cmdAnnulla As New Button

    ''' <summary>Set when the form closes on purpose (saved, cancelled, ChiudiForm): no question is asked.</summary>
    Public Property ChiusuraConfermata As Boolean

    Public Sub New()
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Size = New Size(720, 560)
        Me.MinimumSize = New Size(420, 260)

        pnlPulsanti.Dock = DockStyle.Bottom
        pnlPulsanti.FlowDirection = FlowDirection.RightToLeft
        pnlPulsanti.Height = 38
        pnlPulsanti.Padding = New Padding(4)
        cmdAnnulla.Text = "Annulla"
        cmdAnnulla.Width = 90
        cmdSalva.Text = "Salva"
        cmdSalva.Width = 90
        pnlPulsanti.Controls.Add(cmdAnnulla)
        pnlPulsanti.Controls.Add(cmdSalva)

        pnlProcedure.Dock = DockStyle.Bottom
        pnlProcedure.AutoSize = True
        pnlProcedure.Padding = New Padding(4)

        tabDettagli.Dock = DockStyle.Bottom
        tabDettagli.Height = 200
        tabDettagli.Visible = False

        pnlCampi.Dock = DockStyle.Fill
        pnlCampi.AutoScroll = True
        pnlCampi.ColumnCount = 2
        pnlCampi.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 190))
        pnlCampi.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        pnlCampi.Padding = New Padding(6)

        ' Docking is laid out from the last control added, so pnlPulsanti lies at the very bottom,
        ' pnlProcedure and tabDettagli stack above it, and pnlCampi fills what is left.
        Me.Controls.Add(pnlCampi)
        Me.Controls.Add(tabDettagli)
        Me.Controls.Add(pnlProcedure)
        Me.Controls.Add(pnlPulsanti)
        ' Enter never saves, since there is no accept button; Esc clicks Annulla.
        Me.AcceptButton = Nothing
        Me.CancelButton = cmdAnnulla
    End Sub

    Public ReadOnly Property Elemento As CPerElement
        Get
            Return fElemento
        End Get
    End Property

    ''' <summary>
    ''' Builds the editor for the element. For a new element with fields to ask first, asks
    ''' them: False when the user gives up (the editor is then not shown).
    ''' </summary>
    Public Function Inizializza(pElemento As CPerElement) As Boolean
        fElemento = pElemento
        ' The fields are initialized before the snapshot is taken, so fValoriIniziali holds the
        ' values the element starts with, compared at closing.
        pElemento.AssicuraInizializzazioneCampi()
        fValoriIniziali = ValoriDeiCampi()
        Me.Text = NomeElemento(pElemento)
        ' Id 0 marks an element not yet saved.
        If pElemento.Id <> 0 Then
            Dim vDescr As String = pElemento.CreaDescrizioneBreve(True)
            If vDescr <> "" Then Me.Text &= " - " & vDescr
        Else
            Me.Text &= " (nuovo)"
            Dim vRichiesti As List(Of CField) = CampiRichiesti(pElemento)
            If vRichiesti.Count > 0 Then
                ' The small form writes its controls straight into pElemento's fields, so the
                ' answers are already in the element when the rows below are built; the snapshot
                ' above was taken before them, so an element given values here counts as changed
                ' when closed.
                Using vForm As New frmEditorGenerico
                    vForm.InizializzaCampiRichiesti(pElemento, vRichiesti)
                    ' Returning before any row is built leaves the editor empty.
                    If vForm.ShowDialog() <> DialogResult.OK Then Return False
                End Using
            End If
        End If

        ' From index 8 to the last field: a class with eight fields or fewer gets no editable row.
        For i As Integer = cPrimoCampoUtente To pElemento.ElencoCampi.Count - 1
            If CampoVisibile(pElemento.ElencoCampi.Item(i)) Then AggiungiCampo(pElemento.ElencoCampi.Item(i), False)
        Next
        For Each vCampo As CField In pElemento.ElencoCampiNonPersistenti
            If CampoVisibile(vCampo) Then AggiungiCampo(vCampo, True)
        Next
        AggiungiControlliAggiuntivi()
        ' A last row at 100% takes the spare height, so the AutoSize rows stay packed at the top.
        pnlCampi.RowCount += 1
        pnlCampi.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        CostruisciDettagli()
        CostruisciProcedure()
        ' The values are first shown only once every row, grid and procedure button exists.
        AggiornaControlli()
        Return True
    End Function

    ''' <summary>
    ''' The name an editor shows for its element: NomeSingolo, else DescrizioneTabella; a class that declares neither
    ''' is named after itself (CPagamentiFuoriEsercizio: "Pagamenti fuori esercizio").
    ''' </summary>
    Friend Shared Function NomeElemento(pEl As CPerElement) As String
        If pEl.NomeSingolo <> "" Then Return pEl.NomeSingolo
        If pEl.DescrizioneTabella <> "" Then Return pEl.DescrizioneTabella
        Dim vNome As String = pEl.GetType.Name
        ' The leading "C" is dropped only before an uppercase letter: "CPagamenti..." loses it,
        ' "Conto" keeps it.
        If vNome.Length > 1 AndAlso vNome(0) = "C"c AndAlso Char.IsUpper(vNome(1)) Then vNome = vNome.Substring(1)
        Dim vRis As New Text.StringBuilder
        ' Trace on "PagamentiFuoriEsercizio": at "F" the previous letter is lowercase and the next
        ' is lowercase, so a space and "f" are written, likewise " e" at "E", giving "Pagamenti
        ' fuori esercizio".
        For i As Integer = 0 To vNome.Length - 1
            If vNome(i) = "_"c Then
                vRis.Append(" "c)
            ElseIf i > 0 AndAlso Char.IsUpper(vNome(i)) AndAlso i + 1 < vNome.Length AndAlso Char.IsLower(vNome(i + 1)) AndAlso
                   (Char.IsLower(vNome(i - 1)) OrElse vNome(i - 1) = "_"c) Then
                If Char.IsLower(vNome(i - 1)) Then vRis.Append(" "c)
                vRis.Append(Char.ToLower(vNome(i)))
            Else
                vRis.Append(vNome(i))
            End If
        Next
        Return vRis.ToString
    End Function

    Private Shared Function CampiRichiesti(pElemento As CPerElement) As List(Of CField)
        ' A copy of ElencoChiediCampi, empty when it is Nothing, so that Inizializza then skips
        ' the small form.
        Dim vRis As New List(Of CField)
        If pElemento.ElencoChiediCampi IsNot Nothing Then
            For Each vCampo As CField In pElemento.ElencoChiediCampi
                vRis.Add(vCampo)
            Next
        End If
        Return vRis
    End Function

    ''' <summary>The small form that asks the fields of ElencoChiediCampi before the editor opens.</summary>
    Friend Sub InizializzaCampiRichiesti(pElemento As CPerElement, pCampi As List(Of CField))
        fElemento = pElemento
        fSoloCampiRichiesti = True
        Me.Text = NomeElemento(pElemento) & ": dati iniziali"
        ' The height grows by 32 pixels per field over 120: three fields give 216.
        Me.Size = New Size(520, 120 + 32 * pCampi.Count)
        ' In this mode the button's handler only writes the controls and closes with OK.
        cmdSalva.Text = "Avanti"
        For Each vCampo As CField In pCampi
            AggiungiCampo(vCampo, False)
        Next
        pnlCampi.RowCount += 1
        pnlCampi.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        AggiornaControlli()
    End Sub

#Region "Campi"

    ''' <summary>False for the fields an editor of a class does not show (all are shown here).</summary>
    Protected Overridable Function CampoVisibile(pCampo As CField) As Boolean
        Return True
    End Function

    ''' <summary>Adds the rows an editor of a class shows besides the fields (none here).</summary>
    Protected Overridable Sub AggiungiControlliAggiuntivi()
    End Sub

    ''' <summary>Writes the rows added by AggiungiControlliAggiuntivi into the element; False stops the save.</summary>
    Protected Overridable Function ScriviControlliAggiuntivi(pMostraErrore As Boolean) As Boolean
        Return True
    End Function

    ''' <summary>Adds a row with a caption and a control of the editor's own.</summary>
    Protected Sub AggiungiRiga(pEtichetta As String, pControllo As Control)
        ' The new row's index is the current RowCount, which then grows by one; the caption goes
        ' in the 190-pixel column 0 and the control in column 1.
        Dim vRiga As Integer = pnlCampi.RowCount
        pnlCampi.RowCount += 1
        pnlCampi.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Dim vEtichetta As New Label
        vEtichetta.Text = pEtichetta
        vEtichetta.AutoSize = True
        vEtichetta.Anchor = AnchorStyles.Left
        vEtichetta.Margin = New Padding(3, 7, 3, 3)
        pnlCampi.Controls.Add(vEtichetta, 0, vRiga)
        pControllo.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        pnlCampi.Controls.Add(pControllo, 1, vRiga)
    End Sub

    ''' <summary>The caption of a field: its Descrizione, or its name without underscores and Id prefix.</summary>
    Friend Shared Function Etichetta(pCampo As CField) As String
        If pCampo.Descrizione IsNot Nothing AndAlso pCampo.Descrizione <> "" Then Return pCampo.Descrizione
        Dim vNome As String = pCampo.FieldName
        ' One Id_ and then one Calc_ prefix are removed, case ignored: "Id_Condominio" gives
        ' "Condominio", "Calc_Totale_Rate" gives "Totale Rate".
        If vNome.StartsWith("Id_", StringComparison.OrdinalIgnoreCase) Then vNome = vNome.Substring(3)
        If vNome.StartsWith("Calc_", StringComparison.OrdinalIgnoreCase) Then vNome = vNome.Substring(5)
        Return vNome.Replace("_", " ")
    End Function

    Private Sub AggiungiCampo(pCampo As CField, pSolaLettura As Boolean)
        ' Same layout as AggiungiRiga, but the control is built from the field and the field is
        ' recorded.
        Dim vRiga As Integer = pnlCampi.RowCount
        pnlCampi.RowCount += 1
        pnlCampi.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim vEtichetta As New Label
        vEtichetta.Text = Etichetta(pCampo)
        vEtichetta.AutoSize = True
        vEtichetta.Anchor = AnchorStyles.Left
        vEtichetta.Margin = New Padding(3, 7, 3, 3)
        pnlCampi.Controls.Add(vEtichetta, 0, vRiga)

        Dim vControllo As Control = CreaControllo(pCampo, pSolaLettura)
        vControllo.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        pnlCampi.Controls.Add(vControllo, 1, vRiga)
        ' The field is recorded only after its control is in the panel, so ControlloDelCampo finds
        ' it at the first redraw.
        fCampi.Add(pCampo)
    End Sub

    Private Function CreaControllo(pCampo As CField, pSolaLettura As Boolean) As Control
        Dim vControllo As Control
        ' Calculated fields get a read-only text box whatever their type; ScriviNelCampo skips
        ' those boxes.
        If pSolaLettura Then
            Dim vTesto As New TextBox
            vTesto.ReadOnly = True
            vControllo = vTesto
        ElseIf pCampo.Linker AndAlso pCampo.ClasseElemento IsNot Nothing Then
            If UsaCombo(pCampo) Then
                Dim vCmb As New MSControls.MSComboBox
                vCmb.DropDownStyle = ComboBoxStyle.DropDownList
                vCmb.FormattingEnabled = True
                ' The Format handler makes each item show DescrizioneElemento instead of its
                ' ToString.
                AddHandler vCmb.Format, AddressOf FormattaVoce
                vControllo = vCmb
            Else
                vControllo = CreaScelta(pCampo)
            End If
        Else
            Select Case pCampo.FieldType
                Case PerFieldType.ftBoolean, PerFieldType.ftStrBool
                    vControllo = New CheckBox
                Case PerFieldType.ftDateTime, PerFieldType.ftDate
                    Dim vData As New DateTimePicker
                    vData.Format = DateTimePickerFormat.Short
                    ' Only nullable dates get the check box, whose unchecked state stands for an
                    ' empty date in MostraCampo and ScriviNelCampo.
                    vData.ShowCheckBox = pCampo.Nullabile
                    vControllo = vData
                Case PerFieldType.ftTime
                    Dim vOra As New DateTimePicker
                    vOra.Format = DateTimePickerFormat.Time
                    vOra.ShowUpDown = True
                    vControllo = vOra
                Case PerFieldType.ftRtf
                    Dim vTesto As New TextBox
                    vTesto.Multiline = True
                    vTesto.ScrollBars = ScrollBars.Vertical
                    vTesto.Height = 90
                    vControllo = vTesto
                Case Else
                    Dim vTesto As New TextBox
                    ' For strings, a negative Lunghezza gives a multiline box, a positive one caps
                    ' the typed length, and 0 sets no limit.
                    If pCampo.IsStringField AndAlso pCampo.Lunghezza < 0 Then
                        vTesto.Multiline = True
                        vTesto.ScrollBars = ScrollBars.Vertical
                        vTesto.Height = 60
                    ElseIf pCampo.IsStringField AndAlso pCampo.Lunghezza > 0 Then
                        vTesto.MaxLength = pCampo.Lunghezza
                    End If
                    If pCampo.IsNumericField Then vTesto.TextAlign = HorizontalAlignment.Right
                    vControllo = vTesto
            End Select
        End If
        ' The Tag ties the control to its field for ControlloDelCampo and the handlers; a picker
        ' panel gets no Editor and no Validated handler, since its buttons write the link
        ' themselves.
        vControllo.Tag = pCampo
        If Not (TypeOf vControllo Is Panel) Then
            pCampo.Editor = vControllo
            AddHandler vControllo.Validated, AddressOf ControlloCambiato
        End If
        Return vControllo
    End Function

    ''' <summary>
    ''' Links to a catalogue or a global list, or narrowed by their own filters (a reading's tables of its year), are chosen
    ''' in a combo, which the elements' checks read (no choice: index -1); the others with the list of their class.
    ''' </summary>
    Private Shared Function UsaCombo(pCampo As CField) As Boolean
        Dim vLink As CPerLinkField = TryCast(pCampo, CPerLinkField)
        ' Checked in order: a global list, then the link's own filter, then a catalogue class; any
        ' other link gets the picker.
        If vLink IsNot Nothing AndAlso vLink.NomeCollezioneGlobale <> "" Then Return True
        If vLink IsNot Nothing AndAlso vLink.OggettoFiltro IsNot Nothing Then Return True
        Return pCampo.ClasseElemento Is GetType(CCatalogo)
    End Function

    Private Sub FormattaVoce(sender As Object, e As ListControlConvertEventArgs)
        ' Only CPerElement items are reformatted; other items keep the combo's default text.
        If TypeOf e.ListItem Is CPerElement Then e.Value = DescrizioneElemento(CType(e.ListItem, CPerElement))
    End Sub

    ''' <summary>The element a link field shows: Nothing for an empty link (not the empty element it gives).</summary>
    Friend Shared Function CollegatoMostrato(pCampo As CField) As CPerElement
        Dim vLink As CPerLinkField = TryCast(pCampo, CPerLinkField)
        ' A link marked Vuoto is shown as empty even though LinkedElement would still give an
        ' element.
        If vLink IsNot Nothing AndAlso vLink.Vuoto Then Return Nothing
        Return TryCast(pCampo.LinkedElement, CPerElement)
    End Function

    Friend Shared Function DescrizioneElemento(pEl As CPerElement) As String
        If pEl Is Nothing Then Return ""
        ' Falls back from the short to the long description, then to NomeSingolo and the Id: no
        ' descriptions, NomeSingolo "Rata" and Id 42 give "Rata 42"; with Id 0 the result is "".
        Dim vDescr As String = pEl.CreaDescrizioneBreve(False)
        If vDescr = "" Then vDescr = pEl.CreaDescrizioneLunga(False)
        If vDescr = "" AndAlso pEl.Id <> 0 Then vDescr = pEl.NomeSingolo & " " & pEl.Id
        Return vDescr
    End Function

    ''' <summary>A read-only text with the linked element and a button that opens the list of its class as a picker.</summary>
    Private Function CreaScelta(pCampo As CField) As Control
        Dim vPannello As New Panel
        vPannello.Height = 24
        vPannello.Tag = pCampo
        Dim vTesto As New TextBox
        vTesto.ReadOnly = True
        vTesto.Dock = DockStyle.Fill
        Dim vScegli As New Button
        vScegli.Text = "..."
        vScegli.Width = 30
        vScegli.Dock = DockStyle.Right
        vScegli.Tag = pCampo
        Dim vTogli As New Button
        vTogli.Text = "X"
        vTogli.Width = 26
        vTogli.Dock = DockStyle.Right
        vTogli.Tag = pCampo
        ' The X button works only for nullable links, so a required link can be replaced but not
        ' emptied.
        vTogli.Enabled = pCampo.Nullabile
        AddHandler vScegli.Click, AddressOf ScegliCollegato
        AddHandler vTogli.Click, AddressOf TogliCollegato
        ' The text is added first, so it fills the width the two right-docked buttons leave.
        vPannello.Controls.Add(vTesto)
        vPannello.Controls.Add(vScegli)
        vPannello.Controls.Add(vTogli)
        Return vPannello
    End Function

    Private Sub ScegliCollegato(sender As Object, e As EventArgs)
        Dim vCampo As CField = CType(CType(sender, Control).Tag, CField)
        ' The list of the link's class, in the element's database with the element as owner; the
        ' link's own SQL filters are copied so the picker offers the same narrowed choice.
        Dim vColl As New CPerCollection(vCampo.ClasseElemento, fElemento, fElemento.GestoreDb)
        Dim vFiltri As CPerListaFiltriSql = TryCast(vCampo.OggettoFiltro, CPerListaFiltriSql)
        If vFiltri IsNot Nothing Then
            For Each vFiltro As CPerFiltro In vFiltri
                vColl.ListaCondizioni.Add(vFiltro)
            Next
        End If
        vColl.CaricaElementi(vCampo.ClasseElemento, Etichetta(vCampo), False, TipoCaricamentoFigli.Delegato, fElemento.GestoreDb)
        vColl.StatoDiRicerca = True
        ' Only a chosen CPerElement comes back; anything else leaves the link as it was.
        Dim vScelto As CPerElement = TryCast(MainController.CreaForm(vColl, vCampo, sender, Nothing, Nothing, Me, fElemento, True), CPerElement)
        If vScelto IsNot Nothing Then
            ' The link is written at once, not at save time; CampoCambiato then runs the field's
            ' handler and redraws.
            vCampo.LinkedElement = vScelto
            CampoCambiato(vCampo)
        End If
    End Sub

    Private Sub TogliCollegato(sender As Object, e As EventArgs)
        Dim vCampo As CField = CType(CType(sender, Control).Tag, CField)
        ' Empties the link at once; the redraw then shows an empty text.
        vCampo.LinkedElement = Nothing
        CampoCambiato(vCampo)
    End Sub

    Private Function ControlloDelCampo(pCampo As CField) As Control
        ' Labels carry no Tag; the picker panel carries its field, so it is the field's control,
        ' while the buttons inside it are not direct children and are never matched.
        For Each vControllo As Control In pnlCampi.Controls
            If vControllo.Tag Is pCampo Then Return vControllo
        Next
        Return Nothing
    End Function

    ''' <summary>Writes the value of a control into its field.</summary>
    Private Function ScriviNelCampo(pCampo As CField, pMostraErrore As Boolean) As Boolean
        Dim vControllo As Control = ControlloDelCampo(pCampo)
        ' Picker panels and read-only boxes hold nothing to write, so they count as written.
        If vControllo Is Nothing OrElse TypeOf vControllo Is Panel Then Return True
        If TypeOf vControllo Is TextBox AndAlso CType(vControllo, TextBox).ReadOnly Then Return True
        ' Compared by Id rather than by reference, so an equal element loaded separately leaves
        ' the field alone; no selection gives Id 0, which empties a link that was set.
        If TypeOf vControllo Is ComboBox Then
            Dim vScelto As CPerElement = TryCast(CType(vControllo, ComboBox).SelectedItem, CPerElement)
            Dim vAttuale As CPerElement = TryCast(pCampo.LinkedElement, CPerElement)
            Dim vIdScelto As Integer = If(vScelto IsNot Nothing, vScelto.Id, 0)
            Dim vIdAttuale As Integer = If(vAttuale IsNot Nothing, vAttuale.Id, 0)
            If vIdScelto <> vIdAttuale Then pCampo.LinkedElement = vScelto
            Return True
        End If
        If TypeOf vControllo Is DateTimePicker Then
            Dim vData As DateTimePicker = CType(vControllo, DateTimePicker)
            ' An unchecked nullable date clears the field only when it holds a date, Date.MinValue
            ' standing for empty.
            If vData.ShowCheckBox AndAlso Not vData.Checked Then
                If pCampo.AsDateTime <> Date.MinValue Then pCampo.FieldValue = Nothing
                Return True
            End If
            ' Time fields keep the full value, date fields the day only: 14:30 on a date field is
            ' written as midnight.
            Dim vValore As Date = If(pCampo.FieldType = PerFieldType.ftTime, vData.Value, vData.Value.Date)
            ' Written only when it differs, so an untouched control leaves the field as it was.
            If pCampo.AsDateTime <> vValore Then pCampo.AsDateTime = vValore
            Return True
        End If
        If TypeOf vControllo Is CheckBox Then
            If pCampo.AsBoolean <> CType(vControllo, CheckBox).Checked Then pCampo.AsBoolean = CType(vControllo, CheckBox).Checked
            Return True
        End If
        ' On a failed check nothing is written and False stops ScriviTuttiICampi at this field.
        If Not pCampo.CheckDato(False, pMostraErrore) Then Return False
        ' Blank text in a numeric field clears it only when the field holds a non-zero value; a
        ' field at 0 or empty stays as it is.
        If pCampo.IsNumericField AndAlso vControllo.Text.Trim = "" Then
            If pCampo.AsString <> "" AndAlso pCampo.AsDouble <> 0 Then pCampo.FieldValue = Nothing
            Return True
        End If
        ' The value comes from GetControlValueValido, not from the Text compared here.
        If pCampo.AsString <> vControllo.Text Then pCampo.FieldValue = pCampo.GetControlValueValido()
        Return True
    End Function

    Private Sub ControlloCambiato(sender As Object, e As EventArgs)
        ' No write during a redraw or during closing, which writes the controls itself.
        If fAggiornamentoInCorso OrElse fChiusuraInCorso Then Exit Sub
        Dim vCampo As CField = TryCast(CType(sender, Control).Tag, CField)
        If vCampo Is Nothing Then Exit Sub
        ' A failed write leaves the field unchanged and skips the handler and the redraw.
        If ScriviNelCampo(vCampo, False) Then CampoCambiato(vCampo)
    End Sub

    ''' <summary>After a change: the field's OnControlChange, then the calculated fields and the procedures.</summary>
    Private Sub CampoCambiato(pCampo As CField)
        If pCampo.EventManager.OnControlChange IsNot Nothing Then
            Dim vSender As Object = pCampo
            ' The handler receives the field itself as sender.
            pCampo.EventManager.OnControlChange.Invoke(vSender)
        End If
        ' A full redraw, so calculated fields, grids and procedure buttons reflect the change.
        AggiornaControlli()
    End Sub

    ''' <summary>Shows the values of the fields, the detail grids and the state of the procedure buttons.</summary>
    Public Sub AggiornaControlli()
        fAggiornamentoInCorso = True
        Try
            For Each vCampo As CField In fCampi
                MostraCampo(vCampo)
            Next
            For Each vGriglia As DataGridView In fGriglie.Keys
                RiempiGriglia(vGriglia)
            Next
            For Each vCoppia As KeyValuePair(Of Button, CPerProcedura) In fProcedure
                vCoppia.Key.Enabled = vCoppia.Value.Enabled
            Next
        Finally
            ' Cleared in Finally, so an exception during the redraw does not leave writes from
            ' Validated switched off.
            fAggiornamentoInCorso = False
        End Try
    End Sub

    Private Sub MostraCampo(pCampo As CField)
        Dim vControllo As Control = ControlloDelCampo(pCampo)
        If vControllo Is Nothing Then Exit Sub
        Try
            If TypeOf vControllo Is Panel Then
                Dim vTesto As TextBox = vControllo.Controls.OfType(Of TextBox).FirstOrDefault()
                If vTesto IsNot Nothing Then vTesto.Text = DescrizioneElemento(CollegatoMostrato(pCampo))
            ElseIf TypeOf vControllo Is ComboBox Then
                Dim vCmb As ComboBox = CType(vControllo, ComboBox)
                ' The combo is filled once, from ScegliDaCollection, at the first redraw; later
                ' redraws only select the linked element again.
                If vCmb.Items.Count = 0 Then
                    Dim vScelte As CPerCollection = pCampo.ScegliDaCollection
                    If vScelte IsNot Nothing Then
                        For Each vEl As CPerElement In vScelte
                            vCmb.Items.Add(vEl)
                        Next
                    End If
                End If
                MainController.SelezionaInControllo(pCampo.LinkedElement, vCmb, -1)
            ElseIf TypeOf vControllo Is CheckBox Then
                CType(vControllo, CheckBox).Checked = pCampo.AsBoolean
            ElseIf TypeOf vControllo Is DateTimePicker Then
                Dim vData As DateTimePicker = CType(vControllo, DateTimePicker)
                Dim vValore As Date = pCampo.AsDateTime
                ' Date.MinValue is an empty date: a nullable picker is unchecked, any other picker
                ' keeps what it showed.
                If vValore = Date.MinValue Then
                    If vData.ShowCheckBox Then vData.Checked = False
                Else
                    ' Setting Value below MinDate throws, so older dates are shown as MinDate.
                    If vValore < vData.MinDate Then vValore = vData.MinDate
                    vData.Value = vValore
                    If vData.ShowCheckBox Then vData.Checked = True
                End If
            Else
                Dim vTesto As String = pCampo.AsString
                ' ValoreCampoVuoto replaces an empty text or a numeric zero: a numeric field at 0
                ' with ValoreCampoVuoto "-" shows "-".
                If pCampo.ValoreCampoVuoto IsNot Nothing AndAlso (vTesto = "" OrElse (pCampo.IsNumericField AndAlso pCampo.AsDouble = 0)) Then vTesto = pCampo.ValoreCampoVuoto
                vControllo.Text = vTesto
            End If
        Catch ex As Exception
            MainController.ScriviLog(TipoLog.Errore, "Editor: campo " & pCampo.FieldName, ex.Message)
        End Try
    End Sub

#End Region

#Region "Dettagli e procedure"

    Private Sub CostruisciDettagli()
        If fElemento.ElencoDettagli Is Nothing Then Exit Sub
        For Each vDettagli As CPerDetails In fElemento.ElencoDettagli
            ' The tab is captioned with NomeDescrittivo, else with the element class's name.
            Dim vPagina As New TabPage(If(vDettagli.NomeDescrittivo <> "", vDettagli.NomeDescrittivo, vDettagli.ClasseElementi.Name))
            Dim vGriglia As DataGridView = CreaGriglia()
            Dim vPulsanti As New FlowLayoutPanel
            vPulsanti.Dock = DockStyle.Bottom
            vPulsanti.Height = 32
            ' Each button's Tag is its grid, so the shared handlers find the grid and, through
            ' fGriglie, its list.
            Dim vNuovo As New Button With {.Text = "Aggiungi", .Tag = vGriglia}
            Dim vApri As New Button With {.Text = "Apri", .Tag = vGriglia}
            Dim vTogli As New Button With {.Text = "Elimina", .Tag = vGriglia}
            AddHandler vNuovo.Click, AddressOf AggiungiDettaglio
            AddHandler vApri.Click, AddressOf ApriDettaglio
            AddHandler vTogli.Click, AddressOf EliminaDettaglio
            ' A double click on a data row does what Apri does; vApri is passed so its Tag gives
            ' the grid.
            AddHandler vGriglia.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then ApriDettaglio(vApri, EventArgs.Empty)
            vPulsanti.Controls.AddRange(New Control() {vNuovo, vApri, vTogli})
            If vDettagli.ListaProcedure IsNot Nothing Then
                For Each vProc As CPerProcedura In vDettagli.ListaProcedure
                    ' Detail procedures sit in the tab's own bar, yet CreaPulsanteProcedura still
                    ' records them in fProcedure for enabling.
                    vPulsanti.Controls.Add(CreaPulsanteProcedura(vProc))
                Next
            End If
            vPagina.Controls.Add(vGriglia)
            vPagina.Controls.Add(vPulsanti)
            tabDettagli.TabPages.Add(vPagina)
            fGriglie.Add(vGriglia, vDettagli)
            ' The grid is registered with the controller as showing this detail list on this form.
            Dim vMappa As New CInterfaceMap(vGriglia, vDettagli, Me)
            MainController.Registra(vMappa)
        Next
        ' The tab area stays hidden for an element without detail lists.
        tabDettagli.Visible = tabDettagli.TabPages.Count > 0
    End Sub

    Friend Shared Function CreaGriglia() As DataGridView
        Dim vGriglia As New DataGridView
        vGriglia.Dock = DockStyle.Fill
        vGriglia.ReadOnly = True
        vGriglia.AllowUserToAddRows = False
        vGriglia.AllowUserToDeleteRows = False
        vGriglia.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        vGriglia.MultiSelect = False
        vGriglia.RowHeadersVisible = False
        vGriglia.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Return vGriglia
    End Function

    ''' <summary>
    ''' Fills a grid with the elements of a collection: the description, then the fields of the
    ''' class after the system ones (at most ten).
    ''' </summary>
    Friend Shared Sub RiempiGriglia(pGriglia As DataGridView, pColl As CPerCollection, Optional pSpunte As Boolean = False)
        ' The current row's element is remembered before clearing and selected again below by
        ' reference; an element no longer listed leaves the grid's default current cell.
        Dim vSelezionato As Object = If(pGriglia.CurrentRow IsNot Nothing, pGriglia.CurrentRow.Tag, Nothing)
        pGriglia.Rows.Clear()
        ' Columns are built only on the first fill; later fills reuse them.
        If pGriglia.Columns.Count = 0 Then
            If pSpunte Then
                Dim vSpunta As New DataGridViewCheckBoxColumn
                vSpunta.Name = "_Scelto"
                vSpunta.HeaderText = ""
                vSpunta.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
                vSpunta.Width = 28
                pGriglia.Columns.Add(vSpunta)
            End If
            pGriglia.Columns.Add("_Descrizione", "Descrizione")
            Dim vPrototipo As CPerElement = Nothing
            ' A throwaway instance of the element class gives the columns even for an empty
            ' collection; Activator.CreateInstance needs a parameterless constructor.
            If pColl.ClasseElementi IsNot Nothing Then vPrototipo = TryCast(Activator.CreateInstance(pColl.ClasseElementi), CPerElement)
            If vPrototipo IsNot Nothing Then
                ' At most ten field columns, indices 8 to 17: a class with 12 fields gets 8 to 11,
                ' one with 30 gets 8 to 17.
                Dim vUltimo As Integer = Math.Min(vPrototipo.ElencoCampi.Count - 1, cPrimoCampoUtente + 9)
                For i As Integer = cPrimoCampoUtente To vUltimo
                    Dim vCampo As CField = vPrototipo.ElencoCampi.Item(i)
                    pGriglia.Columns.Add(vCampo.FieldName, Etichetta(vCampo))
                Next
            End If
        End If
        For Each vEl As CPerElement In pColl
            Dim vValori As New List(Of Object)
            For Each vColonna As DataGridViewColumn In pGriglia.Columns
                If vColonna.Name = "_Scelto" Then
                    vValori.Add(False)
                ElseIf vColonna.Name = "_Descrizione" Then
                    vValori.Add(DescrizioneElemento(vEl))
                ElseIf vEl.ElencoCampi.Contiene(vColonna.Name) Then
                    Dim vCampo As CField = vEl.getCampo(vColonna.Name)
                    If vCampo.Linker Then
                        vValori.Add(DescrizioneElemento(CollegatoMostrato(vCampo)))
                    ElseIf vCampo.FieldType = PerFieldType.ftStrBool OrElse vCampo.FieldType = PerFieldType.ftBoolean Then
                        vValori.Add(If(vCampo.AsBoolean, "Sì", "No"))
                    ElseIf vCampo.IsDateField AndAlso vCampo.AsDateTime = Date.MinValue Then
                        vValori.Add("")
                    ElseIf vCampo.IsDateField AndAlso vCampo.FieldType <> PerFieldType.ftTime Then
                        vValori.Add(vCampo.AsDateTime.ToShortDateString())
                    Else
                        vValori.Add(vCampo.AsString)
                    End If
                Else
                    vValori.Add("")
                End If
            Next
            Dim vIndice As Integer = pGriglia.Rows.Add(vValori.ToArray())
            pGriglia.Rows(vIndice).Tag = vEl
            ' With the check-box column the description moves to index 1, so the current cell is
            ' always put on the description.
            If vEl Is vSelezionato Then pGriglia.CurrentCell = pGriglia.Rows(vIndice).Cells(If(pSpunte, 1, 0))
        Next
    End Sub

    Private Sub RiempiGriglia(pGriglia As DataGridView)
        ' Rows removed with Elimina are invalidated, not taken out, so only the valid ones are
        ' shown until the save.
        RiempiGriglia(pGriglia, ValidiDi(fGriglie(pGriglia)))
    End Sub

    ''' <summary>The rows still valid of a detail list (those removed wait for the save).</summary>
    Private Shared Function ValidiDi(pColl As CPerCollection) As CPerCollection
        Return pColl.Validi(True)
    End Function

    Private Function ElementoCorrente(pGriglia As DataGridView) As CPerElement
        If pGriglia.CurrentRow Is Nothing Then Return Nothing
        Return TryCast(pGriglia.CurrentRow.Tag, CPerElement)
    End Function

    Private Sub AggiungiDettaglio(sender As Object, e As EventArgs)
        Dim vGriglia As DataGridView = CType(CType(sender, Control).Tag, DataGridView)
        Dim vDettagli As CPerDetails = TryCast(fGriglie(vGriglia), CPerDetails)
        If vDettagli Is Nothing Then Exit Sub
        ' The count is compared because AggiungiCalcolato may add nothing; when it adds, the new
        ' row is the last item.
        Dim vPrima As Integer = vDettagli.Count
        vDettagli.AggiungiCalcolato(sender)
        If vDettagli.Count > vPrima Then
            Dim vNuovo As CPerElement = vDettagli.Item(vDettagli.Count - 1)
            ' A new row whose editor is not confirmed (nor saved) is not kept.
            If vNuovo IsNot Nothing AndAlso vNuovo.Id = 0 Then
                ' The row is removed only when its editor was not confirmed and it is still
                ' unsaved, so a row saved from its own editor stays.
                If Not vNuovo.RichiamaModificaModale(sender, vDettagli) AndAlso vNuovo.Id = 0 Then vDettagli.Remove(vNuovo)
            End If
        End If
        ' The owner is marked as having detail changes after every use of the button; the closing
        ' check then compares values and details.
        fElemento.SetState(PerState.psDettagliModificati)
        AggiornaControlli()
    End Sub

    Private Sub ApriDettaglio(sender As Object, e As EventArgs)
        Dim vGriglia As DataGridView = CType(CType(sender, Control).Tag, DataGridView)
        Dim vEl As CPerElement = ElementoCorrente(vGriglia)
        If vEl Is Nothing Then Exit Sub
        ' The owner is marked only when the row's editor reports a change, but the grid is redrawn
        ' in any case.
        If vEl.RichiamaModificaModale(sender, fGriglie(vGriglia)) Then fElemento.SetState(PerState.psDettagliModificati)
        AggiornaControlli()
    End Sub

    Private Sub EliminaDettaglio(sender As Object, e As EventArgs)
        Dim vGriglia As DataGridView = CType(CType(sender, Control).Tag, DataGridView)
        Dim vEl As CPerElement = ElementoCorrente(vGriglia)
        If vEl Is Nothing Then Exit Sub
        ' Only an explicit Yes goes on.
        If MSMsgBox("Eliminare """ & DescrizioneElemento(vEl) & """?", Me, MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Exit Sub
        ' Invalida only marks the row; the grid hides it through ValidiDi until the owner is
        ' saved.
        fGriglie(vGriglia).Invalida(vEl)
        fElemento.SetState(PerState.psDettagliModificati)
        AggiornaControlli()
    End Sub

    Private Sub CostruisciProcedure()
        Dim vLista As CPerProcedureList = fElemento.ElencoOperazioni
        If vLista Is Nothing Then Exit Sub
        For Each vProc As CPerProcedura In vLista
            pnlProcedure.Controls.Add(CreaPulsanteProcedura(vProc))
        Next
        ' The bar is hidden when the element has no procedures.
        pnlProcedure.Visible = pnlProcedure.Controls.Count > 0
    End Sub

    Private Function CreaPulsanteProcedura(pProc As CPerProcedura) As Button
        Dim vPulsante As New Button
        vPulsante.Text = pProc.Nome
        vPulsante.AutoSize = True
        vPulsante.Tag = pProc
        AddHandler vPulsante.Click, AddressOf EseguiProcedura
        fProcedure.Add(vPulsante, pProc)
        Return vPulsante
    End Function

    Private Sub EseguiProcedura(sender As Object, e As EventArgs)
        ' The controls are written, with errors shown, before the procedure runs, so it sees what
        ' is on screen; a bad value stops it.
        If Not ScriviTuttiICampi(True) Then Exit Sub
        Dim vProc As CPerProcedura = CType(CType(sender, Control).Tag, CPerProcedura)
        ' A disabled procedure does nothing even when its button is clicked.
        If Not vProc.Enabled Then Exit Sub
        Cursor = Cursors.WaitCursor
        Try
            vProc.Esegui(sender)
        Finally
            ' Restored in Finally, so the cursor comes back even when the procedure throws.
            Cursor = Cursors.Default
        End Try
        ' A procedure may close the form, and a disposed form is not redrawn.
        If Not Me.IsDisposed Then AggiornaControlli()
    End Sub

    ''' <summary>Redraws the editor when pOggetto is its element or one of its detail lists or procedure lists.</summary>
    Friend Sub AggiornaSeMostra(pOggetto As Object)
        ' Matched by instance: the element itself, one of the grids' lists, or the element's
        ' procedure list.
        If pOggetto Is fElemento OrElse fGriglie.ContainsValue(TryCast(pOggetto, CPerCollection)) OrElse
           (pOggetto IsNot Nothing AndAlso pOggetto Is fElemento.ElencoOperazioni) Then
            AggiornaControlli()
        End If
    End Sub

#End Region

#Region "Salvataggio e chiusura"

    Private Function ScriviTuttiICampi(pMostraErrore As Boolean) As Boolean
        ' The extra rows are written first, except in the small form, which has none.
        If Not fSoloCampiRichiesti AndAlso Not ScriviControlliAggiuntivi(pMostraErrore) Then Return False
        For Each vCampo As CField In fCampi
            ' Writing stops at the first field that fails, whose control takes the focus; the
            ' later fields are not written.
            If Not ScriviNelCampo(vCampo, pMostraErrore) Then
                Dim vControllo As Control = ControlloDelCampo(vCampo)
                If vControllo IsNot Nothing Then vControllo.Focus()
                Return False
            End If
        Next
        Return True
    End Function

    Private Sub cmdSalva_Click(sender As Object, e As EventArgs) Handles cmdSalva.Click
        If Not ScriviTuttiICampi(True) Then Exit Sub
        ' The small form closes with OK once its fields are written; nothing is saved there.
        If fSoloCampiRichiesti Then
            Me.DialogResult = DialogResult.OK
            Exit Sub
        End If
        ' Called with no closing arguments, since the form is not closing yet.
        If Salva(sender, Nothing) Then
            ' The lists and forms that show the element, and its OnRefreshEvent, see the saved data.
            fElemento.RefreshControls(Me)
            ' Set before closing, so FormClosing asks nothing; a modal editor closes through
            ' DialogResult, a modeless one needs Close.
            ChiusuraConfermata = True
            Me.DialogResult = DialogResult.OK
            If Not Me.Modal Then Me.Close()
        End If
    End Sub

    Private Function Salva(pControllo As Object, e As FormClosingEventArgs) As Boolean
        Cursor = Cursors.WaitCursor
        Try
            ' The caller object and form come from the map recorded when the form was created,
            ' Nothing when there is none; the caller object is passed twice to salva.
            Dim vMappa As CInterfaceMap = MainController.TrovaMappaInterfaccia(Me)
            Dim vChiamante As Object = If(vMappa IsNot Nothing, vMappa.OggettoChiamante, Nothing)
            Dim vFormChiamante As Form = If(vMappa IsNot Nothing, vMappa.FormChiamante, Nothing)
            Return fElemento.salva(pControllo, vChiamante, Me, vChiamante, vFormChiamante, e)
        Finally
            Cursor = Cursors.Default
        End Try
    End Function

    Private Sub cmdAnnulla_Click(sender As Object, e As EventArgs) Handles cmdAnnulla.Click
        ' Set first, so the closing that follows asks nothing.
        ChiusuraConfermata = True
        If fSoloCampiRichiesti Then
            Me.DialogResult = DialogResult.Cancel
            Exit Sub
        End If
        ' Annulla may dispose the form itself, hence the check before touching it.
        fElemento.Annulla(Me)
        If Not Me.IsDisposed Then
            Me.DialogResult = DialogResult.Cancel
            If Not Me.Modal Then Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Set while the form handles its closing: Mono validates every control before FormClosing, and the redraw after one
    ''' of them would put the fields' values back into the others (an edit not yet written would be lost). The closing
    ''' writes the controls itself.
    ''' </summary>
    Private fChiusuraInCorso As Boolean

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' The standard Windows close message.
        Const WM_CLOSE As Integer = &H10
        If m.Msg <> WM_CLOSE Then
            MyBase.WndProc(m)
            Exit Sub
        End If
        ' The flag spans the base handling of WM_CLOSE, during which the controls are validated
        ' and FormClosing runs; Finally resets it even when the closing is cancelled.
        fChiusuraInCorso = True
        Try
            MyBase.WndProc(m)
        Finally
            fChiusuraInCorso = False
        End Try
    End Sub

    Private Function ValoriDeiCampi() As List(Of Object)
        ' The stored values of every field, system ones included, in order; SequenceEqual compares
        ' them one by one with Equals.
        Return fElemento.ElencoCampi.Cast(Of CField).Select(Function(c) c.ValoreMemorizzato).ToList()
    End Function

    Private Sub frmEditorGenerico_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The small form and an editor never given an element skip everything, DoChiudiMaschera
        ' included.
        If fSoloCampiRichiesti OrElse fElemento Is Nothing Then Exit Sub
        ' Only a user closing not already confirmed asks; other closings go straight to
        ' DoChiudiMaschera.
        If Not ChiusuraConfermata AndAlso e.CloseReason = CloseReason.UserClosing Then
            ' Written without showing errors: a field that fails keeps its old value.
            ScriviTuttiICampi(False)
            ' Asks unless the element is unchanged, or is new or has only detail changes while its
            ' values equal the snapshot and its details hold no changes: a new element closed
            ' untouched closes silently, one with a typed value asks.
            If fElemento.State <> PerState.psNoModificato AndAlso
               Not ((fElemento.State = PerState.psNuovo OrElse fElemento.State = PerState.psDettagliModificati) AndAlso ValoriDeiCampi().SequenceEqual(fValoriIniziali) AndAlso
                    Not fElemento.ElencoDettagli.CiSonoModifiche()) Then
                Select Case MSMsgBox("Salvare le modifiche a " & NomeElemento(fElemento) & "?", Me, MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question)
                    Case MsgBoxResult.Yes
                        ' A failed save keeps the form open.
                        If Not Salva(Me, e) Then
                            e.Cancel = True
                            Exit Sub
                        End If
                        ' OK tells a modal caller that the element was saved.
                        Me.DialogResult = DialogResult.OK
                    Case MsgBoxResult.No
                        ' The changes are dropped by reading the element again.
                        If fElemento.Id <> 0 Then fElemento.Ricarica(TipoCaricamentoFigli.Delegato)
                    Case Else
                        ' Cancel, or closing the message box, keeps the form open.
                        e.Cancel = True
                        Exit Sub
                End Select
            End If
        End If
        ' Reached by every closing that gets this far, so a later close does not ask again.
        ChiusuraConfermata = True
        ' DoChiudiMaschera may still cancel the closing through e.
        fElemento.DoChiudiMaschera(Me, e)
        If Not e.Cancel Then
            For Each vCampo As CField In fCampi
                ' A field's Editor is cleared only while it still points to a control of this
                ' form, so an editor another form set is left alone.
                If vCampo.Editor IsNot Nothing AndAlso TypeOf vCampo.Editor Is Control AndAlso CType(vCampo.Editor, Control).FindForm() Is Me Then vCampo.Editor = Nothing
            Next
        End If
    End Sub

#End Region

End Class
