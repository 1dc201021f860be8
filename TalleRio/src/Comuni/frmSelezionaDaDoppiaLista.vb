''' <summary>
''' Selection between two lists: the items available on the left, the items chosen on the
''' right, moved with the arrow buttons or by double-click.
''' </summary>
Public Class frmSelezionaDaDoppiaLista
    Inherits Form

    ''' <summary>
    ''' Both lists hold the caller's objects themselves and show each one's ToString, since no
    ''' DisplayMember is set.
    ''' </summary>
    Private ReadOnly lstDisponibili As New ListBox
    Private ReadOnly lstSelezionati As New ListBox
    Private ReadOnly cmdAggiungi As New Button
    Private ReadOnly cmdRimuovi As New Button
    Private ReadOnly cmdOK As New Button
    Private ReadOnly cmdAnnulla As New Button

    Public Sub New()
        Me.Text = "Selezione"
        Me.ClientSize = New Size(560, 360)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MinimizeBox = False
        lstDisponibili.SetBounds(10, 10, 230, 300)
        lstSelezionati.SetBounds(320, 10, 230, 300)
        For Each l As ListBox In {lstDisponibili, lstSelezionati}
            ' MultiExtended lets Shift and Ctrl pick several items, which are then moved together.
            l.SelectionMode = SelectionMode.MultiExtended
            l.IntegralHeight = False
        Next
        cmdAggiungi.Text = ">"
        cmdRimuovi.Text = "<"
        cmdAggiungi.SetBounds(255, 120, 50, 26)
        cmdRimuovi.SetBounds(255, 156, 50, 26)
        cmdOK.Text = "OK"
        cmdAnnulla.Text = "Annulla"
        cmdOK.SetBounds(372, 322, 86, 26)
        cmdAnnulla.SetBounds(464, 322, 86, 26)
        ' The OK and Annulla buttons make ShowDialog return OK or Cancel and close the form.
        ' AcceptButton and CancelButton map them to Enter and Esc.
        cmdOK.DialogResult = DialogResult.OK
        cmdAnnulla.DialogResult = DialogResult.Cancel
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdAnnulla
        Me.Controls.AddRange(New Control() {lstDisponibili, lstSelezionati, cmdAggiungi, cmdRimuovi, cmdOK, cmdAnnulla})
        ' The buttons and double-clicks share Sposta, so both ways move the selected items the
        ' same way.
        AddHandler cmdAggiungi.Click, Sub() Sposta(lstDisponibili, lstSelezionati)
        AddHandler cmdRimuovi.Click, Sub() Sposta(lstSelezionati, lstDisponibili)
        AddHandler lstDisponibili.DoubleClick, Sub() Sposta(lstDisponibili, lstSelezionati)
        AddHandler lstSelezionati.DoubleClick, Sub() Sposta(lstSelezionati, lstDisponibili)
    End Sub

    ''' <summary>Fills the two lists; an item already chosen is not listed among the available ones.</summary>
    Public Sub Carica(ByVal pDisponibili As IEnumerable, Optional ByVal pSelezionati As IEnumerable = Nothing)
        lstDisponibili.Items.Clear()
        lstSelezionati.Items.Clear()
        ' Chosen items are loaded first so the available list can skip them. Contains compares
        ' with Equals, so available {1,2,3} with chosen {2} leaves {1,3} on the left.
        If pSelezionati IsNot Nothing Then
            For Each vItem As Object In pSelezionati
                lstSelezionati.Items.Add(vItem)
            Next
        End If
        If pDisponibili IsNot Nothing Then
            For Each vItem As Object In pDisponibili
                If Not lstSelezionati.Items.Contains(vItem) Then lstDisponibili.Items.Add(vItem)
            Next
        End If
    End Sub

    ''' <summary>The items in the right-hand list.</summary>
    Public ReadOnly Property Selezionati As List(Of Object)
        Get
            ' A fresh list in display order; items moved across are appended at the end.
            Return lstSelezionati.Items.Cast(Of Object).ToList
        End Get
    End Property

    Private Sub Sposta(ByVal pDa As ListBox, ByVal pA As ListBox)
        ' SelectedItems is copied to a list first, because removing items from pDa changes that
        ' collection while the loop runs. The moved items are appended to pA in selection order.
        For Each vItem As Object In pDa.SelectedItems.Cast(Of Object).ToList
            pDa.Items.Remove(vItem)
            pA.Items.Add(vItem)
        Next
    End Sub

End Class
