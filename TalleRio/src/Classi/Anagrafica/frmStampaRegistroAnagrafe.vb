Imports System.Drawing.Printing

''' <summary>
''' Il registro di anagrafe condominiale: per ogni unità immobiliare dei condomini scelti, la posizione,
''' i dati catastali e i proprietari (con codice fiscale e recapiti). Si può stampare.
''' </summary>
Public Class frmStampaRegistroAnagrafe
    Inherits Form

    ''' <summary>
    ''' One row per unit, with four columns; printing reads these rows, so the printout matches the
    ''' last load.
    ''' </summary>
    Private ReadOnly lvwRegistro As New ListView
    Private ReadOnly lnkCondomini As New LinkLabel
    Private ReadOnly chkIncludiRecapiti As New CheckBox
    Private ReadOnly chkPercentualeBilancio As New CheckBox
    Private WithEvents cmdCondomini As New Button
    Private WithEvents cmdAggiorna As New Button
    Private WithEvents cmdStampa As New Button
    Private WithEvents cmdChiudi As New Button
    ''' <summary>
    ''' Raises BeginPrint and PrintPage, which page through lvwRegistro using mRigaStampa.
    ''' </summary>
    Private WithEvents mStampa As New PrintDocument

    ''' <summary>
    ''' The condominiums shown; it may be Nothing or empty, which gives an empty register.
    ''' </summary>
    Private mCondomini As CPerCollection
    ''' <summary>
    ''' The index of the next row to print, carried from one PrintPage call to the next.
    ''' </summary>
    Private mRigaStampa As Integer

    Public Sub New()
        Dim vFiltri As New FlowLayoutPanel
        Dim vPulsanti As New FlowLayoutPanel

        Me.Text = "REGISTRO DI ANAGRAFE CONDOMINIALE"
        Me.ClientSize = New Size(900, 560)

        cmdCondomini.Text = "Condomini..."
        cmdCondomini.AutoSize = True
        lnkCondomini.AutoSize = True
        lnkCondomini.Margin = New Padding(3, 8, 3, 3)
        lnkCondomini.Text = "Nessun condominio selezionato"
        chkIncludiRecapiti.Text = "Recapiti telefonici"
        chkIncludiRecapiti.AutoSize = True
        chkIncludiRecapiti.Checked = True
        chkPercentualeBilancio.Text = "Proprietari secondo la percentuale di bilancio"
        chkPercentualeBilancio.AutoSize = True
        vFiltri.Dock = DockStyle.Top
        vFiltri.Height = 34
        vFiltri.Controls.AddRange(New Control() {cmdCondomini, lnkCondomini, chkIncludiRecapiti, chkPercentualeBilancio})

        lvwRegistro.Dock = DockStyle.Fill
        lvwRegistro.View = View.Details
        lvwRegistro.FullRowSelect = True
        lvwRegistro.GridLines = True
        lvwRegistro.Columns.Add("Condominio", 160)
        lvwRegistro.Columns.Add("Unità immobiliare", 220)
        lvwRegistro.Columns.Add("Dati catastali", 180)
        lvwRegistro.Columns.Add("Proprietari", 320)

        cmdAggiorna.Text = "Aggiorna"
        cmdStampa.Text = "Stampa"
        cmdChiudi.Text = "Chiudi"
        vPulsanti.Dock = DockStyle.Bottom
        vPulsanti.Height = 36
        vPulsanti.FlowDirection = FlowDirection.RightToLeft
        vPulsanti.Controls.AddRange(New Control() {cmdChiudi, cmdStampa, cmdAggiorna})

        ' lvwRegistro is added first so it is docked last, and Fill gets only the space between
        ' the filter row and the buttons.
        Me.Controls.Add(lvwRegistro)
        Me.Controls.Add(vFiltri)
        Me.Controls.Add(vPulsanti)
    End Sub

    ''' <summary>
    ''' Mostra il registro dei condomini passati; se la collezione è vuota si chiedono i condomini.
    ''' </summary>
    Public Sub Mostra(ByVal pCondomini As CPerCollection)
        mCondomini = pCondomini
        ' With no condominiums passed, the user is asked; whatever comes back goes through the
        ' same emptiness check in AggiornaRegistro.
        If Not COLL_IsNotEmpty(mCondomini) Then mCondomini = SelezionaCondomini(Me, cmdCondomini, True, True)
        AggiornaRegistro()
        ' When the form is already open, a new call only reloads the register.
        If Not Me.Visible Then Me.Show()
    End Sub

    Private Sub AggiornaRegistro()
        Dim vTesto As String = ""

        ' BeginUpdate and EndUpdate stop a repaint for every added row.
        lvwRegistro.BeginUpdate()
        lvwRegistro.Items.Clear()
        If COLL_IsNotEmpty(mCondomini) Then
            For Each vCond As CCondominio In mCondomini
                vTesto = Txt_ConcatenaStringa(vTesto, vCond.CreaDescrizioneBreve, ", ")
                ' A condominium with no units still adds its name to the link text, but no rows.
                For Each vUI As CUnitàImmobiliare In vCond.UnitàImmobiliari(True)
                    Dim vItem As New ListViewItem(vCond.CreaDescrizioneBreve)
                    vItem.SubItems.Add(vUI.StringaPosizione(True, True, True, False, False))
                    vItem.SubItems.Add(vUI.GetStringaCatastale(True, ""))
                    ' The two check boxes are read only while loading, so changing them shows up
                    ' after Aggiorna.
                    vItem.SubItems.Add(vUI.GetStringaProprietariDaRegistroAnagrafe(chkIncludiRecapiti.Checked, True, True, chkPercentualeBilancio.Checked))
                    lvwRegistro.Items.Add(vItem)
                Next
            Next
        End If
        lvwRegistro.EndUpdate()
        lnkCondomini.Text = IIf(vTesto <> "", vTesto, "Nessun condominio selezionato")
        ' Printing needs at least one row.
        cmdStampa.Enabled = lvwRegistro.Items.Count > 0
    End Sub

    Private Sub cmdCondomini_Click(sender As Object, e As EventArgs) Handles cmdCondomini.Click
        ' A Nothing result (the choice was cancelled) keeps the current register.
        Dim vScelti As CPerCollection = SelezionaCondomini(Me, cmdCondomini, True, True, mCondomini)
        If vScelti IsNot Nothing Then
            mCondomini = vScelti
            AggiornaRegistro()
        End If
    End Sub

    Private Sub cmdAggiorna_Click(sender As Object, e As EventArgs) Handles cmdAggiorna.Click
        AggiornaRegistro()
    End Sub

    Private Sub cmdStampa_Click(sender As Object, e As EventArgs) Handles cmdStampa.Click
        Using vAnteprima As New PrintPreviewDialog
            ' Resetting the row here and in BeginPrint makes every run start at row 0.
            mRigaStampa = 0
            mStampa.DocumentName = Me.Text
            vAnteprima.Document = mStampa
            vAnteprima.ShowDialog(Me)
        End Using
    End Sub

    Private Sub mStampa_BeginPrint(sender As Object, e As PrintEventArgs) Handles mStampa.BeginPrint
        ' The preview renders the document, and printing from the preview runs it again; without
        ' this reset the second run would start past the last row and print only the title.
        mRigaStampa = 0
    End Sub

    ''' <summary>
    ''' Una pagina del registro: intestazione, poi una riga per unità finché c'è spazio.
    ''' </summary>
    Private Sub mStampa_PrintPage(sender As Object, e As PrintPageEventArgs) Handles mStampa.PrintPage
        ' Created for each page and disposed at its end.
        Dim vFont As New Font("Arial", 8)
        Dim vFontTitolo As New Font("Arial", 11, FontStyle.Bold)
        Dim vY As Single = e.MarginBounds.Top
        ' The four column widths as fractions of the margin width, in column order; they add up to
        ' 1.
        Dim vLarghezze As Single() = {0.18F, 0.24F, 0.2F, 0.38F}
        ' Each row is two font lines high, so a text that wraps onto a second line still fits;
        ' anything longer is clipped by the rectangle.
        Dim vAltezza As Single = vFont.GetHeight(e.Graphics) * 2

        e.Graphics.DrawString(Me.Text, vFontTitolo, Brushes.Black, e.MarginBounds.Left, vY)
        vY += vFontTitolo.GetHeight(e.Graphics) * 1.5F
        ' A row is printed only if it fits above the bottom margin: with a margin height of 1000,
        ' a title taking 27 and rows of 26, 37 rows fit (27 + 37 × 26 = 989), while a 38th would
        ' end at 1015.
        While mRigaStampa < lvwRegistro.Items.Count AndAlso vY + vAltezza <= e.MarginBounds.Bottom
            Dim vX As Single = e.MarginBounds.Left
            Dim vItem As ListViewItem = lvwRegistro.Items(mRigaStampa)
            For c As Integer = 0 To 3
                Dim vLarghezza As Single = e.MarginBounds.Width * vLarghezze(c)
                ' Width minus 4 leaves a small gap before the next column.
                e.Graphics.DrawString(vItem.SubItems(c).Text, vFont, Brushes.Black, New RectangleF(vX, vY, vLarghezza - 4, vAltezza))
                vX += vLarghezza
            Next
            vY += vAltezza
            mRigaStampa += 1
        End While
        ' True makes the print system call PrintPage again, carrying on from mRigaStampa.
        e.HasMorePages = mRigaStampa < lvwRegistro.Items.Count
        vFont.Dispose()
        vFontTitolo.Dispose()
    End Sub

    Private Sub cmdChiudi_Click(sender As Object, e As EventArgs) Handles cmdChiudi.Click
        Me.Close()
    End Sub

End Class
