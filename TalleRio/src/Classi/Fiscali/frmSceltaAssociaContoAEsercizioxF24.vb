''' <summary>
''' The account-assignment grid CCreaF24 shows (modal) before the F24 forms are created: one row per fiscal year of the
''' withholdings, with the bank account of the condominium's current year to pay from (a choice among that year's
''' accounts). OK runs the collection's OnVerificaDatiPrimaDiAccettareModifiche check (CCreaF24.ControllaIConti) and
''' closes with OK only when it passes.
''' </summary>
Public Class frmSceltaAssociaContoAEsercizioxF24
    Inherits System.Windows.Forms.Form

    Private WithEvents grdConti As DataGridView
    Private WithEvents cmdOK As Button
    Private WithEvents cmdAnnulla As Button
    ''' <summary>
    ''' The collection supplied by the caller. Each grid row's Tag is one of its elements, and the
    ''' account choice is written straight into that element.
    ''' </summary>
    Private mAssegnazioni As CPerCollection

    Public Sub New()
        MyBase.New()
        Me.Text = "Conti per il versamento delle ritenute"
        Me.Size = New Size(800, 400)
        Me.StartPosition = FormStartPosition.CenterParent
        ' Not ReadOnly so that the combo column can be edited. The condominium and fiscal-year
        ' columns are read-only.
        grdConti = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                                          .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        grdConti.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colCondominio", .HeaderText = "Condominio", .ReadOnly = True})
        grdConti.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "colEsercizio", .HeaderText = "Esercizio delle ritenute", .ReadOnly = True})
        grdConti.Columns.Add(New DataGridViewComboBoxColumn With {.Name = "colConto", .HeaderText = "Conto corrente", .FlatStyle = FlatStyle.Flat})
        Dim pnlBottoni As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
        cmdAnnulla = New Button With {.Text = "Annulla", .Width = 100}
        cmdOK = New Button With {.Text = "OK", .Width = 100}
        pnlBottoni.Controls.AddRange(New Control() {cmdAnnulla, cmdOK})
        Me.Controls.Add(grdConti)
        Me.Controls.Add(pnlBottoni)
        ' Enter triggers cmdOK and Esc triggers cmdAnnulla.
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdAnnulla
    End Sub

    Private Sub frmSceltaAssociaContoAEsercizioxF24_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        mAssegnazioni = TryCast(MainController.TrovaCaller(Me), CPerCollection)
        ' Without a caller collection the grid stays empty. OK then closes with OK, because there
        ' is no check to run.
        If mAssegnazioni Is Nothing Then Exit Sub
        For Each lAssocia As CAssociaContoAEsercizioxF24 In mAssegnazioni
            Dim lIndice As Integer = grdConti.Rows.Add()
            Dim lRiga As DataGridViewRow = grdConti.Rows(lIndice)
            lRiga.Tag = lAssocia
            lRiga.Cells("colCondominio").Value = lAssocia.LinkCondominio.Nome
            lRiga.Cells("colEsercizio").Value = lAssocia.LinkEsercizioRegistrazione.CreaDescrizioneLunga(False)
            ' The accounts of the row's current year (the field's choice list) and the one already assigned.
            Dim lCella As DataGridViewComboBoxCell = CType(lRiga.Cells("colConto"), DataGridViewComboBoxCell)
            ' The cell shows each choice's Descrizione but stores its Conto, the
            ' CPonteEsercizioConto object itself. CellValueChanged casts that object back.
            lCella.DisplayMember = "Descrizione"
            lCella.ValueMember = "Conto"
            Dim lScelte As New List(Of Object)
            For Each lPonte As CPonteEsercizioConto In CType(lAssocia.getCampo("Id_Conto_da_Usare"), CPerField).ScegliDaCollection
                lScelte.Add(New With {Key .Descrizione = lPonte.CreaDescrizioneBreve, Key .Conto = CObj(lPonte)})
            Next
            ' Each cell gets its own list, because each row offers the accounts of its own fiscal
            ' year.
            lCella.DataSource = lScelte
            If AssignedAndSet(lAssocia.LinkContoScelto) Then
                ' Preselects the choice whose Id equals the assigned account. If none matches, the
                ' cell stays empty. Setting Value raises CellValueChanged, which writes the same
                ' account back.
                lCella.Value = lScelte.Cast(Of Object).Select(Function(s) s.Conto).FirstOrDefault(Function(c) CType(c, CPonteEsercizioConto).Id = lAssocia.LinkContoScelto.Id)
            End If
        Next
    End Sub

    Private Sub grdConti_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles grdConti.CellValueChanged
        ' Only the account column is copied back. A cleared cell gives Nothing through TryCast,
        ' which unassigns the account.
        If e.RowIndex < 0 OrElse grdConti.Columns(e.ColumnIndex).Name <> "colConto" Then Exit Sub
        Dim lRiga As DataGridViewRow = grdConti.Rows(e.RowIndex)
        CType(lRiga.Tag, CAssociaContoAEsercizioxF24).LinkContoScelto = TryCast(lRiga.Cells("colConto").Value, CPonteEsercizioConto)
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        ' Commits a combo edit still open, so the element is updated through CellValueChanged
        ' before the check runs.
        grdConti.EndEdit()
        If mAssegnazioni IsNot Nothing AndAlso mAssegnazioni.EventManager.OnVerificaDatiPrimaDiAccettareModifiche IsNot Nothing Then
            ' When the collection's check returns False the dialog stays open, so the user can
            ' correct the accounts.
            If Not mAssegnazioni.EventManager.OnVerificaDatiPrimaDiAccettareModifiche.Invoke(Me) Then Exit Sub
        End If
        ' Setting DialogResult on a form shown modally closes it with that result.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub cmdAnnulla_Click(sender As Object, e As EventArgs) Handles cmdAnnulla.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub
End Class
