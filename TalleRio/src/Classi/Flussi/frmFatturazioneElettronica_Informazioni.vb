''' <summary>
''' Le informazioni sul servizio fatture elettroniche di questa postazione: se il servizio (EFATT) e quello
''' dell'Agenzia delle Entrate (ADEFT) sono usabili, le impostazioni del servizio e l'indirizzo usato.
''' </summary>
Public Class frmFatturazioneElettronica_Informazioni
    Inherits Form

    Friend WithEvents txtInformazioni As TextBox
    Friend WithEvents cmdChiudi As Button

    Public Sub New()
        MyBase.New()
        Me.Text = "FATTURAZIONE ELETTRONICA - Informazioni"
        Me.Size = New Size(560, 420)
        Me.StartPosition = FormStartPosition.CenterScreen
        ' Read-only monospaced box that receives the whole report as one string when the form
        ' loads.
        txtInformazioni = New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Font = New Font(FontFamily.GenericMonospace, 9)}
        Dim vPnl As New Panel With {.Dock = DockStyle.Bottom, .Height = 36}
        cmdChiudi = New Button With {.Text = "Chiudi", .Width = 90, .Left = 450, .Top = 6, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        vPnl.Controls.Add(cmdChiudi)
        Me.Controls.Add(txtInformazioni)
        Me.Controls.Add(vPnl)
        Me.CancelButton = cmdChiudi
    End Sub

    ''' <summary>
    ''' Turns the report's Boolean flags into sì or no.
    ''' </summary>
    Private Function SiNo(pValore As Boolean) As String
        Return If(pValore, "sì", "no")
    End Function

    Private Sub frmFatturazioneElettronica_Informazioni_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim vSb As New Text.StringBuilder
        ' All reads share one Try. If a service check or the settings object throws, the lines
        ' already appended stay and the error message is added after them, so the form still opens
        ' with partial information.
        Try
            ' The two service checks pass the same flags and differ only in the service code.
            vSb.AppendLine("Servizio fatture elettroniche (EFATT) usabile: " & SiNo(MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, "EFATT", False)))
            vSb.AppendLine("Servizio Agenzia delle Entrate (ADEFT) usabile: " & SiNo(MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, "ADEFT", False)))
            ' The settings come from a new object created at each Load.
            Dim vImp As New CFattureTelematiche_FattureElettroniche_ImpostazioniServizio
            vSb.AppendLine()
            vSb.AppendLine("Servizio SDI attivo: " & SiNo(vImp.Attiva_ServizioTMAX))
            vSb.AppendLine("Scarico dall'Agenzia delle Entrate attivo: " & SiNo(vImp.Attiva_ServizioADE))
            vSb.AppendLine("PDF di cortesia: " & SiNo(vImp.CreaPDFCortesia))
            vSb.AppendLine("Documenti registrati senza XML: " & SiNo(vImp.DocumentiRegistratiSenzaXML))
            ' The number is appended by string concatenation, with no formatting.
            vSb.AppendLine("Fatture scaricate per richiesta: " & vImp.NumeroDownloadXML)
            vSb.AppendLine("Indirizzo del servizio: " & vImp.URL_IAF)
        Catch ex As Exception
            vSb.AppendLine("Informazioni non disponibili: " & ex.Message)
        End Try
        ' The text is set after the Try, so it is shown both with complete data and after an
        ' error.
        txtInformazioni.Text = vSb.ToString
    End Sub

    Private Sub cmdChiudi_Click(sender As Object, e As EventArgs) Handles cmdChiudi.Click
        Me.Close()
    End Sub

End Class
