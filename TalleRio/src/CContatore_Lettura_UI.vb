''' <summary>
''' Models one real-estate unit's share of a meter reading, stored with its period dates, its
''' previous and current readings, and links to the unit and to the parent meter reading. From these
''' it derives consumption and a chain of amounts, each recomputed only while ServeRicalcoloImporti
''' is True and otherwise returned from its private cache. ImportoTotale drives the chain:
''' ImportoDaLettura sums ImportoImponibile (bands, fixed share and the two fees, all based on
''' Consumo), ImportoIVA and administrative costs. ImportoRettifica then clears the flag. Setting
''' Precedente or Attuale sets the flag again and marks the parent reading too. The class also
''' supplies the editor's calculated fields and the band detail rows used for printing.
''' </summary>
Public Class CContatore_Lettura_UI
    Inherits CPerElement


    Private mIndiceMillesimiUI As Integer = -1

    ''' <summary>
    ''' Shared cache switch for every computed amount below: while True each getter rebuilds its
    ''' value, and once False each returns its stored field.
    ''' </summary>
    Private mServeRicalcoloImporti As Boolean = False

    Public Sub New()
        MyBase.New()

        Me.DescrizioneTabella = "Elenco letture singola unità"

        Me.NomeTabella = "ContatoriLettureUI"
        Me.NomeSingolo = "Lettura singola unità"
        ' Derived from the table name, so the sequence is "SeqContatoriLettureUI".
        Me.NomeSequence = "Seq" & Me.NomeTabella


        ' The dates default to null and the two readings to 0; Consumo is their difference, so
        ' both readings must use the same unit.
        ElencoCampi.CreaEAggiungiCampo("DataI", PerFieldType.ftDateTime, 0, False, False, "null")
        ElencoCampi.CreaEAggiungiCampo("DataF", PerFieldType.ftDateTime, 0, False, False, "null")
        ElencoCampi.CreaEAggiungiCampo("Precedente", PerFieldType.ftDouble, 0, False, False, 0).ValoreCampoVuoto = ""
        ElencoCampi.CreaEAggiungiCampo("Attuale", PerFieldType.ftDouble, 0, False, False, 0).ValoreCampoVuoto = ""

        ' These link fields back LinkUI and LinkContatore_Lettura, which almost every calculation
        ' navigates through.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_UI", PerFieldType.ftInteger, GetType(CUnitàImmobiliare))
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Lettura", PerFieldType.ftInteger, GetType(CContatore_Lettura))

        ' Going through the property instead of the field also flags the parent reading for
        ' recalculation.
        Me.ServeRicalcoloImporti = True
    End Sub

    Public Property ServeRicalcoloImporti() As Boolean
        Get
            Return mServeRicalcoloImporti
        End Get
        Set(ByVal value As Boolean)
            mServeRicalcoloImporti = value
            ' Only a True value is passed up to the parent reading, so the parent's totals are
            ' rebuilt whenever any of its unit readings changes; clearing the flag here leaves the
            ' parent untouched.
            If value Then
                If Not Me.LinkContatore_Lettura.ServeRicalcoloImporti Then
                    Me.LinkContatore_Lettura.ServeRicalcoloImporti = True
                End If
            End If

        End Set
    End Property

    Private mImportoTotale As Decimal
    Public Property ImportoTotale() As Decimal
        Get

            ' Three modes: with advanced coefficients it is the reading amount plus its share of
            ' the bill correction; otherwise it is the band amount when the meter has bands, or
            ' the plain consumption.
            If Me.ServeRicalcoloImporti Then
                Dim lImporto As Decimal = 0
                If Me.LinkContatore_Lettura.ApplicaCoefficientiAvanzati Then
                    ' ImportoDaLettura must be read before ImportoRettifica, because the latter
                    ' clears the flag and freezes every cached value.
                    lImporto += Me.ImportoDaLettura
                    lImporto += Me.ImportoRettifica
                    mImportoTotale = CDec(FunzioniEStampeBralaTix.FormattaValuta(lImporto))
                Else
                    'Metodo standard
                    If Me.LinkContatore_Lettura.Fasce.Count > 0 Then
                        'Fasce
                        mImportoTotale = Me.ImportoDaFasce
                    Else
                        'metodo legacy
                        mImportoTotale = Me.Consumo
                    End If 'Fasce

                End If 'Coefficienti avanzati

            End If

            Return mImportoTotale
        End Get
        Set(ByVal value As Decimal)
            mImportoTotale = value
        End Set
    End Property

    Private mImportoIIVA As Decimal
    Public Property ImportoIVA() As Decimal
        Get
            If Me.ServeRicalcoloImporti Then
                Dim lImportoIVA As Decimal = 0
                ' A zero rate skips the multiplication, so the cached VAT becomes 0 after
                ' formatting.
                If Me.LinkContatore_Lettura.AliquotaIVA <> 0 Then

                    ' For example, a taxable amount of 200 at a rate of 10 gives 20.
                    lImportoIVA = (Me.ImportoImponibile * Me.LinkContatore_Lettura.AliquotaIVA) / 100

                End If
                mImportoIIVA = CDec(FunzioniEStampeBralaTix.FormattaValuta(lImportoIVA))
            End If

            Return mImportoIIVA
        End Get
        Set(ByVal value As Decimal)
            mImportoIIVA = value
        End Set
    End Property

    ''' <summary>
    ''' Splits the meter's fixed charge evenly across its units, then again across this unit's
    ''' readings on the same meter reading.
    ''' </summary>
    Public Function GetQuotaFissa() As Decimal
        Dim lQuotaFissa As Decimal = 0
        If Me.LinkContatore_Lettura.QuotaFissa <> 0 Then
                ' For example, a fixed charge of 120 over 4 units gives 30 for this unit.
                lQuotaFissa = CDec(FunzioniEStampeBralaTix.FormattaValuta(Me.LinkContatore_Lettura.QuotaFissa / Me.LinkContatore_Lettura.NumeroUI))
                'Cerco se nella lettura abbiamo altre letture che si riferiscono allo stesso immobile, intestazione. In caso affermativo calcolo la quota (del tipo comune) da assegnare a questa lettura
                Dim lLettureStessoUI As CPerCollection = Me.LinkContatore_Lettura.LettureUI.TrovaDalValoreDelCampo("Id_UI", Me.LinkUI.Id)
                ' When the same unit has several readings on this meter reading, each gets an
                ' equal slice. With 2 readings, 30 becomes 15. This second division is not rounded
                ' through FormattaValuta.
                If COLL_IsNotEmpty(lLettureStessoUI) AndAlso lLettureStessoUI.Count > 1 Then
                    lQuotaFissa = lQuotaFissa / lLettureStessoUI.Count
                End If
            End If

        Return lQuotaFissa
    End Function

    Public Function GetSpeseAmministrative() As Decimal
        ' Unlike the fixed charge, administrative costs are not divided by the number of units;
        ' the whole amount goes to the unit.
        Dim lSpeseAmministrative As Decimal = Me.LinkContatore_Lettura.SpeseAmministrative

        If lSpeseAmministrative <> 0 Then
            'Cerco se nella lettura abbiamo altre letture che si riferiscono allo stesso immobile, intestazione. In caso affermativo calcolo la quota (del tipo comune) da assegnare a questa lettura
            Dim lLettureStessoUI As CPerCollection = Me.LinkContatore_Lettura.LettureUI.TrovaDalValoreDelCampo("Id_UI", Me.LinkUI.Id)
            ' With 2 readings for the same unit, administrative costs of 10 become 5 per reading.
            If COLL_IsNotEmpty(lLettureStessoUI) AndAlso lLettureStessoUI.Count > 1 Then
                lSpeseAmministrative = lSpeseAmministrative / lLettureStessoUI.Count
            End If
        End If

        Return lSpeseAmministrative
    End Function

    Private mImportoImponibile As Decimal
    Public Property ImportoImponibile() As Decimal
        Get

            ' Sum of the band amount (only when the meter has bands), the fixed-charge share and
            ' the two fees; without bands the raw consumption is not added here.
            If ServeRicalcoloImporti Then
                Dim lImportoImponibile As Decimal = 0
                'importo Imponibile = Consumo + Quota fissa + Canone 1+ Canone2

                If Me.LinkContatore_Lettura.Fasce.Count > 0 Then
                    lImportoImponibile += Me.ImportoDaFasce
                End If

                lImportoImponibile += Me.GetQuotaFissa()
                lImportoImponibile += Me.ImportoCanone1
                lImportoImponibile += Me.ImportoCanone2

                ' Each addend is already rounded, and rounding the sum again keeps the cache at
                ' currency precision.
                mImportoImponibile = CDec(FunzioniEStampeBralaTix.FormattaValuta(lImportoImponibile))

            End If
            Return mImportoImponibile
        End Get
        Set(ByVal value As Decimal)
            mImportoImponibile = value
        End Set
    End Property

    Private mImportoDaLettura As Decimal
    Public Property ImportoDaLettura() As Decimal
        Get
            ' Gross amount for this reading: taxable amount, VAT on it and the share of
            ' administrative costs.
            If Me.ServeRicalcoloImporti Then
                Dim lImportoDaLettura As Decimal = 0
                lImportoDaLettura += Me.ImportoImponibile
                lImportoDaLettura += Me.ImportoIVA
                ' GetSpeseAmministrative is not a cached property, so it is re-read on every
                ' recalculation.
                lImportoDaLettura += Me.GetSpeseAmministrative()


                mImportoDaLettura = CDec(FunzioniEStampeBralaTix.FormattaValuta(lImportoDaLettura))

            End If

            Return mImportoDaLettura
        End Get
        Set(ByVal value As Decimal)
            mImportoDaLettura = value
        End Set
    End Property

    Private mImportoRettifica As Decimal
    Public Property ImportoRettifica() As Decimal
        Get
            If Me.ServeRicalcoloImporti Then
                ' Only this getter resets the flag, and it does so right after reading Consumo. After
                ' this, Consumo and ImportoDaLettura return their cached values. ImportoDaLettura
                ' must therefore already have been computed while the flag was True, which is why
                ' ImportoTotale reads it before ImportoRettifica.
                Dim lConsumoUI As Decimal = Me.Consumo
                Me.ServeRicalcoloImporti = False
                Dim lImportoRettifica As Decimal = 0
                'Devo distribuire l'eventuale importo di rettifica su tutte le unità con letture (per il contatore) anchel senza letture perche esenti.
                'Quindi la rettifica da distribuire è data dalla differenza tra l'importo effettivo della bolletta e l'importo ottenuto sommando tutte le letture del contatore.
                If Me.LinkContatore_Lettura.ImportoBolletta <> 0 Then
                    ' The gap between the actual bill and the total of all unit readings is shared
                    ' out; a bill of 0 or no gap leaves the correction at 0.
                    Dim lDifferenzaDaDistribuire As Decimal = Me.LinkContatore_Lettura.ImportoBolletta - Me.LinkContatore_Lettura.TotaleImportoDaLetture
                    If lDifferenzaDaDistribuire <> 0 Then
                        ' The correction criterion on the parent reading picks the share key:
                        ' consumption ("CONS") or charged amount ("ADDEB").
                        Select Case Me.LinkContatore_Lettura.LinkCriterioRettifica.Valore
                            Case "CONS"
                                'Se il criterio di rettifica è sui consumi allora la rettifica diventa: consumo in m3 della UI taglio totale consumi per differenza
                                'Questo perche per rettificare tenendo conto anche dei coefficienti non si può lavorare sui consumi ma bisogna considerare un importo.
                                If Me.LinkContatore_Lettura.TotaleConsumoDaLetture <> 0 Then
                                    ' For example, a gap of 100 with this unit using 30 out of a
                                    ' total of 150 gives a correction of 20.
                                    lImportoRettifica = (lConsumoUI / Me.LinkContatore_Lettura.TotaleConsumoDaLetture) * lDifferenzaDaDistribuire
                                End If
                                'Se il criterio di rettifica è ad addebiti allora la rettifica diventa la quota dell'importo dell'unità sul totale degli importi delle letture, per differenza.
                                'Questo non è immediato perchè un qualunque coefficiente può influire sul risultato finale, e quindi non è possibile ragionare in termini "di consumo" ma solo in termini di importo.
                            Case "ADDEB"
                                If Me.LinkContatore_Lettura.TotaleImportoDaLetture <> 0 Then
                                    ' ImportoDaLettura is read after the flag was cleared, so it
                                    ' returns the value computed earlier by ImportoTotale. For
                                    ' example, 180 out of a total of 900 with a gap of 100 gives
                                    ' 20.
                                    lImportoRettifica = (Me.ImportoDaLettura / Me.LinkContatore_Lettura.TotaleImportoDaLetture) * lDifferenzaDaDistribuire
                                End If
                            Case Else
                                ' When the criterion is not recognised, execution pauses only
                                ' under a debugger; otherwise the correction stays 0.
                                If MainController().IsDebugging() Then
                                    Stop
                                End If
                                lImportoRettifica = 0

                        End Select
                    End If
                End If

                ' The correction is stored rounded and is then returned from the cache until the
                ' flag is set again.
                mImportoRettifica = CDec(FunzioniEStampeBralaTix.FormattaValuta(lImportoRettifica))

            End If
            Return mImportoRettifica
        End Get
        Set(ByVal value As Decimal)
            mImportoRettifica = value
        End Set
    End Property

    Private mConsumo As Decimal
    Public Property Consumo() As Decimal
        Get
            If Me.ServeRicalcoloImporti Then
                ' Raw difference of the two readings, kept unrounded because the bands and fees
                ' multiply it further.
                Dim lConsumo As Decimal = CDec(Me.Attuale - Me.Precedente)
                'Attenzione, qui non formatto il numero, lo elaboro così
                If lConsumo <> 0 AndAlso lConsumo < Me.LinkContatore_Lettura.ConsumoMinimo AndAlso lConsumo >= 0 Then
                    'Consumo minimo per contatore
                    lConsumo = Me.LinkContatore_Lettura.ConsumoMinimo
                End If

                'Qui è il motore di calcolo del coefficiente millesimale
                'C'è un valore nella lettura (contatore) che indica se usare una tabella millesimale definita successivamente rispetto a quella originariamente associata
                Dim lConTabellaMillesimaleSuccessiva As Boolean = AssignedAndSet(Me.LinkContatore_Lettura.LinkTabellaMillesimaleSomma)
                ' Two optional replacement millesimal tables on the parent reading. If both are
                ' set, the addition table wins.
                Dim lConTabellaMillesimaleSuccessivaMoltiplicazione As Boolean = AssignedAndSet(Me.LinkContatore_Lettura.LinkTabellaMillesimaleMoltiplicazione)
                Dim lTabellaMillesimaleSuccessivaInUso As CTabellaMillesimale = Nothing
                If lConTabellaMillesimaleSuccessiva Then
                    'somma
                    lTabellaMillesimaleSuccessivaInUso = Me.LinkContatore_Lettura.LinkTabellaMillesimaleSomma
                ElseIf lConTabellaMillesimaleSuccessivaMoltiplicazione Then
                    lTabellaMillesimaleSuccessivaInUso = Me.LinkContatore_Lettura.LinkTabellaMillesimaleMoltiplicazione
                End If

                ' With no replacement table the consumption stays as computed above.
                If lConTabellaMillesimaleSuccessiva Or lConTabellaMillesimaleSuccessivaMoltiplicazione Then

                    ' Zero consumption skips the table lookup and stays 0.
                    If lConsumo <> 0 Then
                        'Devo eseguire la somma con il coeff. della tabella succ.
                        'Qui è il motore di calcolo del coefficiente millesimale !!!
                        Dim lCoefficienteTrovato As Boolean = False
                        Dim mlmUI As CMillesimiUI = Nothing
                        ' Looks for this unit's entry whose validity period fully covers the
                        ' reading period from DataI to DataF.
                        For Each mlmUI In lTabellaMillesimaleSuccessivaInUso.Millesimi
                            If mlmUI.LinkUI.Id = Me.LinkUI.Id Then
                                If Me.DataI >= mlmUI.DataInizio And Me.DataF <= mlmUI.DataFine Then
                                    lCoefficienteTrovato = True
                                    Exit For
                                End If
                            End If
                        Next

                        ' If the loop ends without a match, mlmUI still holds the last entry, so
                        ' only lCoefficienteTrovato shows that a match was found.
                        If Assigned(mlmUI) AndAlso lCoefficienteTrovato Then
                            ' Multiplication applies only when the multiplication table alone is
                            ' set. For example, consumption 10 with 2.5 millesimi gives 25, and in
                            ' addition mode it gives 12.5.
                            If lConTabellaMillesimaleSuccessivaMoltiplicazione AndAlso Not lConTabellaMillesimaleSuccessiva Then
                                lConsumo = lConsumo * mlmUI.Millesimi
                            Else
                                lConsumo += mlmUI.Millesimi
                            End If
                        Else
                            'Non ho trovato il millesimo
                            lConsumo = 0
                        End If
                    End If

                End If
                mConsumo = lConsumo
            End If
            Return mConsumo
        End Get
        Set(ByVal value As Decimal)
            mConsumo = value
        End Set
    End Property

    Public Function GetImportoRettificaConsumi(ByVal pTotaleDaLettura As Decimal) As Decimal
        Dim lImportoRettifica As Decimal
        'Non più usato (sostiuito da ImportoRettifica)
        Return lImportoRettifica
    End Function

    Private mImportoCanone2 As Decimal
    Public Property ImportoCanone2() As Decimal
        Get
            If ServeRicalcoloImporti Then
                Dim lImportoCanone2 As Decimal = 0
                If Me.LinkContatore_Lettura.TariffaCanone2 <> 0 Then
                    ' Fee equals consumption times the applied percentage times the tariff. For
                    ' example, 100 × 50/100 × 0.2 gives 10. A zero tariff leaves the fee at 0.
                    lImportoCanone2 += FunzioniEStampeBralaTix.FormattaValuta(CDec(Me.Consumo * Me.LinkContatore_Lettura.PercentualeApplicazioneCanone2 / 100 * Me.LinkContatore_Lettura.TariffaCanone2))
                End If
                mImportoCanone2 = CDec(FunzioniEStampeBralaTix.FormattaValuta(lImportoCanone2))
            End If
            Return mImportoCanone2
        End Get
        Set(ByVal value As Decimal)
            mImportoCanone2 = value
        End Set
    End Property

    Private mImportoCanone1 As Decimal
    Public Property ImportoCanone1() As Decimal
        Get
            If ServeRicalcoloImporti Then
                Dim lImportoCanone1 As Decimal = 0
                If Me.LinkContatore_Lettura.TariffaCanone1 <> 0 Then
                    ' Same formula as the second fee, using the first fee's percentage and tariff.
                    lImportoCanone1 += FunzioniEStampeBralaTix.FormattaValuta(CDec(Me.Consumo * Me.LinkContatore_Lettura.PercentualeApplicazioneCanone1 / 100 * Me.LinkContatore_Lettura.TariffaCanone1))
                End If

                mImportoCanone1 = CDec(FunzioniEStampeBralaTix.FormattaValuta(lImportoCanone1))
            End If
            Return mImportoCanone1
        End Get
        Set(ByVal value As Decimal)
            mImportoCanone1 = value
        End Set
    End Property

    ''' <summary>
    ''' Requires the calculated fields from DoCreaCampiNonPersistenti, since they are looked up by
    ''' name here.
    ''' </summary>
    Public Overrides Sub DoAssegnaEventiACampi(ByVal vSender As Object)
        MyBase.DoAssegnaEventiACampi(vSender)

        ' Editing either reading in the editor refreshes the calculated consumption control at
        ' once.
        Me.ElencoCampi.getCampo("Precedente").EventManager.OnControlChange = New CFieldEventManager.ControlChangeEvent(AddressOf DoCalcolaConsumoDaControl)
        Me.ElencoCampi.getCampo("Attuale").EventManager.OnControlChange = New CFieldEventManager.ControlChangeEvent(AddressOf DoCalcolaConsumoDaControl)

        ' Each calculated field gets its value from one method of this class, returned through the
        ' ByRef sender.
        Me.ElencoCampiNonPersistenti.getCampo("Calc_Consumo").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaConsumoDaControl)
        Me.ElencoCampiNonPersistenti.getCampo("Calc_RiferimentoUI").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaRiferimentoUI)
        Me.ElencoCampiNonPersistenti.getCampo("Calc_PerOrdinamento").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaPerOrdinamento)
    End Sub

    Public Overrides Sub DoCreaCampiNonPersistenti(ByVal vSender As Object)
        MyBase.DoCreaCampiNonPersistenti(vSender)
        'Creo gli eventi collegati ai vari campi
        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_RiferimentoUI")
        ' Only the consumption field is typed as double; the other two hold strings built by their
        ' calculation methods.
        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Consumo").FieldType = PerFieldType.ftDouble
        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_PerOrdinamento")
    End Sub

    ''' <summary>
    ''' Builds a sort key of the unit's position string, then "_", then the start date as
    ''' year-month-day. Sorting the strings groups readings by unit and orders each unit's readings
    ''' by date.
    ''' </summary>
    Public Sub CalcolaPerOrdinamento(ByRef vSender As Object)
        Dim lVal As String = ""
        If AssignedAndSet(Me.LinkUI) Then
            'Composto con edificio scala e posizione della UI
            lVal = Me.LinkUI.StringaPosizione(True, True, True, True, True)
        End If

        'Sommo la stringa della data di inizio (anno - mese - giorno)
        lVal = lVal & "_" & FunzioniGlobali.FormattaData(Me.DataI, FunzioniGlobali.eTipoFormatoData.eTFD_AnnoMeseGiorno)

        vSender = lVal
    End Sub

    ''' <summary>
    ''' The building, staircase and unit code is filled in through the ByRef argument, and the unit
    ''' name is appended after " - ".
    ''' </summary>
    Public Sub CalcolaRiferimentoUI(ByRef vSender As Object)
        Dim lVal As String
        LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(lVal)
        lVal = lVal & " - " & LinkUI.Nome
        vSender = lVal
    End Sub

    ''' <summary>
    ''' Only asks the controller to refresh the calculated consumption field; the value comes from
    ''' CalcolaConsumoDaControl.
    ''' </summary>
    Public Sub DoCalcolaConsumoDaControl(ByRef vSender As Object)
        MainController().RefreshControls(Me.getCampo("Calc_Consumo"), vSender)
    End Sub

    Public Overrides Function Cancella(vSender As Object, vCallerControl As Object, Optional vAskConfirm As Boolean = True) As Boolean
        ' The base deletion is always called with confirmation off, so after this dialog (or when
        ' the caller skips confirmation) the user is not asked twice.
        If Not vAskConfirm OrElse MSMsgBox("Elimino " & Me.CreaDescrizioneLunga() & "?", , vbYesNo + vbQuestion) = MsgBoxResult.Yes Then
            Return MyBase.Cancella(vSender, vCallerControl, False)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads the values currently in the editor controls, not the saved fields, so the preview
    ''' follows typing before saving. It shows the raw difference, without the minimum or millesimal
    ''' adjustment that Consumo applies.
    ''' </summary>
    Public Sub CalcolaConsumoDaControl(ByRef vSender As Object)
        Dim lConsumo As Double

        Dim lVal As Object = Me.getCampo("Attuale").GetControlValue(False)
        Dim lVal2 As Object = Me.getCampo("Precedente").GetControlValue(False)

        'Imposto intanto al valore precedente
        If IsNumeric(lVal) Then
            ' A non-numeric current reading counts as 0, and a non-numeric previous reading is
            ' ignored. For example, "150" and an empty previous reading show 150.
            lConsumo = lVal
        Else
            lConsumo = 0
        End If
        If IsNumeric(lVal2) Then
            lConsumo -= lVal2
        End If

        vSender = lConsumo
    End Sub

    Public Function GetCodiceRiga_CI() As String
        ' Row key for cross-tab printing: the unit position plus the record Id, so two readings of
        ' the same unit still get distinct rows.
        Return Me.LinkUI.StringaPosizione(True, True, True, True, True) & "-" & CStr(Me.Id)
    End Function

    Public Function GetTestoRiga_CI() As String
        Dim lTestoRiga As String

        lTestoRiga = Me.LinkUI.Interno & " - " & Me.LinkUI.Nome
        ' The period is appended only when the reading does not span exactly the fiscal year of
        ' the meter's millesimal table, which marks partial-period readings.
        If Me.DataI <> Me.LinkContatore_Lettura.LinkTabellaMillesimale.LinkEsercizio.DataInizio OrElse _
            Me.DataF <> Me.LinkContatore_Lettura.LinkTabellaMillesimale.LinkEsercizio.DataFine Then
            lTestoRiga &= " (" & Data_TestoPeriodo(Me.DataI, Me.DataF, "dal ", " al ", "", eTipoFormatoData.eFTD_ItalianoCorto) & ")"
        End If

        Return lTestoRiga
    End Function

    Private mImportoDaFasce As Decimal
    ''' <summary>
    ''' Optional arguments only shape the printed detail; the returned amount depends on Consumo and
    ''' the valid bands alone.
    ''' </summary>
    Public Property ImportoDaFasce(Optional ByVal pDettagliPerStampa As List(Of CStampaCampoIncrociato) = Nothing, Optional ByVal pIncludiConsumoFasce As Boolean = True, Optional ByVal pIncludiCoefficiente As Boolean = True) As Decimal
        'L'importo principale del campo di riepilogo
        Get
            ' Passing a detail list forces recalculation even when the cache is current, so the
            ' printed rows are always produced.
            If Me.ServeRicalcoloImporti OrElse pDettagliPerStampa IsNot Nothing Then
                'Ricalcolo anche quando vengono richiesti i dettagli per la stampa


                Dim lCampiIncr As New CCampiIncrociati
                Dim lImportoFascia As Decimal
                Dim lConsumoTotaleGlobaleConsiderato As Decimal
                Dim lFascia As CContatore_Lettura_Fascia
                Dim lTotaleDaStampareFascia As Double = 0
                Dim lIdMerceologicoDiRiferimento As String = ""
                Dim lDescMerceologicoDiRiferimento As String = ""
                Dim lEdificio As String = Me.LinkUI.LinkScala.LinkEdificio.Nome
                Dim lScala As String = Me.LinkUI.LinkScala.Nome
                ' Grouping keys pad the position to six digits so they sort as strings. Building
                ' position 3 with Id 17 gives "000003_17", and the staircase key extends it.
                Dim lIdentEdificio As String = Format(Me.LinkUI.LinkScala.LinkEdificio.getCampo("Posizione").AsInteger, "000000") & "_" & Me.LinkUI.LinkScala.LinkEdificio.Id
                Dim lRagruppaRicerca As String = lIdentEdificio
                Dim lIdentScala As String = lIdentEdificio & "_" & Format(Me.LinkUI.LinkScala.getCampo("Posizione").AsInteger, "000000") & "_" & Me.LinkUI.LinkScala.Id
                Dim lRagruppaStampa As String = lIdentScala

                'TOTALE IMPORTO
                Dim lTotConsumoComplessivo As Decimal
                Dim lUltimaFasciaValiata As CContatore_Lettura_Fascia

                If Not IsNothing(pDettagliPerStampa) Then
                    lDescMerceologicoDiRiferimento = Me.GetTestoRiga_CI()
                    lIdMerceologicoDiRiferimento = Me.GetCodiceRiga_CI()
                    ' Position "03" puts the total consumption row before the band rows, which use
                    ' "05" plus the band position.
                    Dim lIdPosizioneRiga As String = "03"
                    'Riga di consumo totale
                    Dim lCampoI As CStampaCampoIncrociato = lCampiIncr.CreaDettaglio(eTipoDettaglioCampoIncrociato.eTDCI_UI, eTipoDettaglioCampoIncrociato.eTDCI_Lettura_Consumo, CDbl(Me.Consumo), "", lIdMerceologicoDiRiferimento, lDescMerceologicoDiRiferimento, lIdPosizioneRiga, "Consumo" & vbCrLf & "Totale", False, True, "3", "Totale", Me.LinkUI, Nothing, Nothing, Me.LinkUI.LinkScala.LinkEdificio, Me.LinkUI.LinkScala, 2, lRagruppaRicerca, lEdificio, lRagruppaStampa, lScala, eTipoColoreCI.Nessuno, 0)
                    pDettagliPerStampa.Add(lCampoI)
                End If
                'Totale importo fasce
                lTotConsumoComplessivo = New Decimal
                lConsumoTotaleGlobaleConsiderato = New Decimal
                lUltimaFasciaValiata = Nothing
                If Me.LinkContatore_Lettura.Fasce.Validi(True).Count > 0 Then
                    For Each lFascia In Me.LinkContatore_Lettura.Fasce.Validi(True)

                        lImportoFascia = New Decimal
                        lTotaleDaStampareFascia = 0

                        ' Bands that the consumption does not reach add nothing, but the loop
                        ' still records them as the last band seen.
                        If Me.Consumo >= lFascia.Minimo Then
                            'Consumo della fascia
                            If Me.Consumo >= lFascia.Massimo Then
                                ' Quantity billed in this band: the whole band width when
                                ' consumption passes its maximum, otherwise the part above its
                                ' minimum.
                                lImportoFascia = CDec(lFascia.Massimo - lFascia.Minimo)
                            Else
                                lImportoFascia = CDec(Me.Consumo - lFascia.Minimo)
                            End If

                            If AssignedAndSet(lUltimaFasciaValiata) Then
                                ' Adds the gap between the previous band's maximum and this band's
                                ' minimum. With bands 0–10 and 11–20 and consumption 15, the
                                ' second band bills 4 + 1 = 5, and 10 + 5 = 15.
                                lImportoFascia = CDec(lImportoFascia + (lFascia.Minimo - lUltimaFasciaValiata.Massimo))
                            End If

                            ' Band amount equals billed quantity times the band's unit price.
                            lTotaleDaStampareFascia = lImportoFascia * lFascia.Importo

                            ' Detail rows are produced only for bands with a non-zero price and
                            ' only when a list was supplied.
                            If lFascia.Importo <> 0 AndAlso Not IsNothing(pDettagliPerStampa) Then

                                ' The band position keeps band rows in band order inside the "05"
                                ' block, and the suffixes "0", "1" and "2" order consumption,
                                ' coefficient and total within each band.
                                Dim lIdPosizioneRiga As String = "05" & Format(lFascia.getCampo("Posizione").AsInteger, "000000")

                                'pIncludiConsumoFasce e pIncludiCoefficiente solo per effetto estetico sulla stampa (converrebbe sempre metterli)
                                If pIncludiConsumoFasce Then
                                    'Riga consumo
                                    Dim lCampoI As CStampaCampoIncrociato = lCampiIncr.CreaDettaglio(eTipoDettaglioCampoIncrociato.eTDCI_UI, eTipoDettaglioCampoIncrociato.eTDCI_Fascia_Consumo, CDbl(lImportoFascia), "", lIdMerceologicoDiRiferimento, lDescMerceologicoDiRiferimento, lIdPosizioneRiga, lFascia.Nome, False, True, "0", "Consumo", Me.LinkUI, Nothing, Nothing, Me.LinkUI.LinkScala.LinkEdificio, Me.LinkUI.LinkScala, 2, lRagruppaRicerca, lEdificio, lRagruppaStampa, lScala, eTipoColoreCI.Nessuno, 0)
                                    pDettagliPerStampa.Add(lCampoI)
                                End If
                                If pIncludiCoefficiente Then
                                    'Riga coefficiente
                                    Dim lCampoI As CStampaCampoIncrociato = lCampiIncr.CreaDettaglio(eTipoDettaglioCampoIncrociato.eTDCI_UI, eTipoDettaglioCampoIncrociato.eTDCI_Fascia_Importo, lFascia.Importo, "", lIdMerceologicoDiRiferimento, lDescMerceologicoDiRiferimento, lIdPosizioneRiga, lFascia.Nome, False, False, "1", "Coeff.", Me.LinkUI, Nothing, Nothing, Me.LinkUI.LinkScala.LinkEdificio, Me.LinkUI.LinkScala, 2, lRagruppaRicerca, lEdificio, lRagruppaStampa, lScala, eTipoColoreCI.Nessuno, 0)
                                    pDettagliPerStampa.Add(lCampoI)
                                End If
                                'Riga totale
                                Dim lCampoI2 As CStampaCampoIncrociato = lCampiIncr.CreaDettaglio(eTipoDettaglioCampoIncrociato.eTDCI_UI, eTipoDettaglioCampoIncrociato.eTDCI_Fascia_Totale, lTotaleDaStampareFascia, "", lIdMerceologicoDiRiferimento, lDescMerceologicoDiRiferimento, lIdPosizioneRiga, lFascia.Nome, True, True, "2", "Totale", Me.LinkUI, Nothing, Nothing, Me.LinkUI.LinkScala.LinkEdificio, Me.LinkUI.LinkScala, 2, lRagruppaRicerca, lEdificio, lRagruppaStampa, lScala, eTipoColoreCI.Nessuno, 0)
                                pDettagliPerStampa.Add(lCampoI2)
                            End If

                            'Set
                            lConsumoTotaleGlobaleConsiderato += lImportoFascia
                            lTotConsumoComplessivo += lTotaleDaStampareFascia
                        End If

                        'Setto l'ultima fascia
                        lUltimaFasciaValiata = lFascia
                    Next

                    'Se non verificata potrebbe dare delle incogruenze nella sommatoria
                    If FormattaNumero(lConsumoTotaleGlobaleConsiderato) <> FormattaNumero(Me.Consumo) Then
                        If MainController().IsDebugging() Then
                            Stop
                        End If
                    End If
                End If


                ' The stored amount is unrounded, and rounding is applied only on return.
                mImportoDaFasce = lTotConsumoComplessivo
            End If

            Return FormattaValuta(mImportoDaFasce)
        End Get
        Set(ByVal value As Decimal)
            mImportoDaFasce = value
        End Set
    End Property

    Public Property DataI() As Date
        Get
            Return Me.getCampo("DataI").AsDateTime
        End Get
        Set(ByVal value As Date)
            Me.getCampo("DataI").AsDateTime = value
        End Set
    End Property

    Public Property DataF() As Date
        Get
            Return Me.getCampo("DataF").AsDateTime
        End Get
        Set(ByVal value As Date)
            Me.getCampo("DataF").AsDateTime = value
        End Set
    End Property

    Public Property Precedente() As Double
        Get
            Return Me.getCampo("Precedente").AsDouble
        End Get
        Set(ByVal value As Double)
            ' Changing a reading invalidates every cached amount here and in the parent reading.
            Me.getCampo("Precedente").AsDouble = value
            'Qui decido se ricalcolare tutto
            Me.ServeRicalcoloImporti = True
        End Set
    End Property

    Public Property Attuale() As Double
        Get
            Return Me.getCampo("Attuale").AsDouble
        End Get
        Set(ByVal value As Double)
            Me.getCampo("Attuale").AsDouble = value
            'Qui decido se ricalcolare tutto
            Me.ServeRicalcoloImporti = True
        End Set
    End Property

    Public Property IndiceMillesimiUI() As Integer
        Get
            Return mIndiceMillesimiUI
        End Get
        Set(ByVal value As Integer)
            mIndiceMillesimiUI = value
        End Set
    End Property

    Public Property LinkContatore_Lettura() As CContatore_Lettura
        Get
            ' Resolves the parent meter reading through its link field. Nearly all calculations
            ' read tariffs, bands and totals from it.
            Return CType(CType(getCampo("Id_Lettura"), CPerLinkField).LinkedElement, CContatore_Lettura)
        End Get
        Set(ByVal value As CContatore_Lettura)
            CType(getCampo("Id_Lettura"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkUI() As CUnitàImmobiliare
        Get
            ' Resolves the linked unit. Description, sorting and printing methods use its
            ' position, name and staircase.
            Return CType(CType(getCampo("Id_UI"), CPerLinkField).LinkedElement, CUnitàImmobiliare)
        End Get
        Set(ByVal value As CUnitàImmobiliare)
            CType(getCampo("Id_UI"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional ByVal vFromEditor As Boolean = False) As String
        ' Reading Consumo here recalculates it when the flag is set.
        Return "consumo " & CStr(Me.Consumo)
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional ByVal vFromEditor As Boolean = False) As String
        Dim lVal As String
        ' The code is filled in through the ByRef argument, then ": " and the short description
        ' are appended.
        Me.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(lVal)
        lVal = lVal & ": " & Me.CreaDescrizioneBreve()
        Return lVal
    End Function

End Class
