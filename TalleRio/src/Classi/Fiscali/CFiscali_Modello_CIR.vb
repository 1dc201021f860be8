''' <summary>
''' The CIR model (communication of the options for credit transfer or invoice discount) of one
''' condominium: a record B for each communication (intervention, year, amount) followed by a
''' record C for each option (unit, person, amount, transferee).
''' </summary>
Public Class CFiscali_Modello_CIR
    Inherits CFiscali_Modello

    ''' <summary>
    ''' The condominium, and the fiscal year when it is still 0, come only from the first
    ''' communication. An empty collection leaves both unset, and GetServizio and GetFirmatario then
    ''' return Nothing.
    ''' </summary>
    Public Overrides Sub InizializzaModello(ByRef pDatiDaElaborare As CPerCollection, ByRef pInvioStandard As CCatalogo)
        DatiDaElaborare = pDatiDaElaborare
        If DatiDaElaborare.Count > 0 Then
            Dim lCIR As CCIR_Comunicazione = DatiDaElaborare(0)
            LinkCondominio = lCIR.LinkCondominio
            If AnnoFiscale = 0 Then AnnoFiscale = lCIR.AnnoFiscale
        End If
        ' Send types are set up even when there is no data.
        InizializzaTipologieInvii(pInvioStandard)
    End Sub

    Public Overrides Function GetServizio() As CGestoreServizi_Fiscale_Condominio
        If Not AssignedAndSet(LinkCondominio) Then Return Nothing
        ' Looks up the CIR service of this condominium.
        Return MainGestoreServizi.GetServizioPrincipale_Condominiale("CIR").GetServizioCondominio(LinkCondominio)
    End Function

    Public Overrides Function GetFirmatario() As CAmministratore
        If AssignedAndSet(LinkCondominio) Then Return LinkCondominio.LinkRappresentanteFiscale
        Return Nothing
    End Function

    ''' <summary>The deadline: 16 March of the following year (next working day).</summary>
    Public Overrides Function ProponiDataScadenzaModello() As Date
        ' Example: AnnoFiscale 2023 starts from 16 March 2024 before the working-day adjustment.
        Return DATA_TrovaNonFestiva(New Date(AnnoFiscale + 1, 3, 16), True)
    End Function

    ''' <summary>
    ''' The base checks run first. Each problem found here logs an error and downgrades
    ''' RisultatoVerificaDati, without stopping the loop, so every fault is reported in one pass.
    ''' </summary>
    Public Overrides Sub ElaboraDati(Optional pValidaCondominio As Boolean = True)
        MyBase.ElaboraDati(pValidaCondominio)
        For Each lCIR As CCIR_Comunicazione In DatiDaElaborare
            If Not AssignedAndSet(lCIR.LinkTipoIntervento) Then
                LOG_AggiungiMessaggio(Log, New CMessaggio(My.Resources.Lvw_Errore16, lCIR.CreaDescrizioneBreve & ": tipo di intervento non indicato", GetGruppoLogCondominio))
                FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
            End If
            ' A communication with no options would produce a record B with no C records after it.
            If lCIR.Dettagli.Count = 0 Then
                LOG_AggiungiMessaggio(Log, New CMessaggio(My.Resources.Lvw_Errore16, lCIR.CreaDescrizioneBreve & ": nessuna opzione da comunicare", GetGruppoLogCondominio))
                FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
            End If
            For Each lD As CCIR_Comunicazione_Dettaglio In lCIR.Dettagli
                ' A code passes if it is a valid personal fiscal code or an 11-character string
                ' that IsNumeric accepts.
                If Not ValidazioneCodiceFiscale(lD.Soggetto_CF) AndAlso Not (lD.Soggetto_CF.Length = 11 AndAlso IsNumeric(lD.Soggetto_CF)) Then
                    LOG_AggiungiMessaggio(Log, New CMessaggio(My.Resources.Lvw_Errore16, lD.GetRiferimento & ": codice fiscale del soggetto errato (" & lD.Soggetto_CF & ")", GetGruppoLogCondominio))
                    FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
                End If
                ' The transferee's code is checked with the same rule as the person's code.
                If Not ValidazioneCodiceFiscale(lD.Fornitore_CF) AndAlso Not (lD.Fornitore_CF.Length = 11 AndAlso IsNumeric(lD.Fornitore_CF)) Then
                    LOG_AggiungiMessaggio(Log, New CMessaggio(My.Resources.Lvw_Errore16, lD.GetRiferimento & ": codice fiscale del cessionario errato (" & lD.Fornitore_CF & ")", GetGruppoLogCondominio))
                    FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Record B: "B", condominium's fiscal code (16), communication number (8); fields CI001001
    ''' send type, CI001002 protocol replaced, CI001003 first SAL protocol, CI002001 intervention
    ''' code, CI002002 year of the expense, CI002003 expense, CI002004 Superbonus, CI002005 SAL,
    ''' CI002006 free building, CI002007 first year of expense, CI003001..CI003004 the "visto"
    ''' fiscal codes and signature. Records C: "C", condominium's fiscal code, communication number,
    ''' option number (8); fields CC001001..CC001005 section, sheet, parcel, extension, sub-unit,
    ''' CC002001 person's fiscal code, CC002002 amount of the option, CC003001 option (1 transfer,
    ''' 2 discount), CC003002 transferee's fiscal code, CC003003 date, CC003004 kind of transferee.
    ''' </summary>
    Public Overrides Function CreaTesto(ByRef pGruppoLog As String) As String
        Dim lTesto As String = ""
        ' The condominium's code is trimmed and upper-cased once, then used as the key of every B
        ' and C record.
        Dim lCF As String = LinkCondominio.CodiceFiscale.ToUpper.Trim
        ' Communications are numbered from 1 in collection order. Each B record shares its number
        ' with the C records that follow it.
        Dim lNumero As Integer = 0
        For Each lCIR As CCIR_Comunicazione In DatiDaElaborare
            lNumero += 1
            Dim lCampi As New List(Of String)
            ' The send type comes from the first configured send type only. The field is omitted
            ' when none is configured.
            If TipologieInvii.Count > 0 Then
                lCampi.Add(CreaCampoNonPosizionale("CI001001", GetCodiceTipoInvio(CType(TipologieInvii(0), CFiscali_TipologiaInvio).LinkTipo), False))
            End If
            ' The protocol and its progressive number are joined into one field value.
            If lCIR.ProtocolloTelematicoSostAnn <> "" Then lCampi.Add(CreaCampoNonPosizionale("CI001002", lCIR.ProtocolloTelematicoSostAnn & lCIR.ProgressivoInvioSostAnn, False))
            If lCIR.ProtocolloTelematicoPrimoSAL <> "" Then lCampi.Add(CreaCampoNonPosizionale("CI001003", lCIR.ProtocolloTelematicoPrimoSAL & lCIR.ProgressivoInvioPrimoSAL, False))
            If AssignedAndSet(lCIR.LinkTipoIntervento) Then lCampi.Add(CreaCampoNonPosizionale("CI002001", lCIR.LinkTipoIntervento.Valore, False))
            ' The expense year and amount are always written, even when zero.
            lCampi.Add(CreaCampoNonPosizionale("CI002002", CStr(lCIR.AnnoSpesa), True))
            lCampi.Add(CreaCampoNonPosizionale("CI002003", FISCALI_ImportoNP(lCIR.ImportoSpesaSostenuta), True))
            If lCIR.Superbonus Then lCampi.Add(CreaCampoNonPosizionale("CI002004", "1", True))
            If lCIR.SAL <> 0 Then lCampi.Add(CreaCampoNonPosizionale("CI002005", CStr(lCIR.SAL), True))
            If lCIR.EdiliziaLibera Then lCampi.Add(CreaCampoNonPosizionale("CI002006", "1", True))
            If lCIR.PrimoAnnoSpesa <> 0 Then lCampi.Add(CreaCampoNonPosizionale("CI002007", CStr(lCIR.PrimoAnnoSpesa), True))
            If lCIR.Visto_CF_Responsabile <> "" Then lCampi.Add(CreaCampoNonPosizionale("CI003001", lCIR.Visto_CF_Responsabile, False))
            If lCIR.Visto_CF_CAF <> "" Then lCampi.Add(CreaCampoNonPosizionale("CI003002", lCIR.Visto_CF_CAF, False))
            If lCIR.Visto_CF_Professionista <> "" Then lCampi.Add(CreaCampoNonPosizionale("CI003003", lCIR.Visto_CF_Professionista, False))
            If lCIR.Visto_Firma <> "" Then lCampi.Add(CreaCampoNonPosizionale("CI003004", lCIR.Visto_Firma, False))
            Dim lRecord As String = FISCALI_CreaRecord("B" & FISCALI_CampoAN(lCF, 16) & FISCALI_CampoNU(lNumero, 8), lCampi)
            ' If any record cannot be built, the whole text is discarded and an empty string is
            ' returned.
            If lRecord Is Nothing Then Return ""
            lTesto &= lRecord

            ' Option numbers restart at 1 for each communication. Example: the third option of the
            ' second communication gets keys 00000002 and 00000003.
            Dim lOpzione As Integer = 0
            For Each lD As CCIR_Comunicazione_Dettaglio In lCIR.Dettagli
                lOpzione += 1
                lCampi = New List(Of String)
                If lD.UI_Sezione <> "" Then lCampi.Add(CreaCampoNonPosizionale("CC001001", lD.UI_Sezione, False))
                lCampi.Add(CreaCampoNonPosizionale("CC001002", lD.UI_Foglio, False))
                lCampi.Add(CreaCampoNonPosizionale("CC001003", lD.UI_Particella, False))
                If lD.UI_EstensioneParticella <> "" Then lCampi.Add(CreaCampoNonPosizionale("CC001004", lD.UI_EstensioneParticella, False))
                lCampi.Add(CreaCampoNonPosizionale("CC001005", lD.UI_Subalterno, False))
                lCampi.Add(CreaCampoNonPosizionale("CC002001", lD.Soggetto_CF.ToUpper, False))
                lCampi.Add(CreaCampoNonPosizionale("CC002002", FISCALI_ImportoNP(lD.Soggetto_ImportoOpzione), True))
                Dim lTipoOpzione As String = "1"
                ' Only a transfer type of "SCO" gives option 2 (discount). Any other type, or no
                ' type, gives 1 (transfer).
                If AssignedAndSet(lD.LinkTipoCessione) AndAlso lD.LinkTipoCessione.Valore = "SCO" Then lTipoOpzione = "2"
                lCampi.Add(CreaCampoNonPosizionale("CC003001", lTipoOpzione, True))
                lCampi.Add(CreaCampoNonPosizionale("CC003002", lD.Fornitore_CF.ToUpper, False))
                ' The transfer date is always written, even when unset.
                lCampi.Add(CreaCampoNonPosizionale("CC003003", FISCALI_DataNP(lD.Fornitore_DataCessione), False))
                If AssignedAndSet(lD.LinkTipoCessionario) Then lCampi.Add(CreaCampoNonPosizionale("CC003004", lD.LinkTipoCessionario.Valore, False))
                ' The C key extends the B key with the option number, which ties each option to
                ' its communication.
                lRecord = FISCALI_CreaRecord("C" & FISCALI_CampoAN(lCF, 16) & FISCALI_CampoNU(lNumero, 8) & FISCALI_CampoNU(lOpzione, 8), lCampi)
                If lRecord Is Nothing Then Return ""
                lTesto &= lRecord
            Next
        Next
        Return lTesto
    End Function
End Class
