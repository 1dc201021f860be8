''' <summary>
''' Abilitazione all'accesso al sito condominiale: sceglie i nominativi (scelta delle anagrafiche
''' con questa maschera come chiamante), assegna a chi non li ha utente e password e li salva.
''' </summary>
Public Class frmAggiungiAnagraficheOnline
    Inherits Form

    Private ReadOnly lvwAnagrafiche As New ListView
    Private ReadOnly pnlPulsanti As New FlowLayoutPanel
    Private WithEvents cmdScegli As New Button
    Private WithEvents cmdAbilita As New Button
    Private WithEvents cmdChiudi As New Button
    ''' <summary>
    ''' Holds the last selection from the chooser; each click of Scegli replaces it.
    ''' </summary>
    Private mScelte As CPerCollection

    Public Sub New()
        Text = "PUBBLICAZIONE DATI ONLINE"
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(640, 420)

        lvwAnagrafiche.View = View.Details
        lvwAnagrafiche.FullRowSelect = True
        lvwAnagrafiche.Dock = DockStyle.Fill
        lvwAnagrafiche.Columns.Add("Nominativo", 300)
        lvwAnagrafiche.Columns.Add("Utente online", 200)

        cmdScegli.Text = "Scegli nominativi..."
        cmdScegli.AutoSize = True
        cmdAbilita.Text = "Abilita"
        cmdChiudi.Text = "Chiudi"
        cmdChiudi.DialogResult = DialogResult.Cancel
        pnlPulsanti.Dock = DockStyle.Bottom
        pnlPulsanti.Height = 36
        ' With RightToLeft flow the first button added, Chiudi, sits at the right edge, so the
        ' buttons read Scegli, Abilita, Chiudi from left to right.
        pnlPulsanti.FlowDirection = FlowDirection.RightToLeft
        pnlPulsanti.Controls.Add(cmdChiudi)
        pnlPulsanti.Controls.Add(cmdAbilita)
        pnlPulsanti.Controls.Add(cmdScegli)
        CancelButton = cmdChiudi

        Controls.Add(lvwAnagrafiche)
        Controls.Add(pnlPulsanti)
    End Sub

    Private Sub cmdScegli_Click(sender As Object, e As EventArgs) Handles cmdScegli.Click
        ' The list is cleared before the Nothing check, so cancelling the chooser leaves an empty
        ' list.
        mScelte = SelezionaAnagrafiche(Me, Nothing)
        lvwAnagrafiche.Items.Clear()
        If mScelte Is Nothing Then Exit Sub
        For Each vAnagrafica As CAnagrafica In mScelte
            Dim vItem As ListViewItem = lvwAnagrafiche.Items.Add(vAnagrafica.RagioneSociale)
            vItem.SubItems.Add(vAnagrafica.UtenteOnline)
            ' The Tag keeps the CAnagrafica, so Abilita works on the objects shown here.
            vItem.Tag = vAnagrafica
        Next
    End Sub

    ''' <summary>Assegna utente (codice fiscale) e password casuale a chi non li ha, e salva.</summary>
    Private Sub cmdAbilita_Click(sender As Object, e As EventArgs) Handles cmdAbilita.Click
        Dim vLog As New List(Of CMessaggio)
        ' Works through the rows on screen, not mScelte, using each row's Tag.
        For Each vItem As ListViewItem In lvwAnagrafiche.Items
            Dim vAnagrafica As CAnagrafica = CType(vItem.Tag, CAnagrafica)
            ' Names that already have an online user are skipped without a log entry, so running
            ' Abilita again never changes existing credentials.
            If vAnagrafica.UtenteOnline <> "" Then Continue For
            Dim sUtente As String = vAnagrafica.GetCF_IVA_PerFiscali
            If sUtente = "" Then
                vLog.Add(New CMessaggio(My.Resources.Lvw_Warning16, vAnagrafica.RagioneSociale & ": codice fiscale mancante", "Abilitazione online", "", False))
                Continue For
            End If
            ' The username is the fiscal code or VAT number in lower case.
            vAnagrafica.UtenteOnline = sUtente.ToLower
            ' The "N" format gives 32 hex digits without hyphens, and the first 10 become the
            ' password.
            vAnagrafica.PasswordOnline = Guid.NewGuid.ToString("N").Substring(0, 10)
            If vAnagrafica.Persisti(True, True) = SqlRisultato.OK Then
                ' The "Utente online" column is updated only after a successful save.
                vItem.SubItems(1).Text = vAnagrafica.UtenteOnline
                vLog.Add(New CMessaggio(My.Resources.Lvw_Ok16, vAnagrafica.RagioneSociale & ": abilitato come " & vAnagrafica.UtenteOnline, "Abilitazione online", "", False))
            Else
                vLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, vAnagrafica.RagioneSociale & ": impossibile salvare", "Abilitazione online", "", False))
            End If
        Next
        ' The message window opens only if something was logged; if every row was already enabled,
        ' nothing is shown.
        If vLog.Count > 0 Then
            Dim vFrm As New frmMessaggio
            vFrm.Carica(eTipoFrmMessaggio.ListaMessaggi, vLog, "PUBBLICAZIONE DATI ONLINE", "", "Abilitazione all'accesso", "Dettagli")
        End If
    End Sub

End Class
