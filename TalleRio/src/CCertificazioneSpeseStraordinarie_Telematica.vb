' Turns the expense splits of a certification of extraordinary condominium expenses into a tree
' for electronic submission, then checks that tree, totals it and reports on it through a shared
' message log. Each AggiungiDato call follows one split down the tree: a head per condominium tax
' code, then an intervention, then a unit, then one detail per liable subject. Heads are loaded
' lazily through the "Teste" detail that DoLoadDetails registers, and every query walks them.
' LinkCertificazioneStraordinaria must be set before AggiungiDato runs. VerificaInvioTelematico
' and MostraPreventivo clear LOG and refill it, and MostraLog_VerificaDatiInvio then displays it.
Option Strict Off
Option Explicit On

Imports System.IO
Imports Ionic.Zip

Public Class CCertificazioneSpeseStraordinarie_Telematica
    Inherits CVirtualElement

    ''' <summary>
    ''' Parent certification. AggiungiDato reads registration info and the intervention-merging rule
    ''' from it, and VerificaInvioTelematico checks its condominiums and payments against the heads.
    ''' </summary>
    Private mCertificazioneStraordinaria As CCertificazioneSpeseStraordinarie

    ''' <summary>
    ''' Cache for the heads collection, filled on the first call to Teste().
    ''' </summary>
    Private mTeste As CPerDetails

    ''' <summary>
    ''' Shared message list that is built up by verification, totals and cost reporting and
    ''' displayed by the Mostra* methods.
    ''' </summary>
    Private mLog As New List(Of CMessaggio)

    ''' <summary>
    ''' Separator used to cut a unit's subalterno string. Only the text before its first occurrence
    ''' is kept.
    ''' </summary>
    Private mSeparatoreSubalterno As Object

    ''' <summary>
    ''' Registers the persisted fields. The fiscal year defaults to the year before today, and the
    ''' test-server flag is stored as the string-boolean "N", which means false.
    ''' </summary>
    Public Sub New()
        Me.ElencoCampi.CreaEAggiungiCampo("Anno_Fiscale", PerFieldType.ftInt, 0, False, True, Today.Year - 1)
        Me.ElencoCampi.CreaEAggiungiCampo("Server_Test", PerFieldType.ftStrBool, 0, False, True, "N")
    End Sub

    ''' <summary>
    ''' Builds a CIR communications container for the current fiscal year. It holds the given
    ''' condominium and the "Nuova" and "Sostituzione" send types, each looked up by its Valore in
    ''' the global FiscaliTipologiaInvio catalogue.
    ''' </summary>
    Public Function InizializzaCIR_ComunicazioniConOrfani(ByRef pCondominio As CCondominio) As CCIR_Comunicazioni

        Dim vCIR_Comunicazioni As New CCIR_Comunicazioni With {.AnnoFiscale = AnnoFiscale}

        'qui aggiungiamo il record 0 con gli elementi orfani
        vCIR_Comunicazioni.Condomini.AggiungiNuovo(pCondominio, -1, Nothing, True)
        vCIR_Comunicazioni.TipologieInvio.AggiungiNuovo(MainDB().TrovaCollezioneGlobale("FiscaliTipologiaInvio").TrovaIlPrimoDalValoreDelCampo("Valore", eFiscali_TipologiaInvio.Nuova), -1, Nothing, True)
        vCIR_Comunicazioni.TipologieInvio.AggiungiNuovo(MainDB().TrovaCollezioneGlobale("FiscaliTipologiaInvio").TrovaIlPrimoDalValoreDelCampo("Valore", eFiscali_TipologiaInvio.Sostituzione), -1, Nothing, True)

        Return vCIR_Comunicazioni
    End Function

    ''' <summary>
    ''' Creates one CLPC model per head. Each model is initialised with a single-element collection
    ''' holding that head, with the "Nuova" send type looked up once before the loop, so N
    ''' condominiums give N models.
    ''' </summary>
    Public Function InizializzaModelliCLPC() As CPerCollection

        Dim vModelliCLPC As New CPerCollection(GetType(CFiscali_Modello_CLPC))

        Dim vTesta As CCertificazioneSpeseStraordinarie_Telematica_Testa
        Dim vTipologiaInvio As CCatalogo

        Dim vModelloCLPC As CFiscali_Modello_CLPC

        Dim vTeste_Modello As CPerCollection

        vTipologiaInvio = MainDB().TrovaCollezioneGlobale("FiscaliTipologiaInvio").TrovaIlPrimoDalValoreDelCampo("Valore", eFiscali_TipologiaInvio.Nuova)

        For Each vTesta In Me.Teste

            vModelloCLPC = New CFiscali_Modello_CLPC

            vModelloCLPC.AnnoFiscale = Me.AnnoFiscale

            ' A new collection on every pass keeps each model tied to exactly one head.
            vTeste_Modello = New CPerCollection(GetType(CCertificazioneSpeseStraordinarie_Telematica_Testa))

            vTeste_Modello.AggiungiNuovo(vTesta, -1, Nothing, True)

            vModelloCLPC.InizializzaModello(vTeste_Modello, vTipologiaInvio)

            vModelliCLPC.AggiungiNuovo(vModelloCLPC, -1, Nothing, True)

        Next

        Return vModelliCLPC
    End Function

    ''' <summary>
    ''' Builds one collection of units for the whole certification. Each head's own unit collection
    ''' is attached as a sub-collection instead of being copied.
    ''' </summary>
    Public Function GetUnitàImmobiliari() As CPerCollection

        Dim vUnitàImmobiliari As New CPerCollection(True, Me, MainDB())
        Dim vTeste As CCertificazioneSpeseStraordinarie_Telematica_Testa

        vUnitàImmobiliari.CaricaElementi(GetType(CUnitàImmobiliare))

        For Each vTeste In Me.Teste
            'le UI pertinenti non vengono mai certificate
            vUnitàImmobiliari.AggiungiSottoCollezione(vTeste.GetUnitàImmobiliari)
        Next

        Return vUnitàImmobiliari
    End Function

    ''' <summary>
    ''' Returns the fixed value 20, whatever the state of the instance.
    ''' </summary>
    Public Function GetMassimoNumeroCessioniCredito() As Integer

        Return 20
    End Function

    ''' <summary>
    ''' Flattens head → intervention → unit → detail into one collection by attaching each unit's
    ''' Dettagli as a sub-collection, so every detail of every condominium is reachable from a
    ''' single list.
    ''' </summary>
    Public Function GetTuttiDettagli() As CPerCollection

        Dim vDettagli As New CPerCollection(True, Me, MainDB())
        Dim vTeste As CCertificazioneSpeseStraordinarie_Telematica_Testa
        Dim vInterventi As CCertificazioneSpeseStraordinarie_Telematica_Intervento
        Dim vUI As CCertificazioneSpeseStraordinarie_Telematica_UI

        vDettagli.CaricaElementi(GetType(CCertificazioneSpeseStraordinarie_Telematica_Dettaglio))

        For Each vTeste In Me.Teste
            For Each vInterventi In vTeste.Interventi
                For Each vUI In vInterventi.UI
                    vDettagli.AggiungiSottoCollezione(vUI.Dettagli)
                Next
            Next
        Next

        Return vDettagli
    End Function

    ''' <summary>
    ''' Single-result overload. It wraps the one check in a list and delegates to the list overload,
    ''' so both paths share the same formatting and de-duplication rules.
    ''' </summary>
    Public Sub AggiornaLogConVerificaCampi(ByRef pVerifica As CLPC_VerificaCampoDaInviare, ByRef pLogDaAggiornare As List(Of CMessaggio), pGruppoLog As String, pOggettoDaCollegare As CPerElement, pTestoRiferimento As String)

        Dim vRisultatoVerifica As New List(Of Object)

        vRisultatoVerifica.Add(pVerifica)

        Me.AggiornaLogConVerificaCampi(vRisultatoVerifica, pLogDaAggiornare, pGruppoLog, pOggettoDaCollegare, pTestoRiferimento)

    End Sub

    ''' <summary>
    ''' Turns each failed field check into a log message. Checks with an empty MessaggioErrore are
    ''' skipped. The text is the reference plus the error, and when the reference is "Via Roma" and
    ''' the error is "CF missing" the result is "Via Roma: CF missing".
    ''' </summary>
    Public Sub AggiornaLogConVerificaCampi(ByRef pRisultatoVerifica As List(Of Object), ByRef pLogDaAggiornare As List(Of CMessaggio), pGruppoLog As String, pOggettoDaCollegare As CPerElement, pTestoRiferimento As String)

        Dim vVerificaCampo As CLPC_VerificaCampoDaInviare

        Dim vDescrizioneSoggetto As String

        For Each vVerificaCampo In pRisultatoVerifica

            If vVerificaCampo.MessaggioErrore <> "" Then

                vDescrizioneSoggetto = pTestoRiferimento
                ' The ": " is added only when there is a reference and no line break already sits
                ' at the join, so multi-line references or messages are not given a stray colon.
                If pTestoRiferimento <> "" AndAlso Not pTestoRiferimento.EndsWith(vbCrLf) AndAlso Not vVerificaCampo.MessaggioErrore.StartsWith(vbCrLf) Then
                    'riferimento da anteporre
                    vDescrizioneSoggetto &= ": "
                End If
                vDescrizioneSoggetto &= vVerificaCampo.MessaggioErrore

                ' De-duplication looks in this instance's LOG for the same text in the same group,
                ' while the message is added to pLogDaAggiornare. The two coincide when callers
                ' pass LOG.
                If LOG_TrovaElemento(LOG, vDescrizioneSoggetto, pGruppoLog) Is Nothing Then

                    Dim vIcona As Image = vVerificaCampo.Icona
                    ' A check without its own icon gets the standard 16-pixel error icon.
                    If vIcona Is Nothing Then vIcona = My.Resources.Resources.Lvw_Errore16

                    Dim vMessaggio As New CMessaggio(vIcona, vDescrizioneSoggetto, pGruppoLog)
                    ' The related object is attached only when it is assigned, so the message can
                    ' point back to the element at fault.
                    If AssignedAndSet(pOggettoDaCollegare) Then
                        vMessaggio.Oggetto = pOggettoDaCollegare
                    End If

                    LOG_AggiungiMessaggio(pLogDaAggiornare, vMessaggio)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' The backing field is typed Object, so the value passes through late-bound conversion, which
    ''' Option Strict Off allows.
    ''' </summary>
    Public Property SeparatoreSubalterno As String
        Get
            Return mSeparatoreSubalterno
        End Get
        Set(value As String)
            mSeparatoreSubalterno = value
        End Set
    End Property

    ''' <summary>
    ''' Reports an error only for a check that has a message and is not a warning. Warnings alone,
    ''' or an empty list, give False.
    ''' </summary>
    Public Function IsVerificaConErrori(ByRef pRisultatoVerifica As List(Of Object)) As Boolean

        Dim vVerificaCampo As CLPC_VerificaCampoDaInviare

        For Each vVerificaCampo In pRisultatoVerifica

            If vVerificaCampo.MessaggioErrore <> "" AndAlso vVerificaCampo.Warning = False Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' The Get reads the string-boolean field through its validated control value, and the Set
    ''' writes it through AsBoolean.
    ''' </summary>
    Public Property ServerTest As Boolean
        Get
            Return Me.getCampo("Server_Test").GetControlValueBooleanoValido
        End Get
        Set(value As Boolean)
            Me.getCampo("Server_Test").AsBoolean = value
        End Set
    End Property

    Public Property LinkCertificazioneStraordinaria As CCertificazioneSpeseStraordinarie
        Get
            Return mCertificazioneStraordinaria
        End Get
        Set(value As CCertificazioneSpeseStraordinarie)
            mCertificazioneStraordinaria = value
        End Set
    End Property


    Public Property AnnoFiscale As Integer
        Get
            ' The value comes back from the field's validated control value and is converted
            ' implicitly to Integer.
            Return Me.getCampo("Anno_Fiscale").GetControlValueValido()
        End Get
        Set(value As Integer)
            Me.getCampo("Anno_Fiscale").AsInteger = value
        End Set
    End Property

    ''' <summary>
    ''' Registers the child detail "Teste", joined on Id_Certificazione_Straordinaria_Telematica =
    ''' this record's Id. AutoCaricamento is False, so the heads load only when Teste() asks for
    ''' them.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vCollDetails As CPerCollDetails
        Dim vDetail As CPerDetail
        Dim vListaJoins As CPerListaJoins

        ' The base registration runs first, so inherited details stay in place before the heads
        ' detail is added.
        MyBase.DoLoadDetails(vSender)

        vCollDetails = CType(vSender, CPerCollDetails)

        vListaJoins = New CPerListaJoins
        vListaJoins.Add(New CPerJoin("Id_Certificazione_Straordinaria_Telematica", Me.getCampo("Id"), "", "", ""))

        vDetail = vCollDetails.AggiungiDettagli(0, 0, GetType(CCertificazioneSpeseStraordinarie_Telematica_Testa), vListaJoins, "Teste", False)
        vDetail.AutoCaricamento = False

    End Sub


    ''' <summary>
    ''' Lazy accessor. On the first call it loads the "Teste" detail into mTeste by name, and later
    ''' calls return the same cached collection, so items added to it persist for the life of the
    ''' instance.
    ''' </summary>
    Public Function Teste() As CPerDetails

        If Not Assigned(mTeste) Then
            ElencoDettagli.CaricaDalNome(mTeste, "Teste")
        End If

        Return mTeste
    End Function

    Public Property LOG As List(Of CMessaggio)
        Get
            Return mLog
        End Get
        Set(value As List(Of CMessaggio))
            mLog = value
        End Set
    End Property

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Return "??????????"
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return "?????"
    End Function


    ''' <summary>
    ''' Adds one expense split to the tree and always returns True. A split whose Spesa is zero adds
    ''' nothing. Otherwise the path runs from the condominium and its tax representative to the
    ''' head, from the registration to the intervention, from the unit's cadastral data to the unit,
    ''' and from the quota's bridge rows to one detail per subject.
    ''' </summary>
    Public Function AggiungiDato(ByVal pDaGeco As CCertificazioneSpeseStraordinarie_Riparto) As Boolean

        Dim i As Integer

        If pDaGeco.Spesa = 0 Then
            'non ci sono dettagli da inserire per questo riparto
        Else

            Dim vCondominioGeco As CCondominio = pDaGeco.LinkQuotaPersona.LinkEsercizio.LinkCondominio
            Dim vAmministratore_CodiceFiscale As String = ""
            Dim vAmministratore_CognomePF As String = ""
            Dim vAmministratore_NomePF As String = ""
            Dim vAmministratore_SessoPF As String = ""
            Dim vAmministratore_DataNascitaPF As Date = Nothing
            Dim vAmministratore_ComuneNascitaPF As String = ""
            Dim vAmministratore_ProvinciaNascitaPF As String = ""
            Dim vAmministratore_DenominazionePG As String = ""
            Dim vAmministratore_ComunePG As String = ""
            Dim vAmministratore_ProvinciaPG As String = ""

            ' Administrator data comes from the condominium's 770 tax representative, and the
            ' domicile address supplies the municipality and province for a company.
            Dim vAnagraficaRappresentanteFiscale As CAnagrafica = vCondominioGeco.LinkRappresentanteFiscale770.LinkAnagrafica
            Dim vIndirizzoRappresentanteFiscale As CIndirizzo = vAnagraficaRappresentanteFiscale.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Domicilio)
            ' The first address of the condominium is used for the municipality lookup, so the
            ' condominium needs at least one address.
            Dim vIndirizzoPrimarioCondominio As CIndirizzo = vCondominioGeco.Indirizzi(0)

            vAmministratore_CodiceFiscale = vAnagraficaRappresentanteFiscale.CodiceFiscale

            ' A fully numeric tax code is taken as a company's, which fills the company name and
            ' place fields. Any other code fills the individual's surname, name, sex and birth
            ' data.
            If IsNumeric(vAmministratore_CodiceFiscale) Then
                'verifica doppia anche Persona Giuridica

                vAmministratore_DenominazionePG = vAnagraficaRappresentanteFiscale.RagioneSociale
                vAmministratore_ComunePG = vIndirizzoRappresentanteFiscale.Comune
                vAmministratore_ProvinciaPG = vIndirizzoRappresentanteFiscale.Provincia.Trim()

            Else
                'caso INDIVIDUALE
                vAmministratore_CognomePF = vAnagraficaRappresentanteFiscale.Cognome
                vAmministratore_NomePF = vAnagraficaRappresentanteFiscale.Nome
                ' Sex value "1" maps to "M", and every other value, an empty one included, maps to
                ' "F".
                If vAnagraficaRappresentanteFiscale.LinkSesso.Valore = "1" Then
                    vAmministratore_SessoPF = "M"
                Else
                    vAmministratore_SessoPF = "F"
                End If
                vAmministratore_DataNascitaPF = vAnagraficaRappresentanteFiscale.DataNascita
                vAmministratore_ComuneNascitaPF = vAnagraficaRappresentanteFiscale.LuogoNascita
                vAmministratore_ProvinciaNascitaPF = vAnagraficaRappresentanteFiscale.ProvinciaNascita

            End If

            ' The municipality record found from the primary address gives the cadastral code
            ' stored on the head, which also stands in for an empty cadastral section further
            ' down.
            Dim vDatiComune As CFiscali_DatiComune = MainGestoreFiscali.TrovaComune(vIndirizzoPrimarioCondominio.Comune, vIndirizzoPrimarioCondominio.Provincia, "", False)

            Dim vTestaTelematica As CCertificazioneSpeseStraordinarie_Telematica_Testa

            'per ogni testa deve gestire una DATA INIZIO e DATA FINE di validità:
            vTestaTelematica = Me.AggiungiDato_Condominio(pDaGeco.LinkQuotaPersona.LinkEsercizio.LinkCondominio, vCondominioGeco.Nome, vCondominioGeco.CodiceFiscale, vDatiComune.CodiceCatastale,
                                                          vAmministratore_CodiceFiscale, vAmministratore_CognomePF, vAmministratore_NomePF, vAmministratore_DataNascitaPF, vAmministratore_ComuneNascitaPF, vAmministratore_ProvinciaNascitaPF, vAmministratore_SessoPF, vAmministratore_DenominazionePG, vAmministratore_ComunePG, vAmministratore_ProvinciaPG, vDatiComune)

            vCondominioGeco = Nothing

            Dim vInfoRegistrazione As New FunzioniEStampeBralaTix.STRUCT_CertificazioneStraordinaria_InfoRegistrazione

            ' Registration info supplies the start year and payment amounts: transfers, other
            ' amounts, credit assigned, discount, and the obsolete, missing and wrong-account
            ' flags passed to the intervention.
            vInfoRegistrazione = Me.LinkCertificazioneStraordinaria.GetInfoRegistrazione(pDaGeco.LinkCertificazioneRegistrazione)

            ' The intervention code starts from the registration's certification type, and the
            ' global merging rule may add a suffix to it.
            Dim vCodiceIntervento As String = pDaGeco.LinkCertificazioneRegistrazione.LinkRegistrazioneContabile.LinkTipoCertificazioneStraordinaria.Valore

            'serve per distinguere i diversi interventi che possono essere accorpati e certificati come unico intervento
            Select Case MainFiscali_ImpostazioniGlobali.LinkCLPCCiterioAccorpamentoInterventi.Valore.ToUpper()
                Case "ESE"
                    ' "ESE" adds the financial year's Id, so a type code "X" in year record 12
                    ' becomes "X_ESE12" and work from different years is never merged.
                    vCodiceIntervento &= "_ESE" & pDaGeco.LinkCertificazioneRegistrazione.LinkRegistrazioneContabile.LinkEsercizio.Id

                Case "MAI"
                    ' "MAI" adds the registration's Id, so each registration becomes its own
                    ' intervention.
                    vCodiceIntervento &= "_REG" & pDaGeco.LinkCertificazioneRegistrazione.LinkRegistrazioneContabile.Id

                ' "SEMP" leaves the code unchanged, so grouping depends only on the type code. Any
                ' other value also leaves it unchanged and halts only under the debugger.
                Case "SEMP" 'caso standard, non serve aggiungere altro, l'accorpabilità è definita negli interventi
                Case Else
                    'caso anomalo, gestire comunque "nulla"
                    If MainController.IsDebugging Then
                        Stop
                    End If
            End Select

            ' The building progressive stays 0 unless the intervention type is one to be merged,
            ' and in that case the unit computes it from the start year and fiscal year.
            Dim vProgressivoEdificio As Integer = 0

            If Me.LinkCertificazioneStraordinaria.IsInterventoDaAccorparePerCodice(pDaGeco.LinkCertificazioneRegistrazione.LinkRegistrazioneContabile.LinkTipoCertificazioneStraordinaria) Then
                'NON può essere 0, in quanto se = 0 vuol dire NON gestiti dal software
                vProgressivoEdificio = pDaGeco.LinkQuotaPersona.LinkUI.CLPC_GetProgressivoEdificio(vInfoRegistrazione.AnnoInizio, Me.AnnoFiscale)
            End If

            Dim vCodiceIntervento18 As String = ""

            ' The type-18 intervention code is sent only when the registration links one, and
            ' otherwise it is the empty string.
            If AssignedAndSet(pDaGeco.LinkCertificazioneRegistrazione.LinkRegistrazioneContabile.LinkTipoIntervento18) Then
                vCodiceIntervento18 = pDaGeco.LinkCertificazioneRegistrazione.LinkRegistrazioneContabile.LinkTipoIntervento18.Valore
            End If

            Dim vIntervento As CCertificazioneSpeseStraordinarie_Telematica_Intervento = vTestaTelematica.AggiungiDato_Intervento(pDaGeco.LinkCertificazioneRegistrazione, vCodiceIntervento, pDaGeco.LinkCertificazioneRegistrazione.LinkRegistrazioneContabile.LinkTipoCertificazioneStraordinaria, vInfoRegistrazione.AnnoInizio,
                                                                                                                                      vInfoRegistrazione.ImportoBonifici, vInfoRegistrazione.AltriImporti, vInfoRegistrazione.CreditoCeduto, vInfoRegistrazione.ImportoScontato, vInfoRegistrazione.PresenzaTipoPagamentoObsoleto,
                                                                                                                                      vProgressivoEdificio, vCodiceIntervento18, pDaGeco.LinkCertificazioneRegistrazione.LinkRegistrazioneContabile.Superbonus, vInfoRegistrazione.PresenzaTipoPagamentoeMancante, vInfoRegistrazione.PresenzaPagamentoSuContoErrato,
                                                                                                                                      pDaGeco.LinkCertificazioneRegistrazione.LinkRegistrazioneContabile.GetPercentualeSuperbonus)

            Dim vSezione As String = pDaGeco.LinkQuotaPersona.LinkUI.GetSezione.Trim
            Dim vFoglio As String = pDaGeco.LinkQuotaPersona.LinkUI.GetFoglio().Trim()
            Dim vMappale As String = pDaGeco.LinkQuotaPersona.LinkUI.GetMappale().Trim()
            Dim vEstensioneMappale As String = pDaGeco.LinkQuotaPersona.LinkUI.GetEstensioneParticella().Trim()

            ' With separator "-", a subalterno "12-B " becomes "12". With no separator, or one
            ' that is not found, only the surrounding spaces are trimmed.
            Dim vSubalterno As String = pDaGeco.LinkQuotaPersona.LinkUI.Subalterno
            If SeparatoreSubalterno <> "" Then
                i = vSubalterno.IndexOf(SeparatoreSubalterno)
                If i <> -1 Then vSubalterno = vSubalterno.Substring(0, i).Trim()
            End If
            vSubalterno = vSubalterno.Trim()

            ' When the unit has no section and the global option is on, the head's cadastral
            ' municipality code fills the section.
            If vSezione = "" AndAlso MainFiscali_ImpostazioniGlobali.CLPC_UsaComuneCatastaleInSezione Then
                vSezione = vTestaTelematica.Condominio_CodiceCatastale
            End If

            ' The unit's Id, converted to text, is the key of the unit record under the
            ' intervention.
            Dim vCodiceUI As String = pDaGeco.LinkQuotaPersona.LinkUI.Id

            Dim vDatoUI As CCertificazioneSpeseStraordinarie_Telematica_UI = vIntervento.AggiungiDato_UI(pDaGeco.LinkQuotaPersona.LinkUI,
                                                                                                         vCodiceUI, pDaGeco.LinkQuotaPersona.LinkUI.Accatastato,
                                                                                                         vSezione, vFoglio, vMappale, vEstensioneMappale,
                                                                                                         vSubalterno, pDaGeco.LinkQuotaPersona.LinkUI.LinkTipoCatastale, pDaGeco.LinkQuotaPersona.LinkUI.LinkTipoAbitativo,
                                                                                                         pDaGeco.LinkQuotaPersona.LinkUI.AccatastamentoData, pDaGeco.LinkQuotaPersona.LinkUI.AccatastamentoNumero, pDaGeco.LinkQuotaPersona.LinkUI.AccatastamentoProvincia, 0)

            Dim vDataInizio As Date = CDate("01/01/" & AnnoFiscale)
            Dim vDataFine As Date = CDate("31/12/" & AnnoFiscale)

            ' The quota's end date is the reference date for finding the subjects. If it falls in
            ' a year after the certification's fiscal year, it is clamped to 31 December of this
            ' instance's fiscal year.
            Dim vDataRiferimento As Date = pDaGeco.LinkQuotaPersona.DataFine
            If vDataRiferimento.Year > mCertificazioneStraordinaria.AnnoFiscale Then
                vDataRiferimento = vDataFine
            End If

            'le quote vengono accorpate in un unico pacchetto di dati
            Dim vPassaggi As CPerCollection = pDaGeco.LinkQuotaPersona.GetPonteQuoteUI_DetrazioneLavoriComuni(vDataRiferimento)
            Dim vPQUI As CPonteQuotaUI
            Dim vTipologiaSoggettoInvio As String
            Dim vCodiceFiscale As String, vIsVersato As Boolean
            ' The running total of the percentages decides whether a remainder detail is needed
            ' once the loop ends.
            Dim vSommaPercentuali As Decimal = 0, vSpesaSoggetto As Decimal, vVersatoSoggetto As Decimal

            ' Catalogue value "0" is the default subject type for bridge rows that name none.
            Dim vTipologiaDefault As CCatalogo = MainDB().TrovaCollezioneGlobale("TipologiaSoggettoLavoriPartiComuni").TrovaIlPrimoDalValoreDelCampo("Valore", "0") 'condominio

            For Each vPQUI In vPassaggi

                If AssignedAndSet(vPQUI.LinkTipologiaSoggettoDetrazionePartiComuni) Then
                    vTipologiaSoggettoInvio = vPQUI.LinkTipologiaSoggettoDetrazionePartiComuni.Valore
                Else
                    vTipologiaSoggettoInvio = vTipologiaDefault.Valore
                End If

                ' A missing or invalid tax code is replaced by a visible marker carrying the
                ' record Id or the wrong code, so the detail stays traceable in the output and the
                ' log.
                vCodiceFiscale = vPQUI.LinkAnagrafica.CodiceFiscale

                If vCodiceFiscale = "" Then
                    'Mentre codice fiscale azienda è obbligo fiscale e quindi obbligatorio per l'azienda gestirlo, per i condomini non è detto.
                    'Se il codice fiscale non c'è segnalare una condizione specifica: ovvero condominio senza codice fiscale: *** C.F. MANCANTE *** 
                    vCodiceFiscale = " *** C.F. mancante ***  (id " & vPQUI.LinkAnagrafica.Id & ")"
                Else
                    'qui verifichiamo anche che il codice fiscale NON sia sbagliato 
                    If Not ValidazioneCodiceFiscale(vCodiceFiscale) Then
                        vCodiceFiscale = " *** C.F. errato ***  (" & vPQUI.LinkAnagrafica.CodiceFiscale & ")"
                    End If
                End If

                vSommaPercentuali += vPQUI.PercentualeDetrazionePartiComuni

                ' Each subject's share is the split times its percentage. For Spesa 1000, Versato
                ' 600 and 60%, the share is 600 spent and 360 paid.
                vSpesaSoggetto = (pDaGeco.Spesa * vPQUI.PercentualeDetrazionePartiComuni) / 100
                vVersatoSoggetto = (pDaGeco.Versato * vPQUI.PercentualeDetrazionePartiComuni) / 100

                vIsVersato = False
                If MainFiscali_ImpostazioniGlobali.CLPC_ImpostaTuttiVersati Then
                    'nell'XML i contributi devono essere indicati come se TUTTI fossero stati versati
                    vIsVersato = True
                Else
                    'caso standard, il contributo è versato nell'XML solo se risulta come pagato
                    vIsVersato = (vVersatoSoggetto >= vSpesaSoggetto)
                End If

                ' Shares worth zero are not recorded as details.
                If vSpesaSoggetto <> 0 Then vDatoUI.AggiungiDato_Dettaglio(vPQUI, _
                                                                           vPQUI.LinkAnagrafica.RagioneSociale, vCodiceFiscale, _
                                                                           vTipologiaSoggettoInvio, vIsVersato, vSpesaSoggetto, _
                                                                           vVersatoSoggetto)
            Next

            ' A remainder detail takes the part not assigned to anyone. With owners at 60% and 30%
            ' on Spesa 1000, the remaining 10% gives a detail with no subject, type "0", not paid,
            ' spent 100. If the percentages add up to more than 100, the remainder and its amounts
            ' are negative.
            If vSommaPercentuali <> 100 Then

                vSpesaSoggetto = (pDaGeco.Spesa * (100 - vSommaPercentuali)) / 100
                vVersatoSoggetto = (pDaGeco.Versato * (100 - vSommaPercentuali)) / 100

                If vSpesaSoggetto <> 0 Then vDatoUI.AggiungiDato_Dettaglio(Nothing, _
                                                "", "", "0", False, _
                                                vSpesaSoggetto, vVersatoSoggetto)
            End If
        End If
        Return True

    End Function

    ''' <summary>
    ''' Overload taking a row of strings. It returns True and adds nothing.
    ''' </summary>
    Public Function AggiungiDato(ByVal pRigaExcel() As String) As Boolean

        Return True

    End Function


    ''' <summary>
    ''' Returns the head whose Condominio_Codice_Fiscale matches or creates one. The name, cadastral
    ''' code, municipality and administrator fields are written only on creation, so the first split
    ''' of a condominium sets them.
    ''' </summary>
    Private Function AggiungiDato_Condominio(ByVal pCondominioDaGeco As CCondominio,
                                             ByVal pCondominio_Nome As String, ByVal pCondominio_CF As String, ByVal pCondominio_CodiceCatastale As String,
                                             ByVal pAmministratore_CF As String, ByVal pAmministratore_CognomePF As String, ByVal pAmministratore_NomePF As String, ByVal pAmministratore_DataNascitaPF As Date, ByVal pAmministratore_ComuneNascitaPF As String, ByVal pAmministratore_ProvinciaNascitaPF As String, ByVal pAmministratore_SessoPF As String,
                                             ByVal pAmministratore_DenominazionePG As String, ByVal pAmministratore_ComunePG As String, ByVal pAmministratore_ProvinciaPG As String,
                                             pDatiComune As CFiscali_DatiComune) As CCertificazioneSpeseStraordinarie_Telematica_Testa

        Dim vCondominio As CCertificazioneSpeseStraordinarie_Telematica_Testa

        vCondominio = Me.Teste.TrovaIlPrimoDalValoreDelCampo("Condominio_Codice_Fiscale", pCondominio_CF)

        If vCondominio Is Nothing Then

            vCondominio = CType(Me.Teste.AggiungiNuovo(Nothing), CCertificazioneSpeseStraordinarie_Telematica_Testa)

            vCondominio.Condominio_CodiceFiscale = pCondominio_CF
            vCondominio.Condominio_Nome = pCondominio_Nome
            vCondominio.Condominio_CodiceCatastale = pCondominio_CodiceCatastale

            vCondominio.Condominio_DatiComune = pDatiComune

            vCondominio.Amministratore_CodiceFiscale = pAmministratore_CF
            vCondominio.Amministratore_CognomePF = pAmministratore_CognomePF
            vCondominio.Amministratore_NomePF = pAmministratore_NomePF

            vCondominio.Amministratore_DataNascitaPF = pAmministratore_DataNascitaPF
            vCondominio.Amministratore_SessoPF = pAmministratore_SessoPF
            vCondominio.Amministratore_Comune_NascitaPF = pAmministratore_ComuneNascitaPF
            vCondominio.Amministratore_Provincia_NascitaPF = pAmministratore_ProvinciaNascitaPF

            vCondominio.Amministratore_DenominazionePG = pAmministratore_DenominazionePG
            vCondominio.Amministratore_ComunePG = pAmministratore_ComunePG
            vCondominio.Amministratore_ProvinciaPG = pAmministratore_ProvinciaPG

            vCondominio.LinkCondominio = pCondominioDaGeco
        End If

        Return vCondominio
    End Function


    ''' <summary>
    ''' Returns the linked condominium only when there is exactly one head and that head has a link.
    ''' Otherwise it returns Nothing.
    ''' </summary>
    Public Function GetCondominio() As CCondominio

        Dim vTestaTelematica As CCertificazioneSpeseStraordinarie_Telematica_Testa

        '..CHIARMENTE funziona SOLO con 1 condominio qui in automatico !!! 
        If Me.Teste.Count = 1 Then
            'al momento poter gestire SOLO un condominio a coppia !!!!!

            vTestaTelematica = Me.Teste.Item(0)

            If AssignedAndSet(vTestaTelematica.LinkCondominio) Then
                Return vTestaTelematica.LinkCondominio
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Same single-head rule. It returns the linked condominium's Codice, or "" with zero heads,
    ''' several heads or no link.
    ''' </summary>
    Public Function GetCodiceCondominio() As String

        Dim vTestaTelematica As CCertificazioneSpeseStraordinarie_Telematica_Testa

        '..CHIARMENTE funziona SOLO con 1 condominio qui in automatico !!! 
        If Me.Teste.Count = 1 Then
            'al momento poter gestire SOLO un condominio a coppia !!!!!

            vTestaTelematica = Me.Teste.Item(0)

            If AssignedAndSet(vTestaTelematica.LinkCondominio) Then
                Return vTestaTelematica.LinkCondominio.Codice
            End If
        End If

        Return ""
    End Function


    ''' <summary>
    ''' With a single head it returns the linked condominium's tax code, or the code stored on the
    ''' head when no link exists. With zero or several heads it returns "".
    ''' </summary>
    Public Function GetCodiceFiscaleCondominio() As String

        Dim vTestaTelematica As CCertificazioneSpeseStraordinarie_Telematica_Testa

        '..CHIARMENTE funziona SOLO con 1 condominio qui in automatico !!! 
        If Me.Teste.Count = 1 Then
            'al momento poter gestire SOLO un condominio a coppia !!!!!

            vTestaTelematica = Me.Teste.Item(0)

            If AssignedAndSet(vTestaTelematica.LinkCondominio) Then
                Return vTestaTelematica.LinkCondominio.CodiceFiscale
            Else
                Return vTestaTelematica.Condominio_CodiceFiscale
            End If
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Same single-head rule and fallback as above, applied to the condominium name.
    ''' </summary>
    Public Function GetNomeCondominio() As String

        Dim vTestaTelematica As CCertificazioneSpeseStraordinarie_Telematica_Testa

        '..CHIARMENTE funziona SOLO con 1 condominio qui in automatico !!! 
        If Me.Teste.Count = 1 Then
            'al momento poter gestire SOLO un condominio a coppia !!!!!

            vTestaTelematica = Me.Teste.Item(0)

            If AssignedAndSet(vTestaTelematica.LinkCondominio) Then
                Return vTestaTelematica.LinkCondominio.Nome
            Else
                Return vTestaTelematica.Condominio_Nome
            End If
        End If

        Return ""
    End Function


    ''' <summary>
    ''' Shows the log only when it has messages. In non-modal mode the main form is passed as the
    ''' owner, and in modal mode no owner is passed. The caption adds the condominium name when
    ''' there is one.
    ''' </summary>
    Public Sub MostraLog_VerificaDatiInvio(Optional pModale As Boolean = False)

        If Me.LOG.Count > 0 Then

            Dim vNomeCondominio As String = GetNomeCondominio()

            Dim vForm As Form = Nothing

            If pModale = False Then
                vForm = MainController.MainForm
            End If

            Dim vFrm As New frmMessaggio

            vFrm.Carica(eTipoFrmMessaggio.Generico, Me.LOG, "VERIFICA DATI PER INVIO TELEMATICO", _
                        "", "Risultato verifica", "Dettagli", vForm, Txt_ConcatenaStringa(vNomeCondominio, "Verifica certificazione straordinaria"), , , , , , , False)

        End If
    End Sub


    ''' <summary>
    ''' Rebuilds LOG as a cost estimate and shows it. The title is built from the condominium name
    ''' and tax code, which stay empty unless there is exactly one head.
    ''' </summary>
    Public Sub MostraPreventivo()

        Dim vTitolo As String

        ' È IL FALSE PERCHÈ DEVE DIRE NO AL BOTTONE DI GENERAZIONE (ma se fosse true sarebbe sì...)
        Dim vItem = New CCmbItem("Generazione ed invio file", False)

        If Not vItem Is Nothing Then

            vTitolo = Txt_ConcatenaStringa("Preventivo file telematico CLPC", GetNomeCondominio(), " - ")
            vTitolo = Txt_ConcatenaStringa(vTitolo, GetCodiceFiscaleCondominio(), " C.F. ")

            ' The estimate replaces any earlier verification messages.
            LOG.Clear()

            ' Per-head totals and cost lines appear only when there are several condominiums. With
            ' one condominium only the overall lines are logged.
            Me.GetTotaliDaInviare(vItem.Chiave, , True, vTitolo, Me.Teste.Count > 1)

            If LOG.Count > 0 Then
                Dim vFrm As New frmMessaggio

                vFrm.Carica(eTipoFrmMessaggio.Generico, LOG, vTitolo.ToUpper, _
                            "", "Costo del servizio", "Dettagli", MainController.MainForm, Txt_ConcatenaStringa("Preventivo CLPC", GetCodiceCondominio(), " - "), , , , , , , False)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs the full pre-submission check and returns True only when no head failed. LOG is rebuilt
    ''' from scratch: counts and fiscal year first, then condominiums with nothing to certify, then
    ''' payment date warnings, then each head's checks and optional per-person summary, then overall
    ''' totals when there are several heads.
    ''' </summary>
    Public Function VerificaInvioTelematico(Optional ByRef pRisultatoVerifica As List(Of Object) = Nothing, Optional pIncludiRiepilogoPersonale As Boolean = False, Optional pSegnalaCFPersonaliErrati As Boolean = False, Optional pVerificaModelloCIR As Boolean = False) As Boolean

        Dim vTestaTelematica As CCertificazioneSpeseStraordinarie_Telematica_Testa

        Dim vGruppoLogVerifica As String = "Verifica dati certificazione"
        Dim vDescrizioneSoggetto As String
        Dim vGruppoLogTeste As String

        Dim vResult As Boolean

        ' A missing result list is replaced by a local one, and every head adds its checks to the
        ' same list in turn.
        Dim vRisultatoVerifica As List(Of Object) = pRisultatoVerifica
        If vRisultatoVerifica Is Nothing Then vRisultatoVerifica = New List(Of Object)

        LOG.Clear()

        LOG.Add(New CMessaggio(My.Resources.Lvw_Info16, "Condomini che devono inviare la certificazione: " & Me.Teste.Count, vGruppoLogVerifica))
        LOG.Add(New CMessaggio(My.Resources.Lvw_Info16, "Anno fiscale: " & Me.AnnoFiscale, vGruppoLogVerifica))

        If Not Me.LinkCertificazioneStraordinaria Is Nothing Then
            'qui diamo errore per ogni condominio che non genera la certificazione

            For Each vCondominio As CCondominio In Me.LinkCertificazioneStraordinaria.Condomini
                Dim vLocalTrovato As Boolean = False
                For Each vTestaTelematica In Me.Teste
                    If vCondominio.CodiceFiscale = vTestaTelematica.Condominio_CodiceFiscale Then vLocalTrovato = True
                Next
                If Not vLocalTrovato Then
                    LOG.Add(New CMessaggio(My.Resources.Lvw_Warning16, vCondominio.Nome & ": nessuna certificazione da inviare", "Condomini da non certificare"))
                End If
            Next

        End If

        If Not Me.LinkCertificazioneStraordinaria Is Nothing Then
        ' Warns for each payment whose value-date year differs from its operation-date year,
        ' grouped under the condominium's description and tax code.
        For Each vPagamentoNonTrattabile As CRegistrazioneContabile_Pagamento In Me.LinkCertificazioneStraordinaria.GetPagamentiAnnoDataValutaDiversoAnnoDataOperazione

            Dim vTestoPagamento As String

            vTestoPagamento = vPagamentoNonTrattabile.LinkRegistrazioneContabile.LinkEsercizio.LinkCondominio.SysDescrizioneBreve &
                              " - C.F. " & vPagamentoNonTrattabile.LinkRegistrazioneContabile.LinkEsercizio.LinkCondominio.CodiceFiscale

            ' The first text built is used as the message group, and the message body is replaced
            ' once the details are composed.
            Dim vMessaggio As New CMessaggio(My.Resources.Lvw_Warning16, "", vTestoPagamento)

            vTestoPagamento = vPagamentoNonTrattabile.LinkRegistrazioneContabile.LinkEsercizio.Nome &
                              " - data operazione " & FormattaData(vPagamentoNonTrattabile.Data, eTipoFormatoData.eTFD_Italiano) &
                              " - data valuta " & FormattaData(vPagamentoNonTrattabile.DataValuta, eTipoFormatoData.eTFD_Italiano)

            If vPagamentoNonTrattabile.LinkRegistrazioneContabile.Numero <> 0 Then
                vTestoPagamento &= " - rif. spesa " & vPagamentoNonTrattabile.LinkRegistrazioneContabile.Numero
            End If

            vTestoPagamento = Txt_ConcatenaStringa(vTestoPagamento, vPagamentoNonTrattabile.LinkRegistrazioneContabile.Descrizione, " - ")

            vTestoPagamento &= vbCrLf

            ' A value date outside the fiscal year means the payment is left out, and it is
            ' flagged with the red warning. A value date inside the fiscal year means the payment
            ' is kept despite the operation date, and it gets the normal warning.
            If vPagamentoNonTrattabile.DataValuta.Year <> Me.AnnoFiscale Then
                vTestoPagamento &= "L'anno della ""data operazione"" è compreso nell'anno fiscale di riferimento ma la ""data valuta"" non è coerente" & vbCrLf
                vTestoPagamento &= "con l'anno fiscale della dichiarazione: questo pagamento NON sarà incluso nella certificazione"
                vMessaggio.Icona = My.Resources.Lvw_WarningRed16
            Else
                vTestoPagamento &= "Questo pagamento è stato incluso nella certificazione anche se la ""data operazione"" non è coerente con l'anno fiscale di riferimento"
                vMessaggio.Icona = My.Resources.Lvw_Warning16
            End If

            vMessaggio.Testo = vTestoPagamento
            vMessaggio.Oggetto = vPagamentoNonTrattabile.LinkRegistrazioneContabile

            LOG_AggiungiMessaggio(LOG, vMessaggio)

        Next
        End If

        Dim vTotaliComplessivi As New CCertificazioneSpeseStraordinarie_Telematica_TotaliDaInviare

        For Each vTestaTelematica In Me.Teste

            'prima aggiorna LOG e poi aggiunge le righe di riepilogo nominativo/comunicazione
            vGruppoLogTeste = vTestaTelematica.GetGruppoLog

            ' A single failing head makes the whole verification fail, but the loop goes on so
            ' every head adds its messages.
            If Not vTestaTelematica.VerificaInvioTelematico(vRisultatoVerifica, True, vGruppoLogTeste, pSegnalaCFPersonaliErrati, pVerificaModelloCIR) Then
                vResult = True
            End If

            ' The optional summary lists each person in upper case with a count of communications,
            ' then one line per communication.
            If pIncludiRiepilogoPersonale Then

                Dim vCollRiepilogoNominativi As CPerCollection = vTestaTelematica.GetDettagliNominativoComunicazioni
                Dim vNominativo As CCertificazioneSpeseStraordinarie_Telematica_RiepilogoNominativo
                Dim vComunicazione As CCertificazioneSpeseStraordinarie_Telematica_RiepilogoNominativoComunicazione

                If vCollRiepilogoNominativi.Count > 0 Then
                    For Each vNominativo In vCollRiepilogoNominativi
                        vDescrizioneSoggetto = vNominativo.GetRiferimentoNominativo.ToUpper & " (" & FunzioniGlobali.Txt_SingolarePlurale(vNominativo.Comunicazioni.Count, "comunicazione", "comunicazioni") & ")"
                        LOG.Add(New CMessaggio(Nothing, vDescrizioneSoggetto, vGruppoLogTeste))

                        For Each vComunicazione In vNominativo.Comunicazioni

                            vDescrizioneSoggetto = vComunicazione.Riferimento

                            Dim vImmagine As Bitmap

                            ' For special situations the icon and wording depend on whether credit
                            ' was ceded. For ordinary ones they depend on whether the deduction is
                            ' possible. A negative answer gives the warning icon and the "NON
                            ' assegnata" label.
                            If vComunicazione.SituazioneParticolare Then
                                If vComunicazione.CreditoCeduto Then
                                    vDescrizioneSoggetto = "   - Ripartizione spesa - " & vDescrizioneSoggetto
                                    vImmagine = My.Resources.Lvw_Ok16
                                Else
                                    vDescrizioneSoggetto = "   - Ripartizione spesa NON assegnata - " & vDescrizioneSoggetto
                                    vImmagine = My.Resources.Lvw_Warning16
                                End If

                            Else
                                If vComunicazione.DetrazionePossibile Then
                                    vImmagine = My.Resources.Lvw_Ok16
                                    vDescrizioneSoggetto = "   - Ripartizione spesa - " & vDescrizioneSoggetto
                                Else
                                    vDescrizioneSoggetto = "   - Ripartizione spesa NON assegnata - " & vDescrizioneSoggetto
                                    vImmagine = My.Resources.Lvw_Warning16
                                End If

                            End If

                            LOG.Add(New CMessaggio(vImmagine, vDescrizioneSoggetto, vGruppoLogTeste))
                        Next
                    Next

                End If

            End If
        Next

        ' With more than one condominium the overall totals are appended under the verification
        ' group. Cost lines and per-head lines are suppressed here.
        If Me.Teste.Count > 1 Then
            Me.GetTotaliDaInviare(True, True, False, vGruppoLogVerifica, False)
        End If

        Return Not vResult
    End Function

    ''' <summary>
    ''' Adds up the totals of every head and optionally logs them. Each head gets its own log flags
    ''' only when pMostraLogTeste is set, and the licence and fiscal-year header is logged when
    ''' either flag is on.
    ''' </summary>
    Public Function GetTotaliDaInviare(ByVal pSoloGenerazione As Boolean, Optional ByVal pAggiornaLogTotali As Boolean = True, Optional ByVal pAggiornaLogCosto As Boolean = False, Optional ByVal pGruppoLog As String = "", Optional pMostraLogTeste As Boolean = True) As CCertificazioneSpeseStraordinarie_Telematica_TotaliDaInviare

        Dim vTestaTelematica As CCertificazioneSpeseStraordinarie_Telematica_Testa
        Dim vTotali As New CCertificazioneSpeseStraordinarie_Telematica_TotaliDaInviare
        Dim vTotaliTemp As New CCertificazioneSpeseStraordinarie_Telematica_TotaliDaInviare

        If pAggiornaLogCosto Or pAggiornaLogTotali Then

            ' Le prime due righe necessitono solo per la stampa del preventivo
            LOG.Add(New CMessaggio(My.Resources.Lvw_Info16, "Licenza " & MainInstaller.AnagraficaStudio.CodiceCliente & " - " & MainInstaller.AnagraficaStudio.RagioneSociale, pGruppoLog))
            LOG.Add(New CMessaggio(My.Resources.Lvw_Info16, "Dettagli CLPC - anno fiscale " & Me.AnnoFiscale, pGruppoLog))

        End If

        For Each vTestaTelematica In Me.Teste
            ' The reference passed to each head is "name - tax code", so its lines can be told
            ' apart in the log.
            vTotaliTemp = vTestaTelematica.GetTotaliDaInviare(pSoloGenerazione, pAggiornaLogTotali And pMostraLogTeste, pAggiornaLogCosto And pMostraLogTeste, vTestaTelematica.Condominio_Nome & " - " & vTestaTelematica.Condominio_CodiceFiscale)

            vTotali.TotaleInterventi += vTotaliTemp.TotaleInterventi
            ' TotaleUI_Coinvolte is added up and returned, but the summary lines do not show it.
            vTotali.TotaleUI_Coinvolte += vTotaliTemp.TotaleUI_Coinvolte
            vTotali.TotaleUI_AbitativeENon += vTotaliTemp.TotaleUI_AbitativeENon
            vTotali.TotaleCF += vTotaliTemp.TotaleCF
            vTotali.TotaleComunicazioni += vTotaliTemp.TotaleComunicazioni
            vTotali.TotaleSituazioniParticolari += vTotaliTemp.TotaleSituazioniParticolari

            vTotali.Costo += vTotaliTemp.Costo
        Next

        ' The condominium count line appears only with several heads, followed by the four summary
        ' lines.
        If pAggiornaLogTotali Then

            If Me.Teste.Count > 1 Then
                LOG.Add(New CMessaggio(My.Resources.Lvw_Info16, "n. condomini: " & Me.Teste.Count, pGruppoLog))
            End If

            AggiornaLogConRiepilogoTotali(pGruppoLog, vTotali)

        End If

        If pAggiornaLogCosto Then
            AggiornaLogConCostoServizio(pGruppoLog, vTotali.Costo)
        End If

        Return vTotali
    End Function


    ''' <summary>
    ''' Writes four summary lines to LOG. With pInserisciAllInizio they go before the first message
    ''' of pGruppoLog, and otherwise, or when the group is absent, they go at the end.
    ''' </summary>
    Public Sub AggiornaLogConRiepilogoTotali(ByVal pGruppoLog As String, ByVal pTotaliDaInviare As CCertificazioneSpeseStraordinarie_Telematica_TotaliDaInviare, Optional pInserisciAllInizio As Boolean = False)

        Dim vTestoTotaliRighe As String
        Dim vMessaggio As CMessaggio
        Dim vInizioLogCertificazioni As Integer = -1
        Dim vIndice As Integer

        If pInserisciAllInizio Then
            'cerchiamo nel LOG il punto di inizio del gruppo
            For vIndice = 0 To Me.LOG.Count - 1
                vMessaggio = Me.LOG(vIndice)
                If vMessaggio.Gruppo = pGruppoLog Then
                    vInizioLogCertificazioni = vIndice
                    Exit For
                End If
            Next
        End If
        ' If LOG has 3 messages and the group is not found, the insertion index is 3.
        If vInizioLogCertificazioni = -1 Then
            'se inizio log da inserire NON trovato, lo aggiunge in coda
            vInizioLogCertificazioni = Me.LOG.Count
        End If

        vTestoTotaliRighe = "n. totale comunicazioni da inviare all'AdE: " & pTotaliDaInviare.TotaleComunicazioni & " (di cui " & pTotaliDaInviare.TotaleSituazioniParticolari & " riguardanti ""situazioni particolari"" per importi non detraibili o cessioni del credito)"
        vMessaggio = New CMessaggio(My.Resources.Lvw_Info16, vTestoTotaliRighe, pGruppoLog)
        ' Every line is inserted at the same index, so later inserts push earlier ones down. The
        ' final order is interventions, units, tax codes, communications, the reverse of the code
        ' order.
        Me.LOG.Insert(vInizioLogCertificazioni, vMessaggio)

        vTestoTotaliRighe = "n. codici fiscali personali validi: " & pTotaliDaInviare.TotaleCF
        vMessaggio = New CMessaggio(My.Resources.Lvw_Info16, vTestoTotaliRighe, pGruppoLog)
        Me.LOG.Insert(vInizioLogCertificazioni, vMessaggio)

        vTestoTotaliRighe = "n. unità (abitative e non, escluse pertinenze) nel condominio: " & pTotaliDaInviare.TotaleUI_AbitativeENon
        vMessaggio = New CMessaggio(My.Resources.Lvw_Info16, vTestoTotaliRighe, pGruppoLog)
        Me.LOG.Insert(vInizioLogCertificazioni, vMessaggio)

        vTestoTotaliRighe = "n. interventi: " & pTotaliDaInviare.TotaleInterventi
        vMessaggio = New CMessaggio(My.Resources.Lvw_Info16, vTestoTotaliRighe, pGruppoLog)
        Me.LOG.Insert(vInizioLogCertificazioni, vMessaggio)

    End Sub

    ''' <summary>
    ''' Appends one cost line formatted as currency followed by "+ IVA". LOG_AggiungiMessaggio adds
    ''' it to this instance's LOG.
    ''' </summary>
    Public Sub AggiornaLogConCostoServizio(ByVal pGruppoLog As String, ByVal pCostoServizio As Decimal)

        Dim vTestoTotaliRighe As String = "Costo del servizio: " & FormattaValuta(pCostoServizio, True) & " + IVA"
        Dim vMessaggio As New CMessaggio(My.Resources.Lvw_Info16, vTestoTotaliRighe, pGruppoLog)

        LOG_AggiungiMessaggio(LOG, vMessaggio)

    End Sub

End Class
