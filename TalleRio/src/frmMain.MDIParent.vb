' Manages the main window's appearance and its startup duties. Ctrl+M toggles a fixed set of
' toolbar buttons and menu items between shown and hidden. Two labels and the title bar are
' rebuilt from the default condominium, the database location, the license state and the logged-in
' user. A one-time install of the WebView2 runtime on each machine is recorded as a system
' parameter so that it is not offered again. Named-pipe messages are deserialized and handed to
' the UI thread, which opens the records of the people they list.
Imports System.Drawing.Printing
Imports System.Management

Imports System.Drawing
Imports CrystalDecisions.Shared
Imports CrystalDecisions.[ReportSource]
Imports CrystalDecisions.CrystalReports.Engine
Imports System.IO
Imports System.Data.SqlClient
Imports PdfSharp
Imports PdfSharp.Pdf

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' WithEvents lets Handles clauses attach event handlers to these controls; most of them are
    ''' among the controls the Ctrl+M shortcut shows or hides.
    ''' </summary>
    Friend WithEvents cmdCatalogo As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdCatalogoTesti As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdTest As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdImporta As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdSinteg As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmdVotazioni As System.Windows.Forms.ToolStripButton
    Friend WithEvents mnuCSV_ImportaFatture As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFixPatch As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAllegati_SeparatoreArxivar As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuArxivar As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmdTest2 As System.Windows.Forms.ToolStripButton
    Friend WithEvents mnuModelliAvvisi As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmdModelliAvvisi As System.Windows.Forms.ToolStripButton
    Friend WithEvents mnuCLPC_SeparatoreStatistiche As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuCLPC_StatisticheFileTelematici As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuImportaCassettoFiscaleDaAdE As System.Windows.Forms.ToolStripMenuItem

#Region "Shortcuts"
    ''' <summary>
    ''' Each listed control's Visible is inverted rather than set, so a second Ctrl+M restores the
    ''' previous layout; a control whose Visible was changed elsewhere ends up out of step with the
    ''' rest.
    ''' </summary>
    Private Sub frmMain_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' Chr turns the key code into a character, e.g. Keys.M is 77, Chr(77) gives "M", and UCase
        ' matches it; e.Control requires Ctrl to be held at the time the key is released.
        If UCase(Chr(e.KeyCode)) = "M" And e.Control Then
            cmdImporta.Visible = Not cmdImporta.Visible
            cmdCatalogo.Visible = Not cmdCatalogo.Visible
            cmdCatalogoTesti.Visible = Not cmdCatalogoTesti.Visible
            cmdTest.Visible = Not cmdTest.Visible
            cmdTest2.Visible = Not cmdTest2.Visible
            mnuFixPatch.Visible = Not mnuFixPatch.Visible
            ' With IsAlvevik or IsSolbetro set this is always True, so cmdSinteg stays visible
            ' and the shortcut cannot hide it.
            cmdSinteg.Visible = Not cmdSinteg.Visible Or MainInstaller.AnagraficaStudio.IsAlvevik Or MainInstaller.AnagraficaStudio.IsSolbetro
            mnuArxivar.Visible = Not mnuArxivar.Visible
            mnuAllegati_SeparatoreArxivar.Visible = Not mnuAllegati_SeparatoreArxivar.Visible
            mnuBackupDati_FileTesto.Visible = Not mnuBackupDati_FileTesto.Visible
            mnuModelliAvvisi.Visible = Not mnuModelliAvvisi.Visible
            cmdModelliAvvisi.Visible = Not cmdModelliAvvisi.Visible
            mnuCLPC_SeparatoreStatistiche.Visible = Not mnuCLPC_SeparatoreStatistiche.Visible
            mnuCLPC_StatisticheFileTelematici.Visible = Not mnuCLPC_StatisticheFileTelematici.Visible
            mnuImportaCassettoFiscaleDaAdE.Visible = Not mnuImportaCassettoFiscaleDaAdE.Visible
            ' While MainController.IsDebugging() is true the result is always True, so the
            ' shortcut hides this label only outside a debugging session.
            lblGestoreServizi.Visible = Not lblGestoreServizi.Visible OrElse MainController.IsDebugging()
            cmdVotazioni.Visible = Not cmdVotazioni.Visible
            mnuConvertiBaioXml.Visible = Not mnuConvertiBaioXml.Visible
            cmbRappresentanteFiscale.Visible = Not cmbRappresentanteFiscale.Visible
            cmdAnnullaRappresentanteFiscale.Visible = Not cmdAnnullaRappresentanteFiscale.Visible
            mnuRiepilogoInviiCLPC.Visible = Not mnuRiepilogoInviiCLPC.Visible
            mnuRiepilogoInviiCU.Visible = Not mnuRiepilogoInviiCU.Visible
            mnuFiscali_DURC_Download.Visible = Not mnuFiscali_DURC_Download.Visible
            mnuAA6_CreaFileTelematico.Visible = Not mnuAA6_CreaFileTelematico.Visible
            mnuAA6_SeparatoreCreaFileTelematico.Visible = Not mnuAA6_SeparatoreCreaFileTelematico.Visible
            ToolStripMenuItem33.Visible = Not ToolStripMenuItem33.Visible
            mnuImportaMunifex.Visible = Not mnuImportaMunifex.Visible
            mnuImportaSfera.Visible = Not mnuImportaSfera.Visible
            mnuImportaPIGC.Visible = Not mnuImportaPIGC.Visible
            cmdImportaCityCloud.Visible = Not cmdImportaCityCloud.Visible
            cmdImportaCityUp.Visible = Not cmdImportaCityUp.Visible
            mnuImportaBuffetti_ElaboraSQL.Visible = Not mnuImportaBuffetti_ElaboraSQL.Visible
            mnuImportaGestionaleCondominioCloud.Visible = Not mnuImportaGestionaleCondominioCloud.Visible
            mnuCSV_ImportaFatture.Visible = Not mnuCSV_ImportaFatture.Visible
            mnuSmartSupportDylog_MenuAssistenza.Visible = Not mnuSmartSupportDylog_MenuAssistenza.Visible
            mnuSmartSupportDylog_MenuProdotto.Visible = Not mnuSmartSupportDylog_MenuProdotto.Visible
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Shows a fixed placeholder text when no default condominium is assigned; otherwise shows its
    ''' name and fiscal code.
    ''' </summary>
    Public Sub AggiornaLblCondominioDefault()
        Dim strTitolo As String = "Nessun condominio default impostato"
        If AssignedAndSet(gCondominioDefault) Then
            strTitolo = "Cond. default: " & gCondominioDefault.Nome & " - c.f. " & gCondominioDefault.CodiceFiscale
        End If
        lblCondominioDefaultInferiore.Text = strTitolo
    End Sub

    ''' <summary>
    ''' Builds the caption by joining the parts with " - ". For example, database "dati" on path srv
    ''' with port 1433 gives: Archivio "dati" su srv(1433). There is no space before the
    ''' parenthesis.
    ''' </summary>
    Public Sub AggiornaTitoloFormMain()
        Dim strTitolo As String = MainInstaller.Applicazione_GetNome() & " - " &
                                                  "Archivio " &
                                                  """" & MainDB.DBName & """" &
                                                  " su " & MainDB.DbPath & "(" & MainDB.DBPort & ")"
        Dim lic As CGestoreServizi_LicenzaGeCo = MainGestoreServizi.GetLicenzaGeCo

        ' The False argument is passed through to CreaDescrizioneLunga unchanged; its effect
        ' depends on that method.
        strTitolo &= " - " & lic.CreaDescrizioneLunga(False)
        strTitolo &= " - " &
                                                "Utente connesso: " & MainController.LinkUtenteCorrente.GetUsernameNonVuoto &
                                                " (" & MainController.LinkUtenteCorrente.LinkAnagrafica.RagioneSociale & ")"
        Me.Text = strTitolo
        ' The license label is then overwritten in priority order. A demo license wins regardless
        ' of the workstation. A usable workstation with a usable fee shows as active. A usable
        ' workstation without the fee shows yellow. Anything else shows red.
        Dim post As CGestoreServizi_LicenzaGeCo_Postazione = lic.GetPostazioneAttuale
        If lic.IsLicenzaDemo Then
            strTitolo = "Licenza DEMO"
            lblStatoLicenza.BackColor = Color.Transparent
        ElseIf post.IsUsabile Then
            If lic.GetCanone.IsUsabile Then
                strTitolo = "Licenza attiva"
                lblStatoLicenza.BackColor = Color.Transparent
            Else
                strTitolo = "Assistenza non attiva"
                lblStatoLicenza.BackColor = Color.Yellow
            End If
        Else
            strTitolo = "Licenza NON attiva"
            lblStatoLicenza.BackColor = Color.Red
        End If

        lblStatoLicenza.Text = strTitolo

    End Sub

    ''' <summary>
    ''' Runs at most once per machine in the normal case. The system parameter keyed by group, the
    ''' machine code as subgroup, and description marks that the step is done, and its presence
    ''' skips everything.
    ''' </summary>
    Public Sub PatchInstallaRuntimeWebClient2()
        Dim postazione As CGestoreServizi_LicenzaGeCo_Postazione = MainGestoreServizi.GetLicenzaGeCo.GetPostazioneAttuale
        Dim gruppo As String = "Patch postazione"
        Dim sottogruppo As String = postazione.CodiceMacchina
        Dim descrizione As String = "Installazione runtime WebClient2"
        Dim pst As CParametroSistema = Nothing
        ' Finds any existing marker for this machine; if more than one row matches, the first
        ' loaded row is taken.
        With New CPerCollection(GetType(CParametroSistema))
            .ListaCondizioni.AggiungiFiltro(, "gruppo", , MainDB.SqlString(gruppo))
            .ListaCondizioni.AggiungiFiltro(, "sotto_gruppo", , MainDB.SqlString(sottogruppo))
            .ListaCondizioni.AggiungiFiltro(, "descrizione", , MainDB.SqlString(descrizione))
            .Carica()
            If .Count > 0 Then
                pst = .Item(0)
            End If
        End With
        ' With no marker, the user is told first, then the setup executable in the application
        ' folder is run.
        If Not AssignedAndSet(pst) Then
            MSMsgBox("Installazione aggiornamento" & vbCrLf & vbCrLf &
                     "Verifica presenza componente Microsoft - WebClient2, premere OK per continuare", , MsgBoxStyle.Information)
            pst = New CParametroSistema
            pst.Gruppo = gruppo
            pst.SottoGruppo = postazione.CodiceMacchina
            pst.Descrizione = descrizione
            Dim nTaskId As Integer = MSShell_Esegui(MainInstaller().Applicazione_GetPath & "\MicrosoftEdgeWebview2Setup.exe", True)
            ' A return value of 0 is treated as success and saves the marker. Any other value asks
            ' the user what to do.
            If nTaskId = 0 Then
                pst.Persisti()
            Else
                ' Answering No saves the marker anyway, so the install is never offered again on
                ' this machine. Answering Yes leaves it unsaved, so the next call of this method
                ' repeats the whole attempt.
                If MSMsgBox("Installazione runtime WebClient2 non completata, si desidera tentare di nuovo l'installazione al prossimo avvio di " & MainInstaller().Applicazione_GetNome & "?" & vbCrLf & vbCrLf &
                            "Attenzione: rispondendo NO sarà necessario installare manualmente questo aggiornamento Microsoft altrimenti alcune funzionalità (ad esempio la verifica del cassetto fiscale) potrebbero non funzionare correttamente.", , MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = vbNo Then
                    pst.Persisti()
                End If
            End If
        End If
    End Sub

#Region "NamedPipes MessaggiTray Geco"

    ''' <summary>
    ''' Opens one record per person listed in the call data; an empty list opens nothing.
    ''' </summary>
    Public Sub MainNamedPipes_ApriListaUI(pDato As MessaggiTrayGeco.ClassiDati.CDatiRicezioneChiamataVoip)
        For Each aDatoAnagrafica As MessaggiTrayGeco.ClassiDati.CDatiRicezioneChiamataAnagrafica In pDato.Anagrafiche
            MainNamedPipes_ApriListaUI(aDatoAnagrafica.IdAnagrafica)
        Next
    End Sub

    ''' <summary>
    ''' Loads the person by id and does nothing when no row is found.
    ''' </summary>
    Public Sub MainNamedPipes_ApriListaUI(pIdAnagrafica As Integer)
        Dim ana As CAnagrafica
        ana = MainDB.CaricaOggettoDaCampoNumerico(GetType(CAnagrafica), "id", pIdAnagrafica)
        If ana IsNot Nothing Then
            ' A fresh property-unit object with this person added as a nominee is used as a probe:
            ' if it ends up with details, the unit editor opens instead of the person editor.
            Dim uu As New CUnitàImmobiliari
            uu.Nominativi.AggiungiNuovo(ana)
            If uu.Dettagli.Count > 0 Then
                uu.RichiamaModifica()
                ' Returning here keeps the person editor from also opening after the unit editor.
                Exit Sub
            End If
            ana.RichiamaModifica()
        End If
    End Sub

    ''' <summary>
    ''' Only the ApriListaAnagraficaUI action is handled. Other actions, bad JSON, or exceptions
    ''' from the opened editors are swallowed; Stop breaks into the debugger only while debugging.
    ''' </summary>
    Private Sub MainNamedPipes_RicezioneMessaggio(pMessaggio As MessaggiTrayGeco.CMessaggioNamedPipesBase)
        Try
            Select Case pMessaggio.Action
                Case MessaggiTrayGeco.TipoMessaggioEnum.ApriListaAnagraficaUI
                    Dim dd = Newtonsoft.Json.JsonConvert.DeserializeObject(Of MessaggiTrayGeco.ClassiDati.CDatiRicezioneChiamataVoip)(pMessaggio.Dati)
                    ' Invoke runs the call on the thread that owns the form, which Windows Forms
                    ' requires for touching controls, whichever thread delivered the message. It
                    ' also blocks until the editor call returns.
                    Me.Invoke(Sub() MainNamedPipes_ApriListaUI(dd))
                Case Else
                    If MainController.IsDebugging Then
                        Stop

                    End If
            End Select
        Catch ex As Exception
            If MainController.IsDebugging Then
                Stop

            End If
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' The configured colour is applied only when it is non-empty; ColorTranslator.FromHtml accepts
    ''' forms such as "#RRGGBB" or a named colour. It is set on the MdiClient because that control
    ''' fills the MDI area behind the child forms.
    ''' </summary>
    Public Sub CaricaSfondo(pFile As String)
        If gConfigurazioneVersione.File.ColoreBackground <> "" Then
            For Each ctr As Control In Controls
                If TypeOf ctr Is MdiClient Then
                    ctr.BackColor = ColorTranslator.FromHtml(gConfigurazioneVersione.File.ColoreBackground)
                End If
            Next
        End If
        ' Image.FromFile throws if the file is missing or is not an image, and it keeps the file
        ' locked until the image is disposed.
        BackgroundImage = Image.FromFile(pFile)
    End Sub

End Class
