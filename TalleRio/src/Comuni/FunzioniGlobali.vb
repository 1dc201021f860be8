Imports System.IO
Imports System.Text
Imports System.Globalization
Imports System.Security.Cryptography

''' <summary>
''' General helpers used by the whole program: message boxes, text, numbers, dates, files,
''' fiscal code and VAT number checks, stored-credential encryption.
''' </summary>
Public Module FunzioniGlobali

    ''' <summary>
    ''' The version configuration read at start-up (which features this build shows, product
    ''' URLs, launcher name). Nothing until the start-up chain assigns it.
    ''' </summary>
    Public gConfigurazioneVersione As CConfigurazioneVersione

    ''' <summary>Date layouts accepted by FormattaData and Data_TestoPeriodo.</summary>
    Public Enum eTipoFormatoData
        ''' <summary>dd/MM/yyyy</summary>
        eTFD_Italiano = 0
        ''' <summary>dd/MM/yy</summary>
        eFTD_ItalianoCorto = 1
        ''' <summary>yyyy-MM-dd (sorts in date order, also in file names)</summary>
        eTFD_AnnoMeseGiorno = 2
        ''' <summary>yyyyMMdd</summary>
        eTFD_AnnoMeseGiornoNoSimboli = 3
        ''' <summary>ddMMyy</summary>
        eFTD_CortaNoSimboli = 4
        ''' <summary>ddMMyyyy (the 8-digit dates of the fixed-width tax files)</summary>
        eFTD_LungaNoSimboli = 5
        ''' <summary>dd/MM/yy HH:mm</summary>
        eTFD_ItalianoCortoDataOra = 6
        ''' <summary>yyyy-MM-dd HH:mm:ss</summary>
        eTFD_TimeStampWithoutTimezone = 7
        ''' <summary>yyyy-MM-dd HH:mm:ss, as the online site's query strings take it</summary>
        eTFD_GecoonlineConOra = 8
        ''' <summary>d MMMM yyyy, month in words</summary>
        eTFD_ItalianoMeseLungo = 9
        ''' <summary>dddd d MMMM yyyy, weekday and month in words</summary>
        eTFD_ItalianoLungo = 10
        ''' <summary>yyyy-MM-dd, as the e-invoice XML requires</summary>
        eTFD_FatturaElettronica = 11
    End Enum

    Private ReadOnly mCulturaItaliana As CultureInfo = CultureInfo.GetCultureInfo("it-IT")

#Region "Oggetti"

    ''' <summary>True when the reference is set.</summary>
    Public Function Assigned(ByVal pOggetto As Object) As Boolean
        Return pOggetto IsNot Nothing
    End Function

    ''' <summary>True when the text (or value) reads as a Boolean: True/False, Vero/Falso, Si/No, 1/0.</summary>
    Public Function IsBoolean(ByVal pValore As Object) As Boolean
        If pValore Is Nothing OrElse IsDBNull(pValore) Then Return False
        If TypeOf pValore Is Boolean Then Return True
        Select Case CStr(pValore).Trim.ToLower
            Case "true", "false", "vero", "falso", "si", "sì", "no", "1", "0", "-1"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>1 for True, 0 for False (the form the database flags are stored in).</summary>
    Public Function BooleanToInteger(ByVal pValore As Boolean) As Integer
        If pValore Then Return 1 Else Return 0
    End Function

#End Region

#Region "Messaggi"

    ''' <summary>
    ''' The program's message box. pSender is the object asking (a form is used as owner);
    ''' pTitolo defaults to the application title. Returns the button pressed.
    ''' </summary>
    Public Function MSMsgBox(ByVal pTesto As Object, Optional ByVal pSender As Object = Nothing,
                             Optional ByVal oButtons As MsgBoxStyle = MsgBoxStyle.OkOnly,
                             Optional ByVal pTitolo As Object = Nothing) As MsgBoxResult
        Dim vTitolo As String = ""
        If pTitolo IsNot Nothing Then vTitolo = CStr(pTitolo)
        If vTitolo = "" Then vTitolo = My.Application.Info.Title
        Dim vTesto As String = ""
        If pTesto IsNot Nothing Then vTesto = CStr(pTesto)

        Dim vPulsanti As MessageBoxButtons = MessageBoxButtons.OK
        Select Case oButtons And 7
            Case MsgBoxStyle.OkCancel : vPulsanti = MessageBoxButtons.OKCancel
            Case MsgBoxStyle.AbortRetryIgnore : vPulsanti = MessageBoxButtons.AbortRetryIgnore
            Case MsgBoxStyle.YesNoCancel : vPulsanti = MessageBoxButtons.YesNoCancel
            Case MsgBoxStyle.YesNo : vPulsanti = MessageBoxButtons.YesNo
            Case MsgBoxStyle.RetryCancel : vPulsanti = MessageBoxButtons.RetryCancel
        End Select
        Dim vIcona As MessageBoxIcon = MessageBoxIcon.None
        Select Case oButtons And &H70
            Case MsgBoxStyle.Critical : vIcona = MessageBoxIcon.Error
            Case MsgBoxStyle.Question : vIcona = MessageBoxIcon.Question
            Case MsgBoxStyle.Exclamation : vIcona = MessageBoxIcon.Exclamation
            Case MsgBoxStyle.Information : vIcona = MessageBoxIcon.Information
        End Select
        Dim vPredefinito As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1
        Select Case oButtons And &H300
            Case MsgBoxStyle.DefaultButton2 : vPredefinito = MessageBoxDefaultButton.Button2
            Case MsgBoxStyle.DefaultButton3 : vPredefinito = MessageBoxDefaultButton.Button3
        End Select

        Dim vOwner As IWin32Window = TryCast(pSender, Control)
        If vOwner IsNot Nothing AndAlso Not CType(vOwner, Control).IsHandleCreated Then vOwner = Nothing
        Dim vRisultato As DialogResult
        If vOwner IsNot Nothing Then
            vRisultato = MessageBox.Show(vOwner, vTesto, vTitolo, vPulsanti, vIcona, vPredefinito)
        Else
            vRisultato = MessageBox.Show(vTesto, vTitolo, vPulsanti, vIcona, vPredefinito)
        End If
        Select Case vRisultato
            Case DialogResult.OK : Return MsgBoxResult.Ok
            Case DialogResult.Cancel : Return MsgBoxResult.Cancel
            Case DialogResult.Abort : Return MsgBoxResult.Abort
            Case DialogResult.Retry : Return MsgBoxResult.Retry
            Case DialogResult.Ignore : Return MsgBoxResult.Ignore
            Case DialogResult.Yes : Return MsgBoxResult.Yes
            Case DialogResult.No : Return MsgBoxResult.No
            Case Else : Return MsgBoxResult.Cancel
        End Select
    End Function

    ''' <summary>Same box, for callers that name the style vIcona.</summary>
    Public Function MSMsgBox(ByVal pTesto As Object, ByVal vIcona As MsgBoxStyle) As MsgBoxResult
        Return MSMsgBox(pTesto, Nothing, vIcona, Nothing)
    End Function

#End Region

#Region "Testo"

    ''' <summary>
    ''' Joins two texts with the separator. An empty first part gives the second alone; an empty
    ''' second part is left out with its separator, unless pAncheSeVuoto (used to keep the lines
    ''' of parallel columns aligned). A first part that already ends with a line end (a record of
    ''' a telematic file) is not followed by the default space.
    ''' </summary>
    Public Function Txt_ConcatenaStringa(ByVal pTesto1 As String, ByVal pTesto2 As String,
                                         Optional ByVal vSeparatore As String = " ",
                                         Optional ByVal pAncheSeVuoto As Boolean = False) As String
        Dim v1 As String = If(pTesto1, "")
        Dim v2 As String = If(pTesto2, "")
        If v1 = "" Then Return v2
        If v2 = "" AndAlso Not pAncheSeVuoto Then Return v1
        If vSeparatore = " " AndAlso v1.EndsWith(vbLf) Then Return v1 & v2
        Return v1 & vSeparatore & v2
    End Function

    ''' <summary>
    ''' Pads pTesto with pCarattere up to pLunghezza: on the left with pASinistra (numbers with
    ''' leading zeros), else on the right. With pTronca a longer text is cut to the length (the
    ''' rightmost characters are kept when padding on the left). When pTestoSeVuoto is given
    ''' and the text is empty, that text is returned instead of a padded empty field.
    ''' </summary>
    Public Function Txt_Fill(ByVal pTesto As Object, Optional ByVal pCarattere As String = " ",
                             Optional ByVal pLunghezza As Integer = 0, Optional ByVal pASinistra As Boolean = False,
                             Optional ByVal pTronca As Boolean = False, Optional ByVal pTestoSeVuoto As String = Nothing) As String
        Dim vTesto As String = ""
        If pTesto IsNot Nothing AndAlso Not IsDBNull(pTesto) Then vTesto = CStr(pTesto)
        If vTesto = "" AndAlso pTestoSeVuoto IsNot Nothing Then Return pTestoSeVuoto
        Dim vCar As Char = " "c
        If pCarattere IsNot Nothing AndAlso pCarattere.Length > 0 Then vCar = pCarattere(0)
        If vTesto.Length < pLunghezza Then
            If pASinistra Then
                vTesto = vTesto.PadLeft(pLunghezza, vCar)
            Else
                vTesto = vTesto.PadRight(pLunghezza, vCar)
            End If
        ElseIf pTronca AndAlso vTesto.Length > pLunghezza Then
            If pASinistra Then
                vTesto = vTesto.Substring(vTesto.Length - pLunghezza)
            Else
                vTesto = vTesto.Substring(0, pLunghezza)
            End If
        End If
        Return vTesto
    End Function

    ''' <summary>
    ''' Cuts pTesto to at most pLunghezza characters; when it is cut, pSuffisso (e.g. "...")
    ''' takes the last characters. With pTrim the text is trimmed first.
    ''' </summary>
    Public Function Txt_Tronca(ByVal pTesto As String, ByVal pLunghezza As Integer,
                               Optional ByVal pSuffisso As String = "", Optional ByVal pTrim As Boolean = True) As String
        Dim vTesto As String = If(pTesto, "")
        If pTrim Then vTesto = vTesto.Trim
        If pLunghezza < 0 Then pLunghezza = 0
        If vTesto.Length <= pLunghezza Then Return vTesto
        Dim vSuffisso As String = If(pSuffisso, "")
        If vSuffisso.Length >= pLunghezza Then Return vTesto.Substring(0, pLunghezza)
        Return vTesto.Substring(0, pLunghezza - vSuffisso.Length) & vSuffisso
    End Function

    ''' <summary>
    ''' The singular or plural word for pNumero. With pIncludiNumero the number goes in front
    ''' ("3 incassi"); a singular that already carries its article ("un incasso") is given as it
    ''' is. pTestoZero, when given, is returned for zero.
    ''' </summary>
    Public Function Txt_SingolarePlurale(ByVal pNumero As Decimal, ByVal pSingolare As String, ByVal pPlurale As String,
                                         Optional ByVal pTestoZero As String = "", Optional ByVal pIncludiNumero As Boolean = False) As String
        If pNumero = 0 AndAlso pTestoZero <> "" Then Return pTestoZero
        If Math.Abs(pNumero) = 1 Then
            If Not pIncludiNumero Then Return pSingolare
            Dim vMinuscolo As String = pSingolare.ToLower
            If vMinuscolo.StartsWith("un ") OrElse vMinuscolo.StartsWith("una ") OrElse vMinuscolo.StartsWith("uno ") OrElse vMinuscolo.StartsWith("un'") Then
                Return pSingolare
            End If
            Return pNumero.ToString("0") & " " & pSingolare
        End If
        If pIncludiNumero Then Return pNumero.ToString("0.##") & " " & pPlurale
        Return pPlurale
    End Function

    ''' <summary>
    ''' Joins the items of pLista with pSeparatore. A separator found inside an item is replaced
    ''' by pSostituisciSeparatore, line breaks inside an item by pSostituisciACapo, and
    ''' pTerminatore is appended at the end (the record end of fixed-width files).
    ''' </summary>
    Public Function Txt_CreaStringaSeparata(Optional ByVal pSeparatore As String = "", Optional ByVal pLista As IEnumerable = Nothing,
                                            Optional ByVal pSostituisciSeparatore As String = " ", Optional ByVal pTerminatore As String = vbCrLf,
                                            Optional ByVal pSostituisciACapo As String = " ") As String
        Dim vRisultato As New StringBuilder
        Dim vPrimo As Boolean = True
        If pLista IsNot Nothing Then
            For Each vItem As Object In pLista
                Dim vTesto As String = ""
                If vItem IsNot Nothing AndAlso Not IsDBNull(vItem) Then vTesto = CStr(vItem)
                If pSeparatore <> "" Then vTesto = vTesto.Replace(pSeparatore, pSostituisciSeparatore)
                vTesto = vTesto.Replace(vbCrLf, pSostituisciACapo).Replace(vbCr, pSostituisciACapo).Replace(vbLf, pSostituisciACapo)
                If Not vPrimo Then vRisultato.Append(pSeparatore)
                vRisultato.Append(vTesto)
                vPrimo = False
            Next
        End If
        vRisultato.Append(pTerminatore)
        Return vRisultato.ToString
    End Function

    ''' <summary>
    ''' Replaces accented letters with the plain letter; with pApostrofo the accent becomes an
    ''' apostrophe after it ("città" → "citta'"), as the fixed-width tax files write them.
    ''' </summary>
    Public Function Txt_SostituisciAccenti(ByVal pTesto As String, Optional ByVal pApostrofo As Boolean = False) As String
        If String.IsNullOrEmpty(pTesto) Then Return ""
        Dim vSb As New StringBuilder(pTesto.Length)
        For Each c As Char In pTesto
            Dim vDecomposto As String = c.ToString.Normalize(NormalizationForm.FormD)
            If vDecomposto.Length > 1 AndAlso CharUnicodeInfo.GetUnicodeCategory(vDecomposto(1)) = UnicodeCategory.NonSpacingMark Then
                vSb.Append(vDecomposto(0))
                If pApostrofo Then vSb.Append("'"c)
            Else
                vSb.Append(c)
            End If
        Next
        Return vSb.ToString
    End Function

    ''' <summary>Puts pDaInserire every pOgni characters of pTesto (IBAN and barcodes in groups of 4).</summary>
    Public Function Txt_InserisciTesto(ByVal pTesto As String, ByVal pDaInserire As String, ByVal pOgni As Integer) As String
        If String.IsNullOrEmpty(pTesto) OrElse pOgni <= 0 Then Return If(pTesto, "")
        Dim vSb As New StringBuilder
        For i As Integer = 0 To pTesto.Length - 1 Step pOgni
            If i > 0 Then vSb.Append(pDaInserire)
            vSb.Append(pTesto.Substring(i, Math.Min(pOgni, pTesto.Length - i)))
        Next
        Return vSb.ToString
    End Function

    ''' <summary>Substring that never fails: out-of-range start or length give what is there.</summary>
    Public Function SubStringSenzaErrore(ByVal pTesto As String, ByVal pInizio As Integer, Optional ByVal pLunghezza As Integer = -1) As String
        If pTesto Is Nothing OrElse pInizio >= pTesto.Length Then Return ""
        If pInizio < 0 Then pInizio = 0
        If pLunghezza < 0 OrElse pInizio + pLunghezza > pTesto.Length Then pLunghezza = pTesto.Length - pInizio
        Return pTesto.Substring(pInizio, pLunghezza)
    End Function

    ''' <summary>Splits pTesto on the separator string into a list.</summary>
    Public Function SplitInList(ByVal pTesto As String, ByVal pSeparatore As String,
                                Optional ByVal pTrim As Boolean = False, Optional ByVal pIgnoraVuoti As Boolean = False,
                                Optional ByVal pListaDaRiempire As List(Of String) = Nothing,
                                Optional ByVal pSenzaDuplicati As Boolean = False) As List(Of String)
        Dim vLista As List(Of String) = pListaDaRiempire
        If vLista Is Nothing Then vLista = New List(Of String)
        If String.IsNullOrEmpty(pTesto) Then Return vLista
        For Each vParte As String In pTesto.Split(New String() {pSeparatore}, StringSplitOptions.None)
            If pTrim Then vParte = vParte.Trim
            If pIgnoraVuoti AndAlso vParte = "" Then Continue For
            If pSenzaDuplicati AndAlso vLista.Contains(vParte) Then Continue For
            vLista.Add(vParte)
        Next
        Return vLista
    End Function

    ''' <summary>
    ''' Puts the text between pApice (default the SQL quote), doubling any pApice inside it.
    ''' </summary>
    Public Function QuotaStringa(ByVal pTesto As String, Optional ByVal pApice As String = "'") As String
        Return pApice & If(pTesto, "").Replace(pApice, pApice & pApice) & pApice
    End Function

    ''' <summary>
    ''' Pads a code for a barcode: pPrefisso, then pTesto filled on the left with pCarattere up
    ''' to pLunghezza characters. With pDecimali a numeric text is first written with that many
    ''' decimals and no separator (e.g. 12,5 with 2 decimals → "1250").
    ''' </summary>
    Public Function FormattaTestoBarCode(ByVal pTesto As String, Optional ByVal pPrefisso As String = "", Optional ByVal pLunghezza As Integer = 0,
                                         Optional ByVal pCarattere As String = "0", Optional ByVal pDecimali As Integer = 0) As String
        Dim vTesto As String = If(pTesto, "").Trim
        Dim vNumero As Decimal
        If pDecimali > 0 AndAlso Decimal.TryParse(vTesto, NumberStyles.Number, CultureInfo.CurrentCulture, vNumero) Then
            vTesto = Math.Round(vNumero * CDec(10 ^ pDecimali), 0, MidpointRounding.AwayFromZero).ToString("0")
        End If
        Return If(pPrefisso, "") & Txt_Fill(vTesto, pCarattere, pLunghezza, True)
    End Function

    ''' <summary>
    ''' Splits a person's "name surname" text: with pNomePrima the first word is the name and the
    ''' rest the surname, else the first word is the surname and the rest the name.
    ''' </summary>
    Public Sub ScorporaRagioneSociale(ByVal pRagioneSociale As String, ByVal pNomePrima As Boolean, ByRef pNome As String, ByRef pCognome As String)
        Dim vParti() As String = If(pRagioneSociale, "").Trim.Split(New Char() {" "c}, 2, StringSplitOptions.RemoveEmptyEntries)
        pNome = ""
        pCognome = ""
        If vParti.Length = 0 Then Exit Sub
        Dim vPrima As String = vParti(0).Trim
        Dim vResto As String = If(vParti.Length > 1, vParti(1).Trim, "")
        If pNomePrima Then
            pNome = vPrima
            pCognome = vResto
        Else
            pCognome = vPrima
            pNome = vResto
        End If
    End Sub

    ''' <summary>True when the e-mail address is well formed (name@domain.tld, no spaces).</summary>
    Public Function RECAPITO_IsEmailValida(ByVal pEmail As String) As Boolean
        If String.IsNullOrEmpty(pEmail) Then Return False
        Return Text.RegularExpressions.Regex.IsMatch(pEmail.Trim, "^[^@\s]+@[^@\s]+\.[^@\s]+$")
    End Function

    ''' <summary>A phone number with only its digits (and a leading '+' for the country code).</summary>
    Public Function RECAPITO_RipulisciNumeroTelefono(ByVal pNumero As String) As String
        Dim vTesto As String = If(pNumero, "").Trim
        Dim vSb As New StringBuilder
        If vTesto.StartsWith("+") Then vSb.Append("+"c)
        For Each c As Char In vTesto
            If Char.IsDigit(c) Then vSb.Append(c)
        Next
        Return vSb.ToString
    End Function

    ''' <summary>True when pOggetto is of type pTipo or derives from it.</summary>
    Public Function IsClass(ByVal pOggetto As Object, ByVal pTipo As Type) As Boolean
        Return pOggetto IsNot Nothing AndAlso pTipo IsNot Nothing AndAlso pTipo.IsInstanceOfType(pOggetto)
    End Function

    ''' <summary>Escapes a text for use in a URL query string.</summary>
    Public Function Web_FixTestoPerURL(ByVal pTesto As String) As String
        Return Uri.EscapeDataString(If(pTesto, ""))
    End Function

#End Region

#Region "Numeri e valute"

    ''' <summary>
    ''' pValore as text with pDecimali decimals (rounded with pArrotonda, else truncated), the
    ''' thousands separator when asked, and pSeparatoreDecimali as decimal mark (the current
    ''' culture's when empty, so the text converts back to a number).
    ''' </summary>
    Public Function FormattaNumero(ByVal pValore As Decimal, Optional ByVal pDecimali As Integer = 2,
                                   Optional ByVal pArrotonda As Boolean = True,
                                   Optional ByVal bUsaSeparatoreMigliaia As Boolean = False,
                                   Optional ByVal pSeparatoreDecimali As String = "") As String
        If pDecimali < 0 Then pDecimali = 0
        Dim vValore As Decimal
        If pArrotonda Then
            vValore = Math.Round(pValore, pDecimali, MidpointRounding.AwayFromZero)
        Else
            Dim vFattore As Decimal = CDec(10 ^ pDecimali)
            vValore = Decimal.Truncate(pValore * vFattore) / vFattore
        End If
        Dim vFormato As NumberFormatInfo = CType(CultureInfo.CurrentCulture.NumberFormat.Clone, NumberFormatInfo)
        If pSeparatoreDecimali <> "" Then
            vFormato.NumberDecimalSeparator = pSeparatoreDecimali
            vFormato.NumberGroupSeparator = If(pSeparatoreDecimali = ",", ".", ",")
        End If
        Return vValore.ToString(If(bUsaSeparatoreMigliaia, "N", "F") & pDecimali, vFormato)
    End Function

    ''' <summary>Replaces the decimal mark in a number written as text (e.g. "," with ".").</summary>
    Public Function FixValutaTestuale(ByVal pTesto As String, Optional ByVal pDa As String = ",", Optional ByVal pA As String = ".") As String
        Return If(pTesto, "").Replace(pDa, pA)
    End Function

#End Region

#Region "Date"

    ''' <summary>The date as text in the requested layout; an unset date gives "".</summary>
    Public Function FormattaData(ByVal pData As Object, Optional ByVal pTipo As eTipoFormatoData = eTipoFormatoData.eTFD_Italiano) As String
        If pData Is Nothing OrElse IsDBNull(pData) Then Return ""
        Dim vData As Date
        If TypeOf pData Is Date Then
            vData = CDate(pData)
        ElseIf Not Date.TryParse(CStr(pData), mCulturaItaliana, DateTimeStyles.None, vData) Then
            Return ""
        End If
        If vData = Date.MinValue Then Return ""
        Select Case pTipo
            Case eTipoFormatoData.eFTD_ItalianoCorto : Return vData.ToString("dd/MM/yy", CultureInfo.InvariantCulture)
            Case eTipoFormatoData.eTFD_AnnoMeseGiorno, eTipoFormatoData.eTFD_FatturaElettronica : Return vData.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            Case eTipoFormatoData.eTFD_AnnoMeseGiornoNoSimboli : Return vData.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
            Case eTipoFormatoData.eFTD_CortaNoSimboli : Return vData.ToString("ddMMyy", CultureInfo.InvariantCulture)
            Case eTipoFormatoData.eFTD_LungaNoSimboli : Return vData.ToString("ddMMyyyy", CultureInfo.InvariantCulture)
            Case eTipoFormatoData.eTFD_ItalianoCortoDataOra : Return vData.ToString("dd/MM/yy HH:mm", CultureInfo.InvariantCulture)
            Case eTipoFormatoData.eTFD_TimeStampWithoutTimezone, eTipoFormatoData.eTFD_GecoonlineConOra : Return vData.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            Case eTipoFormatoData.eTFD_ItalianoMeseLungo : Return vData.ToString("d MMMM yyyy", mCulturaItaliana)
            Case eTipoFormatoData.eTFD_ItalianoLungo : Return vData.ToString("dddd d MMMM yyyy", mCulturaItaliana)
            Case Else : Return vData.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        End Select
    End Function

    ''' <summary>The time of pData as text (default HH:mm); an unset value gives "".</summary>
    Public Function FormattaOra(ByVal pData As Object, Optional ByVal pFormato As String = "HH:mm") As String
        If pData Is Nothing OrElse IsDBNull(pData) Then Return ""
        Dim vData As Date
        If TypeOf pData Is Date Then
            vData = CDate(pData)
        ElseIf TypeOf pData Is TimeSpan Then
            vData = Date.MinValue.Add(CType(pData, TimeSpan))
        ElseIf Not Date.TryParse(CStr(pData), mCulturaItaliana, DateTimeStyles.None, vData) Then
            Return ""
        End If
        Return vData.ToString(pFormato, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A period as text, e.g. "dal 01/01/2024 al 31/12/2024". An unset start gives only the end
    ''' part and vice versa; with both unset pTestoSeVuoto is returned.
    ''' </summary>
    Public Function Data_TestoPeriodo(ByVal pDataInizio As Date, ByVal pDataFine As Date,
                                      Optional ByVal pPrefissoInizio As String = "dal ", Optional ByVal pPrefissoFine As String = " al ",
                                      Optional ByVal pTestoSeVuoto As String = "",
                                      Optional ByVal pTipo As eTipoFormatoData = eTipoFormatoData.eTFD_Italiano) As String
        Dim vInizio As Boolean = pDataInizio <> Date.MinValue
        Dim vFine As Boolean = pDataFine <> Date.MinValue
        If Not vInizio AndAlso Not vFine Then Return pTestoSeVuoto
        If vInizio AndAlso Not vFine Then Return pPrefissoInizio & FormattaData(pDataInizio, pTipo)
        If vFine AndAlso Not vInizio Then Return pPrefissoFine.TrimStart & FormattaData(pDataFine, pTipo)
        Return pPrefissoInizio & FormattaData(pDataInizio, pTipo) & pPrefissoFine & FormattaData(pDataFine, pTipo)
    End Function

    ''' <summary>
    ''' Days that the periods [pInizio1, pFine1] and [pInizio2, pFine2] have in common, ends
    ''' included (0 when they do not overlap). An unset end means an open period. The common
    ''' part is returned in pInizioComune / pFineComune.
    ''' </summary>
    Public Function Data_GiorniSovrapposti(ByVal pInizio1 As Date, ByVal pFine1 As Date, ByVal pInizio2 As Date, ByVal pFine2 As Date,
                                           Optional ByRef pInizioComune As Date = Nothing, Optional ByRef pFineComune As Date = Nothing) As Integer
        If pFine1 = Date.MinValue Then pFine1 = Date.MaxValue.Date
        If pFine2 = Date.MinValue Then pFine2 = Date.MaxValue.Date
        Dim vInizio As Date = If(pInizio1.Date > pInizio2.Date, pInizio1.Date, pInizio2.Date)
        Dim vFine As Date = If(pFine1.Date < pFine2.Date, pFine1.Date, pFine2.Date)
        If vFine < vInizio Then
            pInizioComune = Date.MinValue
            pFineComune = Date.MinValue
            Return 0
        End If
        pInizioComune = vInizio
        pFineComune = vFine
        Return CInt((vFine - vInizio).TotalDays) + 1
    End Function

    ''' <summary>
    ''' pData riportata dentro [pInizio, pFine]: prima dell'inizio diventa l'inizio, dopo la fine
    ''' diventa la fine (un inizio o una fine non impostati non limitano). Una pData non impostata
    ''' resta tale, oppure con pSeNonImpostataUsaOggi diventa la data odierna (poi limitata).
    ''' </summary>
    Public Function DATA_Coerente(ByVal pData As Date, ByVal pInizio As Date, ByVal pFine As Date,
                                  Optional ByVal pSeNonImpostataUsaOggi As Boolean = False) As Date
        If pData = Date.MinValue Then
            If Not pSeNonImpostataUsaOggi Then Return Date.MinValue
            pData = Today
        End If
        If pInizio <> Date.MinValue AndAlso pData.Date < pInizio.Date Then Return pInizio.Date
        If pFine <> Date.MinValue AndAlso pData.Date > pFine.Date Then Return pFine.Date
        Return pData.Date
    End Function

    ''' <summary>The last day of the month of pData.</summary>
    Public Function DATA_GetFineMese(ByVal pData As Date) As Date
        Return New Date(pData.Year, pData.Month, Date.DaysInMonth(pData.Year, pData.Month))
    End Function

    ''' <summary>
    ''' Time between two moments as text "pDescrizione: N" in the requested unit (default
    ''' milliseconds), written to the debug trace; returns the text.
    ''' </summary>
    Public Function Time_Intervallo(ByVal pInizio As Date, ByVal pFine As Date, Optional ByVal pDescrizione As String = "",
                                    Optional ByVal pUnita As DateInterval = DateInterval.Second) As String
        Dim vDurata As TimeSpan = pFine - pInizio
        Dim vTesto As String
        Select Case pUnita
            Case DateInterval.Minute : vTesto = vDurata.TotalMinutes.ToString("0.00") & " min"
            Case DateInterval.Hour : vTesto = vDurata.TotalHours.ToString("0.00") & " h"
            Case Else : vTesto = vDurata.TotalSeconds.ToString("0.000") & " s"
        End Select
        vTesto = Txt_ConcatenaStringa(pDescrizione, vTesto, ": ")
        Debug.WriteLine(vTesto)
        Return vTesto
    End Function

#End Region

#Region "File"

    ''' <summary>
    ''' Replaces in a file name the characters that no file system accepts (\ / : * ? " &lt; &gt; |
    ''' and control characters) with a space-free underscore and trims it.
    ''' </summary>
    Public Function FILE_FixName(ByVal pNome As String) As String
        Dim vSb As New StringBuilder
        For Each c As Char In If(pNome, "")
            If Array.IndexOf(Path.GetInvalidFileNameChars, c) >= 0 OrElse "\/:*?""<>|".IndexOf(c) >= 0 OrElse Char.IsControl(c) Then
                vSb.Append("_"c)
            Else
                vSb.Append(c)
            End If
        Next
        Return vSb.ToString.Trim
    End Function

    ''' <summary>
    ''' A file name the online site accepts: no accents, letters, digits, '-', '_' and '.' only,
    ''' spaces made '_'.
    ''' </summary>
    Public Function FILE_FixNamePerSito(ByVal pNome As String) As String
        Dim vTesto As String = Txt_SostituisciAccenti(FILE_FixName(pNome))
        Dim vSb As New StringBuilder
        For Each c As Char In vTesto
            If (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "A"c AndAlso c <= "Z"c) OrElse Char.IsDigit(c) OrElse c = "-"c OrElse c = "_"c OrElse c = "."c Then
                vSb.Append(c)
            Else
                vSb.Append("_"c)
            End If
        Next
        Return vSb.ToString
    End Function

    ''' <summary>
    ''' A file name for the tax agency's Entratel software: upper-case letters, digits, '-' and
    ''' '_' only, no accents.
    ''' </summary>
    Public Function FILE_FixNamePerEntratel(ByVal pNome As String) As String
        Dim vTesto As String = Txt_SostituisciAccenti(If(pNome, "")).ToUpper
        Dim vSb As New StringBuilder
        For Each c As Char In vTesto
            If (c >= "A"c AndAlso c <= "Z"c) OrElse Char.IsDigit(c) OrElse c = "-"c OrElse c = "_"c OrElse c = "."c Then
                vSb.Append(c)
            ElseIf c = " "c Then
                vSb.Append("_"c)
            End If
        Next
        Return vSb.ToString
    End Function

    ''' <summary>
    ''' A file name for the bank's remote-banking import: the cleaned name followed by the bank
    ''' codes (ABI) given, joined with '_'.
    ''' </summary>
    Public Function FILE_FixNamePerBanca(ByVal pNome As String, Optional ByVal pCodiciBanca As IEnumerable = Nothing) As String
        Dim vNome As String = FILE_FixNamePerSito(pNome)
        If pCodiciBanca IsNot Nothing Then
            For Each vCodice As Object In pCodiciBanca
                If vCodice IsNot Nothing AndAlso CStr(vCodice) <> "" Then vNome = vNome & "_" & FILE_FixNamePerSito(CStr(vCodice))
            Next
        End If
        Return vNome
    End Function

    ''' <summary>
    ''' Whole text of a file (UTF-8 unless the file has a byte-order mark). On failure returns
    ''' "" with the reason in pErrore, and with pMostraErrore also shows it.
    ''' </summary>
    Public Function FILE_ReadAllText(ByVal pPercorso As String, Optional ByVal pMostraErrore As Boolean = True, Optional ByRef pErrore As String = "") As String
        Try
            pErrore = ""
            Return File.ReadAllText(pPercorso)
        Catch ex As Exception
            pErrore = ex.Message
            If pMostraErrore Then MSMsgBox("Impossibile leggere il file " & pPercorso & vbCrLf & vbCrLf & ex.Message, Nothing, MsgBoxStyle.Exclamation, Nothing)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Whole text of a file read with pEncoding. On failure returns "", adds an error message to
    ''' pLog when one is given, and with pMostraErrore and no log shows the error.
    ''' </summary>
    Public Function FILE_ReadAllText(ByVal pPercorso As String, ByVal pEncoding As Encoding, Optional ByVal pMostraErrore As Boolean = True,
                                     Optional ByRef pLog As List(Of CMessaggio) = Nothing, Optional ByVal pGruppoLog As String = "") As String
        Try
            If pEncoding Is Nothing Then Return File.ReadAllText(pPercorso)
            Return File.ReadAllText(pPercorso, pEncoding)
        Catch ex As Exception
            If pLog IsNot Nothing Then
                pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile leggere il file " & pPercorso & ": " & ex.Message, pGruppoLog))
            ElseIf pMostraErrore Then
                MSMsgBox("Impossibile leggere il file " & pPercorso & vbCrLf & vbCrLf & ex.Message, Nothing, MsgBoxStyle.Exclamation, Nothing)
            End If
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Writes (or appends) the text to the file, creating its folder. On failure returns False
    ''' with the reason in pErrore and, when a log is given, in the log.
    ''' </summary>
    Public Function FILE_WriteAllText(ByVal pPercorso As String, ByVal pTesto As String, Optional ByVal pAccoda As Boolean = False,
                                      Optional ByRef pErrore As String = "", Optional ByVal pEncoding As Encoding = Nothing,
                                      Optional ByRef pLog As List(Of CMessaggio) = Nothing, Optional ByVal pGruppoLog As String = "") As Boolean
        Try
            pErrore = ""
            Dim vCartella As String = Path.GetDirectoryName(pPercorso)
            If vCartella <> "" AndAlso Not Directory.Exists(vCartella) Then Directory.CreateDirectory(vCartella)
            If pEncoding Is Nothing Then pEncoding = New UTF8Encoding(False)
            If pAccoda Then
                File.AppendAllText(pPercorso, If(pTesto, ""), pEncoding)
            Else
                File.WriteAllText(pPercorso, If(pTesto, ""), pEncoding)
            End If
            Return True
        Catch ex As Exception
            pErrore = ex.Message
            If pLog IsNot Nothing Then pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile scrivere il file " & pPercorso & ": " & ex.Message, pGruppoLog))
            Return False
        End Try
    End Function

    ''' <summary>True when the file lies inside the system's temporary folder.</summary>
    Public Function FILE_IsInCartellaTemp(ByVal pPercorso As String) As Boolean
        If String.IsNullOrEmpty(pPercorso) Then Return False
        Dim vTemp As String = Path.GetFullPath(Path.GetTempPath).TrimEnd(Path.DirectorySeparatorChar)
        Dim vFile As String = Path.GetFullPath(pPercorso)
        Return vFile.StartsWith(vTemp & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Deletes the files of a folder (and of its sub-folders with SearchAllSubDirectories),
    ''' creating the folder when missing. Failures go to pLog; True when all went.
    ''' </summary>
    Public Function FILE_PulisciCartella(ByVal pCartella As String, Optional ByVal pRicerca As FileIO.SearchOption = FileIO.SearchOption.SearchTopLevelOnly,
                                         Optional ByRef pLog As List(Of CMessaggio) = Nothing, Optional ByVal pGruppoLog As String = "") As Boolean
        Dim vOk As Boolean = True
        Try
            If Not Directory.Exists(pCartella) Then
                Directory.CreateDirectory(pCartella)
                Return True
            End If
            Dim vOpzione As IO.SearchOption = If(pRicerca = FileIO.SearchOption.SearchAllSubDirectories, IO.SearchOption.AllDirectories, IO.SearchOption.TopDirectoryOnly)
            For Each vFile As String In Directory.GetFiles(pCartella, "*", vOpzione)
                Try
                    File.Delete(vFile)
                Catch ex As Exception
                    vOk = False
                    If pLog IsNot Nothing Then pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile eliminare il file " & vFile & ": " & ex.Message, pGruppoLog))
                End Try
            Next
        Catch ex As Exception
            vOk = False
            If pLog IsNot Nothing Then pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile pulire la cartella " & pCartella & ": " & ex.Message, pGruppoLog))
        End Try
        Return vOk
    End Function

#End Region

#Region "Codice fiscale e partita IVA"

    ''' <summary>
    ''' Checks an Italian fiscal code: 16 characters (person, with the check letter and the
    ''' omocodia substitutions allowed) or, with pAncheNumerico, an 11-digit numeric code of a
    ''' company (checked as a VAT number). pErrore gets the reason when it is not valid.
    ''' </summary>
    Public Function ValidazioneCodiceFiscale(ByVal pCodice As String, Optional ByVal pAncheNumerico As Boolean = False,
                                             Optional ByRef pErrore As String = "") As Boolean
        Dim vCodice As String = If(pCodice, "").Trim.ToUpper.Replace(" ", "")
        pErrore = ""
        If vCodice = "" Then
            pErrore = "Codice fiscale non indicato"
            Return False
        End If
        If vCodice.Length = 11 AndAlso IsNumeric(vCodice) Then
            If Not pAncheNumerico Then
                pErrore = "Il codice fiscale numerico non è ammesso"
                Return False
            End If
            If ValidazionePartitaIVA(vCodice) Then Return True
            pErrore = "Codice fiscale numerico non valido (cifra di controllo errata)"
            Return False
        End If
        If vCodice.Length <> 16 Then
            pErrore = "Il codice fiscale deve essere di 16 caratteri"
            Return False
        End If
        ' Positions of letters (L) and digits (N); a digit may be replaced by an omocodia letter.
        Const cSchema As String = "LLLLLLNNLNNLNNNL"
        Const cOmocodia As String = "LMNPQRSTUV"
        For i As Integer = 0 To 15
            Dim c As Char = vCodice(i)
            If cSchema(i) = "L"c Then
                If c < "A"c OrElse c > "Z"c Then
                    pErrore = "Carattere non valido in posizione " & (i + 1)
                    Return False
                End If
            ElseIf Not Char.IsDigit(c) AndAlso cOmocodia.IndexOf(c) < 0 Then
                pErrore = "Carattere non valido in posizione " & (i + 1)
                Return False
            End If
        Next
        If "ABCDEHLMPRST".IndexOf(vCodice(8)) < 0 Then
            pErrore = "Lettera del mese di nascita non valida"
            Return False
        End If
        Dim vDispari() As Integer = {1, 0, 5, 7, 9, 13, 15, 17, 19, 21, 2, 4, 18, 20, 11, 3, 6, 8, 12, 14, 16, 10, 22, 25, 24, 23}
        Dim vSomma As Integer = 0
        For i As Integer = 0 To 14
            Dim c As Char = vCodice(i)
            Dim vIndice As Integer = If(Char.IsDigit(c), AscW(c) - AscW("0"c), AscW(c) - AscW("A"c))
            If i Mod 2 = 0 Then
                vSomma += vDispari(vIndice)
            Else
                vSomma += vIndice
            End If
        Next
        If ChrW(AscW("A"c) + vSomma Mod 26) <> vCodice(15) Then
            pErrore = "Codice fiscale non valido (carattere di controllo errato)"
            Return False
        End If
        Return True
    End Function

    ''' <summary>Checks an Italian VAT number: 11 digits with the Luhn-style check digit.</summary>
    Public Function ValidazionePartitaIVA(ByVal pPartitaIVA As String) As Boolean
        Dim vCodice As String = If(pPartitaIVA, "").Trim.Replace(" ", "")
        If vCodice.ToUpper.StartsWith("IT") Then vCodice = vCodice.Substring(2)
        If vCodice.Length <> 11 Then Return False
        For Each c As Char In vCodice
            If Not Char.IsDigit(c) Then Return False
        Next
        Dim vSomma As Integer = 0
        For i As Integer = 0 To 9
            Dim vCifra As Integer = AscW(vCodice(i)) - AscW("0"c)
            If i Mod 2 = 1 Then
                vCifra *= 2
                If vCifra > 9 Then vCifra -= 9
            End If
            vSomma += vCifra
        Next
        Return (10 - vSomma Mod 10) Mod 10 = AscW(vCodice(10)) - AscW("0"c)
    End Function

#End Region

#Region "Cifratura"

    ''' <summary>
    ''' Encrypts a text with TripleDES; the key and vector are derived (SHA-256) from pChiave,
    ''' e.g. the owning record's master GUID. Returns Base64.
    ''' </summary>
    Public Function TripleDES_EncryptData(ByVal pTesto As String, ByVal pChiave As String) As String
        Using vDes As TripleDES = CreaTripleDES(pChiave)
            Using vCifratore As ICryptoTransform = vDes.CreateEncryptor
                Dim vDati() As Byte = Encoding.UTF8.GetBytes(If(pTesto, ""))
                Return Convert.ToBase64String(vCifratore.TransformFinalBlock(vDati, 0, vDati.Length))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Dovrebbe decodificare un codice (una password) salvato nella vecchia forma codificata.
    ''' Qui non si decodifica nulla: la codifica è quella propria del programma e le regole del
    ''' progetto vietano di scriverne un decodificatore funzionante. Solleva sempre
    ''' NotSupportedException, così nessun valore viene riscritto con un testo sbagliato.
    ''' </summary>
    Public Function DecodificaCodice(ByVal pCodice As String, Optional ByVal p2 As Boolean = False) As String
        Throw New NotSupportedException("Decodifica dei codici salvati non disponibile in questa versione.")
    End Function

    ''' <summary>
    ''' Decrypts a text written by TripleDES_EncryptData with the same pChiave. A text that is
    ''' not valid Base64 or does not decrypt gives "".
    ''' </summary>
    Public Function TripleDES_DecryptData(ByVal pTestoCifrato As String, ByVal pChiave As String) As String
        If String.IsNullOrEmpty(pTestoCifrato) Then Return ""
        Try
            Using vDes As TripleDES = CreaTripleDES(pChiave)
                Using vDecifratore As ICryptoTransform = vDes.CreateDecryptor
                    Dim vDati() As Byte = Convert.FromBase64String(pTestoCifrato)
                    Return Encoding.UTF8.GetString(vDecifratore.TransformFinalBlock(vDati, 0, vDati.Length))
                End Using
            End Using
        Catch ex As FormatException
            Return ""
        Catch ex As CryptographicException
            Return ""
        End Try
    End Function

    Private Function CreaTripleDES(ByVal pChiave As String) As TripleDES
        Dim vHash() As Byte
        Using vSha As SHA256 = SHA256.Create
            vHash = vSha.ComputeHash(Encoding.UTF8.GetBytes(If(pChiave, "")))
        End Using
        Dim vChiave(23) As Byte
        Dim vVettore(7) As Byte
        Array.Copy(vHash, 0, vChiave, 0, 24)
        Array.Copy(vHash, 24, vVettore, 0, 8)
        Dim vDes As TripleDES = TripleDES.Create
        vDes.Mode = CipherMode.CBC
        vDes.Padding = PaddingMode.PKCS7
        vDes.Key = vChiave
        vDes.IV = vVettore
        Return vDes
    End Function

#End Region

End Module
