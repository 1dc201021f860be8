''' <summary>
''' Asks the intervention type (catalogue TipoSpesaCertificazioneStraordinaria, valid types
''' only) for a simulation of the bonus-expense credit and puts it on the filter invoice.
''' </summary>
Public Class frmFattureTelematiche_CLPC
    Inherits System.Windows.Forms.Form

    Private WithEvents cmbTipoIntervento As ComboBox
    Private WithEvents cmdOK As Button
    Private WithEvents cmdAnnulla As Button
    Private lblAnno As Label

    Public Sub New()
        MyBase.New()
        Me.Text = "Tipologia intervento"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Size = New Size(520, 170)
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        lblAnno = New Label With {.Location = New Point(12, 12), .AutoSize = True}
        cmbTipoIntervento = New ComboBox With {.Location = New Point(12, 40), .Width = 480, .DropDownStyle = ComboBoxStyle.DropDownList}
        ' Each button carries its own DialogResult, so clicking either one closes the modal
        ' ShowDialog and returns that result without any click handler.
        cmdOK = New Button With {.Text = "OK", .Location = New Point(316, 90), .Width = 80, .DialogResult = DialogResult.OK}
        cmdAnnulla = New Button With {.Text = "Annulla", .Location = New Point(412, 90), .Width = 80, .DialogResult = DialogResult.Cancel}
        Me.Controls.AddRange(New Control() {lblAnno, cmbTipoIntervento, cmdOK, cmdAnnulla})
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdAnnulla
    End Sub

    ''' <summary>
    ''' Shows the choice; True when a type was chosen and set on pFiltro.
    ''' </summary>
    Public Function Mostra(ByVal pFiltro As CFattureTelematiche_Fattura, ByVal pAnnoFiscale As Integer, ByVal pModale As Boolean) As Boolean
        lblAnno.Text = "Tipologia dell'intervento da simulare (anno fiscale " & pAnnoFiscale & ")"
        cmbTipoIntervento.Items.Clear()
        Dim lIndice As Integer = -1
        ' Catalogue entries marked obsolete are not listed. Each item keeps its CCatalogo as its
        ' key, which is read back after OK.
        For Each lCat As CCatalogo In MainDB.TrovaCollezioneGlobale("TipoSpesaCertificazioneStraordinaria")
            If lCat.IsObsoleto Then Continue For
            Dim lPos As Integer = cmbTipoIntervento.Items.Add(New CCmbItem(lCat.Valore & " - " & lCat.Descrizione, lCat))
            ' The type already set on the filter is preselected by matching Id, not by object
            ' reference.
            If AssignedAndSet(pFiltro.LinkTipoCertificazioneStraordinaria) AndAlso pFiltro.LinkTipoCertificazioneStraordinaria.Id = lCat.Id Then lIndice = lPos
        Next
        ' For example, with no current type and three valid types, index 0 is selected. With no
        ' valid types the index is -1, and the check after the dialog returns False.
        cmbTipoIntervento.SelectedIndex = If(lIndice >= 0, lIndice, If(cmbTipoIntervento.Items.Count > 0, 0, -1))

        Dim lRisultato As DialogResult
        If pModale Then
            lRisultato = Me.ShowDialog()
        Else
            ' In non-modal mode the method returns False at once and never sets the filter,
            ' because the code after ShowDialog is not reached.
            Me.Show()
            Return False
        End If
        ' Cancel, closing the window, or an empty list leaves pFiltro unchanged.
        If lRisultato <> DialogResult.OK OrElse cmbTipoIntervento.SelectedItem Is Nothing Then Return False
        pFiltro.LinkTipoCertificazioneStraordinaria = CType(CType(cmbTipoIntervento.SelectedItem, CCmbItem).Chiave, CCatalogo)
        Return True
    End Function
End Class
