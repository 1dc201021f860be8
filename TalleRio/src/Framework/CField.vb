Imports System.Globalization

''' <summary>
''' Campo di un elemento: nome, tipo, valore e conversioni (AsString, AsInteger...). I campi
''' calcolati leggono il valore dal gestore OnCalcolaCampo. I membri dei campi di collegamento
''' (LinkedElement, ClasseElemento...) sono dichiarati qui e valorizzati in CPerLinkField, perché i
''' chiamanti li usano sul risultato di getCampo senza conversione.
''' </summary>
Public Class CField

    ''' <summary>
    ''' The stored value. ValoreMemorizzato returns it without any calculation, and ApplicaDefault
    ''' writes it directly, so a default never marks the parent element as modified and never raises
    ''' OnChange.
    ''' </summary>
    Protected fValore As Object
    ''' <summary>
    ''' Created only when EventManager is first read. FieldValue and ImpostaValore check for Nothing
    ''' first, so a field whose EventManager was never read has no calculated value and raises no
    ''' events.
    ''' </summary>
    Private fEventManager As CFieldEventManager

    ''' <summary>
    ''' Only the name and type are set here; every other declaration keeps its initializer
    ''' (Nullabile and Persistente True, Descrizione "").
    ''' </summary>
    Public Sub New(vNome As String, vTipo As PerFieldType)
        FieldName = vNome
        FieldType = vTipo
    End Sub

#Region "Dichiarazione"

    Public Property FieldName As String
    Public Property FieldType As PerFieldType
    ''' <summary>Lunghezza dichiarata: 0 per numeri e date, -1 per testo senza limite.</summary>
    Public Property Lunghezza As Integer
    Public Property Nullabile As Boolean = True
    Public Property ValoreDefault As Object
    ''' <summary>Etichetta del campo nell'editor.</summary>
    Public Property Descrizione As String = ""
    ''' <summary>False per i campi calcolati o comunque non salvati.</summary>
    Public Property Persistente As Boolean = True
    Public Property CampoDescrittivo As Boolean
    ''' <summary>Testo con cui mostrare un valore vuoto o zero.</summary>
    Public Property ValoreCampoVuoto As String
    ''' <summary>
    ''' VerificaECostruisciCampo in CGestoreDB sets this to srErroreCampoTipo when the column in the
    ''' database has a different type.
    ''' </summary>
    Public Property UltimaVerifica As SqlRisultato = SqlRisultato.srOk
    ''' <summary>Il controllo dell'editor legato al campo, o Nothing.</summary>
    Public Property Editor As Object
    ''' <summary>Con True un cambio di valore non solleva l'evento OnChange del campo.</summary>
    Public Property IgnoraEventi As Boolean
    ''' <summary>L'elemento che possiede il campo.</summary>
    Public Property ParentElement As CPerElement

    ''' <summary>
    ''' Reading this property creates the manager, so code that only wants to test for handlers
    ''' should not read it needlessly.
    ''' </summary>
    Public ReadOnly Property EventManager As CFieldEventManager
        Get
            If fEventManager Is Nothing Then fEventManager = New CFieldEventManager
            Return fEventManager
        End Get
    End Property

    ''' <summary>
    ''' GetControlValue and RefreshDato branch on this; a subclass that returns True sends value
    ''' reading through GetControlValueValido and combo refreshing through SelezionaIdInCombo.
    ''' </summary>
    Public Overridable ReadOnly Property Linker As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' ftStrBool counts as text, so the AsInteger, AsDateTime and AsBoolean setters store strings
    ''' in it, and ValoreDaDb turns a database null into "" for it.
    ''' </summary>
    Public ReadOnly Property IsStringField As Boolean
        Get
            Select Case FieldType
                Case PerFieldType.ftString, PerFieldType.ftStrBool, PerFieldType.ftPath, PerFieldType.ftRtf
                    Return True
            End Select
            Return False
        End Get
    End Property

    ''' <summary>
    ''' ftBoolean is not numeric: the AsBoolean setter tests it before this, and SqlIN uses this to
    ''' decide between unquoted numbers and quoted text.
    ''' </summary>
    Public ReadOnly Property IsNumericField As Boolean
        Get
            Select Case FieldType
                Case PerFieldType.ftInteger, PerFieldType.ftCurrency, PerFieldType.ftDouble
                    Return True
            End Select
            Return False
        End Get
    End Property

    Public ReadOnly Property IsDateField As Boolean
        Get
            Return FieldType = PerFieldType.ftDateTime OrElse FieldType = PerFieldType.ftDate OrElse FieldType = PerFieldType.ftTime
        End Get
    End Property

#End Region

#Region "Membri dei campi di collegamento"

    ''' <summary>
    ''' Base members for links: every getter returns Nothing and every setter discards the value, so
    ''' setting them on a plain field has no effect.
    ''' </summary>
    Public Overridable Property LinkedElement As Object
        Get
            Return Nothing
        End Get
        Set(value As Object)
        End Set
    End Property

    Public Overridable Property ClasseElemento As Type
        Get
            Return Nothing
        End Get
        Set(value As Type)
        End Set
    End Property

    Public Overridable Property OggettoFiltro As Object
        Get
            Return Nothing
        End Get
        Set(value As Object)
        End Set
    End Property

    ''' <summary>Le scelte possibili per il campo: per un campo semplice, nessuna.</summary>
    Public Overridable Property ScegliDaCollection As CPerCollection
        Get
            Return Nothing
        End Get
        Set(value As CPerCollection)
        End Set
    End Property

#End Region

#Region "Valore"

    ''' <summary>Il valore del campo; per un campo calcolato, quello dato da OnCalcolaCampo.</summary>
    Public Property FieldValue As Object
        Get
            ' A non-persistent field first asks its parent element to make sure the fields are
            ' initialized; persistent fields skip that call.
            If Not Persistente AndAlso Assigned_(ParentElement) Then ParentElement.AssicuraInizializzazioneCampi()
            ' When a calculation handler is set, its output replaces the stored value entirely.
            ' The handler receives Nothing by reference, so a handler that writes nothing yields
            ' Nothing.
            If Assigned_(fEventManager) AndAlso fEventManager.OnCalcolaCampo IsNot Nothing Then
                Dim vCalcolato As Object = Nothing
                fEventManager.OnCalcolaCampo.Invoke(vCalcolato)
                Return vCalcolato
            End If
            Return fValore
        End Get
        Set(value As Object)
            ' Assignment through the property always asks for the modification mark; ImpostaValore
            ' with False is for writes that must leave the element's state alone.
            ImpostaValore(value, True)
        End Set
    End Property

    ''' <summary>Scrive il valore; con vSegnaModifica l'elemento passa allo stato modificato.</summary>
    Friend Overridable Sub ImpostaValore(value As Object, vSegnaModifica As Boolean)
        ' A database null is normalised to Nothing, so a null and an unset value compare equal and
        ' do not count as a change.
        If TypeOf value Is DBNull Then value = Nothing
        ' Object.Equals compares boxed values by type and value, so Integer 5 against Decimal 5
        ' counts as a change, while writing the same Integer twice does not.
        Dim vCambiato As Boolean = Not Object.Equals(fValore, value)
        fValore = value
        ' Nothing is marked or raised unless the value really differs. A non-persistent field
        ' still raises OnChange but never marks its parent.
        If vCambiato AndAlso vSegnaModifica Then
            If Persistente AndAlso Assigned_(ParentElement) Then ParentElement.SegnaModificato()
            ' IgnoraEventi silences only OnChange; the parent is still marked as modified.
            If Not IgnoraEventi AndAlso Assigned_(fEventManager) AndAlso fEventManager.OnChange IsNot Nothing Then
                ' The handler takes its argument ByRef, so a local copy is passed; a handler that
                ' reassigns it cannot replace this field.
                Dim vSender As Object = Me
                fEventManager.OnChange.Invoke(vSender)
            End If
        End If
    End Sub

    ''' <summary>Il valore grezzo memorizzato, senza calcolo.</summary>
    Friend ReadOnly Property ValoreMemorizzato As Object
        Get
            Return fValore
        End Get
    End Property

    Public Property AsString As String
        Get
            ' Goes through FieldValue, so calculated fields give the calculated text.
            Return ConvertiInStringa(FieldValue)
        End Get
        Set(value As String)
            ' Val reads only the leading number, with "." as the decimal point and regardless of
            ' culture. "3.7" on ftInteger gives CInt(3.7) = 4, "12,50" on ftCurrency gives 12, and
            ' "abc" gives 0.
            Select Case FieldType
                Case PerFieldType.ftInteger
                    FieldValue = CInt(Val(value))
                Case PerFieldType.ftDouble
                    FieldValue = CDbl(Val(value))
                Case PerFieldType.ftCurrency
                    FieldValue = CDec(Val(value))
                Case PerFieldType.ftBoolean
                    FieldValue = ConvertiInBooleano(value)
                Case PerFieldType.ftDateTime, PerFieldType.ftDate, PerFieldType.ftTime
                    ' Empty or unparsable text clears a date field instead of raising an error.
                    FieldValue = If(value = "" OrElse Not IsDate(value), CObj(Nothing), CObj(CDate(value)))
                Case Else
                    ' Text types, including ftStrBool, keep the text exactly as given.
                    FieldValue = value
            End Select
        End Set
    End Property

    Public ReadOnly Property getAsString As String
        Get
            Return AsString
        End Get
    End Property

    Public Property AsInteger As Integer
        Get
            Dim v As Object = FieldValue
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return 0
            If TypeOf v Is String Then
                If CStr(v) = "" Then Return 0
                ' Text that is not numeric is read for its leading digits: "123-abc" gives 123,
                ' and "abc" gives 0.
                If Not IsNumeric(v) Then
                    ' Collegamento testuale "<Id>-<Classe>": vale l'Id.
                    Return CInt(Val(v))
                End If
            End If
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            ' Numeric text and other numbers go through CInt, which rounds halves to even (2.5
            ' gives 2, 3.5 gives 4). A Date here raises InvalidCastException.
            Return CInt(v)
        End Get
        Set(value As Integer)
            ' Text fields get invariant digits, for example "1234", with no group separators.
            If IsStringField Then
                FieldValue = value.ToString(CultureInfo.InvariantCulture)
            Else
                FieldValue = value
            End If
        End Set
    End Property

    Public Property AsDouble As Double
        Get
            Dim v As Object = FieldValue
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return 0
            ' Unlike AsInteger, non-numeric text gives 0 with no leading-digit reading: "15-X"
            ' gives 0 here.
            If TypeOf v Is String AndAlso Not IsNumeric(v) Then Return 0
            ' CDbl reads numeric text in the current culture, so "1,5" under an Italian culture
            ' gives 1.5.
            Return CDbl(v)
        End Get
        Set(value As Double)
            Select Case FieldType
                ' CInt rounds halves to even: 2.5 is stored as 2.
                Case PerFieldType.ftInteger : FieldValue = CInt(value)
                Case PerFieldType.ftCurrency : FieldValue = CDec(value)
                ' Text fields get the number in invariant form, for example "1.5".
                Case PerFieldType.ftString, PerFieldType.ftPath, PerFieldType.ftRtf : FieldValue = value.ToString(CultureInfo.InvariantCulture)
                Case Else : FieldValue = value
            End Select
        End Set
    End Property

    Public Property AsCurrency As Decimal
        Get
            Dim v As Object = FieldValue
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return 0D
            If TypeOf v Is String AndAlso Not IsNumeric(v) Then Return 0D
            Return CDec(v)
        End Get
        Set(value As Decimal)
            Select Case FieldType
                ' An integer field takes CInt of the decimal, with the same half-to-even rounding.
                Case PerFieldType.ftInteger : FieldValue = CInt(value)
                Case PerFieldType.ftDouble : FieldValue = CDbl(value)
                Case Else : FieldValue = value
            End Select
        End Set
    End Property

    Public Property AsBoolean As Boolean
        Get
            ' Accepts booleans, recognised words and numbers, as ConvertiInBooleano decides.
            Return ConvertiInBooleano(FieldValue)
        End Get
        Set(value As Boolean)
            ' Boolean fields store True/False, numeric fields 1/0, and every other type, dates
            ' included, stores "S"/"N".
            If FieldType = PerFieldType.ftBoolean Then
                FieldValue = value
            ElseIf IsNumericField Then
                FieldValue = If(value, 1, 0)
            Else
                FieldValue = If(value, "S", "N")
            End If
        End Set
    End Property

    ''' <summary>Valore "S"/"N" di un campo ftStrBool.</summary>
    Public Property AsStrBool As String
        Get
            ' Any value that AsBoolean reads as true gives "S": 1, "Y" and "VERO" all do.
            Return If(AsBoolean, "S", "N")
        End Get
        Set(value As String)
            AsBoolean = ConvertiInBooleano(value)
        End Set
    End Property

    Public Property AsDateTime As Date
        Get
            Dim v As Object = FieldValue
            ' Date.MinValue stands for "no date"; ConvertiInStringa, SqlDate and ValorePerDb turn
            ' it back into an empty string or null.
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return Date.MinValue
            ' A TimeSpan, such as a time column read from the database, is placed on
            ' Date.MinValue: 08:30 becomes 0001-01-01 08:30.
            If TypeOf v Is TimeSpan Then Return Date.MinValue.Add(CType(v, TimeSpan))
            If TypeOf v Is String Then
                ' IsDate and CDate parse in the current culture.
                If IsDate(v) Then Return CDate(v)
                Return Date.MinValue
            End If
            Return CDate(v)
        End Get
        Set(value As Date)
            If IsStringField Then
                ' Text fields get a fixed day-first pattern with the invariant culture,
                ' independent of the user's settings.
                FieldValue = value.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture)
            Else
                FieldValue = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Both directions drop the time of day.
    ''' </summary>
    Public Property AsDate As Date
        Get
            Return AsDateTime.Date
        End Get
        Set(value As Date)
            AsDateTime = value.Date
        End Set
    End Property

    ''' <summary>
    ''' Returns the whole date and time, not only the time; ConvertiInStringa shows only HH:mm:ss
    ''' for ftTime fields.
    ''' </summary>
    Public Property AsTime As Date
        Get
            Return AsDateTime
        End Get
        Set(value As Date)
            AsDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' The "/" in these patterns is the current culture's date separator, because no culture is
    ''' passed. Date.MinValue gives "".
    ''' </summary>
    Friend Function ConvertiInStringa(v As Object) As String
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return ""
        If TypeOf v Is Date Then
            Dim d As Date = CDate(v)
            If d = Date.MinValue Then Return ""
            Select Case FieldType
                Case PerFieldType.ftDate, PerFieldType.ftDateTime
                    ' A date or date-time at midnight shows only the day; with a time part it
                    ' falls through to the full pattern.
                    If d.TimeOfDay = TimeSpan.Zero Then Return d.ToString("dd/MM/yyyy")
                Case PerFieldType.ftTime
                    Return d.ToString("HH:mm:ss")
            End Select
            Return d.ToString("dd/MM/yyyy HH:mm:ss")
        End If
        ' Booleans become "S"/"N", matching AsStrBool.
        If TypeOf v Is Boolean Then Return If(CBool(v), "S", "N")
        ' CStr formats numbers in the current culture: 1.5 becomes "1,5" under an Italian culture.
        Return CStr(v)
    End Function

    ''' <summary>
    ''' Text is trimmed and compared without regard to case, so " si " is True, while "no", "0" and
    ''' "" are False. Numbers are True when non-zero; any other type is False.
    ''' </summary>
    Friend Shared Function ConvertiInBooleano(v As Object) As Boolean
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return False
        If TypeOf v Is Boolean Then Return CBool(v)
        If TypeOf v Is String Then
            Select Case CStr(v).Trim.ToUpperInvariant
                Case "S", "SI", "Y", "YES", "TRUE", "T", "1", "-1", "VERO" : Return True
                Case Else : Return False
            End Select
        End If
        If IsNumeric(v) Then Return CDbl(v) <> 0
        Return False
    End Function

    ''' <summary>Porta il campo al valore predefinito dichiarato ("null" vale come nessun valore).</summary>
    Friend Sub ApplicaDefault()
        ' Writes fValore directly, with no comparison, no modification mark and no OnChange.
        Dim v As Object = ValoreDefault
        ' The text "null", in any case, means no value.
        If TypeOf v Is String AndAlso CStr(v).ToLowerInvariant = "null" Then v = Nothing
        If v IsNot Nothing AndAlso TypeOf v Is Date AndAlso CDate(v) = Date.MinValue Then v = Nothing
        ' Enums are stored as their integer, the same as an ftInteger value.
        If TypeOf v Is [Enum] Then v = CInt(v)
        ' A non-text default on a text field is converted: True becomes "S", and 0 becomes "0".
        If v IsNot Nothing AndAlso Not TypeOf v Is String AndAlso IsStringField Then v = ConvertiInStringa(v)
        fValore = v
    End Sub

#End Region

#Region "Editor"

    ''' <summary>Il valore del controllo dell'editor, o il valore del campo se non c'è un controllo.</summary>
    Public Function GetControlValue(Optional vConvalida As Boolean = False) As Object
        ' Il valore di un collegamento è l'elemento scelto nell'editor (frmSceltaAnagrafica legge così il condominio).
        If Linker Then Return GetControlValueValido()
        ' With no control, the field value is returned, so callers can use this method on fields
        ' that are not being edited.
        If Editor Is Nothing Then Return FieldValue
        Dim v As Object
        ' The order of the tests matters: CheckBox, DateTimePicker and NumericUpDown are also
        ' Controls, so they must come before the generic branch that reads Text.
        If TypeOf Editor Is CheckBox Then
            v = CType(Editor, CheckBox).Checked
        ElseIf TypeOf Editor Is DateTimePicker Then
            ' Una data con la casella non spuntata non è data (come la riporta l'editor nel campo).
            If CType(Editor, DateTimePicker).ShowCheckBox AndAlso Not CType(Editor, DateTimePicker).Checked Then Return Nothing
            v = CType(Editor, DateTimePicker).Value
        ElseIf TypeOf Editor Is NumericUpDown Then
            v = CType(Editor, NumericUpDown).Value
        ElseIf TypeOf Editor Is MSDateTimePicker Then
            ' Its Text is always empty: the date is its Value ("" when none is written).
            v = CType(Editor, MSDateTimePicker).Value
        ElseIf TypeOf Editor Is ComboBox AndAlso CType(Editor, ComboBox).SelectedItem IsNot Nothing AndAlso TypeOf CType(Editor, ComboBox).SelectedItem Is CPerElement Then
            ' Only a combo whose selected item is an element gives that element's Id; any other
            ' combo falls to its Text.
            v = CType(CType(Editor, ComboBox).SelectedItem, CPerElement).Id
        ElseIf TypeOf Editor Is Control Then
            v = CType(Editor, Control).Text
        ElseIf TypeOf Editor Is DataGridViewCell Then
            ' A grid cell is not a Control, so it has its own branch.
            v = CType(Editor, DataGridViewCell).Value
        Else
            ' An editor of any other type gives the field's own value.
            v = FieldValue
        End If
        Return v
    End Function

    ''' <summary>
    ''' Il valore del controllo dell'editor convertito nel tipo del campo se è valido, altrimenti il
    ''' valore del campo.
    ''' </summary>
    Public Overridable Function GetControlValueValido(Optional p1 As Boolean = False, Optional p2 As Boolean = False) As Object
        Dim v As Object = GetControlValue()
        Try
            Select Case FieldType
                Case PerFieldType.ftInteger
                    ' Empty or non-numeric text falls back to the current field value. With
                    ' control text "abc" and a field holding 7, the result is 7, so a bad entry
                    ' keeps the old value.
                    If v Is Nothing OrElse TypeOf v Is DBNull OrElse (TypeOf v Is String AndAlso Not IsNumeric(v)) Then Return AsInteger
                    ' CInt reads numeric text in the current culture and rounds halves to even.
                    Return CInt(v)
                Case PerFieldType.ftDouble
                    If v Is Nothing OrElse TypeOf v Is DBNull OrElse (TypeOf v Is String AndAlso Not IsNumeric(v)) Then Return AsDouble
                    Return CDbl(v)
                Case PerFieldType.ftCurrency
                    If v Is Nothing OrElse TypeOf v Is DBNull OrElse (TypeOf v Is String AndAlso Not IsNumeric(v)) Then Return AsCurrency
                    Return CDec(v)
                Case PerFieldType.ftDateTime, PerFieldType.ftDate, PerFieldType.ftTime
                    If v Is Nothing OrElse TypeOf v Is DBNull OrElse (TypeOf v Is String AndAlso Not IsDate(v)) Then Return AsDateTime
                    Return CDate(v)
                Case PerFieldType.ftBoolean
                    ' Any control value is accepted here, read through the same recognised words
                    ' as the field.
                    Return ConvertiInBooleano(v)
                Case Else
                    If v Is Nothing OrElse TypeOf v Is DBNull Then Return ""
                    ' A CheckBox on an ftStrBool field gives "S"/"N". Other values go through
                    ' ConvertiInStringa, so dates come back in the field's text pattern.
                    If TypeOf v Is Boolean AndAlso FieldType = PerFieldType.ftStrBool Then Return If(CBool(v), "S", "N")
                    Return ConvertiInStringa(v)
            End Select
        Catch ex As Exception
            ' A failed conversion, such as a number too large for CInt, returns the current field
            ' value instead of raising.
            Return FieldValue
        End Try
    End Function

    Public Function GetControlValueBooleanoValido(Optional p1 As Boolean = False) As Object
        Return ConvertiInBooleano(GetControlValue())
    End Function

    ''' <summary>Riporta il valore del campo nel controllo dell'editor.</summary>
    Public Function RefreshDato(Optional vForza As Boolean = False) As Boolean
        ' With no editor there is nothing to refresh, and this counts as success.
        If Editor Is Nothing Then Return True
        Try
            If TypeOf Editor Is CheckBox Then
                CType(Editor, CheckBox).Checked = AsBoolean
            ElseIf TypeOf Editor Is DateTimePicker Then
                ' Date.MinValue leaves the picker unchanged, because a DateTimePicker rejects
                ' values below its MinDate.
                If AsDateTime <> Date.MinValue Then CType(Editor, DateTimePicker).Value = AsDateTime
            ElseIf TypeOf Editor Is NumericUpDown Then
                ' A value outside the control's Minimum/Maximum raises an exception, which is
                ' caught below and turned into False.
                CType(Editor, NumericUpDown).Value = AsCurrency
            ElseIf TypeOf Editor Is MSDateTimePicker Then
                CType(Editor, MSDateTimePicker).Value = AsDateTime
            ElseIf TypeOf Editor Is ComboBox AndAlso Linker Then
                ' A link chosen in a combo of elements: the element with the Id is selected.
                FunzioniEStampeBralaTix.MainController.SelezionaIdInCombo(AsInteger, CType(Editor, ComboBox))
            ElseIf TypeOf Editor Is Control Then
                CType(Editor, Control).Text = AsString
            ElseIf TypeOf Editor Is DataGridViewCell Then
                CType(Editor, DataGridViewCell).Value = AsString
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Verifica il valore (quello del controllo, se c'è): tipo valido e lunghezza entro quella
    ''' dichiarata. Con vScriviNelCampo il valore valido è copiato nel campo.
    ''' </summary>
    Public Function CheckDato(vScriviNelCampo As Boolean, vMostraErrore As Boolean) As Boolean
        Dim v As Object = GetControlValue()
        Dim vOk As Boolean = True
        ' Only non-empty text is checked. Values from check boxes, pickers, numeric boxes and
        ' element combos are not strings, so they pass.
        If v IsNot Nothing AndAlso TypeOf v Is String AndAlso CStr(v) <> "" Then
            Select Case FieldType
                Case PerFieldType.ftInteger, PerFieldType.ftDouble, PerFieldType.ftCurrency
                    vOk = IsNumeric(v)
                Case PerFieldType.ftDateTime, PerFieldType.ftDate, PerFieldType.ftTime
                    vOk = IsDate(v)
                Case PerFieldType.ftString, PerFieldType.ftPath
                    ' A Lunghezza of 0 or -1 means no limit. With Lunghezza 10, an 11-character
                    ' text fails. ftRtf and ftStrBool are not checked.
                    vOk = Lunghezza <= 0 OrElse CStr(v).Length <= Lunghezza
            End Select
        End If
        ' Writes through FieldValue, so a real change marks the parent and raises OnChange.
        ' Without a control nothing is written, because the value already is the field's.
        If vOk AndAlso vScriviNelCampo AndAlso Editor IsNot Nothing Then FieldValue = GetControlValueValido()
        If Not vOk AndAlso vMostraErrore Then
            MessageBox.Show("Valore non valido per il campo " & If(Descrizione <> "", Descrizione, FieldName), "Verifica dati", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
        Return vOk
    End Function

#End Region

    ''' <summary>Scrive sul database solo questa colonna della riga dell'elemento.</summary>
    Public Function SelfUpdate(Optional vLog As Boolean = False) As SqlRisultato
        ' Returns srNonEseguito for non-persistent fields, fields with no parent, and elements
        ' whose Id is 0, that is, elements with no row yet.
        If Not Persistente OrElse ParentElement Is Nothing OrElse ParentElement.Id = 0 Then Return SqlRisultato.srNonEseguito
        Dim vDb As CGestoreDB = ParentElement.GestoreDb
        ' The value comes from ValorePerDb, which reads the stored value, not a calculated one.
        ' CreaComando binds @p0 to the value and @p1 to the Id.
        Dim vSql As String = "UPDATE " & ParentElement.NomeTabella & " SET " & FieldName & " = @p0 WHERE id = @p1"
        Return vDb.EseguiSqlConParametri(vSql, vDb.ValorePerDb(Me), ParentElement.Id)
    End Function

    Protected Shared Function Assigned_(o As Object) As Boolean
        Return o IsNot Nothing
    End Function

    Public Overrides Function ToString() As String
        Return AsString
    End Function

End Class
