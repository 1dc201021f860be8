''' <summary>
''' Funzioni dei flussi telematici e delle fatture: conferma ed eliminazione dei pagamenti, codici dei MAV,
''' elenco dei bonifici, indirizzi e date dell'importazione delle fatture, fattura elettronica in PDF.
''' </summary>
Partial Public Module FunzioniEStampeBralaTix

#Region "Pagamenti"
    ''' <summary>I pagamenti (CRegistrazioneContabile_Pagamento) come pagamenti da confermare.</summary>
    Public Function PAGAMENTI_ConvertiPagamentiInPagamentiDaconfermare(ByRef pPagamenti As CPerCollection) As CPerCollection
        ' Returns an empty collection, not Nothing, when no payments are given. Otherwise it wraps
        ' each payment in its own CPagamento_Da_Confermare through Inizializza, in the order of
        ' the input.
        Dim vRis As New CPerCollection(GetType(CPagamento_Da_Confermare))
        If pPagamenti Is Nothing Then Return vRis
        For Each vPag As CRegistrazioneContabile_Pagamento In pPagamenti
            Dim vDaConf As New CPagamento_Da_Confermare
            vDaConf.Inizializza(vPag)
            vRis.AggiungiNuovo(vDaConf, -1, Nothing, True, Nothing, True)
        Next
        Return vRis
    End Function

    ''' <summary>
    ''' Conferma i pagamenti: la data è pData se indicata; altrimenti, se il pagamento da confermare porta le date
    ''' di un movimento bancario, quelle; con pUsaDataPagamento resta la data del pagamento. Il codice della
    ''' distinta va in SysUtils. Ogni esito va in pLog. Con pChiediConferma si chiede prima all'utente. True se
    ''' tutti i pagamenti sono stati salvati.
    ''' </summary>
    Public Function PAGAMENTI_Conferma(ByRef pDaConfermare As CPerCollection, ByRef pLog As List(Of CMessaggio), Optional pChiediConferma As Boolean = True,
                                       Optional pData As Date = Nothing, Optional pUsaDataPagamento As Boolean = False) As Boolean
        ' pLog is ByRef, so a log created here reaches the caller.
        If pLog Is Nothing Then pLog = New List(Of CMessaggio)
        If pDaConfermare Is Nothing OrElse pDaConfermare.Count = 0 Then
            MSMsgBox("Nessun pagamento da confermare", Nothing, MsgBoxStyle.Exclamation)
            Return False
        End If
        If pChiediConferma AndAlso MSMsgBox("Si desidera confermare " & Txt_SingolarePlurale(pDaConfermare.Count, "pagamento", "pagamenti") & "?", Nothing, MsgBoxStyle.Question Or MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
            Return False
        End If
        Dim vOk As Boolean = True
        Dim vGruppo As String = "Conferma pagamenti"
        ' Each entry is handled independently. A save failure is logged and the loop goes on; the
        ' result turns False but the remaining payments are still confirmed.
        For Each vDaConf As CPagamento_Da_Confermare In pDaConfermare
            Dim vPag As CRegistrazioneContabile_Pagamento = vDaConf.LinkPagamento
            ' Entries with no linked payment are skipped without a message and do not affect the
            ' result.
            If Not AssignedAndSet(vPag) Then Continue For
            ' Date precedence: an explicit pData sets both dates. Otherwise the bank movement's
            ' operation date is used, unless pUsaDataPagamento is set. Otherwise the payment keeps
            ' its dates. Nothing for a Date is Date.MinValue, so either form counts as not given.
            If pData <> Nothing AndAlso pData <> Date.MinValue Then
                vPag.Data = pData
                vPag.DataValuta = pData
            ElseIf Not pUsaDataPagamento AndAlso vDaConf.DataOperazione <> Nothing AndAlso vDaConf.DataOperazione <> Date.MinValue Then
                vPag.Data = vDaConf.DataOperazione
                ' Without a value date from the movement, the value date falls back to the
                ' operation date.
                vPag.DataValuta = If(vDaConf.DataValuta <> Nothing AndAlso vDaConf.DataValuta <> Date.MinValue, vDaConf.DataValuta, vDaConf.DataOperazione)
            End If
            vPag.Confermato = True
            ' SysUtils is changed only when the entry carries a non-empty distinta code.
            If vDaConf.CodiceDistintaPagamento <> "" Then vPag.SysUtils = TestoValore_SetStringa(vPag.SysUtils, vDaConf.CodiceDistintaPagamento, "|")
            vPag.ForzaPersistenza = True
            ' The description is built after the dates are changed, so the log shows the date
            ' actually saved.
            Dim vDescr As String = FormattaData(vPag.Data, eTipoFormatoData.eFTD_ItalianoCorto) & " " & FormattaValuta(vPag.Importo, True) & " - " & vPag.Descrizione
            If vPag.Persisti(True, True) <> SqlRisultato.srOk Then
                vOk = False
                pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, vDescr & ": pagamento non salvato", vGruppo))
            Else
                pLog.Add(New CMessaggio(My.Resources.Lvw_Ok16, vDescr, vGruppo))
            End If
        Next
        Return vOk
    End Function

    ''' <summary>Elimina, dopo conferma dell'utente, i pagamenti indicati. True se almeno uno è stato eliminato.</summary>
    Public Function PAGAMENTI_Elimina(ByRef pPagamenti As CPerCollection) As Boolean
        If pPagamenti Is Nothing OrElse pPagamenti.Count = 0 Then
            MSMsgBox("Nessun pagamento selezionato", Nothing, MsgBoxStyle.Exclamation)
            Return False
        End If
        ' DefaultButton2 makes No the default answer, so pressing Enter does not delete anything.
        If MSMsgBox("Si desidera eliminare " & Txt_SingolarePlurale(pPagamenti.Count, "pagamento", "pagamenti") & "?", Nothing, MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) <> MsgBoxResult.Yes Then
            Return False
        End If
        Dim vEliminati As Integer = 0
        Dim vLog As New List(Of CMessaggio)
        ' Iterates over a ToList snapshot, so the loop does not depend on pPagamenti staying
        ' unchanged while elements are deleted.
        For Each vPag As CRegistrazioneContabile_Pagamento In pPagamenti.ToList
            Dim vDescr As String = FormattaData(vPag.Data, eTipoFormatoData.eFTD_ItalianoCorto) & " " & FormattaValuta(vPag.Importo, True) & " - " & vPag.Descrizione
            If vPag.Elimina(True, False) = SqlRisultato.srOk Then
                vEliminati += 1
            Else
                vLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, vDescr & ": pagamento non eliminato", "Eliminazione pagamenti"))
            End If
        Next
        ' Only failures are logged; successful deletions are counted silently. The result is True
        ' as soon as one deletion succeeded.
        If vLog.Count > 0 Then PAGAMENTI_MostraLog(vLog, "ELIMINAZIONE PAGAMENTI")
        Return vEliminati > 0
    End Function

    Public Sub PAGAMENTI_MostraLog(ByRef pLog As List(Of CMessaggio), pTitolo As String, Optional pSottotitolo As String = "Esito operazione")
        ' A missing or empty log shows nothing.
        If pLog Is Nothing OrElse pLog.Count = 0 Then Exit Sub
        Dim vFrm As New frmMessaggio
        vFrm.Carica(eTipoFrmMessaggio.Log, pLog, pTitolo, pSottotitolo)
    End Sub
#End Region

#Region "MAV"
    ''' <summary>La parte temporale dei codici MAV di una emissione: i secondi dal 1/1/2000 (cifre).</summary>
    Public Function BARCODE_GeneraStringaTemporaleMAV() As String
        ' CLng rounds the elapsed seconds to a whole number. For any time after the starting date
        ' the string holds only digits, growing by about 31.5 million each year.
        Return CLng((Now - New Date(2000, 1, 1)).TotalSeconds).ToString
    End Function

    ''' <summary>
    ''' Il codice (10 cifre) del MAV numero pIncremento di una emissione: le ultime 6 cifre della parte temporale e
    ''' l'incremento su 4 cifre.
    ''' </summary>
    Public Function BARCODE_GeneraStringaBarcodeMAV(ByRef pStringaTemporale As String, ByRef pIncremento As Integer) As String
        Dim vCifre As New Text.StringBuilder
        ' Only the digits of the input are kept, and Nothing counts as empty text.
        For Each c As Char In If(pStringaTemporale, "")
            If Char.IsDigit(c) Then vCifre.Append(c)
        Next
        ' Left-padding and then cutting to the last six digits gives exactly six. For example,
        ' "812345678" gives "345678", and "42" gives "000042". Because only six digits are kept,
        ' times one million seconds apart (about 11.6 days) share the same prefix.
        Dim vPrefisso As String = vCifre.ToString.PadLeft(6, "0"c)
        vPrefisso = vPrefisso.Substring(vPrefisso.Length - 6)
        ' The increment wraps at 10000 and is padded to four digits. For example, "345678" with
        ' increment 7 gives "3456780007", and increment 12345 becomes "2345".
        Return vPrefisso & (pIncremento Mod 10000).ToString.PadLeft(4, "0"c)
    End Function
#End Region

#Region "Bonifici"
    ''' <summary>Apre l'elenco dei bonifici telematici (ultimi tre mesi, solo da confermare).</summary>
    Public Sub BONIFICI_MostraFileTelematici()
        Dim vBonifici As New CBonificiTelematici
        ' The list opens with an execution start date three months before today.
        vBonifici.DataEsecuzione_Inizio = Today.AddMonths(-3)
        vBonifici.RichiamaModifica(Nothing, Nothing)
    End Sub
#End Region

#Region "Importazione fatture"
    ''' <summary>
    ''' La data da cui cercare le fatture di un partner: quella salvata nel parametro FattureTelematiche /
    ''' DataInizio_&lt;partner&gt;, altrimenti tre mesi fa.
    ''' </summary>
    Public Function IAF_GetDataInizio(pPartner As eFattureTelematiche_Partner) As Date
        ' The parameter key is "DataInizio_" followed by the enum member name of pPartner.
        Dim vPar As CParametroSistema = GetParametroProgramma("FattureTelematiche", "DataInizio_" & pPartner.ToString, False)
        ' A missing parameter, or one with no date, falls back to three months before today.
        If AssignedAndSet(vPar) AndAlso vPar.ValoreData <> Date.MinValue AndAlso vPar.ValoreData <> Nothing Then Return vPar.ValoreData
        Return Today.AddMonths(-3)
    End Function

    ''' <summary>L'indirizzo del servizio di importazione delle fatture sul server dei servizi (o su quello di prova).</summary>
    Public Function IAF_GetURL_ServiziGeco(pServerTest As Boolean) As String
        Dim vBase As String
        If pServerTest Then
            vBase = MainInstaller.Applicazione_GetURLServizi(True, True)
        Else
            vBase = MainGestoreServizi.GetURLBase(True)
        End If
        ' Any trailing slashes are removed before "/iaf/" is appended, so a base with or without a
        ' final slash gives a single separator.
        Return vBase.TrimEnd("/"c) & "/iaf/"
    End Function
#End Region

#Region "Fattura elettronica in PDF"
    ''' <summary>
    ''' Scrive una copia leggibile (PDF) di una fattura elettronica XML: il testo della trasformazione con il foglio
    ''' di stile pXSL (se indicato ed esistente) o, senza, i dati del documento riga per riga (nome: valore). Senza
    ''' pPDF il PDF va accanto all'XML. Gli errori vanno in pLog; True se il PDF è stato scritto.
    ''' </summary>
    Public Function XML_To_PDF(pPercorsoXML As String, Optional pPercorsoPDF As String = "", Optional pPercorsoXSL As String = "",
                               Optional ByRef pLog As List(Of CMessaggio) = Nothing, Optional pGruppoLog As String = "") As Boolean
        Try
            ' Without pPercorsoPDF, the PDF takes the XML path with its extension replaced by
            ' .pdf.
            If pPercorsoPDF = "" Then pPercorsoPDF = IO.Path.ChangeExtension(pPercorsoXML, ".pdf")
            Dim vRighe As New List(Of String)
            ' A stylesheet path that is empty or does not exist quietly switches to the tree dump
            ' below. It does not count as an error.
            If pPercorsoXSL <> "" AndAlso IO.File.Exists(pPercorsoXSL) Then
                Dim vXslt As New Xml.Xsl.XslCompiledTransform
                vXslt.Load(pPercorsoXSL)
                Dim vSw As New IO.StringWriter
                vXslt.Transform(pPercorsoXML, Nothing, vSw)
                ' Line breaks and closing block tags (paragraph, row, div, heading) become line
                ' feeds before the other tags are removed. This way
                ' "<td>A</td></tr><tr><td>B</td>" ends up as A and B on separate lines.
                Dim vTesto As String = Text.RegularExpressions.Regex.Replace(vSw.ToString, "<(br|/p|/tr|/div|/h\d)[^>]*>", vbLf, Text.RegularExpressions.RegexOptions.IgnoreCase)
                ' Every remaining tag becomes a space, so adjacent cells do not run together.
                vTesto = Text.RegularExpressions.Regex.Replace(vTesto, "<[^>]+>", " ")
                ' Entities are decoded only after the tags are stripped, so an encoded "&lt;" in
                ' the data becomes literal text and is not removed as a tag.
                vTesto = Net.WebUtility.HtmlDecode(vTesto)
                For Each vRiga As String In vTesto.Split(ChrW(10))
                    ' Each line has its runs of whitespace collapsed to one space and is trimmed,
                    ' and lines left empty are dropped.
                    Dim vR As String = Text.RegularExpressions.Regex.Replace(vRiga, "\s+", " ").Trim
                    If vR <> "" Then vRighe.Add(vR)
                Next
            Else
                Dim vDoc As New Xml.XmlDocument
                vDoc.Load(pPercorsoXML)
                XML_To_PDF_AggiungiNodo(vDoc.DocumentElement, 0, vRighe)
            End If
            PDF_ScriviTesto(pPercorsoPDF, vRighe, IO.Path.GetFileName(pPercorsoXML))
            Return True
        Catch ex As Exception
            If pLog IsNot Nothing Then pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "PDF non creato per " & IO.Path.GetFileName(pPercorsoXML) & ": " & ex.Message, pGruppoLog))
            Return False
        End Try
    End Function

    Private Sub XML_To_PDF_AggiungiNodo(pNodo As Xml.XmlNode, pLivello As Integer, pRighe As List(Of String))
        ' Prints the element tree in document order, two spaces of indent per level. For example,
        ' <A><B>x</B></A> gives "A" and then "  B: x". Attributes are never printed.
        If pNodo Is Nothing Then Exit Sub
        Dim vFigliElemento As Boolean = False
        For Each vFiglio As Xml.XmlNode In pNodo.ChildNodes
            If vFiglio.NodeType = Xml.XmlNodeType.Element Then vFigliElemento = True : Exit For
        Next
        ' An element with no element children is a leaf and prints as name: text.
        If Not vFigliElemento Then
            ' An Attachment leaf prints a placeholder instead of its text.
            If pNodo.LocalName = "Attachment" Then
                pRighe.Add(Space(pLivello * 2) & pNodo.LocalName & ": (allegato)")
            Else
                pRighe.Add(Space(pLivello * 2) & pNodo.LocalName & ": " & pNodo.InnerText.Trim)
            End If
        Else
            pRighe.Add(Space(pLivello * 2) & pNodo.LocalName)
            ' Only element children are followed, so text mixed in with child elements is not
            ' printed.
            For Each vFiglio As Xml.XmlNode In pNodo.ChildNodes
                If vFiglio.NodeType = Xml.XmlNodeType.Element Then XML_To_PDF_AggiungiNodo(vFiglio, pLivello + 1, pRighe)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Scrive un PDF di solo testo (Courier 9 punti, A4, 70 righe a pagina, righe lunghe spezzate a 100
    ''' caratteri) con il titolo in testa a ogni pagina.
    ''' </summary>
    Public Sub PDF_ScriviTesto(pPercorso As String, pRighe As List(Of String), pTitolo As String)
        Const RighePerPagina As Integer = 70
        Const Larghezza As Integer = 100
        Dim vRighe As New List(Of String)
        For Each vRiga As String In pRighe
            Dim vR As String = vRiga
            ' Long lines are split into 100-character pieces, and each continuation starts with
            ' two spaces. A 250-character line becomes three lines: 100 characters, then 2 spaces
            ' with 98 characters, then 2 spaces with the last 52.
            Do While vR.Length > Larghezza
                vRighe.Add(vR.Substring(0, Larghezza))
                vR = "  " & vR.Substring(Larghezza)
            Loop
            vRighe.Add(vR)
        Next
        ' Empty input still produces one blank page, so the document always has at least one page.
        If vRighe.Count = 0 Then vRighe.Add("")
        Dim vPagine As New List(Of String)
        ' Splits the lines into pages of 70: for example, 141 lines make three pages of 70, 70 and
        ' 1.
        For vInizio As Integer = 0 To vRighe.Count - 1 Step RighePerPagina
            Dim vSb As New Text.StringBuilder
            ' Selects the font at 9 points, starts at x 40, y 810 on the 842-point A4 page, and
            ' sets an 11-point line step. The title is followed by two line steps, leaving a blank
            ' line. The 70th text line then sits at 788 − 69 × 11 = 29 points, still on the page.
            vSb.Append("BT /F1 9 Tf 40 810 Td 11 TL (" & PDF_Escape(pTitolo) & ") Tj T* T*" & vbLf)
            For i As Integer = vInizio To Math.Min(vInizio + RighePerPagina, vRighe.Count) - 1
                vSb.Append("(" & PDF_Escape(vRighe(i)) & ") Tj T*" & vbLf)
            Next
            vSb.Append("ET")
            vPagine.Add(vSb.ToString)
        Next
        ' Windows-1252 matches the font's WinAnsiEncoding, and the same encoding is used both to
        ' count stream lengths and to write the bytes.
        Dim vEnc As Text.Encoding = Text.Encoding.GetEncoding(1252)
        Dim vOggetti As New List(Of String)
        Dim vKids As New Text.StringBuilder
        For p As Integer = 0 To vPagine.Count - 1
            ' Objects are numbered by their position in vOggetti plus one: 1 is the catalog, 2 the
            ' page tree, 3 the font, and page p uses 4+2p with its content in 5+2p. For example,
            ' two pages give Kids "4 0 R 6 0 R" with contents 5 and 7. The order of the Add calls
            ' below must keep this numbering.
            vKids.Append((4 + p * 2) & " 0 R ")
        Next
        vOggetti.Add("<< /Type /Catalog /Pages 2 0 R >>")
        vOggetti.Add("<< /Type /Pages /Kids [" & vKids.ToString.Trim & "] /Count " & vPagine.Count & " >>")
        vOggetti.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Courier /Encoding /WinAnsiEncoding >>")
        For p As Integer = 0 To vPagine.Count - 1
            vOggetti.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + p * 2) & " 0 R >>")
            ' /Length is the byte count of the page content in the output encoding, which a reader
            ' needs in order to find endstream.
            vOggetti.Add("<< /Length " & vEnc.GetByteCount(vPagine(p)) & " >>" & vbLf & "stream" & vbLf & vPagine(p) & vbLf & "endstream")
        Next
        Using vMs As New IO.MemoryStream
            Dim vScrivi As Action(Of String) = Sub(s As String)
                                                   Dim b() As Byte = vEnc.GetBytes(s)
                                                   vMs.Write(b, 0, b.Length)
                                               End Sub
            vScrivi("%PDF-1.4" & vbLf)
            Dim vOffset As New List(Of Long)
            For i As Integer = 0 To vOggetti.Count - 1
                ' The byte offset of each object is recorded before it is written, because the
                ' xref table must point at the first byte of each "n 0 obj".
                vOffset.Add(vMs.Position)
                vScrivi((i + 1) & " 0 obj" & vbLf & vOggetti(i) & vbLf & "endobj" & vbLf)
            Next
            Dim vXref As Long = vMs.Position
            ' Each xref entry is exactly 20 bytes: 10 digits, space, 5 digits, space, a flag, then
            ' space and line feed as the two-byte end of line. Entry 0 is the required free entry.
            vScrivi("xref" & vbLf & "0 " & (vOggetti.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each vO As Long In vOffset
                vScrivi(vO.ToString.PadLeft(10, "0"c) & " 00000 n " & vbLf)
            Next
            ' Size counts the free entry 0, so it is one more than the number of objects.
            ' startxref gives the byte offset of the xref keyword.
            vScrivi("trailer" & vbLf & "<< /Size " & (vOggetti.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & vXref & vbLf & "%%EOF" & vbLf)
            ' The file is written only once the whole document has been built in memory, so an
            ' exception while building leaves no partial file.
            IO.File.WriteAllBytes(pPercorso, vMs.ToArray)
        End Using
    End Sub

    Private Function PDF_Escape(pTesto As String) As String
        ' Backslashes are escaped first so that the escapes added for parentheses are not doubled.
        ' Line breaks become spaces so each literal string stays on its own line, and a tab
        ' becomes two spaces. Nothing is treated as empty text.
        Return If(pTesto, "").Replace("\", "\\").Replace("(", "\(").Replace(")", "\)").Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, "  ")
    End Function
#End Region

#Region "Altri aiuti di flussi e fatture"
    ''' <summary>
    ''' Sceglie un pagamento del condominio tra le date indicate (solo non confermati con pSoloNonConfermati, solo
    ''' dell'importo pImporto in valore assoluto con pStessoImporto) sui conti pContiCorrenti, o Nothing.
    ''' </summary>
    Public Function SelezionaPagamento(pContiCorrenti As CPerCollection, pCondominio As CCondominio, pDataInizio As Date, pDataFine As Date,
                                       Optional pSoloNonConfermati As Boolean = True, Optional pStessoImporto As Boolean = True, Optional pImporto As Decimal = 0) As CRegistrazioneContabile_Pagamento
        Dim vColl As New CPerCollection(GetType(CRegistrazioneContabile_Pagamento))
        If AssignedAndSet(pCondominio) Then
            ' The condominium filter is a subquery on the Esercizi of that condominium. Without
            ' pCondominio, payments from every condominium are read.
            vColl.ListaCondizioni.AggiungiFiltro("", "Id_Esercizio", " In ", "(Select Id from Esercizi where Id_Condominio = " & pCondominio.Id & ")", "", True, " AND ", "", "", Nothing, Nothing)
        End If
        ' Both date bounds are inclusive, and a bound left at Date.MinValue is not applied.
        If pDataInizio <> Date.MinValue Then vColl.ListaCondizioni.AggiungiFiltro("", "Data", " >= ", MainDB.SqlDate(pDataInizio), "", True, " AND ", "", "", Nothing, Nothing)
        If pDataFine <> Date.MinValue Then vColl.ListaCondizioni.AggiungiFiltro("", "Data", " <= ", MainDB.SqlDate(pDataFine), "", True, " AND ", "", "", Nothing, Nothing)
        If pSoloNonConfermati Then vColl.ListaCondizioni.AggiungiFiltro("", "Confermato", " = ", "'N'", "", True, " AND ", "", "", Nothing, Nothing)
        ' The comparison uses the absolute value of Importo, so −50 and 50 both match pImporto 50
        ' or −50. A pImporto of 0 turns the amount filter off.
        If pStessoImporto AndAlso pImporto <> 0 Then vColl.ListaCondizioni.AggiungiFiltro("", MainDB.SqlABS("Importo"), " = ", MainDB.SqlDouble(Math.Abs(pImporto)), "", True, " AND ", "", "", Nothing, Nothing)
        vColl.Carica(True, TipoCaricamentoFigli.Delegato)
        If COLL_IsNotEmpty(pContiCorrenti) Then
            ' After loading, only payments whose esercizio account leads to a current account
            ' listed, by id, in pContiCorrenti are kept, and payments whose chain cannot be
            ' resolved are dropped. The loop runs backwards so RemoveAt does not skip the next
            ' element.
            For i As Integer = vColl.Count - 1 To 0 Step -1
                Dim vPag As CRegistrazioneContabile_Pagamento = CType(vColl.Element(i), CRegistrazioneContabile_Pagamento)
                Dim vConto As CContoCorrente = Nothing
                If AssignedAndSet(vPag.LinkContoEsercizio) AndAlso AssignedAndSet(vPag.LinkContoEsercizio.LinkContoCondominio) Then vConto = vPag.LinkContoEsercizio.LinkContoCondominio.LinkConto
                If Not AssignedAndSet(vConto) OrElse pContiCorrenti.TrovaIlPrimoDalValoreDelCampo("id", vConto.Id) Is Nothing Then vColl.RemoveAt(i)
            Next
        End If
        If vColl.Count = 0 Then
            MSMsgBox("Nessun pagamento trovato nel periodo indicato", Nothing, MsgBoxStyle.Exclamation)
            Return Nothing
        End If
        ' The user picks a single payment from what remains; the result is the element returned by
        ' SceglineUno.
        vColl.StatoDiRicerca = True
        vColl.MultiSelezione = False
        Return CType(vColl.SceglineUno(), CRegistrazioneContabile_Pagamento)
    End Function

    ''' <summary>Il catalogo (SDI_StatoXML) dello stato di una fattura elettronica, dal suo codice.</summary>
    Public Function CATALOGO_GetStatoSDI(pStato As Integer) As CCatalogo
        ' Matches on the Valore field as text, so the integer code is converted with CStr before
        ' the lookup.
        Return CType(MainDB.TrovaCollezioneGlobale("SDI_StatoXML").TrovaIlPrimoDalValoreDelCampo("Valore", CStr(pStato), False, "", False, ""), CCatalogo)
    End Function

    ''' <summary>Il foglio di stile delle fatture ordinarie: nella cartella condivisa, o nei dati locali del programma.</summary>
    Public Function XLS_GetPercorsoFileFatturaOrdinaria() As String
        Dim vCartella As String = CartellaCondivisa_GetPercorso()
        ' An empty shared-folder path switches to LocalApplicationData\TalleRio, which is created
        ' if missing. The file itself is not checked, and XML_To_PDF falls back to the tree dump
        ' when it does not exist.
        If vCartella = "" Then
            vCartella = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TalleRio")
            If Not IO.Directory.Exists(vCartella) Then IO.Directory.CreateDirectory(vCartella)
        End If
        Return IO.Path.Combine(vCartella, "FatturaOrdinaria.xsl")
    End Function

    ''' <summary>
    ''' Il PDF di cortesia nel formato di riepilogo: fornitore, condominio, documento, righe, riepilogo degli importi
    ''' e pagamenti della fattura. True se il PDF è stato scritto; gli errori vanno in pLog.
    ''' </summary>
    Public Function EFATT_CreaPDFCortesia_CR(pFattura As CFattureTelematiche_FatturazioneElettronica_Fattura, pPercorsoPDF As String,
                                             ByRef pLog As List(Of CMessaggio), pGruppoLog As String) As Boolean
        Try
            Dim vRighe As New List(Of String)
            ' The supplier line appears only when a supplier is linked. The document type falls
            ' back to "Documento" and is reused in the page title.
            If AssignedAndSet(pFattura.LinkFornitore) Then vRighe.Add("Fornitore: " & pFattura.LinkFornitore.RagioneSociale & " (" & pFattura.LinkFornitore.Identificatore & ")")
            vRighe.Add("Committente: " & pFattura.NomeCondominio & " - C.F. " & pFattura.CodiceFiscaleCondominio)
            Dim vTipo As String = If(AssignedAndSet(pFattura.LinkTipoDocumento), pFattura.LinkTipoDocumento.Descrizione, "Documento")
            vRighe.Add(vTipo & " n. " & pFattura.NumeroDocumento & " del " & FormattaData(pFattura.DataDocumento, eTipoFormatoData.eTFD_Italiano))
            vRighe.Add("")
            For Each vDett As CFattureTelematiche_Dettaglio In pFattura.Dettagli
                ' Each detail line has its amount formatted by Txt_Fill to 16 characters, followed
                ' by the description.
                vRighe.Add(Txt_Fill(FormattaValuta(vDett.Importo, True), " ", 16, True) & "  " & vDett.Descrizione)
            Next
            vRighe.Add("")
            vRighe.Add("Imponibile:       " & FormattaValuta(pFattura.ImportoImponibile, True))
            vRighe.Add("Non imponibile:   " & FormattaValuta(pFattura.ImportoNonImponibile, True))
            vRighe.Add("IVA:              " & FormattaValuta(pFattura.ImportoIva, True))
            ' The withholding line is printed only when its amount is not zero, and the payments
            ' section only when there is at least one payment.
            If pFattura.ImportoRitenutaAcconto <> 0 Then vRighe.Add("Ritenuta d'acconto: " & FormattaValuta(pFattura.ImportoRitenutaAcconto, True))
            vRighe.Add("Totale:           " & FormattaValuta(pFattura.ImportoTotale, True))
            vRighe.Add("Netto a pagare:   " & FormattaValuta(pFattura.ImportoNetto, True))
            If pFattura.Pagamenti.Count > 0 Then
                vRighe.Add("")
                vRighe.Add("Pagamenti:")
                For Each vPag As CFattureTelematiche_Pagamento In pFattura.Pagamenti
                    vRighe.Add("  " & vPag.CreaDescrizioneBreve)
                Next
            End If
            PDF_ScriviTesto(pPercorsoPDF, vRighe, "Copia di cortesia - " & vTipo & " " & pFattura.NumeroDocumento)
            Return True
        Catch ex As Exception
            If pLog IsNot Nothing Then pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "PDF di cortesia non creato: " & ex.Message, pGruppoLog))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Prepara, per ogni esercizio, la comunicazione ai fornitori della creazione dei bonifici delle disposizioni e
    ''' apre i flussi di postalizzazione creati.
    ''' </summary>
    Public Sub BONIFICI_CreaComunicazione(pDisposizioni As CPerCollection)
        ' One communication is kept per esercizio Id. Disposizioni from different inputs that
        ' share an esercizio therefore add their beneficiaries to the same communication.
        Dim vComunicazioni As New Dictionary(Of Integer, CFlussoPagamento_Comunicazione)
        For Each vDisp As CDisposizionePagamento In pDisposizioni
            For Each vD10 As CDisposizione10 In vDisp.Disposizioni10
                Dim vEs As CEsercizio = vD10.GetEsercizio
                ' A disposizione 10 without an esercizio is skipped.
                If Not AssignedAndSet(vEs) Then Continue For
                Dim vCom As CFlussoPagamento_Comunicazione = Nothing
                If Not vComunicazioni.TryGetValue(vEs.Id, vCom) Then
                    vCom = New CFlussoPagamento_Comunicazione
                    vCom.LinkEsercizio = vEs
                    vCom.LinkCondominio = vEs.LinkCondominio
                    vComunicazioni.Add(vEs.Id, vCom)
                End If
                ' Adds one beneficiary for each supplier of each disposizione 10, so a supplier
                ' found in two of them is listed twice.
                For Each vFornitore As CAnagrafica In vD10.GetFornitori
                    Dim vBenef As CFlussoPagamento_Comunicazione_Beneficiario = CType(vCom.Beneficiari.AggiungiNuovo(), CFlussoPagamento_Comunicazione_Beneficiario)
                    vBenef.LinkAnagrafica = vFornitore
                    vBenef.LinkDisposizione10 = vD10
                Next
            Next
        Next
        ' The message appears only when no esercizio was found. An esercizio whose records have no
        ' suppliers still yields a communication, with no beneficiaries.
        If vComunicazioni.Count = 0 Then
            MSMsgBox("Nessun fornitore a cui comunicare i bonifici", Nothing, MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        ' Every communication is sent by email using the bank-transfer creation template.
        Dim vDati As New STRUCT_DatiComunicazione
        vDati.TipoInvioMD = eMD_TipoInvio.Email
        vDati.TipoCRModello = eCCRModelloTesto.PostalizzazioneCreazioneBonifico
        Dim vFlussi As New CPerCollection(GetType(CMultidialogo_Flusso))
        Dim vLog As New List(Of CMessaggio)
        For Each vCom As CFlussoPagamento_Comunicazione In vComunicazioni.Values
            ' Each communication adds its flows to vFlussi and its notes to vLog. The notes are
            ' shown afterwards under "Fornitori esclusi".
            vCom.CreaFlussoMultidialogo(vDati, vFlussi, vLog)
        Next
        If vLog.Count > 0 Then
            Dim vFrm As New frmMessaggio
            vFrm.Carica(eTipoFrmMessaggio.Info, vLog, "COMUNICAZIONE BONIFICI", "", "Fornitori esclusi", "Dettagli")
        End If
        ' Each flow created is opened for editing, one after another.
        For Each vFlusso As CMultidialogo_Flusso In vFlussi
            vFlusso.RichiamaModifica()
        Next
    End Sub
#End Region

End Module
