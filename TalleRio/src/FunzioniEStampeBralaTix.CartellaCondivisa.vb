' Gathers helper routines used across the program: a consistency check on the shared folder,
' duplication and lookup of accounting registrations, UI state for the CLPC intervention fields,
' file merging, attachment export, the delibere dossier print, and distinct-value helpers for
' collections. The shared-folder check uses two stores that must agree: a system parameter in the
' database and a Check.log file in the shared folder. CartellaCondivisa_CheckPercorso reads both
' and compares them. When they need renewing, CartellaCondivisa_AggiornaCheck stamps the parameter
' with today's date, a random token and this machine's name, persists it, and only then writes the
' same token to the file. A workstation pointing at a different folder therefore finds a token
' that doesn't match the database.
Imports System.IO
Imports System.Security

Imports MSControls
Imports MessaggiTrayGeco.enumMessaggiTrayGeco

Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>
    ''' Returns the first detail matching either the sub-chapter id or the quota id, optionally
    ''' narrowed by a case-insensitive description. A zero id switches that criterion off, so with
    ''' both ids zero nothing can match and Nothing comes back. Example: sub-chapter 0, quota 7,
    ''' empty description returns the first detail whose LinkQuota.Id is 7.
    ''' </summary>
    Public Function RegistrazioniDettagli_GetEquivalente(ByRef pDettagli As CPerCollection, _
                                                        ByVal pIdSottoCapitolo As Integer, _
                                                        ByVal pIdQuota As Integer, _
                                                        ByVal pDescrizione As String) As CRegistrazioneContabile_Dettaglio

        ' Halts in the debugger when running under debugging and does nothing otherwise.
        If MainController.IsDebugging Then Stop
        Dim wD As CRegistrazioneContabile_Dettaglio = Nothing

        For Each wD In pDettagli
            ' The description acts as a filter on both id tests that follow; an empty description
            ' lets every detail through.
            If Not pDescrizione = "" AndAlso Not wD.Descrizione.ToLower = pDescrizione.ToLower Then Continue For
            If pIdSottoCapitolo <> 0 AndAlso AssignedAndSet(wD.LinkSottocapitolo) AndAlso wD.LinkSottocapitolo.Id = pIdSottoCapitolo Then Return wD
            If pIdQuota <> 0 AndAlso AssignedAndSet(wD.LinkQuota) AndAlso wD.LinkQuota.Id = pIdQuota Then Return wD
        Next

        Return Nothing
    End Function


#Region " Cartella condivisa "

    ''' <summary>
    ''' Loads the newest shared-folder check parameter, matched on group, subgroup and property
    ''' name. If none exists, it returns an unsaved default with an empty token and no date, which
    ''' later forces a fresh check to be generated.
    ''' </summary>
    Public Function CartellaCondivisa_GetParametroCheck() As CParametroSistema
        Const pGruppo As String = "cartella condivisa"
        Const pSottoGruppo As String = "check"
        Const pNomeProprietà As String = "valore"

        Dim wColl As New CPerCollection(GetType(CParametroSistema))

        wColl.ListaCondizioni.AggiungiFiltro("", "gruppo", " = ", MainDB.SqlString(pGruppo), "", True, " AND ")
        wColl.ListaCondizioni.AggiungiFiltro("", "sotto_gruppo", " = ", MainDB.SqlString(pSottoGruppo), "", True, " AND ")
        wColl.ListaCondizioni.AggiungiFiltro("", "nome_proprieta", " = ", MainDB.SqlString(pNomeProprietà), "", True, " AND ")
        ' Sorting by id descending makes wColl(0) the most recently created record if duplicates
        ' exist.
        wColl.ListaOrdinamenti.Add("id DESC")

        wColl.Carica(True)

        If wColl.Count = 0 Then
            Return New CParametroSistema With {.Gruppo = pGruppo, .SottoGruppo = pSottoGruppo, .NomeProprietà = pNomeProprietà, .Descrizione = "controllo posizione cartella condivisa", .ValoreData = Nothing, .ValoreStringa = ""}
        Else
            Return wColl(0)
        End If

    End Function

    Public Function CartellaCondivisa_GetPercorsoFileCheck() As String
        ' The check file always sits at the root of the shared folder and is named Check.log.
        Return CartellaCondivisa_GetPercorso(True, "") & "\Check.log"
    End Function

    Public Function CartellaCondivisa_ScriviFileCheck(ByRef pParametroCheck As CParametroSistema, _
                                                      Optional ByRef pErroreRestituito As String = "") As Boolean

        With pParametroCheck
            ' Only the token (ValoreStringa) goes into the file; the date and machine name stay in
            ' the database parameter.
            Return FILE_WriteAllText(CartellaCondivisa_GetPercorsoFileCheck, .ValoreStringa, False, pErroreRestituito)
        End With

    End Function

    Public Function CartellaCondivisa_LeggiFileCheck(Optional ByRef pErroreRestituito As String = "") As String
        Dim wFile As String

        wFile = CartellaCondivisa_GetPercorsoFileCheck()
        ' A missing or empty file yields an empty string and leaves the error text untouched, so
        ' the caller treats it as "no check yet" rather than as an error.
        If FILE_EsisteNonVuoto(wFile) Then
            Return FILE_ReadAllText(wFile, False, pErroreRestituito)
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' An empty path is accepted as valid. Only a non-empty path that does not exist as a directory
    ''' triggers the warning and returns False.
    ''' </summary>
    Public Function CartellaCondivisa_VerificaPercorsoAttuale(pPercorsoAttuale As String) As Boolean
        If pPercorsoAttuale <> "" AndAlso Not My.Computer.FileSystem.DirectoryExists(pPercorsoAttuale) Then
            MSMsgBox("VERIFICA CARTELLA CONDIVISA" & vbCrLf & vbCrLf & _
                     "Il percorso impostato su questa postazione:" & vbCrLf & _
                     pPercorsoAttuale & vbCrLf & _
                     "non risulta accessibile / non è valido" & vbCrLf & vbCrLf & _
                     "Verificare questa impostazione nelle opzioni del programma!",,
                     vbExclamation)
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns True when the folder is considered consistent or the check is skipped. It returns
    ''' False only after warning the user, or when renewing the check fails. The branches are tested
    ''' in order, so a read error is handled before any comparison is attempted.
    ''' </summary>
    Public Function CartellaCondivisa_CheckPercorso() As Boolean
        Dim wParamLocale As CParametroSistema
        Dim wParamCheck As CParametroSistema
        Dim wErrore As String
        Dim wStringaCheck As String

        ' The per-workstation flag lets a user bypass the whole check; it is read before the file
        ' or database are touched.
        wParamLocale = MainInstaller.GetParametroLocale("Cartelle", "IgnoraVerificaCartellaCondivisa", True)
        If wParamLocale.ValoreBooleano Then
            'l'utente ha scelto di ignorare il check
            Return True
        End If

        'carica il file e vedi se c'è qualcosa
        wErrore = ""
        wStringaCheck = CartellaCondivisa_LeggiFileCheck(wErrore)
        wParamCheck = CartellaCondivisa_GetParametroCheck()

        ' A read failure is logged but does not block the user, since the folder may simply be
        ' unreachable for a moment.
        If wErrore <> "" Then
            MainController.ScriviLog(TipoLog.Errore, "Check cartella condivisa", wErrore)
            Return True

        ElseIf wStringaCheck = "" AndAlso Not AssignedAndSet(wParamCheck) Then
            ' Neither a file token nor a usable parameter exists yet, so this machine creates the
            ' first check.
            Return CartellaCondivisa_AggiornaCheck(wParamCheck, True)

        ElseIf wParamCheck.ValoreData < Today.Date Then
            'vecchia, aggiorna
            Return CartellaCondivisa_AggiornaCheck(wParamCheck, True)

        ElseIf wStringaCheck = wParamCheck.ValoreStringa Then
            'il file contiene la stessa stringa del parametro, va bene
            Return True

        ElseIf wParamCheck.NomeMacchina.ToLower = MainController.GetComputerName.ToLower Then
            'potrebbe essere successo che questa macchina è stata utilizzata per la modifica della cartella condivisa ma il file prec. Era stato cancellato, lo ricrea
            Return CartellaCondivisa_AggiornaCheck(wParamCheck, True)

        Else
            'sicuramente ci sono problemi!
            MSMsgBox("VERIFICA CARTELLA CONDIVISA" & vbCrLf & vbCrLf & _
                     "Attenzione: possible anomalia nell'impostazione della cartella in cui memorizzare gli allegati, le firme grafiche, ecc..." & vbCrLf & vbCrLf & _
                     "La cartella utilizzata da questo PC:" & vbCrLf & vbCrLf & _
                     CartellaCondivisa_GetPercorso(False, "") & vbCrLf & vbCrLf & _
                     "è diversa da quella impostata sul computer " & wParamCheck.NomeMacchina & ", verificare le impostazioni del programma su entrambi i PC.",,
                     vbExclamation)

            ' Answering Yes makes this PC's folder authoritative: a new token overwrites both the
            ' parameter and the file, and other PCs will then see the mismatch.
            If MSMsgBox("Si desidera indicare a " & MainInstaller.Applicazione_GetNome & " che la cartella condivisa impostata su questo PC è quella che dovrà essere considerata come" & _
                          " la cartella a cui tutti gli altri PC dovranno fare riferimento?", , _
                           vbQuestion + vbYesNo) = vbYes Then
                Return CartellaCondivisa_AggiornaCheck(wParamCheck, True)
            End If

            ' vbDefaultButton2 makes No the default, so pressing Enter skips opening the FAQ
            ' search page.
            If MSMsgBox("Si desiderano ulteriori informazioni su come impostare la ""Cartella condivisa""?", ,
                        vbQuestion + vbYesNo + vbDefaultButton2) = vbYes Then
                Web_OpenURL(MainInstaller.Applicazione_GetURLFaq_Cerca(True) & "?faqstr=cartella")
            End If

        End If

        ' Reached after the mismatch warning when the user declines to take over the check.
        Return False

    End Function

    ''' <summary>
    ''' Renews the check state shared by all workstations. The parameter is persisted before the
    ''' file is written, so a failed database save leaves the old file in place and returns False.
    ''' </summary>
    Public Function CartellaCondivisa_AggiornaCheck(ByRef pParametro As CParametroSistema, pAggiornaFile As Boolean) As Boolean
        Dim wRandomString As New Random

        With pParametro
            .ValoreData = Today.Date
            ' Next(1000000, 9999999) yields a seven-digit number from 1000000 to 9999998, stored
            ' in the string field through implicit conversion.
            .ValoreStringa = wRandomString.Next(1000000, 9999999)
            .NomeMacchina = MainController.GetComputerName
        End With

        ' Persisting is skipped when the object reports no changes; a save result other than
        ' Tsr_Ok aborts before the file is touched.
        If pParametro.State <> PerState.psNoModificato Then
            If Not pParametro.Persisti(True) = TSR_Result.Tsr_Ok Then
                Return False
            End If
        End If

        If pAggiornaFile Then
            Dim wErr As String = ""
            ' A write failure is logged with the returned error text and reported as False, even
            ' though the parameter has already been saved.
            If Not CartellaCondivisa_ScriviFileCheck(pParametro, wErr) Then
                MainController.ScriviLog(TipoLog.Errore, wErr)
                Return False
            End If

        End If

        Return True
    End Function

#End Region

#Region " REGISTRAZIONI CONTABILI "

#Region " AZIONI SULLE REGISTRAZIONI CONTABILI "

    ''' <summary>
    ''' Asks the user for the amount, date and description of a copy, prefilled from the original.
    ''' It returns the new unsaved registration, or Nothing if the dialog is cancelled.
    ''' </summary>
    Public Function REG_Duplica(ByRef pRegistrazioneOriginale As CRegistrazioneContabile) As CRegistrazioneContabile
        Dim wFrm As frmChiediDataImporto = Nothing
        Dim wImporto As Double = pRegistrazioneOriginale.Dovuto()
        Dim wData As Date = pRegistrazioneOriginale.Data
        Dim wDescrizione As String = pRegistrazioneOriginale.Descrizione

        Dim wRegistrazione As CRegistrazioneContabile = Nothing

        wFrm = New frmChiediDataImporto

        If wFrm.Mostra( _
                    "Duplicazione spesa rif. " & pRegistrazioneOriginale.Numero, _
                "Dettagli della nuova registrazione", _
                    "Indicare i dati con cui creare la nuova registrazione", _
                    wImporto, wData, wDescrizione, _
                    False) Then
            'fai qua la creazione
            wRegistrazione = New CRegistrazioneContabile

            ' The clone copies the original's data into the new object first; the fields set below
            ' then override that copy.
            pRegistrazioneOriginale.Clona(False, wRegistrazione)

            'sovrascrivi con i nuovi dati
            DefaultToField(pRegistrazioneOriginale.LinkEsercizio, wRegistrazione.getCampo("Id_Esercizio"))

            ' The copy is always typed as a final-balance (consuntivo) registration, whatever type
            ' the original had, by taking the first catalog entry whose Valore is eTRC_Consuntivo.
            DefaultToField(MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaDalValoreDelCampo("Valore", eTipoRegistrazioneContabile.eTRC_Consuntivo, "", False)(0), wRegistrazione.getCampo("Id_Tipo"))
            DefaultToField(wData, wRegistrazione.getCampo("Data"))

            DefaultToField(wDescrizione, wRegistrazione.getCampo("Descrizione"))
            ' A new number is requested so the copy doesn't reuse the original's number.
            DefaultToField(wRegistrazione.GetNuovoNumeroRegistrazione, wRegistrazione.getCampo("Numero"))

            'ora adegua i dettagli per rispettare l'importo impostato
            wRegistrazione.ApplicaImportoInProporzioneAiDettagli(pRegistrazioneOriginale, wImporto)

            ' Invoice links are dropped so the duplicate does not point at the original's
            ' invoices.
            wRegistrazione.Fatture.Clear()

        End If

        Return wRegistrazione
    End Function

#Region " CLPC "

    ''' <summary>
    ''' Opens a modal picker limited to CLPC registrations of the same condominium and fiscal year,
    ''' excluding the registration itself. It returns the chosen registration, or Nothing if the
    ''' picker is cancelled.
    ''' </summary>
    Public Function CLPC_SelezionaInterventoTrainante(ByRef pRegistrazioneContabile As CRegistrazioneContabile, _
                                                        ByRef pFormRichiedente As Form) As CRegistrazioneContabile
        Dim wFrm As CSceltaRendiconto = Nothing
        Dim wRitorno As CRegistrazioneContabile = Nothing

        wFrm = New CSceltaRendiconto
        wFrm.Titolo = "INTERVENTO TRAINANTE"
        wFrm.Condomini.AggiungiNuovo(pRegistrazioneContabile.LinkEsercizio.LinkCondominio)
        wFrm.Esercizi.AggiungiNuovo(pRegistrazioneContabile.LinkEsercizio)
        wFrm.Tipo = eTipoSceltaRendiconto.Registrazione
        wFrm.SoloCLPC = True
        wFrm.StringaIdRegistrazioniDaScartare = CStr(pRegistrazioneContabile.Id)

        If wFrm.RichiamaModificaModale(, pFormRichiedente) Then
            'fai la selezione
            wRitorno = wFrm.Registrazioni.Selezionato
        End If

        Return wRitorno

    End Function

    ''' <summary>
    ''' Builds a summary of every active intervention type with its deduction rates with and without
    ''' Superbonus, and shows it in the message window.
    ''' </summary>
    Public Sub CLPC_MostraRiepilogoTipologie()
        Dim wLogMsgs As New List(Of CMessaggio)
        Dim wMsg As CMessaggio
        Dim wCS As New CCertificazioneSpeseStraordinarie
        Dim wColl As CPerCollection
        Dim wCat As CCatalogo
        ' The title and both rate lookups below use the fiscal year 2024.
        Dim wTitolo As String = "Aliquote per pagamenti effettuati nell'anno fiscale " & 2024
        Dim wStr As String
        Dim wSgra As Double
        Dim wCgra As Double
        Dim wImg As Image

        wColl = MainDB.TrovaCollezioneGlobale("TipoSpesaCertificazioneStraordinaria")
        ' Sorting by short description fixes the order in which types appear in the summary.
        wColl.Sort(New CPerElementItemComparer("Descrizione_Breve", SortOrder.Ascending, eCPerElementCompareType.Testo))
        For Each wCat In wColl
            If wCat.IsObsoleto Then Continue For
            ' Obsolete types and types with no code are skipped, so they never appear in the
            ' summary.
            If wCat.Valore = "" Then Continue For

            wStr = "Tipo intervento " & wCat.Valore & ": "

            ' aliquote senza il superbonus   superbonus
            wSgra = wCS.GetAliquotaDetrazione(wCat, 2024, False)
            wCgra = wCS.GetAliquotaDetrazione(wCat, 2024, True)

            wImg = My.Resources.Lvw_Info16
            ' A warning icon marks types for which neither rate is available. Example: 50 and 0
            ' keeps the info icon, and the text reads "senza Superbonus: 50% - con Superbonus:
            ' aliquota definita in base alla data di approvazione delibera".
            If wSgra = 0 AndAlso wCgra = 0 Then
                wImg = My.Resources.Lvw_Warning16
            End If

            'messaggio
            wStr &= " (senza Superbonus: "
            If wSgra <> 0 Then
                wStr &= wSgra & "%"
            Else
                wStr &= "aliquota non disponibile"
            End If

            wStr &= " - con Superbonus: "
            If wCgra <> 0 Then
                wStr &= wCgra & "%"
            Else
                wStr &= "aliquota definita in base alla data di approvazione delibera"
            End If

            wStr &= ")"

            'aggiungi la descrizione al log
            wStr = Txt_ConcatenaStringa(wStr, wCat.Descrizione)

            wMsg = New CMessaggio(wImg, wStr, wTitolo)
            LOG_AggiungiMessaggio(wLogMsgs, wMsg)

            ' A blank message after each entry acts as a visual separator in the summary list.
            wMsg = New CMessaggio(Nothing, " ", wTitolo)
            LOG_AggiungiMessaggio(wLogMsgs, wMsg, 100)


        Next

        ' The window is shown only if at least one type produced a message.
        If wLogMsgs.Count > 0 Then
            Dim wFrmM As New frmMessaggio
            wFrmM.Carica(eTipoFrmMessaggio.RiepilogoMessaggi, wLogMsgs, "TIPI INTERVENTO", "Aliquote")

        End If

    End Sub


#End Region

#End Region

#End Region

#Region " MERGING FILES "

    ''' <summary>
    ''' Concatenates the text of the listed files, separated by CRLF, into the result file. Files
    ''' that are missing or empty are skipped. If nothing was collected, no file is written and the
    ''' function still returns True.
    ''' </summary>
    Public Function MergeFiles(pFileDaMergiare As List(Of String), ByVal pPercorsoRisultato As String) As Boolean
        Dim wContenuto As String = ""
        Dim wFile As String
        Dim wContenutoDaRecuperare As String
        Dim wStringa As String = ""

        Try
            For Each wFile In pFileDaMergiare
                If Not FILE_EsisteNonVuoto(wFile) Then Continue For

                wContenutoDaRecuperare = FILE_ReadAllText(wFile, True, "")
                ' A file that exists and is non-empty but reads back as empty aborts the whole
                ' merge with False.
                If wContenutoDaRecuperare = "" Then Return False

                wContenuto = Txt_ConcatenaStringa(wContenuto, wContenutoDaRecuperare, vbCrLf)
            Next

            If wContenuto <> "" Then
                If Not FILE_WriteAllText(pPercorsoRisultato, wContenuto, True, wStringa) Then
                    Return False
                End If
            End If

            Return True
        Catch ex As Exception
            ' Any exception is shown to the user and turned into a False result.
            MSMsgBox(ex.Message,, vbCritical)
        End Try

        Return False

    End Function

#End Region

#Region " Lavorazioni "

    ''' <summary>
    ''' Builds a key for an element: "id-class" when there is a non-zero id and a class name other
    ''' than the base cperelement (compared case-insensitively), otherwise the master GUID. Example:
    ''' 42 and "CCondominio" give "42-CCondominio"; 0 or "CPerElement" fall back to the GUID.
    ''' </summary>
    Public Function Global_GetKeyMainGarbage(pId As Integer, pNomeClasse As String, pMasterguid As String) As String

        If pId <> 0 AndAlso pNomeClasse <> "" AndAlso _
                            pNomeClasse.ToLower <> "cperelement" Then
            Return pId & "-" & pNomeClasse
        Else
            Return pMasterguid
        End If
    End Function

#End Region

#Region " ALLEGATI "

    ''' <summary>
    ''' Copies the attachments' files into a folder the user chooses, overwriting existing files of
    ''' the same name. An empty collection or a cancelled dialog returns False. Otherwise it returns
    ''' True, even if individual copies failed; those failures are only listed to the user.
    ''' </summary>
    Public Function ALLEGATI_Esporta(ByRef pAllegati As CPerCollection) As Boolean
        Dim wPath As String
        Dim wFBD As FolderBrowserDialog
        Dim wAllegato As CAllegato
        Dim wFromFile As String
        Dim wNumeroSelezioneCorrente As Integer
        Dim wNumeroSelezioneMassimo As Integer
        Dim wProgressoOperazione As CProgressoOperazione
        Dim wErrori As New List(Of CMessaggio)
        Dim wMsg As CMessaggio = Nothing
        Dim wTesto As String
        Dim wFilesCopiati As Integer = 0

        If Not COLL_IsNotEmpty(pAllegati) Then Return False

        wFBD = New FolderBrowserDialog
        wFBD.Description = "Selezionare la cartella in cui salvare gli allegati (N.B. i file già esistenti verranno sostituiti)"
        If wFBD.ShowDialog() <> DialogResult.OK Then Return False

        wPath = wFBD.SelectedPath

        wNumeroSelezioneCorrente = 0
        wNumeroSelezioneMassimo = pAllegati.Count

        ' The progress window is created only for more than one attachment; with a single one it
        ' stays Nothing and the update calls below are skipped.
        If pAllegati.Count > 1 Then
            wProgressoOperazione = New CProgressoOperazione
            wProgressoOperazione.Inizializza(True, 0, pAllegati.Count, 1)
        End If

        For Each wAllegato In pAllegati
            wNumeroSelezioneCorrente += 1
            wFromFile = wAllegato.GetPercorsoCompleto()

            If My.Computer.FileSystem.FileExists(wFromFile) Then
                If wProgressoOperazione IsNot Nothing Then _
                            wProgressoOperazione.Aggiorna(wNumeroSelezioneCorrente, "Copia file " & wNumeroSelezioneCorrente & " di " & wNumeroSelezioneMassimo, My.Computer.FileSystem.GetName(wFromFile))

                ' The destination keeps only the source file name, so two attachments with the
                ' same name end up as one file, the later overwriting the earlier.
                If MSCopyFile(wFromFile, wPath & "\" & My.Computer.FileSystem.GetName(wFromFile), wMsg) Then
                    wFilesCopiati += 1
                Else
                    wErrori.Add(wMsg)
                End If
            Else
                ' Missing source files are reported with the attachment description and the
                ' expected path instead of being copied.
                wTesto = wAllegato.CreaDescrizioneLunga & vbCrLf & wFromFile
                wMsg = New CMessaggio(My.Resources.Lvw_Errore16, wTesto, "File non trovato")
                LOG_AggiungiMessaggio(wErrori, wMsg)
            End If
        Next

        If Not wProgressoOperazione Is Nothing Then wProgressoOperazione.Termina()

        If wErrori.Count > 0 Then
            Dim wFrmMessaggio As New frmMessaggio
            wFrmMessaggio.Carica(eTipoFrmMessaggio.RiepilogoMessaggi, wErrori, "RIEPILOGO", "SALVA ALLEGATI")
        End If

        ' The offer to open the folder appears only when at least one file was actually copied.
        If wFilesCopiati > 0 Then
            wTesto = "Visualizzare la cartella dove sono stati copiati i file (" & wFilesCopiati & ")?"
            If MSMsgBox(wTesto, , vbQuestion + vbYesNo) = vbYes Then
                MSShell_ApriCartella(wPath)
            End If
        End If

        Return True
    End Function

#End Region

#Region " Stampe varie "

#Region " Fascicoli delibere "

    ''' <summary>
    ''' Asks for the A4 or A3 layout, picks the matching report, and opens the print-options form
    ''' with the delibere. Cancelling the combo prints nothing.
    ''' </summary>
    Public Sub STAMPA_FascicoliDelibere(ByRef pFrm As Form, ByRef pDelibere As CPerCollection)
        Dim wFrmChiediConCombo As frmChiediConCombo
        Dim wCmbItems As New List(Of CCmbItem)
        Dim wCmbItem As CCmbItem
        Dim wReport As CrystalDecisions.CrystalReports.Engine.ReportDocument

        wCmbItem = New CCmbItem("Formato A4", "A4")
        wCmbItems.Add(wCmbItem)
        wCmbItem = New CCmbItem("Formato A3", "A3")
        wCmbItems.Add(wCmbItem)

        wFrmChiediConCombo = New frmChiediConCombo
        wCmbItem = wFrmChiediConCombo.Mostra( _
                            "STAMPA FASCICOLO DELIBERE", "Dettagli della stampa", "Selezionare il formato del fascicolo", wCmbItems,,,,, 0)

        'Ora qualcosa va sempre stampata
        If Assigned(wCmbItem) Then
            pFrm.Cursor = Cursors.WaitCursor

            If wCmbItem.Chiave = "A4" Then
                wReport = New rptModelloAvviso_FascicoloDelibere
            Else
                wReport = New rptModelloAvviso_FascicoloDelibereA3
            End If

            Dim wIsCondConstant As Boolean = True
            Dim wCondPrec As CCondominio = Nothing
            Dim wOpzioniStampa As COpzioniStampa
            Dim wTitolo As String = "FASCICOLO DELIBERE"

            ' Finds whether every delibera belongs to the same condominium. The first item sets
            ' the reference and any later mismatch clears it. Example: three delibere of one
            ' condominium keep it; if the second differs, wCondPrec becomes Nothing. An empty
            ' collection also leaves Nothing.
            For Each wDelibera As CModelloAvviso In pDelibere
                If wIsCondConstant Then
                    wIsCondConstant = False
                    wCondPrec = wDelibera.LinkCondominio
                Else
                    With wDelibera
                        If Not CPERELEMENT_RappresentaStessoElemento(.LinkCondominio, wCondPrec) Then
                            wCondPrec = Nothing
                            Exit For
                        End If
                    End With
                End If
            Next

            'Imposta le opzioni di stampa
            wOpzioniStampa = Stampa_InizializzaOpzioni( _
                                wReport, _
                                MainInstaller.AnagraficaStudio.Id,
                                Nothing,
                                Nothing,
                                wTitolo.ToUpper,,,, False)

            ' The condominium code is prefixed only to the export title; the print options were
            ' already built with the plain upper-case title.
            If AssignedAndSet(wCondPrec) Then
                wTitolo = wCondPrec.Codice & " - " & wTitolo
            End If

            wOpzioniStampa.SetTitoloEsportazione(wTitolo)

            'passa la collezione caricata
            Dim wFrmModAv As New frmOS_ModelloAvviso_FascicoloDelibere
            wFrmModAv.Mostra(wOpzioniStampa, wReport, pDelibere)

            ' The wait cursor is restored only after the options form returns.
            pFrm.Cursor = Cursors.Default
        End If

    End Sub

#End Region

#End Region

#Region " COLLEZIONI "

    ''' <summary>
    ''' Returns one element for each distinct value of the given field, compared as strings, keeping
    ''' the first element seen for each value. Example: values "5", "5", "8", "" with exclusion on
    ''' give the elements for 5 and 8. With exclusion off, the empty value also counts as a distinct
    ''' value.
    ''' </summary>
    Public Function COLL_GetElementiCollegati(ByRef pColl As CPerCollection, _
                                              pNomeCampo As String, _
                                              pEscludiValoriNulli As Boolean) As CPerCollection
        Dim wElemento As CPerElement
        Dim wRisultato As New CPerCollection(True, Nothing, MainDB)
        Dim wValore As String

        For Each wElemento In pColl
            wValore = wElemento.getCampo(pNomeCampo).AsString
            If pEscludiValoriNulli AndAlso wValore = "" Then Continue For

            If wRisultato.TrovaIlPrimoDalValoreDelCampo(pNomeCampo, wValore, False) Is Nothing Then
                wRisultato.AggiungiNuovo(wElemento)
            End If
        Next

        Return wRisultato
    End Function

    ''' <summary>
    ''' Returns the element only when the collection yields exactly one distinct field value; zero
    ''' or several values give Nothing.
    ''' </summary>
    Public Function COLL_GetElementoCollegato(ByRef pColl As CPerCollection, _
                                              pNomeCampo As String, _
                                              pEscludiValoriNulli As Boolean) As CPerElement
        Dim wColl As CPerCollection

        wColl = COLL_GetElementiCollegati(pColl, pNomeCampo, pEscludiValoriNulli)
        If wColl.Count = 1 Then
            Return wColl(0)
        Else
            Return Nothing
        End If
    End Function

#End Region

#Region " BOLLETTINI "

#Region " BOLLETTINI - IMPORTAZIONE "

    Public Sub BOLLETTINI_InfoNumeroRighe(pMassimo As Integer, pTestoSuPiùRighe As Boolean)
        Dim wMSG As String

        wMSG = "Questo bollettino prevede la presenza di massimo " & pMassimo & " righe su ogni bollettino." & vbCrLf & vbCrLf
        wMSG = wMSG & "In caso venga attivata l'opzione per permettere la stampa dei testi su ""più righe"" (ed in presenza di descrizioni molto lunghe), diminuire il numero di righe" & _
               " da inserire in ogni bollettino per evitare che alcuni dati non vengano stampati per mancanza di spazio."

        If pTestoSuPiùRighe Then
            wMSG = wMSG & vbCrLf & vbCrLf
            ' Integer division rounds down the suggested row count. Example: a maximum of 7
            ' suggests 3 rows.
            wMSG = wMSG & "Con l'opzione attivata, il valore consigliato per questo bollettino è di " & pMassimo \ 2 & " righe."
        End If

        MSMsgBox(wMSG,, vbInformation)

    End Sub

#End Region

#End Region

#Region " CLPC "

    ''' <summary>
    ''' Syncs the CLPC controls with the selected certification type. Types 1, 2, 13, 14 and 15, or
    ''' no selection, disable the leading-intervention controls and clear any existing link. Only
    ''' type 18 enables the extra type combo. Example: selecting "14" disables the button and label
    ''' and drops a previously linked leading intervention.
    ''' </summary>
    Public Sub CLPC_AggiornaStatoIntervento( _
                                    ByRef pCmbTipoCertificazioneStraordinaria As MSComboBox, _
                                    pCmdInterventoTrainante As MSButton, _
                                    pLnkInterventoTrainante As LinkLabel, _
                                    pLblInterventoTrainante As Label, _
                                    plblTipologiaIntervento18 As Label, _
                                    pCmbTipologiaIntervento18 As MSComboBox, _
                                    ByRef pRegistrazione As CRegistrazioneContabile, _
                                    pCmdAnnullaInterventoTrainante As MSButton)
        Dim wAbilitaInterventoTrainante As Boolean = False
        Dim wAbilitaTipoIntervento18 As Boolean = False

        If pCmbTipoCertificazioneStraordinaria.SelectedIndex <> -1 Then
            Dim wTipo As String

            ' The combo item is mapped back to its catalog entry, whose Valore holds the type code
            ' compared below.
            wTipo = CType(MainController.TrovaCaller(pCmbTipoCertificazioneStraordinaria.SelectedItem), CCatalogo).Valore
            wAbilitaInterventoTrainante = Not (wTipo = "1" OrElse _
                                                 wTipo = "2" OrElse _
                                                 wTipo = "13" OrElse _
                                                 wTipo = "14" OrElse _
                                                 wTipo = "15")
            If wTipo = "18" Then
                'lo prevede solo per il 18
                wAbilitaTipoIntervento18 = True
            End If
        End If

        'Rimuovi il collegamento ad un intervento trainante nel caso sia stata rimossa la tipologia di intervento e fosse modificato 
        'questo campo
        If Not wAbilitaInterventoTrainante AndAlso
                    AssignedAndSet(pRegistrazione.LinkRegistrazioneCLPCTrainante) Then
            ' The link is cleared before the controls are refreshed, so the link label below
            ' reflects the removal.
            pRegistrazione.LinkRegistrazioneCLPCTrainante = Nothing
        End If

        pCmdInterventoTrainante.Enabled = wAbilitaInterventoTrainante
        pLnkInterventoTrainante.Enabled = wAbilitaInterventoTrainante
        pLblInterventoTrainante.Enabled = wAbilitaInterventoTrainante

        CLPC_AggiornaStatoLnkInterventoTrainante(pRegistrazione, pLnkInterventoTrainante, pCmdAnnullaInterventoTrainante)

        ' The type-18 selection is cleared whenever that combo is disabled, so a value from a
        ' previous type is not kept.
        If Not wAbilitaTipoIntervento18 Then _
                    pCmbTipologiaIntervento18.SelectedIndex = -1

        pCmbTipologiaIntervento18.Enabled = wAbilitaTipoIntervento18
        plblTipologiaIntervento18.Enabled = wAbilitaTipoIntervento18

    End Sub

    ''' <summary>
    ''' Removes the leading-intervention link and refreshes the link label and cancel button to
    ''' match.
    ''' </summary>
    Public Sub CLPC_CmdAnnullaInterventoTrainante_Click(ByRef pRegistrazione As CRegistrazioneContabile, _
                                                        pLnkInterventoTrainante As LinkLabel, _
                                                        pCmdAnnullaInterventoTrainante As MSButton)
        pRegistrazione.LinkRegistrazioneCLPCTrainante = Nothing
        CLPC_AggiornaStatoLnkInterventoTrainante(pRegistrazione, pLnkInterventoTrainante, pCmdAnnullaInterventoTrainante)
    End Sub

    ''' <summary>
    ''' Clicking the link opens the linked leading registration for editing when one is set;
    ''' otherwise it hands over to CLPC_CmdInterventoTrainante_Click with the same arguments.
    ''' </summary>
    Public Sub CLPC_LnkInterventoTrainante_LinkClicked(pFormRichiedetne As Form, _
                                                       ByRef pRegistrazione As CRegistrazioneContabile, _
                                                        pLnkInterventoTrainante As LinkLabel, _
                                                        pCmdAnnullaInterventoTrainante As MSButton)
        Dim wRegistrazione As CRegistrazioneContabile = pRegistrazione.LinkRegistrazioneCLPCTrainante

        If AssignedAndSet(wRegistrazione) Then
            wRegistrazione.RichiamaModifica()
            Exit Sub
        End If

        CLPC_CmdInterventoTrainante_Click(pFormRichiedetne, pRegistrazione, pLnkInterventoTrainante, pCmdAnnullaInterventoTrainante)
    End Sub

#End Region

End Module
