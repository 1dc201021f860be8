' Models one accounting period of a condominium as a persistent record. The constructor declares
' the stored fields. DoCreaCampiNonPersistenti creates the calculated fields, and
' DoAssegnaEventiACampi binds their handlers, so the two must use the same field names. Persisti
' drops account bridges with no condominium account, saves through the base class, then aligns the
' dates of millesimal tables and chapters that follow the period and shows what changed.
' Giroconto_Conguaglio marks the entry it builds with a "GIR_CONG=<id>" text in SysUtils, which
' GetRegistrazioniGirocontoConguaglio later searches for to find those entries again.
Partial Public Class CEsercizio
    Inherits CPerElement

#Region "Variabili generiche dell'oggetto"

    ''' <summary>
    ''' Backing fields for child collections; Consiglieri and GruppiRate hand theirs to
    ''' ElencoDettagli.Carica on every access rather than loading them here.
    ''' </summary>
    Dim fCollContiCorrentiEsercizio As CPerDetails
    Dim fCollContiCorrentiCondominio As CPerDetails
    Dim fCollQuotePersona As CPerDetails
    Dim fCollTabelleMillesimali As CPerDetails
    Dim fCollCapitoli As CPerCollection
    Dim mRipartizionePreventivo As CRipartizioni
    Dim mRipartizioneRendiconto As CRipartizioni
    Dim fCollAnagrafiche As CPerCollection

    Dim fCollConsiglieri As CPerDetails
    Dim fCollGruppiRate As CPerDetails
    Dim fCollRegoleRipartizione As CPerDetails
    Dim fCollEserciziCollegati As CPerDetails
    Public fCollRegistrazioniTrasferite As CPerDetails
    Dim fCollAllegati As CPerDetails

#End Region


#Region "Variabili tabella"

#End Region

#Region "Costruttore base"


    Public Sub New()

        ' Table metadata for the persistence layer; with NomeTabella "Esercizi" the sequence name
        ' below becomes "SeqEsercizi".
        DescrizioneTabella = "Esercizi"
        GestisciAgenda = True
        NomeTabella = "Esercizi"
        NomeSingolo = "Esercizio"
        NomeSequence = "Seq" & NomeTabella

        ' Linker field to the catalog list "TipiEsercizi", holding the period type as an integer
        ' id.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo_Esercizio", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo Esercizio", 0, True, False, 0, "TipiEsercizi")
        ElencoCampi.CreaEAggiungiCampo("Nome", PerFieldType.ftString)
        ElencoCampi.CreaEAggiungiCampo("Nome_Esteso", PerFieldType.ftString)
        ElencoCampi.CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0)
        ElencoCampi.CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0)
        ' Attivo defaults to "S"; CalcolaNomePerCombo and CalcolaNomeEstesoPerCombo mark periods
        ' where it is false.
        ElencoCampi.CreaEAggiungiCampo("Attivo", PerFieldType.ftStrBool, 1, False, False, "S")
        ' Id_Condominio is the only field added to ElencoChiediCampi in this constructor.
        Dim mCampo As CPerField = ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, False)
        ElencoChiediCampi.Add(mCampo)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Amministratore", PerFieldType.ftInteger, GetType(CAmministratore), "Amministratore", 0, False)

        ElencoCampi.CreaEAggiungiCampo("Abilita_Studi_Di_Settore", PerFieldType.ftStrBool, 1, False, True, "S")
        ElencoCampi.CreaEAggiungiCampo("Sito_Galteto", PerFieldType.ftStrBool, 1, False, True, "S")
        ElencoCampi.CreaEAggiungiCampo("Annotazioni", PerFieldType.ftString, , , True)
        ElencoCampi.CreaEAggiungiCampo("Patrimoniale_Ordinaria", PerFieldType.ftStrBool, 1, False, True, "N")
        ' Sito_Gecoonline defaults to "S" and turns to "N" only when all three tests hold: model
        ' initialisation is not running, the database was not just created, and the program
        ' setting PubblicaNuoviEsercizi is off. During installation or on a new database the
        ' default therefore stays "S" whatever the setting says.
        Dim mSitoGeCoOnlineDefault As String = "S"
        If FunzioniEStampeBralaTix.MainInstaller.InizializzazioneModelliClassiInCorso = False AndAlso FunzioniEStampeBralaTix.MainInstaller.DBAppenaCreato = False AndAlso FunzioniEStampeBralaTix.MainGecoonline.ImpostazioniProgramma.PubblicaNuoviEsercizi = False Then
            mSitoGeCoOnlineDefault = "N"
        End If
        ElencoCampi.CreaEAggiungiCampo("Sito_Gecoonline", PerFieldType.ftStrBool, 1, False, True, mSitoGeCoOnlineDefault)
        ElencoCampi.CreaEAggiungiCampo("Nota_Integrativa", PerFieldType.ftRtf, , , True)
    End Sub
#End Region

    Public Overrides Function GetParserGeCoOnline() As eGecoonline_TipoDatoParser
        Return eGecoonline_TipoDatoParser.Esercizio
    End Function
    ''' <summary>
    ''' Builds a collection holding one agenda item for this period, filed under the periods catalog
    ''' of the agenda, with DataFine as its date.
    ''' </summary>
    Public Overrides Function AggiornaInAgenda(ByVal vSender As Object) As CPerCollection

        Dim mCatalogo As CCatalogo = FunzioniEStampeBralaTix.MainAgenda().GetCatalogoTipo(CMSGestoreAgenda.eTipoAgenda.eTA_Esercizi)

        Dim mColl As New CPerCollection(True, Me, GestoreDb)
        mColl.CaricaElementi(GetType(CMSAgenda_Elemento), , False, TipoCaricamentoFigli.Delegato)

        Dim mScad As CMSAgenda_Elemento = GetElementoInAgenda(GetType(CMSAgenda_Elemento), mCatalogo)

        ' The description reads as the extended name followed by the period in Italian format. For
        ' example, a period from 1 Jan to 31 Dec gives "NomeEsteso (dal ... al ...)".
        mScad.Descrizione = Me.NomeEsteso & " (" & FunzioniGlobali.Data_TestoPeriodo(DataInizio, DataFine, "dal ", " al ", "", FunzioniGlobali.eTipoFormatoData.eTFD_Italiano) & ")"

        mScad.LinkCondominio = Me.LinkCondominio
        mScad.LinkEsercizio = Me
        ' Inizializza receives DataFine as the item's date and Date.MinValue as the second date,
        ' together with the description built above.
        mScad.Inizializza(Me, DataFine, Date.MinValue, mScad.Descrizione, mCatalogo)

        mColl.AggiungiNuovo(mScad)

        Return mColl

    End Function

    ''' <summary>
    ''' Binds calculation handlers to the calculated fields by name; each name must match one
    ''' created in DoCreaCampiNonPersistenti.
    ''' </summary>
    Public Overrides Sub DoAssegnaEventiACampi(vSender As Object)
        MyBase.DoAssegnaEventiACampi(vSender)

        Dim mCampo As CField

        'Calcolati
        mCampo = getCampo("Calc_Condominio")
        mCampo.EventManager.OnCalcolaCampo = AddressOf CalcolaCondominio
        ' Calc_Condominio also supplies the grouping handler used for select-distinct lists,
        ' besides its value.
        mCampo.EventManager.OnGetSelectDistinctGruppo = AddressOf SelectDistinctCondominio

        mCampo = getCampo("Calc_NomePerCombo")
        mCampo.EventManager.OnCalcolaCampo = AddressOf CalcolaNomePerCombo

        mCampo = getCampo("Calc_NomeEstesoPerCombo")
        mCampo.EventManager.OnCalcolaCampo = AddressOf CalcolaNomeEstesoPerCombo

        mCampo = getCampo("Calc_NomeCondominio")
        mCampo.EventManager.OnCalcolaCampo = AddressOf CalcolaNomeCondominio

        mCampo = getCampo("Calc_CodiceCondominioNomeEsteso")
        mCampo.EventManager.OnCalcolaCampo = AddressOf CalcolaCodiceCondominioNomeEsteso

        mCampo = getCampo("Calc_CodiceCondominioNomeBreve")
        mCampo.EventManager.OnCalcolaCampo = AddressOf CalcolaCodiceCondominioNomeBreve

        mCampo = getCampo("Calc_PatrimonialeOrdinaria")
        mCampo.EventManager.OnCalcolaCampo = AddressOf CalcolaPatrimonialeOrdinaria

        mCampo = getCampo("Calc_OrdinamentoCondominioInizioTipo")
        mCampo.EventManager.OnCalcolaCampo = AddressOf CalcolaOrdinamentoCondominioInizioTipo
    End Sub

    ''' <summary>
    ''' Declares the eight calculated fields that are not persisted; their values come from the
    ''' handlers bound in DoAssegnaEventiACampi.
    ''' </summary>
    Public Overrides Sub DoCreaCampiNonPersistenti(vSender As Object)
        MyBase.DoCreaCampiNonPersistenti(vSender)

        Dim mCampo As CPerField

        'Calcolati
        mCampo = ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Condominio")

        mCampo = ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_NomePerCombo")

        mCampo = ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_NomeEstesoPerCombo")

        mCampo = ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_NomeCondominio")

        mCampo = ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_CodiceCondominioNomeEsteso")

        mCampo = ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_CodiceCondominioNomeBreve")

        mCampo = ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_PatrimonialeOrdinaria")

        mCampo = ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_OrdinamentoCondominioInizioTipo")
    End Sub

    ''' <summary>
    ''' Returns True at the first share with a nonzero percentage, the given role and the given unit
    ''' whose dates cover the whole range. A share running 1 Jan–31 Dec covers a 1 Mar–30 Jun query,
    ''' but not a query that ends after 31 Dec. The ByRef arguments are only read.
    ''' </summary>
    Public Function EsisteQuotaPersonaCompetente(ByRef pRuolo As CCatalogo, ByRef pUI As CUnitàImmobiliare, ByVal pDataI As Date, ByVal pDataF As Date) As Boolean
        Dim mQuota As CQuotaPersona
        For Each mQuota In QuotePersona
            If mQuota.Percentuale <> 0 AndAlso mQuota.LinkTipoRuolo.Id = pRuolo.Id AndAlso pUI.Id = mQuota.LinkUI.Id Then
                If mQuota.DataInizio <= pDataI AndAlso mQuota.DataFine >= pDataF Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Public Function IsRendicontoMensile() As Boolean
        ' Reads the "RendicontoMensile" key from the pipe-separated SysUtils text, falling back to
        ' False.
        Return FunzioniEStampeBralaTix.TestoValore_GetValore(SysUtils, "RendicontoMensile", "|", False)
    End Function

    Public Property AbilitaStudiDiSettore() As Boolean
        Get
            Return getCampo("Abilita_Studi_Di_Settore").AsBoolean
        End Get
        Set(ByVal value As Boolean)
            getCampo("Abilita_Studi_Di_Settore").AsBoolean = value
        End Set
    End Property
    ''' <summary>
    ''' Lists the filtered shares whose dates differ from the period's own start or end, as "int.
    ''' &lt;interno&gt; &lt;name with dates&gt;" joined by ", ". The result is an empty string when
    ''' every share spans the whole period.
    ''' </summary>
    Public Function GetStringaSubentri(pScale As CPerCollection) As String
        Dim mQuotaPersona As CQuotaPersona
        Dim mStringa As String = ""
        For Each mQuotaPersona In GetQuotePersonaFiltrate(Nothing, Nothing, pScale)
            If mQuotaPersona.DataInizio <> Me.DataInizio OrElse mQuotaPersona.DataFine <> Me.DataFine Then
                mStringa = FunzioniGlobali.Txt_ConcatenaStringa(mStringa, "int. " & mQuotaPersona.LinkUI.GetStringaInterno() & " " & mQuotaPersona.RagioneSocialeConData(True), ", ")
            End If
        Next
        Return mStringa
    End Function

    ''' <summary>
    ''' The value is returned through the ByRef Sender. For example, an inactive period named "2023"
    ''' yields "(*) 2023".
    ''' </summary>
    Public Sub CalcolaNomePerCombo(ByRef Sender As Object)
        Sender = Nome
        If Attivo = False Then
            Sender = "(*) " & Sender 'Indico che e' un esercizio storico
        End If
    End Sub

    Public Sub CalcolaNomeEstesoPerCombo(ByRef Sender As Object)
        Sender = NomeEsteso
        If Attivo = False Then
            Sender = "(*) " & Sender 'Indico che e' un esercizio storico
        End If
    End Sub

    ''' <summary>
    ''' The marker is built from the origin period's id; id 57 gives "GIR_CONG=57".
    ''' </summary>
    Public Function GetTestoSysUtilsGirocontoConguaglio(pEsercizioOrigine As CEsercizio) As String
        Return "GIR_CONG=" & pEsercizioOrigine.Id
    End Function
    ''' <summary>
    ''' The check applies only when PatrimonialeOrdinaria is set: it then needs exactly one transfer
    ''' entry, and zero or several produce a message. pErrore is always overwritten, with an empty
    ''' string when the check passes.
    ''' </summary>
    Public Function ValidazioneGirocontoConguaglio(ByRef pErrore As String) As Boolean
        Dim mColl As CPerCollection = Me.GetRegistrazioniGirocontoConguaglio()
        Dim mMessaggio As String = ""
        If PatrimonialeOrdinaria Then
            If mColl.Count = 0 Then
                mMessaggio = "Il giroconto del conguaglio non è ancora stato effettuato"
            ElseIf mColl.Count <> 1 Then
                mMessaggio = "Esistono " & mColl.Count & " registrazioni con il ""giroconto conguaglio"""
            End If
        End If
        pErrore = mMessaggio
        Return mMessaggio = ""
    End Function

    ''' <summary>
    ''' Returns the single transfer entry, or Nothing when there are none or more than one.
    ''' </summary>
    Public Function GetRegistrazioneGirocontoConguaglio() As CRegistrazioneContabile
        Dim mColl As CPerCollection = Me.GetRegistrazioniGirocontoConguaglio()
        If mColl.Count = 1 Then
            Return mColl(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Finds the accounting entries whose SysUtils carries this period's marker. The LIKE search
    ''' can over-match: "%GIR_CONG=5%" also matches "GIR_CONG=57".
    ''' </summary>
    Public Function GetRegistrazioniGirocontoConguaglio() As CPerCollection

        Dim mStringa As String = GetTestoSysUtilsGirocontoConguaglio(Me)
        Dim mColl As New CPerCollection(GetType(CRegistrazioneContabile))

        Dim mSql As String = "Select registrazionicontabili.id from registrazionicontabili"
        ' SqlString quotes the pattern so it can be embedded in the subquery that filters ids.
        mSql &= " Where registrazionicontabili.sysutils like " & FunzioniEStampeBralaTix.MainDB().SqlString("%" & mStringa & "%")
        mColl.ListaCondizioni.AggiungiFiltro("", "id", " in ", "(" & mSql & ")")
        mColl.Carica(True)

        'Doppioo controllo, altrimenti qualche registrazione col riferimento testuale potrebbe essere inserita
        Dim i As Integer
        ' Parses the marker value of each loaded entry and drops those whose id differs from this
        ' period's. The loop runs backwards so that RemoveAt does not shift entries not yet
        ' checked.
        For i = mColl.Count - 1 To 0 Step -1
            With CType(mColl.Item(i), CRegistrazioneContabile)
                If CInt(TestoValore_GetValore(.SysUtils, "GIR_CONG")) <> Id Then
                    mColl.RemoveAt(i)
                End If
            End With
        Next

        Return mColl
    End Function

    ''' <summary>
    ''' Builds a final-account entry in this period, dated at the origin's end and carrying the
    ''' origin's marker, with one detail per origin share that has a final balance. The entry is not
    ''' saved here. When matching has to create shares in this period, the user must confirm, and
    ''' the period is then saved. Refusing, or a failed save, calls Annulla and returns Nothing.
    ''' </summary>
    Public Function Giroconto_Conguaglio(pEsercizioOrigine As CEsercizio, pSaldiAlProprietario As Boolean) As CRegistrazioneContabile
        Dim mColl As New List(Of CMessaggio)

        Dim mReg As New CRegistrazioneContabile
        mReg.LinkEsercizio = Me
        mReg.LinkTipo = FunzioniEStampeBralaTix.MainDB().TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", eTipoRegistrazioneContabile.eTRC_Consuntivo)
        mReg.Data = pEsercizioOrigine.DataFine
        mReg.IgnoraNeiSolleciti = True
        mReg.IgnoraResiduo = True
        mReg.Descrizione = "Conguaglio " & pEsercizioOrigine.NomeEsteso

        mReg.SysUtils = GetTestoSysUtilsGirocontoConguaglio(pEsercizioOrigine)
        ' The program parameter decides whether the distribution column takes the origin period's
        ' short name.
        If FunzioniFrameWorkMS.GetParametroProgramma("Contabilità", "UsaNomeColonnaRipartoGirocontoConguaglio", True).ValoreBooleano Then
            mReg.NomeColonnaRiparto = pEsercizioOrigine.Nome
        End If
        Dim mDscUI As String
        Dim mMsg As String
        Dim mME As CMessaggio
        Dim mNewValore As Double
        Dim mImportoDaRipartire As Decimal
        For Each mMyQuoteOrigine As CQuotaPersona In pEsercizioOrigine.QuotePersona
            ' The zero test runs on the value returned by FormattaValuta, not on the raw balance.
            mImportoDaRipartire = FunzioniEStampeBralaTix.FormattaValuta(mMyQuoteOrigine.SaldoFinale)
            If mImportoDaRipartire <> 0 Then
                'cerco la quotapersona competente        
                Dim mMyQuoteDestinazione As CQuotaPersona = GetQuotaPersonaCorrispondente2(mMyQuoteOrigine, Not pSaldiAlProprietario)
                If FunzioniGlobali.Assigned(mMyQuoteDestinazione) Then
                    With CType(mReg.Dettagli.AggiungiNuovo(), CRegistrazioneContabile_Dettaglio)

                        .Importo = mImportoDaRipartire
                        .LinkQuota = mMyQuoteDestinazione

                        ' Each share created by the match is reported in mColl, which later
                        ' decides whether confirmation and a save are needed.
                        If mMyQuoteDestinazione.Id = 0 Then
                            'Se è appena stata inserita
                            mMyQuoteDestinazione.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(mDscUI)
                            mMsg = "E' stato creato un riferimento a " & mMyQuoteDestinazione.LinkAnagrafica.RagioneSociale & " nell'unità " & mDscUI
                            mMsg &= " in quanto non era ancora presente in questo esercizio"
                            mME = New CMessaggio(My.Resources.Lvw_Info16, mMsg)
                            mColl.Add(mME)
                        End If
                    End With
                ElseIf Not FunzioniGlobali.Assigned(mMyQuoteDestinazione) Then
                    'Estrapolo le quote dei proprietari della stessa u.i.
                    If pSaldiAlProprietario Then
                        Dim mTotRipartito As Double = 0
                        ' Owner shares of the same unit are taken as of this period's DataInizio,
                        ' and owners with a zero percentage are skipped.
                        For Each mMyQuoteDestinazione In GetQuotePersoneProprietariCorrispondenti(mMyQuoteOrigine.LinkUI, DataInizio)
                            If mMyQuoteDestinazione.Percentuale <> 0 Then
                                With CType(mReg.Dettagli.AggiungiNuovo(), CRegistrazioneContabile_Dettaglio)
                                    'aggiungo le quote del proprietario

                                    mNewValore = CDbl(mMyQuoteDestinazione.Percentuale / 100)
                                    ' Each owner gets the rounded share of the balance. A balance
                                    ' of 300 split 60%/40% gives 180 and 120.
                                    mNewValore = FunzioniEStampeBralaTix.FormattaValuta(mImportoDaRipartire * mNewValore)

                                    .Importo = mNewValore
                                    .LinkQuota = mMyQuoteDestinazione
                                    .Descrizione = mMyQuoteDestinazione.Percentuale & "% quota " & mMyQuoteOrigine.LinkAnagrafica.RagioneSociale

                                    mTotRipartito += mNewValore
                                End With
                            End If
                        Next
                    End If
                End If
            End If
        Next

        If mColl.Count > 0 Then
            frmMessaggio.Carica(eTipoFrmMessaggio.Info, mColl, "GIROCONTO - CONGUAGLIO", , "Persone aggiunte all'esercizio " & NomeEsteso, "Dettagli")
            Dim mMsg2 As String = "Per poter completare l'operazione di giroconto dei conguagli è necessario confermare l'aggiunta delle persone all'esercizio " & NomeEsteso
            mMsg2 &= ": si desidera proseguire?"
            If FunzioniGlobali.MSMsgBox(mMsg2, , vbYesNo + vbQuestion) = vbYes Then
                ' The save includes the child records, so the newly created shares that the
                ' details point to are stored before the entry is returned.
                If Persisti(True, True) = SqlRisultato.srOk Then
                    Return mReg
                Else
                    mMsg2 = "Impossibile aggiornare l'esercizio con i nuovi nominativi, operazione annullata"
                    MSMsgBox(mMsg2, , vbCritical)
                    Annulla()
                    Return Nothing
                End If
            Else
                Annulla()
                Return Nothing
            End If
        Else
            Return mReg
        End If
    End Function


    ''' <summary>
    ''' Moves only the share bounds that equal the old period bounds. If the period moves from 1
    ''' Jan–31 Dec to 1 Feb–31 Jan, a share running 1 Jan–30 Jun gets only its start changed.
    ''' Invalidated shares are skipped.
    ''' </summary>
    Public Sub AggiornaDateQuotePersona(ByVal pVecchiaDataInizio As Date, ByVal pVecchiaDataFine As Date, ByVal pNuovaDataInizio As Date, ByVal pNuovaDataFine As Date)
        Dim mQP As CQuotaPersona
        For Each mQP In QuotePersona
            If mQP.Valido() Then  'Aggiorno solo quelle non ancora cancellate
                If mQP.DataInizio = pVecchiaDataInizio Then
                    mQP.DataInizio = pNuovaDataInizio
                End If
                If mQP.DataFine = pVecchiaDataFine Then
                    mQP.DataFine = pNuovaDataFine
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Once the base cache load succeeds, preloads the condominium's units and then the registry
    ''' records and share bridges of those units. It returns False without preloading if the base
    ''' load fails.
    ''' </summary>
    Public Overrides Function Cache_CaricaDatiCorrelati() As Boolean
        If MyBase.Cache_CaricaDatiCorrelati() Then
            Dim mColl As CPerCollection = FunzioniEStampeBralaTix.MainGarbage.CACHE_UI_DaCondomini(COLL_DaElemento(LinkCondominio))
            FunzioniEStampeBralaTix.MainGarbage.CACHE_Anagrafiche_DaUI(mColl)
            FunzioniEStampeBralaTix.MainGarbage.CACHE_PonteQuoteUI_DaUI(mColl)
            Return True
        End If
        Return False
    End Function

    Public Overrides Function Persisti(vAncheFigli As Boolean, vLog As Boolean, Optional vNoTrans As Boolean = False, Optional vSender As Object = Nothing, Optional vOptimisticLock As Boolean = False, Optional vRefreshControls As Boolean = True, Optional pCaricaCache As Boolean = True) As SqlRisultato
        ' Invalidates account bridges that have no condominium account before saving. The loop
        ' runs backwards by index so the walk stays in step with the collection.
        For I As Integer = ContiEsercizio.Count - 1 To 0 Step -1
            If Not FunzioniFrameWorkMS.AssignedAndSet(CType(ContiEsercizio(I), CPonteEsercizioConto).LinkContoCondominio) Then
                ContiEsercizio.Invalida(I)
            End If
        Next

        Dim mRis As SqlRisultato = MyBase.Persisti(vAncheFigli, vLog, vNoTrans, vSender, vOptimisticLock, vRefreshControls, pCaricaCache)
        Dim mLog As New List(Of CMessaggio)

        If mRis = SqlRisultato.srOk Then
            ' Runs only after a successful save, millesimal tables first and then chapters. Both
            ' steps persist their own collections and write to mLog.
            SincronizzaDateTabelle(mLog)
            SincronizzaDateCapitoli(mLog)
            ' The period is then marked unmodified even though the sync steps above changed child
            ' records.
            Me.SetState(PerState.psNoModificato)

            If Me.SitoGeCoOnline = True Then
                'Se dopo essere stato attivato vi è un opzione per l'upload errata, possa verificarsi se è stato inserito in precedenza un esercizio senza tale flag attivo
                Dim mOpts As CGecoonline_OpzioniEsercizio = FunzioniEStampeBralaTix.MainGecoonline.ImpostazioniProgramma.GetOpzioniEsercizio(Me)
                ' When publishing is on, the period's publishing options are persisted if their
                ' parameter list is empty.
                If mOpts.ListaParametri.Count = 0 Then
                    mOpts.Persisti(True, True)
                End If
            End If
        End If

        ' The message form opens only when a sync step logged something, so a failed save shows
        ' nothing here.
        If mLog.Count > 0 Then
            Dim mForm As New frmMessaggio
            mForm.Carica(eTipoFrmMessaggio.Info, mLog, "ESERCIZIO", Me.NomeEsteso, "Aggiornamento dati esercizio", "Dettagli")
        End If

        Return mRis
    End Function

    ''' <summary>
    ''' Gives every valid chapter flagged UsaDateEsercizio the period's start and end dates. The
    ''' heading message is inserted at the log position recorded on entry, so it appears before the
    ''' per-chapter lines. The chapters are persisted only if one changed, and srOk is returned when
    ''' nothing needed doing.
    ''' </summary>
    Public Function SincronizzaDateCapitoli(ByRef pLog As List(Of CMessaggio)) As SqlRisultato
        Dim mRis As SqlRisultato = SqlRisultato.srOk
        Dim mCount As Integer = pLog.Count

        If Capitoli(False).Count > 0 Then
            Dim mTuttiSonoValidi As Boolean = True
            Dim mCap As CCapitolo
            For Each mCap In Capitoli(False)
                If mCap.Valido AndAlso mCap.UsaDateEsercizio Then
                    If mCap.DataInizio <> DataInizio Or mCap.DataFine <> DataFine Then
                        mTuttiSonoValidi = False
                        mCap.DataInizio = DataInizio
                        mCap.DataFine = DataFine
                        pLog.Add(New CMessaggio(, " - aggiornamento date capitolo " & mCap.Nome))
                    End If
                End If
            Next
            If mTuttiSonoValidi = False Then
                pLog.Insert(mCount, New CMessaggio(My.Resources.Lvw_Info16, "Aggiornamento date dei capitoli validi per tutto l'esercizio"))

                mRis = Capitoli(False).Persisti(, , True, False)

                If mRis <> SqlRisultato.srOk Then
                    pLog.Add(New CMessaggio(My.Resources.Lvw_Warning16, " - Impossibile aggiornare automaticamente le date dei capitoli"))
                Else
                    pLog.Add(New CMessaggio(My.Resources.Lvw_Ok16, " - Le date dei capitoli sono state modificate con successo"))
                End If
            End If
        End If
        Return mRis
    End Function
    ''' <summary>
    ''' Same pattern as SincronizzaDateCapitoli, but the dates live on each table's per-unit
    ''' millesimal rows. A table is logged once, however many of its rows changed, and invalid
    ''' tables are left untouched.
    ''' </summary>
    Public Function SincronizzaDateTabelle(ByRef pLog As List(Of CMessaggio)) As SqlRisultato
        Dim mRis As SqlRisultato = SqlRisultato.srOk
        Dim mCount As Integer = pLog.Count

        If TabelleMillesimali.Count > 0 Then
            Dim mTuttiSonoValidi As Boolean = True
            Dim mMti As CTabellaMillesimale
            Dim mModificato As Boolean
            Dim mMillUI As CMillesimiUI
            For Each mMti In TabelleMillesimali
                mModificato = False
                If mMti.Valido Then
                    For Each mMillUI In mMti.Millesimi
                        If mMillUI.UsaDateEsercizio Then
                            If mMillUI.DataInizio <> DataInizio Or mMillUI.DataFine <> DataFine Then
                                mMillUI.DataInizio = DataInizio
                                mMillUI.DataFine = DataFine
                                mModificato = True
                            End If
                        End If
                    Next
                End If
                If mModificato Then
                    mTuttiSonoValidi = False
                    pLog.Add(New CMessaggio(, " - aggiornamento date tabella " & mMti.Descrizione))
                End If
            Next
            If mTuttiSonoValidi = False Then
                pLog.Insert(mCount, New CMessaggio(My.Resources.Lvw_Info16, "Aggiornamento date dei millesimi validi per tutto l'esercizio"))

                mRis = TabelleMillesimali.Persisti(, , True, False)

                If mRis <> SqlRisultato.srOk Then
                    pLog.Add(New CMessaggio(My.Resources.Lvw_Warning16, " - Impossibile aggiornare automaticamente le date dei millesimi"))
                Else
                    pLog.Add(New CMessaggio(My.Resources.Lvw_Ok16, " - Le date dei millesimi sono state modificate con successo"))
                End If
            End If
        End If
        Return mRis
    End Function

    ''' <summary>
    ''' Maps the chosen period bridge to its condominium account. When there is no bridge, it falls
    ''' back to the condominium's default account only if pScegliPredefinitoSeNullo is set.
    ''' </summary>
    Public Function LinkContoCondPredefinitoF24(Optional pScegliPredefinitoSeNullo As Boolean = True) As CPonteCondominioConto
        Dim mPonte As CPonteEsercizioConto = LinkContoEsercizioPredefinitoF24(pScegliPredefinitoSeNullo)
        If FunzioniGlobali.Assigned(mPonte) Then
            Return mPonte.LinkContoCondominio
        ElseIf pScegliPredefinitoSeNullo Then
            Return ContiCondominio.Predefinito()
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the first bridge flagged PredefinitoF24. Otherwise it returns the first bridge whose
    ''' bank type value is 1 or 2, else the period's default bridge when the flag allows, else
    ''' Nothing.
    ''' </summary>
    Public Function LinkContoEsercizioPredefinitoF24(Optional pScegliPredefinitoSeNullo As Boolean = True) As CPonteEsercizioConto
        Dim mContoPostaleSuCondominio As CPonteEsercizioConto = Nothing
        Dim mContoBancarioSuCondominio As CPonteEsercizioConto = Nothing
        For Each mPonte As CPonteEsercizioConto In Me.ContiEsercizio
            If mPonte.PredefinitoF24 Then Return mPonte
            If Not FunzioniGlobali.Assigned(mContoBancarioSuCondominio) Then
                ' The bank type comes from a chain of links: condominium account, then account,
                ' branch, bank and type.
                Select Case mPonte.LinkContoCondominio.LinkConto.LinkFiliale.LinkBanca.LinkTipo.Valore
                    Case 1 'Banca
                        mContoBancarioSuCondominio = mPonte
                    Case 2 'Posta
                        mContoBancarioSuCondominio = mPonte
                End Select
            End If
        Next
        If Not FunzioniGlobali.Assigned(mContoPostaleSuCondominio) Then
            mContoPostaleSuCondominio = mContoBancarioSuCondominio
        End If
        If FunzioniGlobali.Assigned(mContoPostaleSuCondominio) Then
            Return mContoPostaleSuCondominio
        ElseIf pScegliPredefinitoSeNullo Then
            Return ContiEsercizio.Predefinito()
        Else
            Return Nothing
        End If
    End Function
#Region "Elaborazione"


    ''' <summary>
    ''' Builds the index list once and caches it in fElencoIndici, adding an index on Id_Condominio
    ''' to those of the base class.
    ''' </summary>
    Public Overrides Function GetElencoIndici() As CPerListaIndici
        If Not FunzioniGlobali.Assigned(fElencoIndici) Then
            MyBase.GetElencoIndici()

            fElencoIndici.Aggiungi(FunzioniEStampeBralaTix.MainDB.IstanziaIndice(getCampo("Id_Condominio"), OpzioneIndice.None))
        End If

        Return fElencoIndici
    End Function


#End Region


#Region "Subcollection"

    ''' <summary>
    ''' Passes the backing field to ElencoDettagli.Carica on each call and returns the field
    ''' afterwards; GruppiRate below follows the same pattern.
    ''' </summary>
    Public Function Consiglieri() As CPerDetails
        ElencoDettagli.Carica(fCollConsiglieri, GetType(CConsigliereEsercizio), True)
        Return fCollConsiglieri
    End Function


    Public Function GruppiRate() As CPerDetails
        ElencoDettagli.Carica(fCollGruppiRate, GetType(CGruppoRate), True)
        Return fCollGruppiRate
    End Function

#End Region

End Class
