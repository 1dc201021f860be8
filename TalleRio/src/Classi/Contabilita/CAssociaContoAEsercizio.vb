''' <summary>
''' The account a condominium pays its suppliers from: for the entries of one year
''' (LinkEsercizioRegistrazione), the account of the year the payment is booked in (LinkEsercizio).
''' </summary>
Public Class CAssociaContoAEsercizio
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Conto di pagamento"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True)
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio del pagamento", 0, True)
            .CreaEAggiungiCampoLinker("Id_Esercizio_Registrazione", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio delle spese", 0, True)
            ' The chosen account is a CPonteEsercizioConto that carries its own LinkEsercizio, and
            ' VerificaElemento compares that year with the payment year.
            .CreaEAggiungiCampoLinker("Id_Conto_da_Usare", PerFieldType.ftInteger, GetType(CPonteEsercizioConto), "Conto", 0, True)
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

    Public Property LinkEsercizioRegistrazione As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio_Registrazione"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio_Registrazione"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkContoScelto As CPonteEsercizioConto
        Get
            Return DirectCast(Me.getCampo("Id_Conto_da_Usare"), CPerLinkField).LinkedElement
        End Get
        Set(value As CPonteEsercizioConto)
            DirectCast(Me.getCampo("Id_Conto_da_Usare"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>The year of the payment; the choice of accounts follows it.</summary>
    Public Property LinkEsercizio As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
            ' This is the collection the account field offers for choosing. When the field has
            ' none, only the link changes.
            Dim lScelta As CPerCollection = CType(Me.getCampo("Id_Conto_da_Usare"), CPerField).ScegliDaCollection
            ' Setting an unset year changes only the link, and the filter of the year set before
            ' stays in place.
            If lScelta IsNot Nothing AndAlso AssignedAndSet(value) Then
                ' The old filter is removed by its name first. Setting a new year then replaces
                ' the year condition instead of adding one more for each year set.
                lScelta.ListaCondizioni.RimuoviFiltroPerNome("FiltroEsercizio")
                ' After this, only accounts whose Id_Esercizio equals the new year's Id are
                ' offered.
                lScelta.ListaCondizioni.AggiungiFiltro("", "Id_Esercizio", " = ", value.Id, "", True, " AND ", "", "FiltroEsercizio")
            End If
        End Set
    End Property

    ''' <summary>An account of the payment's year is needed.</summary>
    Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
        ' When no account is chosen, the message names the condominium if one is linked.
        If Not AssignedAndSet(Me.LinkContoScelto) Then
            MSMsgBox("Indicare il conto da cui pagare" & If(AssignedAndSet(Me.LinkCondominio), " per " & Me.LinkCondominio.Nome, ""), Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        ' When no payment year is linked, any account passes. Otherwise the account's year Id must
        ' equal the payment year's Id.
        If AssignedAndSet(Me.LinkEsercizio) AndAlso Me.LinkContoScelto.LinkEsercizio.Id <> Me.LinkEsercizio.Id Then
            MSMsgBox("Il conto scelto non appartiene all'esercizio del pagamento", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        Return MyBase.VerificaElemento(vSender)
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lTesto As String = ""
        ' The parts are joined by " - " in this order: condominium name, the year's long name, the
        ' account. Each part is added only when its link is set.
        If AssignedAndSet(Me.LinkCondominio) Then lTesto = Me.LinkCondominio.Nome
        If AssignedAndSet(Me.LinkEsercizio) Then lTesto = Txt_ConcatenaStringa(lTesto, Me.LinkEsercizio.NomeEsteso, " - ")
        If AssignedAndSet(Me.LinkContoScelto) Then lTesto = Txt_ConcatenaStringa(lTesto, Me.LinkContoScelto.CreaDescrizioneBreve(), " - ")
        Return lTesto
    End Function
End Class
