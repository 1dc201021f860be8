''' <summary>
''' Confirms as paid the F24 forms matched with bank movements: each ticked form takes the value
''' date of its movement as payment date, is confirmed, and its Erario lines are linked to the
''' payment movements of their withholding registrations.
''' </summary>
Public Class frmConfermaF24
    Inherits System.Windows.Forms.Form

    Private WithEvents grdF24 As DataGridView
    Private WithEvents cmdConferma As Button
    Private WithEvents cmdAnnulla As Button

    ''' <summary>
    ''' Set by Mostra. The grid rows hold the same CF24 objects in their Tag, and cmdConferma_Click
    ''' reads them back from there.
    ''' </summary>
    Private mF24 As CPerCollection

    Public Sub New()
        MyBase.New()
        Me.Text = "Conferma pagamento modelli F24"
        Me.Size = New Size(820, 420)
        Me.StartPosition = FormStartPosition.CenterParent

        grdF24 = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                                        .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        ' The checkbox column is the only editable column, because the four text columns added
        ' below are ReadOnly. cmdConferma_Click reads the checkbox by the name colScelta.
        grdF24.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "colScelta", .HeaderText = "", .FillWeight = 10})
        For Each lColonna As String() In {New String() {"colCondominio", "Condominio"}, New String() {"colImporto", "Importo F24"},
                                          New String() {"colDataF24", "Data F24"}, New String() {"colDataMovimento", "Data movimento"}}
            grdF24.Columns.Add(New DataGridViewTextBoxColumn With {.Name = lColonna(0), .HeaderText = lColonna(1), .ReadOnly = True})
        Next
        ' With RightToLeft flow, cmdAnnulla, added first, sits at the right edge and cmdConferma
        ' sits to its left.
        Dim pnlBottoni As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
        cmdAnnulla = New Button With {.Text = "Annulla", .Width = 100}
        cmdConferma = New Button With {.Text = "Conferma", .Width = 100}
        pnlBottoni.Controls.AddRange(New Control() {cmdAnnulla, cmdConferma})
        Me.Controls.Add(grdF24)
        Me.Controls.Add(pnlBottoni)
        Me.CancelButton = cmdAnnulla
    End Sub

    ''' <summary>
    ''' Shows the forms (all ticked); modal or not.
    ''' </summary>
    Public Sub Mostra(ByVal pF24 As CPerCollection, ByVal pNonModale As Boolean)
        mF24 = pF24
        grdF24.Rows.Clear()
        ' Each element is cast to CF24, and LinkCondominio.Nome is read for each one, so every
        ' form in the collection needs a linked condominium.
        For Each lF24 As CF24 In mF24
            Dim lDataMovimento As String = ""
            ' A form without a DisposizionePagamento shows an empty movement date.
            If lF24.DisposizionePagamento IsNot Nothing Then lDataMovimento = FormattaData(lF24.DisposizionePagamento.GetDataValuta(True), eTipoFormatoData.eTFD_Italiano)
            ' Values are given in column order, and the leading True ticks every row, so every
            ' form starts out selected.
            Dim lIndice As Integer = grdF24.Rows.Add(True, lF24.LinkCondominio.Nome, FormattaValuta(lF24.GetImportoVersato, True),
                                                     FormattaData(lF24.DataVersamento, eTipoFormatoData.eTFD_Italiano), lDataMovimento)
            grdF24.Rows(lIndice).Tag = lF24
        Next
        ' The non-modal branch returns at once. The modal branch blocks until one of the two
        ' buttons closes the form.
        If pNonModale Then
            Me.Show()
        Else
            Me.ShowDialog()
        End If
    End Sub

    Private Sub cmdConferma_Click(sender As Object, e As EventArgs) Handles cmdConferma.Click
        Dim lLog As New List(Of CMessaggio)
        ' Commits a checkbox change that is still being edited, so a box clicked just before
        ' pressing Conferma is counted.
        grdF24.CommitEdit(DataGridViewDataErrorContexts.Commit)
        For Each lRiga As DataGridViewRow In grdF24.Rows
            ' Unticked rows are skipped, and their forms are left untouched.
            If Not CBool(lRiga.Cells("colScelta").Value) Then Continue For
            Dim lF24 As CF24 = CType(lRiga.Tag, CF24)
            Dim lGruppo As String = lF24.LinkCondominio.Nome
            ' The payment date becomes the value date of the linked movement. A form with no
            ' movement keeps its existing DataVersamento.
            If lF24.DisposizionePagamento IsNot Nothing Then lF24.DataVersamento = lF24.DisposizionePagamento.GetDataValuta(True)
            lF24.Confermato = True
            ' When saving fails, the form gets an error message and its Erario lines are not
            ' processed. The loop then continues with the next row.
            If lF24.Persisti(True, True) <> SqlRisultato.srOk Then
                lLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile confermare il modello F24 n. " & lF24.Id, lGruppo))
                Continue For
            End If
            ' Runs only after a successful save. Each valid Erario line updates its link to the
            ' payment, and any messages go into the same log under the condominium's name.
            For Each lErario As CF24_Erario_Dettaglio In lF24.Erario.Validi(True)
                lErario.AggiornaCollegamentoInPagamento(True, lLog, True)
            Next
            lLog.Add(New CMessaggio(My.Resources.Lvw_Ok16, "Modello F24 n. " & lF24.Id & " confermato (" & FormattaValuta(lF24.GetImportoVersato, True) & ")", lGruppo))
        Next
        ' When no row is ticked the log is empty and no message window opens.
        If lLog.Count > 0 Then
            Dim lFrm As New frmMessaggio
            lFrm.Carica(eTipoFrmMessaggio.eMSGeventi, lLog, "CONFERMA MODELLI F24")
        End If
        ' OK is returned even when some forms failed to save, so the result of each form appears
        ' only in the message list.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdAnnulla_Click(sender As Object, e As EventArgs) Handles cmdAnnulla.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
