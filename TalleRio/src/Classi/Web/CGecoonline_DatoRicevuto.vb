Imports Newtonsoft.Json.Linq

''' <summary>
''' Un dato aggiunto o modificato sul sito condominiale e ricevuto dal programma: il tipo di
''' oggetto (parser), l'operazione, l'oggetto dell'archivio a cui si riferisce e il suo padre, i
''' valori dei campi (JSON). Approvarlo lo applica all'archivio.
''' </summary>
Public Class CGecoonline_DatoRicevuto
    Inherits CVirtualElement

    ''' <summary>
    ''' Declares the field list that every property below reads and writes by name, so a field name
    ''' changed here must be changed in its accessor too. Tipo, Operazione and Tipo_Padre keep enum
    ''' values as integers, and the two Id fields default to 0, which CaricaOggetto treats as no
    ''' object.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeSingolo = "Dato ricevuto dal sito"
        With ElencoCampi
            .CreaEAggiungiCampo("Id_Web", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Tipo", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Operazione", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Id_Oggetto", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Tipo_Padre", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Id_Padre", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "").CampoDescrittivo = True
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "", Nothing, "")
            ' Dati keeps the received field values as JSON object text for Applica to parse; an
            ' empty string means Applica changes no values.
            .CreaEAggiungiCampo("Dati", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Approvato", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
        End With
    End Sub

    ''' <summary>
    ''' The five names added here must match the getCampo lookups in DoAssegnaEventiACampi, which
    ''' binds each one to its calculation method.
    ''' </summary>
    Public Overrides Sub DoCreaCampiNonPersistenti(vSender As Object)
        MyBase.DoCreaCampiNonPersistenti(vSender)
        For Each sNome As String In New String() {"Calc_RiferimentoPadre_LVW", "Calc_Data", "Calc_Ora", "Calc_Operazione", "Calc_RiferimentoOggetto"}
            ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente(sNome)
        Next
    End Sub

    ''' <summary>
    ''' Expects the calculated fields created in DoCreaCampiNonPersistenti; each handler puts the
    ''' shown value into its ByRef Sender argument.
    ''' </summary>
    Public Overrides Sub DoAssegnaEventiACampi(vSender As Object)
        MyBase.DoAssegnaEventiACampi(vSender)
        ElencoCampiNonPersistenti.getCampo("Calc_RiferimentoPadre_LVW").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaRiferimentoPadre)
        ElencoCampiNonPersistenti.getCampo("Calc_Data").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaData)
        ElencoCampiNonPersistenti.getCampo("Calc_Ora").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaOra)
        ElencoCampiNonPersistenti.getCampo("Calc_Operazione").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaOperazione)
        ElencoCampiNonPersistenti.getCampo("Calc_RiferimentoOggetto").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaRiferimentoOggetto)
    End Sub

#Region "Campi"

    Public Property IdWeb As String
        Get
            Return getCampo("Id_Web").AsString
        End Get
        Set(value As String)
            getCampo("Id_Web").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' The stored integer is cast back to the enum. A number with no matching member still
    ''' converts, and GetClasseDaTipo then returns Nothing for it.
    ''' </summary>
    Public Function GetTipo() As eGecoonline_TipoDatoParser
        Return CType(getCampo("Tipo").AsInteger, eGecoonline_TipoDatoParser)
    End Function

    Public Sub SetTipo(pTipo As eGecoonline_TipoDatoParser)
        getCampo("Tipo").AsInteger = CInt(pTipo)
    End Sub

    Public Property TipoOperazione As eGecoonline_DatiRicevuti_Operazione
        Get
            Return CType(getCampo("Operazione").AsInteger, eGecoonline_DatiRicevuti_Operazione)
        End Get
        Set(value As eGecoonline_DatiRicevuti_Operazione)
            getCampo("Operazione").AsInteger = CInt(value)
        End Set
    End Property

    ''' <summary>
    ''' 0 means the data refers to no archive record, as for an insertion; CaricaOggetto returns
    ''' Nothing for it without a query.
    ''' </summary>
    Public Property IdOggetto As Integer
        Get
            Return getCampo("Id_Oggetto").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Id_Oggetto").AsInteger = value
        End Set
    End Property

    Public Property TipoPadre As eGecoonline_TipoDatoParser
        Get
            Return CType(getCampo("Tipo_Padre").AsInteger, eGecoonline_TipoDatoParser)
        End Get
        Set(value As eGecoonline_TipoDatoParser)
            getCampo("Tipo_Padre").AsInteger = CInt(value)
        End Set
    End Property

    Public Property IdPadre As Integer
        Get
            Return getCampo("Id_Padre").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Id_Padre").AsInteger = value
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property Data As Date
        Get
            Return getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data").AsDateTime = value
        End Set
    End Property

    ''' <summary>I valori dei campi ricevuti, come oggetto JSON {campo: valore}.</summary>
    Public Property Dati As String
        Get
            Return getCampo("Dati").AsString
        End Get
        Set(value As String)
            getCampo("Dati").AsString = value
        End Set
    End Property

    Public Property Approvato As Boolean
        Get
            Return getCampo("Approvato").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Approvato").AsBoolean = value
        End Set
    End Property

#End Region

#Region "Tipi e oggetti"

    ''' <summary>La classe dell'archivio che corrisponde a un tipo di dato del sito.</summary>
    Public Shared Function GetClasseDaTipo(pTipo As eGecoonline_TipoDatoParser) As Type
        ' Only these seven types map to an archive class. Any other value, such as
        ' SchedaLavoro_Intervento, returns Nothing, so CaricaOggetto loads nothing and Applica
        ' cannot insert it.
        Select Case pTipo
            Case eGecoonline_TipoDatoParser.Amministratore
                Return GetType(CAmministratore)
            Case eGecoonline_TipoDatoParser.Condominio
                Return GetType(CCondominio)
            Case eGecoonline_TipoDatoParser.Anagrafica
                Return GetType(CAnagrafica)
            Case eGecoonline_TipoDatoParser.Esercizio
                Return GetType(CEsercizio)
            Case eGecoonline_TipoDatoParser.Unità_Immobiliare
                Return GetType(CUnitàImmobiliare)
            Case eGecoonline_TipoDatoParser.RegolaRipartizione
                Return GetType(CRegolaDiRipartizione)
            Case eGecoonline_TipoDatoParser.Download_Allegato_Generico
                Return GetType(CAllegato)
            Case Else
                Return Nothing
        End Select
    End Function

    Public ReadOnly Property GetNomeTipo As String
        Get
            ' CalcolaOperazione uses this name in lower case to build the operation label.
            Return Enum_GetNomeItem(GetType(eGecoonline_TipoDatoParser), GetTipo, False, , True)
        End Get
    End Property

    Private Function CaricaOggetto(pTipo As eGecoonline_TipoDatoParser, pId As Integer) As CPerElement
        ' A zero id returns before the type lookup and the database query. An unmapped type also
        ' returns Nothing rather than failing.
        If pId = 0 Then Return Nothing
        Dim vClasse As Type = GetClasseDaTipo(pTipo)
        If vClasse Is Nothing Then Return Nothing
        Return MainDB.CaricaOggettoDaCampoNumerico(vClasse, "Id", pId, True)
    End Function

    ''' <summary>L'oggetto dell'archivio a cui si riferisce il dato, o il suo padre se nuovo.</summary>
    Public ReadOnly Property GetOggettoDBDaVisualizzare As CPerElement
        Get
            ' Falls back to the parent when the object is not found. For example, an insertion
            ' with IdOggetto 0 and a Condominio parent with IdPadre 12 yields condominium 12, so
            ' the user sees where the new object would go.
            Dim vOggetto As CPerElement = CaricaOggetto(GetTipo, IdOggetto)
            If Not AssignedAndSet(vOggetto) Then vOggetto = CaricaOggetto(TipoPadre, IdPadre)
            Return vOggetto
        End Get
    End Property

    Public Sub VisualizzaDatoDB()
        Dim vOggetto As CPerElement = GetOggettoDBDaVisualizzare
        ' Opens the archive object's editor, or tells the user that neither the object nor its
        ' parent is in the archive.
        If AssignedAndSet(vOggetto) Then
            vOggetto.RichiamaModifica()
        Else
            MSMsgBox("L'oggetto a cui si riferisce il dato non è presente in archivio", , MsgBoxStyle.Information)
        End If
    End Sub

    ''' <summary>
    ''' Builds the parent's label as its NomeSingolo, a colon and its short description; a missing
    ''' parent gives an empty string.
    ''' </summary>
    Public Sub CalcolaRiferimentoPadre(ByRef Sender As Object)
        Dim vPadre As CPerElement = CaricaOggetto(TipoPadre, IdPadre)
        If AssignedAndSet(vPadre) Then
            Sender = vPadre.NomeSingolo & ": " & vPadre.CreaDescrizioneBreve(False)
        Else
            Sender = ""
        End If
    End Sub

    ''' <summary>
    ''' Passes the object's short description and this data's Descrizione, with " - " as separator,
    ''' to Txt_ConcatenaStringa. When the object is not in the archive, as for an insertion or a
    ''' deleted object, only Descrizione is shown.
    ''' </summary>
    Public Sub CalcolaRiferimentoOggetto(ByRef Sender As Object)
        Dim vOggetto As CPerElement = CaricaOggetto(GetTipo, IdOggetto)
        If AssignedAndSet(vOggetto) Then
            Sender = Txt_ConcatenaStringa(vOggetto.CreaDescrizioneBreve(False), Descrizione, " - ", False)
        Else
            Sender = Descrizione
        End If
    End Sub

    Private Sub CalcolaData(ByRef Sender As Object)
        Sender = FormattaData(Data, eTipoFormatoData.eTFD_Italiano)
    End Sub

    Private Sub CalcolaOra(ByRef Sender As Object)
        ' Date.MinValue is shown as empty rather than as 00:00. CreaDatoRicevuto leaves Data
        ' untouched when the received date does not parse.
        Sender = If(Data = Date.MinValue, "", Data.ToString("HH:mm"))
    End Sub

    Private Sub CalcolaOperazione(ByRef Sender As Object)
        ' The label is the operation's enum name followed by the lower-case type name.
        Sender = Enum_GetNomeItem(GetType(eGecoonline_DatiRicevuti_Operazione), TipoOperazione, False, , True) & " " & GetNomeTipo.ToLower
    End Sub

#End Region

    ''' <summary>
    ''' Applica il dato all'archivio: modifica i campi dell'oggetto (solo quelli che esistono),
    ''' crea il nuovo oggetto collegandolo al padre, o elimina l'oggetto. Restituisce l'oggetto
    ''' toccato, Nothing se non applicabile; gli errori vanno in pLog.
    ''' </summary>
    Public Overridable Function Applica(pLog As List(Of CMessaggio)) As CPerElement
        Dim vOggetto As CPerElement
        ' The operation decides how vOggetto is obtained. Eliminazione returns from inside its
        ' case, while Inserimento and every other operation go on to the value copy and the save
        ' below.
        Select Case TipoOperazione
            Case eGecoonline_DatiRicevuti_Operazione.Eliminazione
                vOggetto = CaricaOggetto(GetTipo, IdOggetto)
                ' A deletion whose object is already gone returns Nothing without a log entry, so
                ' ApprovaDatiRicevuti leaves it out of the ids it reports as approved.
                If Not AssignedAndSet(vOggetto) Then Return Nothing
                vOggetto.Elimina()
                Return vOggetto
            Case eGecoonline_DatiRicevuti_Operazione.Inserimento
                Dim vClasse As Type = GetClasseDaTipo(GetTipo)
                ' A type with no archive class cannot be created, and returns Nothing without a
                ' log entry.
                If vClasse Is Nothing Then Return Nothing
                ' Activator.CreateInstance needs a public parameterless constructor on the mapped
                ' class; the new object is only stored by Persisti below.
                vOggetto = CType(Activator.CreateInstance(vClasse), CPerElement)
                Dim vPadre As CPerElement = CaricaOggetto(TipoPadre, IdPadre)
                If AssignedAndSet(vPadre) Then
                    ' Links the new object through the first link field whose element class is
                    ' exactly the parent's runtime type, since a base-class match does not count.
                    ' With no such field, or no parent, the object is saved unlinked.
                    For Each vCampo As CField In vOggetto.ElencoCampi
                        Dim vLink As CPerLinkField = TryCast(vCampo, CPerLinkField)
                        If vLink IsNot Nothing AndAlso vLink.ClasseElemento Is vPadre.GetType Then
                            vLink.LinkedElement = vPadre
                            Exit For
                        End If
                    Next
                End If
            ' Every other operation edits the existing object; a missing object is logged with
            ' this data's Descrizione and skipped.
            Case Else
                vOggetto = CaricaOggetto(GetTipo, IdOggetto)
                If Not AssignedAndSet(vOggetto) Then
                    pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, Descrizione & ": oggetto non presente in archivio", "Dati ricevuti dal sito", "", False))
                    Return Nothing
                End If
        End Select

        If Dati <> "" Then
            Dim vValori As JObject = JObject.Parse(Dati)
            For Each vProp As JProperty In vValori.Properties
                ' Id is skipped so received values never overwrite the record key, and link fields
                ' are skipped so they cannot repoint a relation. Names with no matching field are
                ' ignored. For example, {"Nome":"X","Id":5,"Altro":1} sets only Nome, if the
                ' object has that field.
                If String.Equals(vProp.Name, "Id", StringComparison.OrdinalIgnoreCase) Then Continue For
                If vOggetto.ElencoCampi.Contiene(vProp.Name) AndAlso TypeOf vOggetto.getCampo(vProp.Name) IsNot CPerLinkField Then
                    vOggetto.getCampo(vProp.Name).AsString = vProp.Value.ToString
                End If
            Next
        End If
        ' A failed save is logged and returns Nothing, so the item is not sent to the site as
        ' approved.
        If vOggetto.Persisti(True, True) <> SqlRisultato.OK Then
            pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, Descrizione & ": impossibile salvare " & vOggetto.NomeSingolo, "Dati ricevuti dal sito", "", False))
            Return Nothing
        End If
        Return vOggetto
    End Function

    ''' <summary>
    ''' Lists and log messages show the description received from the site, not one built from the
    ''' archive object.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Descrizione
    End Function

End Class
