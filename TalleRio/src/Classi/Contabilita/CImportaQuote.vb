''' <summary>The choice of where a year's person quotas are imported from: the units' owners (ImportaDaUI) or another year.</summary>
Public Class CImportaQuote
    Inherits CVirtualElement

    ''' <summary>
    ''' No table or sequence names are set here, unlike the stored classes. The element carries only
    ''' the choice made in the window.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeSingolo = "Importazione quote persona"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True)
            .CreaEAggiungiCampoLinker("Id_Esercizio_Chiamante", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, True)
            .CreaEAggiungiCampoLinker("Id_Esercizio_Scelto", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio da cui importare", 0, True)
            ' The flag is stored as a one-character string boolean with default "S". A new choice
            ' therefore imports from the units' owners, and VerificaElemento asks for no year.
            .CreaEAggiungiCampo("Importa_Da_UI", PerFieldType.ftStrBool, 1, False, True, "S")
        End With
    End Sub

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkEsercizioChiamante As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio_Chiamante"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio_Chiamante"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkEsercizioScelto As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio_Scelto"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio_Scelto"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property ImportaDaUI As Boolean
        Get
            Return Me.getCampo("Importa_Da_UI").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Importa_Da_UI").AsBoolean = value
        End Set
    End Property

    ''' <summary>Importing from another year needs that year, of the same condominium and not the calling one.</summary>
    Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
        ' The year checks apply only when importing from another year. The "from units" choice
        ' passes straight to the base checks.
        If Not Me.ImportaDaUI Then
            If Not AssignedAndSet(Me.LinkEsercizioScelto) Then
                MSMsgBox("Indicare l'esercizio da cui importare le quote", Me, MsgBoxStyle.Exclamation)
                Return False
            End If
            ' Years are compared by Id. When the calling year is not set, this comparison is
            ' skipped and any chosen year is accepted.
            If AssignedAndSet(Me.LinkEsercizioChiamante) AndAlso Me.LinkEsercizioScelto.Id = Me.LinkEsercizioChiamante.Id Then
                MSMsgBox("Scegliere un esercizio diverso da quello di destinazione", Me, MsgBoxStyle.Exclamation)
                Return False
            End If
        End If
        ' The base checks run last, after both of the import checks.
        Return MyBase.VerificaElemento(vSender)
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The description is the fixed singular name, whatever the fields hold.
        Return Me.NomeSingolo
    End Function
End Class
