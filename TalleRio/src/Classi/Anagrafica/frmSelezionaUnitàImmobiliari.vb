''' <summary>
''' Scelta delle unità immobiliari: l'elenco delle unità offerte, che si può restringere a quelle dei
''' nominativi scelti (la scelta dei nominativi riconosce questa maschera come chiamante), con le
''' caselle per scegliere le unità.
''' </summary>
Public Class frmSelezionaUnitàImmobiliari
    Inherits Form

    ''' <summary>
    ''' Shows the pTitolo passed to Mostra, above the filter row.
    ''' </summary>
    Private ReadOnly lblTitolo As New Label
    ''' <summary>
    ''' Its item indices match mMostrate one to one, because CaricaLista always fills the two
    ''' together; ItemCheck is handled to keep a single tick when needed.
    ''' </summary>
    Private WithEvents lstUnità As New CheckedListBox
    Private ReadOnly lnkNominativi As New LinkLabel
    Private WithEvents cmdNominativi As New Button
    Private WithEvents cmdAnnullaNominativi As New Button
    Private WithEvents cmdTutti As New Button
    Private WithEvents cmdNessuno As New Button
    Private WithEvents cmdOK As New Button
    Private WithEvents cmdAnnulla As New Button

    ''' <summary>
    ''' The units offered by the caller of Mostra; CaricaLista walks it, so Mostra sets it before
    ''' the first load.
    ''' </summary>
    Private mUnità As CPerCollection
    ''' <summary>
    ''' The people used as a filter; Nothing or empty means no filter, so every offered unit is
    ''' listed.
    ''' </summary>
    Private mNominativi As CPerCollection
    ''' <summary>
    ''' When False, lstUnità_ItemCheck keeps at most one unit ticked.
    ''' </summary>
    Private mMultiSelezione As Boolean = True
    ''' <summary>
    ''' The units actually shown, in list order, so a checked index maps back to its unit: if units
    ''' 1, 2 and 3 are offered and the filter keeps 1 and 3, list index 1 is unit 3.
    ''' </summary>
    Private ReadOnly mMostrate As New List(Of CUnitàImmobiliare)

    Public Sub New()
        Dim vNominativi As New FlowLayoutPanel
        Dim vPulsanti As New FlowLayoutPanel

        Me.Text = "UNITA' IMMOBILIARI"
        Me.ClientSize = New Size(620, 520)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.ShowInTaskbar = False

        lblTitolo.Dock = DockStyle.Top
        lblTitolo.Height = 28
        lblTitolo.Padding = New Padding(6, 6, 6, 0)

        cmdNominativi.Text = "Nominativi..."
        cmdNominativi.AutoSize = True
        cmdAnnullaNominativi.Text = "X"
        cmdAnnullaNominativi.AutoSize = True
        lnkNominativi.AutoSize = True
        lnkNominativi.Margin = New Padding(3, 8, 3, 3)
        lnkNominativi.Text = "Tutti i nominativi"
        vNominativi.Dock = DockStyle.Top
        vNominativi.Height = 34
        vNominativi.Controls.AddRange(New Control() {cmdNominativi, cmdAnnullaNominativi, lnkNominativi})

        lstUnità.Dock = DockStyle.Fill
        lstUnità.CheckOnClick = True
        lstUnità.IntegralHeight = False

        cmdTutti.Text = "Tutti"
        cmdNessuno.Text = "Nessuno"
        cmdOK.Text = "OK"
        cmdAnnulla.Text = "Annulla"
        vPulsanti.Dock = DockStyle.Bottom
        vPulsanti.Height = 36
        vPulsanti.FlowDirection = FlowDirection.RightToLeft
        ' With right-to-left flow the first control added sits at the right edge, so the buttons
        ' read Tutti, Nessuno, OK, Annulla from left to right.
        vPulsanti.Controls.AddRange(New Control() {cmdAnnulla, cmdOK, cmdNessuno, cmdTutti})

        ' lstUnità is added first so it is docked last and Fill takes only the space left by the
        ' top panels and the bottom buttons; lblTitolo, added after vNominativi, is docked earlier
        ' and so sits above it.
        Me.Controls.Add(lstUnità)
        Me.Controls.Add(vNominativi)
        Me.Controls.Add(lblTitolo)
        Me.Controls.Add(vPulsanti)
        ' Enter goes through cmdOK_Click, so the check that at least one unit is ticked still
        ' applies.
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdAnnulla
    End Sub

    ''' <summary>
    ''' Mostra le unità offerte e restituisce quelle spuntate (con pMultiSelezione False una sola),
    ''' Nothing se l'utente annulla.
    ''' </summary>
    Public Function Mostra(ByVal pUnità As CPerCollection, ByVal pMultiSelezione As Boolean, ByVal pTitolo As String, Optional ByVal pProprietario As Form = Nothing) As CPerCollection
        ' Stays Nothing when the dialog is cancelled, which is how the caller tells a cancel from
        ' a choice.
        Dim vRis As CPerCollection = Nothing

        mUnità = pUnità
        mMultiSelezione = pMultiSelezione
        lblTitolo.Text = pTitolo
        ' Hidden for a single choice, where ticking every row through ItemCheck would leave only
        ' the last one ticked.
        cmdTutti.Visible = pMultiSelezione
        cmdNessuno.Visible = pMultiSelezione
        ' mNominativi is not reset here, so calling Mostra again on the same instance keeps the
        ' previous filter.
        CaricaLista()

        If Me.ShowDialog(pProprietario) = DialogResult.OK Then
            vRis = New CPerCollection(GetType(CUnitàImmobiliare), Nothing, MainDB)
            ' The list is not reloaded between closing and this loop, so each checked index is
            ' still valid in mMostrate.
            For Each vIndice As Integer In lstUnità.CheckedIndices
                vRis.AggiungiNuovo(mMostrate(vIndice))
            Next
        End If
        Return vRis
    End Function

    ''' <summary>
    ''' Le unità offerte, ristrette ai nominativi scelti (con un legame in corso con l'unità).
    ''' </summary>
    Private Sub CaricaLista()
        ' The ids of the units linked to the chosen people; an id repeated by several people does
        ' no harm, since it is only tested with Contains.
        Dim vIdUI As New List(Of Integer)

        If COLL_IsNotEmpty(mNominativi) Then
            For Each vAna As CAnagrafica In mNominativi
                For Each vPonte As CPonteQuotaUI In vAna.GetPonteQuoteUI(Nothing, True)
                    vIdUI.Add(vPonte.getCampo("Id_UI").AsInteger)
                Next
            Next
        End If

        ' Clearing the items drops every tick, so changing or removing the filter loses the units
        ' ticked so far.
        lstUnità.Items.Clear()
        mMostrate.Clear()
        For Each vUI As CUnitàImmobiliare In mUnità
            ' Example: if the chosen people are linked to units 5 and 9 and units 5, 7 and 9 are
            ' offered, only 5 and 9 are listed.
            If Not COLL_IsNotEmpty(mNominativi) OrElse vIdUI.Contains(vUI.Id) Then
                mMostrate.Add(vUI)
                lstUnità.Items.Add(vUI.StringaPosizione(True, True, True, True, False) & " - " & vUI.CreaDescrizioneBreve)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Puts the short descriptions of the chosen people in the link, separated by commas, or the
    ''' default text when there is no filter.
    ''' </summary>
    Private Sub AggiornaLnkNominativi()
        Dim vTesto As String = ""
        If COLL_IsNotEmpty(mNominativi) Then
            For Each vAna As CAnagrafica In mNominativi
                vTesto = Txt_ConcatenaStringa(vTesto, vAna.CreaDescrizioneBreve, ", ")
            Next
        Else
            vTesto = "Tutti i nominativi"
        End If
        lnkNominativi.Text = vTesto
    End Sub

    Private Sub cmdNominativi_Click(sender As Object, e As EventArgs) Handles cmdNominativi.Click
        ' The current filter is passed to the chooser; a Nothing result leaves both the filter and
        ' the list as they were.
        Dim vScelti As CPerCollection = SelezionaAnagrafiche(Me, cmdNominativi, Nothing, Nothing, Me, mNominativi)
        If vScelti IsNot Nothing Then
            mNominativi = vScelti
            AggiornaLnkNominativi()
            CaricaLista()
        End If
    End Sub

    Private Sub cmdAnnullaNominativi_Click(sender As Object, e As EventArgs) Handles cmdAnnullaNominativi.Click
        ' Removing the filter reloads every offered unit.
        mNominativi = Nothing
        AggiornaLnkNominativi()
        CaricaLista()
    End Sub

    Private Sub cmdTutti_Click(sender As Object, e As EventArgs) Handles cmdTutti.Click
        ' Each SetItemChecked raises ItemCheck; this button is visible only for a multiple choice,
        ' so the single-choice branch does not run.
        For i As Integer = 0 To lstUnità.Items.Count - 1
            lstUnità.SetItemChecked(i, True)
        Next
    End Sub

    Private Sub cmdNessuno_Click(sender As Object, e As EventArgs) Handles cmdNessuno.Click
        For i As Integer = 0 To lstUnità.Items.Count - 1
            lstUnità.SetItemChecked(i, False)
        Next
    End Sub

    Private Sub lstUnità_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles lstUnità.ItemCheck
        ' With a single choice, checking an unit unchecks the others.
        If Not mMultiSelezione AndAlso e.NewValue = CheckState.Checked Then
            ' e.NewValue is not yet applied when this runs; unticking another row raises ItemCheck
            ' again with Unchecked, which skips this branch, so the handler does not recurse.
            For i As Integer = 0 To lstUnità.Items.Count - 1
                If i <> e.Index AndAlso lstUnità.GetItemChecked(i) Then lstUnità.SetItemChecked(i, False)
            Next
        End If
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        ' Without a tick, the warning is shown and DialogResult is left unset, so the dialog stays
        ' open.
        If lstUnità.CheckedIndices.Count = 0 Then
            MSMsgBox("Selezionare almeno un'unità immobiliare.", Nothing, MsgBoxStyle.Exclamation, Nothing)
            Exit Sub
        End If
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub cmdAnnulla_Click(sender As Object, e As EventArgs) Handles cmdAnnulla.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

End Class
