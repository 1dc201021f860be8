' Builds SQL text and in-memory collections for overdue-balance reports and for setting up print
' options, and opens pick lists for choosing records. CreaSQL_Morosi joins three UNION ALL
' branches (recorded payments, scheduled instalments and charged expenses). It sums them per
' person and fiscal year, and optionally per unit and role, then keeps rows whose outstanding
' balance reaches a threshold. Rate_CreaCollProspetto walks a rate group's persons, shares and
' instalments and folds the amounts into CRipartizione entries. Stampa_InizializzaOpzioni loads or
' creates a COpzioniStampa by report name and fills in common parameters; the older variant
' resolves ids to objects and delegates to it. The Seleziona functions build a filtered
' CPerCollection, show it through MainController.CreaForm and return what was chosen.
Imports System.Collections.Generic
Imports System.Drawing.Printing
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports GeCoWebScraping.AbbonamentiJobs
Imports GeCoWebScraping.BankJobs
Imports GeCoWebScraping.CondominiumJobs
Imports GeCoWebScraping.DocumentJobs
Imports GeCoWebScraping.ImportJobs
Imports GeCoWebScraping.IncassiJobs
Imports GeCoWebScraping.MailJobs

Partial Public Module FunzioniEStampeBralaTix
    ''' <summary>
    ''' Start and end markers handed to every print options object as the p_SmailpostStart and
    ''' p_SmailpostEnd report parameters.
    ''' </summary>
    Public Const SM_TAG_START_DOC As String = "<SP_StartDoc>"
    Public Const SM_TAG_END_DOC As String = "<SP_EndDoc>"

#Region "modifica GmmsStampeAnaci"

    ''' <summary>
    ''' Returns SQL listing person/year rows with an outstanding balance at or above pSaldoMinimo.
    ''' An empty year list, a Date.MinValue bound or a Nothing person each drops the matching filter
    ''' from all three branches. pRaggruppaUI False adds the unit to the grouping. Role separation
    ''' adds role columns and grouping.
    ''' </summary>
    Public Function CreaSQL_Morosi(ByVal pAnagrafica As CAnagrafica,
                                   ByVal pListaIdEsercizi As CPerCollection,
                                   ByVal pDataI As Date, ByVal pDataF As Date,
                                   ByVal pSaldoMinimo As Double,
                                   Optional pOrdinaPer As eCR_TipoRaggruppamento = eCR_TipoRaggruppamento.eCRTR_Condominio,
                                   Optional pRuolo As CCatalogo = Nothing,
                                   Optional pSeparaRuoli As Boolean = False,
                                   Optional pRaggruppaUI As Boolean = True) As String
        Dim sqlSelect As String = ""
        Dim strEsercizi As String = ""
        ' Passing a specific role forces role separation, because the role filter needs the
        ' QuotePersona and CatalogoRuoli joins that are only added when roles are separated.
        Dim SeparaRuoli As Boolean = If(Assigned(pRuolo), True, pSeparaRuoli)

        '***********************************************************************
        '* Nome Funzione: CreaSQL_Morosi
        '* 
        '* Creata il: 08/12/2006
        '* Utilizzata: Rep_morosi_rate.rpt
        '***********************************************************************

        If pListaIdEsercizi.Count > 0 Then
            ' Produces a comma-separated id list, for example "3, 7", which later becomes "IN (3,
            ' 7)" in each branch.
            strEsercizi = pListaIdEsercizi.ListaValoriSeparati("Id_Oggetto", False, "", "", False, ", ")
        End If

        'seleziona tutti i morosi che rispondono ai parametri assegnati
        sqlSelect = "SELECT Morosi.* FROM "
        sqlSelect &= " Anagrafica,"
        sqlSelect &= " Condomini,"
        sqlSelect &= " Esercizi,"
        sqlSelect &= " (SELECT Operazioni.Id_Anagrafica,"
        sqlSelect &= " Operazioni.Id_Esercizio,"
        ' Identificativo joins the key parts with underscores in a fixed order: person, year, then
        ' role, then unit. For example, person 12, year 5, role 2 and unit 40 give "12_5_2_40"
        ' when roles are separated and units are not grouped.
        sqlSelect &= " Operazioni.Id_Anagrafica " & MainDB.SqlConcat() & "'_'" & MainDB.SqlConcat() & " Operazioni.Id_Esercizio"
        If SeparaRuoli Then
            sqlSelect &= " " & MainDB.SqlConcat() & "'_'" & MainDB.SqlConcat() & " Operazioni.Id_Tipo_Ruolo"
        End If
        If Not pRaggruppaUI Then
            sqlSelect &= " " & MainDB.SqlConcat() & "'_'" & MainDB.SqlConcat() & " Operazioni.Id_UI"
        End If
        sqlSelect &= " as Identificativo,"
        If Not pRaggruppaUI Then
            sqlSelect &= " Operazioni.Id_UI,"
        End If
        ' The outer sums collapse the three branches, where each row fills exactly one of the
        ' three amount columns and sets the others to 0.
        sqlSelect &= " Sum(Operazioni.Rate_Da_Versare) as Rate_Da_Versare,"
        sqlSelect &= " Sum(Operazioni.Importo_Versato) as Importo_Versato,"
        sqlSelect &= " Sum(Operazioni.Spese_Da_Versare) as Spese_Da_Versare"

        ' Ruolo and Id_Tipo_Ruolo are selected here only when they are also in the GROUP BY. The
        ' inner branches always emit them, as '' and 0 when roles are not separated, so the three
        ' UNION ALL branches keep the same column count and order.
        If SeparaRuoli Then
            sqlSelect &= ", Ruolo"
            sqlSelect &= ", Id_Tipo_Ruolo"
        End If

        sqlSelect &= " FROM "
        ' cerco le rate emesse per il comodo proprietario (anche dall'importazione movimenti)
        sqlSelect &= " ((SELECT RegistrazioniContabili.Id_Anagrafica, "
        sqlSelect &= " RegistrazioniContabili.Id_Esercizio,"
        sqlSelect &= " 0 as Rate_Da_Versare,"
        sqlSelect &= " RegistrazioniContabiliDettagli.Importo as Importo_Versato,"
        sqlSelect &= " 0 as Spese_Da_Versare"
        ' Every branch places Id_UI before Ruolo and Id_Tipo_Ruolo, so that the UNION ALL columns
        ' line up by position.
        If Not pRaggruppaUI Then
            sqlSelect &= ", QuotePersona.Id_UI"
        End If
        If SeparaRuoli Then
            sqlSelect &= ", CatalogoRuoli.Descrizione_Breve as Ruolo"
            sqlSelect &= ", CatalogoRuoli.Id as Id_Tipo_Ruolo"
        Else
            sqlSelect &= ", '' as Ruolo"
            sqlSelect &= ", 0 as Id_Tipo_Ruolo"
        End If
        sqlSelect &= " FROM "
        sqlSelect &= " RegistrazioniContabili,"
        sqlSelect &= " RegistrazioniContabiliDettagli,"

        ' QuotePersona is joined only when a unit or role is needed; otherwise payments are summed
        ' per registration person without reference to any share.
        If SeparaRuoli Or Not pRaggruppaUI Then
            sqlSelect &= " QuotePersona,"
            If SeparaRuoli Then
                sqlSelect &= " Catalogo as CatalogoRuoli,"
            End If
        End If

        ' Catalogo is listed last, so each optional table before it can end with a comma.
        sqlSelect &= " Catalogo"
        sqlSelect &= " WHERE"
        sqlSelect &= " (RegistrazioniContabiliDettagli.Id_Registrazione_Contabile = RegistrazioniContabili.Id)"

        If SeparaRuoli Or Not pRaggruppaUI Then
            sqlSelect &= " And (RegistrazioniContabiliDettagli.id_Quota_Persona = QuotePersona.Id)"
            If SeparaRuoli Then
                sqlSelect &= " And (QuotePersona.Id_Tipo_Ruolo = CatalogoRuoli.Id)"
                If Assigned(pRuolo) Then
                    sqlSelect &= " And (QuotePersona.Id_Tipo_Ruolo = " & pRuolo.Id & ")"
                End If
            End If
        End If

        sqlSelect &= " And (RegistrazioniContabili.Id_Tipo = Catalogo.Id)"
        ' Only registrations whose type catalog entry has Valore 1 count as payments here; the
        ' expense branch uses Valore 2, so a registration feeds at most one of these two branches.
        sqlSelect &= " And (Catalogo.Valore = " & MainDB.SqlString(1) & ")"

        If strEsercizi <> "" Then
            sqlSelect = sqlSelect & " And (RegistrazioniContabili.Id_Esercizio IN (" & strEsercizi & "))"
        End If

        ' Date.MinValue means no lower bound; the same convention is used for the upper bound and
        ' in every branch.
        If pDataI <> Date.MinValue Then
            sqlSelect = sqlSelect & " And (RegistrazioniContabili.Data >= " & MainDB.SqlDate(pDataI) & ")"
        End If

        If pDataF <> Date.MinValue Then
            sqlSelect = sqlSelect & " And (RegistrazioniContabili.Data <= " & MainDB.SqlDate(pDataF) & ")"
        End If


        If Assigned(pAnagrafica) Then
            sqlSelect = sqlSelect & " And (RegistrazioniContabili.Id_Anagrafica = " & pAnagrafica.Id & ")"
        End If
        sqlSelect &= ")"
        ' cerco le rate applicate per il comodo proprietario
        sqlSelect &= " UNION ALL"
        ' Second branch: instalments taken from rate groups, contributing only to Rate_Da_Versare.
        ' The person comes from GruppiRateAnagrafica.
        sqlSelect &= " (SELECT GruppiRateAnagrafica.Id_Anagrafica,"
        sqlSelect &= " GruppiRate.Id_Esercizio,"
        sqlSelect &= " Rate.Importo as Rate_Da_Versare,"
        sqlSelect &= " 0 as Importo_Versato,"
        sqlSelect &= " 0 as Spese_Da_Versare"
        If Not pRaggruppaUI Then
            sqlSelect &= ", QuotePersona.Id_UI"
        End If

        If SeparaRuoli Then
            sqlSelect &= ", CatalogoRuoli.Descrizione_Breve as Ruolo"
            sqlSelect &= ", CatalogoRuoli.Id as Id_Tipo_Ruolo"
        Else
            sqlSelect &= ", '' as Ruolo"
            sqlSelect &= ", 0 as Id_Tipo_Ruolo"
        End If

        sqlSelect &= " FROM GruppiRate, GruppiRateAnagrafica, GruppiRateQuotePersone,"

        If SeparaRuoli Or Not pRaggruppaUI Then
            sqlSelect &= " QuotePersona,"
            If SeparaRuoli Then
                sqlSelect &= " Catalogo as CatalogoRuoli,"
            End If
        End If

        ' Rate closes the FROM list, for the same comma reason as Catalogo in the first branch.
        sqlSelect &= " Rate"
        sqlSelect &= " WHERE"
        sqlSelect &= " (Rate.Id_Gruppo_Rate_Quota_Persona = GruppiRateQuotePersone.Id)"
        sqlSelect &= " And (GruppiRateQuotePersone.Id_Gruppo_Rate_Anagrafica = GruppiRateAnagrafica.Id)"
        sqlSelect &= " And (GruppiRateAnagrafica.Id_Gruppo_Rate = GruppiRate.Id)"
        ' Instalments belonging to groups marked to be ignored in reminders do not count toward
        ' the amount due.
        sqlSelect &= " And (GruppiRate.Ignora_Nei_Solleciti = 'N')"

        If SeparaRuoli Or Not pRaggruppaUI Then
            sqlSelect &= " And (GruppiRateQuotePersone.id_Quota_Persona = QuotePersona.Id)"
            If SeparaRuoli Then
                sqlSelect &= " And (QuotePersona.Id_Tipo_Ruolo = CatalogoRuoli.Id)"
                If Assigned(pRuolo) Then
                    sqlSelect &= " And (QuotePersona.Id_Tipo_Ruolo = " & pRuolo.Id & ")"
                End If
            End If
        End If

        If strEsercizi <> "" Then
            sqlSelect = sqlSelect & " And (GruppiRate.Id_Esercizio IN (" & strEsercizi & "))"
        End If
        If pDataI <> Date.MinValue Then
            ' Here the date bounds apply to the instalment date, not to a registration date.
            sqlSelect = sqlSelect & " And (Rate.Data >= " & MainDB.SqlDate(pDataI) & ")"
        End If
        If pDataF <> Date.MinValue Then
            sqlSelect = sqlSelect & " And (Rate.Data <= " & MainDB.SqlDate(pDataF) & ")"
        End If


        If Assigned(pAnagrafica) Then
            sqlSelect = sqlSelect & " And (GruppiRateAnagrafica.Id_Anagrafica = " & pAnagrafica.Id & ")"
        End If
        sqlSelect &= ")"
        ' cerco spese gia registrate dai condomini
        sqlSelect &= " UNION ALL"
        ' Third branch: expenses charged through registrations, contributing only to
        ' Spese_Da_Versare. QuotePersona is always joined here because the person is read from the
        ' share.
        sqlSelect &= " (SELECT QuotePersona.Id_Anagrafica, "
        sqlSelect &= " RegistrazioniContabili.Id_Esercizio,"
        sqlSelect &= " 0 as Rate_Da_Versare,"
        sqlSelect &= " 0 as Importo_Versato,"
        sqlSelect &= " RegistrazioniContabiliDettagli.Importo as Spese_Da_Versare"
        If Not pRaggruppaUI Then
            sqlSelect &= ", QuotePersona.Id_UI"
        End If

        If SeparaRuoli Then
            sqlSelect &= ", CatalogoRuoli.Descrizione_Breve as Ruolo"
            sqlSelect &= ", CatalogoRuoli.Id as Id_Tipo_Ruolo"
        Else
            sqlSelect &= ", '' as Ruolo"
            sqlSelect &= ", 0 as Id_Tipo_Ruolo"
        End If

        sqlSelect &= " FROM "
        sqlSelect &= " RegistrazioniContabili,"
        sqlSelect &= " RegistrazioniContabiliDettagli,"
        sqlSelect &= " QuotePersona,"

        If SeparaRuoli Then
            sqlSelect &= " Catalogo as CatalogoRuoli,"
        End If

        sqlSelect &= " Catalogo"
        sqlSelect &= " WHERE"
        sqlSelect &= " (RegistrazioniContabiliDettagli.Id_Registrazione_Contabile = RegistrazioniContabili.Id)"
        ' Registrations flagged to be ignored in reminders are left out of expenses; the payment
        ' branch has no such filter.
        sqlSelect &= " And (RegistrazioniContabili.Ignora_Nei_Solleciti = " & MainDB.SqlString("N") & ")"
        sqlSelect &= " And (RegistrazioniContabili.Id_Tipo = Catalogo.Id)"
        sqlSelect &= " And (Catalogo.Valore = " & MainDB.SqlString(2) & ")"
        sqlSelect &= " And (RegistrazioniContabiliDettagli.Id_Quota_Persona = QuotePersona.Id)"

        If SeparaRuoli Then
            sqlSelect &= " And (QuotePersona.Id_Tipo_Ruolo = CatalogoRuoli.Id)"

            If Assigned(pRuolo) Then
                sqlSelect &= " And (QuotePersona.Id_Tipo_Ruolo = " & pRuolo.Id & ")"
            End If
        End If

        If strEsercizi <> "" Then
            sqlSelect = sqlSelect & " And (RegistrazioniContabili.Id_Esercizio IN (" & strEsercizi & "))"
        End If

        If pDataI <> Date.MinValue Then
            sqlSelect = sqlSelect & " And (RegistrazioniContabili.Data >= " & MainDB.SqlDate(pDataI) & ")"
        End If
        If pDataF <> Date.MinValue Then
            sqlSelect = sqlSelect & " And (RegistrazioniContabili.Data <= " & MainDB.SqlDate(pDataF) & ")"
        End If


        If Assigned(pAnagrafica) Then
            sqlSelect = sqlSelect & " And (QuotePersona.Id_Anagrafica = " & pAnagrafica.Id & ")"
        End If
        sqlSelect &= ")"

        ' The three branches together form the derived table Operazioni, which is grouped below
        ' and wrapped as Morosi.
        sqlSelect &= ") as Operazioni"
        ' The grouping columns must mirror the optional pieces of Identificativo and the selected
        ' Id_UI and role columns; adding or removing one means changing all of them together.
        sqlSelect &= " Group By Operazioni.Id_Anagrafica,"
        sqlSelect &= " Operazioni.Id_Esercizio"
        If Not pRaggruppaUI Then
            sqlSelect &= ", Operazioni.Id_UI"
        End If

        If SeparaRuoli Then
            sqlSelect &= ", Operazioni.Ruolo"
            sqlSelect &= ", Operazioni.Id_Tipo_Ruolo"
        End If

        sqlSelect &= ") as Morosi"
        sqlSelect &= " WHERE"
        ' Balance = instalments + expenses − paid. For example, 500 + 50 − 400 = 150 is kept with
        ' pSaldoMinimo 100 and dropped with 200. A threshold of 0 also keeps fully settled rows
        ' whose balance is exactly 0.
        sqlSelect &= " ((Morosi.Rate_Da_Versare + Morosi.Spese_Da_Versare - Morosi.Importo_Versato) >= " & MainDB.SqlDouble(pSaldoMinimo) & ")"
        ' The inner joins to Anagrafica, Esercizi and Condomini provide the sort columns and drop
        ' any balance row without a matching person, year or condominium.
        sqlSelect &= " And (Morosi.Id_Anagrafica = Anagrafica.Id)"
        sqlSelect &= " And (Morosi.Id_Esercizio = Esercizi.Id)"
        sqlSelect &= " And (Esercizi.Id_Condominio = Condomini.Id)"
        sqlSelect &= " Order By "
        ' eCRTR_Persona sorts by name and then condominium position; every other value sorts by
        ' condominium first.
        If pOrdinaPer = eCR_TipoRaggruppamento.eCRTR_Persona Then
            sqlSelect &= " Anagrafica.Ragione_Sociale,"
            sqlSelect &= " Condomini.Posizione"
        Else
            sqlSelect &= " Condomini.Posizione,"
            sqlSelect &= " Anagrafica.Ragione_Sociale"
        End If

        Return sqlSelect
    End Function

#End Region

    ''' <summary>
    ''' Returns SQL listing the names of persons holding a share in the given year. Shares are
    ''' joined to UnitaImmobiliari, so shares without a matching unit are excluded. Without
    ''' DISTINCT, a person with several shares appears once per share.
    ''' </summary>
    Public Function CreaSQL_GruppiPersoneEsercizioOrdinate(pIdEsercizio As Integer) As String
        '***********************************************************************
        '* Nome Funzione: CreaSQL_GruppiPersoneEsercizioOrdinate
        '* 
        '* Creata il: 09/03/2012
        '* Utilizzata: CFormDimentiche
        '***********************************************************************

        Dim rv As String
        rv = String.Concat(
  "SELECT Anagrafica.Ragione_Sociale",
  " FROM Anagrafica, UnitaImmobiliari, Esercizi, QuotePersona",
  " WHERE (Anagrafica.Id = QuotePersona.Id_Anagrafica)",
  " And (UnitaImmobiliari.Id = QuotePersona.Id_UI)",
  " And (QuotePersona.Id_Esercizio = Esercizi.Id)",
  " And (Esercizi.id = ", CStr(pIdEsercizio), ")",
  " ORDER BY Anagrafica.Ragione_Sociale"
  )
        Return rv
    End Function


    ''' <summary>
    ''' Restituisce una collectionm di oggetti CRata che rappresentano il resoconto riepilogativo delle rate.
    ''' La rata viene riportata raggruppando gli importi di ogni quota persona (o anagrafica, dipende dalla modalita' di calcolo scelta).
    ''' 
    ''' Se la rate e' di tipo generico (non vincolata ad una singola anagrafica) viene riportata per ogni anagrafica da codividere.
    ''' 
    ''' </summary>
    ''' <param name="pGruppoRate"></param>
    ''' <param name="pTipoRaggruppamento"></param>
    ''' <returns></returns>
    Public Function Rate_CreaCollProspetto(pGruppoRate As CGruppoRate, pTipoRaggruppamento As eTipoRaggruppamentoRipartizione) As CPerCollection
        ' Builds one entry per grouping key. With eTRR_PerAnagrafica the key is, for example,
        ' "Id_Anagrafica = 12;Codice = R1". With eTRR_PerQuotaPersona the key stays empty and is
        ' never added to lKeys, so each instalment gets its own entry, tagged with its share id in
        ' SysUtils.
        Dim objRipartizione As CRipartizione
        Dim coll As CPerCollection
        Dim StrCodice As String
        Dim lAnag As CGruppoRate_Anagrafica
        Dim lQ As CGruppoRate_QuotaPersona
        Dim la As CRata
        Dim i As Integer
        ' lKeys runs parallel to coll: a key's index is the index of its entry in coll. This holds
        ' in per-person mode, where every new entry registers its key right after being added.
        Dim lKeys As New List(Of String)

        'STO CREANDO UNA COLLECTION FITTIZIA DI CRATE

        coll = New CPerCollection(True, Nothing, MainDB())
        ' The collection holds CRipartizione objects, built from the instalments rather than
        ' loaded from storage.
        coll.ClasseElementi = GetType(CRipartizione)

        Dim StrSysUtils As String = ""

        Dim t0 As Date = Now
        Time_Intervallo(t0, Now, vbCrLf & "Inizio calcolo prospetto rate", DateInterval.Second)

        For Each lAnag In pGruppoRate.Anagrafiche.Validi(True)
            If Not lAnag.Annullata Then
                For Each lQ In lAnag.QuotePersona
                    If Not lQ.Annullata Then
                        For Each la In lQ.Rate.Validi(True)
                            If Not la.Annullata Then
                                objRipartizione = Nothing
                                StrCodice = ""

                                'raggruppo per quota persona
                                If pTipoRaggruppamento = eTipoRaggruppamentoRipartizione.eTRR_PerQuotaPersona Then
                                    StrSysUtils = "Id_QuotaPersona = " & la.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.Id
                                ElseIf pTipoRaggruppamento = eTipoRaggruppamentoRipartizione.eTRR_PerAnagrafica Then
                                    StrCodice = "Id_Anagrafica = " & la.LinkGruppoRate_QuotaPersona.LinkGruppoRate_Anagrafica.LinkAnagrafica.Id
                                    StrCodice &= ";Codice = " & la.Codice
                                    StrSysUtils = StrCodice
                                Else
                                    ' Any other grouping mode breaks into the debugger. Afterwards
                                    ' the key stays empty, so each instalment is added as a
                                    ' separate entry, as in per-share mode.
                                    System.Diagnostics.Debugger.Break()
                                End If

                                ' IndexOf("") never matches because empty keys are not stored, so
                                ' per-share instalments always fall into the new-entry branch.
                                i = lKeys.IndexOf(StrCodice)
                                If i > -1 Then
                                    objRipartizione = coll.Item(i)
                                End If

                                If objRipartizione Is Nothing Then
                                    'prima ripartizione
                                    objRipartizione = coll.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
                                    ' Date, code, number, description and links come from the
                                    ' first instalment seen for a key. Later instalments with that
                                    ' key only add their amount: two shares of person 12 with code
                                    ' R1 for 100 and 50 give one entry of 150, linked to the first
                                    ' share.
                                    objRipartizione.Data = la.Data
                                    ' The same FormattaNumero conversion is used on the
                                    ' accumulating line below, so the first and the added amounts
                                    ' are handled alike.
                                    objRipartizione.Importo = FormattaNumero(la.Importo, GlobParametriInternazionali.DecimaliValuta, True, True, ",")
                                    objRipartizione.Codice = la.Codice
                                    objRipartizione.Numero = la.Numero
                                    objRipartizione.Descrizione = la.LinkGruppoRate_Scadenza.Causale
                                    objRipartizione.TipoRaggruppamento = pTipoRaggruppamento

                                    'collego la ripartizione ad un oggetto
                                    objRipartizione.LinkQuotaPersona = la.LinkGruppoRate_QuotaPersona.LinkQuotaPersona
                                    objRipartizione.LinkUI = la.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.LinkUI
                                    objRipartizione.LinkAnagrafica = la.LinkGruppoRate_QuotaPersona.LinkGruppoRate_Anagrafica.LinkAnagrafica
                                    objRipartizione.LinkRata = la

                                    'imposto sysutils
                                    objRipartizione.SysUtils = StrSysUtils

                                    ' Only non-empty keys are registered, which keeps lKeys
                                    ' aligned with coll in per-person mode.
                                    If StrCodice <> "" Then lKeys.Add(StrCodice)

                                Else
                                    objRipartizione.Importo += FormattaNumero(la.Importo, GlobParametriInternazionali.DecimaliValuta, True, True, ",")
                                End If

                            End If
                        Next
                    End If
                Next
            End If


        Next

        Time_Intervallo(t0, Now, vbCrLf & "fine calcolo prospetto rate", DateInterval.Second)

        Return coll

    End Function



    '**************************************************************
    '* STAMPE (vedi anche file CFunzioniEStampeGestionali.vb)     *
    '**************************************************************




    Public Function Stampa_InizializzaOpzioniOld(pRpt As ReportDocument,
                                              Optional ByVal pIdLicenza As Integer = 0, Optional ByVal pIdCondominio As Integer = 0, Optional ByVal pIdEsercizio As Integer = 0,
                                              Optional pTitoloReport As String = "",
                                              Optional pFirmaTesto As String = "",
                                              Optional pNomeOpzioniSeReportNullo As String = "") As COpzioniStampa
        'soluzione desueta. Eliminare appena possibile.

        Dim lCondominio As CCondominio = Nothing
        ' Id 0 means none for the condominium and for the year. Each given id is loaded from the
        ' database before delegating to Stampa_InizializzaOpzioni.
        Dim lEsercizio As CEsercizio = Nothing

        If pIdCondominio <> 0 Then
            lCondominio = CType(MainDB.CreaECaricaElemento(GetType(CCondominio), pIdCondominio, TipoCaricamentoFigli.Delegato, False), CCondominio)
        End If
        If pIdEsercizio <> 0 Then
            lEsercizio = CType(MainDB.CreaECaricaElemento(GetType(CEsercizio), pIdEsercizio, TipoCaricamentoFigli.Delegato, False), CEsercizio)
            ' The empty Then branch lets an explicitly given condominium take precedence over the
            ' one linked to the year.
            If AssignedAndSet(lCondominio) Then
            Else
                lCondominio = lEsercizio.LinkCondominio
            End If
        End If

        ' No attachment target is given, and person precedence is left off.
        Return Stampa_InizializzaOpzioni(pRpt, pIdLicenza, lCondominio, lEsercizio, pTitoloReport, pFirmaTesto, pNomeOpzioniSeReportNullo, Nothing, False)

    End Function

    Public Function Stampa_InizializzaOpzioni(pRpt As ReportDocument,
                                              Optional pIdLicenza As Integer = 0,
                                              Optional pCondominio As CCondominio = Nothing,
                                              Optional pEsercizio As CEsercizio = Nothing,
                                              Optional pTitoloReport As String = "",
                                              Optional pFirmaTesto As String = "",
                                              Optional pNomeOpzioniSeReportNullo As String = "",
                                              Optional pAllegaSpecificatamenteA As CPerElement = Nothing,
                                              Optional pAllegaConPrecedenzaAllaPersona As Boolean = False) As COpzioniStampa

        ' Looks up stored options by a name derived from the report class. For example, class
        ' RptMorosi with suffix Sintetico gives "RptMorosi-Sintetico"; with no report, only the
        ' suffix is used.
        Dim rv As COpzioniStampa
        Dim sNomeReport As String

        Dim pCondominioVerifica As CCondominio = Nothing

        If Assigned(pRpt) Then
            sNomeReport = pRpt.GetType.Name
            If pNomeOpzioniSeReportNullo <> "" Then
                sNomeReport &= "-" & pNomeOpzioniSeReportNullo
            End If
        Else
            sNomeReport = pNomeOpzioniSeReportNullo
        End If

        ' If the options are found, their stored parameters are loaded; otherwise a new, unsaved
        ' object is created carrying only the computed name.
        rv = MainDB.CaricaOggettoDaCampoTesto(GetType(COpzioniStampa), _
                                                                "Nome_Report", sNomeReport, False, False, True)

        If rv IsNot Nothing Then
            rv.Parametri.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
        Else
            rv = New COpzioniStampa
            rv.NomeReport = sNomeReport
        End If

        'carico i parametri comuni
        If pIdLicenza <> 0 Then
            ' Each common value is added under two names, plain and with the p_ prefix, so both
            ' spellings resolve to the same value.
            rv.AggiungiParametro("IdLicenza", pIdLicenza, False)
            rv.AggiungiParametro("p_IdLicenza", pIdLicenza, False)
        End If

        ' The condominium used for the parameters comes from pCondominio if set, otherwise from
        ' the year's linked condominium.
        If AssignedAndSet(pCondominio) Then
            pCondominioVerifica = pCondominio
        ElseIf AssignedAndSet(pEsercizio) Then
            pCondominioVerifica = pEsercizio.LinkCondominio
        End If

        If AssignedAndSet(pCondominioVerifica) Then
            rv.AggiungiParametro("IdCondominio", pCondominioVerifica.Id, False)
            rv.AggiungiParametro("p_IdCondominio", pCondominioVerifica.Id, False)
            rv.LinkCondominio = pCondominioVerifica
        End If

        If AssignedAndSet(pEsercizio) Then
            rv.AggiungiParametro("IdEsercizio", pEsercizio.Id, False)
            rv.AggiungiParametro("p_IdEsercizio", pEsercizio.Id, False)
            rv.LinkEsercizio = pEsercizio
        End If

        If pTitoloReport <> "" Then
            rv.AggiungiParametro("TitoloReport", pTitoloReport, False)
            rv.AggiungiParametro("p_TitoloReport", pTitoloReport, False)
        End If

        If pFirmaTesto <> "" Then
            rv.AggiungiParametro("p_FirmaTesto", pFirmaTesto, False)
        End If

        ' Currency symbol, sign inversion, decimals and the start/end markers are added on every
        ' call, whatever the other arguments.
        rv.AggiungiParametro("p_SimboloValuta", GlobParametriInternazionali.SimboloValuta, False)
        rv.AggiungiParametro("p_InvertiSegno", GlobParametriComuniProgramma.InvertiSegno, False)
        rv.AggiungiParametro("p_DecimaliValuta", GlobParametriInternazionali.DecimaliValuta, False)

        rv.AggiungiParametro("p_SmailpostStart", SM_TAG_START_DOC, False)
        rv.AggiungiParametro("p_SmailpostEnd", SM_TAG_END_DOC, False)

        'imposto i dati del destinatario di default
        rv.ImpostaDatiAllegato(pCondominio, pEsercizio, pAllegaSpecificatamenteA, pAllegaConPrecedenzaAllaPersona)

        ' With no report document, nothing is attached to Report and the IsDebugging result is
        ' discarded.
        If pRpt IsNot Nothing Then
            rv.Report = pRpt
        Else
            MainController.IsDebugging()
        End If

        Return rv
    End Function


    ''' <summary>
    ''' Opens a single-choice list of sub-chapters restricted to the given year and returns the
    ''' chosen one, or Nothing when no choice is made.
    ''' </summary>
    Public Function SelezionaSottocapitolo(pFormChiamante As System.Windows.Forms.Form, pControlChiamante As System.Windows.Forms.Control, pEsercizio As CEsercizio, Optional ByVal pTipoScelta As eTipoSceltaCollection = eTipoSceltaCollection.NonNecessario) As CSottocapitolo
        Dim rv As CSottocapitolo
        Dim lista As CPerCollection

        lista = New CPerCollection(True, pFormChiamante, MainDB)

        lista.Parametri = "IdEsercizio=" & pEsercizio.Id

        lista.CaricaElementi(GetType(CSottocapitolo),
                             "Elenco sottocapitoli", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)

        ' The two filters link sub-chapters to their millesimal tables and restrict those tables
        ' to the year.
        lista.ListaCondizioni.AggiungiFiltro("TabelleMillesimali", "Id_Esercizio", " = ", pEsercizio.Id, "", True, " AND ", "", "FiltroEsercizio", Nothing, Nothing)
        lista.ListaCondizioni.AggiungiFiltro("Sottocapitoli", "Id_Tabella_Millesimale", " = ", "TabelleMillesimali.Id", "", True, " AND ", "", "FiltroTabella", Nothing, Nothing)

        lista.StatoDiRicerca = True
        lista.MultiSelezione = False

        lista.TipoScelta = pTipoScelta

        ' The chosen element is returned by CreaForm and cast; Assigned then decides between it
        ' and Nothing.
        Dim lScelto As CSottocapitolo = CType(MainController.CreaForm(lista, Nothing, pControlChiamante, Application.OpenForms(0), Nothing, pFormChiamante, Nothing, True, True, False), CSottocapitolo)

        If Assigned(lScelto) Then
            rv = lScelto
        Else
            rv = Nothing
        End If

        ' The result is taken before the list is freed and its search state is reset.
        lista.Free(pFormChiamante)

        lista.StatoDiRicerca = False

        Return rv
    End Function

    ''' <summary>
    ''' Opens a list of the year's millesimal tables and returns the chosen one, or Nothing. Unlike
    ''' SelezionaSottocapitolo, it reloads the list after adding the year filter.
    ''' </summary>
    Public Function SelezionaTabella(pFormChiamante As System.Windows.Forms.Form, pControlChiamante As System.Windows.Forms.Control, pEsercizio As CEsercizio, Optional ByVal pTipoScelta As eTipoSceltaCollection = eTipoSceltaCollection.NonDefinito) As CTabellaMillesimale
        Dim rv As CTabellaMillesimale
        Dim lista As CPerCollection

        lista = New CPerCollection(True, pFormChiamante, MainDB)

        lista.CaricaElementi(GetType(CTabellaMillesimale),
                             "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)

        lista.ListaCondizioni.AggiungiFiltro("", "Id_Esercizio", " = ", pEsercizio.Id, "", True, " AND ", "", "IdEsercizio", Nothing, Nothing)
        lista.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

        lista.StatoDiRicerca = True
        lista.TipoScelta = pTipoScelta

        ' As in SelezionaSottocapitolo, the chosen element is the CreaForm return value.
        Dim lScelta As CTabellaMillesimale = CType(MainController.CreaForm(lista, Nothing, pControlChiamante, Application.OpenForms(0), Nothing, pFormChiamante, Nothing, True, True, False), CTabellaMillesimale)

        If Assigned(lScelta) Then
            rv = lScelta
        Else
            rv = Nothing
        End If

        lista.Free(pFormChiamante)

        lista.StatoDiRicerca = False


        Return rv
    End Function

    ''' <summary>
    ''' Returns the chosen meter readings for a condominium as a collection, or Nothing when nothing
    ''' is confirmed. Readings are ordered newest first, then by meter id.
    ''' </summary>
    Public Function SelezionaLettureContatori(pCondominio As CCondominio, Optional pMultiSelezione As Boolean = True, Optional ByVal pTipoScelta As eTipoSceltaCollection = eTipoSceltaCollection.NonDefinito, Optional ByRef pLettureGiàSelezionate As CPerCollection = Nothing) As CPerCollection
        Dim lista As CPerCollection
        Dim lista2 As CPerCollection = Nothing

        lista = New CPerCollection(GetType(CContatore_Lettura), Nothing, Nothing)

        ' Readings are joined to their meter, and meters are restricted to the condominium.
        lista.ListaCondizioni.AggiungiFiltro("", "Id_Contatore", " = ", "contatori.id", "", True, " AND ", "", "", Nothing, Nothing)
        lista.ListaCondizioni.AggiungiFiltro("contatori", "Id_Condominio", " = ", pCondominio.Id, "", True, " AND ", "", "", Nothing, Nothing)
        lista.ListaOrdinamenti.Add("ContatoriLetture.Data Desc")
        lista.ListaOrdinamenti.Add("Contatori.id")
        lista.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

        lista.StatoDiRicerca = True
        lista.MultiSelezione = pMultiSelezione
        lista.TipoScelta = pTipoScelta

        ' Readings passed in are pre-selected by matching id; any that are not in the loaded list
        ' are skipped.
        If Not pLettureGiàSelezionate Is Nothing Then
            For Each l As CContatore_Lettura In pLettureGiàSelezionate
                Dim l2 As CContatore_Lettura
                l2 = lista.TrovaIlPrimoDalValoreDelCampo("id", l.Id, False, "", False, "")
                If l2 IsNot Nothing Then
                    lista.SettaInSelezionati(l2, True)
                End If
            Next
        End If

        ' In multi-select mode, CreaForm's result is read as a confirmation flag and the selected
        ' set is returned.
        If pMultiSelezione Then
            If CBool(MainController.CreaForm(lista, Nothing, Nothing, Application.OpenForms(0), Nothing, Nothing, Nothing, True, True, False)) Then
                lista2 = lista.Selezionati
            End If
        Else
            ' In single-select mode, the one reading is wrapped in a new collection, so callers
            ' get a collection in both modes.
            Dim pLettura As CContatore_Lettura = CType(MainController.CreaForm(lista, Nothing, Nothing, Application.OpenForms(0), Nothing, Nothing, Nothing, True, True, False), CContatore_Lettura)
            If pLettura IsNot Nothing Then
                lista2 = New CPerCollection(GetType(CContatore_Lettura), Nothing, Nothing)
                lista2.AggiungiNuovo(pLettura, -1, Nothing, True, Nothing, True)
            End If
        End If

        Return lista2
    End Function

End Module
