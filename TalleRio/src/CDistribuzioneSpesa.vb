' Splits an amount (Importo) into detail lines of type CRegistrazioneContabile_Dettaglio, each
' tied to a sottocapitolo or a quota persona. The parent is a registrazione contabile, a fattura
' telematica or a gruppo rate, taken at construction through AssegnaPadre, and GetEsercizio reads
' the exercise from it, falling back to the Id_Esercizio field. Distribuisci picks one of three
' paths: apply the chosen rule, rescale in proportion to the current amounts, or divide equally.
' Each path writes amounts passed through FormattaValuta or FormattaNumero and then hands the
' leftover difference to REG_AddebitaScarto over the lines not excluded from it. Saving first runs
' VerificaElemento through CheckDati, and salva applies the rule when no lines exist yet.
Imports TalleRio.Moduli.GlobalVariables
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports Communications
Imports TalleRio.Moduli
Imports System.Math


Public Class CDistribuzioneSpesa
    Inherits CVirtualElement

    ''' <summary>
    ''' Filled by GetDettagli through ElencoDettagli.Carica; read it only through the Dettagli
    ''' property.
    ''' </summary>
    Private mDettagli As CPerDetails
    ''' <summary>
    ''' Selects the kind of element offered in SelezionaElementiSuCuiRipartire: CSottocapitolo
    ''' there, quote otherwise. CambiaEsercizio also compares it with the detail type before
    ''' applying a rule.
    ''' </summary>
    Private mClasseOggetti As Type
    ''' <summary>
    ''' Only one of the three parent links is set by a single AssegnaPadre call. GetEsercizio and
    ''' GetDescrizioneOggettoCollegato check them in a fixed order.
    ''' </summary>
    Private mRegistrazioneContabile As CRegistrazioneContabile
    Private mFatturaTelematica As CFattureTelematiche_Fattura

    Public ReadOnly Property LinkRegistrazioneContabile() As CRegistrazioneContabile
        Get
            Return mRegistrazioneContabile
        End Get
    End Property

    Public ReadOnly Property LinkFatturaTelematica() As CFattureTelematiche_Fattura
        Get
            Return mFatturaTelematica
        End Get
    End Property

    ''' <summary>
    ''' Third possible parent; GetEsercizio consults it after the registrazione and the fattura.
    ''' </summary>
    Dim mGruppoRate As CGruppoRate
    Public ReadOnly Property LinkGruppoRate As CGruppoRate
        Get
            Return mGruppoRate
        End Get
    End Property

    ''' <summary>
    ''' Scans every detail, not only the valid ones, and returns a new collection holding those
    ''' whose Importo is not zero.
    ''' </summary>
    Public Function GetDettagliImportoValido() As CPerCollection

        Dim lC As New CPerCollection(GetType(CRegistrazioneContabile_Dettaglio))

        For Each lDett As CRegistrazioneContabile_Dettaglio In Dettagli
            If lDett.Importo <> 0 Then
                lC.AggiungiNuovo(lDett)
            End If
        Next
        Return lC

    End Function

    ''' <summary>
    ''' Runs before the base save. When an amount and a rule exist but no line was ever generated,
    ''' the rule is applied so the saved element carries its split lines.
    ''' </summary>
    Public Overrides Function salva(vControlloChiamante As Object, vCaller As Object, vMascheraInChiusura As Form, vParent As Object, vFormChiamante As Form, e As FormClosingEventArgs) As Boolean

        'ho importo ho ripartito ma non trovo nessun dettaglio allora reimposto la regola e poi ripertizione
        If Dettagli.Count = 0 AndAlso FunzioniFrameWorkMS.AssignedAndSet(LinkRegolaScelta) AndAlso Importo <> 0 Then
            Dim pSender As Object = Nothing
            ApplicaRegola(pSender)
        End If

        Return MyBase.salva(vControlloChiamante, vCaller, vMascheraInChiusura, vParent, vFormChiamante, e)

    End Function


    Public Property ClasseOggetti() As Type
        Get
            Return mClasseOggetti
        End Get
        Set(ByVal value As Type)
            mClasseOggetti = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the parent in the field matching its runtime type. A Nothing argument is ignored. Any
    ''' other type halts in the debugger only while debugging and is otherwise dropped silently.
    ''' </summary>
    Public Sub AssegnaPadre(ByVal pOggetto As CPerElement)
        If Assigned(pOggetto) Then
            If TypeOf pOggetto Is TalleRio.CRegistrazioneContabile Then
                mRegistrazioneContabile = pOggetto
            ElseIf TypeOf pOggetto Is TalleRio.CFattureTelematiche_Fattura Then
                mFatturaTelematica = pOggetto
            ElseIf TypeOf pOggetto Is TalleRio.CGruppoRate Then
                mGruppoRate = pOggetto
            Else
                If FunzioniEStampeBralaTix.MainController.IsDebugging() Then
                    Stop
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Parent assignment comes first so that GetEsercizio can find it. Then the persistent fields
    ''' are declared: amount, description, exercise id, chosen rule and the proportional flag.
    ''' </summary>
    Sub New(vCaller As CPerElement)
        MyBase.New()
        AssegnaPadre(vCaller)

        ElencoCampi.CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, False, 0, , , , )
        ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "", , , , )
        Dim lFId_Esercizio As CPerField
        lFId_Esercizio = ElencoCampi.CreaEAggiungiCampo("Id_Esercizio", PerFieldType.ftInteger, 0, False, True, 0, , , , )
        ' Ties the rule picker to the Id_Esercizio field under the condition name FiltroEsercizio.
        ' CambiaEsercizio looks up that exact name to change the filter value, so both places must
        ' keep the same name.
        Dim lFiltroRegONE As New CPerFiltro("RegoleDiRipartizione", "Id_Esercizio", " = ", "", True, "", "FiltroEsercizio", lFId_Esercizio)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Regola_Scelta", PerFieldType.ftInteger, GetType(CRegolaDiRipartizione), , 0, True, True, 0, , lFiltroRegONE)
        ElencoCampi.CreaEAggiungiCampo("In_Proporzione_Agli_Importi", PerFieldType.ftBoolean, 1, False, True, False)

    End Sub

    Public Sub New()
        Me.New(Nothing)
    End Sub

    ''' <summary>
    ''' Copies sottocapitolo, quota, amount, description and IgnoraInRA from the second detail into
    ''' the first. Other fields, such as the link to the registrazione, are left unchanged.
    ''' </summary>
    Public Sub AggiornaDettaglio1DaDettaglio2(ByRef pDettaglioDaModificare As CRegistrazioneContabile_Dettaglio, ByRef pDettaglioOriginale As CRegistrazioneContabile_Dettaglio)


        pDettaglioDaModificare.LinkSottocapitolo = pDettaglioOriginale.LinkSottocapitolo
        pDettaglioDaModificare.LinkQuota = pDettaglioOriginale.LinkQuota
        pDettaglioDaModificare.Importo = pDettaglioOriginale.Importo
        pDettaglioDaModificare.Descrizione = pDettaglioOriginale.Descrizione
        pDettaglioDaModificare.IgnoraInRA = pDettaglioOriginale.IgnoraInRA

    End Sub

    ''' <summary>
    ''' Sums Importo over Dettagli.Validi only. Lines excluded from Validi do not count toward the
    ''' total.
    ''' </summary>
    Public Function GetImportoDaDettagli() As Decimal

        Dim lImportoDaDettagli As Decimal = 0

        For Each lDett As CRegistrazioneContabile_Dettaglio In Dettagli.Validi

            lImportoDaDettagli += lDett.Importo

        Next

        Return lImportoDaDettagli
    End Function

    Public Overrides Sub DoCreaCampiNonPersistenti(ByVal vSender As Object)

        MyBase.DoCreaCampiNonPersistenti(vSender)

    End Sub

    Public Overrides Sub DoAssegnaEventiACampi(ByVal vSender As Object)
        MyBase.DoAssegnaEventiACampi(vSender)

    End Sub

    ''' <summary>
    ''' Moves the element to another exercise. It saves the old exercise before writing the new id,
    ''' because GetEsercizio may read that id when no parent exists. It then clears the rule and
    ''' refreshes the rule picker's filter. Each valid line is remapped to the matching
    ''' sottocapitolo or quota, and each failure is added to pLog.
    ''' </summary>
    Public Sub CambiaEsercizio(ByRef pEsercizioDaAssegnare As CEsercizio, ByRef pLog As List(Of CMessaggio))

        ' The old id is read before any change so the method can skip all work when the exercise
        ' is the same.
        Dim lOldId As Integer = getCampo("Id_Esercizio").AsInteger
        Dim pNewEsercizio As CEsercizio = pEsercizioDaAssegnare
        If Not AssignedAndSet(pNewEsercizio) Then
            ' Without an exercise a new CEsercizio is used, so its Id can still be compared and
            ' written. The later AssignedAndSet check decides whether the lines are then cleared.
            pNewEsercizio = New CEsercizio
        End If

        If lOldId <> pNewEsercizio.Id Then
            Dim lOldEsercizio As CEsercizio
            ' Must be read before Id_Esercizio is overwritten; it is the source for
            ' GetSottocapitoloCorrispondente and for the log messages.
            lOldEsercizio = GetEsercizio()

            ' The rule belongs to the old exercise, so it is dropped before the picker is filtered
            ' on the new one.
            LinkRegolaScelta = Nothing
            getCampo("Id_Esercizio").AsInteger = pNewEsercizio.Id

            Dim pLink As CPerLinkField = getCampo("Id_Regola_Scelta")
            Dim lC As CPerCollection = pLink.ScegliDaCollection
            If Assigned(lC) Then
                ' Reloads and refreshes the picker only when the filter value actually changes,
                ' which avoids a needless requery.
                If lC.ListaCondizioni.TrovaPerNome("FiltroEsercizio").Valore <> pNewEsercizio.Id Then
                    lC.ListaCondizioni.TrovaPerNome("FiltroEsercizio").Valore = pNewEsercizio.Id
                    lC.Ricarica(Me, True)
                    MainController.RefreshControls(pLink, Me, True, True)
                End If
            End If

            ' With no usable target exercise all lines are removed and the rest of the remapping
            ' is skipped.
            If Not AssignedAndSet(pNewEsercizio) Then
                Dettagli.Clear()
                Exit Sub
            End If
            If Dettagli.Validi.Count > 0 Then
                For Each lREgContDettaglio As CRegistrazioneContabile_Dettaglio In Dettagli.Validi
                    If AssignedAndSet(lREgContDettaglio.LinkSottocapitolo) Then

                        ' Sottocapitoli are mapped through the old exercise, while quote are
                        ' mapped through the exercise passed in by the caller.
                        Dim lSC As CSottocapitolo = lOldEsercizio.GetSottocapitoloCorrispondente(lREgContDettaglio.LinkSottocapitolo, pNewEsercizio)
                        If AssignedAndSet(lSC) Then
                            lREgContDettaglio.LinkSottocapitolo = lSC
                        Else
                            'Aggiungo un messaggio non sono riuscito a cambiare esercizio
                            lOldEsercizio.AggiornaLogSottocapitoloNonPresenteInAltroEsercizio(pLog, lREgContDettaglio.LinkSottocapitolo, pNewEsercizio)
                        End If
                        lREgContDettaglio.LinkSottocapitolo = lSC
                    ElseIf AssignedAndSet(lREgContDettaglio.LinkQuota) Then

                        Dim lQuota As CQuotaPersona = pEsercizioDaAssegnare.GetQuotaCorrispondente(lREgContDettaglio.LinkQuota)
                        If AssignedAndSet(lQuota) Then
                            lREgContDettaglio.LinkQuota = lQuota
                        Else
                            'Aggiungo un messaggio non sono riuscito a cambiare esercizio
                            lOldEsercizio.AggiornaLogQuotaPersonaNonPresenteInAltroEsercizio(pLog, lREgContDettaglio.LinkQuota, pNewEsercizio)
                        End If
                        lREgContDettaglio.LinkQuota = lQuota
                    Else

                        ' A line linked to neither a sottocapitolo nor a quota cannot be remapped.
                        ' Two log messages are written: an error, then a line with the amount and
                        ' description.
                        pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Nessun sottocapitolo / persona assegnati a questa quota di riparto", "Ripartizione spesa"))
                        Dim lS As String = Txt_ConcatenaStringa(FormattaValuta(lREgContDettaglio.Importo), lREgContDettaglio.Descrizione, " - ")
                        pLog.Add(New CMessaggio(, " " & lS, "Ripartizione spesa"))

                    End If

                Next


            ElseIf Importo <> 0 AndAlso ClasseOggetti Is GetType(CRegistrazioneContabile_Dettaglio) AndAlso Not LinkFatturaTelematica Is Nothing Then

                'ho fattura telematica ma non ho trovato dettaglio amche senza esercizio pre-"selezionato" applico regola
                LinkRegolaScelta = REGOLARIPARTIZIONE_Trova(pEsercizioDaAssegnare.LinkCondominio, LinkFatturaTelematica.CodiceFlusso, pEsercizioDaAssegnare)
                If AssignedAndSet(LinkRegolaScelta) Then
                    Dim pSender As Object = Nothing
                    ApplicaRegola(pSender)
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Always an empty short description.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional ByVal vFromEditor As Boolean = False) As String
        Return ""
    End Function

    ''' <summary>
    ''' With no lines, a fixed text is returned. With one line, the text comes from that detail's
    ''' CalcolaRiferimentoEsteso, which fills lS. With more, the count is given, e.g. "Ripartizione
    ''' su 3 quote".
    ''' </summary>
    Public Overrides Function CreaDescrizioneLunga(Optional ByVal vFromEditor As Boolean = False) As String

        Dim lS As String = ""
        Dim lNum As Integer = Dettagli.Count
        If lNum = 0 Then
            lS = "Nessun criterio di ripartizione"
        ElseIf lNum = 1 Then
            Dim lD As CRegistrazioneContabile_Dettaglio = Dettagli(0)
            lD.CalcolaRiferimentoEsteso(lS)
        Else
            lS = "Ripartizione su " & lNum & " quote"
        End If
        Return lS
    End Function

    ''' <summary>
    ''' Reads the flag through GetControlValueValido and writes it through AsBoolean on the same
    ''' field.
    ''' </summary>
    Public Property InProporzioneAgliImporti As Boolean
        Get
            Return getCampo("In_Proporzione_Agli_Importi").GetControlValueValido
        End Get
        Set(ByVal value As Boolean)
            getCampo("In_Proporzione_Agli_Importi").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' The rule is stored as a linked element on the Id_Regola_Scelta field. Setting Nothing clears
    ''' it, which CambiaEsercizio relies on.
    ''' </summary>
    Public Property LinkRegolaScelta As CRegolaDiRipartizione
        Get
            Return DirectCast(DirectCast(getCampo("Id_Regola_Scelta"), CPerLinkField).GetControlValueValido, CRegolaDiRipartizione)

        End Get
        Set(ByVal value As CRegolaDiRipartizione)
            DirectCast(getCampo("Id_Regola_Scelta"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the lines from the chosen rule. It does nothing when no rule is set.
    ''' </summary>
    Public Sub ApplicaRegola(ByRef vSender As Object)

        Dim lTotaleAssegnato As Decimal = 0
        ' System parameter read once per call. When true, lines with a quota of exactly 100 or
        ' -100 are kept out of the rounding remainder.
        Dim lParNoQuote100 As CParametroSistema = FunzioniFrameWorkMS.GetParametroProgramma("Arrotondamenti", "NoQuote100")

        If AssignedAndSet(LinkRegolaScelta) Then
            ' lImportoPerPercento is the amount per unit of quota. If CalcolaTotaleDettagli gives
            ' 3 and Importo is 100, each unit is 33.333…; with a zero total the quotas are read as
            ' percentages, so 500 gives 5 per unit.
            Dim lTotaleQuote As Decimal = LinkRegolaScelta.CalcolaTotaleDettagli

            Dim lImportoPerPercento As Decimal
            If Importo <> 0 Then
                If lTotaleQuote <> 0 Then
                    lImportoPerPercento = Importo / lTotaleQuote
                Else
                    lImportoPerPercento = Importo / 100
                End If
            Else
                lImportoPerPercento = 0
            End If

            'genera dettagli e cancella quelli non validi
            Dettagli.Clear()

            For Each lRegolaRipartizioneDettaglio As CRegolaDiRipartizione_Dettaglio In LinkRegolaScelta.Dettagli

                Dim lDettaglio As CRegistrazioneContabile_Dettaglio
                lDettaglio = Dettagli.AggiungiNuovo

                If lParNoQuote100.ValoreBooleano AndAlso (lRegolaRipartizioneDettaglio.Quota = 100 Or lRegolaRipartizioneDettaglio.Quota = -100) Then
                    ' Flagged lines are skipped by GetDettagliValidiPerScarto, so a 100% line
                    ' keeps its computed amount exactly.
                    lDettaglio.EscludiDaAssegnamentoScarto = True
                End If

                lDettaglio.LinkSottocapitolo = lRegolaRipartizioneDettaglio.LinkSottocapitolo
                ' The line description joins this element's description with the rule line's own
                ' text.
                lDettaglio.Descrizione = Txt_ConcatenaStringa(Me.Descrizione, lRegolaRipartizioneDettaglio.Descrizione)
                lDettaglio.Importo = FormattaValuta(lImportoPerPercento * lRegolaRipartizioneDettaglio.Quota, False)
                ' Sums the amounts as written after FormattaValuta, so the difference below is
                ' exactly what formatting lost. For three lines of 33.33 against 100, the
                ' remainder is 0.01.
                lTotaleAssegnato += lDettaglio.Importo

            Next
            ' The remainder is charged to the lines not excluded, using the criterion read from
            ' the Arrotondamenti/Criterio parameter.
            REG_AddebitaScarto(GetDettagliValidiPerScarto, Importo - lTotaleAssegnato, CType(FunzioniFrameWorkMS.GetParametroProgramma("Arrotondamenti", "Criterio").ValoreStringa, FunzioniEStampeBralaTix.eCriterioAddebitoScarto))

        End If

    End Sub

    ''' <summary>
    ''' Shortcut over Dettagli.Validi.
    ''' </summary>
    Public Function GetDettagliValidiPerScarto() As CPerCollection
        Return GetDettagliValidiPerScarto(Dettagli.Validi)
    End Function

    ''' <summary>
    ''' Returns a new collection holding the lines of the given set whose
    ''' EscludiDaAssegnamentoScarto is false.
    ''' </summary>
    Public Function GetDettagliValidiPerScarto(ByRef pDettagliDaVerificare As CPerCollection) As CPerCollection

        Dim lC As New CPerCollection(GetType(CRegistrazioneContabile_Dettaglio))

        For Each lDettaglio As CRegistrazioneContabile_Dettaglio In pDettagliDaVerificare
            If Not lDettaglio.EscludiDaAssegnamentoScarto Then
                lC.AggiungiNuovo(lDettaglio)
            End If
        Next
        Return lC

    End Function

    ''' <summary>
    ''' Valid lines whose IgnoraInRA is false, gathered into a new collection.
    ''' </summary>
    Public Function GetDettagliIgnoraRA_Falso() As CPerCollection

        Dim lCollDettagli As New CPerCollection(GetType(CRegistrazioneContabile_Dettaglio))

        For Each lDettaglio As CRegistrazioneContabile_Dettaglio In Dettagli.Validi
            If Not lDettaglio.IgnoraInRA Then
                lCollDettagli.AggiungiNuovo(lDettaglio)
            End If
        Next

        GetDettagliIgnoraRA_Falso = lCollDettagli

    End Function


    Public Sub ApplicaProporzione(ByRef vSender As Object, Optional ByRef pUsaQuestiDettagli As CPerCollection = Nothing)
        Dim lImportoDaSuddividere As Decimal


        Dim lCollDettagli As CPerCollection
        If COLL_IsNotEmpty(pUsaQuestiDettagli) Then
            lCollDettagli = pUsaQuestiDettagli
        Else
            lCollDettagli = Dettagli.Validi
        End If

        Dim lTotaleImportiDetteglio As Decimal = lCollDettagli.SommaDiCampo("Importo", True)

        Dim lTotaleImportiReali As Decimal = Dettagli.Validi.SommaDiCampo("Importo", True)

        Dim lImportoPerPercento As Decimal
        Dim lTotaleAssegnato As Decimal = 0

        lImportoDaSuddividere = Importo
        ' Subtracts the amounts of valid lines outside the working set; with no subset this
        ' difference is zero.
        lImportoDaSuddividere -= (lTotaleImportiReali - lTotaleImportiDetteglio)

        If lImportoDaSuddividere <> 0 Then
            If lTotaleImportiDetteglio <> 0 Then
                lImportoPerPercento = lImportoDaSuddividere / lTotaleImportiDetteglio
            Else
                ' When the working lines sum to zero, their amounts are read as percentages of the
                ' amount to split.
                lImportoPerPercento = lImportoDaSuddividere / 100
            End If
        Else
            lImportoPerPercento = 0
        End If
        For Each lDettaglio As CRegistrazioneContabile_Dettaglio In lCollDettagli

            lDettaglio.Importo = FormattaValuta(lImportoPerPercento * lDettaglio.Importo, False)
            lTotaleAssegnato += lDettaglio.Importo

        Next

        ' The remainder is measured against the amount to split, not Importo, and is charged only
        ' to the working lines.
        REG_AddebitaScarto(GetDettagliValidiPerScarto(lCollDettagli), lImportoDaSuddividere - lTotaleAssegnato, CType(FunzioniFrameWorkMS.GetParametroProgramma("Arrotondamenti", "Criterio").ValoreStringa, FunzioniEStampeBralaTix.eCriterioAddebitoScarto))

    End Sub


    ''' <summary>
    ''' Gives every valid line the same share. With no valid lines nothing changes. Example: Importo
    ''' 100 over 3 lines gives each the FormattaNumero value of 33.333…, and REG_AddebitaScarto
    ''' receives 100 minus the resulting sum.
    ''' </summary>
    Public Sub DividiEquamente(ByRef vSender As Object)


        Dim lCollDettagli As CPerCollection
        lCollDettagli = Dettagli.Validi
        Dim lNumDettagli As Integer = lCollDettagli.Count

        If lNumDettagli > 0 Then
            Dim lQuotaParti As Decimal = FormattaNumero(Importo / lNumDettagli)
            Dim lDett As CRegistrazioneContabile_Dettaglio

            For i As Integer = 0 To lCollDettagli.Count - 1
                lDett = lCollDettagli(i)
                lDett.Importo = lQuotaParti
                ' The element's description overwrites each line's description only when it is not
                ' empty.
                If Me.Descrizione <> "" Then lDett.Descrizione = Me.Descrizione
            Next

            REG_AddebitaScarto(GetDettagliValidiPerScarto, Importo - lCollDettagli.SommaDiCampo("Importo", False), CType(FunzioniFrameWorkMS.GetParametroProgramma("Arrotondamenti", "Criterio").ValoreStringa, FunzioniEStampeBralaTix.eCriterioAddebitoScarto))
        End If

    End Sub

    ''' <summary>
    ''' Stored as currency; read through GetControlValueValido.
    ''' </summary>
    Public Property Importo As Decimal
        Get
            Return getCampo("Importo").GetControlValueValido
        End Get
        Set(ByVal value As Decimal)
            getCampo("Importo").AsCurrency = value
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return getCampo("Descrizione").GetControlValueValido
        End Get
        Set(ByVal value As String)
            getCampo("Descrizione").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Entry point of the Distribuisci procedure. It runs only when the field checks pass. A chosen
    ''' rule takes priority over the proportional flag. Controls are refreshed only when the sender
    ''' is a Control.
    ''' </summary>
    Public Sub Distribuisci(ByVal vSender As Object)

        If ElencoCampi.CheckDati() Then

            Dim lFormDaRefreshare As Form = Nothing
            ' IsSubclassOf is false for an exact Control instance, so lFormDaRefreshare stays
            ' Nothing in that case. The non-rule branch resolves the form directly instead.
            If Assigned(vSender) AndAlso vSender.GetType.IsSubclassOf(GetType(Control)) Then
                lFormDaRefreshare = DirectCast(vSender, Control).FindForm
            End If
            If AssignedAndSet(LinkRegolaScelta) Then
                ApplicaRegola(vSender)
                If TypeOf vSender Is Control Then
                    MainController.RefreshControls(Dettagli, vSender, True, True, lFormDaRefreshare, False, True)
                End If
            Else
                If InProporzioneAgliImporti Then
                    ApplicaProporzione(vSender)
                Else
                    DividiEquamente(vSender)
                End If
                If TypeOf vSender Is Control Then
                    MainController.RefreshControls(Dettagli, vSender, True, True, DirectCast(vSender, Control).FindForm, False, True)
                End If

            End If

        End If
    End Sub

    ''' <summary>
    ''' User confirmation from VerificaElemento comes first; the base checks run only if the user
    ''' proceeds.
    ''' </summary>
    Friend Overrides Function CheckDati(vFermaSuErrore As Boolean, vSender As Object) As Boolean

        If VerificaElemento(vSender) Then
            Return MyBase.CheckDati(vFermaSuErrore, vSender)

        Else
            Return False

        End If
    End Function


    ''' <summary>
    ''' The sender must be a CPerCollDetails. Lines are registered under the name "Dettagli" with
    ''' AutoCaricamento off, and GetDettagli loads them through ElencoDettagli.Carica.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)

        MyBase.DoLoadDetails(vSender)

        Dim lDetails As CPerCollDetails
        lDetails = vSender

        Dim lLista As New CPerListaJoins

        Dim lCDettagli As CPerDetail
        lCDettagli = lDetails.AggiungiDettagli(0, 0, GetType(CRegistrazioneContabile_Dettaglio), lLista, "Dettagli")
        lCDettagli.AutoCaricamento = False


    End Sub

    ''' <summary>
    ''' Prefers the registrazione contabile, then the fattura telematica. Any other parent yields an
    ''' empty string.
    ''' </summary>
    Public Function GetDescrizioneOggettoCollegato() As String

        If Not LinkRegistrazioneContabile Is Nothing Then
            Return LinkRegistrazioneContabile.CreaDescrizioneLunga
        ElseIf Not LinkFatturaTelematica Is Nothing Then
            Return LinkFatturaTelematica.CreaDescrizioneLunga
        End If
        Return ""

    End Function

    ''' <summary>
    ''' The sender must be a CPerProcedura; it is enabled only when its parent collection has a
    ''' selected element.
    ''' </summary>
    Public Sub SetElementoEliminabile(ByVal vSender As Object)
        Dim lProc As CPerProcedura = DirectCast(vSender, CPerProcedura)
        lProc.fEnabled = ElementoEliminabile(lProc.Parent)
    End Sub

    Public Function ElementoEliminabile(ByVal vSender As Object) As Boolean
        Return Assigned(DirectCast(vSender, CPerCollection).Selezionato)
    End Function

    ''' <summary>
    ''' Adds one procedure, Distribuisci, wired to Distribuisci for execution and to
    ''' DistribuisciPossibile for its enabled state.
    ''' </summary>
    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
        MyBase.DoLoadProcedure(Sender)
        Dim pLista As CPerProcedureList
        pLista = Sender
        If Assigned(pLista) Then
            Dim lProc As CPerProcedura

            lProc = New CPerProcedura(Me)
            With lProc
                .Nome = "Distribuisci"
                .EventManager.OnEvent = AddressOf Distribuisci
                .EventManager.OnEnabled = AddressOf DistribuisciPossibile
            End With
            pLista.Add(lProc)

        End If


    End Sub

    ''' <summary>
    ''' The parent link wins. Without any parent, the exercise is loaded from the database by the
    ''' Id_Esercizio field.
    ''' </summary>
    Public Function GetEsercizio() As CEsercizio

        If Assigned(Me.LinkRegistrazioneContabile) Then
            Return Me.LinkRegistrazioneContabile.LinkEsercizio
        ElseIf Assigned(Me.LinkFatturaTelematica) Then
            Return Me.LinkFatturaTelematica.LinkEsercizio
        ElseIf Assigned(Me.LinkGruppoRate) Then
            Return Me.LinkGruppoRate.LinkEsercizio
        Else
            Return MainDB.CaricaOggettoDaCampoNumerico(GetType(CEsercizio), "id", getCampo("Id_Esercizio").AsInteger)
        End If
    End Function

    Public Sub SelezionaElementiSuCuiRipartire_incompleta(ByVal vSender As Object)

    End Sub

    ''' <summary>
    ''' Opens a search form over sottocapitoli or quote of the current exercise and turns the choice
    ''' into lines. Without pDettaglioDaSostituire the form is multi-select and one new line is
    ''' added per pick. With it, a single pick relinks that line. Returns True only when something
    ''' was chosen. vSender must be a Control, because its form is resolved with DirectCast.
    ''' </summary>
    Public Function SelezionaElementiSuCuiRipartire(ByVal vSender As Object, Optional ByRef pDettaglioDaSostituire As CRegistrazioneContabile_Dettaglio = Nothing) As Boolean

        Dim lCE As CPerElement

        Dim lC As New CPerCollection(True, Me, MainDB)
        Dim lElementiSelezionati As New List(Of CPerElement)
        Dim lText As String
        Dim lJumpText As String
        Dim lWhere As String
        Dim lDetDest As CRegistrazioneContabile_Dettaglio

        ' Stays 0 when no exercise is found, and that 0 then goes into every filter below.
        Dim lIdEs As Integer = 0
        Dim lEsRegCont As CEsercizio = GetEsercizio()
        If AssignedAndSet(lEsRegCont) Then

            lIdEs = lEsRegCont.Id

        End If

        If ClasseOggetti Is GetType(CSottocapitolo) Then
            lText = "Sottocapitoli su cui ripartire l'importo"
            ' Restricts sottocapitoli to those whose millesimal table belongs to the exercise,
            ' through a subquery on TabelleMillesimali.
            lWhere = "(Select Id from TabelleMillesimali where Id_esercizio = " & lIdEs & ")"
            lC.ListaCondizioni.AggiungiFiltro("", "Id_Tabella_Millesimale", " IN ", lWhere)
            lC.Parametri = "Raggruppamento=Calc_Capitolo"
            lJumpText = "="
        Else
            lText = "Quote su cui ripartire l'importo"
            lC.ListaCondizioni.AggiungiFiltro("", "Id_Esercizio", " = ", lIdEs)
            ' Joins the quote to unità immobiliari, scale, edifici and catalogo so the list can be
            ' ordered by building, stair, unit and role position.
            lC.ListaCondizioni.AggiungiFiltro("Unitaimmobiliari", "Id", " = ", "QuotePersona.Id_UI")
            lC.ListaCondizioni.AggiungiFiltro("Scale", "Id", " = ", "Unitaimmobiliari.Id_scala")
            lC.ListaCondizioni.AggiungiFiltro("Edifici", "Id", " = ", "Scale.Id_Edificio")
            lC.ListaCondizioni.AggiungiFiltro("Catalogo", "Id", " = ", "QuotePersona.Id_tipo_Ruolo")

            lC.ListaOrdinamenti.Clear()
            lC.ListaOrdinamenti.Add("Edifici.posizione")
            lC.ListaOrdinamenti.Add("Scale.posizione")
            lC.ListaOrdinamenti.Add("Unitaimmobiliari.Posizione")
            lC.ListaOrdinamenti.Add("Catalogo.Posizione")

            lJumpText = "|"
        End If

        ' When the registrazione has an anagrafica incasso with a positive id, the list is further
        ' limited to that anagrafica.
        If Assigned(Me.LinkRegistrazioneContabile) AndAlso Assigned(Me.LinkRegistrazioneContabile.LinkAnagraficaIncasso) AndAlso Me.LinkRegistrazioneContabile.LinkAnagraficaIncasso.Id > 0 Then
            lC.ListaCondizioni.AggiungiFiltro("", "Id_Anagrafica", " = ", Me.LinkRegistrazioneContabile.LinkAnagraficaIncasso.Id)
        End If


        lC.CaricaElementi(ClasseOggetti, lText)
        lC.MultiSelezione = (pDettaglioDaSostituire Is Nothing)
        lC.StatoDiRicerca = True
        ' Selection is cleared before the form opens and again afterwards, before the collection
        ' is freed.
        lC.SetTuttiSelezionati(False, Nothing)
        ' Replaces the "Raggruppamento=Calc_Capitolo" value set above for sottocapitoli.
        lC.Parametri = "IdEsercizio" & lJumpText & lIdEs

        If lC.MultiSelezione Then
            If MainController.CreaForm(lC, Me, vSender, CType(System.Windows.Forms.Application.OpenForms.Item(0), System.Windows.Forms.Form), , DirectCast(vSender, Control).FindForm, Me, True, True, False) Then

                ' Read before the collection is cleared and freed below, so the chosen elements
                ' stay in this local list.
                lElementiSelezionati = lC.Selezionati

            End If
        Else
            lCE = MainController.CreaForm(lC, Me, vSender, CType(System.Windows.Forms.Application.OpenForms.Item(0), System.Windows.Forms.Form), , DirectCast(vSender, Control).FindForm, Me, True, True, False)

            If AssignedAndSet(lCE) Then
                lElementiSelezionati.Add(lCE)
            End If

        End If

        lC.StatoDiRicerca = False
        lC.SetTuttiSelezionati(False, Me)
        lC.Free(Me)

        If lElementiSelezionati.Count > 0 Then

            For i As Integer = 0 To lElementiSelezionati.Count - 1
                lCE = lElementiSelezionati(i)

                If pDettaglioDaSostituire Is Nothing Then
                    lDetDest = Dettagli.AggiungiNuovo
                    ' New lines inherit the registrazione link and the element's description.
                    lDetDest.LinkRegistrazioneContabile = Me.LinkRegistrazioneContabile
                    lDetDest.Descrizione = Me.Descrizione
                Else
                    lDetDest = pDettaglioDaSostituire
                End If

                ' ClasseOggetti decides which link of the line receives the chosen element.
                If ClasseOggetti Is GetType(CSottocapitolo) Then
                    lDetDest.LinkSottocapitolo = lCE

                Else
                    lDetDest.LinkQuota = lCE

                End If
            Next

            MainController.RefreshControls(Dettagli, vSender, True, True, DirectCast(vSender, Control).FindForm, False, True)
            Return True

        Else

            Return False

        End If



    End Function

    ''' <summary>
    ''' Leaves Distribuisci always enabled.
    ''' </summary>
    Public Sub DistribuisciPossibile(ByVal vSender As Object)
        DirectCast(vSender, CPerProcedura).fEnabled = True
    End Sub

    ''' <summary>
    ''' Runs ElencoDettagli.Carica on every call, and the Dettagli property calls this method, so
    ''' each access to Dettagli goes through it.
    ''' </summary>
    Public Function GetDettagli() As CPerDetails
        ElencoDettagli.Carica(mDettagli, GetType(CRegistrazioneContabile_Dettaglio), True)
        Return mDettagli
    End Function

    Public ReadOnly Property Dettagli() As CPerDetails
        Get
            Return GetDettagli()
        End Get
    End Property

    ''' <summary>
    ''' Collects the linked quota from each line, valid or not, skipping lines without one.
    ''' </summary>
    Public Function GetQuotePersona() As CPerCollection

        Dim lCollPersone As New CPerCollection(GetType(CQuotaPersona))

        For Each lDettaglio As CRegistrazioneContabile_Dettaglio In Dettagli
            If AssignedAndSet(lDettaglio.LinkQuota) Then
                lCollPersone.AggiungiNuovo(lDettaglio.LinkQuota)
            End If
        Next
        Return lCollPersone

    End Function

    ''' <summary>
    ''' Same as GetQuotePersona, for the sottocapitolo link.
    ''' </summary>
    Public Function GetSottocapitoli() As CPerCollection

        Dim lCollCapitoli As New CPerCollection(GetType(CSottocapitolo))

        For Each lDettaglio As CRegistrazioneContabile_Dettaglio In Dettagli
            If AssignedAndSet(lDettaglio.LinkSottocapitolo) Then
                lCollCapitoli.AggiungiNuovo(lDettaglio.LinkSottocapitolo)
            End If
        Next
        Return lCollCapitoli


    End Function

    ''' <summary>
    ''' Sums line amounts and asks the user to confirm when the rounded total is zero or a line has
    ''' a zero amount. The loop exits at the first zero, so lTotale then covers only the lines
    ''' before it. With no lines both prompts are skipped and True is returned.
    ''' </summary>
    Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean

        Dim lTotale As Double = 0
        Dim lImportoZero As Boolean = False

        For Each lDet As CRegistrazioneContabile_Dettaglio In Dettagli
            If Not lImportoZero Then

                If lDet.Importo = 0 Then
                    lImportoZero = True
                    Exit For
                Else
                    lTotale += lDet.Importo
                End If
            End If
        Next

        If Dettagli.Count > 0 Then
            ' A No answer, or any answer other than Yes, stops the save; the second prompt
            ' defaults to No.
            If FormattaValuta(lTotale) = 0 Then
                If MSMsgBox("Il totale dell'operazione è " & FormattaValuta(lTotale, True) & vbCrLf & "Si desidera procedere ugualmente?", , MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then
                    Return False
                End If
            End If

            If lImportoZero Then
                If MSMsgBox("E' presente almeno una quota con importo uguale a 0, si desidera proseguire ugualmente?", Me, MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2) <> MsgBoxResult.Yes Then
                    Return False
                End If

            End If


        End If

        Return True

    End Function

    ''' <summary>
    ''' Lines linked to neither a quota nor a sottocapitolo, the same case CambiaEsercizio reports
    ''' as unmappable.
    ''' </summary>
    Public Function GetDettagliNonCollegati() As CPerCollection

        Dim lC As CPerCollection = New CPerCollection(GetType(CRegistrazioneContabile_Dettaglio))

        For Each lDet As CRegistrazioneContabile_Dettaglio In Dettagli
            If Not AssignedAndSet(lDet.LinkQuota) Then
                If Not AssignedAndSet(lDet.LinkSottocapitolo) Then
                    lC.AggiungiNuovo(lDet)
                End If
            End If
        Next
        Return lC

    End Function

End Class
