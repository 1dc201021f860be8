''' <summary>
''' Una riga di una tabella millesimale: i millesimi di un'unità immobiliare per un periodo (tabella
''' MillesimiUI), ripartiti fra i ruoli (proprietario, inquilino, ...) secondo le Percentuali.
''' </summary>
Public Class CMillesimiUI
    Inherits CPerElement

    ''' <summary>
    ''' Backing collection for Percentuali. Every read of Percentuali hands it to
    ''' ElencoDettagli.Carica, and nothing else in this class assigns it.
    ''' </summary>
    Private fCollPercentuali As CPerDetails

    Public Sub New()
        MyBase.New()
        NomeTabella = "MillesimiUI"
        DescrizioneTabella = "Millesimi delle unità immobiliari"
        NomeSingolo = "Millesimi dell'unità immobiliare"
        ' The sequence name is built from NomeTabella, here "SeqMillesimiUI", so it must be set
        ' after the table name.
        NomeSequence = "Seq" & NomeTabella

        ' The two linker fields tie the row to its millesimal table and to its unit. LinkTabella
        ' and LinkUI read and write them through their CPerLinkField, while
        ' CalcolaMillesimiPersona reads the raw Id_UI integer.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tabella_Millesimale", PerFieldType.ftInteger, GetType(CTabellaMillesimale), "Tabella millesimale", 0, False, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_UI", PerFieldType.ftInteger, GetType(CUnitàImmobiliare), "Unità immobiliare", 0, False, False, 0, "", "")
        ' Both dates default to null. The methods below treat a date read as Date.MinValue as
        ' unset, and for Data_Fine that means an open-ended period.
        ElencoCampi.CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Millesimi", PerFieldType.ftDouble, 0, False, True, 0, Nothing, "", Nothing, "")
        ' Stored as a one-character string flag that defaults to "S", so a new row follows the
        ' exercise dates unless changed.
        ElencoCampi.CreaEAggiungiCampo("Usa_Date_Esercizio", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
    End Sub

    Public Property DataInizio As Date
        Get
            Return getCampo("Data_Inizio").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Inizio").AsDateTime = value
        End Set
    End Property

    Public Property DataFine As Date
        Get
            Return getCampo("Data_Fine").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Fine").AsDateTime = value
        End Set
    End Property

    Public Property Millesimi As Double
        Get
            Return getCampo("Millesimi").AsDouble
        End Get
        Set(value As Double)
            getCampo("Millesimi").AsDouble = value
        End Set
    End Property

    ''' <summary>
    ''' Le date seguono quelle dell'esercizio (vengono riallineate quando l'esercizio cambia date).
    ''' </summary>
    Public Property UsaDateEsercizio As Boolean
        Get
            Return getCampo("Usa_Date_Esercizio").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Usa_Date_Esercizio").AsBoolean = value
        End Set
    End Property

    Public Property Posizione As Integer
        Get
            Return getCampo("Posizione").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Posizione").AsInteger = value
        End Set
    End Property

    Public Property LinkTabella As CTabellaMillesimale
        Get
            Return DirectCast(getCampo("Id_Tabella_Millesimale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CTabellaMillesimale)
            DirectCast(getCampo("Id_Tabella_Millesimale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkUI As CUnitàImmobiliare
        Get
            Return DirectCast(getCampo("Id_UI"), CPerLinkField).LinkedElement
        End Get
        Set(value As CUnitàImmobiliare)
            DirectCast(getCampo("Id_UI"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Registers the Percentuali detail on the detail list passed as vSender. It adds a
    ''' CPercentualiUI owned by this row and joined on Id_Millesimi_UI against this row's Id field.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vColl As CPerCollDetails = DirectCast(vSender, CPerCollDetails)
        Dim vJoins As New CPerListaJoins
        Dim vPerc As CPercentualiUI

        ' The base registration runs first, and the percentages collection is then added after
        ' whatever it put into vColl.
        MyBase.DoLoadDetails(vSender)
        vJoins.Add(New CPerJoin("Id_Millesimi_UI", getCampo("Id")))
        vPerc = New CPercentualiUI(True, Me, GestoreDb)
        vPerc.ListaJoins = vJoins
        vColl.Add(vPerc)
    End Sub

    ''' <summary>
    ''' Le percentuali per ruolo della riga.
    ''' </summary>
    Public ReadOnly Property Percentuali As CPercentualiUI
        Get
            ' Loads or attaches the detail collection into fCollPercentuali before it is read. The
            ' new-row check below therefore sees the real Count.
            ElencoDettagli.Carica(fCollPercentuali, GetType(CPercentualeRuoli))
            ' A new row comes with one percentage (0) for each role of the TipiRuoli catalogue.
            If Id = 0 AndAlso fCollPercentuali.Count = 0 Then
                ' The Count check makes this run once. After the first pass the collection is no
                ' longer empty, so later reads return the same items instead of adding the roles
                ' again.
                For Each vRuolo As CCatalogo In MainDB.TrovaCollezioneGlobale("TipiRuoli")
                    CType(fCollPercentuali.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True), CPercentualeRuoli).LinkTipoRuolo = vRuolo
                Next
            End If
            Return fCollPercentuali
        End Get
    End Property

    ''' <summary>
    ''' Vero se la data cade nel periodo della riga (estremi compresi).
    ''' </summary>
    Public Function ValidaAllaData(ByVal pData As Date) As Boolean
        ' A start of Date.MinValue is before any date, so a row with neither date set is valid at
        ' every date. Both bounds are inclusive: a row ending on the day asked still counts.
        Return DataInizio <= pData AndAlso (DataFine = Date.MinValue OrElse DataFine >= pData)
    End Function

    ''' <summary>
    ''' I millesimi della riga alla data: tutti (senza ruolo) o la parte del ruolo indicato. 0 fuori dal
    ''' periodo.
    ''' </summary>
    Public Function ContaTotaleMillesimi(ByVal pData As Date, Optional ByVal pTipoRuolo As CCatalogo = Nothing) As Double
        ' Outside the period the row contributes nothing, whichever role is asked.
        If Not ValidaAllaData(pData) Then Return 0
        If pTipoRuolo Is Nothing Then Return Millesimi
        ' The row's millesimi are scaled by the role's percentage, and a role with no percentage
        ' row gives 0 through GetPercentuale. Example: 120 millesimi with the role at 70 gives 120
        ' * 70 / 100 = 84.
        Return Millesimi * Percentuali.GetPercentuale(pTipoRuolo) / 100
    End Function

    ''' <summary>
    ''' I millesimi della riga spettanti a una persona alla data: per ogni ruolo (o solo pRuolo), la parte
    ''' del ruolo moltiplicata per la quota della persona in quel ruolo sull'unità. Con
    ''' pIgnoraQuotaPercentuale basta che la persona abbia una quota nel ruolo per avere tutta la parte.
    ''' </summary>
    Public Function CalcolaMillesimiPersona(ByVal pEsercizio As CEsercizio, ByVal pIdPersona As Integer, Optional ByVal pRuolo As CCatalogo = Nothing,
                                            Optional ByVal pData As Date = Nothing, Optional ByVal pIgnoraQuotaPercentuale As Boolean = False) As Double
        Dim vTot As Double = 0
        ' The unit is compared by raw Id_UI value against each quota's LinkUI.Id, so the linked
        ' unit does not need to be loaded.
        Dim vIdUI As Integer = getCampo("Id_UI").AsInteger

        ' The default pData (Nothing, i.e. Date.MinValue) turns off every date check: both this
        ' row's period and each quota's period are then ignored.
        If pData <> Date.MinValue AndAlso Not ValidaAllaData(pData) Then Return 0

        For Each vPerc As CPercentualeRuoli In Percentuali
            ' Roles with a zero percentage or no role link add nothing and are skipped before the
            ' quotas are scanned.
            If vPerc.Percentuale <> 0 AndAlso AssignedAndSet(vPerc.LinkTipoRuolo) Then
                If pRuolo Is Nothing OrElse pRuolo.Id = vPerc.LinkTipoRuolo.Id Then
                    ' Every quota of the exercise is scanned once per qualifying role. A quota
                    ' counts only if it is valid and matches this unit, this person and this role.
                    For Each vQuota As CQuotaPersona In pEsercizio.QuotePersona
                        If vQuota.Valido AndAlso vQuota.LinkUI IsNot Nothing AndAlso vQuota.LinkUI.Id = vIdUI AndAlso
                           vQuota.LinkAnagrafica IsNot Nothing AndAlso vQuota.LinkAnagrafica.Id = pIdPersona AndAlso
                           vQuota.LinkTipoRuolo IsNot Nothing AndAlso vQuota.LinkTipoRuolo.Id = vPerc.LinkTipoRuolo.Id Then
                            If pData = Date.MinValue OrElse vQuota.ValidaAllaData(pData) Then
                                If pIgnoraQuotaPercentuale Then
                                    vTot += Millesimi * vPerc.Percentuale / 100
                                    ' Exit For stops at the first matching quota of this role, so
                                    ' the role's full part is added once even if the person has
                                    ' several quotas in it.
                                    Exit For
                                Else
                                    ' Without the flag, each matching quota adds its own share,
                                    ' and several quotas of the same person and role add up.
                                    ' Example: 120 millesimi, role at 70, quota at 50 gives 120 *
                                    ' 0.7 * 0.5 = 42.
                                    vTot += Millesimi * vPerc.Percentuale / 100 * vQuota.Percentuale / 100
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Next
        Return vTot
    End Function

    ''' <summary>
    ''' Le percentuali non nulle per ruolo, ad esempio "PR 70% - IN 30%".
    ''' </summary>
    Public Function GetStringaPercentuali() As String
        Dim vRet As String = ""
        For Each vPerc As CPercentualeRuoli In Percentuali
            If vPerc.Percentuale <> 0 AndAlso AssignedAndSet(vPerc.LinkTipoRuolo) Then
                ' Each part is the role's catalogue Valore, a space, the percentage through
                ' FormattaNumero with 2 decimals, and "%". The parts are joined with " - " in the
                ' order of Percentuali.
                vRet = Txt_ConcatenaStringa(vRet, vPerc.LinkTipoRuolo.Valore & " " & FormattaNumero(CDec(vPerc.Percentuale), 2, True, False, ",") & "%", " - ")
            End If
        Next
        Return vRet
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vRet As String = ""
        ' Without a linked unit, the description starts from the empty string.
        If AssignedAndSet(LinkUI) Then vRet = LinkUI.CreaDescrizioneBreve
        ' Millesimi.ToString uses the current culture's default format, so 120.5 may show with a
        ' comma.
        Return Txt_ConcatenaStringa(vRet, Millesimi.ToString, ": ")
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' The long description appends both dates through FormattaData whether or not they are
        ' set.
        Return Txt_ConcatenaStringa(CreaDescrizioneBreve(vFromEditor), FormattaData(DataInizio) & " - " & FormattaData(DataFine), " ")
    End Function

    ''' <summary>
    ''' Unità obbligatoria, millesimi non negativi, fine non prima dell'inizio, percentuali dei ruoli non
    ''' oltre 100 in totale.
    ''' </summary>
    Public Overrides Function VerificaElemento(vSender As Object) As Boolean
        ' The checks run in order, and the first failure shows its message and returns False, so
        ' the user sees one message at a time.
        Dim vTotPerc As Double = 0
        If Not AssignedAndSet(LinkUI) Then
            MSMsgBox("Attenzione! E' necessario indicare l'unità immobiliare.", Me, vbCritical)
            Return False
        End If
        If Millesimi < 0 Then
            MSMsgBox("Attenzione! I millesimi non possono essere negativi.", Me, vbCritical)
            Return False
        End If
        ' The order check applies only when an end is set; an open-ended row passes whatever its
        ' start.
        If DataFine <> Date.MinValue AndAlso DataFine < DataInizio Then
            MSMsgBox("Attenzione! La data di fine precede la data di inizio.", Me, vbCritical)
            Return False
        End If
        ' Every percentage is summed, including rows without a role, although those are ignored by
        ' the calculations above.
        For Each vPerc As CPercentualeRuoli In Percentuali
            vTotPerc += vPerc.Percentuale
        Next
        ' Rounding to 5 decimals keeps float residue from rejecting a split that is really 100.
        ' For example, 33.33 + 33.33 + 33.34 may land a hair above 100 as a Double.
        If Math.Round(vTotPerc, 5) > 100 Then
            MSMsgBox("Attenzione! Il totale delle percentuali dei ruoli supera il 100%.", Me, vbCritical)
            Return False
        End If
        ' The base checks run only after all the checks of this class pass.
        Return MyBase.VerificaElemento(vSender)
    End Function

End Class
