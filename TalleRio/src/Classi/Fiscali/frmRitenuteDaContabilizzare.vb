''' <summary>
''' The withholding of paid supplier invoices not yet booked (CRitenutaDaContabilizzare): the user
''' ticks the rows and books them.
''' </summary>
Public Class frmRitenuteDaContabilizzare
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only the check column is editable. Each row's Tag holds the CRitenutaDaContabilizzare it
    ''' shows, and cmdContabilizza_Click books from there.
    ''' </summary>
    Private WithEvents grdRitenute As DataGridView
    Private WithEvents cmdContabilizza As Button
    Private WithEvents cmdChiudi As Button

    Public Sub New()
        MyBase.New()
        Me.Text = "Ritenute da contabilizzare"
        Me.Size = New Size(860, 480)
        Me.StartPosition = FormStartPosition.CenterParent

        ' The grid is not ReadOnly as a whole so that the tick column can be edited. The text
        ' columns are made read-only one by one below.
        grdRitenute = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                                             .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False,
                                             .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        ' colScelta is column 0. Its Value is read with CBool when booking.
        grdRitenute.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "colScelta", .HeaderText = "", .FillWeight = 10})
        For Each lColonna As String() In {New String() {"colCondominio", "Condominio"}, New String() {"colFornitore", "Fornitore"},
                                          New String() {"colFattura", "Fattura"}, New String() {"colPagato", "Netto pagato"},
                                          New String() {"colRitenuta", "Ritenuta da contabilizzare"}}
            grdRitenute.Columns.Add(New DataGridViewTextBoxColumn With {.Name = lColonna(0), .HeaderText = lColonna(1), .ReadOnly = True})
        Next
        Dim pnlBottoni As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
        cmdChiudi = New Button With {.Text = "Chiudi", .Width = 100}
        cmdContabilizza = New Button With {.Text = "Contabilizza", .Width = 120}
        ' With RightToLeft flow, cmdChiudi, added first, ends up rightmost and Contabilizza sits
        ' to its left.
        pnlBottoni.Controls.AddRange(New Control() {cmdChiudi, cmdContabilizza})
        Me.Controls.Add(grdRitenute)
        Me.Controls.Add(pnlBottoni)
        Me.CancelButton = cmdChiudi
    End Sub

    Private Sub frmRitenuteDaContabilizzare_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        CaricaGriglia()
    End Sub

    Private Sub CaricaGriglia()
        grdRitenute.Rows.Clear()
        Dim lColl As New CPerCollection(True, Nothing, MainDB)
        lColl.CaricaElementi(GetType(CRitenutaDaContabilizzare), "", True, TipoCaricamentoFigli.Delegato)
        For Each lR As CRitenutaDaContabilizzare In lColl
            Dim lFornitore As String = ""
            ' The supplier name stays blank unless both the invoice and its anagrafica are linked.
            If AssignedAndSet(lR.LinkFattura) AndAlso AssignedAndSet(lR.LinkFattura.LinkAnagrafica) Then lFornitore = lR.LinkFattura.LinkAnagrafica.GetRagioneSociale()
            ' The first value False leaves every row unticked, including after each reload.
            Dim lIndice As Integer = grdRitenute.Rows.Add(False, lR.LinkCondominio.Nome, lFornitore, lR.CreaDescrizioneBreve,
                                                          FormattaValuta(lR.Pagato, True), FormattaValuta(lR.GetRitenutaDaContabilizzare, True))
            grdRitenute.Rows(lIndice).Tag = lR
        Next
    End Sub

    Private Sub cmdContabilizza_Click(sender As Object, e As EventArgs) Handles cmdContabilizza.Click
        Dim lLog As New List(Of CMessaggio)
        ' Pushes a tick still being edited into the cell's Value. Without it, the checkbox clicked
        ' last would read as its old state.
        grdRitenute.CommitEdit(DataGridViewDataErrorContexts.Commit)
        For Each lRiga As DataGridViewRow In grdRitenute.Rows
            If Not CBool(lRiga.Cells("colScelta").Value) Then Continue For
            Dim lR As CRitenutaDaContabilizzare = CType(lRiga.Tag, CRitenutaDaContabilizzare)
            ' Each ticked row is booked on its own. A failure is logged with the error icon and
            ' the loop carries on with the remaining rows.
            If lR.Contabilizza() Then
                lLog.Add(New CMessaggio(My.Resources.Lvw_Ok16, lR.CreaDescrizioneBreve & ": ritenuta contabilizzata", lR.LinkCondominio.Nome))
            Else
                lLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, lR.CreaDescrizioneBreve & ": impossibile contabilizzare la ritenuta", lR.LinkCondominio.Nome))
            End If
        Next
        ' Every ticked row adds exactly one message, so an empty log means nothing was ticked.
        If lLog.Count = 0 Then
            MSMsgBox("Selezionare le ritenute da contabilizzare", , MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        Dim lFrm As New frmMessaggio
        ' Shows the per-row outcome, then reloads the grid from the database. This also clears all
        ' ticks.
        lFrm.Carica(eTipoFrmMessaggio.eMSGeventi, lLog, "RITENUTE CONTABILIZZATE")
        CaricaGriglia()
    End Sub

    Private Sub cmdChiudi_Click(sender As Object, e As EventArgs) Handles cmdChiudi.Click
        Me.Close()
    End Sub
End Class
