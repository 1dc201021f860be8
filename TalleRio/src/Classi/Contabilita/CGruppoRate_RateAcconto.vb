''' <summary>A group of instalments whose amounts count as advances on this group (they are deducted from it).</summary>
Public Class CGruppoRate_RateAcconto
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Rate di acconto dei gruppi di rate"
        NomeTabella = "GruppiRateRateAcconto"
        NomeSingolo = "Rate di acconto"
        ' The sequence name is derived from the table name, giving "SeqGruppiRateRateAcconto".
        NomeSequence = "Seq" & NomeTabella

        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Gruppo_Rate", PerFieldType.ftInteger, GetType(CGruppoRate), "Gruppo rate", 0, False, False, 0, "", Nothing)
            ' Both fields link to CGruppoRate: the first is the group that receives the advance,
            ' the second the group counted as the advance.
            .CreaEAggiungiCampoLinker("Id_Gruppo_Rate_Acconto", PerFieldType.ftInteger, GetType(CGruppoRate), "Gruppo rate di acconto", 0, False, False, 0, "", Nothing)
        End With
    End Sub

    Public Property LinkGruppoRate As CGruppoRate
        Get
            Return DirectCast(Me.getCampo("Id_Gruppo_Rate"), CPerLinkField).LinkedElement
        End Get
        Set(value As CGruppoRate)
            DirectCast(Me.getCampo("Id_Gruppo_Rate"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkGruppoRateAcconto As CGruppoRate
        Get
            Return DirectCast(Me.getCampo("Id_Gruppo_Rate_Acconto"), CPerLinkField).LinkedElement
        End Get
        Set(value As CGruppoRate)
            DirectCast(Me.getCampo("Id_Gruppo_Rate_Acconto"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Described through the advance group, or empty when none is set.
        If AssignedAndSet(Me.LinkGruppoRateAcconto) Then Return Me.LinkGruppoRateAcconto.CreaDescrizioneBreve()
        Return ""
    End Function

    ''' <summary>A group cannot be its own advance.</summary>
    Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
        ' Checked only when both groups are set, by comparing their Ids.
        If AssignedAndSet(Me.LinkGruppoRate) AndAlso AssignedAndSet(Me.LinkGruppoRateAcconto) AndAlso Me.LinkGruppoRate.Id = Me.LinkGruppoRateAcconto.Id Then
            ' The message is shown and False is returned without running the base checks.
            MSMsgBox("Un gruppo di rate non può essere acconto di se stesso", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        ' Once the self-reference check passes, the result depends on the base verification.
        Return MyBase.VerificaElemento(vSender)
    End Function
End Class
