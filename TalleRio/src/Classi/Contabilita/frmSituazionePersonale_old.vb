''' <summary>
''' The account statement window (CEstrattoConto): the year, budget or actual expenses, optionally
''' one person; Calcola lists for each quota what falls to it, what it paid and what it still owes.
''' </summary>
Public Class frmSituazionePersonale_old
    Inherits Form

    Private ReadOnly lblEsercizio As New Label
    Private ReadOnly cmbEsercizi As New ComboBox
    Private ReadOnly optPreventivo As New RadioButton
    Private ReadOnly optConsuntivo As New RadioButton
    Private ReadOnly cmdNominativo As New Button
    Private ReadOnly lblNominativo As New Label
    Private ReadOnly cmdTuttiNominativi As New Button
    Private ReadOnly cmdCalcola As New Button
    Private ReadOnly lvwRighe As New ListView
    Private ReadOnly lblTotali As New Label
    ''' <summary>
    ''' The statement this window edits. Mostra sets it, the Nominativo and Tutti buttons write its
    ''' person, and Calcola writes its year and scope before calculating, so each handler relies on
    ''' Mostra having run first.
    ''' </summary>
    Private mEstratto As CEstrattoConto
    ''' <summary>
    ''' The active years, in the same order as the items of cmbEsercizi, so that the combo's
    ''' SelectedIndex picks the year in cmdCalcola_Click.
    ''' </summary>
    Private mEsercizi As CPerCollection

    Public Sub New()
        Me.Text = "ESTRATTI CONTO"
        Me.ClientSize = New Size(760, 480)
        Me.StartPosition = FormStartPosition.CenterScreen

        lblEsercizio.Text = "Esercizio"
        lblEsercizio.Location = New Point(12, 15)
        lblEsercizio.Size = New Size(60, 18)
        cmbEsercizi.Location = New Point(76, 12)
        cmbEsercizi.Size = New Size(300, 21)
        cmbEsercizi.DropDownStyle = ComboBoxStyle.DropDownList
        optPreventivo.Text = "Preventivo"
        optPreventivo.Location = New Point(392, 12)
        optPreventivo.Size = New Size(90, 20)
        optConsuntivo.Text = "Consuntivo"
        optConsuntivo.Location = New Point(486, 12)
        optConsuntivo.Size = New Size(90, 20)
        cmdNominativo.Text = "Nominativo..."
        cmdNominativo.Location = New Point(12, 42)
        cmdNominativo.Size = New Size(100, 24)
        lblNominativo.Location = New Point(118, 47)
        lblNominativo.Size = New Size(330, 18)
        cmdTuttiNominativi.Text = "Tutti"
        cmdTuttiNominativi.Location = New Point(452, 42)
        cmdTuttiNominativi.Size = New Size(60, 24)
        cmdCalcola.Text = "Calcola"
        cmdCalcola.Location = New Point(660, 42)
        cmdCalcola.Size = New Size(88, 24)

        lvwRighe.Location = New Point(12, 74)
        lvwRighe.Size = New Size(736, 370)
        lvwRighe.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lvwRighe.View = View.Details
        lvwRighe.FullRowSelect = True
        lvwRighe.GridLines = True
        lvwRighe.Columns.Add("Nominativo", 240)
        lvwRighe.Columns.Add("Unità", 120)
        lvwRighe.Columns.Add("Dovuto", 110, HorizontalAlignment.Right)
        lvwRighe.Columns.Add("Versato", 110, HorizontalAlignment.Right)
        lvwRighe.Columns.Add("Da versare", 110, HorizontalAlignment.Right)
        lblTotali.Location = New Point(12, 452)
        lblTotali.Size = New Size(736, 18)
        lblTotali.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

        AddHandler cmdNominativo.Click, AddressOf cmdNominativo_Click
        ' Clearing the person makes the next calculation cover every quota; the label text is the
        ' same one Mostra shows when no person is set.
        AddHandler cmdTuttiNominativi.Click, Sub(s, e)
                                                 mEstratto.LinkAnagrafica = Nothing
                                                 lblNominativo.Text = "(tutti i nominativi)"
                                             End Sub
        AddHandler cmdCalcola.Click, AddressOf cmdCalcola_Click
        Me.Controls.AddRange(New Control() {lblEsercizio, cmbEsercizi, optPreventivo, optConsuntivo, cmdNominativo, lblNominativo, cmdTuttiNominativi, cmdCalcola, lvwRighe, lblTotali})
    End Sub

    ''' <summary>Shows the statement pEstratto (its year preselected when set) in the program's window.</summary>
    Public Sub Mostra(ByVal pEstratto As CEstrattoConto)
        mEstratto = pEstratto
        ' Only the budget scope checks optPreventivo; any other value of Ambito shows as actual
        ' expenses.
        optPreventivo.Checked = (pEstratto.Ambito = eAmbitoEstrattoConto.eAEC_Preventivo)
        optConsuntivo.Checked = Not optPreventivo.Checked
        lblNominativo.Text = If(AssignedAndSet(pEstratto.LinkAnagrafica), pEstratto.LinkAnagrafica.RagioneSociale, "(tutti i nominativi)")
        ' The years are reloaded at each Mostra: only those with Attivo = 'S', newest start date
        ' first, the order list being cleared first so that only this order applies.
        mEsercizi = New CPerCollection(True, Me, MainDB)
        mEsercizi.CaricaElementi(GetType(CEsercizio))
        mEsercizi.ListaOrdinamenti.Clear()
        mEsercizi.ListaCondizioni.AggiungiFiltro("", "Attivo", " = ", MainDB.SqlString("S"))
        mEsercizi.ListaOrdinamenti.Add("Data_Inizio Desc")
        mEsercizi.Carica()
        cmbEsercizi.Items.Clear()
        ' Items are added in collection order, so item i of the combo is year i of mEsercizi. If
        ' the statement's year is not among the active ones, nothing is selected and Calcola asks
        ' for a year.
        For Each lEs As CEsercizio In mEsercizi
            cmbEsercizi.Items.Add(lEs.LinkCondominio.Nome & " - " & lEs.NomeEsteso)
            If AssignedAndSet(pEstratto.LinkEsercizio) AndAlso lEs.Id = pEstratto.LinkEsercizio.Id Then cmbEsercizi.SelectedIndex = cmbEsercizi.Items.Count - 1
        Next
        ' The window becomes a child of the first open form when that form is an MDI container,
        ' and a top-level window otherwise.
        If Application.OpenForms.Count > 0 AndAlso Application.OpenForms(0).IsMdiContainer Then Me.MdiParent = Application.OpenForms(0)
        Me.Show()
    End Sub

    Private Sub cmdNominativo_Click(sender As Object, e As EventArgs)
        ' A cancelled choice (Nothing) leaves both the statement's person and the label unchanged.
        Dim lAnagrafica As CAnagrafica = SelezionaAnagrafica(Me, cmdNominativo)
        If lAnagrafica IsNot Nothing Then
            mEstratto.LinkAnagrafica = lAnagrafica
            lblNominativo.Text = lAnagrafica.RagioneSociale
        End If
    End Sub

    Private Sub cmdCalcola_Click(sender As Object, e As EventArgs)
        If cmbEsercizi.SelectedIndex < 0 Then
            MSMsgBox("Indicare l'esercizio", Me, MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        ' Year and scope are copied from the screen just before Calcola, so the calculation always
        ' uses what the user sees.
        mEstratto.LinkEsercizio = mEsercizi(cmbEsercizi.SelectedIndex)
        mEstratto.Ambito = If(optPreventivo.Checked, eAmbitoEstrattoConto.eAEC_Preventivo, eAmbitoEstrattoConto.eAEC_Consuntivo)
        Me.Cursor = Cursors.WaitCursor
        ' Finally restores the cursor even when Calcola throws; the exception still propagates and
        ' the list keeps its old rows.
        Try
            mEstratto.Calcola()
        Finally
            Me.Cursor = Cursors.Default
        End Try
        ' The totals are summed row by row. The amount still due is Dovuto minus Versato of the
        ' totals, not a sum of the rows' Saldo: rows 300/100 and 200/250 give 500 − 350 = 150.
        Dim lDovuto As Decimal = 0
        Dim lVersato As Decimal = 0
        ' Repainting is suspended while the list is rebuilt, and the old rows are cleared first so
        ' that a repeated calculation does not duplicate them.
        lvwRighe.BeginUpdate()
        lvwRighe.Items.Clear()
        For Each lRiga As CMoroso In mEstratto.Righe
            Dim lItem As New ListViewItem(lRiga.RagioneSociale)
            ' The unit column stays empty for a row with no unit.
            lItem.SubItems.Add(If(AssignedAndSet(lRiga.LinkUI), "int. " & lRiga.LinkUI.GetStringaInterno(), ""))
            lItem.SubItems.Add(FormattaValuta(lRiga.Dovuto, True))
            lItem.SubItems.Add(FormattaValuta(lRiga.Versato, True))
            lItem.SubItems.Add(FormattaValuta(lRiga.Saldo, True))
            lvwRighe.Items.Add(lItem)
            lDovuto += lRiga.Dovuto
            lVersato += lRiga.Versato
        Next
        lvwRighe.EndUpdate()
        lblTotali.Text = "Totale dovuto " & FormattaValuta(lDovuto, True) & " - versato " & FormattaValuta(lVersato, True) & " - da versare " & FormattaValuta(lDovuto - lVersato, True)
    End Sub

End Class
