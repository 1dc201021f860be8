''' <summary>A member of the condominium council in a financial year (a person, with an optional role).</summary>
Public Class CConsigliereEsercizio
    Inherits CPerElement

    ''' <summary>
    ''' Sets the table metadata and declares the fields that the properties below read. NomeSequence
    ''' is built from NomeTabella, so it becomes "SeqConsiglieriEsercizi".
    ''' </summary>
    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Consiglieri degli esercizi"
        NomeTabella = "ConsiglieriEsercizi"
        NomeSingolo = "Consigliere"
        NomeSequence = "Seq" & NomeTabella
        With ElencoCampi
            ' The two linker fields must stay link fields. LinkEsercizio and LinkAnagrafica
            ' DirectCast them to CPerLinkField and would fail on a plain field.
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Nominativo", 0, False, False, 0, "", Nothing)
            ' The role is a free string of up to 100 characters. It is only used in the short
            ' description.
            .CreaEAggiungiCampo("Ruolo", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing, "")
        End With
    End Sub

    Public Property LinkEsercizio As CEsercizio
        Get
            ' The link field resolves the stored Id_Esercizio into the linked year.
            Return DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Ruolo As String
        Get
            Return Me.getCampo("Ruolo").AsString
        End Get
        Set(value As String)
            Me.getCampo("Ruolo").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Joins the linked person's RagioneSociale and the role with " - ". The name part is empty
    ''' when no person is linked.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lTesto As String = ""
        If AssignedAndSet(Me.LinkAnagrafica) Then lTesto = Me.LinkAnagrafica.RagioneSociale
        Return Txt_ConcatenaStringa(lTesto, Me.Ruolo, " - ")
    End Function

    Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
        ' Only the person is required. The year and the role are not checked here, and the base
        ' checks run only when a person is set.
        If Not AssignedAndSet(Me.LinkAnagrafica) Then
            MSMsgBox("Indicare il nominativo del consigliere", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        Return MyBase.VerificaElemento(vSender)
    End Function
End Class
