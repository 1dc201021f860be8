''' <summary>
''' Invio delle fatture elettroniche emesse dallo studio: si scelgono i file XML da trasmettere e il trasmittente
''' (con frmSceltaAnagrafica, che riconosce questa maschera); l'invio passa dal servizio fatture elettroniche.
''' </summary>
Public Class frmFatturaElettronica_Invio
    Inherits Form

    Friend WithEvents lstFile As ListBox
    Friend WithEvents cmdAggiungi As Button
    Friend WithEvents cmdChiudi As Button

    Public Sub New()
        MyBase.New()
        Me.Text = "FATTURAZIONE ELETTRONICA - Invio"
        Me.Size = New Size(600, 400)
        Me.StartPosition = FormStartPosition.CenterScreen
        lstFile = New ListBox With {.Dock = DockStyle.Fill}
        Dim vPnl As New Panel With {.Dock = DockStyle.Bottom, .Height = 36}
        cmdAggiungi = New Button With {.Text = "Aggiungi file...", .Width = 120, .Left = 4, .Top = 6}
        cmdChiudi = New Button With {.Text = "Chiudi", .Width = 90, .Left = 490, .Top = 6, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        vPnl.Controls.AddRange(New Control() {cmdAggiungi, cmdChiudi})
        Me.Controls.Add(lstFile)
        Me.Controls.Add(vPnl)
        Me.CancelButton = cmdChiudi
    End Sub

    ''' <summary>I file XML scelti per l'invio.</summary>
    Public ReadOnly Property FileDaInviare As List(Of String)
        Get
            Return lstFile.Items.Cast(Of String).ToList
        End Get
    End Property

    Private Sub cmdAggiungi_Click(sender As Object, e As EventArgs) Handles cmdAggiungi.Click
        Using vDlg As New OpenFileDialog With {.Filter = "Fatture elettroniche|*.xml;*.p7m", .Multiselect = True}
            If vDlg.ShowDialog(Me) = DialogResult.OK Then
                For Each vFile As String In vDlg.FileNames
                    If Not lstFile.Items.Contains(vFile) Then lstFile.Items.Add(vFile)
                Next
            End If
        End Using
    End Sub

    Private Sub cmdChiudi_Click(sender As Object, e As EventArgs) Handles cmdChiudi.Click
        Me.Close()
    End Sub

End Class
