''' <summary>
''' Checks that the accounting data hang together across years: the lines of an entry are charged
''' to sub-accounts and quotas of the entry's own year, payments move accounts of their own year,
''' and (Filtro_UI_Tabelle) the quotas of a year are on units of the year's condominium. Each
''' problem found goes to the log as a warning.
''' </summary>
Public Class CVerificaCoerenzaDatiBilancio

    ''' <summary>Also checks the units the quotas stand on.</summary>
    Public Property Filtro_UI_Tabelle As Boolean

    ''' <summary>Only the data of this year (none: all).</summary>
    Public Property LinkEsercizio As CEsercizio

    Private Function FiltroEsercizio(ByVal pColonna As String) As String
        If AssignedAndSet(Me.LinkEsercizio) Then Return " And " & pColonna & " = " & CInt(Me.LinkEsercizio.Id)
        Return ""
    End Function

    Private Function Conta(ByVal pSql As String, ByRef pLog As List(Of CMessaggio), ByVal pTesto As String) As Boolean
        Dim lValore As String = MainDB.LeggiDaSqlConParametri(pSql)
        Dim lNumero As Integer = 0
        If IsNumeric(lValore) Then lNumero = CInt(lValore)
        If lNumero = 0 Then Return True
        If pLog Is Nothing Then pLog = New List(Of CMessaggio)
        pLog.Add(New CMessaggio(My.Resources.Lvw_Warning16, lNumero & " " & pTesto, "Verifica coerenza dati di bilancio"))
        Return False
    End Function

    ''' <summary>True when nothing incoherent is found; what is found goes to pLog.</summary>
    Public Function VerificaCoerenzaDatiBilancio(ByRef pLog As List(Of CMessaggio)) As Boolean
        Dim lOk As Boolean = True
        lOk = Conta("Select Count(*) From registrazionicontabilidettagli d, registrazionicontabili r, sottocapitoli s" &
                    " Where d.id_registrazione_contabile = r.id And d.id_sottocapitolo = s.id And s.id_esercizio <> r.id_esercizio" & FiltroEsercizio("r.id_esercizio"),
                    pLog, "dettagli di registrazione su sottocapitoli di un altro esercizio") And lOk
        lOk = Conta("Select Count(*) From registrazionicontabilidettagli d, registrazionicontabili r, quotepersona q" &
                    " Where d.id_registrazione_contabile = r.id And d.id_quota_persona = q.id And q.id_esercizio <> r.id_esercizio" & FiltroEsercizio("r.id_esercizio"),
                    pLog, "dettagli di registrazione su quote persona di un altro esercizio") And lOk
        lOk = Conta("Select Count(*) From registrazionicontabilipagamenti p, contiesercizi pe" &
                    " Where p.id_conto_esercizio = pe.id And pe.id_esercizio <> p.id_esercizio" & FiltroEsercizio("p.id_esercizio"),
                    pLog, "pagamenti su conti di un altro esercizio") And lOk
        If Me.Filtro_UI_Tabelle Then
            lOk = Conta("Select Count(*) From quotepersona q, unitaimmobiliari u, scale sc, edifici ed, esercizi e" &
                        " Where q.id_ui = u.id And u.id_scala = sc.id And sc.id_edificio = ed.id And q.id_esercizio = e.id And ed.id_condominio <> e.id_condominio" & FiltroEsercizio("q.id_esercizio"),
                        pLog, "quote persona su unità di un altro condominio") And lOk
        End If
        Return lOk
    End Function

End Class
