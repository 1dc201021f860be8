''' <summary>
''' Asks, slip by slip, for the extra lines to print on the payment slips (date, text, amount) of a
''' CCR_ModelloRata: "Applica" goes on (ContinuaUsoRigheAggiuntive), with "Applica a tutti" the
''' same lines go on every following slip without asking again (ApplicaRigheAggiuntiveATutti);
''' "Interrompi" stops adding lines.
''' </summary>
Public Class frmRate_RigheAggiuntive
    Inherits Form

    Private ReadOnly lblTitolo As New Label
    Private ReadOnly lblSottotitolo As New Label
    Private ReadOnly grdRighe As New DataGridView
    Private ReadOnly chkApplicaATutti As New CheckBox
    Private ReadOnly cmdApplica As New Button
    Private ReadOnly cmdInterrompi As New Button
    ''' <summary>
    ''' Set by Mostra before the dialog opens, then read by LeggiRighe and by both button handlers.
    ''' </summary>
    Private mModello As CCR_ModelloRata

    Public Sub New()
        Me.Text = "RIGHE AGGIUNTIVE DEI BOLLETTINI"
        Me.ClientSize = New Size(620, 360)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        lblTitolo.Location = New Point(12, 10)
        lblTitolo.Size = New Size(596, 20)
        lblTitolo.Font = New Font(Me.Font, FontStyle.Bold)
        lblSottotitolo.Location = New Point(12, 32)
        lblSottotitolo.Size = New Size(596, 70)

        grdRighe.Location = New Point(12, 106)
        grdRighe.Size = New Size(596, 180)
        ' With rows neither added nor deleted, the grid keeps one row per extra line, in the same
        ' order, which LeggiRighe relies on when it matches rows by index.
        grdRighe.AllowUserToAddRows = False
        grdRighe.AllowUserToDeleteRows = False
        grdRighe.RowHeadersVisible = False
        grdRighe.Columns.Add("Data", "Data")
        grdRighe.Columns.Add("Testo", "Descrizione")
        grdRighe.Columns.Add("Importo", "Importo")
        grdRighe.Columns(0).Width = 100
        grdRighe.Columns(1).Width = 370
        grdRighe.Columns(2).Width = 100
        grdRighe.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        chkApplicaATutti.Location = New Point(12, 294)
        chkApplicaATutti.Size = New Size(380, 20)
        chkApplicaATutti.Text = "Applica queste righe a tutti i bollettini successivi"

        cmdApplica.Location = New Point(412, 322)
        cmdApplica.Size = New Size(95, 26)
        cmdApplica.Text = "Applica"
        cmdInterrompi.Location = New Point(513, 322)
        cmdInterrompi.Size = New Size(95, 26)
        cmdInterrompi.Text = "Interrompi"
        AddHandler cmdApplica.Click, AddressOf cmdApplica_Click
        AddHandler cmdInterrompi.Click, AddressOf cmdInterrompi_Click
        ' Enter runs Applica and Esc runs Interrompi, so the keyboard takes the same paths as the
        ' buttons.
        Me.AcceptButton = cmdApplica
        Me.CancelButton = cmdInterrompi

        Me.Controls.AddRange(New Control() {lblTitolo, lblSottotitolo, grdRighe, chkApplicaATutti, cmdApplica, cmdInterrompi})
    End Sub

    ''' <summary>Shows the lines of pModello for its current slip and writes back what the user set.</summary>
    Public Sub Mostra(ByVal pModello As CCR_ModelloRata)
        mModello = pModello
        lblTitolo.Text = pModello.Titolo
        lblSottotitolo.Text = pModello.Sottotitolo
        chkApplicaATutti.Checked = pModello.ApplicaRigheAggiuntiveATutti
        grdRighe.Rows.Clear()
        For Each lRiga As CCR_ModelloRata_RigaAggiuntiva In pModello.RigheAggiuntive
            ' A date of Date.MinValue and an amount of 0 are shown as empty cells, and LeggiRighe
            ' turns empty cells back into those values, so unset fields round-trip unchanged.
            grdRighe.Rows.Add(If(lRiga.Data = Date.MinValue, "", FormattaData(lRiga.Data, eTipoFormatoData.eTFD_Italiano)), lRiga.Testo, If(lRiga.Importo = 0, "", FormattaValuta(lRiga.Importo, False)))
        Next
        ' The default outcome is to stop, so closing the window without either button counts as
        ' Interrompi.
        pModello.ContinuaUsoRigheAggiuntive = False
        ' Modal, so the caller reads ContinuaUsoRigheAggiuntive and ApplicaRigheAggiuntiveATutti
        ' only after the user has answered.
        Me.ShowDialog()
    End Sub

    ''' <summary>Writes the grid back into the lines; False (with a message) on a wrong date or amount.</summary>
    Private Function LeggiRighe() As Boolean
        ' Row index paired with the line being read, for example the second line reads
        ' grdRighe.Rows(1).
        Dim lIndice As Integer = 0
        For Each lRiga As CCR_ModelloRata_RigaAggiuntiva In mModello.RigheAggiuntive
            Dim lCelle As DataGridViewCellCollection = grdRighe.Rows(lIndice).Cells
            Dim lData As String = CStr(If(lCelle(0).Value, "")).Trim
            ' Removes the euro sign so that a cell such as "12,50 €" reaches IsNumeric and CDbl as
            ' "12,50".
            Dim lImporto As String = CStr(If(lCelle(2).Value, "")).Replace("€", "").Trim
            ' Each row is checked and then written before the next row is read, so when a later
            ' row fails, the earlier lines have already been updated and the dialog stays open for
            ' correction.
            If lData <> "" AndAlso Not IsDate(lData) Then
                MSMsgBox("Data non valida alla riga " & (lIndice + 1), Me, MsgBoxStyle.Exclamation)
                Return False
            End If
            If lImporto <> "" AndAlso Not IsNumeric(lImporto) Then
                MSMsgBox("Importo non valido alla riga " & (lIndice + 1), Me, MsgBoxStyle.Exclamation)
                Return False
            End If
            lRiga.Data = If(lData = "", Date.MinValue, CDate(lData))
            lRiga.Testo = CStr(If(lCelle(1).Value, "")).Trim
            lRiga.Importo = If(lImporto = "", 0, CDbl(lImporto))
            lIndice += 1
        Next
        Return True
    End Function

    Private Sub cmdApplica_Click(sender As Object, e As EventArgs)
        ' Commits the cell still being edited, otherwise its typed value would not be in Value
        ' yet.
        grdRighe.EndEdit()
        If Not LeggiRighe() Then Exit Sub
        ' The "apply to all" choice is stored only here, so Interrompi leaves the model's previous
        ' setting untouched.
        mModello.ApplicaRigheAggiuntiveATutti = chkApplicaATutti.Checked
        mModello.ContinuaUsoRigheAggiuntive = True
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdInterrompi_Click(sender As Object, e As EventArgs)
        ' Repeated here although Mostra already cleared it, so this handler's outcome does not
        ' depend on that earlier step.
        mModello.ContinuaUsoRigheAggiuntive = False
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
