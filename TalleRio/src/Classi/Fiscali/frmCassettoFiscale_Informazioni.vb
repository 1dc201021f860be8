''' <summary>
''' Information on the tax drawer (cassetto fiscale) download: what it needs and what it does.
''' </summary>
Public Class frmCassettoFiscale_Informazioni
    Inherits System.Windows.Forms.Form

    Private WithEvents txtInformazioni As TextBox
    Private WithEvents cmdChiudi As Button

    Public Sub New()
        MyBase.New()
        Me.Text = "Cassetto fiscale - informazioni"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Size = New Size(560, 400)
        Me.KeyPreview = True

        txtInformazioni = New TextBox With {
            .Multiline = True,
            .ReadOnly = True,
            .ScrollBars = ScrollBars.Vertical,
            .Dock = DockStyle.Fill,
            .Text = GetTestoInformazioni()
        }
        cmdChiudi = New Button With {.Text = "Chiudi", .Dock = DockStyle.Bottom, .Height = 30}
        ' WinForms docks controls in reverse order of addition. So cmdChiudi, added second, takes
        ' its bottom strip first, and the Fill text box gets only the space that is left.
        Me.Controls.Add(txtInformazioni)
        Me.Controls.Add(cmdChiudi)
        ' Pressing Esc performs a click on cmdChiudi, so Esc and the button both close the form
        ' through cmdChiudi_Click.
        Me.CancelButton = cmdChiudi
    End Sub

    ''' <summary>
    ''' Shared, so the text can be read without creating the form. The fixed lines are joined with
    ''' CR LF, and an empty line separates the introduction, the requirements and the final note.
    ''' </summary>
    Public Shared Function GetTestoInformazioni() As String
        Dim lRit As String = ""
        lRit &= "Il cassetto fiscale contiene i versamenti F24 e le compensazioni eseguiti da ogni condominio." & vbCrLf & vbCrLf
        lRit &= "Lo scaricamento richiede:" & vbCrLf
        lRit &= " - l'attivazione dell'opzione ""cassetto fiscale"" (menu Fiscali - Opzioni);" & vbCrLf
        lRit &= " - il servizio attivo per il condominio;" & vbCrLf
        lRit &= " - la delega al cassetto fiscale del rappresentante fiscale del condominio." & vbCrLf & vbCrLf
        lRit &= "I versamenti scaricati sono confrontati con le ritenute versate in archivio durante la verifica del modello 770, " &
                "e possono essere importati per creare il modello 770 dai dati del cassetto fiscale."
        Return lRit
    End Function

    ''' <summary>
    ''' Closing is the only thing the form does besides showing the text.
    ''' </summary>
    Private Sub cmdChiudi_Click(sender As Object, e As EventArgs) Handles cmdChiudi.Click
        Me.Close()
    End Sub
End Class
