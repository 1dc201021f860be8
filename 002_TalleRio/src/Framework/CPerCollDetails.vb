''' <summary>I dettagli di un elemento (CPerElement.ElencoDettagli), dichiarati in DoLoadDetails.</summary>
Public Class CPerCollDetails
    Implements IEnumerable(Of CPerDetails)

    Private ReadOnly fDettagli As New List(Of CPerDetails)

    Public Property ParentElement As CPerElement
    Public Property AutoCaricamento As Boolean = True

    Public Sub New(vParent As CPerElement)
        ParentElement = vParent
    End Sub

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

    ''' <summary>Dichiara il dettaglio di classe vClasse legato al padre da vJoins, col nome dato.</summary>
    Public Function AggiungiDettagli(Optional vMin As Integer = 0, Optional vMax As Integer = 0, Optional vClasse As Type = Nothing, Optional vJoins As CPerListaJoins = Nothing,
                                     Optional vNome As String = "", Optional vAutoCaricamento As Boolean = True) As CPerDetails
        Dim vDett As New CPerDetails(True, ParentElement, If(ParentElement IsNot Nothing, ParentElement.GestoreDb, Nothing))
        vDett.ClasseElementi = vClasse
        vDett.ListaJoins = vJoins
        vDett.NomeDescrittivo = vNome
        vDett.Minimo = vMin
        vDett.Massimo = vMax
        vDett.AutoCaricamento = vAutoCaricamento
        Add(vDett)
        Return vDett
    End Function

    Private Shared Sub CaricaSeServe(vDett As CPerDetails, vForza As Boolean)
        If vDett Is Nothing Then Return
        If vDett.AutoCaricamento AndAlso (vForza OrElse Not vDett.IsCaricato) Then vDett.Ricarica()
    End Sub

    ''' <summary>Mette in vDettagli il dettaglio di classe vClasse, caricato se serve (con p3 ricaricato).</summary>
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
