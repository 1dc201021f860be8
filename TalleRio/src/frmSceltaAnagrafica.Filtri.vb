' Filters and loads the list of registry entries (anagrafiche) that this selection form shows,
' based on its filter controls. CaricaDatiInList turns each filled control into a condition on
' mColl, plus SQL subqueries over unit links or per-year quotas, then loads and sorts mColl,
' restores requested selections and fills the address column. The event handlers change filter
' state and call it again. Two shared flags control this: mAbilitaCaricaLista suspends loading
' while several controls are reset together, and mIgnoraLvwChecked stops the check handler from
' recounting while items are checked in bulk.
Imports MSControls

Partial Public Class frmSceltaAnagrafica
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds mScale from scratch as the union of the stair collections of every building of the
    ''' current condominio, then refreshes the stairs link label. With no condominio the collection
    ''' stays empty, so the stair filter in CaricaDatiInList adds nothing.
    ''' </summary>
    Public Sub AggiornaScale()

        mScale = New CPerCollection(True, Me, FunzioniEStampeBralaTix.MainDB())
        If AssignedAndSet(mCondominio) Then

            For Each xEdificio As CEdificio In mCondominio.Edifici

                mScale.AggiungiSottoCollezione(xEdificio.Scale, True, False, False, True)
            Next
        End If
        frm_LnkLabelScale_Aggiorna(Me, lnkScale, mScale, 1)
    End Sub

    ''' <summary>
    ''' Returns a parenthesised subquery of the distinct Id_Anagrafica that have unit links, joining
    ''' the links to units, stairs, buildings and condomini. The two arguments are comma-separated
    ''' id lists inserted as they are into IN (...); an empty string skips that condition. The
    ''' callers wrap the result once more and use it in an "Id IN" condition.
    ''' </summary>
    Public Function GetFiltroPonteQuoteUI(ByVal pIdRuoli As String, ByVal pIdScale As String) As String

        Dim xFiltro As String = "(Select distinct pontequoteui.Id_Anagrafica From pontequoteui, UnitaImmobiliari, Scale, Edifici, condomini"
        xFiltro = xFiltro & " Where (pontequoteui.Id_UI = UnitaImmobiliari.Id)"
        xFiltro = xFiltro & " And (UnitaImmobiliari.Id_Scala = Scale.Id)"
        xFiltro = xFiltro & " And (Scale.Id_Edificio = Edifici.Id)"
        xFiltro = xFiltro & " And (Edifici.Id_Condominio = condomini.Id)"

        ' A selected condominio takes priority, so the active-condominio check applies only when
        ' none is selected.
        If AssignedAndSet(mCondominio) Then

            xFiltro &= " And (Edifici.Id_Condominio = " & mCondominio.Id & ")"
        ElseIf chkPresentiNelCondominio.Checked Then

            xFiltro &= " And (condomini.attivo = 'S')"
        End If

        If pIdRuoli <> "" Then

            xFiltro &= " And (pontequoteui.Id_Tipo_Ruolo In (" & pIdRuoli & "))"
        End If

        If chkAttuali.Checked Then

            ' Current means a link with no end date on a unit that is still active.
            xFiltro &= " And (pontequoteui.Data_Fine Is Null)"
            xFiltro &= " And (UnitaImmobiliari.Attivo = 'S')"
        End If

        If pIdScale <> "" Then

            xFiltro &= " And (UnitaImmobiliari.Id_Scala In (" & pIdScale & "))"
        End If

        If txtInterno.Text <> "" Then

            ' The match is exact but case-insensitive: the database lower function is applied to
            ' the column and LCase to the quoted literal.
            xFiltro &= " And (" & MainDB().SqlLower & "(UnitaImmobiliari.Interno) = " & LCase(MainDB().SqlString(txtInterno.Text)) & ")"
        End If

        If optAManoSi.Checked Then

            xFiltro &= " And (PonteQuoteUI.Cartaceo_A_Mano = 'S')"
        ElseIf optAManoNo.Checked Then

            xFiltro &= " And (PonteQuoteUI.Cartaceo_A_Mano = 'N')"
        End If

        ' Links excluded from communications are dropped unless the user asks to include them;
        ' AggiornaStatoChkIncludiAncheNoInvioComunicazioni keeps this box unchecked when there is
        ' no condominio.
        If Not chkIncludiAncheNoInvioComunicazioni.Checked Then

            xFiltro &= " And (PonteQuoteUI.Includi_In_Comunicazioni = 'S')"
        End If

        ' Closes the parenthesis opened by "(Select". With condominio 12 and no other filter, the
        ' string ends with "And (Edifici.Id_Condominio = 12))".
        xFiltro &= ")"
        Return xFiltro
    End Function


    ''' <summary>
    ''' Main load routine. It does nothing while the form is hidden or while mAbilitaCaricaLista is
    ''' off, which lets callers change many controls and then load once. Each filled control adds a
    ''' condition to mColl.ListaCondizioni before mColl.Carica runs.
    ''' </summary>
    Private Sub CaricaDatiInList(ByVal pAggiornaTitoloPnl As Boolean)


        If Visible And mAbilitaCaricaLista Then

            If pAggiornaTitoloPnl Then

                ' While the list is rebuilt, ItemChecked events are ignored; the flag is reset and
                ' the panel title recomputed at the end.
                mIgnoraLvwChecked = True
            End If

            Dim xEsercizio As CEsercizio = Nothing
            If cmbEsercizi.SelectedIndex <> -1 Then

                ' xEsercizio is read further down only in the branch that checks again that an
                ' esercizio is selected.
                xEsercizio = MainController.TrovaCaller(cmbEsercizi.SelectedItem)
            End If

            Dim xFiltro As String = ""
            Dim xUI As String = ""
            mColl.ListaCondizioni.RimuoviFiltroPerNome("FiltroInutile")
            If txtNome.Text <> "" Then

                ' Name search: with chkPerIniziale it is a prefix match, otherwise a substring
                ' match. For example, "ros" becomes 'ros%' or '%ros%', compared against the
                ' lowered Ragione_Sociale.
                mColl.ListaCondizioni.AggiungiFiltro(mColl.NomeTabellaElementi, MainDB().SqlLower() & _
                                                   "(Ragione_Sociale)", "Like", LCase(MainDB().SqlString(IIf(chkPerIniziale.Checked, "", "%") & txtNome.Text & "%")), "", False, " AND ", "", "", Nothing, Nothing)
            End If

            If txtCF_PIVA.Text <> "" Then

                ' All-digit input is searched as a VAT number and anything else as a tax code,
                ' both as prefix matches.
                If IsNumeric(txtCF_PIVA.Text) Then

                    mColl.ListaCondizioni.AggiungiFiltro(mColl.NomeTabellaElementi, MainDB().SqlLower() & _
                                                   "(PIVA)", "Like", LCase(MainDB().SqlString(txtCF_PIVA.Text & "%")), "", False, " AND ", "", "", Nothing, Nothing)
                Else
                    mColl.ListaCondizioni.AggiungiFiltro(mColl.NomeTabellaElementi, MainDB().SqlLower() & _
                                                       "(CF)", "Like", LCase(MainDB().SqlString(txtCF_PIVA.Text & "%")), "", False, " AND ", "", "", Nothing, Nothing)
                End If
            End If

            If txtCodice.Text <> "" Then

                mColl.ListaCondizioni.AggiungiFiltro(mColl.NomeTabellaElementi, MainDB().SqlLower() & _
                                                    "(Codice)", "Like", LCase(MainDB().SqlString(txtCodice.Text & "%")), "", False, " AND ", "", "", Nothing, Nothing)
            End If


            If cmbCategoria.SelectedIndex > -1 Then

                Dim xCategoria As CCatalogo = MainController().TrovaCaller(cmbCategoria.SelectedItem)
                mColl.ListaCondizioni.AggiungiFiltro(mColl.NomeTabellaElementi, "Id_Categoria", " = ", xCategoria.Id, "", False, " AND ", "", "", Nothing, Nothing)
            End If

            ' Each option group has three states; the "all" option adds no condition.
            If optEmailNo.Checked Then

                mColl.ListaCondizioni.AggiungiFiltro(mColl.NomeTabellaElementi, "Utilizza_Email", " = ", MainDB().SqlString("N"), "", False, " AND ", "", "", Nothing, Nothing)
            ElseIf optEmailSi.Checked Then

                mColl.ListaCondizioni.AggiungiFiltro(mColl.NomeTabellaElementi, "Utilizza_Email", " = ", MainDB().SqlString("S"), "", False, " AND ", "", "", Nothing, Nothing)
            End If

            If optSmsNo.Checked Then

                mColl.ListaCondizioni.AggiungiFiltro(mColl.NomeTabellaElementi, "Utilizza_SMS", " = ", MainDB().SqlString("N"), "", False, " AND ", "", "", Nothing, Nothing)
            ElseIf optSmsSi.Checked Then

                mColl.ListaCondizioni.AggiungiFiltro(mColl.NomeTabellaElementi, "Utilizza_SMS", " = ", MainDB().SqlString("S"), "", False, " AND ", "", "", Nothing, Nothing)
            End If

            If chkSoloFornitori.Checked Then

                mColl.ListaCondizioni.AggiungiFiltro(mColl.NomeTabellaElementi, "Fornitore", " = ", MainDB().SqlString("S"), "", False, " AND ", "", "", Nothing, Nothing)
            End If

            If chkPEC.Checked Then

                ' Subquery for entries that have a certified email contact. Recapiti.Id_Oggetto
                ' holds the numeric id and the class name separated by '-'. The class part selects
                ' anagrafica rows, and the numeric part is extracted and converted so it can be
                ' compared with Id.
                Dim xFiltroPEC As String = "Select to_number(rtrim(Id_Oggetto,'-CAnagrafica'), '99999999999') as Id_Anagrafica"
                xFiltroPEC = xFiltroPEC & " From Recapiti, Catalogo"
                xFiltroPEC = xFiltroPEC & " Where (Split_Part (Recapiti.Id_Oggetto, '-', 2) = 'CAnagrafica')"
                xFiltroPEC = xFiltroPEC & " and (catalogo.valore = 'email')"
                xFiltroPEC = xFiltroPEC & " and (recapiti.Id_Tipo_Recapito =  catalogo.id)"
                xFiltroPEC = xFiltroPEC & " and (recapiti.certificato = " & MainDB().SqlString("S") & ")"

                mColl.ListaCondizioni.AggiungiFiltro("", "Id", " IN ", "(" & xFiltroPEC & ")", "", False, " AND ", "", "PEC", Nothing, Nothing)
            End If

            Dim xIdScale As String = ""
            If Assigned(mScale) Then

                ' Comma-separated ids of the stairs in mScale, for example "3, 7", used in IN
                ' lists.
                xIdScale = mScale.ListaValoriSeparati("Id", False, "", "", False, ", ")
            End If

            Dim xIdRuoli As String = ""
            If Assigned(mRuoli) Then

                xIdRuoli = mRuoli.ListaValoriSeparati("Id", False, "", "", False, ", ")
            End If

            ' A condominio code has been typed. If it loaded no condominio, the Id = 0 condition
            ' below replaces the people filters, so an unknown code does not fall back to the
            ' whole registry.
            If txtCollegatiAlCondominio.Text <> "" Then

                If Assigned(mCondominio) Then

                    ' Suppliers come from the FornitoriCondominio table joined on Id_Anagrafica,
                    ' either in supplier mode or when the suppliers-only box is ticked.
                    If mFiltroCondominio = eFiltroCondominio.eFC_Fornitori OrElse chkSoloFornitori.Checked Then

                        mColl.ListaCondizioni.AggiungiFiltro("FornitoriCondominio", "Id_Condominio", " = ", mCondominio.Id, "", False, " AND ", "", "", Nothing, Nothing)
                        mColl.ListaCondizioni.AggiungiFiltro(mColl.NomeTabellaElementi, "Id", " = ", "FornitoriCondominio.Id_Anagrafica", "", False, " AND ", "", "", Nothing, Nothing)
                    Else


                        ' With an esercizio selected, people are taken from that year's quotas in
                        ' QuotePersona. Without one, they come from the current unit links through
                        ' GetFiltroPonteQuoteUI.
                        If cmbEsercizi.SelectedIndex <> -1 Then

                            xFiltro = "(Select distinct quotepersona.Id_Anagrafica"
                            xFiltro = xFiltro & " From "
                            ' The left join keeps quotas that have no unit link, which is why the
                            ' "No" paper option below also accepts a null Cartaceo_A_Mano.
                            xFiltro = xFiltro & " QuotePersona left join pontequoteui on pontequoteui.id =  QuotePersona.Id_Ponte_Quota_UI,"
                            xFiltro = xFiltro & " UnitaImmobiliari"
                            xFiltro = xFiltro & " Where (QuotePersona.Id_Esercizio = " & xEsercizio.Id & ")"
                            xFiltro = xFiltro & " And (QuotePersona.Id_UI = UnitaImmobiliari.Id)"
                            If xIdScale <> "" Then
                                xFiltro = xFiltro & " And (UnitaImmobiliari.Id_Scala In (" & xIdScale & "))"
                            End If
                            If txtInterno.Text <> "" Then

                                xFiltro = xFiltro & " And (" & MainDB().SqlLower & "(UnitaImmobiliari.Interno) = " & LCase(MainDB().SqlString(txtInterno.Text)) & ")"
                            End If
                            If xIdRuoli <> "" Then
                                xFiltro = xFiltro & " And (QuotePersona.Id_Tipo_Ruolo In (" & xIdRuoli & "))"
                            End If
                            If chkAttuali.Checked Then
                                ' Within an esercizio, current means a quota that ends on the
                                ' esercizio's end date, not one with no end date.
                                xFiltro = xFiltro & " And (QuotePersona.Data_Fine = " & MainDB().SqlDate(xEsercizio.DataFine) & ")"
                            End If
                            If optAManoSi.Checked Then
                                xFiltro = xFiltro & " And (PonteQuoteUI.Cartaceo_A_Mano = 'S')"
                            ElseIf optAManoNo.Checked Then
                                xFiltro = xFiltro & " And (PonteQuoteUI.Cartaceo_A_Mano = 'N' Or PonteQuoteUI.Cartaceo_A_Mano is null)"
                            End If
                            If chkSoloPercentualeBilancioNonNulla.Checked Then

                                xFiltro &= " And (QuotePersona.Percentuale <> 0)"
                            End If

                            xFiltro = xFiltro & ")"
                        Else


                            xUI = GetFiltroPonteQuoteUI(xIdRuoli, xIdScale)
                        End If
                    End If
                Else

                    mColl.ListaCondizioni.AggiungiFiltro("", "Id", " = ", 0, "", False, " AND ", "", "", Nothing, Nothing)
                End If
            Else


                ' Without a condominio, the link subquery is used only when roles, a paper option
                ' other than all, or presence in active condomini is requested. Otherwise
                ' "current" is just the anagrafica's own Attivo flag.
                If xIdRuoli <> "" OrElse optAManoTutti.Checked = False OrElse chkPresentiNelCondominio.Checked Then

                    xUI = GetFiltroPonteQuoteUI(xIdRuoli, xIdScale)

                ElseIf chkAttuali.Checked Then

                    mColl.ListaCondizioni.AggiungiFiltro("", "Attivo", " = ", MainDB().SqlString("S"), "", False, " AND ", "", "", Nothing, Nothing)
                End If

            End If

            ' The subqueries are added as named "Id IN ((...))" conditions.
            If xFiltro <> "" Then

                mColl.ListaCondizioni.AggiungiFiltro("", "Id", " IN ", "(" & xFiltro & ")", "", False, " AND ", "", "FiltroQuotePersona", Nothing, Nothing)
            End If

            If xUI <> "" Then

                mColl.ListaCondizioni.AggiungiFiltro("", "Id", " IN ", "(" & xUI & ")", "", False, " AND ", "", "FiltroPontequoteUI", Nothing, Nothing)
            End If

            ' Sorting by name is the default; when interni are shown, mColl is sorted again after
            ' loading.
            mColl.ListaOrdinamenti.Clear()
            mColl.ListaOrdinamenti.Add("Ragione_Sociale")

            ' Clearing the selection before the load means the only items left selected are the
            ' ones re-selected below.
            mColl.Selezionato = Nothing
            mColl.SetTuttiSelezionati(False, Me)
            mColl.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)


            'Selezione gli elementi passati come da selezionare
            If mIdDaSelezionare.Count > 0 Then

                Dim xTrovato As Boolean
                ' Each loaded item is selected exactly when its Id appears in mIdDaSelezionare.
                ' Clearing that list afterwards makes the preset selection apply to one load only.
                For x As Integer = 0 To mColl.Count - 1
                    xTrovato = False
                    For y As Integer = 0 To mIdDaSelezionare.Count - 1
                        If mColl.Item(x).Id = mIdDaSelezionare(y) Then

                            xTrovato = True
                            Exit For
                        End If
                    Next
                    mColl.SettaInSelezionati(mColl.Item(x), xTrovato)
                Next
                mIdDaSelezionare.Clear()
            End If

            ' By default the address column shows the postal address; the two branches below
            ' switch it to the per-row TagVirtuale text.
            colIndirizzo.Tag = "Indirizzo_Postale"
            If chkMostraInterno.Checked AndAlso AssignedAndSet(mCondominio) Then

                ' Extends the lifetime of temporary cache entries while the unit and link caches
                ' below are built; it is set back to 0 after the sort.
                MainGarbage.SecondiDiVita_Temporaneo = 9999


                'Le UI del condominio
                Dim xUnitaImmobiliari As New CPerCollection(GetType(CCondominio), Nothing, Nothing)
                ' A one-element collection holding the condominio, used to fetch its units and
                ' then the links of those units from the caches.
                xUnitaImmobiliari.AggiungiNuovo(mCondominio, -1, Nothing, True, Nothing, True)
                Dim xCACHE_UI_DaCondomini As CPerCollection = MainGarbage.CACHE_UI_DaCondomini(xUnitaImmobiliari)

                'Collezione dei legami INC tra UI e Anagrafiche
                Dim xCACHE_PonteQuoteUI_DaUI As CPerCollection = MainGarbage.CACHE_PonteQuoteUI_DaUI(xCACHE_UI_DaCondomini)


                colIndirizzo.Tag = "Calc_TAGVirtualeToString"

                For Each xAnagrafica As CAnagrafica In mColl

                    Dim xUIAnagrafica As New CPerCollection(GetType(CUnitàImmobiliare), Nothing, Nothing)

                    ' Collects this anagrafica's units from the cached links, skipping a unit that
                    ' is already present when several links point to it.
                    For Each xLinkUI As CPonteQuotaUI In xCACHE_PonteQuoteUI_DaUI.TrovaDalValoreDelCampo("Id_Anagrafica", xAnagrafica.Id, "", False)
                        If Not xUIAnagrafica.Contains(xLinkUI.LinkUI) Then

                            xUIAnagrafica.AggiungiNuovo(xLinkUI.LinkUI, -1, Nothing, True, Nothing, True)
                        End If
                    Next

                    ' Reset for every row so an entry with no units does not keep a position from
                    ' an earlier load.
                    xAnagrafica.StringaPosizionePrimaUI = ""

                    If xUIAnagrafica.Count > 0 Then

                        ' The column text becomes the list of the entry's interni, separated by ",
                        ' ".
                        xAnagrafica.TagVirtuale = xAnagrafica.GetStringaInterni(xUIAnagrafica, False, False, 255, Nothing, False, False, False, False, ", ", "")


                        Dim xPrimaUI As CUnitàImmobiliare = xUIAnagrafica(0)
                        ' The first unit's position string is the sort key used just below.
                        xAnagrafica.StringaPosizionePrimaUI = xPrimaUI.StringaPosizione(True, True, True, True, True)
                    End If
                Next

                ' Reorders the loaded list by the first unit's position as text, so rows follow
                ' the layout of the condominio instead of the name.
                Dim xCompare As New CPerElementItemComparer("Calc_StringaPosizionePrimaUI", SortOrder.Ascending, eCPerElementCompareType.Testo, True)
                mColl.Sort(xCompare)


                MainGarbage.SecondiDiVita_Temporaneo = 0

            ElseIf mColl.Count > 0 AndAlso optEmailSi.Checked AndAlso Not chkMostraIndirizzoPostaleAncheSeEmail.Checked Then


                ' Email mode: the address column lists each entry's email contacts instead of the
                ' postal address.
                colIndirizzo.Tag = "Calc_TAGVirtualeToString"
                Dim xVociRecapitoEmail As New CPerCollection(GetType(CCatalogo), Nothing, Nothing)
                ' The email contact type is looked up in the global TipiRecapiti collection by its
                ' Valore "email", and the recapiti of all loaded entries are fetched for that type
                ' in one call.
                xVociRecapitoEmail.AggiungiNuovo(MainDB().TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "email", False, "", False, ""), -1, Nothing, True, Nothing, True)
                Dim xTuttiIRecapiti As CPerCollection = MainGarbage.CACHE_Recapiti_DaAnagrafiche(mColl, xVociRecapitoEmail)

                For Each xAnagrafica As CAnagrafica In mColl

                    xFiltro = ""
                    ' xFiltro is reused here as an accumulator; every contact is scanned for each
                    ' entry, and the values that match are joined with ", ".
                    For Each xRecapito As CRecapito In xTuttiIRecapiti

                        If xRecapito.GetIdOggetto = xAnagrafica.Id Then

                            xFiltro = Txt_ConcatenaStringa(xFiltro, xRecapito.ValoreVoce, ", ", False)
                        End If
                    Next

                    xAnagrafica.TagVirtuale = xFiltro
                Next
            End If


            ' Pushes the reloaded mColl to the controls bound to it, including lvwElenco.
            MainController().RefreshControls(mColl, Me, True, False, Nothing, False, True)

            If pAggiornaTitoloPnl Then

                mIgnoraLvwChecked = False
                AggiornaLabelPnlElenco()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The include-all-links box is enabled only with a condominio and no esercizio. Otherwise it
    ''' is also unchecked, so GetFiltroPonteQuoteUI then always requires Includi_In_Comunicazioni =
    ''' 'S'.
    ''' </summary>
    Public Sub AggiornaStatoChkIncludiAncheNoInvioComunicazioni()

        Dim xNuovoStato As Boolean = AssignedAndSet(mCondominio)
        xNuovoStato = xNuovoStato AndAlso cmbEsercizi.SelectedIndex = -1

        chkIncludiAncheNoInvioComunicazioni.Enabled = xNuovoStato
        If xNuovoStato = False Then

            chkIncludiAncheNoInvioComunicazioni.Checked = False
        End If
    End Sub


    Private Sub txtNome_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Reloads as the name is typed only once it reaches the minimum length read from the
        ' parameter, or when it is empty, or when a condominio or esercizio already narrows the
        ' list. With a minimum of 3, "ro" does not reload and "ros" does.
        If AssignedAndSet(mCondominio) OrElse cmbEsercizi.SelectedIndex <> -1 OrElse txtNome.Text.Length >= Val(mParametroCaratteriRicerca.ValoreStringa) Or txtNome.TextLength = 0 Then

            CaricaDatiInList(Not mIgnoraLvwChecked)
        End If
    End Sub

    Private Sub txtNome_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' Enter forces a reload whatever the length of the name.
        If e.KeyCode = Keys.Enter Then

            CaricaDatiInList(Not mIgnoraLvwChecked)
        End If
    End Sub


    Private Sub cmbCategoria_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The category clear button is enabled only while a category is selected.
        Button8.Enabled = cmbCategoria.SelectedIndex > -1
        CaricaDatiInList(Not mIgnoraLvwChecked)
    End Sub

    Private Sub txtCodice_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        CaricaDatiInList(Not mIgnoraLvwChecked)
    End Sub

    Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        cmbCategoria.SelectedIndex = -1
    End Sub


    Private Sub lblCondominio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub cmdCondominio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' mCondominio is assigned before the text so the text-changed handler finds matching codes
        ' and does not load the condominio again from the database.
        Dim xCondominio As CCondominio = SelezionaCondominio(Me, cmdCollegatiAlCondominio, False, Nothing, FunzioniEStampeBralaTix.eTipoSceltaCollection.NonDefinito, True)
        If xCondominio IsNot Nothing Then

            mCondominio = xCondominio
            txtCollegatiAlCondominio.Text = mCondominio.Codice
        End If
    End Sub

    ''' <summary>
    ''' Loads the condominio by code when the code differs from the current one, ignoring case.
    ''' Loading is then suspended while the label, stairs, esercizi and checkbox state are updated,
    ''' the previous flag value is restored, and the list is reloaded once.
    ''' </summary>
    Private Sub txtCollegatiAlCondominio_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim xCaricaLista As Boolean = mAbilitaCaricaLista
        If Not Assigned(mCondominio) OrElse UCase(mCondominio.Codice) <> UCase(txtCollegatiAlCondominio.Text) Then

            mCondominio = MainDB().CaricaOggettoDaCampoTesto(GetType(CCondominio), "Codice", txtCollegatiAlCondominio.Text, False, True, False)
        End If
        mAbilitaCaricaLista = False
        AggiornaLblCondominio()
        AggiornaScale()
        CaricaEserciziInCombo()
        AggiornaStatoChkIncludiAncheNoInvioComunicazioni()
        mAbilitaCaricaLista = xCaricaLista

        CaricaDatiInList(Not mIgnoraLvwChecked)

        ' The interno filter only applies inside a condominio, so its controls follow whether a
        ' code is present.
        Dim xSelezionato As Boolean = txtCollegatiAlCondominio.Text <> ""
        cmdAnnullaCollegatiAlCondominio.Enabled = xSelezionato
        lblInterno.Enabled = xSelezionato
        txtInterno.Enabled = xSelezionato
        txtCollegatiAlCondominio.Focus()
    End Sub

    Public Sub AggiornaLabelPnlElenco()

        ' The title shows the count of entries and, when the list has checkboxes, the count of
        ' selected ones. It is not updated while loading is suspended or check events are ignored,
        ' but the form state is refreshed in every case.
        If mAbilitaCaricaLista And Not mIgnoraLvwChecked Then

            Dim xTitolo As String = mColl.Count & " nominativi"
            If lvwElenco.CheckBoxes Then

                xTitolo = xTitolo & ", " & mColl.Selezionati.Count & " selezionati"
            End If
            pnlElenco.Titolo = xTitolo
        End If
        AggiornaStatoForm()
    End Sub

    Public Sub AggiornaLblCondominio()

        If Assigned(mCondominio) Then

            lblCollegatiAlCondominio.Text = mCondominio.Nome
        Else

            lblCollegatiAlCondominio.Text = ""
        End If
    End Sub


    Public Sub AnnullaCondominio()
        ' Clearing the text goes through txtCollegatiAlCondominio_TextChanged, which resets the
        ' condominio and reloads the list.
        txtCollegatiAlCondominio.Text = ""
    End Sub


    Private Sub cmdAnnullaCodCond_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        AnnullaCondominio()
    End Sub


    Private Sub chkPerIniziale_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        CaricaDatiInList(Not mIgnoraLvwChecked)
    End Sub


    Private Sub cmdNessuno_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Ignores the ItemChecked events raised for each item while all are set, then updates the
        ' title once.
        mIgnoraLvwChecked = True
        mColl.SetTuttiSelezionati(False, sender)
        MainController().RefreshControl(lvwElenco, False)
        MainController.RefreshControls(mColl.ListaProcedure, sender, False, True, DirectCast(sender, Control).FindForm, False, True)
        mIgnoraLvwChecked = False
        AggiornaLabelPnlElenco()
    End Sub

    Private Sub cmdTutti_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        mIgnoraLvwChecked = True
        mColl.SetTuttiSelezionati(True, sender)
        MainController().RefreshControl(lvwElenco, False)
        MainController.RefreshControls(mColl.ListaProcedure, sender, False, True, DirectCast(sender, Control).FindForm, False, True)
        mIgnoraLvwChecked = False
        AggiornaLabelPnlElenco()
    End Sub


    ''' <summary>
    ''' Resets every filter control without loading; callers such as cmdMostraTutti_Click load the
    ''' list afterwards. The flag is set back to True at the end, not to its previous value.
    ''' </summary>
    Public Sub AzzeraFiltri()

        'Impedisce il carimaneto della lista
        mAbilitaCaricaLista = False

        cmbCategoria.SelectedIndex = -1
        chkSoloFornitori.Checked = False
        chkAttuali.Checked = False
        ' Under this installation flag the name filter is kept.
        If Not MainInstaller.AnagraficaStudio.IsRenroTo Then

            txtNome.Text = ""
        End If
        txtCF_PIVA.Text = ""
        mRuoli.Clear()
        frm_LnkRuoli_Aggiorna(Me, lnkRuoli, mRuoli, "Nessun ruolo selezionato")

        mScale.Clear()

        ' The condominio is cleared only when its panel is enabled.
        If pnlCodCond.Enabled Then
            AnnullaCondominio()
        End If

        optEmailTutti.Checked = True

        optAManoTutti.Checked = True

        optSmsTutti.Checked = True
        txtCodice.Text = ""
        chkPEC.Checked = False
        mAbilitaCaricaLista = True
        txtNome.Focus()
    End Sub


    Private Sub cmdMostraTutti_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' The wait cursor and wait form stay visible while the filters are reset and the full list
        ' is loaded.
        Cursor = Cursors.WaitCursor

        Dim xAttesa As New frmAttesa
        xAttesa.Mostra("Recupero dati...", "")

        AzzeraFiltri()
        CaricaDatiInList(True)

        Cursor = Cursors.Default

        xAttesa.Close()
    End Sub


    Private Sub lvwElenco_ItemChecked(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckedEventArgs)
        ' Check changes update the title only while the form is visible and bulk changes are not
        ' in progress.
        If Visible And Not mIgnoraLvwChecked Then

            AggiornaLabelPnlElenco()
        End If
    End Sub

    Private Sub cmdAnnullaRuoli_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Clears the chosen roles, updates their link label, and reloads without a role condition.
        mRuoli.Clear()
        frm_LnkRuoli_Aggiorna(Me, lnkRuoli, mRuoli, "Nessun ruolo selezionato")
        CaricaDatiInList(Not mIgnoraLvwChecked)
    End Sub

    Private Sub chkPerIniziale_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub chkSoloFornitori_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub chkSoloFornitori_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' With a condominio code present, the checkbox also sets mFiltroCondominio, which decides
        ' between suppliers and people in CaricaDatiInList.
        If txtCollegatiAlCondominio.Text <> "" Then
            If chkSoloFornitori.Checked Then
                mFiltroCondominio = eFiltroCondominio.eFC_Fornitori
            Else
                mFiltroCondominio = eFiltroCondominio.eFC_Persone
            End If
        End If
        CaricaDatiInList(Not mIgnoraLvwChecked)
    End Sub

    Private Sub chkEserciziAttivi_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

End Class
