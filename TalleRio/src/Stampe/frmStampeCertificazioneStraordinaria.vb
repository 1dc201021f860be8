''' <summary>
''' Le stampe della certificazione delle spese straordinarie: la lettera di certificazione (una
''' per persona, con importo attribuito e detrazione) e la richiesta dei dati mancanti.
''' </summary>
Public Class frmStampeCertificazioneStraordinaria
    Inherits Form

    ' La certificazione (CCertificazioneSpeseStraordinarie), usata per i suoi membri.
    Private mCertificazione As Object

    ''' <summary>
    ''' Shows the fiscal year of the certification; Mostra fills it before the dialog opens.
    ''' </summary>
    Private ReadOnly lblTitolo As New Label
    Private WithEvents cmdLettere As New Button
    Private WithEvents cmdDatiMancanti As New Button
    Private WithEvents cmdChiudi As New Button

    Public Sub New()
        Me.Text = "Stampe certificazione spese straordinarie"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Size = New Size(460, 220)
        lblTitolo.SetBounds(12, 12, 420, 40)
        cmdLettere.SetBounds(12, 60, 420, 30)
        cmdLettere.Text = "Lettere di certificazione"
        cmdDatiMancanti.SetBounds(12, 96, 420, 30)
        cmdDatiMancanti.Text = "Richiesta dati mancanti"
        cmdChiudi.SetBounds(332, 140, 100, 28)
        cmdChiudi.Text = "Chiudi"
        Me.Controls.AddRange(New Control() {lblTitolo, cmdLettere, cmdDatiMancanti, cmdChiudi})
        ' Esc acts as a click on cmdChiudi, so pressing it closes the form.
        Me.CancelButton = cmdChiudi
    End Sub

    ''' <summary>
    ''' Call this to open the form: it stores the certification that both print buttons read, then
    ''' shows the form modally. mCertificazione is declared As Object, so its members are resolved
    ''' at run time.
    ''' </summary>
    Public Sub Mostra(pCertificazione As Object)
        mCertificazione = pCertificazione
        lblTitolo.Text = "Anno fiscale " & CStr(mCertificazione.AnnoFiscale)
        Me.ShowDialog()
    End Sub

    Private Sub cmdLettere_Click(sender As Object, e As EventArgs) Handles cmdLettere.Click
        Dim lReport As New rptLetteraCertificazioneStraordinaria
        Dim lCondominio As CCondominio = mCertificazione.GetCondominio
        Dim lTitolo As String = "Certificazione spese straordinarie " & CStr(mCertificazione.AnnoFiscale)
        ' The uppercased title goes into the print options, and no financial year is passed. The
        ' export title on the next line keeps the original case.
        Dim lOpzioni As COpzioniStampa = Stampa_InizializzaOpzioni(lReport, MainInstaller.AnagraficaStudio.Id, lCondominio, Nothing, lTitolo.ToUpper)
        lOpzioni.SetTitoloEsportazione(lTitolo)

        Dim lRighe As New List(Of CCR_Anagrafica)
        For Each lRecord As Object In mCertificazione.Record1
            ' Records with no linked person are skipped, so they get no letter and take no
            ' progressive number.
            If Not AssignedAndSet(lRecord.LinkAnagrafica) Then Continue For
            Dim lRiga As CCR_Anagrafica = CR_CreaDettaglioAnagraficaV1(lRecord.LinkAnagrafica, eTipoIndirizzo.eTI_Residenza, lCondominio)
            ' Id1 is a 1-based progressive number over the kept rows only. For example, if the
            ' first of three records is skipped, the other two get 1 and 2.
            lRiga.Id1 = lRighe.Count + 1
            lRiga.Importo1 = CDbl(lRecord.ImportoAssegnato)
            ' The deduction is computed by the record itself from the same assigned amount stored
            ' in Importo1.
            lRiga.Importo2 = CDbl(lRecord.GetDetrazione(lRecord.ImportoAssegnato))
            lRiga.Double1 = CDbl(mCertificazione.AnnoFiscale)
            lRighe.Add(lRiga)
        Next
        ' With no printable rows the user is warned and the form stays open, so another print can
        ' be chosen.
        If lRighe.Count = 0 Then
            MSMsgBox("Nessun dato da stampare...", Me, MsgBoxStyle.Exclamation, Nothing)
            Exit Sub
        End If
        ' The table name must match the one the letter report reads. The heading subreport gets a
        ' single row built from the same options and condominium.
        lReport.Database.Tables("anagrafiche").SetDataSource(lRighe)
        Dim lIntestazioni As New List(Of CCR_Item1) From {CR_InizializzaIntestazione(lOpzioni, lCondominio)}
        lReport.OpenSubreport("rptIntestazione.rpt").Database.Tables("intestazioni").SetDataSource(lIntestazioni)
        lOpzioni.ApplicaAlReport(lReport, FunzioniEStampeBralaTix.eLingua.Italiano)
        Dim lViewer As New frmCRViewer
        lViewer.MostraReport(lReport, lOpzioni)
        ' The form closes only after the report has been handed to the viewer.
        Me.Close()
    End Sub

    Private Sub cmdDatiMancanti_Click(sender As Object, e As EventArgs) Handles cmdDatiMancanti.Click
        ' The missing-data request is built by the certification object itself. It receives the
        ' units of the telematic certification and this form as owner, and the form stays open.
        mCertificazione.StampaRichiestaDatiMancanti(Me, mCertificazione.CertificazioneTelematica.GetUnitàImmobiliari)
    End Sub

    Private Sub cmdChiudi_Click(sender As Object, e As EventArgs) Handles cmdChiudi.Click
        Me.Close()
    End Sub

End Class
