''' <summary>
''' A payment slip (bollettino/MAV/...) issued to a person of a condominium: its code, due date,
''' text and lines (the instalments it asks for). Extra lines (RigheAggiuntive, e.g. a collection
''' charge) are added when printing and are not stored.
''' </summary>
Public Class CBarCodeRata
    Inherits CPerElement

    ''' <summary>
    ''' Filled on first use by the Dettagli getter through ElencoDettagli.Carica, so it should be
    ''' read through Dettagli and not directly.
    ''' </summary>
    Private fCollDettagli As CPerDetails
    ''' <summary>
    ''' Kept only in memory and made in the constructor, so it is never Nothing; what is in it
    ''' depends on what callers add before printing.
    ''' </summary>
    Private fRigheAggiuntive As CPerCollection

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Bollettini delle rate"
        NomeTabella = "BarCodeRate"
        NomeSingolo = "Bollettino"
        ' The sequence name is built from the table name, so it reads "SeqBarCodeRate".
        NomeSequence = "Seq" & NomeTabella

        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Nominativo", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Origine", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo bollettino", 0, True, False, 0, "OrigineBarcode", Nothing)
            .CreaEAggiungiCampoLinker("Id_Conto_Corrente", PerFieldType.ftInteger, GetType(CContoCorrente), "Conto corrente", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampo("BarCode", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Data_Ora", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Scadenza", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Causale", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
            ' The collection charge is a field of its own and is not one of the lines, so
            ' TotaleDettagli and CheckDati do not count it.
            .CreaEAggiungiCampo("Spesa_Di_Incasso", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
        End With
        ' Extra rows use the same type as the stored lines, so GetImporto and
        ' GetDettagliDaElaborare can walk both with the same loop.
        fRigheAggiuntive = New CPerCollection(GetType(CBarCodeRata_Dettaglio))
    End Sub

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim lDS As CPerCollDetails = CType(vSender, CPerCollDetails)
        Dim lJoins As New CPerListaJoins
        ' Lines are joined to this slip by their Id_Barcode_Rata matching this slip's Id, so a
        ' slip not yet given an Id has no lines to load.
        lJoins.Add(New CPerJoin("Id_Barcode_Rata", Me.getCampo("Id")))
        Dim lDett As CPerDetails = lDS.AggiungiDettagli(0, 0, GetType(CBarCodeRata_Dettaglio), lJoins, "Dettagli")
        ' Lines come ordered by Data, and every method that walks Dettagli keeps that order:
        ' GetEsercizio, GetUnitàImmobiliare and the merged lines depend on it.
        lDett.ListaOrdinamenti.Add("Data")
    End Sub

    Public ReadOnly Property Dettagli As CPerDetails
        Get
            ElencoDettagli.Carica(Me.fCollDettagli, GetType(CBarCodeRata_Dettaglio), True)
            Return Me.fCollDettagli
        End Get
    End Property

    ''' <summary>Lines added to the slip when it is printed (not stored).</summary>
    Public ReadOnly Property RigheAggiuntive As CPerCollection
        Get
            Return fRigheAggiuntive
        End Get
    End Property

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkOrigine As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Origine"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Origine"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkContoCorrente As CContoCorrente
        Get
            Return DirectCast(Me.getCampo("Id_Conto_Corrente"), CPerLinkField).LinkedElement
        End Get
        Set(value As CContoCorrente)
            DirectCast(Me.getCampo("Id_Conto_Corrente"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property BarCode As String
        Get
            Return Me.getCampo("BarCode").AsString
        End Get
        Set(value As String)
            Me.getCampo("BarCode").AsString = value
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

    Public Property Data As Date
        Get
            Return Me.getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data").AsDateTime = value
        End Set
    End Property

    Public Property DataOra As Date
        Get
            Return Me.getCampo("Data_Ora").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Ora").AsDateTime = value
        End Set
    End Property

    Public Property Scadenza As Date
        Get
            Return Me.getCampo("Scadenza").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Scadenza").AsDateTime = value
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

    Public Property SpesaDiIncasso As Decimal
        Get
            Return Me.getCampo("Spesa_Di_Incasso").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Spesa_Di_Incasso").AsCurrency = value
        End Set
    End Property

    Public Sub Inizializza(ByVal pAnagrafica As CAnagrafica, ByVal pCondominio As CCondominio, ByVal pImporto As Decimal, ByVal pData As Date, ByVal pDataOra As Date,
                           ByVal pOrigine As CCatalogo, ByVal pContoCorrente As CContoCorrente, ByVal pBarCode As String, ByVal pScadenza As Date, ByVal pCausale As String)
        ' Links are set only when the argument is Assigned, so passing Nothing keeps whatever link
        ' the slip already had.
        If Assigned(pAnagrafica) Then Me.LinkAnagrafica = pAnagrafica
        If Assigned(pCondominio) Then Me.LinkCondominio = pCondominio
        If Assigned(pOrigine) Then Me.LinkOrigine = pOrigine
        If Assigned(pContoCorrente) Then Me.LinkContoCorrente = pContoCorrente
        ' The plain values are always overwritten, even with an empty string or Date.MinValue.
        Me.Importo = pImporto
        Me.Data = pData
        Me.DataOra = pDataOra
        Me.BarCode = pBarCode
        Me.Scadenza = pScadenza
        Me.Causale = pCausale
    End Sub

    ''' <summary>The sum of the stored lines.</summary>
    Public Function TotaleDettagli() As Decimal
        ' Only the valid lines are summed: no extra rows, no collection charge and nothing already
        ' paid is taken off.
        Dim lTotale As Decimal = 0
        For Each lDett As CBarCodeRata_Dettaglio In Me.Dettagli.Validi(True)
            lTotale += lDett.Importo
        Next
        Return lTotale
    End Function

    ''' <summary>
    ''' The slip's amount: its lines (or the stored amount when pDettagli is False or it has none),
    ''' plus the extra lines and the collection charge with pRigheAggiuntive; with pSoloResiduo
    ''' less what the instalments have already received.
    ''' </summary>
    Public Function GetImporto(ByVal pDettagli As Boolean, Optional ByVal pRigheAggiuntive As Boolean = True, Optional ByVal pSoloResiduo As Boolean = False) As Decimal
        Dim lTotale As Decimal
        ' The lines are used only when asked for and at least one valid line exists; otherwise the
        ' stored Importo is the starting amount.
        If pDettagli AndAlso Me.Dettagli.Validi(True).Count > 0 Then
            lTotale = 0
            For Each lDett As CBarCodeRata_Dettaglio In Me.Dettagli.Validi(True)
                lTotale += lDett.Importo
                ' Each line adds what it asks for and takes off what it has already received:
                ' lines of 50 and 30, with 20 already paid on the first, give 60.
                If pSoloResiduo Then lTotale -= lDett.GiàPagato
            Next
        Else
            lTotale = Me.Importo
        End If
        ' Extra rows are added in either branch. With the 60 above and an extra row of 2, the
        ' result is 62.
        If pRigheAggiuntive Then
            For Each lRiga As CBarCodeRata_Dettaglio In fRigheAggiuntive
                lTotale += lRiga.Importo
            Next
        End If
        Return lTotale
    End Function

    ''' <summary>
    ''' The lines to print: the stored ones, then the extra ones with pRigheAggiuntive. With
    ''' pAccorpa lines of the same date and description (ignoring case) become one; with
    ''' pIncludiUnità the unit's number is put before each description.
    ''' </summary>
    Public Function GetDettagliDaElaborare(ByVal pAccorpa As Boolean, ByVal pRigheAggiuntive As Boolean, ByVal pIncludiUnità As Boolean) As CPerCollection
        ' The result holds new objects, so merging amounts never changes the stored lines or the
        ' extra rows.
        Dim lColl As New CPerCollection(GetType(CBarCodeRata_Dettaglio))
        Dim lTutti As New List(Of CBarCodeRata_Dettaglio)
        For Each lDett As CBarCodeRata_Dettaglio In Me.Dettagli.Validi(True)
            lTutti.Add(lDett)
        Next
        If pRigheAggiuntive Then
            For Each lRiga As CBarCodeRata_Dettaglio In fRigheAggiuntive
                lTutti.Add(lRiga)
            Next
        End If
        ' The stored lines come first, then the extra ones, so when lines are merged the first
        ' stored line of each group supplies its links and code.
        For Each lDett As CBarCodeRata_Dettaglio In lTutti
            Dim lDescrizione As String = lDett.Descrizione
            ' The unit prefix is added only when the line has a quota with a unit. The line then
            ' reads "int. <unit> - <description>".
            If pIncludiUnità AndAlso AssignedAndSet(lDett.LinkQuotaPersona) AndAlso AssignedAndSet(lDett.LinkQuotaPersona.LinkUI) Then
                lDescrizione = Txt_ConcatenaStringa("int. " & lDett.LinkQuotaPersona.LinkUI.GetStringaInterno(), lDescrizione, " - ")
            End If
            Dim lEsistente As CBarCodeRata_Dettaglio = Nothing
            If pAccorpa Then
                For Each lAcc As CBarCodeRata_Dettaglio In lColl
                    ' The comparison uses the prefixed description. Because of this, lines of
                    ' different units are not merged when pIncludiUnità is on. Two lines of the
                    ' same date described "Rata 1" and "rata 1" become one.
                    If lAcc.Data = lDett.Data AndAlso lAcc.Descrizione.ToLower = lDescrizione.ToLower Then
                        lEsistente = lAcc
                        Exit For
                    End If
                Next
            End If
            If lEsistente Is Nothing Then
                Dim lNuovo As New CBarCodeRata_Dettaglio
                ' The copy keeps the first line's group, quota, code and instalment; the lines
                ' merged into it add only Importo and GiàPagato.
                lNuovo.Inizializza(lDett.LinkGruppoRate, lDett.LinkQuotaPersona, lDett.Importo, lDett.Codice, lDett.Data, lDescrizione, lDett.LinkRata)
                lNuovo.GiàPagato = lDett.GiàPagato
                lColl.AggiungiNuovo(lNuovo, -1, Nothing, True, Nothing, True)
            Else
                ' Merged lines of 40 and 25, with 10 paid on the second, give one line of 65 with
                ' 10 already paid.
                lEsistente.Importo += lDett.Importo
                lEsistente.GiàPagato += lDett.GiàPagato
            End If
        Next
        Return lColl
    End Function

    ''' <summary>The codes (or descriptions) of the instalments of the slip, joined by " - ".</summary>
    Public Function GetDescrizioneRate() As String
        Dim lTesto As String = ""
        For Each lDett As CBarCodeRata_Dettaglio In Me.Dettagli.Validi(True)
            ' A line with an instalment shows "rata <code>". A line without one shows its
            ' description, and a line with an empty description adds nothing.
            Dim lVoce As String = If(AssignedAndSet(lDett.LinkRata), "rata " & lDett.LinkRata.Codice, lDett.Descrizione)
            ' Each entry is wrapped in " - " before the search, so only a whole entry counts as a
            ' duplicate. With "rata 10" already in the text, "rata 1" is still added.
            If lVoce <> "" AndAlso Not (" - " & lTesto & " - ").Contains(" - " & lVoce & " - ") Then lTesto = Txt_ConcatenaStringa(lTesto, lVoce, " - ")
        Next
        Return lTesto
    End Function

    ''' <summary>The financial years of the slip's lines (by their group or quota), each once.</summary>
    Public Function GetEsercizi() As CPerCollection
        Dim lColl As New CPerCollection(GetType(CEsercizio))
        For Each lDett As CBarCodeRata_Dettaglio In Me.Dettagli.Validi(True)
            Dim lEs As CEsercizio = Nothing
            ' The group's year is used first. The quota's year is used only when the group or its
            ' year is not set.
            If AssignedAndSet(lDett.LinkGruppoRate) AndAlso AssignedAndSet(lDett.LinkGruppoRate.LinkEsercizio) Then
                lEs = lDett.LinkGruppoRate.LinkEsercizio
            ElseIf AssignedAndSet(lDett.LinkQuotaPersona) Then
                lEs = lDett.LinkQuotaPersona.LinkEsercizio
            End If
            ' Years are kept once each, by Id, in the order their first line appears.
            If AssignedAndSet(lEs) AndAlso lColl.TrovaConId(lEs.Id) Is Nothing Then lColl.AggiungiNuovo(lEs, -1, Nothing, True, Nothing, True)
        Next
        Return lColl
    End Function

    ''' <summary>The financial year of the first line.</summary>
    Public Function GetEsercizio() As CEsercizio
        Dim lColl As CPerCollection = GetEsercizi()
        ' This is the first year found in line order, which is the year of the first line that has
        ' one. With no such line it is Nothing.
        If lColl.Count > 0 Then Return lColl(0)
        Return Nothing
    End Function

    ''' <summary>True when one of the slip's years is closed.</summary>
    Public Function IsCollegatoAdEserciziChiusi() As Boolean
        For Each lEs As CEsercizio In GetEsercizi()
            ' A single year that is not Attivo is enough. A slip with no year returns False.
            If Not lEs.Attivo Then Return True
        Next
        Return False
    End Function

    ''' <summary>The units of the slip's lines, each once.</summary>
    Private Function GetUnità() As List(Of CUnitàImmobiliare)
        Dim lLista As New List(Of CUnitàImmobiliare)
        For Each lDett As CBarCodeRata_Dettaglio In Me.Dettagli.Validi(True)
            If AssignedAndSet(lDett.LinkQuotaPersona) AndAlso AssignedAndSet(lDett.LinkQuotaPersona.LinkUI) Then
                Dim lUI As CUnitàImmobiliare = lDett.LinkQuotaPersona.LinkUI
                ' Units are kept once each, by Id, in the order of the lines.
                If Not lLista.Exists(Function(x) x.Id = lUI.Id) Then lLista.Add(lUI)
            End If
        Next
        Return lLista
    End Function

    ''' <summary>The unit of the slip when all its lines are of one unit, else the first.</summary>
    Public Function GetUnitàImmobiliare() As CUnitàImmobiliare
        Dim lLista As List(Of CUnitàImmobiliare) = GetUnità()
        ' This is the unit of the first line that has one, whether or not other lines belong to
        ' other units. With no unit it is Nothing.
        If lLista.Count > 0 Then Return lLista(0)
        Return Nothing
    End Function

    ''' <summary>The name of the slip's unit (its description).</summary>
    Public Function GetNomeUI() As String
        Dim lUI As CUnitàImmobiliare = GetUnitàImmobiliare()
        ' With no unit the name is an empty string.
        If AssignedAndSet(lUI) Then Return lUI.CreaDescrizioneBreve()
        Return ""
    End Function

    ''' <summary>"int. X - int. Y" of the slip's units; with pConImporti each followed by its amount.</summary>
    Public Function GetRiferimentiUI(Optional ByVal pConImporti As Boolean = False) As String
        Dim lTesto As String = ""
        For Each lUI As CUnitàImmobiliare In GetUnità()
            Dim lVoce As String = "int. " & lUI.GetStringaInterno()
            If pConImporti Then
                Dim lImporto As Decimal = 0
                For Each lDett As CBarCodeRata_Dettaglio In Me.Dettagli.Validi(True)
                    ' Each unit's amount is the sum of Importo over the lines whose quota's unit
                    ' has the same Id. Nothing already paid is taken off, and the extra rows have
                    ' no quota here.
                    If AssignedAndSet(lDett.LinkQuotaPersona) AndAlso AssignedAndSet(lDett.LinkQuotaPersona.LinkUI) AndAlso lDett.LinkQuotaPersona.LinkUI.Id = lUI.Id Then lImporto += lDett.Importo
                Next
                lVoce &= " " & FormattaValuta(lImporto, True)
            End If
            lTesto = Txt_ConcatenaStringa(lTesto, lVoce, " - ")
        Next
        Return lTesto
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lTesto As String = Me.BarCode
        If AssignedAndSet(Me.LinkAnagrafica) Then lTesto = Txt_ConcatenaStringa(lTesto, Me.LinkAnagrafica.RagioneSociale, " - ")
        ' The text reads barcode, then the person's name when linked, then the due date.
        Return Txt_ConcatenaStringa(lTesto, FormattaData(Me.Scadenza, eTipoFormatoData.eTFD_Italiano), " - ")
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' The amount shown is the lines' total, or the stored amount when there are no lines.
        ' Extra rows are left out and nothing already paid is taken off.
        Return Me.CreaDescrizioneBreve(vFromEditor) & " - " & FormattaValuta(Me.GetImporto(True, False), True)
    End Function

    ''' <summary>Keeps the stored amount in line with the lines.</summary>
    Friend Overrides Function CheckDati(ByVal vFermaSuErrore As Boolean, ByVal vSender As Object) As Boolean
        ' When the slip has valid lines, their sum overwrites Importo before the base checks. With
        ' no lines, the amount entered is kept.
        If Me.Dettagli.Validi(True).Count > 0 Then Me.Importo = Me.TotaleDettagli()
        Return MyBase.CheckDati(vFermaSuErrore, vSender)
    End Function
End Class
