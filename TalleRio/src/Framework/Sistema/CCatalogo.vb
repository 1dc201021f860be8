''' <summary>
''' A row of the catalogue (table Catalogo): the coded lists of the program. The domains form
''' a tree: Dominio='Catalogo', Sotto_Dominio='Tipi_Dominio' declares a domain;
''' Dominio=domain, Sotto_Dominio='Tipi_Sotto_Dominio' declares a sub-domain; the values have
''' Dominio=domain, Sotto_Dominio=sub-domain. The global lists (MainDB.TrovaCollezioneGlobale)
''' are collections of these rows filtered on Dominio and Sotto_Dominio.
''' </summary>
Public Class CCatalogo
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "Catalogo"
        Me.DescrizioneTabella = "Catalogo"
        Me.NomeSingolo = "Voce di catalogo"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        Me.ElencoCampi.CreaEAggiungiCampo("Dominio", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Sotto_Dominio", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Descrizione_Breve", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Descrizione_Plurale", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Valore", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Protetto", PerFieldType.ftStrBool, 1, False, True, "N")
        Me.ElencoCampi.CreaEAggiungiCampo("Obsoleto", PerFieldType.ftStrBool, 1, False, True, "N")
        Me.ElencoCampi.CreaEAggiungiCampo("Predefinito", PerFieldType.ftStrBool, 1, False, True, "N")
    End Sub

    Public Property Dominio As String
        Get
            Return Me.getCampo("Dominio").AsString
        End Get
        Set(value As String)
            Me.getCampo("Dominio").AsString = value
        End Set
    End Property

    Public Property SottoDominio As String
        Get
            Return Me.getCampo("Sotto_Dominio").AsString
        End Get
        Set(value As String)
            Me.getCampo("Sotto_Dominio").AsString = value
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

    Public Property DescrizioneBreve As String
        Get
            Return Me.getCampo("Descrizione_Breve").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione_Breve").AsString = value
        End Set
    End Property

    Public Property DescrizionePlurale As String
        Get
            Return Me.getCampo("Descrizione_Plurale").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione_Plurale").AsString = value
        End Set
    End Property

    Public Property Valore As String
        Get
            Return Me.getCampo("Valore").AsString
        End Get
        Set(value As String)
            Me.getCampo("Valore").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' A new row made without a value is found by its code: the patches create entries with the short description only
    ''' ("RID", "CESS_CRE_FORN", "MP06"...) and later read them by Valore.
    ''' </summary>
    Public Overrides Function Persisti(vAncheFigli As Boolean, vLog As Boolean, Optional vNoTrans As Boolean = False, Optional vSender As Object = Nothing, Optional vOptimisticLock As Boolean = False, Optional vRefreshControls As Boolean = True, Optional pCaricaCache As Boolean = True) As SqlRisultato
        If Id = 0 AndAlso Valore = "" Then Valore = DescrizioneBreve
        Return MyBase.Persisti(vAncheFigli, vLog, vNoTrans, vSender, vOptimisticLock, vRefreshControls, pCaricaCache)
    End Function

    ''' <summary>The row's position in its list (the system column Posizione).</summary>
    Public Property Posizione As Integer
        Get
            Return Me.getCampo("Posizione").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Posizione").AsInteger = value
        End Set
    End Property

    ''' <summary>Sets the protection of a system row: a protected row is not offered for deletion.</summary>
    Public Property Proteggi As Boolean
        Get
            Return Me.getCampo("Protetto").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Protetto").AsBoolean = value
        End Set
    End Property

    Public ReadOnly Property Protetto As Boolean
        Get
            Return Me.getCampo("Protetto").AsBoolean
        End Get
    End Property

    Public ReadOnly Property IsObsoleto As Boolean
        Get
            Return Me.getCampo("Obsoleto").AsBoolean
        End Get
    End Property

    Public Sub SetObsoleto(pObsoleto As Boolean)
        Me.getCampo("Obsoleto").AsBoolean = pObsoleto
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If Me.DescrizioneBreve <> "" Then Return Me.DescrizioneBreve
        Return Me.Descrizione
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Return Me.Descrizione
    End Function

    Public Overrides Function ToString() As String
        Return Me.Descrizione
    End Function

End Class
