' Adds rate and legend helpers and advanced maintenance operations to the extraordinary-expenses
' certification form, all working on the detail records in mCertificazione.Record1. Most
' operations follow the same path. They gather candidate records into a CScelta collection, with
' the intervention start text as the group and the record reference as the text. They let the user
' multi-select through SceglineMolti, ask for confirmation, and change the linked
' CCLPC_DettaglioPersonale objects, which are persisted one by one. Affected records are then
' re-read from the certification's personal-detail cache and the list is refreshed. That re-read
' must follow persistence, or the list shows stale amounts.
Imports TalleRio.FunzioniEStampeBralaTix
Imports TalleRio.FunzioniEStampe
Imports Microsoft.VisualBasic.FileIO

Partial Public Class frmCertificazioneSpeseStraordinarie
    Inherits System.Windows.Forms.Form

#Region "Private Members"

    ''' <summary>
    ''' Panel identifiers; with default enum numbering they take the values 0, 1 and 2 in
    ''' declaration order.
    ''' </summary>
    Private Enum ePannello
        ePnl_Dati
        ePnl_Ripartizione
        ePnl_Record1
    End Enum

#End Region

#Region "Gestori Eventi"

    ''' <summary>
    ''' Shows every cession/discount flag as "list value - description", one per paragraph, for the
    ''' user's reference.
    ''' </summary>
    Private Sub mnuLegendaFlagCessioneSconto_Click(sender As System.Object, e As System.EventArgs) Handles mnuLegendaFlagCessioneSconto.Click
        Dim testo As String = ""
        Dim tmp As String
        For Each valore As eCLPC_FlagCessioneSconto In FunzioniEStampeBralaTix.Enum_GetArray(GetType(eCLPC_FlagCessioneSconto))
            ' The ordering placeholder is not a real flag, so it is left out of the legend.
            If valore = eCLPC_FlagCessioneSconto.eCLPC_FCS_nessun_ordinamento Then
                Continue For
            End If
            tmp = MainGestoreFiscali.CLPC_GetFlagCessioneSconto_ValorePerElenco(valore) & " - " & MainGestoreFiscali.CLPC_GetFlagCessioneSconto_Descrizione(valore)
            testo = Txt_ConcatenaStringa(testo, tmp, vbNewLine & vbNewLine)
        Next
        MSMsgBox(testo, , MsgBoxStyle.Information)
    End Sub

    ''' <summary>
    ''' Builds a two-row text for one intervention type and year, first without and then with
    ''' Superbonus. Each row holds the deduction rate, or "__%" when the rate is zero, followed by
    ''' two tick boxes separated by tabs. The first box is company deductibility and the second is
    ''' cession/discount availability. It fills the Testo3/Testo4 cells of the coefficient export
    ''' report.
    ''' </summary>
    Public Function GetTestoAliquota(ByRef pTipoIntervento As CCatalogo, ByVal pAnno As Integer)
        Dim testo As String = ""
        Dim aliquota As Double
        testo = Txt_ConcatenaStringa(testo, "Senza Superbonus:", " - ")
        aliquota = mCertificazione.GetAliquotaDetrazione(pTipoIntervento, pAnno, False)
        If aliquota <> 0 Then
            testo = Txt_ConcatenaStringa(testo, aliquota & "%", vbTab)
        Else
            testo = Txt_ConcatenaStringa(testo, "__%", vbTab)
        End If
        ' Both tick boxes are left empty whenever the rate is zero, whatever the certification
        ' would say about the type.
        If aliquota <> 0 AndAlso mCertificazione.IsDetraibilePerAzienda(pTipoIntervento) Then
            testo = Txt_ConcatenaStringa(testo, "[X]", vbTab & vbTab)
        Else
            testo = Txt_ConcatenaStringa(testo, "[ ]", vbTab & vbTab)
        End If
        If aliquota <> 0 AndAlso mCertificazione.IsCessioneOppureScontoPossibile(pTipoIntervento, False) Then
            testo = Txt_ConcatenaStringa(testo, "[X]", vbTab & vbTab)
        Else
            testo = Txt_ConcatenaStringa(testo, "[ ]", vbTab & vbTab)
        End If

        ' The second row repeats the same three checks, with the Superbonus flag set to True for
        ' both the rate and the cession/discount test.
        testo = Txt_ConcatenaStringa(testo, "Con Superbonus: ", vbNewLine)
        aliquota = mCertificazione.GetAliquotaDetrazione(pTipoIntervento, pAnno, True)
        If aliquota <> 0 Then
            testo = Txt_ConcatenaStringa(testo, aliquota & "%", vbTab)
        Else
            testo = Txt_ConcatenaStringa(testo, "__%", vbTab)
        End If
        If aliquota <> 0 AndAlso mCertificazione.IsDetraibilePerAzienda(pTipoIntervento) Then
            testo = Txt_ConcatenaStringa(testo, "[X]", vbTab & vbTab)
        Else
            testo = Txt_ConcatenaStringa(testo, "[ ]", vbTab & vbTab)
        End If
        If aliquota <> 0 AndAlso mCertificazione.IsCessioneOppureScontoPossibile(pTipoIntervento, True) Then
            testo = Txt_ConcatenaStringa(testo, "[X]", vbTab & vbTab)
        Else
            testo = Txt_ConcatenaStringa(testo, "[ ]", vbTab & vbTab)
        End If
        Return testo
    End Function

    ''' <summary>
    ''' Exports one report row per active expense type, showing the rates for the certification's
    ''' fiscal year and for the following year side by side.
    ''' </summary>
    Private Sub cmdEsportaCoefficienti_Click(sender As System.Object, e As System.EventArgs) Handles cmdEsportaCoefficienti.Click
        Dim anno As Integer
        anno = mCertificazione.AnnoFiscale
        Dim r As frmCRViewer
        Dim op As COpzioniStampa
        Dim rptAliquote As rptAliquoteCS
        Dim itemReport As CCR_Item1
        Dim listaCoefficienti As New List(Of CCR_Item1)
        For Each i As CCatalogo In MainDB().TrovaCollezioneGlobale("TipoSpesaCertificazioneStraordinaria")
            ' Only catalog entries with a numeric code that are not obsolete reach the report; the
            ' code is used both as a sort position and as displayed text.
            If IsNumeric(i.Valore) AndAlso Not i.IsObsoleto Then
                itemReport = New CCR_Item1
                itemReport.PosizioneN1 = i.Valore
                itemReport.Testo1 = i.Valore
                itemReport.Testo2 = i.Descrizione
                itemReport.Testo5 = "Anno " & anno
                itemReport.Testo3 = GetTestoAliquota(i, anno)
                ' Addition binds tighter than "&", so for fiscal year 2023 this reads "Anno 2024".
                itemReport.Testo6 = "Anno " & anno + 1
                itemReport.Testo4 = GetTestoAliquota(i, anno + 1)
                listaCoefficienti.Add(itemReport)
            End If
        Next i

        ' The wait cursor covers only the report preparation and is reset before the viewer opens.
        Cursor = Cursors.WaitCursor

        rptAliquote = New rptAliquoteCS
        op = FunzioniEStampeBralaTix.Stampa_InizializzaOpzioni(rptAliquote, MainInstaller().AnagraficaStudio.Id, , , "Aliquote CS")
        op.SetTitoloEsportazione("Aliquote CS")
        ' The rows are bound to the report's "aliquote" table before the print options and the
        ' p_Anno parameter are applied.
        rptAliquote.Database.Tables("aliquote").SetDataSource(listaCoefficienti)
        op.ApplicaAlReport(rptAliquote)
        FunzioniEStampeBralaTix.CR_AggiornaParametro(rptAliquote, "p_Anno", anno)

        Cursor = Cursors.Default

        r = New frmCRViewer
        r.MostraReport(rptAliquote, op)

    End Sub

    ''' <summary>
    ''' Asks whether to restore earlier advanced options, lets the user choose which detail records
    ''' to restore, and hands them to RecuperaOpzioni2023.
    ''' </summary>
    Private Sub mnuTentaRecuperoOpzioni_Click(sender As System.Object, e As System.EventArgs) Handles mnuTentaRecuperoOpzioni2023.Click

        Dim testo As String = ""
        testo = "Si desidera tentare di recuperare le impostazioni avanzate di uno o più nominativi?" & vbNewLine & vbNewLine

        testo &= "N.B." & vbNewLine
        testo &= "Il ripristino delle opzioni precedenti annullerà eventuali impostazioni avanzate presenti attualmente per i nominativi selezionati"

        ' Any answer other than Yes cancels before anything is loaded.
        If MSMsgBox(testo,, MsgBoxStyle.YesNo + MsgBoxStyle.Question) <> vbYes Then
            Exit Sub
        End If

        'possiamo prevedere di selezionare alcuni nominativi. In questo caso agiremo solo su loro

        Dim listaRecord1 As CPerCollection = Nothing
        Dim collSelezionata As CPerCollection
        Dim rec1 As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio
        Dim scelta As CScelta
        collSelezionata = New CPerCollection(True, Me, MainDB)
        collSelezionata.CaricaElementi(GetType(CScelta))
        ' Only records linked to a registry entry are offered for selection.
        For Each r1 As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio In mCertificazione.Record1
            If AssignedAndSet(r1.LinkAnagrafica) Then
                scelta = collSelezionata.AggiungiNuovo
                ' The confirmation text variable is reused as the output buffer for the group and
                ' reference texts, so its earlier content is overwritten.
                r1.CalcolaTipoInterventoInizio(testo)
                scelta.Gruppo = testo
                r1.CalcolaRiferimentoDettaglio(testo)
                scelta.Testo = testo
                scelta.LinkOggetto = r1
            End If
        Next
        collSelezionata.StatoDiRicerca = True
        collSelezionata.MultiSelezione = True
        ' The chosen CScelta items come back as a new collection; when it is unassigned, nothing
        ' is restored.
        listaRecord1 = collSelezionata.SceglineMolti(Me, cmdAssegnaSN, frmMain)
        If Assigned(listaRecord1) Then
            ' The choices are unwrapped into the detail records they point to, because
            ' RecuperaOpzioni2023 iterates detail records.
            Dim collRipristino = New CPerCollection(GetType(CCertificazioneSpeseStraordinarie_Telematica_Dettaglio))
            For Each j As CScelta In listaRecord1
                collRipristino.AggiungiNuovo(j.LinkOggetto)
            Next
            ' False makes every selected record eligible, even those that already have current
            ' options, as the confirmation message warns.
            If RecuperaOpzioni2023(collRipristino, False) Then
                CaricaLvwRegistrazioni()
            End If
        End If

    End Sub


    ''' <summary>
    ''' For each record, looks for a stored personal detail under the record's identifier computed
    ''' with False, other than the one currently linked. The first match is re-keyed to the
    ''' identifier computed with True and saved, and the detail previously linked to the record is
    ''' deleted. The first save failure stops the loop. Only a run without errors marks the
    ''' per-condominium fix parameter as done. Returns True when no error occurred.
    ''' </summary>
    Private Function RecuperaOpzioni2023(pListaRecord1 As CPerCollection, pVerificaPresenzaOpzioniAttuali As Boolean) As Boolean
        Dim rec1 As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio
        Dim collDettagliPersonali As CPerCollection
        Dim rdp As CCLPC_DettaglioPersonale
        Dim nuovo As Boolean = False
        Dim errore As Boolean = False
        Dim riferimentoX As String = ""

        For Each rec1 In pListaRecord1
            ' With the check flag set, records that already have a linked personal detail are
            ' skipped.
            If pVerificaPresenzaOpzioniAttuali AndAlso AssignedAndSet(rec1.LinkCLPDettaglioPersonale) Then
                Continue For
            End If
            collDettagliPersonali = New CPerCollection(GetType(CCLPC_DettaglioPersonale))
            collDettagliPersonali.ListaCondizioni.AggiungiFiltro("", "identificativo", " = ", MainDB.SqlString(rec1.GetIdentificativoDettaglioPersonale(False)), "", False, " AND ")
            ' Excluding the linked detail's id prevents the record from picking up its own current
            ' options.
            collDettagliPersonali.ListaCondizioni.AggiungiFiltro("", "id", " <> ", rec1.LinkCLPDettaglioPersonale.Id, "", False, " AND ")
            collDettagliPersonali.Carica()
            If collDettagliPersonali.Count > 0 Then
                'Devo recuperarlo
                rdp = collDettagliPersonali(0)
                ' Re-keying is the restore step. If the key does not change, the state stays
                ' unmodified and neither a save nor a deletion happens.
                rdp.Identificativo = rec1.GetIdentificativoDettaglioPersonale(True)
                If rdp.State <> PerState.psNoModificato Then
                    nuovo = True
                    ' A True result from Persisti is treated as a failure here. The error names
                    ' the record and the loop stops, while changes saved for earlier records stay
                    ' saved.
                    If rdp.Persisti(True, True, True) Then
                        rec1.CalcolaRiferimentoDettaglio(riferimentoX)
                        errore = True
                        'Abbiamo fallito
                        MSMsgBox("Errore nel recupero delle opzioni di " & riferimentoX,, MsgBoxStyle.Exclamation)
                        Exit For
                    Else
                        ' Only after the recovered detail is saved is the record's current detail
                        ' deleted and its link cleared, so the record never loses both.
                        If AssignedAndSet(rec1.LinkCLPDettaglioPersonale) Then
                            rec1.LinkCLPDettaglioPersonale.Elimina(True, True)
                            rec1.LinkCLPDettaglioPersonale = Nothing
                        End If
                    End If
                End If
            End If
        Next

        ' The fix flag is written only when every record went through; after a failure it keeps
        ' its previous value.
        If Not errore Then
            Dim op As CParametroSistema
            op = GetParametroFixOpzioni2023()
            If op IsNot Nothing Then
                op.ValoreBooleano = True
                If op.State <> PerState.psNoModificato Then
                    op.Persisti(True, True, False)
                End If
            End If
            ' The registrations list is reloaded only when at least one detail was actually
            ' re-keyed.
            If nuovo Then
                CaricaLvwRegistrazioni()
            End If
        End If

        Return Not errore
    End Function


    ''' <summary>
    ''' Returns the system parameter that records whether the options fix has run for this
    ''' condominium. For condominium id 15, for example, the key is group "CLPS", subgroup "fix",
    ''' name "2023_opzioni_idcond_15".
    ''' </summary>
    Private Function GetParametroFixOpzioni2023() As CParametroSistema
        Dim gruppo As String
        Dim sottoGruppo As String
        Dim nome As String
        gruppo = "CLPS"
        sottoGruppo = "fix"
        nome = "2023_opzioni_idcond_" & mCertificazione.GetCondominio.Id

        Dim coll As New CPerCollection(GetType(CParametroSistema))
        coll.ListaCondizioni.AggiungiFiltro("", "gruppo", " = ", MainDB.SqlString(gruppo), "", True, " AND ")
        coll.ListaCondizioni.AggiungiFiltro("", "sotto_gruppo", " = ", MainDB.SqlString(sottoGruppo), "", True, " AND ")
        coll.ListaCondizioni.AggiungiFiltro("", "nome_proprieta", " = ", MainDB.SqlString(nome), "", True, " AND ")
        ' Newest first, so if duplicates exist the most recently created one is used.
        coll.ListaOrdinamenti.Add("id DESC")
        coll.Carica()

        ' When none exists, an unsaved parameter set to False is returned. It is stored only when
        ' the caller changes its value and persists it.
        If coll.Count = 0 Then
            Dim p As CParametroSistema
            p = New CParametroSistema
            p.Gruppo = gruppo
            p.SottoGruppo = sottoGruppo
            p.NomeProprietà = nome
            p.Descrizione = "aggiornamento chiave opzioni"
            p.ValoreBooleano = False
            GetParametroFixOpzioni2023 = p
        Else
            GetParametroFixOpzioni2023 = coll(0)
        End If
    End Function

    ''' <summary>
    ''' Offers the two advanced operations in a combo dialog and runs the chosen one by its key.
    ''' Cancelling leaves op unset, so nothing runs.
    ''' </summary>
    Private Sub cmdFunzioniAvanzate_Click(sender As Object, e As EventArgs) Handles cmdFunzioniAvanzate.Click
        Dim listaOpzioni As New List(Of CCmbItem)

        Dim op As CCmbItem


        op = New CCmbItem("Azzera importi nominativi non più presenti", "AzzeraNominativiNonPresenti", Nothing, False)
        listaOpzioni.Add(op)
        op = New CCmbItem("Elimina personalizzazioni importo", "EliminaPersonalizzazioniImporto", Nothing, False)
        listaOpzioni.Add(op)

        Dim ask As New frmChiediConCombo
        op = ask.Mostra("CERTIFICAZIONE LAVORI PARTI COMUNI", "Funzioni avanzate", "Operazione da effettuare", listaOpzioni, True, True, , , )
        If op IsNot Nothing Then
            Select Case op.Chiave
                Case "AzzeraNominativiNonPresenti"
                    AzzeraImportoNominativiNonPiùPresenti()
                Case "EliminaPersonalizzazioniImporto"
                    EliminaPersonalizzazioniImporto()
            End Select
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Sets to zero the amounts of selected people no longer present at fiscal year end. Each
    ''' removed amount is spread over the other people of the same unit who are still present and
    ''' already hold a non-zero amount, in proportion to what they hold.
    ''' </summary>
    Public Sub AzzeraImportoNominativiNonPiùPresenti()
        Dim listaDettagliCandidati As New CPerCollection(GetType(CScelta))
        Dim rec1 As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio
        Dim dettaglio As CScelta
        Dim riferimentoX As String = ""
        Dim errore As Boolean = False

        For Each rec1 In mCertificazione.Record1
            'Questo giro è sui dati da ripartire
            If rec1.ImportoAssegnato <> 0 AndAlso Not rec1.IsPersonaPresenteAFineAnnoFiscale() Then
                dettaglio = listaDettagliCandidati.AggiungiNuovo
                rec1.CalcolaTipoInterventoInizio(riferimentoX)
                dettaglio.Gruppo = riferimentoX
                rec1.CalcolaRiferimentoDettaglio(riferimentoX)
                dettaglio.Testo = FormattaValuta(rec1.ImportoAssegnato, True, 0) & " - " & riferimentoX
                dettaglio.LinkOggetto = rec1
            End If
        Next

        If listaDettagliCandidati.Count > 0 Then
            listaDettagliCandidati.StatoDiRicerca = True
            listaDettagliCandidati.MultiSelezione = True
            listaDettagliCandidati.TipoScelta = eTipoSceltaCollection.CLPC_SelezioneNominativiNonPiùPresentiPerAzzerare
            listaDettagliCandidati = listaDettagliCandidati.SceglineMolti(Me, , frmMain)
            If COLL_IsNotEmpty(listaDettagliCandidati) Then
                ' The cutoff date shown in the question is built from the string "31/12/" plus the
                ' fiscal year.
                If MSMsgBox("Si desidera azzerare gli importi per i nominativi selezionati e ripartire in proporzione questi importi tra i nominativi presenti al " & CDate("31/12/" & mCertificazione.AnnoFiscale) & " nella stessa unità immobiliare?",, MsgBoxStyle.Question + MsgBoxStyle.YesNo) = vbYes Then
                    Dim l2Azzera As New CPerCollection(GetType(CCertificazioneSpeseStraordinarie_Telematica_Dettaglio))
                    For Each j As CScelta In listaDettagliCandidati
                        l2Azzera.AggiungiNuovo(j.LinkOggetto)
                    Next
                    Dim up As New CUnitàImmobiliare
                    Dim l2Sostituisci As New CPerCollection(GetType(CCertificazioneSpeseStraordinarie_Telematica_Dettaglio))
                    Dim msg As New List(Of CMessaggio)
                    Dim msgX As CMessaggio
                    Dim riferimentoGlobX As String = ""
                    Dim importoGlob As Decimal = 0
                    Dim importoCurr As Decimal = 0
                    Dim lc As itemsComparer

                    ' This comparer is created but not passed to any call that follows.
                    lc = New CPerElementItemComparer("Importo_Assegnato", SortOrder.Ascending, eCPerElementCompareType.Numero, True)

                    Dim l2Assegna As CPerCollection
                    Dim rec1X As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio
                    ' Selected records are processed one after another. A recipient already
                    ' increased by an earlier record in this loop takes part with its updated
                    ' amount, so results depend on selection order.
                    For Each r1 As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio In l2Azzera
                        'Cerco chi assegnare l'importo
                        importoGlob = 0
                        r1.CalcolaRiferimentoDettaglio(riferimentoGlobX)
                        importoCurr = r1.ImportoAssegnato
                        'Mi carico tutti i destinatari
                        l2Assegna = New CPerCollection(GetType(CCertificazioneSpeseStraordinarie_Telematica_Dettaglio))
                        For Each r1X As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio In r1.GetFratelli
                            ' Recipients must be present at year end, so they can never be records
                            ' being zeroed, which are all absent. Negative amounts also qualify,
                            ' since only zero is excluded.
                            If r1X.IsPersonaPresenteAFineAnnoFiscale AndAlso Math.Abs(r1X.ImportoAssegnato) <> 0 Then
                                l2Assegna.AggiungiNuovo(r1X)
                                importoGlob += r1X.ImportoAssegnato
                            End If
                        Next

                        ' With no eligible sibling, the record is left untouched and only a
                        ' warning is logged for it.
                        If l2Assegna.Count = 0 Then
                            msgX = New CMessaggio(My.Resources.Resources.Lvw_WarningRed16, "Nessun nominativo disponibile per assegnare l'importo azzerato", riferimentoGlobX,,)
                            LOG_AggiungiMessaggio(msg, msgX)
                        Else
                            Dim importoX As Decimal
                            Dim importoTOT As Decimal = 0
                            Dim riferimentoIterX As String = ""
                            For Each r1X As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio In l2Assegna
                                l2Sostituisci.AggiungiNuovo(r1X)
                                r1X.CalcolaRiferimentoDettaglio(riferimentoX)
                                ' Each share is the recipient's fraction of the group total times
                                ' the removed amount. With 300 to remove and siblings holding 600
                                ' and 400, importoGlob is 1000 and the shares are 180 and 120, so
                                ' the siblings end at 780 and 520. Each share is rounded
                                ' separately through FormattaValuta.
                                importoX = FormattaValuta(r1X.ImportoAssegnato / importoGlob * importoCurr, False)
                                r1X.LinkCLPDettaglioPersonale.ForzaPersistenza = True
                                ' The stored detail is updated first and the record copies its
                                ' value, keeping the two equal. ForzaPersistenza is set on the
                                ' detail just before.
                                r1X.LinkCLPDettaglioPersonale.ImportoAssegnato = r1X.ImportoAssegnato + importoX
                                r1X.ImportoAssegnato = r1X.LinkCLPDettaglioPersonale.ImportoAssegnato
                                importoTOT += importoX
                                ' A failed save logs an error and leaves the inner loop. The flag
                                ' check right after leaves the outer loop too, and changes already
                                ' saved are kept.
                                If r1X.LinkCLPDettaglioPersonale.State <> PerState.psNoModificato AndAlso r1X.LinkCLPDettaglioPersonale.Persisti(True, True, False) Then
                                    msgX = New CMessaggio(My.Resources.Resources.Lvw_Errore16, "Errore memorizzazione dati", riferimentoX,,)
                                    LOG_AggiungiMessaggio(msg, msgX)
                                    errore = True
                                    Exit For
                                End If
                            Next
                            If errore Then Exit For
                            ' The zeroed record is queued for re-reading too. Its stored detail
                            ' gets 0.1 while the in-memory amount becomes 0, and the detail is
                            ' then saved.
                            l2Sostituisci.AggiungiNuovo(r1)
                            r1.LinkCLPDettaglioPersonale.ImportoAssegnato = 0.1D
                            r1.ImportoAssegnato = 0
                            If r1.LinkCLPDettaglioPersonale.State <> PerState.psNoModificato AndAlso r1.LinkCLPDettaglioPersonale.Persisti(True, True, False) Then
                                msgX = New CMessaggio(My.Resources.Resources.Lvw_Errore16, "Errore memorizzazione dati", riferimentoGlobX,,)
                                LOG_AggiungiMessaggio(msg, msgX)
                                errore = True
                                Exit For
                            End If
                        End If
                    Next
                    'Aggiorno i risultati
                    If errore Then
                        msgX = New CMessaggio(My.Resources.Resources.Lvw_Errore16, "Errore aggiornamento importi", "Riepilogo",,)
                        LOG_AggiungiMessaggio(msg, msgX, 100, , 0)
                    End If
                    ' The result window appears only when there is at least one warning or error
                    ' to report.
                    If msg.Count > 0 Then
                        Dim riferimento As String
                        Dim msgConf As New frmMessaggio
                        riferimento = "AZZERAMENTO IMPORTI"
                        msgConf.Carica(eTipoFrmMessaggio.EFM_MsgListSemplice, msg, riferimento, , "Risultato operazione", "Dettagli")
                    End If
                    ' The touched records are refreshed from the certification's cache of personal
                    ' details. A recipient shared by several zeroed records appears more than once
                    ' and is simply re-read again.
                    Dim collDettagliPersonali = mCertificazione.GetCacheDettagliPersonali
                    'Ora vado a aggiornare

                    For Each rec1X In l2Sostituisci
                        rec1X.LeggiDatiDaDettaglioCLCP(collDettagliPersonali)
                        rec1X.AssegnaSituazioneParticolare()
                    Next

                    ' The list is redrawn only after every touched record has re-read its data.
                    RefreshLvwRecord1()
                End If
            End If
        Else
            ' Shown when no record has a non-zero amount for an absent person.
            MSMsgBox("Non ci sono importi da azzerare",, MsgBoxStyle.Exclamation)
        End If

    End Sub


    ''' <summary>
    ''' Lists records whose assigned amount differs from the distributed amount and, after selection
    ''' and confirmation, stores zero as each chosen record's assigned amount in its personal
    ''' detail. The records are then re-read from the cache.
    ''' </summary>
    Public Sub EliminaPersonalizzazioniImporto()
        Dim listaDettagliAnnullaPersonalizzazioni As New CPerCollection(GetType(CScelta))
        Dim rec1 As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio
        Dim dettaglio As CScelta
        Dim riferimentoX As String = ""

        For Each rec1 In mCertificazione.Record1
            'Questo giro è sui dati da ripartire
            If Math.Abs(rec1.ImportoAssegnato - rec1.ImportoRipartizione) >= 1 Then
                dettaglio = listaDettagliAnnullaPersonalizzazioni.AggiungiNuovo
                rec1.CalcolaTipoInterventoInizio(riferimentoX)
                dettaglio.Gruppo = riferimentoX
                rec1.CalcolaRiferimentoDettaglio(riferimentoX)
                dettaglio.Testo = riferimentoX
                dettaglio.LinkOggetto = rec1
            End If
        Next
        ' The selection window opens even when no record qualifies.
        listaDettagliAnnullaPersonalizzazioni.StatoDiRicerca = True
        listaDettagliAnnullaPersonalizzazioni.MultiSelezione = True
        listaDettagliAnnullaPersonalizzazioni.TipoScelta = eTipoSceltaCollection.CLPC_SelezioneNominativiPerAnnullarePersonalizzazioneImporti
        listaDettagliAnnullaPersonalizzazioni = listaDettagliAnnullaPersonalizzazioni.SceglineMolti(Me, , frmMain)
        If COLL_IsNotEmpty(listaDettagliAnnullaPersonalizzazioni) Then
            If MSMsgBox("Si desidera annullare le personalizzazioni dell'importo assegnato ai nominativi selezionati?",, MsgBoxStyle.Question + MsgBoxStyle.YesNo) = vbYes Then
                Dim collDannullaPers As New CPerCollection(GetType(CCertificazioneSpeseStraordinarie_Telematica_Dettaglio))
                Dim dp As CCLPC_DettaglioPersonale
                ' Each chosen item links back to its detail record, which is collected for the
                ' refresh that follows.
                For Each scelta As CScelta In listaDettagliAnnullaPersonalizzazioni
                    rec1 = scelta.LinkOggetto
                    collDannullaPers.AggiungiNuovo(rec1)
                    dp = rec1.LinkCLPDettaglioPersonale
                    ' ForzaPersistenza is set before the amount is changed. A save is attempted
                    ' only when the detail ends up modified.
                    dp.ForzaPersistenza = True
                    dp.ImportoAssegnato = 0
                    If dp.State <> PerState.psNoModificato Then
                        ' A True result from Persisti counts as a failure and shows a message
                        ' naming the record. The loop then goes on with the next selected record.
                        If dp.Persisti(True, True, False) Then
                            riferimentoX = ""
                            rec1.CalcolaRiferimentoDettaglio(riferimentoX)
                            riferimentoX = riferimentoX & vbNewLine
                            riferimentoX = riferimentoX & "Operazione interrotta"
                            MSMsgBox("Errore salvataggio dati: " & riferimentoX,, MsgBoxStyle.Critical)
                        End If
                    End If
                Next
                ' Every chosen record is re-read, including one whose save failed, and then the
                ' list is redrawn.
                Dim collDettagliPersonali = mCertificazione.GetCacheDettagliPersonali
                For Each rec1 In collDannullaPers
                    rec1.LeggiDatiDaDettaglioCLCP(collDettagliPersonali)
                    rec1.AssegnaSituazioneParticolare()
                Next
                RefreshLvwRecord1()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Applies AssegnaSN to the registry entry of the current detail record.
    ''' </summary>
    Private Sub mnuVersatoAnagrafica_Click(sender As Object, e As EventArgs) Handles mnuVersatoAnagrafica.Click
        AssegnaSN(GetRecord1.LinkAnagrafica)
    End Sub


End Class
