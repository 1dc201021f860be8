''' <summary>
''' Campo di collegamento: la colonna contiene l'Id di un elemento di ClasseElemento, caricato al
''' primo accesso a LinkedElement. Con ClasseElemento Nothing e tipo testo il collegamento è
''' polimorfo e la colonna contiene "Id-NomeClasse".
''' </summary>
Public Class CPerLinkField
    Inherits CPerField

    Private fClasseElemento As Type
    Private fOggettoFiltro As Object
    Private fLinkedElement As CPerElement

    Public Property NomeCollezioneGlobale As String = ""

    Public Sub New(vNome As String, vTipo As PerFieldType, vClasse As Type)
        MyBase.New(vNome, vTipo)
        fClasseElemento = vClasse
    End Sub

    Public Overrides ReadOnly Property Linker As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsLinkerTestuale As Boolean
        Get
            Return fClasseElemento Is Nothing AndAlso IsStringField
        End Get
    End Property

    Public Overrides Property ClasseElemento As Type
        Get
            Return fClasseElemento
        End Get
        Set(value As Type)
            fClasseElemento = value
            fLinkedElement = Nothing
        End Set
    End Property

    ''' <summary>I filtri (CPerListaFiltriSql) dati alla creazione del campo.</summary>
    Public Overrides Property OggettoFiltro As Object
        Get
            Return fOggettoFiltro
        End Get
        Set(value As Object)
            fOggettoFiltro = value
        End Set
    End Property

    Friend Overrides Sub ImpostaValore(value As Object, vSegnaModifica As Boolean)
        ' Un elemento (la scelta nella combo dell'editor, GetControlValueValido) vale come il suo collegamento.
        Dim vEl As CPerElement = TryCast(value, CPerElement)
        If vEl IsNot Nothing Then
            If IsLinkerTestuale Then
                MyBase.ImpostaValore(TestoCollegamento(vEl), vSegnaModifica)
            ElseIf IsStringField Then
                MyBase.ImpostaValore(CStr(vEl.Id), vSegnaModifica)
            Else
                MyBase.ImpostaValore(vEl.Id, vSegnaModifica)
            End If
            fLinkedElement = vEl
            Return
        End If
        MyBase.ImpostaValore(value, vSegnaModifica)
        If fLinkedElement IsNot Nothing AndAlso Not CorrispondeAlValore(fLinkedElement) Then fLinkedElement = Nothing
    End Sub

    Private Function CorrispondeAlValore(vEl As CPerElement) As Boolean
        If IsLinkerTestuale Then Return AsString = TestoCollegamento(vEl)
        Return vEl.Id = AsInteger
    End Function

    ''' <summary>
    ''' True se la colonna vale ancora l'Id 0 che l'elemento collegato aveva prima di essere salvato
    ''' (ScriviRiga la riallinea): il collegamento in memoria resta quello.
    ''' </summary>
    Private Function ValoreDiNonSalvato(vEl As CPerElement) As Boolean
        If IsLinkerTestuale Then Return AsString = "0-" & vEl.GetType.Name
        If IsStringField Then Return AsString = "0" OrElse AsString = ""
        Return AsInteger = 0
    End Function

    Private Shared Function TestoCollegamento(vEl As CPerElement) As String
        Return vEl.Id & "-" & vEl.GetType.Name
    End Function

    ''' <summary>True se il collegamento è vuoto: nessun elemento collegato in memoria e nessun Id nella colonna.</summary>
    Public ReadOnly Property Vuoto As Boolean
        Get
            Return fLinkedElement Is Nothing AndAlso Not IsLinkerTestuale AndAlso AsInteger = 0
        End Get
    End Property

    ''' <summary>
    ''' L'elemento collegato, caricato dall'Id alla prima lettura. Un collegamento vuoto dà un elemento nuovo e vuoto
    ''' (Id 0) della sua classe, non tenuto dal campo: i chiamanti ne leggono l'Id (AssignedAndSet, "Link.Id &lt;&gt; 0").
    ''' </summary>
    Public Overrides Property LinkedElement As Object
        Get
            If fLinkedElement IsNot Nothing Then
                If fLinkedElement.Id = 0 OrElse CorrispondeAlValore(fLinkedElement) OrElse ValoreDiNonSalvato(fLinkedElement) Then Return fLinkedElement
                fLinkedElement = Nothing
            End If
            fLinkedElement = CaricaElementoCollegato()
            ' A set of parameters (CSetDiParametri) has no row of its own: its constructor reads its values. A link to
            ' one that is not set gives a new set, kept by the field (callers read the settings right after New). So
            ' does a link to a virtual element (no table), e.g. an invoice's expense distributions (CDistribuzioneSpesa).
            If fLinkedElement Is Nothing AndAlso Not IsLinkerTestuale AndAlso AsInteger = 0 AndAlso fClasseElemento IsNot Nothing AndAlso
               (GetType(CSetDiParametri).IsAssignableFrom(fClasseElemento) OrElse GetType(CVirtualElement).IsAssignableFrom(fClasseElemento)) Then
                fLinkedElement = CGestoreDB.CreaIstanza(fClasseElemento)
            End If
            If fLinkedElement Is Nothing AndAlso Not IsLinkerTestuale AndAlso AsInteger = 0 AndAlso fClasseElemento IsNot Nothing AndAlso
               GetType(CPerElement).IsAssignableFrom(fClasseElemento) AndAlso Not fClasseElemento.IsAbstract Then
                Return CGestoreDB.CreaIstanza(fClasseElemento)
            End If
            Return fLinkedElement
        End Get
        Set(value As Object)
            Dim vEl As CPerElement = TryCast(value, CPerElement)
            fLinkedElement = vEl
            If vEl Is Nothing Then
                If IsStringField Then MyBase.ImpostaValore("", True) Else MyBase.ImpostaValore(0, True)
            ElseIf IsLinkerTestuale Then
                MyBase.ImpostaValore(TestoCollegamento(vEl), True)
            ElseIf IsStringField Then
                MyBase.ImpostaValore(CStr(vEl.Id), True)
            Else
                MyBase.ImpostaValore(vEl.Id, True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Collega in memoria l'elemento (anche non ancora salvato, Id 0) e ne riporta l'Id nella
    ''' colonna; lo stato del proprietario cambia solo con vSegnaModifica.
    ''' </summary>
    Friend Sub ImpostaCollegato(vEl As CPerElement, vSegnaModifica As Boolean)
        If vEl Is Nothing OrElse IsLinkerTestuale Then Return
        If IsStringField Then
            If AsString <> CStr(vEl.Id) Then MyBase.ImpostaValore(CStr(vEl.Id), vSegnaModifica)
        ElseIf AsInteger <> vEl.Id Then
            MyBase.ImpostaValore(vEl.Id, vSegnaModifica)
        End If
        fLinkedElement = vEl
    End Sub

    ''' <summary>
    ''' Riporta nella colonna l'Id dell'elemento collegato, che può essere stato salvato dopo
    ''' l'assegnazione.
    ''' </summary>
    Friend Sub AllineaIdCollegato()
        If fLinkedElement IsNot Nothing AndAlso fLinkedElement.Id <> 0 AndAlso Not CorrispondeAlValore(fLinkedElement) Then
            Dim vEl As CPerElement = fLinkedElement
            LinkedElement = vEl
        End If
    End Sub

    ''' <summary>Salva l'elemento nuovo (Id 0) assegnato al campo, nella transazione in corso: srOk anche se non ce n'è.</summary>
    Friend Function SalvaCollegatoNuovo(vLog As Boolean, vSender As Object) As SqlRisultato
        If fLinkedElement Is Nothing OrElse fLinkedElement.Id <> 0 OrElse IsLinkerTestuale OrElse fLinkedElement.VirtualDB OrElse TypeOf fLinkedElement Is CSetDiParametri Then Return SqlRisultato.srOk
        Return fLinkedElement.Persisti(True, vLog, True, vSender)
    End Function

    ''' <summary>L'elemento già in memoria che il campo collega (il padre di un figlio caricato): lo tiene senza cambiare il valore.</summary>
    Friend Sub ImpostaCollegatoCaricato(vEl As CPerElement)
        If vEl Is Nothing OrElse IsLinkerTestuale OrElse vEl.Id = 0 OrElse vEl.Id <> AsInteger Then Exit Sub
        If fClasseElemento IsNot Nothing AndAlso Not fClasseElemento.IsAssignableFrom(vEl.GetType) Then Exit Sub
        fLinkedElement = vEl
    End Sub

    Private Function CaricaElementoCollegato() As CPerElement
        Dim vClasse As Type = fClasseElemento
        Dim vId As Integer
        If IsLinkerTestuale Then
            Dim vTesto As String = AsString
            Dim vPos As Integer = vTesto.IndexOf("-")
            If vPos <= 0 Then Return Nothing
            vId = CInt(Val(vTesto.Substring(0, vPos)))
            vClasse = CGestoreDB.TrovaTipoElemento(vTesto.Substring(vPos + 1))
        Else
            vId = AsInteger
        End If
        If vId = 0 OrElse vClasse Is Nothing Then Return Nothing
        Dim vInCache As CPerElement = FunzioniEStampeBralaTix.MainGarbage.Trova(vClasse, vId)
        If vInCache IsNot Nothing Then Return vInCache
        Dim vDb As CGestoreDB = If(ParentElement IsNot Nothing, ParentElement.GestoreDb, FunzioniEStampeBralaTix.MainDB)
        If NomeCollezioneGlobale <> "" Then
            Dim vColl As CPerCollection = vDb.TrovaCollezioneGlobale(NomeCollezioneGlobale)
            If vColl IsNot Nothing Then
                Dim vTrovato As CPerElement = vColl.TrovaConId(vId)
                If vTrovato IsNot Nothing Then Return vTrovato
            End If
        End If
        Return vDb.CaricaOggettoDaCampoNumerico(vClasse, "id", vId)
    End Function

    Private fScelte As CPerCollection

    ''' <summary>
    ''' Le scelte possibili: la collezione impostata, o la collezione globale indicata, o la tabella
    ''' collegata con i filtri del campo. Impostarla a Nothing la fa ricostruire.
    ''' </summary>
    Public Overrides Property ScegliDaCollection As CPerCollection
        Get
            If fScelte IsNot Nothing Then Return fScelte
            Dim vDb As CGestoreDB = If(ParentElement IsNot Nothing, ParentElement.GestoreDb, FunzioniEStampeBralaTix.MainDB)
            If NomeCollezioneGlobale <> "" Then
                Dim vGlob As CPerCollection = vDb.TrovaCollezioneGlobale(NomeCollezioneGlobale)
                If vGlob IsNot Nothing Then Return vGlob
            End If
            If fClasseElemento Is Nothing Then Return Nothing
            Dim vColl As New CPerCollection(fClasseElemento, ParentElement, vDb)
            Dim vFiltri As CPerListaFiltriSql = TryCast(fOggettoFiltro, CPerListaFiltriSql)
            If vFiltri IsNot Nothing Then
                For Each vFiltro As CPerFiltro In vFiltri
                    vColl.ListaCondizioni.Add(vFiltro)
                Next
            End If
            vColl.Carica()
            fScelte = vColl
            Return vColl
        End Get
        Set(value As CPerCollection)
            fScelte = value
        End Set
    End Property

    ''' <summary>L'elemento collegato scelto nel controllo dell'editor, o quello del campo se non c'è una scelta.</summary>
    Public Overrides Function GetControlValueValido(Optional p1 As Boolean = False, Optional p2 As Boolean = False) As Object
        If TypeOf Editor Is ComboBox AndAlso TypeOf CType(Editor, ComboBox).SelectedItem Is CPerElement Then Return CType(Editor, ComboBox).SelectedItem
        Return LinkedElement
    End Function

End Class
