' Builds the data rows that feed the program's Crystal Reports prints. It collects the distinct
' esercizi behind a set of rate deadlines or rate groups, and it assembles the header record
' (CCR_Item1) for a condominio, a studio or an amministratore. It also fills detail rows
' (CStampaGenerica_Dettaglio) for rate, conti correnti and versamenti, restyles named field
' objects in a report, and opens the online-access letter. The header builder reads its switches
' from the "Stampe" program parameters and the studio registry held by MainInstaller(). It gets
' its last line from CR_StringaLuogoStampa and CR_StringaDataOraStampa, and the date helper
' depends on the global gUltimaDataStampa.
Imports Ionic.Zip
Imports MessaggiTrayGeco
Imports Newtonsoft.Json
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms

Partial Public Module FunzioniEStampeBralaTix

#Region "CROSS REPORT DEFINITION"

    ''' <summary>
    ''' Returns each esercizio referenced by the given scadenze once, reached through each
    ''' scadenza's rate group. For example, three scadenze whose rate groups all belong to the same
    ''' esercizio yield a single entry.
    ''' </summary>
    Public Function Esercizi_GetDaScadenzeRate(pScadenze As CPerCollection) As CPerCollection
        Dim ris As New CPerCollection(True, Nothing, MainDB())
        Dim oScad As CGruppoRate_Scadenza

        ' The result collection is set up for CEsercizio items before the loop adds anything.
        ris.CaricaElementi(GetType(CEsercizio))

        ' When pScadenze is not assigned the loop is skipped and the collection is returned as
        ' prepared above.
        If Assigned(pScadenze) Then
            For Each oScad In pScadenze
                ' The Contains check keeps the result free of duplicates however many scadenze
                ' share an esercizio.
                If Not ris.Contains(oScad.LinkGruppoRate.LinkEsercizio) Then
                    ris.AggiungiNuovo(oScad.LinkGruppoRate.LinkEsercizio)
                End If
            Next
        End If

        Return ris
    End Function

    ''' <summary>
    ''' Same deduplicating collection as Esercizi_GetDaScadenzeRate, but it reads the esercizio
    ''' directly from each rate group instead of going through a scadenza.
    ''' </summary>
    Public Function Esercizi_GetDaGruppiRate(pGruppiRate As CPerCollection) As CPerCollection
        Dim ris As New CPerCollection(True, Nothing, MainDB())
        Dim oGruppoRate As CGruppoRate

        ris.CaricaElementi(GetType(CEsercizio))

        If Assigned(pGruppiRate) Then
            For Each oGruppoRate In pGruppiRate
                If Not ris.Contains(oGruppoRate.LinkEsercizio) Then
                    ris.AggiungiNuovo(oGruppoRate.LinkEsercizio)
                End If
            Next
        End If

        Return ris
    End Function

    ''' <summary>
    ''' Linear search that returns the first header whose Id1 matches, or Nothing. The default
    ''' NonDefinita type acts as a wildcard. Example: for items (Id1=5, Condominio) and (Id1=5,
    ''' Studio), pId=5 with Tipo Studio returns the second, while the default returns the first.
    ''' </summary>
    Public Function CR_EsisteIntestazione(pIntestazioni As List(Of CCR_Item1), pId As Integer, Optional pTipo As eCR_TipoIntestazione = eCR_TipoIntestazione.NonDefinita) As CCR_Item1
        For Each ris In pIntestazioni
            If ris.Id1 = pId Then
                If pTipo = eCR_TipoIntestazione.NonDefinita OrElse pTipo = ris.Tipo1 Then
                    Return ris
                End If
            End If
        Next

        Return Nothing
    End Function


    ''' <summary>
    ''' Builds one header record in one of three layouts, chosen in this order: condominio (when
    ''' pCondominio is assigned), studio only (pStudio), or amministratore only. Testo1–Testo4 carry
    ''' name, identity/address, studio or admin lines and contacts plus notes. Testo5 carries place
    ''' and date, and Testo6 optionally joins Testo2–Testo4. When none of the three is passed, the
    ''' item keeps its defaults apart from Testo5 and Testo6.
    ''' </summary>
    Public Function CR_InizializzaIntestazione(pOpzioniStampa As COpzioniStampa,
                                            Optional pCondominio As CCondominio = Nothing,
                                            Optional pAmministratore As CAmministratore = Nothing,
                                            Optional pStudio As CAnagraficaStudio = Nothing,
                                            Optional pCreaAncheTestoUnico As Boolean = False,
                                            Optional ByRef pEsercizio As CEsercizio = Nothing) As CCR_Item1

        Dim oItem As New CCR_Item1
        Dim oInd As CIndirizzoBase
        Dim oIndirizzo As CIndirizzo
        Dim sTesto As String
        Dim sNote As String = ""
        Dim oPar As CParametroSistema
        Dim oEsercizio As CEsercizio
        Dim sPrefissoStudio As String
        Dim bIncludiIBAN As Boolean
        Dim bIncludiPIVA As Boolean
        Dim bIncludiCF As Boolean
        Dim bIncludiVmeet As Boolean
        Dim bIncludiTPhone As Boolean
        Dim oContoCorrente As CContoCorrente
        Dim sIBANCondominio As String = ""
        Dim sLinkVmeetCond As String = ""
        Dim sLinkTPhoneCond As String = ""

        ' All layout switches come from the "Stampe" program parameters, read once per call.
        sPrefissoStudio = GetParametroProgramma("Stampe", "PrefissoStudioInIntestazione").ValoreStringa
        bIncludiIBAN = GetParametroProgramma("Stampe", "IncludiIBANCondominioInIntestazioniStampe").ValoreBooleano
        bIncludiPIVA = GetParametroProgramma("Stampe", "IncludiPIVAInIntestazioniStampe").ValoreBooleano
        bIncludiCF = GetParametroProgramma("Stampe", "IncludiCFInIntestazioniStampe").ValoreBooleano
        bIncludiVmeet = GetParametroProgramma("Stampe", "IncludiVMEETCondominioInIntestazioniStampe").ValoreBooleano
        bIncludiTPhone = GetParametroProgramma("Stampe", "IncludiTPhoneCondominioInIntestazioniStampe").ValoreBooleano

        oEsercizio = pOpzioniStampa.LinkEsercizio
        oContoCorrente = Nothing

        ' An esercizio passed explicitly overrides the one carried by the print options.
        If AssignedAndSet(pEsercizio) Then
            oEsercizio = pEsercizio
        End If

        If bIncludiIBAN Then
            'L'IBAN utilizzato per gli stampati è possibile specificarlo in CONTEXT_DEFAULT_ESERCIZIO del PonteCondominio per un cononimo. 
            'Se non è specificato viene recuperato il primo CC BOLLETTARIO TIPO RIF CONDOMINIO del PonteCondominio (BANCA/POSTA) non vuoto.

            If AssignedAndSet(oEsercizio) Then
                Dim oPonte As CPonteEsercizioConto

                oPonte = oEsercizio.GetPonteEsercizioContoPredefinito_BancaPosta(True)
                ' A bridge account counts only if its conto has a non-empty IBAN; otherwise
                ' oContoCorrente stays Nothing and no IBAN is printed.
                If AssignedAndSet(oPonte) AndAlso oPonte.LinkContoCondominio.LinkConto.IBAN <> "" Then
                    oContoCorrente = oPonte.LinkContoCondominio.LinkConto
                End If
            ElseIf AssignedAndSet(pCondominio) Then
                Dim oPonteCC As CPonteCondominioConto

                oPonteCC = pCondominio.GetContoCorrentePredefinito(True)
                If AssignedAndSet(oPonteCC) AndAlso oPonteCC.LinkConto.IBAN <> "" Then
                    oContoCorrente = oPonteCC.LinkConto
                End If
            End If
        End If

        'Recupera indirizzo V-MEET del condominio 
        If AssignedAndSet(oEsercizio) AndAlso Not AssignedAndSet(pCondominio) AndAlso MainController.IsDebugging Then Stop

        If bIncludiVmeet Then
            ' The esercizio's own condominio takes precedence over pCondominio for the V-MEET
            ' link.
            If AssignedAndSet(oEsercizio) Then
                sLinkVmeetCond = oEsercizio.LinkCondominio.LinkVmeet
            ElseIf AssignedAndSet(pCondominio) Then
                sLinkVmeetCond = pCondominio.LinkVmeet
            End If
        End If

        'Recupera codice T-PHONE del condominio
        If bIncludiTPhone Then
            ' The same precedence applies to the T-Phone code: esercizio first, then pCondominio.
            If AssignedAndSet(oEsercizio) Then
                sLinkTPhoneCond = oEsercizio.LinkCondominio.CodiceTPhone
            ElseIf AssignedAndSet(pCondominio) Then
                sLinkTPhoneCond = pCondominio.CodiceTPhone
            End If
        End If

        'Intestazione con studio e condominio (tipo=1)
        If Assigned(pCondominio) Then
            ' Condominio layout: Id1/Tipo1 identify the condominio, and Testo2 holds its fiscal
            ' code and first address, plus the IBAN when one was found.
            oItem.Id1 = pCondominio.Id
            oItem.Tipo1 = CInt(eCR_TipoIntestazione.Condominio)
            ' Installations for which IsNorlaTro() is true print the plain Nome, and all others
            ' print SysDescrizioneBreve.
            If MainInstaller().AnagraficaStudio.IsNorlaTro() Then
                oItem.Testo1 = pCondominio.Nome
            Else
                oItem.Testo1 = pCondominio.SysDescrizioneBreve
            End If
            ' Uses the first entry of Indirizzi, so the condominio is expected to have at least
            ' one address.
            oIndirizzo = pCondominio.Indirizzi(0)
            oItem.Testo2 = "c.f. " & pCondominio.CodiceFiscale & " - " & oIndirizzo.StringaIndirizzo(False, False, False)
            If AssignedAndSet(oContoCorrente) Then
                oItem.Testo2 = Txt_ConcatenaStringa(oItem.Testo2, "IBAN " & oContoCorrente.IBAN, " - ")
            End If

            ' The two links are joined with " - " and then placed on a new line of Testo2.
            ' Example: link "abc" and code "123" add the line "Link V-MEET: abc - T-Phone: 123".
            sTesto = ""
            If sLinkVmeetCond <> "" Then
                sTesto = Txt_ConcatenaStringa(sTesto, "Link V-MEET: " & sLinkVmeetCond, " - ", False)
            End If
            If sLinkTPhoneCond <> "" Then
                sTesto = Txt_ConcatenaStringa(sTesto, "T-Phone: " & sLinkTPhoneCond, " - ", False)
            End If
            If sTesto <> "" Then
                oItem.Testo2 = Txt_ConcatenaStringa(oItem.Testo2, sTesto, vbNewLine)
            End If

            ' With an amministratore, Testo3/Testo4 describe that person (postal address, own
            ' contacts and licence notes). Without one, they describe the condominio's studio.
            If Assigned(pAmministratore) Then
                'Amministratore
                oItem.Id2 = pAmministratore.Id
                oInd = pAmministratore.LinkAnagrafica.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale)

                oItem.Testo3 = sPrefissoStudio
                oItem.Testo3 = Txt_ConcatenaStringa(oItem.Testo3, pAmministratore.LinkAnagrafica.RagioneSociale)
                ' CF and P.IVA are shown here only as allowed by the IncludiCF/IncludiPIVA
                ' parameters.
                oItem.Testo3 = Txt_ConcatenaStringa(oItem.Testo3, pAmministratore.LinkAnagrafica.StringaPIVA_CF(True, False, bIncludiCF, bIncludiPIVA), " - ")

                oItem.Testo3 &= " - " & oInd.StringaIndirizzo(False, False, False)
                oItem.Testo4 = CR_StringaRecapitiAmministratorePerIntestazione(pAmministratore, pCondominio)
                'Note amministratore
                sNote = pAmministratore.LinkLicenza.NoteIntestazione
            Else
                'Studio
                oInd = pCondominio.LinkAnagraficaStudio.Indirizzi(0)
                oItem.Testo3 = sPrefissoStudio
                oItem.Testo3 = Txt_ConcatenaStringa(oItem.Testo3, pCondominio.LinkAnagraficaStudio.RagioneSociale)
                oItem.Testo3 = Txt_ConcatenaStringa(oItem.Testo3, pCondominio.LinkAnagraficaStudio.StringaPIVA_CF(True, False, bIncludiCF, bIncludiPIVA), " - ")

                oItem.Testo3 &= " - " & oInd.StringaIndirizzo(False, False, False)
                oItem.Testo4 = pCondominio.LinkAnagraficaStudio.GetStringaRecapitiLicenza(False)
                'Note studio
                sNote = pCondominio.LinkAnagraficaStudio.NoteIntestazione
            End If
        Else
            'Solo studio (tipo=2)
            If Assigned(pStudio) Then
                ' Studio-only layout. Here P.IVA and CF are always requested, whatever the
                ' parameters say, and Testo4 is left for the notes added below.
                oItem.Id1 = pStudio.Id
                oItem.Tipo1 = CInt(eCR_TipoIntestazione.Studio)
                oInd = pStudio.Indirizzi(0)
                oItem.Testo1 = pStudio.RagioneSociale
                oItem.Testo2 = Txt_ConcatenaStringa(pStudio.StringaPIVA_CF(True, False, True, True), oInd.StringaIndirizzo(False, False, False), " - ")
                oItem.Testo3 = pStudio.GetStringaRecapitiLicenza(False)
                'Note studio
                sNote = pStudio.NoteIntestazione
            Else
                'Solo amministratore (tipo=3)
                'indica 
                'a)non informazioni sullo studio   
                'b)informazioni riferite all'amministratore e alla sua licenza (e non allo studio)

                If Assigned(pAmministratore) Then
                    ' Amministratore-only layout: Id1 and Id2 both carry the admin's Id, and the
                    ' contacts are computed with pCondominio, which is Nothing on this path.
                    oItem.Tipo1 = CInt(eCR_TipoIntestazione.Amministratore)
                    oItem.Id1 = pAmministratore.Id
                    oItem.Id2 = pAmministratore.Id
                    oItem.Testo1 = pAmministratore.LinkAnagrafica.RagioneSociale
                    oInd = pAmministratore.LinkAnagrafica.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale)
                    oItem.Testo2 = Txt_ConcatenaStringa(pAmministratore.LinkAnagrafica.StringaPIVA_CF(True, False, True, True), oInd.StringaIndirizzo(False, False, False), " - ")
                    oItem.Testo3 = CR_StringaRecapitiAmministratorePerIntestazione(pAmministratore, pCondominio)
                    sNote = pAmministratore.LinkLicenza.NoteIntestazione
                End If
            End If
        End If

        'Aggiunge la dicitura informativa Privacy come ultima riga 
        oPar = GetParametroProgramma("Stampe", "DicituraPrivacyInBasso")

        ' The privacy text is merged into the notes only when it is not meant for the bottom of
        ' the page. DicituraPrivacyPrimaDiNote then places it before the notes (space-joined and
        ' trimmed) or after them. Example: notes "Orari 9-12" with the flag set become
        ' "Informativa… Orari 9-12".
        If Not oPar.ValoreBooleano Then
            oPar = GetParametroProgramma("Stampe", "DicituraPrivacyPrimaDiNote")

            ' The condominio's privacy text wins over the studio's. With neither of them, no
            ' privacy text is added.
            If AssignedAndSet(pCondominio) Then
                If oPar.ValoreBooleano Then
                    sNote = Trim(pCondominio.DicituraInformativaPrivacy & " " & sNote)
                Else
                    sNote = Txt_ConcatenaStringa(sNote, pCondominio.DicituraInformativaPrivacy)
                End If
            ElseIf AssignedAndSet(pStudio) Then
                If oPar.ValoreBooleano Then
                    sNote = Trim(pStudio.DicituraInformativaPrivacy & " " & sNote)
                Else
                    sNote = Txt_ConcatenaStringa(sNote, pStudio.DicituraInformativaPrivacy)
                End If
            End If
        End If

        ' Notes are appended to Testo4; in the studio-only and admin-only layouts Testo4 is empty
        ' beforehand, so it holds only the notes.
        If sNote <> "" Then
            oItem.Testo4 = Txt_ConcatenaStringa(oItem.Testo4, sNote)
        End If

        ' Last header line: print place, then date/time, joined with ", ".
        oItem.Testo5 = Txt_ConcatenaStringa(CR_StringaLuogoStampa(), CR_StringaDataOraStampa(pOpzioniStampa), ", ")

        sTesto = ""
        If pCreaAncheTestoUnico Then
            'I campi testo2, testo3, testo4 verranno dati piu' maneggiabili all'interno della maschera.
            'Cio' porta comunque problemi alle stampe storiche e ai relativi template. 
            sTesto = Txt_ConcatenaStringa(sTesto, oItem.Testo2, vbCrLf)
            ' Testo6 is the CRLF-joined copy of Testo2–Testo4. It is built only on request and is
            ' otherwise an empty string.
            sTesto = Txt_ConcatenaStringa(sTesto, oItem.Testo3, vbCrLf)
            sTesto = Txt_ConcatenaStringa(sTesto, oItem.Testo4, vbCrLf)
        End If
        oItem.Testo6 = sTesto

        Return oItem
    End Function

    ''' <summary>
    ''' Returns the print place from the studio's first address, preferring Località over Comune, or
    ''' an empty string when UsaLuogoStampa is off.
    ''' </summary>
    Public Function CR_StringaLuogoStampa() As String
        Dim sRis As String = ""

        If MainInstaller().AnagraficaStudio.UsaLuogoStampa Then
            With CType(MainInstaller().AnagraficaStudio.Indirizzi(0), CIndirizzo)
                If .Località <> "" Then
                    sRis = .Località
                Else
                    sRis = .Comune
                End If
            End With
        End If

        Return sRis
    End Function

    ''' <summary>
    ''' Builds the date/time text from the print options. It returns an empty string unless
    ''' MostraDataStampa is set. The option values are read as strings and used as Boolean or Date
    ''' through VB's implicit conversions.
    ''' </summary>
    Public Function CR_StringaDataOraStampa(ByRef pOpzioniStampa As COpzioniStampa) As String
        Dim sTesto As String = ""
        Dim dData As Date

        'Data e ora stampa
        If pOpzioniStampa.TrovaParametroPerNomeProprietà("MostraDataStampa", True, True, True).ValoreStringa Then
            ' For DataStampa the lookup is given the last print date, or today's date while
            ' gUltimaDataStampa is still Date.MinValue.
            dData = pOpzioniStampa.TrovaParametroPerNomeProprietà("DataStampa", True, IIf(gUltimaDataStampa = Date.MinValue, Today.Date, gUltimaDataStampa), False).ValoreStringa

            ' DataStampaBreve picks the short Italian date format over the long one.
            If pOpzioniStampa.TrovaParametroPerNomeProprietà("DataStampaBreve", True, False, True).ValoreStringa Then
                sTesto = Txt_ConcatenaStringa(sTesto, FormattaData(dData, eTipoFormatoData.eTFD_Italiano), ", ")
            Else
                sTesto = Txt_ConcatenaStringa(sTesto, FormattaData(dData, eTipoFormatoData.eTFD_ItalianoLungo), ", ")
            End If
            If pOpzioniStampa.TrovaParametroPerNomeProprietà("OraStampa", True, False, True).ValoreStringa Then
                ' The time is taken from the current clock, not from the print date, and is
                ' appended after " - ".
                sTesto = Txt_ConcatenaStringa(sTesto, FormattaOra(Now, "HH:mm"), " - ")
            End If
        End If

        Return sTesto
    End Function
    '*** fine funzioni per l'impostazione dei parametri dei modelli di stampa V2 ***

    Public Function CR_CreaDestinatarioGenerico(Optional pNominativo As String = "Ai sig.ri condomini,",
                                                Optional pStringaIndirizzo As String = "Loro sedi",
                                                Optional pCondominio As CCondominio = Nothing,
                                                Optional pEsercizio As CEsercizio = Nothing,
                                                Optional pLicenza As CAnagraficaStudio = Nothing) As CCR_Anagrafica
        ' A blank anagrafica with no address type is used, so every field of the recipient comes
        ' from the optional arguments. The defaults give a generic "all condomini" recipient.
        Dim oAnagrafica As New CAnagrafica
        Dim oDestinatario As CCR_Anagrafica

        oDestinatario = CR_CreaDettaglioAnagraficaV1(oAnagrafica, eTipoIndirizzo.eTI_Nessuno, pCondominio, pEsercizio, pLicenza, Nothing, Nothing)
        ' Name and address are overwritten after creation, replacing whatever the detail builder
        ' derived from the blank anagrafica.
        oDestinatario.RagioneSociale = pNominativo
        oDestinatario.Indirizzo = pStringaIndirizzo

        Return oDestinatario
    End Function

    ''' <summary>
    ''' Shows the wait cursor while the report and its options are prepared, then restores the
    ''' default cursor after the form's Mostra call returns.
    ''' </summary>
    Public Sub CR_ApriStampaLetteraAccessoOnline(pFrmCaller As Form, pOnline As COnline, pDestinatari As CPerCollection)
        Dim frmStampa As frmOS_LetteraAccessoOnline
        Dim rptLett As rptLetteraAccessoOnline
        Dim oOpzStampa As COpzioniStampa
        Dim sTitolo As String

        pFrmCaller.Cursor = Cursors.WaitCursor
        rptLett = New rptLetteraAccessoOnline

        sTitolo = "Dati accesso servizi online"
        ' The options are tied to the installation's studio Id, and the title is upper-cased for
        ' the printout, while the export title keeps the original case.
        oOpzStampa = Stampa_InizializzaOpzioni(rptLett, MainInstaller().AnagraficaStudio.Id, Nothing, Nothing, sTitolo.ToUpper)
        oOpzStampa.SetTitoloEsportazione(sTitolo)

        frmStampa = New frmOS_LetteraAccessoOnline()
        frmStampa.Mostra(oOpzStampa, rptLett, pOnline, pDestinatari)

        pFrmCaller.Cursor = Cursors.Default
    End Sub

    '********** GESTIONE STAMPE ANACI GEST (inizio) **********
    Public Function CR_CreaDettaglioRata(pRata As CRata,
                                         Optional pIdCollegamento As Integer = Nothing,
                                         Optional pRaggruppaEsercizio As Boolean = False,
                                         Optional pUsaSaldoRata As Boolean = False,
                                         Optional pProspettoRateTabellare As Boolean = False) As CStampaGenerica_Dettaglio

        ' Produces one rata detail row; when pRata is not assigned it returns an empty row.
        ' pIdCollegamento defaults to 0, because Nothing for an Integer is 0.
        Dim oDettaglio As New CStampaGenerica_Dettaglio
        Dim sNome As String
        Dim lId As Integer
        Dim dSaldoIniziale As Double
        Dim iDecimali As Integer

        If Assigned(pRata) Then
            lId = pRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.LinkAnagrafica.Id
            sNome = pRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.LinkAnagrafica.RagioneSociale
            ' PosizioneC1 is "name id", e.g. "Condomino 42".
            oDettaglio.PosizioneC1 = sNome & " " & lId
            oDettaglio.PosizioneC2 = pRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.LinkUI.StringaPosizione
            If pRaggruppaEsercizio Then
                Dim sEsercizio As String
                sEsercizio = pRata.LinkGruppoRate_QuotaPersona.LinkGruppoRate_Anagrafica.LinkGruppoRate.LinkEsercizio.NomeEsteso
                ' The esercizio name is appended to PosizioneC1 with no separator and is also kept
                ' alone in Testo5.
                oDettaglio.PosizioneC1 &= sEsercizio
                oDettaglio.Testo5 = sEsercizio
            Else
                oDettaglio.Testo5 = ""
            End If
            oDettaglio.Intero1 = pRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.LinkAnagrafica.Id
            oDettaglio.Intero2 = pRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.Id
            ' Testo1 is passed to the unit's building/stair/interior code routine as its argument.
            pRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(oDettaglio.Testo1)
            oDettaglio.Testo2 = pRata.Codice
            oDettaglio.Testo3 = Txt_ConcatenaStringa(pRata.LinkGruppoRate_QuotaPersona.LinkGruppoRate_Anagrafica.LinkGruppoRate.Descrizione, pRata.Causale, " - ")
            oDettaglio.Intero3 = pRata.Numero
            oDettaglio.Data1 = pRata.Data
            oDettaglio.Id1 = pIdCollegamento

            dSaldoIniziale = 0
            ' The opening balance is carried only when its sign matches the rata's flag: a credit
            ' flag with a negative balance, or a debit flag with a positive one. Example: debit
            ' flag with balance 150 gives Importo2 = 150, and the same flag with -80 leaves
            ' Importo2 untouched.
            If (pRata.Tipo And eTipoScadenzaRata.eTSR_SaldoPrecCredito) <> 0 AndAlso _
                pRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.SaldoIniziale < 0 Then
                dSaldoIniziale += pRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.SaldoIniziale
            ElseIf (pRata.Tipo And eTipoScadenzaRata.eTSR_SaldoPrecDebito) <> 0 AndAlso _
                pRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.SaldoIniziale > 0 Then
                dSaldoIniziale += pRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.SaldoIniziale
            End If

            If dSaldoIniziale <> 0 Then
                oDettaglio.Importo2 = dSaldoIniziale
            End If

            ' Tabular layout: Importo1 is the rata's balance and Importo3 its formatted amount,
            ' and Importo4 is their difference rounded to 2 decimals. Example: amount 300 and
            ' SaldoRata 120 give Importo4 180.
            If pProspettoRateTabellare Then
                oDettaglio.Testo3 = Txt_ConcatenaStringa(oDettaglio.Testo3, oDettaglio.Testo1, " - ") 'MEV 1552
                oDettaglio.Importo1 = pRata.SaldoRata
                oDettaglio.Importo3 = FormattaValuta(pRata.Importo, False)
                oDettaglio.Importo4 = FormattaNumero(oDettaglio.Importo3 - oDettaglio.Importo1, 2, True, True)
            Else
                ' In the standard layout one amount is printed, chosen by pUsaSaldoRata, and
                ' rounded to the configured currency decimals.
                iDecimali = GlobParametriInternazionali.DecimaliValuta
                oDettaglio.Importo1 = FormattaNumero(pRata.GetImporto(pUsaSaldoRata), iDecimali, True, True)
            End If
        End If

        Return oDettaglio
    End Function

    ''' <summary>
    ''' Produces one conto corrente detail row; an unassigned conto gives an empty row. pEsercizio
    ''' must be assigned whenever pIncludiNomeEsercizio is True.
    ''' </summary>
    Public Function CR_CreaDettaglioContoCorrente(pContoCorrente As CContoCorrente,
                                                  Optional pCondominio As CCondominio = Nothing,
                                                  Optional pEsercizio As CEsercizio = Nothing,
                                                  Optional pIncludiIntestatarioCC As Boolean = False,
                                                  Optional pIncludiNomeEsercizio As Boolean = False,
                                                  Optional pUsaNomeBancaInveceDiCodice As Boolean = False) As CStampaGenerica_Dettaglio
        Dim oDettaglio As New CStampaGenerica_Dettaglio
        Dim sCC As String = ""
        Dim sCodBanca As String = ""

        If Assigned(pContoCorrente) Then
            oDettaglio.Intero1 = pContoCorrente.Id
            If pIncludiNomeEsercizio Then
                sCC = pEsercizio.NomeEsteso
            End If
            If pUsaNomeBancaInveceDiCodice Then
                ' sCodBanca is filled by one of two routines, depending on whether the bank name
                ' or the bank code is wanted.
                pContoCorrente.CalcolaBancaFiliale(sCodBanca)
            Else
                pContoCorrente.CalcolaCodiceBancaNomeFiliale(sCodBanca)
            End If
            ' Testo1 becomes "[esercizio, ]bank - IBAN …", with the esercizio prefix only when
            ' requested.
            sCC = Txt_ConcatenaStringa(sCC, sCodBanca & " - IBAN " & pContoCorrente.IBAN, ", ")

            oDettaglio.Testo1 = sCC

            If pIncludiIntestatarioCC Then
                sCC = pContoCorrente.IntestatoA
            Else
                sCC = ""
            End If

            oDettaglio.Testo2 = sCC

            ' Intero2 and Intero3 keep their default values when the condominio or the esercizio
            ' is missing.
            If Assigned(pCondominio) Then
                oDettaglio.Intero2 = pCondominio.Id
            End If

            If Assigned(pEsercizio) Then
                oDettaglio.Intero3 = pEsercizio.Id
            End If
        End If

        Return oDettaglio
    End Function

    ''' <summary>
    ''' Restyles every field object whose name starts with pPrefisso (case-insensitive, current
    ''' culture), setting background, drop shadow and suppression.
    ''' </summary>
    Public Sub CR_AggiornaFormatoFieldObject(ByRef pReport As CrystalDecisions.CrystalReports.Engine.ReportDocument, pPrefisso As String, pColoreSfondo As Drawing.Color, pOmbreggiatura As Boolean, Optional pMostra As Boolean = True)
        Dim sect As CrystalDecisions.CrystalReports.Engine.Section
        Dim ro As CrystalDecisions.CrystalReports.Engine.ReportObject
        Dim oField As CrystalDecisions.CrystalReports.Engine.FieldObject
        Dim s As CrystalDecisions.CrystalReports.Engine.ReportDocument


        ' All sections and their report objects are scanned, and objects of any other kind are
        ' left unchanged.
        For Each sect In pReport.ReportDefinition.Sections
            For Each ro In sect.ReportObjects
                If ro.Kind = CrystalDecisions.Shared.ReportObjectKind.FieldObject Then
                    If ro.Name.StartsWith(pPrefisso, StringComparison.CurrentCultureIgnoreCase) Then
                        oField = CType(ro, CrystalDecisions.CrystalReports.Engine.FieldObject)
                        oField.Border.BackgroundColor = pColoreSfondo
                        oField.Border.HasDropShadow = pOmbreggiatura
                        oField.ObjectFormat.EnableSuppress = Not pMostra
                    End If
                End If
            Next
        Next

        ' Subreports are visited only from the main report, so the recursion goes one level deep.
        If Not pReport.IsSubreport Then
            For Each s In pReport.Subreports
                CR_AggiornaFormatoFieldObject(s, pPrefisso, pColoreSfondo, pOmbreggiatura, True)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Versamento row built from an accounting registration line: the payer and the unit come from
    ''' the line's quota, and the amount comes from the line itself.
    ''' </summary>
    Public Function CR_CreaDettaglioVersamento(pVersamento As CRegistrazioneContabile_Dettaglio,
                                               Optional pIdCollegamento As Integer = Nothing,
                                               Optional pRaggruppa As Boolean = False) As CStampaGenerica_Dettaglio

        Dim oDettaglio As New CStampaGenerica_Dettaglio
        Dim sNome As String
        Dim lId As Integer
        Dim sDescr As String

        If Assigned(pVersamento) Then
            lId = pVersamento.LinkQuota.LinkAnagrafica.Id
            sNome = pVersamento.LinkQuota.LinkAnagrafica.RagioneSociale
            oDettaglio.PosizioneC1 = sNome & " " & lId
            oDettaglio.PosizioneC2 = pVersamento.LinkQuota.LinkUI.StringaPosizione
            oDettaglio.Intero1 = lId
            oDettaglio.Intero2 = pVersamento.LinkQuota.Id
            pVersamento.LinkQuota.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(oDettaglio.Testo1)
            oDettaglio.Testo2 = pVersamento.LinkRegistrazioneContabile.Numero
            oDettaglio.Testo3 = pVersamento.LinkRegistrazioneContabile.Descrizione
            ' When pRaggruppa is True, PosizioneN1 keeps its default instead of the registration
            ' number.
            If Not pRaggruppa Then
                oDettaglio.PosizioneN1 = pVersamento.LinkRegistrazioneContabile.Numero
            End If
            sDescr = ""
            If Not pRaggruppa Then
                sDescr = ""
            End If
            oDettaglio.Testo4 = sDescr
            oDettaglio.Data1 = pVersamento.LinkRegistrazioneContabile.Data
            oDettaglio.Importo1 = pVersamento.Importo
            oDettaglio.Id1 = pIdCollegamento
        End If

        Return oDettaglio
    End Function

    ''' <summary>
    ''' Overload for a personal-situation line. It has no unit, so PosizioneC2 is empty, Intero2 is
    ''' 0 and Testo1 is left untouched.
    ''' </summary>
    Public Function CR_CreaDettaglioVersamento(pVersamento As CSituazionePersonale_Dettaglio,
                                               Optional pIdCollegamento As Integer = Nothing,
                                               Optional pIncludiNumRif As Boolean = True) As CStampaGenerica_Dettaglio

        Dim oDettaglio As New CStampaGenerica_Dettaglio
        Dim sNome As String
        Dim lId As Integer
        Dim sDescr As String

        If Assigned(pVersamento) Then
            lId = pVersamento.LinkAnagrafica.Id
            sNome = pVersamento.LinkAnagrafica.RagioneSociale
            oDettaglio.PosizioneC1 = sNome & " " & lId
            oDettaglio.PosizioneC2 = ""
            oDettaglio.Intero1 = lId
            oDettaglio.Intero2 = 0
            ' With the default pIncludiNumRif, the registration number fills PosizioneN1, and
            ' Testo4 reads e.g. "n. rif. 57".
            If pIncludiNumRif Then
                oDettaglio.PosizioneN1 = pVersamento.LinkRegistrazioneContabile.Numero
            End If
            oDettaglio.Testo2 = pVersamento.LinkRegistrazioneContabile.Numero
            oDettaglio.Testo3 = pVersamento.LinkRegistrazioneContabile.Descrizione
            sDescr = ""
            If pIncludiNumRif Then
                sDescr = "n. rif. " & pVersamento.LinkRegistrazioneContabile.Numero
            End If
            oDettaglio.Testo4 = sDescr
            oDettaglio.Data1 = pVersamento.LinkRegistrazioneContabile.Data
            oDettaglio.Importo1 = pVersamento.Importo
            oDettaglio.Id1 = pIdCollegamento
        End If

        Return oDettaglio
    End Function

    '********** GESTIONE STAMPE ANACI GEST (fine) **********

#End Region

End Module
