''' <summary>
''' L'anteprima di una stampa: mostra il report e permette di esportarlo (frmCRPrint_Esporta:
''' file, file personali, allegati, pubblicazione, e-mail) o di stamparlo su una stampante.
''' </summary>
Public Class frmCRViewer
    Inherits Form

    ''' <summary>
    ''' The report being shown; each button handler does nothing while it is Nothing, that is,
    ''' before MostraReport has been called.
    ''' </summary>
    Private mReport As CrystalDecisions.CrystalReports.Engine.ReportDocument
    Private mOpzioniStampa As COpzioniStampa

    Private ReadOnly tsComandi As New ToolStrip
    Private WithEvents cmdEsporta As New ToolStripButton
    Private WithEvents cmdStampa As New ToolStripButton
    Private WithEvents cmdChiudi As New ToolStripButton
    Private ReadOnly crvReport As New CrystalDecisions.Windows.Forms.CrystalReportViewer

    Public Sub New()
        Me.Text = "Anteprima di stampa"
        Me.Size = New Size(900, 700)
        Me.StartPosition = FormStartPosition.CenterScreen

        cmdEsporta.Text = "Esporta / Invia..."
        cmdStampa.Text = "Stampa..."
        cmdChiudi.Text = "Chiudi"
        tsComandi.Items.AddRange(New ToolStripItem() {cmdEsporta, cmdStampa, New ToolStripSeparator, cmdChiudi})

        ' The viewer is added before the toolstrip, so it is docked last and fills the space left
        ' below the toolstrip.
        crvReport.Dock = DockStyle.Fill
        Me.Controls.Add(crvReport)
        Me.Controls.Add(tsComandi)
    End Sub

    ''' <summary>
    ''' Mostra il report (già completato con ApplicaAlReport) con le sue opzioni; la finestra è figlia
    ''' della finestra principale quando questa è un contenitore MDI.
    ''' </summary>
    Public Sub MostraReport(pReport As CrystalDecisions.CrystalReports.Engine.ReportDocument, pOpzioniStampa As COpzioniStampa)
        mReport = pReport
        mOpzioniStampa = pOpzioniStampa
        ' Options that arrive without a report are bound to the one shown here, so an export from
        ' this window works on this report.
        If mOpzioniStampa IsNot Nothing AndAlso mOpzioniStampa.Report Is Nothing Then mOpzioniStampa.Report = pReport

        If mOpzioniStampa IsNot Nothing AndAlso mOpzioniStampa.GetTitoloEsportazione <> "" Then
            Me.Text = "Anteprima di stampa - " & mOpzioniStampa.GetTitoloEsportazione
        End If
        crvReport.ReportSource = pReport

        ' The first open MDI container other than this window becomes its parent; with none, the
        ' preview stays a separate window.
        For Each lForm As Form In Application.OpenForms
            If lForm.IsMdiContainer AndAlso lForm IsNot Me Then
                Me.MdiParent = lForm
                Exit For
            End If
        Next
        Me.Show()
        Me.WindowState = FormWindowState.Maximized
    End Sub

    Private Sub cmdEsporta_Click(sender As Object, e As EventArgs) Handles cmdEsporta.Click
        If mReport Is Nothing Then Exit Sub
        ' Without options from the caller, minimal ones are built, named after the report's type,
        ' so the export form still has something to work on.
        If mOpzioniStampa Is Nothing Then
            mOpzioniStampa = New COpzioniStampa
            mOpzioniStampa.NomeReport = mReport.GetType.Name
            mOpzioniStampa.Report = mReport
        End If
        ' frmCRPrint_Esporta takes a collection of options, so the single set of options is
        ' wrapped in one.
        Dim lOpzioni As New CPerCollection(GetType(COpzioniStampa))
        lOpzioni.Add(mOpzioniStampa)
        Dim lForm As New frmCRPrint_Esporta
        lForm.Mostra(mOpzioniStampa.GetTitoloEsportazione, lOpzioni)
    End Sub

    Private Sub cmdStampa_Click(sender As Object, e As EventArgs) Handles cmdStampa.Click
        If mReport Is Nothing Then Exit Sub
        Using lDlg As New PrintDialog
            lDlg.UseEXDialog = True
            If lDlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Try
                ' The printer chosen in the dialog replaces the report's printer before printing;
                ' an error from either step is reported in a message.
                mReport.PrintOptions.PrinterName = lDlg.PrinterSettings.PrinterName
                ' Start and end page 0 print every page of the report.
                mReport.PrintToPrinter(lDlg.PrinterSettings.Copies, lDlg.PrinterSettings.Collate, 0, 0)
            Catch ex As Exception
                MSMsgBox("Errore nella stampa del report" & vbCrLf & vbCrLf & ex.Message, Me, MsgBoxStyle.Exclamation, Nothing)
            End Try
        End Using
    End Sub

    Private Sub cmdChiudi_Click(sender As Object, e As EventArgs) Handles cmdChiudi.Click
        Me.Close()
    End Sub

End Class
