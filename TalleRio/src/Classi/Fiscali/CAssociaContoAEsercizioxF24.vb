''' <summary>
''' One row of the account choice made before the F24 forms are created: for the fiscal year of
''' the withholding registrations (EsercizioRegistrazione), the current year of the condominium
''' (Esercizio) and the bank account of that year the forms are paid from.
''' </summary>
Public Class CAssociaContoAEsercizioxF24
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Conto per il versamento delle ritenute"
        DescrizioneTabella = "Conti per il versamento delle ritenute"

        ' Two of the three links point at CEsercizio, told apart only by field name: Id_Esercizio
        ' is the current year, and Id_Esercizio_Registrazione is the year of the withholdings.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, False, False, 0, "", Nothing)
        ' The current-year field is kept in lCampoEsercizio so that the account filter below can
        ' be bound to it.
        Dim lCampoEsercizio As CPerField = ElencoCampi.CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, False, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Esercizio_Registrazione", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio delle ritenute", 0, False, False, 0, "", Nothing)

        ' The accounts offered are those of the current year of the row.
        Dim lFiltro As New CPerCollection(True, Me, MainDB)
        ' The condition on ContiEsercizi.Id_Esercizio is bound to the field lCampoEsercizio rather
        ' than to a fixed value, so it follows the year set on this row.
        lFiltro.ListaCondizioni.AggiungiFiltro("ContiEsercizi", "Id_Esercizio", "=", , , True, " AND ", , , lCampoEsercizio)
        ' Only the conditions list of lFiltro is handed to the link; the collection itself serves
        ' just to build them.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Conto_da_Usare", PerFieldType.ftInteger, GetType(CPonteEsercizioConto), "Conto corrente", 0, False, False, 0, "", lFiltro.ListaCondizioni)
    End Sub

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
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

    ''' <summary>
    ''' Starts with the condominium name, then joins the year's short description with " - "; it is
    ''' empty when neither link is set.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lRit As String = ""
        If AssignedAndSet(LinkCondominio) Then lRit = LinkCondominio.Nome
        If AssignedAndSet(LinkEsercizio) Then lRit = Txt_ConcatenaStringa(lRit, LinkEsercizio.CreaDescrizioneBreve, " - ", False)
        Return lRit
    End Function
End Class
