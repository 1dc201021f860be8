''' <summary>I dettagli di un elemento (CPerElement.ElencoDettagli), dichiarati in DoLoadDetails.</summary>
Public Class CPerCollDetails
    Implements IEnumerable(Of CPerDetails)

    Private ReadOnly fDettagli As New List(Of CPerDetails)

    Public Property ParentElement As CPerElement

    ''' <summary>Impostato, vale per tutti i dettagli dell'elenco.</summary>
    Public Property AutoCaricamento As Boolean
        Get
            Return fDettagli.Count = 0 OrElse fDettagli.Exists(Function(d) d.AutoCaricamento)
        End Get
        Set(value As Boolean)
            For Each vDett As CPerDetails In fDettagli
                vDett.AutoCaricamento = value
            Next
        End Set
    End Property

    Public Sub New(vParent As CPerElement)
        ParentElement = vParent
    End Sub

    ''' <summary>Un dettaglio visto come elenco che contiene solo lui (per le variabili CPerCollDetails che ricevono AggiungiDettagli).</summary>
    Public Shared Widening Operator CType(vDettagli As CPerDetails) As CPerCollDetails
        If vDettagli Is Nothing Then Return Nothing
        Dim vColl As New CPerCollDetails(vDettagli.ParentElement)
        vColl.fDettagli.Add(vDettagli)
        Return vColl
    End Operator

    Public ReadOnly Property Count As Integer
        Get
            Return fDettagli.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(i As Integer) As CPerDetails
        Get
            Return fDettagli(i)
        End Get
    End Property

    Public Sub Add(vDettagli As CPerDetails)
        If vDettagli Is Nothing Then Return
        If vDettagli.ParentElement Is Nothing Then vDettagli.ParentElement = ParentElement
        If ParentElement IsNot Nothing AndAlso vDettagli.GestoreDb Is FunzioniEStampeBralaTix.MainDB Then vDettagli.GestoreDb = ParentElement.GestoreDb
        fDettagli.Add(vDettagli)
    End Sub

    ''' <summary>
    ''' Dichiara il dettaglio di classe vClasse legato al padre da vJoins, col nome dato; si carica
    ''' al primo accesso (salvo AutoCaricamento = False impostato dal chiamante). Il sesto
    ''' argomento (sempre False nei chiamanti) non è l'AutoCaricamento: il suo significato non è
    ''' noto e non è usato.
    ''' </summary>
    Public Function AggiungiDettagli(Optional vMin As Integer = 0, Optional vMax As Integer = 0, Optional vClasse As Type = Nothing, Optional vJoins As CPerListaJoins = Nothing,
                                     Optional vNome As String = "", Optional p6 As Boolean = False) As CPerDetails
        Dim vDett As New CPerDetails(True, ParentElement, If(ParentElement IsNot Nothing, ParentElement.GestoreDb, Nothing))
        vDett.ClasseElementi = vClasse
        vDett.ListaJoins = vJoins
        vDett.NomeDescrittivo = vNome
        vDett.Minimo = vMin
        vDett.Massimo = vMax
        vDett.AutoCaricamento = True
        Add(vDett)
        Return vDett
    End Function

    ''' <summary>
    ''' Carica il dettaglio al primo accesso. Le proprietà dei figli chiamano Carica (col terzo
    ''' argomento True) a ogni lettura, anche subito dopo AggiungiNuovo o durante una modifica: un
    ''' dettaglio già caricato resta com'è, così i figli aggiunti o modificati in memoria non si
    ''' perdono (per rileggerlo dal database: Ricarica).
    ''' </summary>
    Private Shared Sub CaricaSeServe(vDett As CPerDetails, vForza As Boolean)
        If vDett Is Nothing Then Return
        If vDett.AutoCaricamento AndAlso Not vDett.IsCaricato Then vDett.Ricarica()
    End Sub

    ''' <summary>Mette in vDettagli il dettaglio di classe vClasse, caricato se serve.</summary>
    Public Sub Carica(ByRef vDettagli As CPerDetails, vClasse As Type, Optional vRicarica As Boolean = False)
        Dim vDett As CPerDetails = fDettagli.Find(Function(d) d.ClasseElementi Is vClasse)
        If vDett Is Nothing Then vDett = fDettagli.Find(Function(d) d.ClasseElementi IsNot Nothing AndAlso vClasse IsNot Nothing AndAlso vClasse.IsAssignableFrom(d.ClasseElementi))
        CaricaSeServe(vDett, vRicarica)
        vDettagli = vDett
    End Sub

    Public Sub CaricaDalNome(ByRef vDettagli As CPerDetails, vNome As String, Optional vRicarica As Boolean = False)
        Dim vDett As CPerDetails = TrovaDalNome(vNome)
        CaricaSeServe(vDett, vRicarica)
        vDettagli = vDett
    End Sub

    Public Function TrovaDalNome(vNome As String) As CPerDetails
        Return fDettagli.Find(Function(d) String.Equals(d.NomeDescrittivo, vNome, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function TrovaDalNomeClasse(vNomeClasse As String) As CPerDetails
        Return fDettagli.Find(Function(d) d.ClasseElementi IsNot Nothing AndAlso String.Equals(d.ClasseElementi.Name, vNomeClasse, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Scarta le modifiche non salvate: i dettagli caricati saranno riletti al prossimo accesso.</summary>
    Public Sub AnnullaModifiche()
        For Each vDett As CPerDetails In fDettagli
            If vDett.IsCaricato AndAlso vDett.CiSonoModifiche() Then
                vDett.Clear()
                vDett.SegnaDaRicaricare()
            End If
        Next
    End Sub

    Friend Sub SegnaDaRicaricare()
        For Each vDett As CPerDetails In fDettagli
            If vDett.AutoCaricamento Then vDett.SegnaDaRicaricare()
        Next
    End Sub

    Friend Function CiSonoModifiche() As Boolean
        Return fDettagli.Exists(Function(d) d.CiSonoModifiche())
    End Function

    ''' <summary>Salva i dettagli modificati nella transazione corrente.</summary>
    Friend Function Persisti(vLog As Boolean, vSender As Object) As SqlRisultato
        For Each vDett As CPerDetails In fDettagli
            If Not vDett.CiSonoModifiche() Then Continue For
            Dim vRis As SqlRisultato = vDett.PersistiElementi(vLog, vSender)
            If vRis <> SqlRisultato.srOk Then Return vRis
        Next
        Return SqlRisultato.srOk
    End Function

    Public Function GetEnumerator() As IEnumerator(Of CPerDetails) Implements IEnumerable(Of CPerDetails).GetEnumerator
        Return New List(Of CPerDetails)(fDettagli).GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

End Class
