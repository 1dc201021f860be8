' Imports a semicolon-separated instalment file into the exercise being processed, turning header
' columns into instalment groups with their due dates and detail rows into per-person allocations.
' The file is read once into rows, and each row is either a header or a detail row. A header
' resets the column indexes and the list of decoded column descriptors, and detail rows read their
' amounts through those indexes and descriptors. After the loop, every changed group has its
' instalments spread and is persisted, unless a blocking error occurred. A small helper adds a
' payment line to an accounting registration.
Imports TalleRio.FunzioniGlobali
Imports TalleRio.Costanti
Imports TalleRio.My.Resources
Imports System.IO
Imports TalleRio.FunzioniEStampeBralaTix
Imports TalleRio.FunzioniFrameWorkMS
Imports TalleRio.FunzioniFileSuDisco

Partial Public Class CImportaDati_PIGC
    Inherits CGestoreImportaDati

    ''' <summary>
    ''' Returns True only when neither blocking flag is set, and only then clears FileRate. It
    ''' returns False when the file yields no rows, when no exercise is assigned, or when the
    ''' exercise has no accounts. Row-level problems set ErroreBloccanteAna but let the loop
    ''' continue, while blocking errors stop it.
    ''' </summary>
    Public Function ImportaRate(ByVal pMostraProgresso As Boolean) As Boolean
        Const n As String = "Importazione rate"
        Dim RigaIntestazioni() As String
        ' Every index stays -1 until a header cell matches it, and all of them are reset on each
        ' header row, so a detail row always uses the most recent header.
        Dim IndiceTotale As Integer = -1
        Dim IndiceEdificioScala As Integer = -1
        Dim IndiceNominativo As Integer = -1
        Dim IndicePrimoRata As Integer = -1
        Dim IndiceSaldoIniziale As Integer = -1

        Dim ElencoColonneGestite As New List(Of String)
        Dim ListaComuniSU As List(Of String())
        Dim Elemento() As String
        Dim RigaPadre As List(Of String)
        Dim s As String
        Dim Str As String
        Dim StrInterno As String
        Dim Msg As CMessaggio
        Dim i As Integer, j As Integer
        Dim NumImportati As Integer = 0
        Dim Id As String
        Dim Ui As CUnitàImmobiliare = Nothing
        Dim Ana As CAnagrafica = Nothing
        Dim ErroreBloccante As Boolean = False
        Dim ErroreBloccanteAna As Boolean = False
        Dim EsercizioInLavorazione As CEsercizio
        ' Groups are collected across all header rows and found again by their "sysutils" value,
        ' so a group is added only once even if several headers produce the same tag.
        Dim ListaCG As New CPerCollection(GetType(CGruppoRate), , Nothing)
        Dim QP As CQuotaPersona, StrSoggetto As String, Catasto As CCatalogo
        Dim ListaQP As New CPerCollection(GetType(CQuotaPersona), , Nothing)
        Dim Recap As String
        Dim PIGC_DatiScadenza As CPIGC_DatiScadenza
        ' Holds the descriptors decoded from the current header, in column order. It is cleared on
        ' each header, so detail rows iterate only over the latest set.
        Dim ListaDatiScadenze As New List(Of CPIGC_DatiScadenza)

        ' Each row comes back as an array of fields, split on ";" and read with the system default
        ' encoding.
        ListaComuniSU = FunzioniEStampeBralaTix.LeggiFileCSV(FileRate, ";", System.Text.Encoding.Default)
        If ListaComuniSU.Count > 0 Then
            EsercizioInLavorazione = GetEsercizio(n)
            If AssignedAndSet(EsercizioInLavorazione) Then
                If EsercizioInLavorazione.ContiEsercizio.Count > 0 Then
                    Dim TotNumRighe As Integer = ListaComuniSU.Count
                    NumImportati = 0
                    ' For files of 10 rows or fewer, no progress bar is shown, whatever the caller
                    ' asked for.
                    If TotNumRighe <= 10 Then pMostraProgresso = False
                    Dim BarraDiProgresso As CProgressoOperazione = Nothing
                    If pMostraProgresso Then
                        BarraDiProgresso = New CProgressoOperazione()
                        BarraDiProgresso.Inizializza(True, 0, TotNumRighe, 1, False, Nothing, False, Nothing, ContentAlignment.MiddleCenter)
                    End If
                    For i = 0 To TotNumRighe - 1
                        Elemento = ListaComuniSU(i)
                        RigaPadre = FunzioniEStampeBralaTix.ListOf_ImportaDaVettore(Elemento)
                        ' Recap is the whole row joined with spaces and attached to the messages
                        ' about this row so the user can find it.
                        Recap = FunzioniEStampeBralaTix.ListOf_CreaStringaSeparata(RigaPadre, " ", False).Trim
                        ' Rows that IsRigaIntestazioni recognises through the "num" key are
                        ' treated as headers, and every other row is a candidate detail row.
                        If IsRigaIntestazioni(Elemento, "num") Then
                            RigaIntestazioni = Elemento
                            IndiceTotale = -1
                            IndiceEdificioScala = -1
                            IndiceNominativo = -1
                            IndicePrimoRata = -1
                            IndiceSaldoIniziale = -1
                            ListaDatiScadenze.Clear()
                            For j = 0 To RigaIntestazioni.GetUpperBound(0)
                                ' Cells are lower-cased, trimmed and stripped of all spaces, so
                                ' "Scala e interno" matches "scalaeinterno".
                                s = RigaIntestazioni(j).ToLower.Trim.Replace(" ", "")
                                Select Case s
                                    Case "num" : IndiceTotale = j
                                    Case "scalaeinterno" : IndiceEdificioScala = j
                                    Case "nominativoadebito->pagato->" : IndiceNominativo = j
                                    Case "saldoiniziale"
                                        'Primo mese dell'esercizio
                                        IndiceSaldoIniziale = j
                                        ' The scan starts at the saldoiniziale column itself, so
                                        ' that column is also decoded as a descriptor and is later
                                        ' recognised through IndiceColonna. Blank cells are
                                        ' skipped, and the scan stops at "totale", whose index
                                        ' becomes IndicePrimoRata. If no "totale" cell exists,
                                        ' IndicePrimoRata stays -1 and the first detail row fails
                                        ' the header check.
                                        For w As Integer = j To RigaIntestazioni.GetUpperBound(0)
                                            s = RigaIntestazioni(w).Trim
                                            If s = "" Then Continue For
                                            If s.ToLower = "totale" Then
                                                IndicePrimoRata = w
                                                Exit For
                                            End If
                                            PIGC_DatiScadenza = New CPIGC_DatiScadenza
                                            ' The tag key joins the exercise Id and the raw header
                                            ' text, for example Id 7 with the header "Rata 1"
                                            ' gives "7_Rata 1".
                                            Dim Causale As String = GetTagImportazione(EsercizioInLavorazione.Id & "_" & s, n)
                                            ' A column that fails to decode sets ErroreBloccante,
                                            ' which ends both the w and j loops. The next
                                            ' non-header row then ends the row loop.
                                            If PIGC_DatiScadenza.Decodifica(s, w, Causale, LOG, n, EsercizioInLavorazione) Then
                                                ListaDatiScadenze.Add(PIGC_DatiScadenza)
                                                Dim Gr As CGruppoRate
                                                ' The group is looked up in three places in turn:
                                                ' groups already collected in this import, then an
                                                ' object previously imported under the same Causale,
                                                ' and finally a new straordinarie group tagged
                                                ' "PIGC".
                                                Gr = ListaCG.TrovaIlPrimoDalValoreDelCampo("sysutils", Causale, False, "", False, "")
                                                If Gr Is Nothing Then _
                                                    Gr = GetOggettoImportato(GetType(CGruppoRate), Causale, False, n, LinkCondominio.Nome & " - " & EsercizioInLavorazione.NomeEsteso)
                                                If Gr Is Nothing Then
                                                    Gr = New CGruppoRate
                                                    With Gr
                                                        .SysUtils = Causale
                                                        .Descrizione = PIGC_DatiScadenza.Descrizione
                                                        .Codice = "PIGC"
                                                        .LinkEsercizio = EsercizioInLavorazione
                                                        .IgnoraNeiSolleciti = False
                                                        .Straordinarie = True
                                                        .ApprossimaEuro = False
                                                        .RaccogliDecimali = False
                                                    End With
                                                End If
                                                ' The group is added to ListaCG only when it is not
                                                ' already there, so a group found in the first
                                                ' lookup is not added twice.
                                                If ListaCG.TrovaIlPrimoDalValoreDelCampo("sysutils", Gr.SysUtils, False, "", False, "") Is Nothing Then
                                                    ListaCG.AggiungiNuovo(Gr, -1, Nothing, True, Nothing, True)
                                                End If
                                                ' Each group keeps one due date per descriptor TAG,
                                                ' at 100 percent, so repeated headers do not
                                                ' duplicate due dates.
                                                If Gr.Scadenze().TrovaIlPrimoDalValoreDelCampo("sysutils", PIGC_DatiScadenza.TAG, False, "", False, "") Is Nothing Then
                                                    With CType(Gr.Scadenze().AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True), CGruppoRate_Scadenza)
                                                        .SysUtils = PIGC_DatiScadenza.TAG
                                                        .Data = PIGC_DatiScadenza.Data
                                                        .Numero = PIGC_DatiScadenza.NumeroRata
                                                        .Percentuale = 100
                                                        .Causale = PIGC_DatiScadenza.Descrizione
                                                    End With
                                                End If
                                            Else
                                                ErroreBloccante = True
                                            End If
                                            If ErroreBloccante Then Exit For
                                        Next w
                                End Select
                                If ErroreBloccante Then
                                    Exit For
                                End If
                            Next j
                        Else
                            ' Once a blocking error has been raised by a header, the first
                            ' following non-header row ends the import loop.
                            If ErroreBloccante Then Exit For
                            ' A row counts as a detail row when its first cell is numeric. It also
                            ' counts when it has enough cells, its "num" cell is blank and its
                            ' staircase cell is filled. Such a row continues a unit found on an
                            ' earlier row.
                            Dim IsRigaDettagliTotale As Boolean = IsNumeric(Elemento(0).Trim)
                            If Not IsRigaDettagliTotale Then
                                If IndiceTotale <> -1 AndAlso UBound(Elemento) >= IndiceNominativo Then
                                    If Elemento(IndiceTotale).Trim = "" AndAlso Elemento(IndiceEdificioScala).Trim <> "" Then
                                        IsRigaDettagliTotale = True
                                    End If
                                End If
                            End If
                            If IsRigaDettagliTotale Then
                                ' A detail row before a complete header, or before any group
                                ' exists, makes the whole import blocking.
                                If IndicePrimoRata = -1 OrElse IndiceTotale = -1 OrElse IndiceEdificioScala = -1 OrElse IndiceNominativo = -1 OrElse IndiceSaldoIniziale = -1 OrElse ListaCG.Count = 0 Then
                                    CreaMessaggioIntestazioniNonValide(n)
                                    ErroreBloccante = True
                                    Exit For
                                End If
                                Dim ErroreSuRiga As Boolean = False
                                Catasto = Nothing
                                ' Ui still holds the unit from an earlier row, so the message
                                ' cites that unit's code next to this row's staircase text.
                                If Elemento(IndiceNominativo).Trim = "" Then
                                    'Nessun nominativo
                                    ErroreSuRiga = True
                                    Str = Txt_ConcatenaStringa(cCODERR_NominativoNonIndicato, Elemento(IndiceEdificioScala), " - ", False)
                                    StrInterno = ""
                                    If AssignedAndSet(Ui) Then Ui.CalcolaCodiceEdificioCodiceScalaInterno(StrInterno)
                                    Str = Txt_ConcatenaStringa(Str, StrInterno, " - ", False)
                                    Str &= " - nominativo non presente"
                                    Msg = New CMessaggio(Lvw_Errore16, Str, n, "", False) : Msg.RiferimentiAggiuntivi = Recap : Msg.Oggetto = Ui : LOG.Add(Msg)
                                    ErroreBloccanteAna = True
                                End If
                                If Not ErroreSuRiga Then
                                    StrSoggetto = ""
                                    ' If the person is not found, the row is only marked as
                                    ' failed, because the comments in the code state that the
                                    ' message has already been emitted elsewhere.
                                    Ana = GetAnagrafica(Elemento(IndiceNominativo), n, True, "", False, "")
                                    If AssignedAndSet(Ana) Then
                                        Str = Elemento(IndiceTotale).Trim
                                        ' With a blank "num" cell, the row reuses the unit from a
                                        ' previous row. A staircase cell of "(inq)" sets Catasto
                                        ' to LinkInquilino, and the row fails if the person is not
                                        ' already among that unit's names.
                                        If Str = "" Then
                                            'Localizzato solo dal numero di edificio/scala
                                            'Dobbiamo ricercarlo per SCALA
                                            Str = Elemento(IndiceEdificioScala).Trim
                                            If Str.ToLower = "(inq)" Then Catasto = LinkInquilino
                                            If AssignedAndSet(Ui) AndAlso Not EsisteRagioneSocialeInUI(Ui, Ana.RagioneSociale, Nothing, True, n, Recap) Then
                                                'Bloccante
                                                ErroreSuRiga = True
                                            End If
                                        Else
                                            ' The first lookup passes False and no person. Only if
                                            ' no unit is returned is the second call made, with
                                            ' True and the person.
                                            Ui = GetUIPerInterno(Elemento(IndiceEdificioScala), n, False, Nothing, Recap)
                                            If AssignedAndSet(Ui) Then
                                                If Not EsisteRagioneSocialeInUI(Ui, Ana.RagioneSociale, Nothing, True, n, Recap) Then
                                                    'bloccante
                                                    ErroreSuRiga = True
                                                End If
                                            Else
                                                Ui = GetUIPerInterno(Elemento(IndiceEdificioScala), n, True, Ana, Recap)
                                            End If
                                        End If
                                        If AssignedAndSet(Ui) Then
                                            If Not ErroreSuRiga Then
                                                ' The subject label built after this call joins the
                                                ' person's name with Str and is passed, together
                                                ' with Recap, when the person quota is fetched.
                                                Ui.CalcolaCodiceEdificioCodiceScalaInterno(Str)
                                                StrSoggetto = Ana.RagioneSociale & " - " & Str
                                                QP = GetQuotaPersona(EsercizioInLavorazione,
                                            Ana, Ui, Catasto, StrSoggetto & vbCrLf & Recap, True, n)
                                                If AssignedAndSet(QP) Then
                                                    ' Walks the descriptors of the latest header. The
                                                    ' saldoiniziale column updates the quota's opening
                                                    ' balance, and each descriptor then gets an
                                                    ' allocation in its group.
                                                    For Each PIGC_DatiScadenza In ListaDatiScadenze
                                                        'Aggiornamento delle scadenze
                                                        If PIGC_DatiScadenza.IndiceColonna = IndiceSaldoIniziale Then
                                                            ' A cell that cannot be read as a number falls back
                                                            ' to 0, and the quota is persisted only when this
                                                            ' assignment changed its state.
                                                            QP.SaldoIniziale = FunzioniEStampeBralaTix.CSV_LeggiCampoNumerico(Elemento(IndiceSaldoIniziale), 0D)
                                                            If QP.State <> PerState.psNoModificato Then
                                                                ' A failed save of the opening balance marks the row
                                                                ' as failed, which skips this allocation and those
                                                                ' of all later columns of the row.
                                                                If QP.Persisti(True, True, False, Nothing, False, True, True) <> ErroriDB.NessunErrore Then
                                                                    Msg = New CMessaggio(Lvw_Errore16, StrSoggetto & ": errore aggiornamento saldo iniziale", n, "", False)
                                                                    FunzioniEStampeBralaTix.LOG_AggiungiMessaggio(LOG, Msg, 100, StringSplitOptions.RemoveEmptyEntries, -1)
                                                                    ErroreSuRiga = True
                                                                End If
                                                            End If
                                                        End If
                                                        Dim Gr As CGruppoRate = ListaCG.TrovaIlPrimoDalValoreDelCampo("sysutils", PIGC_DatiScadenza.TAG, False, "", False, "")
                                                        If Not ErroreSuRiga Then
                                                            ' Each person quota gets only one allocation per
                                                            ' group. A later row for the same quota is ignored,
                                                            ' so the first amount read is kept.
                                                            If Gr.Ripartizioni().TrovaIlPrimoDalValoreDelCampo("id_quota_persona", QP.Id, False, "", False, "") Is Nothing Then
                                                                With CType(Gr.Ripartizioni().AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True), CGruppoRate_Ripartizione)
                                                                    .LinkQuotaPersona = QP
                                                                    .Importo = FunzioniEStampeBralaTix.CSV_LeggiCampoNumerico(Elemento(PIGC_DatiScadenza.IndiceColonna), 0D)
                                                                End With
                                                            End If
                                                        End If
                                                    Next
                                                Else
                                                    'Errore msgbox già emesso..
                                                    ErroreSuRiga = True
                                                End If
                                            End If
                                        Else
                                            'Errore msgbox già emesso..
                                            ErroreSuRiga = True
                                        End If
                                    Else
                                        'Errore msgbox già emesso...
                                        ErroreSuRiga = True
                                    End If
                                End If
                                ' Row errors never stop the loop. They only make the final result
                                ' False and the closing message a warning.
                                If ErroreSuRiga Then
                                    ErroreBloccanteAna = True
                                End If

                            End If
                        End If
                        If BarraDiProgresso IsNot Nothing Then
                            ' The 10 ms pause happens on every row while the bar is shown, so 500
                            ' rows add about 5 seconds.
                            System.Threading.Thread.Sleep(10) : BarraDiProgresso.Aggiorna(i, n, "Dettaglio " & i)
                        End If
                    Next i
                    If BarraDiProgresso IsNot Nothing Then BarraDiProgresso.Termina()

                    'Ho tutte le quote persona
                    'Inserimento delle Ripartizioni
                    If Not ErroreBloccante Then
                        Dim FrmA As New frmAttesa : FrmA.Mostra("Memorizzazione rate in corso...", "")
                        For Each Gr As CGruppoRate In ListaCG
                            ' Only changed groups are saved. Each has its amounts spread by
                            ' percentage over its due dates first, and each successful save adds
                            ' one to NumImportati.
                            If Gr.State <> PerState.psNoModificato Then
                                FrmA.Mostra("Memorizzazione rate " & Gr.Descrizione, "")
                                'Spalmo
                                Gr.CalcolaRate(DateTime.MinValue, Nothing, eTipoSpalmaImportoSuRate.eTSISR_InPercentuale)
                                If Gr.Persisti(True, True, False, Nothing, False, True, True) = ErroriDB.NessunErrore Then
                                    NumImportati += 1
                                Else
                                    Msg = New CMessaggio(Lvw_Errore16, "Errore salvataggio rate " & Gr.Descrizione, n, "", False) : LOG.Add(Msg)
                                End If
                            End If
                        Next
                        FrmA.Close()
                        ' The count reported here is the number of groups saved.
                        Id = "Aggiornate " & NumImportati & " scadenze rate"
                        Msg = New CMessaggio(Lvw_Info16, Id, n, "", False) : LOG.Add(Msg)
                    End If

                    ' Row errors give a red warning icon, and a blocking error switches it to the
                    ' error icon.
                    If (ErroreBloccante Or ErroreBloccanteAna) Then
                        Msg = New CMessaggio(Lvw_WarningRed16, "Alcuni dati non sono stati importati", n, "", False)
                        If ErroreBloccante Then Msg.Icona = Lvw_Errore16
                        LOG.Add(Msg)
                    End If
                Else
                    ' An exercise with no accounts stops the import before any row is read.
                    Msg = New CMessaggio(Lvw_WarningRed16, "Necessaria la presenza di una cassa o di un conto corrente", n, "", False)
                    LOG.Add(Msg)
                    ErroreBloccante = True
                End If

            Else
                ' When no exercise is returned, the result is False and no message is added here.
                ErroreBloccante = True
            End If
        Else
            ' An empty read returns at once, leaving FileRate unchanged.
            MSMsgBox("Impossibile leggere dal file di importazione...", Nothing, vbExclamation, Nothing)
            Return False
        End If
        If (ErroreBloccante Or ErroreBloccanteAna) Then
            Return False
        Else
            ' FileRate is cleared only after a fully successful import.
            FileRate = ""
            Return True
        End If
    End Function

    ''' <summary>
    ''' Adds a new entry to the registration's Pagamenti and initialises it from the given
    ''' exercise-account bridge, then returns that entry. Neither ByRef argument is reassigned.
    ''' </summary>
    Public Function CreaPagamento(ByRef pRegistrazione As CRegistrazioneContabile, ByRef pPonteEsercizioConto As CPonteEsercizioConto) As CRegistrazioneContabile_Pagamento
        CreaPagamento = pRegistrazione.Pagamenti.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
        CreaPagamento.InizializzaDaRegistrazioneContabile(Nothing, Nothing, Nothing, pPonteEsercizioConto, DateTime.MinValue, -999999D)

    End Function

End Class
