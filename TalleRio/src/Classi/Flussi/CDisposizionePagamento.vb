Imports System.Xml

''' <summary>
''' Una distinta di bonifici CBI di un flusso di pagamenti per una banca (ricevente): record di testa PC, le
''' disposizioni (CDisposizione10 con i loro record 16-70) e record di coda EF; oppure lo stesso contenuto come
''' richiesta di pagamento SEPA (CBIPaymentRequest). Testa PC: 2-3 "PC", 4-8 mittente (SIA), 9-13 ricevente
''' (ABI), 14-19 data creazione (GGMMAA), 20-39 nome supporto, 40-45 campo a disposizione, 46-113 filler, 114
''' divisa (E), 115-120 filler. Coda EF: come la testa fino alla 45, 46-52 numero disposizioni, 53-67 totale
''' importi negativi, 68-82 totale importi positivi (in centesimi), 83-89 numero record, 90-113 filler, 114
''' divisa, 115-120 filler.
''' </summary>
Public Class CDisposizionePagamento
    Inherits CPerElement

    ''' <summary>
    ''' Backing field for the "Disposizioni 10" details. Read it only through Disposizioni10, which
    ''' has ElencoDettagli.CaricaDalNome fill it on each access.
    ''' </summary>
    Private fCollDisposizioni10 As CPerDetails

    ''' <summary>
    ''' The field lengths match the CBI layout. Mittente has 5 characters, for positions 4-8 of PC
    ''' and EF. Nome_Supporto has 20 characters, for positions 20-39. Data_Creazione defaults to the
    ''' moment the object is built.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Disposizioni di pagamento"
        NomeSingolo = "Disposizione di pagamento"
        NomeTabella = "DisposizioniPagamento"
        NomeSequence = "Seq" & NomeTabella

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Flusso", PerFieldType.ftInteger, GetType(CFlussoPagamento), "Flusso", 0, True)
        ElencoCampi.CreaEAggiungiCampo("Mittente", PerFieldType.ftString, 5, False, True, "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Banca", PerFieldType.ftInteger, GetType(CBanca), "Banca", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Conto_Condominiale", PerFieldType.ftInteger, GetType(CContoCorrente), "Conto corrente", 0, True)
        ElencoCampi.CreaEAggiungiCampo("Nome_Supporto", PerFieldType.ftString, 20, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Data_Creazione", PerFieldType.ftDateTime, 0, False, True, Now)
    End Sub

    ''' <summary>
    ''' Registers the child CDisposizione10 rows, joined on their Id_Testa to this Id. The name
    ''' "Disposizioni 10" must match the one used in Disposizioni10, or that property finds nothing.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim vColl As CPerCollDetails = CType(vSender, CPerCollDetails)
        Dim vJoin As New CPerListaJoins
        vJoin.Add(New CPerJoin("Id_Testa", getCampo("Id")))
        vColl.AggiungiDettagli(1, 0, GetType(CDisposizione10), vJoin, "Disposizioni 10")
    End Sub

    Public Property LinkFlusso As CFlussoPagamento
        Get
            Return getCampo("Id_Flusso").LinkedElement
        End Get
        Set(value As CFlussoPagamento)
            getCampo("Id_Flusso").LinkedElement = value
        End Set
    End Property

    ''' <summary>Il codice SIA dell'azienda che invia il flusso.</summary>
    Public Property Mittente As String
        Get
            Return getCampo("Mittente").AsString
        End Get
        Set(value As String)
            getCampo("Mittente").AsString = value
        End Set
    End Property

    ''' <summary>La banca ricevente (il suo ABI va nella testa).</summary>
    Public Property LinkBanca As CBanca
        Get
            Return getCampo("Id_Banca").LinkedElement
        End Get
        Set(value As CBanca)
            getCampo("Id_Banca").LinkedElement = value
        End Set
    End Property

    Public Property LinkContoCondominiale As CContoCorrente
        Get
            Return getCampo("Id_Conto_Condominiale").LinkedElement
        End Get
        Set(value As CContoCorrente)
            getCampo("Id_Conto_Condominiale").LinkedElement = value
        End Set
    End Property

    Public Property NomeSupporto As String
        Get
            Return getCampo("Nome_Supporto").AsString
        End Get
        Set(value As String)
            getCampo("Nome_Supporto").AsString = value
        End Set
    End Property

    Public Property DataCreazione As Date
        Get
            Return getCampo("Data_Creazione").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Creazione").AsDateTime = value
        End Set
    End Property

    Public ReadOnly Property Disposizioni10 As CPerDetails
        Get
            ElencoDettagli.CaricaDalNome(fCollDisposizioni10, "Disposizioni 10")
            Return fCollDisposizioni10
        End Get
    End Property

    ''' <summary>Il nome del supporto: unico per distinta (data e ora di creazione e id).</summary>
    Public Function GetNomeSupporto() As String
        ' The name is generated only once and then stored in the field. The PC and EF records,
        ' MsgId and PmtInfId therefore all carry the same value. Example: created 05/03/24 at
        ' 14:30:15 with Id 42 gives "050324143015" + "00000042" = 20 characters. An Id of more
        ' than 8 digits is not shortened by PadLeft, so Substring drops its last digits.
        If NomeSupporto = "" Then
            Dim vData As Date = If(DataCreazione = Date.MinValue, Now, DataCreazione)
            NomeSupporto = (vData.ToString("ddMMyyHHmmss") & Me.Id.ToString.PadLeft(8, "0"c)).Substring(0, 20)
        End If
        Return NomeSupporto
    End Function

    ''' <summary>
    ''' Without a linked bank, the receiver is written as five zeros.
    ''' </summary>
    Private Function GetABIRicevente() As String
        If AssignedAndSet(LinkBanca) Then Return Txt_Fill(LinkBanca.ABI, "0", 5, True, True)
        Return "00000"
    End Function

    ''' <summary>
    ''' Builds positions 1-45 shared by PC and EF: space (1), type (2-3), mittente (4-8), ABI
    ''' (9-13), ddMMyy (14-19), support name (20-39) and 6 blanks (40-45), so 1+2+5+5+6+20+6 = 45.
    ''' PadRight then Substring forces mittente to exactly 5 characters: "123" becomes "123  " and
    ''' "1234567" becomes "12345". The call to GetNomeSupporto may store a new NomeSupporto as a
    ''' side effect.
    ''' </summary>
    Private Function GetIntestazione(pTipo As String) As String
        Dim vData As Date = If(DataCreazione = Date.MinValue, Now, DataCreazione)
        Return " " & pTipo & Mittente.PadRight(5).Substring(0, 5) & GetABIRicevente() & vData.ToString("ddMMyy") &
               GetNomeSupporto().PadRight(20).Substring(0, 20) & Space(6)
    End Function

    ''' <summary>Il testo CBI della distinta: PC, le disposizioni valide con i loro record, EF; righe con CRLF.</summary>
    Public Function CreaTesto() As String
        Dim vSb As New Text.StringBuilder
        ' Starts at 1 because the PC record is counted.
        Dim vNumeroRecord As Integer = 1
        Dim vNumeroDisposizioni As Integer = 0
        Dim vTotNegativi As Decimal = 0
        Dim vTotPositivi As Decimal = 0
        Dim vProgressivo As Integer = 0

        ' 45 header characters, then 68 blanks (46-113), "E" (114) and 6 blanks (115-120), for a
        ' 120-character record.
        vSb.Append(GetIntestazione("PC") & Space(68) & "E" & Space(6) & vbCrLf)
        ' Only valid dispositions are written. They are renumbered 1..n in output order, and the
        ' same number is pushed into every child record. This happens before the disposition's
        ' text is built, so that text sees the new number.
        For Each vD10 As CDisposizione10 In Disposizioni10.Validi(True)
            vProgressivo += 1
            vD10.NumeroProgressivo = vProgressivo
            For Each vDett As CPerDetails In vD10.ElencoDettagli
                For Each vRec As CDisposizioneBase In vDett
                    vRec.NumeroProgressivo = vProgressivo
                Next
            Next
            vSb.Append(vD10.CreaTesto())
            ' Adds the records that this disposition writes, as reported by its ContaRecord.
            vNumeroRecord += vD10.ContaRecord
            vNumeroDisposizioni += 1
            ' Only a sign of "-" counts as negative; any other sign, including empty, counts as
            ' positive.
            If vD10.Segno = "-" Then
                vTotNegativi += CDec(vD10.Importo)
            Else
                vTotPositivi += CDec(vD10.Importo)
            End If
        Next
        ' Adds the EF record. Example: two dispositions of 7 records each give 1 + 14 + 1 = 16.
        vNumeroRecord += 1
        ' EF layout is 45 + 7 dispositions + 15 negatives + 15 positives + 7 records + 24 blanks +
        ' "E" + 6 blanks = 120. Amounts are in cents: 1234.56 becomes "000000000123456". CLng
        ' rounds half to even if more than two decimals are present.
        vSb.Append(GetIntestazione("EF") & vNumeroDisposizioni.ToString.PadLeft(7, "0"c) &
                   CLng(vTotNegativi * 100).ToString.PadLeft(15, "0"c) & CLng(vTotPositivi * 100).ToString.PadLeft(15, "0"c) &
                   vNumeroRecord.ToString.PadLeft(7, "0"c) & Space(24) & "E" & Space(6) & vbCrLf)
        Return vSb.ToString
    End Function

    ''' <summary>
    ''' Aggiunge al documento (CBIPaymentRequest) la distinta come PmtInf con un CdtTrfTxInf per disposizione.
    ''' Se il documento è vuoto crea la radice e l'intestazione (GrpHdr).
    ''' </summary>
    Public Function CreaTestoXML(vDoc As XmlDocument) As Boolean
        ' GlobParametriComuniProgramma.SEPA_Marzo24 chooses between the two namespace versions.
        ' Every element is created in that namespace.
        Dim vNs As String = If(GlobParametriComuniProgramma.SEPA_Marzo24, "urn:CBI:xsd:CBIPaymentRequest.00.04.01", "urn:CBI:xsd:CBIPaymentRequest.00.04.00")
        ' The same XmlDocument can receive several distinte. Only the call that finds it empty
        ' creates the root and GrpHdr.
        Dim vRadice As XmlElement = vDoc.DocumentElement
        Dim vDisposizioni As CPerCollection = Disposizioni10.Validi(True)
        ' The total and count are taken from this distinta's valid dispositions only. They reach
        ' GrpHdr only when this call creates it; later calls on the same document leave NbOfTxs
        ' and CtrlSum as they are.
        Dim vTotale As Decimal = 0
        For Each vD10 As CDisposizione10 In vDisposizioni
            vTotale += CDec(vD10.Importo)
        Next
        If vRadice Is Nothing Then
            vDoc.AppendChild(vDoc.CreateXmlDeclaration("1.0", "UTF-8", Nothing))
            vRadice = vDoc.CreateElement("CBIPaymentRequest", vNs)
            vDoc.AppendChild(vRadice)
            Dim vHdr As XmlElement = Aggiungi(vDoc, vRadice, "GrpHdr", "", vNs)
            Aggiungi(vDoc, vHdr, "MsgId", GetNomeSupporto(), vNs)
            Aggiungi(vDoc, vHdr, "CreDtTm", Now.ToString("yyyy-MM-ddTHH:mm:ss"), vNs)
            Aggiungi(vDoc, vHdr, "NbOfTxs", vDisposizioni.Count.ToString, vNs)
            ' Invariant culture makes the separator always ".": 1234.5 becomes "1234.50".
            Aggiungi(vDoc, vHdr, "CtrlSum", vTotale.ToString("0.00", Globalization.CultureInfo.InvariantCulture), vNs)
            Dim vIniz As XmlElement = Aggiungi(vDoc, vHdr, "InitgPty", "", vNs)
            If AssignedAndSet(LinkContoCondominiale) Then Aggiungi(vDoc, vIniz, "Nm", Sepa_NormalizzaTesto(LinkContoCondominiale.IntestatoA, 70), vNs)
            ' Aggiungi returns the element it created, so nested calls build the chain
            ' InitgPty/Id/OrgId/Othr and return Othr.
            Dim vOrg As XmlElement = Aggiungi(vDoc, Aggiungi(vDoc, Aggiungi(vDoc, vIniz, "Id", "", vNs), "OrgId", "", vNs), "Othr", "", vNs)
            ' Uses the linked account's CUC code if there is an account, otherwise the SIA in
            ' Mittente.
            Aggiungi(vDoc, vOrg, "Id", If(AssignedAndSet(LinkContoCondominiale), LinkContoCondominiale.CodiceCUC, Mittente), vNs)
            Aggiungi(vDoc, vOrg, "Issr", "CBI", vNs)
        End If

        Dim vPmt As XmlElement = Aggiungi(vDoc, vRadice, "PmtInf", "", vNs)
        Aggiungi(vDoc, vPmt, "PmtInfId", GetNomeSupporto(), vNs)
        Aggiungi(vDoc, vPmt, "PmtMtd", "TRF", vNs)
        Aggiungi(vDoc, Aggiungi(vDoc, Aggiungi(vDoc, vPmt, "PmtTpInf", "", vNs), "SvcLvl", "", vNs), "Cd", "SEPA", vNs)
        Dim vDataEsecuzione As Date = Today
        ' The requested execution date comes from the first valid disposition. It is today when
        ' there is none, and other dispositions' dates are not compared.
        If vDisposizioni.Count > 0 Then vDataEsecuzione = CType(vDisposizioni.Element(0), CDisposizione10).DataEsecuzione
        Aggiungi(vDoc, vPmt, "ReqdExctnDt", vDataEsecuzione.ToString("yyyy-MM-dd"), vNs)
        Dim vDbtr As XmlElement = Aggiungi(vDoc, vPmt, "Dbtr", "", vNs)
        If AssignedAndSet(LinkContoCondominiale) Then Aggiungi(vDoc, vDbtr, "Nm", Sepa_NormalizzaTesto(LinkContoCondominiale.IntestatoA, 70), vNs)
        Dim vAcct As XmlElement = Aggiungi(vDoc, Aggiungi(vDoc, vPmt, "DbtrAcct", "", vNs), "Id", "", vNs)
        If AssignedAndSet(LinkContoCondominiale) Then Aggiungi(vDoc, vAcct, "IBAN", LinkContoCondominiale.GetIBANPulito, vNs)
        Dim vAgt As XmlElement = Aggiungi(vDoc, Aggiungi(vDoc, Aggiungi(vDoc, vPmt, "DbtrAgt", "", vNs), "FinInstnId", "", vNs), "ClrSysMmbId", "", vNs)
        ' The debtor agent is identified by the receiving bank's ABI, or "00000" with no bank.
        Aggiungi(vDoc, vAgt, "MmbId", GetABIRicevente(), vNs)
        Aggiungi(vDoc, vPmt, "ChrgBr", "SLEV", vNs)

        ' Numbers 1..n are passed with the PmtInf element, so each CdtTrfTxInf is appended under
        ' this PmtInf.
        Dim vNum As Integer = 0
        For Each vD10 As CDisposizione10 In vDisposizioni
            vNum += 1
            vD10.CreaTestoXML(vDoc, vNum, vPmt)
        Next
        ' Returns True on every path that completes; exceptions propagate to the caller.
        Return True
    End Function

    Private Function Aggiungi(vDoc As XmlDocument, pPadre As XmlElement, pNome As String, pValore As String, pNs As String) As XmlElement
        Dim vEl As XmlElement = vDoc.CreateElement(pNome, pNs)
        ' With an empty value the element gets no text, which is how the container elements are
        ' made.
        If pValore <> "" Then vEl.InnerText = pValore
        pPadre.AppendChild(vEl)
        Return vEl
    End Function

    ''' <summary>
    ''' Il testo ridotto ai caratteri ammessi nei bonifici SEPA (lettere, cifre, spazio e / - ? : ( ) . , ' +),
    ''' senza accenti, lungo al più pLunghezza.
    ''' </summary>
    Public Function Sepa_NormalizzaTesto(pTesto As String, pLunghezza As Integer) As String
        ' A null input becomes "". Accents are replaced before filtering, and every character
        ' outside the allowed set becomes a space rather than being dropped. Char.IsDigit also
        ' accepts non-ASCII Unicode digits.
        Dim vTesto As String = Txt_SostituisciAccenti(If(pTesto, ""))
        Dim vSb As New Text.StringBuilder
        For Each c As Char In vTesto
            If (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "A"c AndAlso c <= "Z"c) OrElse Char.IsDigit(c) OrElse "/-?:().,'+ ".IndexOf(c) >= 0 Then
                vSb.Append(c)
            Else
                vSb.Append(" "c)
            End If
        Next
        ' Trim removes only outer spaces. "Via Roma 10 & C." becomes "Via Roma 10   C." with three
        ' inner spaces kept.
        Dim vRis As String = vSb.ToString.Trim
        ' A length of zero or less means no cut. The cut comes after Trim, so the result can end
        ' in a space: "ABCD EF" cut to 5 gives "ABCD ".
        If pLunghezza > 0 AndAlso vRis.Length > pLunghezza Then vRis = vRis.Substring(0, pLunghezza)
        Return vRis
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim vRis As String = ""
        If AssignedAndSet(LinkBanca) Then vRis = LinkBanca.Nome
        If AssignedAndSet(LinkContoCondominiale) Then vRis = Txt_ConcatenaStringa(vRis, "C/C n. " & LinkContoCondominiale.Numero, " - ")
        ' Counts every loaded disposition, not only the valid ones written by CreaTesto.
        Return Txt_ConcatenaStringa(vRis, Txt_SingolarePlurale(Disposizioni10.Count, "disposizione", "disposizioni"), " - ")
    End Function

End Class
