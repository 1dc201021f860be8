''' <summary>
''' Un flusso MAV (CBI) letto o scritto (tabella mavim, come la legge frmMAV_Teste): tipo (invio, ritorno), conto del
''' condominio, descrizione, data di creazione, data, nome del file, testo del record di testa IM e i suoi MAV (record 14
''' con 20, 30 e 51).
''' </summary>
Public Class CMAV_Testa
    Inherits CPerElement

    ''' <summary>
    ''' Maps to table mavim with sequence Seqmavim. Data_Creazione defaults to Now as taken when the
    ''' object is built, Data starts null, and Id_Tipo links to the TipiFlussiMAV catalogue, which
    ''' ImportaFile sets to the return type.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeTabella = "mavim"
        DescrizioneTabella = "Flussi MAV"
        NomeSingolo = "Flusso MAV"
        NomeSequence = "Seq" & NomeTabella

        ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, 250, False, True, "").CampoDescrittivo = True
        ElencoCampi.CreaEAggiungiCampo("Data_Creazione", PerFieldType.ftDateTime, 0, False, True, Now)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_CC_Condominio", PerFieldType.ftInteger, GetType(CPonteCondominioConto), "Conto del condominio", 0, True)
        ElencoCampi.CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, "null")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, 0, "TipiFlussiMAV")
        ElencoCampi.CreaEAggiungiCampo("Nome_File", PerFieldType.ftString, 250, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Testa", PerFieldType.ftString, 120, False, True, "")
    End Sub

    ''' <summary>
    ''' Adds four calculated fields that are not saved. Their names must match the ones
    ''' DoAssegnaEventiACampi wires to the Calcola methods.
    ''' </summary>
    Public Overrides Sub DoCreaCampiNonPersistenti(vSender As Object)
        MyBase.DoCreaCampiNonPersistenti(vSender)
        For Each vNome As String In {"Calc_Periodo", "Calc_PeriodoDataAgg", "Calc_Tipo", "Calc_CodiceNomeCondominio"}
            ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente(vNome)
        Next
    End Sub

    Public Overrides Sub DoAssegnaEventiACampi(vSender As Object)
        MyBase.DoAssegnaEventiACampi(vSender)
        ' Each calculated field gets its handler, and the handler writes the value into its ByRef
        ' Sender argument.
        getCampo("Calc_Periodo").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaPeriodo)
        getCampo("Calc_PeriodoDataAgg").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaPeriodoDataAgg)
        getCampo("Calc_Tipo").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaTipo)
        getCampo("Calc_CodiceNomeCondominio").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaCondominio)
    End Sub

    ''' <summary>I gruppi dell'elenco: il mese della creazione o della modifica (es. "MARZO 2047"), il tipo.</summary>
    Private Sub CalcolaPeriodo(ByRef Sender As Object)
        ' Gives the month name in the current culture, upper-cased, followed by the year of
        ' DataCreazione.
        Sender = UCase(Format(DataCreazione, "MMMM") & " " & Year(DataCreazione))
    End Sub

    Private Sub CalcolaPeriodoDataAgg(ByRef Sender As Object)
        ' Same format as CalcolaPeriodo, but taken from the Data_Agg field instead of
        ' DataCreazione.
        Dim vData As Date = getCampo("Data_Agg").AsDateTime
        Sender = UCase(Format(vData, "MMMM") & " " & Year(vData))
    End Sub

    Private Sub CalcolaTipo(ByRef Sender As Object)
        ' Gives empty text when no type is linked, instead of reading Descrizione from a missing
        ' reference.
        Sender = If(AssignedAndSet(LinkTipo), LinkTipo.Descrizione, "")
    End Sub

    Private Sub CalcolaCondominio(ByRef Sender As Object)
        Dim vPonte As CPonteCondominioConto = LinkContoCondominio
        ' The condominium label needs both links, the account bridge and its condominium. If
        ' either is missing, the value is empty.
        Sender = If(AssignedAndSet(vPonte) AndAlso AssignedAndSet(vPonte.LinkCondominio), vPonte.LinkCondominio.SysDescrizioneBreve, "")
    End Sub

    Public Property Descrizione As String
        Get
            Return getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property DataCreazione As Date
        Get
            Return getCampo("Data_Creazione").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Creazione").AsDateTime = value
        End Set
    End Property

    ''' <summary>Il conto del condominio del flusso (ContiCondominio, come lo lega l'elenco dei flussi).</summary>
    Public Property LinkContoCondominio As CPonteCondominioConto
        Get
            Return getCampo("Id_CC_Condominio").LinkedElement
        End Get
        Set(value As CPonteCondominioConto)
            getCampo("Id_CC_Condominio").LinkedElement = value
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

    Public Property LinkTipo As CCatalogo
        Get
            Return getCampo("Id_Tipo").LinkedElement
        End Get
        Set(value As CCatalogo)
            getCampo("Id_Tipo").LinkedElement = value
        End Set
    End Property

    Public Property NomeFile As String
        Get
            Return getCampo("Nome_File").AsString
        End Get
        Set(value As String)
            getCampo("Nome_File").AsString = value
        End Set
    End Property

    Public Property Testa As String
        Get
            Return getCampo("Testa").AsString
        End Get
        Set(value As String)
            getCampo("Testa").AsString = value
        End Set
    End Property

    Private fCollR14 As CPerDetails

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim vJoin As New CPerListaJoins
        vJoin.Add(New CPerJoin("Id_Testa", getCampo("Id")))
        ' Registers the record 14 detail joined on Id_Testa equal to this flow's Id, under the
        ' name that R14 looks up.
        CType(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CMAV_Record14), vJoin, "Record 14")
    End Sub

    ''' <summary>I MAV del flusso (record 14).</summary>
    Public ReadOnly Property R14 As CPerDetails
        Get
            ' Loads the detail into fCollR14 on every read. ImportaFile adds each record 14
            ' through it and reports its Count after saving.
            ElencoDettagli.CaricaDalNome(fCollR14, "Record 14")
            Return fCollR14
        End Get
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vTipo As String = ""
        If AssignedAndSet(LinkTipo) Then vTipo = LinkTipo.Descrizione
        ' Joins "MAV" and the type description with " - ", then the short Italian form of Data
        ' with " del ". ImportaFile uses this label in its message for each flow.
        Return Txt_ConcatenaStringa(Txt_ConcatenaStringa("MAV", vTipo, " - "), FormattaData(Data, eTipoFormatoData.eFTD_ItalianoCorto), " del ")
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' Appends the file name to the short label with " - ".
        Return Txt_ConcatenaStringa(CreaDescrizioneBreve(vFromEditor), NomeFile, " - ")
    End Function

End Class
