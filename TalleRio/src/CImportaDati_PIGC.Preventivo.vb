' Reads a semicolon-separated file of expense rows and turns them into CCapitolo objects, each
' holding CSottocapitolo entries and linked to a CTabellaMillesimale of the year returned by
' GetEsercizio; it then persists the changed chapters and reports every problem to LOG.
' ImportaPreventivo finds its columns from a header row and then walks the rows as a small state
' machine around one open chapter. A chapter opens on a row containing "(tabella" and closes on a
' row with an empty description and a group total. FilePreventivo is cleared only when no error
' was flagged. The other functions serve the same import: one resolves a CAnagrafica from a name
' through an import tag, a database search or a stored equivalence; one finds a single
' CUnitàImmobiliare of LinkCondominio from a staircase/interior text; and one reorders an
' instalment description around its "°" mark.
Partial Public Class CImportaDati_PIGC
  Inherits CGestoreImportaDati

  ''' <summary>
  ''' Returns True only when no error was flagged. It returns False after a message box when the
  ''' file yields no rows, when no financial year is found, and when any header, chapter or table
  ''' problem sets errore_su_capitoli.
  ''' </summary>
  Public Function ImportaPreventivo(pMostraProgresso As Boolean) As Boolean

    Const CAPITOLO_DI_SPESA_NON_RICONOSCIUTO As String = "Il capitolo di spesa non è stato riconosciuto"

    Dim vocedispesa As String
    ' Column positions stay at -1 until a header row is met, so rows before the header are
    ' ignored.
    Dim idxvocedispesa As Integer = -1
    Dim idxtotalevocedispesa As Integer = -1
    Dim idxtotalegruppo As Integer = -1
    Dim idxtotaletabella As Integer = -1
    ' Holds the year's tables; it is searched by code and by description, and placeholder tables
    ' created during the import are added to it so later rows reuse them.
    Dim tt As New CPerCollection(GetType(CTabellaMillesimale))
    Dim t_scalare As CTabellaMillesimale = Nothing
    Dim messaggio As CMessaggio
    Dim ir As Integer
    Dim conta_c As Integer = 0
    ' Set by any problem; it decides both the return value and whether FilePreventivo is cleared.
    Dim errore_su_capitoli As Boolean = False
    Const CODICE_PRECECDENTE As String = "Importazione preventivo"
    Dim capitoli_in_db As New CPerCollection(True)
    Dim tab As CTabellaMillesimale
    Dim NomeTab, codicetag As String
    ' The chapter currently open; Nothing means none is open. It is set on a "(tabella" row and
    ' reset on a closing row or after a standalone item.
    Dim capitolo As CCapitolo = Nothing
    Dim sottocapitolo As CSottocapitolo
    ' Existing chapters of the year plus the ones built here; every entry is considered for saving
    ' once the rows are done.
    Dim capitoli As New CPerCollection(GetType(CCapitolo))
    Dim eq As CEquivalenza
    Dim DatiTabella() As String

    Dim righe As List(Of String())

    righe = FunzioniEStampeBralaTix.LeggiFileCSV(FilePreventivo, ";")

    ' No rows means the file could not be read, and the function returns at once without touching
    ' FilePreventivo.
    If (righe.Count > 0) Then

      Dim nr As Integer
      Dim e As frmAttesa
      Dim riga() As String
      Dim r As String


      ' Without a valid year nothing is loaded or saved, and the result is False.
      Dim esercizio As CEsercizio = GetEsercizio(CODICE_PRECECDENTE)

      If AssignedAndSet(esercizio) Then

        nr = righe.Count
        ir = 0
        conta_c = 0
        ' Progress is shown only for files of more than 10 rows.
        If nr <= 10 Then pMostraProgresso = False
        Dim progr As CProgressoOperazione = Nothing
        If (pMostraProgresso) Then
          progr = New CProgressoOperazione
          ' The range 0..nr matches the row index ir passed to Aggiorna below.
          progr.Inizializza(True, 0, nr, 1)
        End If

        ' Limits the tables to those of the current year.
        tt.ListaCondizioni.AggiungiFiltro("", "Id_Esercizio", " = ", esercizio.Id, "", True)

        tt.Carica(True)

        ' Together with the next filter, this joins each chapter to its table and keeps only
        ' chapters whose table belongs to the current year.
        capitoli.ListaCondizioni.AggiungiFiltro("", "Id_Tabella_Millesimale",
           " = ",
           "tabellemillesimali.id",
           "", False)

        capitoli.ListaCondizioni.AggiungiFiltro("tabellemillesimali", "id_esercizio", " = ", esercizio.Id, "", False)
        capitoli.ListaOrdinamenti.Add("Nome")

        capitoli.Carica(True)


        ' Row kinds, in test order: header, closing row, "totale tabella" rows (skipped), sub-item
        ' of the open chapter, chapter start, grand total (skipped), and standalone item.
        For ir = 0 To nr - 1
          riga = righe(ir)
          Dim l_valori As List(Of String) = ListOf_ImportaDaVettore(riga)
          Dim rigapertest As String
          ' All cells are joined with spaces, so a row of empty cells gives "" and is skipped; the
          ' joined text also serves as context in log messages.
          rigapertest = FunzioniEStampeBralaTix.ListOf_CreaStringaSeparata(l_valori, " ", False).Trim
          If (rigapertest <> "") Then

            ' Only the first cell is checked to recognise the header, whatever the detected
            ' description column is.
            vocedispesa = riga(0).Trim

            If vocedispesa.ToLower = "descrizione delle spese" Then
              'è la riga di intestazione
              DatiTabella = riga
              idxvocedispesa = -1
              idxtotalegruppo = -1
              idxtotalevocedispesa = -1
              idxtotaletabella = -1

              For col As Integer = 0 To DatiTabella.GetUpperBound(0)
                ' Header cells are lowercased with spaces removed, e.g. "Totale Spese" becomes
                ' "totalespese".
                r = DatiTabella(col).ToLower.Replace(" ", "")
                Select Case r
                  Case "descrizionedellespese" : idxvocedispesa = col
                  Case "totalespese" : idxtotalevocedispesa = col
                  Case "totalegruppo" : idxtotalegruppo = col
                  Case "totaletabella" : idxtotaletabella = col
                End Select
              Next

              ' All four columns are required; a header missing one aborts the whole loop and the
              ' import returns False.
              If (idxtotaletabella = -1) Or (idxvocedispesa = -1) Or (idxtotalegruppo = -1) Or (idxtotalevocedispesa = -1) Then
                'intestazioni riconosciute non sufficienti
                errore_su_capitoli = True
                CreaMessaggioIntestazioniNonValide(CODICE_PRECECDENTE)
                Exit For
              End If

            ElseIf idxvocedispesa <> -1 AndAlso (riga.GetUpperBound(0) >= idxvocedispesa) Then
              ' From here on a header has been read and the row is long enough to hold the
              ' description cell.
              Dim TestoVoceDiSpesa As String = riga(idxvocedispesa).Trim
              If TestoVoceDiSpesa = "" Then
                ' A closing row hands the open chapter to capitoli unless it is marked Ignora, so
                ' ignored chapters are never saved.
                If (idxtotalegruppo <> -1) AndAlso (riga.GetUpperBound(0) >= idxtotalegruppo) AndAlso (riga(idxtotalegruppo) <> "") Then
                  'manca la voce di spesa ma è presente il totale, è la chiusura di un convo di spesa 
                  If (idxvocedispesa = -1) Or (idxtotalegruppo = -1) Or (idxtotalevocedispesa = -1) Or (idxtotaletabella = -1) Then
                    'intestazioni riconosciute non sufficienti
                    errore_su_capitoli = True
                    CreaMessaggioIntestazioniNonValide(CODICE_PRECECDENTE)
                    Exit For
                  End If
                  If (capitolo IsNot Nothing) AndAlso (Not capitolo.Ignora) Then
                    capitoli.AggiungiNuovo(capitolo)
                  End If
                  capitolo = Nothing
                End If
              Else
                ' Rows whose description starts with "totale tabella" (any case) produce nothing.
                If Not TestoVoceDiSpesa.ToLower.StartsWith("totale tabella") Then
                  ' A row is a sub-item only while a chapter is open and its "totale spese" amount
                  ' is non-zero; for example, "Pulizia scale" with 120 becomes a sub-chapter,
                  ' while the same row with 0 falls through to the chapter-start or standalone
                  ' handling.
                  If (capitolo IsNot Nothing) AndAlso (idxtotalevocedispesa <> -1) AndAlso (riga.GetUpperBound(0) >= idxtotalevocedispesa) AndAlso (CSV_LeggiCampoNumerico(riga(idxtotalevocedispesa)) <> 0) Then
                    If (idxtotaletabella = -1) OrElse (idxvocedispesa = -1) OrElse (idxtotalegruppo = -1) OrElse (idxtotalevocedispesa = -1) Then
                      'intestazioni riconosciute non sufficienti
                      errore_su_capitoli = True
                      CreaMessaggioIntestazioniNonValide(CODICE_PRECECDENTE)
                      Exit For
                    End If
                    If (capitolo Is Nothing) Then
                      r = CAPITOLO_DI_SPESA_NON_RICONOSCIUTO & ": " & rigapertest
                      messaggio = New CMessaggio(My.Resources.Resources.Lvw_WarningRed16, r, CODICE_PRECECDENTE)
                      FunzioniEStampeBralaTix.LOG_AggiungiMessaggio(LOG, messaggio)
                      errore_su_capitoli = True
                      Exit For
                    End If
                    ' An existing sub-chapter is matched by its exact trimmed description; when
                    ' one is found, its amount is left unchanged.
                    sottocapitolo = capitolo.Sottocapitoli.TrovaIlPrimoDalValoreDelCampo("Descrizione", riga(idxvocedispesa).Trim)
                    If sottocapitolo Is Nothing Then
                      sottocapitolo = capitolo.sottocapitoli.AggiungiNuovo()
                      ' The code is derived from the chapter's current sub-chapter count.
                      sottocapitolo.Codice = capitolo.Sottocapitoli.Count + 1
                      sottocapitolo.Descrizione = riga(idxvocedispesa).Trim
                      sottocapitolo.ImportoPreventivo = FunzioniEStampeBralaTix.CSV_LeggiCampoNumerico(riga(idxtotalevocedispesa))
                      CompletaSottocapitolo(sottocapitolo)
                    End If
                  Else
                    'siamo a inizio capitolo 
                    Dim pos_lptt As Integer
                    ' The last "(tabella" marks a chapter start; its position in the lowercased
                    ' text is reused on the original text. For "Spese generali (Tabella A)" it is
                    ' 15, so the chapter name is "Spese generali".
                    pos_lptt = TestoVoceDiSpesa.ToLower.LastIndexOf("(tabella")
                    If (pos_lptt <> -1) Then
                      If (idxtotaletabella = -1) OrElse (idxvocedispesa = -1) OrElse (idxtotalegruppo = -1) OrElse (idxtotalevocedispesa = -1) Then
                        'intestazioni riconosciute non sufficienti
                        errore_su_capitoli = True
                        CreaMessaggioIntestazioniNonValide(CODICE_PRECECDENTE)
                        Exit For
                      End If
                      Dim vds As String
                      vds = TestoVoceDiSpesa.Substring(0, pos_lptt).Trim
                      ' When no chapter is open, processing continues below; opening a new chapter
                      ' while one is still open aborts the import.
                      If (capitolo Is Nothing) Then

                      Else
                        'il precedente capitolo era andato senza il totale
                        r = vds & " - non è stata trovata la riga con la chiusura del conto di spesa precedente"
                        r = FunzioniGlobali.Txt_ConcatenaStringa(r, rigapertest, vbCrLf)
                        messaggio = New CMessaggio(My.Resources.Resources.Lvw_WarningRed16, r, CODICE_PRECECDENTE)
                        FunzioniEStampeBralaTix.LOG_AggiungiMessaggio(LOG, messaggio)
                        errore_su_capitoli = True
                        Exit For
                      End If
                      ' A chapter already in capitoli is reused by name and keeps its table link;
                      ' only a new chapter gets its table resolved below.
                      capitolo = capitoli.TrovaIlPrimoDalValoreDelCampo("Nome", vds)
                      If (capitolo Is Nothing) Then
                        capitolo = New CCapitolo
                        ' A new chapter joins capitoli only at its closing row, so the code counts
                        ' only the chapters closed so far.
                        capitolo.Codice = (capitoli.Count + 1).ToString
                        capitolo.Nome = vds

                        ' The text after "(tabella", up to the last ")" when there is one after it,
                        ' minus the word "tabella", is the table code.
                        Dim pos_rp As Integer = TestoVoceDiSpesa.LastIndexOf(")")
                        If (pos_rp < pos_lptt) Then pos_rp = TestoVoceDiSpesa.Length
                        ' For "Spese generali (Tabella A)": pos_lptt is 15 and pos_rp is 25, so
                        ' Substring(16, 9) gives "Tabella A", and the code becomes "a".
                        NomeTab = TestoVoceDiSpesa.Substring(pos_lptt + 1, pos_rp - pos_lptt - 1)
                        codicetag = NomeTab.ToLower.Replace("tabella", "").Trim
                        ' NomeTab now holds the import tag for "TAB_" plus the code, which is the
                        ' key for the equivalence lookup.
                        NomeTab = GetTagImportazione(esercizio, "TAB_" & codicetag, CODICE_PRECECDENTE)
                        t_scalare = Nothing
                        ' A stored equivalence takes priority; the table's Codice field is
                        ' searched only when no equivalence gives a table.
                        eq = FunzioniEStampeBralaTix.MainGestoreEquivalenze.GetEquivalenza(NomeTab, GetRiferimentoOrigine, GetType(CTabellaMillesimale))
                        If eq IsNot Nothing Then
                          t_scalare = eq.LinkOggettoPadre
                        End If
                        If (t_scalare Is Nothing) Then
                          t_scalare = tt.TrovaIlPrimoDalValoreDelCampo("Codice", codicetag)
                        End If
                        ' An unresolved table is logged with an equivalence prepared for that tag.
                        ' The chapter is marked Ignora, so it is neither collected nor saved. The
                        ' import is flagged as failed, but the loop goes on.
                        If Not AssignedAndSet(t_scalare) Then
                          r = cCODERR_TabellaNonTrovata & " -  il conto " & capitolo.Nome & " è associato ad una tabella con codice """ & codicetag & """ non trovata in archivio"
                          messaggio = New CMessaggio(My.Resources.Resources.Lvw_WarningRed16, r, CODICE_PRECECDENTE)
                          messaggio.RiferimentiAggiuntivi = rigapertest
                          messaggio.InizializzaEquivalenza(NomeTab, GetRiferimentoOrigine, GetType(CTabellaMillesimale))
                          FunzioniEStampeBralaTix.LOG_AggiungiMessaggio(LOG, messaggio, 999)
                          capitolo.Ignora = True
                          errore_su_capitoli = True

                        Else
                          capitolo.LinkTabellaMillesimale = t_scalare
                        End If

                        CompletaCapitolo(capitolo)

                      End If
                    Else 'une voce non inziale capitolo 
                      ' The grand-total row produces nothing.
                      If (TestoVoceDiSpesa.ToLower = "TOTALE SPESE PREVENTIVO".ToLower) Then

                      Else
                        'è un capitolo di spesa voce di spesa
                        Dim valorepreventivo As Decimal = Nothing
                        If UBound(riga) >= idxtotaletabella Then
                          valorepreventivo = FunzioniEStampeBralaTix.CSV_LeggiCampoNumerico(riga(idxtotaletabella))
                        End If
                        ' Standalone item: the row does not open a chapter, and either no chapter
                        ' is open or its "totale spese" is zero; it is imported only when its
                        ' "totale tabella" amount is non-zero.
                        If (valorepreventivo <> 0) Then
                          codicetag = GetTagImportazione(esercizio, TestoVoceDiSpesa, CODICE_PRECECDENTE)
                          ' The table is matched by the row text, compared without spaces on the
                          ' field named "sysutils". When none matches, a placeholder table is
                          ' created and added to tt.
                          tab = tt.TrovaIlPrimoDalValoreDelCampoTestualeSenzaSpazi("sysutils", TestoVoceDiSpesa, True)
                          If tab Is Nothing Then
                            tab = CreaTabellaFittizia(esercizio, TestoVoceDiSpesa, TestoVoceDiSpesa, codicetag, rigapertest, CODICE_PRECECDENTE)
                            tt.AggiungiNuovo(tab)
                          End If
                          If AssignedAndSet(tab) Then
                            ' When GetCapitolo returns nothing, a chapter with code "???" is built
                            ' around the table; its TagVirtuale triggers the placeholder-table
                            ' warning after saving.
                            capitolo = GetCapitolo(capitoli, tab.Descrizione, "", tab, False, CODICE_PRECECDENTE, rigapertest, True, eRisultatoRicerca.NonDefinito, "")
                            If (capitolo Is Nothing) Then
                              'non trova il giusto capitolo , se esistono più di uno 
                              capitolo = New CCapitolo
                              capitolo.Codice = "???"
                              capitolo.Nome = tab.Descrizione
                              capitolo.LinkTabellaMillesimale = tab
                              capitolo.TagVirtuale = tab
                              CompletaCapitolo(capitolo)
                              'cerchiamo la voce cdis nel sottocapitolo creato automaticamente
                              sottocapitolo = capitolo.sottocapitoli.TrovaIlPrimoDalValoreDelCampo("Descrizione", capitolo.Nome)
                              If (sottocapitolo Is Nothing) Then
                                sottocapitolo = capitolo.sottocapitoli.AggiungiNuovo()
                                sottocapitolo.Codice = capitolo.Codice
                                sottocapitolo.Descrizione = capitolo.Nome
                                ' The Decimal amount is stored through a Double conversion.
                                sottocapitolo.ImportoPreventivo = CDbl(valorepreventivo)
                                CompletaSottocapitolo(sottocapitolo)
                              End If
                              capitoli.AggiungiNuovo(capitolo)

                            End If
                            ' A standalone item never leaves a chapter open, so no closing row is
                            ' expected after it.
                            capitolo = Nothing

                          Else
                            ' This row is skipped with a message, but errore_su_capitoli is not
                            ' set, so it alone does not make the import fail.
                            r = cCODERR_TabellaNonIndicata & " - il conto " & TestoVoceDiSpesa & " (" & FunzioniEStampeBralaTix.FormattaValuta(valorepreventivo, True) & ") non è collegato a nessuna tabella ed è stato impossibile creare una tabella temporanea, questo dato non sarà importato"
                            messaggio = New CMessaggio(My.Resources.Resources.Lvw_WarningRed16, r, CODICE_PRECECDENTE)
                            FunzioniEStampeBralaTix.LOG_AggiungiMessaggio(LOG, messaggio)

                          End If

                        End If
                      End If '(TestoVoceDiSpesa.ToLower = "TOTALE SPESE PREVENTIVO".ToLower)

                    End If
                  End If
                End If
              End If 'TestoVoceDiSpesa = "" 
            End If
          End If 'rigapertest = ""
          If ((progr) IsNot Nothing) Then
            ' Each row waits 10 ms while progress is shown; for example, 1000 rows add about 10
            ' seconds.
            System.Threading.Thread.Sleep(10)
            progr.Aggiorna(ir, CODICE_PRECECDENTE, "Dettaglio " & ir)
          End If
        Next 'per i righe

        ' A chapter still open when the rows end had no closing row.
        If (ir = nr) AndAlso (capitolo IsNot Nothing) Then
          ' ir equals nr only when the loop ran to its end; after an Exit For it still points at
          ' the aborting row, so this message is not added then.
          r = capitolo.Nome & " - non è stata trovata la riga con la chiusura del conto di spesa"
          messaggio = New CMessaggio(My.Resources.Resources.Lvw_WarningRed16, r, CODICE_PRECECDENTE)
          FunzioniEStampeBralaTix.LOG_AggiungiMessaggio(LOG, messaggio)
          errore_su_capitoli = True
        End If

        If ((progr) IsNot Nothing) Then progr.Termina()

        e = New frmAttesa

        e.Mostra("Memorizzazione capitoli in corso...")

        conta_c = 0
        ' Every chapter that is not ignored and not in the unmodified state is saved, including
        ' chapters loaded from the database that received new sub-chapters; conta_c counts the
        ' successful saves.
        For Each capitolo In capitoli
          If (Not capitolo.Ignora) AndAlso (capitolo.State <> PerState.psNoModificato) Then
            NomeTab = capitolo.Nome
            e.Mostra("Memorizzazione " & NomeTab)
            Dim stato As enum_persist_errori = capitolo.Persisti()
            If stato = enum_persist_errori.peNoError Then
              conta_c += 1
              ' Only chapters built around a placeholder table carry a table in TagVirtuale, and
              ' they get a partial-success message that points to that chapter.
              If TypeOf capitolo.TagVirtuale Is CTabellaMillesimale Then
                tab = CType(capitolo.TagVirtuale, CTabellaMillesimale)
                r = cCODERR_CollegamentoConTabellaFittizia & " - per la voce di preventivo """ & NomeTab & """ non era indicata una specifica tabella di riparto: il capitolo"
                r &= " di spesa è stato collegato ad una tabella millesimale vuota, sarà necessario aggiornare manualmente i valori millesimali o assegnare un'altra tabella"
                messaggio = New CMessaggio(My.Resources.Resources.Lvw_OkParziale16, r, CODICE_PRECECDENTE)
                messaggio.RiferimentiAggiuntivi = tab.TagVirtuale
                messaggio.Oggetto = capitolo
                FunzioniEStampeBralaTix.LOG_AggiungiMessaggio(LOG, messaggio)
              End If
            Else
              ' A failed save is logged but does not set errore_su_capitoli.
              messaggio = New CMessaggio(My.Resources.Resources.Lvw_Errore16, "Errore nella memorizzazione del capitolo " & capitolo.Nome, CODICE_PRECECDENTE)
              FunzioniEStampeBralaTix.LOG_AggiungiMessaggio(LOG, messaggio)
            End If
          End If
        Next
        e.Close()

        ' The summary is always added to LOG directly, even when nothing was saved.
        r = "Aggiornati " & conta_c & " capitoli"
        messaggio = New CMessaggio(My.Resources.Resources.Lvw_Info16, r, CODICE_PRECECDENTE)
        LOG.Add(messaggio)
        If errore_su_capitoli Then
          messaggio = New CMessaggio(My.Resources.Resources.Lvw_Errore16, "Alcuni dati non sono stati importati", CODICE_PRECECDENTE)
          LOG.Add(messaggio)
        End If
      Else
        errore_su_capitoli = True
      End If ' (esercizio) Then

    Else
      MSMsgBox("Impossibile leggere dal file di importazione...", Nothing, MsgBoxStyle.Exclamation, Nothing)
      Return False

    End If

    ' A failed import keeps FilePreventivo set; a successful one empties it.
    If Not errore_su_capitoli Then FilePreventivo = ""
    Return Not errore_su_capitoli

  End Function

  ''' <summary>
  ''' Builds prefix &amp; "=" &amp; name without spaces, then "_F_" for suppliers, then the closing
  ''' text; for example, "X Y" as a supplier gives prefix &amp; "=XY_F_" &amp; closing. An empty
  ''' name gives "".
  ''' </summary>
  Public Function GetTagAnagrafica(pRagioneSociale As String, pGruppoLog As String, Optional pFornitore As Boolean = False) As String
    GetTagAnagrafica = ""
    If (pRagioneSociale <> "") Then
      GetTagAnagrafica = GetPrefissoTAG() & "=" & pRagioneSociale.Replace(" ", "")
      If (pFornitore) Then
        GetTagAnagrafica &= "_F_"
      End If
      GetTagAnagrafica &= GetChiusuraTagImportazione()
    End If
  End Function

  ''' <summary>
  ''' Called by GetAnagrafica only when the name contains "c/o" in any case.
  ''' </summary>
  Public Function FixRagioneSociale(pRagioneSociale As String) As String
    FixRagioneSociale = FunzioniEStampeBralaTix.Txt_GetSubString(pRagioneSociale, "c/o", True, True).Trim
  End Function

  ''' <summary>
  ''' Tries, in order: an object already imported under the name's tag, a database search on the
  ''' name, and a stored equivalence. When all fail and pAvvisaSeNonTrovato is set, it logs why, and
  ''' it returns Nothing.
  ''' </summary>
  Public Function GetAnagrafica(pRagioneSociale As String, pGruppoLog As String, pAvvisaSeNonTrovato As Boolean,
                                 Optional pRiferimento As String = "", Optional pSoloFornitori As Boolean = False, Optional pTestoRiga As String = "") As CAnagrafica

    GetAnagrafica = Nothing

    Dim collana As New CPerCollection(GetType(CAnagrafica))

    Dim ana As CAnagrafica = Nothing
    Dim eq As CEquivalenza
    Dim messaggio As CMessaggio
    Dim r As String
    Dim tagana As String
    Dim rstr As String = pRagioneSociale

    ' Outside supplier searches, the key is prefixed with the condominium's fiscal code, so tags
    ' and equivalences for people are per condominium while supplier keys are shared.
    If (Not pSoloFornitori) AndAlso AssignedAndSet(LinkCondominio) Then
      rstr = LinkCondominio.CodiceFiscale & "_" & rstr
    End If

    If (pRagioneSociale.ToLower.Contains("c/o")) Then
      ' Only the name used in the database search is shortened; rstr keeps the original text, so
      ' tag and equivalence keys are unaffected.
      pRagioneSociale = FixRagioneSociale(pRagioneSociale)
    End If
    If (pRagioneSociale <> "") Then
      tagana = GetTagAnagrafica(rstr, pGruppoLog, pSoloFornitori)
      If (tagana <> "") Then
        ana = CType(GetOggettoImportato(GetType(CAnagrafica), tagana, False, pGruppoLog), CAnagrafica)
        If AssignedAndSet(ana) Then
          Return ana
        End If

        Dim condizione_sql As String = "(Select anagrafica.id"
        condizione_sql &= " From anagrafica"
        ' Both sides are lowercased with spaces removed, so a stored "Ab Cd" matches " AB CD ".
        condizione_sql &= " Where (" & MainDB.SqlLower & "(" & MainDB.SqlReplace("ragione_sociale", " ", "") & ") = " & MainDB.SqlString(pRagioneSociale.Trim.ToLower.Replace(" ", "")) & ")"
        If (pSoloFornitori) Then
          condizione_sql &= " And (fornitore = " & MainDB.SqlString("S") & ")"
        End If
        condizione_sql &= ")"


        collana.ListaCondizioni.AggiungiFiltro("", "Id",
                                               " In ",
                                               condizione_sql, "", False)

        collana.Carica(True)

        ' Zero or several matches leave ana unset; the count then decides between a "not found"
        ' and a "duplicate" message.
        If (collana.Count = 1) Then
          ana = collana(0)
        ElseIf collana.Count > 0 Then

        End If

        If Not AssignedAndSet(ana) Then
          If (pRagioneSociale.ToLower.Contains("c/o")) Then
            If (pAvvisaSeNonTrovato) Then
              If (MainController.IsDebugging) Then
                Stop
              End If
            End If
          End If
        End If
      End If

    End If

    ' The equivalence is looked up under the same key used when the error message prepares one, so
    ' a mapping recorded from that message is found on the next run.
    If Not AssignedAndSet(ana) Then

      eq = Nothing
      If (pRagioneSociale <> "") Then
        eq = FunzioniEStampeBralaTix.MainGestoreEquivalenze.GetEquivalenza(rstr, GetRiferimentoOrigine, GetType(CAnagrafica))
      End If

      If (eq IsNot Nothing) Then
        ana = eq.LinkOggettoPadre
      Else
        If pAvvisaSeNonTrovato Then

          If (pRagioneSociale = "") Then
            If pSoloFornitori Then
              r = cCODERR_FornitoreNonIndicato
              r &= " - manca la ragione sociale" & pRagioneSociale
            Else
              r = cCODERR_NominativoNonIndicato
              r &= " - mancano nome e cognome" & pRagioneSociale
            End If
          Else
            If (pSoloFornitori) Then
              If (collana.Count = 0) Then
                r = cCODERR_FornitoreNonTrovato
              Else
                r = cCODERR_FornitoreDuplicato
              End If
              r &= " - fornitore"
            Else
              If (collana.Count = 0) Then
                r = cCODERR_NominativoNonTrovato
              Else
                r = cCODERR_NominativoDuplicato
              End If
              r &= " - nominativo"
            End If

            ' Completes the message with the count of duplicates or with "not found".
            If (collana.Count = 0) Then
              r &= " non trovato in archivio: " & pRagioneSociale
            Else
              r &= " presente più volte (" & collana.Count & ") in archivio: " & pRagioneSociale
            End If

          End If

          If (pRiferimento <> "") Then
            r = FunzioniGlobali.Txt_ConcatenaStringa(r, pRiferimento, " - ")
          End If

          messaggio = New CMessaggio(My.Resources.Resources.Lvw_Errore16, r, pGruppoLog)

          ' No equivalence can be prepared for an empty name.
          If (pRagioneSociale <> "") Then
            messaggio.InizializzaEquivalenza(rstr, GetRiferimentoOrigine, GetType(CAnagrafica))
          End If

          messaggio.RiferimentiAggiuntivi = pTestoRiga
          FunzioniEStampeBralaTix.LOG_AggiungiMessaggio(LOG, messaggio)
        End If
      End If 'eq is nothing
    End If 'Anagrafica_comune_assegnata

    Return ana

  End Function

  ''' <summary>
  ''' Splits pScalaInterno through ScorporaDatiInterno and searches units of LinkCondominio by
  ''' staircase and interior, restricted to units linked to pAnagrafica through pontequoteui when it
  ''' is given. Exactly one match is returned; otherwise the result is Nothing.
  ''' </summary>
  Public Function GetUIPerInterno(pScalaInterno As String,
                                 pGruppoLog As String, pAvvisaSeNonTrovato As Boolean,
                                 ByRef pAnagrafica As CAnagrafica, pRiferimento As String) As CUnitàImmobiliare

    Dim collana As New CPerCollection(GetType(CUnitàImmobiliare))
    Dim dati As CPIGC_DatiInterno = ScorporaDatiInterno(pScalaInterno)
    Dim r As String
    Dim ui As CUnitàImmobiliare = Nothing
    Dim messaggio As CMessaggio
    ' This text describes the searched unit in every message.
    Dim riferimento As String = "scala"


    If (dati.Edificio <> "") Then
      riferimento &= " codice """ & dati.Edificio & """"
    End If
    riferimento &= " nome """ & dati.Scala & """, Int. """ & dati.Interno & """"

    ' Without an interior no query runs, so the unit is reported as not found when warnings are
    ' on.
    If (dati.Interno <> "") Then

      Dim condizione_sql As String

      condizione_sql = "(Select distinct unitaimmobiliari.id"
      condizione_sql &= " from unitaimmobiliari,"
      condizione_sql &= "edifici, scale"

      If AssignedAndSet(pAnagrafica) Then
        condizione_sql &= ", pontequoteui"
      End If

      condizione_sql &= " where (unitaimmobiliari.id_scala = scale.id)"
      condizione_sql &= " And (scale.id_edificio = edifici.id)"
      condizione_sql &= " And (edifici.id_condominio = " & LinkCondominio.Id & ")"

      ' Three matching modes. With no building and no staircase, code and name joined are compared
      ' with the whole input minus "int." plus the interior. With a building, they are compared
      ' with building plus staircase, e.g. "A" and "B" give "ab". Otherwise only the staircase
      ' name is compared.
      If (dati.Scala = "") AndAlso (dati.Edificio = "") Then
        condizione_sql &= " And (" & MainDB.SqlLower & "(" & MainDB.SqlReplace("(scale.codice " & MainDB.SqlConcat & " scale.nome)", " ", "") & ") = " & MainDB.SqlString(pScalaInterno.ToLower.Replace("int." & dati.Interno.ToLower, "").Replace(" ", "").Trim) & ")"
      ElseIf (dati.Edificio <> "") Then
        condizione_sql &= " And (" & MainDB.SqlLower & "(" & MainDB.SqlReplace("(scale.codice " & MainDB.SqlConcat & " scale.nome)", " ", "") & ") = " & MainDB.SqlString((dati.Edificio & dati.Scala).Replace(" ", "").ToLower.Trim) & ")"
      Else
        condizione_sql &= " And (" & MainDB.SqlLower & "(" & MainDB.SqlReplace("scale.nome", " ", "") & ") = " & MainDB.SqlString(dati.Scala.Replace(" ", "").ToLower.Trim) & ")"
      End If
      condizione_sql &= " And (" & MainDB.SqlLower & "(" & MainDB.SqlReplace("Interno", " ", "") & ") = " & MainDB.SqlString(dati.Interno.Replace(" ", "").ToLower.Trim) & ")"
      If AssignedAndSet(pAnagrafica) Then
        condizione_sql &= " And (unitaimmobiliari.id = pontequoteui.id_ui)"
        condizione_sql &= " And (pontequoteui.id_anagrafica = " & pAnagrafica.Id & ")"
      End If

      condizione_sql &= ")"

      collana.ListaCondizioni.AggiungiFiltro("", "id",
                                             " In ",
                                             condizione_sql, "", False)


      collana.Carica(True)
      ' Several matches log an ambiguity message and leave ui unset, so the "not found" message
      ' below is logged as well.
      If collana.Count = 1 Then
        ui = collana(0)
      ElseIf collana.Count > 0 Then
        If pAvvisaSeNonTrovato Then
          r = cCODERR_ScalaInternoAmbiguo & " - ambiguità " & riferimento & ": trovate " & collana.Count & " unità"
          messaggio = New CMessaggio(My.Resources.Resources.Lvw_Errore16, r, pGruppoLog)
          messaggio.RiferimentiAggiuntivi = pRiferimento
          LOG.Add(messaggio)
        End If
      End If
    End If


    If Not AssignedAndSet(ui) Then
      If pAvvisaSeNonTrovato Then
        If AssignedAndSet(pAnagrafica) Then
          r = cCODERR_ScalaInternoRagioneSocialeNonTrovato & " - U.I. con riferimento a " & riferimento
          r &= ", collegata a " & pAnagrafica.RagioneSociale & ",  non trovata In archivio"
        Else
          r = cCODERR_ScalaInternoNonTrovato & " - U.I. con riferimento a " & riferimento & " non trovata In archivio"
        End If
        messaggio = New CMessaggio(My.Resources.Resources.Lvw_Errore16, r, pGruppoLog)
        messaggio.RiferimentiAggiuntivi = pRiferimento
        LOG.Add(messaggio)
      End If
    End If


    GetUIPerInterno = ui

  End Function

  ''' <summary>
  ''' Uses only the first "°". For "3° Rata": with pProvaNumeroRataDavanti the result is "3 Rata";
  ''' otherwise it is "Rata n. 3", or "Rata3" when pEscludiDicituraNum is set. Text without "°" is
  ''' returned unchanged.
  ''' </summary>
  Public Function TrasformaDescrizioneRataInDescrizioneLibroCassa(pDescrizioneGruppoRate As String, pProvaNumeroRataDavanti As Boolean, pEscludiDicituraNum As Boolean) As String

    Const DICITURA_NUM As String = " n. "

    Dim r As String = pDescrizioneGruppoRate
    Dim s As String = ""
    Dim i As Integer

    i = r.IndexOf("°")
    If (i <> -1) Then
      If (pProvaNumeroRataDavanti) Then
        s = r.Substring(0, i) & r.Substring(i + 1)
      Else
        s = r.Substring(i + 1).Trim
        If Not pEscludiDicituraNum Then
          s &= DICITURA_NUM
        End If
        s &= r.Substring(0, i)
      End If
    Else
      s = pDescrizioneGruppoRate
    End If
    TrasformaDescrizioneRataInDescrizioneLibroCassa = s

  End Function

End Class
