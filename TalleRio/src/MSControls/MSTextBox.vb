Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' A text box for one kind of datum (TipoDato). Numbers accept only digits, the decimal
''' separator when NumeroDecimali is above 0 and a leading minus when AccettaNumeriNegativi is
''' True; on leaving they are written with NumeroDecimali decimals and, with SimboloMigliaia,
''' the thousands separator (1234,5 becomes 1.234,50 in Italian). A compact string loses its
''' surplus spaces. While it has the focus the box takes FocusBackColor, while disabled
''' DisabledBackColor; SelezionaTestoSuFocus selects the whole text on entering.
''' </summary>
Public Class MSTextBox
    Inherits TextBox

    ''' <summary>
    ''' The kind of datum. Several names stand for the same kind: the text kinds (Text,
    ''' CampoTesto, MSSTR, MSTB_Stringa), the whole numbers (NumeroIntero, TBNumeroIntero), the
    ''' numbers with decimals (Numero_Double, TBNumero, MSDBL, CampoNumerico), amounts of money
    ''' (eMSTB_Currency) and the compact string (eTxt_Stringa_Compatta).
    ''' </summary>
    Public Enum eMSTestBox_Tipo
        Text = 0
        NumeroIntero = 1
        Numero_Double = 2
        eMSTB_Currency = 3
        eTxt_Stringa_Compatta = 4
        CampoTesto = Text
        MSSTR = Text
        MSTB_Stringa = Text
        TBNumeroIntero = NumeroIntero
        TBNumero = Numero_Double
        MSDBL = Numero_Double
        CampoNumerico = Numero_Double
    End Enum

    Private mTipoDato As eMSTestBox_Tipo = eMSTestBox_Tipo.Text
    Private mNumeroDecimali As Integer = 2
    Private mNegativi As Boolean = True
    Private mMigliaia As Boolean
    Private mColoreFocus As Color = SystemColors.Window
    Private mColoreDisabilitato As Color = SystemColors.Control
    Private mColoreNormale As Color = SystemColors.Window
    Private mCambioInterno As Boolean
    Private mNascondi As Boolean

    Public Property TipoDato() As eMSTestBox_Tipo
        Get
            Return mTipoDato
        End Get
        Set(ByVal value As eMSTestBox_Tipo)
            mTipoDato = value
        End Set
    End Property

    ''' <summary>The decimals written for a number; a whole number has none.</summary>
    <DefaultValue(2)>
    Public Property NumeroDecimali() As Integer
        Get
            If mTipoDato = eMSTestBox_Tipo.NumeroIntero Then Return 0
            Return mNumeroDecimali
        End Get
        Set(ByVal value As Integer)
            mNumeroDecimali = Math.Max(0, value)
        End Set
    End Property

    <DefaultValue(True)>
    Public Property AccettaNumeriNegativi() As Boolean
        Get
            Return mNegativi
        End Get
        Set(ByVal value As Boolean)
            mNegativi = value
        End Set
    End Property

    <DefaultValue(False)>
    Public Property SimboloMigliaia() As Boolean
        Get
            Return mMigliaia
        End Get
        Set(ByVal value As Boolean)
            mMigliaia = value
        End Set
    End Property

    <DefaultValue(True)>
    Public Property SelezionaTestoSuFocus() As Boolean = True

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

    ''' <summary>When True the box is never shown, whatever Visible is set to.</summary>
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

    ''' <summary>When True the text is saved as the window closes and restored as it opens.</summary>
    <DefaultValue(False)>
    Public Property SalvaStatoControllo() As Boolean

    Private Function EUnNumero() As Boolean
        Return mTipoDato = eMSTestBox_Tipo.NumeroIntero OrElse mTipoDato = eMSTestBox_Tipo.Numero_Double OrElse mTipoDato = eMSTestBox_Tipo.eMSTB_Currency
    End Function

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
        If Not Me.ReadOnly Then ImpostaColore(mColoreFocus)
        If Me.SelezionaTestoSuFocus Then Me.BeginInvoke(New MethodInvoker(AddressOf Me.SelectAll))
    End Sub

    Protected Overrides Sub OnLeave(ByVal e As EventArgs)
        MyBase.OnLeave(e)
        ImpostaColore(If(Me.Enabled, mColoreNormale, mColoreDisabilitato))
        If Not Me.ReadOnly Then NormalizzaTesto()
    End Sub

    ''' <summary>Writes the text in the form of its kind: numbers formatted, compact strings trimmed.</summary>
    Private Sub NormalizzaTesto()
        If EUnNumero() Then
            Dim lTesto As String = Me.Text.Trim()
            If lTesto = "" Then Exit Sub
            Dim lValore As Decimal
            If Decimal.TryParse(lTesto, NumberStyles.Number, CultureInfo.CurrentCulture, lValore) Then
                If Not mNegativi Then lValore = Math.Abs(lValore)
                lValore = Math.Round(lValore, Me.NumeroDecimali, MidpointRounding.AwayFromZero)
                Me.Text = lValore.ToString(If(mMigliaia, "N", "F") & Me.NumeroDecimali, CultureInfo.CurrentCulture)
            End If
        ElseIf mTipoDato = eMSTestBox_Tipo.eTxt_Stringa_Compatta Then
            Me.Text = String.Join(" ", Me.Text.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries))
        End If
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        If e.Handled OrElse Not EUnNumero() OrElse Char.IsControl(e.KeyChar) Then Exit Sub
        Dim lFormato As NumberFormatInfo = CultureInfo.CurrentCulture.NumberFormat
        Dim lCarattere As String = e.KeyChar.ToString()
        If Char.IsDigit(e.KeyChar) Then Exit Sub
        If Me.NumeroDecimali > 0 AndAlso (lCarattere = lFormato.NumberDecimalSeparator OrElse e.KeyChar = "."c OrElse e.KeyChar = ","c) Then
            ' Either separator key writes the decimal separator, once.
            e.Handled = True
            If Not Me.Text.Remove(Me.SelectionStart, Me.SelectionLength).Contains(lFormato.NumberDecimalSeparator) Then
                Me.SelectedText = lFormato.NumberDecimalSeparator
            End If
            Exit Sub
        End If
        If mNegativi AndAlso lCarattere = lFormato.NegativeSign AndAlso Me.SelectionStart = 0 AndAlso Not Me.Text.Remove(0, Me.SelectionLength).StartsWith(lFormato.NegativeSign) Then Exit Sub
        e.Handled = True
    End Sub

    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()
        If Me.SalvaStatoControllo AndAlso Not Me.DesignMode Then
            Dim lStato As String = LeggiStato(Me)
            If lStato IsNot Nothing Then Me.Text = lStato
        End If
        If Not Me.Enabled Then ImpostaColore(mColoreDisabilitato)
    End Sub

    Protected Overrides Sub OnHandleDestroyed(ByVal e As EventArgs)
        If Me.SalvaStatoControllo AndAlso Not Me.DesignMode AndAlso Not Me.RecreatingHandle Then ScriviStato(Me, Me.Text)
        MyBase.OnHandleDestroyed(e)
    End Sub

End Class
