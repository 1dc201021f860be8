''' <summary>
''' The withholding not yet paid with F24 (CRitenuteDaVersare): the user ticks the rows to pay
''' and creates the F24 forms (CCreaF24). The "minimum threshold" choice is saved as a program
''' parameter of this form (chkUtilizzaSogliaMinima).
''' </summary>
Public Class frmRitenuteDaVersare
    Inherits System.Windows.Forms.Form

    Private WithEvents grdRitenute As DataGridView
    Private WithEvents chkUtilizzaSogliaMinima As CheckBox
    Private WithEvents cmdSelezionaTutte As Button
    Private WithEvents cmdCreaF24 As Button
    Private WithEvents cmdChiudi As Button
    Private lblTotale As Label

    ''' <summary>
    ''' Source of the rows, taken from the caller or created new in Load. Its UsaImportoSoglia flag
    ''' is kept in step with chkUtilizzaSogliaMinima.
    ''' </summary>
    Private mRitenuteDaVersare As CRitenuteDaVersare

    Public Sub New()
        MyBase.New()
        Me.Text = "Ritenute da versare"
        Me.Size = New Size(900, 520)
        Me.StartPosition = FormStartPosition.CenterParent

        ' Not ReadOnly so that colScelta can be ticked. The text columns are read-only one by one.
        grdRitenute = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                                             .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False,
                                             .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        grdRitenute.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "colScelta", .HeaderText = "", .FillWeight = 10})
        For Each lColonna As String() In {New String() {"colCondominio", "Condominio"}, New String() {"colFornitore", "Fornitore"},
                                          New String() {"colFattura", "Fattura"}, New String() {"colPeriodo", "Mese/anno"},
                                          New String() {"colScadenza", "Scadenza"}, New String() {"colImporto", "Da versare"},
                                          New String() {"colDataVersamento", "Già pagata il"}}
            grdRitenute.Columns.Add(New DataGridViewTextBoxColumn With {.Name = lColonna(0), .HeaderText = lColonna(1), .ReadOnly = True})
        Next

        Dim pnlBottoni As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
        cmdChiudi = New Button With {.Text = "Chiudi", .Width = 100}
        cmdCreaF24 = New Button With {.Text = "Crea F24", .Width = 120}
        cmdSelezionaTutte = New Button With {.Text = "Seleziona tutte", .Width = 120}
        ' The Name here is also the key under which the threshold choice is saved as a program
        ' parameter in chkUtilizzaSogliaMinima_CheckedChanged.
        chkUtilizzaSogliaMinima = New CheckBox With {.Name = "chkUtilizzaSogliaMinima", .Text = "Utilizza la soglia minima di versamento", .AutoSize = True}
        lblTotale = New Label With {.AutoSize = True, .Padding = New Padding(0, 8, 0, 0)}
        ' With RightToLeft flow, Chiudi is rightmost, followed leftwards by Crea F24, Seleziona
        ' tutte, the threshold checkbox and the total label.
        pnlBottoni.Controls.AddRange(New Control() {cmdChiudi, cmdCreaF24, cmdSelezionaTutte, chkUtilizzaSogliaMinima, lblTotale})

        Me.Controls.Add(grdRitenute)
        Me.Controls.Add(pnlBottoni)
        Me.CancelButton = cmdChiudi
    End Sub

    Private Sub frmRitenuteDaVersare_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Uses the object that opened the form when it is a CRitenuteDaVersare. Otherwise a new
        ' one is created, with no condominium in the title.
        mRitenuteDaVersare = TryCast(MainController.TrovaCaller(Me), CRitenuteDaVersare)
        If mRitenuteDaVersare Is Nothing Then mRitenuteDaVersare = New CRitenuteDaVersare
        If AssignedAndSet(mRitenuteDaVersare.LinkCondominio) Then Me.Text &= " - " & mRitenuteDaVersare.LinkCondominio.Nome
        ' Any CheckedChanged raised here finds UsaImportoSoglia already equal to Checked and
        ' exits. So opening the form neither saves the parameter nor reloads twice.
        chkUtilizzaSogliaMinima.Checked = mRitenuteDaVersare.UsaImportoSoglia
        CaricaGriglia()
    End Sub

    ''' <summary>
    ''' Rebuilds the rows from Ritenute. Every row starts unticked, so the total shown afterwards is
    ''' zero.
    ''' </summary>
    Private Sub CaricaGriglia()
        Me.Cursor = Cursors.WaitCursor
        grdRitenute.Rows.Clear()
        For Each lR As CRitenutaDaVersare In mRitenuteDaVersare.Ritenute
            Dim lFornitore As String = ""
            Dim lFattura As String = ""
            If AssignedAndSet(lR.LinkFattura) Then
                lFattura = lR.LinkFattura.Numero & " del " & FormattaData(lR.LinkFattura.Data, eTipoFormatoData.eTFD_Italiano)
                If AssignedAndSet(lR.LinkFattura.LinkAnagrafica) Then lFornitore = lR.LinkFattura.LinkAnagrafica.GetRagioneSociale()
            End If
            Dim lCondominio As String = ""
            If AssignedAndSet(lR.LinkCondominio) Then lCondominio = lR.LinkCondominio.Nome
            ' The "Già pagata il" column stays empty when DataVersamentoForzata is Date.MinValue,
            ' and otherwise shows that date.
            Dim lIndice As Integer = grdRitenute.Rows.Add(False, lCondominio, lFornitore, lFattura, Format(lR.MeseRiferimento, "00") & "/" & lR.AnnoRiferimento,
                                                          FormattaData(lR.GetDataScadenza, eTipoFormatoData.eTFD_Italiano), FormattaValuta(lR.RitenutaDaVersare, True),
                                                          IIf(lR.DataVersamentoForzata = Date.MinValue, "", FormattaData(lR.DataVersamentoForzata, eTipoFormatoData.eTFD_Italiano)))
            grdRitenute.Rows(lIndice).Tag = lR
        Next
        AggiornaTotale()
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Collects the objects of the ticked rows, in grid order, into a new collection. Both the
    ''' total and the F24 creation use it.
    ''' </summary>
    Private Function GetSelezionate() As CPerCollection
        Dim lRit As New CPerCollection(GetType(CRitenutaDaVersare))
        For Each lRiga As DataGridViewRow In grdRitenute.Rows
            If CBool(lRiga.Cells("colScelta").Value) Then lRit.AggiungiNuovo(CType(lRiga.Tag, CRitenutaDaVersare))
        Next
        Return lRit
    End Function

    Private Sub AggiornaTotale()
        Dim lTotale As Decimal = 0
        ' Sums the amount to pay over the ticked rows. For example, rows of 120.50 and 79.50 give
        ' "Selezionate: " and the formatted 200.00.
        For Each lR As CRitenutaDaVersare In GetSelezionate()
            lTotale += lR.RitenutaDaVersare
        Next
        lblTotale.Text = "Selezionate: " & FormattaValuta(lTotale, True)
    End Sub

    ''' <summary>
    ''' A checkbox click raises this before the new value is committed. CommitEdit applies it, so
    ''' AggiornaTotale sees the new tick. Column 0 is colScelta.
    ''' </summary>
    Private Sub grdRitenute_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdRitenute.CellContentClick
        If e.RowIndex >= 0 AndAlso e.ColumnIndex = 0 Then
            grdRitenute.CommitEdit(DataGridViewDataErrorContexts.Commit)
            AggiornaTotale()
        End If
    End Sub

    Private Sub chkUtilizzaSogliaMinima_CheckedChanged(sender As Object, e As EventArgs) Handles chkUtilizzaSogliaMinima.CheckedChanged
        ' Exits before Load has set the source, and when the box already matches the flag. This
        ' keeps the Load-time assignment from saving or reloading.
        If mRitenuteDaVersare Is Nothing OrElse mRitenuteDaVersare.UsaImportoSoglia = chkUtilizzaSogliaMinima.Checked Then Exit Sub
        mRitenuteDaVersare.UsaImportoSoglia = chkUtilizzaSogliaMinima.Checked
        ' The parameter is keyed by the form's type name and the checkbox name. It is written only
        ' when its State shows a change.
        Dim lPar As CParametroSistema = GetParametroProgramma(GetType(frmRitenuteDaVersare).Name, "chkUtilizzaSogliaMinima", True)
        lPar.ValoreBooleano = chkUtilizzaSogliaMinima.Checked
        If lPar.State <> PerState.psNoModificato Then lPar.Persisti(True, True)
        ' Rebuilds the grid after the flag changes, which also drops any ticks the user had made.
        CaricaGriglia()
    End Sub

    Private Sub cmdSelezionaTutte_Click(sender As Object, e As EventArgs) Handles cmdSelezionaTutte.Click
        ' Setting Value in code needs no CommitEdit. The total is then recomputed over all rows.
        For Each lRiga As DataGridViewRow In grdRitenute.Rows
            lRiga.Cells("colScelta").Value = True
        Next
        AggiornaTotale()
    End Sub

    Private Sub cmdCreaF24_Click(sender As Object, e As EventArgs) Handles cmdCreaF24.Click
        Dim lSelezionate As CPerCollection = GetSelezionate()
        If lSelezionate.Count = 0 Then
            MSMsgBox("Selezionare le ritenute da versare", , MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        ' The selected withholdings are handed to CCreaF24. Only when its modal editor returns
        ' True are the source and the grid reloaded. On cancel the ticks stay as they were.
        Dim lCrea As New CCreaF24
        lCrea.CollRitenuteDaVersare = lSelezionate
        If lCrea.RichiamaModificaModale(Me, Nothing) Then
            mRitenuteDaVersare.Ricarica()
            CaricaGriglia()
        End If
    End Sub

    Private Sub cmdChiudi_Click(sender As Object, e As EventArgs) Handles cmdChiudi.Click
        Me.Close()
    End Sub
End Class
