''' <summary>
''' The CLPC model (communication of the bonus expenses of the common parts) of one condominium:
''' a record B with the condominium and its administrator and a record D for each communication
''' (person, unit and intervention) with an amount.
''' </summary>
Public Class CFiscali_Modello_CLPC
    Inherits CFiscali_Modello

    ''' <summary>
    ''' The head is the first element of DatiDaElaborare, and Nothing when that collection is empty.
    ''' Every other method here starts from it and stops, or returns an empty result, when it is
    ''' Nothing.
    ''' </summary>
    Public Function GetTesta() As CCertificazioneSpeseStraordinarie_Telematica_Testa
        If DatiDaElaborare.Count = 0 Then Return Nothing
        Return DatiDaElaborare(0)
    End Function

    Public Overrides Sub InizializzaModello(ByRef pDatiDaElaborare As CPerCollection, ByRef pInvioStandard As CCatalogo)
        ' DatiDaElaborare must be assigned before GetTesta is called. LinkCondominio is taken from
        ' the head only when a head exists; otherwise it keeps its previous value.
        DatiDaElaborare = pDatiDaElaborare
        Dim lTesta As CCertificazioneSpeseStraordinarie_Telematica_Testa = GetTesta()
        If lTesta IsNot Nothing Then LinkCondominio = lTesta.LinkCondominio
        ' The send types built here are read by CreaTesto, which uses only the first entry of
        ' TipologieInvii.
        InizializzaTipologieInvii(pInvioStandard)
    End Sub

    Public Overrides Function GetServizio() As CGestoreServizi_Fiscale_Condominio
        ' Without a condominium, no service is looked up and the caller gets Nothing.
        If Not AssignedAndSet(LinkCondominio) Then Return Nothing
        Return MainGestoreServizi.GetServizioPrincipale_Condominiale("CS").GetServizioCondominio(LinkCondominio)
    End Function

    Public Overrides Function GetFirmatario() As CAmministratore
        ' The signer is the condominium's LinkRappresentanteFiscale770, or Nothing when no
        ' condominium is linked.
        If AssignedAndSet(LinkCondominio) Then Return LinkCondominio.LinkRappresentanteFiscale770
        Return Nothing
    End Function

    ''' <summary>The deadline: 16 March of the following year (next working day).</summary>
    Public Overrides Function ProponiDataScadenzaModello() As Date
        ' The year is AnnoFiscale plus one, so the proposed deadline always falls in the year
        ' after the fiscal one.
        Return DATA_TrovaNonFestiva(New Date(AnnoFiscale + 1, 3, 16), True)
    End Function

    Public Overrides Function IsEmpty() As Object
        ' Emptiness counts only the filtered communications. A head whose details all have a zero
        ' amount or a blank fiscal code is therefore empty, and so is a missing head. The result
        ' is returned as a boxed Boolean.
        Return GetComunicazioni().Count = 0
    End Function

    ''' <summary>The communications of a person with an amount, in intervention and unit order.</summary>
    Public Function GetComunicazioni() As List(Of CCertificazioneSpeseStraordinarie_Telematica_Dettaglio)
        Dim lRit As New List(Of CCertificazioneSpeseStraordinarie_Telematica_Dettaglio)
        Dim lTesta As CCertificazioneSpeseStraordinarie_Telematica_Testa = GetTesta()
        If lTesta Is Nothing Then Return lRit
        For Each lD As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio In lTesta.GetDettagli
            ' A detail is kept when its amount is nonzero (negative amounts are kept) and its
            ' trimmed fiscal code is not blank. Details keep the order in which GetDettagli yields
            ' them, and that order becomes the D record numbering in CreaTesto.
            If lD.ImportoAssegnato <> 0 AndAlso lD.Soggetto_CodiceFiscale.Trim <> "" Then lRit.Add(lD)
        Next
        Return lRit
    End Function

    ''' <summary>
    ''' The checks of the certification (the head and its interventions) on top of the common ones.
    ''' </summary>
    Public Overrides Sub ElaboraDati(Optional pValidaCondominio As Boolean = True)
        ' The common checks run first; the head-specific checks below add to the same
        ' RisultatoVerificaDati and Log.
        MyBase.ElaboraDati(pValidaCondominio)
        Dim lTesta As CCertificazioneSpeseStraordinarie_Telematica_Testa = GetTesta()
        If lTesta Is Nothing Then Exit Sub
        Dim lTelematica As CCertificazioneSpeseStraordinarie_Telematica = lTesta.LinkCertificazioneStraordinariaTelematica
        ' The current count of the certification's log is remembered so that only the messages
        ' added by VerificaInvioTelematico are copied afterwards.
        Dim lLogPrima As Integer = lTelematica.LOG.Count
        Dim lVerifica As New List(Of Object)
        ' A False result marks an error. A True result that still left entries in lVerifica marks
        ' a warning. A True result with no entries leaves the result as the common checks set it.
        If Not lTesta.VerificaInvioTelematico(lVerifica, True, GetGruppoLogCondominio, False, False) Then
            FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
        ElseIf lVerifica.Count > 0 Then
            FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Warning)
        End If
        ' Only the newly appended messages are copied. For example, with 3 messages before and 5
        ' after, indices 3 and 4 go to this model's Log.
        For lIndice As Integer = lLogPrima To lTelematica.LOG.Count - 1
            LOG_AggiungiMessaggio(Log, lTelematica.LOG(lIndice))
        Next
        ' No communications gives only a log warning; the verification result is not changed for
        ' it.
        If GetComunicazioni().Count = 0 Then
            LOG_AggiungiMessaggio(Log, New CMessaggio(My.Resources.Lvw_Warning16, "Nessuna comunicazione da inviare", GetGruppoLogCondominio))
        End If
    End Sub

    ''' <summary>
    ''' Record B: "B", condominium's fiscal code (16), module (8); fields CP001001 administrator's
    ''' fiscal code, CP001002 surname or company, CP001003 name, CP001004 sex, CP001005 date of
    ''' birth, CP001006 comune of birth (or seat), CP001007 province, CP001008 land-register code
    ''' of the condominium's comune, CP001009 send type, CP001010 protocol replaced.
    ''' Records D: "D", condominium's fiscal code, module, communication number (8); fields
    ''' CP002001 intervention code, CP002002 year of start, CP002003 paid by transfer, CP002004
    ''' paid otherwise, CP002005 Superbonus flag, CP002006 building, CP003001..CP003005 section,
    ''' sheet, parcel, extension, sub-unit, CP004001 person's fiscal code, CP004002 kind of person,
    ''' CP004003 amount, CP004004 paid (1/0), CP004005 credit flag, CP004006 particular situation.
    ''' </summary>
    Public Overrides Function CreaTesto(ByRef pGruppoLog As String) As String
        Dim lTesta As CCertificazioneSpeseStraordinarie_Telematica_Testa = GetTesta()
        If lTesta Is Nothing Then Return ""
        ' The condominium's code is upper-cased and trimmed. It is used both for the check and for
        ' the positional part of every record, so an invalid code stops the whole text and returns
        ' an empty string.
        Dim lCF As String = lTesta.Condominio_CodiceFiscale.ToUpper.Trim
        If Not ValidazioneCodiceFiscale(lCF, True) Then
            LOG_AggiungiMessaggio(Log, New CMessaggio(My.Resources.Lvw_Errore16, "Codice fiscale del condominio errato (" & lCF & ")", pGruppoLog))
            FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
            Return ""
        End If

        Dim lCampi As New List(Of String)
        With lTesta
            ' The administrator fields depend on IsAmministratorePersonaGiuridica. A legal person
            ' writes its name in CP001002 and its seat in CP001006/CP001007. A natural person
            ' writes surname, name, sex, date of birth, and comune and province of birth.
            lCampi.Add(CreaCampoNonPosizionale("CP001001", .Amministratore_CodiceFiscale.ToUpper, False))
            If .IsAmministratorePersonaGiuridica Then
                lCampi.Add(CreaCampoNonPosizionale("CP001002", .Amministratore_DenominazionePG, False))
                lCampi.Add(CreaCampoNonPosizionale("CP001006", .Amministratore_ComunePG, False))
                lCampi.Add(CreaCampoNonPosizionale("CP001007", .Amministratore_ProvinciaPG, False))
            Else
                lCampi.Add(CreaCampoNonPosizionale("CP001002", .Amministratore_CognomePF, False))
                lCampi.Add(CreaCampoNonPosizionale("CP001003", .Amministratore_NomePF, False))
                lCampi.Add(CreaCampoNonPosizionale("CP001004", .Amministratore_SessoPF, False))
                lCampi.Add(CreaCampoNonPosizionale("CP001005", FISCALI_DataNP(.Amministratore_DataNascitaPF), False))
                lCampi.Add(CreaCampoNonPosizionale("CP001006", .Amministratore_Comune_NascitaPF, False))
                lCampi.Add(CreaCampoNonPosizionale("CP001007", .Amministratore_Provincia_NascitaPF, False))
            End If
            lCampi.Add(CreaCampoNonPosizionale("CP001008", .Condominio_CodiceCatastale, False))
        End With
        ' With no send type, neither CP001009 nor CP001010 is written. The protocol being replaced
        ' is written only when it is not empty.
        If TipologieInvii.Count > 0 Then
            Dim lTipo As CFiscali_TipologiaInvio = TipologieInvii(0)
            lCampi.Add(CreaCampoNonPosizionale("CP001009", GetCodiceTipoInvio(lTipo.LinkTipo), False))
            If lTipo.ProtocolloTelematico <> "" Then lCampi.Add(CreaCampoNonPosizionale("CP001010", lTipo.ProtocolloTelematico, False))
        End If
        Dim lTesto As String = FISCALI_CreaRecord("B" & FISCALI_CampoAN(lCF, 16) & FISCALI_CampoNU(1, 8), lCampi)
        ' When FISCALI_CreaRecord returns Nothing, no text is produced at all.
        If lTesto Is Nothing Then Return ""

        ' Communications are numbered from 1 in the order of GetComunicazioni; the third
        ' communication gets 3 in its 8-wide numeric field.
        Dim lNumero As Integer = 0
        For Each lD As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio In GetComunicazioni()
            Dim lUI As CCertificazioneSpeseStraordinarie_Telematica_UI = lD.LinkCertificazioneUI
            ' Each detail reaches its intervention through its unit. The intervention fields
            ' CP002001 to CP002006 are therefore repeated in every D record of the units of that
            ' intervention.
            Dim lInt As CCertificazioneSpeseStraordinarie_Telematica_Intervento = lUI.LinkIntervento
            lNumero += 1
            lCampi = New List(Of String)
            lCampi.Add(CreaCampoNonPosizionale("CP002001", lInt.LinkTipo.Valore, False))
            lCampi.Add(CreaCampoNonPosizionale("CP002002", CStr(lInt.AnnoInizio), True))
            lCampi.Add(CreaCampoNonPosizionale("CP002003", FISCALI_ImportoNP(lInt.ImportoBonifici), True))
            lCampi.Add(CreaCampoNonPosizionale("CP002004", FISCALI_ImportoNP(lInt.ImportoAltri), True))
            Dim lFlag110 As String = lInt.GetValoreCampoSuperbonusDetrazione110
            ' The Superbonus flag and the building number are optional. They are written only when
            ' the flag is not blank and the number is not zero.
            If lFlag110.Trim <> "" Then lCampi.Add(CreaCampoNonPosizionale("CP002005", lFlag110, True))
            If lInt.ProgressivoEdificio <> 0 Then lCampi.Add(CreaCampoNonPosizionale("CP002006", CStr(lInt.ProgressivoEdificio), True))
            ' With cadastral data, section and extension are written only when present, while
            ' sheet, parcel and sub-unit are always written. Without cadastral data, CP003006 to
            ' CP003008 carry the date, number and province of the registration request instead.
            If lUI.DisponibilitàDatiCatastali Then
                If lUI.Sezione <> "" Then lCampi.Add(CreaCampoNonPosizionale("CP003001", lUI.Sezione, False))
                lCampi.Add(CreaCampoNonPosizionale("CP003002", lUI.Foglio, False))
                lCampi.Add(CreaCampoNonPosizionale("CP003003", lUI.Particella, False))
                If lUI.EstensioneParticella <> "" Then lCampi.Add(CreaCampoNonPosizionale("CP003004", lUI.EstensioneParticella, False))
                lCampi.Add(CreaCampoNonPosizionale("CP003005", lUI.Subalterno, False))
            Else
                lCampi.Add(CreaCampoNonPosizionale("CP003006", FISCALI_DataNP(lUI.DataDomandaAccatastamento), False))
                lCampi.Add(CreaCampoNonPosizionale("CP003007", lUI.NumeroDomandaAccatastamento, False))
                lCampi.Add(CreaCampoNonPosizionale("CP003008", lUI.ProvinciaDomandaAccatastamento, False))
            End If
            lCampi.Add(CreaCampoNonPosizionale("CP004001", lD.Soggetto_CodiceFiscale.ToUpper, False))
            lCampi.Add(CreaCampoNonPosizionale("CP004002", lD.CodiceTipologiaSoggetto, True))
            lCampi.Add(CreaCampoNonPosizionale("CP004003", FISCALI_ImportoNP(lD.ImportoAssegnato), True))
            ' Full payment is written as the text "1" or "0".
            lCampi.Add(CreaCampoNonPosizionale("CP004004", IIf(lD.PagatoCompletamente, "1", "0"), True))
            Dim lFlagCessione As eCLPC_FlagCessioneSconto = lD.FlagCessioneSconto
            ' An undefined flag on the detail falls back to GetFlagCessioneScontoSenzaOpzioni. The
            ' value for the file comes from MainGestoreFiscali, and a blank value omits CP004005.
            If lFlagCessione = eCLPC_FlagCessioneSconto.Non_Definito Then lFlagCessione = lD.GetFlagCessioneScontoSenzaOpzioni
            Dim lFlag As String = MainGestoreFiscali.CLPC_GetFlagCessioneSconto_ValorePerFile(lFlagCessione)
            If lFlag.Trim <> "" Then lCampi.Add(CreaCampoNonPosizionale("CP004005", lFlag, True))
            ' The particular situation is written only as "1", when set; otherwise the field is
            ' left out.
            If lD.SituazioneParticolare Then lCampi.Add(CreaCampoNonPosizionale("CP004006", "1", True))

            ' The positional part repeats the B prefix and adds the communication number.
            Dim lRecord As String = FISCALI_CreaRecord("D" & FISCALI_CampoAN(lCF, 16) & FISCALI_CampoNU(1, 8) & FISCALI_CampoNU(lNumero, 8), lCampi)
            If lRecord Is Nothing Then
                LOG_AggiungiMessaggio(Log, New CMessaggio(My.Resources.Lvw_Errore16, lD.CreaDescrizioneBreve & ": errore nella creazione del record D", pGruppoLog))
                ' A single failed D record discards the text built so far, including record B, and
                ' returns an empty string.
                Return ""
            End If
            lTesto &= lRecord
        Next
        Return lTesto
    End Function
End Class
