''' <summary>
''' L'editor di una lettura di contatore (CContatore_Lettura): l'editor generico dei suoi campi e
''' dettagli, con la casella "Mantieni dati tabella" e la scelta fra le fasce di consumo e le unità
''' immobiliari della lettura.
''' </summary>
Public Class frmContatoreLettura
    Inherits frmEditorGenerico

    ''' <summary>
    ''' The checkbox edits the Mantieni_Dati_Tabella field, which CampoVisibile hides from the
    ''' generic field rows so the value is not shown twice.
    ''' </summary>
    Friend WithEvents chkMantieniDatiTabella As New CheckBox
    Friend WithEvents optFasceDiConsumo As New RadioButton
    Friend WithEvents optUnitàImmobiliari As New RadioButton

    ''' <summary>
    ''' Mantieni_Dati_Tabella è mostrato dalla casella della maschera.
    ''' </summary>
    Protected Overrides Function CampoVisibile(pCampo As CField) As Boolean
        ' The name check ignores case, so "MANTIENI_DATI_TABELLA" is hidden too.
        If pCampo.FieldName.ToLower = "mantieni_dati_tabella" Then Return False
        Return MyBase.CampoVisibile(pCampo)
    End Function

    Protected Overrides Sub AggiungiControlliAggiuntivi()
        Dim vScelta As New FlowLayoutPanel

        chkMantieniDatiTabella.Text = "Mantieni i dati della tabella millesimale"
        chkMantieniDatiTabella.AutoSize = True
        ' Setting Checked here raises CheckedChanged, which writes the same value back to the
        ' field.
        chkMantieniDatiTabella.Checked = Elemento.getCampo("Mantieni_Dati_Tabella").AsBoolean
        AggiungiRiga("", chkMantieniDatiTabella)

        optFasceDiConsumo.Text = "Fasce di consumo"
        optFasceDiConsumo.AutoSize = True
        optUnitàImmobiliari.Text = "Unità immobiliari"
        optUnitàImmobiliari.AutoSize = True
        vScelta.AutoSize = True
        vScelta.Controls.Add(optFasceDiConsumo)
        vScelta.Controls.Add(optUnitàImmobiliari)
        ' Neither radio button starts checked, so the details tabs stay as the base editor leaves
        ' them until one is clicked; sharing one panel makes the two exclusive.
        AggiungiRiga("Mostra", vScelta)
    End Sub

    Protected Overrides Function ScriviControlliAggiuntivi(pMostraErrore As Boolean) As Boolean
        ' The field is written before the base check runs, and the base result decides the save.
        Elemento.getCampo("Mantieni_Dati_Tabella").AsBoolean = chkMantieniDatiTabella.Checked
        Return MyBase.ScriviControlliAggiuntivi(pMostraErrore)
    End Function

    Private Sub chkMantieniDatiTabella_CheckedChanged(sender As Object, e As EventArgs) Handles chkMantieniDatiTabella.CheckedChanged
        ' This keeps the field current while the user clicks; without a loaded element there is
        ' nothing to write, so it is skipped.
        If Elemento IsNot Nothing Then Elemento.getCampo("Mantieni_Dati_Tabella").AsBoolean = chkMantieniDatiTabella.Checked
    End Sub

    Private Sub optFasceDiConsumo_CheckedChanged(sender As Object, e As EventArgs) Handles optFasceDiConsumo.CheckedChanged
        ' CheckedChanged fires on both buttons when the choice moves, so only the one becoming
        ' checked switches the page.
        If optFasceDiConsumo.Checked Then MostraPaginaDettagli("fasce")
    End Sub

    Private Sub optUnitàImmobiliari_CheckedChanged(sender As Object, e As EventArgs) Handles optUnitàImmobiliari.CheckedChanged
        If optUnitàImmobiliari.Checked Then MostraPaginaDettagli("unit")
    End Sub

    ''' <summary>
    ''' Porta in primo piano la pagina dei dettagli il cui titolo contiene pInizioTitolo.
    ''' </summary>
    Private Sub MostraPaginaDettagli(ByVal pInizioTitolo As String)
        ' If the form holds no TabControl, nothing happens.
        Dim vTab As TabControl = TrovaSchede(Me)
        If vTab Is Nothing Then Exit Sub
        For Each vPagina As TabPage In vTab.TabPages
            ' The match is a lowercase substring test on the title, so "unit" finds a page titled
            ' "Unità immobiliari"; the first matching page wins.
            If vPagina.Text.ToLower.Contains(pInizioTitolo) Then
                vTab.SelectedTab = vPagina
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' The search is depth-first in Controls order: each child's descendants are searched before
    ''' its next sibling, and the first TabControl met is returned, or Nothing.
    ''' </summary>
    Private Shared Function TrovaSchede(ByVal pContenitore As Control) As TabControl
        For Each vControllo As Control In pContenitore.Controls
            If TypeOf vControllo Is TabControl Then Return CType(vControllo, TabControl)
            Dim vTrovato As TabControl = TrovaSchede(vControllo)
            If vTrovato IsNot Nothing Then Return vTrovato
        Next
        Return Nothing
    End Function

End Class
