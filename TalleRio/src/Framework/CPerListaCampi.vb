''' <summary>
''' Elenco ordinato dei campi di un elemento (ElencoCampi, ElencoCampiNonPersistenti). In
''' ElencoCampi le posizioni 0-7 sono i campi di sistema; i campi dichiarati seguono dalla 8.
''' La ricerca per nome non distingue maiuscole e minuscole.
''' </summary>
Public Class CPerListaCampi
    Implements IEnumerable(Of CPerField)

    Private ReadOnly fCampi As New List(Of CPerField)
    Private ReadOnly fPerNome As New Dictionary(Of String, CPerField)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly fPersistenti As Boolean

    Public ReadOnly Property Owner As CPerElement

    Public Sub New(vOwner As CPerElement, vPersistenti As Boolean)
        Owner = vOwner
        fPersistenti = vPersistenti
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return fCampi.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(i As Integer) As CField
        Get
            Return fCampi(i)
        End Get
    End Property

    Private Function Aggiungi(vCampo As CPerField) As CPerField
        Dim vEsistente As CPerField = Nothing
        If fPerNome.TryGetValue(vCampo.FieldName, vEsistente) Then
            fCampi(fCampi.IndexOf(vEsistente)) = vCampo
        Else
            fCampi.Add(vCampo)
        End If
        fPerNome(vCampo.FieldName) = vCampo
        vCampo.ParentElement = Owner
        vCampo.Persistente = fPersistenti
        Return vCampo
    End Function

    ''' <summary>Dichiara un campo: nome, tipo, lunghezza (-1 testo senza limite), nullabile e valore predefinito.</summary>
    Public Function CreaEAggiungiCampo(vNome As String, vTipo As PerFieldType, Optional vLunghezza As Integer = 0, Optional p4 As Boolean = False,
                                       Optional vNullabile As Boolean = True, Optional vDefault As Object = Nothing, Optional p7 As Object = Nothing,
                                       Optional vDescrizione As String = "", Optional p9 As Object = Nothing, Optional p10 As String = "") As CPerField
        Dim vCampo As New CPerField(vNome, vTipo)
        vCampo.Lunghezza = vLunghezza
        vCampo.Nullabile = vNullabile
        vCampo.ValoreDefault = vDefault
        vCampo.Descrizione = vDescrizione
        vCampo.ApplicaDefault()
        Return Aggiungi(vCampo)
    End Function

    ''' <summary>
    ''' Dichiara un campo di collegamento all'elemento vClasse, con etichetta, collezione globale da
    ''' cui scegliere e filtri (CPerListaFiltriSql) delle scelte.
    ''' </summary>
    Public Function CreaEAggiungiCampoLinker(vNome As String, vTipo As PerFieldType, vClasse As Type, Optional vDescrizione As String = "",
                                             Optional vLunghezza As Integer = 0, Optional vNullabile As Boolean = False, Optional p7 As Boolean = False,
                                             Optional vDefault As Object = 0, Optional vNomeCollezioneGlobale As String = "",
                                             Optional vFiltri As Object = Nothing) As CPerLinkField
        Dim vCampo As New CPerLinkField(vNome, vTipo, vClasse)
        vCampo.Descrizione = vDescrizione
        vCampo.Lunghezza = vLunghezza
        vCampo.Nullabile = vNullabile
        vCampo.ValoreDefault = vDefault
        vCampo.NomeCollezioneGlobale = vNomeCollezioneGlobale
        vCampo.OggettoFiltro = TryCast(vFiltri, CPerListaFiltriSql)
        ' A single filter (CDistribuzioneSpesa's FiltroEsercizio) is a list of one.
        If TypeOf vFiltri Is CPerFiltro Then
            vCampo.OggettoFiltro = New CPerListaFiltriSql
            CType(vCampo.OggettoFiltro, CPerListaFiltriSql).Add(CType(vFiltri, CPerFiltro))
        End If
        vCampo.ApplicaDefault()
        Aggiungi(vCampo)
        Return vCampo
    End Function

    ''' <summary>Crea un campo calcolato (di testo finché non se ne cambia il tipo); se esiste già lo restituisce.</summary>
    Public Function CreaEAggiungiCampoNonPersistente(vNome As String) As CPerField
        Dim vEsistente As CPerField = Nothing
        If fPerNome.TryGetValue(vNome, vEsistente) Then Return vEsistente
        Dim vCampo As New CPerField(vNome, PerFieldType.ftString)
        vCampo.Lunghezza = -1
        Return Aggiungi(vCampo)
    End Function

    ''' <summary>Il campo col nome dato, o Nothing.</summary>
    Public Function getCampo(vNomeCampo As String) As CField
        Dim vCampo As CPerField = Nothing
        If vNomeCampo IsNot Nothing AndAlso fPerNome.TryGetValue(vNomeCampo.Trim, vCampo) Then Return vCampo
        If Not fPersistenti AndAlso Owner IsNot Nothing AndAlso Not Owner.CampiInizializzati Then
            Owner.AssicuraInizializzazioneCampi()
            If vNomeCampo IsNot Nothing AndAlso fPerNome.TryGetValue(vNomeCampo.Trim, vCampo) Then Return vCampo
        End If
        Return Nothing
    End Function

    Public Function Contiene(vNomeCampo As String) As Boolean
        Return fPerNome.ContainsKey(vNomeCampo)
    End Function

    ''' <summary>Verifica tutti i campi (CField.CheckDato).</summary>
    Public Function CheckDati() As Boolean
        For Each vCampo As CPerField In fCampi
            If Not vCampo.CheckDato(True, False) Then Return False
        Next
        Return True
    End Function

    Public Function GetEnumerator() As IEnumerator(Of CPerField) Implements IEnumerable(Of CPerField).GetEnumerator
        Return fCampi.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return fCampi.GetEnumerator()
    End Function

End Class
