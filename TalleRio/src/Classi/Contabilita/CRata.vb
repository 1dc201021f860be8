''' <summary>
''' An instalment of a person's quota in a group of instalments: the amount due on the date of its
''' due date (CGruppoRate_Scadenza). Versato is what the collections booked on it paid; SaldoRata
''' what is still due (it can be set in memory, e.g. on a grouped copy of several instalments).
''' </summary>
Public Class CRata
    Inherits CPerElement

    ''' <summary>
    ''' Nothing means not yet computed. The first read of SaldoRata stores Importo - Versato, and
    ''' later reads reuse that value, so payments booked afterwards do not change it.
    ''' </summary>
    Private fSaldoRata As Decimal?

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Rate condominiali"
        NomeTabella = "Rate"
        NomeSingolo = "Rata"
        NomeSequence = "Seq" & NomeTabella

        With ElencoCampi
            ' The link to the person's quota within the group. Versato follows it to the quota and
            ' on to the group to build its query.
            .CreaEAggiungiCampoLinker("Id_Gruppo_Rate_Quota_Persona", PerFieldType.ftInteger, GetType(CGruppoRate_QuotaPersona), "Quota", 0, False, False, 0, "", Nothing)
            ' The link to the due date. It may be left empty.
            .CreaEAggiungiCampoLinker("Id_Gruppo_Rate_Scadenza", PerFieldType.ftInteger, GetType(CGruppoRate_Scadenza), "Scadenza", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Numero", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Codice", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, "null", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Causale", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            ' The kind is stored as an integer that defaults to eTSR_Normale. The Tipo property
            ' casts it back to the enum.
            .CreaEAggiungiCampo("Tipo", PerFieldType.ftInteger, 0, False, False, eTipoScadenzaRata.eTSR_Normale, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Annullata", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        End With
    End Sub

    Public Property LinkGruppoRate_QuotaPersona As CGruppoRate_QuotaPersona
        Get
            Return DirectCast(Me.getCampo("Id_Gruppo_Rate_Quota_Persona"), CPerLinkField).LinkedElement
        End Get
        Set(value As CGruppoRate_QuotaPersona)
            DirectCast(Me.getCampo("Id_Gruppo_Rate_Quota_Persona"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkGruppoRate_Scadenza As CGruppoRate_Scadenza
        Get
            Return DirectCast(Me.getCampo("Id_Gruppo_Rate_Scadenza"), CPerLinkField).LinkedElement
        End Get
        Set(value As CGruppoRate_Scadenza)
            DirectCast(Me.getCampo("Id_Gruppo_Rate_Scadenza"), CPerLinkField).LinkedElement = value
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

    Public Property Importo As Decimal
        Get
            Return Me.getCampo("Importo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo").AsCurrency = value
        End Set
    End Property


    Public Property Tipo As eTipoScadenzaRata
        Get
            Return CType(Me.getCampo("Tipo").AsInteger, eTipoScadenzaRata)
        End Get
        Set(value As eTipoScadenzaRata)
            Me.getCampo("Tipo").AsInteger = value
        End Set
    End Property

    ''' <summary>In memory: the instalment stands for several ones summed together.</summary>
    Public Property Raggruppata As Boolean

    ''' <summary>
    ''' What the collection lines booked on this instalment paid: lines of collection entries of the
    ''' same person's quota, group and instalment number.
    ''' </summary>
    Public ReadOnly Property Versato As Decimal
        Get
            Dim lGrQP As CGruppoRate_QuotaPersona = Me.LinkGruppoRate_QuotaPersona
            ' No query is run for a grouped instalment, or when the quota links are missing. The
            ' amount is then Importo - SaldoRata; for example, Importo 300 with SaldoRata 120
            ' gives 180.
            If Me.Raggruppata OrElse Not AssignedAndSet(lGrQP) OrElse Not AssignedAndSet(lGrQP.LinkQuotaPersona) Then Return Me.Importo - Me.SaldoRata
            ' The group is reached through the person's link in the group. Its Id, together with
            ' Numero, tells this instalment apart from others of the same quota.
            Dim lGruppo As CGruppoRate = lGrQP.LinkGruppoRate_Anagrafica.LinkGruppoRate
            ' The query sums the detail amounts of entries whose type catalogue row has the
            ' collection value. It is limited to the same person quota, group and instalment
            ' number, with parameters @p0 to @p3 given in that order.
            Dim lSql As String = "Select Sum(d.Importo) From RegistrazioniContabiliDettagli d, RegistrazioniContabili r, Catalogo c" &
                " Where d.Id_Registrazione_Contabile = r.Id And r.Id_Tipo = c.Id And c.Valore = @p0" &
                " And d.Id_Quota_Persona = @p1 And d.Id_Gruppo_Rate = @p2 And d.Numero_Rata = @p3"
            ' The entry type is passed as the text of the enum's integer, because Catalogo.Valore
            ' is compared as text.
            Dim lValore As String = Me.GestoreDb.LeggiDaSqlConParametri(lSql, CStr(CInt(eTipoRegistrazioneContabile.eTRC_Incasso)), lGrQP.LinkQuotaPersona.Id, lGruppo.Id, Me.Numero)
            ' When the query gives no numeric result, for example when no lines match, nothing
            ' counts as paid.
            If lValore = "" OrElse Not IsNumeric(lValore) Then Return 0
            Return CDec(lValore)
        End Get
    End Property

    ''' <summary>What is still due on the instalment (Importo - Versato unless set).</summary>
    Public Property SaldoRata As Decimal
        Get
            ' The value is computed on the first read and then kept. For example, Importo 300 with
            ' Versato 120 caches 180.
            If Not fSaldoRata.HasValue Then fSaldoRata = Me.Importo - Me.Versato
            Return fSaldoRata.Value
        End Get
        Set(value As Decimal)
            ' Setting the value bypasses the calculation. For a grouped instalment, Versato is
            ' then derived from this value.
            fSaldoRata = value
        End Set
    End Property

    ''' <summary>The amount to ask: what is still due with pUsaSaldoRata, else the instalment.</summary>
    Public Function GetImporto(ByVal pUsaSaldoRata As Boolean) As Decimal
        ' With pUsaSaldoRata the cached balance is returned, so it can be a value set in memory.
        If pUsaSaldoRata Then Return Me.SaldoRata
        Return Me.Importo
    End Function

    ''' <summary>"Rata n. X - causale".</summary>
    Public Sub CalcolaNumeroNome(ByRef Sender As Object)
        ' For example, number 2 with causale "Acconto" gives "Rata n. 2 - Acconto".
        Sender = Txt_ConcatenaStringa("Rata n. " & Me.Numero, Me.Causale, " - ")
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The code and date are joined first, then the formatted amount is always appended after "
        ' - ".
        Return Txt_ConcatenaStringa(Me.Codice, FormattaData(Me.Data, eTipoFormatoData.eTFD_Italiano), " - ") & " - " & FormattaValuta(Me.Importo, True)
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim lTesto As String = Me.CreaDescrizioneBreve(vFromEditor)
        ' The quota's description goes in front only when both the group-quota link and its quota
        ' link are set.
        If AssignedAndSet(Me.LinkGruppoRate_QuotaPersona) AndAlso AssignedAndSet(Me.LinkGruppoRate_QuotaPersona.LinkQuotaPersona) Then
            lTesto = Me.LinkGruppoRate_QuotaPersona.LinkQuotaPersona.CreaDescrizioneBreve() & " - " & lTesto
        End If
        Return lTesto
    End Function
End Class
