''' <summary>
''' One communication of the bonus-expense certification (CLPC): one person (or the part of the
''' expense not assigned to anyone) of one unit of one intervention, with the expense allocated,
''' the amount assigned, whether it was paid in full, the credit transfer / discount flag and the
''' person's kept choices (CCLPC_DettaglioPersonale).
''' </summary>
Public Class CCertificazioneSpeseStraordinarie_Telematica_Dettaglio
    Inherits CVirtualElement

    ''' <summary>
    ''' Registers the persisted fields and the computed ones. Codice_Tipologia_Soggetto is a
    ''' two-character string that defaults to "0", and Flag_Cessione_Sconto starts as Non_Definito.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeSingolo = "Comunicazione CLPC"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Certificazione_UI", PerFieldType.ftInteger, GetType(CCertificazioneSpeseStraordinarie_Telematica_UI), "", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Nominativo", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Ponte_Quota_UI", PerFieldType.ftInteger, GetType(CPonteQuotaUI), "", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_CLPC_Dettaglio_Personale", PerFieldType.ftInteger, GetType(CCLPC_DettaglioPersonale), "", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Soggetto_Nominativo", PerFieldType.ftString, -1, False, True, "", Nothing, "Nominativo", Nothing, "")
            .CreaEAggiungiCampo("Soggetto_Codice_Fiscale", PerFieldType.ftString, -1, False, True, "", Nothing, "Codice fiscale", Nothing, "")
            .CreaEAggiungiCampo("Codice_Tipologia_Soggetto", PerFieldType.ftString, 2, False, True, "0", Nothing, "Tipologia soggetto", Nothing, "")
            .CreaEAggiungiCampo("Importo_Ripartizione", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Importo ripartito", Nothing, "")
            .CreaEAggiungiCampo("Importo_Versato", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Importo versato", Nothing, "")
            .CreaEAggiungiCampo("Importo_Assegnato", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Importo assegnato", Nothing, "")
            .CreaEAggiungiCampo("Pagato_Completamente", PerFieldType.ftBoolean, 0, False, True, False, Nothing, "Versato", Nothing, "")
            ' The enumeration is stored as its integer value; FlagCessioneSconto converts it in
            ' both directions.
            .CreaEAggiungiCampo("Flag_Cessione_Sconto", PerFieldType.ftInteger, 0, False, True, eCLPC_FlagCessioneSconto.Non_Definito, Nothing, "Cessione / sconto", Nothing, "")
            .CreaEAggiungiCampo("Situazione_Particolare", PerFieldType.ftBoolean, 0, False, True, False, Nothing, "Situazione particolare", Nothing, "")
        End With
        With ElencoCampiNonPersistenti
            .CreaEAggiungiCampoNonPersistente("Calc_OrdinamentoInterventoUINominativo").EventManager.OnCalcolaCampo = AddressOf CalcolaOrdinamentoInterventoUINominativo
            .CreaEAggiungiCampoNonPersistente("Calc_OrdinamentoNominativoInterventoUI").EventManager.OnCalcolaCampo = AddressOf CalcolaOrdinamentoNominativoInterventoUI
            .CreaEAggiungiCampoNonPersistente("Calc_OrdinamentoUIInterventoRiferimento").EventManager.OnCalcolaCampo = AddressOf CalcolaOrdinamentoUIInterventoRiferimento
            .CreaEAggiungiCampoNonPersistente("Calc_TipoInterventoInizio").EventManager.OnCalcolaCampo = AddressOf CalcolaTipoInterventoInizio
            .CreaEAggiungiCampoNonPersistente("Calc_RiferimentoDettaglio").EventManager.OnCalcolaCampo = AddressOf CalcolaRiferimentoDettaglio
            .CreaEAggiungiCampoNonPersistente("Calc_CodiceTipologiaSoggetto").EventManager.OnCalcolaCampo = AddressOf CalcolaCodiceTipologiaSoggetto
            .CreaEAggiungiCampoNonPersistente("Calc_SituazioneParticolare").EventManager.OnCalcolaCampo = AddressOf CalcolaSituazioneParticolare
            .CreaEAggiungiCampoNonPersistente("Calc_FlagCessioneSconto").EventManager.OnCalcolaCampo = AddressOf CalcolaFlagCessioneSconto
            .CreaEAggiungiCampoNonPersistente("Calc_ImportoAssegnato").EventManager.OnCalcolaCampo = Sub(ByRef s As Object) s = FormattaValuta(ImportoAssegnato, True)
            ' Shown as "S" or "N", like the Situazione particolare field.
            .CreaEAggiungiCampoNonPersistente("Calc_PagatoCompletamente").EventManager.OnCalcolaCampo = Sub(ByRef s As Object) s = IIf(PagatoCompletamente, "S", "N")
            ' The deduction on the assigned amount at the intervention's own rate, since
            ' GetDetrazione is called without a percentage.
            .CreaEAggiungiCampoNonPersistente("Calc_ImportoInDetrazione").EventManager.OnCalcolaCampo = Sub(ByRef s As Object) s = FormattaValuta(GetDetrazione(ImportoAssegnato), True)
            .CreaEAggiungiCampoNonPersistente("Calc_CreditoCeduto").EventManager.OnCalcolaCampo = Sub(ByRef s As Object) s = FormattaValuta(GetTotaleCredito, True)
        End With
    End Sub

#Region "Collegamenti"

    ''' <summary>
    ''' The unit line this record belongs to. GetIntervento, the reference texts and GetFratelli all
    ''' reach the intervention through it.
    ''' </summary>
    Public Property LinkCertificazioneUI As CCertificazioneSpeseStraordinarie_Telematica_UI
        Get
            Return DirectCast(getCampo("Id_Certificazione_UI"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCertificazioneSpeseStraordinarie_Telematica_UI)
            DirectCast(getCampo("Id_Certificazione_UI"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkPonteQuotaUI As CPonteQuotaUI
        Get
            Return DirectCast(getCampo("Id_Ponte_Quota_UI"), CPerLinkField).LinkedElement
        End Get
        Set(value As CPonteQuotaUI)
            DirectCast(getCampo("Id_Ponte_Quota_UI"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' The setter also points the personal record back to this line through LinkRecord1. Assigning
    ''' Nothing only clears the field and leaves the previous record's back-link as it was.
    ''' </summary>
    Public Property LinkCLPDettaglioPersonale As CCLPC_DettaglioPersonale
        Get
            Return DirectCast(getCampo("Id_CLPC_Dettaglio_Personale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCLPC_DettaglioPersonale)
            DirectCast(getCampo("Id_CLPC_Dettaglio_Personale"), CPerLinkField).LinkedElement = value
            If value IsNot Nothing Then value.LinkRecord1 = Me
        End Set
    End Property

    Private Function GetIntervento() As CCertificazioneSpeseStraordinarie_Telematica_Intervento
        ' Nothing when the line has no unit, which the callers treat as "no intervention".
        If LinkCertificazioneUI Is Nothing Then Return Nothing
        Return LinkCertificazioneUI.LinkIntervento
    End Function

    Private Function GetAnnoFiscale() As Integer
        Dim lInt As CCertificazioneSpeseStraordinarie_Telematica_Intervento = GetIntervento()
        ' When any link up to the certification is missing, the previous calendar year is used.
        ' This fallback feeds both the personal-record key and the end-of-year date.
        If lInt Is Nothing OrElse lInt.LinkTesta Is Nothing OrElse lInt.LinkTesta.LinkCertificazioneStraordinariaTelematica Is Nothing Then Return Today.Year - 1
        Return lInt.LinkTesta.LinkCertificazioneStraordinariaTelematica.AnnoFiscale
    End Function

#End Region

#Region "Dati"

    Public Property Soggetto_Nominativo As String
        Get
            Return getCampo("Soggetto_Nominativo").AsString
        End Get
        Set(value As String)
            getCampo("Soggetto_Nominativo").AsString = value
        End Set
    End Property

    Public Property Soggetto_CodiceFiscale As String
        Get
            Return getCampo("Soggetto_Codice_Fiscale").AsString
        End Get
        Set(value As String)
            getCampo("Soggetto_Codice_Fiscale").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Looked up in the TipologiaSoggettoLavoriPartiComuni catalogue by
    ''' CalcolaCodiceTipologiaSoggetto.
    ''' </summary>
    Public Property CodiceTipologiaSoggetto As String
        Get
            Return getCampo("Codice_Tipologia_Soggetto").AsString
        End Get
        Set(value As String)
            getCampo("Codice_Tipologia_Soggetto").AsString = value
        End Set
    End Property

    ''' <summary>The part of the expense allocated to the line.</summary>
    Public Property ImportoRipartizione As Decimal
        Get
            Return getCampo("Importo_Ripartizione").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Ripartizione").AsCurrency = value
        End Set
    End Property

    ''' <summary>
    ''' Persisted, but no other member of this class reads or writes it.
    ''' </summary>
    Public Property ImportoVersato As Decimal
        Get
            Return getCampo("Importo_Versato").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Versato").AsCurrency = value
        End Set
    End Property

    ''' <summary>The amount communicated: the allocated one, or the one set by hand.</summary>
    Public Property ImportoAssegnato As Decimal
        Get
            Return getCampo("Importo_Assegnato").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Assegnato").AsCurrency = value
        End Set
    End Property

    ''' <summary>
    ''' May be overwritten by the person's kept choice in LeggiDatiDaDettaglioCLCP, when that choice
    ''' is marked as set.
    ''' </summary>
    Public Property PagatoCompletamente As Boolean
        Get
            Return getCampo("Pagato_Completamente").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Pagato_Completamente").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Either the kept choice or the value from AssegnaSituazioneParticolare. Non_Definito means
    ''' neither has set it.
    ''' </summary>
    Public Property FlagCessioneSconto As eCLPC_FlagCessioneSconto
        Get
            Return CType(getCampo("Flag_Cessione_Sconto").AsInteger, eCLPC_FlagCessioneSconto)
        End Get
        Set(value As eCLPC_FlagCessioneSconto)
            getCampo("Flag_Cessione_Sconto").AsInteger = CInt(value)
        End Set
    End Property

    ''' <summary>
    ''' A particular situation: the deduction is not possible for the person, or the credit was
    ''' transferred / discounted.
    ''' </summary>
    Public Property SituazioneParticolare As Boolean
        Get
            Return getCampo("Situazione_Particolare").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Situazione_Particolare").AsBoolean = value
        End Set
    End Property

#End Region

#Region "Calcoli"

    ''' <summary>
    ''' The person can deduct: the fiscal code is one the intervention admits and the person is in
    ''' the unit at the end of the fiscal year, and the share was paid.
    ''' </summary>
    Public ReadOnly Property DetrazionePossibile As Boolean
        Get
            ' False for a line without a person (the unassigned share) or without an intervention.
            ' Otherwise the intervention must admit the fiscal code and the line must be marked as
            ' fully paid.
            If Not AssignedAndSet(LinkAnagrafica) Then Return False
            Dim lInt As CCertificazioneSpeseStraordinarie_Telematica_Intervento = GetIntervento()
            If lInt Is Nothing Then Return False
            Return lInt.IsDetrazionePossibilePerQuestoCF(Soggetto_CodiceFiscale) AndAlso PagatoCompletamente
        End Get
    End Property

    ''' <summary>
    ''' The fiscal code is a valid one but the intervention does not admit it (e.g. a company for
    ''' a deduction only persons have).
    ''' </summary>
    Public ReadOnly Property IsCFValidoMaNonDichiarabile As Boolean
        Get
            ' Only a trimmed, non-empty code is checked. It counts as valid when it has 16
            ' characters and passes ValidazioneCodiceFiscale, or has 11 characters and is numeric.
            ' Example: an 11-digit code that the intervention refuses gives True.
            Dim lCF As String = Soggetto_CodiceFiscale.Trim
            If lCF = "" Then Return False
            Dim lValido As Boolean = (lCF.Length = 16 AndAlso ValidazioneCodiceFiscale(lCF)) OrElse (lCF.Length = 11 AndAlso IsNumeric(lCF))
            If Not lValido Then Return False
            Dim lInt As CCertificazioneSpeseStraordinarie_Telematica_Intervento = GetIntervento()
            ' Without an intervention, nothing can refuse the code, so the result is False.
            If lInt Is Nothing Then Return False
            Return Not lInt.IsDetrazionePossibilePerQuestoCF(lCF)
        End Get
    End Property

    ''' <summary>
    ''' The person still holds the unit on 31 December of the fiscal year.
    ''' </summary>
    Public Function IsPersonaPresenteAFineAnnoFiscale() As Boolean
        Dim lPonte As CPonteQuotaUI = LinkPonteQuotaUI
        ' With no quota-unit bridge, presence equals having a person. A line for the unassigned
        ' share is therefore never present.
        If Not AssignedAndSet(lPonte) Then Return AssignedAndSet(LinkAnagrafica)
        Dim lFineAnno As New Date(GetAnnoFiscale(), 12, 31)
        ' A DataFine of Date.MinValue means the holding has no end. Otherwise an end on 31
        ' December of the fiscal year or later counts as present, while an end on 30 December does
        ' not.
        Return lPonte.DataFine = Date.MinValue OrElse lPonte.DataFine.Date >= lFineAnno
    End Function

    ''' <summary>The deduction rate of the intervention (percent).</summary>
    Public Function GetAliquota() As Double
        Dim lInt As CCertificazioneSpeseStraordinarie_Telematica_Intervento = GetIntervento()
        If lInt Is Nothing Then Return 0
        Return lInt.GetAliquotaDetrazione()
    End Function

    ''' <summary>
    ''' The deduction on pImporto, at the intervention's rate or at pPercentuale when given.
    ''' </summary>
    Public Function GetDetrazione(ByVal pImporto As Decimal, Optional ByVal pPercentuale As Double = -1) As Decimal
        Dim lAliquota As Double = pPercentuale
        ' Any negative percentage, including the default -1, means the intervention's rate. An
        ' explicit 0 gives no deduction.
        If lAliquota < 0 Then lAliquota = GetAliquota()
        ' Rounded to cents, with halves away from zero. Example: 333.33 at 50 gives 166.665, which
        ' becomes 166.67; 1000 at 65 gives 650.00.
        Return Math.Round(pImporto * CDec(lAliquota) / 100D, 2, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>The credit transferred or discounted for the line.</summary>
    Public Function GetTotaleCredito() As Decimal
        ' 0 when no personal record is linked; otherwise the record's own total.
        If LinkCLPDettaglioPersonale Is Nothing Then Return 0
        Return LinkCLPDettaglioPersonale.GetTotaleCredito
    End Function

    ''' <summary>The amount of the options of the line to declare in the CIR communication.</summary>
    Public Function GetTotaleCIR() As Decimal
        ' Adds the amount to declare from each option that Validi(True) returns. It gives 0
        ' without a personal record, or when there are no such options.
        Dim lRit As Decimal = 0
        If LinkCLPDettaglioPersonale Is Nothing Then Return 0
        For Each lC As CCLPC_CreditoCeduto In LinkCLPDettaglioPersonale.CreditiCeduti.Validi(True)
            lRit += lC.GetCIR_ImportoDaDichiarare_Opzione
        Next
        Return lRit
    End Function

    ''' <summary>The other lines of the same unit of the same intervention.</summary>
    Public Function GetFratelli() As CPerCollection
        ' A fresh collection of this type. Lines are compared by reference, so only this instance
        ' is left out, and the result is empty when the line has no unit.
        Dim lRit As New CPerCollection(GetType(CCertificazioneSpeseStraordinarie_Telematica_Dettaglio))
        If LinkCertificazioneUI Is Nothing Then Return lRit
        For Each lD As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio In LinkCertificazioneUI.Dettagli
            If lD IsNot Me Then lRit.AggiungiNuovo(lD)
        Next
        Return lRit
    End Function

    ''' <summary>
    ''' The key of the person's kept choices: year, condominium, intervention, unit and person. The
    ''' new form (pNuovoFormato) keys the intervention on its whole identity (building, Superbonus
    ''' and rate), the old one on code and year of start only.
    ''' </summary>
    Public Function GetIdentificativoDettaglioPersonale(ByVal pNuovoFormato As Boolean) As String
        ' Example result: fiscal year, condominium fiscal code, intervention key, unit code and
        ' person, joined as "Y|CF|K|U|P". The person is the record's Id when one is linked, and
        ' the fiscal code only otherwise.
        Dim lInt As CCertificazioneSpeseStraordinarie_Telematica_Intervento = GetIntervento()
        Dim lCondominio As String = ""
        Dim lIntervento As String = ""
        If lInt IsNot Nothing Then
            If lInt.LinkTesta IsNot Nothing Then lCondominio = lInt.LinkTesta.Condominio_CodiceFiscale
            If pNuovoFormato Then
                ' The new key passes True to GetChiave, the old one (False, False). Records stored
                ' under one form are not found under the other.
                lIntervento = lInt.GetChiave(True)
            Else
                lIntervento = lInt.GetChiave(False, False)
            End If
        End If
        Dim lUI As String = ""
        If LinkCertificazioneUI IsNot Nothing Then lUI = LinkCertificazioneUI.Codice
        Dim lPersona As String = Soggetto_CodiceFiscale
        If AssignedAndSet(LinkAnagrafica) Then lPersona = CStr(LinkAnagrafica.Id)
        Return GetAnnoFiscale() & "|" & lCondominio & "|" & lIntervento & "|" & lUI & "|" & lPersona
    End Function

    ''' <summary>
    ''' Takes the person's kept choices (from pCache, else from the archive) and applies them: the
    ''' amount set by hand, the "paid" state chosen and the credit flag. Without kept choices a
    ''' new (unsaved) record is linked, for a line of a person.
    ''' </summary>
    Public Sub LeggiDatiDaDettaglioCLCP(Optional ByVal pCache As CPerCollection = Nothing)
        ' Lines without a person (the unassigned share) are left untouched, and no record is
        ' created for them.
        If Not AssignedAndSet(LinkAnagrafica) Then Exit Sub
        ' Only the new-format key is looked up, both in the cache and in the database.
        Dim lChiave As String = GetIdentificativoDettaglioPersonale(True)
        Dim lDP As CCLPC_DettaglioPersonale = Nothing

        If pCache IsNot Nothing Then
            ' With a cache, the first element whose Identificativo matches is used, and the
            ' database is not queried.
            lDP = pCache.TrovaIlPrimoDalValoreDelCampo("Identificativo", lChiave)
        Else
            Dim lColl As New CPerCollection(True, Me, MainDB)
            lColl.CaricaElementi(GetType(CCLPC_DettaglioPersonale))
            ' The key is quoted through SqlString before it goes into the filter.
            lColl.ListaCondizioni.AggiungiFiltro("", "Identificativo", " = ", MainDB.SqlString(lChiave))
            lColl.Carica()
            If lColl.Count > 0 Then lDP = lColl(0)
        End If

        If lDP Is Nothing Then
            ' A record already linked under the same key, for example an unsaved one from an
            ' earlier call, is reused. Repeated calls therefore do not create a second new record.
            If AssignedAndSet(LinkCLPDettaglioPersonale) AndAlso LinkCLPDettaglioPersonale.Identificativo = lChiave Then
                lDP = LinkCLPDettaglioPersonale
            Else
                ' The new record starts with the allocated amount as its assigned amount. It is
                ' linked here and left unsaved.
                lDP = New CCLPC_DettaglioPersonale
                lDP.Identificativo = lChiave
                lDP.AnnoFiscale = GetAnnoFiscale()
                lDP.LinkAnagrafica = LinkAnagrafica
                lDP.ImportoAssegnato = ImportoRipartizione
            End If
        End If

        ' Linking through the property also sets the record's back-link to this line. Each choice
        ' below is applied only when the record marks it as set, so unmarked values keep the
        ' line's own figures.
        LinkCLPDettaglioPersonale = lDP
        If lDP.ImportoManuale Then ImportoAssegnato = lDP.ImportoAssegnato
        If lDP.VersatoImpostato Then PagatoCompletamente = lDP.VersatoCompletamente
        If lDP.FlagCessioneSconto <> eCLPC_FlagCessioneSconto.Non_Definito Then FlagCessioneSconto = lDP.FlagCessioneSconto
    End Sub

    ''' <summary>
    ''' Works out whether the line is a particular situation and, unless the flag was set by hand
    ''' (or pDaOpzioni asks to take it from the options), the credit flag from the options:
    ''' credit to suppliers only, to others only, to both; without options it stays not set (with
    ''' pDaOpzioni: none, or not transferable).
    ''' </summary>
    Public Sub AssegnaSituazioneParticolare(Optional ByVal pDaOpzioni As Boolean = False)
        Dim lInt As CCertificazioneSpeseStraordinarie_Telematica_Intervento = GetIntervento()
        ' True when the person's record holds a chosen flag. Unless pDaOpzioni is given, that flag
        ' is then kept as LeggiDatiDaDettaglioCLCP applied it.
        Dim lFlagPersonale As Boolean = LinkCLPDettaglioPersonale IsNot Nothing AndAlso LinkCLPDettaglioPersonale.FlagCessioneSconto <> eCLPC_FlagCessioneSconto.Non_Definito

        ' Reads the personal record linked by LeggiDatiDaDettaglioCLCP. Called before that, it
        ' sees no options.
        If pDaOpzioni OrElse Not lFlagPersonale Then
            Dim lFornitori As Boolean = False
            Dim lAltri As Boolean = False
            If LinkCLPDettaglioPersonale IsNot Nothing Then
                ' Only accepted options count. A discount (catalogue value "SCO") or an assignee
                ' of type "FOR" counts on the supplier side, and any other accepted option counts
                ' as others. Example: one of each gives
                ' Corrisposto_Sia_A_Fornitori_Che_Non_Fornitori.
                For Each lC As CCLPC_CreditoCeduto In LinkCLPDettaglioPersonale.CreditiCeduti.Validi(True)
                    If Not lC.Accettato Then Continue For
                    Dim lTipoSconto As Boolean = AssignedAndSet(lC.LinkTipoCessione) AndAlso lC.LinkTipoCessione.Valore = "SCO"
                    Dim lCessionarioFornitore As Boolean = AssignedAndSet(lC.LinkTipoCessionario) AndAlso lC.LinkTipoCessionario.Valore = "FOR"
                    If lTipoSconto OrElse lCessionarioFornitore Then lFornitori = True Else lAltri = True
                Next
            End If
            If lFornitori AndAlso lAltri Then
                FlagCessioneSconto = eCLPC_FlagCessioneSconto.Corrisposto_Sia_A_Fornitori_Che_Non_Fornitori
            ElseIf lFornitori Then
                FlagCessioneSconto = eCLPC_FlagCessioneSconto.Sconto_O_Ceduto_A_Fornitori
            ElseIf lAltri Then
                FlagCessioneSconto = eCLPC_FlagCessioneSconto.Ceduto_A_Diversi_Dai_Fornitori
            ElseIf pDaOpzioni Then
                FlagCessioneSconto = GetFlagCessioneScontoSenzaOpzioni()
            Else
                ' Without options the flag stays not set: the intervention's check reads any other value as set by hand.
                FlagCessioneSconto = eCLPC_FlagCessioneSconto.Non_Definito
            End If
        End If

        ' Computed after the flag, so it uses the final value. Non_Definito,
        ' Non_Ceduto_Non_Scontato and Non_Cedibile_O_Applicabile make the situation particular
        ' only when the deduction is not possible.
        SituazioneParticolare = (Not DetrazionePossibile) OrElse
                                FlagCessioneSconto = eCLPC_FlagCessioneSconto.Ceduto_A_Diversi_Dai_Fornitori OrElse
                                FlagCessioneSconto = eCLPC_FlagCessioneSconto.Sconto_O_Ceduto_A_Fornitori OrElse
                                FlagCessioneSconto = eCLPC_FlagCessioneSconto.Corrisposto_Sia_A_Fornitori_Che_Non_Fornitori
    End Sub

    ''' <summary>The flag of a line without credit options: not transferred when the intervention allows it, else not transferable.</summary>
    Public Function GetFlagCessioneScontoSenzaOpzioni() As eCLPC_FlagCessioneSconto
        Dim lInt As CCertificazioneSpeseStraordinarie_Telematica_Intervento = GetIntervento()
        ' Without an intervention, the line is treated as not transferable.
        If lInt IsNot Nothing AndAlso lInt.IsCessioneOppureScontoPossibile Then Return eCLPC_FlagCessioneSconto.Non_Ceduto_Non_Scontato
        Return eCLPC_FlagCessioneSconto.Non_Cedibile_O_Applicabile
    End Function

    Private Function GetRiferimentoIntervento() As String
        Dim lInt As CCertificazioneSpeseStraordinarie_Telematica_Intervento = GetIntervento()
        If lInt Is Nothing Then Return ""
        ' The intervention's reference text, or "" without an intervention; used as one part of
        ' the sort keys.
        Return lInt.GetTestoRiferimento
    End Function

    Private Function GetRiferimentoUI() As String
        If LinkCertificazioneUI Is Nothing Then Return ""
        Return LinkCertificazioneUI.GetRiferimento
    End Function

    Public Sub CalcolaTipoInterventoInizio(ByRef Sender As Object)
        Dim lInt As CCertificazioneSpeseStraordinarie_Telematica_Intervento = GetIntervento()
        ' Without an intervention, or with one whose type is unset, a fixed text is shown instead.
        If lInt Is Nothing OrElse Not AssignedAndSet(lInt.LinkTipo) Then
            Sender = "Intervento non definito"
            Exit Sub
        End If
        ' Example: type "A" with description "B", Superbonus at rate R and start year S give "A -
        ' B - Superbonus R% - inizio S".
        Dim lRit As String = lInt.LinkTipo.Valore & " - " & lInt.LinkTipo.Descrizione
        If lInt.Superbonus Then lRit &= " - Superbonus " & lInt.AliquotaSuperbonus & "%"
        lRit &= " - inizio " & lInt.AnnoInizio
        Sender = lRit
    End Sub

    Public Sub CalcolaRiferimentoDettaglio(ByRef Sender As Object)
        Dim lNome As String = Soggetto_Nominativo
        ' A line without a name stands for the part of the expense not assigned to anyone, and is
        ' labelled as such.
        If lNome = "" Then lNome = "Quota non assegnata"
        Sender = Txt_ConcatenaStringa(lNome, GetRiferimentoUI(), " - ")
    End Sub

    Public Sub CalcolaCodiceTipologiaSoggetto(ByRef Sender As Object)
        ' Looks the code up by Valore in the global catalogue. An unknown code is shown bare,
        ' without a description.
        Dim lCat As CCatalogo = MainDB.TrovaCollezioneGlobale("TipologiaSoggettoLavoriPartiComuni").TrovaIlPrimoDalValoreDelCampo("Valore", CodiceTipologiaSoggetto)
        If AssignedAndSet(lCat) Then
            Sender = CodiceTipologiaSoggetto & " - " & lCat.Descrizione
        Else
            Sender = CodiceTipologiaSoggetto
        End If
    End Sub

    Public Sub CalcolaSituazioneParticolare(ByRef Sender As Object)
        Sender = IIf(SituazioneParticolare, "S", "N")
    End Sub

    Public Sub CalcolaFlagCessioneSconto(ByRef Sender As Object)
        ' The text shown for the flag comes from the fiscal manager, keyed on the enumeration
        ' value.
        Sender = MainGestoreFiscali.CLPC_GetFlagCessioneSconto_ValorePerElenco(FlagCessioneSconto)
    End Sub

    Public Sub CalcolaOrdinamentoInterventoUINominativo(ByRef Sender As Object)
        ' The three Ordinamento keys order the same three parts differently, joined by "|". A
        ' missing intervention or unit leaves an empty slot.
        Sender = GetRiferimentoIntervento() & "|" & GetRiferimentoUI() & "|" & Soggetto_Nominativo
    End Sub

    Public Sub CalcolaOrdinamentoNominativoInterventoUI(ByRef Sender As Object)
        Sender = Soggetto_Nominativo & "|" & GetRiferimentoIntervento() & "|" & GetRiferimentoUI()
    End Sub

    Public Sub CalcolaOrdinamentoUIInterventoRiferimento(ByRef Sender As Object)
        Sender = GetRiferimentoUI() & "|" & GetRiferimentoIntervento() & "|" & Soggetto_Nominativo
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Declared as Object because CalcolaRiferimentoDettaglio returns its text through a ByRef
        ' Object.
        Dim lRit As Object = ""
        CalcolaRiferimentoDettaglio(lRit)
        Return CStr(lRit)
    End Function

#End Region

End Class
