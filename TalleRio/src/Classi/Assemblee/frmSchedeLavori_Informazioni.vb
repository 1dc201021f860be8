''' <summary>Informazioni sulla gestione delle schede lavori (menu Schede lavori > Informazioni).</summary>
Public Class frmSchedeLavori_Informazioni
    Inherits Form

    ''' <summary>
    ''' Read-only, multiline text box that fills the form with the help text.
    ''' </summary>
    Private ReadOnly txtInformazioni As New TextBox
    ''' <summary>
    ''' Declared WithEvents so the Handles clause on cmdChiudi_Click wires the click.
    ''' </summary>
    Private WithEvents cmdChiudi As New Button

    Public Sub New()
        Me.Text = "SCHEDE LAVORI - INFORMAZIONI"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Size = New Size(520, 360)
        Me.MinimizeBox = False
        Me.MaximizeBox = False

        cmdChiudi.Text = "Chiudi"
        cmdChiudi.Dock = DockStyle.Bottom
        ' The same button is both Accept and Cancel, so Enter and Esc both close the form.
        Me.AcceptButton = cmdChiudi
        Me.CancelButton = cmdChiudi

        txtInformazioni.Multiline = True
        txtInformazioni.ReadOnly = True
        txtInformazioni.ScrollBars = ScrollBars.Vertical
        txtInformazioni.Dock = DockStyle.Fill
        txtInformazioni.Text = "Una scheda lavoro raccoglie una segnalazione di un condominio (chi l'ha fatta, quando, che cosa)." & vbCrLf & vbCrLf &
            "Alla scheda si aggiungono gli incarichi ai fornitori, ciascuno con la data prevista di completamento, che compare in agenda finché l'incarico non ha un esito, e gli interventi svolti, anche su singole unità immobiliari." & vbCrLf & vbCrLf &
            "Per un danno coperto da assicurazione si registra il sinistro sulla polizza del condominio." & vbCrLf & vbCrLf &
            "Con ""Chiudi scheda"" la scheda e i suoi incarichi aperti ricevono l'esito ""Completata"" e la data di chiusura; le loro scadenze lasciano l'agenda."

        ' WinForms docks from the back of the z-order. The button added last takes the bottom
        ' strip first, and the text box fills the rest. Swapping the two Add calls would let the
        ' text box cover the button.
        Me.Controls.Add(txtInformazioni)
        Me.Controls.Add(cmdChiudi)
    End Sub

    ''' <summary>
    ''' Close only ends the form; no result is set.
    ''' </summary>
    Private Sub cmdChiudi_Click(sender As Object, e As EventArgs) Handles cmdChiudi.Click
        Me.Close()
    End Sub
End Class
