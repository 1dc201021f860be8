''' <summary>
''' Come registrare le fatture di una utenza di un flusso: condominio, esercizio, contatore, conto, regola di ripartizione, oggetto collegato, descrizione e se chiedere il conto del pagamento.
''' </summary>
Public Class CFlussoFatture_ImpostazioniRegistrazione
    Inherits CVirtualElement

    ''' <summary>
    ''' Registers the fields that the properties below look up by name. Each linker is an integer Id
    ''' column bound to a class, which lets getCampo(...).LinkedElement hand back the linked
    ''' element. A field name changed here must also change in its property.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Contatore", PerFieldType.ftInteger, GetType(CContatore), "", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Ponte_Esercizio_Conto", PerFieldType.ftInteger, GetType(CPonteEsercizioConto), "", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Regola", PerFieldType.ftInteger, GetType(CRegolaDiRipartizione), "", 0, True)
        ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "")
        ' Stored as a one-character ftStrBool field with default "N". ChiediContoPagamento reads
        ' and writes it through AsBoolean rather than as text.
        ElencoCampi.CreaEAggiungiCampo("Chiedi_Conto_Pagamento", PerFieldType.ftStrBool, 1, False, True, "N")
    End Sub

    Public Property LinkCondominio As CCondominio
        Get
            ' The getter returns LinkedElement as it is, converted implicitly to CCondominio. The
            ' other link getters work the same way for their own types.
            Return getCampo("Id_Condominio").LinkedElement
        End Get
        Set(value As CCondominio)
            getCampo("Id_Condominio").LinkedElement = value
        End Set
    End Property

    Public Property LinkEsercizio As CEsercizio
        Get
            Return getCampo("Id_Esercizio").LinkedElement
        End Get
        Set(value As CEsercizio)
            getCampo("Id_Esercizio").LinkedElement = value
        End Set
    End Property

    Public Property LinkContatore As CContatore
        Get
            Return getCampo("Id_Contatore").LinkedElement
        End Get
        Set(value As CContatore)
            getCampo("Id_Contatore").LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' The account is reached through a CPonteEsercizioConto link, not through a conto field.
    ''' </summary>
    Public Property LinkPonteEsercizioConto As CPonteEsercizioConto
        Get
            Return getCampo("Id_Ponte_Esercizio_Conto").LinkedElement
        End Get
        Set(value As CPonteEsercizioConto)
            getCampo("Id_Ponte_Esercizio_Conto").LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' The distribution rule to apply, linked through Id_Regola like the other links.
    ''' </summary>
    Public Property LinkRegola As CRegolaDiRipartizione
        Get
            Return getCampo("Id_Regola").LinkedElement
        End Get
        Set(value As CRegolaDiRipartizione)
            getCampo("Id_Regola").LinkedElement = value
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property ChiediContoPagamento As Boolean
        Get
            Return getCampo("Chiedi_Conto_Pagamento").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Chiedi_Conto_Pagamento").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' This link has no field in ElencoCampi, unlike the five Id links. It lives only in this
    ''' member, and getCampo cannot reach it.
    ''' </summary>
    Private mOggettoCollegato As CPerElement

    ''' <summary>L'oggetto (utenza, contatore...) a cui si riferisce l'impostazione.</summary>
    Public Property LinkOggettoCollegato As CPerElement
        Get
            Return mOggettoCollegato
        End Get
        Set(value As CPerElement)
            ' Plain assignment with no check, so Nothing or any CPerElement subtype is accepted.
            mOggettoCollegato = value
        End Set
    End Property

End Class
