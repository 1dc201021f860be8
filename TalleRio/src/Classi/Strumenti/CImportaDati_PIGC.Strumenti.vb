''' <summary>
''' The parts of the PIGC import that the other files of the class call: suppliers (tax codes, tax codes of the
''' withholding, IBAN), opening balances of the people, funds, and the helpers of the expense import.
''' Every file has a header row (first cell "Num") that names its columns; rows whose first cell is a number are data.
''' </summary>
Partial Public Class CImportaDati_PIGC

    ''' <summary>The row of the cash book being read is tied to a unit ("int." in Utente servizio).</summary>
    Private associatoAInterco As Boolean
    ''' <summary>Text of the cash-book row being read (for the messages).</summary>
    Private indentificativoDato As String = ""

#Region "Forme brevi delle ricerche"

    ' The PIGC files call these searches with their first arguments only: no log group / reference.
    Public Overloads Function GetOggettoImportato(ByVal pTipo As Type, ByVal pTagImportazione As String, ByVal pAvvisaSeNonTrovato As Boolean) As CPerElement
        Return GetOggettoImportato(pTipo, pTagImportazione, pAvvisaSeNonTrovato, "", "")
    End Function

    Public Overloads Function GetOggettoImportato(ByVal pTipo As Type, ByVal pTagImportazione As String, ByVal pAvvisaSeNonTrovato As Boolean, ByVal pGruppoLog As String) As CPerElement
        Return GetOggettoImportato(pTipo, pTagImportazione, pAvvisaSeNonTrovato, pGruppoLog, "")
    End Function

    ' A person looked up by name only, without a warning when missing.
    Public Function GetAnagrafica(pRagioneSociale As String, pGruppoLog As String) As CAnagrafica
        Return GetAnagrafica(pRagioneSociale, pGruppoLog, False)
    End Function

#End Region

#Region "Lettura dei file"

    ''' <summary>
    ''' Reads pFile and calls pElabora for each data row with the column indexes of the header (column name in
    ''' lower case -> index). A data row before a header with every column of pObbligatorie is reported
    ''' (CreaMessaggioIntestazioniNonValide) and ends the reading. False when the file can't be read or a row fails.
    ''' </summary>
    Private Function LeggiFilePIGC(pFile As String, pTitolo As String, pObbligatorie As String(),
                                   pElabora As Func(Of String(), Dictionary(Of String, Integer), String, Boolean), pMostraProgresso As Boolean) As Boolean
        Dim lRighe As List(Of String()) = LeggiFileCSV(pFile)
        If lRighe.Count = 0 Then
            MSMsgBox("Impossibile leggere dal file di importazione...", Nothing, MsgBoxStyle.Exclamation, Nothing)
            Return False
        End If
        Dim lIndici As Dictionary(Of String, Integer) = Nothing
        Dim lOk As Boolean = True
        Dim lProgresso As CProgressoOperazione = Nothing
        If pMostraProgresso AndAlso lRighe.Count > 5 Then
            lProgresso = New CProgressoOperazione
            lProgresso.Inizializza(True, 0, lRighe.Count, 1, False, Nothing, False, Nothing, ContentAlignment.MiddleCenter)
        End If
        For lIndice As Integer = 0 To lRighe.Count - 1
            Dim lRiga As String() = lRighe(lIndice)
            If lRiga.Length = 0 Then Continue For
            Dim lPrimo As String = lRiga(0).Trim
            If lPrimo.ToLower = "num" Then
                lIndici = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                For lColonna As Integer = 0 To lRiga.GetUpperBound(0)
                    Dim lNome As String = lRiga(lColonna).Trim.ToLower
                    If lNome <> "" AndAlso Not lIndici.ContainsKey(lNome) Then lIndici(lNome) = lColonna
                Next
            ElseIf IsNumeric(lPrimo) Then
                If lIndici Is Nothing OrElse pObbligatorie.Any(Function(c) Not lIndici.ContainsKey(c)) Then
                    CreaMessaggioIntestazioniNonValide(pTitolo)
                    lOk = False
                    Exit For
                End If
                Dim lTesto As String = ListOf_CreaStringaSeparata(ListOf_ImportaDaVettore(lRiga), " ").Trim
                If Not pElabora(lRiga, lIndici, lTesto) Then lOk = False
            End If
            If lProgresso IsNot Nothing Then lProgresso.Aggiorna(lIndice, pTitolo, "Riga " & (lIndice + 1))
        Next
        If lProgresso IsNot Nothing Then lProgresso.Termina()
        Return lOk
    End Function

    Private Shared Function Colonna(pRiga As String(), pIndici As Dictionary(Of String, Integer), ParamArray pNomi() As String) As String
        For Each lNome As String In pNomi
            Dim lIndice As Integer
            If pIndici.TryGetValue(lNome, lIndice) AndAlso lIndice <= pRiga.GetUpperBound(0) Then Return If(pRiga(lIndice), "").Trim
        Next
        Return ""
    End Function

    ''' <summary>The supplier named pRagioneSociale (found by tag, name; created when pCreaSeMancante).</summary>
    Private Function GetFornitore(pRagioneSociale As String, pTitolo As String, pTesto As String, pCreaSeMancante As Boolean) As CAnagrafica
        Dim lFornitore As CAnagrafica = GetAnagrafica(pRagioneSociale, pTitolo, Not pCreaSeMancante, pTesto, True, pTesto)
        If lFornitore Is Nothing AndAlso pCreaSeMancante Then
            lFornitore = New CAnagrafica
            lFornitore.RagioneSociale = FixRagioneSociale(pRagioneSociale)
            lFornitore.Fornitore = True
            lFornitore.SysUtils = TestoValore_SetStringa(lFornitore.SysUtils, GetTagAnagrafica(pRagioneSociale, pTitolo, True), "|")
        End If
        Return lFornitore
    End Function

#End Region

#Region "Fornitori"

    ''' <summary>Suppliers with tax code, VAT number and address (columns Fornitore, Codice fiscale, Partita IVA, Indirizzo, CAP e città).</summary>
    Public Function ImportaFornitoriCF(ByVal pMostraProgresso As Boolean) As Boolean
        Dim lTitolo As String = "Importazione fornitori"
        Dim lImportati As Integer = 0
        Dim lOk As Boolean = LeggiFilePIGC(FileFornitoriCF, lTitolo, {"fornitore"},
            Function(pRiga, pIndici, pTesto)
                Dim lRagSoc As String = Colonna(pRiga, pIndici, "fornitore")
                If lRagSoc = "" Then Return True
                Dim lFornitore As CAnagrafica = GetFornitore(lRagSoc, lTitolo, pTesto, True)
                Dim lCF As String = Colonna(pRiga, pIndici, "codice fiscale", "c.f.").ToUpper
                Dim lPIva As String = Colonna(pRiga, pIndici, "partita iva", "p.iva")
                If lCF <> "" Then lFornitore.CodiceFiscale = lCF
                If lPIva <> "" Then lFornitore.PartitaIva = lPIva
                lFornitore.Fornitore = True
                Dim lVia As String = Colonna(pRiga, pIndici, "indirizzo")
                ' A new supplier comes with its three empty addresses: the first one (residence) takes the street; one
                ' already in the archive without addresses is given a new residence.
                If lVia <> "" AndAlso lFornitore.Indirizzi.All(Function(pInd) CType(pInd, CIndirizzo).Indirizzo = "") Then
                    Dim lIndirizzo As CIndirizzo = If(lFornitore.Indirizzi.Count > 0, CType(lFornitore.Indirizzi(0), CIndirizzo), lFornitore.AggiungiIndirizzo(eTipoIndirizzo.eTI_Residenza))
                    lIndirizzo.Indirizzo = Txt_GetSubString(lVia, ",", True, True).Trim
                    lIndirizzo.NumeroCivico = Txt_GetSubString(lVia, ",", False, False).Trim
                    Dim lCapCitta As String = Colonna(pRiga, pIndici, "cap e città", "cap e citta")
                    lIndirizzo.CAP = Txt_GetSubString(lCapCitta, "/", True, False).Trim
                    Dim lCitta As String = Txt_GetSubString(lCapCitta, "/", False, True).Trim
                    lIndirizzo.Comune = ScorporaComuneProvinciaConParentesi(lCitta).Nome
                    lIndirizzo.Provincia = GetProvincia(lCitta, lIndirizzo.CAP)
                    CompletaIndirizzo(lIndirizzo, lRagSoc, lTitolo, pTesto)
                End If
                CompletaFornitore(lFornitore)
                If SalvaOggetto(lFornitore, lRagSoc, lTitolo, False) Then
                    lImportati += 1
                    Return True
                End If
                Return False
            End Function, pMostraProgresso)
        LOG.Add(New CMessaggio(My.Resources.Lvw_Info16, "Importati " & lImportati & " fornitori", lTitolo))
        If lOk Then FileFornitoriCF = ""
        Return lOk
    End Function

    ''' <summary>The tax code of the withholding of each supplier (columns Fornitore, Codice tributo).</summary>
    Public Function ImportaFornitoriCodiciTributo(ByVal pMostraProgresso As Boolean) As Boolean
        Dim lTitolo As String = "Importazione codici tributo fornitori"
        Dim lOk As Boolean = LeggiFilePIGC(FileFornitoriCodiciTributo, lTitolo, {"fornitore", "codice tributo"},
            Function(pRiga, pIndici, pTesto)
                Dim lRagSoc As String = Colonna(pRiga, pIndici, "fornitore")
                Dim lCodice As String = Colonna(pRiga, pIndici, "codice tributo")
                If lRagSoc = "" OrElse lCodice = "" Then Return True
                Dim lFornitore As CAnagrafica = GetFornitore(lRagSoc, lTitolo, pTesto, False)
                If lFornitore Is Nothing Then Return False
                Dim lTributo As CCatalogo = GetCodiceTributo(lCodice)
                If lTributo Is Nothing Then
                    LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, cCODERR_DatoNonTrovatoInArchivio & " - codice tributo " & lCodice & " non trovato (" & pTesto & ")", lTitolo))
                    Return False
                End If
                lFornitore.LinkCodiceRitenutaAcconto = lTributo
                lFornitore.SoggettoRitAcc = True
                Return SalvaOggetto(lFornitore, lRagSoc, lTitolo, False)
            End Function, pMostraProgresso)
        If lOk Then FileFornitoriCodiciTributo = ""
        Return lOk
    End Function

    ''' <summary>The bank accounts of the suppliers (columns Fornitore, IBAN).</summary>
    Public Function ImportaFornitoriIBAN(ByVal pMostraProgresso As Boolean) As Boolean
        Dim lTitolo As String = "Importazione IBAN fornitori"
        Dim lOk As Boolean = LeggiFilePIGC(FileFornitoriIBAN, lTitolo, {"fornitore", "iban"},
            Function(pRiga, pIndici, pTesto)
                Dim lRagSoc As String = Colonna(pRiga, pIndici, "fornitore")
                Dim lIBAN As String = IBAN_GetPulito(Colonna(pRiga, pIndici, "iban").ToUpper.Replace(" ", ""))
                If lRagSoc = "" OrElse lIBAN = "" Then Return True
                Dim lFornitore As CAnagrafica = GetFornitore(lRagSoc, lTitolo, pTesto, False)
                If lFornitore Is Nothing Then Return False
                For Each lPonte As CPonteAnagraficaConto In lFornitore.PontiContiCorrenti
                    If lPonte.LinkConto IsNot Nothing AndAlso lPonte.LinkConto.IBAN.ToUpper = lIBAN Then Return True
                Next
                Dim lConto As CContoCorrente = CC_CreaNuovoDaIBAN(lIBAN, lFornitore.RagioneSociale, LOG, lTitolo)
                If lConto Is Nothing Then Return False
                Dim lNuovo As CPonteAnagraficaConto = lFornitore.PontiContiCorrenti.AggiungiNuovo
                lNuovo.LinkConto = lConto
                Return SalvaOggetto(lFornitore, lRagSoc & " - IBAN " & lIBAN, lTitolo, False)
            End Function, pMostraProgresso)
        If lOk Then FileFornitoriIBAN = ""
        Return lOk
    End Function

#End Region

#Region "Residui e fondi"

    ''' <summary>
    ''' Opening balances of the people of the fiscal year (columns Nominativo, Interno, Residuo): each goes to the
    ''' person's share (SaldoIniziale) of that unit.
    ''' </summary>
    Public Function ImportaResidui(ByVal pMostraProgresso As Boolean) As Boolean
        Dim lTitolo As String = "Importazione residui"
        Dim lEsercizio As CEsercizio = LinkEsercizio
        Dim lInverti As Boolean = GlobParametriComuniProgramma.InvertiSegno
        Dim lOk As Boolean = LeggiFilePIGC(FileResidui, lTitolo, {"nominativo", "residuo"},
            Function(pRiga, pIndici, pTesto)
                Dim lNome As String = Colonna(pRiga, pIndici, "nominativo")
                Dim lResiduo As String = Colonna(pRiga, pIndici, "residuo")
                If lNome = "" OrElse Not IsNumeric(lResiduo) Then Return True
                Dim lAnagrafica As CAnagrafica = GetAnagrafica(lNome, lTitolo, True, pTesto)
                If lAnagrafica Is Nothing Then Return False
                Dim lUI As CUnitàImmobiliare = Nothing
                Dim lInterno As String = Colonna(pRiga, pIndici, "interno", "scala/int.", "unità")
                If lInterno <> "" Then lUI = GetUIPerInterno(lInterno, lTitolo, True, lAnagrafica, pTesto)
                Dim lQuota As CQuotaPersona = GetQuotaPersona(lEsercizio, lAnagrafica, lUI, Nothing, pTesto, True, lTitolo)
                If lQuota Is Nothing Then Return False
                Dim lImporto As Decimal = CSV_LeggiCampoNumerico(lResiduo)
                lQuota.SaldoIniziale = lImporto
                lQuota.getCampo("Saldo_Inizio_Input").AsDouble = lImporto * If(lInverti, -1, 1)
                Return SalvaOggetto(lQuota, lNome, lTitolo, False)
            End Function, pMostraProgresso)
        If lOk Then FileResidui = ""
        Return lOk
    End Function

    ''' <summary>
    ''' Funds of the fiscal year (columns Fondo, Importo): a fund entry of the fiscal year, dated its start, for each.
    ''' </summary>
    Public Function ImportaFondi(ByVal pMostraProgresso As Boolean) As Boolean
        Dim lTitolo As String = "Importazione fondi"
        Dim lEsercizio As CEsercizio = LinkEsercizio
        Dim lOk As Boolean = LeggiFilePIGC(FileFondi, lTitolo, {"fondo", "importo"},
            Function(pRiga, pIndici, pTesto)
                Dim lNome As String = Colonna(pRiga, pIndici, "fondo")
                Dim lImporto As String = Colonna(pRiga, pIndici, "importo")
                If lNome = "" OrElse Not IsNumeric(lImporto) Then Return True
                Dim lTag As String = GetTagImportazione(lEsercizio, "FONDO_" & lNome.Replace(" ", ""), lTitolo)
                Dim lFondo As CRegistrazioneContabile = TryCast(GetOggettoImportato(GetType(CRegistrazioneContabile), lTag, False, lTitolo, pTesto), CRegistrazioneContabile)
                If lFondo Is Nothing Then
                    lFondo = New CRegistrazioneContabile
                    lFondo.LinkEsercizio = lEsercizio
                    lFondo.LinkTipo = GetCatalogoFondo()
                    lFondo.SysUtils = TestoValore_SetStringa(lFondo.SysUtils, lTag, "|")
                End If
                lFondo.Descrizione = lNome
                lFondo.Importo = CSV_LeggiCampoNumerico(lImporto)
                CompletaRegistrazioneContabile(lFondo)
                Return SalvaOggetto(lFondo, lNome, lTitolo, False)
            End Function, pMostraProgresso)
        If lOk Then FileFondi = ""
        Return lOk
    End Function

#End Region

#Region "Spese per conto"

    ''' <summary>The tag of the expense of a withholding: fiscal year, invoice number and date, supplier.</summary>
    Public Function GetTagSpesaRitenuta(pEsercizio As CEsercizio, pNumeroFattura As String, pDataFattura As Object, pFornitore As String, pGruppoLog As String) As String
        Dim lData As String = If(IsDate(pDataFattura), CDate(pDataFattura).ToString("yyyyMMdd"), "")
        Return GetTagImportazione(pEsercizio, "RA_" & If(pNumeroFattura, "").Replace(" ", "") & "_" & lData & "_" & If(pFornitore, "").Replace(" ", "").ToUpper, pGruppoLog)
    End Function

    ''' <summary>The first sub-chapter whose description ends with pNome (spaces and case ignored).</summary>
    Public Function GetSottocapitolo_FinisceCon(pSottocapitoli As IEnumerable, pNome As String) As CSottocapitolo
        Dim lNome As String = If(pNome, "").Replace(" ", "").ToLower
        If lNome = "" OrElse pSottocapitoli Is Nothing Then Return Nothing
        For Each lSottocapitolo As CSottocapitolo In pSottocapitoli
            If If(lSottocapitolo.Descrizione, "").Replace(" ", "").ToLower.EndsWith(lNome) Then Return lSottocapitolo
        Next
        Return Nothing
    End Function

    ''' <summary>A new (unsaved) expense of the statement of the fiscal year.</summary>
    Public Function CreaSpesaRendiconto(pEsercizio As CEsercizio, pData As Date, pNomeGruppoSpesa As String, pDescrizione As String) As CRegistrazioneContabile
        Dim lSpesa As New CRegistrazioneContabile
        lSpesa.LinkEsercizio = pEsercizio
        lSpesa.LinkTipo = GetCatalogoConsuntivo()
        lSpesa.Data = pData
        lSpesa.Descrizione = Txt_ConcatenaStringa(pNomeGruppoSpesa, pDescrizione, " - ")
        CompletaRegistrazioneContabile(lSpesa)
        Return lSpesa
    End Function

#End Region

End Class
