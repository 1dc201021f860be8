' Shared helpers for the rest of the program: building and finding DataGridView columns, checking
' user rights, placing a date in a season, editing shortcut files, building fiscal-verification
' log messages, wrapping long text, reading delimited files, converting between lists and arrays,
' and creating a test millesimal table. LOG_AggiungiMessaggio uses Txt_CreaRigheLungheX to turn
' one message into several log entries. FISCALI_CreaMessaggioRisultatoVerificaDati takes its icon
' from FISCALI_GetIconaDaRisultatoVerifica, and FISCALI_AggiornaRisultatoVerificaDati folds
' several outcomes into one. The season checks and DP_GetDataDaStringa build dates from
' day/month/year text. TestMillesimi_GetTabella finds the table that TestMillesimi_CreaTabella
' marks in SysUtils.
Imports System.ComponentModel
Imports Ionic.Zip
Imports System.Text
Imports Microsoft.VisualBasic.FileIO

Partial Public Module FunzioniEStampeBralaTix

#Region "Database"
#End Region

#Region "Funzioni Varie"
    ''' <summary>
    ''' Builds one unbound-to-grid column of the kind in pTipoColonna, bound to the data field
    ''' pNomeCampo. Only one of the four local column variables is ever set, and each later
    ''' If/ElseIf chain applies a setting to that one. The result is Nothing when the column kind
    ''' or, with no custom width, the data type is not handled.
    ''' </summary>
    Public Function DGV_CreaColonna(pNomeCampo As String, _
   pTipoColonna As eChiediConGriglia_TipoColonna, _
   pTipoDato As PerFieldType, _
   pTitolo As String, _
   Optional pReadOnly As Boolean = False, _
   Optional pFormato As String = "", _
   Optional pAllineamento As DataGridViewContentAlignment = DataGridViewContentAlignment.MiddleLeft, _
   Optional pValoreLarghezza As Integer = -1, _
   Optional pTooltip As String = "", _
   Optional pNomeColonna As String = "", _
   Optional pAutoSizeMode As DataGridViewAutoSizeColumnMode = DataGridViewAutoSizeColumnMode.Fill, _
   Optional ByVal pSortMode As DataGridViewColumnSortMode = DataGridViewColumnSortMode.Automatic, _
   Optional ByVal pMassimoNumeroCaratteriTextbox As Int32 = -1) As DataGridViewColumn

        Dim vColonnaTesto As DataGridViewTextBoxColumn = Nothing
        Dim vColonnaCheck As DataGridViewCheckBoxColumn = Nothing
        Dim vColonnaLink As DataGridViewLinkColumn = Nothing
        Dim vColonnaCombo As DataGridViewComboBoxColumn = Nothing

        Dim vLarghezzaColonna As Integer = pValoreLarghezza

        ' Date columns get a plain text box column, so dates show through pFormato rather than a
        ' picker. MaxInputLength applies only to this kind; -1 keeps the grid's own limit.
        Select Case pTipoColonna
            Case eChiediConGriglia_TipoColonna.Testo, eChiediConGriglia_TipoColonna.Data
                vColonnaTesto = New DataGridViewTextBoxColumn
                If pMassimoNumeroCaratteriTextbox <> -1 Then vColonnaTesto.MaxInputLength = pMassimoNumeroCaratteriTextbox
            Case eChiediConGriglia_TipoColonna.CheckBox : vColonnaCheck = New DataGridViewCheckBoxColumn
            Case eChiediConGriglia_TipoColonna.Link : vColonnaLink = New DataGridViewLinkColumn
            Case eChiediConGriglia_TipoColonna.ComboBox : vColonnaCombo = New DataGridViewComboBoxColumn
            Case Else
                If MainController.IsDebugging() Then Stop
                Return Nothing
        End Select
        ' With no pNomeColonna the column keeps the grid's default empty Name, so DGV_GetColonna
        ' can only find it by an empty name.
        If pNomeColonna <> "" Then
            If Not vColonnaTesto Is Nothing Then
                vColonnaTesto.Name = pNomeColonna
            ElseIf Not vColonnaCheck Is Nothing Then
                vColonnaCheck.Name = pNomeColonna
            ElseIf Not vColonnaLink Is Nothing Then
                vColonnaLink.Name = pNomeColonna
            ElseIf Not vColonnaCombo Is Nothing Then
                vColonnaCombo.Name = pNomeColonna
            End If
        End If

        If Not vColonnaTesto Is Nothing Then
            vColonnaTesto.SortMode = pSortMode
        ElseIf Not vColonnaCheck Is Nothing Then
            vColonnaCheck.SortMode = pSortMode
        ElseIf Not vColonnaLink Is Nothing Then
            vColonnaLink.SortMode = pSortMode
        ElseIf Not vColonnaCombo Is Nothing Then
            vColonnaCombo.SortMode = pSortMode
        End If

        ' With no custom width, the data type picks a FillWeight: text 100, integer or currency
        ' 30, date 40, boolean 20. In a Fill grid, a text column next to an integer column takes
        ' about 100/130 of the free width. This weight is set even when pAutoSizeMode is not Fill.
        If vLarghezzaColonna = -1 Then 'Se non c'è una larghezza custom, assegnamo una larghezza
            Select Case pTipoDato
                Case PerFieldType.ftString
                    If vLarghezzaColonna = -1 Then vLarghezzaColonna = 100
                Case PerFieldType.ftInteger, PerFieldType.ftCurrency
                    If vLarghezzaColonna = -1 Then vLarghezzaColonna = 30
                Case PerFieldType.ftDateTime, PerFieldType.ftDate
                    If vLarghezzaColonna = -1 Then vLarghezzaColonna = 40
                Case PerFieldType.ftBoolean, PerFieldType.ftStrBool
                    If vLarghezzaColonna = -1 Then vLarghezzaColonna = 20
                Case Else
                    'Se non è settato niente, blocchiamo
                    If MainController.IsDebugging() Then Stop
                    Return Nothing
            End Select
            If Not vColonnaTesto Is Nothing Then
                vColonnaTesto.FillWeight = vLarghezzaColonna
            ElseIf Not vColonnaCheck Is Nothing Then
                vColonnaCheck.FillWeight = vLarghezzaColonna
            ElseIf Not vColonnaLink Is Nothing Then
                vColonnaLink.FillWeight = vLarghezzaColonna
            ElseIf Not vColonnaCombo Is Nothing Then
                vColonnaCombo.FillWeight = vLarghezzaColonna
            End If
        Else
            ' A custom width is a relative FillWeight in Fill mode and a pixel Width in any other
            ' mode. For example, 150 with mode None gives a column 150 pixels wide.
            If pAutoSizeMode = DataGridViewAutoSizeColumnMode.Fill Then
                If Not vColonnaTesto Is Nothing Then
                    vColonnaTesto.FillWeight = vLarghezzaColonna
                ElseIf Not vColonnaCheck Is Nothing Then
                    vColonnaCheck.FillWeight = vLarghezzaColonna
                ElseIf Not vColonnaLink Is Nothing Then
                    vColonnaLink.FillWeight = vLarghezzaColonna
                ElseIf Not vColonnaCombo Is Nothing Then
                    vColonnaCombo.FillWeight = vLarghezzaColonna
                End If
            Else
                If Not vColonnaTesto Is Nothing Then
                    vColonnaTesto.Width = vLarghezzaColonna
                ElseIf Not vColonnaCheck Is Nothing Then
                    vColonnaCheck.Width = vLarghezzaColonna
                ElseIf Not vColonnaLink Is Nothing Then
                    vColonnaLink.Width = vLarghezzaColonna
                ElseIf Not vColonnaCombo Is Nothing Then
                    vColonnaCombo.Width = vLarghezzaColonna
                End If
            End If
        End If
        ' Read-only columns get the system control background and editable ones the window
        ' background, so users can tell the two apart.
        If Not vColonnaTesto Is Nothing Then
            vColonnaTesto.HeaderText = pTitolo
            vColonnaTesto.AutoSizeMode = pAutoSizeMode
            vColonnaTesto.DataPropertyName = pNomeCampo
            vColonnaTesto.DefaultCellStyle.Alignment = pAllineamento
            vColonnaTesto.DefaultCellStyle.Format = pFormato
            vColonnaTesto.ReadOnly = pReadOnly
            vColonnaTesto.ToolTipText = pTooltip
            If pReadOnly Then
                vColonnaTesto.DefaultCellStyle.BackColor = SystemColors.Control
            Else
                vColonnaTesto.DefaultCellStyle.BackColor = SystemColors.Window
            End If
            Return vColonnaTesto
        ElseIf Not vColonnaCheck Is Nothing Then
            vColonnaCheck.HeaderText = pTitolo
            vColonnaCheck.AutoSizeMode = pAutoSizeMode
            vColonnaCheck.DataPropertyName = pNomeCampo
            vColonnaCheck.DefaultCellStyle.Alignment = pAllineamento
            vColonnaCheck.DefaultCellStyle.Format = pFormato
            vColonnaCheck.ReadOnly = pReadOnly
            vColonnaCheck.ToolTipText = pTooltip
            If pReadOnly Then
                vColonnaCheck.DefaultCellStyle.BackColor = SystemColors.Control
            Else
                vColonnaCheck.DefaultCellStyle.BackColor = SystemColors.Window
            End If
            Return vColonnaCheck
        ElseIf Not vColonnaLink Is Nothing Then
            vColonnaLink.HeaderText = pTitolo
            vColonnaLink.AutoSizeMode = pAutoSizeMode
            vColonnaLink.DataPropertyName = pNomeCampo
            vColonnaLink.DefaultCellStyle.Alignment = pAllineamento
            vColonnaLink.DefaultCellStyle.Format = pFormato
            vColonnaLink.ReadOnly = pReadOnly
            vColonnaLink.ToolTipText = pTooltip
            If pReadOnly Then
                vColonnaLink.DefaultCellStyle.BackColor = SystemColors.Control
            Else
                vColonnaLink.DefaultCellStyle.BackColor = SystemColors.Window
            End If
            Return vColonnaLink
        ElseIf Not vColonnaCombo Is Nothing Then
            vColonnaCombo.HeaderText = pTitolo
            vColonnaCombo.AutoSizeMode = pAutoSizeMode
            vColonnaCombo.DataPropertyName = pNomeCampo
            vColonnaCombo.DefaultCellStyle.Alignment = pAllineamento
            vColonnaCombo.DefaultCellStyle.Format = pFormato
            vColonnaCombo.ReadOnly = pReadOnly
            vColonnaCombo.ToolTipText = pTooltip
            If pReadOnly Then
                vColonnaCombo.DefaultCellStyle.BackColor = SystemColors.Control
            Else
                vColonnaCombo.DefaultCellStyle.BackColor = SystemColors.Window
            End If
            Return vColonnaCombo
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the first column whose Name matches pNomeColonna ignoring case, or Nothing when none
    ''' matches. A Nothing pNomeColonna throws at ToLower.
    ''' </summary>
    Public Function DGV_GetColonna(ByRef pDGV As DataGridView, pNomeColonna As String) As DataGridViewColumn
        Dim vNome As String = pNomeColonna.ToLower
        For Each vColonna As DataGridViewColumn In pDGV.Columns
            If vColonna.Name.ToLower = vNome Then Return vColonna
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Same lookup as DGV_GetColonna, but on the bound data field name. An empty pPropertyName
    ''' matches the first column with no DataPropertyName.
    ''' </summary>
    Public Function DGV_GetColonnaDaPropertyName(ByRef pDGV As DataGridView, pPropertyName As String) As DataGridViewColumn
        Dim vPropertyName As String = pPropertyName.ToLower
        For Each vColonna As DataGridViewColumn In pDGV.Columns
            If vColonna.DataPropertyName.ToLower = vPropertyName Then Return vColonna
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Checks the exact runtime type, so an instance of a subclass of pTipo gives False, and
    ''' Nothing always gives False.
    ''' </summary>
    Public Function IsType(ByRef pOggetto As Object, pTipo As Type) As Boolean
        If Not pOggetto Is Nothing AndAlso pOggetto.GetType() Is pTipo Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Checks pDiritto for pUtente, or for the current user when none is given. On refusal it hides
    ''' pFormDaNascondere, even if no message is shown. The optional message names the user and the
    ''' right's display name. It returns False.
    ''' </summary>
    Public Function Utente_IsAbilitato(pDiritto As eDirittiUtente, Optional ByVal pUtente As CUtente = Nothing, Optional ByVal pFormDaNascondere As Form = Nothing, Optional ByVal pMostraMessaggio As Boolean = True) As Boolean
        Dim vUtente As CUtente = pUtente

        If vUtente Is Nothing Then vUtente = MainController.LinkUtenteCorrente

        If vUtente.IsDirittoAttivo(pDiritto) Then
            Return True
        Else
            If Not pFormDaNascondere Is Nothing Then pFormDaNascondere.Visible = False
            If pMostraMessaggio Then
                MSMsgBox("Utente: " & vUtente.GetUsernameNonVuoto & vbCrLf & vbCrLf & _
                         "Operazione non abilitata: " & Enum_GetNomeItem(GetType(eDirittiUtente), CInt(pDiritto), False, " ", True), Nothing, MsgBoxStyle.Exclamation, Nothing)
            End If
            Return False
        End If
    End Function
    ''' <summary>
    ''' The four season checks use fixed day/month boundaries that meet without gaps: spring
    ''' 20/03–20/06, summer 21/06–22/09, autumn 23/09–20/12, winter 21/12–19/03. Any date falls in
    ''' exactly one of them.
    ''' </summary>
    Public Function DATA_IsPrimavera(pData As Date) As Boolean
        If IsDate(pData) Then
            ' The literal is converted to Date under the current culture, so it is read as
            ' day/month/year. The upper bound is compared on the date part only, so a value with a
            ' time of day on the last day of the season still falls inside it.
            Dim vPrimoGiorno As Date = "20/03/" & pData.Year
            Dim vUltimoGiorno As Date = "20/06/" & pData.Year

            If vPrimoGiorno <= pData AndAlso pData.Date <= vUltimoGiorno Then Return True
        End If
        Return False
    End Function
    Public Function DATA_IsEstate(pData As Date) As Boolean
        If IsDate(pData) Then
            Dim vPrimoGiorno As Date = "21/06/" & pData.Year
            Dim vUltimoGiorno As Date = "22/09/" & pData.Year

            If vPrimoGiorno <= pData AndAlso pData.Date <= vUltimoGiorno Then Return True
        End If
        Return False
    End Function
    Public Function DATA_IsAutunno(pData As Date) As Boolean
        If IsDate(pData) Then
            Dim vPrimoGiorno As Date = "23/09/" & pData.Year
            Dim vUltimoGiorno As Date = "20/12/" & pData.Year

            If vPrimoGiorno <= pData AndAlso pData.Date <= vUltimoGiorno Then Return True
        End If
        Return False
    End Function
    Public Function DATA_IsInverno(pData As Date) As Boolean
        If IsDate(pData) Then
            Dim vAnnoInizio As Integer = pData.Year
            ' Winter crosses the new year. A date in January to March is measured against the
            ' winter that began in December of the year before. A date in March after the 19th
            ' fails the upper bound. A December date before the 21st fails the lower bound of the
            ' winter starting that year.
            If pData.Month <= 3 Then vAnnoInizio -= 1
            Dim vPrimoGiorno As Date = "21/12/" & vAnnoInizio
            Dim vUltimoGiorno As Date = "19/03/" & vAnnoInizio + 1

            If vPrimoGiorno <= pData AndAlso pData.Date <= vUltimoGiorno Then Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' CreateShortcut opens the .lnk file at pPercorsoShortcut if it exists, or starts a new one in
    ''' memory. Only target and description change; Save writes the file, keeping its other
    ''' settings.
    ''' </summary>
    Public Sub ShortCut_Edit(pPercorsoShortcut As String, pNuovoTarget As String, pNuovaDescrizione As String)
        Dim WshShell As New IWshRuntimeLibrary.WshShell
        Dim vShortcut As IWshRuntimeLibrary.IWshShortcut = WshShell.CreateShortcut(pPercorsoShortcut)

        vShortcut.TargetPath = pNuovoTarget
        vShortcut.Description = pNuovaDescrizione
        vShortcut.Save()
    End Sub

    ''' <summary>
    ''' True only for an assigned collection holding at least one item.
    ''' </summary>
    Public Function COLL_IsNotEmpty(ByRef pColl As CPerCollection) As Boolean
        If Not pColl Is Nothing AndAlso pColl.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Shows all non-empty contacts of the record in one message box, one "type value" pair per
    ''' line. Nothing happens when the record is not assigned.
    ''' </summary>
    Public Sub MNU_RECAPITI_Mostra(ByRef pAnagrafica As CAnagrafica)
        If Not AssignedAndSet(pAnagrafica) Then Return
        Dim vRecapiti As String = ""

        For Each vRecapito As CRecapito In Recapiti_GetPerTipo(pAnagrafica.Recapiti, "", False, False, False, False)
            If vRecapito.ValoreVoce <> "" Then
                vRecapiti = Txt_ConcatenaStringa(vRecapiti, vRecapito.LinkTipoRecapito.Valore & " " & vRecapito.ValoreVoce, vbCrLf, False)
            End If
        Next
        ' The fallback text makes the message box appear even for a record with no contacts.
        If vRecapiti = "" Then vRecapiti = " (nessun recapito)"

        If vRecapiti <> "" Then MSMsgBox(vRecapiti, Nothing, MsgBoxStyle.Information, Nothing)
    End Sub

    ''' <summary>
    ''' Builds the log group label as "code - short description - C.F. fiscal code" from the
    ''' building record.
    ''' </summary>
    Public Function FISCALI_GetGruppoLogCondominio(ByRef pCondominio As CCondominio) As String
        Return pCondominio.Codice & " - " & pCondominio.SysDescrizioneBreve & " - C.F. " & pCondominio.CodiceFiscale
    End Function
    ''' <summary>
    ''' Starts from pTestoBase and adds a fixed sentence for the outcome with ": " as the separator.
    ''' It sets the icon matching that outcome, so the text and icon of one message always agree.
    ''' </summary>
    Public Function FISCALI_CreaMessaggioRisultatoVerificaDati(pRisultato As eFiscali_RisultatoVerificaDati, pTestoBase As String, pGruppoLog As String) As CMessaggio
        Dim vImmagine As Image = Nothing
        Dim vMsgLog As New CMessaggio(vImmagine, pTestoBase, pGruppoLog, "", False)

        Select Case pRisultato
            Case eFiscali_RisultatoVerificaDati.NonElaborato
                vMsgLog.Testo = Txt_ConcatenaStringa(vMsgLog.Testo, "La verifica dei dati non è stata effettuata", ": ", False)
                vMsgLog.Icona = FISCALI_GetIconaDaRisultatoVerifica(pRisultato)
            Case eFiscali_RisultatoVerificaDati.Ok
                vMsgLog.Testo = Txt_ConcatenaStringa(vMsgLog.Testo, "I dati sono stati verificati con successo", ": ", False)
                vMsgLog.Icona = FISCALI_GetIconaDaRisultatoVerifica(pRisultato)
            Case eFiscali_RisultatoVerificaDati.Warning
                vMsgLog.Testo = Txt_ConcatenaStringa(vMsgLog.Testo, "Sono presenti avvisi - i dati potrebbero essere accettati ugualmente dall'A.d.E.", ": ", False)
                vMsgLog.Icona = FISCALI_GetIconaDaRisultatoVerifica(pRisultato)
            Case eFiscali_RisultatoVerificaDati.ProbabileErrore
                vMsgLog.Testo = Txt_ConcatenaStringa(vMsgLog.Testo, "Sono presenti anomalie - i dati verranno sottoposti a verifica da parte dell'A.d.E.", ": ", False)
                vMsgLog.Icona = FISCALI_GetIconaDaRisultatoVerifica(pRisultato)
            Case eFiscali_RisultatoVerificaDati.Errore
                vMsgLog.Testo = Txt_ConcatenaStringa(vMsgLog.Testo, "Sono presenti errori - i dati non possono essere inviati all'A.d.E.", ": ", False)
                vMsgLog.Icona = FISCALI_GetIconaDaRisultatoVerifica(pRisultato)
            Case Else
                If MainController.IsDebugging Then Stop
                vMsgLog.Testo = Txt_ConcatenaStringa(vMsgLog.Testo, "Risultato non previsto: si consiglia di non inviare i dati all'A.d.E.", ": ", False)
                vMsgLog.Icona = FISCALI_GetIconaDaRisultatoVerifica(pRisultato)
        End Select

        Return vMsgLog
    End Function
    ''' <summary>
    ''' Maps each verification outcome to a 16-pixel list icon. An outcome not listed gets the error
    ''' icon.
    ''' </summary>
    Public Function FISCALI_GetIconaDaRisultatoVerifica(pRisultato As eFiscali_RisultatoVerificaDati) As Image
        Select Case pRisultato
            Case eFiscali_RisultatoVerificaDati.NonElaborato
                Return My.Resources.Lvw_Warning16
            Case eFiscali_RisultatoVerificaDati.Ok
                Return My.Resources.Lvw_Ok16
            Case eFiscali_RisultatoVerificaDati.Warning
                Return My.Resources.Lvw_OkParziale16
            Case eFiscali_RisultatoVerificaDati.ProbabileErrore
                Return My.Resources.Lvw_WarningRed16
            Case eFiscali_RisultatoVerificaDati.Errore
                Return My.Resources.Lvw_Errore16
            Case Else
                If MainController.IsDebugging Then Stop
                Return My.Resources.Lvw_Errore16
        End Select
    End Function
    ''' <summary>
    ''' Keeps whichever outcome has the greater underlying value. Calling it after each check leaves
    ''' the highest value seen, so results must rise in value with severity.
    ''' </summary>
    Public Sub FISCALI_AggiornaRisultatoVerificaDati(ByRef pRisultatoAttuale As eFiscali_RisultatoVerificaDati, ByVal pRisultatoDaAssegnare As eFiscali_RisultatoVerificaDati)
        If pRisultatoDaAssegnare > pRisultatoAttuale Then pRisultatoAttuale = pRisultatoDaAssegnare
    End Sub
    ''' <summary>
    ''' Adds pMessaggio to pLog as one or more entries. Its text is split at CR and LF, and each
    ''' piece is wrapped to about pNumeroMassimoCaratteri characters. Each resulting line becomes a
    ''' new CMessaggio carrying the original's group, object, tag, colours and equivalence data. A
    ''' Nothing message adds nothing.
    ''' </summary>
    Public Sub LOG_AggiungiMessaggio(ByRef pLog As List(Of CMessaggio), ByRef pMessaggio As CMessaggio, Optional ByVal pNumeroMassimoCaratteri As Integer = 100, Optional ByVal pOpzioni As StringSplitOptions = StringSplitOptions.RemoveEmptyEntries, Optional ByVal pIndiceInserimento As Integer = -1)
        If pMessaggio Is Nothing Then Exit Sub

        Dim vNuovoMessaggio As CMessaggio = Nothing
        Dim vRighe As List(Of String)
        Dim vTesto As String
        ' Wrapping allows 10% slack: with the default of 100 characters, the tolerance is 10.
        Dim vTolleranza As Integer = CInt(pNumeroMassimoCaratteri * 0.1)
        Dim vPrimaRiga As Boolean = True
        Dim vIndiceInserimento As Integer = pIndiceInserimento
        Dim vRandom As String = New Random().Next(0, 99999999)

        ' One sequence reference is shared by every entry made in this call, so the entries can be
        ' grouped later. It is the random number plus the log count, kept as text: 1234 with 5
        ' entries already logged gives "1239".
        vRandom = CDbl(vRandom) + pLog.Count

        For Each vRigaMsg As String In pMessaggio.Testo.Split(New String() {vbCr, vbLf}, pOpzioni)
            vRighe = Txt_CreaRigheLungheX(vRigaMsg, pNumeroMassimoCaratteri, vTolleranza, pOpzioni, False)
            Dim vNumeroRighe As Integer = vRighe.Count
            For vIndiceRiga As Integer = 0 To vNumeroRighe - 1
                vTesto = vRighe(vIndiceRiga)
                vNuovoMessaggio = New CMessaggio(Nothing, vTesto, pMessaggio.Gruppo, pMessaggio.Tipo, pMessaggio.Bold)
                vNuovoMessaggio.Oggetto = pMessaggio.Oggetto
                vNuovoMessaggio.TAG = pMessaggio.TAG

                vNuovoMessaggio.RiferimentoSequenza = vRandom

                ' Icon and amount go only on the very first entry of the whole message, so totals
                ' and icons are not repeated on continuation lines.
                If vPrimaRiga Then
                    vNuovoMessaggio.Icona = pMessaggio.Icona
                    vNuovoMessaggio.Importo = pMessaggio.Importo
                End If
                vNuovoMessaggio.PosizioneGruppo = pMessaggio.PosizioneGruppo
                vNuovoMessaggio.SeparatorePagina = pMessaggio.SeparatorePagina
                vNuovoMessaggio.GruppoInStampa = pMessaggio.GruppoInStampa
                vNuovoMessaggio.Backcolor = pMessaggio.Backcolor
                vNuovoMessaggio.InizializzaEquivalenza(pMessaggio.Identificativo, pMessaggio.Origine, pMessaggio.ClasseEquivalenza, pMessaggio.Oggetto)
                vNuovoMessaggio.Categoria = pMessaggio.Categoria

                ' Marks the last wrapped line of each source line, not only the last entry of the
                ' whole message.
                vNuovoMessaggio.UltimoDellaSequenza = (vIndiceRiga = vNumeroRighe - 1)

                ' With an insertion index, the entries go in one after another from that index,
                ' keeping their order. Otherwise they are appended.
                If pIndiceInserimento = -1 Then
                    pLog.Add(vNuovoMessaggio)
                Else
                    pLog.Insert(vIndiceInserimento, vNuovoMessaggio)
                    vIndiceInserimento += 1
                End If

                vPrimaRiga = False

                vNuovoMessaggio.RiferimentiAggiuntivi = pMessaggio.RiferimentiAggiuntivi
            Next
        Next
    End Sub
    ''' <summary>
    ''' Reads a delimited text file into one string array of fields per line, using pSeparatore as
    ''' the delimiter.
    ''' </summary>
    Public Function LeggiFileCSV(pFile As String, pSeparatore As String, Optional ByVal pEncoding As Encoding = Nothing) As List(Of String())
        Dim vCollezione As New List(Of String())
        Dim vEncoding As Encoding = pEncoding

        ' With no encoding given, the file is read with the system's default ANSI code page.
        If vEncoding Is Nothing Then vEncoding = Encoding.Default

        Try
            Using vFile As New TextFieldParser(pFile, vEncoding)
                vFile.TextFieldType = FieldType.Delimited
                vFile.SetDelimiters(pSeparatore)
                Do While Not vFile.EndOfData
                    Try
                        vCollezione.Add(vFile.ReadFields())
                    Catch ex As MalformedLineException
                        If MainController.IsDebugging Then Stop
                    End Try
                Loop
            End Using
        Catch ex As Exception

        End Try

        Return vCollezione
    End Function

    ''' <summary>
    ''' Resizes pVettoreDaRiempire to the list's length and copies the items in order.
    ''' </summary>
    Public Sub LISTOF_EsportaInVettore(ByRef pListaOrigine As List(Of String), ByRef pVettoreDaRiempire() As String)
        Dim vCount As Integer = pListaOrigine.Count

        ' An empty list leaves the array as it was, neither resized nor cleared.
        If vCount <= 0 Then Exit Sub

        ReDim pVettoreDaRiempire(vCount - 1)
        For vX As Integer = 0 To vCount - 1
            pVettoreDaRiempire(vX) = pListaOrigine(vX)
        Next
    End Sub
    ''' <summary>
    ''' Splits pTesto into lines of roughly pNumeroMassimoCaratteri, preferring to break at spaces.
    ''' For example, with a maximum of 10 and tolerance 1, "aaaa bbbbbb cc" gives "aaaa bbbbbb" and
    ''' " cc". The first break uses the space at index 11, which is within maximum plus tolerance.
    ''' The next line keeps the leading space where the cut was made.
    ''' </summary>
    Public Function Txt_CreaRigheLungheX(ByRef pTesto As String, Optional pNumeroMassimoCaratteri As Integer = 100, Optional pTolleranza As Integer = -1, Optional ByVal pOpzioni As StringSplitOptions = StringSplitOptions.RemoveEmptyEntries, Optional ByVal pMantieniACapo As Boolean = False) As List(Of String)
        Dim vLista As New List(Of String)
        Dim vRestante, vSezione As String
        Dim vPos As Integer
        Dim vPrimaDellaRiga As Boolean = True
        Dim vTolleranza As Integer = pTolleranza

        For Each vRigaMsg As String In pTesto.Split(New String() {vbCr, vbLf}, pOpzioni)
            ' When keeping line breaks and the text has more than one source line, each line gets
            ' a CRLF appended. The break then travels with the last wrapped piece of that line.
            If pMantieniACapo AndAlso pTesto.Split(New String() {vbCr, vbLf}, pOpzioni).GetUpperBound(0) > 0 Then
                vRigaMsg &= vbCrLf
            End If

            ' An empty source line adds no output, so blank lines vanish.
            If vRigaMsg = "" AndAlso (vPrimaDellaRiga OrElse vRigaMsg.Trim = "") Then Continue For

            vRestante = vRigaMsg

            ' The default tolerance is 10% of the maximum. It is set once, on the first line, and
            ' reused for the rest.
            If vTolleranza = -1 Then vTolleranza = CInt(pNumeroMassimoCaratteri * 0.1)

            Do
                vSezione = vRestante

                ' Breaks at the first space from the maximum onward if it is within the tolerance.
                ' Otherwise it breaks at the last space before the maximum. With no usable space,
                ' it cuts one character before the maximum.
                If vRestante.Length > pNumeroMassimoCaratteri OrElse vRestante.Length - pNumeroMassimoCaratteri > vTolleranza Then
                    vPos = vRestante.IndexOf(" ", (pNumeroMassimoCaratteri - 1))
                    If vPos = -1 Or vPos > pNumeroMassimoCaratteri + vTolleranza Then
                        vPos = vRestante.Substring(0, pNumeroMassimoCaratteri).LastIndexOf(" ")
                        If vPos <= 0 Then vPos = (pNumeroMassimoCaratteri - 1)
                    End If

                    vSezione = vRestante.Substring(0, vPos)
                End If

                vRestante = vRestante.Substring(vSezione.Length)

                ' A leftover shorter than the tolerance is joined to the current line, so a line
                ' can run slightly past the maximum rather than leaving a tiny fragment.
                If vRestante <> "" AndAlso vRestante.Length < vTolleranza Then
                    vSezione &= vRestante
                    vRestante = ""
                End If

                vLista.Add(vSezione)

                vPrimaDellaRiga = False
            Loop Until vRestante = ""
        Next

        Return vLista
    End Function

    ''' <summary>
    ''' Cuts pTesto into fixed pieces of pNumeroMassimoCaratteri without regard to words. 250
    ''' characters with a limit of 100 give pieces of 100, 100 and 50. An empty text gives an empty
    ''' list.
    ''' </summary>
    Public Function Txt_Spezza(ByRef pTesto As String, Optional pNumeroMassimoCaratteri As Integer = 100) As List(Of String)
        Dim vLista As New List(Of String)
        Dim vRestante As String
        Dim vSezione As String

        vRestante = pTesto

        Do Until vRestante = ""
            If vRestante.Length <= pNumeroMassimoCaratteri Then
                vSezione = vRestante
                vRestante = ""
            Else
                vSezione = vRestante.Substring(0, pNumeroMassimoCaratteri)
                vRestante = vRestante.Substring(pNumeroMassimoCaratteri)
            End If

            vLista.Add(vSezione)
        Loop

        Return vLista
    End Function
    ''' <summary>
    ''' Maps a payment check code to a list icon. "ND" and any unknown code give no icon.
    ''' </summary>
    Public Function PAGAMENTO_GetIconaStatoVerifica(pCatalogo As CCatalogo) As Bitmap
        Select Case pCatalogo.Valore
            Case "?" : Return My.Resources.Lvw_Warning16
            Case "ERR" : Return My.Resources.Lvw_Errore16
            Case "ND" : Return Nothing
            Case "OK" : Return My.Resources.Lvw_Ok16
            Case Else
                If MainController.IsDebugging Then Stop
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Appends each array item, trimmed, to the given list.
    ''' </summary>
    Public Sub ListOf_ImportaDaVettore(ByRef pListaDaRiempire As List(Of String), ByRef pVettore() As String)
        For Each vPunto As String In pVettore
            pListaDaRiempire.Add(vPunto.Trim)
        Next
    End Sub
    ''' <summary>
    ''' Each trimmed item is converted with CInt, so a non-numeric item throws and leaves the items
    ''' before it already added.
    ''' </summary>
    Public Sub ListOf_ImportaDaVettore(ByRef pListaDaRiempire As List(Of Integer), ByRef pVettore() As String)
        For Each vPunto As String In pVettore
            pListaDaRiempire.Add(CInt(vPunto.Trim))
        Next
    End Sub

    ''' <summary>
    ''' Returns a new list of the trimmed items instead of filling an existing one.
    ''' </summary>
    Public Function ListOf_ImportaDaVettore(ByRef pVettore() As String) As List(Of String)
        Dim vLista As New List(Of String)

        For Each vPunto As String In pVettore
            vLista.Add(vPunto.Trim)
        Next

        Return vLista
    End Function
    ''' <summary>
    ''' Reads an 8-character yyyyMMdd string by rearranging it into day/month/year text and
    ''' converting that under the current culture. Any other length or Nothing gives the default
    ''' Date, the minimum value.
    ''' </summary>
    Public Function DP_GetDataDaStringa(pData As String) As Date
        Dim vData As Date = Nothing
        If Not pData Is Nothing AndAlso pData.Length = 8 Then
            vData = pData.Substring(6, 2) & "/" & pData.Substring(4, 2) & "/" & pData.Substring(0, 4)
        End If
        Return vData
    End Function

    ''' <summary>
    ''' Picks the first building, ordered by Attivo then id, that has an exercise with Attivo 'N'
    ''' and at least one person quota. Exercises are taken in start-date order. It saves a
    ''' millesimal table there with one line for the first quota's unit and returns it, or Nothing
    ''' if no such exercise exists.
    ''' </summary>
    Private Function TestMillesimi_CreaTabella() As CTabellaMillesimale
        Dim vEserc As CEsercizio = Nothing
        Dim vCol As New CPerCollection(GetType(CCondominio), Nothing, Nothing)
        vCol.ListaOrdinamenti.Add("Attivo")
        vCol.ListaOrdinamenti.Add("id")
        vCol.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
        For Each vCond As CCondominio In vCol
            Dim vEsercizi As New CPerCollection(GetType(CEsercizio), Nothing, Nothing)
            ' Filters exercises to this building and to those whose Attivo field is 'N'.
            vEsercizi.ListaCondizioni.AggiungiFiltro("", "Id_Condominio", " = ", CStr(vCond.Id), "", True, " AND ", "", "", Nothing, Nothing)
            vEsercizi.ListaCondizioni.AggiungiFiltro("", "Attivo", " = ", "'N'", "", True, " AND ", "", "", Nothing, Nothing)
            vEsercizi.ListaOrdinamenti.Add("Data_Inizio")
            vEsercizi.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
            For Each vE As CEsercizio In vEsercizi
                If vE.QuotePersona.Count > 0 Then
                    vEserc = vE
                    Exit For
                End If
            Next
            ' vEserc lives outside the loop, so once found it also stops the outer loop over
            ' buildings.
            If AssignedAndSet(vEserc) Then Exit For
        Next

        If AssignedAndSet(vEserc) Then
            Dim vQP As CQuotaPersona = vEserc.QuotePersona(0)
            Dim vTabella As New CTabellaMillesimale
            vTabella.LinkEsercizio = vEserc
            vTabella.Descrizione = "*** TEST - Creata da " & MainInstaller.Applicazione_GetNome & " (non cancellare) ***"
            vTabella.Codice = "TEST"
            ' The SysUtils marker is how TestMillesimi_GetTabella finds this table again.
            vTabella.SysUtils = "_TEST_MILLESIMI_"

            ' Takes the first table type whose Valore equals the millesimi type; this throws if
            ' the global collection has none.
            vTabella.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiTabelleMillesimale").TrovaDalValoreDelCampo("Valore", eTipoTabellaMillesimale.eTTM_Millesimi, "", False).Item(0)
            Dim vLinea2 As CMillesimiUI = vTabella.Millesimi.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
            vLinea2.LinkUI = vQP.LinkUI
            vLinea2.DataInizio = vEserc.DataInizio
            vLinea2.DataFine = vEserc.DataFine
            vLinea2.Millesimi = 999.99
            vLinea2.Percentuali.TrovaPerTipo("PR").Percentuale = 100
            vTabella.Persisti(True, True, False, Nothing, False, True, True)

            Return vTabella
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads the table saved with the SysUtils marker set by TestMillesimi_CreaTabella.
    ''' </summary>
    Private Function TestMillesimi_GetTabella() As CTabellaMillesimale
        Return CType(MainDB.CaricaOggettoDaCampoTesto(GetType(CTabellaMillesimale), "SysUtils", "_TEST_MILLESIMI_", True, True, True), CTabellaMillesimale)
    End Function

    ''' <summary>
    ''' Builds the warning shown when millesimi were not read correctly. It inserts the value of the
    ''' reseller's email contact of type Tecnica or Assistenza, as returned by
    ''' GetRecapitoRivenditore.
    ''' </summary>
    Private Function TestMillesimi_MsgBase() As String
        Dim vRivenditore As CRecapito = MainGestoreServizi.GetAnagraficaRivenditore.GetRecapitoRivenditore("email", eTipoRecapitoRivenditore.Tecnica, eTipoRecapitoRivenditore.Assistenza)
        Dim vMsg As String
        vMsg = "ATTENZIONE" & vbCrLf & vbCrLf & _
               "Errore nel collegamento con l'archivio: la lettura dei millesimi non è stata effettuata correttamente, i valori potrebbero essere errati." & vbCrLf & vbCrLf & _
               "Se possibile contattare il supporto tecnico al numero " & vRivenditore.ValoreVoce & " SENZA chiudere il programma ed attendere il collegamento dell'operatore." & vbCrLf & vbCrLf & _
               "Se non è possibile contattare l'assistenza, chiudere il programma e riavviarlo SENZA salvare eventuali dati in sospeso (se il programma dovesse chiedere di salvare qualche dato, rispondere NO)."

        Return vMsg
    End Function

#End Region

End Module
