' Event handlers and the DURC download routine for the residuals form, all working on the current
' residual `mResiduo` or on the selected list rows. ScaricaDURC runs in a fixed order: it checks
' that the service may be used, reads the selection, asks for a request date, and picks the rows
' to synchronise. It then awaits the download, reloads the list and sends reminder emails. When
' nothing needs synchronising, it shows any log entries instead.
Imports GeCoWebScraping
Partial Public Class frmResidui
  Inherits Form

  Private Sub mnucopiaBIANFornitore_Click(sender As Object, e As EventArgs)
    ' With no current residual, both menu handlers do nothing.
    If Not (mResiduo Is Nothing) Then
      Clipboard.SetText(mResiduo.IBAN)
    End If
  End Sub

  Private Sub mnuDettagliScadenze_Click(sender As Object, e As EventArgs)
    If Not (mResiduo Is Nothing) Then
      Dim mRegContabile As CRegistrazioneContabile = mResiduo.LinkRegistrazioneContabile
      Dim mScadenze As String = ""
      For Each mScadenza As CRegistrazioneContabile_Pagamento In mRegContabile.Pagamenti
        ' Only unconfirmed payments are listed, one line each, with the payment type appended when
        ' it is set.
        If Not mScadenza.Confermato Then
          Dim mStrScadenza As String = "Scadenza " & FormattaData(mScadenza.DataScadenza, eTipoFormatoData.eTFD_Italiano) & ": " & FormattaValuta(mScadenza.Importo, True, 0, " ")
          If AssignedAndSet(mScadenza.LinkTipoPagamento) Then mStrScadenza &= " (" & mScadenza.LinkTipoPagamento.Descrizione & ")"
          mScadenze = Txt_ConcatenaStringa(mScadenze, mStrScadenza, vbCrLf, False)
        End If
      Next
      ' When every payment is confirmed, or there are none, a fixed message is shown instead.
      If mScadenze <> "" Then
        MSMsgBox(mScadenze, Nothing, MsgBoxStyle.Information, Nothing)
      Else
        MSMsgBox("Tutte le scadenze sono già passate", Nothing, MsgBoxStyle.Information, Nothing)
      End If
    End If
  End Sub

  Private Sub chkEvidenziaCLPC_CheckedChanged(sender As Object, e As EventArgs)

  End Sub

  Private Sub chkEvidenziaCLPC_Click(sender As Object, e As EventArgs)

    ' The list formatting is reapplied on click; the CheckedChanged handler is empty.
    ApplicaFormatoLvwElenco()

  End Sub

  Public Async Sub ScaricaDURC()
    MainGestoreServizi.LOG.Clear()
    Dim mGestore As CGestoreServizi = MainGestoreServizi()
    If mGestore.PuòUsareServizioSuQuestaPostazione(True, "DURC", True, False, Nothing, True, "SERVIZIO DOWNLOAD DURC", False, False) Then
      ' The log is cleared again after the check, so entries written during the check are not
      ' shown at the end.
      MainGestoreServizi.LOG.Clear()

      Dim mResSel As CPerCollection = GetResiduiSelezionati(True)
      If mResSel.Count = 0 Then
        MSMsgBox("Nessun fornitore selezionato...", Nothing, MsgBoxStyle.Exclamation, Nothing)
        Exit Sub
      End If

      Dim mDataRichiesta As Date = DURC_RichiediDataRichiesta()
      Dim mArrListazione As New CPerCollection(GetType(CDURC_Richiesta), Nothing, Nothing)
      ' A default Date ends the routine before any download.
      If mDataRichiesta = Nothing Then Exit Sub

      Dim mResSincronizzare As CPerCollection = DURC_SelezionaResiduiDaSincronizzare(mDataRichiesta, mResSel)
      If mResSincronizzare.Count > 0 Then
        ' The same collection goes to the download and then to the reminder step.
        Await DUCR_Scarica(mResSincronizzare, mArrListazione)

        CaricaLvw()
        DURC_InviaEmailSollecito(mArrListazione, Modal)

      ElseIf MainGestoreServizi.LOG.Count > 0 Then
        ' With nothing to synchronise, the log entries are loaded into a message form.
        With New frmMessaggio()
          .Carica(eTipoFrmMessaggio.eTFM_Informazione, MainGestoreServizi.LOG, "SERVIZIO DOWNLOAD DURC", "", "Dettagli del messaggio", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
        End With
      End If
    End If
  End Sub

End Class
