' Upgrade patches, each matching the SystemPatchEvent signature so they can be held and run the
' same way. Most add entries to global catalogs through CatalogoGlobale_Crea, which counts as
' success when it returns an assigned object. Others load a filtered set of persisted records,
' change them, and save each one only when its State shows a change. The rest rewrite
' configuration values saved with FILECONFIGURAZIONE_Salva or delete files. A patch returns False
' only after logging a failed step, otherwise True; none reads vSender or vCheckList.
Option Explicit On
Imports System.Numerics
Imports System.Runtime
Imports System.Text.RegularExpressions
Imports TalleRio.FunzioniEStampeBralaTix

Partial Public Module mMSPatch
    ''' <summary>
    ''' Shared shape for every patch below: the sender is passed ByRef and the check list is the UI
    ''' list, and the Boolean reports success.
    ''' </summary>
    Public Delegate Function SystemPatchEvent(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
    Public Function PatchAggiungiTipoCondominio_Consorzio(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim lCatalogo As String = "TipiDicitura"
        Dim lValore As String = "CONS"
        Dim lDescrizione As String = "Consorzio"
        Dim vSistema As Boolean = True
        Dim lErroreCollezione As List(Of CMessaggio) = Nothing
        ' Failure is detected only by CatalogoGlobale_Crea returning no object; in that case an
        ' error is logged under "Patch" and the patch reports False.
        If Not Assigned(CatalogoGlobale_Crea(lCatalogo, lValore, lDescrizione, vSistema, lErroreCollezione, True, False, "CONS", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: TipiDicitura - CONS", "Patch", "", Nothing)
            Return False
        End If
        Return True
    End Function
    Public Function PatchCreaCatalogoSolleciti4(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim lCatalogo As String = "TipiLettereSollecito"
        Dim lValore As String = "PROM"
        Dim lDescrizione As String = "Promemoria"
        Dim vSistema As Boolean = True
        Dim lErroreCollezione As List(Of CMessaggio) = Nothing
        ' Same pattern as the catalog patch above but with a different sixth argument and no code
        ' value passed.
        If Not Assigned(CatalogoGlobale_Crea(lCatalogo, lValore, lDescrizione, vSistema, lErroreCollezione, False, False, "", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo solleciti: 'PROM' ", "Patch", "", Nothing)
            Return False
        End If
        Return True
    End Function
    Public Function PatchSetDefaultScaricoEFATT(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim lImpostazioni As New CFattureTelematiche_FattureElettroniche_ImpostazioniServizio
        Dim lDaPersistere As Boolean = False
        ' Each service switch is turned on only when it is off, and the settings are persisted
        ' only if one of them changed, so a second run writes nothing.
        If Not lImpostazioni.Attiva_ServizioADE Then
            lImpostazioni.Attiva_ServizioADE = True
            lDaPersistere = True
        End If
        If Not lImpostazioni.Attiva_ServizioDALRINIX Then
            lImpostazioni.Attiva_ServizioDALRINIX = True
            lDaPersistere = True
        End If
        If lDaPersistere Then lImpostazioni.Persisti(True, True, False, Nothing, False, True, True)
        Return True
    End Function
    Public Function PatchAggiornaNomeServizioLicenza(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Looks up the entry whose Valore is "GECO" in the global "ServiziGeCo" collection.
        Dim lElencoServizi As CCatalogo = FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("ServiziGeCo").TrovaIlPrimoDalValoreDelCampo( _
                            "Valore", "GECO", False, "", False, "")
        ' Acts only when the entry exists and the configured brand matches; otherwise nothing is
        ' changed and the patch still reports True.
        If AssignedAndSet(lElencoServizi) AndAlso gConfigurazioneVersione.File.Versione = eBrand.QuiCondominio Then
            lElencoServizi.Descrizione = gConfigurazioneVersione.File.Nome
            lElencoServizi.DescrizioneBreve = "QuiC"
            ' Saves only when the new descriptions left the element in a modified state.
            If lElencoServizi.State <> PerState.psNoModificato Then lElencoServizi.Persisti(False, True, False, Nothing, False, True, True)
        End If
        Return True
    End Function
    Public Function PatchAssegnaStringaIndirizzoPostale(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim lElencoAnagrafiche As New CPerCollection(GetType(CAnagrafica), Nothing, Nothing)
        ' Loads only records whose Indirizzo_Postale column is null.
        lElencoAnagrafiche.ListaCondizioni.AggiungiFiltro("", "Indirizzo_Postale", " is ", "Null", "", False, " AND ", "", "", Nothing, Nothing)
        lElencoAnagrafiche.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
        For Each lAnagrafica As CAnagrafica In lElencoAnagrafiche
            ' Records without a postal-type address are left untouched.
            Dim lIndirizzo As CIndirizzoBase = lAnagrafica.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale)
            If lIndirizzo IsNot Nothing Then
                lAnagrafica.StringaIndirizzoPostale = lIndirizzo.StringaIndirizzo(False, False, False)
                ' A blank address still gets a non-empty marker, so the stored value is never an
                ' empty string.
                If lAnagrafica.StringaIndirizzoPostale = "" Then lAnagrafica.StringaIndirizzoPostale = "n.d."
                If lAnagrafica.State <> PerState.psNoModificato Then lAnagrafica.Persisti(True, True, False, Nothing, False, True, True)
            End If
        Next
        Return True
    End Function

    Public Function PatchNuoveChiaviImportaDati(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Runs only when IsMPM24 is set; otherwise it changes nothing and reports True.
        If MainInstaller.AnagraficaStudio.IsMPM24 Then
            Dim i As Int32 = 0
            With New CProgressoOperazione
                ' Walks every prototype in MainDB.ListaPrototipi, and the progress range matches
                ' the loop. For example, 40 prototypes give steps 0 to 39.
                Dim lLimit As Int32 = MainDB.ListaPrototipi.Count - 1
                .Inizializza(True, 0, lLimit, 1, False, Nothing, False, Nothing, ContentAlignment.MiddleCenter)
                For i = 0 To lLimit
                    Dim lAggiornatore As CPerElement = MainDB.ListaPrototipi(i)
                    Dim lNomeTabella As String = lAggiornatore.NomeTabella
                    .Aggiorna(i, "Aggiornamento chiavi importazione", "Elaborazione...")
                    ' Builds a collection of the prototype's own type, filtered to rows with a
                    ' non-null SysUtils, so each table is scanned once.
                    Dim lElencoAggiornare As New CPerCollection(lAggiornatore.GetType, Nothing, Nothing)
                    lElencoAggiornare.ListaCondizioni.AggiungiFiltro("", "SysUtils", " is not ", "null", "", False, " AND ", "", "", Nothing, Nothing)
                    lElencoAggiornare.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
                    For Each lTab As CPerElement In lElencoAggiornare
                        ' The match ignores case, so "gc=" in any case is found.
                        ' Only the key is renamed, so "gc=12;x=a" becomes
                        ' "CUP=12;x=a".
                        Dim lSysUtils As String = lTab.SysUtils
                        ' The upper-case test skips rows without the key, so they are neither
                        ' rewritten nor saved.
                        If lSysUtils.ToUpper.Contains("GC=") Then
                            lSysUtils = Regex.Replace(lSysUtils, "GC=", "CUP=", RegexOptions.IgnoreCase)
                            lTab.SysUtils = lSysUtils
                            If lTab.State <> PerState.psNoModificato Then lTab.Persisti(True, False, False, Nothing, False, True, True)
                        End If
                    Next
                Next
                ' Closes the progress display once every table has been processed.
                .Termina()
            End With
        End If
        Return True
    End Function
    Public Function PatchAggiungiOriginePagoPA(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim lCatalogo As String = "OrigineBarcode"
        Dim lValore As String = "PPA"
        Dim lDescrizione As String = "PagoPA"
        Dim vSistema As Boolean = True
        Dim lErroreCollezione As List(Of CMessaggio) = Nothing
        ' Same catalog pattern; a missing result is logged and stops the patch.
        If Not Assigned(CatalogoGlobale_Crea(lCatalogo, lValore, lDescrizione, vSistema, lErroreCollezione, True, False, "", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo ""PagoPA"": 'PPA' ", "Patch", "", Nothing)
            Return False
        End If
        Return True
    End Function
    Public Function PatchAggiungiTipoFrontalieroSvizzero(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Creates four entries of the same catalog in order and stops at the first failure,
        ' leaving earlier ones in place. If "SI (A)" fails, "N.D." and "NO" remain and the patch
        ' returns False.
        Dim lCatalogo As String = "TipoFrontalieroSvizzero"
        Dim lValore As String = "N.D."
        Dim lDescrizione As String = "Non definito / Non pertinente"
        Dim vSistema As Boolean = True
        Dim lErroreCollezione As List(Of CMessaggio) = Nothing
        If Not Assigned(CatalogoGlobale_Crea(lCatalogo, lValore, lDescrizione, vSistema, lErroreCollezione, True, False, "", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo ""TipoFrontalieroSvizzero"": 'N.D.' ", "Patch", "", Nothing)
            Return False
        End If
        Dim lCatalogo_1 As String = "TipoFrontalieroSvizzero"
        Dim lValore_1 As String = "NO"
        Dim lDescrizione_1 As String = "NO"
        Dim vSistema_1 As Boolean = True
        lErroreCollezione = Nothing
        If Not Assigned(CatalogoGlobale_Crea(lCatalogo_1, lValore_1, lDescrizione_1, vSistema_1, lErroreCollezione, True, False, "", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo ""TipoFrontalieroSvizzero"": 'NO' ", "Patch", "", Nothing)
            Return False
        End If
        Dim lCatalogo_2 As String = "TipoFrontalieroSvizzero"
        Dim lValore_2 As String = "SI (A)"
        Dim lDescrizione_2 As String = "SI - nella CU attiva casella ""Luogo di attinenza"""
        Dim vSistema_2 As Boolean = True
        lErroreCollezione = Nothing
        If Not Assigned(CatalogoGlobale_Crea(lCatalogo_2, lValore_2, lDescrizione_2, vSistema_2, lErroreCollezione, True, False, "", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo ""TipoFrontalieroSvizzero"": 'SI (A)' ", "Patch", "", Nothing)
            Return False
        End If
        Dim lCatalogo_3 As String = "TipoFrontalieroSvizzero"
        Dim lValore_3 As String = "SI (NA)"
        Dim lDescrizione_3 As String = "SI - nella CU non attivare casella ""Luogo di attinenza"""
        Dim vSistema_3 As Boolean = True
        lErroreCollezione = Nothing
        If Not Assigned(CatalogoGlobale_Crea(lCatalogo_3, lValore_3, lDescrizione_3, vSistema_3, lErroreCollezione, True, False, "", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo ""TipoFrontalieroSvizzero"": 'SI (NA)' ", "Patch", "", Nothing)
            Return False
        End If
        Return True
    End Function
    Public Function PatchInizializzaStatoSitoOnline(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Runs only when the building website is visible in this configuration; otherwise nothing
        ' changes.
        If gConfigurazioneVersione.IsSitoCondominialeVisibile Then
            Dim lServizio As CGestoreServizi_GeCoonline = FunzioniEStampeBralaTix.MainGecoonline.Servizio
            ' For each building linked to the online service, copies the service's usability
            ' result into the building's Online flag.
            For Each lSitoDettaglio As CGestoreServizi_Gecoonline_Condominio In lServizio.Dettagli
                Dim lCondominio As CCondominio = lSitoDettaglio.LinkCondominio
                lCondominio = lSitoDettaglio.LinkCondominio
                If FunzioniFrameWorkMS.AssignedAndSet(lCondominio) Then
                    Dim lOnline As Boolean = lSitoDettaglio.IsUsabile(False, "")
                    ' Writes only buildings whose flag differs, so buildings already in sync are
                    ' not saved again.
                    If lCondominio.Online <> lOnline Then
                        lCondominio.Online = lOnline
                        If lCondominio.State <> PerState.psNoModificato Then lCondominio.Persisti(False, True, False, Nothing, False, True, True)
                    End If
                End If
            Next
        End If
        Return True
    End Function
    Public Function PatchCreaTipoCodiceFlussoFattureTelematiche_Descrizione(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim lNomeCatalogo As String = "TipoCodiceFlussoFattureTelematiche"
        Dim lErroreCollezione As List(Of CMessaggio) = Nothing
        ' Same catalog pattern with the value and description passed directly.
        If Not Assigned(CatalogoGlobale_Crea(lNomeCatalogo, "DESC", "Descrizione", True, lErroreCollezione, True, False, "", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & lNomeCatalogo & ": 'DESC' ",
                                     "Patch", "", Nothing)
            Return False
        End If
        Return True
    End Function

    Public Function PatchNovitàEFATT_Aprile25(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim lCatalogo As String = "TipiFattura"
        Dim lValore As String = "TD28"
        Dim lDescrizione As String = "Acquisti da San Marino con IVA (fattura cartacea)"
        Dim vSistema As Boolean = True
        Dim lErroreCollezione As List(Of CMessaggio) = Nothing
        ' The three creations run one after another whatever each one returns, and the patch
        ' reports True in every case.
        CatalogoGlobale_Crea(lCatalogo, lValore, lDescrizione, vSistema, lErroreCollezione, True, False, "TD28", "", 0, False)
        Dim lCatalogo_1 As String = "TipiFattura"
        Dim lValore_1 As String = "TD29"
        Dim lDescrizione_1 As String = "Comunicazione per omessa o irregolare fatturazione (art. 6, comma 8, D.Lgs. 471/97)"
        Dim vSistema_1 As Boolean = True
        lErroreCollezione = Nothing
        CatalogoGlobale_Crea(lCatalogo_1, lValore_1, lDescrizione_1, vSistema_1, lErroreCollezione, True, False, "TD29", "", 0, False)

        Dim lCatalogo_2 As String = "RegimeFiscale"
        Dim lValore_2 As String = "RF20"
        Dim lDescrizione_2 As String = "Regime transfrontaliero di Franchigia IVA (Direttiva UE 2020/285)"
        Dim vSistema_2 As Boolean = True
        lErroreCollezione = Nothing
        CatalogoGlobale_Crea(lCatalogo_2, lValore_2, lDescrizione_2, vSistema_2, lErroreCollezione, True, False, "RF20", "", 0, False)

        Return True
    End Function
    Public Function PatcURLServerEFATT(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        With New CFattureTelematiche_FattureElettroniche_ImpostazioniServizio
            ' Overwrites the service address and persists the settings unconditionally on each
            ' run.
            .URL_IAF = "https://servizi.gestionale.example/api"
            .Persisti(True, True, False, Nothing, False, True, True)
        End With
        Return True
    End Function
    Public Function PatchAggiornaURL_Aggiornamento(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Changes the update address in the configuration file and saves the file straight away.
        gConfigurazioneVersione.File.URL_Aggiornamenti = "download.gestionale.example"
        FILECONFIGURAZIONE_Salva()
        Return True
    End Function
    Public Function Patch_EliminaDatiSQLLite(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Deletes the two export files only when each is present; a missing file is simply
        ' skipped.
        Dim lPathExport As String = MainInstaller.Applicazione_GetPath & "\EsportazioneGestionaleCondominio"
        Dim lFile As String = lPathExport & "\runtime\pigc.sql"
        If My.Computer.FileSystem.FileExists(lFile) Then
            FILE_Delete(lFile, "", Nothing, "", True)
        End If
        lFile = lPathExport & "\ImportPiGC\pigc.sql"
        If My.Computer.FileSystem.FileExists(lFile) Then
            FILE_Delete(lFile, "", Nothing, "", True)
        End If

        Return True
    End Function
    Public Function PatchFixCodiceAtecoCondominioAprile2025(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim lNuovoCodice As String = "970010"
        ' One SQL UPDATE replaces one activity code with another on every matching building; any
        ' result other than esito.OK is logged and reported as False.
        Dim lSqlString As String = "Update condomini set Codice_Attivita = " & MainDB.SqlString(lNuovoCodice) & " where"
        lSqlString &= " Codice_Attivita = " & MainDB.SqlString("970002")
        If MainDB.EseguiSql(lSqlString, "", True, True, False, Nothing, Nothing, True, "") <> esito.OK Then
            FunzioniEStampeBralaTix.MainController.ScriviLog(TipoLog.Errore, "Errore nel fix su codice ateco condomini", "Patch", "", Nothing)
            Return False
        End If
        Return True
    End Function
    Public Function PatchAggiornaNomeCaronte(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The hub name depends only on the configured brand, and the file is saved in both cases.
        If (gConfigurazioneVersione.File.Versione = eBrand.QuiCondominio) Then
            gConfigurazioneVersione.File.NomeHub = "QuiCondominioHub"
        Else
            gConfigurazioneVersione.File.NomeHub = "Caronte"
        End If
        FILECONFIGURAZIONE_Salva()
        Return True
    End Function
    Public Function PatchCreaCatalogoCategoriaRegistrazioniContabili_Sinistro(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim lCatalogo As String = "CategorieRegistrazione"
        Dim lValore As String = "SIN"
        Dim lDescrizione As String = "Sinistro"
        Dim vSistema As Boolean = True
        Dim lErroreCollezione As List(Of CMessaggio) = Nothing
        If Not Assigned(CatalogoGlobale_Crea(lCatalogo, lValore, lDescrizione, vSistema, lErroreCollezione, True, False, "SIN", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo CategorieRegistrazione - SIN", "Patch", "", Nothing)
            Return False
        End If
        Return True
    End Function
    Public Function PatchValoriDefaultOpzioniProgramma(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim lParam As CParametroSistema = FunzioniFrameWorkMS.GetParametroProgramma("Comunicazioni", _
        "AbilitaAccountEmailAmministratore", True, "", "")
        ' Sets the parameter to True when it has Id 0 or is False, then persists the whole
        ' ParametriProgramma set; a parameter that is already True is left alone.
        If lParam.Id = 0 OrElse lParam.ValoreBooleano = False Then
            lParam.ValoreBooleano = True
            MainController.ParametriProgramma.Persisti(False, True, True, False, "")
        End If

        Return True
    End Function
    Public Function PatchRimuoviRustDesk(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Deletes three files from the application folder, the configured executable and two
        ' temporary copies, without checking the results.
        Dim lDestinaarioFile As String = MainInstaller.Applicazione_GetPath & "\" & MainInstaller.NomeExeRustDesk
        FILE_Delete(lDestinaarioFile, "", Nothing, "", False)
        lDestinaarioFile = MainInstaller.Applicazione_GetPath & "\RustDesk_tmp.exe"
        FILE_Delete(lDestinaarioFile, "", Nothing, "", False)
        lDestinaarioFile = MainInstaller.Applicazione_GetPath & "\RustDesk.exe_tmp.exe"
        FILE_Delete(lDestinaarioFile, "", Nothing, "", False)

        Return True
    End Function

    Public Function PatchFixLinkVMeet(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Both domains are lower-cased so they can be compared against the lower-cased link below.
        Dim lOldDomain As String = "https://conferenze.partner.example".ToLower
        Dim lNewDomain As String = "https://conferenze.gestionale.example".ToLower
        Dim lElencoCondomini As New CPerCollection(GetType(CCondominio), Nothing, Nothing)
        ' Selects buildings whose SysUtils contains the old domain anywhere, in any case, by
        ' lowering the column in SQL.
        lElencoCondomini.ListaCondizioni.AggiungiFiltro("", MainDB.SqlLower & "(sysutils)", "Like",
                                                        MainDB.SqlString("%" & lOldDomain & "%"), "", False, " AND ", "", "", Nothing, Nothing)
        lElencoCondomini.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
        For Each lCondominio As CCondominio In lElencoCondomini
            ' The link is lower-cased before the replace, so the old domain is found in any case.
            ' The saved link is the lower-case form with the domain swapped.
            Dim lLink As String = lCondominio.LinkVmeet.ToLower
            lCondominio.LinkVmeet = lLink.ToLower.Replace(lOldDomain, lNewDomain)
            If lCondominio.State <> PerState.psNoModificato Then lCondominio.Persisti(True, True, False, Nothing, False, True, True)
        Next

        Return True
    End Function
    Public Function PatchCreaCatalogoCategoriaRegistrazioniContabili_EventoNonIndennizzabile(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim lCatalogo As String = "CategorieRegistrazione"
        Dim lValore As String = "NI"
        Dim lDescrizione As String = "Evento non indennizzabile"
        Dim vSistema As Boolean = True
        Dim lErroreCollezione As List(Of CMessaggio) = Nothing
        ' Same catalog pattern for the "NI" category entry.
        If Not Assigned(CatalogoGlobale_Crea(lCatalogo, lValore, lDescrizione, vSistema, lErroreCollezione, True, False, "NI", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo CategorieRegistrazione - NI", "Patch", "", Nothing)
            Return False
        End If
        Return True
    End Function
    Public Function PatchCreaCatalogoSolleciti5(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim lCatalogo As String = "TipiLettereSollecito"
        Dim lValore As String = "TEL"
        Dim lDescrizione As String = "Telefonata di sollecito"
        Dim vSistema As Boolean = True
        Dim lErroreCollezione As List(Of CMessaggio) = Nothing
        ' Same catalog pattern as the other reminder-letter patch; on failure the log entry uses
        ' "TEL" as its source.
        If Not Assigned(CatalogoGlobale_Crea(lCatalogo, lValore, lDescrizione, vSistema, lErroreCollezione, False, False, "", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo solleciti: 'TEL' ", "TEL", "", Nothing)
            Return False
        End If
        Return True
    End Function
End Module
