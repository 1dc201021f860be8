''' <summary>
''' Conferma dei documenti da caricare sul sito condominiale (versione precedente del sito):
''' elenco dei documenti con titolo modificabile e la cartella del sito.
''' </summary>
Public Class frmInviaDocumentoSito
    Inherits Form

    Private ReadOnly lblTitolo As New Label
    Private ReadOnly lvwDocumenti As New ListView
    Private ReadOnly txtCartella As New TextBox
    Private ReadOnly lblCartella As New Label
    Private ReadOnly pnlPulsanti As New FlowLayoutPanel
    Private WithEvents cmdInvia As New Button
    Private WithEvents cmdAnnulla As New Button
    Private mOnline As COnline

    Public Sub New()
        Text = "INVIO DOCUMENTI AL SITO CONDOMINIALE"
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(720, 420)

        lblTitolo.Dock = DockStyle.Top
        lblTitolo.Height = 36
        lblTitolo.Font = New Font(Font, FontStyle.Bold)

        lvwDocumenti.View = View.Details
        lvwDocumenti.FullRowSelect = True
        ' The first column can be edited in place; after confirmation that text becomes each
        ' document's title.
        lvwDocumenti.LabelEdit = True
        lvwDocumenti.Dock = DockStyle.Fill
        lvwDocumenti.Columns.Add("Titolo (modificabile)", 300)
        lvwDocumenti.Columns.Add("Riferimento", 220)
        lvwDocumenti.Columns.Add("File", 160)

        lblCartella.Text = "Cartella del sito (numero, -1 = predefinita)"
        lblCartella.Dock = DockStyle.Bottom
        txtCartella.Dock = DockStyle.Bottom

        cmdInvia.Text = "Invia"
        cmdInvia.DialogResult = DialogResult.OK
        cmdAnnulla.Text = "Annulla"
        cmdAnnulla.DialogResult = DialogResult.Cancel
        pnlPulsanti.Dock = DockStyle.Bottom
        pnlPulsanti.FlowDirection = FlowDirection.RightToLeft
        pnlPulsanti.Height = 36
        pnlPulsanti.Controls.Add(cmdAnnulla)
        pnlPulsanti.Controls.Add(cmdInvia)
        AcceptButton = cmdInvia
        CancelButton = cmdAnnulla

        ' The Fill list is added first, so the later-added controls take their edges before it
        ' fills what is left; from the bottom edge up the order is buttons, folder box, label.
        Controls.Add(lvwDocumenti)
        Controls.Add(lblTitolo)
        Controls.Add(lblCartella)
        Controls.Add(txtCartella)
        Controls.Add(pnlPulsanti)
    End Sub

    ''' <summary>
    ''' Mostra i documenti in coda su pOnline; con pTitoloSito vuoto il titolo resta quello del
    ''' documento. True se l'utente conferma l'invio (titoli e cartella aggiornati).
    ''' </summary>
    Public Function Mostra(pOpzioniStampa As Object, pOnline As COnline, pTitolo As String, pTitoloSito As String, pEstensione As String, pMultiplo As Boolean, pCartella As String) As Boolean
        mOnline = pOnline
        lblTitolo.Text = pTitolo
        ' An empty folder is shown as "-1", the default folder.
        txtCartella.Text = If(pCartella = "", "-1", pCartella)
        lvwDocumenti.Items.Clear()
        For Each vDoc As cOnline_Documento In pOnline.DocumentiWebDaInviare
            ' Only titles that are still empty get a default: pTitoloSito if it is given,
            ' otherwise the file name, e.g. "C:\Doc\Verbale.pdf" gives "Verbale".
            If vDoc.Titolo = "" Then vDoc.Titolo = If(pTitoloSito <> "", pTitoloSito, IO.Path.GetFileNameWithoutExtension(vDoc.Percorso))
            ' The site file name is the base name plus pEstensione, e.g. "Verbale" & ".pdf"; these
            ' defaults are written to the documents before the dialog opens, so they remain even
            ' if the user cancels.
            If vDoc.NomeFilePerSito = "" Then vDoc.NomeFilePerSito = IO.Path.GetFileNameWithoutExtension(vDoc.Percorso) & pEstensione
            Dim vItem As ListViewItem = lvwDocumenti.Items.Add(vDoc.Titolo)
            vItem.SubItems.Add(vDoc.GetTestoRiferimento())
            vItem.SubItems.Add(vDoc.NomeFilePerSito)
            vItem.Tag = vDoc
        Next
        ' On cancel nothing is read back and the titles and folder on the documents keep their
        ' prior values.
        If ShowDialog() <> DialogResult.OK Then Return False
        Dim iCartella As Integer
        ' Folder text that is not an integer falls back to -1, e.g. "abc" gives -1 and "12" gives
        ' 12.
        If Not Integer.TryParse(txtCartella.Text, iCartella) Then iCartella = -1
        ' Every listed document gets the same folder, plus its own title as possibly edited in the
        ' list.
        For Each vItem As ListViewItem In lvwDocumenti.Items
            Dim vDoc As cOnline_Documento = CType(vItem.Tag, cOnline_Documento)
            vDoc.Titolo = vItem.Text
            vDoc.IdCartella = iCartella
        Next
        Return True
    End Function

End Class
