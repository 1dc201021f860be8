''' <summary>
''' La stampa delle circolari: la stessa lettera (oggetto e testo) a ciascun destinatario scelto,
''' con il suo indirizzo, intestata al condominio se dato. Ogni destinatario ha la sua pagina,
''' così l'esportazione in file personali dà un file per destinatario.
''' </summary>
Public Class frmStampeCircolari
    Inherits frmOS_Base

    ''' <summary>
    ''' Both can be Nothing. When only a financial year is given, Mostra takes the condominium from
    ''' it, and choosing another condominium can clear the year.
    ''' </summary>
    Private mCondominio As CCondominio
    Private mEsercizio As CEsercizio
    ''' <summary>
    ''' Ordered list of recipients with no repeated Id, kept so by AggiungiDestinatario. Its order
    ''' matches the list box rows, which cmdRimuovi relies on.
    ''' </summary>
    Private ReadOnly mDestinatari As New List(Of CAnagrafica)

    Private ReadOnly lblCondominio As New Label
    Private WithEvents cmdCondominio As New Button
    Private ReadOnly lstDestinatari As New ListBox
    Private ReadOnly pnlDestinatari As New FlowLayoutPanel
    Private WithEvents cmdAggiungi As New Button
    Private WithEvents cmdCondomini As New Button
    Private WithEvents cmdRimuovi As New Button

    Public Sub New()
        MyBase.New()
        Me.Size = New Size(640, 620)
    End Sub

    ''' <summary>Apre la finestra; condominio, esercizio e destinatari proposti sono facoltativi.</summary>
    Public Sub Mostra(Optional pCondominio As CCondominio = Nothing, Optional pEsercizio As CEsercizio = Nothing, Optional pAnagrafiche As CPerCollection = Nothing)
        mEsercizio = pEsercizio
        mCondominio = pCondominio
        ' The financial year's condominium is used only when no condominium was passed, so an
        ' explicit pCondominio wins even if it differs.
        If Not AssignedAndSet(mCondominio) AndAlso AssignedAndSet(mEsercizio) Then mCondominio = mEsercizio.LinkCondominio
        If pAnagrafiche IsNot Nothing Then
            For Each lAnag As CAnagrafica In pAnagrafiche
                ' Proposed people go through the duplicate check, so repeated entries in
                ' pAnagrafiche are listed once.
                AggiungiDestinatario(lAnag)
            Next
        End If

        Dim lReport As New rptLetteraCircolare
        Dim lOpzioni As COpzioniStampa = Stampa_InizializzaOpzioni(lReport, MainInstaller.AnagraficaStudio.Id, mCondominio, mEsercizio, "CIRCOLARE")
        ' The export title gets the condominium code as a prefix when there is one. With code C01
        ' it becomes "C01 - Circolare", otherwise just "Circolare".
        lOpzioni.SetTitoloEsportazione(If(AssignedAndSet(mCondominio), mCondominio.Codice & " - ", "") & "Circolare")
        MostraBase("STAMPA CIRCOLARI", lOpzioni, lReport)
    End Sub

    Protected Overrides Sub CreaOpzioni()
        lblCondominio.AutoSize = True
        cmdCondominio.Text = "Scegli il condominio..."
        cmdCondominio.AutoSize = True
        ' The label and the all-residents button are set from mCondominio as it stands when the
        ' options are built.
        AggiornaCondominio()
        pnlOpzioni.Controls.Add(lblCondominio)
        pnlOpzioni.Controls.Add(cmdCondominio)

        Dim lLbl As New Label With {.Text = "Destinatari", .AutoSize = True}
        pnlOpzioni.Controls.Add(lLbl)
        lstDestinatari.Size = New Size(580, 120)
        pnlOpzioni.Controls.Add(lstDestinatari)
        cmdAggiungi.Text = "Aggiungi..."
        cmdAggiungi.AutoSize = True
        cmdCondomini.Text = "Tutti i condòmini"
        cmdCondomini.AutoSize = True
        cmdRimuovi.Text = "Rimuovi"
        cmdRimuovi.AutoSize = True
        pnlDestinatari.AutoSize = True
        pnlDestinatari.Controls.AddRange(New Control() {cmdAggiungi, cmdCondomini, cmdRimuovi})
        pnlOpzioni.Controls.Add(pnlDestinatari)
        AggiornaDestinatari()

        ' PreparaReport reads these two values back by the names p_Oggetto and p_Testo, so the
        ' names must stay in step.
        AggiungiTesto("p_Oggetto", "Oggetto", "")
        AggiungiTesto("p_Testo", "Testo della circolare", "", True).Height = 140
        AggiungiOpzione("MostraDataStampa", "Riporta la data di stampa", True)
    End Sub

    Private Sub AggiungiDestinatario(pAnagrafica As CAnagrafica)
        ' Nothing is ignored. An Id already in the list stops the add, so the first instance added
        ' is the one kept.
        If Not AssignedAndSet(pAnagrafica) Then Exit Sub
        For Each lAnag As CAnagrafica In mDestinatari
            If lAnag.Id = pAnagrafica.Id Then Exit Sub
        Next
        mDestinatari.Add(pAnagrafica)
    End Sub

    Private Sub AggiornaCondominio()
        lblCondominio.Text = "Condominio: " & If(AssignedAndSet(mCondominio), mCondominio.CreaDescrizioneBreve(), "(nessuno)")
        ' Adding all residents needs a condominium, so the button is disabled without one.
        cmdCondomini.Enabled = AssignedAndSet(mCondominio)
    End Sub

    Private Sub AggiornaDestinatari()
        ' The list box is rebuilt from scratch, so row i always shows mDestinatari(i).
        lstDestinatari.Items.Clear()
        For Each lAnag As CAnagrafica In mDestinatari
            lstDestinatari.Items.Add(lAnag.RagioneSociale)
        Next
    End Sub

    Private Sub cmdCondominio_Click(sender As Object, e As EventArgs) Handles cmdCondominio.Click
        Dim lCond As CCondominio = SelezionaCondominio(Me, cmdCondominio, True)
        If AssignedAndSet(lCond) Then
            mCondominio = lCond
            ' A financial year belonging to another condominium is dropped, so the letters never
            ' mix data from two condominiums. Recipients already listed are kept.
            If AssignedAndSet(mEsercizio) AndAlso mEsercizio.LinkCondominio.Id <> lCond.Id Then mEsercizio = Nothing
            mOpzioniStampa.LinkCondominio = lCond
            ' Both parameter names get the new condominium Id alongside LinkCondominio, replacing
            ' the values set up for the original condominium.
            mOpzioniStampa.AggiungiParametro("IdCondominio", lCond.Id, False)
            mOpzioniStampa.AggiungiParametro("p_IdCondominio", lCond.Id, False)
            AggiornaCondominio()
        End If
    End Sub

    Private Sub cmdAggiungi_Click(sender As Object, e As EventArgs) Handles cmdAggiungi.Click
        Dim lScelte As CPerCollection = SelezionaAnagrafiche(Me, cmdAggiungi, mCondominio, mEsercizio)
        ' A Nothing result means the selection was cancelled, and the list is left unchanged.
        If lScelte Is Nothing Then Exit Sub
        For Each lAnag As CAnagrafica In lScelte
            AggiungiDestinatario(lAnag)
        Next
        AggiornaDestinatari()
    End Sub

    Private Sub cmdCondomini_Click(sender As Object, e As EventArgs) Handles cmdCondomini.Click
        If Not AssignedAndSet(mCondominio) Then Exit Sub
        ' The condominium's people, as returned by GetAnagraficheFiltrate, are added after those
        ' already listed, skipping Ids already present.
        For Each lAnag As CAnagrafica In mCondominio.GetAnagraficheFiltrate(False, Nothing)
            AggiungiDestinatario(lAnag)
        Next
        AggiornaDestinatari()
    End Sub

    Private Sub cmdRimuovi_Click(sender As Object, e As EventArgs) Handles cmdRimuovi.Click
        ' Without a selection nothing happens. Otherwise the same index is removed from
        ' mDestinatari, which works because the rows mirror the list order.
        If lstDestinatari.SelectedIndex < 0 Then Exit Sub
        mDestinatari.RemoveAt(lstDestinatari.SelectedIndex)
        AggiornaDestinatari()
    End Sub

    Protected Overrides Function PreparaReport() As Boolean
        Dim lOggetto As String = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_Oggetto", True, "", True).ValoreStringa
        Dim lTesto As String = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_Testo", True, "", True).ValoreStringa
        Dim lEsercizio As CEsercizio = Nothing
        ' The financial year is passed to each person's detail only when it has an administrator.
        ' The heading below still receives mEsercizio as it is.
        If AssignedAndSet(mEsercizio) AndAlso AssignedAndSet(mEsercizio.LinkAmministratore) Then lEsercizio = mEsercizio

        Dim lRighe As New List(Of CCR_Anagrafica)
        For Each lAnag As CAnagrafica In mDestinatari
            ' Every recipient gets the same subject and text. Id1 numbers the letters 1, 2, 3 in
            ' list order, giving one page each.
            Dim lRiga As CCR_Anagrafica = CR_CreaDettaglioAnagraficaV1(lAnag, eTipoIndirizzo.eTI_Residenza, mCondominio, lEsercizio, MainInstaller.AnagraficaStudio)
            lRiga.Id1 = lRighe.Count + 1
            lRiga.Testo1 = lOggetto
            lRiga.Testo2 = lTesto
            lRighe.Add(lRiga)
        Next
        ' No recipients means nothing to print, so False is returned before the report tables are
        ' filled.
        If lRighe.Count = 0 Then Return False
        mReport.Database.Tables("anagrafiche").SetDataSource(lRighe)
        ImpostaIntestazione(mCondominio, mEsercizio)
        Return True
    End Function

End Class
