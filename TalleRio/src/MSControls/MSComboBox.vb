Imports System.ComponentModel

''' <summary>
''' A combo box that shows each item by the field NomeCampoDaVisualizzare (a property of the
''' item, or else the field the item's getCampo returns), takes FocusBackColor while it has the
''' focus and DisabledBackColor while disabled, can be kept hidden (Nascondi) and, with
''' SalvaStatoControllo, comes back on the item the user chose the last time.
''' </summary>
Public Class MSComboBox
    Inherits ComboBox

    Private mColoreFocus As Color = SystemColors.Window
    Private mColoreDisabilitato As Color = SystemColors.Control
    Private mColoreNormale As Color = SystemColors.Window
    Private mCambioInterno As Boolean
    Private mNascondi As Boolean
    Private mStatoDaRipristinare As String
    Private mNomeCampo As String = ""

    Public Sub New()
        Me.FormattingEnabled = True
    End Sub

    ''' <summary>A combo box disposed of with the components of its window.</summary>
    Public Sub New(ByVal pContenitore As IContainer)
        Me.New()
        If pContenitore IsNot Nothing Then pContenitore.Add(Me)
    End Sub

    ''' <summary>The field of the items shown in the list, e.g. "Descrizione"; "" shows the item's text.</summary>
    <DefaultValue("")>
    Public Property NomeCampoDaVisualizzare() As String
        Get
            Return mNomeCampo
        End Get
        Set(ByVal value As String)
            mNomeCampo = If(value, "")
            Me.RefreshItems()
        End Set
    End Property

    Public Property FocusBackColor() As Color
        Get
            Return mColoreFocus
        End Get
        Set(ByVal value As Color)
            mColoreFocus = value
        End Set
    End Property

    Public Property DisabledBackColor() As Color
        Get
            Return mColoreDisabilitato
        End Get
        Set(ByVal value As Color)
            mColoreDisabilitato = value
            If Not Me.Enabled Then ImpostaColore(value)
        End Set
    End Property

    ''' <summary>When True the combo box is never shown, whatever Visible is set to.</summary>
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

    ''' <summary>When True the chosen item is saved as the window closes and chosen again as it opens.</summary>
    <DefaultValue(False)>
    Public Property SalvaStatoControllo() As Boolean

    ''' <summary>The text shown for an item.</summary>
    Private Function TestoVoce(ByVal pVoce As Object) As String
        If pVoce Is Nothing Then Return ""
        If mNomeCampo = "" OrElse TypeOf pVoce Is String Then Return pVoce.ToString()
        Try
            Return CStr(CallByName(pVoce, mNomeCampo, CallType.Get))
        Catch ex As MissingMemberException
        End Try
        Try
            Dim lCampo As Object = CallByName(pVoce, "getCampo", CallType.Method, mNomeCampo)
            If lCampo IsNot Nothing Then Return CStr(CallByName(lCampo, "AsString", CallType.Get))
        Catch ex As MissingMemberException
        End Try
        Return pVoce.ToString()
    End Function

    Protected Overrides Sub OnFormat(ByVal e As ListControlConvertEventArgs)
        MyBase.OnFormat(e)
        If mNomeCampo <> "" Then e.Value = TestoVoce(e.ListItem)
    End Sub

    Private Sub ImpostaColore(ByVal pColore As Color)
        mCambioInterno = True
        Try
            Me.BackColor = pColore
        Finally
            mCambioInterno = False
        End Try
    End Sub

    Protected Overrides Sub OnBackColorChanged(ByVal e As EventArgs)
        If Not mCambioInterno Then mColoreNormale = Me.BackColor
        MyBase.OnBackColorChanged(e)
    End Sub

    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        MyBase.SetVisibleCore(value AndAlso Not mNascondi)
    End Sub

    Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
        MyBase.OnEnabledChanged(e)
        ImpostaColore(If(Me.Enabled, mColoreNormale, mColoreDisabilitato))
    End Sub

    Protected Overrides Sub OnEnter(ByVal e As EventArgs)
        MyBase.OnEnter(e)
        ImpostaColore(mColoreFocus)
    End Sub

    Protected Overrides Sub OnLeave(ByVal e As EventArgs)
        MyBase.OnLeave(e)
        ImpostaColore(If(Me.Enabled, mColoreNormale, mColoreDisabilitato))
    End Sub

    ''' <summary>
    ''' The saved choice is the text of the item. The items are usually loaded by the window's
    ''' Load, so the choice is made again when the window is first shown.
    ''' </summary>
    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()
        If Not Me.Enabled Then ImpostaColore(mColoreDisabilitato)
        If Me.SalvaStatoControllo AndAlso Not Me.DesignMode Then
            mStatoDaRipristinare = LeggiStato(Me)
            Dim lForm As Form = Me.FindForm()
            If mStatoDaRipristinare IsNot Nothing AndAlso lForm IsNot Nothing Then AddHandler lForm.Shown, AddressOf Form_Shown
        End If
    End Sub

    Private Sub Form_Shown(ByVal sender As Object, ByVal e As EventArgs)
        RemoveHandler CType(sender, Form).Shown, AddressOf Form_Shown
        For lIndice As Integer = 0 To Me.Items.Count - 1
            If Me.GetItemText(Me.Items(lIndice)) = mStatoDaRipristinare Then
                Me.SelectedIndex = lIndice
                Exit For
            End If
        Next
        mStatoDaRipristinare = Nothing
    End Sub

    Protected Overrides Sub OnHandleDestroyed(ByVal e As EventArgs)
        If Me.SalvaStatoControllo AndAlso Not Me.DesignMode AndAlso Not Me.RecreatingHandle AndAlso Me.SelectedIndex >= 0 Then
            ScriviStato(Me, Me.GetItemText(Me.SelectedItem))
        End If
        MyBase.OnHandleDestroyed(e)
    End Sub

End Class
