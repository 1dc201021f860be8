' Lists the MAV flow records held in a collection handed over by MainController, filtered by a
' date range on creation or update date and by an optional condominium, and also imports new flow
' files and checks flows of the "RIT" type against accounting registrations. Every filter control
' ends up calling CaricaLvw, which rebuilds an id subquery and the sort order on mColl, reloads it
' and refreshes lvwElenco. mAbilitaCaricaLista keeps loads off until Load has set its defaults.
' mCondominio is shared by the code text box, the picker button and the query filter.
Option Explicit On

Imports MSControls

Public Class frmMAV_Teste
#Region "Properties"
    ''' <summary>
    ''' Supplied at Load by MainController.TrovaCaller. CaricaLvw replaces its conditions and
    ''' ordering and reloads it, and the verification button searches it in memory.
    ''' </summary>
    Private mColl As CPerCollection
    ''' <summary>
    ''' Set by the picker, or by looking up the text typed in txtCodCond, so it may not match any
    ''' record.
    ''' </summary>
    Private mCondominio As CCondominio
#End Region
#Region "Private routines"
    ''' <summary>
    ''' False while Load sets defaults, so the change events those defaults raise do not each reload
    ''' the list. It is set true just before the one explicit load.
    ''' </summary>
    Private mAbilitaCaricaLista As Boolean
    ''' <summary>
    ''' Does nothing while the form is hidden or loading is disabled. Otherwise it sets the grouping
    ''' field, filters mColl to the ids returned by a SQL subquery, sets the ordering, reloads, and
    ''' refreshes the list view.
    ''' </summary>
    Private Sub CaricaLvw()
        Dim lCmd As String

        If Me.Visible And mAbilitaCaricaLista Then
            ' The third option (optTipo) groups by type instead of by a period.
            If optDataCreazione.Checked Then
                lvwElenco.ListaModelliGruppi(0).NomeCampo = "Calc_Periodo"
            ElseIf optDataModifica.Checked Then
                lvwElenco.ListaModelliGruppi(0).NomeCampo = "Calc_PeriodoDataAgg"
            Else
                lvwElenco.ListaModelliGruppi(0).NomeCampo = "Calc_Tipo"
            End If
            lCmd = "Select id from mavim"
            lCmd = lCmd & " ContiCondominio leftjoin mavim"
            ' The joins reach condomini so that the condominium filter can be applied. The result
            ' is used as an IN filter on Id, not loaded directly.
            lCmd = "Select mavim.id"
            lCmd = lCmd & " From (mavim left join ContiCondominio on ContiCondominio.id = mavim.id_cc_condominio) left join condomini on ContiCondominio.Id_Condominio = condomini.id"
            lCmd = lCmd & " Where "
            lCmd = lCmd & " (mavim.id >0)"
            ' With optTipo checked the update date is used. Each bound is added only when its
            ' picker holds a date, so an empty picker leaves that side open: with only Dal set,
            ' just the ">=" clause is added.
            If optDataCreazione.Checked Then
                If IsDate(dtpDal.Value) Then lCmd = lCmd & " And (mavim.Data_Creazione >= " & MainDB.SqlDate(dtpDal.Value) & ")"
                If IsDate(dtpAl.Value) Then lCmd = lCmd & " And (mavim.Data_Creazione <= " & MainDB.SqlDate(dtpAl.Value) & ")"
            Else
                If IsDate(dtpDal.Value) Then lCmd = lCmd & " And (mavim.Data_Agg >= " & MainDB.SqlDate(dtpDal.Value) & ")"
                If IsDate(dtpAl.Value) Then lCmd = lCmd & " And (mavim.Data_Agg <= " & MainDB.SqlDate(dtpAl.Value) & ")"
            End If
            ' If a code was typed but no condominium was found, "id = 0" makes the list empty
            ' instead of showing every condominium. Empty text adds no filter.
            If AssignedAndSet(mCondominio) Then
                lCmd = lCmd & " And (Condomini.id = " & mCondominio.Id & ")"
            ElseIf txtCodCond.Text <> "" Then
                lCmd = lCmd & " And (Condomini.id = 0)"
            End If

            ' The order the collection actually applies is set separately through ListaOrdinamenti
            ' below.
            If optDataCreazione.Checked Then
                lCmd = lCmd & " Order By mavim.Data_Creazione DESC,"
            Else
                lCmd = lCmd & " Order By mavim.Data_Agg DESC,"
            End If
            lCmd = lCmd & " mavim.Descrizione"
            ' Cleared first so that the filters from earlier reloads do not pile up.
            mColl.ListaCondizioni.Clear()
            mColl.ListaCondizioni.AggiungiFiltro("", "Id", " IN ", "(" & lCmd & ")", "", True, " AND ", "", "", Nothing, Nothing)
            mColl.ListaOrdinamenti.Clear()
            ' The chosen date comes first, the other date breaks ties, and Descrizione comes last.
            If optDataCreazione.Checked Then
                mColl.ListaOrdinamenti.Add("Data_Creazione DESC")
                mColl.ListaOrdinamenti.Add("Data_Agg DESC")
            Else
                mColl.ListaOrdinamenti.Add("Data_Agg DESC")
                mColl.ListaOrdinamenti.Add("Data_Creazione DESC")
            End If
            mColl.ListaOrdinamenti.Add("Descrizione")
            mColl.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
            MainController.RefreshControl(lvwElenco, False)
        End If
    End Sub
#End Region
#Region "Form events"
    ''' <summary>
    ''' F5 reloads. Ctrl+M toggles the verification button: Chr of the M key code gives "M".
    ''' </summary>
    Private Sub frmMAV_Teste_KeyUp(ByVal sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.F5 Then
            e.Handled = True
            CaricaLvw()
        ElseIf UCase(Chr(e.KeyCode)) = "M" And e.Control Then
            cmdVerificaMavDoppi.Visible = Not cmdVerificaMavDoppi.Visible
        End If
    End Sub
    ''' <summary>
    ''' Loading stays disabled while the title, subtitle, default start date and default condominium
    ''' are set. The single load happens at the end.
    ''' </summary>
    Private Sub frmMAV_Flussi_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim lTitolo As String = "FLUSSI MAV"
        Dim lSottotitolo As String = lTitolo
        mAbilitaCaricaLista = False
        ' DirectCast throws if the caller object is not a CPerCollection.
        mColl = DirectCast(MainController.TrovaCaller(Me), CPerCollection)

        Me.Text = lTitolo
        MsTopPanel.Titolo = lSottotitolo
        AggiornaDatiCondominio()

        ' The default range starts three calendar months before today, with no end date.
        dtpDal.Value = DateAdd(DateInterval.Month, -3, Today.Date)
        ' Setting the text raises TextChanged, which looks up mCondominio. Its CaricaLvw call does
        ' nothing yet because the gate is still false.
        If AssignedAndSet(gCondominioDefault) Then
            txtCodCond.Text = gCondominioDefault.Codice
        End If
        cmdVerificaMavDoppi.Visible = MainController.IsDebugging() OrElse MainInstaller.AnagraficaStudio.IsValmevik()

        mAbilitaCaricaLista = True
        CaricaLvw()
    End Sub
    Private Sub frmMAV_Flussi_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        txtCodCond.Focus()
    End Sub
#End Region

#Region "ToolBar Routines"
    ''' <summary>
    ''' Looks up the condominium again only when none is held or the codes differ ignoring case.
    ''' Text set by the picker, which already matches, therefore causes no second lookup. It then
    ''' updates the subtitle and reloads.
    ''' </summary>
    Private Sub txtCodCond_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtCodCond.TextChanged
        If (Not Assigned(mCondominio)) OrElse _
           (UCase(mCondominio.Codice) <> UCase(txtCodCond.Text)) Then
            mCondominio = CType(MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "Codice", txtCodCond.Text, False, True, False), CCondominio)
        End If
        cmdAnnullaCodCond.Enabled = (txtCodCond.Text <> "")
        AggiornaDatiCondominio()
        CaricaLvw()
    End Sub
    Public Sub AggiornaDatiCondominio()
        If Assigned(mCondominio) Then
            MsTopPanel.SottoTitolo = mCondominio.SysDescrizioneBreve
        Else
            MsTopPanel.SottoTitolo = "Nessun condominio selezionato..."
        End If
        cmdAnnullaCodCond.Enabled = (txtCodCond.Text <> "")
    End Sub
    ''' <summary>
    ''' Setting the text raises TextChanged, which refreshes the subtitle and the list.
    ''' </summary>
    Private Sub cmdCondominio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCondominio.Click
        Dim lCondominio As CCondominio
        lCondominio = FunzioniEStampeBralaTix.SelezionaCondominio(Me, cmdCondominio, False, Nothing, FunzioniEStampeBralaTix.eTipoSceltaCollection.NonDefinito, True)
        If lCondominio IsNot Nothing Then
            mCondominio = lCondominio
            txtCodCond.Text = mCondominio.Codice
        End If
    End Sub
    ''' <summary>
    ''' Clearing raises TextChanged, which looks up the empty code and reloads.
    ''' </summary>
    Private Sub cmdAnnullaCodCond_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAnnullaCodCond.Click
        txtCodCond.Text = ""
    End Sub
    Private Sub chkCondominiAttivi_Click(ByVal vSender As System.Object, ByVal e As System.EventArgs)
        CaricaLvw()
    End Sub
    ''' <summary>
    ''' Reloads only when the import reports success. The wait cursor is shown while the file is
    ''' processed.
    ''' </summary>
    Private Sub cmdImportaFlusso_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdImportaFlusso.Click
        Dim lFlusso As CMAV_Flusso
        lFlusso = New CMAV_Flusso()
        Me.Cursor = Cursors.WaitCursor
        If lFlusso.ImportaFile(sender, "") Then
            CaricaLvw()
        End If
        Me.Cursor = Cursors.Default
    End Sub
#End Region
    Private Sub optDataCreazione_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optDataCreazione.CheckedChanged
    End Sub
    Private Sub optDataCreazione_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles optDataCreazione.Click
        Call CaricaLvw()
    End Sub
    Private Sub optTipo_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optTipo.CheckedChanged
    End Sub
    Private Sub optTipo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles optTipo.Click
        Call CaricaLvw()
    End Sub
    ''' <summary>
    ''' The clear button is enabled only when a date is set. A reload happens both for a valid date
    ''' and for an emptied picker.
    ''' </summary>
    Private Sub dtpDal_ValueChanged(ByVal vSender As Object, ByVal e As System.EventArgs) Handles dtpDal.ValueChanged
        cmdAnnullaDal.Enabled = IsDate(dtpDal.Value)
        If IsDate(dtpDal.Value) Or dtpDal.IsEmpty Then CaricaLvw()
    End Sub
    Private Sub dtpAl_ValueChanged(ByVal vSender As Object, ByVal e As System.EventArgs) Handles dtpAl.ValueChanged
        cmdAnnullaAl.Enabled = IsDate(dtpAl.Value)
        If IsDate(dtpAl.Value) Or dtpAl.IsEmpty Then CaricaLvw()
    End Sub
    ''' <summary>
    ''' Emptying the picker raises ValueChanged, which removes the lower bound and reloads.
    ''' </summary>
    Private Sub cmdAnnullaDal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAnnullaDal.Click
        dtpDal.Value = ""
    End Sub
    Private Sub cmdAnnullaAl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAnnullaAl.Click
        dtpAl.Value = ""
    End Sub
    Private Sub optDataModifica_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optDataModifica.CheckedChanged
    End Sub
    Private Sub optDataModifica_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles optDataModifica.Click
        Call CaricaLvw()
    End Sub
    Private Sub dtpDal_Load(sender As Object, e As EventArgs) Handles dtpDal.Load

    End Sub

    ''' <summary>
    ''' For each flow in mColl whose Id_Tipo matches the "RIT" entry of TipiFlussiMAV, finds the
    ''' registrations sharing each record's barcode and reports mismatches in a summary form. Only
    ''' flows loaded under the current filters are checked.
    ''' </summary>
    Private Sub cmdVerificaMavDoppi_Click(sender As Object, e As EventArgs) Handles cmdVerificaMavDoppi.Click
        Dim lMav As CMAV_Testa
        Dim lR14 As CMAV_Record14
        Dim lR51 As CMAV_Record51
        Dim lcRitornoMav As CCatalogo
        Dim lcOrigine As CCatalogo
        Dim lcollMavs As CPerCollection
        Dim lcollRegs As CPerCollection
        Dim lReg As CRegistrazioneContabile
        Dim lMessaggi As List(Of CMessaggio) = New List(Of CMessaggio)
        Dim lMessaggio As CMessaggio
        Dim lCont As Integer = 0

        lcRitornoMav = MainDB.TrovaCollezioneGlobale("TipiFlussiMAV").TrovaIlPrimoDalValoreDelCampo("Valore", "RIT", False, "", False, "")
        ' Looked up but not used further in this method.
        lcOrigine = MainDB.TrovaCollezioneGlobale("OrigineBarcode").TrovaIlPrimoDalValoreDelCampo("Valore", "MAV", False, "", False, "")

        lcollMavs = mColl.TrovaDalValoreDelCampo("Id_Tipo", lcRitornoMav.Id, "", False)
        If lcollMavs.Count > 0 Then
            Dim lDett As Dictionary(Of String, CMAV_Record51)
            Dim i As Integer = lcollMavs.Count
            Dim lProgr As CProgressoOperazione

            lDett = New Dictionary(Of String, CMAV_Record51)
            lProgr = New CProgressoOperazione()
            lProgr.Inizializza(True, 0, i, 1, False, Nothing, False, Nothing, ContentAlignment.MiddleCenter)
            lCont = 0
            ' Each flow costs one registration query, made after its barcodes are collected.
            ' Progress counts flows.
            For Each lMav In lcollMavs
                Dim lBarCodes As List(Of String)
                Dim lcOps As CPerCollection

                lBarCodes = New List(Of String)
                For Each lR14 In lMav.R14
                    ' Only the first R51 of each R14 is read. Duplicate barcodes are kept once, so
                    ' the IN list stays short.
                    lR51 = DirectCast(lR14.R51(0), CMAV_Record51)
                    If Not lBarCodes.Contains(lR51.NumeroDisposizione) Then lBarCodes.Add(lR51.NumeroDisposizione)
                Next

                lcOps = New CPerCollection(GetType(CRegistrazioneContabile), Nothing, Nothing)
                lcOps.ListaCondizioni.AggiungiFiltro("", "Barcode", " In ", "(" & ListOf_CreaStringaSeparata(lBarCodes, ",", True) & ")", "", False, " AND ", "", "", Nothing, Nothing)
                lcOps.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

                lCont += 1
                lProgr.Aggiorna(lCont, lMav.SysDescrizioneLunga, "Ritorno " & lCont & "/" & i)
                For Each lR14 In lMav.R14
                    lR51 = DirectCast(lR14.R51(0), CMAV_Record51)

                    ' A record is flagged when the Importo of its matching registrations does not
                    ' add up to the record's amount, or when more than one registration matches.
                    ' For example, a 100 record with 50 + 50 is flagged for the count, and one
                    ' with a single 90 registration is flagged for the amount. Records with no
                    ' registration are not reported.
                    lcollRegs = lcOps.TrovaDalValoreDelCampo("barcode", lR51.NumeroDisposizione, "", False)
                    If COLL_IsNotEmpty(lcollRegs) Then
                        Dim lCheck As Decimal
                        lCheck = lcollRegs.SommaDiCampo("Importo", False)
                        If (lCheck <> lR14.Importo) OrElse (lcollRegs.Count > 1) Then
                            Dim lMsg As String
                            lMsg = GetRiferimentoMAV(lR14)
                            lMessaggio = New CMessaggio(My.Resources.Lvw_Warning16, lMsg, "Anomalia registrazione MAV", "", False)
                            ' A header line for the record is added first, then one indented line
                            ' per registration, each carrying its registration in Oggetto.
                            LOG_AggiungiMessaggio(lMessaggi, lMessaggio, 100, StringSplitOptions.RemoveEmptyEntries, -1)
                            For Each lReg In lcollRegs
                                lMsg = "   " & FormattaData(lReg.Data, FunzioniGlobali.eTipoFormatoData.eTFD_Italiano) & ": " & FormattaValuta(lReg.Importo, True, 0, " ") & " esercizio " & lReg.LinkEsercizio.Nome & " (n.rif. " & lReg.Numero & ")"
                                lMessaggio = New CMessaggio(Nothing, lMsg, "Anomalia registrazione MAV", "", False)
                                lMessaggio.Oggetto = lReg
                                LOG_AggiungiMessaggio(lMessaggi, lMessaggio, 100, StringSplitOptions.RemoveEmptyEntries, -1)
                            Next
                        End If
                    End If
                Next
            Next
            lProgr.Termina()

            ' The summary form opens only if something was flagged; otherwise an information box
            ' says none were found.
            If lMessaggi.Count > 0 Then
                Dim lfrmMsg As frmMessaggio

                lfrmMsg = New frmMessaggio()

                lfrmMsg.Carica(eTipoFrmMessaggio.Riepilogo, lMessaggi, "RIEPILOGO", "", "Dettagli del messaggio", "Dettagli", MainController.MainForm, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
            Else
                MSMsgBox("Non sono stati trovati flussi di ritorno con anomalie", Nothing, MsgBoxStyle.Information, Nothing)
            End If
        Else
            MSMsgBox("Nessun flusso di ritorno valido da verificare", Nothing, MsgBoxStyle.Exclamation, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Builds the header text from the first R20, R30 and R51 of the record: barcode, due date,
    ''' amount, creditor and debtor.
    ''' </summary>
    Private Function GetRiferimentoMAV(pRecord14 As CMAV_Record14) As String
        Dim lRet As String
        Dim lR20 As CMAV_Record20 = DirectCast(pRecord14.R20(0), CMAV_Record20)
        Dim lR30 As CMAV_Record30 = DirectCast(pRecord14.R30(0), CMAV_Record30)
        Dim lR51 As CMAV_Record51 = DirectCast(pRecord14.R51(0), CMAV_Record51)

        lRet = "Codice " & lR51.NumeroDisposizione & " - " & pRecord14.DataScadenza & ": " & FormattaValuta(pRecord14.Importo, True, 0, " ")
        lRet = lRet & "  " & lR20.Creditore1 & " - " & lR30.Debitore

        Return lRet
    End Function
End Class
