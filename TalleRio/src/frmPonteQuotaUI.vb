''' <summary>
''' Form for the period and percentage shares of one role type within a unit. On Shown it gets its
''' controller from MainController.TrovaCaller and titles the form from the role description and the
''' unit code. For an unsaved record it prefills the start date, the three residual percentages and
''' the subject type from the other valid quotas of the same role on the same unit. The percentage
''' and checkbox handlers keep the "include" and "manual paper" checkboxes consistent. The info
''' button explains the common-parts share and the subject-type codes.
''' </summary>
Public Class frmPonteQuotaUI
    Private Sub frmPonteQuotaUI_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' DirectCast throws if the caller registered for this form is not a CPonteQuotaUI, so the
        ' form must be opened through that controller.
        Dim Caller As CPonteQuotaUI = DirectCast(MainController.TrovaCaller(Me), CPonteQuotaUI)
        Dim nome As String
        ' nome is declared without a value; the title below relies on this call filling it with
        ' the building, stair and interior code.
        Caller.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(nome)
        ' For a unit with Id 0, the "Interno" control's current value is appended to the name.
        If Caller.LinkUI.Id = 0 Then
            nome &= " " & Caller.LinkUI.getCampo("Interno").GetControlValue(False)
        End If

        Text = Caller.LinkTipoRuolo.Descrizione & " - " & nome
        MsTopPanel.Titolo = Text
        MsTopPanel.SottoTitolo = "Definizione del periodo di presenza nell'unità"

        pnlDati.Titolo = Caller.LinkTipoRuolo.Descrizione
        lblDescrizioneTipo.Text = Caller.LinkTipoRuolo.Descrizione & " al"
        lblDescrizioneTipoCatastale.Text = lblDescrizioneTipo.Text
        lblDescrizioneTipoDetrazionePartiComuni.Text = lblDescrizioneTipo.Text

        ' Runs only when no start date is set. It picks the latest end date among the other
        ' same-role quotas, skipping open-ended ones, and starts the day after. For example, if
        ' the latest end is 31/12, the start becomes 1/1. With no dated siblings it falls back to
        ' the condominium's constitution date.
        If Caller.DataInizio = CDate(Nothing) Then
            Dim ultimaDataFine As Date = CDate(Nothing)
            Dim altraQuotaPonte As CPonteQuotaUI
            For Each altraQuotaPonte In Caller.LinkUI.QuotePonte.Validi(True).TrovaDalValoreDelCampo("Id_Tipo_Ruolo", Caller.LinkTipoRuolo.Id, "", False)
                ' ultimaDataFine starts at the empty date, the minimum value, so any set end date
                ' passes the >= test on the first match.
                If altraQuotaPonte IsNot Caller AndAlso altraQuotaPonte.DataFine <> CDate(Nothing) AndAlso _
                    altraQuotaPonte.DataFine >= ultimaDataFine Then
                    ultimaDataFine = altraQuotaPonte.DataFine
                End If
            Next
            If ultimaDataFine <> CDate(Nothing) Then
                dtpDataInizio.Value = DateAdd(DateInterval.Day, 1, ultimaDataFine)
            Else
                dtpDataInizio.Value = Caller.LinkUI.LinkScala.LinkEdificio.LinkCondominio.DataCostituzione
            End If
        End If

        ' The defaults apply only to unsaved records (Id 0), and each percentage only while it is
        ' still zero, so saved or typed values are never overwritten.
        If Caller.Id = 0 Then
            ' The residual is 100 minus the sum of the other open-ended same-role quotas, clamped
            ' at zero. Others at 60 and 30 give 10,00; others at 70 and 50 give 0,00. The value is
            ' shown with two decimals and a comma separator.
            If Caller.Percentuale = 0 Then
                Dim percResiduaToShow As Double = 0
                Dim altraQuotaPonte As CPonteQuotaUI
                For Each altraQuotaPonte In Caller.LinkUI.QuotePonte.Validi(True).TrovaDalValoreDelCampo("Id_Tipo_Ruolo", Caller.LinkTipoRuolo.Id, "", False)
                    If altraQuotaPonte IsNot Caller AndAlso altraQuotaPonte.DataFine = CDate(Nothing) Then
                        percResiduaToShow += altraQuotaPonte.Percentuale
                    End If
                Next
                percResiduaToShow = 100 - percResiduaToShow
                If percResiduaToShow < 0 Then percResiduaToShow = 0
                txtPercentuale.Text = FormattaNumero(CDec(percResiduaToShow), 2, True, True, ",")
            End If
            ' Same residual calculation as above, applied to the cadastral percentage.
            If Caller.PercentualeCatastale = 0 Then
                Dim percResiduaToShow As Double = 0
                Dim altraQuotaPonte As CPonteQuotaUI
                For Each altraQuotaPonte In Caller.LinkUI.QuotePonte.Validi(True).TrovaDalValoreDelCampo("Id_Tipo_Ruolo", Caller.LinkTipoRuolo.Id, "", False)
                    If altraQuotaPonte IsNot Caller AndAlso altraQuotaPonte.DataFine = CDate(Nothing) Then
                        percResiduaToShow += altraQuotaPonte.PercentualeCatastale
                    End If
                Next
                percResiduaToShow = 100 - percResiduaToShow
                If percResiduaToShow < 0 Then percResiduaToShow = 0
                txtPercentualeCatastale.Text = FormattaNumero(CDec(percResiduaToShow), 2, True, True, ",")
            End If
            ' Same residual calculation again, for the common-parts share, converted to Double
            ' before summing.
            If Caller.PercentualeDetrazionePartiComuni = 0 Then
                Dim percResiduaToShow As Double = 0
                Dim altraQuotaPonte As CPonteQuotaUI
                For Each altraQuotaPonte In Caller.LinkUI.QuotePonte.Validi(True).TrovaDalValoreDelCampo("Id_Tipo_Ruolo", Caller.LinkTipoRuolo.Id, "", False)
                    If altraQuotaPonte IsNot Caller AndAlso altraQuotaPonte.DataFine = CDate(Nothing) Then
                        percResiduaToShow += CDbl(altraQuotaPonte.PercentualeDetrazionePartiComuni)
                    End If
                Next
                percResiduaToShow = 100 - percResiduaToShow
                If percResiduaToShow < 0 Then percResiduaToShow = 0
                txtPercentualeDetrazionePartiComuni.Text = FormattaNumero(CDec(percResiduaToShow), 2, True, True, ",")
            End If
            ' Roles "pr" and "np", compared case-insensitively, pick the catalog entry with Valore
            ' "0"; every other role picks "1". This matches the codes in the info message. If no
            ' role is linked, Tipologia_soggetto stays Nothing and the combo is left unchanged.
            If Not AssignedAndSet(Caller.LinkTipologiaSoggettoDetrazionePartiComuni) Then
                Dim Tipologia_soggetto As CCatalogo
                If AssignedAndSet(Caller.LinkTipoRuolo) Then
                    Select Case Caller.LinkTipoRuolo.Valore.ToLower
                        Case "pr", "np"
                            Tipologia_soggetto = DirectCast(MainDB.TrovaCollezioneGlobale("TipologiaSoggettoLavoriPartiComuni").TrovaIlPrimoDalValoreDelCampo("Valore", "0", False, "", False, ""), CCatalogo)
                        Case Else
                            Tipologia_soggetto = DirectCast(MainDB.TrovaCollezioneGlobale("TipologiaSoggettoLavoriPartiComuni").TrovaIlPrimoDalValoreDelCampo("Valore", "1", False, "", False, ""), CCatalogo)
                    End Select
                End If
                If AssignedAndSet(Tipologia_soggetto) Then
                    MainController.SelezionaIDInCombo(Tipologia_soggetto.Id, cmbTipologiaSoggettoDetrazionePartiComuni)
                End If
            End If
        End If

    End Sub

    Private Sub frmPonteQuotaUI_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    Private Sub txtPercentuale_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPercentuale.TextChanged
        ' A numeric, non-zero percentage forces "include" on and locks it. Empty, zero or
        ' non-numeric text leaves it editable.
        Dim chkNumeric As Boolean = (IsNumeric(txtPercentuale.Text) AndAlso CDbl(txtPercentuale.Text) <> 0)
        chkIncludiInEsercizio.Enabled = Not chkNumeric
        ' Setting Checked here also raises chkincludiInEsercizio_CheckedChanged, so the manual
        ' checkbox is refreshed twice.
        If chkNumeric Then chkincludiInEsercizio.Checked = True
        AggiornaStatoChkAMano()
    End Sub

    ''' <summary>
    ''' The manual checkbox is usable only while "include" is checked, and it is cleared whenever it
    ''' becomes disabled.
    ''' </summary>
    Sub AggiornaStatoChkAMano()
        chkCartaceoAMano.Enabled = chkIncludiInEsercizio.Checked
        If Not chkCartaceoAMano.Enabled Then chkCartaceoAMano.Checked = False
    End Sub

    ''' <summary>
    ''' Keeps the manual checkbox in step when the user toggles "include" directly.
    ''' </summary>
    Private Sub chkincludiInEsercizio_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkIncludiInEsercizio.CheckedChanged
        AggiornaStatoChkAMano()
    End Sub

    Private Sub cmdInfoCertificazionePartiComuni_Click(sender As Object, e As EventArgs) Handles cmdInfoCertificazionePartiComuni.Click
        ' The label text is read at click time, so the message always names the subject-type field
        ' as currently captioned.
        MSMsgBox("La percentuale di competenza per i lavori sulle parti comuni indica la quota di spesa da assegnare a questo nominativo, NON indica la percentuale della detrazione che si indicava" & _
                 " in passato nelle lettere (es. 50%, 65%). Indicare 50% in questa casella significa che per questo nominativo verrà generata una certificazione" & _
                 " che gli assegnerà il 50% delle spese attribuite a questa unità immobiliare indipendentemente dalla percentuale di bilancio a lui assegnata." & vbCrLf & vbCrLf & _
                 "Nella casella """ & lblTipoSoggettoLavoriPartiComuni.Text & """ indicare:" & vbCrLf & vbCrLf & _
                 """0"" se il soggetto accede alla detrazione in qualità di:" & vbCrLf & _
                 " - proprietario, nudo proprietario" & vbCrLf & vbCrLf & _
                 """1"" se il soggetto accede alla detrazione in qualità di:" & vbCrLf & _
                 " - usufruttuario, comodatario, conduttore" & vbCrLf & _
                 " - titolare di un diritto reale di godimento" & vbCrLf & vbCrLf & _
                 """2"" se il soggetto accede alla detrazione in qualità di:" & vbCrLf & _
                 " - altro soggetto comunicato all'Amministratore di Condominio" & vbCrLf & vbCrLf & _
                 "NOTE" & vbCrLf & _
                 " - In caso di aziende/società (codice fiscale numerico) la percentuale di detrazione verrà applicata solo in presenza di tipologie di interventi per i quali è prevista la" & _
                 " detrazione anche per soggetti non ""persona fisica""" & vbCrLf & _
                 "- Le tipologie di intervento sono quelle indicate nella scheda ""fiscali"" della registrazione contabile inserita a bilancio", Nothing, MsgBoxStyle.Information, Nothing)

    End Sub
End Class
