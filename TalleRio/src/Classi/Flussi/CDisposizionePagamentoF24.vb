''' <summary>
''' Una distinta di deleghe F24 CBI per una banca: record di testa F4, le deleghe (CDisposizione10_F24 con righe
''' tributo e conto di addebito) e record di coda EF. Testa: 2-3 "F4", 4-8 mittente (SIA), 9-13 ricevente (ABI),
''' 14-19 data creazione, 20-39 nome supporto, 40-120 filler. Coda: come la testa fino alla 39, 40-46 numero
''' deleghe, 47-61 totale versato (in centesimi), 62-68 numero record, 69-120 filler.
''' </summary>
Public Class CDisposizionePagamentoF24
    Inherits CPerElement

    ''' <summary>
    ''' Backing field for the "Disposizioni 10 F24" details, filled through Disposizioni10.
    ''' </summary>
    Private fCollDisposizioni10 As CPerDetails

    ''' <summary>
    ''' Id_Filiale links a CFiliale; its bank's ABI fills positions 9-13 of the header.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Disposizioni di pagamento F24"
        NomeSingolo = "Disposizione di pagamento F24"
        NomeTabella = "DisposizioniPagamentoF24"
        NomeSequence = "Seq" & NomeTabella

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Flusso", PerFieldType.ftInteger, GetType(CFlussoF24), "Flusso", 0, True)
        ElencoCampi.CreaEAggiungiCampo("Mittente", PerFieldType.ftString, 5, False, True, "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Filiale", PerFieldType.ftInteger, GetType(CFiliale), "Banca", 0, True)
        ElencoCampi.CreaEAggiungiCampo("Nome_Supporto", PerFieldType.ftString, 20, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Data_Creazione", PerFieldType.ftDateTime, 0, False, True, Now)
    End Sub

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim vColl As CPerCollDetails = CType(vSender, CPerCollDetails)
        Dim vJoin As New CPerListaJoins
        vJoin.Add(New CPerJoin("Id_Testa", getCampo("Id")))
        ' The name "Disposizioni 10 F24" must match the one used in Disposizioni10.
        vColl.AggiungiDettagli(0, 0, GetType(CDisposizione10_F24), vJoin, "Disposizioni 10 F24")
    End Sub

    Public Property LinkFiliale As CFiliale
        Get
            Return getCampo("Id_Filiale").LinkedElement
        End Get
        Set(value As CFiliale)
            getCampo("Id_Filiale").LinkedElement = value
        End Set
    End Property

    Public Property Mittente As String
        Get
            Return getCampo("Mittente").AsString
        End Get
        Set(value As String)
            getCampo("Mittente").AsString = value
        End Set
    End Property

    Public ReadOnly Property Disposizioni10 As CPerDetails
        Get
            ElencoDettagli.CaricaDalNome(fCollDisposizioni10, "Disposizioni 10 F24")
            Return fCollDisposizioni10
        End Get
    End Property

    ''' <summary>Aggiunge la delega del modello F24; la banca è quella del conto di addebito, il mittente il suo SIA.</summary>
    Public Function RecuperaDati(pF24 As CF24) As Boolean
        ' The new delega is added to the collection before RecuperaDatiDaF24 runs. When that call
        ' fails, the method returns False and the added item stays in the collection.
        Dim vD10 As CDisposizione10_F24 = CType(Disposizioni10.AggiungiNuovo(), CDisposizione10_F24)
        If Not vD10.RecuperaDatiDaF24(pF24) Then Return False
        ' The provisional number is the position just added; CreaTesto renumbers only the valid
        ' deleghe.
        vD10.NumeroProgressivo = Disposizioni10.Count
        ' The branch is set only when empty, so the first F24 decides it. The F24's own branch is
        ' used if present, otherwise the branch of its ponte account.
        If Not AssignedAndSet(LinkFiliale) Then
            If AssignedAndSet(pF24.LinkFiliale) Then
                LinkFiliale = pF24.LinkFiliale
            Else
                LinkFiliale = pF24.LinkPonteCC.LinkConto.LinkFiliale
            End If
        End If
        ' The SIA is taken from the ponte account only when Mittente is still empty.
        If Mittente = "" AndAlso AssignedAndSet(pF24.LinkPonteCC) Then Mittente = pF24.LinkPonteCC.LinkConto.CodiceSIA
        Return True
    End Function

    ''' <summary>
    ''' Sums GetSaldo over the valid deleghe only, the same set CreaTesto writes.
    ''' </summary>
    Public Function GetTotaleVersato() As Decimal
        Dim vTot As Decimal = 0
        For Each vD10 As CDisposizione10_F24 In Disposizioni10.Validi(True)
            vTot += vD10.GetSaldo
        Next
        Return vTot
    End Function

    ''' <summary>
    ''' Reads the fields directly and generates the support name in the same 12+8-character format
    ''' as CDisposizionePagamento, storing it on first use. The result is 1+2+5+5+6+20 = 39
    ''' characters, positions 1-39.
    ''' </summary>
    Private Function GetIntestazione(pTipo As String) As String
        Dim vData As Date = getCampo("Data_Creazione").AsDateTime
        If vData = Date.MinValue Then vData = Now
        Dim vABI As String = "00000"
        If AssignedAndSet(LinkFiliale) AndAlso AssignedAndSet(LinkFiliale.LinkBanca) Then vABI = Txt_Fill(LinkFiliale.LinkBanca.ABI, "0", 5, True, True)
        If getCampo("Nome_Supporto").AsString = "" Then getCampo("Nome_Supporto").AsString = (vData.ToString("ddMMyyHHmmss") & Me.Id.ToString.PadLeft(8, "0"c)).Substring(0, 20)
        Return " " & pTipo & Mittente.PadRight(5).Substring(0, 5) & vABI & vData.ToString("ddMMyy") & getCampo("Nome_Supporto").AsString.PadRight(20).Substring(0, 20)
    End Function

    ''' <summary>Il testo CBI della distinta: F4, le deleghe, EF; righe con CRLF.</summary>
    Public Function CreaTesto() As String
        Dim vSb As New Text.StringBuilder
        Dim vRecord As Integer = 1
        Dim vProgressivo As Integer = 0
        ' 39 header characters plus 81 blanks make 120.
        vSb.Append(GetIntestazione("F4") & Space(81) & vbCrLf)
        For Each vD10 As CDisposizione10_F24 In Disposizioni10.Validi(True)
            vProgressivo += 1
            vD10.NumeroProgressivo = vProgressivo
            vSb.Append(vD10.CreaTesto())
            vRecord += vD10.ContaRecord
        Next
        ' The count includes both F4 and EF: one delega of 5 records gives 1 + 5 + 1 = 7.
        vRecord += 1
        ' 39 + 7 deleghe + 15 total in cents + 7 records + 52 blanks = 120. A total of 350.75 is
        ' written as "000000000035075".
        vSb.Append(GetIntestazione("EF") & vProgressivo.ToString.PadLeft(7, "0"c) & CLng(GetTotaleVersato() * 100).ToString.PadLeft(15, "0"c) &
                   vRecord.ToString.PadLeft(7, "0"c) & Space(52) & vbCrLf)
        ' The whole text, header fields included, has accents replaced and is turned to uppercase.
        Return Txt_SostituisciAccenti(vSb.ToString).ToUpper
    End Function

End Class
