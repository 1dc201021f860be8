''' <summary>
''' A person's share in a building unit for a year, kept in the QuotePersona table. It links the
''' year, the unit, the person, the role and the unit's bridge share, and stores validity dates, a
''' percentage and balances. Collection and personal-expense lines are read from the
''' accounting-entry detail table, filtered by this quota's Id and by the catalogue value of the
''' entry type, and cached in two fields. SaldoFinaleCalcolato combines the opening balance, the
''' year's statement allocation, the personal expenses and the collections. The text helpers build
''' labels from the unit's building, stair and internal number and from the period. On save,
''' CheckDati copies the year's dates when Usa_Date_Esercizio is set, then validates.
''' </summary>
Public Class CQuotaPersona
    Inherits CPerElement

    ''' <summary>
    ''' Cache of collection lines. GetVersamenti fills it on the first read and replaces it whenever
    ''' pRicarica is True.
    ''' </summary>
    Private fCollVersamenti As CPerCollection
    ''' <summary>
    ''' Cache of personal-expense lines. SpesePersonali fills it on the first read, and nothing in
    ''' this class resets it, so expenses booked later are not seen through this instance.
    ''' </summary>
    Private fCollSpesePersonali As CPerCollection

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Quote delle persone nelle unità immobiliari"
        NomeTabella = "QuotePersona"
        NomeSingolo = "Quota persona"
        ' The sequence name is built from the table name, giving "SeqQuotePersona".
        NomeSequence = "Seq" & NomeTabella

        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_UI", PerFieldType.ftInteger, GetType(CUnitàImmobiliare), "Unità immobiliare", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Nominativo", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Tipo_Ruolo", PerFieldType.ftInteger, GetType(CCatalogo), "Ruolo", 0, True, False, 0, "TipiRuoli", Nothing)
            .CreaEAggiungiCampoLinker("Id_Ponte_UI", PerFieldType.ftInteger, GetType(CPonteQuotaUI), "Quota nell'unità", 0, True, False, 0, "", Nothing)
            ' The dates default to null. Throughout this class Date.MinValue is treated as an
            ' unset date, which acts as an open bound.
            .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
            ' Defaults to "S", so a new quota follows the year. While the flag stays set,
            ' CheckDati overwrites both dates with the year's dates on every save.
            .CreaEAggiungiCampo("Usa_Date_Esercizio", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
            ' The default of 100 means the whole share. VerificaElemento rejects values below 0 or
            ' above 100.
            .CreaEAggiungiCampo("Percentuale", PerFieldType.ftDouble, 0, False, True, 100, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Saldo_Iniziale", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Saldo_Inizio_Input", PerFieldType.ftDouble, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Saldo_Finale", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Residuo", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        End With
    End Sub

    Public Property LinkEsercizio As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkUI As CUnitàImmobiliare
        Get
            Return DirectCast(Me.getCampo("Id_UI"), CPerLinkField).LinkedElement
        End Get
        Set(value As CUnitàImmobiliare)
            DirectCast(Me.getCampo("Id_UI"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTipoRuolo As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo_Ruolo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo_Ruolo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkPonteUI As CPonteQuotaUI
        Get
            Return DirectCast(Me.getCampo("Id_Ponte_UI"), CPerLinkField).LinkedElement
        End Get
        Set(value As CPonteQuotaUI)
            DirectCast(Me.getCampo("Id_Ponte_UI"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property DataInizio As Date
        Get
            Return Me.getCampo("Data_Inizio").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Inizio").AsDateTime = value
        End Set
    End Property

    Public Property DataFine As Date
        Get
            Return Me.getCampo("Data_Fine").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Fine").AsDateTime = value
        End Set
    End Property

    Public Property UsaDateEsercizio As Boolean
        Get
            Return Me.getCampo("Usa_Date_Esercizio").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Usa_Date_Esercizio").AsBoolean = value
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

    Public Property SaldoIniziale As Decimal
        Get
            Return Me.getCampo("Saldo_Iniziale").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Saldo_Iniziale").AsCurrency = value
        End Set
    End Property

    Public Property SaldoFinale As Decimal
        Get
            Return Me.getCampo("Saldo_Finale").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Saldo_Finale").AsCurrency = value
        End Set
    End Property

    Public Property Residuo As Boolean
        Get
            Return Me.getCampo("Residuo").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Residuo").AsBoolean = value
        End Set
    End Property

    ''' <summary>The lines of collection entries (type "1") charged to this quota.</summary>
    Public Function GetVersamenti(ByVal pRicarica As Boolean) As CPerCollection
        ' When the cache is already filled and pRicarica is False, the stored lines are returned
        ' unchanged. SaldoFinaleCalcolato passes True so that it sees collections booked since the
        ' first read.
        If pRicarica OrElse Not Assigned(fCollVersamenti) Then fCollVersamenti = CaricaDettagli(eTipoRegistrazioneContabile.eTRC_Incasso)
        Return fCollVersamenti
    End Function

    Public ReadOnly Property Versamenti As CPerCollection
        Get
            Return GetVersamenti(False)
        End Get
    End Property

    ''' <summary>The lines of expense entries (type "2") charged to this quota personally.</summary>
    Public ReadOnly Property SpesePersonali As CPerCollection
        Get
            ' Unlike GetVersamenti, this property has no reload option. Once the personal expenses
            ' are loaded, they are kept.
            If Not Assigned(fCollSpesePersonali) Then fCollSpesePersonali = CaricaDettagli(eTipoRegistrazioneContabile.eTRC_Consuntivo)
            Return fCollSpesePersonali
        End Get
    End Property

    Private Function CaricaDettagli(ByVal pTipo As eTipoRegistrazioneContabile) As CPerCollection
        ' A collection bound to this element and to MainDB. The conditions added below restrict it
        ' before Carica runs the query.
        Dim lColl As New CPerCollection(True, Me, MainDB)
        lColl.CaricaElementi(GetType(CRegistrazioneContabile_Dettaglio))
        ' The default ordering is cleared, so the lines come back in whatever order the database
        ' gives them.
        lColl.ListaOrdinamenti.Clear()
        ' Only lines charged to this quota are kept.
        lColl.ListaCondizioni.AggiungiFiltro("", "Id_Quota_Persona", " = ", Me.Id)
        ' This condition and the next compare columns rather than values. They join each line to
        ' its entry, and the entry to its catalogue type row, so that the last filter can test the
        ' type.
        lColl.ListaCondizioni.AggiungiFiltro("registrazionicontabili", "id", " = ", "registrazionicontabilidettagli.id_registrazione_contabile")
        lColl.ListaCondizioni.AggiungiFiltro("catalogo", "id", " = ", "registrazionicontabili.id_tipo")
        ' The enum's integer is quoted with SqlString, so the catalogue column valore is matched
        ' as text.
        lColl.ListaCondizioni.AggiungiFiltro("catalogo", "valore", " = ", MainDB.SqlString(CInt(pTipo)))
        lColl.Carica()
        Return lColl
    End Function

    ''' <summary>
    ''' The balance at the year end: the opening balance plus this quota's share of the last
    ''' statement allocation of the year (when one was made) and its personal expenses, less
    ''' what it paid. Positive is owed by the person.
    ''' </summary>
    Public Function SaldoFinaleCalcolato() As Decimal
        ' The calculation starts from the stored opening balance. The stored Saldo_Finale is not
        ' read here.
        Dim lSaldo As Decimal = Me.SaldoIniziale
        Dim lRiparto As CRipartizioni = Nothing
        ' With no year, or with a year that has no statement allocation, the share term is left
        ' out and only expenses and collections count.
        If AssignedAndSet(Me.LinkEsercizio) Then lRiparto = Me.LinkEsercizio.RipartizioneRendiconto
        If Assigned(lRiparto) Then
            lSaldo += CDec(lRiparto.GetImportoQuotaPersona(Me))
        End If
        ' The personal expenses come from the cache and may have been read earlier. Each amount
        ' raises what the person owes.
        For Each lDettaglio As CRegistrazioneContabile_Dettaglio In Me.SpesePersonali
            lSaldo += lDettaglio.Importo
        Next
        ' Collections are re-read on every call. Example: opening balance 50, allocated share 300,
        ' expenses 20 and collections 250 give 50 + 300 + 20 - 250 = 120.
        For Each lVersamento As CRegistrazioneContabile_Dettaglio In Me.GetVersamenti(True)
            lSaldo -= lVersamento.Importo
        Next
        ' The result is rounded to cents with midpoints away from zero. For example, 120.345 gives
        ' 120.35 and -120.345 gives -120.35.
        Return Math.Round(lSaldo, 2, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>True when the unit of the quota belongs to one of the given stairs (none given: always).</summary>
    Public Function UsaConQuesteScale(ByRef pScale As CPerCollection) As Boolean
        ' A quota without a unit fits only when no stair filter is given: Nothing or an empty
        ' collection returns True, and any stair returns False.
        If Not AssignedAndSet(Me.LinkUI) Then Return (pScale Is Nothing OrElse pScale.Count = 0)
        ' With a unit, the decision is left entirely to the unit's own check.
        Return Me.LinkUI.UsaConQuesteScale(pScale)
    End Function

    ''' <summary>"ed. X sc. Y int. Z" of the unit of the quota.</summary>
    Public Sub CalcolaEdificioScalaInterno(ByRef Sender As Object)
        Dim lTesto As String = ""
        If AssignedAndSet(Me.LinkUI) Then
            If AssignedAndSet(Me.LinkUI.LinkScala) Then
                ' The building part is added only when the unit's stair has a building. The stair
                ' part below needs only the stair.
                If AssignedAndSet(Me.LinkUI.LinkScala.LinkEdificio) Then lTesto = "ed. " & Me.LinkUI.LinkScala.LinkEdificio.CreaDescrizioneBreve()
                lTesto = Txt_ConcatenaStringa(lTesto, "sc. " & Me.LinkUI.LinkScala.CreaDescrizioneBreve(), " ")
            End If
            ' The internal number is added whenever a unit is set, even without a stair. With
            ' every link set the text reads like "ed. A sc. B int. 3".
            lTesto = Txt_ConcatenaStringa(lTesto, "int. " & Me.LinkUI.GetStringaInterno(), " ")
        End If
        ' The text is returned through the ByRef Sender parameter, the same way the other Calcola
        ' methods do. Without a unit, Sender becomes an empty string.
        Sender = lTesto
    End Sub

    ''' <summary>"name - ed. X sc. Y int. Z (period)" of the quota.</summary>
    Public Sub CalcolaRagioneSocialeConInternoCompleto(ByRef Sender As Object)
        ' Declared as Object because CalcolaEdificioScalaInterno writes its result through a ByRef
        ' Object parameter.
        Dim lInterno As Object = ""
        CalcolaEdificioScalaInterno(lInterno)
        Dim lTesto As String = ""
        If AssignedAndSet(Me.LinkAnagrafica) Then lTesto = Me.LinkAnagrafica.RagioneSociale
        lTesto = Txt_ConcatenaStringa(lTesto, CStr(lInterno), " - ")
        ' True here drops the period when the quota spans exactly the year's dates, so only
        ' partial-year quotas show one.
        Dim lPeriodo As String = GetTestoPeriodo(True)
        If lPeriodo <> "" Then lTesto &= " (" & lPeriodo & ")"
        Sender = lTesto
    End Sub

    ''' <summary>
    ''' "dal dd/mm/yyyy al dd/mm/yyyy"; with pSoloSeDiversoDaEsercizio the text is empty when the
    ''' quota spans the whole year.
    ''' </summary>
    Public Function GetTestoPeriodo(ByVal pSoloSeDiversoDaEsercizio As Boolean) As String
        ' The whole-year test is made only when asked for and a year is linked. Without a year,
        ' the period falls through to the checks below.
        If pSoloSeDiversoDaEsercizio AndAlso AssignedAndSet(Me.LinkEsercizio) Then
            ' Both dates must match the year's dates. A quota that starts with the year but ends
            ' earlier still shows its period.
            If Me.DataInizio = Me.LinkEsercizio.DataInizio AndAlso Me.DataFine = Me.LinkEsercizio.DataFine Then Return ""
        End If
        ' When both dates are unset there is no period, whatever the flag says.
        If Me.DataInizio = Date.MinValue AndAlso Me.DataFine = Date.MinValue Then Return ""
        Return "dal " & FormattaData(Me.DataInizio, eTipoFormatoData.eTFD_Italiano) & " al " & FormattaData(Me.DataFine, eTipoFormatoData.eTFD_Italiano)
    End Function

    ''' <summary>The person's name followed, with pSoloSeDiversoDaEsercizio, by the period when it is not the whole year.</summary>
    Public Function RagioneSocialeConData(ByVal pSoloSeDiversoDaEsercizio As Boolean) As String
        Dim lTesto As String = ""
        If AssignedAndSet(Me.LinkAnagrafica) Then lTesto = Me.LinkAnagrafica.RagioneSociale
        Dim lPeriodo As String = GetTestoPeriodo(pSoloSeDiversoDaEsercizio)
        If lPeriodo <> "" Then lTesto &= " (" & lPeriodo & ")"
        Return lTesto
    End Function

    ''' <summary>True when the quota is in force on pData.</summary>
    Public Function ValidaAllaData(ByVal pData As Date) As Boolean
        ' An unset start is open. A date equal to DataInizio counts as valid, so the bound is
        ' inclusive.
        If Me.DataInizio <> Date.MinValue AndAlso pData < Me.DataInizio Then Return False
        ' The end bound is inclusive too. With both dates unset, every date is valid.
        If Me.DataFine <> Date.MinValue AndAlso pData > Me.DataFine Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The unit's bridge shares that take part in the deduction for works on common parts at pData:
    ''' those valid at that date with a deduction percentage, or flagged for the communications. When
    ''' none has a deduction percentage, this quota's own bridge share is returned.
    ''' </summary>
    Public Function GetPonteQuoteUI_DetrazioneLavoriComuni(ByVal pData As Date) As CPerCollection
        ' An in-memory collection typed for bridge shares. It is only filled, never loaded from
        ' the database.
        Dim lColl As New CPerCollection(GetType(CPonteQuotaUI))
        If AssignedAndSet(Me.LinkUI) Then
            For Each lPonte As CPonteQuotaUI In Me.LinkUI.QuotePonte.Validi(True)
                ' When pData is Date.MinValue the date filter is skipped, and every share returned
                ' by Validi(True) goes on to the percentage test.
                If pData <> Date.MinValue Then
                    ' Unset share dates are open. A share that starts after pData, or ends before
                    ' it, is skipped, so both ends are inclusive.
                    If lPonte.DataInizio <> Date.MinValue AndAlso lPonte.DataInizio > pData Then Continue For
                    If lPonte.DataFine <> Date.MinValue AndAlso lPonte.DataFine < pData Then Continue For
                End If
                ' A share is kept for a nonzero deduction percentage or for the communications
                ' flag alone, so a share with 0 percent can still be returned.
                If lPonte.PercentualeDetrazionePartiComuni <> 0 OrElse lPonte.IncludiInComunicazioni Then
                    lColl.AggiungiNuovo(lPonte, -1, Nothing, True, Nothing, True)
                End If
            Next
        End If
        ' The quota's own bridge share is used only when nothing qualified, which includes the
        ' case of no unit. With neither, the result is empty.
        If lColl.Count = 0 AndAlso AssignedAndSet(Me.LinkPonteUI) Then lColl.AggiungiNuovo(Me.LinkPonteUI, -1, Nothing, True, Nothing, True)
        Return lColl
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lTesto As String = ""
        If AssignedAndSet(Me.LinkAnagrafica) Then lTesto = Me.LinkAnagrafica.RagioneSociale
        ' Each part is added only when its link is set, giving for example "Name - int. 3 - role
        ' description".
        If AssignedAndSet(Me.LinkUI) Then lTesto = Txt_ConcatenaStringa(lTesto, "int. " & Me.LinkUI.GetStringaInterno(), " - ")
        If AssignedAndSet(Me.LinkTipoRuolo) Then lTesto = Txt_ConcatenaStringa(lTesto, Me.LinkTipoRuolo.Descrizione, " - ")
        Return lTesto
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' The long description always tries to add the period, because False skips the whole-year
        ' test of GetTestoPeriodo.
        Return Txt_ConcatenaStringa(Me.CreaDescrizioneBreve(vFromEditor), GetTestoPeriodo(False), " ")
    End Function

    ''' <summary>
    ''' A quota needs a person and a unit (a new unit not saved yet counts: its owners are added in its editor); its
    ''' percentage lies between 0 and 100 and its dates are in order.
    ''' </summary>
    Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
        If Not AssignedAndSet(Me.LinkAnagrafica) OrElse DirectCast(Me.getCampo("Id_UI"), CPerLinkField).Vuoto Then
            MSMsgBox("Indicare il nominativo e l'unità immobiliare della quota", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        ' Both bounds are inclusive, so 0 and 100 are accepted.
        If Me.Percentuale < 0 OrElse Me.Percentuale > 100 Then
            MSMsgBox("La percentuale deve essere compresa fra 0 e 100", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        ' Dates are compared only when both are set. Equal start and end dates pass.
        If Me.DataInizio <> Date.MinValue AndAlso Me.DataFine <> Date.MinValue AndAlso Me.DataFine < Me.DataInizio Then
            MSMsgBox("La data di fine precede quella di inizio", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        Return MyBase.VerificaElemento(vSender)
    End Function

    Friend Overrides Function CheckDati(ByVal vFermaSuErrore As Boolean, ByVal vSender As Object) As Boolean
        ' This runs before validation, so the date-order check sees the year's dates. Dates typed
        ' by hand while the flag is set are replaced.
        If Me.UsaDateEsercizio AndAlso AssignedAndSet(Me.LinkEsercizio) Then
            Me.DataInizio = Me.LinkEsercizio.DataInizio
            Me.DataFine = Me.LinkEsercizio.DataFine
        End If
        ' A failed validation returns before the base CheckDati runs.
        If Not VerificaElemento(vSender) Then Return False
        Return MyBase.CheckDati(vFermaSuErrore, vSender)
    End Function
End Class
