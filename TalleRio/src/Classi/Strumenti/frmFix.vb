Imports System.Xml

''' <summary>
''' The maintenance panel (Ctrl+M): rebuilds the archive's structure from the classes, runs the archive patches
''' again (optionally also those already run), opens the catalogue and the exceptions, and
''' shows the program log of the last days.
''' </summary>
Public Class frmFix
    Inherits Form

    ''' <summary>
    ''' Each WithEvents button is wired to its handler by a Handles clause below; dropping
    ''' WithEvents from a field would leave its button doing nothing.
    ''' </summary>
    Private WithEvents cmdStruttura As New Button
    Private WithEvents cmdPatch As New Button
    ''' <summary>
    ''' Read twice by cmdPatch_Click: once to decide whether to ask for confirmation, once as the
    ''' first argument to EseguiPatchPostCaricamentoDati.
    ''' </summary>
    Private chkForzaPatch As New CheckBox
    Private WithEvents cmdCatalogo As New Button
    Private WithEvents cmdEccezioni As New Button
    Private WithEvents cmdLog As New Button
    ''' <summary>
    ''' Number of days back that cmdLog_Click asks LeggiLog for; the constructor limits it to 1..365
    ''' and starts it at 7.
    ''' </summary>
    Private nudGiorniLog As New NumericUpDown
    Private lblStato As New Label
    ''' <summary>
    ''' Handed to EseguiPatchPostCaricamentoDati together with lblStato, and cleared before each run
    ''' so it holds only that run's entries.
    ''' </summary>
    Private lstPatch As New CheckedListBox
    Private txtLog As New TextBox
    Private WithEvents cmdChiudi As New Button

    Public Sub New()
        Text = "Pannello di controllo - manutenzione archivio"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(760, 520)
        MinimumSize = New Size(600, 400)

        cmdStruttura.Text = "Aggiorna struttura" : cmdStruttura.SetBounds(12, 12, 150, 28)
        cmdPatch.Text = "Esegui patch" : cmdPatch.SetBounds(12, 46, 150, 28)
        chkForzaPatch.Text = "Anche quelle già eseguite" : chkForzaPatch.SetBounds(12, 78, 170, 22)
        cmdCatalogo.Text = "Catalogo" : cmdCatalogo.SetBounds(12, 110, 150, 28)
        cmdEccezioni.Text = "Eccezioni" : cmdEccezioni.SetBounds(12, 144, 150, 28)
        cmdLog.Text = "Log degli ultimi giorni" : cmdLog.SetBounds(12, 178, 150, 28)
        ' With a minimum of 1, the log request always reaches at least back to yesterday.
        nudGiorniLog.SetBounds(12, 212, 60, 22) : nudGiorniLog.Minimum = 1 : nudGiorniLog.Maximum = 365 : nudGiorniLog.Value = 7
        lblStato.SetBounds(190, 12, 558, 22)
        ' The label and the patch list stretch sideways with the form but keep their height; only
        ' txtLog also takes vertical growth.
        lblStato.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lstPatch.SetBounds(190, 38, 558, 200)
        lstPatch.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txtLog.Multiline = True : txtLog.ReadOnly = True : txtLog.ScrollBars = ScrollBars.Both : txtLog.WordWrap = False
        txtLog.SetBounds(190, 246, 558, 228)
        txtLog.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        cmdChiudi.Text = "Chiudi" : cmdChiudi.SetBounds(673, 482, 75, 28)
        ' Anchored bottom-right so the close button stays in the corner: at the start 673 + 75 =
        ' 748, which is 12 px inside the 760-px width.
        cmdChiudi.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.AddRange(New Control() {cmdStruttura, cmdPatch, chkForzaPatch, cmdCatalogo, cmdEccezioni, cmdLog, nudGiorniLog, lblStato, lstPatch, txtLog, cmdChiudi})
        ' Esc presses cmdChiudi, whose handler closes the panel.
        CancelButton = cmdChiudi
    End Sub

    Private Sub cmdStruttura_Click(sender As Object, e As EventArgs) Handles cmdStruttura.Click
        ' Any answer other than Yes leaves before the cursor or the label are touched.
        If MSMsgBox("Aggiornare la struttura dell'archivio secondo le classi del programma?", Me, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Nothing) <> MsgBoxResult.Yes Then Exit Sub
        Cursor = Cursors.WaitCursor
        lblStato.Text = "Aggiornamento struttura in corso..."
        ' Lets the label repaint before the long call runs on the UI thread.
        Application.DoEvents()
        Dim lOk As Boolean = MainInstaller.EseguiAggiornamentoDb(Me, True)
        ' The error text is read from MainDB only when the update returned False.
        lblStato.Text = If(lOk, "Struttura aggiornata", "Aggiornamento struttura non riuscito: " & MainDB.UltimoMessaggioErrore)
        Cursor = Cursors.Default
    End Sub

    Private Sub cmdPatch_Click(sender As Object, e As EventArgs) Handles cmdPatch.Click
        ' AndAlso means a plain run starts without a question; only the forced run, which repeats
        ' patches, needs a Yes.
        If chkForzaPatch.Checked AndAlso MSMsgBox("Eseguire di nuovo anche le patch già eseguite?", Me, MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation, Nothing) <> MsgBoxResult.Yes Then Exit Sub
        Cursor = Cursors.WaitCursor
        lstPatch.Items.Clear()
        MainInstaller.EseguiPatchPostCaricamentoDati(chkForzaPatch.Checked, lstPatch, lblStato)
        ' Runs after the patch runner returns, so whatever it left in lblStato is replaced.
        lblStato.Text = "Patch eseguite"
        Cursor = Cursors.Default
    End Sub

    Private Sub cmdCatalogo_Click(sender As Object, e As EventArgs) Handles cmdCatalogo.Click
        Dim lCatalogo As New CPerCollection(True, Nothing, MainDB)
        lCatalogo.CaricaElementi(GetType(CCatalogo), "Catalogo", False, TipoCaricamentoFigli.Delegato)
        ' The sort on Dominio is added after CaricaElementi and before Carica, the same sequence
        ' the exceptions list follows without a sort.
        lCatalogo.ListaOrdinamenti.Add("Dominio")
        lCatalogo.Carica()
        ' The list window gets MainController.MainForm as parent, not this panel.
        MainController.CreaForm(lCatalogo, Nothing, sender, MainController.MainForm)
    End Sub

    Private Sub cmdEccezioni_Click(sender As Object, e As EventArgs) Handles cmdEccezioni.Click
        Dim lEccezioni As New CPerCollection(True, Nothing, MainDB)
        lEccezioni.CaricaElementi(GetType(CEccezione), "Eccezioni", False, TipoCaricamentoFigli.Delegato)
        lEccezioni.Carica()
        MainController.CreaForm(lEccezioni, Nothing, sender, MainController.MainForm)
    End Sub

    Private Sub cmdLog_Click(sender As Object, e As EventArgs) Handles cmdLog.Click
        Dim lRighe As New System.Text.StringBuilder
        ' Today is midnight, so with 7 days on the 10th the date passed is the 3rd at 00:00.
        For Each lVoce As XmlElement In MainController.LeggiLog(Today.AddDays(-CInt(nudGiorniLog.Value)))
            Dim lAttributi As New List(Of String)
            For Each lAttributo As XmlAttribute In lVoce.Attributes
                lAttributi.Add(lAttributo.Name & "=" & lAttributo.Value)
            Next
            ' Attributes are joined by two spaces and the inner text follows only when not empty:
            ' a="1", b="x" with text "ok" gives "a=1  b=x  ok".
            lRighe.AppendLine(String.Join("  ", lAttributi) & If(lVoce.InnerText <> "", "  " & lVoce.InnerText, ""))
        Next
        ' An empty builder means LeggiLog gave no entries, so a placeholder is shown instead of a
        ' blank box.
        txtLog.Text = If(lRighe.Length = 0, "(nessuna voce)", lRighe.ToString)
    End Sub

    Private Sub cmdChiudi_Click(sender As Object, e As EventArgs) Handles cmdChiudi.Click
        Close()
    End Sub

End Class
