Imports System.IO
Imports System.Xml

''' <summary>
''' Base of the program's installer (CMSInstaller): where the program and its edition live, the staged installation
''' run at every start (CompletaInstallazione → DoCompletaInstallazione → EseguiInstallazioneAFasi), the structure
''' update of the archive and the version history. The stage reached is kept in the XML ini (SoldeRia node,
''' Progresso_Installazione attribute) and the connection parameters in the same node.
''' </summary>
Public MustInherit Class CBaseInstaller

    Public Const NODO_INI As String = "SoldeRia"
    Public Const ATTR_PROGRESSO As String = "Progresso_Installazione"
    Public Const ATTR_DB_SERVER As String = "DB_Server"
    Public Const ATTR_DB_PORTA As String = "DB_Porta"
    Public Const ATTR_DB_NOME As String = "DB_Nome"
    Public Const ATTR_DB_UTENTE As String = "DB_Utente"
    Public Const ATTR_DB_PASSWORD As String = "DB_Password"

    Public Sub New()
        ' The edition's configuration is filled at start-up from its JSON file (frmMain_Load).
        If gConfigurazioneVersione Is Nothing Then gConfigurazioneVersione = New CConfigurazioneVersione
    End Sub

    ''' <summary>Set when start-up is stopped on purpose: the program then closes without its close chain's questions.</summary>
    Public Property EsecuzioneApplicazioneAnnullata As Boolean = False

    ''' <summary>The last message of the installation, shown by frmMain when start-up fails.</summary>
    Public Property UltimoMessaggio As String = ""

    ''' <summary>True while the classes' structures are being checked and built (element constructors skip their caches).</summary>
    Public Property InizializzazioneModelliClassiInCorso As Boolean = False

#Region "Sovrascritti dall'installatore del programma"
    Public MustOverride Sub DoCompletaInstallazione(Sender As Object, ByVal vCheckList As CheckedListBox, ByVal vLabel As Label, ByVal vProgressbar As ProgressBar)
    Public MustOverride Function EseguiPatchPostCaricamentoDati(ByVal vForzaGiaEseguiti As Boolean, ByVal vCheckList As CheckedListBox, ByVal vLabel As Label) As Object
    Public MustOverride Function InizializzaCollezioniGlobali(ByVal vGestoreDb As CGestoreDB) As Boolean
    Public MustOverride Function InizializzaUtenti(ByVal vCheckList As CheckedListBox, ByVal vLabel As Label, ByVal vProgressBar As ProgressBar) As Boolean
    Public MustOverride Function CreaECaricaParametriDiVersione() As CParametriDiVersione
    Public MustOverride Function GetParametroLocale(pSottoGruppo As String, pProprietà As String, Optional pCreaSeMancante As Boolean = True, Optional vSalvaSubito As Boolean = False) As CParametroSistema
#End Region

#Region "Percorsi e nome"
    ''' <summary>Folder of the program's executable.</summary>
    Public Function Applicazione_GetPath() As String
        Return System.Windows.Forms.Application.StartupPath
    End Function

    ''' <summary>The program's folder, as the older code names it.</summary>
    Public ReadOnly Property RegPathApplicazione As String
        Get
            Return Applicazione_GetPath()
        End Get
    End Property

    ''' <summary>Folder of the edition: configuration file (configurazione.json) and icons Logo16/32/48.ico.</summary>
    Public Function Applicazione_GetPath_Versione() As String
        Return Path.Combine(Path.Combine(Applicazione_GetPath(), "data"), "versione")
    End Function

    ''' <summary>The edition's name from the configuration file, or the product name before it is read.</summary>
    Public Function Applicazione_GetNome() As String
        Dim lNome As String = ""
        If gConfigurazioneVersione IsNot Nothing AndAlso gConfigurazioneVersione.File IsNot Nothing Then lNome = gConfigurazioneVersione.File.Nome
        If lNome = "" Then lNome = My.Application.Info.ProductName
        Return lNome
    End Function

    ''' <summary>The edition's small icon (Logo16.ico), loaded at start-up.</summary>
    Public Function Applicazione_GetIcona16() As Icon
        Return gConfigurazioneVersione.Logo16
    End Function
#End Region

#Region "Versione"
    Private fParametriDiVersione As CParametriDiVersione

    ''' <summary>Version history of the archive, loaded on first use.</summary>
    Public Property ParametriDiVersione As CParametriDiVersione
        Get
            If fParametriDiVersione Is Nothing Then
                fParametriDiVersione = CreaECaricaParametriDiVersione()
                If fParametriDiVersione Is Nothing Then fParametriDiVersione = New CParametriDiVersione
            End If
            Return fParametriDiVersione
        End Get
        Set(value As CParametriDiVersione)
            fParametriDiVersione = value
        End Set
    End Property
#End Region

#Region "Installazione a fasi"
    ''' <summary>
    ''' Runs the whole installation (from the first stage, or from the stage an interrupted run reached) showing its
    ''' progress. Returns True when the archive is ready.
    ''' </summary>
    Public Function CompletaInstallazione() As Boolean
        Dim lProcedura As New CPerProcedura(Me)
        lProcedura.Nome = "Completa installazione"
        lProcedura.ListaParametri("Start") = InstallStep.Inizio
        lProcedura.ListaParametri("End") = InstallStep.Completata
        lProcedura.Risultato = False

        Dim lForm As New frmInstallazione
        lForm.Text = Applicazione_GetNome()
        lForm.Show()
        System.Windows.Forms.Application.DoEvents()
        Try
            DoCompletaInstallazione(lProcedura, lForm.chkFasi, lForm.lblFase, lForm.pbFasi)
        Catch ex As Exception
            UltimoMessaggio = "Errore durante l'installazione: " & ex.Message
            MainController.ScriviLog(TipoLog.Errore, "CompletaInstallazione", ex.Message, ex.StackTrace, ex)
            lProcedura.Risultato = False
        Finally
            lForm.Close()
        End Try
        Return lProcedura.Risultato
    End Function

    ''' <summary>
    ''' Runs the stages from pDa to pA. Every stage is recorded in the XML ini before it starts, so an interrupted run
    ''' resumes from it; from pStepMSDB on the system DB manager is needed and is set up first. Returns False, with
    ''' UltimoMessaggio set, at the first stage that fails.
    ''' </summary>
    Public Function EseguiInstallazioneAFasi(Sender As Object, pDa As InstallStep, pA As InstallStep, pStepMSDB As InstallStep,
                                             vCheckList As CheckedListBox, vLabel As Label, vProgressBar As ProgressBar) As Boolean
        If vProgressBar IsNot Nothing Then
            vProgressBar.Minimum = 0
            vProgressBar.Maximum = Math.Max(CInt(pA) - CInt(pDa) + 1, 1)
            vProgressBar.Value = 0
        End If
        ' Stages before the connection are always run again: they only set up the DB managers in memory.
        If pDa > InstallStep.Inizio AndAlso pDa > InstallStep.ConnessioneDB Then
            For lFase As InstallStep = InstallStep.ParametriConnessione To InstallStep.ConnessioneDB
                If Not EseguiFase(lFase, vCheckList, vLabel, vProgressBar) Then Return False
            Next
            If pDa > pStepMSDB Then
                If Not EseguiFase(pStepMSDB, vCheckList, vLabel, vProgressBar) Then Return False
            End If
        End If
        For lFase As InstallStep = pDa To pA
            SalvaProgressoInstallazione(lFase)
            If Not EseguiFase(lFase, vCheckList, vLabel, vProgressBar) Then Return False
            If vProgressBar IsNot Nothing Then vProgressBar.Value = Math.Min(vProgressBar.Maximum, CInt(lFase) - CInt(pDa) + 1)
        Next
        If pA >= InstallStep.Completata Then SalvaProgressoInstallazione(Nothing)
        Return True
    End Function

    Private Function EseguiFase(pFase As InstallStep, vCheckList As CheckedListBox, vLabel As Label, vProgressBar As ProgressBar) As Boolean
        Dim lOk As Boolean = True
        MostraFase(pFase, vCheckList, vLabel)
        Try
            Select Case pFase
                Case InstallStep.Inizio
                Case InstallStep.ParametriConnessione
                    lOk = MainInstaller.InizializzaMainDb(Nothing, Nothing, Nothing)
                    If lOk Then
                        If Not LeggiParametriConnessioneDalFileXMLIni(MainDB) Then SalvaParametriNelFileXMLIni(MainDB)
                    End If
                Case InstallStep.InizializzaMainDB
                    lOk = MainInstaller.InizializzaPostgresDb(Nothing, Nothing, Nothing)
                Case InstallStep.CreaDatabase
                    lOk = CreaDatabaseSeMancante()
                Case InstallStep.ConnessioneDB
                    lOk = MainDB.ConnectionIsOpen
                    If Not lOk Then UltimoMessaggio = "Impossibile connettersi all'archivio " & MainDB.DBName & " su " & MainDB.DbPath & ":" & MainDB.DBPort & ": " & MainDB.UltimoMessaggioErrore
                Case InstallStep.InizializzaMSDB
                    If MSDB() IsNot MainDB() Then CopiaParametriConnessione(MainDB, MSDB)
                    lOk = MSDB.ConnectionIsOpen
                Case InstallStep.VerificaStrutturaDB
                    lOk = VerificaStrutturaDB(False)
                Case InstallStep.InizializzaCollezioniGlobali
                    lOk = InizializzaCollezioniGlobali(MainDB)
                    ' A new archive has an empty catalogue: the next stages read its base entries (an entry that can't be
                    ' saved is logged).
                    If lOk Then mMSPatch.PatchCreaCataloghiDiBase(Me, vCheckList)
                Case InstallStep.InizializzaUtenti
                    lOk = InizializzaUtenti(vCheckList, vLabel, vProgressBar)
                Case InstallStep.EseguiPatch
                    lOk = CBool(EseguiPatchPostCaricamentoDati(False, vCheckList, vLabel))
                Case InstallStep.AggiornaVersione
                    ParametriDiVersione.RegistraVersioneEseguibile()
                    lOk = (ParametriDiVersione.Persisti(True, False) <> SqlRisultato.srErroreGenerico)
                Case InstallStep.Completata
            End Select
        Catch ex As Exception
            lOk = False
            UltimoMessaggio = "Installazione, fase " & pFase.ToString & ": " & ex.Message
            MainController.ScriviLog(TipoLog.Errore, "EseguiInstallazioneAFasi - " & pFase.ToString, ex.Message, ex.StackTrace, ex)
        End Try
        If Not lOk AndAlso UltimoMessaggio = "" Then UltimoMessaggio = "Installazione interrotta nella fase " & pFase.ToString
        If vCheckList IsNot Nothing AndAlso vCheckList.Items.Count > 0 Then
            vCheckList.SetItemChecked(vCheckList.Items.Count - 1, lOk)
            System.Windows.Forms.Application.DoEvents()
        End If
        Return lOk
    End Function

    Private Sub MostraFase(pFase As InstallStep, vCheckList As CheckedListBox, vLabel As Label)
        If vLabel IsNot Nothing Then vLabel.Text = pFase.ToString
        If vCheckList IsNot Nothing Then vCheckList.Items.Add(pFase.ToString, False)
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Checks every class's table against its field list and builds what is missing. Unless pForza is set, only the
    ''' classes whose structure changed after the archive's version (VersioneUltimaModificaStruttura) are checked, and
    ''' all of them when the archive was just created or has no version yet.
    ''' </summary>
    Public Function VerificaStrutturaDB(pForza As Boolean) As Boolean
        Dim lOk As Boolean = True
        Dim lVersioneDB As Version = Nothing
        If Not pForza AndAlso Not MainInstaller.DBAppenaCreato Then
            Version.TryParse(If(FunzioniFrameWorkMS.SelectVersioneDalDb(MainDB), ""), lVersioneDB)
        End If
        InizializzazioneModelliClassiInCorso = True
        Try
            For Each lModello As CPerElement In MainDB.ListaPrototipi
                Dim lVersioneModello As Version = lModello.VersioneUltimaModificaStruttura
                If lVersioneDB Is Nothing OrElse lVersioneModello Is Nothing OrElse lVersioneModello > lVersioneDB Then
                    If Not MainDB.VerificaECostruisciElement(lModello, Nothing, Nothing) Then
                        lOk = False
                        MainController.ScriviLog(TipoLog.Errore, "VerificaStrutturaDB", lModello.NomeTabella & ": " & MainDB.UltimoMessaggioErrore)
                    End If
                End If
            Next
        Finally
            InizializzazioneModelliClassiInCorso = False
        End Try
        If Not lOk Then UltimoMessaggio = "Errore durante l'aggiornamento della struttura dell'archivio"
        Return lOk
    End Function

    ''' <summary>Checks the whole structure of the archive and runs the patches again (menu "Aggiorna struttura").</summary>
    Public Function EseguiAggiornamentoDb(Sender As Object, pForzaGiaEseguiti As Boolean) As Boolean
        Dim lOk As Boolean = VerificaStrutturaDB(True)
        If lOk Then lOk = CBool(EseguiPatchPostCaricamentoDati(pForzaGiaEseguiti, New CheckedListBox, New Label))
        If lOk Then
            ParametriDiVersione.RegistraVersioneEseguibile()
            ParametriDiVersione.Persisti(True, False)
        End If
        Return lOk
    End Function

    ''' <summary>Creates the archive (DBName) on the server when it does not exist yet; then DBAppenaCreato is True.</summary>
    Private Function CreaDatabaseSeMancante() As Boolean
        Try
            If PostgresModelDB().EsisteDatabase(MainDB.DBName) Then Return True
            If PostgresModelDB().CreaDatabase(MainDB.DBName) <> SqlRisultato.srOk Then
                UltimoMessaggio = "Impossibile creare l'archivio " & MainDB.DBName & " su " & MainDB.DbPath & ":" & MainDB.DBPort & ": " & PostgresModelDB().UltimoMessaggioErrore
                Return False
            End If
            MainInstaller.DBAppenaCreato = True
            Return True
        Catch ex As Exception
            UltimoMessaggio = "Impossibile verificare o creare l'archivio " & MainDB.DBName & " su " & MainDB.DbPath & ":" & MainDB.DBPort & ": " & ex.Message
            MainController.ScriviLog(TipoLog.Errore, "CreaDatabaseSeMancante", ex.Message, ex.StackTrace, ex)
            Return False
        End Try
    End Function

    Private Shared Sub CopiaParametriConnessione(pDa As CGestoreDB, pA As CGestoreDB)
        pA.DBType = pDa.DBType
        pA.DbPath = pDa.DbPath
        pA.DBPort = pDa.DBPort
        pA.DBName = pDa.DBName
        pA.DBNomeUtenteDB = pDa.DBNomeUtenteDB
        pA.DBPasswordUtente = pDa.DBPasswordUtente
        pA.DBNomeServizio = pDa.DBNomeServizio
        pA.DBAccountServizio = pDa.DBAccountServizio
        pA.PasswordServizio = pDa.PasswordServizio
    End Sub
#End Region

#Region "File XML ini"
    Private Function GetNodoIni(pCrea As Boolean) As XmlElement
        Dim lDoc As XmlDocument = MainController.XMLIniFile
        If lDoc Is Nothing Then Return Nothing
        Dim lNodo As XmlElement = lDoc.SelectSingleNode(NODO_INI)
        If lNodo Is Nothing AndAlso pCrea Then
            lNodo = lDoc.CreateElement(NODO_INI)
            If lDoc.DocumentElement Is Nothing Then
                lDoc.AppendChild(lNodo)
            Else
                lDoc.DocumentElement.AppendChild(lNodo)
                lNodo = lDoc.SelectSingleNode(NODO_INI)
                If lNodo Is Nothing Then lNodo = lDoc.DocumentElement.LastChild
            End If
        End If
        Return lNodo
    End Function

    Private Sub SalvaFileIni()
        Dim lDoc As XmlDocument = MainController.XMLIniFile
        If lDoc IsNot Nothing Then lDoc.Save(Path.Combine(MainController.PathXMLIni, MainController.NomeFileXMLIni))
    End Sub

    ''' <summary>Records the stage reached (Nothing removes it: the installation is complete).</summary>
    Private Sub SalvaProgressoInstallazione(pFase As Object)
        Try
            Dim lNodo As XmlElement = GetNodoIni(True)
            If lNodo Is Nothing Then Exit Sub
            If pFase Is Nothing Then
                lNodo.RemoveAttribute(ATTR_PROGRESSO)
            Else
                lNodo.SetAttribute(ATTR_PROGRESSO, CInt(pFase).ToString)
            End If
            SalvaFileIni()
        Catch ex As Exception
            MainController.ScriviLog(TipoLog.Errore, "SalvaProgressoInstallazione", ex.Message)
        End Try
    End Sub

    ''' <summary>Reads the connection parameters of pDB from the XML ini. False when the ini has none.</summary>
    Public Function LeggiParametriConnessioneDalFileXMLIni(pDB As CGestoreDB) As Boolean
        Dim lNodo As XmlElement = GetNodoIni(False)
        If lNodo Is Nothing OrElse Not lNodo.HasAttribute(ATTR_DB_SERVER) Then Return False
        pDB.DbPath = lNodo.GetAttribute(ATTR_DB_SERVER)
        If lNodo.HasAttribute(ATTR_DB_PORTA) Then pDB.DBPort = lNodo.GetAttribute(ATTR_DB_PORTA)
        If lNodo.HasAttribute(ATTR_DB_NOME) Then pDB.DBName = lNodo.GetAttribute(ATTR_DB_NOME)
        If lNodo.HasAttribute(ATTR_DB_UTENTE) Then pDB.DBNomeUtenteDB = lNodo.GetAttribute(ATTR_DB_UTENTE)
        If lNodo.HasAttribute(ATTR_DB_PASSWORD) Then pDB.DBPasswordUtente = lNodo.GetAttribute(ATTR_DB_PASSWORD)
        Return True
    End Function

    ''' <summary>Writes the connection parameters of pDB to the XML ini.</summary>
    Public Function SalvaParametriNelFileXMLIni(pDB As CGestoreDB) As Boolean
        Try
            Dim lNodo As XmlElement = GetNodoIni(True)
            If lNodo Is Nothing Then Return False
            lNodo.SetAttribute(ATTR_DB_SERVER, pDB.DbPath)
            lNodo.SetAttribute(ATTR_DB_PORTA, pDB.DBPort)
            lNodo.SetAttribute(ATTR_DB_NOME, pDB.DBName)
            lNodo.SetAttribute(ATTR_DB_UTENTE, pDB.DBNomeUtenteDB)
            lNodo.SetAttribute(ATTR_DB_PASSWORD, pDB.DBPasswordUtente)
            SalvaFileIni()
            Return True
        Catch ex As Exception
            MainController.ScriviLog(TipoLog.Errore, "SalvaParametriNelFileXMLIni", ex.Message, ex.StackTrace, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks the user the connection parameters of pDB (server, port, archive, user, password). On confirmation they
    ''' are set on pDB and, with pSalva, written to the XML ini. Returns True when the user confirmed.
    ''' </summary>
    Public Function ChiediParametriConnessioneDB(pMostraForm As Boolean, pSalva As Boolean, pDB As CGestoreDB) As Boolean
        If Not pMostraForm Then
            Return Not pSalva OrElse SalvaParametriNelFileXMLIni(pDB)
        End If
        Using lForm As New frmParametriConnessioneDB
            lForm.Server = pDB.DbPath
            lForm.Porta = pDB.DBPort
            lForm.NomeArchivio = pDB.DBName
            lForm.Utente = pDB.DBNomeUtenteDB
            lForm.Password = pDB.DBPasswordUtente
            If lForm.ShowDialog() <> DialogResult.OK Then Return False
            pDB.DbPath = lForm.Server
            pDB.DBPort = lForm.Porta
            pDB.DBName = lForm.NomeArchivio
            pDB.DBNomeUtenteDB = lForm.Utente
            pDB.DBPasswordUtente = lForm.Password
        End Using
        If pSalva Then Return SalvaParametriNelFileXMLIni(pDB)
        Return True
    End Function
#End Region

End Class
