' Builds and caches a list of confirmed payments that were booked in a financial year other than
' the year of the accounting entry they settle, filtered by an optional date range, an
' active-years flag and a set of buildings. GetPagamenti assembles one SQL query from these
' filters and fills mPagamenti with it. It reruns the query only when nothing is cached yet or the
' caller asks for a reload. The Pagamenti property reads through that cache, while the "Cerca"
' procedure forces a reload so that newly entered filter values take effect. DoLoadDetails
' registers the "Pagamenti" detail with automatic loading switched off, so its rows come only from
' this query.
Option Explicit On

Imports TalleRio.FunzioniEStampeBralaTix

Public Class CPagamentiFuoriEsercizio
  Inherits CVirtualElement
  ''' <summary>
  ''' Buildings that restrict the query; stays Nothing until Condomini is first read or assigned.
  ''' </summary>
  Private mCondomini As CPerCollection
  ''' <summary>
  ''' Cached query result; Nothing means no query has run yet, which makes the next GetPagamenti
  ''' call load it.
  ''' </summary>
  Private mPagamenti As CPerDetails

  Public Sub New()
    With ElencoCampi
      ' The date fields carry no default, so an unset bound stays at Nothing and adds no condition
      ' in GetPagamenti.
      .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "", Nothing, "")
      .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "", Nothing, "")
      ' Defaults to True, so unless it is cleared only payments booked in active years are listed.
      .CreaEAggiungiCampo("Esercizi_Attivi", PerFieldType.ftBoolean, 0, False, True, True, Nothing, "", Nothing, "")
    End With
  End Sub

  Public Property EserciziAttivi As Boolean
    Get
      Return getCampo("Esercizi_Attivi").GetControlValueValido(True, True)
    End Get
    Set(ByVal value As Boolean)
      getCampo("Esercizi_Attivi").AsBoolean = value
    End Set
  End Property

  Public Property DataInizio As Date
    Get
      Return getCampo("Data_Inizio").GetControlValueValido(True, True)
    End Get
    Set(ByVal value As Date)
      getCampo("Data_Inizio").AsDateTime = value
    End Set
  End Property

  Public Property DataFine As Date
    Get
      Return getCampo("Data_Fine").GetControlValueValido(True, True)
    End Get
    Set(ByVal value As Date)
      getCampo("Data_Fine").AsDateTime = value
    End Set
  End Property

  Public Overrides Sub Annulla(vSender As Object)
    MainController.ChiudiForm(Me, DialogResult.Cancel)
  End Sub

  Public Overrides Sub DoChiudiMaschera(sender As Object, e As System.Windows.Forms.FormClosingEventArgs)
  End Sub

  Friend Function GetPagamenti(Optional pRicarica As Boolean = False,
                 Optional pOrdinamento As eTipoOrdinamento = eTipoOrdinamento.eTO_Condominio) As CPerDetails
    ' A reload happens when nothing is cached or the caller requests one. Otherwise the cached
    ' list is returned unchanged, and pOrdinamento has no effect in that case.
    Dim lRicarica As Boolean = Not Assigned(mPagamenti) Or pRicarica

    ' Runs on every call, before the reload test, and binds mPagamenti to the detail list of
    ' CPagamentoFuoriEsercizio registered in DoLoadDetails.
    ElencoDettagli.Carica(mPagamenti, GetType(CPagamentoFuoriEsercizio), True)
    If lRicarica Then
      ' Joins each payment to its accounting entry, the entry's year (origin) and building, the
      ' year in which the payment itself was booked, and the catalog value of the entry type.
      Dim lSql As String = "SELECT RegistrazioniContabiliPagamenti.Id as Id_Pagamento,"
      lSql &= " Condomini.Nome As Nome_Condominio,"
      lSql &= " Condomini.Codice As Codice_Condominio,"
      lSql &= " EserciziOrigine.Nome As Nome_Esercizio_Origine,"
      lSql &= " EserciziOrigine.Nome_Esteso As Nome_Lungo_Esercizio_Origine,"
      lSql &= " EserciziPagamenti.Nome As Nome_Esercizio_Pagamento,"
      lSql &= " EserciziPagamenti.Nome_Esteso As Nome_Lungo_Esercizio_Pagamento,"
      lSql &= " RegistrazioniContabiliPagamenti.Data_Valuta as Data,"
      lSql &= " RegistrazioniContabiliPagamenti.Importo,"
      lSql &= " RegistrazioniContabili.Descrizione,"
      lSql &= " Catalogo.Valore as Tipo"
      lSql &= " FROM"
      lSql &= " Condomini,"
      lSql &= " Esercizi as EserciziOrigine,"
      lSql &= " Esercizi as EserciziPagamenti,"
      lSql &= " Catalogo,"
      lSql &= " RegistrazioniContabili,"
      lSql &= " RegistrazioniContabiliPagamenti"
      lSql &= " WHERE"
      lSql &= " (Condomini.Id = EserciziOrigine.Id_Condominio)"
      ' An empty building collection adds no building condition, so every building matches. With
      ' ids 3 and 7 the clause becomes "Condomini.Id In (3, 7)".
      If Condomini.Count > 0 Then
        lSql &= " And (Condomini.Id In (" & Condomini.ListaValoriSeparati("Id", False, "", "", False, ", ") & "))"
      End If
      lSql &= " And (EserciziOrigine.Id = RegistrazioniContabili.Id_Esercizio)"
      lSql &= " And (RegistrazioniContabiliPagamenti.Id_Registrazione_Contabile = RegistrazioniContabili.Id)"
      lSql &= " And (RegistrazioniContabiliPagamenti.confermato = " & MainDB.SqlString("S") & ")"
      ' For a Date, Nothing is Date.MinValue, so an unset bound is skipped. When set, both bounds
      ' are inclusive on Data_Valuta.
      If DataInizio <> Nothing Then lSql &= " And (RegistrazioniContabiliPagamenti.Data_Valuta >=" & MainDB.SqlDate(DataInizio) & ")"
      If DataFine <> Nothing Then lSql &= " And (RegistrazioniContabiliPagamenti.Data_Valuta <=" & MainDB.SqlDate(DataFine) & ")"
      lSql &= " And (RegistrazioniContabiliPagamenti.Id_Esercizio = EserciziPagamenti.Id)"
      If EserciziAttivi Then
        lSql &= " And (EserciziPagamenti.Attivo = 'S')"
      End If
      ' This is the key rule of the list: a payment is kept only if its booking year differs from
      ' the origin year of the entry.
      lSql &= " And (EserciziPagamenti.Id <> EserciziOrigine.Id)"
      lSql &= " And (Catalogo.Id = RegistrazioniContabili.Id_Tipo)"
      lSql &= " ORDER BY"
      ' eTO_Esercizio sorts by building, then origin-year start and name, then value date.
      ' eTO_Condominio sorts by building, then value date. Any other value sorts by value date
      ' first.
      If pOrdinamento = eTipoOrdinamento.eTO_Esercizio Then
        lSql &= " Condomini.Posizione,"
        lSql &= " EserciziOrigine.Data_Inizio ,"
        lSql &= " EserciziOrigine.Nome,"
        lSql &= " RegistrazioniContabiliPagamenti.Data_Valuta"
      ElseIf pOrdinamento = eTipoOrdinamento.eTO_Condominio Then
        lSql &= " Condomini.Posizione,"
        lSql &= " RegistrazioniContabiliPagamenti.Data_Valuta"
      Else
        lSql &= " RegistrazioniContabiliPagamenti.Data_Valuta,"
        lSql &= " Condomini.Posizione"
      End If
      mPagamenti.CaricaDaQuery(lSql, False, MainDB, GetType(CPagamentoFuoriEsercizio), "Pagamenti", True)
    End If
    Return mPagamenti
  End Function

  Public Property Condomini As CPerCollection
    Get
      ' Lazy load on first read; an assigned collection is kept and never reloaded here.
      If mCondomini Is Nothing Then
        mCondomini = New CPerCollection(True, Me, MainDB)
        mCondomini.CaricaElementi(GetType(CCondominio), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
      End If
      Return mCondomini
    End Get
    Set(ByVal value As CPerCollection)
      mCondomini = value
    End Set
  End Property

  Public ReadOnly Property Pagamenti As CPerDetails
    Get
      Return GetPagamenti(False, eTipoOrdinamento.eTO_Condominio)
    End Get
  End Property

  Public Overrides Sub DoLoadDetails(vSender As Object)
    MyBase.DoLoadDetails(vSender)

    Dim lDettagliParent As CPerCollDetails = vSender
    Dim lPerJoins As New CPerListaJoins
    ' With AutoCaricamento off, the detail is not filled by the generic loader; only GetPagamenti
    ' populates it.
    lDettagliParent.AggiungiDettagli(0, 0, GetType(CPagamentoFuoriEsercizio), lPerJoins, "Pagamenti", False).AutoCaricamento = False
  End Sub

  ' The window's Cerca runs the query again with the filters written.
  Friend Overrides Sub DoLoadProcedure(Sender As Object)
    MyBase.DoLoadProcedure(Sender)
    Dim lCerca As New CPerProcedura(Me)
    lCerca.Nome = "Cerca"
    ' The returned list is discarded because the reload refreshes mPagamenti, which Pagamenti then
    ' returns.
    lCerca.EventManager.OnEvent = Sub(vSender As Object) GetPagamenti(True)
    CType(Sender, CPerProcedureList).Add(lCerca)
  End Sub


End Class
