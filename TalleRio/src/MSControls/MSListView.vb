Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' The list of objects of the program's windows, in Details view. Its rows are grouped by the
''' levels of ListaModelliGruppi; the window's controller fills it (MainController.RefreshControl)
''' reading the settings below: which details of the object to show (NomeDettagliDaMostrare),
''' what the user may do on the rows (PuòAggiungere, PuòModificare, PuòEliminare, ProteggiDati,
''' AttivaModificaVeloce, ChiaveSpostamento), the column whose click runs the object's procedure
''' (NumeroColonnaNomeProcedura), how far the groups of each level are indented
''' (NumeroCaratteriIndentazione), the columns that stay and those that change
''' (NumeroColonneFisse, IndiciColonneFisse, IndiciColonneMobili, AbilitaGestioneColonne) and
''' whether the other controls of the window follow the selection (AutoRefreshAltriControlli).
''' The list itself sorts its rows on a click on a column header (OrdinamentoSuColumnClick),
''' keeps the group of the selected row (GruppoSelezionato), finds a column by its Tag and, with
''' SalvaStatoControllo, keeps the widths of its columns from one run to the next.
''' </summary>
Public Class MSListView
    Inherits ListView

    Private mModelli As New MSGroupModelCollection
    Private mNascondi As Boolean
    Private mColonnaOrdinamento As Integer = -1
    Private mOrdineCrescente As Boolean = True

    Public Sub New()
        Me.View = View.Details
        Me.FullRowSelect = True
    End Sub

    ''' <summary>The grouping levels, outermost first.</summary>
    Public Property ListaModelliGruppi() As MSGroupModelCollection
        Get
            Return mModelli
        End Get
        Set(ByVal value As MSGroupModelCollection)
            mModelli = If(value, New MSGroupModelCollection)
        End Set
    End Property

    ''' <summary>The group of the selected row.</summary>
    <Browsable(False)>
    Public Property GruppoSelezionato() As MSListViewGroup

    <DefaultValue(False)> Public Property AbilitaGestioneColonne() As Boolean
    <DefaultValue(False)> Public Property AttivaModificaVeloce() As Boolean
    <DefaultValue(False)> Public Property AutoRefreshAltriControlli() As Boolean
    <DefaultValue(False)> Public Property ChiaveSpostamento() As Boolean
    <DefaultValue("")> Public Property IndiciColonneFisse() As String = ""
    <DefaultValue("")> Public Property IndiciColonneMobili() As String = ""
    Public Property NomeDettagliDaMostrare() As String
    <DefaultValue(3)> Public Property NumeroCaratteriIndentazione() As Integer = 3
    <DefaultValue(1)> Public Property NumeroColonnaNomeProcedura() As Integer = 1
    <DefaultValue(0)> Public Property NumeroColonneFisse() As Integer
    <DefaultValue(False)> Public Property OrdinamentoSuColumnClick() As Boolean
    <DefaultValue(False)> Public Property ProteggiDati() As Boolean
    <DefaultValue(False)> Public Property PuòAggiungere() As Boolean
    <DefaultValue(False)> Public Property PuòEliminare() As Boolean
    <DefaultValue(False)> Public Property PuòModificare() As Boolean

    ''' <summary>When True the widths of the columns are saved as the window closes and restored as it opens.</summary>
    <DefaultValue(False)> Public Property SalvaStatoControllo() As Boolean

    ''' <summary>When True the list is never shown, whatever Visible is set to.</summary>
    <DefaultValue(False)>
    Public Property Nascondi() As Boolean
        Get
            Return mNascondi
        End Get
        Set(ByVal value As Boolean)
            mNascondi = value
            If value Then Me.Visible = False
        End Set
    End Property

    ''' <summary>The column whose Tag is pTag (the field it shows), Nothing when none is.</summary>
    Public Function TrovaColonnaDaTag(ByVal pTag As String) As ColumnHeader
        For Each lColonna As ColumnHeader In Me.Columns
            If lColonna.Tag IsNot Nothing AndAlso String.Equals(lColonna.Tag.ToString(), pTag, StringComparison.OrdinalIgnoreCase) Then Return lColonna
        Next
        Return Nothing
    End Function

    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        MyBase.SetVisibleCore(value AndAlso Not mNascondi)
    End Sub

    Protected Overrides Sub OnSelectedIndexChanged(ByVal e As EventArgs)
        If Me.SelectedItems.Count > 0 AndAlso Me.SelectedItems(0).Group IsNot Nothing AndAlso TypeOf Me.SelectedItems(0).Group.Tag Is MSListViewGroup Then
            Me.GruppoSelezionato = CType(Me.SelectedItems(0).Group.Tag, MSListViewGroup)
        End If
        MyBase.OnSelectedIndexChanged(e)
    End Sub

    ''' <summary>
    ''' A click on a header sorts the rows by that column, ascending; a second click on the same
    ''' column reverses the order. Numbers and dates are compared as such. The rows stay in
    ''' their groups.
    ''' </summary>
    Protected Overrides Sub OnColumnClick(ByVal e As ColumnClickEventArgs)
        MyBase.OnColumnClick(e)
        If Not Me.OrdinamentoSuColumnClick Then Exit Sub
        If e.Column = mColonnaOrdinamento Then
            mOrdineCrescente = Not mOrdineCrescente
        Else
            mColonnaOrdinamento = e.Column
            mOrdineCrescente = True
        End If
        Me.ListViewItemSorter = New CConfrontoRighe(mColonnaOrdinamento, mOrdineCrescente)
        Me.Sort()
    End Sub

    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()
        If Me.SalvaStatoControllo AndAlso Not Me.DesignMode Then
            Dim lStato As String = LeggiStato(Me)
            If lStato Is Nothing Then Exit Sub
            Dim lLarghezze As String() = lStato.Split(","c)
            If lLarghezze.Length <> Me.Columns.Count Then Exit Sub
            For lIndice As Integer = 0 To lLarghezze.Length - 1
                Dim lLarghezza As Integer
                If Integer.TryParse(lLarghezze(lIndice), lLarghezza) Then Me.Columns(lIndice).Width = lLarghezza
            Next
        End If
    End Sub

    Protected Overrides Sub OnHandleDestroyed(ByVal e As EventArgs)
        If Me.SalvaStatoControllo AndAlso Not Me.DesignMode AndAlso Not Me.RecreatingHandle AndAlso Me.Columns.Count > 0 Then
            ScriviStato(Me, String.Join(",", Me.Columns.Cast(Of ColumnHeader)().Select(Function(c) c.Width.ToString(CultureInfo.InvariantCulture))))
        End If
        MyBase.OnHandleDestroyed(e)
    End Sub

    ''' <summary>Compares two rows by the text of one column: as numbers, as dates, else as text.</summary>
    Private Class CConfrontoRighe
        Implements IComparer

        Private ReadOnly mColonna As Integer
        Private ReadOnly mCrescente As Boolean

        Public Sub New(ByVal pColonna As Integer, ByVal pCrescente As Boolean)
            mColonna = pColonna
            mCrescente = pCrescente
        End Sub

        Private Function Testo(ByVal pRiga As ListViewItem) As String
            If mColonna < pRiga.SubItems.Count Then Return pRiga.SubItems(mColonna).Text
            Return ""
        End Function

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim lTesto1 As String = Testo(CType(x, ListViewItem)), lTesto2 As String = Testo(CType(y, ListViewItem))
            Dim lRisultato As Integer
            Dim lNumero1, lNumero2 As Decimal
            Dim lData1, lData2 As Date
            If Decimal.TryParse(lTesto1, NumberStyles.Number Or NumberStyles.AllowCurrencySymbol, CultureInfo.CurrentCulture, lNumero1) AndAlso
               Decimal.TryParse(lTesto2, NumberStyles.Number Or NumberStyles.AllowCurrencySymbol, CultureInfo.CurrentCulture, lNumero2) Then
                lRisultato = lNumero1.CompareTo(lNumero2)
            ElseIf Date.TryParse(lTesto1, CultureInfo.CurrentCulture, DateTimeStyles.None, lData1) AndAlso
                   Date.TryParse(lTesto2, CultureInfo.CurrentCulture, DateTimeStyles.None, lData2) Then
                lRisultato = lData1.CompareTo(lData2)
            Else
                lRisultato = String.Compare(lTesto1, lTesto2, StringComparison.CurrentCultureIgnoreCase)
            End If
            Return If(mCrescente, lRisultato, -lRisultato)
        End Function

    End Class

End Class
