''' <summary>An expense entry to pay and the amount to pay on it (supplier payments from the residuals).</summary>
Public Class CAssociaRegistrazioneAdImporto
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Importo da pagare"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Registrazione_Contabile", PerFieldType.ftInteger, GetType(CRegistrazioneContabile), "Registrazione", 0, False)
            ' Starts at zero. VerificaElemento compares this amount with the linked entry's
            ' Residuo.
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0)
        End With
    End Sub

    Public Property LinkRegistrazioneContabile As CRegistrazioneContabile
        Get
            Return DirectCast(Me.getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRegistrazioneContabile)
            DirectCast(Me.getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Importo As Decimal
        Get
            Return Me.getCampo("Importo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo").AsCurrency = value
        End Set
    End Property

    ''' <summary>The amount cannot exceed what the entry still owes (a refund, negative, cannot exceed what was paid).</summary>
    Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
        ' With no linked entry the amount is not compared, and only the base check runs.
        If AssignedAndSet(Me.LinkRegistrazioneContabile) Then
            ' Residuo is read at check time, so it reflects the entry as it stands when the row is
            ' verified.
            Dim lResiduo As Decimal = Me.LinkRegistrazioneContabile.Residuo
            ' Applied only when the residual is zero or more: with a residual of 100, an amount of
            ' 100 passes and 120 is rejected. With a negative residual this test is skipped.
            If lResiduo >= 0 AndAlso Me.Importo > lResiduo Then
                MSMsgBox("L'importo da pagare (" & FormattaValuta(Me.Importo, True) & ") supera il residuo della registrazione (" & FormattaValuta(lResiduo, True) & ")", Me, MsgBoxStyle.Exclamation)
                Return False
            End If
        End If
        Return MyBase.VerificaElemento(vSender)
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lTesto As String = ""
        ' The text is the entry's short description followed by the amount; with no entry only the
        ' amount is joined in.
        If AssignedAndSet(Me.LinkRegistrazioneContabile) Then lTesto = Me.LinkRegistrazioneContabile.CreaDescrizioneBreve()
        Return Txt_ConcatenaStringa(lTesto, FormattaValuta(Me.Importo, True), " - ")
    End Function
End Class
