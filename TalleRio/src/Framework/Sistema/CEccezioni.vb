''' <summary>
''' The exceptions log (menu Eccezioni, frmMain.MenuStrumenti.vb:406): the exceptions of a kind
''' (LinkTipo) and condominium (LinkCondominio), or all of them when these are not set.
''' RichiamaModifica opens it in frmEccezioni.
''' </summary>
Public Class CEccezioni
    Inherits CVirtualElement

    Private fEccezioni As CPerCollection

    Public Sub New()
        MyBase.New()
        Me.DescrizioneTabella = "Eccezioni"
        Me.NomeSingolo = "Eccezioni"
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo", 0, True, False, 0, "TipiEccezioni")
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True)
    End Sub

    Public Property LinkTipo As CCatalogo
        Get
            Return Me.getCampo("Id_Tipo").LinkedElement
        End Get
        Set(value As CCatalogo)
            Me.getCampo("Id_Tipo").LinkedElement = value
        End Set
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return Me.getCampo("Id_Condominio").LinkedElement
        End Get
        Set(value As CCondominio)
            Me.getCampo("Id_Condominio").LinkedElement = value
        End Set
    End Property

    ''' <summary>The exceptions that match the kind and condominium set, loaded on first use.</summary>
    Public ReadOnly Property Eccezioni As CPerCollection
        Get
            If fEccezioni Is Nothing Then CaricaEccezioni()
            Return fEccezioni
        End Get
    End Property

    ''' <summary>Reads again the exceptions that match the kind and condominium set.</summary>
    Public Sub CaricaEccezioni()
        fEccezioni = New CPerCollection(GetType(CEccezione), Me, Me.GestoreDb)
        Dim vIdTipo As Integer = Me.getCampo("Id_Tipo").AsInteger
        Dim vIdCondominio As Integer = Me.getCampo("Id_Condominio").AsInteger
        If vIdTipo <> 0 Then fEccezioni.ListaCondizioni.AggiungiFiltro("", "Id_Tipo", " = ", vIdTipo)
        If vIdCondominio <> 0 Then fEccezioni.ListaCondizioni.AggiungiFiltro("", "Id_Condominio", " = ", vIdCondominio)
        fEccezioni.ListaOrdinamenti.Add("Data_Inizio DESC")
        fEccezioni.CaricaElementi(GetType(CEccezione), "Eccezioni", True, TipoCaricamentoFigli.Delegato, Me.GestoreDb)
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return "Eccezioni"
    End Function

End Class
