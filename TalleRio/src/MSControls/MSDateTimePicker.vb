Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' A date field: a masked text box (Mask "00/00/0000", Formato "dd/MM/yyyy") that may also be
''' empty, with a button that opens a month calendar to pick the date. Value is the date as
''' text in the short date form of the culture ("" when empty), so both IsDate(Value) and
''' Value = "" work; it is set from a date or from "". ValueChanged fires when the date or its
''' absence changes. On leaving, a date that is not valid is dropped (DateOrEmpty) or put back
''' to the last valid one (the Data kinds).
''' </summary>
Public Class MSDateTimePicker
    Inherits UserControl

    ''' <summary>The kind of date: Data (and its other names) or DateOrEmpty.</summary>
    Public Enum eMSDT_Tipo
        Data = 0
        DateOrEmpty = 1
        MSData = Data
        eDT_Data = Data
        eMSDT_Data = Data
    End Enum

    Private WithEvents mTesto As MaskedTextBox
    Private WithEvents mPulsante As Button
    Private WithEvents mCalendario As MonthCalendar
    Private mTendina As ToolStripDropDown
    Private mFormato As String = "dd/MM/yyyy"
    Private mTipoDato As eMSDT_Tipo = eMSDT_Tipo.Data
    Private mColoreFocus As Color = SystemColors.Window
    Private mColoreNormale As Color = SystemColors.Window
    Private mUltimoValore As String = ""
    Private mUltimaDataValida As String = ""
    Private mNascondi As Boolean

    Public Event ValueChanged As EventHandler

    Public Sub New()
        mTesto = New MaskedTextBox()
        mPulsante = New Button()
        mTesto.Mask = "00/00/0000"
        mTesto.Dock = DockStyle.Fill
        mTesto.TextMaskFormat = MaskFormat.IncludePromptAndLiterals
        mPulsante.Dock = DockStyle.Right
        mPulsante.Width = 18
        mPulsante.Text = "▾"
        mPulsante.TabStop = False
        mPulsante.FlatStyle = FlatStyle.Flat
        mPulsante.FlatAppearance.BorderSize = 0
        Me.Controls.Add(mTesto)
        Me.Controls.Add(mPulsante)
        Me.Size = New Size(100, 20)
    End Sub

    Public Property Mask() As String
        Get
            Return mTesto.Mask
        End Get
        Set(ByVal value As String)
            mTesto.Mask = value
        End Set
    End Property

    Public Property PromptChar() As Char
        Get
            Return mTesto.PromptChar
        End Get
        Set(ByVal value As Char)
            mTesto.PromptChar = value
        End Set
    End Property

    ''' <summary>The custom date format of the text, e.g. "dd/MM/yyyy".</summary>
    <DefaultValue("dd/MM/yyyy")>
    Public Property Formato() As String
        Get
            Return mFormato
        End Get
        Set(ByVal value As String)
            mFormato = value
        End Set
    End Property

    Public Property TipoDato() As eMSDT_Tipo
        Get
            Return mTipoDato
        End Get
        Set(ByVal value As eMSDT_Tipo)
            mTipoDato = value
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

    <DefaultValue(True)>
    Public Property SelezionaTestoSuFocus() As Boolean = True

    ''' <summary>When True the field is never shown, whatever Visible is set to.</summary>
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

    ''' <summary>When True the date is saved as the window closes and restored as it opens.</summary>
    <DefaultValue(False)>
    Public Property SalvaStatoControllo() As Boolean

    ''' <summary>True when no digit of the date has been written.</summary>
    <Browsable(False)>
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return Not mTesto.Text.Any(Function(c) Char.IsDigit(c))
        End Get
    End Property

    ''' <summary>The date written, when it is a whole valid date.</summary>
    Private Function LeggiData(ByRef pData As Date) As Boolean
        Dim lTesto As String = mTesto.Text.Replace(mTesto.PromptChar, " "c).Trim()
        Return Date.TryParseExact(lTesto, mFormato, mTesto.Culture, DateTimeStyles.None, pData)
    End Function

    ''' <summary>
    ''' The date as text in the culture's short date form, "" when the field is empty or the
    ''' date is not complete. Set it to a date (or its text) or to "" / Nothing to empty it.
    ''' </summary>
    Public Property Value() As Object
        Get
            Dim lData As Date
            If LeggiData(lData) Then Return lData.ToShortDateString()
            Return ""
        End Get
        Set(ByVal value As Object)
            ' Date.MinValue is the program's empty date (a field with no date reads as it).
            If value Is Nothing OrElse IsDBNull(value) OrElse (TypeOf value Is String AndAlso CStr(value).Trim() = "") OrElse
               (TypeOf value Is Date AndAlso CDate(value) = Date.MinValue) Then
                mTesto.Text = ""
            Else
                mTesto.Text = CDate(value).ToString(mFormato, mTesto.Culture)
            End If
        End Set
    End Property

    Protected Overridable Sub OnValueChanged(ByVal e As EventArgs)
        RaiseEvent ValueChanged(Me, e)
    End Sub

    Private Sub mTesto_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles mTesto.TextChanged
        Dim lValore As String = CStr(Me.Value)
        If lValore <> "" Then mUltimaDataValida = lValore
        If lValore <> mUltimoValore Then
            mUltimoValore = lValore
            OnValueChanged(EventArgs.Empty)
        End If
    End Sub

    Private Sub mTesto_Enter(ByVal sender As Object, ByVal e As EventArgs) Handles mTesto.Enter
        mColoreNormale = mTesto.BackColor
        mTesto.BackColor = mColoreFocus
        If Me.SelezionaTestoSuFocus Then mTesto.BeginInvoke(New MethodInvoker(AddressOf mTesto.SelectAll))
    End Sub

    Private Sub mTesto_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles mTesto.Leave
        mTesto.BackColor = mColoreNormale
        If Not Me.IsEmpty AndAlso CStr(Me.Value) = "" Then
            ' Not a valid date: dropped, or the last valid date for the Data kind.
            If mTipoDato = eMSDT_Tipo.DateOrEmpty Then Me.Value = "" Else Me.Value = mUltimaDataValida
        End If
    End Sub

    Private Sub mPulsante_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mPulsante.Click
        If mCalendario Is Nothing Then
            mCalendario = New MonthCalendar()
            mCalendario.MaxSelectionCount = 1
            mTendina = New ToolStripDropDown()
            mTendina.Padding = Padding.Empty
            mTendina.Items.Add(New ToolStripControlHost(mCalendario) With {.Margin = Padding.Empty, .Padding = Padding.Empty})
        End If
        Dim lData As Date
        If LeggiData(lData) Then mCalendario.SetDate(lData) Else mCalendario.SetDate(Date.Today)
        mTendina.Show(Me, New Point(0, Me.Height))
    End Sub

    Private Sub mCalendario_DateSelected(ByVal sender As Object, ByVal e As DateRangeEventArgs) Handles mCalendario.DateSelected
        Me.Value = e.Start
        mTendina.Close()
        mTesto.Focus()
    End Sub

    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        MyBase.SetVisibleCore(value AndAlso Not mNascondi)
    End Sub

    Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
        MyBase.OnEnabledChanged(e)
        mPulsante.Enabled = Me.Enabled
    End Sub

    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()
        If Me.SalvaStatoControllo AndAlso Not Me.DesignMode Then
            Dim lStato As String = LeggiStato(Me)
            If lStato IsNot Nothing Then Me.Value = lStato
        End If
    End Sub

    Protected Overrides Sub OnHandleDestroyed(ByVal e As EventArgs)
        If Me.SalvaStatoControllo AndAlso Not Me.DesignMode AndAlso Not Me.RecreatingHandle Then ScriviStato(Me, CStr(Me.Value))
        MyBase.OnHandleDestroyed(e)
    End Sub

End Class
