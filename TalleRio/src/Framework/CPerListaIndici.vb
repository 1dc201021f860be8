''' <summary>Gli indici di una tabella (CPerElement.ElencoIndici), compresa la chiave primaria.</summary>
Public Class CPerListaIndici
    Inherits List(Of CPerIndice)

    Public Property Owner As CPerElement

    Public Sub New()
    End Sub

    Public Sub New(vOwner As CPerElement)
        Owner = vOwner
    End Sub

    Public Sub Aggiungi(vIndice As CPerIndice)
        If vIndice Is Nothing Then Return
        If Owner IsNot Nothing AndAlso vIndice.NomeTabella = "" Then vIndice.NomeTabella = Owner.NomeTabella
        If Not Exists(Function(x) x.NomeIndice = vIndice.NomeIndice) Then Add(vIndice)
    End Sub

    Public Function TrovaIlPrimario() As CPerIndice
        Return Find(Function(x) x.Opzione = OpzioneIndice.ChiavePrimaria)
    End Function

    ''' <summary>
    ''' Confronta gli indici con lo schema letto dal database (GetSchema "Indexes", colonna
    ''' index_name) e crea quelli mancanti. Se lo schema è vuoto lo rilegge col nome della tabella
    ''' in minuscolo, perché PostgreSQL conserva i nomi non quotati in minuscolo.
    ''' </summary>
    Public Function ControllaECostruisci(vSchema As DataTable, p2 As Object, p3 As Object) As Boolean
        Dim vDb As CGestoreDB = If(Owner IsNot Nothing, Owner.GestoreDb, FunzioniEStampeBralaTix.MainDB)
        If (vSchema Is Nothing OrElse vSchema.Rows.Count = 0) AndAlso Owner IsNot Nothing Then
            vSchema = vDb.Connection.GetSchema("Indexes", {Nothing, Nothing, Owner.NomeTabella.ToLowerInvariant, Nothing})
        End If
        Dim vEsistenti As New List(Of String)
        If vSchema IsNot Nothing AndAlso vSchema.Columns.Contains("index_name") Then
            For Each vRiga As DataRow In vSchema.Rows
                vEsistenti.Add(CStr(vRiga("index_name")).ToLowerInvariant)
            Next
        End If
        Dim vOk As Boolean = True
        For Each vIndice As CPerIndice In Me
            If Not vEsistenti.Contains(vIndice.NomeIndice) Then
                If Not vIndice.CreateOrUPdate(Nothing, False, False, vDb) Then vOk = False
            End If
        Next
        Return vOk
    End Function

End Class
