''' <summary>A link between a year (LinkEsercizioPadre) and another year of the same condominium it follows on from.</summary>
Public Class CEsercizioCollegato
    Inherits CPerElement

    ''' <summary>
    ''' Registers two link fields that both point to CEsercizio. Id_Esercizio_Padre backs
    ''' LinkEsercizioPadre and Id_Esercizio backs LinkEsercizio, so the same year type appears on
    ''' both sides of the link.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Esercizi collegati"
        NomeTabella = "EserciziCollegati"
        NomeSingolo = "Esercizio collegato"
        ' The sequence name is built from the table name, giving "SeqEserciziCollegati".
        NomeSequence = "Seq" & NomeTabella
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Esercizio_Padre", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio collegato", 0, False, False, 0, "", Nothing)
        End With
    End Sub

    Public Property LinkEsercizioPadre As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio_Padre"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio_Padre"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkEsercizio As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The short description comes from the linked year, not from the parent year. When no
        ' linked year is set, the description is an empty string.
        If AssignedAndSet(Me.LinkEsercizio) Then Return Me.LinkEsercizio.CreaDescrizioneBreve()
        Return ""
    End Function

    ''' <summary>A year cannot be linked to itself.</summary>
    Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
        ' The two years are compared by Id, not by reference. If either link is unset, this check
        ' is skipped and only the base verification decides.
        If AssignedAndSet(Me.LinkEsercizio) AndAlso AssignedAndSet(Me.LinkEsercizioPadre) AndAlso Me.LinkEsercizio.Id = Me.LinkEsercizioPadre.Id Then
            MSMsgBox("Un esercizio non può essere collegato a se stesso", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        Return MyBase.VerificaElemento(vSender)
    End Function
End Class
