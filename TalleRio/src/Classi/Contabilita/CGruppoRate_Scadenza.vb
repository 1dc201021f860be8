''' <summary>
''' A due date of a group of instalments: its share of the budget (Percentuale) for the normal due
''' dates, or the date on which the previous year's debit or credit balance is asked (Tipo).
''' </summary>
Public Class CGruppoRate_Scadenza
    Inherits CPerElement

    ''' <summary>
    ''' The table and sequence names are derived from one another: NomeSequence becomes "Seq"
    ''' followed by the table name, "SeqGruppiRateScadenze". The field list below is what every
    ''' property of this class reads and writes through getCampo.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Scadenze dei gruppi di rate"
        NomeTabella = "GruppiRateScadenze"
        NomeSingolo = "Scadenza"
        NomeSequence = "Seq" & NomeTabella

        With ElencoCampi
            ' The linked group supplies the code prefix in CostruisciCodice and the persons walked
            ' by CalcolaTotale. When it is not set, the first gives just the suffix and the second
            ' gives 0.
            .CreaEAggiungiCampoLinker("Id_Gruppo_Rate", PerFieldType.ftInteger, GetType(CGruppoRate), "Gruppo rate", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Numero", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Codice", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            ' Data is not required at field level. VerificaElemento is what refuses a due date
            ' whose date equals Date.MinValue.
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, "null", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Causale", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Percentuale", PerFieldType.ftDouble, 0, False, True, 0, Nothing, "", Nothing, "")
            ' A new due date starts as a normal one, so the 0 to 100 percentage check in
            ' VerificaElemento applies until Tipo is changed to a balance kind.
            .CreaEAggiungiCampo("Tipo", PerFieldType.ftInteger, 0, False, False, eTipoScadenzaRata.eTSR_Normale, Nothing, "", Nothing, "")
        End With
    End Sub

    Public Property LinkGruppoRate As CGruppoRate
        Get
            ' The field was created by CreaEAggiungiCampoLinker, which is why it can be cast to
            ' CPerLinkField to reach the linked group.
            Return DirectCast(Me.getCampo("Id_Gruppo_Rate"), CPerLinkField).LinkedElement
        End Get
        Set(value As CGruppoRate)
            DirectCast(Me.getCampo("Id_Gruppo_Rate"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Numero As Integer
        Get
            Return Me.getCampo("Numero").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Numero").AsInteger = value
        End Set
    End Property

    Public Property Codice As String
        Get
            Return Me.getCampo("Codice").AsString
        End Get
        Set(value As String)
            Me.getCampo("Codice").AsString = value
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

    Public Property Causale As String
        Get
            Return Me.getCampo("Causale").AsString
        End Get
        Set(value As String)
            Me.getCampo("Causale").AsString = value
        End Set
    End Property

    Public Property Percentuale As Double
        Get
            Return Me.getCampo("Percentuale").AsDouble
        End Get
        Set(value As Double)
            Me.getCampo("Percentuale").AsDouble = value
        End Set
    End Property

    Public Property Tipo As eTipoScadenzaRata
        Get
            ' The column holds an integer. CType to an enum does not check the value, so a number
            ' outside eTipoScadenzaRata comes back unchanged and CostruisciCodice handles it as a
            ' normal due date.
            Return CType(Me.getCampo("Tipo").AsInteger, eTipoScadenzaRata)
        End Get
        Set(value As eTipoScadenzaRata)
            Me.getCampo("Tipo").AsInteger = value
        End Set
    End Property

    ''' <summary>The code the instalments of this due date carry: group code and number, or SD/SC for the balance due dates.</summary>
    Public Function CostruisciCodice() As String
        ' The prefix stays empty when there is no group, so the code is then only "SD", "SC" or
        ' the two-digit number.
        Dim lGruppo As String = ""
        If AssignedAndSet(Me.LinkGruppoRate) Then lGruppo = Me.LinkGruppoRate.Codice
        Select Case Me.Tipo
            Case eTipoScadenzaRata.eTSR_SaldoPrecDebito
                Return lGruppo & "SD"
            Case eTipoScadenzaRata.eTSR_SaldoPrecCredito
                Return lGruppo & "SC"
            Case Else
                ' Format "00" pads the number to at least two digits. With group code "A", Numero
                ' 3 gives "A03", 12 gives "A12" and 123 gives "A123".
                Return lGruppo & Format(Me.Numero, "00")
        End Select
    End Function

    ''' <summary>The instalments made for this due date, not cancelled.</summary>
    Public Function GetRate() As CPerCollection
        Dim lColl As New CPerCollection(True, Me, MainDB)
        lColl.CaricaElementi(GetType(CRata))
        ' The default ordering is cleared, so the instalments come back in whatever order the
        ' database returns them.
        lColl.ListaOrdinamenti.Clear()
        lColl.ListaCondizioni.AggiungiFiltro("", "Id_Gruppo_Rate_Scadenza", " = ", Me.Id)
        ' coalesce treats an instalment with no flag as 'N'. Only rows explicitly marked 'S' are
        ' left out.
        lColl.ListaCondizioni.AggiungiFiltro("", "coalesce(Rate.Annullata, 'N')", " <> ", MainDB.SqlString("S"))
        lColl.Carica()
        Return lColl
    End Function

    ''' <summary>The total of the instalments of this due date in the group, in pTotale.</summary>
    Public Sub CalcolaTotale(ByRef pTotale As Double)
        ' The total is reset first, so the caller gets 0 when there is no group.
        pTotale = 0
        If Not AssignedAndSet(Me.LinkGruppoRate) Then Exit Sub
        ' The walk goes group, then person, then quota, then instalment, skipping cancelled
        ' persons and quotas and using only instalments that are not cancelled.
        For Each lGrAna As CGruppoRate_Anagrafica In Me.LinkGruppoRate.Anagrafiche.Validi(True)
            If lGrAna.Annullata Then Continue For
            For Each lGrQP As CGruppoRate_QuotaPersona In lGrAna.QuotePersona.Validi(True)
                If lGrQP.Annullata Then Continue For
                For Each lRata As CRata In lGrQP.RateNonAnnullate()
                    ' Instalments are matched by their Codice, not by the Id link that GetRate
                    ' filters on. Changing this due date's Codice without changing the
                    ' instalments' codes makes the two disagree.
                    If lRata.Codice = Me.Codice Then pTotale += CDbl(lRata.Importo)
                Next
            Next
        Next
    End Sub

    ''' <summary>The calendar entries of this due date.</summary>
    Public Function GetElementiInAgenda(ByVal pTipo As Type) As CPerCollection
        Dim lColl As New CPerCollection(True, Me, GestoreDb)
        lColl.CaricaElementi(pTipo)
        lColl.ListaOrdinamenti.Clear()
        ' Calendar entries are found by object Id together with the runtime class name, so an
        ' entry of another class with the same Id is not picked up.
        lColl.ListaCondizioni.AggiungiFiltro("", "Id_Oggetto", " = ", Me.Id)
        lColl.ListaCondizioni.AggiungiFiltro("", "Nome_Classe", " = ", GestoreDb.SqlString(Me.GetType.Name))
        lColl.Carica()
        Return lColl
    End Function

    ''' <summary>
    ''' The calendar entry of the due date, on its date. The calendar has no category of its own
    ''' for instalments, so the entry goes under the financial years' one.
    ''' </summary>
    Public Overrides Function AggiornaInAgenda(ByVal vSender As Object) As CPerCollection
        Dim lCatalogo As CCatalogo = FunzioniEStampeBralaTix.MainAgenda().GetCatalogoTipo(CMSGestoreAgenda.eTipoAgenda.eTA_Esercizi)
        Dim lColl As New CPerCollection(True, Me, GestoreDb)
        lColl.CaricaElementi(GetType(CMSAgenda_Elemento), , False, TipoCaricamentoFigli.Delegato)
        ' The entry is looked up under the financial years' category found just above.
        Dim lScad As CMSAgenda_Elemento = GetElementoInAgenda(GetType(CMSAgenda_Elemento), lCatalogo)
        Dim lDescrizione As String = "Scadenza rata " & Me.CreaDescrizioneBreve()
        ' Only when both the group and its year are known is the text prefixed with the year's
        ' full name and the entry tied to that year and its condominium.
        If AssignedAndSet(Me.LinkGruppoRate) AndAlso AssignedAndSet(Me.LinkGruppoRate.LinkEsercizio) Then
            lDescrizione = Me.LinkGruppoRate.LinkEsercizio.NomeEsteso & " - " & lDescrizione
            lScad.LinkCondominio = Me.LinkGruppoRate.LinkEsercizio.LinkCondominio
            lScad.LinkEsercizio = Me.LinkGruppoRate.LinkEsercizio
        End If
        lScad.Descrizione = lDescrizione
        ' The entry is dated on this due date's Data.
        lScad.Inizializza(Me, Me.Data, Date.MinValue, lDescrizione, lCatalogo)
        lColl.AggiungiNuovo(lScad)
        Return lColl
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The parts are joined with " - " in the order code, Italian-format date, causale.
        Return Txt_ConcatenaStringa(Txt_ConcatenaStringa(Me.Codice, FormattaData(Me.Data, eTipoFormatoData.eTFD_Italiano), " - "), Me.Causale, " - ")
    End Function

    ''' <summary>A due date needs its date; normal due dates take a percentage between 0 and 100.</summary>
    Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
        ' The date is checked first, so a missing date is the only message shown even when the
        ' percentage is also wrong.
        If Me.Data = Date.MinValue Then
            MSMsgBox("Indicare la data della scadenza", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        ' The bounds are inclusive, so 0 and 100 pass. Balance due dates are not checked at all.
        If Me.Tipo = eTipoScadenzaRata.eTSR_Normale AndAlso (Me.Percentuale < 0 OrElse Me.Percentuale > 100) Then
            MSMsgBox("La percentuale della scadenza deve essere compresa fra 0 e 100", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        ' The base checks run only after both of these have passed.
        Return MyBase.VerificaElemento(vSender)
    End Function
End Class
