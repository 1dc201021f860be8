' Imports a semicolon-separated cash book into the current exercise's accounting records and
' reports what it did through LOG messages. It reads the file once and looks for a header row
' whose first cell is "num" to learn the column positions. Each numbered row after that is routed
' by the first letter of its "rif." cell: "p" rows become incassi against a person's share, and
' "g" rows become payments on an existing expense. A blank row whose description starts with
' "saldo iniziale" becomes the opening balance. After the loop, the opening balance is dated
' before the first dated row and a "Pareggio" movement is built from a temporary register's final
' balance. Expenses that received withholding-tax payments are then split into a separate
' registration. Registrations are tagged through SysUtils and equivalences, so a rerun finds and
' updates them instead of adding new ones.
Imports TalleRio.FunzioniGlobali

Partial Public Class CImportaDati_PIGC
    Inherits CGestoreImportaDati

    ''' <summary>
    ''' Returns True only when no step set errori; a True result also clears
    ''' FileLibroCassaMovimenti. pMostraProgresso is ignored for files of ten rows or fewer, because
    ''' no progress window is created for them.
    ''' </summary>
    Public Function ImportaLibroCassaMovimenti(ByVal pMostraProgresso As Boolean) As Boolean
        Dim annoRiferimento, meseRiferimento As Integer
        ' Each column index stays at -1 until a header row names that column, and all nine are
        ' reset to -1 on every header row. Rows seen before the first header cannot pass the
        ' data-row test, because that test needs the "num" index.
        Dim indiceColonnaNum As Integer = -1
        Dim indiceColonnaNomePrecedente As Integer = -1
        Dim indiceColonnaFornitore As Integer = -1
        Dim indiceColonnaDescrizione As Integer = -1
        Dim indiceColonnaNumFattura As Integer = -1
        Dim indiceColonnaData As Integer = -1
        Dim indiceColonnaRif As Integer = -1
        Dim indiceColonnaIntervento As Integer = -1
        Dim indiceColonnaIntervento1 As Integer = -1

        Dim testoTagCondomino As String
        Dim msg As CMessaggio

        Dim indice As Integer
        ' These four counters only feed the summary messages at the end. versamenti counts saved
        ' incassi, acconti2 counts opening-balance saves, pagamentiPareggio counts saved pareggio
        ' movements, and acconti counts payments added to expenses.
        Dim versamenti As Integer = 0
        Dim acconti2 As Integer = 0
        Dim pagamentiPareggio As Integer = 0
        Dim acconti As Integer = 0

        Dim testo As String
        Dim ui As CUnitàImmobiliare = Nothing
        Dim condomino As CAnagrafica = Nothing
        Dim errori As Boolean = False
        Dim quotaPersona As CQuotaPersona
        Dim conto As CPonteEsercizioConto
        Dim contoPredefinito As String = ""
        ' Seeded once from a throwaway incasso registration before the loop, then advanced by one
        ' each time a new incasso is given a number.
        Dim numeroRegistrazione As Integer = 0
        Dim registrazioneSpesaPerRitenuta As CRegistrazioneContabile
        Dim registrazione As CRegistrazioneContabile
        Dim pagamento As CRegistrazioneContabile_Pagamento
        Dim dettaglioRegistrazioneContabile As CRegistrazioneContabile_Dettaglio
        Dim tagImportazione As String
        Dim nomeProcedura As String = "Importazione libro cassa"
        Dim indiceIntestazione As Integer
        Dim testoIntestazione As String
        Dim fatturaAssociata As CFattura
        ' Stays Nothing until a "saldo iniziale" row is processed. Once it is set, two things
        ' start: the first dated row after it is captured in ultimaDataIncasso, and the pareggio
        ' work after the loop runs.
        Dim registrazionePareggio As CRegistrazioneContabile = Nothing
        Dim pagamentoPareggio As CRegistrazioneContabile_Pagamento = Nothing

        Me.GetTagImportazione("?", nomeProcedura)

        Dim isCartellaRata As Boolean
        Dim evitaCreazioneMovimento As Boolean
        Dim descrizioneMovimento As String
        Dim tagFattura As String
        Dim statoOperazione As CProgressoOperazione = Nothing
        Dim descCompleta As String
        Dim descCompletaConRitAcc As String
        Dim gruppiRate As CPerCollection
        Dim gruppoRate As CGruppoRate
        Dim scadenza As CGruppoRate_Scadenza
        Dim scadenze As CPerCollection
        Dim serviziPerAnagrafica As CPerCollection, serviziPerContoConsuntivo As CPerCollection, serviziPerContoIncasso As CPerCollection
        Dim aliasAnagrafica As CPerCollection
        Dim equivalenza As CEquivalenza
        ' Despite its name, this holds the date of the first dated data row seen after the
        ' opening-balance row. Once set, it is never overwritten.
        Dim ultimaDataIncasso As Date = Nothing

        ' These two accumulate incassi whose description matched zero rate groups or more than
        ' one. They feed a single warning with the count and the total amount.
        Dim importoNonAssociatoAResiduo As Decimal = 0D
        Dim numeroAssociazioniNonFatte As Integer = 0
        Dim righeFile As List(Of String()) = Nothing
        Dim strData As String
        Dim inseritoSpesa As Boolean

        ' Queue of expense registrations that received a withholding-tax payment but have no
        ' withholding invoice link yet. The withholding split after the loop consumes this queue,
        ' and a Contains check keeps each registration in it only once.
        Dim elencoSpeseConPagamentiSenzaLaFatturaFK As New CPerCollection(GetType(CRegistrazioneContabile), Nothing, Nothing)
        ' Each element is one file line already split on ";" into a string array. Index 0 of each
        ' array is used directly both as the header marker and for the first field.
        righeFile = LeggiFileCSV(FileLibroCassaMovimenti, ";", Nothing)

        Dim tagSpesaRitenuta As String
        Dim esercizio As CEsercizio
        Dim esercizioPrecedente As CEsercizio
        Dim importoRitenutaTotale As Decimal
        Dim distribuzioneSpesaRitenuta As CDistribuzioneSpesa
        Dim pagamentiSpesaGiroconto As CPerCollection
        Dim pagamentoSpesa As CRegistrazioneContabile_Pagamento
        Dim descCompletaAttesa As String
        Dim datiLetti() As String
        Dim numeroRighe As Integer
        Dim tagContoConsuntivo As String
        Dim spesaTrovataNeglincassi As Boolean
        Dim importoManovra As Decimal
        Dim data As Date
        Dim fatturaDaAssociare As String
        Dim tagContoIncasso As String
        Dim saldoFinale As Object

        ' An empty result means the file could not be read. Only a message box is shown then, and
        ' the summary still reports zero counts.
        If righeFile.Count > 0 Then

            ' Both the current exercise and its initial one must resolve before any row is read.
            ' If either is missing, the method goes straight to the summary.
            esercizio = Me.GetEsercizio(nomeProcedura)

            If AssignedAndSet(esercizio) Then

                esercizioPrecedente = Me.GetEsercizioIniziale(esercizio, nomeProcedura)

                If AssignedAndSet(esercizioPrecedente) Then

                    ' All rate groups of the exercise are loaded with their deadlines up front.
                    ' The incasso matching later reads Scadenze.Count and Scadenze(0) for every
                    ' group on every "p" row.
                    gruppiRate = New CPerCollection(GetType(CGruppoRate), Nothing, Nothing)
                    gruppiRate.ListaCondizioni.AggiungiFiltro("", "id_esercizio", " = ", esercizio.Id, "", False, " AND ", "", "", Nothing, Nothing)
                    gruppiRate.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
                    For Each gruppoRate In gruppiRate
                        gruppoRate.Scadenze.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
                    Next
                    ' Registrations with an invoice, loaded against the initial exercise. The "g"
                    ' branch searches this set after the current exercise's consuntivo set.
                    serviziPerAnagrafica = Me.GetRegistrazioniConFattura(Me.LinkCondominio, esercizioPrecedente, True)

                    ' The current exercise's consuntivo and incasso registrations are kept in
                    ' memory. Rows look them up by SysUtils tag, so records imported on an earlier
                    ' run are reused rather than inserted again.
                    serviziPerContoConsuntivo = New CPerCollection(GetType(CRegistrazioneContabile), Nothing, Nothing)
                    serviziPerContoConsuntivo.ListaCondizioni.AggiungiFiltro("", "id_esercizio", " = ", esercizio.Id, "", False, " AND ", "", "", Nothing, Nothing)
                    serviziPerContoConsuntivo.ListaCondizioni.AggiungiFiltro("", "id_tipo", " = ", Me.GetCatalogoConsuntivo.Id, "", False, " AND ", "", "", Nothing, Nothing)
                    serviziPerContoConsuntivo.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

                    serviziPerContoIncasso = New CPerCollection(GetType(CRegistrazioneContabile), Nothing, Nothing)
                    serviziPerContoIncasso.ListaCondizioni.AggiungiFiltro("", "id_esercizio", " = ", esercizio.Id, "", False, " AND ", "", "", Nothing, Nothing)
                    serviziPerContoIncasso.ListaCondizioni.AggiungiFiltro("", "id_tipo", " = ", Me.GetCatalogoIncasso.Id, "", False, " AND ", "", "", Nothing, Nothing)
                    serviziPerContoIncasso.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

                    ' This registration only supplies the next free number. It is then replaced by
                    ' the registrations built for each row and is never saved.
                    registrazione = New CRegistrazioneContabile
                    registrazione.LinkEsercizio = esercizio
                    registrazione.LinkTipo = Me.GetCatalogoIncasso
                    numeroRegistrazione = registrazione.GetNuovoNumeroRegistrazione

                    numeroRighe = righeFile.Count
                    versamenti = 0

                    If numeroRighe <= 10 Then
                        pMostraProgresso = False
                    End If

                    If pMostraProgresso Then
                        statoOperazione = New CProgressoOperazione
                        statoOperazione.Inizializza(True, 0, numeroRighe, 3, False, Nothing, False, Nothing, ContentAlignment.MiddleCenter)
                    End If

                    ' Rows are processed strictly in file order. This order matters because a
                    ' header row must come before its data rows, and the opening balance must come
                    ' before the rows that date it.
                    For indice = 0 To numeroRighe - 1
                        If Not statoOperazione Is Nothing Then
                            statoOperazione.Aggiorna(indice, nomeProcedura, "Dato " + CStr(indice + 1) + "/" + CStr(numeroRighe))
                        End If

                        datiLetti = righeFile(indice)
                        ' The whole row joined with spaces and trimmed serves as the row's
                        ' fingerprint. It is used for the row-level import tag, for equivalence
                        ' lookups, for message references and for the payments' TagVirtuale.
                        Dim elencoDati As List(Of String) = ListOf_ImportaDaVettore(datiLetti)
                        Dim indentificativoDato As String = ListOf_CreaStringaSeparata(elencoDati, " ", False).Trim

                        ' A row is a header when its first cell, trimmed and lowercased, is
                        ' exactly "num". Any other row is treated as data only if the "num" column
                        ' holds a number.
                        testoTagCondomino = datiLetti(0).Trim

                        If testoTagCondomino.ToLower = "num" Then

                            Dim intestazioni() As String = datiLetti

                            indiceColonnaNum = -1
                            indiceColonnaNomePrecedente = -1
                            indiceColonnaFornitore = -1
                            indiceColonnaDescrizione = -1
                            indiceColonnaNumFattura = -1
                            indiceColonnaData = -1
                            indiceColonnaRif = -1
                            indiceColonnaIntervento = -1
                            indiceColonnaIntervento1 = -1

                            ' Header names are matched exactly after trimming and lowercasing, so
                            ' "Entrate" in column 6 sets the entrate index to 6. If a name appears
                            ' twice, the later column wins, and unknown headers are ignored.
                            For indiceIntestazione = 0 To intestazioni.GetUpperBound(0)
                                testoIntestazione = intestazioni(indiceIntestazione).Trim.ToLower

                                Select Case testoIntestazione
                                    Case "num"
                                        indiceColonnaNum = indiceIntestazione
                                    Case "utente servizio"
                                        indiceColonnaNomePrecedente = indiceIntestazione
                                    Case "fornitore"
                                        indiceColonnaFornitore = indiceIntestazione
                                    Case "rif."
                                        indiceColonnaRif = indiceIntestazione
                                    Case "n.fatt"
                                        indiceColonnaNumFattura = indiceIntestazione
                                    Case "data"
                                        indiceColonnaData = indiceIntestazione
                                    Case "entrate"
                                        indiceColonnaIntervento = indiceIntestazione
                                    Case "descrizione"
                                        indiceColonnaDescrizione = indiceIntestazione
                                    Case "uscite"
                                        indiceColonnaIntervento1 = indiceIntestazione
                                End Select
                            Next

                        ElseIf indiceColonnaNum <> -1 AndAlso IsNumeric(datiLetti(indiceColonnaNum)) Then
                            ' One missing required column stops the whole loop with a single
                            ' header message. Rows already processed keep whatever they saved.
                            If indiceColonnaDescrizione = -1 OrElse indiceColonnaNum = -1 OrElse indiceColonnaNomePrecedente = -1 _
                                    OrElse indiceColonnaFornitore = -1 OrElse indiceColonnaRif = -1 OrElse indiceColonnaNumFattura = -1 _
                                      OrElse indiceColonnaData = -1 OrElse indiceColonnaIntervento = -1 _
                                        OrElse indiceColonnaIntervento1 = -1 Then
                                errori = True
                                Me.CreaMessaggioIntestazioniNonValide(nomeProcedura)
                                Exit For
                            End If

                            strData = ""
                            importoManovra = 0

                            ' The entrate cell is read first; only when it is zero is the uscite
                            ' cell read and negated. For example, an empty entrate and an uscite
                            ' of 150 give -150. When the row is shorter than the uscite column,
                            ' the amount stays 0 and the row does nothing further.
                            If UBound(datiLetti, 1) >= indiceColonnaIntervento1 Then
                                importoManovra = CSV_LeggiCampoNumerico(datiLetti(indiceColonnaIntervento), 0)
                                If importoManovra = 0 Then importoManovra = -CSV_LeggiCampoNumerico(datiLetti(indiceColonnaIntervento1), 0)
                            End If

                            'leggo la data
                            data = CSV_LeggiCampoData(datiLetti(indiceColonnaData).Trim, Nothing)

                            ' strData combines the short Italian date with the formatted amount.
                            ' It appears only in message texts and in the description passed to
                            ' the expense search.
                            If data <> Nothing Then
                                strData = FormattaData(data, eTipoFormatoData.eFTD_ItalianoCorto)
                            End If

                            strData = Txt_ConcatenaStringa(strData, FormattaValuta(importoManovra, True, 0, " "), " ", False)

                            ' The capture starts only after the opening balance exists, and it
                            ' runs before the rerun check below. So a dated row that was already
                            ' imported on an earlier run still counts.
                            If data <> Nothing AndAlso Not registrazionePareggio Is Nothing AndAlso ultimaDataIncasso = Nothing Then
                                ultimaDataIncasso = data
                            End If

                            ' The "rif." cell, with its spaces removed, yields the account-level
                            ' import tag. The "fornitore" cell holds the counterpart's name, which
                            ' is used for the anagrafica lookup.
                            tagContoConsuntivo = datiLetti(indiceColonnaRif).Trim
                            tagImportazione = Me.GetTagImportazione(esercizio, tagContoConsuntivo.Replace(" ", ""), nomeProcedura)
                            tagContoIncasso = datiLetti(indiceColonnaFornitore).Trim

                            ' Rerun guard. If a payment tagged with this row's fingerprint tag was
                            ' already imported, the row is skipped whole. Note that
                            ' testoTagCondomino is reused here and below for unrelated strings.
                            testoTagCondomino = Me.GetTagImportazione(esercizio, indentificativoDato, nomeProcedura)
                            pagamento = GetOggettoImportato(GetType(CRegistrazioneContabile_Pagamento), testoTagCondomino, False, nomeProcedura, "")
                            If AssignedAndSet(pagamento) Then
                                Continue For
                            End If

                            descrizioneMovimento = datiLetti(indiceColonnaDescrizione).Trim
                            ' The test strips spaces and case before comparing. For example,
                            ' "Ritenuta d' acconto relativa a FT 5" becomes
                            ' "ritenutad'accontorelativaaft5" and is flagged.
                            Dim isRitAccRelativaAFattura As Boolean = descrizioneMovimento.ToLower.Replace(" ", "").StartsWith("ritenutad'acconto")

                            tagSpesaRitenuta = ""

                            ' Rows with a zero amount, including a zero "saldo iniziale" row,
                            ' change nothing.
                            If importoManovra <> 0 Then

                                ' "p" rows are incassi from a person. The person comes from
                                ' "fornitore", the unit from "utente servizio", and the share
                                ' links the two for this exercise.
                                If tagContoConsuntivo.ToLower.StartsWith("p") Then

                                    Dim descCompletaCondo As String = ""

                                    testoTagCondomino = tagContoIncasso
                                    ' The person lookup gets the unit text and the row fingerprint
                                    ' as extra context. If it resolves nothing, the row sets
                                    ' errori and is skipped.
                                    condomino = GetAnagrafica(tagContoIncasso, nomeProcedura, True, datiLetti(indiceColonnaNomePrecedente).Trim, False, indentificativoDato)
                                    If AssignedAndSet(condomino) Then

                                        testoTagCondomino = datiLetti(indiceColonnaNomePrecedente).Trim
                                        ' The unit is resolved from the "utente servizio" text for
                                        ' the person just found. Without a unit, no share can be
                                        ' found, so the row fails.
                                        ui = Me.GetUIPerInterno(testoTagCondomino, nomeProcedura, True, condomino, indentificativoDato)

                                        If AssignedAndSet(ui) Then
                                            ui.CalcolaCodiceEdificioCodiceScalaInterno(testoTagCondomino)
                                            descCompletaCondo = condomino.RagioneSociale + " - " + testoTagCondomino
                                            Me.GetTagImportazioneQuotaPersona(esercizio.Id, condomino.Id, ui.Id, nomeProcedura, Nothing)
                                            Me.GetTagImportazioneQuotaPersona(esercizio.Id, condomino.Id, ui.Id, nomeProcedura, Nothing)
                                            ' The share's description combines the person's name,
                                            ' the unit text and the fingerprint, separated by a
                                            ' line break.
                                            quotaPersona = Me.GetQuotaPersona(esercizio, condomino, ui, Nothing, descCompletaCondo + vbCrLf + indentificativoDato, True, nomeProcedura)

                                            If AssignedAndSet(quotaPersona) Then

                                                ' An incasso with the same "rif."-based tag is
                                                ' looked for in the preloaded set. When one is
                                                ' found, this row writes nothing; only a debugging
                                                ' check runs to see whether it has a payment
                                                ' carrying the tag.
                                                registrazione = serviziPerContoIncasso.TrovaIlPrimoDalValoreDelCampo("SysUtils", tagImportazione, True, "", False, "")

                                                If registrazione Is Nothing Then
                                                    registrazione = New CRegistrazioneContabile
                                                    registrazione.LinkEsercizio = esercizio
                                                    registrazione.LinkTipo = Me.GetCatalogoIncasso
                                                    registrazione.SysUtils = tagImportazione
                                                    registrazione.Data = data
                                                    registrazione.LinkAnagraficaIncasso = condomino
                                                    registrazione.Descrizione = descrizioneMovimento

                                                    ' The registration is completed before its detail
                                                    ' and payment are added, so both attach to a fully
                                                    ' initialised header.
                                                    Me.CompletaRegistrazioneContabile(registrazione)

                                                    ' A single detail carries the whole amount and is
                                                    ' bound to the share. The rate link set later goes
                                                    ' on this same detail.
                                                    dettaglioRegistrazioneContabile = registrazione.Dettagli.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
                                                    dettaglioRegistrazioneContabile.SysUtils = tagImportazione
                                                    dettaglioRegistrazioneContabile.LinkQuota = quotaPersona
                                                    dettaglioRegistrazioneContabile.Importo = importoManovra

                                                    isCartellaRata = False
                                                    scadenze = New CPerCollection(GetType(CGruppoRate_Scadenza), Nothing, Nothing)
                                                    ' Matching against rate groups uses the
                                                    ' registration's description, lowercased, with every
                                                    ' space removed.
                                                    Dim descrizione As String = registrazione.Descrizione.ToLower.Replace(" ", "")
                                                    For Each gruppoRate In gruppiRate
                                                        isCartellaRata = False
                                                        ' Only groups with exactly one deadline can match,
                                                        ' and that deadline becomes the candidate. Groups
                                                        ' with several deadlines are skipped, and only a
                                                        ' debugging session breaks on them.
                                                        If gruppoRate.Scadenze.Count = 1 Then
                                                            ' The first two attempts compare the group's
                                                            ' cash-book text, built in two variants, with the
                                                            ' spaceless description through TXT_Uguale.
                                                            testo = TrasformaDescrizioneRataInDescrizioneLibroCassa(gruppoRate.Descrizione, False, False)
                                                            If TXT_Uguale(testo, descrizione, True, False, 10) Then
                                                                isCartellaRata = True
                                                            Else
                                                                testo = TrasformaDescrizioneRataInDescrizioneLibroCassa(gruppoRate.Descrizione, True, False)
                                                                If TXT_Uguale(testo, descrizione, True, False, 10) Then
                                                                    isCartellaRata = True
                                                                Else

                                                                    ' The fallback keeps the spaces but collapses one
                                                                    ' level of double spaces. A leading "saldo" is cut
                                                                    ' off by dropping its five characters, except when
                                                                    ' the text starts with "saldo precedente".
                                                                    Dim descConfrontata As String = registrazione.Descrizione.ToLower.Replace("  ", " ")
                                                                    If Not descConfrontata.StartsWith("saldo precedente") AndAlso descConfrontata.StartsWith("saldo") Then descConfrontata = descConfrontata.Substring(5)

                                                                    testo = TrasformaDescrizioneRataInDescrizioneLibroCassa(gruppoRate.Descrizione, False, False)
                                                                    testoTagCondomino = testo.ToLower
                                                                    If testoTagCondomino <> "" AndAlso descConfrontata <> "" Then
                                                                        ' This is a prefix match in either direction that
                                                                        ' requires a space after the shorter text. So "rata
                                                                        ' 1" matches "rata 1 gennaio" but not "rata 10".
                                                                        If testoTagCondomino.StartsWith(descConfrontata + " ") _
                                                                            OrElse descConfrontata.StartsWith(testoTagCondomino + " ") Then
                                                                            isCartellaRata = True
                                                                            GoTo fineAssociaGruppoRata
                                                                        End If
                                                                    End If

                                                                    testo = TrasformaDescrizioneRataInDescrizioneLibroCassa(gruppoRate.Descrizione, True, False)
                                                                    testoTagCondomino = testo.ToLower
                                                                    If testoTagCondomino <> "" AndAlso descConfrontata <> "" Then
                                                                        ' This variant has no space boundary, so a group
                                                                        ' text "rata 1" also matches "rata 10". Keep this in
                                                                        ' mind when reordering the tests, because the first
                                                                        ' hit jumps past the rest.
                                                                        If testoTagCondomino.StartsWith(descConfrontata) _
                                                                            OrElse descConfrontata.StartsWith(testoTagCondomino) Then
                                                                            isCartellaRata = True
                                                                            GoTo fineAssociaGruppoRata
                                                                        End If
                                                                    End If

                                                                    testo = TrasformaDescrizioneRataInDescrizioneLibroCassa(gruppoRate.Descrizione, False, True)
                                                                    testoTagCondomino = testo.ToLower
                                                                    If testoTagCondomino <> "" AndAlso descConfrontata <> "" Then
                                                                        ' The third variant requires the boundary only when
                                                                        ' the description is the shorter text.
                                                                        If testoTagCondomino.StartsWith(descConfrontata + " ") OrElse descConfrontata.StartsWith(testoTagCondomino) Then
                                                                            isCartellaRata = True
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If

' Reached either by falling through all tests or by jumping here from the first fallback hit.
' isCartellaRata holds the outcome for the current group.
fineAssociaGruppoRata:

                                                            If isCartellaRata Then
                                                                ' Every matching group adds its only deadline, so
                                                                ' one description can collect several candidates.
                                                                scadenze.AggiungiNuovo(gruppoRate.Scadenze(0), -1, Nothing, True, Nothing, True)
                                                            End If

                                                        ElseIf MainController.IsDebugging() Then
                                                            Debugger.Break()
                                                        End If
                                                    Next

                                                    ' The rate is linked only when exactly one deadline
                                                    ' matched. With zero or several matches, the incasso
                                                    ' is saved without a rate, and it is counted and
                                                    ' totalled for the "versamenti da associare"
                                                    ' warning.
                                                    If scadenze.Count = 1 Then
                                                        scadenza = scadenze(0)
                                                        dettaglioRegistrazioneContabile.LinkGruppoRate = scadenza.LinkGruppoRate
                                                        dettaglioRegistrazioneContabile.NumeroRata = scadenza.Numero
                                                    Else
                                                        If MainController.IsDebugging() Then
                                                            If scadenze.Count > 1 Then
                                                                Debugger.Break()
                                                            End If
                                                        End If

                                                        numeroAssociazioniNonFatte += 1
                                                        importoNonAssociatoAResiduo += importoManovra
                                                    End If

                                                    ' The bank or cash account is resolved by name from
                                                    ' contoPredefinito. Payments from every row go to
                                                    ' that same account.
                                                    conto = Me.GetContoEsercizioBancaCassa_DaNome(esercizio, contoPredefinito)
                                                    pagamento = Me.CreaPagamento(registrazione, conto)
                                                    pagamento.Data = data

                                                    ' A row without a date takes the exercise start
                                                    ' date, and the value date always copies the final
                                                    ' payment date.
                                                    If pagamento.Data = Nothing Then pagamento.Data = esercizio.DataInizio
                                                    pagamento.DataValuta = pagamento.Data

                                                    ' The payment carries the same "rif."-based tag as
                                                    ' its registration and detail.
                                                    pagamento.SysUtils = tagImportazione
                                                    pagamento.Importo = importoManovra

                                                    If Not AssignedAndSet(registrazione) Then
                                                        'assegna eventualmente un numero di default
                                                        registrazione.Numero = numeroRegistrazione
                                                        numeroRegistrazione += 1
                                                    End If

                                                    ' Saving happens only when something changed.
                                                    ' Throughout this method, a Persisti result of 0 is
                                                    ' treated as success, and any other value logs an
                                                    ' error and sets errori.
                                                    If registrazione.State <> PerState.psNoModificato Then
                                                        If registrazione.Persisti(True, True, False, Nothing, False, True, True) = 0 Then
                                                            versamenti = versamenti + 1
                                                        Else
                                                            msg = New CMessaggio(My.Resources.Lvw_Errore16, "Errore memorizzazione incasso " + indentificativoDato, nomeProcedura, "", False)
                                                            LOG.Add(msg)
                                                            errori = True
                                                        End If
                                                    End If

                                                ElseIf MainController.IsDebugging() AndAlso registrazione.Pagamenti.TrovaIlPrimoDalValoreDelCampoTestualeSenzaSpazi("SysUtils", tagImportazione, False) Is Nothing Then
                                                    ' Under a debugger only, this breaks when an incasso
                                                    ' found by tag has no payment carrying the tag.
                                                    ' Outside debugging, the row is silently left as it
                                                    ' is.
                                                    Debugger.Break()
                                                End If
                                            Else
                                                ' No share for this person and unit: the row is not
                                                ' imported.
                                                errori = True
                                            End If
                                        Else
                                            ' No unit resolved for this person: the row is not
                                            ' imported.
                                            errori = True
                                        End If
                                    Else
                                        'condomino non valido
                                        errori = True
                                    End If

                                ElseIf tagContoConsuntivo.ToLower.StartsWith("g") Then
                                    'qui sono tutti i movimenti che hanno come conto un fornitore
                                    registrazione = Nothing
                                    ' These flags are reset per "g" row. inseritoSpesa means the
                                    ' expense came from a stored equivalence.
                                    ' spesaTrovataNeglincassi means a problem was already
                                    ' reported, which suppresses the generic messages further
                                    ' down. evitaCreazioneMovimento means the matched expense is
                                    ' rejected.
                                    inseritoSpesa = False
                                    spesaTrovataNeglincassi = False
                                    evitaCreazioneMovimento = False

                                    ' Expense amounts are flipped so that an uscita of 150, read
                                    ' as -150, is paid as +150 on the expense.
                                    importoManovra = -importoManovra

                                    fatturaDaAssociare = datiLetti(indiceColonnaNumFattura).Trim

                                    ' A missing invoice number becomes "0". In the invoice check
                                    ' below, "0" counts as "no invoice given".
                                    If fatturaDaAssociare = "" Then fatturaDaAssociare = "0"

                                    associatoAInterco = False
                                    ' When "utente servizio" contains "int." (spaces removed,
                                    ' lowercased) and is not "tutti", the expense is tied to a
                                    ' unit holder. Supplier lookup is then skipped, and the
                                    ' holder-name check is used instead.
                                    testoTagCondomino = datiLetti(indiceColonnaNomePrecedente).Replace(" ", "").ToLower
                                    If testoTagCondomino <> "" AndAlso testoTagCondomino <> "tutti" AndAlso testoTagCondomino.ToLower.IndexOf("int.") <> -1 Then
                                        associatoAInterco = True
                                    End If

                                    ' Stored equivalences are consulted first, by the "rif." tag
                                    ' and then by the row fingerprint. These are the keys recorded
                                    ' by the warnings below, so a manual association made after
                                    ' one run is picked up on the next.
                                    If registrazione Is Nothing Then
                                        equivalenza = MainGestoreEquivalenze.GetEquivalenza(tagImportazione, Me.GetRiferimentoOrigine, GetType(CRegistrazioneContabile))
                                        If Not equivalenza Is Nothing Then
                                            registrazione = equivalenza.LinkOggettoPadre
                                            If AssignedAndSet(registrazione) Then
                                                inseritoSpesa = True
                                            End If
                                        End If
                                    End If

                                    If registrazione Is Nothing Then
                                        equivalenza = MainGestoreEquivalenze.GetEquivalenza(indentificativoDato, Me.GetRiferimentoOrigine, GetType(CRegistrazioneContabile))
                                        If Not equivalenza Is Nothing Then
                                            registrazione = equivalenza.LinkOggettoPadre
                                            If AssignedAndSet(registrazione) Then
                                                inseritoSpesa = True
                                            End If
                                        End If
                                    End If

                                    ' Without an equivalence, the tag is searched in the current
                                    ' consuntivo registrations first, then in the invoice
                                    ' registrations of the initial exercise.
                                    If registrazione Is Nothing Then
                                        'cerco una registrazione contabile
                                        'prima di inserire una nuova registrazione contabile devo verificare 
                                        'che non sia già stata inserita
                                        registrazione = serviziPerContoConsuntivo.TrovaIlPrimoDalValoreDelCampo("SysUtils", tagImportazione, True, "", False, "")
                                        If registrazione Is Nothing Then _
                                            registrazione = serviziPerAnagrafica.TrovaIlPrimoDalValoreDelCampo("SysUtils", tagImportazione, True, "", False, "")
                                    End If

                                    ' Every check below is skipped for expenses taken from an
                                    ' equivalence. A manual association is accepted as it stands.
                                    If Not inseritoSpesa Then
                                        condomino = Nothing
                                        'leggo prima il fornitore
                                        testoTagCondomino = tagContoIncasso
                                        ' The supplier is looked up only when nothing was found by
                                        ' tag and the row is not tied to a unit holder.
                                        If registrazione Is Nothing AndAlso Not associatoAInterco Then

                                            If testoTagCondomino <> "" Then
                                                condomino = GetAnagrafica(tagContoIncasso, nomeProcedura, True, "", True, indentificativoDato)
                                                ' An unknown supplier ends the row here. The flag
                                                ' stops the later "impossibile identificare" message
                                                ' from reporting the same row again.
                                                If Not AssignedAndSet(condomino) Then
                                                    registrazione = Nothing
                                                    spesaTrovataNeglincassi = True
                                                    errori = True
                                                End If
                                            End If

                                            If Not spesaTrovataNeglincassi AndAlso registrazione Is Nothing AndAlso AssignedAndSet(condomino) Then
                                                ' The search tries the initial exercise's invoice
                                                ' registrations first, then the current consuntivo
                                                ' registrations, with a different boolean argument
                                                ' for each. The combined date, rif. and description
                                                ' text is passed along for the search's own
                                                ' reporting.
                                                registrazione = Me.GetSpesaRendiconto(serviziPerAnagrafica, Nothing, fatturaDaAssociare, condomino, nomeProcedura, indentificativoDato, tagImportazione, "", False, False, eRisultatoRicerca.NonDefinito, strData + " - " + tagContoConsuntivo + " - " + descrizioneMovimento, isRitAccRelativaAFattura)

                                                If registrazione Is Nothing Then
                                                    registrazione = Me.GetSpesaRendiconto(serviziPerContoConsuntivo, Nothing, fatturaDaAssociare, condomino, nomeProcedura, indentificativoDato, tagImportazione, "", True, False, eRisultatoRicerca.NonDefinito, strData + " - " + tagContoConsuntivo + " - " + descrizioneMovimento, isRitAccRelativaAFattura)

                                                    ' Both searches failed. The row is treated as
                                                    ' already reported, so no second message follows.
                                                    If registrazione Is Nothing Then
                                                        spesaTrovataNeglincassi = True
                                                        errori = True
                                                    End If
                                                End If
                                            End If
                                        End If

                                        If Not registrazione Is Nothing Then
                                            descCompleta = ""
                                            ' descCompletaConRitAcc is the row's "invoice number +
                                            ' supplier". It is compared with the registration's
                                            ' "invoice number + name" below.
                                            descCompletaConRitAcc = fatturaDaAssociare + " " + tagContoIncasso
                                            tagFattura = descrizioneMovimento
                                            If isRitAccRelativaAFattura Then
                                                ' For withholding rows, the "ritenuta d'acconto
                                                ' relativa a" prefix is removed from the spaceless
                                                ' lowercased text. For example, "Ritenuta d'acconto
                                                ' relativa a FT 12" gives "ft12".
                                                tagFattura = descrizioneMovimento.ToLower.Replace(" ", "").Replace("ritenutad'accontorelativaa", "")
                                            End If

                                            fatturaAssociata = registrazione.GetFattura(True)
                                            descCompleta = ""
                                            ' When the registration's invoice number equals the
                                            ' row's, ignoring case and spaces, the registration is
                                            ' accepted without further checks. Otherwise
                                            ' descCompleta is built from the registration's
                                            ' invoice, or stays empty when there is none.
                                            If fatturaAssociata Is Nothing OrElse fatturaAssociata.Numero.ToLower.Replace(" ", "") <> fatturaDaAssociare.ToLower.Replace(" ", "") Then
                                                If Not fatturaAssociata Is Nothing Then descCompleta = fatturaAssociata.Numero + " " + fatturaAssociata.LinkAnagrafica.RagioneSociale

                                                ' For rows tied to a unit holder, the registration
                                                ' starts out rejected. It is reinstated when any
                                                ' detail's share belongs to someone whose spaceless,
                                                ' lowercased name is a prefix of the row's supplier
                                                ' text, or the other way round.
                                                If associatoAInterco Then
                                                    evitaCreazioneMovimento = True
                                                    Dim intestario As String = tagContoIncasso.Replace(" ", "").ToLower

                                                    For Each dettaglioRegistrazioneContabile In registrazione.Dettagli
                                                        If AssignedAndSet(dettaglioRegistrazioneContabile.LinkQuota) Then
                                                            Dim intestazionePresunta As String = dettaglioRegistrazioneContabile.LinkQuota.LinkAnagrafica.RagioneSociale.Replace(" ", "").ToLower
                                                            If intestazionePresunta.StartsWith(intestario) Or intestario.StartsWith(intestazionePresunta) Then
                                                                evitaCreazioneMovimento = False
                                                                GoTo dopo_intestario
                                                            End If

                                                            'ora come ultima chance, verifico gli alias...
                                                            aliasAnagrafica = MainGestoreEquivalenze.GetEquivalenze(tagContoIncasso, Me.GetRiferimentoOrigine, GetType(CAnagrafica))

                                                            If Not fatturaAssociata Is Nothing Then
                                                                For Each equivalenza In aliasAnagrafica
                                                                    descCompleta = fatturaAssociata.Numero + " " + equivalenza.ValoreStringa
                                                                    'dico che se una delle registrazioni ha la medesima intestazione, allora non è da creare il movimento...
                                                                    If TXT_Uguale(descCompletaConRitAcc, descCompleta, True, False, 10) Then
                                                                        evitaCreazioneMovimento = False
                                                                        GoTo dopo_intestario_con_alias
                                                                    End If
                                                                Next
                                                            End If
dopo_intestario_con_alias:

                                                            ' The first detail that reinstates the registration
                                                            ' ends the scan over the details.
                                                            If Not evitaCreazioneMovimento Then
                                                                GoTo dopo_intestario
                                                            End If
                                                        End If
                                                    Next

dopo_intestario:
                                                    ' A failed name check rejects the expense only when
                                                    ' the amounts differ. When the row pays exactly the
                                                    ' registration's total, the registration is kept
                                                    ' anyway.
                                                    If evitaCreazioneMovimento AndAlso importoManovra <> registrazione.Importo Then
                                                        'salto la spesa perchè risulta associata ad una anagrafica diversa
                                                        'quindi non devo creare il movimento...
                                                        'In pratica salto la spesa
                                                        testoTagCondomino = cCODERR_SpesaNominativoNonTrovato + " - il movimento " + tagContoConsuntivo + " " + FormattaValuta(importoManovra, True, 0, " ") + "  presente nel libro cassa è stato ignorato: "
                                                        testoTagCondomino = testoTagCondomino + "il nominativo " + tagContoIncasso + " non è presente nella spesa " + CStr(registrazione.Numero) + " inserita nell'esercizio " + esercizio.NomeEsteso

                                                        msg = New CMessaggio(My.Resources.Lvw_WarningRed16, testoTagCondomino, nomeProcedura, "", False)
                                                        msg.RiferimentiAggiuntivi = indentificativoDato
                                                        msg.InizializzaEquivalenza(tagContoIncasso, Me.GetRiferimentoOrigine, GetType(CAnagrafica), Nothing)
                                                        LOG_AggiungiMessaggio(LOG, msg, 999, StringSplitOptions.RemoveEmptyEntries, -1)

                                                        testoTagCondomino = cCODERR_SpesaNonAssociata + " - il movimento " + tagContoConsuntivo + " " + FormattaValuta(importoManovra, True, 0, " ") + " presente nel libro cassa è stato ignorato:" + vbCrLf
                                                        testoTagCondomino += "associare manualmente questo pagamento con una spesa inserita nel rendiconto"

                                                        msg = New CMessaggio(My.Resources.Lvw_WarningRed16, testoTagCondomino, nomeProcedura, "", False)
                                                        msg.RiferimentiAggiuntivi = indentificativoDato
                                                        msg.InizializzaEquivalenza(tagImportazione, Me.GetRiferimentoOrigine, GetType(CRegistrazioneContabile), registrazione)
                                                        LOG_AggiungiMessaggio(LOG, msg, 999, StringSplitOptions.RemoveEmptyEntries, -1)
                                                        errori = True
                                                        registrazione = Nothing
                                                        spesaTrovataNeglincassi = True

                                                    End If

                                                ElseIf Not TXT_Uguale(descCompletaConRitAcc, descCompleta, True, False, 10) Then
                                                    ' Outside the unit-holder case, a mismatch on
                                                    ' "invoice number + name" rejects the registration
                                                    ' whenever the row gives an invoice number or the
                                                    ' registration has an invoice. An alias of the
                                                    ' supplier can still reinstate it, but only when an
                                                    ' invoice exists.
                                                    If fatturaDaAssociare <> "0" OrElse Not fatturaAssociata Is Nothing Then
                                                        evitaCreazioneMovimento = True
                                                        If Not fatturaAssociata Is Nothing Then
                                                            For Each equivalenza In MainGestoreEquivalenze.GetEquivalenze(condomino)
                                                                descCompleta = fatturaAssociata.Numero + " " + equivalenza.ValoreStringa
                                                                If TXT_Uguale(descCompletaConRitAcc, descCompleta, True, False, 10) Then
                                                                    evitaCreazioneMovimento = False
                                                                    Exit For
                                                                End If
                                                            Next
                                                        End If
                                                        ' This rejection logs nothing by itself. The row
                                                        ' then falls through to the "impossibile
                                                        ' identificare la spesa" error, because
                                                        ' spesaTrovataNeglincassi is still False.
                                                        If evitaCreazioneMovimento Then registrazione = Nothing

                                                    End If
                                                End If
                                            End If

                                            If Not registrazione Is Nothing AndAlso fatturaAssociata Is Nothing Then
                                                If Not registrazione.HaQuestaDescrizione(tagFattura, True, True) Then

                                                End If
                                            End If
                                        End If
                                    End If

                                    If Not registrazione Is Nothing Then
                                        ' A payment is added only while the expense still has a
                                        ' residual, unless it came from a stored equivalence. In
                                        ' that case it is added even when fully paid.
                                        If registrazione.Residuo <> 0 Or inseritoSpesa Then

                                            Dim datiNonAnagrafici As String
                                            ' The row fingerprint tag decides whether this exact
                                            ' cash-book line already has a payment on the expense,
                                            ' so a rerun adds no duplicate.
                                            datiNonAnagrafici = Me.GetTagImportazione(esercizio, indentificativoDato, nomeProcedura)

                                            If registrazione.Pagamenti.TrovaIlPrimoDalValoreDelCampoTestualeSenzaSpazi("sysutils", datiNonAnagrafici, True) Is Nothing Then
                                                conto = Me.GetContoEsercizioBancaCassa_DaNome(esercizio, contoPredefinito)
                                                pagamento = Me.CreaPagamento(registrazione, conto)
                                                pagamento.Data = data

                                                If pagamento.Data = Nothing Then pagamento.Data = esercizio.DataInizio
                                                pagamento.DataValuta = pagamento.Data

                                                pagamento.SysUtils = tagImportazione
                                                ' SysUtils ends up holding the "rif."-based tag with
                                                ' the row fingerprint tag added through the "|"
                                                ' separator. The rerun check above searches this
                                                ' field for the fingerprint tag.
                                                pagamento.SysUtils = TestoValore_SetStringa(pagamento.SysUtils, datiNonAnagrafici, "|")
                                                pagamento.Importo = importoManovra
                                                ' TagVirtuale keeps the raw fingerprint. The
                                                ' withholding split below gathers these fingerprints
                                                ' as the reference shown when that split fails.
                                                pagamento.TagVirtuale = indentificativoDato

                                                ' The row description is copied to the payment for
                                                ' withholding rows. The withholding split later
                                                ' selects payments by this description, so it must
                                                ' start with "ritenuta d'acconto".
                                                If registrazione.Descrizione = "" OrElse isRitAccRelativaAFattura Then
                                                    pagamento.Descrizione = descrizioneMovimento
                                                End If

                                                If registrazione.State <> PerState.psNoModificato Then
                                                    If registrazione.Persisti(True, True, False, Nothing, False, True, True) = 0 Then
                                                        acconti = acconti + 1
                                                        ' A withholding payment queues its expense for
                                                        ' splitting, unless the expense already has a
                                                        ' withholding invoice link or is already queued.
                                                        If isRitAccRelativaAFattura AndAlso Not AssignedAndSet(registrazione.LinkFatturaRitenutaAcconto) _
                                                        AndAlso Not elencoSpeseConPagamentiSenzaLaFatturaFK.Contains(registrazione) Then
                                                            elencoSpeseConPagamentiSenzaLaFatturaFK.AggiungiNuovo(registrazione, -1, Nothing, True, Nothing, True)
                                                        End If

                                                    Else
                                                        msg = New CMessaggio(My.Resources.Lvw_Errore16, "Errore memorizzazione pagamento " + indentificativoDato, nomeProcedura, "", False)
                                                        LOG.Add(msg)
                                                        errori = True
                                                    End If
                                                End If
                                            End If

                                        ElseIf Not spesaTrovataNeglincassi Then
                                            ' The expense was found but has no residual, and no
                                            ' earlier message covered it. The payment is not
                                            ' added, and the user is asked to associate it by
                                            ' hand.
                                            If MainController.IsDebugging() Then
                                                Debugger.Break()
                                            End If

                                            testoTagCondomino = cCODERR_SpesaNonAssociata + " - " + strData + " - "
                                            If fatturaDaAssociare <> "" Then testoTagCondomino = testoTagCondomino + " doc. n. " + fatturaDaAssociare
                                            testoTagCondomino = testoTagCondomino + " - " + descrizioneMovimento + ": associare questo pagamento alla registrazione contabile"

                                            msg = New CMessaggio(My.Resources.Lvw_Errore16, testoTagCondomino, nomeProcedura, "", False)
                                            msg.RiferimentiAggiuntivi = indentificativoDato
                                            ' The equivalence is recorded on the row fingerprint.
                                            ' That is the second key the equivalence lookup reads,
                                            ' so the manual association takes effect on a rerun.
                                            msg.InizializzaEquivalenza(indentificativoDato, Me.GetRiferimentoOrigine, GetType(CRegistrazioneContabile), Nothing)
                                            LOG_AggiungiMessaggio(LOG, msg, 999, StringSplitOptions.RemoveEmptyEntries, -1)
                                            errori = True
                                        End If

                                    ElseIf Not spesaTrovataNeglincassi Then
                                        If MainController.IsDebugging() Then
                                            Debugger.Break()
                                        End If
                                        ' No expense was found, or the one found was rejected
                                        ' without a message. The text states that the row's "rif."
                                        ' could not be identified in this budget or in the
                                        ' residuals.
                                        testoTagCondomino = cCODERR_SpesaNonAssociata + " - impossibile identificare la spesa " + tagContoConsuntivo + " In questo bilancio o nei residui"
                                        msg = New CMessaggio(My.Resources.Lvw_Errore16, testoTagCondomino, nomeProcedura, "", False)
                                        msg.RiferimentiAggiuntivi = indentificativoDato
                                        msg.InizializzaEquivalenza(indentificativoDato, Me.GetRiferimentoOrigine, GetType(CRegistrazioneContabile), Nothing)
                                        LOG_AggiungiMessaggio(LOG, msg, 999, StringSplitOptions.RemoveEmptyEntries, -1)

                                        errori = True
                                    End If

                                ElseIf tagContoConsuntivo = "" AndAlso tagContoIncasso = "" AndAlso data = Nothing _
                                    AndAlso descrizioneMovimento.Trim.ToLower.StartsWith("saldo iniziale") Then

                                    ' Opening-balance row: "rif.", "fornitore" and date are all
                                    ' empty, and the description starts with "saldo iniziale".
                                    contoPredefinito = ""
                                    conto = Me.GetContoEsercizioBancaCassa_DaNome(esercizio, contoPredefinito)

                                    ' The tag built from "saldoiniziale" and the account name lets
                                    ' a rerun find and update the same opening movement instead of
                                    ' adding another.
                                    tagImportazione = Me.GetTagImportazione(esercizio, "saldoiniziale" + contoPredefinito, nomeProcedura)

                                    registrazionePareggio = GetOggettoImportato(GetType(CRegistrazioneContabile), tagImportazione, False, nomeProcedura, indentificativoDato)
                                    If Not AssignedAndSet(registrazionePareggio) Then
                                        registrazionePareggio = New CRegistrazioneContabile
                                        registrazionePareggio.LinkEsercizio = esercizio
                                        registrazionePareggio.Descrizione = descrizioneMovimento
                                        registrazionePareggio.SysUtils = tagImportazione
                                        registrazionePareggio.LinkTipo = Me.GetCatalogoMovimento
                                        ' A new opening movement starts the day before the
                                        ' exercise begins, with one payment on the cash or bank
                                        ' account. After the loop, it may move earlier still.
                                        registrazionePareggio.Data = esercizio.DataInizio.AddDays(-1)
                                        pagamentoPareggio = registrazionePareggio.Pagamenti.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
                                        pagamentoPareggio.InizializzaDaRegistrazioneContabile(Nothing, Nothing, Nothing, conto, Nothing, -999999)
                                    Else
                                        pagamentoPareggio = registrazionePareggio.Pagamenti(0)
                                    End If
                                    ' The amount is overwritten from the row every time. If
                                    ' several "saldo iniziale" rows exist, the last one processed
                                    ' sets the final amount.
                                    registrazionePareggio.Importo = importoManovra
                                    pagamentoPareggio.Importo = registrazionePareggio.Importo
                                    If registrazionePareggio.State <> PerState.psNoModificato Then
                                        If registrazionePareggio.Persisti(True, True, False, Nothing, False, True, True) = 0 Then
                                            acconti2 = acconti2 + 1
                                        Else
                                            msg = New CMessaggio(My.Resources.Lvw_Errore16, cCODERR_PersistiFallito + " - errore salvataggio saldo iniziale " + indentificativoDato, nomeProcedura, "", False)
                                            LOG.Add(msg)
                                            errori = True
                                        End If
                                    End If

                                End If
                            End If

                        End If

                    Next

                    ' The work after the loop depends on an opening-balance row having been
                    ' processed. Without one, there is no date adjustment and no pareggio
                    ' movement.
                    If AssignedAndSet(registrazionePareggio) Then
                        ' The opening movement must precede the first later dated row. For
                        ' example, with the balance on 31/12 and the first later row dated 15/12,
                        ' the movement and its payment move to 14/12.
                        If ultimaDataIncasso <> Nothing AndAlso registrazionePareggio.Data >= ultimaDataIncasso Then
                            registrazionePareggio.Data = ultimaDataIncasso.AddDays(-1)
                            pagamentoPareggio = registrazionePareggio.Pagamenti(0)
                            pagamentoPareggio.Data = registrazionePareggio.Data
                            pagamentoPareggio.DataValuta = registrazionePareggio.Data
                            If registrazionePareggio.State <> PerState.psNoModificato Then
                                If registrazionePareggio.Persisti(True, True, False, Nothing, False, True, True) = 0 Then
                                    ' A save here counts as one opening-balance update only when
                                    ' none was counted during the loop.
                                    If acconti2 = 0 Then acconti2 = 1
                                Else
                                    msg = New CMessaggio(My.Resources.Lvw_Errore16, cCODERR_PersistiFallito + " - errore aggiornamento della data del movimenti di saldo iniziale " + indentificativoDato, nomeProcedura, "", False)
                                    LOG.Add(msg)
                                    errori = True
                                End If
                            End If
                        End If

                        'creo la registrazione di pareggio
                        Dim registroDiComodo As New CRegistroContabilità With {.DataInizio = "01/01/1900"}
                        registroDiComodo.Condomini.AggiungiNuovo(esercizio.LinkCondominio, -1, Nothing, True, Nothing, True)
                        registroDiComodo.InizializzaEserciziPagamenti_DaPrecedenti(esercizio, False)
                        registroDiComodo.ContiCorrenti.AggiungiNuovo(pagamentoPareggio.LinkContoEsercizio.LinkContoCondominio.LinkConto, -1, Nothing, True, Nothing, True)

                        Dim registrazioneCassa As CRegistrazioneContabile
                        Dim pagamentoCassa As CRegistrazioneContabile_Pagamento

                        saldoFinale = registroDiComodo.SaldoFinale

                        ' The tag is built from the account's description, so each account gets
                        ' exactly one pareggio movement that reruns find again.
                        tagImportazione = Me.GetTagImportazione(esercizio, "pareggio" + pagamentoPareggio.LinkContoEsercizio.LinkContoCondominio.LinkConto.Descrizione, nomeProcedura)
                        registrazioneCassa = Me.GetOggettoImportato(GetType(CRegistrazioneContabile), tagImportazione, False, nomeProcedura, "")
                        If Not AssignedAndSet(registrazioneCassa) Then
                            registrazioneCassa = New CRegistrazioneContabile
                            registrazioneCassa.LinkEsercizio = esercizio
                            registrazioneCassa.SysUtils = tagImportazione
                            registrazioneCassa.LinkTipo = Me.GetCatalogoMovimento
                            registrazioneCassa.Data = registrazionePareggio.Data
                            registrazioneCassa.Descrizione = "Pareggio"
                            pagamentoCassa = registrazioneCassa.Pagamenti.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
                            pagamentoCassa.InizializzaDaRegistrazioneContabile(Nothing, Nothing, Nothing, pagamentoPareggio.LinkContoEsercizio, Nothing, -999999)
                        Else
                            pagamentoCassa = registrazioneCassa.Pagamenti(0)
                        End If

                        ' The pareggio amount is the negated final balance. For example, a
                        ' SaldoFinale of 250 gives a movement and payment of -250, dated like the
                        ' opening movement.
                        registrazioneCassa.Importo = -saldoFinale
                        pagamentoCassa.Importo = registrazioneCassa.Importo

                        If registrazioneCassa.Importo <> 0 OrElse AssignedAndSet(registrazioneCassa) Then
                            If registrazioneCassa.State <> PerState.psNoModificato Then
                                If registrazioneCassa.Persisti(True, True, False, Nothing, False, True, True) = 0 Then
                                    pagamentiPareggio = pagamentiPareggio + 1
                                Else
                                    testoTagCondomino = FunzioniGlobali.Txt_ConcatenaStringa(cCODERR_PersistiFallito + " - errore salvataggio movimento di pareggio banca/cassa", contoPredefinito, " ", False)
                                    msg = New CMessaggio(My.Resources.Lvw_Errore16, testoTagCondomino, nomeProcedura, "", False)
                                    LOG.Add(msg)
                                    errori = True
                                End If
                            End If

                        End If

                    End If

                End If

                ' The withholding split runs over every queued expense that has an invoice. Each
                ' one is handled on its own, with the withholding total reset for it.
                importoRitenutaTotale = 0
                If elencoSpeseConPagamentiSenzaLaFatturaFK.Count > 0 Then
                    For Each registrazione In elencoSpeseConPagamentiSenzaLaFatturaFK
                        fatturaAssociata = registrazione.GetFattura(False)
                        descCompletaAttesa = ""
                        If AssignedAndSet(fatturaAssociata) Then
                            pagamentiSpesaGiroconto = New CPerCollection(GetType(CRegistrazioneContabile_Pagamento), Nothing, Nothing)
                            importoRitenutaTotale = 0
                            ' Payments whose description starts with "ritenuta d'acconto" are
                            ' summed and collected. Their fingerprints are gathered, one per line,
                            ' for the failure message.
                            For Each pagamento In registrazione.Pagamenti
                                If pagamento.Descrizione.ToLower.StartsWith("ritenuta d'acconto") Then
                                    importoRitenutaTotale += pagamento.Importo
                                    pagamentiSpesaGiroconto.AggiungiNuovo(pagamento, -1, Nothing, True, Nothing, True)
                                    descCompletaAttesa = FunzioniGlobali.Txt_ConcatenaStringa(descCompletaAttesa, CStr(pagamento.TagVirtuale), vbCrLf, False)
                                End If
                            Next

                            If importoRitenutaTotale <> 0 Then
                                ' The new withholding registration gets the summed amount and the
                                ' expense's date. It is numbered one above the expense.
                                registrazioneSpesaPerRitenuta = registrazione.InizializzaRegistrazioneConRitenutaAcconto(Nothing, eTipoRitenutaAcconto.eTRA_Altro, importoRitenutaTotale, registrazione.Data, "", Nothing)
                                registrazioneSpesaPerRitenuta.Numero = registrazione.Numero + 1

                                ' The withholding registration is tagged from the invoice number,
                                ' date and supplier name.
                                tagSpesaRitenuta = Me.GetTagSpesaRitenuta(registrazione.LinkEsercizio, fatturaAssociata.Numero, CStr(fatturaAssociata.Data), fatturaAssociata.LinkAnagrafica.RagioneSociale, nomeProcedura)
                                registrazioneSpesaPerRitenuta.SysUtils = tagSpesaRitenuta

                                distribuzioneSpesaRitenuta = New CDistribuzioneSpesa(registrazione)
                                ' The expense details are redistributed to the amount due minus
                                ' the withholding, in proportion to their current amounts. For
                                ' example, a Dovuto of 1000 and a withholding of 200 scale details
                                ' of 600 and 400 to 480 and 320.
                                distribuzioneSpesaRitenuta.Importo = registrazione.Dovuto - importoRitenutaTotale

                                distribuzioneSpesaRitenuta.InProporzioneAgliImporti = True

                                For Each dettaglioRegistrazioneContabile In registrazione.Dettagli
                                    distribuzioneSpesaRitenuta.Dettagli.AggiungiNuovo(dettaglioRegistrazioneContabile, -1, Nothing, True, Nothing, True)
                                Next

                                distribuzioneSpesaRitenuta.Distribuisci(Nothing)

                                'sposto i pagamenti
                                For Each pagamentoSpesa In pagamentiSpesaGiroconto
                                    ' The loop walks backwards so that RemoveAt does not shift
                                    ' payments not yet visited. Payments are matched by Id, then
                                    ' each is given the suggested month and year and moved to the
                                    ' withholding registration.
                                    For indice = registrazione.Pagamenti.Count - 1 To 0 Step -1
                                        pagamento = registrazione.Pagamenti.Item(indice)
                                        If pagamento.Id = pagamentoSpesa.Id Then
                                            registrazione.Pagamenti.RemoveAt(indice)
                                            registrazioneSpesaPerRitenuta.SuggerisciMeseAnnoRiferimentoRitAcc(registrazione, True, meseRiferimento, annoRiferimento, Nothing, Nothing)
                                            pagamentoSpesa.MeseRiferimento = meseRiferimento
                                            pagamentoSpesa.AnnoRitAcc = annoRiferimento
                                            pagamentoSpesa.LinkRegistrazioneContabile = registrazioneSpesaPerRitenuta
                                            registrazioneSpesaPerRitenuta.Pagamenti.AggiungiNuovo(pagamentoSpesa, -1, Nothing, True, Nothing, True)
                                        End If
                                    Next
                                Next

                                'faccio un rapido giroconto
                                fatturaAssociata.RitenutaAcconto = importoRitenutaTotale
                                ' The invoice's withholding becomes the summed total, and its net
                                ' amount becomes the total minus the withholding, formatted to two
                                ' decimals. For example, 1000 minus 200 gives 800.
                                fatturaAssociata.Netto = FormattaNumero(fatturaAssociata.Totale - fatturaAssociata.RitenutaAcconto, 2, True, True, ",")

                                If MainController.IsDebugging() AndAlso CDec(FormattaNumero(registrazione.Residuo, 2, True, True, ",")) <> 0 Then
                                    Debugger.Break()
                                End If

                                ' The reduced expense is saved first, and the withholding
                                ' registration is saved only if that save succeeded.
                                If registrazione.Persisti(True, True, True, Nothing, False, True, True) = 0 Then
                                    If MainController.IsDebugging() AndAlso CDec(FormattaNumero(registrazioneSpesaPerRitenuta.Residuo, 2, True, True, ",")) <> 0 Then
                                        Debugger.Break()
                                    End If

                                    ' These save failures are logged with the collected
                                    ' fingerprints but do not set errori, so they do not change
                                    ' the return value.
                                    If registrazioneSpesaPerRitenuta.Persisti(True, True, True, Nothing, False, True, True) <> 0 Then
                                        testoTagCondomino = cCODERR_ErroreScorporoRA + " - errore nello scorporo automatico della R.A. relativa a "
                                        testoTagCondomino += fatturaAssociata.CreaDescrizioneLunga(False)
                                        msg = New CMessaggio(My.Resources.Lvw_Errore16, testoTagCondomino, nomeProcedura, "", False)
                                        msg.RiferimentiAggiuntivi = descCompletaAttesa
                                        LOG.Add(msg)
                                    End If
                                Else
                                    testoTagCondomino = cCODERR_ErroreScorporoRA + " - errore nello scorporo automatico della R.A. relativa a "
                                    testoTagCondomino += fatturaAssociata.CreaDescrizioneLunga(False)
                                    msg = New CMessaggio(My.Resources.Lvw_Errore16, testoTagCondomino, nomeProcedura, "", False)
                                    msg.RiferimentiAggiuntivi = descCompletaAttesa
                                    LOG.Add(msg)
                                End If
                            End If
                        End If
                    Next

                End If
            End If
        Else
            ' The file gave no rows, so there is nothing to import and the run counts as failed.
            MSMsgBox("Impossibile leggere dal file di importazione...", Nothing, MsgBoxStyle.Exclamation, Nothing)
            errori = True
        End If

        ' The progress window exists only for files of more than ten rows when progress was
        ' requested.
        If Not statoOperazione Is Nothing Then statoOperazione.Termina()

        ' The summary messages go out in a fixed order: opening balances, pareggio movements,
        ' incassi, the rate warning if any, then expense payments.
        testo = "Aggiornati " + CStr(acconti2) + " movimenti iniziali di conto"

        msg = New CMessaggio(My.Resources.Lvw_Info16, testo, nomeProcedura, "", False)
        LOG.Add(msg)

        testo = "Aggiornati " + CStr(pagamentiPareggio) + " movimenti di pareggio cassa/banca"

        msg = New CMessaggio(My.Resources.Lvw_Info16, testo, nomeProcedura, "", False)
        LOG.Add(msg)

        testo = "Aggiornati " + CStr(versamenti) + " versamenti"

        msg = New CMessaggio(My.Resources.Lvw_Info16, testo, nomeProcedura, "", False)
        LOG.Add(msg)

        If numeroAssociazioniNonFatte > 0 Then
            ' The warning combines the count of incassi with no single rate match and their total
            ' amount.
            testo = cCODERR_VersamentoNonAssociato + " - " + CStr(numeroAssociazioniNonFatte) + " versamenti da associare alle rate"
            testo = testo + " (" + FormattaValuta(importoNonAssociatoAResiduo, True, 0, " ") + ")"
            msg = New CMessaggio(My.Resources.Lvw_Warning16, testo, nomeProcedura, "", False)
            LOG.Add(msg)
        End If

        testo = "Aggiornati " + CStr(acconti) + " movimenti di rendiconto"

        msg = New CMessaggio(My.Resources.Lvw_Info16, testo, nomeProcedura, "", False)
        LOG.Add(msg)

        ' Any error adds a closing "not all imported" message. The file path is cleared only when
        ' there were no errors.
        If errori Then
            msg = New CMessaggio(My.Resources.Lvw_Errore16, "Alcuni dati non sono stati importati", nomeProcedura, "", False)
            LOG.Add(msg)
        End If

        If Not errori Then
            FileLibroCassaMovimenti = ""
        End If

        ' True means no step set errori during the run.
        Return Not errori

    End Function

End Class
