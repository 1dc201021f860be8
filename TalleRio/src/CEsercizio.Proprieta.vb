' Supplies an accounting period's bank-account lookups, field-backed properties, detail-collection
' wiring and the handlers behind its procedures. Every account lookup scans ContiEsercizio, whose
' getter calls ElencoDettagli.Carica before returning the bridge details. Each lookup returns the
' first matching CPonteEsercizioConto bridge, or Nothing if none matches. DoLoadDetails joins each
' detail collection to this record's Id or condominium Id. DoLoadProcedure registers the
' form-level procedures, and every OnEnabled callback sets the procedure's enabled flag from the
' record's State, Id and, for some, Attivo. Most properties read and write named record fields
' through getCampo, while the two Ripartizione properties keep their values in member fields.
Partial Public Class CEsercizio
    Inherits CPerElement

    'ridefinire i metodi e le proprietà ti interesse, ad esempio delcare e caricare eventuali colezioni di dettagli


    Public Function GetPonteContoCorrente(ByRef pContoCorrente As CContoCorrente) As CPonteEsercizioConto
        ' The bridge is matched by the Id of the account it reaches through
        ' LinkContoCondominio.LinkConto. The bridge's Attivo flag is not checked, so an inactive
        ' bridge can be returned.
        For Each vConto As CPonteEsercizioConto In ContiEsercizio
            If vConto.LinkContoCondominio.LinkConto.Id = pContoCorrente.Id Then
                Return vConto
            End If
        Next
        ' Reached when no bridge in the period points to an account with that Id.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the underlying CContoCorrente objects, not the bridges. Inside the loop, vSelect
    ''' means "exclude": each filter runs only while no earlier filter has excluded the bridge.
    ''' </summary>
    Public Function GetContiCorrenti( _
                                     Optional ByVal pSoloPredefinito As Boolean = True, _
                                     Optional ByVal pTipi As CPerCollection = Nothing, _
                                     Optional ByVal pSoloContiAttiviDaCondominio As Boolean = False _
                                     ) As CPerCollection

        Dim vColl As New CPerCollection(True, Me, FunzioniEStampeBralaTix.MainDB)
        Dim vConto As CPonteEsercizioConto
        ' With no bridges the result is an empty collection, and the fallback below is never
        ' tried.
        If ContiEsercizio.Count > 0 Then
            For Each vConto In ContiEsercizio
                Dim vSelect As Boolean
                ' Inactive bridges are skipped whatever the flags say. vSelect is reset here for
                ' every active bridge because its declaration inside the loop does not reset it.
                If vConto.Attivo Then
                    vSelect = False
                    If pSoloPredefinito Then
                        ' When only defaults are wanted, any bridge that is not the default is
                        ' excluded.
                        vSelect = Not vConto.GetPredefinito
                    End If
                    If Not vSelect Then
                        If FunzioniGlobali.Assigned(pTipi) Then
                            ' pTipi holds bank-type catalog entries compared with the account's
                            ' bank LinkTipo; when pTipi is not assigned, no type filter applies.
                            vSelect = Not pTipi.Contains(vConto.LinkContoCondominio.LinkConto.LinkFiliale.LinkBanca.LinkTipo)
                        End If
                    End If
                    If Not vSelect Then
                        If pSoloContiAttiviDaCondominio Then
                            ' This checks the condominium-level bridge's Attivo, separate from the
                            ' period bridge's Attivo checked above.
                            vSelect = Not vConto.LinkContoCondominio.Attivo
                        End If
                    End If
                    If Not vSelect Then
                        vColl.AggiungiNuovo(vConto.LinkContoCondominio.LinkConto)
                    End If
                End If
            Next
            ' If no default account passes the filters, the call repeats without the default
            ' restriction. Example: three active bridges with none marked default give an empty
            ' first pass, and the second pass returns all three that meet the type and condominium
            ' filters. The recursion goes only one level deep because the inner call passes False.
            If vColl.Count = 0 And pSoloPredefinito Then
                'lo rifaccio senza l'opzione pSoloPredefinito
                vColl = GetContiCorrenti(False, pTipi, pSoloContiAttiviDaCondominio)
            End If
        End If
        Return vColl
    End Function

    ''' <summary>
    ''' CC_VerificaUguaglianza does the field comparison against each bridge's account, and the
    ''' first match wins.
    ''' </summary>
    Public Function GetContoCorrente(ByVal pABI As String, _
                                     ByVal pCAB As String, _
                                     Optional ByVal pNumero As String = "", _
                                     Optional ByVal pSIA As String = "", _
                                     Optional ByVal pSoloContiAttivi As Boolean = True, _
                                     Optional ByVal pTipo As CCatalogo = Nothing _
                                     ) As CPonteEsercizioConto

        For Each vConto As CPonteEsercizioConto In ContiEsercizio
            ' With pSoloContiAttivi False, inactive bridges are also candidates; with True, only
            ' active ones.
            If Not pSoloContiAttivi OrElse vConto.Attivo Then
                If FunzioniEStampeBralaTix.CC_VerificaUguaglianza(pABI, pCAB, pNumero, pSIA, pTipo, vConto.LinkContoCondominio.LinkConto) Then
                    Return vConto
                End If
            End If
        Next vConto

        'riprovo senza codice SIA
        If pSIA <> "" Then
            ' If a SIA code was given and nothing matched, the search runs once more with an empty
            ' SIA. The recursion stops there because the inner call has pSIA equal to "".
            Return GetContoCorrente(pABI, pCAB, pNumero, "", pSoloContiAttivi, pTipo)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Matches by account Id. An inactive bridge for that Id is skipped when pSoloPontiContiAttivi
    ''' is True, and the loop goes on, so a later active bridge for the same account can still be
    ''' returned.
    ''' </summary>
    Public Function GetContoCorrente(ByVal pContoCorrente As CContoCorrente, ByVal pSoloPontiContiAttivi As Boolean) As CPonteEsercizioConto
        ' An unassigned or unset account returns Nothing without scanning.
        If FunzioniFrameWorkMS.AssignedAndSet(pContoCorrente) Then
            For Each vPonte As CPonteEsercizioConto In ContiEsercizio
                If vPonte.LinkContoCondominio.LinkConto.Id = pContoCorrente.Id Then
                    If Not pSoloPontiContiAttivi OrElse vPonte.Attivo Then
                        Return vPonte
                    End If
                End If
            Next vPonte
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the number-only overload of CC_VerificaUguaglianza; the first bridge that passes the
    ''' activity filter and matches wins.
    ''' </summary>
    Public Function GetContoCorrente_Numero(ByVal pNumero As String, Optional ByVal pSoloContiAttivi As Boolean = True) As CPonteEsercizioConto
        For Each vConto As CPonteEsercizioConto In ContiEsercizio
            If Not pSoloContiAttivi OrElse vConto.Attivo Then
                If FunzioniEStampeBralaTix.CC_VerificaUguaglianza(pNumero, vConto.LinkContoCondominio.LinkConto) Then
                    Return vConto
                End If
            End If
        Next vConto
        Return Nothing
    End Function

    Public Function GetContoCorrentePerNome(ByVal pNome As String, ByVal pSoloContiAttivi As Boolean) As CPonteEsercizioConto
        For Each vConto As CPonteEsercizioConto In ContiEsercizio
            If Not pSoloContiAttivi OrElse vConto.Attivo Then
                ' Both sides are lowercased, so the match ignores case but is otherwise exact.
                ' pNome must not be Nothing, since ToLower is called on it.
                If vConto.LinkContoCondominio.LinkConto.Descrizione.ToLower = pNome.ToLower Then
                    Return vConto
                End If
            End If
        Next vConto
        Return Nothing
    End Function


    ''' <summary>
    ''' Restricts the search to accounts whose bank type is the fund type. It then returns the first
    ''' bridge whose bank name and branch name both match, ignoring case.
    ''' </summary>
    Public Function GetFondoPerNomeBancaFiliale(ByVal pNomeBanca As String, ByVal pNomeFiliale As String, Optional ByVal pSoloContiAttivi As Boolean = True, Optional ByVal pSoloContiAttiviDaCondominio As Boolean = False) As CPonteEsercizioConto
        Dim vColl As New CPerCollection(GetType(CCatalogo))
        ' Looks up the global "TipiBanca" catalog entries whose Valore field equals the fund enum
        ' value.
        Dim vTipi As CPerCollection = FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("TipiBanca").TrovaDalValoreDelCampo("Valore", eTipoBanca.eTB_Fondo, "")
        ' Only the first matching catalog entry is used, and at least one must exist for vTipi(0)
        ' to be valid.
        vColl.AggiungiNuovo(vTipi(0))
        ' The one-type collection is passed as the type filter, together with the two activity
        ' flags.
        For Each vConto As CPonteEsercizioConto In GetPontiContiCorrenti(False, vColl, pSoloContiAttivi, pSoloContiAttiviDaCondominio, "")
            If vConto.LinkContoCondominio.LinkConto.LinkFiliale.LinkBanca.Nome.ToLower = pNomeBanca.ToLower AndAlso vConto.LinkContoCondominio.LinkConto.LinkFiliale.Nome.ToLower = pNomeFiliale.ToLower Then
                Return vConto
            End If
        Next vConto
        Return Nothing
    End Function

    Public Function GetContoCorrente_IBAN(ByVal pIBAN As String, Optional ByVal pSoloContiAttivi As Boolean = True) As CPonteEsercizioConto
        ' The input goes through IBAN_GetPulito and is lowercased once, before the loop. Each
        ' account is compared through its own GetIBANPulito, lowercased, so both sides are
        ' normalised the same way.
        Dim vIBAN As String = FunzioniEStampeBralaTix.IBAN_GetPulito(pIBAN).ToLower

        For Each vConto As CPonteEsercizioConto In ContiEsercizio
            If Not pSoloContiAttivi OrElse vConto.Attivo Then
                If vConto.LinkContoCondominio.LinkConto.GetIBANPulito.ToLower = vIBAN Then
                    Return vConto
                End If
            End If
        Next vConto
        Return Nothing

    End Function

    Public Function GetContiCorrentiEsercizio() As CPerDetails
        ' Carica is invoked on every call. ContiEsercizio goes through here, so loops that index
        ' ContiEsercizio(I) call it on every iteration.
        Me.ElencoDettagli.Carica(fCollContiCorrentiEsercizio, GetType(CPonteEsercizioConto))
        Return fCollContiCorrentiEsercizio
    End Function

    Public Function GetContiCorrentiCondominio() As CPerDetails
        ' Same pattern as above, for the condominium-level bridges.
        Me.ElencoDettagli.Carica(fCollContiCorrentiCondominio, GetType(CPonteCondominioConto))
        Return fCollContiCorrentiCondominio
    End Function

    Public ReadOnly Property ContiEsercizio() As CPerDetails
        Get
            Return GetContiCorrentiEsercizio()
        End Get
    End Property

    Public ReadOnly Property ContiCondominio() As CPerDetails
        Get
            Return GetContiCorrentiCondominio()
        End Get
    End Property



#Region "Proprieta'"
    Public Property LinkCondominio() As CCondominio
        Get
            ' Resolved through the Id_Condominio link field's linked element.
            Return CType(getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(ByVal Value As CCondominio)
            CType(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = Value
        End Set
    End Property
    Public Property LinkTipo() As CCatalogo
        Get
            ' The getter reads GetControlValueValido(True) from the link field, while the setter
            ' writes LinkedElement.
            Return CType(getCampo("Id_Tipo_Esercizio"), CPerLinkField).GetControlValueValido(True)
        End Get
        Set(ByVal Value As CCatalogo)
            CType(getCampo("Id_Tipo_Esercizio"), CPerLinkField).LinkedElement = Value
        End Set
    End Property
    Public Property LinkAmministratore() As CAmministratore
        Get
            Return CType(getCampo("Id_Amministratore"), CPerLinkField).LinkedElement
        End Get
        Set(ByVal Value As CAmministratore)
            CType(getCampo("Id_Amministratore"), CPerLinkField).LinkedElement = Value
        End Set
    End Property




    ''' <summary>
    ''' Held in a member field, not in a record field reached through getCampo.
    ''' </summary>
    Public Property RipartizionePreventivo() As CRipartizioni
        Get
            Return mRipartizionePreventivo
        End Get
        Set(ByVal Value As CRipartizioni)
            mRipartizionePreventivo = Value
        End Set
    End Property
    Public Property RipartizioneRendiconto() As CRipartizioni
        Get
            Return mRipartizioneRendiconto
        End Get
        Set(ByVal Value As CRipartizioni)
            mRipartizioneRendiconto = Value
        End Set
    End Property

    Public Property Attivo() As Boolean
        Get
            Return getCampo("Attivo").AsBoolean
        End Get
        Set(ByVal Value As Boolean)
            getCampo("Attivo").AsBoolean = Value
        End Set
    End Property
    Public Property SitoSinteg() As Boolean
        Get
            Return getCampo("Sito_Sinteg").AsBoolean
        End Get
        Set(ByVal Value As Boolean)
            getCampo("Sito_Sinteg").AsBoolean = Value
        End Set
    End Property
    Public Property SitoGeCoOnline() As Boolean
        Get
            Return getCampo("Sito_Gecoonline").AsBoolean
        End Get
        Set(ByVal Value As Boolean)
            getCampo("Sito_Gecoonline").AsBoolean = Value
        End Set
    End Property
    Public Property Nome() As String
        Get
            Return getCampo("Nome").AsString
        End Get
        Set(ByVal Value As String)
            getCampo("Nome").AsString = Value
        End Set
    End Property

    Public Property NotaIntegrativa() As String
        Get
            Return getCampo("Nota_Integrativa").AsString
        End Get
        Set(ByVal Value As String)
            getCampo("Nota_Integrativa").AsString = Value
        End Set
    End Property

    Public Property NomeEsteso() As String
        Get
            ' The getter returns GetControlValueValido(True), while the setter writes AsString.
            Return getCampo("Nome_Esteso").GetControlValueValido(True)
        End Get
        Set(ByVal Value As String)
            getCampo("Nome_Esteso").AsString = Value
        End Set
    End Property

    Public Property Note() As String
        Get
            Return getCampo("Annotazioni").AsString
        End Get
        Set(ByVal Value As String)
            getCampo("Annotazioni").AsString = Value
        End Set
    End Property
#End Region

    Public Overrides Function CreaDescrizioneLunga(Optional ByVal vFromEditor As Boolean = False) As String
        Dim vdesCondominio As String
        ' The condominium name is used only when the link is assigned and set; otherwise
        ' vdesCondominio stays unassigned before the concatenation.
        If FunzioniFrameWorkMS.AssignedAndSet(LinkCondominio) Then
            vdesCondominio = LinkCondominio.Nome
        End If
        Return FunzioniGlobali.Txt_ConcatenaStringa(vdesCondominio, CreaDescrizioneBreve, " - ")
    End Function
    Public Overrides Function CreaDescrizioneBreve(Optional ByVal vFromEditor As Boolean = False) As String
        ' Reads the same "Nome" field as the Nome property.
        Return getCampo("Nome").AsString
    End Function

    'Procedure
    Public Sub CambiaPredefinito(ByVal vSender As Object)
        ' Works on the bridge currently selected in the period's account details. Only active
        ' bridges may become the default; others get a message and the method exits.
        Dim vContoEs As CPonteEsercizioConto = ContiEsercizio.Selezionato
        If FunzioniGlobali.Assigned(vContoEs) Then
            If Not vContoEs.Attivo Then
                FunzioniGlobali.MSMsgBox("Operazione possibile solo sui conti correnti utilizzati dall'esecizio", Me)
                Exit Sub
            End If
            ' The selected bridge is set as default first, then every other bridge is cleared.
            ' After this, the selected bridge is the only one this loop leaves with
            ' SetPredefinito(True).
            vContoEs.SetPredefinito(True)
            For I As Integer = 0 To ContiEsercizio.Count - 1
                Dim vCSett As CPonteEsercizioConto = ContiEsercizio(I)
                ' The IsNot test compares references, so only the selected object itself is
                ' spared.
                If vCSett IsNot vContoEs Then
                    vCSett.SetPredefinito(False)
                End If
            Next
            ' Refreshes the controls bound to ContiEsercizio so the new default shows at once.
            FunzioniEStampeBralaTix.MainController.RefreshControls(ContiEsercizio, vSender, , True)
        End If
    End Sub

    Public Sub CambiaPredefinitoPossibile(ByVal vSender As Object)
        ' Sets fEnabled directly to True, so the procedure stays enabled whatever the record
        ' state. The other enabled handlers go through the Enabled property instead.
        CType(vSender, CPerProcedura).fEnabled = True
    End Sub


    ''' <summary>
    ''' Same flow as CambiaPredefinito, but for the F24 default flag, set through the PredefinitoF24
    ''' property.
    ''' </summary>
    Public Sub CambiaPredefinitoF24(ByVal vSender As Object)
        Dim vConto As CPonteEsercizioConto = ContiEsercizio.Selezionato
        If FunzioniGlobali.Assigned(vConto) Then
            If Not vConto.Attivo Then
                FunzioniGlobali.MSMsgBox("Operazione possibile solo sui conti correnti utilizzati dall'esecizio", Me)
                Exit Sub
            End If
            vConto.PredefinitoF24 = True
            For I As Integer = 0 To ContiEsercizio.Count - 1
                Dim vCSett As CPonteEsercizioConto = ContiEsercizio(I)
                If vCSett IsNot vConto Then
                    vCSett.PredefinitoF24 = False
                End If
            Next
            FunzioniEStampeBralaTix.MainController.RefreshControls(ContiEsercizio, vSender, , True)
        End If
    End Sub

    Public Sub CambiaPredefinitoF24Possibile(ByVal vSender As Object)
        CType(vSender, CPerProcedura).fEnabled = True
    End Sub


    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)

        ' The base details are registered first, and the period-specific collections below are
        ' added after them.
        MyBase.DoLoadDetails(vSender)

        'Ridefinisce ElementoDettagli in modo da associarli

        Dim vColl As CPerCollDetails = DirectCast(vSender, CPerCollDetails)
        Dim vDettagli As CPerDetails
        Dim vJoinList As CPerListaJoins
        Dim vProcedura As CPerProcedura

        vJoinList = New CPerListaJoins()
        ' Condominium-level bridges are joined on the condominium Id, not on the period Id. They
        ' are flagged NonEliminare and IgnoraInPassaggioConsegne.
        vJoinList.Add(New CPerJoin("Id_Condominio", getCampo("Id_Condominio")))
        vDettagli = vColl.AggiungiDettagli(0, 0, GetType(CPonteCondominioConto), vJoinList, "Conti Correnti Condominio")
        vDettagli.NonEliminare = True
        vDettagli.IgnoraInPassaggioConsegne = True

        vJoinList = New CPerListaJoins()
        vJoinList.Add(New CPerJoin("Id_Esercizio", getCampo("Id")))
        vDettagli = vColl.AggiungiDettagli(0, 0, GetType(CPonteEsercizioConto), vJoinList, "Conti Correnti")
        ' Both default-switching procedures are attached to this bridge detail, so they act on its
        ' selected row.
        vProcedura = New CPerProcedura(vDettagli)
        vProcedura.Nome = "CambiaPredefinito"
        vProcedura.EventManager.OnEvent = AddressOf CambiaPredefinito
        vProcedura.EventManager.OnEnabled = AddressOf CambiaPredefinitoPossibile
        vDettagli.ListaProcedure.Add(vProcedura)
        vProcedura = New CPerProcedura(vDettagli)
        vProcedura.Nome = "CambiaPredefinitoF24"
        vProcedura.EventManager.OnEvent = AddressOf CambiaPredefinitoF24
        vProcedura.EventManager.OnEnabled = AddressOf CambiaPredefinitoF24Possibile
        vDettagli.ListaProcedure.Add(vProcedura)

        vJoinList = New CPerListaJoins()
        vJoinList.Add(New CPerJoin("Id_Esercizio", getCampo("Id")))
        vDettagli = vColl.AggiungiDettagli(0, 0, GetType(CGruppoRate), vJoinList, "Gruppi rate")

        vJoinList = New CPerListaJoins()
        vJoinList.Add(New CPerJoin("Id_Esercizio", getCampo("Id")))
        vDettagli = vColl.AggiungiDettagli(0, 0, GetType(CTabellaMillesimale), vJoinList, "Tabelle Millesimali")

        vJoinList = New CPerListaJoins()
        vJoinList.Add(New CPerJoin("Id_Esercizio", getCampo("Id")))
        vDettagli = vColl.AggiungiDettagli(0, 0, GetType(CQuotaPersona), vJoinList, "Quote Persone")
        ' These filters join units, staircases, buildings and the role catalog to the quota rows.
        ' That lets the ordering below sort by their posizione columns.
        vDettagli.ListaCondizioni.AggiungiFiltro("Unitaimmobiliari", "Id", " = ", "QuotePersona.Id_UI", "", True, " AND ", "", "", Nothing)
        vDettagli.ListaCondizioni.AggiungiFiltro("Scale", "Id", " = ", "Unitaimmobiliari.Id_scala", "", True, " AND ", "", "", Nothing)
        vDettagli.ListaCondizioni.AggiungiFiltro("Edifici", "Id", " = ", "Scale.Id_Edificio", "", True, " AND ", "", "", Nothing)
        vDettagli.ListaCondizioni.AggiungiFiltro("Catalogo", "Id", " = ", "QuotePersona.Id_tipo_Ruolo", "", True, " AND ", "", "", Nothing)
        ' The default ordering is cleared first. Rows are then sorted by building, staircase, unit
        ' and role position, then by most recent Data_Fine, then earliest Data_Inizio.
        vDettagli.ListaOrdinamenti.Clear()
        vDettagli.ListaOrdinamenti.Add("Edifici.posizione")
        vDettagli.ListaOrdinamenti.Add("Scale.posizione")
        vDettagli.ListaOrdinamenti.Add("Unitaimmobiliari.Posizione")
        vDettagli.ListaOrdinamenti.Add("Catalogo.Posizione")
        vDettagli.ListaOrdinamenti.Add("Data_Fine DESC")
        vDettagli.ListaOrdinamenti.Add("Data_Inizio")
        vProcedura = New CPerProcedura(vDettagli)
        vProcedura.Nome = "AggiungiPersone"
        vProcedura.EventManager.OnEvent = AddressOf AggiungiPersone
        vProcedura.EventManager.OnEnabled = AddressOf AggiungiPersonePossibile
        vDettagli.ListaProcedure.Add(vProcedura)

        vJoinList = New CPerListaJoins()
        vJoinList.Add(New CPerJoin("Id_Esercizio", getCampo("Id")))
        vDettagli = vColl.AggiungiDettagli(0, 0, GetType(CConsigliereEsercizio), vJoinList, "Consiglieri")

        vJoinList = New CPerListaJoins()
        vJoinList.Add(New CPerJoin("Id_Esercizio", getCampo("Id")))
        vDettagli = vColl.AggiungiDettagli(0, 0, GetType(CAssemblea), vJoinList, "Assemblee")
        ' With AutoCaricamento set to False, assemblies, accounting entries and allocation rules
        ' are left out of automatic detail loading.
        vDettagli.AutoCaricamento = False

        vJoinList = New CPerListaJoins()
        vJoinList.Add(New CPerJoin("Id_Esercizio", getCampo("Id")))
        vDettagli = vColl.AggiungiDettagli(0, 0, GetType(CRegistrazioneContabile), vJoinList, "Registrazioni Contabili")
        vDettagli.AutoCaricamento = False

        vJoinList = New CPerListaJoins()
        vJoinList.Add(New CPerJoin("Id_Esercizio", getCampo("Id")))
        vDettagli = vColl.AggiungiDettagli(0, 0, GetType(CRegolaDiRipartizione), vJoinList, "Regole Ripartizioni")
        vDettagli.AutoCaricamento = False

        '30/01/2020
        vJoinList = New CPerListaJoins()
        ' Linked periods are joined on Id_Esercizio_Padre, so this record acts as the parent.
        vJoinList.Add(New CPerJoin("Id_Esercizio_Padre", getCampo("Id")))
        vDettagli = vColl.AggiungiDettagli(0, 0, GetType(CEsercizioCollegato), vJoinList, "Esercizi collegati")
        vDettagli.NonEliminare = True

        vJoinList = New CPerListaJoins()
        ' Attachments are joined on the generic Id_Oggetto and shown newest first.
        vJoinList.Add(New CPerJoin("Id_Oggetto", getCampo("Id")))
        vDettagli = vColl.AggiungiDettagli(0, 0, GetType(CAllegato), vJoinList, "Allegati")
        vDettagli.ListaOrdinamenti.Add("Data DESC")

    End Sub

    Friend Overrides Function CheckDati(ByVal vFermaSuErrore As Boolean, ByVal vSender As Object) As Boolean
        ' VerificaElemento runs only when the base checks pass. Otherwise the function ends
        ' without a Return and yields False.
        If MyBase.CheckDati(vFermaSuErrore, vSender) Then
            Return VerificaElemento(vSender)
        End If
    End Function
    Public Sub AnnullaModificheAlleQuote(ByVal vSender As Object)
        ' The message is shown before any work is done.
        FunzioniGlobali.MSMsgBox("Procedura da verificare...", Me)

        ' GetType Is requires the exact CUnitàImmobiliare type, so subclasses are ignored.
        If vSender.GetType Is GetType(CUnitàImmobiliare) Then
            Dim vDamodificare As CUnitàImmobiliare = vSender
            ' The loop runs backwards, so removing an item does not shift the indices still to be
            ' visited.
            For z As Integer = QuotePersona.Count - 1 To 0 Step -1
                Dim vQP As CQuotaPersona = QuotePersona(z)
                ' Only quota rows tied to this unit that have never been saved (Id 0) are removed.
                If vQP.LinkUI Is vDamodificare AndAlso vQP.Id = 0 Then
                    QuotePersona.Remove(vQP)
                End If
            Next
        End If
    End Sub

    Public Overrides Sub Annulla(ByVal vSender As Object)
        ' Confirmation is asked only when the record or its details hold changes. In any other
        ' state, the form is closed with code 2.
        If State = PerState.psEditing Or State = PerState.psInserimento Or _
            State = PerState.psDettagliModificati Then
            ' Any answer other than No goes ahead with the cancel.
            If FunzioniGlobali.MSMsgBox("L'elemento è stato modificato: confermi l'annullamento delle modifiche?", Me, MsgBoxStyle.YesNo Or MsgBoxStyle.Information, "Annulla operazione") <> MsgBoxResult.No Then

                ' The position is undone before the details' changes are reverted.
                AnnullaPosizione(True)
                ElencoDettagli.AnnullaModifiche()

                ' A record never saved (Id below 1) goes back to the new state and gets its
                ' accounts initialised again; a saved one is marked unmodified.
                If Id < 1 Then
                    ForzaStato(PerState.psNuovo)
                    InizializzaConti()
                Else
                    ForzaStato(PerState.psNoModificato)
                End If
                'Quando il refresh e' espresso esplicitamente la bufferizzazione va ignorata
                RefreshControls(vSender)
            End If
        Else
            FunzioniEStampeBralaTix.MainController.ChiudiForm(Me, 2)
        End If
    End Sub
    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)

        Dim vProcedure As CPerProcedureList
        Dim vProcedura As CPerProcedura

        ' The base procedures are registered first, and Sender is the list that receives them.
        MyBase.DoLoadProcedure(Sender)
        vProcedure = Sender

        If FunzioniGlobali.Assigned(vProcedure) Then

            ' Procedures registered with only an OnEnabled callback get their enabled state from
            ' this class. Their OnEvent, if any, is not set here.
            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "Importa Quote Persona"
            vProcedura.EventManager.OnEvent = AddressOf ImportaQuotePersona
            vProcedura.EventManager.OnEnabled = AddressOf ImportaQuotePersonaPossibile
            vProcedure.Add(vProcedura)

            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "DuplicaDati"
            vProcedura.EventManager.OnEvent = AddressOf DuplicaDati
            vProcedura.EventManager.OnEnabled = AddressOf DuplicaDatiPossibile
            vProcedure.Add(vProcedura)

            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "Trasferisci quota"

            vProcedura.EventManager.OnEnabled = AddressOf TrasferisciQuotaPossibile
            vProcedure.Add(vProcedura)

            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "ApriChiudi"
            vProcedura.EventManager.OnEvent = AddressOf ApriChiudi
            vProcedura.EventManager.OnEnabled = AddressOf ApriChiudiPossibile
            vProcedure.Add(vProcedura)

            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "Stampe"
            vProcedura.EventManager.OnEnabled = AddressOf StampePossibile
            vProcedure.Add(vProcedura)

            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "SampaCopertina"
            vProcedura.EventManager.OnEnabled = AddressOf SampaCopertinaPossibile
            vProcedure.Add(vProcedura)

            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "GirocontoConguaglio"
            vProcedura.EventManager.OnEnabled = AddressOf GirocontoConguaglioPossibile
            vProcedure.Add(vProcedura)

            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "VerificaRuoli"
            vProcedura.EventManager.OnEnabled = AddressOf VerificaRuoliPossibile
            vProcedure.Add(vProcedura)

            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "InizializzaEsercizioIniziale"
            vProcedura.EventManager.OnEnabled = AddressOf InizializzaEsercizioInizialePossibile
            vProcedure.Add(vProcedura)

            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "StampaNotaIntegrativa"
            vProcedura.EventManager.OnEnabled = AddressOf StampaNotaIntegrativaPossibile
            vProcedure.Add(vProcedura)

        End If

    End Sub

    Public Sub StampaNotaIntegrativaPossibile(ByVal vSender As Object)
        ' Enabled only when the State is in the database's set of resting states and the record
        ' has been saved. And evaluates every operand here.
        CType(vSender, CPerProcedura).Enabled = FunzioniEStampeBralaTix.MainDB.StatiDiStasiDeiDati.Contains(State) And Id <> 0
    End Sub
    Public Sub StampePossibile(ByVal vSender As Object)
        CType(vSender, CPerProcedura).Enabled = FunzioniEStampeBralaTix.MainDB.StatiDiStasiDeiDati.Contains(State) And Id <> 0
    End Sub

    Public Sub SampaCopertinaPossibile(ByVal vSender As Object)
        CType(vSender, CPerProcedura).Enabled = FunzioniEStampeBralaTix.MainDB.StatiDiStasiDeiDati.Contains(State) And Id <> 0
    End Sub

    Public Sub InizializzaEsercizioInizialePossibile(ByVal vSender As Object)
        Dim vPossibile As Boolean = False
        If FunzioniFrameWorkMS.AssignedAndSet(LinkTipo) Then
            ' LinkTipo is checked as assigned before Valore is read. Only a record whose type
            ' value is "INI" qualifies.
            vPossibile = FunzioniEStampeBralaTix.MainDB.StatiDiStasiDeiDati.Contains(State) And Id <> 0 And LinkTipo.Valore = "INI"
        End If
        CType(vSender, CPerProcedura).Enabled = vPossibile
    End Sub


    Public Sub VerificaRuoliPossibile(ByVal vSender As Object)
        CType(vSender, CPerProcedura).Enabled = FunzioniEStampeBralaTix.MainDB.StatiDiStasiDeiDati.Contains(State) And Id <> 0
    End Sub

    Public Sub GirocontoConguaglioPossibile(ByVal vSender As Object)
        ' Also requires the period to be open (Attivo).
        CType(vSender, CPerProcedura).Enabled = FunzioniEStampeBralaTix.MainDB.StatiDiStasiDeiDati.Contains(State) And Id <> 0 And Attivo
    End Sub

    Public Sub ApriChiudi(ByVal vSender As Object)
        Dim vMess As String
        ' The question depends on the current state: an open period is offered closing, a closed
        ' one reopening.
        If Attivo Then
            vMess = "Si desidera chiudere l'esercizio " & NomeEsteso & "?"
        Else
            vMess = "Si desidera riaprire l'esercizio " & NomeEsteso & "?"
        End If
        ' Only Yes goes ahead; any other answer leaves the record untouched.
        If FunzioniGlobali.MSMsgBox(vMess, , MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
            If Attivo Then
                ' Before closing, the final allocation is built over a date range from the year
                ' 1800 to the year 9998, so every date is included.
                CreaRipartoConsuntivo(eTipoRaggruppamentoRipartizione.eTRR_Normale, _
                                      eEvidenziaRipartizione.eER_Entrambi, Nothing, Date.MinValue, New Date(1800, 1, 1), New Date(9998, 12, 31), False, Nothing, False, Nothing, 0, True, False, Nothing)
            End If
            ' From here on, Attivo holds the new state.
            Attivo = Not Attivo
            Dim vQuota As CQuotaPersona
            For Each vQuota In QuotePersona.Validi(True)
                ' Reopening sets each valid quota's final balance to zero. Closing freezes it at
                ' the computed value, SaldoFinaleCalcolato.
                If Attivo Then
                    vQuota.SaldoFinale = 0
                Else
                    vQuota.SaldoFinale = vQuota.SaldoFinaleCalcolato
                End If
            Next
            ' The message reports the new state only when Persisti returns OK; any other result
            ' shows the error message.
            If Persisti() = eProceduraStandardResult.eFSR_OK Then
                FunzioniEStampeBralaTix.MainController.RefreshControls(Me, vSender, True, True)
                vMess = "Operazione completata con successo, l'esercizio " & NomeEsteso
                If Not Attivo Then
                    vMess = vMess & " è stato chiuso"
                Else
                    vMess = vMess & " è stato riaperto"
                End If
                FunzioniGlobali.MSMsgBox(vMess, , MsgBoxStyle.Information)
            Else
                vMess = "Errore durante l'operazione di apertura/chiusura esercizio, operazione annullata"
                FunzioniGlobali.MSMsgBox(vMess, , MsgBoxStyle.Exclamation)
            End If
        End If
    End Sub

    Public Sub ApriChiudiPossibile(ByVal vSender As Object)
        CType(vSender, CPerProcedura).Enabled = FunzioniEStampeBralaTix.MainDB.StatiDiStasiDeiDati.Contains(State) And Id <> 0
    End Sub

    Public Sub TrasferisciQuotaPossibile(ByVal vSender As Object)
        ' Stricter than the resting-state check: it needs exactly psNoModificato, a saved record
        ' and an open period.
        CType(vSender, CPerProcedura).Enabled = (State = PerState.psNoModificato) And (Id <> 0) And Attivo
    End Sub


    Public Sub DuplicaDati(ByVal vSender As Object)

        ' Opens a modal duplication editor with this period as destination, prefilled with its
        ' condominium Id. LinkCondominio must be set, or reading its Id fails.
        Dim vNewElem As New CDuplicaDatiEsercizio
        vNewElem.LinkEsercizioDestinazione = Me
        vNewElem.getCampo("Id_Condominio").AsInteger = LinkCondominio.Id
        vNewElem.RichiamaModificaModale(vSender, Me)

    End Sub


    Public Sub DuplicaDatiPossibile(ByVal vSender As Object)
        ' Same gate as the quota transfer: unmodified, saved and open.
        Dim vEnabled As Boolean = (State = PerState.psNoModificato) And (Id <> 0) And Attivo
        CType(vSender, CPerProcedura).Enabled = vEnabled
    End Sub

    Public Function GetEsercizioPrecedente() As CEsercizio
        ' LinkTipo must be set before this runs, since its Valore is read directly.
        Dim vColl As CPerCollection = GetEserciziPrecedentiCollegati()
        ' An ordinary ("ORD") period returns the first "ORD" entry among the linked earlier
        ' periods. Any other type returns the first entry of any type. If nothing qualifies, the
        ' result is Nothing.
        If LinkTipo.Valore = "ORD" Then
            For Each vEs As CEsercizio In vColl
                If vEs.LinkTipo.Valore = "ORD" Then
                    Return vEs
                End If
            Next
        ElseIf vColl.Count > 0 Then
            Return vColl(0)
        End If
        Return Nothing
    End Function


End Class
