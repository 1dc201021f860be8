''' <summary>
''' Puts the elements of a collection in order: a list with Su and Giù buttons. On OK each
''' element gets its new position (the field Posizione, or the one named by Carica) and the
''' changed ones are saved in one transaction.
''' </summary>
Public Class frmOrdinaOggetti
    Inherits Form

    ''' <summary>
    ''' Carica sets this collection, and cmdOk_Click takes its database manager from it.
    ''' </summary>
    Private fColl As CPerCollection
    ''' <summary>
    ''' The default position field, which Carica replaces only when given a non-empty name.
    ''' </summary>
    Private fCampoPosizione As String = "Posizione"
    Private ReadOnly lstOggetti As New ListBox
    Private ReadOnly pnlSpostamenti As New FlowLayoutPanel
    Friend WithEvents cmdSu As New Button
    Friend WithEvents cmdGiu As New Button
    Private ReadOnly pnlPulsanti As New FlowLayoutPanel
    Friend WithEvents cmdOk As New Button
    Private ReadOnly cmdAnnulla As New Button

    Public Sub New()
        Me.Text = "Ordina"
        Me.Size = New Size(460, 520)
        Me.StartPosition = FormStartPosition.CenterParent
        lstOggetti.Dock = DockStyle.Fill
        lstOggetti.FormattingEnabled = True
        ' The list holds the CPerElement objects themselves, so FormattaVoce supplies the text
        ' each one shows.
        AddHandler lstOggetti.Format, AddressOf FormattaVoce
        pnlSpostamenti.Dock = DockStyle.Right
        pnlSpostamenti.Width = 70
        pnlSpostamenti.FlowDirection = FlowDirection.TopDown
        cmdSu.Text = "Su"
        cmdGiu.Text = "Giù"
        pnlSpostamenti.Controls.AddRange(New Control() {cmdSu, cmdGiu})
        pnlPulsanti.Dock = DockStyle.Bottom
        pnlPulsanti.Height = 38
        ' With right-to-left flow, cmdAnnulla is added first and sits at the right edge, with OK
        ' to its left.
        pnlPulsanti.FlowDirection = FlowDirection.RightToLeft
        cmdAnnulla.Text = "Annulla"
        ' Annulla closes the dialog through its DialogResult. OK has none, because cmdOk_Click
        ' sets OK only after the save is committed, so a failed save keeps the dialog open.
        cmdAnnulla.DialogResult = DialogResult.Cancel
        cmdOk.Text = "OK"
        pnlPulsanti.Controls.Add(cmdAnnulla)
        pnlPulsanti.Controls.Add(cmdOk)
        Me.Controls.Add(lstOggetti)
        Me.Controls.Add(pnlSpostamenti)
        Me.Controls.Add(pnlPulsanti)
        Me.CancelButton = cmdAnnulla
    End Sub

    ''' <summary>
    ''' When this is empty, FormattaVoce uses the element's short description.
    ''' </summary>
    Private fCampoDescrizione As String = ""

    ''' <summary>
    ''' Shows the elements of pColl, in their present order, with pSelezionato selected; each
    ''' one is shown by the field pCampoDescrizione (its short description when empty).
    ''' pCampoPosizione names the position field (Posizione when empty), pTitolo the title.
    ''' Returns True when the new order was saved.
    ''' </summary>
    Public Function Carica(pFormChiamante As Form, pControlloChiamante As Object, pColl As CPerCollection, pSelezionato As CPerElement,
                           pCampoDescrizione As String, Optional pCampoPosizione As String = "", Optional pTitolo As String = "") As Boolean
        fColl = pColl
        ' If(x, "") turns a Nothing name into "", so the later checks compare only strings.
        fCampoDescrizione = If(pCampoDescrizione, "")
        If pCampoPosizione <> "" Then fCampoPosizione = pCampoPosizione
        If pTitolo <> "" Then Me.Text = pTitolo
        ' Only a new, empty collection is loaded here. Any other collection is ordered as it
        ' stands.
        If pColl.State = PerState.psNuovo AndAlso pColl.Count = 0 Then pColl.Carica()
        ' Elements are sorted by the position field, ascending. OrderBy is stable, so positions 3,
        ' 1, 1 give the two 1s in collection order, then 3.
        Dim vElementi As List(Of CPerElement) = pColl.Cast(Of CPerElement).OrderBy(Function(x) x.getCampo(fCampoPosizione).AsInteger).ToList()
        For Each vEl As CPerElement In vElementi
            lstOggetti.Items.Add(vEl)
        Next
        If pSelezionato IsNot Nothing Then
            ' The match is by Id, not by reference. The loop does not stop, so the last item with
            ' that Id is the one selected.
            For i As Integer = 0 To lstOggetti.Items.Count - 1
                If CType(lstOggetti.Items(i), CPerElement).Id = pSelezionato.Id Then lstOggetti.SelectedIndex = i
            Next
        End If
        Dim vRis As DialogResult
        ' The caller becomes the owner only while it is visible.
        If pFormChiamante IsNot Nothing AndAlso pFormChiamante.Visible Then
            vRis = Me.ShowDialog(pFormChiamante)
        Else
            vRis = Me.ShowDialog()
        End If
        ' True only when cmdOk_Click committed the transaction and set OK; Annulla, Esc or closing
        ' the window give False.
        Return vRis = DialogResult.OK
    End Function

    Private Sub FormattaVoce(sender As Object, e As ListControlConvertEventArgs)
        Dim vEl As CPerElement = TryCast(e.ListItem, CPerElement)
        If vEl Is Nothing Then Exit Sub
        Dim vTesto As String = ""
        ' The named field is tried first. An empty field or an empty name falls back to
        ' DescrizioneElemento.
        If fCampoDescrizione <> "" Then vTesto = vEl.getCampo(fCampoDescrizione).AsString
        If vTesto = "" Then vTesto = frmEditorGenerico.DescrizioneElemento(vEl)
        e.Value = vTesto
    End Sub

    Private Sub Sposta(pDelta As Integer)
        Dim i As Integer = lstOggetti.SelectedIndex
        ' Nothing happens with no selection or a move past an end. Su on the first item gives i +
        ' pDelta = -1 and exits.
        If i < 0 OrElse i + pDelta < 0 OrElse i + pDelta >= lstOggetti.Items.Count Then Exit Sub
        Dim vEl As Object = lstOggetti.Items(i)
        ' Remove then insert: with [A, B, C] and B moved down, removal leaves [A, C] and insertion
        ' at 2 gives [A, C, B]. Reselecting lets repeated clicks keep moving the same item.
        lstOggetti.Items.RemoveAt(i)
        lstOggetti.Items.Insert(i + pDelta, vEl)
        lstOggetti.SelectedIndex = i + pDelta
    End Sub

    Private Sub cmdSu_Click(sender As Object, e As EventArgs) Handles cmdSu.Click
        Sposta(-1)
    End Sub

    Private Sub cmdGiu_Click(sender As Object, e As EventArgs) Handles cmdGiu.Click
        Sposta(1)
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        ' The collection's own database manager is used, or MainDB when it has none.
        Dim vDb As CGestoreDB = If(fColl.GestoreDb, MainDB)
        Dim vTransazione As Integer = vDb.IniziaTransazione(Me)
        ' Positions are written 1-based in list order, and only elements whose value differs are
        ' saved. With X at 2 and Y at 1 shown as X, Y, X gets 1 and Y gets 2.
        For i As Integer = 0 To lstOggetti.Items.Count - 1
            Dim vEl As CPerElement = CType(lstOggetti.Items(i), CPerElement)
            If vEl.getCampo(fCampoPosizione).AsInteger <> i + 1 Then
                vEl.getCampo(fCampoPosizione).AsInteger = i + 1
                ' Any result other than srOk rolls the transaction back, shows the manager's last
                ' error and leaves the dialog open.
                If vEl.Persisti(False, True, True, Me, False, True, True) <> SqlRisultato.srOk Then
                    vDb.AnnullaTransazione()
                    MSMsgBox("Impossibile salvare il nuovo ordine: " & vDb.UltimoMessaggioErrore, Me, MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
            End If
        Next
        ' The commit uses the number returned by IniziaTransazione. If it fails, the dialog stays
        ' open as well.
        If vDb.ConfermaTransazione(vTransazione) <> SqlRisultato.srOk Then
            MSMsgBox("Impossibile salvare il nuovo ordine: " & vDb.UltimoMessaggioErrore, Me, MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        ' Setting DialogResult ends the modal dialog, and Carica then returns True.
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
