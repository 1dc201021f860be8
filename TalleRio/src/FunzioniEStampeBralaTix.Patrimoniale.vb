' Functions for the condominium balance-sheet report. They repair master_guid values, pick and
' compare current accounts across financial years, build SQL for withholding tax still due or
' already paid, find analytic-report registry entries, and fill the balance-sheet subreport
' parameters. CR_InizializzaSottoreportPatrimoniale is the entry point for the report. It writes
' totals into parameters through CR_AggiornaParametro. It then fills the detail parameters either
' from the per-account text helpers below or, when additional financial years are included, from
' per-year totals. The account functions read item 0 of the year collection, so callers must pass
' at least one year.
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports LorleLia.Oggetti
Imports LorleLia_Funzioni

Partial Public Module FunzioniEStampeBralaTix


    ''' <summary>
    ''' Writes a master_guid into each row of the table that belongs to pTipoElementiDaAggiornare,
    ''' one UPDATE per element, and returns True only when no update failed. An empty collection
    ''' also returns True.
    ''' </summary>
    Public Function MasterGUID_FixDuplicati(ByRef pElementi As CPerCollection, pTipoElementiDaAggiornare As Type) As Boolean
        ' Despite its name, this flag is set on a failed update, and the return value negates it.
        Dim Riuscito As Boolean = False
        Dim i As CIdOggetto
        Dim sql As String
        Dim NomeTabellaElementi As String
        Dim messaggi As List(Of CMessaggio)
        Dim messaggio As CMessaggio

        If COLL_IsNotEmpty(pElementi) Then
            ' A throwaway instance is created only to read the table name for the type.
            Dim tmpPersona As CPerElement = IstanziaNuovoOggetto(pTipoElementiDaAggiornare)
            NomeTabellaElementi = tmpPersona.NomeTabella
            messaggi = New List(Of CMessaggio)
            For Each i In pElementi
                ' The value is "id" & Id_Oggetto & "-" & Descrizione, quoted by MainDB.SqlString.
                ' For example, id 42 with description X gives 'id42-X'.
                sql = "Update " & NomeTabellaElementi & " Set master_guid = " & MainDB.SqlString("id" & i.Id_Oggetto & "-" & i.Descrizione)
                sql = sql & " where id = " & i.Id_Oggetto
                ' A failing row does not stop the loop, so all remaining elements are still
                ' updated and each failure adds its own message.
                If MainDB.EseguiSql(sql, "", True, True, False, Nothing, Nothing, True, "") <> eEsito.eOK Then
                    messaggio = New CMessaggio(My.Resources.Lvw_Errore16, pTipoElementiDaAggiornare.Name & " - id " & i.Id_Oggetto & " - " & i.SysDescrizioneLunga, "", "", False)
                    messaggi.Add(messaggio)
                    Riuscito = True
                End If
            Next
            ' Failures are collected and passed to frmMessaggio once after the loop, not once per
            ' row.
            If messaggi.Count > 0 Then
                Dim frmMsg As New frmMessaggio
                frmMsg.Carica(eTipoFrmMessaggio.eOK,
                              messaggi,
                              "RIEPILOGO",
                              "",
                              "Dettagli del messaggio",
                              "Dettagli",
                              Nothing,
                              "",
                              False,
                              False,
                              "",
                              False,
                              Nothing,
                              Nothing,
                              False,
                              Nothing,
                              Nothing)
            End If
        End If
        Return Not Riuscito
    End Function

    ''' <summary>
    ''' Builds the union of the current accounts of every year in pEsercizi, without duplicates. If
    ''' there is more than one, the user chooses through SelezionaContiCorrenti; exactly one is
    ''' returned already selected; none gives an empty collection.
    ''' </summary>
    Public Function CreaCollContiCorrentiEsercizi(pSender As Object, pEsercizi As CPerCollection, Optional pSoloPredefiniti As Boolean = True, Optional pTipi As CPerCollection = Nothing, Optional pMultiSelezione As Boolean = True) As CPerCollection
        Dim esercizio As CEsercizio
        Dim contoCondominio As CContoCorrente
        Dim collContiCorrenti As New CPerCollection(True, Nothing, MainDB)
        Dim collContiCorrentiSelezionati As New CPerCollection(True, Nothing, MainDB)
        Dim condominio As CCondominio
        ' The condominium is taken from the first year only and is used just for the selection
        ' dialog. An empty pEsercizi therefore cannot be passed.
        esercizio = pEsercizi(0)
        condominio = esercizio.LinkCondominio

        ' The collection is initialised for CContoCorrente before any account is added to it. The
        ' single-account branch repeats the same call on its own collection.
        collContiCorrenti.CaricaElementi(GetType(CContoCorrente), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        For Each esercizio In pEsercizi
            For Each contoCondominio In esercizio.GetContiCorrenti(pSoloPredefiniti, pTipi, False)
                ' Contains prevents an account shared by several years from being listed more than
                ' once.
                If Not collContiCorrenti.Contains(contoCondominio) Then
                    collContiCorrenti.AggiungiNuovo(contoCondominio, -1, Nothing, True, Nothing, True)
                End If
            Next
        Next
        If collContiCorrenti.Count > 0 Then
            If collContiCorrenti.Count > 1 Then
                ' pSender is cast to Form here, so it must be a Form whenever more than one
                ' account is found.
                collContiCorrentiSelezionati = SelezionaContiCorrenti(CType(pSender, Form), Nothing, condominio, collContiCorrenti, pMultiSelezione, Nothing, Nothing)
            Else
                ' With a single account there is no dialog. The account is added and marked as
                ' selected, so callers see the same shape of result as after a user choice.
                collContiCorrentiSelezionati = New CPerCollection(True, pSender, MainDB)
                collContiCorrentiSelezionati.CaricaElementi(GetType(CContoCorrente), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
                collContiCorrentiSelezionati.AggiungiNuovo(collContiCorrenti.Item(0), -1, Nothing, True, Nothing, True)
                collContiCorrentiSelezionati.SettaInSelezionati(collContiCorrenti.Item(0), True)
            End If
            ' Assigned is checked because the selection dialog may return no collection.
            If Assigned(collContiCorrentiSelezionati) Then
                collContiCorrentiSelezionati.ForzaStato(PerState.psNoModificato, False)
            End If
            CreaCollContiCorrentiEsercizi = collContiCorrentiSelezionati
        Else
            ' With no accounts, the empty collection built at the start is returned, and
            ' ForzaStato is not applied to it.
            CreaCollContiCorrentiEsercizi = collContiCorrentiSelezionati
        End If
    End Function

    ''' <summary>
    ''' Restituisce i conti che risultano comuni a tutti gli esercizi presenti in pEsercizi
    ''' </summary>
    ''' <param name="pEsercizi">Collezione di esercizi da verificare</param>
    ''' <returns>Collezione dei conti comuni</returns>
    Public Function CC_GetContiComuniAdEsercizi(pEsercizi As CPerCollection, pTipiCC As CPerCollection, pSoloAttivi As Boolean) As CPerCollection
        ' Computes the intersection of the accounts of all the years. For example, year A {1,2,3},
        ' year B {2,3} and year C {3,4} give {3}.
        Dim esercizio As CEsercizio
        Dim contoCondominio As CContoCorrente
        Dim collContiCorrenti As New CPerCollection(True, Nothing, MainDB)
        Dim collEserciziDaVerificare As CPerCollection
        Dim contoPresente As Boolean
        collContiCorrenti.CaricaElementi(GetType(CContoCorrente), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        esercizio = pEsercizi(0)
        ' The accounts of the first year seed the result. An empty seed skips the loop and returns
        ' an empty collection.
        collContiCorrenti.AggiungiSottoCollezione(esercizio.GetContiCorrenti(False, pTipiCC, pSoloAttivi), True, False, False, True)
        If collContiCorrenti.Count > 0 Then
            ' The loop starts at index 1 because year 0 already supplied the seed.
            For i As Integer = 1 To pEsercizi.Count - 1
                esercizio = pEsercizi(i)
                collEserciziDaVerificare = esercizio.GetContiCorrenti(False, pTipiCC, pSoloAttivi)
                ' The loop walks backwards so that removing element j does not shift the elements
                ' still to be checked.
                For j As Integer = collContiCorrenti.Count - 1 To 0 Step -1
                    contoCondominio = collContiCorrenti(j)
                    ' Accounts are matched by Id through TrovaConId, not by object identity.
                    contoPresente = Assigned(collEserciziDaVerificare.TrovaConId(contoCondominio.Id))
                    If Not contoPresente Then
                        collContiCorrenti.Remove(contoCondominio)
                    End If
                Next
            Next
        End If
        Return collContiCorrenti
    End Function

    ''' <summary>
    ''' Two year-account links are equal when their underlying accounts match on ABI, CAB, number,
    ''' SIA and bank type. When pVerificaAttivazione is set, both the link's Attivo and the
    ''' condominium-account Attivo must also agree. pConto1 is only read.
    ''' </summary>
    Public Function CC_VerificaUguaglianza(ByRef pConto1 As CPonteEsercizioConto, pConto2 As CPonteEsercizioConto, Optional pVerificaAttivazione As Boolean = True) As Boolean
        Dim conto1, conto2 As CContoCorrente
        conto1 = pConto1.LinkContoCondominio.LinkConto
        conto2 = pConto2.LinkContoCondominio.LinkConto
        ' All the criteria come from conto1 and are checked against conto2 by the six-argument
        ' overload. Any criterion that is empty on conto1 is therefore not checked.
        If CC_VerificaUguaglianza(conto1.LinkFiliale.LinkBanca.ABI, conto1.LinkFiliale.CAB, conto1.Numero, conto1.CodiceSIA, conto1.LinkFiliale.LinkBanca.LinkTipo, conto2) Then
            If pVerificaAttivazione Then
                ' Activation must agree at both levels. An account active in one year but inactive
                ' in the other makes the pair unequal.
                If pConto1.Attivo = pConto2.Attivo AndAlso pConto1.LinkContoCondominio.Attivo = pConto2.LinkContoCondominio.Attivo Then
                    Return True
                End If
            Else
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Verifica se pContoDaVerificare è un conto uguale a quello con ABI CAB e Numero pari a quelli passati. 
    ''' Ritorna True se quello passati sono un sottoinsieme di quello di pContoDaVerificare
    ''' </summary>
    Public Function CC_VerificaUguaglianza(pABI As String, pCAB As String, pNumero As String, pSIA As String, pTipo As CCatalogo, pContoDaVerificare As CContoCorrente) As Boolean
        ' Se anche uno dei confronti fallisce allora i conti non sono uguali
        ' pertanto se tutti i confronti sono corretti allora i conti sono uguali
        Dim cc As CContoCorrente
        ' The function's own result is used as a "difference found" flag: any mismatch sets it to
        ' True, and it is negated at the end.
        CC_VerificaUguaglianza = False
        cc = pContoDaVerificare
        ' Comparisons ignore case through LCase, and an empty argument disables its check.
        If (pABI <> "") AndAlso (LCase(cc.LinkFiliale.LinkBanca.ABI) <> LCase(pABI)) Then CC_VerificaUguaglianza = True
        If (pCAB <> "") AndAlso (LCase(cc.LinkFiliale.CAB) <> LCase(pCAB)) Then CC_VerificaUguaglianza = True
        ' The number matches if it equals either the cleaned or the raw number of the account, or
        ' if both are equal after stripping leading zeros. For example, "000123" and "123" both
        ' become "123", so they match.
        If pNumero <> "" AndAlso Not (LCase(cc.GetNumeroPulito) = LCase(pNumero) Or LCase(cc.Numero) = LCase(pNumero)) _
           AndAlso LCase(Txt_RimuoviCaratteriIniziali(pNumero, "0"c)) <> LCase(Txt_RimuoviCaratteriIniziali(cc.Numero, "0"c)) Then
            CC_VerificaUguaglianza = True
        End If
        If (pSIA <> "") AndAlso (LCase(cc.CodiceSIA) <> LCase(pSIA)) Then CC_VerificaUguaglianza = True
        ' A type that is not AssignedAndSet disables the bank-type check.
        If AssignedAndSet(pTipo) Then
            If cc.LinkFiliale.LinkBanca.LinkTipo.Id <> pTipo.Id Then
                CC_VerificaUguaglianza = True
            End If
        End If
        cc = Nothing
        ' The flag is inverted here, so no mismatch returns True.
        CC_VerificaUguaglianza = Not CC_VerificaUguaglianza
    End Function

    ''' <summary>
    ''' Compares only the cleaned number of the account, ignoring case, with no leading-zero
    ''' stripping.
    ''' </summary>
    Public Function CC_VerificaUguaglianza(pNumero As String, pContoDaVerificare As CContoCorrente) As Boolean
        CC_VerificaUguaglianza = LCase(pContoDaVerificare.GetNumeroPulito) = LCase(pNumero)
    End Function


    ''' <summary>
    ''' A 0 id means no filter on it. The caller passes the values as the parameters @p0 and @p1:
    ''' MainDB.CaricaTabella(CreaSQL_RitenuteDaVersare(pIdCondominio, pIdFornitore), pIdCondominio, pIdFornitore).
    ''' </summary>
    Public Function CreaSQL_RitenuteDaVersare(pIdCondominio As Integer, pIdFornitore As Integer) As String
        Dim Ris As String
        ' The inner query produces one row per invoice with a computed withholding. The outer
        ' query keeps only invoices whose withholding is not fully paid.
        Ris = "Select"
        Ris &= " calcolafatture.idfattura, calcolafatture.nettopagato, calcolafatture.ritenutaversata"
        Ris &= " From"
        ' nettopagato sums the payments of the accounting entry that the invoice is attached to.
        Ris &= " (Select fatture.id As idfattura, fatture.ritenuta_acc_calc, sum (registrazionicontabilipagamenti.importo) As nettopagato,"
        ' The joined F24 total is the same on every row of an invoice, so max just picks it. A
        ' missing F24 row counts as 0.
        Ris &= " max (Case When f24fattura.importo_versato Is null Then 0 Else f24fattura.importo_versato End) As ritenutaversata"
        Ris &= " From registrazionicontabili, registrazionicontabilipagamenti,"
        ' The F24 detail is summed per invoice in a subquery before the join, so several F24 rows
        ' do not multiply the payment rows.
        Ris &= " fatture Left Join (Select f24erariodettaglio.id_fattura, sum (f24erariodettaglio.importo_versato) As importo_versato From f24erariodettaglio Group by f24erariodettaglio.id_fattura) As f24fattura On f24fattura.id_fattura = fatture.id"
        Ris &= " Where (fatture.ritenuta_acc_calc <> 0)"
        Ris &= " And (registrazionicontabilipagamenti.id_registrazione_contabile =  registrazionicontabili.id)"
        Ris &= " And (fatture.id_registrazione_contabile = registrazionicontabili.id)"
        ' Filters by condominium through the financial year of the accounting entry. The value
        ' arrives as @p0 even when this clause is absent.
        If pIdCondominio <> 0 Then Ris &= " And (registrazionicontabili.id_esercizio In (Select esercizi.id From esercizi Where esercizi.id_condominio = @p0))"
        If pIdFornitore <> 0 Then Ris &= " And (fatture.id_anagrafica = @p1)"
        Ris &= " Group by fatture.id, fatture.numero_fattura, fatture.ritenuta_acc_calc) As calcolafatture"
        ' For example, a computed withholding of 200 with 150 paid leaves 50 and is listed. With
        ' 200 paid the invoice is dropped.
        Ris &= " Where (calcolafatture.ritenuta_acc_calc - calcolafatture.ritenutaversata) <> 0"

        Return Ris

    End Function

    ''' <summary>
    ''' A 0 id or a Nothing date means no filter on it; both dates are inclusive. The caller passes the
    ''' values as the parameters @p0 to @p3: MainDB.CaricaTabella(CreaSQL_RitenuteVersate(pIdCondominio,
    ''' pIdFornitore, pDataI, pDataF), pIdCondominio, pIdFornitore, pDataI, pDataF).
    ''' </summary>
    Public Function CreaSQL_RitenuteVersate(pIdCondominio As Integer, pIdFornitore As Integer, Optional pDataI As Date = Nothing, Optional pDataF As Date = Nothing) As String
        ' Lists the withholding-tax payments (anno_rit_acc not 0), each paired with the F24 erario
        ' detail rows that reference it, ordered by payment date.
        Dim Ris As String

        Ris = "Select *"
        Ris &= " From"
        ' The first derived table holds the filtered payments.
        Ris &= " (Select registrazionicontabilipagamenti.id As idpagamento, registrazionicontabilipagamenti.data"
        Ris &= " From registrazionicontabilipagamenti"
        Ris &= " Where (registrazionicontabilipagamenti.anno_rit_acc <> 0)"
        ' The condominium of the payment's entry, and the supplier of the invoice it pays the withholding of.
        If pIdCondominio <> 0 Then Ris &= " And (registrazionicontabilipagamenti.id_registrazione_contabile In (Select registrazionicontabili.id From registrazionicontabili, esercizi Where (esercizi.id = registrazionicontabili.id_esercizio) And (esercizi.id_condominio = @p0)))"
        ' The supplier is reached through the invoice linked by id_fattura_ritenuta_acconto on the
        ' accounting entry.
        If pIdFornitore <> 0 Then Ris &= " And (registrazionicontabilipagamenti.id_registrazione_contabile In (Select registrazionicontabili.id From registrazionicontabili, fatture Where (fatture.id = registrazionicontabili.id_fattura_ritenuta_acconto) And (fatture.id_anagrafica = @p1)))"
        ' An omitted Date equals Date.MinValue, which is what turns each bound off.
        If pDataI <> Date.MinValue Then Ris &= " And (registrazionicontabilipagamenti.data >= @p2)"
        If pDataF <> Date.MinValue Then Ris &= " And (registrazionicontabilipagamenti.data <= @p3)"
        Ris &= ") As pagamenti,"
        ' The left join keeps payments with no F24 row, so idf24erario is NULL for payments not
        ' yet covered by an F24.
        Ris &= " (Select registrazionicontabilipagamenti.id As idpagamentof24, f24erariodettaglio.id As idf24erario"
        Ris &= " From"
        Ris &= " registrazionicontabilipagamenti left join f24erariodettaglio On f24erariodettaglio.id_registrazione_contabile_pagamento = registrazionicontabilipagamenti.id"
        Ris &= " Where (registrazionicontabilipagamenti.anno_rit_acc <> 0)) As pagamentif24"
        ' A payment with several F24 rows appears once per row.
        Ris &= " Where(pagamenti.idpagamento = pagamentif24.idpagamentof24)"
        Ris &= " Order by data"

        Return Ris

    End Function

    ''' <summary>
    ''' Tells whether a list entry belongs to the same registry entry and to the same group for the
    ''' grouping type.
    ''' </summary>
    Public Function CR_VerificaPresenzaAnagrafica(pTipoRaggruppamento As eCR_TipoRaggruppamento, pAnagraficaInLista As CCR_Anagrafica, pIdAnagrafica As Integer, Optional pIdCondominio As Integer = 0, Optional pIdEsercizio As Integer = 0) As Boolean
        If pAnagraficaInLista.IdAnagrafica <> pIdAnagrafica Then Return False
        ' Only the key of the chosen grouping is compared. A 0 argument is compared literally, not
        ' treated as a wildcard.
        Select Case pTipoRaggruppamento
            Case eCR_TipoRaggruppamento.eCRTR_Condominio
                Return pAnagraficaInLista.IdCondominio = pIdCondominio
            Case eCR_TipoRaggruppamento.eCRTR_Esercizio
                Return pAnagraficaInLista.IdEsercizio = pIdEsercizio
        End Select
        ' Any other grouping type is reported as not present.
        Return False
    End Function
    ''' <summary>
    ''' Linear search that returns the first entry with the same registry id whose condominium and
    ''' year match. A 0 argument matches any value. Returns Nothing when no entry qualifies.
    ''' </summary>
    Public Function CR_EsisteAnagrafica(ByRef pAnagrafiche As List(Of CCR_Anagrafica), pIdAnagrafica As Integer, Optional pIdCondominio As Integer = 0, Optional pIdEsercizio As Integer = 0) As CCR_Anagrafica
        For Each anagrafica In pAnagrafiche
            If anagrafica.IdAnagrafica = pIdAnagrafica Then
                If pIdCondominio = 0 OrElse anagrafica.IdCondominio = pIdCondominio Then
                    If pIdEsercizio = 0 OrElse anagrafica.IdEsercizio = pIdEsercizio Then
                        Return anagrafica
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Crea una stringa da inserire in una label del report patrimoniale dettagli solo delle banche e di descrizione. 
    ''' Se non ci sono dettagli si basa solo sulla descrizione finale
    ''' </summary>
    ''' <remarks>per un dettaglio completo utilizzare la funzione CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio</remarks>
    Public Function CR_Patrimoniale_TestoDettagliBanche(ByRef pPatrimoniale As CPatrimoniale, pDettagli As Boolean, pLunghezzaValuta As Integer, Optional pMostraImportoDopoFineParziale As Boolean = False) As String
        ' Without details the label stays empty; otherwise the text comes from the shared
        ' account/cash helper using the bank section.
        Dim BancheCasse As String = ""
        If pDettagli Then
            BancheCasse = CR_Patrimoniale_TestoDettagliContiCasse(pPatrimoniale.Banche, pDettagli, pLunghezzaValuta, pMostraImportoDopoFineParziale)
        End If
        Return BancheCasse
    End Function

    ''' <summary>
    ''' Crea una stringa da inserire in una label del report patrimoniale dettagli solo delle casse e di descrizione. 
    ''' Se non ci sono dettagli si basa solo sulla descrizione finale
    ''' </summary>
    ''' <remarks>per un dettaglio completo utilizzare la funzione CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio</remarks>
    Public Function CR_Patrimoniale_TestoDettagliCasse(ByRef pPatrimoniale As CPatrimoniale, pDettagli As Boolean, pLunghezzaValuta As Integer, Optional pMostraImportoDopoFineParziale As Boolean = False) As String
        ' Same as the bank version, but it reads the cash section of the balance sheet.
        Dim BancheCasse As String = ""
        If pDettagli Then
            BancheCasse = CR_Patrimoniale_TestoDettagliContiCasse(pPatrimoniale.Casse, pDettagli, pLunghezzaValuta, pMostraImportoDopoFineParziale)
        End If
        Return BancheCasse
    End Function

    ''' <summary>
    ''' Builds one CRLF-separated line per bank or cash detail. When pMostraImportoDopoFineParziale
    ''' is set, each detail is split into its balance at the partial end date and the movements
    ''' after it.
    ''' </summary>
    Public Function CR_Patrimoniale_TestoDettagliContiCasse(ByRef pContiCasse As CPatrimoniale_ContiCasse, pDettagli As Boolean, pLunghezzaValuta As Integer, Optional pMostraImportoDopoFineParziale As Boolean = False) As String
        Dim dettaglio As CPatrimoniale_Dettaglio_BancaCassa
        Dim importo As Decimal
        Dim BancheCasse As String = ""
        ' A single detail is left out because it would only repeat the total, unless the split
        ' view is asked for.
        If pDettagli AndAlso (pContiCasse.Dettagli.Count > 1 Or pMostraImportoDopoFineParziale) Then
            For Each dettaglio In pContiCasse.Dettagli
                If pMostraImportoDopoFineParziale Then
                    ' For example, SaldoFinale 1000 with 300 after the partial end gives 700
                    ' "saldo al" the partial end date, followed by a line with 300 "movimenti
                    ' successivi".
                    importo = dettaglio.SaldoFinale - dettaglio.ImportoDopoFineParziale
                    If importo <> 0 Then
                        BancheCasse = Txt_ConcatenaStringa(BancheCasse, dettaglio.GetTestoRiferimento & ": " & FormattaValuta(importo, True, pLunghezzaValuta, " ") & ": saldo al " & FormattaData(pContiCasse.LinkPatrimoniale.GetDataFineParziale, eTipoFormatoData.eFTD_ItalianoCorto), vbCrLf, False)
                    End If
                    ' A Decimal used as a condition is True when it is not zero, so zero amounts
                    ' produce no line.
                    If dettaglio.ImportoDopoFineParziale Then
                        BancheCasse = Txt_ConcatenaStringa(BancheCasse, dettaglio.GetTestoRiferimento & ": " & FormattaValuta(dettaglio.ImportoDopoFineParziale, True, pLunghezzaValuta, " ") & ": movimenti successivi", vbCrLf, False)

                    End If
                Else
                    ' Zero balances are skipped for the same reason.
                    If dettaglio.SaldoFinale Then
                        BancheCasse = Txt_ConcatenaStringa(BancheCasse, dettaglio.GetTestoRiferimento & ": " & FormattaValuta(dettaglio.SaldoFinale, True, pLunghezzaValuta, " "), vbCrLf, False)
                    End If
                End If
            Next
        End If
        Return BancheCasse
    End Function

    ''' <summary>
    ''' Up to two lines for the residuals: other years first, then the current year. Each line
    ''' appears only when its total is not zero.
    ''' </summary>
    Public Function CR_Patrimoniale_TestoDettagliResiduii(ByRef pPatrimoniale As CPatrimoniale, pDettagli As Boolean, pLunghezzaValuta As Integer) As String
        Dim BancheCasse As String = ""
        If pDettagli Then
            If pPatrimoniale.Residui.TotaleResiduiDiversi <> 0 Then BancheCasse = Txt_ConcatenaStringa(BancheCasse, FormattaValuta(pPatrimoniale.Residui.TotaleResiduiDiversi, True, pLunghezzaValuta, " ") & ": altri esercizi", vbCrLf, False)
            If pPatrimoniale.Residui.TotaleResiduiAttuali <> 0 Then BancheCasse = Txt_ConcatenaStringa(BancheCasse, FormattaValuta(pPatrimoniale.Residui.TotaleResiduiAttuali, True, pLunghezzaValuta, " ") & ": esercizio corrente", vbCrLf, False)
        End If
        Return BancheCasse
    End Function

    ''' <summary>
    ''' One line per fund, written as amount then reference. This is the reverse of the bank/cash
    ''' order, and there are no lines when there is only one fund.
    ''' </summary>
    Public Function CR_Patrimoniale_TestoDettagliFondi(ByRef pPatrimoniale As CPatrimoniale, pDettagli As Boolean, pLunghezzaValuta As Integer) As String
        Dim dettaglio As CPatrimoniale_Dettaglio_Fondo
        Dim Fondi As String = ""
        If pDettagli AndAlso pPatrimoniale.Fondi.Dettagli.Count > 1 Then
            For Each dettaglio In pPatrimoniale.Fondi.Dettagli
                If dettaglio.SaldoFinale Then
                    Fondi = Txt_ConcatenaStringa(Fondi, FormattaValuta(dettaglio.SaldoFinale, True, pLunghezzaValuta, " ") & ": " & dettaglio.GetTestoRiferimento, vbCrLf, False)
                End If
            Next
        End If
        Return Fondi
    End Function

    ''' <summary>
    ''' Fills the balance-sheet parameters of pReport/pSubReport: bank and cash balances, condomini
    ''' credit and debit, funds, residuals, totals with optional rounding, and the detail texts.
    ''' </summary>
    Public Sub CR_InizializzaSottoreportPatrimoniale(pReport As ReportDocument, pSubReport As ReportDocument, ByRef pPatrimoniale As CPatrimoniale,
                                                    pDettagli As Boolean, Optional pLunghezzaValuta As Integer = 12,
                                                    Optional pMostraImportoDopoFineParziale As Boolean = False,
                                                    Optional pMostraArrotondamenti As Boolean = False)
        Dim TestoDettagli As String
        ' A sign of -1 when the program setting inverts signs. It is used only for the net
        ' credit/debit detail texts.
        Dim segno As Integer = CInt(IIf(GlobParametriComuniProgramma.InvertiSegno, -1, 1))
        ' DetMore is True when additional years are included. It switches every detail text from
        ' per-account lines to per-year totals.
        Dim DetMore As Boolean = pPatrimoniale.GetEserciziAggiuntiviDaIncludere(False, False).Count > 0

        CR_AggiornaParametro(pReport, "p_SaldoBanca", pPatrimoniale.Banche.SaldoFinale, pSubReport)
        CR_AggiornaParametro(pReport, "p_SaldoCassa", pPatrimoniale.Casse.SaldoFinale, pSubReport)
        ' Both conguaglio detail parameters are cleared first, because the branches below set at
        ' most some of them.
        CR_AggiornaParametro(pReport, "p_DettagliConguaglioCredito", "", pSubReport)
        CR_AggiornaParametro(pReport, "p_DettagliConguaglioDebito", "", pSubReport)
        ' Rounding stays 0 unless it is asked for, which also leaves both totals unadjusted.
        Dim arro As Decimal = 0
        If pMostraArrotondamenti Then
            arro = pPatrimoniale.QuotePersone.Arrotondamento
        End If
        CR_AggiornaParametro(pReport, "p_Arrotondamento", arro, pSubReport)
        ' With SeparaConguaglio, total credit and total debit are shown side by side instead of
        ' one net figure.
        If pPatrimoniale.SeparaConguaglio Then
            CR_AggiornaParametro(pReport, "p_CreditoDaiCondomini", pPatrimoniale.QuotePersone.TotaleSaldiFinaliCredito, pSubReport)
            CR_AggiornaParametro(pReport, "p_DebitoVersoCondomini", pPatrimoniale.QuotePersone.TotaleSaldiFinaliDebito, pSubReport)
            If pDettagli Then
                If DetMore Then
                    TestoDettagli = ""
                    ' The two calls differ only by a swapped pair of boolean arguments. The first
                    ' text goes to the credit parameter and the second to the debit parameter.
                    CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(TestoDettagli, pPatrimoniale.QuotePersone.TotaliPerEsercizio,
                                                                                    1, False, False, False, True, True)
                    CR_AggiornaParametro(pReport, "p_DettagliConguaglioCredito", TestoDettagli, pSubReport)
                    TestoDettagli = ""
                    CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(TestoDettagli, pPatrimoniale.QuotePersone.TotaliPerEsercizio,
                                                                                    1, False, False, True, False, True)
                    CR_AggiornaParametro(pReport, "p_DettagliConguaglioDebito", TestoDettagli, pSubReport)
                End If
            End If
        Else
            ' Net mode: a zero or positive balance is all credit. For example, SaldoFinale -350
            ' gives credit 0 and debit 350.
            If pPatrimoniale.QuotePersone.SaldoFinale >= 0 Then
                CR_AggiornaParametro(pReport, "p_CreditoDaiCondomini", Math.Abs(pPatrimoniale.QuotePersone.SaldoFinale), pSubReport)
                CR_AggiornaParametro(pReport, "p_DebitoVersoCondomini", 0, pSubReport)
                If pDettagli Then
                    If DetMore Then
                        TestoDettagli = ""
                        CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(TestoDettagli, pPatrimoniale.QuotePersone.TotaliPerEsercizio,
                                                                                     segno, True, False, False, False, True)
                        CR_AggiornaParametro(pReport, "p_DettagliConguaglioCredito", TestoDettagli, pSubReport)
                    End If
                End If
            Else
                ' The debit branch writes its detail text into the debit parameter; otherwise it
                ' uses the same arguments as the credit branch.
                CR_AggiornaParametro(pReport, "p_CreditoDaiCondomini", 0, pSubReport)
                CR_AggiornaParametro(pReport, "p_DebitoVersoCondomini", Math.Abs(pPatrimoniale.QuotePersone.SaldoFinale), pSubReport)
                If pDettagli Then
                    If DetMore Then
                        TestoDettagli = ""
                        CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(TestoDettagli, pPatrimoniale.QuotePersone.TotaliPerEsercizio,
                                                                                    segno, True, False, False, False, True)
                        CR_AggiornaParametro(pReport, "p_DettagliConguaglioDebito", TestoDettagli, pSubReport)
                    End If
                End If
            End If
        End If

        ' Funds and residuals are written as their final balances, with no sign handling here.
        CR_AggiornaParametro(pReport, "p_Fondi", pPatrimoniale.Fondi.SaldoFinale, pSubReport)
        CR_AggiornaParametro(pReport, "p_DebitoFornitori", pPatrimoniale.Residui.SaldoFinale(), pSubReport)
        Dim totaleAttivo As Decimal
        totaleAttivo = pPatrimoniale.TotaleAttivo()
        ' A negative rounding is subtracted from the assets. For example, -0.02 turns 1000.00 into
        ' 999.98.
        If pMostraArrotondamenti Then
            If arro < 0 Then ' è in eccesso
                totaleAttivo = totaleAttivo + arro
            End If
        End If
        CR_AggiornaParametro(pReport, "p_TotaleAttivo", totaleAttivo, pSubReport)
        Dim TotalePassivo As Decimal = pPatrimoniale.TotalePassivo
        If pMostraArrotondamenti Then
            ' A positive rounding is instead added to the liabilities, so only one side is ever
            ' adjusted.
            If arro > 0 Then ' è in difetto
                TotalePassivo = TotalePassivo + arro
            End If
        End If
        CR_AggiornaParametro(pReport, "p_TotalePassivo", TotalePassivo, pSubReport)

        ' Without extra years, the per-account helpers are used; they return empty text when
        ' pDettagli is False. Only the bank and cash helpers receive the partial-end split flag.
        If Not DetMore Then
            CR_AggiornaParametro(pReport, "p_DettagliFondi", CR_Patrimoniale_TestoDettagliFondi(pPatrimoniale, pDettagli, pLunghezzaValuta), pSubReport)

            CR_AggiornaParametro(pReport, "p_DettagliCasse", CR_Patrimoniale_TestoDettagliCasse(pPatrimoniale, pDettagli, pLunghezzaValuta, pMostraImportoDopoFineParziale), pSubReport)
            CR_AggiornaParametro(pReport, "p_DettagliBanche", CR_Patrimoniale_TestoDettagliBanche(pPatrimoniale, pDettagli, pLunghezzaValuta, pMostraImportoDopoFineParziale), pSubReport)
            CR_AggiornaParametro(pReport, "p_DettagliResidui", CR_Patrimoniale_TestoDettagliResiduii(pPatrimoniale, pDettagli, pLunghezzaValuta), pSubReport)
        Else
            ' With extra years, each section gets per-year totals, always with sign 1.
            If pDettagli Then
                TestoDettagli = ""
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(TestoDettagli, pPatrimoniale.Banche.TotaliPerEsercizio,
                                                         1, True, False, False, False, False)
                CR_AggiornaParametro(pReport, "p_DettagliBanche", TestoDettagli, pSubReport)

                TestoDettagli = ""
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(TestoDettagli, pPatrimoniale.Casse.TotaliPerEsercizio,
                                                                                1, True, False, False, False, False)
                CR_AggiornaParametro(pReport, "p_DettagliCasse", TestoDettagli, pSubReport)

                TestoDettagli = ""
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(TestoDettagli, pPatrimoniale.Residui.TotaliPerEsercizio,
                                                                                1, True, False, False, False, False)
                CR_AggiornaParametro(pReport, "p_DettagliResidui", TestoDettagli, pSubReport)

                TestoDettagli = ""
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(TestoDettagli, pPatrimoniale.Fondi.TotaliPerEsercizio,
                                                                                1, True, False, False, False, False)
                CR_AggiornaParametro(pReport, "p_DettagliFondi", TestoDettagli, pSubReport)
            Else
                ' Every detail parameter is set explicitly to empty text, so no section keeps a
                ' value from an earlier run.
                TestoDettagli = ""
                CR_AggiornaParametro(pReport, "p_DettagliBanche", TestoDettagli, pSubReport)
                CR_AggiornaParametro(pReport, "p_DettagliCasse", TestoDettagli, pSubReport)
                CR_AggiornaParametro(pReport, "p_DettagliResidui", TestoDettagli, pSubReport)
                CR_AggiornaParametro(pReport, "p_DettagliFondi", TestoDettagli, pSubReport)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the account reference used in the financial detail text. With a number it gives "
    ''' C/C " plus the number without leading zeros for BancaPosta accounts, for example "000123"
    ''' gives " C/C 123", or " n. " plus the number otherwise. Without a number it gives the
    ''' description with leading spaces removed, or "" if both are empty.
    ''' </summary>
    Public Function CR_Patrimoniale_GetRiferimentoContoEsercizio(ByRef pContoEsercizio As CPonteEsercizioConto) As String
        Dim stringa As String = ""
        ' The number has priority, and the description is used only when the number is empty.
        If pContoEsercizio.LinkContoCondominio.LinkConto.Numero <> "" Then
            If pContoEsercizio.LinkContoCondominio.LinkConto.IsBancaPosta() Then
                stringa = stringa & " C/C " & Txt_RimuoviCaratteriIniziali(pContoEsercizio.LinkContoCondominio.LinkConto.Numero, "0"c)
            Else
                stringa = stringa & " n. " & pContoEsercizio.LinkContoCondominio.LinkConto.Numero
            End If
        ElseIf pContoEsercizio.LinkContoCondominio.LinkConto.Descrizione <> "" Then
            ' Leading blanks are stripped from the description before it is appended.
            stringa = Txt_ConcatenaStringa(stringa, Txt_RimuoviCaratteriIniziali(pContoEsercizio.LinkContoCondominio.LinkConto.Descrizione, " "c), ", ", False)
        End If
        Return stringa
    End Function

    ''' <summary>
    ''' Crea una stringa da inserire in una label di un report al livello finanziario
    ''' Se non si intende inserire eventuali dettagli, il contenuto delle stringhe restituite 
    ''' può essere inserito nella Formule dell’oggetto a cui si collega il campo corrente 
    ''' (es Sub Rapporto GroupHeader) opportunamente valorizzate, nell’Header del report stesso. 
    ''' Ad esempio, se non si intende inserire dettagli, scrivere nella formula di Header: 
    ''' CR_InizializzaSottoreportQuadraturaFinanziaria_AggiornaTestoDettaglio(p_DettaglioBanche@, p_Banche())
    ''' </summary>
    ''' <param name="pContoEsercizio">Conto corrente appartenente ad un CEsercizio alla quale è possibile collegare un riferimento alla tabella contabile relativa al documento da visualizzare.</param>
    ''' <param name="pImporto">Importo dell'elemento.</param>
    ''' <remarks>Da chiamare più volte per creare il testo dei dettagli</remarks>
    Public Sub CR_InizializzaSottoreportQuadraturaFinanziaria_AggiornaTestoDettaglio(ByRef pTesto As String, ByRef pContoEsercizio As CPonteEsercizioConto, pImporto As Decimal)
        ' Appends one detail entry to pTesto: the year name on a new line, the account reference
        ' after a space, then the amount after ": ". A zero amount leaves pTesto unchanged.
        If pImporto Then
            ' Without a link only the amount is appended, still after ": ".
            If AssignedAndSet(pContoEsercizio) Then
                pTesto = Txt_ConcatenaStringa(pTesto, pContoEsercizio.LinkEsercizio.Nome, vbCrLf, False)
                pTesto = Txt_ConcatenaStringa(pTesto, CR_Patrimoniale_GetRiferimentoContoEsercizio(pContoEsercizio), " ", False)
            End If
            ' A width of 0 is passed to FormattaValuta, while the balance-sheet helpers use
            ' pLunghezzaValuta.
            pTesto = Txt_ConcatenaStringa(pTesto, FormattaValuta(pImporto, True, 0, " "), ": ", False)
        End If
    End Sub


End Module
