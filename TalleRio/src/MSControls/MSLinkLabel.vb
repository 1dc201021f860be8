Imports System.ComponentModel

''' <summary>
''' A link that stands for an object of the window (OggettoCollegato): a supplier, a
''' condominium, a list of stairs. With AggiornaLabel, setting the object writes its description
''' as the text (the field NomeCampoDescrittivo, or the object's own text), and DefaultTestoAttivo
''' when there is none; callers compare Text with DefaultTestoAttivo to tell whether an object is
''' set. NomeCampo is the field of the edited record the object fills, NomeProcedura the
''' procedure a click runs on it (e.g. "Modifica"), DescrizioneAttiva tells that the text is
''' the object's description, ControlloSecondario marks a link that only follows another
''' control; these are read by the window's controller.
''' </summary>
Public Class MSLinkLabel
    Inherits LinkLabel

    Private mOggetto As Object
    Private mTestoDefault As String
    Private mNascondi As Boolean

    <DefaultValue(False)>
    Public Property AggiornaLabel() As Boolean

    <DefaultValue(False)>
    Public Property ControlloSecondario() As Boolean

    <DefaultValue(CStr(Nothing))>
    Public Property NomeCampo() As String

    <DefaultValue(CStr(Nothing))>
    Public Property NomeCampoDescrittivo() As String

    <DefaultValue(CStr(Nothing))>
    Public Property NomeProcedura() As String

    ''' <summary>The text shown while no object is set.</summary>
    Public Property DefaultTestoAttivo() As String
        Get
            Return mTestoDefault
        End Get
        Set(ByVal value As String)
            mTestoDefault = value
        End Set
    End Property

    ''' <summary>True when the link shows the description of the linked object.</summary>
    <DefaultValue(True)>
    Public Property DescrizioneAttiva() As Boolean = True

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property OggettoCollegato() As Object
        Get
            Return mOggetto
        End Get
        Set(ByVal value As Object)
            mOggetto = value
            If Me.AggiornaLabel Then AggiornaTesto()
        End Set
    End Property

    ''' <summary>When True the link is never shown, whatever Visible is set to.</summary>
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

    ''' <summary>The link has no state of its own to keep between runs.</summary>
    <DefaultValue(False)>
    Public Property SalvaStatoControllo() As Boolean

    ''' <summary>Writes the description of the linked object, or DefaultTestoAttivo when there is none.</summary>
    Private Sub AggiornaTesto()
        If mOggetto Is Nothing Then
            Me.Text = If(mTestoDefault, "")
            Exit Sub
        End If
        Dim lTesto As String = Nothing
        If Not String.IsNullOrEmpty(Me.NomeCampoDescrittivo) Then
            Try
                lTesto = CStr(CallByName(mOggetto, Me.NomeCampoDescrittivo, CallType.Get))
            Catch ex As MissingMemberException
                Try
                    Dim lCampo As Object = CallByName(mOggetto, "getCampo", CallType.Method, Me.NomeCampoDescrittivo)
                    If lCampo IsNot Nothing Then lTesto = CStr(CallByName(lCampo, "AsString", CallType.Get))
                Catch ex2 As MissingMemberException
                End Try
            End Try
        End If
        Me.Text = If(lTesto, mOggetto.ToString())
    End Sub

    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        MyBase.SetVisibleCore(value AndAlso Not mNascondi)
    End Sub

End Class
