''' <summary>
''' Un movimento di una rendicontazione RH (CBI): il testo unisce il conto del record 61 (valori CAB_MITTENTE,
''' CIN_MITTENTE, CC_MITTENTE), il record 62 del movimento e i suoi record 63. Record 62: 2-3 "62", 4-10
''' progressivo, 11-13 progressivo movimento, 14-19 data valuta (GGMMAA), 20-25 data contabile (GGMMAA), 26 segno
''' (C/D), 27-41 importo (12 interi, virgola, 2 decimali), 42-43 causale CBI, 44-45 causale interna, 46-61 numero
''' assegno, 62-77 riferimento banca, 78-86 tipo riferimento cliente, 87-120 descrizione. Record 63: 14-16
''' struttura (ID1, ...), 17-120 testo.
''' </summary>
Public Class CFlussoTelematicoRendicontazioneRH_Disposizione
    Inherits CFlussoTelematicoRendicontazione_Disposizione

    Public Sub New()
        MyBase.New()
        Me.ElencoCampi.getCampo("Id_Gruppo").ClasseElemento = GetType(CFlussoTelematicoRendicontazioneRH_Gruppo)
    End Sub

    Private Function Campo62(pDa As Integer, pA As Integer) As String
        Return MainGestoreFlussiTelematici.LeggiDaRiga(GetRecord(" 62"), pDa, pA)
    End Function

    ''' <summary>Il record del testo che inizia con pTag (lungo al più 120 caratteri), o "".</summary>
    Private Function GetRecord(pTag As String) As String
        Dim vTesto As String = Testo
        If vTesto = "" Then Return ""
        Dim vInizio As Integer = vTesto.IndexOf(pTag)
        If vInizio < 0 Then Return ""
        Dim vRecord As String = vTesto.Substring(vInizio)
        If vRecord.Length > 120 Then vRecord = vRecord.Substring(0, 120)
        Return vRecord
    End Function

    Private Function GetDataGGMMAA(pTesto As String) As Date
        If pTesto Is Nothing OrElse pTesto.Trim.Length <> 6 OrElse Not IsNumeric(pTesto) Then Return Date.MinValue
        Try
            Return New Date(2000 + CInt(pTesto.Substring(4, 2)), CInt(pTesto.Substring(2, 2)), CInt(pTesto.Substring(0, 2)))
        Catch ex As Exception
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>Importo del record 62, positivo per gli accrediti (C) e negativo per gli addebiti (D).</summary>
    Public Overrides Function GetImporto() As Decimal
        Dim vTesto As String = Campo62(27, 41).Trim
        If vTesto = "" Then Return 0
        Dim vImporto As Decimal = Decimal.Parse(vTesto.Replace(".", "").Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
        If Campo62(26, 26).ToUpper = "D" Then vImporto = -vImporto
        Return vImporto
    End Function

    Public Overrides Function GetDataValuta(Optional pUsaCriteriDaOpzioni As Boolean = True) As Date
        Dim vValuta As Date = GetDataGGMMAA(Campo62(14, 19))
        If pUsaCriteriDaOpzioni Then vValuta = MainGestoreFlussiTelematici.ScegliDataValuta(GetDataOperazione, vValuta)
        Return vValuta
    End Function

    Public Overrides Function GetDataOperazione() As Date
        Return GetDataGGMMAA(Campo62(20, 25))
    End Function

    Public Overrides Function GetCausale() As String
        Return Campo62(42, 43).Trim
    End Function

    Public Overrides Function GetDescrizione() As String
        Return Campo62(87, 120).Trim
    End Function

    ''' <summary>La descrizione del record 62 seguita dal testo di tutti i record 63 del movimento.</summary>
    Public Overrides Function GetDescrizioneCompleta() As String
        Dim vRis As String = GetDescrizione()
        Dim vTesto As String = Testo
        Dim vPos As Integer = vTesto.IndexOf(" 63")
        While vPos >= 0
            Dim vRecord As String = vTesto.Substring(vPos)
            If vRecord.Length > 120 Then vRecord = vRecord.Substring(0, 120)
            If vRecord.Length > 16 Then vRis = Txt_ConcatenaStringa(vRis, vRecord.Substring(16).Trim, " ")
            vPos = vTesto.IndexOf(" 63", vPos + 3)
        End While
        Return vRis
    End Function

    Public Overrides Function GetCodiceBollettinoPerIncasso() As String
        Return CodiceBollettino
    End Function

    Public Function GetABI_Mittente() As String
        Dim vABI As String = TestoValore_GetValore(Testo, "ABI_MITTENTE", "|", "")
        If vABI = "" AndAlso AssignedAndSet(LinkGruppo) AndAlso LinkGruppo.Testa.Length >= 8 Then vABI = LinkGruppo.GetMittente
        Return Txt_Tronca(vABI, 5).Trim
    End Function

    Public Function GetCAB_Mittente() As String
        Return Txt_Tronca(TestoValore_GetValore(Testo, "CAB_MITTENTE", "|", ""), 5).Trim
    End Function

    Public Function GetNumeroCC_Mittente() As String
        Return Txt_Tronca(TestoValore_GetValore(Testo, "CC_MITTENTE", "|", ""), 12).Trim
    End Function

    ''' <summary>Il codice SIA del cliente: il ricevente della testa RH.</summary>
    Public Function GetSIA() As String
        If AssignedAndSet(LinkGruppo) AndAlso LinkGruppo.Testa.Length >= 13 Then Return LinkGruppo.GetRicevente.Trim
        Return ""
    End Function

    ''' <summary>
    ''' Il codice del riversamento PagoPA scritto nella descrizione dopo "RIVID" (fino a 18 caratteri, fino a
    ''' "End" o a uno spazio); "" se non c'è. Con pMinuscolo il codice torna in minuscolo (come in SysUtils).
    ''' </summary>
    Public Function GetCodiceRiversamentoPagoPA(pTesto As String, pMinuscolo As Boolean) As String
        If String.IsNullOrEmpty(pTesto) Then Return ""
        Dim vPos As Integer = pTesto.IndexOf(CFlussoTelematicoRendicontazioneRH.InizioCodiceRiversamentoPagoPA, StringComparison.OrdinalIgnoreCase)
        If vPos < 0 Then Return ""
        Dim vResto As String = pTesto.Substring(vPos + CFlussoTelematicoRendicontazioneRH.InizioCodiceRiversamentoPagoPA.Length).TrimStart(" "c, ":"c, "/"c, "="c, "-"c)
        Dim vFine As Integer = vResto.IndexOf(CFlussoTelematicoRendicontazioneRH.FineCodiceRiversamentoPagoPA, StringComparison.OrdinalIgnoreCase)
        If vFine >= 0 Then vResto = vResto.Substring(0, vFine)
        Dim vCodice As New Text.StringBuilder
        For Each c As Char In vResto
            If c = " "c OrElse c = "/"c Then Exit For
            vCodice.Append(c)
            If vCodice.Length = CFlussoTelematicoRendicontazioneRH.LunghezzaIdCodiceRiversamentoPagoPA Then Exit For
        Next
        If pMinuscolo Then Return vCodice.ToString.ToLower
        Return vCodice.ToString
    End Function

    ''' <summary>
    ''' Collega il nominativo (e il bollettino) cercando il bollettino dal codice del movimento. Con pSovrascrivi
    ''' False un nominativo già collegato resta.
    ''' </summary>
    Public Sub AssegnaLinkAnagrafica(pSovrascrivi As Boolean, pDaBollettino As Boolean, pAncheCondominio As Boolean)
        If AssignedAndSet(LinkAnagrafica) AndAlso Not pSovrascrivi Then Exit Sub
        If pDaBollettino AndAlso GetCodiceBollettinoPerIncasso() <> "" Then
            Dim vBar As CBarCodeRata = MainDB.CaricaOggettoDaCampoTesto(GetType(CBarCodeRata), "Barcode", GetCodiceBollettinoPerIncasso, False, True)
            If AssignedAndSet(vBar) Then
                LinkBarcode = vBar
                If AssignedAndSet(vBar.LinkAnagrafica) Then LinkAnagrafica = vBar.LinkAnagrafica
                If pAncheCondominio AndAlso Not AssignedAndSet(LinkCondominio) AndAlso AssignedAndSet(vBar.LinkCondominio) Then LinkCondominio = vBar.LinkCondominio
            End If
        End If
    End Sub

    ''' <summary>Gli avvisi PagoPA emessi il cui codice di riversamento è il codice di questo movimento.</summary>
    Public Function GetBollettiniPagoPA() As CPerCollection
        Dim vColl As New CPerCollection(GetType(CFlussoTelematicoPagoPA_Disposizione))
        If CodiceBollettino = "" Then Return vColl
        vColl.ListaCondizioni.AggiungiFiltro("", MainDB.SqlLower & "(SysUtils)", " like ", MainDB.SqlString("%PPACodiceRiversamento=" & CodiceBollettino.ToLower & "%").ToLower, "", True, " AND ", "", "", Nothing, Nothing)
        vColl.Carica(True, TipoCaricamentoFigli.Delegato)
        Return vColl
    End Function

    Public Function GetImportoBollettiniEmessiPagoPA(pBollettini As CPerCollection) As Decimal
        Dim vTot As Decimal = 0
        For Each vDisp As CFlussoTelematicoPagoPA_Disposizione In pBollettini
            vTot += vDisp.GetImporto
        Next
        Return vTot
    End Function

    ''' <summary>True se pImporto (gli avvisi emessi) è l'importo del movimento; altrimenti pMotivo dice la differenza.</summary>
    Public Function IsImportoCoerente(pImporto As Decimal, ByRef pMotivo As String) As Boolean
        If pImporto = GetImporto() Then Return True
        pMotivo = "Differenza di " & FormattaValuta(GetImporto() - pImporto, True)
        Return False
    End Function

End Class
