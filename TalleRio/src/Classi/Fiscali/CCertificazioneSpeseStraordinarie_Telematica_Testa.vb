''' <summary>
''' The head of the bonus-expense certification of one condominium: the condominium and its
''' administrator (person or company), with the interventions certified.
''' </summary>
Public Class CCertificazioneSpeseStraordinarie_Telematica_Testa
    Inherits CVirtualElement

    ''' <summary>
    ''' The certification being built; a head added to it without a link to its certification takes
    ''' this one (see CCertificazioneSpeseStraordinarie.CreaCertificazioneTelematica).
    ''' </summary>
    <ThreadStatic> Friend Shared TelematicaInCostruzione As CCertificazioneSpeseStraordinarie_Telematica

    ''' <summary>
    ''' Filled on the first call to Interventi, because the detail is registered with
    ''' AutoCaricamento off.
    ''' </summary>
    Private mInterventi As CPerDetails
    ''' <summary>
    ''' Held only in this instance; it is not one of the fields declared in ElencoCampi.
    ''' </summary>
    Private mDatiComune As CFiscali_DatiComune
    ''' <summary>
    ''' For each intervention, the ids of the accounting registrations whose amounts were already
    ''' added. It lives only in this instance, so an intervention met for the first time starts with
    ''' an empty list.
    ''' </summary>
    Private ReadOnly mRegistrazioniPerIntervento As New Dictionary(Of CCertificazioneSpeseStraordinarie_Telematica_Intervento, List(Of Integer))

    ''' <summary>
    ''' Declares the persisted fields: links to the certification and the condominium, the
    ''' condominium data, and the administrator either as a natural person (_PF fields) or as a
    ''' legal person (_PG fields).
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeSingolo = "Condominio CLPC"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Certificazione_Straordinaria_Telematica", PerFieldType.ftInteger, GetType(CCertificazioneSpeseStraordinarie_Telematica), "", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Condominio_Codice_Fiscale", PerFieldType.ftString, 16, False, True, "", Nothing, "C.F. condominio", Nothing, "")
            .CreaEAggiungiCampo("Condominio_Nome", PerFieldType.ftString, -1, False, True, "", Nothing, "Condominio", Nothing, "")
            .CreaEAggiungiCampo("Condominio_Codice_Catastale", PerFieldType.ftString, 4, False, True, "", Nothing, "Codice catastale", Nothing, "")
            .CreaEAggiungiCampo("Amministratore_Codice_Fiscale", PerFieldType.ftString, 16, False, True, "", Nothing, "C.F. amministratore", Nothing, "")
            .CreaEAggiungiCampo("Amministratore_Cognome_PF", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Amministratore_Nome_PF", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
            ' The birth date defaults to "null", unlike the string fields, which default to empty.
            .CreaEAggiungiCampo("Amministratore_Data_Nascita_PF", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Amministratore_Comune_Nascita_PF", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Amministratore_Provincia_Nascita_PF", PerFieldType.ftString, 2, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Amministratore_Sesso_PF", PerFieldType.ftString, 1, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Amministratore_Denominazione_PG", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Amministratore_Comune_PG", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Amministratore_Provincia_PG", PerFieldType.ftString, 2, False, True, "", Nothing, "", Nothing, "")
        End With
    End Sub

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        ' Registers the "Interventi" detail joined on Id_Testa = this head's Id. Because
        ' AutoCaricamento is false, the detail is loaded only when Interventi() asks for it by
        ' name.
        MyBase.DoLoadDetails(vSender)
        Dim lJoins As New CPerListaJoins
        lJoins.Add(New CPerJoin("Id_Testa", getCampo("Id")))
        CType(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CCertificazioneSpeseStraordinarie_Telematica_Intervento), lJoins, "Interventi", False).AutoCaricamento = False
    End Sub

    Public Function Interventi() As CPerDetails
        ' Loads the detail by name on the first call only, then returns the cached collection.
        If Not Assigned(mInterventi) Then ElencoDettagli.CaricaDalNome(mInterventi, "Interventi")
        Return mInterventi
    End Function

#Region "Dati"

    Public Property LinkCertificazioneStraordinariaTelematica As CCertificazioneSpeseStraordinarie_Telematica
        Get
            ' With no stored link, the getter falls back to the certification being built on this
            ' thread and stores it in the link field. Later reads then keep it even after
            ' TelematicaInCostruzione is cleared.
            Dim lRit As CCertificazioneSpeseStraordinarie_Telematica = DirectCast(getCampo("Id_Certificazione_Straordinaria_Telematica"), CPerLinkField).LinkedElement
            If lRit Is Nothing AndAlso TelematicaInCostruzione IsNot Nothing Then
                lRit = TelematicaInCostruzione
                DirectCast(getCampo("Id_Certificazione_Straordinaria_Telematica"), CPerLinkField).LinkedElement = lRit
            End If
            Return lRit
        End Get
        Set(value As CCertificazioneSpeseStraordinarie_Telematica)
            DirectCast(getCampo("Id_Certificazione_Straordinaria_Telematica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Condominio_DatiComune As CFiscali_DatiComune
        Get
            Return mDatiComune
        End Get
        Set(value As CFiscali_DatiComune)
            mDatiComune = value
        End Set
    End Property

    Public Property Condominio_CodiceFiscale As String
        Get
            Return getCampo("Condominio_Codice_Fiscale").AsString
        End Get
        Set(value As String)
            getCampo("Condominio_Codice_Fiscale").AsString = value
        End Set
    End Property

    Public Property Condominio_Nome As String
        Get
            Return getCampo("Condominio_Nome").AsString
        End Get
        Set(value As String)
            getCampo("Condominio_Nome").AsString = value
        End Set
    End Property

    Public Property Condominio_CodiceCatastale As String
        Get
            Return getCampo("Condominio_Codice_Catastale").AsString
        End Get
        Set(value As String)
            getCampo("Condominio_Codice_Catastale").AsString = value
        End Set
    End Property

    Public Property Amministratore_CodiceFiscale As String
        Get
            Return getCampo("Amministratore_Codice_Fiscale").AsString
        End Get
        Set(value As String)
            getCampo("Amministratore_Codice_Fiscale").AsString = value
        End Set
    End Property

    Public Property Amministratore_CognomePF As String
        Get
            Return getCampo("Amministratore_Cognome_PF").AsString
        End Get
        Set(value As String)
            getCampo("Amministratore_Cognome_PF").AsString = value
        End Set
    End Property

    Public Property Amministratore_NomePF As String
        Get
            Return getCampo("Amministratore_Nome_PF").AsString
        End Get
        Set(value As String)
            getCampo("Amministratore_Nome_PF").AsString = value
        End Set
    End Property

    Public Property Amministratore_DataNascitaPF As Date
        Get
            Return getCampo("Amministratore_Data_Nascita_PF").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Amministratore_Data_Nascita_PF").AsDateTime = value
        End Set
    End Property

    Public Property Amministratore_Comune_NascitaPF As String
        Get
            Return getCampo("Amministratore_Comune_Nascita_PF").AsString
        End Get
        Set(value As String)
            getCampo("Amministratore_Comune_Nascita_PF").AsString = value
        End Set
    End Property

    Public Property Amministratore_Provincia_NascitaPF As String
        Get
            Return getCampo("Amministratore_Provincia_Nascita_PF").AsString
        End Get
        Set(value As String)
            getCampo("Amministratore_Provincia_Nascita_PF").AsString = value
        End Set
    End Property

    Public Property Amministratore_SessoPF As String
        Get
            Return getCampo("Amministratore_Sesso_PF").AsString
        End Get
        Set(value As String)
            getCampo("Amministratore_Sesso_PF").AsString = value
        End Set
    End Property

    Public Property Amministratore_DenominazionePG As String
        Get
            Return getCampo("Amministratore_Denominazione_PG").AsString
        End Get
        Set(value As String)
            getCampo("Amministratore_Denominazione_PG").AsString = value
        End Set
    End Property

    Public Property Amministratore_ComunePG As String
        Get
            Return getCampo("Amministratore_Comune_PG").AsString
        End Get
        Set(value As String)
            getCampo("Amministratore_Comune_PG").AsString = value
        End Set
    End Property

    Public Property Amministratore_ProvinciaPG As String
        Get
            Return getCampo("Amministratore_Provincia_PG").AsString
        End Get
        Set(value As String)
            getCampo("Amministratore_Provincia_PG").AsString = value
        End Set
    End Property

    Public Function IsAmministratorePersonaGiuridica() As Boolean
        ' A fiscal code that IsNumeric accepts is taken as a legal person; a personal 16-character
        ' code contains letters and gives False.
        Return IsNumeric(Amministratore_CodiceFiscale)
    End Function

#End Region

    Public Function GetGruppoLog() As String
        ' Also the short description and the usual log group passed to the verification and totals
        ' methods.
        Return Condominio_Nome & " - C.F. " & Condominio_CodiceFiscale
    End Function

    ''' <summary>
    ''' The intervention of a registration's expense: an existing one that is the same intervention
    ''' (same code, type, year of start, building, subcode, Superbonus and rate) or a new one. The
    ''' amounts paid of a registration are added once, however many persons share it.
    ''' </summary>
    Public Function AggiungiDato_Intervento(ByVal pCertificazioneRegistrazione As CCertificazioneSpeseStraordinarie_Registrazione, ByVal pProgressivoIntervento As String,
                                            ByVal pTipo As CCatalogo, ByVal pAnnoInizio As Integer, ByVal pImportoBonifici As Decimal, ByVal pAltriImporti As Decimal,
                                            ByVal pCreditoCeduto As Decimal, ByVal pImportoScontato As Decimal, ByVal pPresenzaTipoPagamentoObsoleto As Boolean,
                                            ByVal pProgressivoEdificio As Integer, ByVal pCodiceTipoIntervento18 As String, ByVal pSuperbonus As Boolean,
                                            ByVal pPresenzaTipoPagamentoMancante As Boolean, ByVal pPresenzaPagamentoSuContoErrato As Boolean,
                                            ByVal pAliquotaSuperbonus As Decimal) As CCertificazioneSpeseStraordinarie_Telematica_Intervento
        ' Requires a certification to resolve, either linked or in construction on this thread,
        ' because its fiscal year is read here.
        Dim lAnnoFiscale As Integer = LinkCertificazioneStraordinariaTelematica.AnnoFiscale
        Dim lRit As CCertificazioneSpeseStraordinarie_Telematica_Intervento = Nothing

        ' Linear search of the loaded interventions; any intervention missing its head link is
        ' given this one on the way.
        For Each lInt As CCertificazioneSpeseStraordinarie_Telematica_Intervento In Interventi()
            If lInt.LinkTesta Is Nothing Then lInt.LinkTesta = Me
            ' Only whether work started before the fiscal year counts, not the exact start year.
            ' Example: with fiscal year N, start years N-1 and N-3 both pass True and can match
            ' the same intervention, which keeps the start year of the first one created.
            If lInt.IsStessoIntervento(pProgressivoIntervento, pTipo, pAnnoInizio < lAnnoFiscale, pProgressivoEdificio, pCodiceTipoIntervento18, pSuperbonus, pAliquotaSuperbonus) Then
                lRit = lInt
                Exit For
            End If
        Next

        If lRit Is Nothing Then
            ' A new intervention takes the identifying data of this call, and the first
            ' registration seen becomes its LinkCertificazioneRegistrazione.
            lRit = CType(Interventi.AggiungiNuovo(), CCertificazioneSpeseStraordinarie_Telematica_Intervento)
            lRit.LinkTesta = Me
            lRit.LinkCertificazioneRegistrazione = pCertificazioneRegistrazione
            lRit.ProgressivoIntervento = pProgressivoIntervento
            lRit.LinkTipo = pTipo
            lRit.AnnoInizio = pAnnoInizio
            lRit.ProgressivoEdificio = pProgressivoEdificio
            lRit.CodiceTipoIntervento18 = pCodiceTipoIntervento18
            lRit.Superbonus = pSuperbonus
            lRit.AliquotaSuperbonus = pAliquotaSuperbonus
            mRegistrazioniPerIntervento(lRit) = New List(Of Integer)
        ElseIf Not mRegistrazioniPerIntervento.ContainsKey(lRit) Then
            mRegistrazioniPerIntervento(lRit) = New List(Of Integer)
        End If

        ' Amounts are keyed by accounting registration id. Example: registration 15 shared by
        ' three persons adds its amounts on the first call only; the next two calls find 15 and
        ' return the same intervention unchanged.
        Dim lIdRegistrazione As Integer = pCertificazioneRegistrazione.LinkRegistrazioneContabile.Id
        If Not mRegistrazioniPerIntervento(lRit).Contains(lIdRegistrazione) Then
            mRegistrazioniPerIntervento(lRit).Add(lIdRegistrazione)
            lRit.ImportoBonifici += pImportoBonifici
            lRit.ImportoAltri += pAltriImporti
            lRit.ImportoCeduto += pCreditoCeduto
            lRit.ImportoScontato += pImportoScontato
            ' The flags are ORed, so once one registration sets a flag it stays set for the
            ' intervention.
            lRit.PresenzaTipoPagamentoObsoleto = lRit.PresenzaTipoPagamentoObsoleto OrElse pPresenzaTipoPagamentoObsoleto
            lRit.PresenzaTipoPagamentoMancante = lRit.PresenzaTipoPagamentoMancante OrElse pPresenzaTipoPagamentoMancante
            lRit.PresenzaPagamentoSuContoErrato = lRit.PresenzaPagamentoSuContoErrato OrElse pPresenzaPagamentoSuContoErrato
        End If
        Return lRit
    End Function

    ''' <summary>The units certified (the main ones; appurtenances are never certified).</summary>
    Public Function GetUnitàImmobiliari() As CPerCollection
        ' Units are deduplicated by Id across all interventions and kept in order of first
        ' appearance; a certified unit without a linked property unit is skipped.
        Dim lRit As New CPerCollection(GetType(CUnitàImmobiliare))
        For Each lInt As CCertificazioneSpeseStraordinarie_Telematica_Intervento In Interventi()
            For Each lUI As CCertificazioneSpeseStraordinarie_Telematica_UI In lInt.UI
                If AssignedAndSet(lUI.LinkUI) AndAlso lRit.TrovaIlPrimoDalValoreDelCampo("Id", lUI.LinkUI.Id) Is Nothing Then lRit.AggiungiNuovo(lUI.LinkUI)
            Next
        Next
        Return lRit
    End Function

    Public Function GetDettagli() As List(Of CCertificazioneSpeseStraordinarie_Telematica_Dettaglio)
        ' Flattens interventions, then units, then details in their collection order, without
        ' removing duplicates; GetDettagliNominativoComunicazioni and Contabilizza both walk this
        ' list.
        Dim lRit As New List(Of CCertificazioneSpeseStraordinarie_Telematica_Dettaglio)
        For Each lInt As CCertificazioneSpeseStraordinarie_Telematica_Intervento In Interventi()
            For Each lUI As CCertificazioneSpeseStraordinarie_Telematica_UI In lInt.UI
                For Each lD As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio In lUI.Dettagli
                    lRit.Add(lD)
                Next
            Next
        Next
        Return lRit
    End Function

    ''' <summary>The persons of the certification with their communications.</summary>
    Public Function GetDettagliNominativoComunicazioni() As CPerCollection
        Dim lRit As New CPerCollection(GetType(CCertificazioneSpeseStraordinarie_Telematica_RiepilogoNominativo))
        ' The key is the upper-cased fiscal code, so codes differing only in case merge into one
        ' person, who keeps the code and name of the first detail seen.
        Dim lPerCF As New Dictionary(Of String, CCertificazioneSpeseStraordinarie_Telematica_RiepilogoNominativo)
        For Each lD As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio In GetDettagli()
            ' Details without a linked personal record are left out of the summary.
            If Not AssignedAndSet(lD.LinkAnagrafica) Then Continue For
            Dim lChiave As String = lD.Soggetto_CodiceFiscale.ToUpper
            If Not lPerCF.ContainsKey(lChiave) Then
                Dim lN As New CCertificazioneSpeseStraordinarie_Telematica_RiepilogoNominativo With {.CodiceFiscale = lD.Soggetto_CodiceFiscale, .Nominativo = lD.Soggetto_Nominativo}
                lPerCF(lChiave) = lN
                lRit.AggiungiNuovo(lN)
            End If
            ' lRif starts empty, is passed to CalcolaTipoInterventoInizio and is then read back as
            ' text for the reference.
            Dim lRif As Object = ""
            lD.CalcolaTipoInterventoInizio(lRif)
            ' The reference joins the intervention type and start text, the unit reference and the
            ' assigned amount. The credit is marked as transferred whenever the credit total is
            ' not zero.
            Dim lC As New CCertificazioneSpeseStraordinarie_Telematica_RiepilogoNominativoComunicazione With {
                .Riferimento = CStr(lRif) & " - " & lD.LinkCertificazioneUI.GetRiferimento & " - " & FormattaValuta(lD.ImportoAssegnato, True),
                .DetrazionePossibile = lD.DetrazionePossibile,
                .SituazioneParticolare = lD.SituazioneParticolare,
                .CreditoCeduto = lD.GetTotaleCredito <> 0,
                .LinkDettaglio = lD}
            lPerCF(lChiave).Comunicazioni.AggiungiNuovo(lC)
        Next
        Return lRit
    End Function

    ''' <summary>
    ''' Checks the head (fiscal codes of condominium and administrator, land-register code of the
    ''' comune) and its interventions. False on errors.
    ''' </summary>
    Public Function VerificaInvioTelematico(ByRef pRisultatoVerifica As List(Of Object), ByVal pIncludiVerificaFigli As Boolean, ByVal pGruppoLog As String,
                                            ByVal pSegnalaCFPersonaliErrati As Boolean, ByVal pVerificaModelloCIR As Boolean) As Boolean
        ' The head's own errors are kept in a separate list, so the log gets only them, while
        ' pRisultatoVerifica also collects the interventions' results.
        Dim lErrori As New List(Of Object)
        ' The condominium code is validated with the second argument True and the administrator's
        ' code without it, so the two codes are checked differently.
        If Not ValidazioneCodiceFiscale(Condominio_CodiceFiscale, True) Then
            lErrori.Add(New CLPC_VerificaCampoDaInviare With {.Nome = "C.F. condominio", .ValoreAttuale = Condominio_CodiceFiscale, .Icona = My.Resources.Lvw_Errore16,
                                                               .MessaggioErrore = "Codice fiscale del condominio errato: " & Condominio_CodiceFiscale})
        End If
        If Not ValidazioneCodiceFiscale(Amministratore_CodiceFiscale) Then
            lErrori.Add(New CLPC_VerificaCampoDaInviare With {.Nome = "C.F. amministratore", .ValoreAttuale = Amministratore_CodiceFiscale, .Icona = My.Resources.Lvw_Errore16,
                                                               .MessaggioErrore = "Codice fiscale del rappresentante fiscale errato: " & Amministratore_CodiceFiscale})
        End If
        If Condominio_CodiceCatastale = "" Then
            lErrori.Add(New CLPC_VerificaCampoDaInviare With {.Nome = "Codice catastale", .ValoreAttuale = "", .Icona = My.Resources.Lvw_Errore16,
                                                               .MessaggioErrore = "Codice catastale del comune del condominio non trovato"})
        End If
        For Each lE As Object In lErrori
            pRisultatoVerifica.Add(lE)
        Next
        Dim lTelematica As CCertificazioneSpeseStraordinarie_Telematica = LinkCertificazioneStraordinariaTelematica
        ' Requires a resolved certification; its log receives the head's field errors under
        ' pGruppoLog, tied to the linked condominium.
        lTelematica.AggiornaLogConVerificaCampi(lErrori, lTelematica.LOG, pGruppoLog, LinkCondominio, "")

        Dim lErrore As Boolean = lTelematica.IsVerificaConErrori(lErrori)
        ' Every intervention is verified even after an earlier failure, so all errors are reported
        ' in one pass; the result is False if the head or any intervention failed.
        For Each lInt As CCertificazioneSpeseStraordinarie_Telematica_Intervento In Interventi()
            If lInt.LinkTesta Is Nothing Then lInt.LinkTesta = Me
            If Not lInt.VerificaInvioTelematico(pRisultatoVerifica, pIncludiVerificaFigli, pSegnalaCFPersonaliErrati, pVerificaModelloCIR) Then lErrore = True
        Next
        Return Not lErrore
    End Function

    ''' <summary>
    ''' The counts of the condominium's file and the cost of the service; with the flags they go
    ''' into the certification's log under pGruppoLog.
    ''' </summary>
    Public Function GetTotaliDaInviare(ByVal pSoloGenerazione As Boolean, ByVal pAggiornaLogTotali As Boolean, ByVal pAggiornaLogCosto As Boolean,
                                       ByVal pGruppoLog As String) As CCertificazioneSpeseStraordinarie_Telematica_TotaliDaInviare
        Dim lRit As New CCertificazioneSpeseStraordinarie_Telematica_TotaliDaInviare
        Dim lUI As New List(Of String)
        Dim lCF As New List(Of String)

        ' Communications are counted per detail, units by distinct Codice across interventions,
        ' and persons by distinct upper-cased fiscal code.
        lRit.TotaleInterventi = Interventi.Count
        For Each lInt As CCertificazioneSpeseStraordinarie_Telematica_Intervento In Interventi()
            For Each lU As CCertificazioneSpeseStraordinarie_Telematica_UI In lInt.UI
                If Not lUI.Contains(lU.Codice) Then lUI.Add(lU.Codice)
                For Each lD As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio In lU.Dettagli
                    lRit.TotaleComunicazioni += 1
                    If lD.SituazioneParticolare Then lRit.TotaleSituazioniParticolari += 1
                    Dim lCodice As String = lD.Soggetto_CodiceFiscale.ToUpper
                    ' A code counts as a person only if it is a valid 16-character fiscal code or
                    ' an 11-character numeric one. Other details still count as communications.
                    ' Example: "abc…" and "ABC…" count once.
                    If ((lCodice.Length = 16 AndAlso ValidazioneCodiceFiscale(lCodice)) OrElse (lCodice.Length = 11 AndAlso IsNumeric(lCodice))) AndAlso Not lCF.Contains(lCodice) Then lCF.Add(lCodice)
                Next
            Next
        Next
        lRit.TotaleUI_Coinvolte = lUI.Count
        ' Both unit totals receive the same distinct count.
        lRit.TotaleUI_AbitativeENon = lUI.Count
        lRit.TotaleCF = lCF.Count
        ' The cost depends only on the number of communications and on whether the file is only
        ' generated.
        lRit.Costo = CCertificazioneSpeseStraordinarie_Telematica_TotaliDaInviare.CalcolaCosto(lRit.TotaleComunicazioni, pSoloGenerazione)

        Dim lTelematica As CCertificazioneSpeseStraordinarie_Telematica = LinkCertificazioneStraordinariaTelematica
        ' Logging is skipped when no certification resolves, so the totals are still returned for
        ' a head without a link.
        If pAggiornaLogTotali AndAlso lTelematica IsNot Nothing Then lTelematica.AggiornaLogConRiepilogoTotali(pGruppoLog, lRit)
        If pAggiornaLogCosto AndAlso lTelematica IsNot Nothing Then lTelematica.AggiornaLogConCostoServizio(pGruppoLog, lRit.Costo)
        Return lRit
    End Function

    ''' <summary>
    ''' Books the cost of the telematic sending in pEsercizio: a registration with one personal line
    ''' of pCostoComunicazione for each communication of a person who has a quota in the year.
    ''' Not saved: the caller opens it. What happens goes into the certification's log.
    ''' </summary>
    Public Function Contabilizza(ByVal pEsercizio As CEsercizio, ByVal pCostoComunicazione As Decimal) As CRegistrazioneContabile
        ' Built in memory and returned unsaved, dated today, in the given year; lTelematica must
        ' resolve, because its fiscal year and log are used.
        Dim lReg As New CRegistrazioneContabile
        Dim lTelematica As CCertificazioneSpeseStraordinarie_Telematica = LinkCertificazioneStraordinariaTelematica
        Dim lGruppo As String = "Contabilizzazione invio telematico"
        lReg.LinkEsercizio = pEsercizio
        lReg.Data = Today
        lReg.Descrizione = "Invio telematico certificazione spese straordinarie anno " & lTelematica.AnnoFiscale

        Dim lTotale As Decimal = 0
        ' Each detail is its own communication, so a person with several communications gets
        ' several lines of pCostoComunicazione.
        For Each lD As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio In GetDettagli()
            If Not AssignedAndSet(lD.LinkAnagrafica) Then Continue For
            Dim lUI As CUnitàImmobiliare = Nothing
            If lD.LinkCertificazioneUI IsNot Nothing Then lUI = lD.LinkCertificazioneUI.LinkUI
            ' The person's quotas in the year are narrowed to the detail's unit when one is
            ' linked; the first quota returned carries the line.
            Dim lQuote As CPerCollection = pEsercizio.GetQuoteDellaPersona(lD.LinkAnagrafica, Nothing, lUI, False)
            ' A person without a quota in the year is not charged; a warning goes to the log
            ' instead.
            If lQuote.Count = 0 Then
                lTelematica.LOG.Add(New CMessaggio(My.Resources.Lvw_Warning16, lD.Soggetto_Nominativo & ": nessuna quota nell'esercizio " & pEsercizio.Nome, lGruppo))
                Continue For
            End If
            Dim lRiga As CRegistrazioneContabile_Dettaglio = CType(lReg.Dettagli.AggiungiNuovo(), CRegistrazioneContabile_Dettaglio)
            lRiga.LinkQuota = lQuote(0)
            lRiga.Descrizione = lReg.Descrizione
            lRiga.Importo = pCostoComunicazione
            lTotale += pCostoComunicazione
            lTelematica.LOG.Add(New CMessaggio(My.Resources.Lvw_Ok16, lD.Soggetto_Nominativo & ": " & FormattaValuta(pCostoComunicazione, True), lGruppo))
        Next
        ' The total is the sum of the lines. Example: three communications, two with a quota, and
        ' a cost of 1.50 give two lines and Importo 3.00.
        lReg.Importo = lTotale
        Return lReg
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return GetGruppoLog()
    End Function
End Class
