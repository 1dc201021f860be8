''' <summary>
''' L'editor di una tabella millesimale (CTabellaMillesimale): l'editor generico dei suoi campi e delle
''' righe dei millesimi, con il totale dei millesimi alla data scelta e il pulsante che lo ricalcola
''' confrontandolo con il totale atteso (1000 per le tabelle di millesimi).
''' </summary>
Public Class frmTabellaMillesimale
    Inherits frmEditorGenerico

    Private ReadOnly dtpDataTotale As New DateTimePicker
    Private ReadOnly lblTotale As New Label
    Private WithEvents cmdVerificaTotale As New Button

    Protected Overrides Sub AggiungiControlliAggiuntivi()
        Dim vRiga As New FlowLayoutPanel
        Dim vTabella As CTabellaMillesimale = TryCast(Elemento, CTabellaMillesimale)

        dtpDataTotale.Format = DateTimePickerFormat.Short
        dtpDataTotale.Width = 110
        If vTabella IsNot Nothing AndAlso AssignedAndSet(vTabella.LinkEsercizio) AndAlso vTabella.LinkEsercizio.DataInizio <> Date.MinValue Then
            dtpDataTotale.Value = vTabella.LinkEsercizio.DataInizio
        Else
            dtpDataTotale.Value = Today
        End If
        cmdVerificaTotale.Text = "Verifica totale"
        cmdVerificaTotale.AutoSize = True
        lblTotale.AutoSize = True
        lblTotale.Margin = New Padding(6, 7, 3, 3)
        vRiga.AutoSize = True
        vRiga.Controls.Add(dtpDataTotale)
        vRiga.Controls.Add(cmdVerificaTotale)
        vRiga.Controls.Add(lblTotale)
        AggiungiRiga("Totale millesimi al", vRiga)
        AggiornaTotale(False)
    End Sub

    ''' <summary>
    ''' Mostra il totale dei millesimi delle righe valide alla data; con pAvvisa segnala se differisce
    ''' da 1000 (per le tabelle di consumo mostra solo il totale).
    ''' </summary>
    Private Sub AggiornaTotale(ByVal pAvvisa As Boolean)
        Dim vTabella As CTabellaMillesimale = TryCast(Elemento, CTabellaMillesimale)
        Dim vTotale As Double

        If vTabella Is Nothing Then Exit Sub
        vTotale = Math.Round(vTabella.GetTotaleMillesimi_DaMillesimiUI(dtpDataTotale.Value.Date), 5)
        lblTotale.Text = FormattaNumero(CDec(vTotale), 5, True, False, ",")
        If pAvvisa Then
            If AssignedAndSet(vTabella.LinkTipo) AndAlso vTabella.LinkTipo.Valore = CStr(CInt(eTipoTabellaMillesimale.eTTM_Consumo)) Then
                MSMsgBox("Il totale della tabella al " & FormattaData(dtpDataTotale.Value.Date) & " è " & lblTotale.Text & ".", Nothing, MsgBoxStyle.Information, Nothing)
            ElseIf vTotale = 1000 Then
                MSMsgBox("Il totale dei millesimi al " & FormattaData(dtpDataTotale.Value.Date) & " è 1000.", Nothing, MsgBoxStyle.Information, Nothing)
            Else
                MSMsgBox("Attenzione! Il totale dei millesimi al " & FormattaData(dtpDataTotale.Value.Date) & " è " & lblTotale.Text & " invece di 1000.", Nothing, MsgBoxStyle.Exclamation, Nothing)
            End If
        End If
    End Sub

    Private Sub cmdVerificaTotale_Click(sender As Object, e As EventArgs) Handles cmdVerificaTotale.Click
        AggiornaTotale(True)
    End Sub

End Class
