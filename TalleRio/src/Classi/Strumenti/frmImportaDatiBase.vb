''' <summary>
''' The window of an import from another program's files: one row a file (field "File_..." of the import
''' manager, picked with "..."), the condominium and the fiscal year when the manager has them, and "Importa",
''' which runs CGestoreImportaDati.ImportaDati (its log shows the outcome).
''' </summary>
Public Class frmImportaDatiBase
    Inherits Form

    ''' <summary>
    ''' Protected so overrides of RichiedeSoloDatiAnagrafici can read the manager's fields; it is
    ''' set only by Inizializza, which a subclass constructor has to call before the window is used.
    ''' </summary>
    Protected mGestore As CGestoreImportaDati
    ''' <summary>
    ''' File field name to its text box; cmdImporta_Click uses it to copy paths into the manager and
    ''' back again.
    ''' </summary>
    Private mCampiFile As New Dictionary(Of String, TextBox)
    ''' <summary>
    ''' This and the next four controls stay Nothing when the manager lacks the matching field,
    ''' which is why cmdImporta_Click tests each for Nothing.
    ''' </summary>
    Private cmbCondominio As ComboBox
    Private txtNomeEsercizio As TextBox
    Private dtpInizio As DateTimePicker
    Private dtpFine As DateTimePicker
    Private cmbTipoEsercizio As ComboBox
    Private WithEvents cmdImporta As New Button
    Private WithEvents cmdChiudi As New Button
    ''' <summary>
    ''' Running top of the next row: option rows add 30, file rows 28, and AggiungiEtichetta reads
    ''' it, so each label is placed before mY moves on.
    ''' </summary>
    Private mY As Integer = 12

    Public Sub New()
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        ' Only a starting size; Inizializza sets the real height once the rows are known.
        ClientSize = New Size(600, 100)
    End Sub

    ''' <summary>Builds the rows for pGestore: pFile are {field, description} of the files, in order.</summary>
    Protected Sub Inizializza(pGestore As CGestoreImportaDati, pTitolo As String, pFile(,) As String)
        mGestore = pGestore
        Text = pTitolo
        ' Case-insensitive, so "id_condominio" in the manager still matches "Id_Condominio" here.
        Dim lCampi As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each lCampo As CField In pGestore.ElencoCampi
            lCampi.Add(lCampo.FieldName)
        Next

        If lCampi.Contains("Id_Condominio") Then
            AggiungiEtichetta("Condominio")
            cmbCondominio = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(200, mY), .Width = 388}
            Dim lCondomini As New CPerCollection(GetType(CCondominio))
            lCondomini.Carica(, TipoCaricamentoFigli.Delegato)
            ' The "(nessuno)" item carries a Nothing object, which cmdImporta_Click reads as "no
            ' condominium chosen".
            cmbCondominio.Items.Add(New CCmbItem("(nessuno)", 0, Nothing))
            For Each lCondominio As CCondominio In lCondomini
                cmbCondominio.Items.Add(New CCmbItem(lCondominio.Nome, lCondominio.Id, lCondominio))
            Next
            cmbCondominio.SelectedIndex = 0
            Controls.Add(cmbCondominio)
            mY += 30
        End If
        If lCampi.Contains("Nome_Esercizio") Then
            AggiungiEtichetta("Esercizio (nome, inizio, fine)")
            txtNomeEsercizio = New TextBox With {.Location = New Point(200, mY), .Width = 140}
            ' The fiscal year defaults to 1 January through 31 December of the current year.
            dtpInizio = New DateTimePicker With {.Location = New Point(346, mY), .Width = 118, .Format = DateTimePickerFormat.Short, .Value = New Date(Today.Year, 1, 1)}
            dtpFine = New DateTimePicker With {.Location = New Point(470, mY), .Width = 118, .Format = DateTimePickerFormat.Short, .Value = New Date(Today.Year, 12, 31)}
            Controls.AddRange(New Control() {txtNomeEsercizio, dtpInizio, dtpFine})
            mY += 30
        End If
        If lCampi.Contains("Id_Tipo_Esercizio") Then
            AggiungiEtichetta("Tipo esercizio")
            cmbTipoEsercizio = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(200, mY), .Width = 388}
            For Each lTipo As CCatalogo In MainDB.TrovaCollezioneGlobale("TipiEsercizi")
                cmbTipoEsercizio.Items.Add(New CCmbItem(lTipo.Descrizione, lTipo.Id, lTipo))
            Next
            ' With an empty "TipiEsercizi" collection nothing is selected, and cmdImporta_Click
            ' then leaves the type field untouched.
            If cmbTipoEsercizio.Items.Count > 0 Then cmbTipoEsercizio.SelectedIndex = 0
            Controls.Add(cmbTipoEsercizio)
            mY += 30
        End If

        ' Rows are read in order, from 0 to the last index of the first dimension; a field the
        ' manager doesn't have is skipped with no row, so a layout may list more files than the
        ' manager has.
        For lIndice As Integer = 0 To pFile.GetUpperBound(0)
            Dim lCampo As String = pFile(lIndice, 0)
            If Not lCampi.Contains(lCampo) Then Continue For
            AggiungiEtichetta(pFile(lIndice, 1))
            Dim lTesto As New TextBox With {.Location = New Point(200, mY), .Width = 348, .Text = pGestore.getCampo(lCampo).AsString}
            ' The button keeps its text box in Tag so the single Sfoglia_Click handler knows which
            ' box to fill.
            Dim lSfoglia As New Button With {.Text = "...", .Location = New Point(554, mY - 1), .Width = 34, .Tag = lTesto}
            AddHandler lSfoglia.Click, AddressOf Sfoglia_Click
            Controls.AddRange(New Control() {lTesto, lSfoglia})
            ' Assignment by key: if pFile named one field twice, both rows would appear but only
            ' the later box would be copied.
            mCampiFile(lCampo) = lTesto
            mY += 28
        Next

        mY += 8
        cmdImporta.Text = "Importa"
        cmdImporta.SetBounds(432, mY, 75, 26)
        cmdChiudi.Text = "Chiudi"
        cmdChiudi.SetBounds(513, mY, 75, 26)
        Controls.AddRange(New Control() {cmdImporta, cmdChiudi})
        ' The height fits the buttons: with only two file rows, mY goes 12 → 68 → 76, and the
        ' height is 76 + 38 = 114.
        ClientSize = New Size(600, mY + 38)
    End Sub

    Private Sub AggiungiEtichetta(pTesto As String)
        ' The +3 lines the label's text up with the 22-px control beside it; 184 px ends just
        ' before the controls at x = 200.
        Controls.Add(New Label With {.Text = pTesto, .Location = New Point(12, mY + 3), .Width = 184})
    End Sub

    Private Sub Sfoglia_Click(sender As Object, e As EventArgs)
        Dim lTesto As TextBox = CType(CType(sender, Button).Tag, TextBox)
        Using lDialogo As New OpenFileDialog
            lDialogo.Filter = "File di testo (*.csv;*.txt)|*.csv;*.txt|Tutti i file|*.*"
            ' Opens the dialog on the path already typed.
            If lTesto.Text <> "" Then lDialogo.FileName = lTesto.Text
            If lDialogo.ShowDialog() = DialogResult.OK Then lTesto.Text = lDialogo.FileName
        End Using
    End Sub

    Private Sub cmdChiudi_Click(sender As Object, e As EventArgs) Handles cmdChiudi.Click
        Close()
    End Sub

    ''' <summary>Copies the window's values into the import manager and runs the import.</summary>
    Private Sub cmdImporta_Click(sender As Object, e As EventArgs) Handles cmdImporta.Click
        Dim lAlmenoUno As Boolean = False
        For Each lCoppia As KeyValuePair(Of String, TextBox) In mCampiFile
            ' Every box is written into the manager before the check below, so emptied boxes clear
            ' their fields even when the import is refused.
            mGestore.getCampo(lCoppia.Key).AsString = lCoppia.Value.Text.Trim
            If lCoppia.Value.Text.Trim <> "" Then lAlmenoUno = True
        Next
        If Not lAlmenoUno Then
            MSMsgBox("Indicare almeno un file da importare", Nothing, MsgBoxStyle.Exclamation, Nothing)
            Exit Sub
        End If
        If cmbCondominio IsNot Nothing Then
            Dim lCondominio As CCondominio = CType(CType(cmbCondominio.SelectedItem, CCmbItem).Oggetto, CCondominio)
            ' A missing condominium stops the import only when the subclass says that more than
            ' personal data was given.
            If lCondominio Is Nothing AndAlso Not RichiedeSoloDatiAnagrafici() Then
                MSMsgBox("Selezionare il condominio a cui si riferiscono i dati", Nothing, MsgBoxStyle.Exclamation, Nothing)
                Exit Sub
            End If
            ' Set even when Nothing, which is the allowed case above.
            mGestore.LinkCondominio = lCondominio
        End If
        If txtNomeEsercizio IsNot Nothing Then
            ' Only Nome_Esercizio was tested in Inizializza, so the two date fields are expected
            ' to exist beside it; .Date drops the time part.
            mGestore.getCampo("Nome_Esercizio").AsString = txtNomeEsercizio.Text.Trim
            mGestore.getCampo("Data_Inizio_Esercizio").AsDateTime = dtpInizio.Value.Date
            mGestore.getCampo("Data_Fine_Esercizio").AsDateTime = dtpFine.Value.Date
        End If
        If cmbTipoEsercizio IsNot Nothing AndAlso cmbTipoEsercizio.SelectedItem IsNot Nothing Then
            CType(mGestore.getCampo("Id_Tipo_Esercizio"), CPerLinkField).LinkedElement = CType(CType(cmbTipoEsercizio.SelectedItem, CCmbItem).Oggetto, CCatalogo)
        End If
        ' Inside ImportaDati the manager sees the values copied above.
        mGestore.ImportaDati()
        ' The boxes are refilled from the manager, so they show whatever the import left in each
        ' file field.
        For Each lCoppia As KeyValuePair(Of String, TextBox) In mCampiFile
            lCoppia.Value.Text = mGestore.getCampo(lCoppia.Key).AsString
        Next
    End Sub

    ''' <summary>True when only the files that need no condominium are filled (condominiums, suppliers).</summary>
    Protected Overridable Function RichiedeSoloDatiAnagrafici() As Boolean
        ' Base rule: whenever the condominium combo exists, one has to be chosen.
        Return False
    End Function

End Class
