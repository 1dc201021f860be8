''' <summary>
''' A sub-account (voce di spesa) of a chapter: what expense lines are charged to. It is split by its
''' own millesimal table or its chapter's (UsaTabellaCapitolo) over its own period or its chapter's
''' (UsaDateCapitolo), and may be restricted to some stairs (Scale).
''' </summary>
Public Class CSottocapitolo
    Inherits CPerElement

    ''' <summary>
    ''' Both detail fields are handed to ElencoDettagli.Carica, together with the detail type
    ''' registered in DoLoadDetails, each time their property is read.
    ''' </summary>
    Private fCollScale As CPerDetails
    Private fCollDettagliPreventivo As CPerDetails

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Sottocapitoli di spesa"
        NomeTabella = "Sottocapitoli"
        NomeSingolo = "Sottocapitolo"
        NomeSequence = "Seq" & NomeTabella

        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Capitolo", PerFieldType.ftInteger, GetType(CCapitolo), "Capitolo", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Tabella_Millesimale", PerFieldType.ftInteger, GetType(CTabellaMillesimale), "Tabella millesimale", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Regola_Di_Ripartizione", PerFieldType.ftInteger, GetType(CRegolaDiRipartizione), "Regola di ripartizione", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Fornitore", PerFieldType.ftInteger, GetType(CAnagrafica), "Fornitore", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Codice", PerFieldType.ftString, 20, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, 255, False, False, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Importo_Preventivo", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            ' The "S" defaults mean a new sub-account follows its chapter's table and dates.
            ' CheckDati copies them over on every check while these flags stay on.
            .CreaEAggiungiCampo("Usa_Tabella_Capitolo", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Usa_Date_Capitolo", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
            ' An unset start or end date reads as Date.MinValue, which TotaliImportiConsuntivo
            ' treats as open and replaces with the chapter's date.
            .CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
        End With

        ' This field is never stored. Reading it runs CalcolaDescrizioneConCodiceCapitolo, which
        ' writes the text into its ByRef argument.
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_DescrizioneConCodiceCapitolo").EventManager.OnCalcolaCampo = AddressOf CalcolaDescrizioneConCodiceCapitolo
    End Sub

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim lDS As CPerCollDetails = CType(vSender, CPerCollDetails)
        Dim lJoins As New CPerListaJoins
        ' Each detail table links back through Id_Sottocapitolo, so the join matches that column
        ' to this element's Id.
        lJoins.Add(New CPerJoin("Id_Sottocapitolo", Me.getCampo("Id")))
        lDS.AggiungiDettagli(0, 0, GetType(CSottocapitoloScala), lJoins, "Scale")
        ' A fresh join list is built so that the second registration does not share the list
        ' object passed to the first.
        lJoins = New CPerListaJoins
        lJoins.Add(New CPerJoin("Id_Sottocapitolo", Me.getCampo("Id")))
        lDS.AggiungiDettagli(0, 0, GetType(CSottocapitoloDettaglioPreventivo), lJoins, "Dettagli preventivo")
    End Sub

    ''' <summary>The stairs the sub-account is restricted to (none: all).</summary>
    Public ReadOnly Property Scale As CPerDetails
        Get
            ' The type must match the one registered for "Scale" in DoLoadDetails.
            ElencoDettagli.Carica(Me.fCollScale, GetType(CSottocapitoloScala), True)
            Return Me.fCollScale
        End Get
    End Property

    Public ReadOnly Property DettagliPreventivo As CPerDetails
        Get
            ' The type must match the one registered for "Dettagli preventivo" in DoLoadDetails.
            ElencoDettagli.Carica(Me.fCollDettagliPreventivo, GetType(CSottocapitoloDettaglioPreventivo), True)
            Return Me.fCollDettagliPreventivo
        End Get
    End Property

    ''' <summary>In memory only: a key that pairs a sub-account with its copy in another year.</summary>
    Public Property Tag As String = ""

    Public Property LinkCapitolo As CCapitolo
        Get
            Return DirectCast(Me.getCampo("Id_Capitolo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCapitolo)
            DirectCast(Me.getCampo("Id_Capitolo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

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

    Public Property LinkRegolaDiRipartizione As CRegolaDiRipartizione
        Get
            Return DirectCast(Me.getCampo("Id_Regola_Di_Ripartizione"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRegolaDiRipartizione)
            DirectCast(Me.getCampo("Id_Regola_Di_Ripartizione"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkFornitore As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Fornitore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Fornitore"), CPerLinkField).LinkedElement = value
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

    Public Property Descrizione As String
        Get
            Return Me.getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property ImportoPreventivo As Double
        Get
            Return Me.getCampo("Importo_Preventivo").AsCurrency
        End Get
        Set(value As Double)
            Me.getCampo("Importo_Preventivo").AsCurrency = value
        End Set
    End Property

    Public Property UsaTabellaCapitolo As Boolean
        Get
            Return Me.getCampo("Usa_Tabella_Capitolo").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Usa_Tabella_Capitolo").AsBoolean = value
        End Set
    End Property

    Public Property UsaDateCapitolo As Boolean
        Get
            Return Me.getCampo("Usa_Date_Capitolo").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Usa_Date_Capitolo").AsBoolean = value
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

    ''' <summary>True when no stair restriction is set on either side, or one of pScale is among the sub-account's stairs.</summary>
    Public Function UsaConQuesteScale(ByRef pScale As CPerCollection) As Boolean
        ' When the caller gives no stairs, there is nothing to filter by, so the sub-account
        ' applies.
        If pScale Is Nothing OrElse pScale.Count = 0 Then Return True
        ' Only valid stair rows count. A sub-account with none applies to every stair.
        If Me.Scale.Validi(True).Count = 0 Then Return True
        ' Stairs are compared by Id, and rows without a linked stair are skipped. For example,
        ' with stair rows for Ids 3 and 7 and pScale holding Ids 5 and 3, the match on 3 returns
        ' True.
        For Each lSS As CSottocapitoloScala In Me.Scale.Validi(True)
            For Each lScala As CPerElement In pScale
                If AssignedAndSet(lSS.LinkScala) AndAlso lSS.LinkScala.Id = lScala.Id Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' The sum of the lines of expense entries charged to the sub-account between pDataI and pDataF (Date.MinValue: no
    ''' bound), less the lines charged to a person, which are that person's own and not shared by the table.
    ''' </summary>
    Public Function GetTotaleConsuntivo(ByVal pDataI As Date, ByVal pDataF As Date) As Decimal
        Dim lSql As String
        Dim lValore As String
        ' Lines are joined to their entry and to the entry's type in Catalogo. Only entries whose
        ' type value is the Consuntivo code are summed. The coalesce keeps lines whose
        ' Id_Quota_Persona is null or 0, so lines charged to a person are left out.
        lSql = "Select Sum(d.Importo) From RegistrazioniContabiliDettagli d, RegistrazioniContabili r, Catalogo c" &
               " Where d.Id_Registrazione_Contabile = r.Id And r.Id_Tipo = c.Id And c.Valore = @p0 And d.Id_Sottocapitolo = @p1" &
               " And r.Data >= @p2 And r.Data <= @p3 And coalesce(d.Id_Quota_Persona, 0) = 0"
        ' An open bound is widened to a far date so that the range conditions still hold for every
        ' entry. With both bounds open, everything from 1 Jan 1800 to 31 Dec 9998 is summed.
        If pDataI = Date.MinValue Then pDataI = New Date(1800, 1, 1)
        If pDataF = Date.MinValue Then pDataF = New Date(9998, 12, 31)
        ' The arguments fill @p0 to @p3 in order: the Consuntivo code as a string, this Id, and
        ' the two bounds.
        lValore = Me.GestoreDb.LeggiDaSqlConParametri(lSql, CStr(CInt(eTipoRegistrazioneContabile.eTRC_Consuntivo)), Me.Id, pDataI, pDataF)
        ' A sum over no rows does not come back as a number, so it is reported as 0 rather than
        ' passed to CDec.
        If lValore = "" OrElse Not IsNumeric(lValore) Then Return 0
        Return CDec(lValore)
    End Function

    ''' <summary>
    ''' The sub-account's actual expenses between pDataI and pDataF (Date.MinValue: no bound; with
    ''' pIntero, of any date). Expense lines carry no VAT split, so pEscludiIVA leaves the total
    ''' gross.
    ''' </summary>
    Public Function TotaleImportoConsuntivo(ByVal pDataI As Date, ByVal pDataF As Date, ByVal pIntero As Boolean, ByVal pEscludiIVA As Boolean) As Decimal
        ' With pIntero the dates are ignored and every actual line of the sub-account is summed.
        ' pEscludiIVA is not used in either branch.
        If pIntero Then Return GetTotaleConsuntivo(Date.MinValue, Date.MinValue)
        Return GetTotaleConsuntivo(pDataI, pDataF)
    End Function

    ''' <summary>
    ''' The expense totals of the sub-account for the allocation: one for its period (clipped to
    ''' pDataI-pDataF) or, with pMensile, one a month, each closing its period. pEscludiIVA is
    ''' accepted for the callers' sake: expense lines carry no VAT split, so totals are gross.
    ''' </summary>
    Public Function TotaliImportiConsuntivo(ByVal pMensile As Boolean, ByVal pDataI As Date, ByVal pDataF As Date, ByVal pEscludiIVA As Boolean) As CPerCollection
        Dim lColl As New CPerCollection(GetType(CTotaleRendicontoSottocapitoloPerData))
        Dim lInizio As Date = Me.DataInizio
        Dim lFine As Date = Me.DataFine
        ' When the sub-account has no dates of its own, it falls back to the chapter's, and only
        ' when a chapter is linked.
        If lInizio = Date.MinValue AndAlso AssignedAndSet(Me.LinkCapitolo) Then lInizio = Me.LinkCapitolo.DataInizio
        If lFine = Date.MinValue AndAlso AssignedAndSet(Me.LinkCapitolo) Then lFine = Me.LinkCapitolo.DataFine
        ' The period is then clipped to the caller's range. An open pDataI is Date.MinValue, which
        ' never moves the start. An open pDataF leaves the end alone. For example, a chapter
        ' period of 1 Jan to 31 Dec with pDataI 1 Mar and an open pDataF gives 1 Mar to 31 Dec.
        If pDataI > lInizio Then lInizio = pDataI
        If pDataF <> Date.MinValue AndAlso (lFine = Date.MinValue OrElse pDataF < lFine) Then lFine = pDataF

        ' Monthly splitting needs both ends. With either still open, one total is made, and
        ' GetTotaleConsuntivo widens the open bound.
        If Not pMensile OrElse lInizio = Date.MinValue OrElse lFine = Date.MinValue Then
            Dim lTot As New CTotaleRendicontoSottocapitoloPerData
            lTot.DataInizio = lInizio
            lTot.DataFine = lFine
            lTot.Importo = Me.GetTotaleConsuntivo(lInizio, lFine)
            lTot.FinePeriodo = True
            lColl.AggiungiNuovo(lTot)
        Else
            ' lMese walks the first days of the months. The first piece starts at lInizio and the
            ' last ends at lFine. For example, 15 Mar to 10 May gives 15–31 Mar, 1–30 Apr and 1–10
            ' May, each summed by its own query.
            Dim lMese As Date = New Date(lInizio.Year, lInizio.Month, 1)
            While lMese <= lFine
                Dim lTot As New CTotaleRendicontoSottocapitoloPerData
                lTot.DataInizio = If(lMese < lInizio, lInizio, lMese)
                lTot.DataFine = lMese.AddMonths(1).AddDays(-1)
                If lTot.DataFine > lFine Then lTot.DataFine = lFine
                lTot.Importo = Me.GetTotaleConsuntivo(lTot.DataInizio, lTot.DataFine)
                ' Every total, monthly or single, is flagged as closing its period.
                lTot.FinePeriodo = True
                lColl.AggiungiNuovo(lTot)
                lMese = lMese.AddMonths(1)
            End While
        End If
        Return lColl
    End Function

    ''' <summary>
    ''' The distribution rule of pEsercizio that stands for pOrigine's: one with the same name, or a
    ''' copy of pOrigine's rule made in pEsercizio.
    ''' </summary>
    Public Function GetRegolaAttualeDaVecchioSottocapitolo(ByVal pOrigine As CSottocapitolo, ByRef pLog As List(Of CMessaggio), ByVal pEsercizio As CEsercizio) As CRegolaDiRipartizione
        Dim lVecchia As CRegolaDiRipartizione = pOrigine.LinkRegolaDiRipartizione
        If Not AssignedAndSet(lVecchia) Then Return Nothing
        ' The first rule of pEsercizio whose name matches, ignoring case, is reused. Only when
        ' none matches is the old rule cloned into pEsercizio, with that year's chapters, and the
        ' clone's messages go to pLog.
        For Each lRegola As CRegolaDiRipartizione In pEsercizio.RegoleDiRipartizione
            If lRegola.Nome.ToLower = lVecchia.Nome.ToLower Then Return lRegola
        Next
        Return lVecchia.ClonaInNuovoEsercizio(pEsercizio, pEsercizio.Capitoli(False), pLog)
    End Function

    ''' <summary>"chapter code.sub-account code - description".</summary>
    Public Sub CalcolaDescrizioneConCodiceCapitolo(ByRef Sender As Object)
        Dim lCodice As String = Me.Codice
        ' With a chapter, its code is put before the sub-account's code, joined by "."; the result
        ' is then joined to the description by " - ".
        If AssignedAndSet(Me.LinkCapitolo) Then lCodice = Txt_ConcatenaStringa(Me.LinkCapitolo.Codice, Me.Codice, ".")
        Sender = Txt_ConcatenaStringa(lCodice, Me.Descrizione, " - ")
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Txt_ConcatenaStringa(Me.Codice, Me.Descrizione, " - ")
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' The text is held as Object because CalcolaDescrizioneConCodiceCapitolo takes its
        ' argument ByRef as Object.
        Dim lTesto As Object = ""
        CalcolaDescrizioneConCodiceCapitolo(lTesto)
        ' The long form puts the chapter's name and " / " before the coded description.
        If AssignedAndSet(Me.LinkCapitolo) Then Return Me.LinkCapitolo.Nome & " / " & CStr(lTesto)
        Return CStr(lTesto)
    End Function

    Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
        ' Checks run in order and stop at the first failure after showing its message. Trim makes
        ' a description of only spaces count as empty.
        If Me.Descrizione.Trim = "" Then
            MSMsgBox("Indicare la descrizione del sottocapitolo", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        If Not Assigned(Me.LinkCapitolo) Then
            MSMsgBox("Indicare il capitolo del sottocapitolo", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        ' The base checks run only after both own checks pass.
        Return MyBase.VerificaElemento(vSender)
    End Function

    ''' <summary>Takes the chapter's table and dates when so set, then checks.</summary>
    Friend Overrides Function CheckDati(ByVal vFermaSuErrore As Boolean, ByVal vSender As Object) As Boolean
        ' Inherited values are copied before verification, so the checks and the base save see
        ' them. The year is filled only when unset, but the table and dates are overwritten each
        ' time their flag is on.
        If Assigned(Me.LinkCapitolo) Then
            If Not AssignedAndSet(Me.LinkEsercizio) Then Me.LinkEsercizio = Me.LinkCapitolo.LinkEsercizio
            If Me.UsaTabellaCapitolo Then Me.LinkTabellaMillesimale = Me.LinkCapitolo.LinkTabellaMillesimale
            If Me.UsaDateCapitolo Then
                Me.DataInizio = Me.LinkCapitolo.DataInizio
                Me.DataFine = Me.LinkCapitolo.DataFine
            End If
        End If
        ' The sub-account's own verification must pass before the base CheckDati runs.
        If Not VerificaElemento(vSender) Then Return False
        Return MyBase.CheckDati(vFermaSuErrore, vSender)
    End Function
End Class
