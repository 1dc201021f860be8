''' <summary>
''' A row of a confirmation list that ties an object (LinkOggettoCollegato: e.g. a bank movement
''' to book, or an administrator) to what the user chooses for it: condominium, year, cash
''' account, e-mail account, with texts to show and a flag.
''' </summary>
Public Class CAssociaOggettoAdOggetto
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        ' Like CAnticipi, this class sets no table name; each row still keeps its data in fields
        ' built the same way as in a stored element.
        NomeSingolo = "Associazione"
        With ElencoCampi
            ' All five links are made with the same arguments, so a row may have any mix of them
            ' set; the list that uses the row decides which ones it fills.
            .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True)
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, True)
            .CreaEAggiungiCampoLinker("Id_Cassa_Esercizio", PerFieldType.ftInteger, GetType(CPonteEsercizioConto), "Cassa", 0, True)
            .CreaEAggiungiCampoLinker("Id_Amministratore", PerFieldType.ftInteger, GetType(CAmministratore), "Amministratore", 0, True)
            .CreaEAggiungiCampoLinker("Id_Account_Email_Amministratore", PerFieldType.ftInteger, GetType(CEmail_Account), "Account e-mail", 0, True)
            ' Descrizione also serves as the row's short description. Descrizione1 and
            ' Descrizione2 are further texts for the list to show.
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Descrizione1", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampo("Descrizione2", PerFieldType.ftString, -1, False, True, "")
            ' Stored as a one-character text flag, "N" by default, and read as a Boolean through
            ' AsBoolean.
            .CreaEAggiungiCampo("Booleano1", PerFieldType.ftStrBool, 1, False, True, "N")
        End With
    End Sub

    ''' <summary>
    ''' Each Link property reads and writes the LinkedElement of its linker field, so the value
    ''' lives in the field and not in a private variable.
    ''' </summary>
    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike CAssociaContoAEsercizio.LinkEsercizio, setting the year here puts no filter on the
    ''' cash account's choice.
    ''' </summary>
    Public Property LinkEsercizio As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' The cash account is a CPonteEsercizioConto, an account tied to a year, picked from the same
    ''' kind of element as the account in CAssociaContoAEsercizio.
    ''' </summary>
    Public Property LinkCassaEsercizio As CPonteEsercizioConto
        Get
            Return DirectCast(Me.getCampo("Id_Cassa_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CPonteEsercizioConto)
            DirectCast(Me.getCampo("Id_Cassa_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkAmministratore As CAmministratore
        Get
            Return DirectCast(Me.getCampo("Id_Amministratore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAmministratore)
            DirectCast(Me.getCampo("Id_Amministratore"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkAccountEmailAmministratore As CEmail_Account
        Get
            Return DirectCast(Me.getCampo("Id_Account_Email_Amministratore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEmail_Account)
            DirectCast(Me.getCampo("Id_Account_Email_Amministratore"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' The text properties go through AsString of their fields, so their values are kept together
    ''' with the links.
    ''' </summary>
    Public Property Descrizione As String
        Get
            Return Me.getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property Descrizione1 As String
        Get
            Return Me.getCampo("Descrizione1").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione1").AsString = value
        End Set
    End Property

    Public Property Descrizione2 As String
        Get
            Return Me.getCampo("Descrizione2").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione2").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' This class never reads the flag; its meaning comes from the list that fills it.
    ''' </summary>
    Public Property Booleano1 As Boolean
        Get
            Return Me.getCampo("Booleano1").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Booleano1").AsBoolean = value
        End Set
    End Property

    ''' <summary>In memory: the object the row is about.</summary>
    Public Property LinkOggettoCollegato As Object

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Only Descrizione is returned and none of the links are used, so a row whose Descrizione
        ' was never filled shows an empty text.
        Return Me.Descrizione
    End Function
End Class
