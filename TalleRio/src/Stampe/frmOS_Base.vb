''' <summary>
''' Base delle finestre di opzioni di stampa (frmOS_*): mostra le opzioni della stampa (caselle e
''' testi legati ai parametri di COpzioniStampa), le memorizza a richiesta e, con "Anteprima",
''' prepara i dati del report (PreparaReport della finestra derivata) e lo mostra in frmCRViewer.
''' </summary>
Public Class frmOS_Base
    Inherits Form

    ''' <summary>
    ''' MostraBase sets this before CreaOpzioni runs. AggiungiOpzione, AggiungiTesto and
    ''' ApplicaOpzioni all read it, so none of them may be called before MostraBase.
    ''' </summary>
    Protected mOpzioniStampa As COpzioniStampa
    Protected mReport As CrystalDecisions.CrystalReports.Engine.ReportDocument

    ''' <summary>
    ''' Keyed by parameter name. ApplicaOpzioni writes each entry back to the parameter of the same
    ''' name: boxes as the text of their Boolean, texts as typed.
    ''' </summary>
    Private ReadOnly mCaselle As New Dictionary(Of String, CheckBox)
    Private ReadOnly mTesti As New Dictionary(Of String, TextBox)

    Protected ReadOnly lblTitolo As New Label
    Protected ReadOnly pnlOpzioni As New FlowLayoutPanel
    Private ReadOnly pnlComandi As New FlowLayoutPanel
    Private WithEvents cmdAnteprima As New Button
    Private WithEvents cmdSalvaOpzioni As New Button
    Private WithEvents cmdChiudi As New Button

    Public Sub New()
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Size = New Size(560, 420)
        Me.MinimizeBox = False
        Me.MaximizeBox = False

        lblTitolo.Dock = DockStyle.Top
        lblTitolo.Height = 36
        lblTitolo.Font = New Font(Me.Font.FontFamily, 11, FontStyle.Bold)
        lblTitolo.TextAlign = ContentAlignment.MiddleLeft

        ' pnlOpzioni is added before the docked bars. WinForms docks the later-added controls
        ' first, so the title and the button bar take their edges and the option panel fills the
        ' space that is left.
        pnlOpzioni.Dock = DockStyle.Fill
        pnlOpzioni.FlowDirection = FlowDirection.TopDown
        pnlOpzioni.WrapContents = False
        pnlOpzioni.AutoScroll = True
        pnlOpzioni.Padding = New Padding(8)

        cmdAnteprima.Text = "Anteprima"
        cmdSalvaOpzioni.Text = "Memorizza opzioni"
        cmdSalvaOpzioni.AutoSize = True
        cmdChiudi.Text = "Chiudi"
        pnlComandi.Dock = DockStyle.Bottom
        pnlComandi.Height = 40
        ' Right-to-left flow puts the first control at the right edge: Chiudi, then Anteprima,
        ' then Memorizza opzioni at the left.
        pnlComandi.FlowDirection = FlowDirection.RightToLeft
        pnlComandi.Controls.AddRange(New Control() {cmdChiudi, cmdAnteprima, cmdSalvaOpzioni})

        Me.Controls.Add(pnlOpzioni)
        Me.Controls.Add(pnlComandi)
        Me.Controls.Add(lblTitolo)
        ' Enter starts Anteprima and Esc closes the form. Inside a multiline text, which accepts
        ' Return, Enter adds a new line instead.
        Me.AcceptButton = cmdAnteprima
        Me.CancelButton = cmdChiudi
    End Sub

    ''' <summary>Una casella legata al parametro pNome (valore memorizzato o pDefault).</summary>
    Protected Function AggiungiOpzione(pNome As String, pTesto As String, pDefault As Boolean) As CheckBox
        Dim lChk As New CheckBox
        lChk.Text = pTesto
        lChk.AutoSize = True
        ' The stored parameter text is turned into a Boolean. A second call with the same name
        ' replaces the dictionary entry, so only the newest box is read and saved.
        lChk.Checked = CBool(mOpzioniStampa.TrovaParametroPerNomeProprietà(pNome, True, pDefault, True).ValoreStringa)
        mCaselle(pNome) = lChk
        pnlOpzioni.Controls.Add(lChk)
        Return lChk
    End Function

    ''' <summary>Un testo legato al parametro pNome (valore memorizzato o pDefault).</summary>
    Protected Function AggiungiTesto(pNome As String, pEtichetta As String, pDefault As String, Optional pMultiriga As Boolean = False) As TextBox
        Dim lLbl As New Label
        lLbl.Text = pEtichetta
        lLbl.AutoSize = True
        Dim lTxt As New TextBox
        lTxt.Width = 480
        lTxt.Multiline = pMultiriga
        If pMultiriga Then
            lTxt.Height = 80
            lTxt.AcceptsReturn = True
            lTxt.ScrollBars = ScrollBars.Vertical
        End If
        lTxt.Text = mOpzioniStampa.TrovaParametroPerNomeProprietà(pNome, True, pDefault, True).ValoreStringa
        mTesti(pNome) = lTxt
        pnlOpzioni.Controls.Add(lLbl)
        pnlOpzioni.Controls.Add(lTxt)
        Return lTxt
    End Function

    ''' <summary>Il valore attuale dell'opzione pNome.</summary>
    Protected Function Opzione(pNome As String) As Boolean
        ' Throws KeyNotFoundException for any name that CreaOpzioni did not add.
        Return mCaselle(pNome).Checked
    End Function

    ''' <summary>Imposta titolo, opzioni e report, lascia aggiungere le opzioni (CreaOpzioni) e mostra la finestra.</summary>
    Protected Sub MostraBase(pTitolo As String, pOpzioniStampa As COpzioniStampa, pReport As CrystalDecisions.CrystalReports.Engine.ReportDocument)
        mOpzioniStampa = pOpzioniStampa
        mReport = pReport
        mOpzioniStampa.Report = pReport
        Me.Text = pTitolo
        lblTitolo.Text = pTitolo
        ' CreaOpzioni runs after the options and the report are set, so the derived forms'
        ' AggiungiOpzione calls find mOpzioniStampa. ShowDialog then blocks until the form closes.
        CreaOpzioni()
        Me.ShowDialog()
    End Sub

    ''' <summary>Aggiunge le opzioni proprie della stampa.</summary>
    Protected Overridable Sub CreaOpzioni()
    End Sub

    ''' <summary>Mette i dati nelle tabelle del report; False se non c'è niente da stampare.</summary>
    Protected Overridable Function PreparaReport() As Boolean
        Return True
    End Function

    ''' <summary>Copia le opzioni nei parametri; con pSalvaNelDB le memorizza.</summary>
    Public Function ApplicaOpzioni(pSalvaNelDB As Boolean) As Boolean
        ' The parameters are updated even without saving, so PreparaReport and ApplicaAlReport see
        ' the current choices. With pSalvaNelDB False the result is always True.
        For Each lCoppia In mCaselle
            mOpzioniStampa.TrovaParametroPerNomeProprietà(lCoppia.Key, True, False, True).ValoreStringa = CStr(lCoppia.Value.Checked)
        Next
        For Each lCoppia In mTesti
            mOpzioniStampa.TrovaParametroPerNomeProprietà(lCoppia.Key, True, "", True).ValoreStringa = lCoppia.Value.Text
        Next
        If pSalvaNelDB Then
            If mOpzioniStampa.Persisti(True, False, False, Nothing, False, True, True) = SqlRisultato.srOk Then
                MSMsgBox("Opzioni di stampa memorizzate correttamente", Me, MsgBoxStyle.Information, Nothing)
            Else
                MSMsgBox("Errore nella memorizzazione delle opzioni di stampa" & vbCrLf & mOpzioniStampa.GestoreDb.UltimoMessaggioErrore, Me, MsgBoxStyle.Exclamation, Nothing)
                ' Returns False only when saving fails, after the error message with the
                ' database's last error has been shown.
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>La riga d'intestazione dello studio (e del condominio se dato) nel sottoreport delle intestazioni.</summary>
    Protected Sub ImpostaIntestazione(Optional pCondominio As CCondominio = Nothing, Optional pEsercizio As CEsercizio = Nothing)
        Dim lIntestazioni As New List(Of CCR_Item1)
        ' The studio row always comes first. The condominio row is added only when a condominio is
        ' given, so a call without arguments prints the studio alone.
        lIntestazioni.Add(CR_InizializzaIntestazione(mOpzioniStampa, Nothing, Nothing, MainInstaller.AnagraficaStudio, False, Nothing))
        If AssignedAndSet(pCondominio) Then
            lIntestazioni.Add(CR_InizializzaIntestazione(mOpzioniStampa, pCondominio, Nothing, Nothing, False, pEsercizio))
        End If
        mReport.OpenSubreport("rptIntestazione.rpt").Database.Tables("intestazioni").SetDataSource(lIntestazioni)
    End Sub

    Private Sub cmdAnteprima_Click(sender As Object, e As EventArgs) Handles cmdAnteprima.Click
        ' Options are applied first so that PreparaReport reads the values on screen, not the
        ' stored ones.
        If Not ApplicaOpzioni(False) Then Exit Sub
        Me.Cursor = Cursors.WaitCursor
        Try
            ' The form closes only after the viewer has been given the report. With no data it
            ' stays open so the options can be changed. The Finally block restores the cursor even
            ' if preparation throws.
            If PreparaReport() Then
                mOpzioniStampa.ApplicaAlReport(mReport, FunzioniEStampeBralaTix.eLingua.Italiano)
                Dim lViewer As New frmCRViewer
                lViewer.MostraReport(mReport, mOpzioniStampa)
                Me.Close()
            Else
                MSMsgBox("Nessun dato da stampare...", Me, MsgBoxStyle.Exclamation, Nothing)
            End If
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub cmdSalvaOpzioni_Click(sender As Object, e As EventArgs) Handles cmdSalvaOpzioni.Click
        ' The result is not needed here, because ApplicaOpzioni already shows the success or error
        ' message.
        ApplicaOpzioni(True)
    End Sub

    Private Sub cmdChiudi_Click(sender As Object, e As EventArgs) Handles cmdChiudi.Click
        Me.Close()
    End Sub

End Class
