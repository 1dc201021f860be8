' Sets up the nominative-selection form when it is shown, by working out who opened it and
' adapting titles, filters and panels to that caller. Control first reads the caller's
' pipe-separated parameter string. It then dispatches on the type of the caller's parent object (a
' bank account, registration, recipients object, element, link field or collection). When there is
' no parent, it dispatches on the calling form and the name of the control that opened it. The
' chosen values are kept in locals and form fields (mFiltroCondominio, mIgnoraLvwChecked,
' mIdDaSelezionare) and applied together at the end. mAbilitaCaricaLista stays False throughout
' and becomes True just before the single explicit list load or control refresh.
Partial Public Class frmSceltaAnagrafica
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Every branch below only overwrites the three title locals, the filter mode and
    ''' vCaricaLaLista. Anything a branch leaves alone keeps the defaults set here, so with no match
    ''' the window shows the generic search titles and nothing is loaded.
    ''' </summary>
    Private Sub frmSceltaAnagrafica_Shown(sender As Object, e As System.EventArgs)
        ' This can come back unassigned, so it is checked before the category combo is filled; if
        ' it is missing, the combo is simply left as it is.
        Dim vCollCategorie As CPerCollection = MainDB.TrovaCollezioneGlobale("TipiCategorie")
        Dim vTitoloFinestra As String = "CERCA NOMINATIVO"
        Dim vTitoloSezione As String = "CERCA NOMINATIVO"
        Dim vTitoloPagina As String = "Selezionare i nominativi desiderati"
        Dim vCaricaLaLista As Boolean = False
        Dim vEsercizioDiRiferimento As CEsercizio = Nothing

        ' Kept False for the whole set-up, while checkboxes, combos and text boxes are being
        ' changed, and switched to True only right before the one deliberate load at the end.
        mAbilitaCaricaLista = False

        ' This is only a starting value: before the caller dispatch the filter is set
        ' unconditionally to persons, and the branches then move it to suppliers where needed.
        mFiltroCondominio = eFiltroCondominio.eFC_Nessuno
        ' Stays True during set-up; the final load passes its negation, so that first load
        ' receives False, and the flag is cleared straight afterwards.
        mIgnoraLvwChecked = True

        'l'oggetto che ha inizializzato la finestra
        mColl = MainController.TrovaCaller(Me)

        'carico le categorie nella combo
        If Assigned(vCollCategorie) Then
            MainController.CaricaComboConColl(cmbCategoria, vCollCategorie, False, False)
        End If

        'in base a dove e' stata chiamata, imposto lo stato iniziale della pagina
        Dim oCallerMap As CInterfaceMap = MainController.TrovaMappaInterfaccia(Me)
        ' Stays Nothing when no interface map is found; otherwise it holds the control whose Name
        ' the form-based branches compare against button names such as cmdFornitore or
        ' cmdSegnalatore.
        Dim oControlloCaller As Control = Nothing
        If Assigned(oCallerMap) Then
            ' A grid button cell is not a Control, so its owning DataGridView is used instead; the
            ' name checks then see the grid's name rather than a button's.
            If TypeOf oCallerMap.ControlloChiamante Is DataGridViewButtonCell Then
                oControlloCaller = CType(oCallerMap.ControlloChiamante, DataGridViewButtonCell).DataGridView
            Else
                oControlloCaller = oCallerMap.ControlloChiamante
            End If
        End If

        ' These defaults (only active exercises, exercise panel editable) hold unless the
        ' parameters pass an explicit exercise, which turns both off.
        chkEserciziAttivi.Checked = True
        pnlEsercizio.Enabled = True

        ' Cleared on every show, so ids requested by an earlier opening of the form are not
        ' selected again.
        mIdDaSelezionare.Clear()
        ' Parameters come as key|value pairs read two at a time, for example
        ' "CodCond|123|id|45|id|46" fills the condominium code with 123 and queues ids 45 and 46.
        ' Unknown keys are skipped, and a repeated id key adds one more id each time.
        If mColl.Parametri <> "" Then
            Dim vParam As List(Of String) = SplitInList(mColl.Parametri, "|", True, False, Nothing, True)
            ' The step of 2 assumes every key is followed by its value.
            For i = 0 To vParam.Count - 1 Step 2
                Select Case vParam(i)
                    Case "CodCond"
                        txtCollegatiAlCondominio.Text = vParam(i + 1)
                    Case "Esercizio"
                        'ha passato direttamente l'esercizio di riferimento, lo memorizzo per settarlo come già selezionato
                        vEsercizioDiRiferimento = MainDB.CreaECaricaElemento(GetType(CEsercizio), CInt(vParam(i + 1)), TipoCaricamentoFigli.Delegato, False)
                        ' Unchecking active-only and locking the panel stops the user from moving
                        ' away from the exercise the caller imposed.
                        chkEserciziAttivi.Checked = False
                        pnlEsercizio.Enabled = False
                    Case "id"
                        'ha passato un id che voglio fare selezionare automaticamente
                        mIdDaSelezionare.Add(CType(vParam(i + 1), Integer))
                End Select
            Next

            ' Any non-empty parameter string asks for an immediate load, even when it only carries
            ' keys this method ignores.
            vCaricaLaLista = True
        End If

        ' These persons defaults apply to every caller; the branches below only switch to
        ' suppliers, tick supplier-only or rename the panel when they need to.
        pnlCondominio.Titolo = "Nominativi collegati al condominio"
        mFiltroCondominio = eFiltroCondominio.eFC_Persone
        chkSoloFornitori.Checked = False

        ' This is the parent object of the caller. When it is missing, the form that opened this
        ' one is used as the dispatch key instead.
        Dim oCaller As Object = MainController.TrovaParentDelChiamante(Me)
        Dim oCallerForm As Form
        ' With no caller collection the whole dispatch is skipped and the defaults above stay in
        ' place.
        If Assigned(mColl) Then
            If Assigned(oCaller) Then
                ' Bank account: the section title describes the account and the user is asked for
                ' the person with signing authority; filters stay at the defaults.
                If TypeOf oCaller Is CContoCorrente Then
                    Dim vContoCorrente As CContoCorrente = CType(oCaller, CContoCorrente)
                    vTitoloSezione = "Conto corrente " & vContoCorrente.CreaDescrizioneLunga(False)
                    vTitoloPagina = "Selezionare la persona con potere di firma"
                ElseIf TypeOf oCaller Is CRegistrazioneContabile Then
                    Dim vRegistrazione As CRegistrazioneContabile = CType(oCaller, CRegistrazioneContabile)
                    vTitoloSezione = vRegistrazione.LinkEsercizio.LinkCondominio.SysDescrizioneBreve
                    vTitoloPagina = "Incasso - " & vRegistrazione.LinkEsercizio.NomeEsteso
                    mFiltroCondominio = eFiltroCondominio.eFC_Persone
                    pnlCodCond.Enabled = False
                ElseIf TypeOf oCaller Is CMultidialogo_OggettiDestinatari Then
                    Dim vDest As CMultidialogo_OggettiDestinatari = CType(oCaller, CMultidialogo_OggettiDestinatari)
                    vTitoloFinestra = "DESTINATARI INVIO"
                    vTitoloSezione = vTitoloFinestra
                    vTitoloPagina = "Selezionare i destinatari da includere nell'invio"
                    ' Sms ticks the SMS option and TestoEmail ticks the all-by-hand option. For
                    ' any other kind, the choice depends on whether a condominium code has already
                    ' been filled in from the parameters.
                    If vDest.TipoOggetti = eMD_TipoOggetti.Sms Then
                        optSmsSi.Checked = True
                    ElseIf vDest.TipoOggetti = eMD_TipoOggetti.TestoEmail Then
                        optAManoTutti.Checked = True
                    Else
                        'lascio come ultima scelta... non dovrebbe mai capitare
                        If txtCollegatiAlCondominio.Text <> "" Then
                            optAManoNo.Checked = True
                        Else
                            optAManoTutti.Checked = True
                        End If
                    End If
                ElseIf oCaller.GetType.IsSubclassOf(GetType(CPerElement)) Then
                    Dim vElement As CPerElement = CType(oCaller, CPerElement)
                    vTitoloPagina = "Selezionare il fornitore da associare a " & vElement.CreaDescrizioneBreve(False)
                ElseIf oCaller.GetType Is GetType(CPerLinkField) Then
                    Dim vLF As CPerLinkField = CType(oCaller, CPerLinkField)
                    ' Work assignment: the filter switches to suppliers. The condominium is read
                    ' from the parent work sheet's Id_Condominio field, and the list is loaded
                    ' only when that condominium exists and has a nonzero Id.
                    If TypeOf vLF.ParentElement Is CSchedaLavoro_Incarico Then
                        Dim vIncarico As CSchedaLavoro_Incarico = vLF.ParentElement
                        mFiltroCondominio = eFiltroCondominio.eFC_Fornitori
                        pnlCondominio.Titolo = "Fornitori collegati al condominio"
                        vTitoloFinestra = "FORNITORE - INCARICO"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Scheda lavoro del " & vIncarico.LinkSchedaLavoro.CreaDescrizioneBreve(False)
                        Dim vCondominio As CCondominio = vIncarico.LinkSchedaLavoro.getCampo("Id_Condominio").GetControlValue(False)
                        chkSoloFornitori.Checked = True
                        If Assigned(vCondominio) AndAlso vCondominio.Id <> 0 Then
                            txtCollegatiAlCondominio.Text = vCondominio.Codice
                            vCaricaLaLista = True
                        End If
                    ElseIf TypeOf vLF.ParentElement Is CModelloAvviso Then
                        Dim vAvviso As CModelloAvviso = vLF.ParentElement
                        vTitoloPagina = "Selezionare il segnalatore per la scheda """ & vAvviso.LinkTipo.Descrizione & """"
                        mFiltroCondominio = eFiltroCondominio.eFC_Persone
                        txtCollegatiAlCondominio.Text = vAvviso.LinkCondominio.Codice
                        vCaricaLaLista = True
                    ElseIf TypeOf vLF.ParentElement Is CAmministratore Then

                        'CERCO IL NOMINATIVO DELL'AMMINISTRATORE

                        vTitoloFinestra = "AMMINISTRATORE"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Indicare l'anagrafica collegata a questo amministratore"
                    ElseIf TypeOf vLF.ParentElement Is CSottocapitolo Then
                        vTitoloFinestra = "SOTTOCAPITOLO"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Indicare il fornitore da associare al sottocapitolo"
                        chkSoloFornitori.Checked = True
                        vCaricaLaLista = True
                    ElseIf TypeOf vLF.ParentElement Is CFattura Then
                        Dim vFattura As CFattura = vLF.ParentElement
                        mFiltroCondominio = eFiltroCondominio.eFC_Fornitori
                        pnlCondominio.Titolo = "Fornitori collegati al condominio"
                        vTitoloFinestra = "FORNITORE - FATTURA"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Selezionare il fornitore per la spesa consuntiva"
                        Dim vCondominio As CCondominio = vFattura.LinkRegistrazioneContabile.LinkEsercizio.LinkCondominio
                        If Assigned(vCondominio) AndAlso vCondominio.Id <> 0 Then
                            txtCollegatiAlCondominio.Text = vCondominio.Codice
                            vCaricaLaLista = True
                        End If
                        chkSoloFornitori.Checked = True
                    ElseIf TypeOf vLF.ParentElement Is CSchedaLavoro Then
                        If mColl.TipoScelta = eTipoSceltaCollection.Sinistro_NominativoEsterno Then
                            vTitoloFinestra = "SCHEDA LAVORO - SINISTRO"
                            vTitoloSezione = vTitoloFinestra
                            vTitoloPagina = "Selezionare il nominativo esterno da inserire nel sinistro"
                        Else
                            Dim vSchedaLavoro As CSchedaLavoro = vLF.ParentElement
                            mFiltroCondominio = eFiltroCondominio.eFC_Persone
                            pnlCondominio.Titolo = "Persone collegate al condominio"
                            vTitoloFinestra = "SCHEDA LAVORO - SEGNALATORE"
                            vTitoloSezione = vTitoloFinestra
                            vTitoloPagina = "Indicare il segnalatore per la scheda lavoro"
                            Dim vCondominio As CCondominio = vSchedaLavoro.getCampo("Id_Condominio").GetControlValue(False)
                            If Assigned(vCondominio) AndAlso vCondominio.Id <> 0 Then
                                txtCollegatiAlCondominio.Text = vCondominio.Codice
                                vCaricaLaLista = True
                            End If
                        End If
                    ElseIf TypeOf vLF.ParentElement Is CEccezione Then
                        Dim vEccezione As CEccezione = vLF.ParentElement
                        InizializzaPerEccezione(vEccezione.LinkTipo, vEccezione.LinkCondominio, vTitoloFinestra, vTitoloSezione, vTitoloPagina, vCaricaLaLista)
                    ElseIf TypeOf vLF.ParentElement Is CEsercizio Then
                        Dim vCatAmm As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiCategorie").TrovaIlPrimoDalValoreDelCampo("Valore", "AMM", False, "", False, "")
                        cmbCategoria.SelectedItem = vCatAmm
                        vCaricaLaLista = True
                    ElseIf TypeOf vLF.ParentElement Is CPolizza Then
                        ' For cmdCompagnia the ASS category is selected through
                        ' SelezionaInControllo and the list loads. Any other control asks for the
                        ' branch and explicitly leaves the list empty.
                        If oControlloCaller.Name = "cmdCompagnia" Then
                            Dim vCatAss As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiCategorie").TrovaIlPrimoDalValoreDelCampo("Valore", "ASS", False, "", False, "")
                            MainController.SelezionaInControllo(vCatAss, cmbCategoria, 0, Nothing, True)
                            vTitoloFinestra = "COMPAGNIE DI ASSICURAZIONE"
                            vTitoloSezione = vTitoloFinestra
                            vTitoloPagina = "Selezionare la compagnia della polizza del condominio"
                            vCaricaLaLista = True
                        Else
                            vTitoloFinestra = "FILIALE"
                            vTitoloSezione = vTitoloFinestra
                            vTitoloPagina = "Selezionare la filiale della polizza del condominio"
                            vCaricaLaLista = False
                        End If
                    ElseIf TypeOf vLF.ParentElement Is CFornitoreCondominio Then
                        Dim vFornitore As CFornitoreCondominio = vLF.ParentElement
                        vTitoloFinestra = "FORNITORE DEL CONDOMINIO"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Selezionare il fornitore per " & vFornitore.LinkCondominio.CreaDescrizioneBreve(False)
                    ElseIf TypeOf vLF.ParentElement Is CRipartizioneGenerica Then
                        vTitoloFinestra = "RIPARTIZIONE GENERICA"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Selezionare il fornitore da associare a questa ripartizione generica"
                        mFiltroCondominio = eFiltroCondominio.eFC_Fornitori
                        chkSoloFornitori.Checked = True
                    Else
                        Dim vColl As CPerCollection = CType(oCaller, CPerLinkField).ScegliDaCollection
                        vTitoloPagina = "Specificare le " & vColl.DescrizioneBreve
                    End If

                Else
                    ' A parent that is neither a known type, an element nor a link field must be a
                    ' CPerCollection, since CType throws an InvalidCastException for anything
                    ' else.
                    Dim vColl As CPerCollection = CType(oCaller, CPerCollection)
                    vTitoloPagina = "Specificare le " & vColl.DescrizioneBreve
                End If
            Else
                ' No parent object: the calling form's type decides the set-up, and several
                ' branches refine it further by the name of the opening control.
                oCallerForm = MainController.TrovaFormChiamante(Me)
                If oCallerForm IsNot Nothing Then
                    ' Work sheet list: cmdFornitore switches to suppliers, cmdSegnalatore asks for
                    ' a reporter among persons, and any other control asks for the person whose
                    ' work sheets will be shown.
                    If TypeOf oCallerForm Is frmSchedeLavori Then
                        vTitoloFinestra = "ELENCO SCHEDE LAVORI"
                        vTitoloSezione = vTitoloFinestra
                        Select Case oControlloCaller.Name
                            Case "cmdFornitore"
                                mFiltroCondominio = eFiltroCondominio.eFC_Fornitori
                                pnlCondominio.Titolo = "Fornitori collegati al condominio"
                                chkSoloFornitori.Checked = True
                                vTitoloPagina = "Selezionare il fornitore della scheda di lavoro"
                            Case "cmdSegnalatore"
                                mFiltroCondominio = eFiltroCondominio.eFC_Persone
                                pnlCondominio.Titolo = "Nominativi collegati al condominio"
                                vTitoloPagina = "Selezionare il segnalatore della scheda di lavoro"
                            Case Else
                                mFiltroCondominio = eFiltroCondominio.eFC_Persone
                                vTitoloPagina = "Selezionare il nominativo per visualizzare le sue schede di lavoro"
                                pnlCondominio.Titolo = "Nominativi collegati al condominio"
                        End Select
                    ElseIf TypeOf oCallerForm Is frmSceltaPagamenti Then
                        vTitoloPagina = "Pagamenti"
                        mFiltroCondominio = eFiltroCondominio.eFC_Fornitori
                        pnlCondominio.Titolo = "Selezionare il fornitore"
                        chkSoloFornitori.Checked = True
                    ElseIf TypeOf oCallerForm Is frmSceltaRendiconto Then
                        vTitoloPagina = "Rendiconto"
                        mFiltroCondominio = eFiltroCondominio.eFC_Fornitori
                        pnlCondominio.Titolo = "Selezionare il fornitore"
                        chkSoloFornitori.Checked = True
                    ElseIf TypeOf oCallerForm Is frmFlussoTelematico Then
                        vTitoloPagina = "Selezionare il nominativo da associare al movimento selezionato"
                        mFiltroCondominio = eFiltroCondominio.eFC_Persone
                        pnlCondominio.Titolo = "Nominativi collegati al condominio"
                    ElseIf TypeOf oCallerForm Is frmCertificazioneSpeseStraordinarie Then
                        vTitoloPagina = "Selezionare il soggetto a cui cedere il credito/sconto"
                        chkSoloFornitori.Checked = True
                    ElseIf TypeOf oCallerForm Is frmFatturaElettronica_Invio Then
                        vTitoloFinestra = "FATTURAZIONE ELETTRONICA"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Indicare il trasmittente dei file"
                    ElseIf TypeOf oCallerForm Is frmRendiconto Then
                        vTitoloFinestra = "RENDICONTO"
                        vTitoloSezione = vTitoloFinestra
                        Select Case oControlloCaller.Name
                            Case "cmdFornitore"
                                mFiltroCondominio = eFiltroCondominio.eFC_Fornitori
                                pnlCondominio.Titolo = "Fornitori collegati al condominio"
                                chkSoloFornitori.Checked = True
                                vTitoloPagina = "Selezionare il fornitore per visualizzare le sue fatture"
                            Case "cmdNominativo"
                                mFiltroCondominio = eFiltroCondominio.eFC_Persone
                                pnlCondominio.Titolo = "Nominativi collegati al condominio"
                                vTitoloPagina = "Selezionare il nominativo per visualizzare le sue spese personali"
                        End Select
                    ElseIf TypeOf oCallerForm Is frmRitenutePagate Then
                        vTitoloFinestra = "FATTURE 770"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Selezionare il fornitore per l'elenco delle fatture 770"
                        chkSoloFornitori.Checked = True
                    ElseIf TypeOf oCallerForm Is frmFattureFornitori Then
                        vTitoloFinestra = "FATTURE FORNITORI"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Selezionare il fornitore per visualizzare l'elenco delle fatture"
                        chkSoloFornitori.Checked = True
                    ElseIf TypeOf oCallerForm Is frmRegistroContabilità Then
                        vTitoloFinestra = "REGISTRO CONTABILITA'"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Selezionare il fornitore da visualizzare nel registro di contabilità"
                        chkSoloFornitori.Checked = True
                    ElseIf TypeOf oCallerForm Is frmFattureAC Then
                        vTitoloFinestra = "FATTURE QUADRO AC"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Selezionare il fornitore per l'elenco delle fatture Quadro AC"
                        chkSoloFornitori.Checked = True
                    ElseIf TypeOf oCallerForm Is frmResidui Then
                        vTitoloFinestra = "SPESE DA PAGARE"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Selezionare il nominativo per visualizzare i residui"
                        chkSoloFornitori.Checked = True
                    ElseIf TypeOf oCallerForm Is frmRitenuteDaContabilizzare Then
                        vTitoloFinestra = "ELENCO RITENUTE DA CONTABILIZZARE"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Selezionare il fornitore per cui contabilizzare le ritenute"
                        mFiltroCondominio = eFiltroCondominio.eFC_Fornitori
                        pnlCondominio.Titolo = "Fornitori collegati al condominio"
                    ElseIf TypeOf oCallerForm Is frmUnitàImmobiliari Then
                        mFiltroCondominio = eFiltroCondominio.eFC_Persone
                        pnlCondominio.Titolo = "Nominativi collegati al condominio"
                    ElseIf TypeOf oCallerForm Is frmSelezionaDaDoppiaLista Then
                        ' The calling form's own caller carries the condominium, exercise and
                        ' constraint flags used below.
                        Dim vCaller As CSelezionaDaDoppiaLista = CType(MainController.TrovaCaller(oCallerForm), CSelezionaDaDoppiaLista)
                        ' The restriction applies only when a condominium code was already filled
                        ' in from the parameters. The code panel is then locked when the caller
                        ' marks its condominium as binding, and the exercise panel when it marks
                        ' its exercise as binding.
                        If txtCollegatiAlCondominio.Text <> "" Then
                            If vCaller.LinkCondominio.Id <> 0 Then
                                mFiltroCondominio = eFiltroCondominio.eFC_Persone
                                pnlCondominio.Titolo = "Nominativi collegati al condominio"
                                pnlCodCond.Enabled = Not vCaller.CondominioVincolante
                            End If
                            If AssignedAndSet(vCaller.LinkEsercizio) Then
                                pnlEsercizio.Enabled = Not CBool(vCaller.EsercizioVincolante)
                            End If
                        End If

                        ' The caller's choice type adds extra settings: supplier-only for invoice
                        ' download, and specific titles for recipients of studio invoices.
                        Select Case vCaller.TipoScelta
                            Case eTipoSceltaCollection.DownloadFatture_Fornitori
                                chkSoloFornitori.Checked = True
                            Case eTipoSceltaCollection.FatturaStudio_SelezionaDestinatario
                                vTitoloFinestra = "FATTURE DI STUDIO"
                                vTitoloSezione = vTitoloFinestra
                                vTitoloPagina = "Selezionare i nominativi a cui intestare le fatture"
                        End Select
                    ElseIf TypeOf oCallerForm Is frmSceltaFattura Then
                        ' The condominium is read from the invoice chooser's own mCondominio field
                        ' and copied into the code box, which acts as the filter.
                        Dim vFrm As frmSceltaFattura = CType(oCallerForm, frmSceltaFattura)
                        mFiltroCondominio = eFiltroCondominio.eFC_Fornitori
                        pnlCondominio.Titolo = "Fornitori collegati al condominio"
                        If AssignedAndSet(vFrm.mCondominio) Then
                            txtCollegatiAlCondominio.Text = vFrm.mCondominio.Codice
                        End If
                        chkSoloFornitori.Checked = True
                    ElseIf TypeOf oCallerForm Is frmAggiungiAnagraficheOnline Then
                        vTitoloFinestra = "PUBBLICAZIONE DATI ONLINE"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Selezionare i nominativi per i quali abilitare l'accesso online"
                        ' This tests this form's own mCondominio field rather than a parameter.
                        ' When it is set, the selection is limited to that condominium's persons
                        ' and the code panel is locked.
                        If Assigned(mCondominio) Then
                            mFiltroCondominio = eFiltroCondominio.eFC_Persone
                            pnlCondominio.Titolo = "Nominativi collegati al condominio"
                            pnlCodCond.Enabled = False
                        End If
                    ElseIf TypeOf oCallerForm Is frmListaF24 Then
                        vTitoloFinestra = "ELENCO RITENUTE VERSATE"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Selezionare il fornitore per cui sono state versate le ritenute"
                        mFiltroCondominio = eFiltroCondominio.eFC_Fornitori
                        pnlCondominio.Titolo = "Fornitori collegati al condominio"
                    ElseIf TypeOf oCallerForm Is frmSituazionePersonale_old Then
                        vTitoloFinestra = "ELENCO NOMINATIVI"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Selezionare il nominativo per cui visualizzare la situazione"
                        mFiltroCondominio = eFiltroCondominio.eFC_Persone
                        pnlCondominio.Titolo = "Nominativi collegati al condominio"
                    ElseIf TypeOf oCallerForm Is frmSelezionaUnitàImmobiliari Then
                        vTitoloFinestra = "ELENCO NOMINATIVI"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Selezionare i nominativi per cui visualizzare le unità immobiliari"
                        mFiltroCondominio = eFiltroCondominio.eFC_Persone
                        pnlCondominio.Titolo = "Nominativi collegati al condominio"
                    ElseIf TypeOf oCallerForm Is frmVerbale Then
                        vTitoloFinestra = "VERBALE"
                        vTitoloSezione = vTitoloFinestra
                        If oControlloCaller.Name = "cmdPresidente" Then
                            vTitoloPagina = "Selezionare il presidente dell'aseemblea"
                        ElseIf oControlloCaller.Name = "cmdSegretario" Then
                            vTitoloPagina = "Selezionare il segretario dell'aseemblea"
                        Else
                            vTitoloPagina = "Selezionare il nominativo"
                        End If
                        mFiltroCondominio = eFiltroCondominio.eFC_Persone
                        pnlCondominio.Titolo = "Nominativi collegati al condominio"
                    ElseIf TypeOf oCallerForm Is frmPresenzaAssemblea Then
                        vTitoloFinestra = "PRESENZE ASSEMBLEA"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Selezionare la persona presente in assemblea"
                        mFiltroCondominio = eFiltroCondominio.eFC_Persone
                        pnlCondominio.Titolo = "Nominativi collegati al condominio"
                        vCaricaLaLista = False
                        pnlCodCond.Enabled = False
                    ElseIf TypeOf oCallerForm Is frmSceltaQuota Then
                        vTitoloFinestra = "ELENCO NOMINATIVI"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Selezionare il nominativo per cui visualizzare le unità immobiliari"
                        mFiltroCondominio = eFiltroCondominio.eFC_Persone
                        pnlCondominio.Titolo = "Nominativi collegati al condominio"
                        pnlCodCond.Enabled = False
                    ElseIf TypeOf oCallerForm Is frmMessaggio Then
                        If mColl.TipoScelta = eTipoSceltaCollection.FlussoFatture_FornitoreDaModificare Then
                            vTitoloFinestra = "FORNITORI DA AGGIORNARE"
                            vTitoloSezione = vTitoloFinestra
                            vTitoloPagina = "Selezionare il nominativo da aggiornare con i dati anagrafici ricavati dalla fattura elettronica"
                        ElseIf mColl.TipoScelta = eTipoSceltaCollection.Equivalenza_Crea Then
                            vTitoloFinestra = "NOMINATIVO DA ASSOCIARE"
                            vTitoloSezione = vTitoloFinestra
                            vTitoloPagina = "Selezionare il nominativo da associare al dato che si sta elaborando"
                        Else
                            ' For any other type, Stop breaks into the debugger when debugging;
                            ' otherwise the default titles stay.
                            If MainController.IsDebugging() Then
                                Stop
                            End If
                        End If
                    ElseIf TypeOf oCallerForm Is frmPolizza Then
                        vTitoloFinestra = "FILIALE ASSICURAZIONE"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Selezionare il nominativo con i recapiti della filiale"
                        mFiltroCondominio = eFiltroCondominio.eFC_Persone
                        pnlCondominio.Titolo = "Nominativi collegati al condominio"
                    ElseIf TypeOf oCallerForm Is frmOS_RipartizioneGenerica_Scheda Then
                        vTitoloFinestra = "RIPARTIZIONE GENERICA"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Selezionare i nominativi per cui stampare la scheda con i dettagli della ripartizione"
                        mFiltroCondominio = eFiltroCondominio.eFC_Persone
                        pnlCondominio.Titolo = "Nominativi collegati al condominio"
                        pnlEsercizio.Enabled = True
                    ElseIf TypeOf oCallerForm Is frmMisterDoc_InviaRichieste Then
                        ' The window title includes the service name returned by the service
                        ' manager.
                        vTitoloFinestra = "RICHIESTA " & MainGestoreMisterDoc.GetNomeServizio()
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Selezionare i nominativi da collegare alla richiesta da inviare"
                        ' The selection is limited to the condominium's persons only when a code
                        ' came in through the parameters.
                        If txtCollegatiAlCondominio.Text <> "" Then
                            'ho passato il codice condominio... limito la scelta
                            mFiltroCondominio = eFiltroCondominio.eFC_Persone
                            pnlCondominio.Titolo = "Nominativi collegati al condominio"
                        End If
                    ElseIf TypeOf oCallerForm Is frmModelloAvviso_Attività Then
                        vTitoloFinestra = "AVVISO / COMUNICAZIONE"
                        vTitoloSezione = vTitoloFinestra
                        vTitoloPagina = "Selezionare il nominativo da associare all'attività"
                    ElseIf TypeOf oCallerForm Is frmModelloAvviso Then
                        ' The notice model is taken from the notice form's caller; each button
                        ' below that needs a condominium reads its code from it.
                        Dim vAvviso As CModelloAvviso = MainController.TrovaCaller(oCallerForm)
                        vTitoloFinestra = "AVVISO / COMUNICAZIONE"
                        vTitoloSezione = vTitoloFinestra
                        Select Case oControlloCaller.Name
                            ' cmdNuovaDitta asks for a supplier without preloading.
                            ' cmdNuovoNominativo, cmdSegnalatore and cmdCollegatoA preload persons
                            ' of the notice's condominium. cmdStampa changes nothing, and an
                            ' unknown button breaks into the debugger when debugging.
                            Case "cmdNuovaDitta" 'sono nella scheda sinistro, ho selezionato "objEntità"
                                mFiltroCondominio = eFiltroCondominio.eFC_Fornitori
                                pnlCondominio.Titolo = "Fornitori collegati al condominio"
                                chkSoloFornitori.Checked = True
                                vTitoloPagina = "Selezionare il fornitore da inserire nell'avviso / comunicazione"
                            Case "cmdNuovoNominativo" 'sono nella scheda sinistro, ho selezionato "objEntità"
                                mFiltroCondominio = eFiltroCondominio.eFC_Persone
                                pnlCondominio.Titolo = "Nominativi collegati al condominio"
                                vTitoloPagina = "Selezionare il nominativo da inserire nell'avviso / comunicazione"
                                txtCollegatiAlCondominio.Text = vAvviso.LinkCondominio.Codice
                                vCaricaLaLista = True
                            Case "cmdStampa"
                            Case "cmdSegnalatore"
                                mFiltroCondominio = eFiltroCondominio.eFC_Persone
                                pnlCondominio.Titolo = "Nominativi collegati al condominio"
                                vTitoloPagina = "Selezionare il nominativo da indicare come ""segnalatore"""
                                txtCollegatiAlCondominio.Text = vAvviso.LinkCondominio.Codice
                                vCaricaLaLista = True
                            Case "cmdCollegatoA" 'sono nella scheda sinistro, ho premuto la freccia sulla lista dei nominativi collegati
                                mFiltroCondominio = eFiltroCondominio.eFC_Persone
                                ' For the linked-name case the condominium panel is titled after
                                ' the notice type, in upper case.
                                pnlCondominio.Titolo = vAvviso.LinkTipo.Descrizione.ToUpper
                                vTitoloPagina = "Selezionare il nominativo da collegare a """ & vAvviso.LinkTipo.Descrizione & """"
                                txtCollegatiAlCondominio.Text = vAvviso.LinkCondominio.Codice
                                vCaricaLaLista = True
                            Case Else
                                If MainController.IsDebugging() Then Stop
                        End Select
                    ElseIf TypeOf oCallerForm Is frmEccezione Then
                        ' The exception form and the exceptions list share
                        ' InizializzaPerEccezione, each passing its caller's type and condominium.
                        Dim vEcc As CEccezione = CType(MainController.TrovaCaller(oCallerForm), CEccezione)
                        InizializzaPerEccezione(vEcc.LinkTipo, vEcc.LinkCondominio, vTitoloFinestra, vTitoloSezione, vTitoloPagina, vCaricaLaLista)
                    ElseIf TypeOf oCallerForm Is frmEccezioni Then
                        Dim vEcc As CEccezioni = CType(MainController.TrovaCaller(oCallerForm), CEccezioni)
                        InizializzaPerEccezione(vEcc.LinkTipo, vEcc.LinkCondominio, vTitoloFinestra, vTitoloSezione, vTitoloPagina, vCaricaLaLista)
                    ElseIf TypeOf oCallerForm Is frmAgenda Then
                        ' Agenda: only supplier choices for a deadline are handled; other choice
                        ' types break into the debugger when debugging.
                        If mColl.TipoScelta = eTipoSceltaCollection.Agenda_SceltaFornitore Then
                            vTitoloFinestra = "SCADENZA IN AGENDA"
                            vTitoloSezione = vTitoloFinestra
                            chkSoloFornitori.Checked = True
                            vTitoloPagina = "Selezionare il fornitore da associare a questa scadenza"
                        Else
                            If MainController.IsDebugging() Then Stop
                        End If
                    ElseIf TypeOf oCallerForm Is frmAllegati Then
                        ' Attachments: only the condominium panel title changes, so the filter
                        ' stays at persons.
                        pnlCondominio.Titolo = "Nominativi collegati al condominio"
                    Else
                        ' For any form not listed, a condominium code passed in the parameters
                        ' limits the choice to that condominium's persons and locks the code box.
                        If txtCollegatiAlCondominio.Text <> "" Then
                            mFiltroCondominio = eFiltroCondominio.eFC_Persone
                            pnlCondominio.Titolo = "Nominativi collegati al condominio"
                            pnlCodCond.Enabled = False
                        End If
                    End If
                Else
                    ' No calling form at all: the choice type picks the subtitle, and then the
                    ' same rule applies, limiting to persons and locking the code box when a
                    ' condominium code was passed.
                    Select Case mColl.TipoScelta
                        Case eTipoSceltaCollection.FlussoFatture_FornitoreGenerico
                            vTitoloPagina = "Selezionare il nominativo che ha fornito il file con le fatture da importare"
                        Case eTipoSceltaCollection.DownloadFatture_Fornitori
                            vTitoloPagina = "Selezionare i fornitori da includere nell'importazione automatica"
                    End Select

                    If txtCollegatiAlCondominio.Text <> "" Then
                        mFiltroCondominio = eFiltroCondominio.eFC_Persone
                        pnlCondominio.Titolo = "Nominativi collegati al condominio"
                        pnlCodCond.Enabled = False
                    End If
                End If
            End If
        End If

        'setto i titoli
        Me.Text = vTitoloFinestra
        ' The three title locals hold either their defaults or whatever the chosen branch
        ' assigned.
        MsTopPanel.Titolo = vTitoloSezione
        MsTopPanel.SottoTitolo = vTitoloPagina
        ' The list panel title uses the singular or plural wording depending on whether several
        ' items may be picked.
        If mColl.MultiSelezione Then
            pnlElenco.Titolo = "Selezionare i nominativi"
        Else
            pnlElenco.Titolo = "Selezionare il nominativo"
        End If

        ' The role panel is disabled only when the code panel is locked and the filter is not
        ' persons, for example in the accounting registration case with a suppliers filter.
        pnlRuolo.Enabled = pnlCodCond.Enabled OrElse mFiltroCondominio = eFiltroCondominio.eFC_Persone

        ' Select-all and select-none only make sense for multi-selection, so they are hidden
        ' otherwise.
        cmdTutti.Visible = mColl.MultiSelezione
        cmdNessuno.Visible = mColl.MultiSelezione

        ' Example: a suppliers filter with a set condominium that has zero suppliers would return
        ' an empty list, so the condominium is cleared and no load happens.
        If mFiltroCondominio = eFiltroCondominio.eFC_Fornitori AndAlso AssignedAndSet(mCondominio) Then
            'se il condominio è vincolante, vengono caricati solo i fornitori collegati, quindi lo annullo che altrimenti non mi trova nulla
            If mCondominio.Fornitori.Count = 0 Then
                AnnullaCondominio()
                vCaricaLaLista = False
            End If
        End If

        ' The condominium label is refreshed after any change to the code box or filter made
        ' above.
        AggiornaLblCondominio()

        AggiornaScale()
        ' The exercise combo is filled here, after the active-only checkbox has taken its final
        ' state, and before the reference exercise is selected in it.
        CaricaEserciziInCombo()

        ' The roles link is rebuilt from mRuoli, with the given placeholder text passed for the
        ' case of no role.
        frm_LnkRuoli_Aggiorna(Me, lnkRuoli, mRuoli, "Nessun ruolo selezionato")

        ' The reference exercise is selected only now, because the combo has just been filled.
        If AssignedAndSet(vEsercizioDiRiferimento) Then
            'lo seleziono perchè me l'ha passato la funzione chiamante
            MainController.SelezionaIdInCombo(vEsercizioDiRiferimento.Id, cmbEsercizi)
        End If

        ' Loading is allowed again only after every filter and control has reached its final
        ' value.
        mAbilitaCaricaLista = True
        If vCaricaLaLista Then
            ' mIgnoraLvwChecked is still True at this point, so this first load receives False.
            CaricaDatiInList(Not mIgnoraLvwChecked)
        Else
            ' Without a load the form's controls are still refreshed from the caller collection.
            MainController.RefreshControls(mColl, Me, True, False, Nothing, False, True)
        End If
        ' Cleared so that later loads, triggered by the user, no longer run in set-up mode.
        mIgnoraLvwChecked = False

        ' The list panel label is updated after the list has been loaded or left empty.
        AggiornaLabelPnlElenco()

        ' Focus goes to the name box so the user can start typing a search at once.
        txtNome.Focus()

    End Sub

End Class
