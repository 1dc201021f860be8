''' <summary>
''' An equivalence (table Equivalenze): a text of another program (ValoreStringa, for the
''' origin RiferimentoOrigine) that stands for an object of this one (LinkOggettoPadre, of
''' class NomeClasse). The data imports use them as aliases.
''' </summary>
Public Class CEquivalenza
    Inherits CPerElement

    ''' <summary>
    ''' Id_Oggetto_Padre and Nome_Classe together point to the object the text stands for; with 0
    ''' and "" the equivalence points to nothing and LinkOggettoPadre returns Nothing.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "Equivalenze"
        Me.DescrizioneTabella = "Equivalenze"
        Me.NomeSingolo = "Equivalenza"
        ' The sequence name is built from the table name, so here it is "SeqEquivalenze"; changing
        ' NomeTabella changes it too.
        Me.NomeSequence = "Seq" & Me.NomeTabella
        Me.ElencoCampi.CreaEAggiungiCampo("Valore_Stringa", PerFieldType.ftString, -1, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Riferimento_Origine", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Nome_Classe", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Id_Oggetto_Padre", PerFieldType.ftInteger, 0, False, True, 0)
    End Sub

    Public Property ValoreStringa As String
        Get
            Return Me.getCampo("Valore_Stringa").AsString
        End Get
        Set(value As String)
            Me.getCampo("Valore_Stringa").AsString = value
        End Set
    End Property

    Public Property RiferimentoOrigine As String
        Get
            Return Me.getCampo("Riferimento_Origine").AsString
        End Get
        Set(value As String)
            Me.getCampo("Riferimento_Origine").AsString = value
        End Set
    End Property

    Public Property NomeClasse As String
        Get
            Return Me.getCampo("Nome_Classe").AsString
        End Get
        Set(value As String)
            Me.getCampo("Nome_Classe").AsString = value
        End Set
    End Property

    ''' <summary>The object the text stands for, read from its class and Id.</summary>
    Public Property LinkOggettoPadre As CPerElement
        Get
            ' Nothing is cached: every read looks the class up again and loads the object from the
            ' database through CaricaOggettoDaCampoNumerico on its id column.
            Dim vId As Integer = Me.getCampo("Id_Oggetto_Padre").AsInteger
            ' A zero Id or an empty class name stops here, before any lookup, so an equivalence
            ' without an object costs no query.
            If vId = 0 OrElse Me.NomeClasse = "" Then Return Nothing
            Dim vTipo As Type = CGestoreDB.TrovaTipoElemento(Me.NomeClasse)
            ' A class name that TrovaTipoElemento cannot resolve also gives Nothing rather than an
            ' error.
            If vTipo Is Nothing Then Return Nothing
            Return Me.GestoreDb.CaricaOggettoDaCampoNumerico(vTipo, "id", vId)
        End Get
        Set(value As CPerElement)
            If value Is Nothing Then
                Me.getCampo("Id_Oggetto_Padre").AsInteger = 0
                Me.NomeClasse = ""
            Else
                Me.getCampo("Id_Oggetto_Padre").AsInteger = value.Id
                ' The simple type name, without namespace, is stored; it is the same form
                ' CGestoreEquivalenze.GetEquivalenze filters on, so a CCondominio with Id 42 is
                ' stored as 42 and "CCondominio" and is found again from that object. An unsaved
                ' object stores Id 0, which the getter reads back as Nothing.
                Me.NomeClasse = value.GetType.Name
            End If
        End Set
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Me.ValoreStringa
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Return Txt_ConcatenaStringa(Me.ValoreStringa, Me.RiferimentoOrigine, " - ")
    End Function

End Class
