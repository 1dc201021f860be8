''' <summary>
''' Builds and validates one CU model for a single condominium on top of CFiscali_Modello.
''' InizializzaModello must run first. It stores the withholding details, creates a fresh record B,
''' derives the D records (one per percipient key), adds a sending typology per anagrafica and
''' causale, and may load the paid withholdings. ElaboraDati then rebuilds the D records and checks
''' every detail. It accumulates scaled amounts into each D's record H, drops D records with invalid
''' totals, assigns the codes for amounts not subject to withholding and can cross-check payments
''' through CFiscali_Cassetto. CreaTesto writes record B, then each D followed by its H records,
''' into one text; findings go to Log and RisultatoVerificaDati.
''' </summary>
Public Class CFiscali_Modello_CU
    Inherits CFiscali_Modello

    Public Sub New()
        MyBase.New()

        ' Registers the link field that LinkRecordB reads and writes. The model reaches its record
        ' B through this id, and every other member reaches the D records through record B, so
        ' nothing here works until InizializzaRecordB has set it.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_RecordB", PerFieldType.ftInteger, GetType(CFiscali_Modello_CU_B), "")
        ' Link field behind LinkRitenutePagate. Only InizializzaModello fills it, and only when
        ' AbilitaCassettoFiscale is on. ElaboraDati reads it back under the same setting.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Ritenute_Pagate", PerFieldType.ftInteger, GetType(CRitenutePagate), "")

    End Sub

    Public Overrides Function IsEmpty() As Object
        ' The model counts as empty when record B holds no D records. After ElaboraDati this also
        ' covers the case where every D was removed for invalid totals. LinkRecordB must already
        ' be set, or this line fails.
        Return LinkRecordB.RecordD.Count = 0
    End Function

    ''' <summary>
    ''' Collects each anagrafica referenced by TipologieInvii exactly once, deduplicated by id.
    ''' Example: three typologies for one supplier under two causali give a result holding that
    ''' supplier a single time, because the second and third lookups find it already present.
    ''' </summary>
    Public Overrides Function GetContribuentiDaDatiDaElaborare() As CPerCollection
        Dim ris As New CPerCollection(GetType(CAnagrafica))
        For Each Tipo As CFiscali_TipologiaInvio_CU In TipologieInvii
            If ris.TrovaIlPrimoDalValoreDelCampo("id", Tipo.LinkAnagrafica.id) Is Nothing Then
                ris.AggiungiNuovo(Tipo.LinkAnagrafica)
            End If
        Next
        Return ris
    End Function

    Public Overrides Function GetServizio() As CGestoreServizi_Fiscale_Condominio
        Dim ris As CGestoreServizi_Secondario_Condominiale

        ' Two-step lookup: first the principal condominium service keyed "CU" from the main
        ' service manager, then this condominium's secondary service inside it. The result is
        ' returned typed as the fiscal base class.
        With MainGestoreServizi.GetServizioPrincipale_Condominiale("CU", True, False)
            ris = .GetServizioCondominio(LinkCondominio, True, False)
        End With
        Return ris
    End Function

    Public Overrides Function ProponiDataScadenzaModello() As Date
        '-----------------------------------------------------
        'restituisce la data di scadenza del modello CU
        '-----------------------------------------------------
        Dim Ris As Date

        ' Tax year 2014 has a fixed date. Later years up to 2019 use 7 March of the following year
        ' and years from 2020 use 16 March, each passed through DATA_TrovaNonFestiva. For
        ' AnnoFiscale 2021 the string built is "16/03/2022"; the parentheses make the year add
        ' before it is concatenated.
        If AnnoFiscale = 2014 Then
            Ris = CDate("09/03/2015")
        Else
            If AnnoFiscale <= 2019 Then
                'tutta la roba fino al 2019 deve essere inviata entro il 7/3 dell'anno successivo
                Ris = DATA_TrovaNonFestiva(CDate("07/03/" & (AnnoFiscale + 1)), True)
            Else
                Ris = DATA_TrovaNonFestiva(CDate("16/03/" & (AnnoFiscale + 1)), True)
            End If
        End If
        Return Ris
    End Function

    Public Overrides Function GetFirmatario() As CAmministratore
        ' The signer comes from the condominium record rather than from any field of this model,
        ' so it changes whenever LinkCondominio's LinkRappresentanteFiscale770 changes.
        Return LinkCondominio.LinkRappresentanteFiscale770
    End Function

    Public Property LinkRitenutePagate As CRitenutePagate
        Get
            ' Neither property stores anything itself. Each reads or writes LinkedElement of the
            ' CPerLinkField registered in the constructor, so the field names used here must match
            ' the names used in New exactly, or the DirectCast fails.
            Return DirectCast(getCampo("Id_Ritenute_Pagate"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRitenutePagate)
            DirectCast(getCampo("Id_Ritenute_Pagate"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkRecordB As CFiscali_Modello_CU_B
        Get
            Return DirectCast(getCampo("Id_RecordB"), CPerLinkField).LinkedElement
        End Get
        Set(value As CFiscali_Modello_CU_B)
            DirectCast(getCampo("Id_RecordB"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Maps a regime fiscale catalogue entry to the text ElaboraDati stores in CodiceNonSoggettoRA.
    ''' A missing or unset catalogue leaves Valore as "" and falls into Case Else. ElaboraDati
    ''' passes the RF19 entry looked up at its start, which may itself be Nothing.
    ''' </summary>
    Public Function GetCodiceRedditiNonSoggettiRA(ByRef pRegimeFiscale As CCatalogo) As String
        '----------------------------------------------------------------
        'restituisce il codice relativo al record H, campo "codice somme che non costituiscono reddito"
        '----------------------------------------------------------------
        Dim Valore As String = ""

        If AssignedAndSet(pRegimeFiscale) Then
            Valore = pRegimeFiscale.Valore
        End If

        Select Case Valore
            Case "RF02" 'contribuente minimo fino al 2014
                ' Stop breaks into the debugger only when MainController.IsDebugging is true. In a
                ' normal run the case simply returns.
                If MainController.IsDebugging Then
                    Stop
                End If
                Return ""

            Case "RF19" 'contribuente esente fino al 2014
                If MainController.IsDebugging Then
                    Stop
                End If
                Return ""

            Case Else 'non impostato
                Return ""

        End Select
    End Function

    Public Function GetCodiceSommeCheNoncostituisconoReddito() As String
        ' Fixed code used by ElaboraDati for two things: to test whether a record H already
        ' carries it, and to label the extra record H that receives sums not constituting income.
        Return "22"
    End Function

    Public Overrides Function GetCodiceTipoInvio(ByRef pTipoInvio As CCatalogo) As String

        ' Turns the sending typology value into the one-character flag written to the file: 0
        ' gives a space, 1 gives "S", 2 gives "A". Any other value also gives a space, after a
        ' debugger stop when debugging. pTipoInvio must not be Nothing, because Valore is read
        ' directly.
        Select Case pTipoInvio.Valore
            Case 0
                Return " "

            Case 1
                Return "S"

            Case 2
                Return "A"

            Case Else
                If MainController.IsDebugging Then
                    Stop
                End If
                Return " "

        End Select
    End Function

    ''' <summary>
    ''' A match needs both the anagrafica id and the causale of the D's record H, so one supplier
    ''' with two causali has two typologies. The first match in TipologieInvii order wins. With the
    ''' default argument, a miss returns Nothing.
    ''' </summary>
    Public Function TrovaTipologiaInvio(ByRef pContribuente As CFiscali_Modello_CU_D, Optional pRestituisciNothingSeNonTrovato As Boolean = True) As CFiscali_TipologiaInvio_CU
        '-------------------------------------------------------
        'cerca la tipologia di invio riferita al contribuente e alla causale specificati
        'se non viene trovata:
        '      se pRestituisciNothingSeNonTrovato restituisce nothing
        '      altrimenti restituisce una tipologiaInvio vuota
        '-------------------------------------------------------
        Dim ris1 As CFiscali_TipologiaInvio_CU
        Dim IdAnagrafica As Integer

        ' The id is read once, before the loop. pContribuente must have both LinkAnagrafica and
        ' LinkRecordH set, since both are dereferenced.
        IdAnagrafica = pContribuente.LinkAnagrafica.id

        For Each ris1 In TipologieInvii()
            If ris1.LinkAnagrafica.id = IdAnagrafica AndAlso ris1.Causale = pContribuente.LinkRecordH.Causale Then
                Return ris1
            End If
        Next
        If pRestituisciNothingSeNonTrovato Then
            Return Nothing
        Else
            ' The fallback typology is created but never added to TipologieInvii. The caller gets
            ' a detached object with default fields, and a later lookup will still not find it.
            Return New CFiscali_TipologiaInvio_CU
        End If

    End Function

    Public Overrides Sub InizializzaTipologieInvii(ByRef pInvioStandard As CCatalogo)
        '-------------------------------------------------------
        'Deve aggiungere una tipologia di invio per ogni record D
        '-------------------------------------------------------
        Dim Tipo As CFiscali_TipologiaInvio_CU
        Dim RecordD As CFiscali_Modello_CU_D

        ' Only missing typologies are created, so a second call keeps the existing ones as they
        ' are. Two D records that share anagrafica and causale end up with a single typology,
        ' because the second lookup finds the one added for the first.
        For Each RecordD In LinkRecordB.RecordD
            ' Relies on the default pRestituisciNothingSeNonTrovato = True, so Nothing is what
            ' signals that a typology is missing.
            Tipo = TrovaTipologiaInvio(RecordD)
            If Tipo Is Nothing Then
                Tipo = New CFiscali_TipologiaInvio_CU
                Tipo.LinkAnagrafica = RecordD.LinkAnagrafica
                ' Each new typology gets the sending type passed to InizializzaModello. CreaTesto
                ' and ElaboraDati later read LinkTipo.Valore to decide whether H records are
                ' checked, accumulated and written.
                Tipo.LinkTipo = pInvioStandard
                Tipo.Causale = RecordD.LinkRecordH.Causale

                TipologieInvii.AggiungiNuovo(Tipo)
            End If
        Next
    End Sub

    Public Overrides Sub InizializzaModello(ByRef pDatiDaElaborare As CPerCollection, ByRef pInvioStandard As CCatalogo)
        Dim Condomini As CPerCollection

        ' The order of these steps matters. DatiDaElaborare must be set before
        ' InizializzaContribuenti reads it, record B must exist before D records are added to it,
        ' and the typologies can only be derived once the D records exist.
        DatiDaElaborare = pDatiDaElaborare

        InizializzaRecordB()
        InizializzaContribuenti()
        InizializzaTipologieInvii(pInvioStandard)

        ' LinkRitenutePagate is loaded only here. The payment check at the end of ElaboraDati
        ' therefore depends on this method having run while the same setting was on.
        If MainFiscali_ImpostazioniGlobali.AbilitaCassettoFiscale Then
            ' GetRitenutePagate takes a collection of condomini, so the single condominium is
            ' wrapped in a one-item collection typed CCondominio.
            Condomini = New CPerCollection(GetType(CCondominio))
            Condomini.AggiungiNuovo(LinkCondominio)
            LinkRitenutePagate = MainGestoreFiscali.GetRitenutePagate(AnnoFiscale, Condomini)
        End If

    End Sub

    Public Sub InizializzaRecordB()

        ' Replaces any previous record B, dropping its D records with it. The back link lets
        ' ElaboraDati reach RisultatoVerificaDati and AnnoFiscale through LinkRecordB.LinkModello.
        LinkRecordB = New CFiscali_Modello_CU_B
        LinkRecordB.LinkModello = Me

    End Sub

    Public Overrides Sub InizializzaContribuenti()
        '-------------------------------------------
        'precondizione: deve essere stato inizializzato il DatiDaElaborare
        '-------------------------------------------
        Dim DatoDaElaborare As CRitenuteOperate_Dettaglio
        Dim RecordD As CFiscali_Modello_CU_D
        Dim Causale As String

        ' Starting from an empty list makes the method repeatable. ElaboraDati calls it again, so
        ' amounts are accumulated into newly created D records rather than on top of a previous
        ' run's totals.
        LinkRecordB.RecordD.Clear()

        For Each DatoDaElaborare In DatiDaElaborare
            ' The causale depends on the invoice's anagrafica, causale type, minimi flag and the
            ' global settings, so invoices from one supplier can land in different D records. The
            ' lookup key is the CF/VAT code, the causale and the anagrafica id; the id is passed
            ' only when CU_AccorpaModelliPerPercipiente is off, and 0 is passed otherwise.
            ' ElaboraDati builds the same key, which is how each detail finds its D. Example: two
            ' invoices with one causale share a D, while a third with another causale gets its
            ' own.
            Causale = FISCALI_GetCausalePercipiente(DatoDaElaborare.LinkFattura.LinkAnagrafica, DatoDaElaborare.LinkFattura.LinkTipoCausale, DatoDaElaborare.LinkFattura.RegimeMinimi, MainFiscali_ImpostazioniGlobali)

            'non c'è ancora nessun record "D" che corrisponda al contribuente
            If LinkRecordB.GetRecordD(DatoDaElaborare.LinkFattura.LinkAnagrafica.GetCF_IVA_PerFiscali, Causale, IIf(Not MainFiscali_ImpostazioniGlobali.CU_AccorpaModelliPerPercipiente, DatoDaElaborare.LinkFattura.LinkAnagrafica.id, 0)) Is Nothing Then
                'creo un nuovo contribuente e lo aggiungo alla collezione
                RecordD = LinkRecordB.RecordD.AggiungiNuovo() 'alloca spazio
                ' The new D is initialised from the first detail that produced its key. Later
                ' details with the same key only add amounts; they never change its anagrafica,
                ' causale or regime fiscale.
                RecordD.InizializzaDati(DatoDaElaborare.LinkFattura.LinkAnagrafica, Causale, DatoDaElaborare.LinkFattura.LinkRegimeFiscale)
            End If
        Next

    End Sub

    Public Overrides Function CreaTesto(ByRef pGruppoLog As String) As String
        Dim ris As String
        Dim Testo As String = ""
        Dim Contatore As Integer = 0
        Dim Riga As String
        Dim Messaggio As CMessaggio
        Dim RecordD As CFiscali_Modello_CU_D
        Dim RecordH As CFiscali_Modello_CU_H
        Dim I As Integer

        '--------------------------------------------------------------
        'metto in "Testo" il record B
        '--------------------------------------------------------------
        Testo = LinkRecordB.CreaTesto(pGruppoLog)
        ' An empty record B text skips all D and H records and makes the method return "".
        If Testo <> "" Then
            For Each RecordD In LinkRecordB.RecordD
                Contatore += 1

                Riga = RecordD.CreaTesto(Contatore, pGruppoLog)


                If Riga = "" Then
                    ' The message names the condominium and the supplier, and the anagrafica is
                    ' attached as Oggetto. Setting RisultatoVerificaDati to Errore before
                    ' returning marks the model as failed, not just the text as empty.
                    Messaggio = New CMessaggio(My.Resources.Lvw_Errore16, LinkCondominio.Nome & " - " & RecordD.LinkAnagrafica.RagioneSociale & ": Errore creazione record D", pGruppoLog)
                    Messaggio.Oggetto = RecordD.LinkAnagrafica
                    LOG_AggiungiMessaggio(Log, Messaggio)
                    FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
                    Return ""
                Else
                    Testo = Txt_ConcatenaStringa(Testo, Riga)

                    I = 0

                    'i record H si creano solo se la tipologia di invio è diversa da 2
                    If RecordD.GetTipologiaInvio(True).LinkTipo.Valore <> 2 Then
                        '********************************

                        For Each RecordH In RecordD.GetListaRecordH
                            I += 1

                            ' Each H line receives both the D counter and its own progressive,
                            ' which ties every H line to the D line written just before it.
                            Riga = RecordH.CreaTesto(Contatore, I, pGruppoLog)

                            If Riga = "" Then
                                Messaggio = New CMessaggio(My.Resources.Lvw_Errore16, LinkCondominio.Nome & " - " & RecordD.LinkAnagrafica.RagioneSociale & ": Errore creazione record H (causale" & RecordH.Causale & ", progressivo " & I & ")", pGruppoLog)
                                LOG_AggiungiMessaggio(Log, Messaggio)
                                FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
                                Return ""
                            Else
                                Testo = Txt_ConcatenaStringa(Testo, Riga)
                            End If
                        Next
                    End If

                End If
            Next

        End If

        ris = Testo

        Return ris
    End Function

    ''' <summary>
    ''' Runs after InizializzaModello. The phases are: a condominium warning, supplier checks,
    ''' rebuilding the D records, per-detail checks with accumulation into record H, per-D checks
    ''' with removal, code assignment and the record H split, negative and duplicate checks, and
    ''' finally the optional payment cross-check. No step returns early; every problem is logged and
    ''' the run continues.
    ''' </summary>
    Public Overrides Sub ElaboraDati(Optional pValidaCondominio As Boolean = True)
        Dim ValoreMenoUno As Integer
        Dim GruppoLogCondominio As String
        Dim ElementoDaElaborare As CRitenuteOperate_Dettaglio
        Dim Messaggio As CMessaggio
        Dim Testo As String = ""
        Dim RecordD As CFiscali_Modello_CU_D
        Dim Percentuale As Decimal
        Dim Imponibile As Decimal
        Dim x As Decimal
        Dim NonSoggettoRA_MaSoggettoIVA As Decimal
        Dim AccorpaModelliPerPercipiente As Boolean
        Dim RecordH As CFiscali_TipologiaInvio_CU
        Dim DataInizioAnnoFiscale As Date
        Dim DataFineAnnoFiscale As Date
        Dim RecordD_DaEliminare As New List(Of CFiscali_Modello_CU_D)
        Dim Problema As String = ""
        Dim F24 As CFiscali_Modello_770
        Dim DistintaF24 As CPerCollection
        Dim RegimeFiscaleRF19 As CCatalogo

        ValoreMenoUno = LinkCondominio.id

        GruppoLogCondominio = GetGruppoLogCondominio()

        ' May be Nothing if the global RegimeFiscale collection has no entry with Valore "RF19".
        ' GetCodiceRedditiNonSoggettiRA guards against that with AssignedAndSet.
        RegimeFiscaleRF19 = MainDB.TrovaCollezioneGlobale("RegimeFiscale").TrovaIlPrimoDalValoreDelCampo("Valore", "RF19")

        '------------------------------------------------------------
        If DatiDaElaborare.Count > 0 Then
            If LinkCondominio.Abilita770 = False Then
                Messaggio = New CMessaggio(My.Resources.Lvw_Warning16, "*** E' attiva l'opzione per NON includerlo nel modello C.U. / 770 ***", GruppoLogCondominio)
                Messaggio.Oggetto = LinkCondominio
                LOG_AggiungiMessaggio(Log, Messaggio)
                FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Warning)
            End If
        End If
        '------------------------------------------------------------

        MyBase.ElaboraDati(pValidaCondominio)

        ' Rebuilds the D records from DatiDaElaborare after the base processing. This discards any
        ' totals from an earlier call, so running ElaboraDati twice does not double the amounts.
        InizializzaContribuenti()

        Dim Causale As String

        '----------------------------------------------------
        'controllo gli anagrafici
        Dim Risultato As eFiscali_RisultatoVerificaDati

        'per poter aggregare le anagrafiche
        Dim Dat_AnagraficheDaElaborare As CPerCollection

        ' Suppliers are deduplicated by id, so each anagrafica is validated and reported once
        ' however many invoices it has. Example: five invoices from two suppliers give two checks.
        Dat_AnagraficheDaElaborare = New CPerCollection(GetType(CAnagrafica))
        For Each ElementoDaElaborare In DatiDaElaborare
            If Dat_AnagraficheDaElaborare.TrovaIlPrimoDalValoreDelCampo("id", ElementoDaElaborare.LinkFattura.LinkAnagrafica.id) Is Nothing Then
                Dat_AnagraficheDaElaborare.AggiungiNuovo(ElementoDaElaborare.LinkFattura.LinkAnagrafica)
            End If
        Next
        For Each Fornitore As CAnagrafica In Dat_AnagraficheDaElaborare

            ' Reset before each call so every supplier's message starts from empty text.
            Problema = ""
            Risultato = Fornitore.IsAnagraficaFiscaleCorretta(Problema)
            FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, Risultato)
            If Risultato <> eFiscali_RisultatoVerificaDati.Ok Then
                Problema = Fornitore.RagioneSociale & vbCrLf & Problema
                ' The icon follows the result level, so warnings and errors from the supplier
                ' check look different in the log.
                Messaggio = New CMessaggio(FISCALI_GetIconaDaRisultatoVerifica(Risultato), Problema, LinkRecordB.LinkModello.GetGruppoLogCondominio)
                Messaggio.Oggetto = Fornitore
                LOG_AggiungiMessaggio(Log, Messaggio)
            End If

        Next

        '----------------------------------------------------------------------------
        'verifico se devo accorpare le posizioni dello stesso percipiente
        '----------------------------------------------------------------------------
        AccorpaModelliPerPercipiente = MainFiscali_ImpostazioniGlobali.CU_AccorpaModelliPerPercipiente
        DataInizioAnnoFiscale = "01/01/" & AnnoFiscale
        DataFineAnnoFiscale = "31/12/" & AnnoFiscale

        ' Main pass. Each withholding detail is matched to its D. Unless that D's typology value
        ' is 2, the detail is checked and its amounts, scaled by the share paid in the year, are
        ' added to the D's record H.
        For Each ElementoDaElaborare In DatiDaElaborare

            Causale = FISCALI_GetCausalePercipiente(ElementoDaElaborare.LinkFattura.LinkAnagrafica, ElementoDaElaborare.LinkFattura.LinkTipoCausale, ElementoDaElaborare.LinkFattura.RegimeMinimi, MainFiscali_ImpostazioniGlobali)

            ' Same key as InizializzaContribuenti, including the id-or-0 choice. The D should
            ' always be found; a miss is reported as an error and the detail contributes nothing.
            RecordD = LinkRecordB.GetRecordD(ElementoDaElaborare.LinkFattura.LinkAnagrafica.GetCF_IVA_PerFiscali, Causale, IIf(Not AccorpaModelliPerPercipiente, ElementoDaElaborare.LinkFattura.LinkAnagrafica.id, 0))

            If Not Assigned(RecordD) Then
                If MainController.IsDebugging Then
                    Stop
                End If
                Testo = ElementoDaElaborare.LinkFattura.LinkAnagrafica.RagioneSociale & vbCrLf
                Testo = Testo & " - " & ElementoDaElaborare.LinkFattura.CreaDescrizioneBreve(False) & ": impossibile assegnare questo documento al contribuente"
                'è sicuramente un errore
                Messaggio = New CMessaggio(My.Resources.Lvw_Errore16, Testo, GruppoLogCondominio)
                Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                LOG_AggiungiMessaggio(Log, Messaggio)
                FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
            Else
                '------------------------------------------------------
                'RECORD H
                '------------------------------------------------------
                RecordH = RecordD.GetTipologiaInvio(True)
                If MainController.IsDebugging AndAlso RecordH Is Nothing Then
                    Stop
                End If

                ' For typology value 2 the detail is neither checked nor accumulated, which
                ' matches CreaTesto writing no H records for it.
                If RecordH.LinkTipo.Valore <> 2 Then

                    '---------------------------------------------
                    'verifiche iniziali sulla fattura
                    '---------------------------------------------
                    ValoreMenoUno = 1
                    If FATTURA_IsNotaCredito(ElementoDaElaborare.LinkFattura.LinkTipoFattura) Then
                        ValoreMenoUno = -1
                    End If

                    ' Occasional services skip the comparison between the invoice's regime fiscale
                    ' and the one now on the supplier's record. For other documents a mismatch is
                    ' only a warning.
                    If Not ElementoDaElaborare.LinkFattura.IsPrestazioneOccasionale Then
                        If Not CPERELEMENT_RappresentaStessoElemento(ElementoDaElaborare.LinkFattura.LinkRegimeFiscale, ElementoDaElaborare.LinkFattura.LinkAnagrafica.LinkRegimeFiscale) Then
                            Testo = ElementoDaElaborare.LinkFattura.LinkAnagrafica.RagioneSociale & vbCrLf
                            Testo = Testo & ElementoDaElaborare.LinkFattura.CreaDescrizioneBreve(False) & " emessa in regime fiscale diverso da quello attualmente presente nella scheda del fornitore"
                            Messaggio = New CMessaggio(My.Resources.Lvw_Warning16, Testo, GruppoLogCondominio)
                            Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                            LOG_AggiungiMessaggio(Log, Messaggio, 999)
                            FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Warning)
                        End If
                    End If

                    ' This check and the next flag the invoice's RegimeMinimi flag disagreeing
                    ' with its own regime fiscale, in either direction, as probable errors.
                    If ElementoDaElaborare.LinkFattura.RegimeMinimi And Not FISCALI_IsRegimeMinimi(ElementoDaElaborare.LinkFattura.LinkRegimeFiscale) Then
                        Testo = ElementoDaElaborare.LinkFattura.LinkAnagrafica.RagioneSociale & vbCrLf
                        Testo = Testo & ElementoDaElaborare.LinkFattura.CreaDescrizioneBreve(False) & " incongruenza con il regime fiscale indicato nel documento"
                        Messaggio = New CMessaggio(My.Resources.Lvw_WarningRed16, Testo, GruppoLogCondominio)
                        Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                        LOG_AggiungiMessaggio(Log, Messaggio, 999)
                        FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.ProbabileErrore)
                    End If

                    If Not ElementoDaElaborare.LinkFattura.RegimeMinimi And FISCALI_IsRegimeMinimi(ElementoDaElaborare.LinkFattura.LinkRegimeFiscale) Then
                        Testo = ElementoDaElaborare.LinkFattura.LinkAnagrafica.RagioneSociale & vbCrLf
                        Testo = Testo & ElementoDaElaborare.LinkFattura.CreaDescrizioneBreve(False) & " incongruenza con il regime fiscale indicato nel documento"
                        Messaggio = New CMessaggio(My.Resources.Lvw_WarningRed16, Testo, GruppoLogCondominio)
                        Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                        LOG_AggiungiMessaggio(Log, Messaggio, 999)
                        FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.ProbabileErrore)
                    End If

                    ' A zero net is an error here. Further down it also makes Percentuale fall
                    ' back to 1 instead of dividing by zero.
                    If ElementoDaElaborare.NettoFattura = 0 Then
                        Testo = ElementoDaElaborare.LinkFattura.LinkAnagrafica.RagioneSociale & vbCrLf
                        Testo = Testo & " - " & ElementoDaElaborare.LinkFattura.CreaDescrizioneBreve(False) & ": importo netto uguale a 0"
                        'è sicuramente un errore
                        Messaggio = New CMessaggio(My.Resources.Lvw_Errore16, Testo, GruppoLogCondominio)
                        Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                        LOG_AggiungiMessaggio(Log, Messaggio)
                        FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
                    End If


                    '---------------------------
                    '"Ritenuta Acconto" maggiore dell'"Imponibile"
                    '---------------------------
                    If ElementoDaElaborare.RitenutaAccontoFattura * ValoreMenoUno > ElementoDaElaborare.ImponibileFattura * ValoreMenoUno Then
                        Testo = ElementoDaElaborare.LinkFattura.LinkAnagrafica.RagioneSociale & vbCrLf
                        Testo = Testo & " - " & ElementoDaElaborare.LinkFattura.CreaDescrizioneBreve(False) & ": importo ritenuta acconto maggiore dell'imponibile"
                        Messaggio = New CMessaggio(My.Resources.Lvw_WarningRed16, Testo, GruppoLogCondominio)
                        Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                        LOG_AggiungiMessaggio(Log, Messaggio)
                        FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.ProbabileErrore)
                    End If
                    '--------------------------------

                    If ElementoDaElaborare.NonSoggettoRA_MaSoggettoIVA_Fattura * ValoreMenoUno > ElementoDaElaborare.ImponibileFattura * ValoreMenoUno Then
                        Testo = ElementoDaElaborare.LinkFattura.LinkAnagrafica.RagioneSociale & vbCrLf
                        Testo = Testo & " - " & ElementoDaElaborare.LinkFattura.CreaDescrizioneBreve(False) & ": importo imponibile non soggetto a R.A. maggiore dell'importo imponibile del documento"
                        'è sicuramente un errore bloccante
                        Messaggio = New CMessaggio(My.Resources.Lvw_Errore16, Testo, GruppoLogCondominio)
                        Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                        LOG_AggiungiMessaggio(Log, Messaggio)
                        FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
                    End If
                    '--------------------------------

                    '--------------------------------
                    'l'imponibile al netto dell'importo NON soggetto a R.A. è minore della R.A. indicata
                    '--------------------------------
                    If ElementoDaElaborare.ImponibileFattura * ValoreMenoUno - ElementoDaElaborare.NonSoggettoRA_MaSoggettoIVA_Fattura * ValoreMenoUno < ElementoDaElaborare.RitenutaAccontoFattura * ValoreMenoUno Then

                        Testo = ElementoDaElaborare.LinkFattura.LinkAnagrafica.RagioneSociale & vbCrLf
                        Testo = Testo & " - " & ElementoDaElaborare.LinkFattura.CreaDescrizioneBreve(False) & ": tutto l'imponibile è stato indicato come ""non soggetto a R.A."" ma nel documento è indicata una ritenuta diversa da 0"

                        Messaggio = New CMessaggio(My.Resources.Lvw_Errore16, Testo, GruppoLogCondominio)
                        Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                        LOG_AggiungiMessaggio(Log, Messaggio)
                        FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
                    End If

                    ' The block runs when the detail type is eMinimo or the invoice's regime
                    ' counts as minimi. For those documents, VAT, withholding, exempt amounts
                    ' (only when SegnalaFattureMinimiConImportiEsenti is on) and any part not
                    ' subject to withholding are each reported.
                    If ElementoDaElaborare.Tipo <> eTipoDettaglioRitenutaOperata.eMinimo AndAlso Not FISCALI_IsRegimeMinimi(ElementoDaElaborare.LinkFattura.LinkRegimeFiscale) Then
                        'non fare nulla
                    Else
                        If ElementoDaElaborare.IvaFattura = 0 Then

                        Else
                            Testo = ElementoDaElaborare.RiferimentoFattura & vbCrLf
                            Testo = Testo & " - presenza di IVA in un documento indicato come ""Soggetto al regime dei minimi o regime agevolato o estero"""
                            Messaggio = New CMessaggio(My.Resources.Lvw_WarningRed16, Testo, GruppoLogCondominio)
                            Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                            LOG_AggiungiMessaggio(Log, Messaggio)
                            FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.ProbabileErrore)
                        End If

                        'Se è indicato come minimo non dovrebbe esserci una Ritenuta in fattura
                        If ElementoDaElaborare.RitenutaAccontoFattura = 0 Then

                        Else
                            Testo = ElementoDaElaborare.RiferimentoFattura & vbCrLf
                            Testo = Testo & " - presenza della ritentuta d'acconto in un documento indicato come ""Soggetto al regime dei minimi o regime agevolato o estero"""
                            Messaggio = New CMessaggio(My.Resources.Lvw_WarningRed16, Testo, GruppoLogCondominio)
                            Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                            LOG_AggiungiMessaggio(Log, Messaggio)
                            FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.ProbabileErrore)
                        End If

                        'Se c'è qualcosa nell'importo non imponibile allora lo segnalo
                        If MainFiscali_ImpostazioniGlobali.SegnalaFattureMinimiConImportiEsenti AndAlso ElementoDaElaborare.NonImponibileFattura <> 0 Then
                            Testo = ElementoDaElaborare.RiferimentoFattura & vbCrLf
                            Testo = Testo & " - presenza di importi esenti (non costituiscono reddito) in un documento indicato come ""Soggetto al regime dei minimi o regime agevolato o estero"""
                            Messaggio = New CMessaggio(My.Resources.Lvw_Warning16, Testo, GruppoLogCondominio)
                            Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                            LOG_AggiungiMessaggio(Log, Messaggio)
                            FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Warning)
                        End If

                        If ElementoDaElaborare.NonSoggettoRA_MaSoggettoIVA_Fattura <> 0 Then
                            Testo = ElementoDaElaborare.RiferimentoFattura & vbCrLf
                            Testo = Testo & " - parte dell'importo imponibile è indicato come NON soggetto a ritenuta d'acconto"
                            Messaggio = New CMessaggio(My.Resources.Lvw_Warning16, Testo, GruppoLogCondominio)
                            Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                            LOG_AggiungiMessaggio(Log, Messaggio)
                            FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.ProbabileErrore)
                        End If

                    End If

                    ' For causale type "OCC", VAT other than zero and a withholding percentage
                    ' other than 20 each produce a warning.
                    If AssignedAndSet(ElementoDaElaborare.LinkFattura.LinkTipoCausale) AndAlso ElementoDaElaborare.LinkFattura.LinkTipoCausale.Valore = "OCC" Then

                        If ElementoDaElaborare.IvaFattura <> 0 Then
                            Testo = ElementoDaElaborare.RiferimentoFattura & vbCrLf
                            Testo = Testo & " - presenza di IVA in un documento indicato come ""Prestazione occasionale"""
                            Messaggio = New CMessaggio(My.Resources.Lvw_Warning16, Testo, GruppoLogCondominio)
                            Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                            LOG_AggiungiMessaggio(Log, Messaggio)
                            FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Warning)
                        End If

                        If ElementoDaElaborare.LinkFattura.PercentualeRitenutaAcconto <> 20 Then
                            Testo = ElementoDaElaborare.RiferimentoFattura & vbCrLf
                            Testo = Testo & " - in una prestazione occasionale la R.A. deve essere al 20%"
                            Messaggio = New CMessaggio(My.Resources.Lvw_Warning16, Testo, GruppoLogCondominio)
                            Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                            LOG_AggiungiMessaggio(Log, Messaggio)
                            FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Warning)
                        End If

                    End If

                    ' With a causale set, "OCC" documents also need the supplier's withholding
                    ' code to be "1040" when that code is set, and they always log the filing date
                    ' from ProponiDataScadenzaModello. Without a causale, only documents with
                    ' withholding and no VAT are errors; documents with VAT pass.
                    If AssignedAndSet(ElementoDaElaborare.LinkFattura.LinkTipoCausale) Then

                        If ElementoDaElaborare.LinkFattura.LinkTipoCausale.Valore = "OCC" Then
                            If AssignedAndSet(ElementoDaElaborare.LinkFattura.LinkAnagrafica.LinkCodiceRitenutaAcconto) Then
                                If ElementoDaElaborare.LinkFattura.LinkAnagrafica.LinkCodiceRitenutaAcconto.Valore <> "1040" Then
                                    Testo = ElementoDaElaborare.RiferimentoFattura & vbCrLf
                                    Testo = Testo & " - in una prestazione occasionale il codice tributo del pagamento deve essere ""1040"""
                                    Messaggio = New CMessaggio(My.Resources.Lvw_WarningRed16, Testo, GruppoLogCondominio)
                                    Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                                    LOG_AggiungiMessaggio(Log, Messaggio)
                                    FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.ProbabileErrore)
                                End If
                            End If

                            Testo = ElementoDaElaborare.RiferimentoFattura & vbCrLf
                            Testo = Testo & " **** presenza di ""prestazione occasionale"": inviare C.U. entro il " & FormattaData(ProponiDataScadenzaModello, eTipoFormatoData.eTFD_Italiano)
                            Messaggio = New CMessaggio(My.Resources.Lvw_Warning16, Testo, GruppoLogCondominio)
                            Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                            LOG_AggiungiMessaggio(Log, Messaggio)

                        End If
                    Else
                        'In questo modo accrocca solo i documenti senza causale che non comprendono IVA
                        If ElementoDaElaborare.LinkFattura.RitenutaAcconto <> 0 AndAlso ElementoDaElaborare.LinkFattura.IVA = 0 Then

                            Testo = ElementoDaElaborare.RiferimentoFattura & vbCrLf
                            Testo = Testo & " - documento senza IVA ma con R.A.: necessario indicare la ""causale"""
                            'è sicuramente un errore
                            Messaggio = New CMessaggio(My.Resources.Lvw_Errore16, Testo, GruppoLogCondominio)
                            Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                            LOG_AggiungiMessaggio(Log, Messaggio)
                            FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)

                        End If
                    End If

                    ' Percentuale is the share of the invoice net paid in this tax year, and every
                    ' amount added to record H is scaled by it. Example: net 800 and
                    ' CompensoPagato 400 give 0.5, so Imponibile 1000 contributes 500. A zero net
                    ' gives 1, and a value above 1 is reported just below.
                    If ElementoDaElaborare.NettoFattura = 0 Then
                        Percentuale = 1
                    Else
                        Percentuale = ElementoDaElaborare.CompensoPagato / ElementoDaElaborare.NettoFattura
                    End If

                    If Percentuale > 1 Then
                        Testo = ElementoDaElaborare.RiferimentoFattura & vbCrLf
                        Testo = Testo & " - l'importo pagato al fornitore è superiore al netto in fattura" & vbCrLf
                        Testo = Testo & " - indicare come ""movimento senza valenza fiscale"" eventuali pagamenti in eccesso"
                        Messaggio = New CMessaggio(My.Resources.Lvw_WarningRed16, Testo, GruppoLogCondominio)
                        Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                        LOG_AggiungiMessaggio(Log, Messaggio)
                        FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.ProbabileErrore)
                    End If

                    '------------------------------------------------------------
                    'ATTENZIONE NC è ok che sia positivo
                    If Not FATTURA_IsNotaCredito(ElementoDaElaborare.LinkFattura.LinkTipoFattura) Then
                        If ElementoDaElaborare.NonImponibileFattura > ElementoDaElaborare.ImponibileFattura Then
                            Testo = ElementoDaElaborare.RiferimentoFattura & vbCrLf
                            Testo = Testo & " - l'importo ""non imponibile"" o ""esente"" è superiore all'importo che genera reddito, verificare i dati in fattura"
                            Messaggio = New CMessaggio(My.Resources.Lvw_Warning16, Testo, GruppoLogCondominio)
                            Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                            LOG_AggiungiMessaggio(Log, Messaggio, 999)
                            FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Warning)
                        End If
                        If ElementoDaElaborare.RitenutaOperata < 0 Then
                            Testo = ElementoDaElaborare.RiferimentoFattura & vbCrLf
                            Testo = Testo & " - in un documento di tipo """ & ElementoDaElaborare.LinkFattura.LinkTipoFattura.Descrizione & """ la ritenuta operata deve essere positiva" & vbCrLf
                            Testo = Testo & " - indicare come ""movimento senza valenza fiscale"" eventuali rimborsi ricevuti dal fornitore"
                            Messaggio = New CMessaggio(My.Resources.Lvw_WarningRed16, Testo, GruppoLogCondominio)
                            Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                            LOG_AggiungiMessaggio(Log, Messaggio)
                            FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.ProbabileErrore)
                        End If
                    Else
                        If ElementoDaElaborare.RitenutaOperata > 0 Then
                            Testo = ElementoDaElaborare.RiferimentoFattura & vbCrLf
                            Testo = Testo & " - in un documento di tipo """ & ElementoDaElaborare.LinkFattura.LinkTipoFattura.Descrizione & """ la ritenuta operata deve essere negativa" & vbCrLf
                            Testo = Testo & " - indicare come ""movimento senza valenza fiscale"" eventuali pagamenti duplicati"
                            Messaggio = New CMessaggio(My.Resources.Lvw_WarningRed16, Testo, GruppoLogCondominio)
                            Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                            LOG_AggiungiMessaggio(Log, Messaggio)
                            FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.ProbabileErrore)
                        End If
                    End If

                    If ElementoDaElaborare.Tipo = eTipoDettaglioRitenutaOperata.eMinimo Then
                        'è piuttosto raro ma può succedere che siano misti: se il tipo delle fatture emesse è "miste" 
                        '         non devo fare nulla
                        '         altrimenti - se è indeterminato allora lo definisco come "Minimo"
                        '                    - se ho già messo "minimi" e torna "minimi" va tutto bene
                        '                    - se ero già "normali" allora diventa MISTE e mi fermo qui
                        If RecordD.TipoFattureEmesse <> eTipoFattureEmesse.Miste Then
                            If RecordD.TipoFattureEmesse = eTipoFattureEmesse.Indeterminato Then
                                RecordD.TipoFattureEmesse = eTipoFattureEmesse.Minimi
                            ElseIf RecordD.TipoFattureEmesse <> eTipoFattureEmesse.Minimi Then
                                RecordD.TipoFattureEmesse = eTipoFattureEmesse.Miste
                                Testo = RecordD.LinkAnagrafica.RagioneSociale
                                Testo = Testo & " - presenza di documenti misti (minimi / non minimi)"
                                Messaggio = New CMessaggio(My.Resources.Lvw_WarningRed16, Testo, GruppoLogCondominio)
                                LOG_AggiungiMessaggio(Log, Messaggio, 999)
                                FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Warning)
                            End If
                        End If
                        '-----------------------------------------------------
                        'importo non imponibile (non costituisce reddito)
                        '---------------------------------------------------------------------------------------
                        x = FormattaNumero(ElementoDaElaborare.NonImponibileFattura * Percentuale, DecimaliValuta)

                        Imponibile = ElementoDaElaborare.ImponibileFattura
                        ' Unless the supplier is flagged IsCassaPrevidenzialeProfessionale, the
                        ' social-security withholding is added to the taxable base before scaling.
                        ' Example: Imponibile 1000, previdenziale 40 and Percentuale 0.5 give 520.
                        If Not ElementoDaElaborare.LinkFattura.LinkAnagrafica.IsCassaPrevidenzialeProfessionale Then
                            'Se l'anagrafica non include la ritenuta previdenziale tra gli importi va considerata imponibile
                            Imponibile += ElementoDaElaborare.RitenutaPrevidenzialeFattura
                        End If
                        Imponibile = FormattaNumero(Imponibile * Percentuale, DecimaliValuta)

                        ' The gross receives taxable plus exempt. With an Italian fiscal address
                        ' the whole sum also counts as not subject to withholding, and x is
                        ' tracked separately for the split further down. Example: 520 and x 30
                        ' give Lordo +550, ImportoNonSoggettoRA +550 and
                        ' ImportoCodiceSommeNoReddito +30. Foreign percipients book the 550 under
                        ' the convention amount instead.
                        RecordD.LinkRecordH.Lordo = RecordD.LinkRecordH.Lordo + Imponibile + x
                        If RecordD.IsIndirizzoFiscaleItaliano Then
                            RecordD.LinkRecordH.ImportoNonSoggettoRA = RecordD.LinkRecordH.ImportoNonSoggettoRA + Imponibile + x
                            RecordD.LinkRecordH.ImportoCodiceSommeNoReddito += x
                        Else
                            'Percipienti esteri: importi senza R.A.
                            RecordD.LinkRecordH.ImportoNonSoggettoRAPerConvenzione = RecordD.LinkRecordH.ImportoNonSoggettoRAPerConvenzione + Imponibile + x
                        End If
                    Else
                        'è piuttosto raro ma può succedere che siano misti: se il tipo delle fatture emesse è "miste" 
                        '         non devo fare nulla
                        '         altrimenti - se è indeterminato allora lo definisco come "Normale"
                        '                    - se ho già messo "normale" e torna "normale" va tutto bene
                        '                    - se ero già "minimo" allora diventa MISTE e mi fermo qui
                        If RecordD.TipoFattureEmesse <> eTipoFattureEmesse.Miste Then
                            If RecordD.TipoFattureEmesse = eTipoFattureEmesse.Indeterminato Then
                                RecordD.TipoFattureEmesse = eTipoFattureEmesse.Normali
                            ElseIf RecordD.TipoFattureEmesse <> eTipoFattureEmesse.Normali Then
                                RecordD.TipoFattureEmesse = eTipoFattureEmesse.Miste
                                Testo = RecordD.LinkAnagrafica.RagioneSociale
                                Testo = Testo & " - presenza di documenti misti (minimi / non minimi)"
                                Messaggio = New CMessaggio(My.Resources.Lvw_WarningRed16, Testo, GruppoLogCondominio)
                                LOG_AggiungiMessaggio(Log, Messaggio, 999)
                                FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Warning)
                            End If
                        End If
                        '-----------------------------------------------------
                        'importo non imponibile (non costituisce reddito)
                        '---------------------------------------------------------------------------------------
                        x = FormattaNumero(ElementoDaElaborare.NonImponibileFattura * Percentuale, DecimaliValuta)
                        ' Normal branch: only the exempt part, plus the VAT-only part below,
                        ' counts as not subject to withholding; the taxable part enters Lordo and
                        ' stays subject. Example: x 30 and taxable 520 give Lordo +550 but
                        ' ImportoNonSoggettoRA only +30.
                        RecordD.LinkRecordH.ImportoNonSoggettoRA += x

                        Imponibile = ElementoDaElaborare.ImponibileFattura
                        If Not ElementoDaElaborare.LinkFattura.LinkAnagrafica.IsCassaPrevidenzialeProfessionale Then
                            'Se l'anagrafica non include la ritenuta previdenziale tra gli importi va considerata imponibile
                            Imponibile += ElementoDaElaborare.RitenutaPrevidenzialeFattura
                        End If
                        Imponibile = FormattaNumero(Imponibile * Percentuale, DecimaliValuta)
                        RecordD.LinkRecordH.Lordo = RecordD.LinkRecordH.Lordo + Imponibile + x

                        RecordD.LinkRecordH.ImportoCodiceSommeNoReddito += x

                        'NON SOGGETTO A R.A. MA SOGGETTO A IVA
                        NonSoggettoRA_MaSoggettoIVA = FormattaNumero(ElementoDaElaborare.LinkFattura.NonSoggettoRA_MaSoggettoIVA * Percentuale, DecimaliValuta)
                        RecordD.LinkRecordH.NonSoggettoRA_MaSoggettoIVA += NonSoggettoRA_MaSoggettoIVA
                        RecordD.LinkRecordH.ImportoNonSoggettoRA += NonSoggettoRA_MaSoggettoIVA
                    End If
                    ' The operated withholding is added in full, not scaled by Percentuale, in
                    ' both branches.
                    RecordD.LinkRecordH.Ritenuta += ElementoDaElaborare.RitenutaOperata


                    '-----------------------------------------
                    'controlla la congruenza tra ritenuta operata e versata
                    '---------------------------------------------------

                    If MainFiscali_ImpostazioniGlobali.NonControllareDifferenzaRAOperataVersata = False Then

                        ' The advice depends on the direction of the mismatch. Overpaying suggests
                        ' recording the excess; underpaying suggests paying the difference.
                        If ElementoDaElaborare.RitenutaVersata <> ElementoDaElaborare.RitenutaOperata Then

                            Testo = ElementoDaElaborare.RiferimentoFattura & vbCrLf
                            Testo = Testo & " - La ritenuta operata (" & FormattaValuta(ElementoDaElaborare.RitenutaOperata) & ") non è corrispondente alla ritenuta versata (" & FormattaValuta(ElementoDaElaborare.RitenutaVersata) & "):" & vbCrLf
                            If ElementoDaElaborare.RitenutaVersata > ElementoDaElaborare.RitenutaOperata Then
                                Testo = Testo & " - verificare gli importi e, se necessario, indicare la differenza come ""Ritenuta versata in eccesso"""
                            Else
                                Testo = Testo & " - verificare gli importi e, se necessario, versare la differenza entro le scadenze previste per legge"
                            End If

                            Messaggio = New CMessaggio(My.Resources.Lvw_Warning16, Testo, GruppoLogCondominio)

                            Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                            LOG_AggiungiMessaggio(Log, Messaggio)
                            FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Warning)
                        End If
                    End If

                    '---------------------------------
                    'verifica che la ritenuta versata non superi mai quella effettivamente presente nel documento
                    '---------------------------------
                    If ElementoDaElaborare.RitenutaVersata * ValoreMenoUno > ElementoDaElaborare.RitenutaAccontoFattura * ValoreMenoUno Then
                        Testo = ElementoDaElaborare.RiferimentoFattura & vbCrLf
                        Testo = Testo & " - La ritenuta versata (" & FormattaValuta(ElementoDaElaborare.RitenutaVersata) & ") è maggiore della ritenuta presente nel documento (" & FormattaValuta(ElementoDaElaborare.RitenutaAccontoFattura) & "):" & vbCrLf
                        If ElementoDaElaborare.RitenutaVersata > ElementoDaElaborare.RitenutaOperata Then
                            Testo = Testo & " - verificare gli importi e, se necessario, indicare la differenza come ""Ritenuta versata in eccesso"""
                        End If
                        Messaggio = New CMessaggio(My.Resources.Lvw_Warning16, Testo, GruppoLogCondominio)
                        Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                        LOG_AggiungiMessaggio(Log, Messaggio)
                        FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Warning)
                    End If


                    ' With nothing paid this year, Percentuale was 0, so this detail added no
                    ' amounts and only its withholding reached record H.
                    If ElementoDaElaborare.CompensoPagato = 0 Then
                        Testo = ElementoDaElaborare.RiferimentoFattura & vbCrLf
                        Testo = Testo & " - L'mporto pagato al fornitore nell'anno fiscale " & LinkRecordB.LinkModello.AnnoFiscale & " per questo documento è uguale a 0"
                        'è sicuramente un errore
                        Messaggio = New CMessaggio(My.Resources.Lvw_Errore16, Testo, GruppoLogCondominio)
                        Messaggio.Oggetto = ElementoDaElaborare.LinkFattura.LinkRegistrazioneContabile
                        LOG_AggiungiMessaggio(Log, Messaggio)
                        FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
                    End If

                End If

            End If
        Next

        '------------------------------------------------------
        'controllo dei record D: le posizioni con valori errati vengono segnalate ed eliminate
        '------------------------------------------------------
        Dim FlagErrore As Boolean
        ' Second pass, with the totals now complete; typology value 2 is skipped as before.
        ' Negative withholding, a gross of zero or below and a negative convention amount set
        ' FlagErrore and queue the D for removal. A missing causale and the generic minimi causale
        ' are only reported.
        For Each RecordD In LinkRecordB.RecordD

            FlagErrore = False

            RecordH = RecordD.GetTipologiaInvio(True)
            If RecordH.LinkTipo.Valore <> 2 Then

                If RecordD.LinkAnagrafica.IsPercipienteEstero Then
                    Testo = RecordD.LinkAnagrafica.RagioneSociale & vbCrLf
                    Testo = Testo & " - il percipiente ha domicilio fiscale estero"
                    Messaggio = New CMessaggio(My.Resources.Lvw_Warning16, Testo, GruppoLogCondominio)
                    Messaggio.Oggetto = RecordD.LinkAnagrafica
                    LOG_AggiungiMessaggio(Log, Messaggio)
                End If

                '-------------------------------------------
                'verifica che sia indicata almeno la causale
                '------------------------------------------
                If RecordD.LinkRecordH.Causale = "" Then
                    Testo = RecordD.LinkAnagrafica.RagioneSociale & vbCrLf
                    Testo = Testo & " - causale non impostata (assegnare un ""codice tributo"")"
                    'è sicuramente un errore
                    Messaggio = New CMessaggio(My.Resources.Lvw_Errore16, Testo, GruppoLogCondominio)
                    Messaggio.Oggetto = RecordD.LinkAnagrafica
                    LOG_AggiungiMessaggio(Log, Messaggio)
                    FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
                End If

                'Ho ritenuta negativa
                If RecordD.LinkRecordH.Ritenuta < 0 Then
                    Testo = RecordD.LinkAnagrafica.RagioneSociale & vbCrLf
                    Testo = Testo & " - ritenuta operata negativa (" & FormattaValuta(RecordD.LinkRecordH.Ritenuta) & ")"
                    'questa posizione non verrà creata
                    Messaggio = New CMessaggio(My.Resources.Lvw_WarningRed16, Testo, GruppoLogCondominio)
                    LOG_AggiungiMessaggio(Log, Messaggio)
                    FlagErrore = True
                End If

                'importo lordo negativo o uguale a 0
                If RecordD.LinkRecordH.Lordo <= 0 Then
                    Testo = RecordD.LinkAnagrafica.RagioneSociale & vbCrLf
                    Testo = Testo & " - importo lordo minore o uguale a 0 (" & FormattaValuta(RecordD.LinkRecordH.Lordo) & ")"

                    'questa posizione non verrà creata
                    Messaggio = New CMessaggio(My.Resources.Lvw_WarningRed16, Testo, GruppoLogCondominio)
                    LOG_AggiungiMessaggio(Log, Messaggio)
                    FlagErrore = True
                End If

                ' A negative non-subject total is moved into the gross instead of being rejected.
                ' Example: -50 adds 50 to ImportoCodiceSommeNoReddito and 50 to Lordo, then the
                ' total is set to 0.
                If RecordD.LinkRecordH.ImportoNonSoggettoRA < 0 Then
                    'trasformo il record in un importo soggetto
                    RecordD.LinkRecordH.ImportoCodiceSommeNoReddito -= RecordD.LinkRecordH.ImportoNonSoggettoRA
                    RecordD.LinkRecordH.Lordo += Math.Abs(RecordD.LinkRecordH.ImportoNonSoggettoRA)
                    RecordD.LinkRecordH.ImportoNonSoggettoRA = 0
                End If
                If RecordD.LinkRecordH.ImportoNonSoggettoRAPerConvenzione < 0 Then
                    Testo = RecordD.LinkAnagrafica.RagioneSociale & vbCrLf
                    Testo = Testo & " - importo non soggetto a R.A. per regime convenzionale minore di 0"

                    Messaggio = New CMessaggio(My.Resources.Lvw_WarningRed16, Testo, GruppoLogCondominio)
                    LOG_AggiungiMessaggio(Log, Messaggio)
                    FlagErrore = True
                End If

                If MainFiscali_ImpostazioniGlobali.VerificaCodiceTributoGenericoMinimi Then
                    ' Warns only when the causale equals CausaleH_Minimi and differs from the
                    ' three specific causali. If CausaleH_Minimi is configured equal to one of
                    ' them, no warning is given.
                    If RecordD.LinkRecordH.Causale = MainFiscali_ImpostazioniGlobali.CausaleH_Minimi AndAlso
                        RecordD.LinkRecordH.Causale <> MainFiscali_ImpostazioniGlobali.CausaleH_1019_1020 AndAlso
                        RecordD.LinkRecordH.Causale <> MainFiscali_ImpostazioniGlobali.CausaleH_1040 AndAlso
                        RecordD.LinkRecordH.Causale <> MainFiscali_ImpostazioniGlobali.CausaleH_PrestazioneOccasionale Then
                        Testo = RecordD.LinkAnagrafica.RagioneSociale & vbCrLf
                        Testo = Testo & " - è stata assegnata la causale generica per i soggetti minimi, si consiglia di assegnare un codice tributo nella scheda anagrafica del fornitore"
                        Messaggio = New CMessaggio(My.Resources.Lvw_Warning16, Testo, GruppoLogCondominio)
                        Messaggio.Oggetto = RecordD.LinkAnagrafica
                        LOG_AggiungiMessaggio(Log, Messaggio)
                        FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Warning)
                    End If
                End If

                ' Queued D records are removed after the loop. Their typologies stay in
                ' TipologieInvii, and the removed D records no longer appear in CreaTesto or
                ' IsEmpty.
                If FlagErrore Then
                    RecordD_DaEliminare.Add(RecordD)
                    Testo = RecordD.LinkAnagrafica.RagioneSociale & vbCrLf
                    Testo = Testo & " - presenza di valori errati o nulli: la C.U. per questo percipiente non sarà generata"

                    Messaggio = New CMessaggio(My.Resources.Lvw_WarningRed16, Testo, GruppoLogCondominio)
                    LOG_AggiungiMessaggio(Log, Messaggio, 999)
                End If

            End If

            'non eliminare dentro al FOR EACH altrimenti dà errore
        Next

        'ora posso eliminare l'elemento problematico
        For Each RecordD In RecordD_DaEliminare
            LinkRecordB.RecordD.Remove(RecordD)
        Next

        '-------------------------------------------------------------
        'separo gli importi che non costituiscono reddito e assegno il codice dei non soggetti a R.A.
        '-------------------------------------------------------------
        For Each RecordD In LinkRecordB.RecordD

            If RecordD.LinkRecordH.ImportoCodiceSommeNoReddito <> 0 Then
                If RecordD.LinkRecordH.ImportoNonSoggettoRA - RecordD.LinkRecordH.ImportoCodiceSommeNoReddito <> 0 Then
                    'verifico se la causale è diversa da quella generica: se lo è creo un altro record, altrimenti lascio
                    'invariato il record da segnalare
                    If Val(RecordD.LinkRecordH.CodiceNonSoggettoRA) <> GetCodiceSommeCheNoncostituisconoReddito() Then
                        RecordD.LinkRecordH_Aggiuntivo = New CFiscali_Modello_CU_H
                        RecordD.LinkRecordH_Aggiuntivo.InizializzaDati(RecordD, RecordD.LinkRecordH.Causale, GetCodiceSommeCheNoncostituisconoReddito)
                        RecordD.LinkRecordH_Aggiuntivo.ImportoNonSoggettoRA = RecordD.LinkRecordH.ImportoCodiceSommeNoReddito
                        'scalo dall'altro record
                        RecordD.LinkRecordH.ImportoNonSoggettoRA -= RecordD.LinkRecordH.ImportoCodiceSommeNoReddito
                        RecordD.LinkRecordH.ImportoCodiceSommeNoReddito = 0
                    End If

                Else 'ci sono solo somme che non costituiscono reddito: cambio il codice

                    ' When all non-subject amounts are sums not constituting income, no extra
                    ' record is needed and the main H simply takes that code.
                    RecordD.LinkRecordH.CodiceNonSoggettoRA = GetCodiceSommeCheNoncostituisconoReddito()
                End If

            End If


            ' A zero non-subject total clears any code. Otherwise a code is chosen only when none
            ' is set yet: "21" if part was VAT-only, else the value from
            ' GetCodiceRedditiNonSoggettiRA for the RF19 entry.
            If RecordD.LinkRecordH.ImportoNonSoggettoRA + RecordD.LinkRecordH.ImportoNonSoggettoRAPerConvenzione = 0 Then
                RecordD.LinkRecordH.CodiceNonSoggettoRA = ""
            Else
                'ho correttamente calcolato l'importo non soggetto a RA: trovo solo la causale
                If RecordD.LinkRecordH.ImportoNonSoggettoRA <> 0 And RecordD.LinkRecordH.CodiceNonSoggettoRA = "" Then
                    If RecordD.LinkRecordH.NonSoggettoRA_MaSoggettoIVA <> 0 Then
                        'il reddito è stato considerato non soggetto a R.A. ma con IVA
                        RecordD.LinkRecordH.CodiceNonSoggettoRA = "21"
                    Else
                        RecordD.LinkRecordH.CodiceNonSoggettoRA = GetCodiceRedditiNonSoggettiRA(RegimeFiscaleRF19)
                    End If
                End If
            End If
        Next

        '-------------------------------------------------------------
        'verifico che gli importi delle somme che non costituiscono reddito non siano negativi
        '-------------------------------------------------------------
        For Each RecordD In LinkRecordB.RecordD
            If RecordD.LinkRecordH.ImportoCodiceSommeNoReddito < 0 Then
                Testo = RecordD.LinkAnagrafica.RagioneSociale & vbCrLf
                Testo = Testo & " - importo ""codice 8"" minore di 0"
                'è sicuramente un errore
                Messaggio = New CMessaggio(My.Resources.Lvw_Errore16, Testo, GruppoLogCondominio)
                LOG_AggiungiMessaggio(Log, Messaggio)
                FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
            End If
            If RecordD.LinkRecordH_Aggiuntivo IsNot Nothing Then
                If RecordD.LinkRecordH_Aggiuntivo.ImportoNonSoggettoRA < 0 Then
                    Testo = RecordD.LinkAnagrafica.RagioneSociale & vbCrLf
                    Testo = Testo & " - RecordH aggiuntivo: importo non soggetto a R.A. minore di 0"

                    Messaggio = New CMessaggio(My.Resources.Lvw_Errore16, Testo, GruppoLogCondominio)
                    LOG_AggiungiMessaggio(Log, Messaggio)
                    FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
                End If
            End If
        Next

        '----------------------------------------------------------------
        'controllo che non ci siano percipienti uguali, di solito succede se c'è lo stesso c.f. con molti spazi o altri dati sbagliati
        '-----------------------------------------------------------------
        For Each RecordD In LinkRecordB.RecordD
            ' Queries with 0 in place of the id to count records sharing a CF/VAT code and a
            ' causale. Every record in such a group logs the warning, so a pair of duplicates
            ' produces two messages, each attached to its own anagrafica.
            If LinkRecordB.GetListaRecordD(RecordD.GetCampoCFPIVAPercipiente, RecordD.LinkRecordH.Causale, 0).Count > 1 Then
                'sicuramente errore

                Testo = RecordD.LinkAnagrafica.RagioneSociale & " - C.F. " & RecordD.GetCampoCFPIVAPercipiente & vbCrLf
                Testo = Testo & " - (codice identificativo " & RecordD.LinkAnagrafica.id & ") - questo fornitore è presente più volte: verificare che in archivio non siano presenti schede anagrafiche duplicate"
                Messaggio = New CMessaggio(My.Resources.Lvw_WarningRed16, Testo, GruppoLogCondominio)
                Messaggio.Oggetto = RecordD.LinkAnagrafica
                LOG_AggiungiMessaggio(Log, Messaggio)
                FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.ProbabileErrore)
            End If
        Next
        '----------------------------------------------------------------
        'legge il cassetto fiscale se abilitato
        '----------------------------------------------------------------

        If MainFiscali_ImpostazioniGlobali.AbilitaCassettoFiscale Then
            Dim CF As New CFiscali_Cassetto With {
                .LinkCondominio = LinkCondominio
            }
            If CF.IsServizioUsabile(True, GruppoLogCondominio) Then

                ' Because & binds looser than +, the end year is computed first. For AnnoFiscale
                ' 2023 the range runs from "01/01/2023" to "31/12/2024", covering payments made in
                ' the following year.
                If CF.Download(False, GruppoLogCondominio, "01/01/" & AnnoFiscale, "31/12/" & AnnoFiscale + 1) Then
                    'non devo scaricare i dati del contribuente, ma basta leggere i versamenti 
                    DistintaF24 = LinkRitenutePagate.GetDettagli(True, eTipoOrdinamento.eTO_Data)

                    ' With payments found, the first model built from them is used. Otherwise an
                    ' empty 770 for this condominium and year is initialised with no sending type,
                    ' so the comparison still runs.
                    If DistintaF24.Count > 0 Then

                        F24 = CType(LinkRitenutePagate.InizializzaModelli(DistintaF24)(0), CFiscali_Modello_770)
                    Else
                        F24 = New CFiscali_Modello_770
                        F24.LinkCondominio = LinkCondominio
                        F24.AnnoFiscale = AnnoFiscale
                        F24.InizializzaModello(DistintaF24, Nothing)
                    End If
                    ' Both flags are set before ElaboraDati runs on the 770 model.
                    ' VerificaCassetto then compares that model with the downloaded data, and its
                    ' outcome is merged into this model's RisultatoVerificaDati.
                    F24.VerificaF24NonAssociati = False
                    F24.IgnoraVerificheAggiuntive = True
                    F24.ElaboraDati()
                    FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, CF.VerificaCassetto(F24, False, GruppoLogCondominio, eFiscali_RisultatoVerificaDati.Warning))

                Else
                    ' A failed download only sets ErroreCassettoFiscale; no comparison is made and
                    ' RisultatoVerificaDati is not changed here.
                    ErroreCassettoFiscale = True
                End If
            End If
            ' Copies the drawer's messages into this log whether or not the service was usable or
            ' the download succeeded.
            LOG_CopiaInAltroLog(CF.Log, Log, False, False)
        End If

    End Sub

End Class
