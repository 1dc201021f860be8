''' <summary>
''' Indice di una tabella su un campo. Il nome è deterministico (tabella_campo_idx; per la chiave
''' primaria tabella_pkey), così da poterlo ritrovare nello schema del database.
''' </summary>
Public Class CPerIndice

    Public Property NomeTabella As String = ""
    Public Property NomeCampo As String = ""
    Public Property Opzione As OpzioneIndice = OpzioneIndice.None

    Public Sub New(vNomeTabella As String, vNomeCampo As String, vOpzione As OpzioneIndice)
        NomeTabella = vNomeTabella
        NomeCampo = vNomeCampo
        Opzione = vOpzione
    End Sub

    Public ReadOnly Property NomeIndice As String
        Get
            If Opzione = OpzioneIndice.ChiavePrimaria Then Return (NomeTabella & "_pkey").ToLowerInvariant
            Return (NomeTabella & "_" & NomeCampo & "_idx").ToLowerInvariant
        End Get
    End Property

    ''' <summary>Crea l'indice sul database se manca (con vRicrea lo elimina e lo ricrea). True se riuscito.</summary>
    Public Function CreateOrUPdate(p1 As Object, vRicrea As Boolean, p3 As Boolean, vGestoreDb As CGestoreDB) As Boolean
        If vGestoreDb Is Nothing Then vGestoreDb = FunzioniEStampeBralaTix.MainDB
        Try
            If Opzione = OpzioneIndice.ChiavePrimaria Then
                Dim vEsiste As String = vGestoreDb.LeggiDaSqlConParametri("SELECT count(*) FROM pg_constraint c JOIN pg_class t ON t.oid = c.conrelid " &
                    "WHERE c.contype = 'p' AND t.relname = @p0", NomeTabella.ToLowerInvariant)
                If Val(vEsiste) > 0 Then Return True
                Return vGestoreDb.EseguiSql("ALTER TABLE " & NomeTabella & " ADD PRIMARY KEY (" & NomeCampo & ")") = SqlRisultato.srOk
            End If
            If vRicrea Then vGestoreDb.EseguiSql("DROP INDEX IF EXISTS " & NomeIndice)
            Dim vUnico As String = If(Opzione = OpzioneIndice.Unico, "UNIQUE ", "")
            Return vGestoreDb.EseguiSql("CREATE " & vUnico & "INDEX IF NOT EXISTS " & NomeIndice & " ON " & NomeTabella & " (" & NomeCampo & ")") = SqlRisultato.srOk
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
