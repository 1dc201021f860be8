' Builds the data and parameters for three Crystal Reports subreports: the accounting balance
' ("quadratura contabile"), the financial balance ("quadratura finanziaria") and the statement
' balance ("saldo rendiconto"). Each builder reads CPatrimoniale objects and turns their section
' totals into formatted strings. The contabile and finanziaria builders put one CCR_Item2 row per
' patrimoniale into a list and bind it to a named subreport table. The rendiconto builder instead
' sets report parameters. Detail text is built by appending to a string passed ByRef. The
' contabile helper is reused by the rendiconto builder when extra financial years are included.
Imports CrystalDecisions.CrystalReports.Engine

Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>
    ''' Appends to pTesto one fragment per per-year total that has at least one enabled, non-zero
    ''' balance. The fragment holds the year name, an optional reference to the linked object, and
    ''' each enabled non-zero balance in a fixed order: initial, final, final-negative,
    ''' final-positive. The balance flags default to showing only SaldoFinale.
    ''' pMoltiplicatoreContabile flips the sign when it is -1, and it is ignored when
    ''' pUsaValoriAssoluti is set.
    ''' </summary>
    Public Sub CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(ByRef pTesto As String, ByRef pTotaliEsercizio As CPerCollection, Optional pMoltiplicatoreContabile As Integer = 1, Optional pMostraSaldoFinale As Boolean = True, Optional pMostraSaldoIniziale As Boolean = False, Optional pMostraSaldoFinale_Negativo As Boolean = False, Optional pMostraSaldoFinale_Positivo As Boolean = False, Optional pUsaValoriAssoluti As Boolean = False)
        Dim xTotalePerEsercizio As CPatrimoniale_TotalePerEsercizio
        ' False means this year has something to print. The name is kept as it stands even though
        ' the flag only gates output and zeroes nothing.
        Dim xAzzeraSaldoParziali As Boolean
        Dim xValore As Decimal
        For Each xTotalePerEsercizio In pTotaliEsercizio
            ' Reset on every year so that one year's result never carries into the next.
            xAzzeraSaldoParziali = True
            ' The ElseIf chain stops at the first enabled non-zero balance, which is enough to
            ' mark the row printable. Which balances are actually printed is decided again further
            ' down.
            If pMostraSaldoIniziale AndAlso xTotalePerEsercizio.SaldoIniziale <> 0 Then
                xAzzeraSaldoParziali = False
            ElseIf pMostraSaldoFinale AndAlso xTotalePerEsercizio.SaldoFinale <> 0 Then
                xAzzeraSaldoParziali = False
            ElseIf pMostraSaldoFinale_Negativo AndAlso xTotalePerEsercizio.SaldoFinale_Negativo <> 0 Then
                xAzzeraSaldoParziali = False
            ElseIf pMostraSaldoFinale_Positivo AndAlso xTotalePerEsercizio.SaldoFinale_Positivo <> 0 Then
                xAzzeraSaldoParziali = False
            End If
            ' Years where every enabled balance is zero add nothing at all, not even their name.
            If xAzzeraSaldoParziali = False Then
                ' The year name always comes first in the fragment. The reference and the amounts
                ' follow it.
                pTesto = Txt_ConcatenaStringa(pTesto, xTotalePerEsercizio.LinkEsercizio.Nome)
                ' The reference text depends on the runtime type of LinkCollegatoA. Several known
                ' types deliberately add no reference, and only the amounts follow the name for
                ' them.
                If xTotalePerEsercizio.LinkCollegatoA IsNot Nothing Then
                    If (TypeOf xTotalePerEsercizio.LinkCollegatoA Is CPonteEsercizioConto) Then
                        Dim xPonteEsercizioConto As CPonteEsercizioConto = xTotalePerEsercizio.LinkCollegatoA
                        ' The account reference is passed with " " as the third argument of
                        ' Txt_ConcatenaStringa.
                        pTesto = Txt_ConcatenaStringa(pTesto, CR_Patrimoniale_GetRiferimentoContoEsercizio(xPonteEsercizioConto), " ")
                    ElseIf (TypeOf xTotalePerEsercizio.LinkCollegatoA Is CPatrimoniale_Dettaglio_BancaCassa) Then
                        Dim xBancaCassa As CPatrimoniale_Dettaglio_BancaCassa = xTotalePerEsercizio.LinkCollegatoA
                        ' A bank or cash detail has no reference of its own, so it uses the
                        ' account reference of its LinkPonteEsercizioConto.
                        pTesto = Txt_ConcatenaStringa(pTesto, CR_Patrimoniale_GetRiferimentoContoEsercizio(xBancaCassa.LinkPonteEsercizioConto), " ")
                    ElseIf (TypeOf xTotalePerEsercizio.LinkCollegatoA Is CPatrimoniale_Dettaglio_Fondo) Then
                        Dim Fondo As CPatrimoniale_Dettaglio_Fondo = xTotalePerEsercizio.LinkCollegatoA
                        ' A non-empty fund description is used with ", " as the third argument.
                        ' Otherwise the name of the bank behind the fund's branch is used with "
                        ' ".
                        If Fondo.LinkFondo.Descrizione <> "" Then
                            pTesto = Txt_ConcatenaStringa(pTesto, Fondo.LinkFondo.Descrizione, ", ")
                        Else
                            pTesto = Txt_ConcatenaStringa(pTesto, Fondo.LinkFondo.LinkFiliale.LinkBanca.Nome, " ")
                        End If
                    ElseIf (TypeOf xTotalePerEsercizio.LinkCollegatoA Is CPatrimoniale_Residui) Then
                        'non dovrebbe succedere mai
                    ElseIf (TypeOf xTotalePerEsercizio.LinkCollegatoA Is CPatrimoniale_QuotePersone) Then
                        'verrà utilizzato valorizzando il saldo finale-negativo/saldo finale-positivo
                    ElseIf (TypeOf xTotalePerEsercizio.LinkCollegatoA Is CPatrimoniale_Dettaglio_RegistrazioniSpeseDettagli) Then
                        'unico campo che viene popolato
                    ElseIf (TypeOf xTotalePerEsercizio.LinkCollegatoA Is CPatrimoniale_Dettaglio_Incassi) Then
                        'unico campo che viene popolato
                    Else
                        ' An unhandled link type stops in the debugger only while debugging. In
                        ' normal runs it adds no reference and goes on to the amounts.
                        If MainController.IsDebugging Then Stop
                    End If
                End If
                ' Example: SaldoIniziale -150 with multiplier -1 gives 150. With
                ' pUsaValoriAssoluti, Math.Abs(-150) also gives 150 whatever the multiplier. Each
                ' amount is formatted and passed with ": " as the third argument.
                If pMostraSaldoIniziale AndAlso xTotalePerEsercizio.SaldoIniziale <> 0 Then
                    If pUsaValoriAssoluti Then
                        xValore = Math.Abs(xTotalePerEsercizio.SaldoIniziale)
                    Else
                        xValore = xTotalePerEsercizio.SaldoIniziale * pMoltiplicatoreContabile
                    End If
                    pTesto = Txt_ConcatenaStringa(pTesto, FormattaValuta(xValore, True, 0, " "), ": ")
                End If
                ' The same compute-format-append pattern repeats for each balance kind. Their
                ' order here fixes the order in which they appear in the text.
                If pMostraSaldoFinale AndAlso xTotalePerEsercizio.SaldoFinale <> 0 Then
                    If pUsaValoriAssoluti Then
                        xValore = Math.Abs(xTotalePerEsercizio.SaldoFinale)
                    Else
                        xValore = xTotalePerEsercizio.SaldoFinale * pMoltiplicatoreContabile
                    End If
                    pTesto = Txt_ConcatenaStringa(pTesto, FormattaValuta(xValore, True, 0, " "), ": ")
                End If
                ' The negative and positive final balances are used by the per-person quota
                ' totals, as the note in the type chain above says.
                If pMostraSaldoFinale_Negativo AndAlso xTotalePerEsercizio.SaldoFinale_Negativo <> 0 Then
                    If pUsaValoriAssoluti Then
                        xValore = Math.Abs(xTotalePerEsercizio.SaldoFinale_Negativo)
                    Else
                        xValore = xTotalePerEsercizio.SaldoFinale_Negativo * pMoltiplicatoreContabile
                    End If
                    pTesto = Txt_ConcatenaStringa(pTesto, FormattaValuta(xValore, True, 0, " "), ": ")
                End If
                If pMostraSaldoFinale_Positivo AndAlso xTotalePerEsercizio.SaldoFinale_Positivo <> 0 Then
                    If pUsaValoriAssoluti Then
                        xValore = Math.Abs(xTotalePerEsercizio.SaldoFinale_Positivo)
                    Else
                        xValore = xTotalePerEsercizio.SaldoFinale_Positivo * pMoltiplicatoreContabile
                    End If
                    pTesto = Txt_ConcatenaStringa(pTesto, FormattaValuta(xValore, True, 0, " "), ": ")
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills the accounting-balance subreport with one row per patrimoniale. Each row holds five
    ''' formatted final balances in this order: banks, cash, residui, funds, per-person quotas. When
    ''' pDettagli is set, each row also gets per-year detail text for those same five sections.
    ''' </summary>
    Public Sub CR_InizializzaSottoreportQuadraturaContabile(ByRef pSubReport As ReportDocument, ByRef pPatrimoniali As CPerCollection, pDettagli As Boolean)
        Dim xPatrimoniale As CPatrimoniale
        ' The sign factor is -1 when the global InvertiSegno setting is on, otherwise 1.
        Dim xVal As Integer = IIf(GlobParametriComuniProgramma.InvertiSegno, -1, 1)

        Dim xlYLista As New List(Of CCR_Item2)
        Dim xlYItem As CCR_Item2
        Dim xId As Integer

        ' Reads element 0 first, so the collection must hold at least one patrimoniale. The two
        ' Get calls run on it, but their return values are not kept.
        xPatrimoniale = pPatrimoniali.Item(0)
        xPatrimoniale.GetDataInizioParziale()
        xPatrimoniale.GetDataFineParziale()

        xId = 0
        ' xPatrimoniale is declared outside the loop, so after the loop it still refers to the
        ' last element. The title below relies on that.
        For Each xPatrimoniale In pPatrimoniali
            xId += 1
            xlYItem = New CCR_Item2
            ' Ids start at 1 and follow the collection order.
            xlYItem.Id2 = xId

            ' Importo1 through Importo5 map, in order, to the banks, cash, residui, funds and
            ' per-person quota sections. The subreport's fields rely on this mapping.
            xlYItem.Importo1 = FormattaValuta(xPatrimoniale.Banche.SaldoFinale)
            xlYItem.Importo2 = FormattaValuta(xPatrimoniale.Casse.SaldoFinale)
            xlYItem.Importo3 = FormattaValuta(xPatrimoniale.Residui.SaldoFinale)
            xlYItem.Importo4 = FormattaValuta(xPatrimoniale.Fondi.SaldoFinale)
            xlYItem.Importo5 = FormattaValuta(xPatrimoniale.QuotePersone.SaldoFinale)

            If pDettagli Then
                ' Testo fields are passed ByRef and start empty on a new item. Visual Basic writes
                ' the appended text back into the item after each call.
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(xlYItem.Testo1, xPatrimoniale.Banche.TotaliPerEsercizio)
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(xlYItem.Testo2, xPatrimoniale.Casse.TotaliPerEsercizio)
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(xlYItem.Testo3, xPatrimoniale.Residui.TotaliPerEsercizio)
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(xlYItem.Testo4, xPatrimoniale.Fondi.TotaliPerEsercizio)
                ' Only the per-person quota section gets the sign factor. The other four sections
                ' use the default multiplier of 1.
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(xlYItem.Testo5, xPatrimoniale.QuotePersone.TotaliPerEsercizio, xVal)
            End If

            xlYLista.Add(xlYItem)
        Next

        ' The period in the title comes from the DataInizio and DataFine of the last patrimoniale
        ' in the loop.
        CR_TestoTextObject(pSubReport, "tTitoloQC", "QUADRATURA CONTABILE " & Data_TestoPeriodo(xPatrimoniale.DataInizio, xPatrimoniale.DataFine))

        ' The row list becomes the source of the subreport table "datiqc". The table name must
        ' match the subreport's design.
        pSubReport.Database.Tables("datiqc").SetDataSource(xlYLista)
    End Sub
    ''' <summary>
    ''' Fills the financial-balance subreport with one row per patrimoniale. Each row holds six
    ''' movement figures for banks and six for cash. With pDettagli, each row also gets per-account
    ''' detail texts.
    ''' </summary>
    Public Sub CR_InizializzaSottoreportQuadraturaFinanziaria(ByRef pSubReport As ReportDocument, ByRef pPatrimoniali As CPerCollection, pDettagli As Boolean)
        Dim xlYLista As New List(Of CCR_Item2)
        Dim xlYItem As CCR_Item2
        Dim xPatrimoniale As CPatrimoniale
        Dim xId As Integer
        Dim xDataInizio As Date
        Dim xDataFine As Date
        Dim xBanca As CPatrimoniale_Dettaglio_BancaCassa

        ' The partial start and end dates are taken from the first patrimoniale only. They are
        ' stamped on every row and used in the title.
        xPatrimoniale = pPatrimoniali.Item(0)
        xDataInizio = xPatrimoniale.GetDataInizioParziale()
        xDataFine = xPatrimoniale.GetDataFineParziale()

        xId = 0
        For Each xPatrimoniale In pPatrimoniali
            xId += 1
            xlYItem = New CCR_Item2
            xlYItem.Id2 = xId
            xlYItem.Data1 = xDataInizio
            xlYItem.Data2 = xDataFine

            ' Amounts interleave in pairs: odd Importo numbers are banks and even ones are cash.
            ' Together they cover initial balance, deposits, other income, current expenses,
            ' previous expenses and other outflows.
            With xPatrimoniale
                'Cassa
                xlYItem.Importo2 = FormattaValuta(.Casse.SaldoIniziale)
                xlYItem.Importo4 = FormattaValuta(.Casse.TotaleVersamenti)
                xlYItem.Importo6 = FormattaValuta(.Casse.TotaleEntrateDiverse)
                xlYItem.Importo8 = FormattaValuta(.Casse.TotaleSpeseAttuali)
                xlYItem.Importo10 = FormattaValuta(.Casse.TotaleSpesePrecedenti)
                xlYItem.Importo12 = FormattaValuta(.Casse.TotaleUsciteDiverse)
                'Banca
                xlYItem.Importo1 = FormattaValuta(.Banche.SaldoIniziale)
                xlYItem.Importo3 = FormattaValuta(.Banche.TotaleVersamenti)
                xlYItem.Importo5 = FormattaValuta(.Banche.TotaleEntrateDiverse)
                xlYItem.Importo7 = FormattaValuta(.Banche.TotaleSpeseAttuali)
                xlYItem.Importo9 = FormattaValuta(.Banche.TotaleSpesePrecedenti)
                xlYItem.Importo11 = FormattaValuta(.Banche.TotaleUsciteDiverse)

                If pDettagli Then
                    ' Every bank detail appends to the same odd-numbered Testo fields. Each field
                    ' therefore collects one entry per bank account.
                    For Each xBanca In .Banche.Dettagli
                        'Testi
                        CR_InizializzaSottoreportQuadraturaFinanziaria_AggiornaTestoDettaglio(xlYItem.Testo1, xBanca.LinkPonteEsercizioConto, xBanca.SaldoIniziale)
                        CR_InizializzaSottoreportQuadraturaFinanziaria_AggiornaTestoDettaglio(xlYItem.Testo3, xBanca.LinkPonteEsercizioConto, xBanca.TotaleVersamenti)
                        CR_InizializzaSottoreportQuadraturaFinanziaria_AggiornaTestoDettaglio(xlYItem.Testo5, xBanca.LinkPonteEsercizioConto, xBanca.TotaleEntrateDiverse)
                        CR_InizializzaSottoreportQuadraturaFinanziaria_AggiornaTestoDettaglio(xlYItem.Testo7, xBanca.LinkPonteEsercizioConto, xBanca.TotaleSpeseAttuali)
                        CR_InizializzaSottoreportQuadraturaFinanziaria_AggiornaTestoDettaglio(xlYItem.Testo9, xBanca.LinkPonteEsercizioConto, xBanca.TotaleSpesePrecedenti)
                        CR_InizializzaSottoreportQuadraturaFinanziaria_AggiornaTestoDettaglio(xlYItem.Testo11, xBanca.LinkPonteEsercizioConto, xBanca.TotaleUsciteDiverse)
                        ' Testo13 and Testo14 hold the partial balance per account. They have no
                        ' matching Importo field on the row.
                        CR_InizializzaSottoreportQuadraturaFinanziaria_AggiornaTestoDettaglio(xlYItem.Testo13, xBanca.LinkPonteEsercizioConto, xBanca.SaldoParziale)
                    Next
                    ' Cash details also have the type CPatrimoniale_Dettaglio_BancaCassa, so the
                    ' same variable is reused. Their text goes to the even-numbered fields.
                    For Each xBanca In .Casse.Dettagli
                        'Testi
                        CR_InizializzaSottoreportQuadraturaFinanziaria_AggiornaTestoDettaglio(xlYItem.Testo2, xBanca.LinkPonteEsercizioConto, xBanca.SaldoIniziale)
                        CR_InizializzaSottoreportQuadraturaFinanziaria_AggiornaTestoDettaglio(xlYItem.Testo4, xBanca.LinkPonteEsercizioConto, xBanca.TotaleVersamenti)
                        CR_InizializzaSottoreportQuadraturaFinanziaria_AggiornaTestoDettaglio(xlYItem.Testo6, xBanca.LinkPonteEsercizioConto, xBanca.TotaleEntrateDiverse)
                        CR_InizializzaSottoreportQuadraturaFinanziaria_AggiornaTestoDettaglio(xlYItem.Testo8, xBanca.LinkPonteEsercizioConto, xBanca.TotaleSpeseAttuali)
                        CR_InizializzaSottoreportQuadraturaFinanziaria_AggiornaTestoDettaglio(xlYItem.Testo10, xBanca.LinkPonteEsercizioConto, xBanca.TotaleSpesePrecedenti)
                        CR_InizializzaSottoreportQuadraturaFinanziaria_AggiornaTestoDettaglio(xlYItem.Testo12, xBanca.LinkPonteEsercizioConto, xBanca.TotaleUsciteDiverse)
                        CR_InizializzaSottoreportQuadraturaFinanziaria_AggiornaTestoDettaglio(xlYItem.Testo14, xBanca.LinkPonteEsercizioConto, xBanca.SaldoParziale)
                    Next
                End If
            End With

            xlYLista.Add(xlYItem)
        Next

        ' The title period uses the dates read from the first patrimoniale. This differs from the
        ' contabile builder, which uses the last one.
        CR_TestoTextObject(pSubReport, "tTitoloQF", "QUADRATURA FINANZIARIA " & Data_TestoPeriodo(xDataInizio, xDataFine))

        ' Binds the rows to the subreport table "datiqf".
        pSubReport.Database.Tables("datiqf").SetDataSource(xlYLista)
    End Sub

    ''' <summary>
    ''' Pushes the statement totals and detail texts of one patrimoniale into report parameters
    ''' through CR_AggiornaParametro. Every path sets the same eight p_Dettagli* parameters, so the
    ''' report always receives each of them.
    ''' </summary>
    Public Sub CR_InizializzaSottoreportSaldoRendiconto(ByVal pReport As ReportDocument, ByVal pSubReport As ReportDocument, ByRef pPatrimoniale As CPatrimoniale, Optional ByVal pLingua As FunzioniEStampeBralaTix.eLingua = FunzioniEStampeBralaTix.eLingua.Italiano, Optional ByVal pDettagli As Boolean = False, Optional ByVal pMostraImportoDopoFineParziale As Boolean = False)
        Dim xTot As Decimal
        ' Sign factor from InvertiSegno. It is applied only to the initial-balance details in the
        ' multi-year branch.
        Dim xVal As Integer = IIf(GlobParametriComuniProgramma.InvertiSegno, -1, 1)
        Dim xStringa As String
        Dim xTotaliPerEsercizio As CPerCollection
        Dim xEserciziAggiuntivi As Boolean

        ' True when the patrimoniale includes at least one extra financial year. This switches the
        ' details from the per-section text builders to a per-year breakdown.
        xEserciziAggiuntivi = (pPatrimoniale.GetEserciziAggiuntiviDaIncludere().Count > 0)

        'Totale saldo banca
        CR_AggiornaParametro(pReport, "p_SaldoBanca", pPatrimoniale.Banche.SaldoFinale, pSubReport)

        'Totale saldo cassa
        CR_AggiornaParametro(pReport, "p_SaldoCassa", pPatrimoniale.Casse.SaldoFinale, pSubReport)

        'Totale spese personali
        CR_AggiornaParametro(pReport, "p_SpesePersonali", pPatrimoniale.SpesePersonali.SaldoFinale, pSubReport)
        'Totale spese condominiali
        CR_AggiornaParametro(pReport, "p_SpeseCondominiali", pPatrimoniale.SpeseCondominiali.SaldoFinale, pSubReport)

        'Totale Saldo iniziale
        CR_AggiornaParametro(pReport, "p_SaldoIniziale", pPatrimoniale.QuotePersone.SaldoIniziale, pSubReport)

        'Totale Fondi
        CR_AggiornaParametro(pReport, "p_Fondi", pPatrimoniale.Fondi.SaldoFinale, pSubReport)

        'Totale debito fornitori
        CR_AggiornaParametro(pReport, "p_DebitoFornitori", pPatrimoniale.Residui.SaldoFinale, pSubReport)

        'Totale attivo e passivo
        CR_AggiornaParametro(pReport, "p_TotaleAttivo", pPatrimoniale.TotaleSaldoRendicontoPositivo, pSubReport)
        CR_AggiornaParametro(pReport, "p_TotalePassivo", pPatrimoniale.TotaleSaldoRendicontoNegativo, pSubReport)

        'Incassi
        CR_AggiornaParametro(pReport, "p_Incassi", pPatrimoniale.Incassi.SaldoFinale, pSubReport)

        ' The consolidated balance is computed once. The same value feeds both the amount
        ' parameter and its description, so the two cannot disagree.
        xTot = pPatrimoniale.SaldoConsuntivo()

        CR_AggiornaParametro(pReport, "p_TotaleSaldoConsuntivo", xTot, pSubReport)
        CR_AggiornaParametro(pReport, "p_DescrizioneTotaleSaldoConsuntivo", pPatrimoniale.DescrizioneSaldoConsuntivo(xTot, pLingua), pSubReport)

        ' Dettaglio FONDI
        If Not xEserciziAggiuntivi Then
            ' With no extra years, each section has its own text builder. Each builder is given 12
            ' as the value length for FormattaValuta.
            CR_AggiornaParametro(pReport, "p_DettagliFondi", CR_Patrimoniale_TestoDettagliFondi(pPatrimoniale, pDettagli, 12), pSubReport)
            ' pMostraImportoDopoFineParziale is forwarded only to the cash and bank builders.
            CR_AggiornaParametro(pReport, "p_DettagliCasse", CR_Patrimoniale_TestoDettagliCasse(pPatrimoniale, pDettagli, 12, pMostraImportoDopoFineParziale), pSubReport)
            CR_AggiornaParametro(pReport, "p_DettagliBanche", CR_Patrimoniale_TestoDettagliBanche(pPatrimoniale, pDettagli, 12, pMostraImportoDopoFineParziale), pSubReport)
            CR_AggiornaParametro(pReport, "p_DettagliResidui", CR_Patrimoniale_TestoDettagliResiduii(pPatrimoniale, pDettagli, 12), pSubReport)
            CR_AggiornaParametro(pReport, "p_DettagliSaldoIniziale", CR_Patrimoniale_TestoDettagliSaldoIniziale(pPatrimoniale, pDettagli, 12), pSubReport)
            CR_AggiornaParametro(pReport, "p_DettagliSpeseCondominiali", CR_Patrimoniale_TestoDettagliSpeseCondominiali(pPatrimoniale, pDettagli, 12), pSubReport)
            CR_AggiornaParametro(pReport, "p_DettagliSpesePersonali", CR_Patrimoniale_TestoDettagliSpesePersonali(pPatrimoniale, pDettagli, 12), pSubReport)
            CR_AggiornaParametro(pReport, "p_DettagliIncassi", CR_Patrimoniale_TestoDettagliIncassi(pPatrimoniale, pDettagli, 12), pSubReport)
        Else
            If pDettagli Then
                ' The helper appends to whatever the string already holds. It must therefore start
                ' empty before each section, or the sections would mix.
                xStringa = ""
                xTotaliPerEsercizio = pPatrimoniale.QuotePersone.TotaliPerEsercizio
                ' Here pMostraSaldoFinale is False and pMostraSaldoIniziale is True. The
                ' per-person quota details thus show initial balances, multiplied by the sign
                ' factor.
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(xStringa, xTotaliPerEsercizio, xVal, False, True)
                CR_AggiornaParametro(pReport, "p_DettagliSaldoIniziale", xStringa, pSubReport)

                xStringa = ""
                xTotaliPerEsercizio = pPatrimoniale.SpeseCondominiali.TotaliPerEsercizio
                ' The other sections use the helper defaults: final balance only, multiplier 1, no
                ' absolute values.
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(xStringa, xTotaliPerEsercizio)
                CR_AggiornaParametro(pReport, "p_DettagliSpeseCondominiali", xStringa, pSubReport)

                xStringa = ""
                xTotaliPerEsercizio = pPatrimoniale.Banche.TotaliPerEsercizio
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(xStringa, xTotaliPerEsercizio)
                CR_AggiornaParametro(pReport, "p_DettagliBanche", xStringa, pSubReport)

                xStringa = ""
                xTotaliPerEsercizio = pPatrimoniale.Casse.TotaliPerEsercizio
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(xStringa, xTotaliPerEsercizio)
                CR_AggiornaParametro(pReport, "p_DettagliCasse", xStringa, pSubReport)

                xStringa = ""
                xTotaliPerEsercizio = pPatrimoniale.SpesePersonali.TotaliPerEsercizio
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(xStringa, xTotaliPerEsercizio)
                CR_AggiornaParametro(pReport, "p_DettagliSpesePersonali", xStringa, pSubReport)

                xStringa = ""
                xTotaliPerEsercizio = pPatrimoniale.Residui.TotaliPerEsercizio
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(xStringa, xTotaliPerEsercizio)
                CR_AggiornaParametro(pReport, "p_DettagliResidui", xStringa, pSubReport)

                xStringa = ""
                xTotaliPerEsercizio = pPatrimoniale.Incassi.TotaliPerEsercizio
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(xStringa, xTotaliPerEsercizio)
                CR_AggiornaParametro(pReport, "p_DettagliIncassi", xStringa, pSubReport)

                xStringa = ""
                xTotaliPerEsercizio = pPatrimoniale.Fondi.TotaliPerEsercizio
                CR_InizializzaSottoreportQuadraturaContabile_AggiornaTestoDettaglio(xStringa, xTotaliPerEsercizio)
                CR_AggiornaParametro(pReport, "p_DettagliFondi", xStringa, pSubReport)
            Else
                ' Without details, every detail parameter still gets an empty string.
                xStringa = ""

                CR_AggiornaParametro(pReport, "p_DettagliSaldoIniziale", xStringa, pSubReport)

                CR_AggiornaParametro(pReport, "p_DettagliSpeseCondominiali", xStringa, pSubReport)

                CR_AggiornaParametro(pReport, "p_DettagliBanche", xStringa, pSubReport)

                CR_AggiornaParametro(pReport, "p_DettagliCasse", xStringa, pSubReport)

                CR_AggiornaParametro(pReport, "p_DettagliSpesePersonali", xStringa, pSubReport)

                CR_AggiornaParametro(pReport, "p_DettagliResidui", xStringa, pSubReport)

                CR_AggiornaParametro(pReport, "p_DettagliIncassi", xStringa, pSubReport)

                CR_AggiornaParametro(pReport, "p_DettagliFondi", xStringa, pSubReport)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Returns "" unless pDettagli is set. Otherwise it splits the personal-expense final balance
    ''' into a part up to the partial end date and a part after it. The two lines are joined with
    ''' vbCrLf, and zero parts are left out.
    ''' </summary>
    Public Function CR_Patrimoniale_TestoDettagliSpesePersonali(ByRef pPatrimoniale As CPatrimoniale, ByVal pDettagli As Boolean, pLunghezzaValuta As Integer) As String
        Dim xStringa As String = ""
        Dim xValore As Decimal

        If pDettagli Then
            ' Example: SaldoFinale 1000 and ImportoDopoFineParziale 200 give 800. That becomes
            ' "800: spese al " followed by the short Italian date of GetDataFineParziale.
            xValore = pPatrimoniale.SpesePersonali.SaldoFinale - pPatrimoniale.SpesePersonali.ImportoDopoFineParziale
            If xValore <> 0 Then xStringa = Txt_ConcatenaStringa(xStringa, FormattaValuta(xValore, True, pLunghezzaValuta) & ": spese al " & FormattaData(pPatrimoniale.GetDataFineParziale(), eTipoFormatoData.eFTD_ItalianoCorto), vbCrLf)
            ' The after-period amount makes a second line, "spese successive". If both parts are
            ' zero, the result stays "".
            If pPatrimoniale.SpesePersonali.ImportoDopoFineParziale <> 0 Then xStringa = Txt_ConcatenaStringa(xStringa, FormattaValuta(pPatrimoniale.SpesePersonali.ImportoDopoFineParziale, True, pLunghezzaValuta) & ": spese successive", vbCrLf)
        End If

        Return xStringa
    End Function

    ''' <summary>
    ''' Same split as for personal expenses, applied to the Incassi section with "incassi" wording.
    ''' For example, SaldoFinale 500 with ImportoDopoFineParziale 0 gives a single line, "500:
    ''' incassi al" plus the date.
    ''' </summary>
    Public Function CR_Patrimoniale_TestoDettagliIncassi(ByRef pPatrimoniale As CPatrimoniale, ByVal pDettagli As Boolean, pLunghezzaValuta As Integer) As String
        Dim xStringa As String = ""
        Dim xValore As Decimal

        If pDettagli Then
            xValore = pPatrimoniale.Incassi.SaldoFinale - pPatrimoniale.Incassi.ImportoDopoFineParziale
            If xValore <> 0 Then xStringa = Txt_ConcatenaStringa(xStringa, FormattaValuta(xValore, True, pLunghezzaValuta) & ": incassi al " & FormattaData(pPatrimoniale.GetDataFineParziale(), eTipoFormatoData.eFTD_ItalianoCorto), vbCrLf)
            If pPatrimoniale.Incassi.ImportoDopoFineParziale <> 0 Then xStringa = Txt_ConcatenaStringa(xStringa, FormattaValuta(pPatrimoniale.Incassi.ImportoDopoFineParziale, True, pLunghezzaValuta) & ": incassi successivi", vbCrLf)
        End If

        Return xStringa
    End Function
    ''' <summary>
    ''' Same split applied to the SpeseCondominiali section, with the same "spese al" and "spese
    ''' successive" labels as personal expenses. pLunghezzaValuta is passed to FormattaValuta as its
    ''' third argument.
    ''' </summary>
    Public Function CR_Patrimoniale_TestoDettagliSpeseCondominiali(ByRef pPatrimoniale As CPatrimoniale, ByVal pDettagli As Boolean, pLunghezzaValuta As Integer) As String
        Dim xStringa As String = ""
        Dim xValore As Decimal

        If pDettagli Then
            xValore = pPatrimoniale.SpeseCondominiali.SaldoFinale - pPatrimoniale.SpeseCondominiali.ImportoDopoFineParziale
            If xValore <> 0 Then xStringa = Txt_ConcatenaStringa(xStringa, FormattaValuta(xValore, True, pLunghezzaValuta) & ": spese al " & FormattaData(pPatrimoniale.GetDataFineParziale(), eTipoFormatoData.eFTD_ItalianoCorto), vbCrLf)
            If pPatrimoniale.SpeseCondominiali.ImportoDopoFineParziale <> 0 Then xStringa = Txt_ConcatenaStringa(xStringa, FormattaValuta(pPatrimoniale.SpeseCondominiali.ImportoDopoFineParziale, True, pLunghezzaValuta) & ": spese successive", vbCrLf)
        End If

        Return xStringa
    End Function
End Module
