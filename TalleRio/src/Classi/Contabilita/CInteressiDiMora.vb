''' <summary>
''' Late interest on the instalments of a year: for each instalment still not paid on AllaData,
''' more than GiorniTolleranza days past its date, interest = balance x annual rate / 100 x days
''' late / 365 (days counted from the due date plus the grace days), rounded to the cent; only
''' amounts of at least ImportoMinimo per person count. AddebitaInteressi charges them as
''' personal expenses (the window's Calcola lists them, its Salva charges them).
''' </summary>
Public Class CInteressiDiMora
    Inherits CVirtualElement

    ''' <summary>
    ''' This stays Nothing until the first Calcola, and Dettagli triggers that call on first read.
    ''' </summary>
    Private fDettagli As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Interessi di mora"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, True)
            ' The default is the date on which the element is built. Calcola also falls back to
            ' today when the date is Date.MinValue.
            .CreaEAggiungiCampo("Alla_Data", PerFieldType.ftDateTime, 0, False, True, Today.Date)
            ' The rate is in percent per year. With the default 0, CalcolaInteresse returns 0 for
            ' every instalment and nothing is listed.
            .CreaEAggiungiCampo("Tasso_Annuo", PerFieldType.ftDouble, 0, False, True, 0)
            .CreaEAggiungiCampo("Giorni_Tolleranza", PerFieldType.ftInteger, 0, False, True, 0)
            .CreaEAggiungiCampo("Importo_Minimo", PerFieldType.ftCurrency, 0, False, True, 0)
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


    Public Property AllaData As Date
        Get
            Return Me.getCampo("Alla_Data").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Alla_Data").AsDateTime = value
        End Set
    End Property

    Public Property TassoAnnuo As Double
        Get
            Return Me.getCampo("Tasso_Annuo").AsDouble
        End Get
        Set(value As Double)
            Me.getCampo("Tasso_Annuo").AsDouble = value
        End Set
    End Property

    Public Property GiorniTolleranza As Integer
        Get
            Return Me.getCampo("Giorni_Tolleranza").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Giorni_Tolleranza").AsInteger = value
        End Set
    End Property

    Public Property ImportoMinimo As Decimal
        Get
            Return Me.getCampo("Importo_Minimo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo_Minimo").AsCurrency = value
        End Set
    End Property

    ''' <summary>The interest of pSaldo for pGiorni days at pTassoAnnuo per cent a year, to the cent.</summary>
    Public Shared Function CalcolaInteresse(ByVal pSaldo As Decimal, ByVal pTassoAnnuo As Double, ByVal pGiorni As Integer) As Decimal
        ' A balance of zero or less, a count of zero or fewer days, or a rate of zero or less all
        ' give no interest, so paid or overpaid instalments never produce a line.
        If pSaldo <= 0 OrElse pGiorni <= 0 OrElse pTassoAnnuo <= 0 Then Return 0
        ' The Decimal arithmetic runs left to right. For example, 1000 at 5 percent for 73 days is
        ' 1000 × 5 / 100 = 50, then 50 × 73 / 365 = 10.00.
        Return Math.Round(pSaldo * CDec(pTassoAnnuo) / 100D * pGiorni / 365D, 2, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>The late instalments with their interest (computed on first use; Calcola recomputes).</summary>
    Public ReadOnly Property Dettagli As CPerCollection
        Get
            If fDettagli Is Nothing Then Calcola()
            Return fDettagli
        End Get
    End Property

    Public Sub Calcola()
        ' Each run starts a fresh list, so rows from an earlier run with other parameters are
        ' dropped.
        fDettagli = New CPerCollection(GetType(CInteressiDiMora_Dettaglio))
        If Not AssignedAndSet(Me.LinkEsercizio) Then Exit Sub
        Dim lAl As Date = If(Me.AllaData = Date.MinValue, Today.Date, Me.AllaData)
        Dim lPerQuota As New Dictionary(Of Integer, List(Of CInteressiDiMora_Dettaglio))
        For Each lGruppo As CGruppoRate In Me.LinkEsercizio.GruppiRate
            For Each lGrAna As CGruppoRate_Anagrafica In lGruppo.Anagrafiche.Validi(True)
                If lGrAna.Annullata Then Continue For
                For Each lGrQP As CGruppoRate_QuotaPersona In lGrAna.QuotePersona.Validi(True)
                    If lGrQP.Annullata Then Continue For
                    For Each lRata As CRata In lGrQP.RateNonAnnullate()
                        ' Days late are counted from the due date plus the grace days, and CInt
                        ' rounds to a whole number. For example, due 1 March with grace 10 and
                        ' AllaData 31 March gives 31 March minus 11 March, which is 20 days, not
                        ' 30.
                        Dim lGiorni As Integer = CInt((lAl - lRata.Data.AddDays(Me.GiorniTolleranza)).TotalDays)
                        ' An instalment on or before the end of its grace period is skipped.
                        If lGiorni <= 0 Then Continue For
                        Dim lSaldo As Decimal = lRata.SaldoRata
                        Dim lInteresse As Decimal = CalcolaInteresse(lSaldo, Me.TassoAnnuo, lGiorni)
                        ' Rows whose interest is 0 are dropped here. This covers a zero rate, a
                        ' settled balance, or an amount that rounds below one cent.
                        If lInteresse = 0 Then Continue For
                        Dim lDett As New CInteressiDiMora_Dettaglio
                        lDett.LinkRata = lRata
                        lDett.LinkQuotaPersona = lGrQP.LinkQuotaPersona
                        lDett.Saldo = lSaldo
                        lDett.Giorni = lGiorni
                        lDett.Interesse = lInteresse
                        Dim lLista As List(Of CInteressiDiMora_Dettaglio) = Nothing
                        ' Rows are grouped by the quota's Id, so ImportoMinimo is tested per quota
                        ' rather than per instalment.
                        If Not lPerQuota.TryGetValue(lGrQP.LinkQuotaPersona.Id, lLista) Then
                            lLista = New List(Of CInteressiDiMora_Dettaglio)
                            lPerQuota.Add(lGrQP.LinkQuotaPersona.Id, lLista)
                        End If
                        lLista.Add(lDett)
                    Next
                Next
            Next
        Next
        For Each lLista As List(Of CInteressiDiMora_Dettaglio) In lPerQuota.Values
            ' The whole quota is kept or dropped together. With a minimum of 5, rows of 2.10 and
            ' 2.50 (4.60 in all) are all left out. With a minimum of 0, every non-zero row is
            ' kept.
            If lLista.Sum(Function(x) x.Interesse) < Me.ImportoMinimo Then Continue For
            For Each lDett As CInteressiDiMora_Dettaglio In lLista
                fDettagli.AggiungiNuovo(lDett, -1, Nothing, True, Nothing, True)
            Next
        Next
        ' The result is copied into the window's "Interessi" list registered in DoLoadDetails, so
        ' the grid shows exactly the rows just computed.
        Dim lElenco As CPerDetails = ElencoDettagli.TrovaDalNome("Interessi")
        lElenco.Clear()
        For Each lDett As CInteressiDiMora_Dettaglio In fDettagli
            lElenco.AggiungiNuovo(lDett, -1, Nothing, True, Nothing, True)
        Next
    End Sub

    ''' <summary>The window's list: the late instalments with their interest, filled by Calcola.</summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        ' Automatic loading is turned off, so the list holds only what Calcola puts into it.
        CType(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CInteressiDiMora_Dettaglio), Nothing, "Interessi", False).AutoCaricamento = False
    End Sub

    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
        MyBase.DoLoadProcedure(Sender)
        Dim lCalcola As New CPerProcedura(Me)
        lCalcola.Nome = "Calcola"
        ' The window's "Calcola" procedure re-runs the computation with the parameters currently
        ' shown.
        lCalcola.EventManager.OnEvent = Sub(vSender As Object) Calcola()
        CType(Sender, CPerProcedureList).Add(lCalcola)
    End Sub

    ''' <summary>Saving the window charges the interest computed with the parameters written, as one entry dated AllaData.</summary>
    Public Overrides Function salva(vControlloChiamante As Object, vCaller As Object, vMascheraInChiusura As Form, vParent As Object, vFormChiamante As Form,
                                    e As FormClosingEventArgs) As Boolean
        ' The interest is recomputed before charging, so the entry matches the parameters at
        ' saving time and not a list computed earlier.
        Calcola()
        ' With nothing to charge, no entry is created and saving reports failure.
        If Me.GetTotale() = 0 Then
            MSMsgBox("Nessun interesse di mora da addebitare.", vMascheraInChiusura, MsgBoxStyle.Information)
            Return False
        End If
        Dim lAddebito As CRegistrazioneContabile = AddebitaInteressi(Me.AllaData)
        ' The entry counts as charged only when Persisti returns srOk. Otherwise the database's
        ' last error message is shown.
        If lAddebito.Persisti(True, False) <> SqlRisultato.srOk Then
            MSMsgBox("Addebito degli interessi non riuscito: " & MainDB.UltimoMessaggioErrore, vMascheraInChiusura, MsgBoxStyle.Exclamation)
            Return False
        End If
        MSMsgBox("Interessi di mora addebitati: " & FormattaValuta(lAddebito.Importo, True) & " (registrazione n. " & lAddebito.Numero & ").", vMascheraInChiusura, MsgBoxStyle.Information)
        Return True
    End Function

    ''' <summary>The total interest.</summary>
    Public Function GetTotale() As Decimal
        Dim lTotale As Decimal = 0
        ' The total is read through Dettagli, which runs Calcola when no list exists yet.
        For Each lDett As CInteressiDiMora_Dettaglio In Me.Dettagli
            lTotale += lDett.Interesse
        Next
        Return lTotale
    End Function

    ''' <summary>
    ''' Charges the interest as one expense entry on pData, with a personal line per quota.
    ''' Returns the entry, not saved.
    ''' </summary>
    Public Function AddebitaInteressi(ByVal pData As Date) As CRegistrazioneContabile
        Dim lReg As New CRegistrazioneContabile
        lReg.LinkEsercizio = Me.LinkEsercizio
        ' The entry type is the registration type whose Valore equals the final-balance kind.
        lReg.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", CStr(CInt(eTipoRegistrazioneContabile.eTRC_Consuntivo)), False, "", False, "")
        ' When no date is given, the entry is dated today.
        lReg.Data = If(pData = Date.MinValue, Today.Date, pData)
        lReg.Descrizione = "Interessi di mora al " & FormattaData(Me.AllaData, eTipoFormatoData.eTFD_Italiano)
        lReg.Numero = lReg.GetNuovoNumeroRegistrazione()
        ' One line is made per quota Id, so several late instalments of the same quota are summed.
        ' For example, 3.00 and 2.50 become a single line of 5.50.
        Dim lPerQuota As New Dictionary(Of Integer, CRegistrazioneContabile_Dettaglio)
        For Each lDett As CInteressiDiMora_Dettaglio In Me.Dettagli
            Dim lRiga As CRegistrazioneContabile_Dettaglio = Nothing
            If Not lPerQuota.TryGetValue(lDett.LinkQuotaPersona.Id, lRiga) Then
                lRiga = lReg.Dettagli.AggiungiNuovo()
                lRiga.LinkQuota = lDett.LinkQuotaPersona
                lRiga.Descrizione = lReg.Descrizione
                lPerQuota.Add(lDett.LinkQuotaPersona.Id, lRiga)
            End If
            lRiga.Importo += lDett.Interesse
        Next
        ' The entry's amount is recomputed from its lines after all of them have been filled.
        lReg.Importo = lReg.GetImporto()
        Return lReg
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' This is the same text AddebitaInteressi gives the entry it creates.
        Return "Interessi di mora al " & FormattaData(Me.AllaData, eTipoFormatoData.eTFD_Italiano)
    End Function
End Class
