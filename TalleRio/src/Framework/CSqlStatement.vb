''' <summary>
''' Istruzione SQL da eseguire con CGestoreDB.ExecuteSqlNow o EseguiSql, con i nomi dei campi di
''' ultima modifica e l'evento di traccia.
''' </summary>
Public Class CSqlStatement

    Public Property NomeCampoDataOraUltimaModifica As String
    Public Property NomeCampoUserTagUltimoUtente As String
    Public Property NomeCampoIdUltimoUtente As String
    Public Property OnTraceSql As TraceSqlEvent
    Public Property PermettiForzaturaInserimentoInLogDB As Boolean
    Public Property Stmt As String = ""

    Public Sub New()
    End Sub

    Public Sub New(NomeCampoDataOraUltimaModifica As String, NomeCampoUserTagUltimoUtente As String, NomeCampoIdUltimoUtente As String,
                   vTrace As TraceSqlEvent, p5 As Boolean, p6 As Boolean, p7 As Object, p8 As Boolean, p9 As Object)
        Me.NomeCampoDataOraUltimaModifica = NomeCampoDataOraUltimaModifica
        Me.NomeCampoUserTagUltimoUtente = NomeCampoUserTagUltimoUtente
        Me.NomeCampoIdUltimoUtente = NomeCampoIdUltimoUtente
        Me.OnTraceSql = vTrace
    End Sub

    Public Sub Clear()
        Stmt = ""
    End Sub

End Class
