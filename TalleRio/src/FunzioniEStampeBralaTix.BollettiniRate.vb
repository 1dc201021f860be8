' Turns accounting and installment data into the flat records and parameter values used by Crystal
' Reports printouts. For the income statement subreport it reads the totals of a CPatrimoniale and
' pushes them into report parameters, choosing single-year or per-year detail texts. For payment
' slips and letters, CR_InizializzaBollettinoRata calls CR_CreaDettaglioAnagraficaV1, which calls
' CR_AggiornaIndirizzo, so a slip carries the person, the sort keys and the postal address in one
' CCR_Anagrafica. Other helpers deduplicate bank accounts and property units, merge slip details,
' and find or describe due dates. The only global state read is
' GlobParametriComuniProgramma.InvertiSegno, which sets the sign used for opening-balance detail.
Imports System.Collections.Generic
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports Microsoft
Imports System.Reflection
Imports TabProgress

Partial Public Module FunzioniEStampeBralaTix
#Region "Costanti per nomi dei reports"
#Region "TAG TASTI"
#End Region
#Region "Operazioni negli esercizi iniziali"

#End Region

#Region "preventivo dell'anno ??"

#End Region
#Region "resoconto gestione"

#End Region
#Region "Resoconto Gestione dettagliato"

#End Region
#Region "Patrimoniale di fine primo esercizio"
#End Region
#Region "Bilancio consuntivo"
#End Region
#Region "Resoconto Gestione Confrontabile"
#End Region
#Region "Patrimoniale per confronto confrontabile ??"
#End Region
#Region "Conto economico  confrontabile"
#End Region
#Region "Patrimoniale di fine esercizio ?"
#End Region
#End Region

    ''' <summary>
    ''' Builds the opening-balance detail text. It is empty when pDettagli is False or both totals
    ''' are zero. Otherwise each non-zero total gives one line: the amount is formatted and padded
    ''' with spaces to pLunghezzaValuta, then a label follows. Lines are joined with vbCrLf. For
    ''' example, a credit of 150 with a zero debit gives a single credit line.
    ''' </summary>
    Public Function CR_Patrimoniale_TestoDettagliSaldoIniziale(ByRef pPatrimoniale As CPatrimoniale,
                                                           pDettagli As Boolean,
                                                           pLunghezzaValuta As Integer) As String
        Dim mTesto As String = ""
        If pDettagli Then
            If pPatrimoniale.QuotePersone.TotaleSaldiInizialiCredito <> 0 Then
                mTesto = Txt_ConcatenaStringa(mTesto, FormattaValuta(pPatrimoniale.QuotePersone.TotaleSaldiInizialiCredito, True, pLunghezzaValuta, " ") & ": credito iniziale", vbCrLf)
            End If
            If pPatrimoniale.QuotePersone.TotaleSaldiInizialiDebito <> 0 Then
                mTesto = Txt_ConcatenaStringa(mTesto, FormattaValuta(pPatrimoniale.QuotePersone.TotaleSaldiInizialiDebito, True, pLunghezzaValuta, " ") & ": debito iniziale", vbCrLf)
            End If
        End If
        Return mTesto
    End Function

    ''' <summary>
    ''' Writes the income statement values into parameters of pReport, passing pSubReport to each
    ''' CR_AggiornaParametro call. The four balances and the two totals are sent as they are. The
    ''' surplus and deficit are derived from the totals, and the detail texts depend on how many
    ''' years are included.
    ''' </summary>
    Public Sub CR_InizializzaSottoreportContoEconomico(ByRef pReport As ReportDocument,
                            ByRef pSubReport As ReportDocument,
                              ByRef pPatrimoniale As CPatrimoniale,
                                  pDettagli As Boolean,
                                  Optional pLunghezzaValuta As Integer = 12)

        Dim mTesto As String
        Dim mAvanzo As Decimal

        Dim mMult As Integer

        ' -1 when the global sign-inversion option is on, otherwise 1. It is applied only to the
        ' opening-balance and surplus/deficit per-year details below.
        mMult = IIf(GlobParametriComuniProgramma.InvertiSegno, -1, 1)

        CR_AggiornaParametro(pReport,
                "p_SpeseCondominiali",
                pPatrimoniale.SpeseCondominiali.SaldoFinale, pSubReport)


        CR_AggiornaParametro(pReport, "p_SpesePersonali",
                            pPatrimoniale.SpesePersonali.SaldoFinale, pSubReport)

        CR_AggiornaParametro(pReport, "p_SaldoIniziale", pPatrimoniale.QuotePersone.SaldoIniziale, pSubReport)
        CR_AggiornaParametro(pReport, "p_Incassi", pPatrimoniale.Incassi.SaldoFinale, pSubReport)


        CR_AggiornaParametro(pReport, "p_TotaleEntrate", pPatrimoniale.TotaleEntrateCE(), pSubReport)
        CR_AggiornaParametro(pReport, "p_TotaleUscite", pPatrimoniale.TotaleUsciteCE(), pSubReport)

        ' Income minus expenses. With income 1000 and expenses 1200 the result is -200, so
        ' p_Avanzo gets 0 and p_Disavanzo gets -200. The sign is not flipped, and a result of
        ' exactly 0 goes to p_Disavanzo.
        mAvanzo = (pPatrimoniale.TotaleEntrateCE() - pPatrimoniale.TotaleUsciteCE)
        CR_AggiornaParametro(pReport, "p_Avanzo", IIf(mAvanzo > 0, mAvanzo, 0), pSubReport)
        CR_AggiornaParametro(pReport, "p_Disavanzo", IIf(mAvanzo <= 0, mAvanzo, 0), pSubReport)


        ' With no additional years to include, the detail texts come from the single-year helpers,
        ' and the surplus and deficit details stay blank. With additional years, the details are
        ' built per year from each TotaliPerEsercizio collection.
        If pPatrimoniale.GetEserciziAggiuntiviDaIncludere(False, False).Count = 0 Then
            CR_AggiornaParametro(pReport, "p_DettagliSaldoIniziale", CR_Patrimoniale_TestoDettagliSaldoIniziale(
                                 pPatrimoniale,
                                 pDettagli,
                                 pLunghezzaValuta), pSubReport)


            CR_AggiornaParametro(pReport, "p_DettagliSpeseCondominiali", CR_Patrimoniale_TestoDettagliSpeseCondominiali(
                                 pPatrimoniale,
                                 pDettagli,
                                 pLunghezzaValuta), pSubReport)

            CR_AggiornaParametro(pReport, "p_DettagliSpesePersonali", CR_Patrimoniale_TestoDettagliSpesePersonali(
                                 pPatrimoniale,
                                 pDettagli,
                                 pLunghezzaValuta), pSubReport)

            CR_AggiornaParametro(pReport, "p_DettagliIncassi", CR_Patrimoniale_TestoDettagliIncassi(
                                 pPatrimoniale,
                                 pDettagli,
                                 pLunghezzaValuta), pSubReport)

            CR_AggiornaParametro(pReport, "p_DettagliAvanzo", "", pSubReport)
            CR_AggiornaParametro(pReport, "p_DettagliDisavanzo", "", pSubReport)
        Else

            If pDettagli Then
                mTesto = ""
                ' The opening balance uses the sign multiplier and the opposite pair of flags from
                ' the other per-year details.
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(mTesto, pPatrimoniale.QuotePersone.TotaliPerEsercizio, mMult,
                                               False, True)
                CR_AggiornaParametro(pReport, "p_DettagliSaldoIniziale", mTesto, pSubReport)


                mTesto = ""
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(mTesto, pPatrimoniale.SpeseCondominiali.TotaliPerEsercizio, 1,
                                               True, False)
                CR_AggiornaParametro(pReport, "p_DettagliSpeseCondominiali", mTesto, pSubReport)

                mTesto = ""
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(mTesto, pPatrimoniale.SpesePersonali.TotaliPerEsercizio, 1,
                                               True, False)
                CR_AggiornaParametro(pReport, "p_DettagliSpesePersonali", mTesto, pSubReport)

                mTesto = ""
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(mTesto, pPatrimoniale.Incassi.TotaliPerEsercizio, 1,
                                               True, False)
                CR_AggiornaParametro(pReport, "p_DettagliIncassi", mTesto, pSubReport)

                mTesto = ""
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(mTesto, pPatrimoniale.QuotePersone.TotaliPerEsercizio, mMult,
                                               True, False)
                CR_AggiornaParametro(pReport, "p_DettagliAvanzo", mTesto, pSubReport)

                mTesto = ""
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(mTesto, pPatrimoniale.QuotePersone.TotaliPerEsercizio, mMult,
                                               True, False)
                CR_AggiornaParametro(pReport, "p_DettagliDisavanzo", mTesto, pSubReport)
            Else
                ' Without details, all six detail parameters are still set to an empty string. The
                ' report therefore never keeps values from an earlier fill.
                mTesto = ""
                CR_AggiornaParametro(pReport, "p_DettagliSaldoIniziale", mTesto, pSubReport)
                CR_AggiornaParametro(pReport, "p_DettagliSpeseCondominiali", mTesto, pSubReport)
                CR_AggiornaParametro(pReport, "p_DettagliSpesePersonali", mTesto, pSubReport)
                CR_AggiornaParametro(pReport, "p_DettagliIncassi", mTesto, pSubReport)

                CR_AggiornaParametro(pReport, "p_DettagliAvanzo", mTesto, pSubReport)
                CR_AggiornaParametro(pReport, "p_DettagliDisavanzo", mTesto, pSubReport)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Appends to pContiCorrenti one detail for each bank account of each year, unless a matching
    ''' entry already exists. Entries that were already in the list when the method was called also
    ''' count, so calling it again with the same years adds nothing. A match is looked for by
    ''' scanning the whole list for every account, so the cost grows with list size times accounts.
    ''' </summary>
    Public Sub CR_CreaCollContiCorrentiEsercizi(ByRef pContiCorrenti As List(Of CStampaGenerica_Dettaglio),
                                                ByVal pEsercizi As CPerCollection,
                                                Optional pSoloPredefiniti As Boolean = True,
                                                Optional pTipi As CPerCollection = Nothing,
                                                Optional pRaggruppaPerCondominio As Boolean = False,
                                                Optional pIncludiNomeEsercizio As Boolean = False,
                                                Optional pRaggruppaPerConto As Boolean = False,
                                                Optional pUsaNomeBancaInveceDiCodice As Boolean = False)


        Dim mDet As CStampaGenerica_Dettaglio

        Dim mEsercizio As CEsercizio

        For Each mEsercizio In pEsercizi
            For Each mCC As CContoCorrente In mEsercizio.GetContiCorrenti(pSoloPredefiniti, pTipi, False)

                Dim mTrovato As Boolean = False
                For Each mDet In pContiCorrenti
                    ' When grouping by condominium, an entry matches on the same account and
                    ' condominium (Intero1, Intero2), plus one of two cases. Either
                    ' pIncludiNomeEsercizio is set and the year matches (Intero3), or
                    ' pIncludiNomeEsercizio is off and pRaggruppaPerConto is on. If grouping by
                    ' condominium is on but both of those flags are off, nothing ever matches, so
                    ' every account/year pair is appended.
                    If pRaggruppaPerCondominio Then
                        If (mDet.Intero1 = mCC.Id And mDet.Intero2 = mEsercizio.LinkCondominio.Id) AndAlso
                            (((pIncludiNomeEsercizio AndAlso mDet.Intero3 = mEsercizio.Id) OrElse
                            (Not pIncludiNomeEsercizio And pRaggruppaPerConto))) Then
                            mTrovato = True
                            Exit For
                        End If
                    Else
                        ' Without grouping, an entry matches only on the same account and the same
                        ' year.
                        If (mDet.Intero1 = mCC.Id And mDet.Intero3 = mEsercizio.Id) Then
                            mTrovato = True
                            Exit For
                        End If
                    End If
                Next

                If Not mTrovato Then
                    pContiCorrenti.Add(CR_CreaDettaglioContoCorrente(mCC, mEsercizio.LinkCondominio, mEsercizio, False, pIncludiNomeEsercizio, pUsaNomeBancaInveceDiCodice))
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Creates the print record for a person: name data, tax codes, ids, a composite sort key and,
    ''' optionally, an address. pCondominio, pEsercizio, pLicenza, pAmministratore and pUI are each
    ''' optional and only add ids or key parts when given.
    ''' </summary>
    Public Function CR_CreaDettaglioAnagraficaV1(pAnagrafica As CAnagrafica,
                                               pTipoIndirizzo As eTipoIndirizzo,
                                               Optional pCondominio As CCondominio = Nothing,
                                               Optional pEsercizio As CEsercizio = Nothing,
                                               Optional pLicenza As CAnagraficaStudio = Nothing,
                                               Optional pAmministratore As CAmministratore = Nothing,
                                               Optional pUI As CUnitàImmobiliare = Nothing) As CCR_Anagrafica


        Dim mTemp As CCR_Anagrafica
        Dim mIndirizzo As CIndirizzo
        Dim mPosizioneC1 As String

        mTemp = New CCR_Anagrafica()
        If AssignedAndSet(pAnagrafica.LinkTitolo) Then
            mTemp.Titolo = pAnagrafica.LinkTitolo.Descrizione
        End If

        mTemp.RagioneSociale = pAnagrafica.RagioneSociale
        mTemp.Nome = pAnagrafica.Nome
        mTemp.Cognome = pAnagrafica.Cognome

        mTemp.PartitaIVA = pAnagrafica.PartitaIva
        mTemp.CodiceFiscale = pAnagrafica.CodiceFiscale
        mTemp.IdAnagrafica = pAnagrafica.Id
        mTemp.LinkAnagrafica = pAnagrafica

        Dim mEserczio As CEsercizio = Nothing
        Dim mUI As CUnitàImmobiliare = Nothing
        Dim mQuota As CQuotaPersona = Nothing

        ' The header is built from the person and the condominium only. The three locals passed
        ' with it start as Nothing, not as pEsercizio or pUI.
        mTemp.IntestazionePostSang = CR_CreaIntestazioneDocumentoMuldialogo(pAnagrafica, pCondominio, mEserczio, mUI, mQuota)

        If AssignedAndSet(pUI) Then
            ' The sort key starts with the unit position padded to six digits, so the units order
            ' numerically. For example, position 12, company name Alfa, condominium code C01, year
            ' name E1 and person id 45 give 000012AlfaC01E145.
            mPosizioneC1 = Format(pUI.getCampo("Posizione").AsInteger, "000000") &
            pAnagrafica.RagioneSociale

        Else
            mPosizioneC1 = pAnagrafica.RagioneSociale
        End If


        If Assigned(pCondominio) Then
            mTemp.IdCondominio = pCondominio.Id
            mPosizioneC1 = mPosizioneC1 & pCondominio.Codice

        End If

        If Assigned(pEsercizio) Then
            mTemp.IdEsercizio = pEsercizio.Id
            ' This sets the administrator from the year, but an explicit pAmministratore further
            ' down overwrites it.
            mTemp.IdAmministratore = pEsercizio.LinkAmministratore.Id

            mPosizioneC1 = mPosizioneC1 & pEsercizio.Nome

        End If

        mTemp.PosizioneC1 = mPosizioneC1 & pAnagrafica.Id
        If Assigned(pLicenza) Then mTemp.IdLicenza = pLicenza.Id

        ' With eTI_Nessuno no address is looked up, and the address fields stay at their defaults.
        If pTipoIndirizzo <> eTipoIndirizzo.eTI_Nessuno Then
            mIndirizzo = pAnagrafica.GetIndirizzoPerTipo(pTipoIndirizzo)
            CR_AggiornaIndirizzo(mTemp, mIndirizzo)
        End If

        If Assigned(pAmministratore) Then
            mTemp.IdAmministratore = pAmministratore.Id
        End If

        Return mTemp
    End Function

    ''' <summary>
    ''' Copies a postal address into the print record. Street and house number are joined with a
    ''' space, and the place line comes from GetStringaLuogo.
    ''' </summary>
    Public Sub CR_AggiornaIndirizzo(ByRef pAnagraficaStampa As CCR_Anagrafica,
                                    ByRef pIndirizzo As CIndirizzo)


        pAnagraficaStampa.Presso = pIndirizzo.Presso

        pAnagraficaStampa.Indirizzo = Txt_ConcatenaStringa(pIndirizzo.Indirizzo, pIndirizzo.NumeroCivico, " ")

        pAnagraficaStampa.Comune = pIndirizzo.Comune
        pAnagraficaStampa.Località = pIndirizzo.Località
        pAnagraficaStampa.Luogo = pIndirizzo.GetStringaLuogo()
        pAnagraficaStampa.CAP = pIndirizzo.CAP
        pAnagraficaStampa.Provincia = pIndirizzo.Provincia

        pAnagraficaStampa.SiglaNazione = MainPostalizzazione.GetCodiceStato(pIndirizzo.CodiceNazione).Sigla
        ' When the postal module returns no country abbreviation for the country code, the record
        ' defaults to IT.
        If pAnagraficaStampa.SiglaNazione = "" Then pAnagraficaStampa.SiglaNazione = "IT"

    End Sub

#Region "Dettaglio scadenze"

    ''' <summary>
    ''' Packs one installment line of a slip into a generic CCR_Item1. Id2 links it to the parent
    ''' slip, Intero1 holds the person and PosizioneN1 holds the order. Testo3 repeats the amount
    ''' written out in words via NumeroInLettere.
    ''' </summary>
    Public Function CR_InizializzaDettaglioBollettinoRata(pIdPadre As Integer,
                                                          pIdAnagrafica As Integer,
                                                          pPosizione As Integer,
                                                          pData As Date,
                                                          pImporto As Double,
                                                          pCausale As String,
                                                          pDescrizioneGruppoRate As String) As CCR_Item1
        Dim mDettaglio As CCR_Item1

        mDettaglio = New CCR_Item1()

        mDettaglio.Id2 = pIdPadre
        mDettaglio.Intero1 = pIdAnagrafica
        mDettaglio.PosizioneN1 = pPosizione
        mDettaglio.Data1 = pData
        mDettaglio.Testo1 = pCausale
        mDettaglio.Testo2 = pDescrizioneGruppoRate
        mDettaglio.Importo1 = pImporto
        mDettaglio.Testo3 = NumeroInLettere(pImporto)

        Return mDettaglio


    End Function


#End Region
#Region "Bollettini rate"


#End Region
#Region "Scadenze rate"

    ''' <summary>
    ''' Builds one payment slip from a barcode installment. It takes the person's postal address and
    ''' condominium, but no year or license. It then adds sort keys, the barcode, the amount, the
    ''' unit references, the reason text and the postal header. pBarCode.Dettagli must hold at least
    ''' one item, because its first item can be read for the date.
    ''' </summary>
    Private Function CR_InizializzaBollettinoRata(pNumero As Integer,
                                                  ByRef pBarCode As CBarCodeRata,
                                                  pStampaBarcode As Boolean,
                                                  Optional ByRef pAmministratore As CAmministratore = Nothing,
                                                  Optional pDisabilitaPostalizzazione As Boolean = False,
                                                  Optional pTipoBollettino As eTipoDescrizioneInterniBollettiniRate = eTipoDescrizioneInterniBollettiniRate.NonDefinito,
                                                  Optional pCodiceRaggruppamento As String = "") As CStampaGenerica_Dettaglio

        Dim mBollettino As CCR_Anagrafica
        mBollettino = CR_CreaDettaglioAnagraficaV1(pBarCode.LinkAnagrafica,
                                                   eTipoIndirizzo.eTI_Postale,
                                                   pBarCode.LinkCondominio,
                                                   Nothing,
                                                   Nothing, pAmministratore)

        mBollettino.Id1 = pNumero

        Dim mData As Date = pBarCode.Scadenza

        ' se la data di scadenza non è specificata, utilizzo quella del primo dettaglio della rata
        If mData = Date.MinValue OrElse pBarCode.Dettagli.Count = 1 Then
            ' Besides a missing due date, a rate with exactly one detail also takes that detail's
            ' date here. This date is used only in the sort key; Data1 below keeps
            ' pBarCode.Scadenza, which may still be Date.MinValue.
            mData = CType(pBarCode.Dettagli.Item(0), CBarCodeRata_Dettaglio).Data
        End If


        ' Extends the person's sort key with the date in year-month-day form and the slip number
        ' filled with zeros to 10 characters. Slips of the same person therefore order by date,
        ' then by number.
        mBollettino.PosizioneC1 = mBollettino.PosizioneC1 & "-" & FormattaData(mData, eTipoFormatoData.eTFD_AnnoMeseGiorno) & "-" & Txt_Fill(mBollettino.Id1, "0", 10, True, True)
        ' Secondary key: company name and person id joined by an underscore.
        mBollettino.PosizioneC4 = mBollettino.RagioneSociale & "_" & mBollettino.IdAnagrafica

        mBollettino.CodiceRaggruppamento = pCodiceRaggruppamento
        mBollettino.Barcode = ""
        mBollettino.BarCodeSpaziato = ""
        mBollettino.LinkBarCodeRata = pBarCode


        ' The barcode is printed only when requested and non-empty. Otherwise both barcode fields
        ' keep the empty values set just above.
        If pStampaBarcode Then

            If Not pBarCode.BarCode = "" Then
                mBollettino.Barcode = pBarCode.BarCode

                ' A copy of the barcode with spaces inserted via Txt_InserisciTesto (step 4), for
                ' easier reading on paper.
                mBollettino.BarCodeSpaziato = Txt_InserisciTesto(pBarCode.BarCode, " ", 4)

            End If

        End If

        mBollettino.Importo1 = pBarCode.GetImporto(True)
        mBollettino.Data1 = pBarCode.Scadenza
        ' The unit references are cut to 30 characters, with "..." marking the cut.
        mBollettino.Testo1 = Txt_Tronca(pBarCode.GetRiferimentiUI(), 30, "...")
        mBollettino.Testo3 = pBarCode.Causale

        ' With postal delivery disabled, Tipo1 is blank. For the BBP slip type, the header already
        ' set by CR_CreaDettaglioAnagraficaV1 is also cleared. In every other case Tipo1 gets a
        ' postal header built from the person and condominium.
        If pDisabilitaPostalizzazione Then
            mBollettino.Tipo1 = ""

            If pTipoBollettino = eTipoDescrizioneInterniBollettiniRate.BBP Then
                mBollettino.IntestazionePostSang = ""
            End If

        Else
            mBollettino.Tipo1 = CR_CreaIntestazioneDocumentoMuldialogo(pBarCode.LinkAnagrafica, pBarCode.LinkCondominio)

        End If


        Return mBollettino

    End Function

#End Region

#Region "Scadenze"

#End Region


    ''' <summary>
    ''' Only previous-balance due dates are considered; any other type returns Nothing at once. The
    ''' scan starts at pIndiceDiPartenza and returns the first entry with a previous-balance type,
    ''' the same date and the same installment group. The credit and debit types are both accepted,
    ''' whatever the type of pScadenza. If the range includes pScadenza itself, it matches itself,
    ''' so the caller's start index decides this.
    ''' </summary>
    Public Function SCADENZERATE_TrovaScadenzaSaldoPrecedenteDaAccorpare(
                ByVal pScadenza As CGruppoRate_Scadenza,
                ByRef pScadenze As CPerCollection,
                pIndiceDiPartenza As Integer) As CGruppoRate_Scadenza


        Dim mScadenzaSaldoPrecedente As CGruppoRate_Scadenza
        If pScadenza.Tipo = eTipoScadenzaRata.eTSR_SaldoPrecCredito Or pScadenza.Tipo = eTipoScadenzaRata.eTSR_SaldoPrecDebito Then
            ' cerco se è presente, nell'array delle scadenze, una scadenza del saldo precedente 
            ' da accorpare con quella corrente ( con lo stesso tipo (segno) e con la data uguale)
            For i As Integer = pIndiceDiPartenza To pScadenze.Count - 1
                Dim mTemp As CGruppoRate_Scadenza
                mTemp = pScadenze(i)
                If (mTemp.Tipo = eTipoScadenzaRata.eTSR_SaldoPrecCredito Or
                    mTemp.Tipo = eTipoScadenzaRata.eTSR_SaldoPrecDebito) AndAlso
                    (mTemp.Data = pScadenza.Data) AndAlso
                    (mTemp.LinkGruppoRate.Id = pScadenza.LinkGruppoRate.Id) Then
                    mScadenzaSaldoPrecedente = mTemp
                    Return mScadenzaSaldoPrecedente
                End If
            Next
        End If
        mScadenzaSaldoPrecedente = Nothing
        Return mScadenzaSaldoPrecedente
    End Function
    ''' <summary>
    ''' Returns False as soon as any due date's group has a zero index for either the credit-balance
    ''' installment or the debit-balance installment. It returns True only when every group has both
    ''' indexes set, and also for an empty collection.
    ''' </summary>
    Public Function CR_PuòEvidenziareSaldoInizialeInRata(ByRef pScadenze As CPerCollection) As Boolean
        Dim mScad As CGruppoRate_Scadenza

        For Each mScad In pScadenze
            If mScad.LinkGruppoRate.IndiceRataSaldoACredito = 0 _
                OrElse mScad.LinkGruppoRate.IndiceRataSaldoADebito = 0 Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Builds a reference text with one line per installment group, in order of first appearance.
    ''' Each line is the group description followed by the reason of each of its due dates, joined
    ''' with " - ". For example, group Ordinaria with reasons Rata 1 and Rata 2 gives "Ordinaria -
    ''' Rata 1 - Rata 2".
    ''' </summary>
    Public Function SCADENZE_GetRiferimento(ByRef pScadenze As CPerCollection) As String

        Dim mGruppo As CGruppoRate_Scadenza
        Dim mRif As String
        Dim mCol As New List(Of CGruppoRate_Scadenza)
        Dim mTrovato As Boolean
        Dim mSat As CGruppoRate_Scadenza = Nothing

        ' crea elemento virtuale per ogni gruppo rate utilizzato
        For Each mScad As CGruppoRate_Scadenza In pScadenze
            mTrovato = False
            mSat = Nothing
            ' mSat is reused: after Exit For it holds the matching virtual entry, and if no match
            ' is found it is replaced by a new one. The reason is then appended in both cases.
            For Each mSat In mCol
                If mSat.TagVirtuale = mScad.LinkGruppoRate.ID Then
                    mTrovato = True
                    Exit For
                End If
            Next
            If Not mTrovato Then
                mSat = New CGruppoRate_Scadenza
                mSat.LinkGruppoRate = mScad.LinkGruppoRate
                mSat.TagVirtuale = mScad.LinkGruppoRate.ID

                mSat.Causale = mScad.LinkGruppoRate.Descrizione
                mCol.Add(mSat)
            End If
            mSat.Causale = Txt_ConcatenaStringa(mSat.Causale, mScad.Causale, " - ")

        Next

        mRif = ""
        For Each mGruppo In mCol
            mRif = Txt_ConcatenaStringa(mRif, mGruppo.Causale, vbCrLf)
        Next

        Return mRif

    End Function

    ''' <summary>
    ''' Collects the distinct property units reached from each installment through its group quota
    ''' and person quota, compared by id and kept in order of first appearance. When requested, they
    ''' are sorted by the Calc_StringaPosizione value.
    ''' </summary>
    Public Function UI_GetDaRate(ByRef pRate As CPerCollection, pOrdinaPerStringaPosizione As Boolean) As CPerCollection
        Dim mCol As CPerCollection
        mCol = New CPerCollection(GetType(CUnitàImmobiliare))
        Dim mRata As CRata

        For Each mRata In pRate
            If mCol.TrovaIlPrimoDalValoreDelCampo("id", mRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.LinkUI.Id) Is Nothing Then
                mCol.AggiungiNuovo(mRata.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.LinkUI)
            End If
        Next

        If pOrdinaPerStringaPosizione Then
            Dim mSort As CPerElementItemComparer
            mSort = New CPerElementItemComparer("Calc_StringaPosizione")
            mCol.Sort(mSort)
        End If

        Return mCol
    End Function

    ''' <summary>
    ''' Returns the first detail with the same date and a description equal apart from letter case,
    ''' or Nothing when none matches.
    ''' </summary>
    Public Function CR_BollettiniGetDettaglioAccorpato(ByRef pDettagli As CPerCollection,
                                                       ByRef pData As Date,
                                                       ByRef pDescrizione As String) As CBarCodeRata_Dettaglio

        Dim mDet As CBarCodeRata_Dettaglio
        Dim mDescLower As String = pDescrizione.ToLower

        For Each mDet In pDettagli
            If mDet.Data = pData AndAlso mDet.Descrizione.ToLower = mDescLower Then
                Return mDet
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Merges a slip's details that share a date and a description, ignoring case, and sums their
    ''' amounts. Date and description come from the first occurrence. For example, Acqua 50 and
    ''' acqua 30 on the same date become one Acqua line of 80. The barcode's own detail list is left
    ''' unchanged.
    ''' </summary>
    Public Function CR_BollettiniAccorpaDettagli(ByRef pBarcode As CBarCodeRata) As CPerCollection
        Dim mCol As New CPerCollection(GetType(CBarCodeRata_Dettaglio))

        Dim mDet As CBarCodeRata_Dettaglio
        Dim mDet2 As CBarCodeRata_Dettaglio
        For Each mDet In pBarcode.Dettagli
            mDet2 = CR_BollettiniGetDettaglioAccorpato(mCol, mDet.Data, mDet.Descrizione)
            If mDet2 Is Nothing Then
                mDet2 = mCol.AggiungiNuovo()
                mDet2.Data = mDet.Data
                mDet2.Importo = mDet.Importo
                mDet2.Descrizione = mDet.Descrizione
            Else
                mDet2.Importo += mDet.Importo
            End If
        Next

        Return mCol

    End Function

End Module
