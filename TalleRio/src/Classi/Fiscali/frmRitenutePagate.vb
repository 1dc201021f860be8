''' <summary>
''' The withholding paid for a fiscal year (CRitenutePagate): one row per payment, with the F24
''' that paid it. The year can be changed and the list read again.
''' </summary>
Public Class frmRitenutePagate
    Inherits System.Windows.Forms.Form

    Private WithEvents grdPagamenti As DataGridView
    Private WithEvents nudAnnoFiscale As NumericUpDown
    Private WithEvents cmdAggiorna As Button
    Private WithEvents cmdChiudi As Button
    Private lblTotale As Label

    ''' <summary>
    ''' Holds the fiscal year and supplies the payment rows. It comes from the caller or is created
    ''' in Load for the previous year.
    ''' </summary>
    Private mRitenutePagate As CRitenutePagate

    Public Sub New()
        MyBase.New()
        Me.Text = "Ritenute versate"
        Me.Size = New Size(900, 520)
        Me.StartPosition = FormStartPosition.CenterParent

        grdPagamenti = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .ReadOnly = True,
                                              .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False,
                                              .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        For Each lColonna As String() In {New String() {"colData", "Data"}, New String() {"colCondominio", "Condominio"},
                                          New String() {"colFornitore", "Fornitore"}, New String() {"colTributo", "Tributo"},
                                          New String() {"colPeriodo", "Mese/anno"}, New String() {"colImporto", "Importo"},
                                          New String() {"colF24", "F24"}}
            grdPagamenti.Columns.Add(New DataGridViewTextBoxColumn With {.Name = lColonna(0), .HeaderText = lColonna(1)})
        Next

        Dim pnlFiltri As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 36}
        ' NumericUpDown throws when Value is set outside Minimum..Maximum, which is why Load
        ' clamps the year before assigning it.
        nudAnnoFiscale = New NumericUpDown With {.Minimum = 2000, .Maximum = 2100, .Width = 80}
        cmdAggiorna = New Button With {.Text = "Aggiorna", .Width = 100}
        pnlFiltri.Controls.AddRange(New Control() {New Label With {.Text = "Anno fiscale", .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)}, nudAnnoFiscale, cmdAggiorna})

        Dim pnlBottoni As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
        cmdChiudi = New Button With {.Text = "Chiudi", .Width = 100}
        lblTotale = New Label With {.AutoSize = True, .Padding = New Padding(0, 8, 0, 0)}
        pnlBottoni.Controls.AddRange(New Control() {cmdChiudi, lblTotale})

        Me.Controls.Add(grdPagamenti)
        Me.Controls.Add(pnlFiltri)
        Me.Controls.Add(pnlBottoni)
        Me.CancelButton = cmdChiudi
    End Sub

    Private Sub frmRitenutePagate_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        mRitenutePagate = TryCast(MainController.TrovaCaller(Me), CRitenutePagate)
        If mRitenutePagate Is Nothing Then
            mRitenutePagate = New CRitenutePagate
            ' With no caller object, the list opens on the year before the current one.
            mRitenutePagate.AnnoFiscale = Today.Year - 1
        End If
        ' Clamps into 2000..2100, so a year of 1999 shows as 2000. The object keeps its own year
        ' until Aggiorna, and the first load uses that year.
        nudAnnoFiscale.Value = Math.Max(nudAnnoFiscale.Minimum, Math.Min(nudAnnoFiscale.Maximum, mRitenutePagate.AnnoFiscale))
        CaricaGriglia()
    End Sub

    Private Sub CaricaGriglia()
        Me.Cursor = Cursors.WaitCursor
        grdPagamenti.Rows.Clear()
        Dim lTotale As Decimal = 0
        ' One row per payment detail. The running total below adds up exactly the rows shown.
        For Each lD As CRitenutePagate_Dettaglio In mRitenutePagate.GetDettagli(True, eTipoOrdinamento.eTO_Data)
            Dim lPag As CRegistrazioneContabile_Pagamento = lD.LinkPagamento
            Dim lFornitore As String = ""
            Dim lReg As CRegistrazioneContabile = lPag.LinkRegistrazioneContabile
            ' The supplier is filled only when the registration, its withholding invoice and that
            ' invoice's anagrafica are all linked.
            If AssignedAndSet(lReg) AndAlso AssignedAndSet(lReg.LinkFatturaRitenutaAcconto) AndAlso AssignedAndSet(lReg.LinkFatturaRitenutaAcconto.LinkAnagrafica) Then
                lFornitore = lReg.LinkFatturaRitenutaAcconto.LinkAnagrafica.GetRagioneSociale()
            End If
            Dim lTributo As String = ""
            If AssignedAndSet(lPag.LinkCodiceTributo) Then lTributo = lPag.LinkCodiceTributo.Valore
            Dim lF24 As String = "non associato"
            ' When the payment has an F24 linked, this shows the F24's id and payment date, for
            ' example "n. 15 del " followed by the date. Otherwise it keeps "non associato".
            If lD.HaF24 AndAlso AssignedAndSet(lD.LinkF24Erario.LinkF24) Then lF24 = "n. " & lD.LinkF24Erario.LinkF24.Id & " del " & FormattaData(lD.LinkF24Erario.LinkF24.DataVersamento, eTipoFormatoData.eTFD_Italiano)
            Dim lIndice As Integer = grdPagamenti.Rows.Add(FormattaData(lD.Data, eTipoFormatoData.eTFD_Italiano), lD.LinkCondominio.Nome, lFornitore, lTributo,
                                                           Format(lPag.MeseRiferimento, "00") & "/" & lPag.AnnoRitAcc, FormattaValuta(lD.Importo, True), lF24)
            grdPagamenti.Rows(lIndice).Tag = lD
            ' The total is recomputed on each reload, so it always matches the listed year.
            lTotale += lD.Importo
        Next
        lblTotale.Text = "Totale versato: " & FormattaValuta(lTotale, True)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub cmdAggiorna_Click(sender As Object, e As EventArgs) Handles cmdAggiorna.Click
        ' Changing the year box alone loads nothing. The new year is copied to the object and used
        ' only here.
        mRitenutePagate.AnnoFiscale = CInt(nudAnnoFiscale.Value)
        CaricaGriglia()
    End Sub

    ''' <summary>
    ''' Opens the accounting registration behind the payment, not the F24. A header double-click
    ''' gives RowIndex -1 and is ignored.
    ''' </summary>
    Private Sub grdPagamenti_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdPagamenti.CellDoubleClick
        If e.RowIndex < 0 Then Exit Sub
        Dim lD As CRitenutePagate_Dettaglio = TryCast(grdPagamenti.Rows(e.RowIndex).Tag, CRitenutePagate_Dettaglio)
        If lD IsNot Nothing AndAlso AssignedAndSet(lD.LinkPagamento.LinkRegistrazioneContabile) Then lD.LinkPagamento.LinkRegistrazioneContabile.RichiamaModifica(Me, Nothing)
    End Sub

    Private Sub cmdChiudi_Click(sender As Object, e As EventArgs) Handles cmdChiudi.Click
        Me.Close()
    End Sub
End Class
