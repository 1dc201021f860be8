' Completes the installer's setup. DoCompletaInstallazione runs the staged installation through
' MainInstaller.EseguiInstallazioneAFasi between a start step and an end step. The other functions
' seed the initial data the program needs. InizializzaUtenti calls
' CreaAnagraficaLicenzaSeNonEsiste and then CreaUtentiSistema. CreaUtentiSistema looks up the
' Admin user with TrovaUtente, gets a registry from TrovaOGeneraAnagraficaPerUtenti and, only when
' Admin is missing, creates it through CreaUtenteAdmin. Failures come back as False or Nothing,
' often after a log entry through MainController.ScriviLog, rather than as exceptions.
Imports System.Windows.Forms
Imports MSTaskInfoLib
Imports Microsoft.Win32
Imports TalleRio.modGlobali

Partial Public Class CMSInstaller
    Inherits CBaseInstaller

    ''' <summary>
    ''' Resumes the staged installation. A step stored in the "Progresso_Installazione" attribute of
    ''' the "SoldeRia" node of the ini XML overrides the "Start" parameter, so an interrupted run
    ''' picks up from that step. The outcome is written to Risultato of the CPerProcedura passed as
    ''' Sender.
    ''' </summary>
    Public Overrides Sub DoCompletaInstallazione(Sender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox, ByVal vLabel As System.Windows.Forms.Label, ByVal vProgressbar As System.Windows.Forms.ProgressBar)
        ' Stays empty unless the ini holds a progress value, and only while it is empty does the
        ' Start parameter apply.
        Dim ProgrInst As String = ""

        Dim vDBInstallato As Boolean
        Dim vPerProcedura As CPerProcedura

        vPerProcedura = Sender

        ' Any exception while reading the attribute is swallowed, for instance when the SoldeRia
        ' node is absent and SelectSingleNode yields Nothing, so the run falls back to the Start
        ' parameter.
        Try
            If FunzioniEStampeBralaTix.MainController.XMLIniFile.SelectSingleNode("SoldeRia").Attributes("Progresso_Installazione") IsNot Nothing Then
                ProgrInst = FunzioniEStampeBralaTix.MainController.XMLIniFile.SelectSingleNode("SoldeRia").Attributes("Progresso_Installazione").Value
            End If
        Catch
        End Try


        Dim vStartFrom As InstallStep
        vStartFrom = CType(vPerProcedura.ListaParametri("Start"), InstallStep)
        If ProgrInst <> "" Then
            ' The stored progress is converted with CInt and used as an InstallStep, so a stored
            ' "5" resumes from the step whose value is 5.
            vStartFrom = CInt(ProgrInst)
        End If

        Dim vFinishAt As InstallStep
        vFinishAt = CType(vPerProcedura.ListaParametri("End"), InstallStep)

        ' Runs the phases from vStartFrom to vFinishAt, also passing InstallStep.InizializzaMSDB
        ' and the UI controls so the phases can report progress; the Boolean outcome is copied
        ' into Risultato.
        vDBInstallato = MainInstaller.EseguiInstallazioneAFasi(Sender, vStartFrom, vFinishAt, InstallStep.InizializzaMSDB, vCheckList, vLabel, vProgressbar)

        If vDBInstallato = False Then
            vPerProcedura.Risultato = False
        Else
            vPerProcedura.Risultato = True
        End If

    End Sub


    ''' <summary>
    ''' Creates and saves the studio licence registry only when AnagraficaStudio has Id 0, meaning
    ''' it has not been persisted yet. Returns True when the registry already exists; otherwise
    ''' returns whether Persisti gave EE_Ok.
    ''' </summary>
    Public Function CreaAnagraficaLicenzaSeNonEsiste() As Boolean

        'Crea i dati dell'anagrafica licenza in InsDati
        If AnagraficaStudio.Id = 0 Then
            ' The current user's InInizializzazione flag is raised for the demo initialisation and
            ' save, and lowered again before returning, whatever the save outcome.
            FunzioniEStampeBralaTix.MainController.LinkUtenteCorrente.InInizializzazione = True
            AnagraficaStudio.InizializzaPerLaDemo()

            Dim vRisultato As Boolean
            If AnagraficaStudio.Persisti(True, False, False, Nothing, False, True, True) <> EEErrore.EE_Ok Then
                vRisultato = False
            Else
                vRisultato = True
            End If
            FunzioniEStampeBralaTix.MainController.LinkUtenteCorrente.InInizializzazione = False
            Return vRisultato
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns the user whose Username_ equals the given name, loaded immediately with its
    ''' children, or Nothing when the query result is not numeric, as when no row matches. The name
    ''' goes through QuotaStringa before it is joined into the SQL.
    ''' </summary>
    Public Function TrovaUtente(ByVal vNomeUtente As String) As CUtente
        Dim vIdUtente As String
        Dim vSql As String

        vSql = "Select Id from Utenti where Username_ = " & QuotaStringa(vNomeUtente, "'")
        vIdUtente = MainDB.LeggiDaSql(vSql, True)

        If IsNumeric(vIdUtente) Then
            Return MainDB.CreaECaricaElemento(GetType(CUtente), CInt(vIdUtente), TipoCaricamentoFigli.Immediato, False)
        Else
            Return Nothing
        End If
    End Function

    Public Function CreaUtentiSistema() As Boolean
        Dim vAdmin As CUtente
        Dim vColl As CPerCollection
        Dim vAnagrafica As CAnagrafica

        ' All users are loaded into vColl so that CreaUtenteAdmin can add the new user to the same
        ' collection.
        vColl = New CPerCollection(True, Me, MainDB)
        vAdmin = TrovaUtente("Admin")
        vColl.CaricaElementi(GetType(CUtente), "", True, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        ' The registry is looked up or generated even when Admin already exists.
        vAnagrafica = TrovaOGeneraAnagraficaPerUtenti()
        ' Only a missing Admin triggers creation; an existing Admin makes the function return True
        ' with no changes.
        If Assigned(vAdmin) = False Then
            If CreaUtenteAdmin(vAnagrafica, vColl) = False Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Adds a new user to the given collection and links it to the registry. It sets the Admin
    ''' username, initial credentials, today's activation date and the permissions, then persists
    ''' the user. Returns False when the save fails (after logging) or when any exception is thrown,
    ''' because ANS is set to True only after a successful save.
    ''' </summary>
    Public Function CreaUtenteAdmin(ByVal vAnagrafica As CAnagraficaBase, ByVal vCollUtenti As CPerCollection) As Boolean
        Dim vUtente As CUtente
        Dim ANS As Boolean
        Dim vEx As System.Exception

        Try

            vUtente = vCollUtenti.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
            vUtente.LinkAnagrafica = vAnagrafica
            vUtente.Username = "Admin"
            vUtente.Password = "Admin"
            vUtente.DataAttivazione = Today
            vUtente.InizializzaPermessi(True)
            If vUtente.Persisti(True, True, False, Nothing, False, True, True) <> EEErrore.EE_Ok Then
                FunzioniEStampeBralaTix.MainController.ScriviLog(TipoLog.Errore, "InizializzaUtenti", "Impossibile creare utente Admin", "", Nothing)
                Return False
            End If
            ANS = True
        Catch ex As System.Exception
            vEx = ex
        End Try
        Return ANS
    End Function


    ''' <summary>
    ''' Chooses the registry for system users in this order: the registry of the studio's first
    ''' administrator; otherwise an existing Anagrafica row whose Ragione_Sociale matches the studio
    ''' name; otherwise the new CAnagrafica created here, completed with the studio name and
    ''' address. Returns Nothing when saving the placeholder address or the new registry fails.
    ''' </summary>
    Public Function TrovaOGeneraAnagraficaPerUtenti() As CAnagraficaBase
        Dim vAnagrafica As CAnagrafica
        Dim vIdAnag As String
        Dim vIndirizzo As CIndirizzo
        Dim vColl As CPerCollection

        If (AnagraficaStudio.Amministratori.Count > 0) Then
            vAnagrafica = CType(AnagraficaStudio.Amministratori(0), CAmministratore).LinkAnagrafica
        Else
            vAnagrafica = New CAnagrafica
            vIdAnag = MainDB.LeggiDaSql("Select Id from Anagrafica where Ragione_Sociale = " & QuotaStringa(MainInstaller.AnagraficaStudio.RagioneSociale, "'"), True)

            If IsNumeric(vIdAnag) Then
                vAnagrafica = MainDB.CreaECaricaElemento(GetType(CAnagrafica), CInt(vIdAnag), TipoCaricamentoFigli.Immediato, False)
            Else
                If vAnagrafica.RagioneSociale = "" Then
                    vAnagrafica.RagioneSociale = MainInstaller.AnagraficaStudio.RagioneSociale
                End If

                ' Takes the studio's first valid address. When it has Id 0 (not saved yet), it
                ' gets placeholder street, number, town, province and postcode, is typed as the
                ' Residenza catalogue entry, and is persisted.
                vIndirizzo = CType(MainInstaller.AnagraficaStudio.Indirizzi.Validi(True)(0), CIndirizzo)
                If vIndirizzo.Id = 0 Then
                    vIndirizzo.Indirizzo = "Da completare"
                    vIndirizzo.NumeroCivico = "1"
                    vColl = MainDB.TrovaCollezioneGlobale("TipiIndirizzi")
                    vIndirizzo.LinkTipoIndirizzo = CType(vColl.TrovaIlPrimoDalValoreDelCampo("Descrizione", "Residenza", False, "", False, ""), CCatalogo)
                    vIndirizzo.Comune = "Da definire"
                    vIndirizzo.Provincia = "ND"
                    vIndirizzo.CAP = "00100"
                    If vIndirizzo.Persisti(True, True, False, Nothing, False, True, True) <> EEErrore.EE_Ok Then
                        FunzioniEStampeBralaTix.MainController.ScriviLog(TipoLog.Errore, "InizializzaUtenti", "Impossibile creare indirizzo per Studio", "", Nothing)
                        Return Nothing
                    End If
                End If

                If vAnagrafica.Indirizzi.Count > 0 Then
                    Dim ind As CIndirizzo
                    ind = CType(vAnagrafica.Indirizzi(0), CIndirizzo)
                    ' Clona is called on the studio address with each of the first three addresses
                    ' of the registry in turn, so the registry must hold at least three addresses;
                    ' the registry is then saved.
                    vIndirizzo.Clona(False, ind, "", True, False, False, Nothing)
                    ind = CType(vAnagrafica.Indirizzi(1), CIndirizzo)
                    vIndirizzo.Clona(False, ind, "", True, False, False, Nothing)
                    ind = CType(vAnagrafica.Indirizzi(2), CIndirizzo)
                    vIndirizzo.Clona(False, ind, "", True, False, False, Nothing)

                    If vAnagrafica.Persisti(True, True, False, Nothing, False, True, True) <> EEErrore.EE_Ok Then
                        FunzioniEStampeBralaTix.MainController.ScriviLog(TipoLog.Errore, "InizializzaUtenti", "Impossibile creare anagrafica per Admin", "", Nothing)
                        Return Nothing
                    End If
                Else
                    Console.WriteLine("mancano gli indirizzi, come mai??")
                End If

            End If
        End If

        Return (vAnagrafica)

    End Function

    ''' <summary>
    ''' The outcome of the licence registry creation is not checked; only CreaUtentiSistema decides
    ''' the return value, and the UI parameters are not used.
    ''' </summary>
    Public Overrides Function InizializzaUtenti(ByVal vCheckList As System.Windows.Forms.CheckedListBox, ByVal vLabel As System.Windows.Forms.Label, ByVal vProgressBar As System.Windows.Forms.ProgressBar) As Boolean
        CreaAnagraficaLicenzaSeNonEsiste()
        Return CreaUtentiSistema()
    End Function

    ''' <summary>
    ''' The version-history patch is applied when Carica returns True or throws; when Carica returns
    ''' False, the freshly constructed, unpatched parameters are returned.
    ''' </summary>
    Public Overrides Function CreaECaricaParametriDiVersione() As CParametriDiVersione
        Dim vParam As CParametriDiVersione

        vParam = New CParametriDiVersione
        Try
            If vParam.Carica(TipoCaricamentoFigli.Immediato, Nothing, Nothing, False) Then
                vParam = mMSPatch.PatchPerStoricoVersioni(vParam)
            End If
        Catch ex As System.Exception
            vParam = mMSPatch.PatchPerStoricoVersioni(vParam)
        End Try
        Return vParam
    End Function

End Class
