''' <summary>
''' Represents one payment row whose persisted fields hold condominium code and name, origin and
''' payment exercise names, description, date, amount, type and a link to a
''' CRegistrazioneContabile_Pagamento. The constructor registers the persisted fields,
''' DoCreaCampiNonPersistenti adds calculated fields by name, and DoAssegnaEventiACampi then looks
''' those same names up to attach a value handler and, for five of them, the shared group-closing
''' handler CalcolaTotaliGruppo. The typed properties read and write straight through getCampo, so
''' every field name used there must match one registered here.
''' </summary>
Public Class CPagamentoFuoriEsercizio
    Inherits CVirtualElement
    Public Sub New()
        MyBase.New()
        ' Registered through the linker variant because LinkPagamento DirectCasts this field to
        ' CPerLinkField, which throws InvalidCastException if the field is created any other way.
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Pagamento", PerFieldType.ftInteger, GetType(CRegistrazioneContabile_Pagamento))
        ' The names given here are the keys that the properties below pass to getCampo, so
        ' renaming one means renaming it in its property too.
        Me.ElencoCampi.CreaEAggiungiCampo("Codice_Condominio", PerFieldType.ftString, -1, False, False)
        Me.ElencoCampi.CreaEAggiungiCampo("Nome_Condominio", PerFieldType.ftString, -1, False, False)
        Me.ElencoCampi.CreaEAggiungiCampo("Nome_Lungo_Esercizio_Origine", PerFieldType.ftString, -1, False, True)
        Me.ElencoCampi.CreaEAggiungiCampo("Nome_Esercizio_Origine", PerFieldType.ftString, -1, False, False)
        Me.ElencoCampi.CreaEAggiungiCampo("Nome_Lungo_Esercizio_Pagamento", PerFieldType.ftString, -1, False, True)
        Me.ElencoCampi.CreaEAggiungiCampo("Nome_Esercizio_Pagamento", PerFieldType.ftString, -1, False, True)
        Me.ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, False)
        Me.ElencoCampi.CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, Nothing)
        Me.ElencoCampi.CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, False, 0)
        Me.ElencoCampi.CreaEAggiungiCampo("Tipo", PerFieldType.ftString, -1, False, False)
    End Sub

    ''' <summary>
    ''' The base fields are created first, then the calculated ones; their names must match the
    ''' lookups in DoAssegnaEventiACampi exactly.
    ''' </summary>
    Public Overrides Sub DoCreaCampiNonPersistenti(ByVal vSender As Object)
        MyBase.DoCreaCampiNonPersistenti(vSender)
        With Me.ElencoCampiNonPersistenti
            .CreaEAggiungiCampoNonPersistente("Calc_Importo")
            .CreaEAggiungiCampoNonPersistente("Calc_GruppoGenerico")
            .CreaEAggiungiCampoNonPersistente("Calc_Nominativo")
            .CreaEAggiungiCampoNonPersistente("Calc_CodiceCondominioEsercizioPagamentoLungo")
            .CreaEAggiungiCampoNonPersistente("Calc_Condominio")
            .CreaEAggiungiCampoNonPersistente("Calc_Tipo")
            .CreaEAggiungiCampoNonPersistente("Calc_CodiceCondominioEsercizioOrigineLungo")
        End With
    End Sub

    ''' <summary>
    ''' Calc_Importo and Calc_GruppoGenerico get only a value handler, so they add nothing to group
    ''' footers; the other five all share CalcolaTotaliGruppo for group closing.
    ''' </summary>
    Public Overrides Sub DoAssegnaEventiACampi(ByVal vSender As Object)
        With Me.ElencoCampiNonPersistenti
            .getCampo("Calc_Importo").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaImporto)
            .getCampo("Calc_GruppoGenerico").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaGruppoGenerico)
            With .getCampo("Calc_Nominativo")
                .EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaNominativo)
                .EventManager.OnCalcolaChiusuraGruppo = New CFieldEventManager.CalcolaChiusuraGruppoEvent(AddressOf CalcolaTotaliGruppo)
            End With
            With .getCampo("Calc_CodiceCondominioEsercizioPagamentoLungo")
                .EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaCodiceCondominioEsercizioPagamentoLungo)
                .EventManager.OnCalcolaChiusuraGruppo = New CFieldEventManager.CalcolaChiusuraGruppoEvent(AddressOf CalcolaTotaliGruppo)
            End With
            With .getCampo("Calc_Condominio")
                .EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaCondominio)
                .EventManager.OnCalcolaChiusuraGruppo = New CFieldEventManager.CalcolaChiusuraGruppoEvent(AddressOf CalcolaTotaliGruppo)
            End With
            With .getCampo("Calc_Tipo")
                .EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaTipo)
                .EventManager.OnCalcolaChiusuraGruppo = New CFieldEventManager.CalcolaChiusuraGruppoEvent(AddressOf CalcolaTotaliGruppo)
            End With
            With .getCampo("Calc_CodiceCondominioEsercizioOrigineLungo")
                .EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaCodiceCondominioEsercizioOrigineLungo)
                .EventManager.OnCalcolaChiusuraGruppo = New CFieldEventManager.CalcolaChiusuraGruppoEvent(AddressOf CalcolaTotaliGruppo)
            End With
        End With
    End Sub

    ''' <summary>
    ''' Builds a group footer as "FieldName=value" strings appended to vOutStringList: a Descrizione
    ''' line with the group label and a Calc_Importo line with the summed amount. vTotAvere is never
    ''' changed, so the total is just the sum of Importo. For example, a leaf group with rows of 10,
    ''' 20 and 5.5 adds its label line and the formatted 35.5.
    ''' </summary>
    Public Sub CalcolaTotaliGruppo(ByRef vGruppo As Object, ByRef vList As Object, ByRef vOutStringList As List(Of String))
        Dim vNewStr As String
        Dim vTotDare As Double = 0
        Dim vTotAvere As Double = 0
        Dim vReg As CPagamentoFuoriEsercizio = Nothing
        Dim vGroup As MSControls.MSListViewGroup
        ' vGruppo arrives as Object and is assigned without a cast, so it must really be an
        ' MSListViewGroup.
        vGroup = vGruppo
        Dim vOggetti = vGruppo.ListaOggettiCorrelati
        'vedo se sono al penultimo livello, per non ripetere anche il totale del gruppo unico
        If vGroup.ListaSottoGruppi.Count > 1 OrElse vGroup.ListaOggettiCorrelati.Count > 1 Then
            ' Only leaf groups, those with no subgroups, produce a footer; higher levels pass the
            ' outer test but emit nothing.
            If vGroup.ListaSottoGruppi.Count = 0 Then
                'ultimi due livelli
                For Each vReg In vOggetti
                    vTotDare += vReg.Importo
                Next
                ' vReg stays Nothing when the loop runs zero times, so this guard keeps an empty
                ' group from emitting a footer.
                If Assigned(vReg) Then
                    vNewStr = "Descrizione=" & vGroup.Label
                    vOutStringList.Add(vNewStr)
                    vNewStr = "Calc_Importo=" & FormattaValuta(vTotDare - vTotAvere, True)
                    vOutStringList.Add(vNewStr)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The result goes back through the ByRef Sender; code "C01" with long payment name "ES1"
    ''' yields "C01 - ES1".
    ''' </summary>
    Public Sub CalcolaCodiceCondominioEsercizioPagamentoLungo(ByRef Sender As Object)
        Sender = Me.CodiceCondominio & " - " & Me.NomeLungoEsercizioPagamento
    End Sub


    ''' <summary>
    ''' Same shape as the payment variant, but uses the origin exercise long name.
    ''' </summary>
    Public Sub CalcolaCodiceCondominioEsercizioOrigineLungo(ByRef Sender As Object)
        Sender = Me.CodiceCondominio & " - " &
            Me.NomeLungoEsercizioOrigine
    End Sub

    Public Sub CalcolaCondominio(ByRef Sender As Object)
        Sender = Me.NomeCondominio
    End Sub


    ''' <summary>
    ''' Maps the stored type to a display heading: the two enum members and the literal "MOV" get
    ''' their own labels, and any other value, empty included, becomes "ALTRI MOVIMENTI".
    ''' </summary>
    Public Sub CalcolaTipo(ByRef Sender As Object)
        Select Case Me.Tipo
            Case eTipoRegistrazioneContabile.BILANCIO_CONSUNTIVO
                Sender = "RENDICONTO"
            Case eTipoRegistrazioneContabile.INCASSO
                Sender = "INCASSI"
            Case "MOV"
                Sender = "MOVIMENTI GENERICI"
            Case Else
                Sender = "ALTRI MOVIMENTI"
        End Select
    End Sub


    ''' <summary>
    ''' Each property reads or writes the field on every access without caching, so a value set
    ''' through the field list is seen here at once.
    ''' </summary>
    Public Property CodiceCondominio As String
        Get
            Return Me.getCampo("Codice_Condominio").AsString
        End Get
        Set(value As String)
            Me.getCampo("Codice_Condominio").AsString = value
        End Set
    End Property

    Public Property Tipo As String
        Get
            Return Me.getCampo("Tipo").AsString
        End Get
        Set(value As String)
            Me.getCampo("Tipo").AsString = value
        End Set
    End Property

    Public Property NomeCondominio As String
        Get
            Return Me.getCampo("Nome_Condominio").AsString
        End Get
        Set(value As String)
            Me.getCampo("Nome_Condominio").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Formats only this row's amount; group totals are formatted separately in
    ''' CalcolaTotaliGruppo.
    ''' </summary>
    Public Sub CalcolaImporto(ByRef Sender As Object)
        Sender = FormattaValuta(Me.Importo, False)
    End Sub

    Public Sub CalcolaNominativo(ByRef Sender As Object)
        ' Returns a fixed placeholder for every row, so grouping on this field puts all rows in
        ' one group.
        Sender = "(-----------)"
    End Sub

    Public Property NomeEsercizioOrigine As String
        Get
            Return Me.getCampo("Nome_Esercizio_Origine").AsString
        End Get
        Set(value As String)
            Me.getCampo("Nome_Esercizio_Origine").AsString = value
        End Set
    End Property

    Public Property NomeEsercizioPagamento As String
        Get
            Return Me.getCampo("Nome_Esercizio_Pagamento").AsString
        End Get
        Set(value As String)
            Me.getCampo("Nome_Esercizio_Pagamento").AsString = value
        End Set
    End Property

    Public Property NomeLungoEsercizioPagamento As String
        Get
            Return Me.getCampo("Nome_Lungo_Esercizio_Pagamento").AsString
        End Get
        Set(value As String)
            Me.getCampo("Nome_Lungo_Esercizio_Pagamento").AsString = value
        End Set
    End Property

    Public Property NomeLungoEsercizioOrigine As String
        Get
            Return Me.getCampo("Nome_Lungo_Esercizio_Origine").AsString
        End Get
        Set(value As String)
            Me.getCampo("Nome_Lungo_Esercizio_Origine").AsString = value
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return Me.getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Constant label, so grouping on this field gathers every row under "MOVIMENTI".
    ''' </summary>
    Public Sub CalcolaGruppoGenerico(ByRef Sender As Object)
        Sender = "MOVIMENTI"
    End Sub

    ''' <summary>
    ''' Stored in a currency field but exposed as Double, and it is the value summed in group
    ''' totals.
    ''' </summary>
    Public Property Importo As Double
        Get
            Return Me.getCampo("Importo").AsCurrency
        End Get
        Set(value As Double)
            Me.getCampo("Importo").AsCurrency = value
        End Set
    End Property

    ''' <summary>
    ''' Gets and sets the linked payment element through the link field rather than the raw
    ''' Id_Pagamento value.
    ''' </summary>
    Public Property LinkPagamento As CRegistrazioneContabile_Pagamento
        Get
            Return DirectCast(Me.getCampo("Id_Pagamento"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRegistrazioneContabile_Pagamento)
            DirectCast(Me.getCampo("Id_Pagamento"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Data As Date
        Get
            Return Me.getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data").AsDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' The short description is just Descrizione, and it is reused at the end of the long one.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Me.Descrizione
    End Function

    ''' <summary>
    ''' Joins the condominium code, the date in Italian format and the short description, giving
    ''' "code - date description".
    ''' </summary>
    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Return Me.CodiceCondominio & " - " & FormattaData(Me.Data, eTipoFormatoData.eTFD_Italiano) & " " & Me.CreaDescrizioneBreve
    End Function
End Class
