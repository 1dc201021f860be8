Imports System.ComponentModel
Imports System.Runtime.InteropServices

Namespace Global.TalleRio

    ''' <summary>
    ''' A rich text box whose paragraphs can also be justified (SelectionAlignment =
    ''' TextAlign.Justify); it takes FocusBackColor while it has the focus and DisabledBackColor
    ''' while disabled, selects its text on entering with SelezionaTestoSuFocus and can be kept
    ''' hidden (Nascondi). It is TalleRio's own control (frmtest names it TalleRio.SmartBox);
    ''' it lives in this library beside the others. Justify is set through the rich edit control
    ''' of Windows; where that is not there the paragraph is aligned left.
    ''' </summary>
    Public Class SmartBox
        Inherits RichTextBox

        Private Const EM_SETPARAFORMAT As Integer = &H447
        Private Const PFM_ALIGNMENT As Integer = &H8
        Private Const PFA_JUSTIFY As Short = 4

        <StructLayout(LayoutKind.Sequential)>
        Private Structure PARAFORMAT
            Public cbSize As Integer
            Public dwMask As Integer
            Public wNumbering As Short
            Public wReserved As Short
            Public dxStartIndent As Integer
            Public dxRightIndent As Integer
            Public dxOffset As Integer
            Public wAlignment As Short
            Public cTabCount As Short
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
            Public rgxTabs As Integer()
        End Structure

        <DllImport("user32.dll", CharSet:=CharSet.Auto)>
        Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByRef lParam As PARAFORMAT) As IntPtr
        End Function

        Private mAllineamento As TextAlign = TextAlign.Left
        Private mColoreFocus As Color = SystemColors.Window
        Private mColoreDisabilitato As Color = SystemColors.Control
        Private mColoreNormale As Color = SystemColors.Window
        Private mCambioInterno As Boolean
        Private mNascondi As Boolean

        ''' <summary>The alignment of the selected paragraphs.</summary>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
        Public Shadows Property SelectionAlignment() As TextAlign
            Get
                Return mAllineamento
            End Get
            Set(ByVal value As TextAlign)
                mAllineamento = value
                Select Case value
                    Case TextAlign.Center
                        MyBase.SelectionAlignment = HorizontalAlignment.Center
                    Case TextAlign.Right
                        MyBase.SelectionAlignment = HorizontalAlignment.Right
                    Case TextAlign.Justify
                        If Not Giustifica() Then MyBase.SelectionAlignment = HorizontalAlignment.Left
                    Case Else
                        MyBase.SelectionAlignment = HorizontalAlignment.Left
                End Select
            End Set
        End Property

        ''' <summary>Justifies the selected paragraphs; False where the Windows rich edit control is not there.</summary>
        Private Function Giustifica() As Boolean
            Try
                Dim lFormato As New PARAFORMAT
                lFormato.cbSize = Marshal.SizeOf(GetType(PARAFORMAT))
                lFormato.dwMask = PFM_ALIGNMENT
                lFormato.wAlignment = PFA_JUSTIFY
                lFormato.rgxTabs = New Integer(31) {}
                SendMessage(Me.Handle, EM_SETPARAFORMAT, IntPtr.Zero, lFormato)
                Return True
            Catch ex As DllNotFoundException
                Return False
            Catch ex As EntryPointNotFoundException
                Return False
            End Try
        End Function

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

        <DefaultValue(True)>
        Public Property SelezionaTestoSuFocus() As Boolean = True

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

        ''' <summary>The box keeps no state between runs.</summary>
        <DefaultValue(False)>
        Public Property SalvaStatoControllo() As Boolean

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
        End Sub

    End Class

End Namespace
