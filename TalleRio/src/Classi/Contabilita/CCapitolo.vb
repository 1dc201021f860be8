''' <summary>
''' A chapter of the year's chart of accounts: a group of sub-accounts sharing a millesimal table and
''' a period (the year's own when UsaDateEsercizio).
''' </summary>
Public Class CCapitolo
    Inherits CPerElement

    ''' <summary>
    ''' Backing collection of the sub-accounts. It is filled through ElencoDettagli.Carica when
    ''' Sottocapitoli is read.
    ''' </summary>
    Private fCollSottocapitoli As CPerDetails

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Capitoli di spesa"
        NomeTabella = "Capitoli"
        NomeSingolo = "Capitolo"
        NomeSequence = "Seq" & NomeTabella

        ' Usa_Date_Esercizio defaults to "S", so a new chapter follows the year's dates until it
        ' is changed. Nascondi_Millesimi defaults to "N".
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Tabella_Millesimale", PerFieldType.ftInteger, GetType(CTabellaMillesimale), "Tabella millesimale", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo capitolo", 0, True, False, 0, "TipiCapitoli", Nothing)
            .CreaEAggiungiCampo("Codice", PerFieldType.ftString, 20, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Nome", PerFieldType.ftString, 255, False, False, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Usa_Date_Esercizio", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Nascondi_Millesimi", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        End With
    End Sub

    ''' <summary>
    ''' Registers the "Sottocapitoli" detail: the CSottocapitolo rows whose Id_Capitolo equals this
    ''' chapter's Id, sorted by Codice. Sottocapitoli depends on this registration.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim lDS As CPerCollDetails = CType(vSender, CPerCollDetails)
        Dim lJoins As New CPerListaJoins
        lJoins.Add(New CPerJoin("Id_Capitolo", Me.getCampo("Id")))
        Dim lDett As CPerDetails = lDS.AggiungiDettagli(0, 0, GetType(CSottocapitolo), lJoins, "Sottocapitoli")
        lDett.ListaOrdinamenti.Add("Codice")
    End Sub

    Public ReadOnly Property Sottocapitoli As CPerDetails
        Get
            ' Every read goes through ElencoDettagli.Carica with the backing field, using the
            ' detail set up in DoLoadDetails.
            ElencoDettagli.Carica(Me.fCollSottocapitoli, GetType(CSottocapitolo), True)
            Return Me.fCollSottocapitoli
        End Get
    End Property

    ''' <summary>In memory only: the chapter is to be left out (data import).</summary>
    Public Property Ignora As Boolean

    Public Property LinkEsercizio As CEsercizio
        Get
            Return DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTabellaMillesimale As CTabellaMillesimale
        Get
            Return DirectCast(Me.getCampo("Id_Tabella_Millesimale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CTabellaMillesimale)
            DirectCast(Me.getCampo("Id_Tabella_Millesimale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTipo As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo"), CPerLinkField).LinkedElement = value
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

    Public Property Nome As String
        Get
            Return Me.getCampo("Nome").AsString
        End Get
        Set(value As String)
            Me.getCampo("Nome").AsString = value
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

    ''' <summary>In prints, the chapter's millesimi are not shown.</summary>
    Public Property NascondiMillesimi As Boolean
        Get
            Return Me.getCampo("Nascondi_Millesimi").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Nascondi_Millesimi").AsBoolean = value
        End Set
    End Property

    ''' <summary>The chapter's budget: the sum of its sub-accounts' budgets, in Sender.</summary>
    Public Sub CalcolaImporto(ByRef Sender As Object)
        ' The sum is kept as a Double and Sender receives a Double. For example, sub-account
        ' budgets of 1200.50 and 300 give 1500.5. Only the elements returned by Validi(True) are
        ' summed.
        Dim lTotale As Double = 0
        For Each lSott As CSottocapitolo In Me.Sottocapitoli.Validi(True)
            lTotale += lSott.ImportoPreventivo
        Next
        Sender = lTotale
    End Sub

    ''' <summary>
    ''' The chapter's actual expenses: its sub-accounts' expense lines over the chapter's period
    ''' (with pIntero, of any date). See CSottocapitolo.TotaleImportoConsuntivo.
    ''' </summary>
    Public Function TotaleConsuntivo(ByVal pIntero As Boolean, ByVal pEscludiIVA As Boolean) As Decimal
        ' Each sub-account is measured over the chapter's own DataInizio/DataFine, not over its
        ' own dates. pIntero and pEscludiIVA are passed through unchanged.
        Dim lTotale As Decimal = 0
        For Each lSott As CSottocapitolo In Me.Sottocapitoli.Validi(True)
            lTotale += lSott.TotaleImportoConsuntivo(Me.DataInizio, Me.DataFine, pIntero, pEscludiIVA)
        Next
        Return lTotale
    End Function

    ''' <summary>
    ''' The chapter's statement between pDataI and pDataF: the lines of the expense entries (of any
    ''' type but collections when not pSoloConsuntivo) charged to its sub-accounts.
    ''' </summary>
    Public Function Rendiconto(ByVal pSoloConsuntivo As Boolean, ByVal pDataI As Date, ByVal pDataF As Date) As CRendiconto
        ' The period is assigned to the statement before the chapter's lines are loaded into it.
        Dim lRend As New CRendiconto
        lRend.DataInizio = pDataI
        lRend.DataFine = pDataF
        lRend.CaricaDettagliCapitolo(Me, pSoloConsuntivo)
        Return lRend
    End Function

    ''' <summary>
    ''' Copies the chapter and its sub-accounts into pEsercizio, on the table of the same code there.
    ''' With pGeneraPreventivo each sub-account's budget is this year's budget (or, with
    ''' pDaRendiconto, its actual expenses) raised by pPercentualeIncremento and rounded up to a
    ''' multiple of pArrotondaA. An existing chapter with the same code is returned as it is unless
    ''' pDuplicaAncheSeGiàPresente. New sub-accounts also go into pSottocapitoliCreati; each clone's
    ''' Tag holds the Id of its origin.
    ''' </summary>
    Public Function ClonaInNuovoEsercizio(ByVal pEsercizio As CEsercizio, ByVal pSottocapitoliCreati As CPerCollection, ByRef pLog As List(Of CMessaggio),
                                          ByVal pGeneraPreventivo As Boolean, ByVal pPercentualeIncremento As Double, ByVal pDuplicaAncheSeGiàPresente As Boolean,
                                          ByVal pDaRendiconto As Boolean, ByVal pArrotondaA As Double) As CCapitolo
        Dim lClone As CCapitolo
        Dim lTabella As CTabellaMillesimale = Nothing

        ' An existing chapter counts as a match only when both Codice and Nome are equal, ignoring
        ' case. The first match is returned as it is, without touching its sub-accounts and
        ' without adding anything to pSottocapitoliCreati.
        If Not pDuplicaAncheSeGiàPresente Then
            For Each lCap As CCapitolo In pEsercizio.Capitoli(False)
                If lCap.Codice.ToLower = Me.Codice.ToLower AndAlso lCap.Nome.ToLower = Me.Nome.ToLower Then Return lCap
            Next
        End If

        ' The table is matched by code, ignoring case, and the first match wins. When no table in
        ' the new year has that code, a warning is logged (only if pLog was given) and Nothing is
        ' returned, so no clone is made. A chapter with no table is copied without looking for
        ' one.
        If AssignedAndSet(Me.LinkTabellaMillesimale) Then
            For Each lTab As CTabellaMillesimale In pEsercizio.TabelleMillesimali
                If lTab.Codice.ToLower = Me.LinkTabellaMillesimale.Codice.ToLower Then
                    lTabella = lTab
                    Exit For
                End If
            Next
            If Not Assigned(lTabella) Then
                If Assigned(pLog) Then pLog.Add(New CMessaggio(My.Resources.Lvw_Warning16, Me.Nome, "Tabella " & Me.LinkTabellaMillesimale.Codice & " non presente nell'esercizio " & pEsercizio.NomeEsteso, ""))
                Return Nothing
            End If
        End If

        lClone = New CCapitolo
        ' Clona copies the fields first; the links and dates set below then replace what refers to
        ' the old year.
        Me.Clona(False, lClone, "", False)
        lClone.LinkEsercizio = pEsercizio
        If Assigned(lTabella) Then lClone.LinkTabellaMillesimale = lTabella
        ' With UsaDateEsercizio the clone takes the new year's dates as they are. Otherwise each
        ' date is moved with SpostaData.
        If Me.UsaDateEsercizio Then
            lClone.DataInizio = pEsercizio.DataInizio
            lClone.DataFine = pEsercizio.DataFine
        Else
            lClone.DataInizio = SpostaData(Me.DataInizio, pEsercizio)
            lClone.DataFine = SpostaData(Me.DataFine, pEsercizio)
        End If

        ' Each sub-account that Validi(True) returns is cloned and re-linked to the new year and
        ' to the cloned chapter.
        For Each lSott As CSottocapitolo In Me.Sottocapitoli.Validi(True)
            Dim lNuovo As CSottocapitolo = lClone.Sottocapitoli.AggiungiNuovo()
            lSott.Clona(False, lNuovo, "", False)
            lNuovo.LinkEsercizio = pEsercizio
            lNuovo.LinkCapitolo = lClone
            ' The chapter's new table is used when the sub-account follows the chapter or has no
            ' table. Otherwise the loop below assigns a table of the same code; it does not exit
            ' early, so the last match wins. If nothing matches, the loop assigns nothing and no
            ' message is logged.
            If lSott.UsaTabellaCapitolo OrElse Not AssignedAndSet(lSott.LinkTabellaMillesimale) Then
                lNuovo.LinkTabellaMillesimale = lClone.LinkTabellaMillesimale
            Else
                For Each lTab As CTabellaMillesimale In pEsercizio.TabelleMillesimali
                    If lTab.Codice.ToLower = lSott.LinkTabellaMillesimale.Codice.ToLower Then lNuovo.LinkTabellaMillesimale = lTab
                Next
            End If
            If lSott.UsaDateCapitolo Then
                lNuovo.DataInizio = lClone.DataInizio
                lNuovo.DataFine = lClone.DataFine
            Else
                lNuovo.DataInizio = SpostaData(lSott.DataInizio, pEsercizio)
                lNuovo.DataFine = SpostaData(lSott.DataFine, pEsercizio)
            End If
            If pGeneraPreventivo Then
                ' With pDaRendiconto the base is GetTotaleConsuntivo called with Date.MinValue for
                ' both bounds. Otherwise it is the old budget converted to Decimal.
                Dim lBase As Decimal = If(pDaRendiconto, lSott.GetTotaleConsuntivo(Date.MinValue, Date.MinValue), CDec(lSott.ImportoPreventivo))
                lNuovo.ImportoPreventivo = CalcolaPreventivo(lBase, pPercentualeIncremento, pArrotondaA)
            Else
                ' Without pGeneraPreventivo every cloned sub-account starts with a budget of 0.
                lNuovo.ImportoPreventivo = 0
            End If
            ' The origin and the clone get the same Tag, the origin's Id, so a caller can pair
            ' each new sub-account with the one it came from.
            lSott.Tag = CStr(lSott.Id)
            lNuovo.Tag = CStr(lSott.Id)
            If Assigned(pSottocapitoliCreati) Then pSottocapitoliCreati.AggiungiNuovo(lNuovo, -1, Nothing, True, Nothing, True)
        Next
        Return lClone
    End Function

    ''' <summary>pBase raised by pPercentuale per cent, rounded up to a multiple of pArrotondaA (0: to the cent).</summary>
    Public Shared Function CalcolaPreventivo(ByVal pBase As Decimal, ByVal pPercentuale As Double, ByVal pArrotondaA As Double) As Double
        ' Example: a base of 1000 at 3% gives 1030. With pArrotondaA 50, 1030/50 = 20.6, the
        ' ceiling is 21, and the result is 1050. Rounding the quotient to 6 decimals before
        ' Ceiling keeps a tiny floating-point excess, such as 20.0000000001, from being pushed up
        ' to 21.
        Dim lImporto As Double = CDbl(pBase) * (1 + pPercentuale / 100)
        If pArrotondaA > 0 Then
            Return Math.Ceiling(Math.Round(lImporto / pArrotondaA, 6)) * pArrotondaA
        End If
        ' When pArrotondaA is 0 or negative the amount is rounded to 2 decimals, with halves going
        ' away from zero. For example, 1234.567 becomes 1234.57.
        Return Math.Round(lImporto, 2, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>The same day and month in pEsercizio's years, or Nothing when pData is not set.</summary>
    Friend Shared Function SpostaData(ByVal pData As Date, ByVal pEsercizio As CEsercizio) As Date
        ' An unset date (Date.MinValue) comes back unchanged, so it stays unset in the clone.
        If pData = Date.MinValue Then Return pData
        ' The date keeps its day and month and lands in the first year of the new year's span, or
        ' in the following one when its month is earlier. For a year starting in month 9 of year
        ' Y, a month-3 date moves to month 3 of Y+1 and a month-10 date moves to month 10 of Y. A
        ' 29 February taken into a non-leap year becomes 28 February through AddYears.
        Dim lAnni As Integer = pEsercizio.DataInizio.Year - pData.Year
        If pData.Month < pEsercizio.DataInizio.Month Then lAnni += 1
        Return pData.AddYears(lAnni)
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Txt_ConcatenaStringa(Me.Codice, Me.Nome, " - ")
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' The long description adds the table code to the short one when a table is linked.
        Dim lTesto As String = Me.CreaDescrizioneBreve(vFromEditor)
        If AssignedAndSet(Me.LinkTabellaMillesimale) Then lTesto &= " (tabella " & Me.LinkTabellaMillesimale.Codice & ")"
        Return lTesto
    End Function

    ''' <summary>A chapter needs a name and a millesimal table; its dates are the year's when UsaDateEsercizio.</summary>
    Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
        ' A name made only of blanks is rejected. The checks stop at the first failure, so the
        ' user sees one message at a time.
        If Me.Nome.Trim = "" Then
            MSMsgBox("Indicare il nome del capitolo", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        If Not AssignedAndSet(Me.LinkTabellaMillesimale) Then
            MSMsgBox("Indicare la tabella millesimale del capitolo", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        ' The order of the dates is checked only when both are set.
        If Me.DataInizio <> Date.MinValue AndAlso Me.DataFine <> Date.MinValue AndAlso Me.DataFine < Me.DataInizio Then
            MSMsgBox("La data di fine del capitolo precede quella di inizio", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        ' The base class checks run only after all of the chapter's own checks pass.
        Return MyBase.VerificaElemento(vSender)
    End Function

    Friend Overrides Function CheckDati(ByVal vFermaSuErrore As Boolean, ByVal vSender As Object) As Boolean
        ' A missing year is taken from the linked table's year. The year's dates are then copied
        ' in, and only after that is VerificaElemento called, so the date check sees the copied
        ' dates. Reordering these steps would validate stale dates.
        If Not AssignedAndSet(Me.LinkEsercizio) AndAlso AssignedAndSet(Me.LinkTabellaMillesimale) Then Me.LinkEsercizio = Me.LinkTabellaMillesimale.LinkEsercizio
        If Me.UsaDateEsercizio AndAlso AssignedAndSet(Me.LinkEsercizio) Then
            Me.DataInizio = Me.LinkEsercizio.DataInizio
            Me.DataFine = Me.LinkEsercizio.DataFine
        End If
        If Not VerificaElemento(vSender) Then Return False
        Return MyBase.CheckDati(vFermaSuErrore, vSender)
    End Function
End Class
