''' <summary>
''' Una fattura elettronica (FatturaPA) letta da un file XML/P7M: oltre ai dati della fattura telematica tiene il
''' nodo FatturaElettronicaBody letto, il percorso del file, gli IBAN e l'importo pagato scritti nell'XML, e crea
''' righe e allegati dai nodi del documento.
''' </summary>
Public Class CFattureTelematiche_FatturazioneElettronica_Fattura
    Inherits CFattureTelematiche_Fattura

    Private mXML As Xml.XmlNode
    Private mPercorsoXML As String = ""
    Private mIBAN_In_XML As New List(Of String)
    Private mImportoPagatoDaXML As Decimal

    Public Sub New()
        MyBase.New()
        Partner = eFattureTelematiche_Partner.Fatturazione_Elettronica
    End Sub

    ''' <summary>Il nodo FatturaElettronicaBody della fattura.</summary>
    Public Property XML As Xml.XmlNode
        Get
            Return mXML
        End Get
        Set(value As Xml.XmlNode)
            mXML = value
        End Set
    End Property

    ''' <summary>Il file XML da cui è stata letta la fattura.</summary>
    Public Property PercorsoXML As String
        Get
            Return mPercorsoXML
        End Get
        Set(value As String)
            mPercorsoXML = value
        End Set
    End Property

    ''' <summary>Gli IBAN indicati nei dettagli di pagamento dell'XML.</summary>
    Public ReadOnly Property IBAN_In_XML As List(Of String)
        Get
            Return mIBAN_In_XML
        End Get
    End Property

    ''' <summary>La somma degli importi dei dettagli di pagamento dell'XML.</summary>
    Public Property ImportoPagatoDaXML As Decimal
        Get
            Return mImportoPagatoDaXML
        End Get
        Set(value As Decimal)
            mImportoPagatoDaXML = value
        End Set
    End Property

    Private Function LeggiData(pNodo As Xml.XmlNode, pNome As String) As Date
        Dim vTesto As String = XML_InnerText(pNodo, pNome)
        Dim vData As Date
        If vTesto <> "" AndAlso Date.TryParseExact(vTesto.Substring(0, Math.Min(10, vTesto.Length)), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, vData) Then Return vData
        Return Date.MinValue
    End Function

    Private Function GetNaturaEsenzione(pCodice As String) As CCatalogo
        If pCodice = "" Then Return Nothing
        Return CType(MainDB.TrovaCollezioneGlobale("NaturaEsenzioneIVA").TrovaIlPrimoDalValoreDelCampo("Valore", pCodice, False, "", False, ""), CCatalogo)
    End Function

    ''' <summary>
    ''' Una riga da un nodo DettaglioLinee: descrizione, prezzo totale (per il moltiplicatore del documento), aliquota
    ''' (in frazione, 22 diventa 0,22), natura dell'esenzione, periodo e ritenuta (Ritenuta = SI).
    ''' </summary>
    Public Function CreaDettaglioOrdinario(pNodo As Xml.XmlNode) As CFattureTelematiche_Dettaglio
        Dim vDett As New CFattureTelematiche_Dettaglio
        vDett.Descrizione = XML_InnerText(pNodo, "Descrizione")
        vDett.Importo = CSV_LeggiCampoNumericoConPuntoDecimale(XML_InnerText(pNodo, "PrezzoTotale")) * Moltiplicatore
        vDett.AliquotaIVA = CSV_LeggiCampoNumericoConPuntoDecimale(XML_InnerText(pNodo, "AliquotaIVA")) / 100
        vDett.LinkNaturaEsenzioneIVA = GetNaturaEsenzione(XML_InnerText(pNodo, "Natura"))
        vDett.PeriodoInizio = LeggiData(pNodo, "DataInizioPeriodo")
        vDett.PeriodoFine = LeggiData(pNodo, "DataFinePeriodo")
        vDett.SoggettoRitenuta = (XML_InnerText(pNodo, "Ritenuta").ToUpper = "SI")
        Return vDett
    End Function

    ''' <summary>
    ''' Una riga da un nodo DatiBeniServizi di una fattura semplificata: descrizione, importo (IVA compresa) meno
    ''' l'imposta, aliquota o natura da DatiIVA.
    ''' </summary>
    Public Function CreaDettaglioSemplificato(pNodo As Xml.XmlNode) As CFattureTelematiche_Dettaglio
        Dim vDett As New CFattureTelematiche_Dettaglio
        Dim vImporto As Decimal = CSV_LeggiCampoNumericoConPuntoDecimale(XML_InnerText(pNodo, "Importo"))
        Dim vDatiIVA As Xml.XmlNode = pNodo.SelectSingleNode("DatiIVA")
        Dim vImposta As Decimal = 0
        Dim vAliquota As Decimal = 0
        If vDatiIVA IsNot Nothing Then
            vImposta = CSV_LeggiCampoNumericoConPuntoDecimale(XML_InnerText(vDatiIVA, "Imposta"))
            vAliquota = CSV_LeggiCampoNumericoConPuntoDecimale(XML_InnerText(vDatiIVA, "Aliquota"))
            If vImposta = 0 AndAlso vAliquota <> 0 Then vImposta = Math.Round(vImporto - vImporto / (1 + vAliquota / 100), 2)
        End If
        vDett.Descrizione = XML_InnerText(pNodo, "Descrizione")
        vDett.Importo = (vImporto - vImposta) * Moltiplicatore
        vDett.AliquotaIVA = vAliquota / 100
        vDett.LinkNaturaEsenzioneIVA = GetNaturaEsenzione(XML_InnerText(pNodo, "Natura"))
        vDett.SoggettoRitenuta = False
        Return vDett
    End Function

    ''' <summary>
    ''' L'importo non soggetto a ritenuta ma soggetto a IVA: la somma delle righe imponibili non soggette a ritenuta,
    ''' quando il documento ha una ritenuta d'acconto (altrimenti 0).
    ''' </summary>
    Public Sub AssegnaImportoNonSoggettoRA_MaSoggettoIVA()
        Dim vTot As Decimal = 0
        If ImportoRitenutaAcconto <> 0 Then
            For Each vDett As CFattureTelematiche_Dettaglio In Dettagli
                If Not vDett.SoggettoRitenuta AndAlso FISCALI_IsNaturaEsenzione_Imponibile(vDett.LinkNaturaEsenzioneIVA) Then vTot += vDett.Importo
            Next
        End If
        ImportoNonSoggettoRA_MaSoggettoIVA = vTot
    End Sub

    ''' <summary>
    ''' Il percorso del file di un allegato nella cartella pCartella: "&lt;nome base&gt;_&lt;numero&gt;_&lt;nome file&gt;" (senza
    ''' il numero se 0), con i caratteri non validi nei nomi di file sostituiti da "_".
    ''' </summary>
    Public Function GetPercorsoAllegato(pCartella As String, pNumero As Integer, pNomeBase As String, pNomeFile As String) As String
        Dim vNome As String = pNomeBase
        If pNumero > 0 Then vNome = Txt_ConcatenaStringa(vNome, pNumero.ToString, "_")
        vNome = Txt_ConcatenaStringa(vNome, pNomeFile, "_")
        For Each c As Char In IO.Path.GetInvalidFileNameChars()
            vNome = vNome.Replace(c, "_"c)
        Next
        If Not IO.Directory.Exists(pCartella) Then IO.Directory.CreateDirectory(pCartella)
        Return IO.Path.Combine(pCartella, vNome)
    End Function

    ''' <summary>
    ''' Un allegato da un nodo Allegati dell'XML: il contenuto (base64, compresso se indicato ZIP) scritto nella
    ''' cartella pCartella con nome, descrizione e data del documento.
    ''' </summary>
    Public Overloads Function CreaAllegato(pCartella As String, pNumero As Integer, pNomeBase As String, pNodo As Xml.XmlNode) As CFattureTelematiche_Allegato
        Dim vNomeFile As String = XML_InnerText(pNodo, "NomeAttachment")
        If vNomeFile = "" Then vNomeFile = "Allegato" & pNumero
        Dim vFormato As String = XML_InnerText(pNodo, "FormatoAttachment")
        If vFormato <> "" AndAlso IO.Path.GetExtension(vNomeFile) = "" Then vNomeFile &= "." & vFormato.ToLower
        Dim vPercorso As String = GetPercorsoAllegato(pCartella, pNumero, pNomeBase, vNomeFile)
        Dim vDati() As Byte = Convert.FromBase64String(XML_InnerText(pNodo, "Attachment").Replace(vbCr, "").Replace(vbLf, "").Trim)
        IO.File.WriteAllBytes(vPercorso, vDati)
        Dim vDescrizione As String = XML_InnerText(pNodo, "DescrizioneAttachment")
        If vDescrizione = "" Then vDescrizione = vNomeFile
        Return CreaAllegato(vPercorso, DataDocumento, vDescrizione)
    End Function

    ''' <summary>Il documento XML dei dati di flusso allegato (Netbuilder o personal.xml), o Nothing.</summary>
    Private Function LeggiAllegatoDatiFlusso(pAllegato As CAllegato) As Xml.XmlDocument
        If pAllegato Is Nothing OrElse Not IO.File.Exists(pAllegato.Percorso) Then Return Nothing
        Try
            Dim vDoc As New Xml.XmlDocument
            vDoc.Load(pAllegato.Percorso)
            Return vDoc
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>La descrizione scritta nei dati di flusso del gestionale (primo elemento Descrizione), o "".</summary>
    Public Function GetDescrizioneDaFlussoMultidialogo() As String
        Dim vDoc As Xml.XmlDocument = LeggiAllegatoDatiFlusso(GetAllegatoDatiFlussiMD())
        If vDoc Is Nothing Then Return ""
        Dim vNodo As Xml.XmlNode = vDoc.SelectSingleNode("//*[local-name()='Descrizione']")
        If vNodo Is Nothing Then Return ""
        Return vNodo.InnerText.Trim
    End Function

    ''' <summary>Rifà le righe dai dati di flusso allegati: una riga per ogni elemento con Descrizione e Importo.</summary>
    Private Sub CreaDettagliDaAllegato(pAllegato As CAllegato)
        Dim vDoc As Xml.XmlDocument = LeggiAllegatoDatiFlusso(pAllegato)
        If vDoc Is Nothing Then Exit Sub
        Dim vRighe As Xml.XmlNodeList = vDoc.SelectNodes("//*[*[local-name()='Descrizione'] and *[local-name()='Importo']]")
        If vRighe.Count = 0 Then Exit Sub
        Dettagli.Clear()
        For Each vRiga As Xml.XmlNode In vRighe
            Dim vDett As CFattureTelematiche_Dettaglio = CType(Dettagli.AggiungiNuovo(), CFattureTelematiche_Dettaglio)
            vDett.Descrizione = vRiga.SelectSingleNode("*[local-name()='Descrizione']").InnerText.Trim
            vDett.Importo = CSV_LeggiCampoNumericoConPuntoDecimale(vRiga.SelectSingleNode("*[local-name()='Importo']").InnerText) * Moltiplicatore
            vDett.AliquotaIVA = PercentualeIVA
        Next
    End Sub

    Public Sub CreaDettagliDaFlussoMultidialogo()
        CreaDettagliDaAllegato(GetAllegatoDatiFlussiMD())
    End Sub

    Public Sub CreaDettagliDaFlussoDocumentiPostali()
        CreaDettagliDaAllegato(GetAllegatoDatiFlussiDP())
    End Sub

    ''' <summary>
    ''' Un pagamento da un nodo DettaglioPagamento: importo (per il moltiplicatore), scadenza (o, se manca, la data
    ''' del documento), IBAN, modalità e codice del pagamento. Nothing se l'importo è 0.
    ''' </summary>
    Public Overloads Function CreaPagamentoTelematico(pNodo As Xml.XmlNode) As CFattureTelematiche_Pagamento
        Dim vImporto As Decimal = CSV_LeggiCampoNumericoConPuntoDecimale(XML_InnerText(pNodo, "ImportoPagamento")) * Moltiplicatore
        Dim vData As Date = LeggiData(pNodo, "DataScadenzaPagamento")
        If vData = Date.MinValue Then vData = LeggiData(pNodo, "DataRiferimentoTerminiPagamento")
        If vData = Date.MinValue Then vData = DataDocumento
        Return CreaPagamentoTelematico(vImporto, vData, IBAN_GetPulito(XML_InnerText(pNodo, "IBAN")), XML_InnerText(pNodo, "ModalitaPagamento"), XML_InnerText(pNodo, "CodicePagamento"))
    End Function

    ''' <summary>Se il servizio della fattura è usabile (senza avvisi).</summary>
    Public Overloads Function ServizioAbilitato() As Boolean
        Return ServizioAbilitato(False, False)
    End Function

End Class
