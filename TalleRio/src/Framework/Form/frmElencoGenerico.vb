''' <summary>
''' The list that CreaForm builds for a collection whose class has no form of its own: a grid
''' of the elements (description and fields of the class), a search box that narrows the rows,
''' and buttons to add, open, delete and reload. As a picker (the collection's StatoDiRicerca
''' or MultiSelezione, or CreaForm asked for a choice) it also confirms the choice: the chosen
''' element, or with MultiSelezione the ticked ones, go into the collection's Selezionati and
''' the form closes with OK.
''' </summary>
Public Class frmElencoGenerico
    Inherits Form

    Private fColl As CPerCollection
    Private fScelta As Boolean
    Private fMulti As Boolean

    Private ReadOnly grdElenco As DataGridView = frmEditorGenerico.CreaGriglia()
    Private ReadOnly pnlRicerca As New Panel
    Private ReadOnly lblCerca As New Label
    Friend WithEvents txtCerca As New TextBox
    Private ReadOnly pnlPulsanti As New FlowLayoutPanel
    Friend WithEvents cmdNuovo As New Button
    Friend WithEvents cmdApri As New Button
    Friend WithEvents cmdElimina As New Button
    Friend WithEvents cmdAggiorna As New Button
    Friend WithEvents cmdScegli As New Button
    Friend WithEvents cmdChiudi As New Button

    Public Sub New()
        Me.Size = New Size(760, 520)
        Me.StartPosition = FormStartPosition.CenterParent

        pnlRicerca.Dock = DockStyle.Top
        pnlRicerca.Height = 30
        lblCerca.Text = "Cerca"
        lblCerca.SetBounds(6, 7, 50, 18)
        txtCerca.SetBounds(60, 4, 300, 22)
        pnlRicerca.Controls.Add(lblCerca)
        pnlRicerca.Controls.Add(txtCerca)

        pnlPulsanti.Dock = DockStyle.Bottom
        pnlPulsanti.Height = 38
        pnlPulsanti.Padding = New Padding(4)
        cmdNuovo.Text = "Nuovo"
        cmdApri.Text = "Apri"
        cmdElimina.Text = "Elimina"
        cmdAggiorna.Text = "Aggiorna"
        cmdScegli.Text = "Scegli"
        cmdChiudi.Text = "Chiudi"
        pnlPulsanti.Controls.AddRange(New Control() {cmdNuovo, cmdApri, cmdElimina, cmdAggiorna, cmdScegli, cmdChiudi})

        AddHandler grdElenco.CellDoubleClick, AddressOf grdElenco_CellDoubleClick
        Me.Controls.Add(grdElenco)
        Me.Controls.Add(pnlRicerca)
        Me.Controls.Add(pnlPulsanti)
        Me.CancelButton = cmdChiudi
    End Sub

    ''' <summary>Centred on a caller smaller than the list (a picker opened from a one-row dialog), the list would start
    ''' above or left of the screen: it is moved back into it.</summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        If Left < 0 OrElse Top < 0 Then Location = New Point(Math.Max(0, Left), Math.Max(0, Top))
        ' A modal list that is not a picker is confirmed with OK (its caller goes on only then); Chiudi cancels.
        If Modal AndAlso Not fScelta Then
            cmdScegli.Text = "OK"
            cmdScegli.Visible = True
        End If
        MyBase.OnShown(e)
    End Sub

    Public ReadOnly Property Collezione As CPerCollection
        Get
            Return fColl
        End Get
    End Property

    ''' <summary>Shows the collection (loading it when it has not been loaded yet); pScelta makes the list a picker.</summary>
    Public Sub Inizializza(pColl As CPerCollection, pScelta As Boolean)
        fColl = pColl
        fScelta = pScelta
        fMulti = pColl.MultiSelezione
        Dim vTitolo As String = pColl.NomeDescrittivo
        If vTitolo = "" AndAlso pColl.ClasseElementi IsNot Nothing Then
            Dim vProto As CPerElement = TryCast(Activator.CreateInstance(pColl.ClasseElementi), CPerElement)
            If vProto IsNot Nothing Then vTitolo = vProto.DescrizioneTabella
        End If
        Me.Text = If(pScelta, "Scegliere: ", "") & vTitolo
        cmdScegli.Visible = pScelta
        cmdChiudi.Text = If(pScelta, "Annulla", "Chiudi")
        If pScelta Then
            Me.AcceptButton = cmdScegli
            If fMulti Then grdElenco.ReadOnly = False
            pColl.SetTuttiSelezionati(False)
        End If
        If pColl.State = PerState.psNuovo AndAlso pColl.Count = 0 Then pColl.Carica()
        grdElenco.Columns.Clear()
        frmEditorGenerico.RiempiGriglia(grdElenco, pColl, fMulti AndAlso pScelta)
        For Each vColonna As DataGridViewColumn In grdElenco.Columns
            vColonna.ReadOnly = vColonna.Name <> "_Scelto"
        Next
        ApplicaRicerca()
    End Sub

    ''' <summary>Reads the elements again from the database and redraws the grid.</summary>
    Public Sub AggiornaElenco()
        If fColl Is Nothing Then Exit Sub
        fColl.Carica()
        Ridisegna()
    End Sub

    ''' <summary>Redraws the grid from the collection as it is in memory.</summary>
    Friend Sub Ridisegna()
        frmEditorGenerico.RiempiGriglia(grdElenco, fColl, fMulti AndAlso fScelta)
        ApplicaRicerca()
    End Sub

    Private Sub ApplicaRicerca()
        Dim vTesto As String = txtCerca.Text.Trim.ToLower
        grdElenco.CurrentCell = Nothing
        For Each vRiga As DataGridViewRow In grdElenco.Rows
            Dim vVisibile As Boolean = (vTesto = "")
            If Not vVisibile Then
                For Each vCella As DataGridViewCell In vRiga.Cells
                    If vCella.Value IsNot Nothing AndAlso TypeOf vCella.Value Is String AndAlso CStr(vCella.Value).ToLower.Contains(vTesto) Then
                        vVisibile = True
                        Exit For
                    End If
                Next
            End If
            vRiga.Visible = vVisibile
        Next
    End Sub

    Private Sub txtCerca_TextChanged(sender As Object, e As EventArgs) Handles txtCerca.TextChanged
        ApplicaRicerca()
    End Sub

    Private Function ElementoCorrente() As CPerElement
        If grdElenco.CurrentRow Is Nothing OrElse Not grdElenco.CurrentRow.Visible Then Return Nothing
        Return TryCast(grdElenco.CurrentRow.Tag, CPerElement)
    End Function

    Private Sub cmdNuovo_Click(sender As Object, e As EventArgs) Handles cmdNuovo.Click
        Dim vNuovo As CPerElement = fColl.AggiungiNuovo()
        If vNuovo Is Nothing Then Exit Sub
        If vNuovo.RichiamaModificaModale(sender, fColl) AndAlso vNuovo.Id <> 0 Then
            Ridisegna()
            MainController.SelezionaInControllo(vNuovo, grdElenco)
        Else
            fColl.Remove(vNuovo)
            Ridisegna()
        End If
    End Sub

    Private Sub cmdApri_Click(sender As Object, e As EventArgs) Handles cmdApri.Click
        Dim vEl As CPerElement = ElementoCorrente()
        If vEl Is Nothing Then Exit Sub
        If vEl.RichiamaModificaModale(sender, fColl) Then Ridisegna()
    End Sub

    Private Sub cmdElimina_Click(sender As Object, e As EventArgs) Handles cmdElimina.Click
        Dim vEl As CPerElement = ElementoCorrente()
        If vEl Is Nothing Then Exit Sub
        If vEl.Cancella(Me, sender, True) Then
            fColl.Remove(vEl)
            Ridisegna()
        End If
    End Sub

    Private Sub cmdAggiorna_Click(sender As Object, e As EventArgs) Handles cmdAggiorna.Click
        AggiornaElenco()
    End Sub

    Private Sub grdElenco_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then Exit Sub
        If fScelta AndAlso Not fMulti Then
            cmdScegli_Click(grdElenco, EventArgs.Empty)
        ElseIf Not (fMulti AndAlso fScelta AndAlso e.ColumnIndex = 0) Then
            cmdApri_Click(grdElenco, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>True when the collection's OnCheckCanSelectEvent, if any, allows the element.</summary>
    Private Function PuòScegliere(pEl As CPerElement) As Boolean
        If fColl.EventManager.OnCheckCanSelectEvent Is Nothing Then Return True
        Dim vSender As Object = fColl
        Dim vOggetto As Object = pEl
        Return fColl.EventManager.OnCheckCanSelectEvent.Invoke(vSender, vOggetto)
    End Function

    Private Sub cmdScegli_Click(sender As Object, e As EventArgs) Handles cmdScegli.Click
        If Not fScelta Then
            If Modal Then Me.DialogResult = DialogResult.OK
            Exit Sub
        End If
        grdElenco.EndEdit()
        fColl.SetTuttiSelezionati(False)
        If fMulti Then
            For Each vRiga As DataGridViewRow In grdElenco.Rows
                If vRiga.Visible AndAlso CBool(If(vRiga.Cells("_Scelto").Value, False)) Then
                    Dim vEl As CPerElement = CType(vRiga.Tag, CPerElement)
                    If Not PuòScegliere(vEl) Then Exit Sub
                    fColl.SettaInSelezionati(vEl, True)
                End If
            Next
        Else
            Dim vEl As CPerElement = ElementoCorrente()
            If vEl Is Nothing Then
                MSMsgBox("Selezionare un elemento dell'elenco", Me, MsgBoxStyle.Information)
                Exit Sub
            End If
            If Not PuòScegliere(vEl) Then Exit Sub
            fColl.SettaInSelezionati(vEl, True)
        End If
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub cmdChiudi_Click(sender As Object, e As EventArgs) Handles cmdChiudi.Click
        If fScelta Then
            Me.DialogResult = DialogResult.Cancel
        Else
            Me.Close()
        End If
    End Sub

    ''' <summary>Redraws the list when pOggetto is its collection or one of its elements.</summary>
    Friend Sub AggiornaSeMostra(pOggetto As Object)
        If fColl Is Nothing Then Exit Sub
        If pOggetto Is fColl Then
            Ridisegna()
        ElseIf TypeOf pOggetto Is CPerElement AndAlso fColl.Contains(CType(pOggetto, CPerElement)) Then
            Ridisegna()
        End If
    End Sub

End Class
