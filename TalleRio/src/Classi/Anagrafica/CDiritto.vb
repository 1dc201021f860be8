''' <summary>
''' Un diritto di visione (tabella Diritti): l'elemento padre (ad esempio un allegato pubblicato sul
''' sito) è visibile a un oggetto di un tipo (condominio, esercizio, anagrafica, ruolo, categoria di
''' fornitori). IdOggetto -1 vale "tutti gli oggetti del tipo", 0 "nessuno".
''' </summary>
Public Class CDiritto
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        NomeTabella = "Diritti"
        DescrizioneTabella = "Diritti di visione"
        NomeSingolo = "Diritto di visione"
        NomeSequence = "Seq" & NomeTabella

        ElencoCampi.CreaEAggiungiCampoLinker("Oggetto_Padre", PerFieldType.ftString, Nothing, "Elemento", MainDB.MaxStringLength, True, False, "", "", "")
        ElencoCampi.CreaEAggiungiCampo("Id_Padre", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Classe_Padre", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Tipo_Oggetto", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Id_Oggetto", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
    End Sub

    Public Property IdPadre As Integer
        Get
            Return getCampo("Id_Padre").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Id_Padre").AsInteger = value
        End Set
    End Property

    Public Property ClassePadre As String
        Get
            Return getCampo("Classe_Padre").AsString
        End Get
        Set(value As String)
            getCampo("Classe_Padre").AsString = value
        End Set
    End Property

    Public Property TipoOggetto As eTipoDiritto
        Get
            Return CType(getCampo("Tipo_Oggetto").AsInteger, eTipoDiritto)
        End Get
        Set(value As eTipoDiritto)
            getCampo("Tipo_Oggetto").AsInteger = CInt(value)
        End Set
    End Property

    Public Property IdOggetto As Integer
        Get
            Return getCampo("Id_Oggetto").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Id_Oggetto").AsInteger = value
        End Set
    End Property

    ''' <summary>
    ''' La classe degli oggetti di un tipo di diritto.
    ''' </summary>
    Public Shared Function GetClasseOggetto(ByVal pTipo As eTipoDiritto) As Type
        Select Case pTipo
            Case eTipoDiritto.Condomini
                Return GetType(CCondominio)
            Case eTipoDiritto.Esercizi
                Return GetType(CEsercizio)
            Case eTipoDiritto.Anagrafiche
                Return GetType(CAnagrafica)
            Case Else
                Return GetType(CCatalogo)
        End Select
    End Function

    ''' <summary>
    ''' Il tipo di diritto per un oggetto: dalla sua classe e, per le voci di catalogo, dal dominio (i
    ''' ruoli hanno il dominio "Ruoli", le altre voci sono categorie di fornitori).
    ''' </summary>
    Public Shared Function GetTipoDaOggetto(ByVal pOggetto As CPerElement) As eTipoDiritto
        If TypeOf pOggetto Is CCondominio Then Return eTipoDiritto.Condomini
        If TypeOf pOggetto Is CEsercizio Then Return eTipoDiritto.Esercizi
        If TypeOf pOggetto Is CAnagrafica Then Return eTipoDiritto.Anagrafiche
        If TypeOf pOggetto Is CCatalogo Then
            If CType(pOggetto, CCatalogo).Dominio = "Ruoli" Then Return eTipoDiritto.Ruoli
            Return eTipoDiritto.Categorie_fornitori
        End If
        Return 0
    End Function

    ''' <summary>
    ''' L'oggetto del diritto; per -1 e 0 un oggetto nuovo con quell'Id (tutti / nessuno).
    ''' </summary>
    Public Property LinkOggetto As CPerElement
        Get
            Dim vClasse As Type = GetClasseOggetto(TipoOggetto)
            Dim vOggetto As CPerElement
            If IdOggetto > 0 Then
                vOggetto = GestoreDb.CaricaOggettoDaCampoNumerico(vClasse, "Id", IdOggetto)
                If vOggetto IsNot Nothing Then Return vOggetto
            End If
            vOggetto = CType(Activator.CreateInstance(vClasse), CPerElement)
            vOggetto.SetId(IdOggetto)
            Return vOggetto
        End Get
        Set(value As CPerElement)
            If value Is Nothing Then
                IdOggetto = 0
            Else
                If TipoOggetto = 0 OrElse GetClasseOggetto(TipoOggetto) IsNot value.GetType Then TipoOggetto = GetTipoDaOggetto(value)
                IdOggetto = value.Id
            End If
        End Set
    End Property

    ''' <summary>
    ''' Imposta il diritto sull'oggetto (tipo e Id) per l'elemento padre.
    ''' </summary>
    Public Sub InizializzaDirittoDaOggetto(ByVal pOggetto As CPerElement, ByVal pPadre As CPerElement)
        TipoOggetto = GetTipoDaOggetto(pOggetto)
        IdOggetto = pOggetto.Id
        If pPadre IsNot Nothing Then
            IdPadre = pPadre.Id
            ClassePadre = pPadre.GetType.Name
            getCampo("Oggetto_Padre").AsString = pPadre.Id & "-" & pPadre.GetType.Name
        End If
    End Sub

    ''' <summary>
    ''' Scrive in Sender la descrizione del diritto: "Tutti i ..." per -1, la dicitura dei diritti nulli
    ''' per 0, altrimenti la descrizione dell'oggetto.
    ''' </summary>
    Public Sub CalcolaDiritto(ByRef Sender As Object)
        Dim vNomeTipo As String = [Enum].GetName(GetType(eTipoDiritto), TipoOggetto)
        If vNomeTipo Is Nothing Then vNomeTipo = ""
        vNomeTipo = vNomeTipo.Replace("_", " ").ToLower
        If IdOggetto = -1 Then
            Sender = "Tutti: " & vNomeTipo
        ElseIf IdOggetto = 0 Then
            Sender = FunzioniEStampeBralaTix.DESCRIZIONE_DIRITTI_NULLI
        Else
            Dim vOggetto As CPerElement = LinkOggetto
            If TypeOf vOggetto Is CCatalogo Then
                Sender = CType(vOggetto, CCatalogo).Descrizione
            Else
                Sender = vOggetto.CreaDescrizioneBreve()
            End If
        End If
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vRet As Object = ""
        CalcolaDiritto(vRet)
        Return CStr(vRet)
    End Function

End Class
