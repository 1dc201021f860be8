' Holds a set of upgrade patches, each a Boolean function that takes a sender and a checklist,
' returns True when its step succeeded and False to report a failure. Most patches add entries to
' global catalogs through CatalogoGlobale_Crea, checking each result with Assigned and stopping at
' the first entry that fails, after logging it. Other patches rebuild the database metadata of one
' persistent class, restricted to certain databases or installations. Others fill null columns or
' parameters with direct SQL, or copy and rename existing records, persisting only objects whose
' state shows a change.
Imports Microsoft.VisualBasic

Imports Ionic.Zip
Imports Ionic.Zlib


Imports PdfSharp
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports System.Collections.Generic

Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.error_messages

Partial Public Module mMSPatch
    ''' <summary>
    ''' Adds supplier-type entries to the TipiCategorie catalog in a fixed order; the first failed
    ''' creation is logged and returns False, so entries after it are not attempted.
    ''' </summary>
    Function PatchAggiungiCatalogoTipiFornitori2(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim vMessaggio As List(Of CMessaggio) = Nothing
        If Not Assigned(CatalogoGlobale_Crea("TipiCategorie", "LATT", "Lattoniere", True, vMessaggio)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: '" & "LATT" & "' ", "Patch")
            Return False
        End If

        ' The message list is reset before every creation so that a list left over from the
        ' previous call is not passed on.
        vMessaggio = Nothing
        If Not Assigned(CatalogoGlobale_Crea("TipiCategorie", "SERV", "Impresa di servizi", True, vMessaggio)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: '" & "SERV" & "' ", "Patch")
            Return False
        End If

        vMessaggio = Nothing
        If Not Assigned(CatalogoGlobale_Crea("TipiCategorie", "FERR", "Ferramenta", True, vMessaggio)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: '" & "FERR" & "' ", "Patch")
            Return False
        End If

        vMessaggio = Nothing
        If Not Assigned(CatalogoGlobale_Crea("TipiCategorie", "TERMTEC", "Termotecnico", True, vMessaggio)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: '" & "TERMTEC" & "' ", "Patch")
            Return False
        End If

        vMessaggio = Nothing
        If Not Assigned(CatalogoGlobale_Crea("TipiCategorie", "TERMTEC", "Termotecnico", True, vMessaggio)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: '" & "TERMTEC" & "' ", "Patch")
            Return False
        End If

        vMessaggio = Nothing
        If Not Assigned(CatalogoGlobale_Crea("TipiCategorie", "INFI", "Infissi", True, vMessaggio)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo tipo fornitore: '" & "INFI" & "' ", "Patch")
            Return False
        End If


        Return True
    End Function

    Public Function PatchAggiungiTipoInterventoCLPC_2019(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim vMessaggio As List(Of CMessaggio) = Nothing
        ' The extra "Z" goes in an optional position of CatalogoGlobale_Crea that the other calls
        ' in this module leave empty or fill with a number.
        If Not Assigned(CatalogoGlobale_Crea("TipoSpesaCertificazioneStraordinaria", "Z", "Riqualificazione energetica - impianti fonti rinnovabili", True, vMessaggio, , , "Z")) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: TipoSpesaCertificazioneStraordinaria - Z", "Patch")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Rebuilds metadata for the personnel-detail class only when debugging or when one of the
    ''' listed studio flags is set. The result of the rebuild is ignored, so this patch always
    ''' reports success.
    ''' </summary>
    Public Function PatchNuoviCampiV225(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean

        If MainController.IsDebugging OrElse
               MainInstaller.AnagraficaStudio.IsTelnevo OrElse MainInstaller.AnagraficaStudio.IsDranorel OrElse MainInstaller.AnagraficaStudio.IsPrineRa Or MainInstaller.AnagraficaStudio.IsSolraFen Then
            Dim vDettaglioPersonale As New CCLPC_DettaglioPersonale
            MainDB.CostruisciMetadati(False, False, "", "", True, Nothing, vDettaglioPersonale)
        End If


        Return True
    End Function

    Public Function PatchCreaTipoCreditoCedutoCLPC(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim vMessaggio As List(Of CMessaggio) = Nothing

        ' Creates the two credit-transfer types in order; a failure on the first means the second
        ' is never created.
        If Not Assigned(CatalogoGlobale_Crea("CLPC_TipoCessioneCredito", "CES", "Cessione del credito", True, vMessaggio)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo ""Cessione del credito"": '" & "CES" & "' ", "Patch")
            Return False
        End If

        vMessaggio = Nothing
        If Not Assigned(CatalogoGlobale_Crea("CLPC_TipoCessioneCredito", "SCO", "Contributo mediante sconto", True, vMessaggio)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo ""Contributo mediante sconto"": '" & "SCO" & "' ", "Patch")
            Return False
        End If

        Return True
    End Function

    Function PatchModificaTipoPagamentoCessioneCreditoSconto(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean

        ' Looks for the first payment type whose Valore is the old code. Once it is renamed, a
        ' later run finds nothing and leaves the catalog unchanged, and a missing entry still
        ' counts as success.
        Dim vTipoPagamento As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiPagamento").TrovaIlPrimoDalValoreDelCampo("Valore", "CESS_CRE_FORN")
        If AssignedAndSet(vTipoPagamento) Then
            With vTipoPagamento
                .Valore = "CES_SCO"
                .DescrizioneBreve = "CES_SCO"
                .Descrizione = "Cessione credito / sconto"
                .DescrizionePlurale = "Cessioni credito / sconti"

                ' Persists only when the assignments actually changed the record, so an entry that
                ' already holds these values is not written again.
                If .State <> PerState.psNoModificato Then
                    .Persisti(True, True, True)
                End If
            End With
        End If

        Return True
    End Function

    Public Function PatchNuoviCampiV225_1(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        ' The gate matches either a specific database name or one of the listed studio flags; all
        ' other installations skip both the rebuild and the update.
        If MainDB.DBName = "geco225xx" OrElse MainInstaller.AnagraficaStudio.IsTelnevo OrElse MainInstaller.AnagraficaStudio.IsDranorel OrElse MainInstaller.AnagraficaStudio.IsPrineRa Or MainInstaller.AnagraficaStudio.IsSolraFen Then
            Dim vMe As CRegistrazioneContabile_Dettaglio
            vMe = New CRegistrazioneContabile_Dettaglio
            ' The metadata rebuild must succeed before the UPDATE runs, because the update relies
            ' on the Ignora_In_RA column that the rebuild provides.
            If Not MainDB.CostruisciMetadati(False, False,,, True, Nothing, vMe) Then Return False

            ' Gives existing rows an explicit 'N' in place of null; rows that already hold a value
            ' are left untouched. The query result is not checked.
            Dim vSQL As String = "update RegistrazioniContabiliDettagli set Ignora_In_RA = 'N' where Ignora_In_RA is null"
            MainDB.EseguiSql(vSQL, "", True, False, False, Nothing, Nothing, False)
        End If


        Return True
    End Function

    Function PatchCreaTipoCodiceFlussoFattureTelematiche(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim vNomeCatalogo As String = "TipoCodiceFlussoFattureTelematiche"

        Dim vMessaggio As List(Of CMessaggio) = Nothing
        If Not Assigned(CatalogoGlobale_Crea(vNomeCatalogo, "RIFAMM", "Riferimento amministrazione", True, vMessaggio)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & vNomeCatalogo & ": '" & "RIFAMM" & "' ", "Patch")
            Return False
        End If

        vMessaggio = Nothing
        ' From this entry on, each call passes an increasing number, 1 through 8, in the same
        ' optional position, one per entry in creation order.
        If Not Assigned(CatalogoGlobale_Crea(vNomeCatalogo, "ARTTP", "Articolo - tipo", True, vMessaggio, , , , , 1)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & vNomeCatalogo & ": '" & "ARTTP" & "' ", "Patch")
            Return False
        End If

        vMessaggio = Nothing
        If Not Assigned(CatalogoGlobale_Crea(vNomeCatalogo, "ARTVAL", "Articolo - valore", True, vMessaggio, , , , , 2)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & vNomeCatalogo & ": '" & "ARTVAL" & "' ", "Patch")
            Return False
        End If

        vMessaggio = Nothing
        If Not Assigned(CatalogoGlobale_Crea(vNomeCatalogo, "ADGTP", "Altri dati gestionali - tipo", True, vMessaggio, , , , , 3)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & vNomeCatalogo & ": '" & "ADGTP" & "' ", "Patch")
            Return False
        End If

        vMessaggio = Nothing
        If Not Assigned(CatalogoGlobale_Crea(vNomeCatalogo, "ADGTXT", "Altri dati gestionali - testo", True, vMessaggio, , , , , 4)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & vNomeCatalogo & ": '" & "ADGTXT" & "' ", "Patch")
            Return False
        End If

        vMessaggio = Nothing
        If Not Assigned(CatalogoGlobale_Crea(vNomeCatalogo, "ADGNUM", "Altri dati gestionali - numero", True, vMessaggio, , , , , 5)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & vNomeCatalogo & ": '" & "ADGNUM" & "' ", "Patch")
            Return False
        End If

        vMessaggio = Nothing
        If Not Assigned(CatalogoGlobale_Crea(vNomeCatalogo, "IDCONT", "Identificativo contratto", True, vMessaggio, , , , , 6)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & vNomeCatalogo & ": '" & "IDCONT" & "' ", "Patch")
            Return False
        End If

        vMessaggio = Nothing
        If Not Assigned(CatalogoGlobale_Crea(vNomeCatalogo, "CAUSDOC", "Causale documento", True, vMessaggio, , , , , 7)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & vNomeCatalogo & ": '" & "CAUSDOC" & "' ", "Patch")
            Return False
        End If

        vMessaggio = Nothing
        If Not Assigned(CatalogoGlobale_Crea(vNomeCatalogo, "PIVACF", "Partita IVA / Codice fiscale", True, vMessaggio, , , , , 8)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & vNomeCatalogo & ": '" & "PIVACF" & "' ", "Patch")
            Return False
        End If


        Return True
    End Function

    Function PatchCLPC_CreaTipoAccorpamentoIntervento(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim vNomeCatalogo As String = "CLPC_CriterioAccorpamentoInterventi"

        Dim vMessaggio As List(Of CMessaggio) = Nothing
        ' The first entry is kept in vVoce because it becomes the default criterion in the global
        ' fiscal settings before the remaining entries are created.
        Dim vVoce As CCatalogo = CatalogoGlobale_Crea(vNomeCatalogo, "SEMP", "Accorpa sempre", True, vMessaggio)
        If Not Assigned(vVoce) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & vNomeCatalogo & ": '" & "SEMP" & "' ", "Patch")
            Return False
        End If
        With MainFiscali_ImpostazioniGlobali
            ' The previous criterion is saved so the in-memory settings can be put back if
            ' persisting the new link fails.
            Dim vCriterioPrecedente = .LinkCLPCCiterioAccorpamentoInterventi
            .LinkCLPCCiterioAccorpamentoInterventi = vVoce
            If .State <> PerState.psNoModificato Then
                ' When persisting fails, the link is restored and the patch returns False, so the
                ' ESE and MAI entries below are not created.
                If .Persisti <> RisultatoPersistenza.OK Then
                    .LinkCLPCCiterioAccorpamentoInterventi = vCriterioPrecedente
                    Return False
                End If
            End If
        End With

        vMessaggio = Nothing
        ' The numbers 1 and 2 follow the same optional position used for the flow-code catalog,
        ' one per entry in creation order.
        vVoce = CatalogoGlobale_Crea(vNomeCatalogo, "ESE", "Accorpa per esercizio", True, vMessaggio, , , , , 1)
        If Not Assigned(vVoce) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & vNomeCatalogo & ": '" & "ESE" & "' ", "Patch")
            Return False
        End If

        vMessaggio = Nothing
        vVoce = CatalogoGlobale_Crea(vNomeCatalogo, "MAI", "Non accorpare", True, vMessaggio, , , , , 2)
        If Not Assigned(vVoce) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & vNomeCatalogo & ": '" & "MAI" & "' ", "Patch")
            Return False
        End If

        Return True
    End Function

    Public Function PatchEFATT_ScorporaRagioneSocialeConVerificaCF(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim vAnagrafica As CAnagrafica
        Dim vAnagraficheMP As CPerCollection
        Dim vRes As Boolean = False

        Dim vPrOp As CProgressoOperazione = Nothing

        Try
            Dim vParametri As Object = Nothing
            ' A failure of the tax-code split patch only breaks into the debugger during
            ' debugging; otherwise the name check below runs anyway.
            If Not PatchScorporaCodiceFiscaleAnagrafica(vParametri, Nothing) Then
                If MainController.IsDebugging Then
                    Stop
                End If
            End If

            'anagrafiche senza nome e cognome, ma con codice fiscale
            vAnagraficheMP = New CPerCollection(GetType(CAnagrafica))
            ' Subquery that selects records having a tax code but missing a first name or a
            ' surname; it feeds an "id in (...)" filter on the collection.
            Dim vSQL As String = "(Select anagrafica.id From anagrafica"
            vSQL = vSQL & " where (CF is not null)"
            vSQL = vSQL & " And ((anagrafica.nome is null) or (anagrafica.cognome is null))"
            vSQL = vSQL & ")"
            vAnagraficheMP.ListaCondizioni.AggiungiFiltro(, "id", " in ", vSQL)
            vAnagraficheMP.Carica()

            Dim vCont As Integer = vAnagraficheMP.Count
            vPrOp = New CProgressoOperazione
            ' The total used for the progress bar is the number of loaded records, which vCont
            ' also keeps for the "n di total" text.
            vPrOp.Inizializza(, , vAnagraficheMP.Count, 3)
            Dim aa As Integer = 0

            For Each vAnagrafica In vAnagraficheMP
                aa = aa + 1
                vPrOp.Aggiorna(aa, aa & " di " & vCont, "Verifica anagrafiche....")

                ' Records whose tax code fails validation, or that lack sex, birth date,
                ' birthplace or province, are skipped and keep their current names.
                If ValidazioneCodiceFiscale(vAnagrafica.CodiceFiscale) Then
                    If AssignedAndSet(vAnagrafica.LinkSesso) AndAlso vAnagrafica.DataNascita <> Nothing _
                       AndAlso vAnagrafica.LuogoNascita <> "" AndAlso vAnagrafica.ProvinciaNascita <> "" Then
                        ' The cadastral code of the birth town is one input of CF_Calcola, so a
                        ' record can only be matched when its birthplace resolves to a town.
                        Dim vCodCatastaleNascita As String = MainGestoreFiscali.TrovaComune(vAnagrafica.LuogoNascita, vAnagrafica.ProvinciaNascita, "", False, False).CodiceCatastale
                        Dim vNome As String = ""
                        Dim vCognome As String = ""
                        Dim vCfUgualeVariazioneNomeCognome As Boolean = False

                        'nome primo cognome
                        ScorporaRagioneSociale(vAnagrafica.RagioneSociale, True, vNome, vCognome)
                        If vNome <> "" AndAlso vCognome <> "" Then
                            ' Both codes are lower-cased before comparison, so a stored code in
                            ' any letter case still matches. Sex is passed as "M" for male and "F"
                            ' for any other value.
                            If CF_Calcola(vCognome, vNome, vAnagrafica.DataNascita, IIf(vAnagrafica.LinkSesso.Valore = eSesso.Maschio, "M", "F"), vCodCatastaleNascita).ToLower = vAnagrafica.CodiceFiscale.ToLower Then
                                vCfUgualeVariazioneNomeCognome = True
                            Else
                                'primo nome primo cognome al contrario
                                ScorporaRagioneSociale(vAnagrafica.RagioneSociale, False, vNome, vCognome)
                                If CF_Calcola(vCognome, vNome, vAnagrafica.DataNascita, IIf(vAnagrafica.LinkSesso.Valore = eSesso.Maschio, "M", "F"), vCodCatastaleNascita).ToLower = vAnagrafica.CodiceFiscale.ToLower Then
                                    vCfUgualeVariazioneNomeCognome = True
                                End If
                            End If
                        End If

                        ' vNome and vCognome hold the last split that was tried, and the flag is
                        ' set only when that split reproduced the stored code, so only a confirmed
                        ' pair is written.
                        If vCfUgualeVariazioneNomeCognome Then
                            vAnagrafica.Nome = vNome
                            vAnagrafica.Cognome = vCognome

                            If vAnagrafica.State <> PerState.psNoModificato Then
                                vAnagrafica.Persisti()
                            End If
                        End If

                    End If
                End If
            Next

            ' Any exception inside the loop ends the whole pass, is logged, and leaves vRes False;
            ' records already persisted before it stay saved.
            vRes = True
        Catch ex As Exception
            MainController.ScriviLog(TipoLog.Errore, ex.Message,,, ex)
        End Try

        ' The progress display is closed on both success and failure, because it may already exist
        ' when an exception is raised.
        If vPrOp IsNot Nothing Then
            vPrOp.Termina()
        End If

        Return vRes
    End Function

    Function PatchEFATT_SetDataUltimoControllo1(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim vSql As String

        ' Sets the last-downloaded date parameter to a fixed date. The class-name LIKE prefix
        ' matches every settings class whose name starts with that text.
        vSql = "Update parametri set valore_data = " & MainDB.SqlDate(New Date(2020, 1, 28))
        vSql = vSql & " where (nome_oggetto = 'Scaricate_Fino_Al')"
        vSql = vSql & " And (nome_classe like 'CFattureTelematiche_FattureElettroniche_ImpostazioniServizio%')"
        vSql = vSql & " and (descrizione = 'Parametri')"
        MainDB.EseguiSql(vSql, "", True, True, False, Nothing, Nothing, True)

        Return True
    End Function

    Function PatchPagamentiIgnoraInFiscali(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim vSql As String

        ' Gives every payment row with a null ignora_in_fiscali flag an explicit 'N'. Unlike the
        ' similar update on accounting details, this patch returns False when the query does not
        ' report OK.
        vSql = "Update registrazionicontabilipagamenti set ignora_in_fiscali = 'N'"
        vSql = vSql & " where (ignora_in_fiscali is null)"
        If MainDB.EseguiSql(vSql, "", True, True, False, Nothing, Nothing, True) = RisultatoQuery.OK Then
            Return True
        End If

        Return False
    End Function

    Public Function Patch_RiscaricaEAggiornaParametriXMLLetti(ByRef vSender As Object, vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        ' Demo installations skip the operation and report success without contacting the site.
        If Not MainInstaller.AnagraficaStudio.IsDemo Then
            Dim vMotivazione As String = "Installazione aggiornamento"

            ' Builds a temporary invoicing object with fresh download settings and returns
            ' whatever the re-download and parameter update report.
            Return New CFattureTelematiche_FatturazioneElettronica With {.LinkImpostazioniDownload = New CFattureTelematiche_ImpostazioniDownload(True)}.Sito_RiscaricaEAggiornaParametriXMLLetti(vMotivazione)
        Else
            Return True
        End If
    End Function

    Public Function PatchNuoviCampiV227(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean

        ' The metadata rebuild is gated by database name or studio flags, but the agenda update
        ' below runs on every installation.
        If MainDB.DBName = "geco227xx" OrElse MainInstaller.AnagraficaStudio.IsQuadelio OrElse MainInstaller.AnagraficaStudio.IsBrataNia Then
            Dim vMe As New CSchedaLavoro_Incarico
            If Not MainDB.CostruisciMetadati(False, False,,, True, Nothing, vMe) Then
                Return False
            End If
        End If

        Dim vMsAgendaElementi As New CPerCollection(GetType(CMSAgenda_Elemento))
        ' Selects agenda elements of the job-sheet assignment type whose Annotazioni is still
        ' null, so elements already filled by an earlier run are not loaded again.
        vMsAgendaElementi.ListaCondizioni.AggiungiFiltro(, "Id_Tipo", " = ", MainDB.TrovaCollezioneGlobale("TipiAgenda").TrovaIlPrimoDalValoreDelCampo("Valore", CMSGestoreAgenda.eTipoAgenda.eTA_SchedaLavoro_Incarico).Id)
        vMsAgendaElementi.ListaCondizioni.AggiungiFiltro(, "Annotazioni", " is ", "null")
        vMsAgendaElementi.Carica()

        Dim vCont As Integer = vMsAgendaElementi.Count
        ' With no matching elements, no progress display is created.
        If vCont > 0 Then
            Dim vPrOp As New CProgressoOperazione
            vPrOp.Inizializza(, , vCont)
            Dim aa As Integer = 0
            For Each vMsElemento As CMSAgenda_Elemento In vMsAgendaElementi
                aa = aa + 1
                vPrOp.Aggiorna(aa, "Aggiornamento agenda", "Elemento " & aa & "/" & vCont)
                ' Elements whose linked object is not a set job sheet are left with null
                ' annotations; the others copy the sheet's Note and are persisted only if that
                ' changed them.
                Dim vSdl As CSchedaLavoro_Incarico = vMsElemento.LinkOggetto
                If AssignedAndSet(vSdl) Then
                    vMsElemento.Annotazioni = vSdl.Note

                    If vMsElemento.State <> PerState.psNoModificato Then
                        vMsElemento.Persisti()
                    End If
                End If
            Next
            vPrOp.Termina()
        End If

        Return True
    End Function

    Public Function PatchCreaTipoCodificaTesto(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim vNomeCatalogo As String = "CodificaTesto"

        Dim vMessaggio As List(Of CMessaggio) = Nothing

        ' The three encodings pass 1, 2 and 3 in a different optional position from the numbered
        ' entries of the other catalogs.
        If Not Assigned(CatalogoGlobale_Crea(vNomeCatalogo, "UTF8", "UTF8", True, vMessaggio, , , 1)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & vNomeCatalogo & ": '" & "UTF8" & "' ", "Patch")
            Return False
        End If

        vMessaggio = Nothing
        If Not Assigned(CatalogoGlobale_Crea(vNomeCatalogo, "UTF7", "UTF7", True, vMessaggio, , , 2)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & vNomeCatalogo & ": '" & "UTF7" & "' ", "Patch")
            Return False
        End If

        vMessaggio = Nothing
        If Not Assigned(CatalogoGlobale_Crea(vNomeCatalogo, "ASCII", "ASCII", True, vMessaggio, , , 3)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo " & vNomeCatalogo & ": '" & "ASCII" & "' ", "Patch")
            Return False
        End If

        Return True
    End Function

    Function PatchNuoviParametriIntestazioneStampe(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean

        ' Fetches the old combined CF/VAT parameter with False as third argument; when it comes
        ' back as Nothing there is nothing to migrate and the patch succeeds.
        Dim vParametro As CParametroSistema = GetParametroProgramma("Stampe", "IncludiCFPIVAInIntestazioniStampe", False)
        If vParametro IsNot Nothing Then
            Dim vParametroCF As CParametroSistema = GetParametroProgramma("Stampe", "IncludiCFInIntestazioniStampe")
            ' The old value is copied into both new parameters before the old one is deleted, so
            ' the setting survives the split. Because the old parameter is removed, a second run
            ' does nothing.
            vParametroCF.ValoreBooleano = vParametro.ValoreBooleano
            If vParametroCF.State <> PerState.psNoModificato Then vParametroCF.Persisti()

            Dim vParametroPIVA As CParametroSistema = GetParametroProgramma("Stampe", "IncludiPIVAInIntestazioniStampe")
            vParametroPIVA.ValoreBooleano = vParametro.ValoreBooleano
            If vParametroPIVA.State <> PerState.psNoModificato Then vParametroPIVA.Persisti()

            vParametro.Elimina()
        End If

        Return True
    End Function

    Function PatchCampiNonNulliParametriSistema(ByRef vSender As Object, ByVal vCheckList As System.Windows.Forms.CheckedListBox) As Boolean
        Dim vMe As New CParametroSistema
        ' Rebuilds the metadata of the system-parameter class; a failed rebuild is logged and
        ' reported as False.
        If Not MainDB.CostruisciMetadati(False, False,,, True, Nothing, vMe) Then
            MainController.ScriviLog(TipoLog.Errore, "PatchCampiNonNulliParametriSistema", "Ricostruzione parametri non effettuata")
            Return False
        End If

        Return True
    End Function
End Module
