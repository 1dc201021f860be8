Imports System.ComponentModel

''' <summary>
''' An option button that can be kept hidden (Nascondi) and that, with SalvaStatoControllo, comes back chosen or not as the user left it the last time its window closed.
''' </summary>
Public Class MsRadioButton
    Inherits RadioButton

    Private mNascondi As Boolean

    ''' <summary>When True the control is never shown, whatever Visible is set to.</summary>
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

    ''' <summary>When True the Checked state is saved as the window closes and restored as it opens.</summary>
    <DefaultValue(False)>
    Public Property SalvaStatoControllo() As Boolean

    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        MyBase.SetVisibleCore(value AndAlso Not mNascondi)
    End Sub

    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()
        If Me.SalvaStatoControllo AndAlso Not Me.DesignMode Then
            Dim lStato As String = LeggiStato(Me)
            If lStato IsNot Nothing Then Me.Checked = (lStato = "True")
        End If
    End Sub

    Protected Overrides Sub OnHandleDestroyed(ByVal e As EventArgs)
        If Me.SalvaStatoControllo AndAlso Not Me.DesignMode AndAlso Not Me.RecreatingHandle Then ScriviStato(Me, Me.Checked.ToString())
        MyBase.OnHandleDestroyed(e)
    End Sub

End Class
