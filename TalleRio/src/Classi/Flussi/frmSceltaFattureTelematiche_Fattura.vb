''' <summary>
''' The list that CGestoreFattureTelematiche.ApriSelezioneFattureDaElaborare opens (CreaForm finds it by the class of the
''' collection): the generic list of the documents with a tick each, ticked as their Seleziona says; "Registra" keeps
''' Seleziona as ticked, puts the ticked documents in the manager's FattureDaElaborare and posts them with
''' ElaboraDatiSelezionati, then shows the manager's log.
''' </summary>
Public Class frmSceltaFattureTelematiche_Fattura
    Inherits frmElencoGenerico

    Private Function Gestore() As CGestoreFattureTelematiche
        Return TryCast(MainController.TrovaParentDelChiamante(Me), CGestoreFattureTelematiche)
    End Function

    Protected Overrides Sub OnLoad(e As EventArgs)
        Collezione.MultiSelezione = True
        Inizializza(Collezione, True)
        Me.Text = "Documenti da registrare"
        cmdScegli.Text = "Registra"
        For Each vRiga As DataGridViewRow In Controls.OfType(Of DataGridView).First.Rows
            vRiga.Cells("_Scelto").Value = CType(vRiga.Tag, CFattureTelematiche_Fattura).Seleziona
        Next
        AddHandler cmdScegli.Click, AddressOf Registra
        AddHandler cmdChiudi.Click, Sub() If Not Modal Then Close()
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>After the list has put the ticked documents in Selezionati (DialogResult OK).</summary>
    Private Sub Registra(sender As Object, e As EventArgs)
        If DialogResult <> DialogResult.OK OrElse Gestore() Is Nothing Then Exit Sub
        Dim vGestore As CGestoreFattureTelematiche = Gestore()
        vGestore.FattureDaElaborare.Clear()
        For Each vFattura As CFattureTelematiche_Fattura In Collezione
            vFattura.Seleziona = Collezione.IsSelezionato(vFattura)
            If vFattura.Seleziona Then vGestore.FattureDaElaborare.AggiungiNuovo(vFattura)
        Next
        Dim vElaborati As New List(Of CFattureTelematiche_Fattura)
        vGestore.ElaboraDatiSelezionati(vElaborati)
        vGestore.MostraLog(eTipoFrmMessaggio.eTFM_Listview, "REGISTRAZIONE AUTOMATICA", "Registrazione dei documenti selezionati", "Dettagli documenti")
        If Not Modal Then Close()
    End Sub

End Class
