Imports System.IO
Imports System.Text
Imports System.Globalization

''' <summary>
''' Common helpers that callers name through FunzioniEStampeBralaTix: currency, lists, logs,
''' shell, folders, XML and small graphics.
''' </summary>
Partial Public Module FunzioniEStampeBralaTix

#Region "Valute e liste"

    ''' <summary>
    ''' An amount as text with the currency's decimals (2 until the program settings are read),
    ''' in the current culture so that the text converts back to the rounded number; with
    ''' bUsaSeparatoreMigliaia the thousands are separated. With pLunghezza the text is
    ''' right-aligned in that many characters filled with pCarattereRiempimento.
    ''' </summary>
    Public Function FormattaValuta(ByVal pImporto As Decimal, Optional ByVal bUsaSeparatoreMigliaia As Boolean = False,
                                   Optional ByVal pLunghezza As Integer = 0, Optional ByVal pCarattereRiempimento As String = " ") As String
        Dim vDecimali As Integer = 2
        If FunzioniFrameWorkMS.GlobParametriInternazionali.Inizializzato Then vDecimali = FunzioniFrameWorkMS.GlobParametriInternazionali.DecimaliValuta
        Dim vTesto As String = Math.Round(pImporto, vDecimali, MidpointRounding.AwayFromZero).ToString(If(bUsaSeparatoreMigliaia, "N", "F") & vDecimali, CultureInfo.CurrentCulture)
        If pLunghezza > 0 AndAlso vTesto.Length < pLunghezza Then
            Dim vCar As Char = " "c
            If Not String.IsNullOrEmpty(pCarattereRiempimento) Then vCar = pCarattereRiempimento(0)
            vTesto = vTesto.PadLeft(pLunghezza, vCar)
        End If
        Return vTesto
    End Function

    ''' <summary>
    ''' Joins the items of a list with the separator; with pApici each item is put between SQL
    ''' quotes (for "in (...)" filters on text columns).
    ''' </summary>
    Public Function ListOf_CreaStringaSeparata(ByVal pLista As IEnumerable, Optional ByVal pSeparatore As String = ",",
                                               Optional ByVal pApici As Boolean = False) As String
        Dim vSb As New StringBuilder
        If pLista Is Nothing Then Return ""
        Dim vPrimo As Boolean = True
        For Each vItem As Object In pLista
            Dim vTesto As String = ""
            If vItem IsNot Nothing AndAlso Not IsDBNull(vItem) Then vTesto = CStr(vItem)
            If pApici Then vTesto = QuotaStringa(vTesto)
            If Not vPrimo Then vSb.Append(pSeparatore)
            vSb.Append(vTesto)
            vPrimo = False
        Next
        Return vSb.ToString
    End Function

    ''' <summary>
    ''' The part of pTesto before (pPrima) or after the first pDelimitatore, ignoring case. When
    ''' the delimiter is missing the whole text is returned with pTuttoSeNonTrovato, else "".
    ''' </summary>
    Public Function Txt_GetSubString(ByVal pTesto As String, ByVal pDelimitatore As String, ByVal pPrima As Boolean,
                                     Optional ByVal pTuttoSeNonTrovato As Boolean = False) As String
        Dim vTesto As String = If(pTesto, "")
        Dim vPos As Integer = -1
        If Not String.IsNullOrEmpty(pDelimitatore) Then vPos = vTesto.IndexOf(pDelimitatore, StringComparison.OrdinalIgnoreCase)
        If vPos < 0 Then
            If pTuttoSeNonTrovato Then Return vTesto
            Return ""
        End If
        If pPrima Then Return vTesto.Substring(0, vPos)
        Return vTesto.Substring(vPos + pDelimitatore.Length)
    End Function

    ''' <summary>An IBAN without spaces or other separators, in capitals.</summary>
    Public Function IBAN_GetPulito(ByVal pIBAN As String) As String
        Dim vSb As New StringBuilder
        For Each c As Char In If(pIBAN, "").ToUpper
            If Char.IsLetterOrDigit(c) Then vSb.Append(c)
        Next
        Return vSb.ToString
    End Function

    ''' <summary>
    ''' Amount in Italian words, as cheques and receipts write it: "milleduecentotrenta/50".
    ''' pImporto may be a number or its text. pMaiuscolo/pMinuscolo choose the case (default
    ''' lower case); pSeparatoreDecimali goes before the cents; the text is cut to pLunghezzaMassima.
    ''' </summary>
    Public Function NumeroInLettere(ByVal pImporto As Object, Optional ByVal pLingua As LanguageEnum = LanguageEnum.langItalian,
                                    Optional ByVal pFormato As EnumStringaImporto = EnumStringaImporto.AllLCase,
                                    Optional ByVal pConDecimali As Boolean = True, Optional ByVal pDecimaliInLettere As Boolean = False,
                                    Optional ByVal pLunghezzaMassima As Integer = 255, Optional ByVal pSeparatoreDecimali As String = "/") As String
        Dim vImporto As Decimal
        If TypeOf pImporto Is String Then
            Dim vTesto As String = CStr(pImporto).Replace("€", "").Replace(" ", "").Trim
            If Not Decimal.TryParse(vTesto, NumberStyles.Number, CultureInfo.CurrentCulture, vImporto) Then
                Decimal.TryParse(vTesto, NumberStyles.Number, CultureInfo.GetCultureInfo("it-IT"), vImporto)
            End If
        ElseIf pImporto IsNot Nothing AndAlso Not IsDBNull(pImporto) Then
            vImporto = CDec(pImporto)
        End If
        vImporto = Math.Round(Math.Abs(vImporto), 2, MidpointRounding.AwayFromZero)
        Dim vInteri As Long = CLng(Decimal.Truncate(vImporto))
        Dim vCentesimi As Integer = CInt((vImporto - vInteri) * 100)

        Dim vRisultato As String = NumeroInLettere_Intero(vInteri)
        If pConDecimali Then
            If pDecimaliInLettere Then
                vRisultato &= pSeparatoreDecimali & NumeroInLettere_Intero(vCentesimi)
            Else
                vRisultato &= pSeparatoreDecimali & vCentesimi.ToString("00")
            End If
        End If
        Select Case pFormato
            Case EnumStringaImporto.AllUCase : vRisultato = vRisultato.ToUpper
            Case EnumStringaImporto.FirstUCase : If vRisultato <> "" Then vRisultato = Char.ToUpper(vRisultato(0)) & vRisultato.Substring(1)
        End Select
        If pLunghezzaMassima > 0 AndAlso vRisultato.Length > pLunghezzaMassima Then vRisultato = vRisultato.Substring(0, pLunghezzaMassima)
        Return vRisultato
    End Function

    Private ReadOnly mUnità() As String = {"zero", "uno", "due", "tre", "quattro", "cinque", "sei", "sette", "otto", "nove", "dieci",
                                           "undici", "dodici", "tredici", "quattordici", "quindici", "sedici", "diciassette", "diciotto", "diciannove"}
    Private ReadOnly mDecine() As String = {"", "", "venti", "trenta", "quaranta", "cinquanta", "sessanta", "settanta", "ottanta", "novanta"}

    ''' <summary>A whole number in Italian words, e.g. 1230 → "milleduecentotrenta".</summary>
    Private Function NumeroInLettere_Intero(ByVal pNumero As Long) As String
        If pNumero < 20 Then Return mUnità(CInt(pNumero))
        Return NumeroInLettere_Gruppi(pNumero)
    End Function

    Private Function NumeroInLettere_Gruppi(ByVal pNumero As Long) As String
        If pNumero = 0 Then Return ""
        If pNumero >= 1000000000L Then
            Dim vMiliardi As Long = pNumero \ 1000000000L
            Return If(vMiliardi = 1, "unmiliardo", NumeroInLettere_Gruppi(vMiliardi) & "miliardi") & NumeroInLettere_Gruppi(pNumero Mod 1000000000L)
        End If
        If pNumero >= 1000000 Then
            Dim vMilioni As Long = pNumero \ 1000000
            Return If(vMilioni = 1, "unmilione", NumeroInLettere_Gruppi(vMilioni) & "milioni") & NumeroInLettere_Gruppi(pNumero Mod 1000000)
        End If
        If pNumero >= 1000 Then
            Dim vMigliaia As Long = pNumero \ 1000
            Return If(vMigliaia = 1, "mille", NumeroInLettere_Gruppi(vMigliaia) & "mila") & NumeroInLettere_Gruppi(pNumero Mod 1000)
        End If
        Dim vTesto As String = ""
        Dim vCentinaia As Integer = CInt(pNumero \ 100)
        Dim vResto As Integer = CInt(pNumero Mod 100)
        If vCentinaia > 0 Then vTesto = If(vCentinaia = 1, "", mUnità(vCentinaia)) & "cento"
        If vResto = 0 Then Return vTesto
        Dim vParteDecine As String
        If vResto < 20 Then
            vParteDecine = mUnità(vResto)
        Else
            Dim vDecina As String = mDecine(vResto \ 10)
            Dim vUnità As Integer = vResto Mod 10
            ' "uno" and "otto" drop the last vowel of the tens: ventuno, trentotto.
            If vUnità = 1 OrElse vUnità = 8 Then vDecina = vDecina.Substring(0, vDecina.Length - 1)
            vParteDecine = vDecina & If(vUnità = 0, "", If(vUnità = 3, "tré", mUnità(vUnità)))
        End If
        ' "cento" drops its last vowel before "otto" and "ottanta": centotto, centottanta.
        If vTesto <> "" AndAlso vParteDecine.StartsWith("ott") Then vTesto = vTesto.Substring(0, vTesto.Length - 1)
        Return vTesto & vParteDecine
    End Function

#End Region

#Region "Log"

    ''' <summary>
    ''' Appends the messages of pOrigine to pDestinazione. With pSvuotaOrigine the origin is
    ''' emptied afterwards (the messages move); with pSenzaDuplicati a message already in the
    ''' destination (same text and group) is not added again.
    ''' </summary>
    Public Sub LOG_CopiaInAltroLog(ByVal pOrigine As List(Of CMessaggio), ByVal pDestinazione As List(Of CMessaggio),
                                   Optional ByVal pSvuotaOrigine As Boolean = False, Optional ByVal pSenzaDuplicati As Boolean = False)
        If pOrigine Is Nothing OrElse pDestinazione Is Nothing OrElse pOrigine Is pDestinazione Then Exit Sub
        For Each vMsg As CMessaggio In pOrigine.ToList
            If pSenzaDuplicati AndAlso LOG_TrovaElemento(pDestinazione, vMsg) IsNot Nothing Then Continue For
            pDestinazione.Add(vMsg)
        Next
        If pSvuotaOrigine Then pOrigine.Clear()
    End Sub

    ''' <summary>The first message of the log with the same text and group as pMessaggio, or Nothing.</summary>
    Public Function LOG_TrovaElemento(ByVal pLog As List(Of CMessaggio), ByVal pMessaggio As CMessaggio) As CMessaggio
        If pMessaggio Is Nothing Then Return Nothing
        Return LOG_TrovaElemento(pLog, pMessaggio.Testo, pMessaggio.Gruppo)
    End Function

    ''' <summary>The first message of the log with this text and group, or Nothing.</summary>
    Public Function LOG_TrovaElemento(ByVal pLog As List(Of CMessaggio), ByVal pTesto As String, Optional ByVal pGruppo As String = "") As CMessaggio
        If pLog Is Nothing Then Return Nothing
        For Each vMsg As CMessaggio In pLog
            If vMsg IsNot Nothing AndAlso vMsg.Testo = If(pTesto, "") AndAlso vMsg.Gruppo = If(pGruppo, "") Then Return vMsg
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The log as plain text, one message a line, each group's heading written once before its
    ''' messages (as frmMessaggio lists them).
    ''' </summary>
    Public Function LOG_GetStringaTesto(ByVal pLog As List(Of CMessaggio)) As String
        Dim vSb As New StringBuilder
        If pLog Is Nothing Then Return ""
        For Each vGruppo As String In pLog.Select(Function(m) m.Gruppo).Distinct
            Dim vGruppoCorrente As String = vGruppo
            If vGruppoCorrente <> "" Then vSb.AppendLine(vGruppoCorrente)
            For Each vMsg As CMessaggio In pLog.Where(Function(m) m.Gruppo = vGruppoCorrente)
                vSb.AppendLine(If(vGruppoCorrente <> "", "    ", "") & vMsg.Testo)
            Next
        Next
        Return vSb.ToString
    End Function

#End Region

#Region "Shell e cartelle"

    ''' <summary>
    ''' Runs a program with its arguments; with pAttendi waits for its end and returns its exit
    ''' code, else its process id. On failure returns -1 with the reason in pErrore.
    ''' </summary>
    Public Function MSShell_Esegui(ByVal pComando As String, Optional ByVal pAttendi As Boolean = False, Optional ByVal pParametri As String = "",
                                   Optional ByVal pStile As AppWinStyle = AppWinStyle.NormalFocus, Optional ByRef pErrore As String = "") As Integer
        pErrore = ""
        Try
            ' Outside Windows a program shipped beside the executable (...\openssl.exe) is the system's program of
            ' the same name when that file is not there (Debian's openssl).
            If Path.DirectorySeparatorChar = "/"c AndAlso pComando IsNot Nothing Then
                pComando = pComando.Replace("\", "/")
                If Not File.Exists(pComando) AndAlso pComando.ToLower.EndsWith(".exe") Then pComando = Path.GetFileNameWithoutExtension(pComando)
            End If
            Dim vInfo As New ProcessStartInfo(pComando, If(pParametri, ""))
            vInfo.UseShellExecute = False
            If pStile = AppWinStyle.Hide Then
                vInfo.CreateNoWindow = True
                vInfo.WindowStyle = ProcessWindowStyle.Hidden
            End If
            Using vProcesso As Process = Process.Start(vInfo)
                If vProcesso Is Nothing Then Return -1
                If pAttendi Then
                    vProcesso.WaitForExit()
                    Return vProcesso.ExitCode
                End If
                Return vProcesso.Id
            End Using
        Catch ex As Exception
            pErrore = ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>Opens a file with the program the system associates with it (xdg-open where there is no shell association).</summary>
    Public Function MSShell_ApriFile(ByVal pFile As String, Optional ByVal pStile As AppWinStyle = AppWinStyle.NormalFocus) As Boolean
        Return MSShell_Apri(pFile)
    End Function

    ''' <summary>Opens a folder in the system's file manager.</summary>
    Public Function MSShell_ApriCartella(ByVal pCartella As String, Optional ByVal pStile As AppWinStyle = AppWinStyle.NormalFocus) As Boolean
        Return MSShell_Apri(pCartella)
    End Function

    Private Function MSShell_Apri(ByVal pPercorso As String) As Boolean
        If String.IsNullOrEmpty(pPercorso) Then Return False
        Try
            If Environment.OSVersion.Platform = PlatformID.Unix OrElse Environment.OSVersion.Platform = PlatformID.MacOSX Then
                Dim vInfo As New ProcessStartInfo("xdg-open", """" & pPercorso.Replace("\", "/") & """")
                vInfo.UseShellExecute = False
                Process.Start(vInfo)
            Else
                Process.Start(New ProcessStartInfo(pPercorso) With {.UseShellExecute = True})
            End If
            Return True
        Catch ex As Exception
            MSMsgBox("Impossibile aprire " & pPercorso & vbCrLf & vbCrLf & ex.Message, Nothing, MsgBoxStyle.Exclamation, Nothing)
            Return False
        End Try
    End Function

    ''' <summary>The user's documents folder.</summary>
    Public Function GetCartellaMyDocument() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
    End Function

    ''' <summary>
    ''' The folder where documents are exported (PDF, Excel, Word), as set on this workstation;
    ''' "" when it is not set or no longer exists.
    ''' </summary>
    Public Function GetPercorsoCartellaEsportazione() As String
        Dim vParametro As CParametroSistema = MainInstaller.GetParametroLocale("Cartelle", "EsportaPDFExcelWord", True, False)
        If vParametro Is Nothing Then Return ""
        Dim vPercorso As String = If(vParametro.ValorePath, "").Trim
        If vPercorso <> "" AndAlso Directory.Exists(vPercorso) Then Return vPercorso
        Return ""
    End Function

    ''' <summary>
    ''' Filter string for open/save dialogs listing the given image extensions
    ''' (e.g. "jpg;png" or a list), plus "all files".
    ''' </summary>
    Public Function DLG_GetFiltroImmagini(ByVal pEstensioni As Object) As String
        Dim vLista As New List(Of String)
        If TypeOf pEstensioni Is String Then
            vLista.AddRange(CStr(pEstensioni).Split(New Char() {";"c, ","c, "|"c, " "c}, StringSplitOptions.RemoveEmptyEntries))
        ElseIf TypeOf pEstensioni Is IEnumerable Then
            For Each vEst As Object In CType(pEstensioni, IEnumerable)
                vLista.Add(CStr(vEst))
            Next
        End If
        Dim vModelli As String = String.Join(";", vLista.Select(Function(e) "*." & e.Trim.TrimStart("*"c).TrimStart("."c)))
        If vModelli = "" Then vModelli = "*.*"
        Return "Immagini (" & vModelli & ")|" & vModelli & "|Tutti i file (*.*)|*.*"
    End Function

#End Region

#Region "Cartella condivisa"

    ''' <summary>
    ''' The shared folder (attachments, signatures, documents) set on this workstation, when it
    ''' exists; "" otherwise. pPercorsoImpostato always receives the path as set (also when it
    ''' is not reachable). With pRichiediSeNonImpostata and no folder set, the user is asked to
    ''' choose it, and the choice is saved in the local parameters.
    ''' </summary>
    Public Function CartellaCondivisa_GetPercorso(Optional ByVal pRichiediSeNonImpostata As Boolean = False,
                                                  Optional ByRef pPercorsoImpostato As String = "") As String
        Dim vParametro As CParametroSistema = MainInstaller.GetParametroLocale("Cartelle", "CartellaCondivisa", True, False)
        pPercorsoImpostato = ""
        If vParametro IsNot Nothing Then pPercorsoImpostato = If(vParametro.ValorePath, "").Trim
        If pPercorsoImpostato = "" AndAlso pRichiediSeNonImpostata AndAlso vParametro IsNot Nothing Then
            Using vDlg As New FolderBrowserDialog
                vDlg.Description = "Cartella condivisa in cui memorizzare allegati, firme grafiche e documenti"
                If vDlg.ShowDialog = DialogResult.OK AndAlso vDlg.SelectedPath <> "" Then
                    vParametro.ValorePath = vDlg.SelectedPath
                    MainController.ParametriLocali.Persisti(False, True, True, False, "")
                    pPercorsoImpostato = vDlg.SelectedPath
                End If
            End Using
        End If
        If pPercorsoImpostato <> "" AndAlso Directory.Exists(pPercorsoImpostato) Then Return pPercorsoImpostato.TrimEnd("\"c, "/"c)
        Return ""
    End Function

    ''' <summary>
    ''' Warns that the shared folder is not set (or, when pPercorso is given, not reachable);
    ''' pPerAllegati says that attachments cannot be stored without it. Nothing is shown when
    ''' pMostra is False.
    ''' </summary>
    Public Sub MsgBox_AvvisoNessunaCartellaCondivisa(Optional ByVal pMostra As Boolean = True, Optional ByVal pPerAllegati As Boolean = False,
                                                    Optional ByVal pPercorso As Object = "")
        If Not pMostra Then Exit Sub
        Dim vPercorso As String = ""
        If pPercorso IsNot Nothing Then vPercorso = CStr(pPercorso)
        Dim vTesto As String
        If vPercorso <> "" Then
            vTesto = "La cartella condivisa impostata su questa postazione:" & vbCrLf & vPercorso & vbCrLf & "non risulta accessibile."
        Else
            vTesto = "Non è stata impostata la cartella condivisa su questa postazione."
        End If
        If pPerAllegati Then vTesto &= vbCrLf & vbCrLf & "Senza la cartella condivisa non è possibile memorizzare gli allegati."
        vTesto &= vbCrLf & vbCrLf & "Verificare questa impostazione nelle opzioni del programma."
        MSMsgBox(vTesto, Nothing, MsgBoxStyle.Exclamation, "CARTELLA CONDIVISA")
    End Sub

    ''' <summary>pPercorso relative to the folder pBase when it lies inside it; the path unchanged otherwise.</summary>
    Public Function GetPercorsoRelativo(ByVal pPercorso As String, ByVal pBase As String) As String
        If String.IsNullOrEmpty(pPercorso) OrElse String.IsNullOrEmpty(pBase) Then Return If(pPercorso, "")
        Dim vBase As String = pBase.TrimEnd("\"c, "/"c)
        If pPercorso.Length > vBase.Length AndAlso pPercorso.StartsWith(vBase, StringComparison.OrdinalIgnoreCase) AndAlso
           (pPercorso(vBase.Length) = "\"c OrElse pPercorso(vBase.Length) = "/"c) Then
            Return pPercorso.Substring(vBase.Length + 1)
        End If
        Return pPercorso
    End Function

    ''' <summary>The path with the shared folder taken off its start (as attachments are stored).</summary>
    Public Function PERCORSO_TogliCartellaCondivisa(ByVal pPercorso As String) As String
        Dim vCartella As String = ""
        CartellaCondivisa_GetPercorso(False, vCartella)
        Return GetPercorsoRelativo(pPercorso, vCartella)
    End Function

    ''' <summary>
    ''' The image stored at pPercorso, a path relative to the shared folder (or a full path);
    ''' Nothing when there is none. The file is not kept open.
    ''' </summary>
    Public Function GetImmagineDaCondivise(ByVal pPercorso As String) As Image
        If String.IsNullOrEmpty(pPercorso) Then Return Nothing
        Dim vFile As String = pPercorso
        If Not Path.IsPathRooted(vFile) Then
            Dim vCartella As String = CartellaCondivisa_GetPercorso(False)
            If vCartella = "" Then Return Nothing
            vFile = Path.Combine(vCartella, pPercorso)
        End If
        If Not File.Exists(vFile) Then Return Nothing
        Try
            Using vFlusso As New MemoryStream(File.ReadAllBytes(vFile))
                Using vImmagine As Image = Image.FromStream(vFlusso)
                    Return New Bitmap(vImmagine)
                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Extensions of the image files accepted as attachments, separated by ';'.</summary>
    Public Function GetListaEstensioniImmagini() As String
        Return "jpg;jpeg;png;bmp;gif;tif;tiff"
    End Function

#End Region

#Region "XML"

    ''' <summary>Inner text of the child element pNome of pNodo; "" when it is missing.</summary>
    Public Function XML_InnerText(ByVal pNodo As Xml.XmlNode, ByVal pNome As String) As String
        If pNodo Is Nothing Then Return ""
        Dim vFiglio As Xml.XmlNode = pNodo.SelectSingleNode(pNome)
        If vFiglio Is Nothing Then Return ""
        Return vFiglio.InnerText
    End Function

    ''' <summary>
    ''' Adds pFiglio under pPadre (imported first when it belongs to another document); with
    ''' pSoloSeNonVuoto an empty child is not added. Returns the added node.
    ''' </summary>
    Public Function XML_AggiungiChild(ByVal pPadre As Xml.XmlNode, ByVal pFiglio As Xml.XmlNode, Optional ByVal pSoloSeNonVuoto As Boolean = False) As Xml.XmlNode
        If pPadre Is Nothing OrElse pFiglio Is Nothing Then Return Nothing
        If pSoloSeNonVuoto AndAlso Not pFiglio.HasChildNodes AndAlso pFiglio.InnerText = "" Then Return Nothing
        Dim vDocumento As Xml.XmlDocument = If(TypeOf pPadre Is Xml.XmlDocument, CType(pPadre, Xml.XmlDocument), pPadre.OwnerDocument)
        Dim vFiglio As Xml.XmlNode = pFiglio
        If vFiglio.OwnerDocument IsNot vDocumento Then vFiglio = vDocumento.ImportNode(pFiglio, True)
        Return pPadre.AppendChild(vFiglio)
    End Function

    ''' <summary>
    ''' Adds under pPadre an element named pNome holding pValore; with pSoloSeNonVuoto nothing is
    ''' added for an empty value. Returns the element.
    ''' </summary>
    Public Function XML_AggiungiNodoNomeValore(ByVal pPadre As Xml.XmlNode, ByVal pNome As String, ByVal pValore As Object,
                                               Optional ByVal pSoloSeNonVuoto As Boolean = False) As Xml.XmlNode
        If pPadre Is Nothing Then Return Nothing
        Dim vValore As String = ""
        If pValore IsNot Nothing AndAlso Not IsDBNull(pValore) Then vValore = CStr(pValore)
        If pSoloSeNonVuoto AndAlso vValore = "" Then Return Nothing
        Dim vDocumento As Xml.XmlDocument = If(TypeOf pPadre Is Xml.XmlDocument, CType(pPadre, Xml.XmlDocument), pPadre.OwnerDocument)
        Dim vNodo As Xml.XmlElement = vDocumento.CreateElement(pNome)
        vNodo.InnerText = vValore
        Return pPadre.AppendChild(vNodo)
    End Function

#End Region

#Region "Grafica e sistema"

    ''' <summary>Plain text of an RTF document (the text itself when it is not RTF).</summary>
    Public Function RTF_ToText(ByVal pRTF As String) As String
        If String.IsNullOrEmpty(pRTF) Then Return ""
        If Not pRTF.TrimStart.StartsWith("{\rtf") Then Return pRTF
        Try
            Using vRtb As New RichTextBox
                vRtb.Rtf = pRTF
                Return vRtb.Text
            End Using
        Catch ex As Exception
            Return pRTF
        End Try
    End Function

    ''' <summary>An icon made from a bitmap (e.g. a form icon from a 16x16 resource image).</summary>
    Public Function BitmapToIcon(ByVal pImmagine As Image) As Icon
        If pImmagine Is Nothing Then Return Nothing
        Using vBitmap As New Bitmap(pImmagine)
            Dim vHandle As IntPtr = vBitmap.GetHicon
            Return CType(Icon.FromHandle(vHandle).Clone, Icon)
        End Using
    End Function

    ''' <summary>Cursor shown over lists that have a context menu.</summary>
    Public Function GetCursoreMouseMenuContestuale() As Cursor
        Return Cursors.Hand
    End Function

    ''' <summary>
    ''' Memory used by this program, in KB: physical (working set), paged and total (private
    ''' bytes). False when the process cannot be read.
    ''' </summary>
    Public Function GetApplicationSizeInMemory(ByRef pFisica As Double, ByRef pPaginata As Double, ByRef pTotale As Double) As Boolean
        Try
            Using vProcesso As Process = Process.GetCurrentProcess
                vProcesso.Refresh()
                pFisica = vProcesso.WorkingSet64 / 1024
                pPaginata = vProcesso.PagedMemorySize64 / 1024
                pTotale = vProcesso.PrivateMemorySize64 / 1024
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>True when the host of the URL (or the host name given) answers a ping.</summary>
    Public Function Ping(ByVal pIndirizzo As String, Optional ByVal pTimeoutMs As Integer = 3000) As Boolean
        If String.IsNullOrEmpty(pIndirizzo) Then Return False
        Dim vHost As String = pIndirizzo
        Dim vUri As Uri = Nothing
        If Uri.TryCreate(pIndirizzo, UriKind.Absolute, vUri) AndAlso vUri.Host <> "" Then vHost = vUri.Host
        Try
            Using vPing As New Net.NetworkInformation.Ping
                Return vPing.Send(vHost, pTimeoutMs).Status = Net.NetworkInformation.IPStatus.Success
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Repaints the active window and its active child after a change of the data shown.</summary>
    Public Sub FORM_Vista_Refresh()
        Dim vForm As Form = Form.ActiveForm
        If vForm Is Nothing Then Exit Sub
        If vForm.ActiveMdiChild IsNot Nothing Then vForm.ActiveMdiChild.Refresh()
        vForm.Refresh()
    End Sub

#End Region

End Module
