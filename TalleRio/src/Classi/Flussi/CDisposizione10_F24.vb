''' <summary>
''' Record 10 di una delega F24 CBI (un modello F24 da pagare): 2-3 "10", 4-10 progressivo, 11-26 codice fiscale
''' del contribuente, 27-32 data di versamento (GGMMAA), 33-47 saldo della delega (in centesimi), 48-120 nome del
''' contribuente; seguono i suoi record 40/01 (tributi) e 50/01 (conto di addebito).
''' </summary>
Public Class CDisposizione10_F24
    Inherits CDisposizioneBase

    ''' <summary>
    ''' Holds the 40/01 tax-row collection; GetRecord40_1 passes it to CaricaDalNome on each call
    ''' and then returns it, so callers go through that method rather than read the field.
    ''' </summary>
    Private fColl401 As CPerDetails

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Disposizione 10 F24"
        NomeSingolo = "Disposizione 10 F24"
        NomeTabella = "DisposizioneDieciF24"
        NomeSequence = "Seq" & NomeTabella
        ' Points the parent link at the F24 payment header instead of the bonifico header that the
        ' base constructor sets up.
        ElencoCampi.getCampo("Id_Testa").ClasseElemento = GetType(CDisposizionePagamentoF24)
        TipoRecord = "10"

        ElencoCampi.CreaEAggiungiCampo("Codice_Fiscale", PerFieldType.ftString, 16, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Data_Versamento", PerFieldType.ftDateTime, 6, False, True, "null")
        ElencoCampi.CreaEAggiungiCampo("Saldo", PerFieldType.ftCurrency, 15, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("Nome_Contribuente", PerFieldType.ftString, 73, False, True, "")
        ' break_out ends the written record: the three fields below are stored with the element,
        ' but GetCampiRecord stops here, so they never reach CreaTesto or LeggiTesto.
        ElencoCampi.CreaEAggiungiCampo("break_out", PerFieldType.ftString, 1, False, False, "-")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_F24", PerFieldType.ftInteger, GetType(CF24), "F24", 0, True)
        ElencoCampi.CreaEAggiungiCampo("Data_Annullamento", PerFieldType.ftDateTime, 0, False, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Annullato", PerFieldType.ftInteger, GetType(CDisposizione10_F24), "", 0, True, False, 0)
    End Sub

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim vColl As CPerCollDetails = CType(vSender, CPerCollDetails)
        Dim vJoin As New CPerListaJoins
        ' Both detail collections join on Id_Testa = this record's Id; the names given here are
        ' the keys that GetRecord40_1 and TrovaDalNome look up later, so they must stay identical.
        vJoin.Add(New CPerJoin("Id_Testa", getCampo("Id")))
        vColl.AggiungiDettagli(0, 0, GetType(CDisposizione401_F24), vJoin, "Disposizione 40/1 F24")
        vJoin = New CPerListaJoins
        vJoin.Add(New CPerJoin("Id_Testa", getCampo("Id")))
        vColl.AggiungiDettagli(0, 1, GetType(CDisposizione501_F24), vJoin, "Disposizione 50/1 F24")
    End Sub

    Public Property LinkF24 As CF24
        Get
            Return getCampo("Id_F24").LinkedElement
        End Get
        Set(value As CF24)
            getCampo("Id_F24").LinkedElement = value
        End Set
    End Property

    Public Function GetRecord40_1() As CPerDetails
        ElencoDettagli.CaricaDalNome(fColl401, "Disposizione 40/1 F24")
        Return fColl401
    End Function

    ''' <summary>Il saldo: debiti meno crediti compensati delle righe tributo.</summary>
    Public Function GetSaldo() As Decimal
        Dim vTot As Decimal = 0
        ' Only valid rows count. Example: rows with debit 100.00 and credit 30.00, and debit 50.00
        ' with no credit, give 120.00.
        For Each vRiga As CDisposizione401_F24 In GetRecord40_1.Validi(True)
            vTot += vRiga.ImportoDebito - vRiga.ImportoCreditoCompensato
        Next
        Return vTot
    End Function

    ''' <summary>Riempie la delega da un modello F24: contribuente, data, righe tributo e conto di addebito.</summary>
    Public Function RecuperaDatiDaF24(pF24 As CF24) As Boolean
        LinkF24 = pF24
        getCampo("Codice_Fiscale").AsString = pF24.LinkCondominio.CodiceFiscale
        getCampo("Nome_Contribuente").AsString = pF24.LinkCondominio.Nome
        getCampo("Data_Versamento").AsDateTime = pF24.DataVersamento
        ' Existing tax rows are cleared first, so calling this again on the same delega rebuilds
        ' the rows instead of appending duplicates.
        GetRecord40_1.Clear()
        For Each vRiga As CF24_Erario_Dettaglio In pF24.Erario.Validi(True)
            Dim v401 As CDisposizione401_F24 = CType(GetRecord40_1.AggiungiNuovo(), CDisposizione401_F24)
            v401.RecuperaDatiDaErario(vRiga)
        Next
        getCampo("Saldo").AsCurrency = GetSaldo()
        Dim vColl As CPerDetails = ElencoDettagli.TrovaDalNome("Disposizione 50/1 F24")
        Dim v501 As CDisposizione501_F24
        ' Keeps one debit-account record: the first existing 50/01 is reused, otherwise a new one
        ' is added.
        If vColl.Count = 0 Then
            v501 = CType(vColl.AggiungiNuovo(), CDisposizione501_F24)
        Else
            v501 = CType(vColl.Element(0), CDisposizione501_F24)
        End If
        ' Both the bridge and its account must be set, otherwise a CMsFlussoException stops the
        ' fill; AssegnaIBAN also throws when the IBAN is not 27 characters.
        If Not AssignedAndSet(pF24.LinkPonteCC) OrElse Not AssignedAndSet(pF24.LinkPonteCC.LinkConto) Then
            Throw New CMsFlussoException("Conto di addebito mancante nel modello F24 " & pF24.CreaDescrizioneBreve & ".")
        End If
        v501.AssegnaIBAN(pF24.LinkPonteCC.LinkConto.GetIBANPulito)
        Return True
    End Function

    ''' <summary>Il record 10 seguito dalle righe tributo e dal conto di addebito, righe con CRLF.</summary>
    Public Overrides Function CreaTesto(Optional vEscludiUltimi As Integer = 0) As String
        Dim vSb As New Text.StringBuilder
        ' Saldo is refreshed before writing so the header matches the current rows even if they
        ' changed after RecuperaDatiDaF24; FormattaCampo writes its absolute value in cents, e.g.
        ' 120.00 as 000000000012000.
        getCampo("Saldo").AsCurrency = GetSaldo()
        vSb.Append(MyBase.CreaTesto(vEscludiUltimi) & vbCrLf)
        For Each vRiga As CDisposizione401_F24 In GetRecord40_1.Validi(True)
            ' Every 40/01 and 50/01 row is stamped with the header's progressivo, so the whole
            ' delega shares one number.
            vRiga.NumeroProgressivo = NumeroProgressivo
            vSb.Append(vRiga.CreaTesto() & vbCrLf)
        Next
        For Each v501 As CDisposizione501_F24 In ElencoDettagli.TrovaDalNome("Disposizione 50/1 F24")
            v501.NumeroProgressivo = NumeroProgressivo
            vSb.Append(v501.CreaTesto() & vbCrLf)
        Next
        Return vSb.ToString
    End Function

    ''' <summary>Quanti record scrive CreaTesto.</summary>
    Public Function ContaRecord() As Integer
        ' Counts the same rows CreaTesto writes: the header, the valid 40/01 rows and all 50/01
        ' records, so one tax row and one account give 3.
        Return 1 + GetRecord40_1.Validi(True).Count + ElencoDettagli.TrovaDalNome("Disposizione 50/1 F24").Count
    End Function

    ''' <summary>
    ''' Il record V (versamento) del file F24 telematico per l'Agenzia delle Entrate: 1900 caratteri con il CRLF.
    ''' "V", codice fiscale del contribuente (16), progressivo (8), data versamento (GGMMAAAA), saldo in centesimi
    ''' (15), conto di addebito (IBAN, 27), poi le righe tributo (codice 4, rateazione 4, anno 4, debito 15, credito
    ''' 15; al più 40), spazi fino a 1897 caratteri e "A". pErrore spiega un record non creato ("").
    ''' </summary>
    Public Function CreaTestoV(pTipo As eTipoF24Entratel, ByRef pProgressivo As Integer, ByRef pErrore As String) As String
        ' pErrore is reset first; a non-empty value together with an empty return means no record
        ' was built and pProgressivo was left unchanged.
        pErrore = ""
        If Not AssignedAndSet(LinkF24) Then
            pErrore = "Modello F24 non collegato"
            Return ""
        End If
        Dim vCF As String = getCampo("Codice_Fiscale").AsString.Trim
        ' After trimming, only 11 or 16 characters pass; any other length returns with an error.
        If vCF.Length <> 11 AndAlso vCF.Length <> 16 Then
            pErrore = "Codice fiscale del contribuente non valido (" & vCF & ")"
            Return ""
        End If
        Dim vSb As New Text.StringBuilder
        vSb.Append("V")
        vSb.Append(vCF.PadRight(16))
        vSb.Append(pProgressivo.ToString.PadLeft(8, "0"c))
        vSb.Append(LinkF24.DataVersamento.ToString("ddMMyyyy"))
        ' The saldo is written as an absolute value in cents over 15 digits, e.g. 120.00 as
        ' 000000000012000.
        vSb.Append(CLng(Math.Abs(GetSaldo()) * 100).ToString.PadLeft(15, "0"c))
        Dim vIBAN As String = ""
        ' If several 50/01 records exist the last one wins; with none, vIBAN stays empty and the
        ' field becomes 27 spaces.
        For Each v501 As CDisposizione501_F24 In ElencoDettagli.TrovaDalNome("Disposizione 50/1 F24")
            vIBAN = v501.CalcolaContoCompleto
        Next
        vSb.Append(vIBAN.PadRight(27))
        Dim vN As Integer = 0
        For Each vRiga As CDisposizione401_F24 In GetRecord40_1.Validi(True)
            vN += 1
            ' At most 40 tax rows fit; the 41st aborts the whole record with an error.
            If vN > 40 Then
                pErrore = "Troppe righe tributo nel modello F24"
                Return ""
            End If
            ' Each row takes 42 characters: three 4-character codes, cut or padded, and two
            ' 15-digit cent amounts; the 75-character head plus 40 rows makes 1755, within the
            ' 1897 padding.
            vSb.Append(vRiga.getCampo("Codice_Tributo").AsString.PadRight(4).Substring(0, 4))
            vSb.Append(vRiga.getCampo("Rateazione").AsString.PadRight(4).Substring(0, 4))
            vSb.Append(vRiga.getCampo("Anno_Riferimento").AsString.PadRight(4).Substring(0, 4))
            vSb.Append(CLng(vRiga.ImportoDebito * 100).ToString.PadLeft(15, "0"c))
            vSb.Append(CLng(vRiga.ImportoCreditoCompensato * 100).ToString.PadLeft(15, "0"c))
        Next
        ' Padding to 1897, then "A" and CRLF, brings the record to exactly 1900 characters.
        Dim vTesto As String = vSb.ToString.PadRight(1897) & "A" & vbCrLf
        ' The counter advances only when a record is actually returned.
        pProgressivo += 1
        Return Txt_SostituisciAccenti(vTesto).ToUpper
    End Function

End Class
