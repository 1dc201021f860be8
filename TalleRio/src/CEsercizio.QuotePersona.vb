' Moves an accounting registration into another fiscal year and looks up person quotas of this
' year by unit, person, role, percentage and date. The move relinks the registration's fund
' account, its detail subchapters or quotas, its attachment rights and its payments to their
' counterparts in the destination year. Each missing counterpart is logged as a pair of messages
' grouped under the registration's label. A failed check or save rolls the registration back by
' reloading it and its children. The quota lookups scan the year's QuotePersona collection, and
' each match found is added to a newly built collection.
Partial Public Class CEsercizio
    Inherits CPerElement

    ''' <summary>
    ''' Returns True only when every counterpart was found and, if pSalva is set, Persisti returned
    ''' srOk; when pSalva is off and pRichiamaModifica is on, it returns the result of the modal
    ''' editor. A registration type other than "1", "2" or "MOV" leaves lReturn at its Boolean
    ''' default of False with nothing logged. Every False result triggers the rollback at the end.
    ''' </summary>
    Public Function SpostaRegistrazioneContabileInAltroEsercizio(ByRef pLog As List(Of CMessaggio), ByRef pRegistrazioneOrigine As CRegistrazioneContabile, ByRef pEsercizioDestinazione As CEsercizio, pSalva As Boolean, pRichiamaModifica As Boolean, Optional pUsaQuestoNumeroDiRiferimento As Integer = 0) As Boolean
        Dim lReturn As Boolean
        Dim lAnagraficaParametro As CParametroSistema
        Dim lPreCambiamentoEsercizioRif As Integer
        Dim lDettaglioAttuale As CRegistrazioneContabile_Dettaglio
        Dim lQuota As CQuotaPersona
        Dim lSottocapitolo As CSottocapitolo
        Dim lEsercizio As CEsercizio
        Dim lPagamentoAttuale As CRegistrazioneContabile_Pagamento
        Dim lContoEsercizioAttuale As CPonteEsercizioConto
        Dim lContoOrigineAttuale As CContoCorrente
        Dim lDirittoAttuale As CDiritto
        Dim lMessaggio As CMessaggio
        Dim lImm As Image
        Dim lNome As String = ""
        Dim lContoDescrizione As String

        ' Read before any change: when this parameter is True and no explicit number is passed,
        ' the registration keeps its current reference number.
        lAnagraficaParametro = GetParametroProgramma("Contabilità", "MantieniNumRifInSpostamentoRegistrazione", True, "", "")
        ' Kept so the success message can tell whether the reference number changed during the
        ' move.
        lPreCambiamentoEsercizioRif = pRegistrazioneOrigine.Numero

        ' Captured before LinkEsercizio is overwritten, because the attachment rights are looked
        ' up by the origin year's Id.
        lEsercizio = pRegistrazioneOrigine.LinkEsercizio
        ' lNome is still empty here, so the label is always built; e.g. "Registrazione n. 15 del
        ' <date> - <description>" becomes the Gruppo of every log message for this registration.
        If lNome = "" Then lNome = "Registrazione n. " & pRegistrazioneOrigine.Numero & " del " & FormattaData(pRegistrazioneOrigine.Data, eTipoFormatoData.eTFD_Italiano) & " - " & pRegistrazioneOrigine.Descrizione

        If pRegistrazioneOrigine.LinkTipo.Valore = "2" Or pRegistrazioneOrigine.LinkTipo.Valore = "MOV" Then

            lReturn = True

            pRegistrazioneOrigine.LinkEsercizio = pEsercizioDestinazione
            ' Priority: an explicit non-zero number wins; otherwise a new number is requested only
            ' when the keep-number parameter is False.
            If pUsaQuestoNumeroDiRiferimento <> 0 Then
                pRegistrazioneOrigine.Numero = pUsaQuestoNumeroDiRiferimento
            Else
                If lAnagraficaParametro.ValoreBooleano = False Then
                    pRegistrazioneOrigine.Numero = pRegistrazioneOrigine.GetNuovoNumeroRegistrazione()
                End If
            End If

            ' Fondo Esercizio
            If AssignedAndSet(pRegistrazioneOrigine.LinkFondoEsercizio) Then
                lContoOrigineAttuale = pRegistrazioneOrigine.LinkFondoEsercizio.LinkContoCondominio.LinkConto
                ' The destination account is matched by bank ABI, branch CAB, account number, SIA
                ' code and bank type of the origin account.
                lContoEsercizioAttuale = pEsercizioDestinazione.GetContoCorrente(lContoOrigineAttuale.LinkFiliale.LinkBanca.ABI, lContoOrigineAttuale.LinkFiliale.CAB, lContoOrigineAttuale.Numero, lContoOrigineAttuale.CodiceSIA, True, lContoOrigineAttuale.LinkFiliale.LinkBanca.LinkTipo)
                If AssignedAndSet(lContoEsercizioAttuale) Then
                    pRegistrazioneOrigine.LinkFondoEsercizio = lContoEsercizioAttuale

                    ' The field's pick-list collection is re-filtered on the destination year and
                    ' reloaded, then the controls bound to it are refreshed so the choices on
                    ' screen belong to the new year.
                    Dim lcollFondi As CPerCollection = CType(pRegistrazioneOrigine.getCampo("Id_Fondo_Esercizio"), CPerField).ScegliDaCollection
                    If Assigned(lcollFondi) Then
                        lcollFondi.ListaCondizioni.TrovaPerNome("FiltroEsercizio").Valore = pEsercizioDestinazione.Id
                        lcollFondi.Ricarica(True, True)
                        FunzioniEStampeBralaTix.MainController().RefreshControls(lcollFondi, Me, True, True, Nothing, False, True)
                    End If
                Else
                    ' Each failure is logged as two messages: a warning header naming the item,
                    ' then an indented line without an image giving the reason.
                    lImm = My.Resources.Lvw_Warning16
                    lMessaggio = New CMessaggio(lImm, "", "", "", False)
                    lMessaggio.Gruppo = lNome
                    lMessaggio.Testo = "Fondo " & lContoOrigineAttuale.Descrizione
                    pLog.Add(lMessaggio)
                    lImm = Nothing
                    lMessaggio = New CMessaggio(lImm, "", "", "", False)
                    lMessaggio.Gruppo = lNome
                    lMessaggio.Testo = "  - Nessuna corrispondenza nell'esercizio " & pEsercizioDestinazione.NomeEsteso
                    pLog.Add(lMessaggio)
                    ' Processing goes on after a failure, so a single pass logs every missing
                    ' counterpart.
                    lReturn = False
                End If
            End If
            ' Only type "2" has its detail lines remapped; a "MOV" registration moves just its
            ' fund, attachments and payments.
            If pRegistrazioneOrigine.LinkTipo.Valore = "2" Then
                For Each lDettaglioAttuale In pRegistrazioneOrigine.Dettagli
                    ' A detail with no subchapter set is treated as a person-quota line and
                    ' remapped through GetQuotaCorrispondente instead.
                    If AssignedAndSet(lDettaglioAttuale.LinkSottocapitolo) Then
                        lSottocapitolo = GetSottocapitoloCorrispondente(lDettaglioAttuale.LinkSottocapitolo, pEsercizioDestinazione)
                        If AssignedAndSet(lSottocapitolo) Then
                            lDettaglioAttuale.LinkSottocapitolo = lSottocapitolo
                            ' The detail's own id_esercizio field is set as well as the link, so
                            ' both point to the destination year.
                            lDettaglioAttuale.getCampo("id_esercizio").AsInteger = pEsercizioDestinazione.Id

                            Dim lcollSottocapitoli As CPerCollection = CType(lDettaglioAttuale.getCampo("Id_sottocapitolo"), CPerField).ScegliDaCollection
                            If Assigned(lcollSottocapitoli) Then
                                lcollSottocapitoli.ListaCondizioni.TrovaPerNome("FiltroEsercizio").Valore = pEsercizioDestinazione.Id
                                lcollSottocapitoli.Ricarica(True, True)
                            End If
                        Else
                            AggiornaLogSottocapitoloNonPresenteInAltroEsercizio(pLog, lDettaglioAttuale.LinkSottocapitolo, pEsercizioDestinazione, "")
                            lReturn = False
                        End If
                    Else
                        lQuota = pEsercizioDestinazione.GetQuotaCorrispondente(lDettaglioAttuale.LinkQuota, Nothing, Nothing, Nothing, False, False)
                        If AssignedAndSet(lQuota) Then
                            lDettaglioAttuale.LinkQuota = lQuota
                            lDettaglioAttuale.getCampo("id_esercizio").AsInteger = pEsercizioDestinazione.Id

                            Dim lcollQuotePersona As CPerCollection = CType(lDettaglioAttuale.getCampo("Id_Quota_Persona"), CPerField).ScegliDaCollection
                            If Assigned(lcollQuotePersona) Then
                                lcollQuotePersona.ListaCondizioni.TrovaPerNome("FiltroEsercizio").Valore = pEsercizioDestinazione.Id
                                lcollQuotePersona.Ricarica(True, True)
                            End If
                        Else
                            AggiornaLogQuotaPersonaNonPresenteInAltroEsercizio(pLog, lDettaglioAttuale.LinkQuota, pEsercizioDestinazione, "")
                            lReturn = False
                        End If
                    End If
                Next
            End If
        ElseIf pRegistrazioneOrigine.LinkTipo.Valore = "1" Then
            ' Type "1" registrations (condominium payments) are always refused, and the payer's
            ' name is logged.
            lImm = My.Resources.Lvw_Warning16
            lMessaggio = New CMessaggio(lImm, "", "", "", False)
            lMessaggio.Gruppo = lNome
            lMessaggio.Testo = "Nominativo " & pRegistrazioneOrigine.LinkAnagraficaIncasso.RagioneSociale
            pLog.Add(lMessaggio)
            lImm = Nothing
            lMessaggio = New CMessaggio(lImm, "", "", "", False)
            lMessaggio.Gruppo = lNome
            lMessaggio.Testo = "  - Non è possibile spostare le registrazioni di versamento dei condomini"
            pLog.Add(lMessaggio)
            lReturn = False
        End If

        ' Attachment rights are relinked only after every earlier remapping has succeeded.
        If lReturn Then
            For Each lAllegatoAttuale As CAllegato In pRegistrazioneOrigine.Allegati
                ' Only the right of type Esercizi tied to the origin year is moved; an attachment
                ' without such a right is left unchanged.
                lDirittoAttuale = DIRITTI_GetDiritto(lAllegatoAttuale.DirittiGecoonline, eTipoDiritto.Esercizi, lEsercizio.Id)
                If lDirittoAttuale IsNot Nothing Then lDirittoAttuale.LinkOggetto = pEsercizioDestinazione
            Next
        End If

        If lReturn Then
            For Each lPagamentoAttuale In pRegistrazioneOrigine.Pagamenti
                ' Only payments whose year is this instance's Id are moved; payments of other
                ' years are left untouched.
                If lPagamentoAttuale.LinkEsercizio.Id = Id Then
                    lContoOrigineAttuale = lPagamentoAttuale.LinkContoEsercizio.LinkContoCondominio.LinkConto
                    lContoEsercizioAttuale = pEsercizioDestinazione.GetContoCorrente(lContoOrigineAttuale.LinkFiliale.LinkBanca.ABI, lContoOrigineAttuale.LinkFiliale.CAB, lContoOrigineAttuale.Numero, lContoOrigineAttuale.CodiceSIA, True, lContoOrigineAttuale.LinkFiliale.LinkBanca.LinkTipo)
                    If AssignedAndSet(lContoEsercizioAttuale) Then
                        lPagamentoAttuale.LinkEsercizio = pEsercizioDestinazione
                        lPagamentoAttuale.LinkContoEsercizio = lContoEsercizioAttuale
                        ' Called after both the year and the account link have been set on the
                        ' payment.
                        lPagamentoAttuale.DoCambiaContiEsercizi(Nothing)
                    Else
                        lImm = My.Resources.Lvw_Warning16
                        lMessaggio = New CMessaggio(lImm, "", "", "", False)
                        lMessaggio.Gruppo = lNome
                        ' lContoDescrizione is passed to this call and then used as the text that
                        ' identifies the account in the log.
                        lPagamentoAttuale.LinkContoEsercizio.CalcolaCodiceBancaNomeFilialeNumeroConto(lContoDescrizione)
                        lMessaggio.Testo = "Conto / Fondo / Cassa " & lContoDescrizione
                        pLog.Add(lMessaggio)
                        lImm = Nothing
                        lMessaggio = New CMessaggio(lImm, "", "", "", False)
                        lMessaggio.Gruppo = lNome
                        lMessaggio.Testo = "  - Non presente nell'esercizio " & pEsercizioDestinazione.NomeEsteso
                        pLog.Add(lMessaggio)
                        lReturn = False
                    End If
                End If
            Next
        End If

        If lReturn Then
            If pSalva Then
                ' The save succeeds only when Persisti returns srOk; any other result goes to the
                ' error branch and then to the rollback.
                lReturn = pRegistrazioneOrigine.Persisti(True, True, False, Nothing, False, True, True) = SqlRisultato.srOk
                If lReturn Then
                    lImm = My.Resources.Lvw_Ok16
                    lMessaggio = New CMessaggio(lImm, "", "", "", False)
                    lMessaggio.Gruppo = lNome
                    lMessaggio.Testo = "Registrazione spostata con successo in " & pEsercizioDestinazione.NomeEsteso
                    ' E.g. number 15 that became 42 adds " con nuovo num. rif. 42"; when the
                    ' number was kept, the suffix is omitted.
                    If lPreCambiamentoEsercizioRif <> pRegistrazioneOrigine.Numero Then
                        lMessaggio.Testo = lMessaggio.Testo & " con nuovo num. rif. " & pRegistrazioneOrigine.Numero
                    End If
                    pLog.Add(lMessaggio)
                Else
                    lImm = My.Resources.Lvw_Errore16
                    lMessaggio = New CMessaggio(lImm, "", "", "", False)
                    lMessaggio.Gruppo = lNome
                    lMessaggio.Testo = "Errore nel salvataggio della registrazione"
                    pLog.Add(lMessaggio)
                End If
            Else
                ' Without saving and without the editor, the method returns True and the changes
                ' stay in memory unsaved.
                If pRichiamaModifica Then
                    lReturn = pRegistrazioneOrigine.RichiamaModificaModale(Me, Me)
                End If
            End If
        End If


        ' Rollback: each modified detail and payment is reloaded, then the registration is
        ' cancelled and reloaded, so the in-memory objects match the stored data again.
        If Not lReturn Then
            For Each lDettaglioAttuale In pRegistrazioneOrigine.Dettagli
                If lDettaglioAttuale.State <> PerState.psNoModificato Then
                    lDettaglioAttuale.Ricarica(TipoCaricamentoFigli.Immediato)
                End If
            Next
            For Each lPagamentoAttuale In pRegistrazioneOrigine.Pagamenti
                If lPagamentoAttuale.State <> PerState.psNoModificato Then
                    lPagamentoAttuale.Ricarica(TipoCaricamentoFigli.Immediato)
                End If
            Next
            pRegistrazioneOrigine.Annulla()
            pRegistrazioneOrigine.Ricarica(TipoCaricamentoFigli.Immediato)
        End If


        Return lReturn
    End Function

    ''' <summary>
    ''' Returns the first quota whose person matches pAnagrafica and whose role matches pRuolo, or
    ''' Nothing when none matches. With no unit, every quota of the year is scanned; percentage and
    ''' dates are not checked.
    ''' </summary>
    Public Function GetQuotaPersona(ByRef pAnagrafica As CAnagrafica, ByRef pUI As CUnitàImmobiliare, ByVal pRuolo As CCatalogo) As CQuotaPersona
        Dim lQuotaPersona As CQuotaPersona
        Dim lPerCollection As CPerCollection
        Dim lPerCollectionDaAnalizzare As CPerCollection

        lPerCollection = New CPerCollection(True, Me, MainDB)
        lPerCollection.CaricaElementi(GetType(CQuotaPersona), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)

        If AssignedAndSet(pUI) Then
            lPerCollectionDaAnalizzare = QuotePersona.TrovaDalValoreDelCampo("Id_UI", pUI.Id, "", True)
        Else
            lPerCollectionDaAnalizzare = QuotePersona
        End If

        For Each lQuotaPersona In lPerCollectionDaAnalizzare
            If lQuotaPersona.LinkAnagrafica.Id = pAnagrafica.Id Then
                ' An unset role acts as a wildcard, so the first quota of the person on that unit
                ' is returned.
                If Not AssignedAndSet(pRuolo) OrElse lQuotaPersona.LinkTipoRuolo.Id = pRuolo.Id Then
                    lPerCollection.AggiungiNuovo(lQuotaPersona, -1, Nothing, True, Nothing, True)
                    Return lQuotaPersona
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Usata per creare le ripartizioni con Percentuale % Bilancio
    ''' </summary>
    Public Function GetQuotaPersonaDaAnagrafica(ByRef pAnagrafica As CAnagrafica, ByRef pUI As CUnitàImmobiliare, ByVal pRuolo As CCatalogo, Optional ByVal pSoloPercentualeBilancioValido As Boolean = True) As CQuotaPersona
        Dim lPerCollection As CPerCollection

        lPerCollection = New CPerCollection(True, Me, FunzioniEStampeBralaTix.MainDB)
        lPerCollection.CaricaElementi(GetType(CQuotaPersona), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)

        For Each lQuotaPersona As CQuotaPersona In QuotePersona.TrovaDalValoreDelCampo("Id_UI", pUI.Id, "", True)
            If lQuotaPersona.LinkAnagrafica.Id = pAnagrafica.Id Then
                If Not AssignedAndSet(pRuolo) OrElse lQuotaPersona.LinkTipoRuolo.Id = pRuolo.Id Then
                    ' Passing pSoloPercentualeBilancioValido as False accepts quotas with any
                    ' percentage.
                    If Not pSoloPercentualeBilancioValido OrElse lQuotaPersona.Percentuale > 0.0 Then
                        lPerCollection.AggiungiNuovo(lQuotaPersona, -1, Nothing, True, Nothing, True)
                        Return lQuotaPersona
                    End If
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Restituisce una collection con delle quote persona, per tutte le persone che lavorano su una specifica UI nell'esercizio.
    ''' </summary>
    ''' <param name="pUI">L'unità immobiliare su cui ci sono le quote delle persone.</param>
    ''' <param name="pRuolo">Eventuale indicazione del Ruolo-Proprietario che lavora per una specifica Unita Immobiliare, da cercare con le quote persone su di essa.</param>
    Public Function GetQuotePersonaUI(ByRef pUI As CUnitàImmobiliare, ByVal pRuolo As CCatalogo, ByVal pSoloPercentualeBilancioValido As Boolean, Optional pDataRiferimento As Date = Nothing) As CPerCollection

        Dim lQuotaPersona As CQuotaPersona
        Dim lPerCollection As CPerCollection
        Dim lData As Date

        lPerCollection = New CPerCollection(True, Me, MainDB)
        ' The reference date is normalised against the year's DataInizio and DataFine by
        ' DATA_Coerente before it is compared with the quota periods.
        lData = FunzioniGlobali.DATA_Coerente(pDataRiferimento, DataInizio, DataFine, True)
        lPerCollection.CaricaElementi(GetType(CQuotaPersona), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)

        For Each lQuotaPersona In QuotePersona.TrovaDalValoreDelCampo("Id_UI", pUI.Id, "", True)
            'Se non è definito il ruolo, oppure se definito allora deve essere coerente con il parametro passato alla funzione
            If Not AssignedAndSet(pRuolo) OrElse lQuotaPersona.LinkTipoRuolo.Id = pRuolo.Id Then

                'Nel caso sia stata richiesta la ricerca delle quote SOLO DISPONIBILI NEL BILANCIO, allora controllo che sia QP abbia Percentuale % maggiore di 0
                If Not pSoloPercentualeBilancioValido OrElse lQuotaPersona.Percentuale > 0.0 Then
                    ' AndAlso binds tighter than OrElse, so this reads: no reference date given,
                    ' or the date falls within the quota's period, inclusive at both ends. A quota
                    ' that ends on the reference date is still included.
                    If pDataRiferimento = Nothing OrElse lQuotaPersona.DataInizio <= lData AndAlso lData <= lQuotaPersona.DataFine Then
                        lPerCollection.AggiungiNuovo(lQuotaPersona, -1, Nothing, True, Nothing, True)
                    End If
                End If

            End If
        Next

        Return lPerCollection
    End Function

    Public ReadOnly Property Allegati() As CPerDetails
        Get
            Return GetAllegati()
        End Get
    End Property

    ''' <summary>
    ''' Each call has ElencoDettagli load the attachments into fCollAllegati before returning it;
    ''' the Allegati property delegates here.
    ''' </summary>
    Public Function GetAllegati() As CPerDetails
        ElencoDettagli.Carica(fCollAllegati, GetType(CAllegato), True)
        Return fCollAllegati
    End Function

    ''' <summary>
    ''' "ORD" and "INI" count as ordinary; any other type value, empty included, is treated as
    ''' extraordinary.
    ''' </summary>
    Public Function GetCompetenza() As eCompetenzaEsercizio
        If LinkTipo.Valore = "ORD" Or LinkTipo.Valore = "INI" Then
            Return eCompetenzaEsercizio.Ordinario
        Else
            Return eCompetenzaEsercizio.Straordinario
        End If
    End Function

End Class
