''' <summary>
''' I figli di un elemento di una classe (un dettaglio): si caricano con i legami (ListaJoins: campo
''' del figlio = campo del padre) più i filtri, al primo accesso se AutoCaricamento. I nuovi figli
''' ricevono i valori dei legami; si salvano col padre (Persisti con vAncheFigli).
''' </summary>
Public Class CPerDetails
    Inherits CPerDetail

    Private fCaricato As Boolean

    Public Property ParentElement As CPerElement
    Public Property ListaJoins As CPerListaJoins
    Public Property AutoOrdinamentoIniziale As Boolean
    Public Property IgnoraInPassaggioConsegne As Boolean
    Public Property NonEliminare As Boolean
    ''' <summary>Numero minimo e massimo di figli (0 = nessun limite).</summary>
    Public Property Minimo As Integer
    Public Property Massimo As Integer

    Public Sub New()
    End Sub

    Public Sub New(vOwnsObjects As Boolean, vCallerNuovaIstanza As Object, vGestore As CGestoreDB)
        MyBase.New(vOwnsObjects, vCallerNuovaIstanza, vGestore)
        If TypeOf vCallerNuovaIstanza Is CPerElement Then ParentElement = CType(vCallerNuovaIstanza, CPerElement)
    End Sub

    Friend ReadOnly Property IsCaricato As Boolean
        Get
            Return fCaricato
        End Get
    End Property

    Friend Sub SegnaDaRicaricare()
        fCaricato = False
    End Sub

    Protected Overrides Function DeveAutoCaricarsi() As Boolean
        ' Il padre senza tabella (una maschera di filtri) non ha Id: i legami sono i suoi campi.
        Return AutoCaricamento AndAlso Not fCaricato AndAlso ParentElement IsNot Nothing AndAlso (ParentElement.Id <> 0 OrElse ParentElement.VirtualDB) AndAlso ClasseElementi IsNot Nothing
    End Function

    Protected Overrides Sub PrimaDiAggiungere()
        AssicuraCaricamento()
    End Sub

    Protected Overrides Sub DopoCaricamento()
        fCaricato = True
        ' Un figlio legato all'Id del padre trova nel collegamento il padre stesso, non una sua copia letta di nuovo
        ' (le quote di un esercizio leggono il riparto calcolato su quell'esercizio).
        If ParentElement Is Nothing OrElse ListaJoins Is Nothing Then Exit Sub
        For Each vJoin As CPerJoin In ListaJoins
            If vJoin.CampoPadre Is Nothing OrElse Not String.Equals(vJoin.CampoPadre.FieldName, "Id", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim vPadre As CPerElement = If(vJoin.CampoPadre.ParentElement, ParentElement)
            For Each vFiglio As CPerElement In Me
                Dim vLink As CPerLinkField = TryCast(vFiglio.getCampo(vJoin.CampoFiglio), CPerLinkField)
                If vLink IsNot Nothing Then vLink.ImpostaCollegatoCaricato(vPadre)
            Next
        Next
    End Sub

    Protected Overrides Function CondizioniAggiuntive(vTabella As String) As String
        If ListaJoins Is Nothing OrElse ListaJoins.Count = 0 Then Return ""
        Dim vParti As New List(Of String)
        Dim vCampione As CPerElement = If(ClasseElementi IsNot Nothing, CGestoreDB.CreaIstanza(ClasseElementi), Nothing)
        For Each vJoin As CPerJoin In ListaJoins
            Dim vCampo As CField = vJoin.CampoPadre
            Dim vCampoFiglio As CField = If(vCampione IsNot Nothing, vCampione.getCampo(vJoin.CampoFiglio), Nothing)
            Dim v As Object = ValoreLegame(vJoin, vCampoFiglio)
            Dim vValore As String
            If (vCampo IsNot Nothing AndAlso vCampo.IsStringField) OrElse (TypeOf vCampoFiglio Is CPerLinkField AndAlso CType(vCampoFiglio, CPerLinkField).IsLinkerTestuale) Then
                vValore = GestoreDb.SqlString(v)
            Else
                vValore = CGestoreDB.NumeroSql(v)
            End If
            vParti.Add("(" & vTabella & "." & vJoin.CampoFiglio & " = " & vValore & ")")
        Next
        Return String.Join(" AND ", vParti)
    End Function

    ''' <summary>
    ''' Il valore del legame per il campo del figlio: l'Id del padre, o "Id-NomeClasse" del padre se il campo del figlio
    ''' è un collegamento testuale (gli indirizzi e i recapiti di una scheda).
    ''' </summary>
    Private Function ValoreLegame(vJoin As CPerJoin, vCampoFiglio As CField) As Object
        Dim vLink As CPerLinkField = TryCast(vCampoFiglio, CPerLinkField)
        If vLink IsNot Nothing AndAlso vLink.IsLinkerTestuale AndAlso vJoin.CampoPadre IsNot Nothing AndAlso String.Equals(vJoin.CampoPadre.FieldName, "Id", StringComparison.OrdinalIgnoreCase) Then
            Dim vPadre As CPerElement = If(vJoin.CampoPadre.ParentElement, ParentElement)
            If vPadre IsNot Nothing Then Return CStr(vJoin.ValorePadre) & "-" & vPadre.GetType.Name
        End If
        Return vJoin.ValorePadre
    End Function

    Private Sub ImpostaLegami(vEl As CPerElement, vSegnaModifica As Boolean)
        If ListaJoins Is Nothing Then Return
        For Each vJoin As CPerJoin In ListaJoins
            Dim vCampo As CField = vEl.getCampo(vJoin.CampoFiglio)
            If vCampo Is Nothing Then Continue For
            Dim v As Object = CGestoreDB.ValoreDaDb(vCampo, ValoreLegame(vJoin, vCampo))
            If Not Object.Equals(vCampo.ValoreMemorizzato, v) Then vCampo.ImpostaValore(v, vSegnaModifica)
            ' Un figlio che accanto all'Id_Oggetto scrive la classe del proprietario (un allegato: Classe_Elemento) prende quella del padre.
            Dim vClasse As CField = vEl.getCampo("Classe_Elemento")
            Dim vProprietario As CPerElement = If(vJoin.CampoPadre?.ParentElement, ParentElement)
            If vClasse IsNot Nothing AndAlso vProprietario IsNot Nothing AndAlso String.Equals(vJoin.CampoFiglio, "Id_Oggetto", StringComparison.OrdinalIgnoreCase) AndAlso
               vClasse.AsString <> vProprietario.GetType.Name Then vClasse.ImpostaValore(vProprietario.GetType.Name, vSegnaModifica)
            ' Legato per Id: il figlio punta anche in memoria al padre (che può non essere ancora salvato).
            Dim vLink As CPerLinkField = TryCast(vCampo, CPerLinkField)
            If vLink Is Nothing OrElse vJoin.CampoPadre Is Nothing OrElse Not String.Equals(vJoin.CampoPadre.FieldName, "Id", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim vPadre As CPerElement = If(vJoin.CampoPadre.ParentElement, ParentElement)
            If vPadre Is Nothing Then Continue For
            If vLink.ClasseElemento IsNot Nothing AndAlso Not vLink.ClasseElemento.IsAssignableFrom(vPadre.GetType) Then Continue For
            vLink.ImpostaCollegato(vPadre, vSegnaModifica)
        Next
    End Sub

    Protected Overrides Sub ElementoAggiunto(vElemento As CPerElement, vNuovo As Boolean)
        ImpostaLegami(vElemento, False)
        fCaricato = True
        If ParentElement IsNot Nothing Then ParentElement.SegnaDettagliModificati()
    End Sub

    Protected Overrides Sub ElementoInvalidato(vEl As CPerElement)
        If ParentElement IsNot Nothing Then ParentElement.SegnaDettagliModificati()
    End Sub

    Protected Overrides Sub PreparaPersistenzaElemento(vEl As CPerElement)
        ImpostaLegami(vEl, True)
    End Sub

    ''' <summary>
    ''' Rilegge i figli dal database: nessuno se il padre non è ancora salvato e il legame ne legge un valore vuoto (il suo Id);
    ''' un legame su un altro campo già impostato (i conti del condominio di un esercizio nuovo, per Id_Condominio) li legge.
    ''' </summary>
    Public Overrides Sub Ricarica(Optional vSender As Object = Nothing, Optional p2 As Boolean = False)
        If ParentElement IsNot Nothing AndAlso ParentElement.Id = 0 AndAlso Not ParentElement.VirtualDB AndAlso ListaJoins IsNot Nothing AndAlso ListaJoins.Count > 0 AndAlso
           ListaJoins.Cast(Of CPerJoin).Any(Function(j) Convert.ToString(j.ValorePadre) = "" OrElse Convert.ToString(j.ValorePadre) = "0") Then
            fElementi.Clear()
            fCaricato = True
            Return
        End If
        MyBase.Ricarica(vSender, p2)
    End Sub

    ''' <summary>True se ci sono figli nuovi, modificati o invalidati.</summary>
    Friend Function CiSonoModifiche() As Boolean
        For Each vEl As CPerElement In fElementi
            If Not vEl.Valido OrElse vEl.ForzaPersistenza OrElse Not (vEl.State = PerState.psNoModificato OrElse vEl.State = PerState.psPersistente OrElse vEl.State = PerState.psCancellato) Then Return True
            If LegamiDaAggiornare(vEl) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' True se un campo di legame del figlio non vale più quanto il padre: un figlio salvato dal suo
    ''' editor quando il padre era ancora nuovo (Id 0) va riscritto col padre.
    ''' </summary>
    Private Function LegamiDaAggiornare(vEl As CPerElement) As Boolean
        If ListaJoins Is Nothing OrElse Not vEl.Valido Then Return False
        For Each vJoin As CPerJoin In ListaJoins
            If vJoin.CampoPadre Is Nothing Then Continue For
            Dim vCampo As CField = vEl.getCampo(vJoin.CampoFiglio)
            If vCampo IsNot Nothing AndAlso Not Object.Equals(vCampo.ValoreMemorizzato, CGestoreDB.ValoreDaDb(vCampo, ValoreLegame(vJoin, vCampo))) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Il figlio predefinito (campo Predefinito), o il primo.</summary>
    Public Function Predefinito() As CPerElement
        For Each vEl As CPerElement In Me
            If vEl.GetPredefinito() Then Return vEl
        Next
        Return If(Count > 0, Item(0), Nothing)
    End Function

    ''' <summary>Aggiunge copie (nuove) dei figli di vDa.</summary>
    Public Sub ClonaElementi(vDa As CPerDetails)
        If vDa Is Nothing Then Return
        Dim vJoin As String = ""
        If vDa.ListaJoins IsNot Nothing AndAlso vDa.ListaJoins.Count > 0 Then vJoin = vDa.ListaJoins(0).CampoFiglio
        For Each vEl As CPerElement In vDa
            If Not vEl.Valido Then Continue For
            Dim vCopia As CPerElement = CGestoreDB.CreaIstanza(vEl.GetType)
            vEl.Clona(False, vCopia, vJoin, True)
            AggiungiNuovo(vCopia)
        Next
    End Sub

    ''' <summary>Il pulsante "aggiungi" dell'editor: la base aggiunge un nuovo figlio.</summary>
    Public Overridable Sub AggiungiCalcolato(vSender As Object)
        AggiungiNuovo()
    End Sub

End Class
