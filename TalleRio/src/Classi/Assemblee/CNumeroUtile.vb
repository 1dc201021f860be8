''' <summary>Un numero utile di un condominio (giardiniere, pronto intervento, ...), per tipo.</summary>
Public Class CNumeroUtile
    Inherits CPerElement

    ''' <summary>
    ''' Public name of the catalogue that holds the number types. The Id_Tipo_NumeroUtile field uses
    ''' it, and other code can use it to reach the same catalogue.
    ''' </summary>
    Public Const NOME_CATALOGO_TIPI As String = "TipiNumeriUtili"

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "NumeriUtili"
        Me.DescrizioneTabella = "Numeri utili dei condomini"
        Me.NomeSingolo = "Numero utile"
        ' The sequence name is built from the table name, which gives "SeqNumeriUtili".
        Me.NomeSequence = "Seq" & Me.NomeTabella
        With Me.ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True)
            .CreaEAggiungiCampoLinker("Id_Tipo_NumeroUtile", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo", 0, True, False, 0, NOME_CATALOGO_TIPI)
            ' The description length follows MainDB.MaxStringLength, so it depends on the database
            ' setting and is not a fixed number like the 50 used for Numero.
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "", Nothing, "Descrizione")
            ' The phone number is stored as text of up to 50 characters, not as an integer.
            .CreaEAggiungiCampo("Numero", PerFieldType.ftString, 50, False, True, "", Nothing, "Numero")
            ' "In_Evidenza" defaults to "S". This class has no typed property for it, so it is
            ' reached only through getCampo("In_Evidenza").
            .CreaEAggiungiCampo("In_Evidenza", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "In evidenza")
        End With
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The short description joins what the number is for with the number itself, separated by
        ' " - ".
        Return Txt_ConcatenaStringa(Me.Descrizione, Me.Numero, " - ")
    End Function

    Public Property LinkCondominio As CCondominio
        Get
            ' The cast works only because Id_Condominio is created as a linker field in the
            ' constructor.
            Return DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTipo As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo_NumeroUtile"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo_NumeroUtile"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return Me.getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property Numero As String
        Get
            Return Me.getCampo("Numero").AsString
        End Get
        Set(value As String)
            Me.getCampo("Numero").AsString = value
        End Set
    End Property
End Class
