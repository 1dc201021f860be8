Imports System.IO

''' <summary>
''' Asks to choose one item from a drop-down list: either a list of CCmbItem or a collection of
''' program objects shown by one of their fields. With a "save code" the choice is remembered
''' for this user and proposed the next time.
''' </summary>
Public Class frmChiediConCombo
    Inherits frmChiediBase

    Private ReadOnly cmbScelta As New ComboBox
    Private ReadOnly picIcona As New PictureBox

    ''' <summary>
    ''' Remembered choices of every instance, code to value, filled from the file on first use and
    ''' kept for the rest of the process.
    ''' </summary>
    Private Shared mScelteSalvate As Dictionary(Of String, String)

    ''' <summary>An entry of the drop-down for a collection item: its text and the object.</summary>
    Private Class CVoce
        Public Testo As String
        Public Oggetto As Object
        ''' <summary>
        ''' The drop-down displays each entry by this text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Testo
        End Function
    End Class

    Public Sub New()
        cmbScelta.DropDownStyle = ComboBoxStyle.DropDownList
        cmbScelta.SetBounds(10, 6, 410, 22)
        cmbScelta.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        cmbScelta.MaxDropDownItems = 20
        picIcona.SetBounds(10, 8, 16, 16)
        picIcona.Visible = False
        pnlContenuto.Controls.Add(picIcona)
        pnlContenuto.Controls.Add(cmbScelta)
        ' Runs after the base constructor, so it overrides the 200-pixel height set there.
        Me.ClientSize = New Size(Me.ClientSize.Width, 170)
    End Sub

    ''' <summary>
    ''' Choice from a list of CCmbItem. The item proposed is the one whose key (or text) is
    ''' pChiaveSelezionata, else the one remembered under pCodiceSalvaSelezione, else the
    ''' Predefinito one. pOrdina sorts the items by text; pIcona is shown beside the list;
    ''' pLarghezza (when above 0) is the window width. Returns the item chosen, Nothing when
    ''' cancelled.
    ''' </summary>
    Public Function Mostra(ByVal pTitolo As String, Optional ByVal pSottotitolo As String = "", Optional ByVal pDescrizione As String = "",
                           Optional ByVal pLista As List(Of CCmbItem) = Nothing, Optional ByVal pChiaveSelezionata As Object = Nothing,
                           Optional ByVal pOrdina As Boolean = False, Optional ByVal pIcona As Image = Nothing,
                           Optional ByVal pCodiceSalvaSelezione As String = "", Optional ByVal pLarghezza As Integer = 0) As CCmbItem
        ImpostaFinestra(pTitolo, pSottotitolo, pDescrizione, pIcona, pLarghezza)
        Dim vItems As New List(Of CCmbItem)
        ' Null items are dropped before sorting and matching.
        If pLista IsNot Nothing Then vItems.AddRange(pLista.Where(Function(i) i IsNot Nothing))
        If pOrdina Then vItems = vItems.OrderBy(Function(i) i.Testo, StringComparer.CurrentCultureIgnoreCase).ToList
        For Each vItem As CCmbItem In vItems
            cmbScelta.Items.Add(vItem)
        Next

        Dim vDaSelezionare As CCmbItem = Nothing
        Dim vChiave As String = ChiaveComeTesto(pChiaveSelezionata)
        ' Keys are compared as text, so an enum key, its integer and its text form all match; an
        ' item also matches when its Testo equals the key, e.g. 3 finds an item with Chiave 3 or
        ' Testo "3".
        If vChiave <> "" Then vDaSelezionare = vItems.FirstOrDefault(Function(i) ChiaveComeTesto(i.Chiave) = vChiave OrElse i.Testo = vChiave)
        If vDaSelezionare Is Nothing Then
            Dim vSalvata As String = LeggiSceltaSalvata(pCodiceSalvaSelezione)
            If vSalvata <> "" Then vDaSelezionare = vItems.FirstOrDefault(Function(i) ChiaveComeTesto(i.Chiave) = vSalvata OrElse i.Testo = vSalvata)
        End If
        ' Among several Predefinito items the first one in list order wins.
        If vDaSelezionare Is Nothing Then vDaSelezionare = vItems.FirstOrDefault(Function(i) i.Predefinito)
        If vDaSelezionare IsNot Nothing Then
            cmbScelta.SelectedItem = vDaSelezionare
        ElseIf cmbScelta.Items.Count > 0 Then
            ' With no match the first item is proposed; an empty list leaves nothing selected, and
            ' OK then cannot close the dialog.
            cmbScelta.SelectedIndex = 0
        End If

        ' On cancel nothing is saved and the remembered choice stays as it was.
        If Not MostraConScelta() Then Return Nothing
        Dim vScelto As CCmbItem = CType(cmbScelta.SelectedItem, CCmbItem)
        ' The key as text is saved, or the Testo when the key is empty, which is what the lookup
        ' above compares the next time.
        SalvaScelta(pCodiceSalvaSelezione, If(ChiaveComeTesto(vScelto.Chiave) <> "", ChiaveComeTesto(vScelto.Chiave), vScelto.Testo))
        Return vScelto
    End Function

    ''' <summary>
    ''' Choice from a collection of program objects, each shown by its field pCampoDescrizione
    ''' (its text when no field is named). The object proposed is pSelezionato, else the one
    ''' remembered under pCodiceSalvaSelezione. pElementoNessuno, when given, is offered first as
    ''' "(nessuno)". pOrdina sorts by text; pLarghezza (when above 0) is the window width.
    ''' Returns the object chosen, Nothing when cancelled.
    ''' </summary>
    Public Function Mostra(ByVal pTitolo As String, Optional ByVal pSottotitolo As String = "", Optional ByVal pDescrizione As String = "",
                           Optional ByVal pCollezione As IEnumerable = Nothing, Optional ByVal pSelezionato As Object = Nothing,
                           Optional ByVal pCampoDescrizione As String = "", Optional ByVal pCodiceSalvaSelezione As String = "",
                           Optional ByVal pOrdina As Boolean = False, Optional ByVal pLarghezza As Integer = 0,
                           Optional ByVal pElementoNessuno As Object = Nothing) As Object
        ImpostaFinestra(pTitolo, pSottotitolo, pDescrizione, Nothing, pLarghezza)
        Dim vVoci As New List(Of CVoce)
        If pCollezione IsNot Nothing Then
            For Each vOggetto As Object In pCollezione
                If vOggetto IsNot Nothing Then vVoci.Add(New CVoce With {.Testo = GetTestoOggetto(vOggetto, pCampoDescrizione), .Oggetto = vOggetto})
            Next
        End If
        If pOrdina Then vVoci = vVoci.OrderBy(Function(v) v.Testo, StringComparer.CurrentCultureIgnoreCase).ToList
        ' Inserted after sorting, so "(nessuno)" stays first whatever pOrdina says.
        If pElementoNessuno IsNot Nothing Then vVoci.Insert(0, New CVoce With {.Testo = "(nessuno)", .Oggetto = pElementoNessuno})
        For Each vVoce As CVoce In vVoci
            cmbScelta.Items.Add(vVoce)
        Next

        Dim vDaSelezionare As CVoce = Nothing
        If pSelezionato IsNot Nothing Then
            ' Objects are matched by reference; a string is also tried against the shown texts.
            vDaSelezionare = vVoci.FirstOrDefault(Function(v) v.Oggetto Is pSelezionato)
            If vDaSelezionare Is Nothing AndAlso TypeOf pSelezionato Is String Then vDaSelezionare = vVoci.FirstOrDefault(Function(v) v.Testo = CStr(pSelezionato))
        End If
        If vDaSelezionare Is Nothing Then
            Dim vSalvata As String = LeggiSceltaSalvata(pCodiceSalvaSelezione)
            ' This overload remembers the shown text, not the object, so when several objects
            ' share a text the first one is proposed.
            If vSalvata <> "" Then vDaSelezionare = vVoci.FirstOrDefault(Function(v) v.Testo = vSalvata)
        End If
        If vDaSelezionare IsNot Nothing Then
            cmbScelta.SelectedItem = vDaSelezionare
        ElseIf cmbScelta.Items.Count > 0 Then
            cmbScelta.SelectedIndex = 0
        End If

        If Not MostraConScelta() Then Return Nothing
        Dim vScelta As CVoce = CType(cmbScelta.SelectedItem, CVoce)
        SalvaScelta(pCodiceSalvaSelezione, vScelta.Testo)
        Return vScelta.Oggetto
    End Function

    Private Sub ImpostaFinestra(ByVal pTitolo As String, ByVal pSottotitolo As String, ByVal pDescrizione As String,
                                ByVal pIcona As Image, ByVal pLarghezza As Integer)
        ' The width is set before ImpostaTesti so the question is measured at the final width.
        If pLarghezza > 0 Then Me.ClientSize = New Size(pLarghezza, Me.ClientSize.Height)
        ImpostaTesti(pTitolo, pSottotitolo, pDescrizione)
        If pIcona IsNot Nothing Then
            picIcona.Image = pIcona
            picIcona.Visible = True
            ' The list moves right of the 16-pixel icon (10 + 16 + 6 = 32) and keeps a 10-pixel
            ' right margin, hence 42.
            cmbScelta.Left = 32
            cmbScelta.Width = pnlContenuto.ClientSize.Width - 42
        End If
    End Sub

    Private Function MostraConScelta() As Boolean
        ' The button's DialogResult has already been put on the form when Click fires, so
        ' resetting it to None here keeps the dialog open.
        AddHandler cmdOK.Click, Sub()
                                    If cmbScelta.SelectedItem Is Nothing Then
                                        MSMsgBox("Selezionare un elemento", Me, MsgBoxStyle.Exclamation)
                                        Me.DialogResult = DialogResult.None
                                    End If
                                End Sub
        ' Confirmation counts only with an item selected, so the callers can cast SelectedItem
        ' without checking for Nothing.
        Return MostraModale() AndAlso cmbScelta.SelectedItem IsNot Nothing
    End Function

    ''' <summary>Text of a program object: the named field's value, else its text.</summary>
    Private Shared Function GetTestoOggetto(ByVal pOggetto As Object, ByVal pCampo As String) As String
        ' The value comes from the object's getCampo(...).AsString, else from a property of that
        ' name via CallByName, else from ToString; a failure in either late-bound attempt moves on
        ' to the next one.
        If pCampo <> "" Then
            Try
                Return CStr(pOggetto.getCampo(pCampo).AsString)
            Catch ex As Exception
            End Try
            Try
                Return CStr(CallByName(pOggetto, pCampo, CallType.Get))
            Catch ex As Exception
            End Try
        End If
        Return pOggetto.ToString
    End Function

    Private Shared Function ChiaveComeTesto(ByVal pChiave As Object) As String
        ' An empty string means "no key": Nothing and DBNull both become empty.
        If pChiave Is Nothing OrElse IsDBNull(pChiave) Then Return ""
        ' An enum is saved and compared as its integer, e.g. eSceltaRata.useAttuale as "1".
        If TypeOf pChiave Is [Enum] Then Return CInt(pChiave).ToString
        Return CStr(pChiave)
    End Function

#Region "Scelte ricordate"

    Private Shared ReadOnly Property FileScelte As String
        Get
            ' One file per Windows user, under the roaming application data folder.
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TalleRio", "ScelteRicordate.txt")
        End Get
    End Property

    Private Shared Sub CaricaScelteSalvate()
        ' The file is read only once per process, so later changes made to it by other running
        ' copies are not seen.
        If mScelteSalvate IsNot Nothing Then Exit Sub
        mScelteSalvate = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Try
            If File.Exists(FileScelte) Then
                For Each vRiga As String In File.ReadAllLines(FileScelte)
                    ' Each line is "code=value", split at the first "=", so "Fornitore=a=b" gives
                    ' code "Fornitore" and value "a=b"; lines with no "=" or starting with it are
                    ' skipped, and for a repeated code the last line wins.
                    Dim vPos As Integer = vRiga.IndexOf("="c)
                    If vPos > 0 Then mScelteSalvate(vRiga.Substring(0, vPos)) = vRiga.Substring(vPos + 1)
                Next
            End If
        Catch ex As IOException
        End Try
    End Sub

    Private Shared Function LeggiSceltaSalvata(ByVal pCodice As String) As String
        ' An empty code turns remembering off for that call.
        If String.IsNullOrEmpty(pCodice) Then Return ""
        CaricaScelteSalvate()
        Dim vValore As String = ""
        If mScelteSalvate.TryGetValue(pCodice, vValore) Then Return vValore
        Return ""
    End Function

    Private Shared Sub SalvaScelta(ByVal pCodice As String, ByVal pValore As String)
        If String.IsNullOrEmpty(pCodice) Then Exit Sub
        CaricaScelteSalvate()
        ' Line breaks become spaces so each value fits on one line of the file.
        mScelteSalvate(pCodice) = If(pValore, "").Replace(vbCr, " ").Replace(vbLf, " ")
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(FileScelte))
            ' The whole file is rewritten on each save; a failed write is ignored, and the choice
            ' is still remembered in memory until the program closes.
            File.WriteAllLines(FileScelte, mScelteSalvate.Select(Function(kv) kv.Key & "=" & kv.Value).ToArray)
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

#End Region

End Class
