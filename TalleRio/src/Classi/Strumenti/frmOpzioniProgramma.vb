''' <summary>
''' The program options: the settings of the whole archive (program parameters) and those of this workstation
''' (local parameters), kept as system parameters, so they last after a restart; from here also the smartcard
''' settings and the exceptions. On OK the parameters are saved and read again (AggiornaOpzioniProgramma).
''' </summary>
Public Class frmOpzioniProgramma
    Inherits Form

    ''' <summary>
    ''' The type picks both the editing control and which Valore... property of the parameter is
    ''' read and written.
    ''' </summary>
    Private Enum eTipoOpzione
        Booleano
        Testo
        Numero
        Cartella
    End Enum

    ''' <summary>One option: where it is kept and the control that edits it.</summary>
    Private Class COpzione
        ''' <summary>
        ''' True reads the parameter through MainInstaller.GetParametroLocale (this workstation),
        ''' False through GetParametroProgramma (the archive).
        ''' </summary>
        Public Locale As Boolean
        Public SottoGruppo As String
        Public Proprietà As String
        Public Tipo As eTipoOpzione
        ''' <summary>
        ''' CheckBox for Booleano, NumericUpDown for Numero, TextBox otherwise; SalvaOpzioni casts
        ''' on this pairing.
        ''' </summary>
        Public Controllo As Control
        ''' <summary>
        ''' May be Nothing: the control then shows an empty default and SalvaOpzioni skips the
        ''' option.
        ''' </summary>
        Public Parametro As CParametroSistema
    End Class

    Private mOpzioni As New List(Of COpzione)
    Private tabOpzioni As New TabControl
    Private WithEvents cmdOK As New Button
    Private WithEvents cmdAnnulla As New Button
    Private WithEvents cmdSmartcard As New Button
    Private WithEvents cmdEccezioni As New Button

    Public Sub New()
        Text = "Opzioni del programma"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(620, 470)
        tabOpzioni.SetBounds(8, 8, 604, 414)
        Controls.Add(tabOpzioni)

        Dim lGenerale As TabPage = AggiungiPagina("Archivio")
        ' Passed ByRef so each AggiungiOpzione moves it down by 30; it starts again at 12 for the
        ' second page.
        Dim lY As Integer = 12
        AggiungiOpzione(lGenerale, lY, False, "Contabilità", "InvertiSegno", eTipoOpzione.Booleano, "Inverti il segno degli importi")
        AggiungiOpzione(lGenerale, lY, False, "Contabilità", "PiùDecimaliNelSaldoIniziale", eTipoOpzione.Booleano, "Più decimali nel saldo iniziale")
        AggiungiOpzione(lGenerale, lY, False, "UI", "ConcatenaInternoSubalterno", eTipoOpzione.Booleano, "Unisci interno e subalterno nei riferimenti")
        AggiungiOpzione(lGenerale, lY, False, "UI", "SeparatoreInternoSubalterno", eTipoOpzione.Testo, "Separatore interno / subalterno")
        AggiungiOpzione(lGenerale, lY, False, "UI", "IncludiCodiceInRiferimentoUI", eTipoOpzione.Booleano, "Includi il codice nel riferimento dell'unità")
        AggiungiOpzione(lGenerale, lY, False, "Indirizzo", "PrecedenzaLocalità", eTipoOpzione.Booleano, "Negli indirizzi la località precede il comune")
        AggiungiOpzione(lGenerale, lY, False, "Stampe", "CriterioBilancioInOrdinamentoPerPrimaUI", eTipoOpzione.Booleano, "Ordina per criterio di bilancio della prima unità")
        AggiungiOpzione(lGenerale, lY, False, "ModuloOnline", "UsaVecchiaVersione", eTipoOpzione.Booleano, "Usa la vecchia versione del sito condominiale")

        Dim lPostazione As TabPage = AggiungiPagina("Postazione")
        lY = 12
        AggiungiOpzione(lPostazione, lY, True, "Interfaccia", "NascondiPulsanteResiduiBarraPrincipale", eTipoOpzione.Booleano, "Nascondi il pulsante dei residui nella barra principale")
        AggiungiOpzione(lPostazione, lY, True, "Interfaccia", "AvvisoChiusuraProgramma", eTipoOpzione.Booleano, "Chiedi conferma alla chiusura del programma")
        AggiungiOpzione(lPostazione, lY, True, "Cartelle", "CartellaCondivisa", eTipoOpzione.Cartella, "Cartella condivisa")
        AggiungiOpzione(lPostazione, lY, True, "Cartelle", "EsportaPDFExcelWord", eTipoOpzione.Cartella, "Cartella delle esportazioni")
        AggiungiOpzione(lPostazione, lY, True, "Cartelle", "Utenze", eTipoOpzione.Cartella, "Cartella delle utenze")
        AggiungiOpzione(lPostazione, lY, True, "Backup", "GiorniOnline", eTipoOpzione.Numero, "Giorni tra due backup remoti")
        AggiungiOpzione(lPostazione, lY, True, "Backup", "NessunaConfermaOnline", eTipoOpzione.Booleano, "Backup remoto senza conferma")
        AggiungiOpzione(lPostazione, lY, True, "Performance", "VariazionePercentualeCache", eTipoOpzione.Numero, "Variazione percentuale della cache")
        AggiungiOpzione(lPostazione, lY, True, "Debug", "Abilita", eTipoOpzione.Booleano, "Abilita il debug")
        AggiungiOpzione(lPostazione, lY, True, "Debug", "LogCache", eTipoOpzione.Booleano, "Scrivi il log della cache")

        cmdSmartcard.Text = "Smartcard..." : cmdSmartcard.SetBounds(8, 432, 100, 28)
        cmdEccezioni.Text = "Eccezioni..." : cmdEccezioni.SetBounds(114, 432, 100, 28)
        cmdOK.Text = "OK" : cmdOK.SetBounds(456, 432, 75, 28)
        ' Cancel closes through its DialogResult without saving; OK has none, so it closes only
        ' from cmdOK_Click after a good save.
        cmdAnnulla.Text = "Annulla" : cmdAnnulla.SetBounds(537, 432, 75, 28) : cmdAnnulla.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {cmdSmartcard, cmdEccezioni, cmdOK, cmdAnnulla})
        AcceptButton = cmdOK
        CancelButton = cmdAnnulla
    End Sub

    Private Function AggiungiPagina(pTitolo As String) As TabPage
        Dim lPagina As New TabPage(pTitolo)
        ' Keeps rows past the page's bottom edge reachable when more options are added.
        lPagina.AutoScroll = True
        tabOpzioni.TabPages.Add(lPagina)
        Return lPagina
    End Function

    Private Sub AggiungiOpzione(pPagina As TabPage, ByRef pY As Integer, pLocale As Boolean, pSottoGruppo As String, pProprietà As String, pTipo As eTipoOpzione, pDescrizione As String)
        Dim lOpzione As New COpzione With {.Locale = pLocale, .SottoGruppo = pSottoGruppo, .Proprietà = pProprietà, .Tipo = pTipo}
        lOpzione.Parametro = If(pLocale, MainInstaller.GetParametroLocale(pSottoGruppo, pProprietà, True, False), GetParametroProgramma(pSottoGruppo, pProprietà, True))
        Select Case pTipo
            Case eTipoOpzione.Booleano
                Dim lCheck As New CheckBox With {.Text = pDescrizione, .Location = New Point(12, pY), .Width = 560}
                ' A missing parameter shows as unchecked.
                lCheck.Checked = lOpzione.Parametro IsNot Nothing AndAlso lOpzione.Parametro.ValoreBooleano
                lOpzione.Controllo = lCheck
                pPagina.Controls.Add(lCheck)
            Case Else
                pPagina.Controls.Add(New Label With {.Text = pDescrizione, .Location = New Point(12, pY + 3), .Width = 250})
                If pTipo = eTipoOpzione.Numero Then
                    Dim lNumero As New NumericUpDown With {.Location = New Point(270, pY), .Width = 90, .Minimum = 0, .Maximum = 100000}
                    ' Clamped because a NumericUpDown rejects values outside Minimum and Maximum:
                    ' a stored 250000 shows as 100000, -3 as 0.
                    If lOpzione.Parametro IsNot Nothing Then lNumero.Value = CDec(Math.Max(0, Math.Min(100000, lOpzione.Parametro.ValoreNumerico)))
                    lOpzione.Controllo = lNumero
                    pPagina.Controls.Add(lNumero)
                Else
                    ' Folder boxes are 30 px narrower to leave room for the "..." button: 270 +
                    ' 272 = 542, and the button starts at 546.
                    Dim lTesto As New TextBox With {.Location = New Point(270, pY), .Width = If(pTipo = eTipoOpzione.Cartella, 272, 302)}
                    ' Folders use ValorePath and text uses ValoreStringa, the same properties
                    ' SalvaOpzioni writes back.
                    If lOpzione.Parametro IsNot Nothing Then lTesto.Text = If(pTipo = eTipoOpzione.Cartella, lOpzione.Parametro.ValorePath, lOpzione.Parametro.ValoreStringa)
                    lOpzione.Controllo = lTesto
                    pPagina.Controls.Add(lTesto)
                    If pTipo = eTipoOpzione.Cartella Then
                        Dim lSfoglia As New Button With {.Text = "...", .Location = New Point(546, pY - 1), .Width = 26, .Tag = lTesto}
                        AddHandler lSfoglia.Click, AddressOf SfogliaCartella_Click
                        pPagina.Controls.Add(lSfoglia)
                    End If
                End If
        End Select
        mOpzioni.Add(lOpzione)
        pY += 30
    End Sub

    Private Sub SfogliaCartella_Click(sender As Object, e As EventArgs)
        Dim lTesto As TextBox = CType(CType(sender, Button).Tag, TextBox)
        Using lDialogo As New FolderBrowserDialog
            ' Opens the folder browser on the path already typed.
            If lTesto.Text <> "" Then lDialogo.SelectedPath = lTesto.Text
            If lDialogo.ShowDialog(Me) = DialogResult.OK Then lTesto.Text = lDialogo.SelectedPath
        End Using
    End Sub

    ''' <summary>Saves every changed option; False when one can't be saved.</summary>
    Public Function SalvaOpzioni() As Boolean
        Dim lOk As Boolean = True
        For Each lOpzione As COpzione In mOpzioni
            If lOpzione.Parametro Is Nothing Then Continue For
            Select Case lOpzione.Tipo
                Case eTipoOpzione.Booleano
                    lOpzione.Parametro.ValoreBooleano = CType(lOpzione.Controllo, CheckBox).Checked
                Case eTipoOpzione.Numero
                    lOpzione.Parametro.ValoreNumerico = CDbl(CType(lOpzione.Controllo, NumericUpDown).Value)
                Case eTipoOpzione.Cartella
                    ' Folder paths are trimmed, while plain text is stored exactly as typed.
                    lOpzione.Parametro.ValorePath = CType(lOpzione.Controllo, TextBox).Text.Trim
                Case eTipoOpzione.Testo
                    lOpzione.Parametro.ValoreStringa = CType(lOpzione.Controllo, TextBox).Text
            End Select
            ' Only parameters whose State left psNoModificato are written.
            If lOpzione.Parametro.State <> PerState.psNoModificato Then
                ' Only srErroreGenerico counts as failure, and the loop goes on, so the remaining
                ' options are still saved.
                If lOpzione.Parametro.Persisti(True, False) = SqlRisultato.srErroreGenerico Then lOk = False
            End If
        Next
        ' Runs even after a failure, so the program reloads whatever did get saved.
        AggiornaOpzioniProgramma()
        Return lOk
    End Function

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        If Not SalvaOpzioni() Then
            MSMsgBox("Alcune opzioni non sono state salvate" & vbCrLf & MainDB.UltimoMessaggioErrore, Me, MsgBoxStyle.Exclamation, Nothing)
            ' The dialog stays open so the user can try saving again or cancel.
            Exit Sub
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub cmdSmartcard_Click(sender As Object, e As EventArgs) Handles cmdSmartcard.Click
        Dim lSmartCards As New CSmartCards
        ' Smartcards are reloaded only when the modal editor reports True.
        If lSmartCards.RichiamaModificaModale(Me, Nothing) Then MainSmartcard.Ricarica()
    End Sub

    Private Sub cmdEccezioni_Click(sender As Object, e As EventArgs) Handles cmdEccezioni.Click
        Dim lEccezioni As New CPerCollection(True, Nothing, MainDB)
        lEccezioni.CaricaElementi(GetType(CEccezione), "Eccezioni", False, TipoCaricamentoFigli.Delegato)
        lEccezioni.Carica()
        ' Unlike the maintenance panel, this list gets this dialog among CreaForm's arguments.
        MainController.CreaForm(lEccezioni, Nothing, sender, Nothing, Nothing, Me, Nothing, False, True)
    End Sub

End Class
