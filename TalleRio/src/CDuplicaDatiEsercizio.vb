' Copies chosen data from one Esercizio of a condominium into another Esercizio: millesimal
' tables, chapters (Capitoli), allocation rules and expense registrations. The Seleziona methods
' let the user pick items of the origin Esercizio into four collections. DuplicaDati adds the
' dependencies those picks need and clones everything into the destination. It saves tables, then
' chapters, then rules inside one transaction, and afterwards copies expenses, relinks subchapters
' to rules and can also copy account settings. The two Esercizio values are held in linker fields
' whose filters are set up in the constructor, and the methods use them without a null check, so
' both must be assigned first. Progress appears in a progress form, and each outcome is added as a
' message to the caller's log.
Imports CorePerLicenze

Public Class CDuplicaDatiEsercizio
    Inherits CVirtualElement

    ''' <summary>
    ''' Pick lists holding elements of the origin Esercizio; they are the input of DuplicaDati,
    ''' which may add missing tables and chapters to the first two before cloning.
    ''' </summary>
    Private fCollMillesimi As New CPerCollection(True, Me, MainDB)
    Private fColCapitoli As New CPerCollection(True, Me, MainDB)
    Private fColRegole As New CPerCollection(True, Me, MainDB)
    Private fColSpese As New CPerCollection(True, Me, MainDB)

    ''' <summary>
    ''' Declares the stored fields and the two Esercizio linkers; the non-persistent Id_Condominio
    ''' field limits both pick lists to one condominium.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Dim vCampo As CPerField
        Dim vCampoNonPersistente As CField
        Dim vColFiltroOrigine As New CPerCollection(True, Me, MainDB)
        Dim vColFiltroDestinazione As New CPerCollection(True, Me, MainDB)

        vCampo = ElencoCampi.CreaEAggiungiCampo("Genera_Preventivo", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
        vCampo = ElencoCampi.CreaEAggiungiCampo("Genera_Preventivo_Da_Rendiconto", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
        vCampo = ElencoCampi.CreaEAggiungiCampo("Percentuale_Di_Incremento", PerFieldType.ftDouble, 0, False, True, 0, Nothing, "", Nothing, "")
        vCampo = ElencoCampi.CreaEAggiungiCampo("Impostazioni_CC", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "", Nothing, "")

        ' Not stored, only used as a filter value: both linkers below compare the Esercizio's
        ' Id_Condominio with it.
        vCampoNonPersistente = ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Id_Condominio")
        vCampoNonPersistente.FieldType = PerFieldType.ftInteger

        ' Destination candidates are the condominium's active Esercizio rows ('S' in Attivo),
        ' latest end date first.
        vColFiltroDestinazione.ListaCondizioni.AggiungiFiltro("Esercizi", "Id_Condominio", " = ", "", "", True, " AND ", "", "", vCampoNonPersistente, Nothing)
        vColFiltroDestinazione.ListaCondizioni.AggiungiFiltro("Esercizi", "Attivo", " = ", "'S'", "", True, " AND ", "", "", Nothing, Nothing)
        vColFiltroDestinazione.ListaOrdinamenti.Add("Data_Fine DESC")
        vCampo = ElencoCampi.CreaEAggiungiCampoLinker("Id_Esercizio_Destinazione", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, False, False, 0, "", vColFiltroDestinazione.ListaCondizioni)

        vColFiltroOrigine.ListaCondizioni.AggiungiFiltro("Esercizi", "Id_Condominio", " = ", "", "", True, " AND ", "", "", vCampoNonPersistente, Nothing)
        ' vCampo still holds the destination linker created just above, so the origin list leaves
        ' out whichever Esercizio is chosen as destination; creating the origin linker first would
        ' break this filter.
        vColFiltroOrigine.ListaCondizioni.AggiungiFiltro("Esercizi", "Id", " <> ", "", "", True, " AND ", "", "", vCampo, Nothing)
        vColFiltroOrigine.ListaOrdinamenti.Add("Data_Fine DESC")
        vCampo = ElencoCampi.CreaEAggiungiCampoLinker("Id_Esercizio_Origine", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio", 0, False, False, 0, "", vColFiltroOrigine.ListaCondizioni)

        ' Rounding amount handed to chapter cloning through ArrotondaA.
        vCampo = ElencoCampi.CreaEAggiungiCampo("Arrotonda_A", PerFieldType.ftCurrency, 0, False, True, 1, Nothing, "", Nothing, "")
    End Sub

    ''' <summary>
    ''' Overridden with empty bodies, so closing, saving and cancelling do nothing specific here; in
    ''' this class only DuplicaDati writes data.
    ''' </summary>
    Public Overrides Sub DoChiudiMaschera(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)

    End Sub

    Public Overrides Sub DoSalva(ByVal vSender As Object)

    End Sub

    Public Overrides Sub Annulla(ByVal vSender As Object)

    End Sub

    ''' <summary>
    ''' Lets the user pick the origin Esercizio's millesimal tables. The collection created on the
    ''' first line is replaced at once by the origin's own TabelleMillesimali, so selection flags
    ''' are set on that shared collection. With no picks yet every table is preselected; otherwise
    ''' only tables whose Id matches a pick are, e.g. picks {7} over origin tables {5,7,9} preselect
    ''' only 7.
    ''' </summary>
    Public Sub SelezionaMillesimiOrigine(ByVal vSender As Object)
        Dim vColFiglio As CPerCollection = New CPerCollection(True, Me, MainDB)
        vColFiglio = LinkEsercizioOrigine.TabelleMillesimali

        If TabelleMillesimali.Count = 0 Then
            ' Empty pick list: start with everything selected.
            vColFiglio.SetTuttiSelezionati(True, Nothing)
        Else
            For Each vElemento As CTabellaMillesimale In TabelleMillesimali
                Dim vFound As CPerElement = Nothing
                ' Linear search for each pick; Exit For stops at the first Id match.
                For Each vFound In vColFiglio
                    If vFound.Id = vElemento.Id Then
                        vColFiglio.SettaInSelezionati(vFound, True)
                        Exit For
                    End If
                Next
            Next
        End If
        vColFiglio.StatoDiRicerca = True
        vColFiglio.MultiSelezione = True
        ' A True result is treated as confirmation, and the picks are then replaced by the
        ' selection; on cancel they stay as they were.
        If MainController.CreaForm(vColFiglio, Me, vSender, Application.OpenForms(0), Nothing, CType(vSender, Control).FindForm(), Me, True, True, False) Then
            TabelleMillesimali.Clear()
            TabelleMillesimali.AggiungiSottoCollezione(vColFiglio.Selezionati(), True, False, False, True)
        End If
        ' Runs after confirm and after cancel, so the shared origin collection is not left with
        ' selection flags.
        vColFiglio.SetTuttiSelezionati(False, Me)
    End Sub


    ''' <summary>
    ''' Picks expense registrations through a CSceltaRendiconto dialog limited to the origin
    ''' Esercizio and its condominium, showing condominium and personal expenses with multiple
    ''' selection. Unlike the other pickers, nothing is preselected when the list is empty, and
    ''' confirming with no selection keeps the previous picks instead of emptying them.
    ''' </summary>
    Public Sub SelezionaSpeseOrigine(ByVal vSender As Object)
        Dim vForm As New CSceltaRendiconto
        vForm.Condominiali = True
        vForm.Personali = True
        vForm.Condomini.AggiungiNuovo(LinkEsercizioOrigine.LinkCondominio, -1, Nothing, True, Nothing, True)
        vForm.Esercizi.AggiungiNuovo(LinkEsercizioOrigine, -1, Nothing, True, Nothing, True)
        vForm.Tipo = eTipoSceltaRendiconto.Registrazione
        vForm.SelezioneMultipla = True
        vForm.DisabilitaRicaricaDati = True

        ' Marks registrations already picked as selected in the dialog; there is no Exit For, so
        ' the whole list is scanned for each pick.
        For Each vSpesa As CRegistrazioneContabile In Spese
            For Each vRegistrazione As CRegistrazioneContabile In vForm.Registrazioni
                If vSpesa.Id = vRegistrazione.Id Then
                    vForm.Registrazioni.SettaInSelezionati(vRegistrazione, True)
                End If
            Next
        Next

        If vForm.RichiamaModificaModale(Nothing, Me) Then
            ' Only a non-empty selection replaces Spese.
            If vForm.Registrazioni.Selezionati().Count > 0 Then
                Spese.Clear()
                Spese.AggiungiSottoCollezione(vForm.Registrazioni.Selezionati(), True, False, False, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same pick pattern as SelezionaMillesimiOrigine, over the origin Esercizio's chapters
    ''' obtained with Capitoli(False).
    ''' </summary>
    Public Sub SelezionaPianoDeiContiOrigine(ByVal vSender As Object)
        Dim vColFiglio As CPerCollection = New CPerCollection(True, Me, MainDB)
        vColFiglio = LinkEsercizioOrigine.Capitoli(False)

        If Capitoli.Count = 0 Then
            vColFiglio.SetTuttiSelezionati(True, Nothing)
        Else
            For Each vElemento As CCapitolo In Capitoli
                Dim vFound As CPerElement = Nothing
                For Each vFound In vColFiglio
                    If vFound.Id = vElemento.Id Then
                        vColFiglio.SettaInSelezionati(vFound, True)
                        Exit For
                    End If
                Next
            Next
        End If
        ' Passes the origin Esercizio to the form as a parameter string, e.g. Id 42 gives
        ' "IdEsercizio=42".
        vColFiglio.Parametri = "IdEsercizio=" & LinkEsercizioOrigine.Id

        vColFiglio.StatoDiRicerca = True
        vColFiglio.MultiSelezione = True
        If MainController.CreaForm(vColFiglio, Me, vSender, Application.OpenForms(0), Nothing, CType(vSender, Control).FindForm(), Me, True, True, False) Then
            Capitoli.Clear()
            Capitoli.AggiungiSottoCollezione(vColFiglio.Selezionati(), True, False, False, True)
        End If
        vColFiglio.SetTuttiSelezionati(False, Me)
    End Sub

    ''' <summary>
    ''' Same pick pattern, over the origin Esercizio's allocation rules.
    ''' </summary>
    Public Sub SelezionaRegoleRipartizioneOrigine(ByVal vSender As Object)
        Dim vColFiglio As CPerCollection = New CPerCollection(True, Me, MainDB)
        vColFiglio = LinkEsercizioOrigine.RegoleDiRipartizione

        If Regole.Count = 0 Then
            vColFiglio.SetTuttiSelezionati(True, Nothing)
        Else
            For Each vElemento As CRegolaDiRipartizione In Regole
                Dim vFound As CPerElement = Nothing
                For Each vFound In vColFiglio
                    If vFound.Id = vElemento.Id Then
                        vColFiglio.SettaInSelezionati(vFound, True)
                        Exit For
                    End If
                Next
            Next
        End If
        vColFiglio.StatoDiRicerca = True
        vColFiglio.MultiSelezione = True
        If MainController.CreaForm(vColFiglio, Me, vSender, Application.OpenForms(0), Nothing, CType(vSender, Control).FindForm(), Me, True, True, False) Then
            Regole.Clear()
            Regole.AggiungiSottoCollezione(vColFiglio.Selezionati(), True, False, False, True)
        End If
        vColFiglio.SetTuttiSelezionati(False, Me)
    End Sub

    ''' <summary>
    ''' Adds pTabella to the picks when no pick has its Id and logs an info message; a table already
    ''' present is left alone and nothing is logged. DuplicaDati uses this so tables referenced by
    ''' picked chapters and subchapters are cloned too.
    ''' </summary>
    Private Sub VerificaPresenzaTabella(ByVal pTabella As CTabellaMillesimale, ByVal pLog As List(Of CMessaggio))
        If TabelleMillesimali.TrovaConId(pTabella.Id) Is Nothing Then
            TabelleMillesimali.AggiungiNuovo(pTabella, -1, Nothing, True, Nothing, True)
            Dim vMsg As New CMessaggio(Nothing, "", "", "", False)
            vMsg.Testo = "La tabella " & pTabella.Descrizione & " è stata aggiunta nella lista di duplicazione"
            vMsg.Icona = My.Resources.Lvw_Info16
            pLog.Add(vMsg)
        End If
    End Sub

    ''' <summary>
    ''' Same check for chapters; used for chapters reached through rule details and expense details.
    ''' </summary>
    Private Sub VerificaPresenzaCapitolo(ByVal pCapitolo As CCapitolo, ByVal pLog As List(Of CMessaggio))
        If Capitoli.TrovaConId(pCapitolo.Id) Is Nothing Then
            Capitoli.AggiungiNuovo(pCapitolo, -1, Nothing, True, Nothing, True)
            Dim vMsg As New CMessaggio(Nothing, "", "", "", False)
            vMsg.Testo = "Il capitolo " & pCapitolo.Nome & " è stato aggiunto nella lista di duplicazione"
            vMsg.Icona = My.Resources.Lvw_Info16
            pLog.Add(vMsg)
        End If
    End Sub

    ''' <summary>
    ''' Runs the whole duplication. It adds dependencies to the picks, then clones tables, chapters
    ''' and rules into the destination and saves them in that order inside a transaction; each stage
    ''' runs only if the previous one returned srOk. After success (or srNonEseguito) it copies
    ''' expenses, relinks subchapters to rules and, when Impostazioni_CC is set, copies account
    ''' settings. The returned value is the result of the last save attempted, so with
    ''' Impostazioni_CC set it is the result of saving the destination Esercizio.
    ''' </summary>
    Public Function DuplicaDati(ByRef pLog As List(Of CMessaggio)) As SqlClient.SqlRisultato
        ' The "Buone" collections receive only clones whose Id is 0, that is new elements still to
        ' be saved.
        Dim vColTabelleMillesimizBuone As New CPerCollection(True, Me, MainDB)
        Dim vColCapitoliBuoni As New CPerCollection(True, Me, MainDB)
        Dim vColRegoleBuone As New CPerCollection(True, Me, MainDB)
        Dim vColRegistrazioniBuone As New CPerCollection(True, Me, MainDB)
        ' Despite its name this gathers millesimal tables: the destination's valid ones plus the
        ' new clones, handed to chapter cloning.
        Dim vColSottocapitoliBuoni As New CPerCollection(True, Me, MainDB)
        ' Destination's valid chapters plus the new chapter clones, handed to rule cloning.
        Dim vColCapitoliNuovoRendiconto As New CPerCollection(True, Me, MainDB)

        Dim vFormAttesa As New frmProgressBar
        Dim vLogSkip As Boolean = False
        ' Added first as a success message; later the same object may get a warning or error icon
        ' and text, which changes the entry already in the log.
        Dim vOk As New CMessaggio(My.Resources.Lvw_Ok16, "", "", "", False)
        vOk.Gruppo = "RISULTATO OPERAZIONE"
        vOk.Testo = "Duplicazione dati avvenuta con successo"
        pLog.Add(vOk)

        ' Loads the destination's existing tables, chapters and rules before cloning, so the
        ' Validi lists used below include them.
        LinkEsercizioDestinazione.TabelleMillesimali.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
        LinkEsercizioDestinazione.Capitoli(True)
        LinkEsercizioDestinazione.RegoleDiRipartizione.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)


        ' Adds dependencies in this order: tables of picked chapters and their subchapters, then
        ' chapters of rule details, then chapters of expense details.
        For Each vCapitolo As CCapitolo In Capitoli
            If vCapitolo.LinkTabellaMillesimale IsNot Nothing Then
                VerificaPresenzaTabella(vCapitolo.LinkTabellaMillesimale, pLog)
            End If
            For Each vSottocapitolo As CSottocapitolo In vCapitolo.Sottocapitoli
                ' Tag is reset on each origin subchapter; after saving, the relinking step pairs
                ' origin and destination subchapters by equal non-empty Tag values.
                vSottocapitolo.Tag = 0
                If AssignedAndSet(vSottocapitolo.LinkTabellaMillesimale) Then
                    VerificaPresenzaTabella(vSottocapitolo.LinkTabellaMillesimale, pLog)
                End If
            Next
        Next

        For Each vRegola As CRegolaDiRipartizione In Regole
            For Each vRegoleDettagli As CRegolaDiRipartizione_Dettaglio In vRegola.Dettagli
                ' Rule details reach their chapter through a subchapter; that chapter must be
                ' copied for the rule clone to refer to it.
                If AssignedAndSet(vRegoleDettagli.LinkSottocapitolo.LinkCapitolo) Then
                    VerificaPresenzaCapitolo(vRegoleDettagli.LinkSottocapitolo.LinkCapitolo, pLog)
                End If
            Next
        Next

        For Each vSpesa As CRegistrazioneContabile In Spese
            For Each vSpesaDettaglio As CRegistrazioneContabile_Dettaglio In vSpesa.Dettagli
                ' An expense detail's subchapter chapter must exist in the destination too, so it
                ' joins the chapter picks.
                If AssignedAndSet(vSpesaDettaglio.LinkSottocapitolo) Then
                    VerificaPresenzaCapitolo(vSpesaDettaglio.LinkSottocapitolo.LinkCapitolo, pLog)
                End If
            Next
        Next

        vFormAttesa = New frmProgressBar()
        ' Two steps per table, chapter and rule: each clone loop below advances one step per item.
        ' E.g. 3 tables, 5 chapters and 2 rules give 20 steps, and cloning uses the first 10.
        Dim vNumeroSteps As Integer = ((TabelleMillesimali.Count + Capitoli.Count + Regole.Count) * 2)
        vFormAttesa.Inizializza(0, vNumeroSteps, Nothing)
        vFormAttesa.Show()

        vFormAttesa.Aggiorna(0, "Duplicazione dati...", "")

        Dim vContatore As Integer = 0
        ' Tables, chapters and rules are saved inside this transaction; it is confirmed only when
        ' all three stages return srOk.
        Dim vIdTranzazione As Integer = MainDB.IniziaTransazione(Me)

        For Each vTabella As CTabellaMillesimale In TabelleMillesimali

            ' A null clone marks the run as partial through vLogSkip. A clone with a non-zero Id
            ' is not collected, so only clones with Id 0 are saved as new.
            Dim vTabellaClone As CTabellaMillesimale = vTabella.ClonaInNuovoEsercizio(LinkEsercizioDestinazione, pLog, True, Nothing)
            If vTabellaClone IsNot Nothing Then
                If vTabellaClone.Id = 0 Then
                    vColTabelleMillesimizBuone.AggiungiNuovo(vTabellaClone, -1, Nothing, True, Nothing, True)
                    ' Builds the clone's totals, then runs the totals check against the origin
                    ' table before anything is saved.
                    vTabellaClone.CreaColTotaleMillesimi()
                    TestMillesimi_ConfrontaTotaliDopoDuplicazione(vTabella, vTabellaClone)
                End If
            Else
                vLogSkip = True
            End If

            vContatore += 1
            vFormAttesa.Aggiorna(vContatore, vFormAttesa.lblAttesaSuperiore.Text, "Importazione tabelle...")
        Next
        ' Chapter cloning gets both the tables already in the destination and the new clones, so a
        ' chapter can refer to either.
        If LinkEsercizioDestinazione.TabelleMillesimali.Validi(True).Count > 0 Then
            vColSottocapitoliBuoni.AggiungiSottoCollezione(LinkEsercizioDestinazione.TabelleMillesimali.Validi(True), True, False, False, True)
        End If
        If vColTabelleMillesimizBuone.Count > 0 Then
            vColSottocapitoliBuoni.AggiungiSottoCollezione(vColTabelleMillesimizBuone, True, False, False, True)
        End If

        For Each vCapitolo As CCapitolo In Capitoli
            ' Each chapter clone receives this element's preview options: Genera_Preventivo, the
            ' increment percentage, GeneraPreventivoDaRendiconto and ArrotondaA. New clones are
            ' chosen by the same Id 0 rule as tables.
            Dim vCapitoloClone As CCapitolo = vCapitolo.ClonaInNuovoEsercizio(LinkEsercizioDestinazione, vColSottocapitoliBuoni, pLog, getCampo("Genera_Preventivo").AsBoolean, getCampo("Percentuale_Di_Incremento").GetControlValueValido(False, True), False, GeneraPreventivoDaRendiconto, ArrotondaA)
            If vCapitoloClone IsNot Nothing AndAlso vCapitoloClone.Id = 0 Then
                vColCapitoliBuoni.AggiungiNuovo(vCapitoloClone, -1, Nothing, True, Nothing, True)
            End If

            vContatore += 1
            vFormAttesa.Aggiorna(vContatore, vFormAttesa.lblAttesaSuperiore.Text, "Importazione capitoli...")
        Next

        ' Rules are cloned against the existing destination chapters plus the new chapter clones.
        If LinkEsercizioDestinazione.Capitoli(False).Validi(True).Count > 0 Then
            vColCapitoliNuovoRendiconto.AggiungiSottoCollezione(LinkEsercizioDestinazione.Capitoli(False).Validi(True), True, False, False, True)
        End If
        If vColCapitoliBuoni.Count > 0 Then
            vColCapitoliNuovoRendiconto.AggiungiSottoCollezione(vColCapitoliBuoni, True, False, False, True)
        End If

        For Each vRegola As CRegolaDiRipartizione In Regole
            Dim vRegolaClone As CRegolaDiRipartizione = vRegola.ClonaInNuovoEsercizio(LinkEsercizioDestinazione, vColCapitoliNuovoRendiconto, pLog, False)
            If vRegolaClone IsNot Nothing AndAlso vRegolaClone.Id = 0 Then
                vColRegoleBuone.AggiungiNuovo(vRegolaClone, -1, Nothing, True, Nothing, True)
            End If

            vContatore += 1
            vFormAttesa.Aggiorna(vContatore, vFormAttesa.lblAttesaSuperiore.Text, "Importazione regole...")
        Next

        ' Moves the bar to the end of the cloning range before the save stages start.
        vFormAttesa.Aggiorna(vNumeroSteps, vFormAttesa.lblAttesaSuperiore.Text, "Memorizzazione dati... tabelle")
        vNumeroSteps += TabelleMillesimali.Count

        Dim vCaricato As SqlClient.SqlRisultato

        '== Parto dalle tabelle millesimali ==
        If vColTabelleMillesimizBuone.Count > 0 Then
            ' Tables are saved first, then chapters, then rules, the order in which each was
            ' cloned from the previous one; TestMillesimi_VerificaDecimali runs only after a
            ' successful table save.
            vCaricato = vColTabelleMillesimizBuone.Persisti(True, True, True, False, "")
            If vCaricato = SqlClient.SqlRisultato.srOk Then
                'Testiamo i millesimi
                TestMillesimi_VerificaDecimali()
            End If
        Else
            ' Nothing new to save counts as success, so the next stage still runs.
            vCaricato = SqlClient.SqlRisultato.srOk
        End If

        vFormAttesa.Aggiorna(vNumeroSteps, vFormAttesa.lblAttesaSuperiore.Text, "Memorizzazione dati... piano dei conti")
        vNumeroSteps += Capitoli.Count
        '=== Procedo con i capitoli ===
        If vCaricato = SqlClient.SqlRisultato.srOk Then
            ' Skipped when an earlier stage failed, so vCaricato keeps the first failure.
            If vColCapitoliBuoni.Count > 0 Then
                vCaricato = vColCapitoliBuoni.Persisti(True, True, True, False, "")
            Else
                vCaricato = SqlClient.SqlRisultato.srOk
            End If
        End If

        vFormAttesa.Aggiorna(vNumeroSteps, vFormAttesa.lblAttesaSuperiore.Text, "Memorizzazione dati... regole")
        vNumeroSteps += Regole.Count
        '== e le regole di ripartizione... ==
        If vCaricato = SqlClient.SqlRisultato.srOk Then
            If vColRegoleBuone.Count > 0 Then
                vCaricato = vColRegoleBuone.Persisti(True, True, True, False, "")
            Else
                vCaricato = SqlClient.SqlRisultato.srOk
            End If
        End If
        If vCaricato = SqlClient.SqlRisultato.srOk Then
            ' Confirms only when all three stages succeeded; otherwise the transaction is rolled
            ' back below.
            vCaricato = MainDB.ConfermaTransazione(vIdTranzazione)
        End If
        vFormAttesa.Aggiorna(vNumeroSteps, vFormAttesa.lblAttesaSuperiore.Text, "Completamento operazione")

        ' srNonEseguito is accepted here as well; any other result rolls back and turns the
        ' summary message into an error.
        If vCaricato = SqlClient.SqlRisultato.srOk Or vCaricato = SqlClient.SqlRisultato.srNonEseguito Then
            ' Reloads the destination collections so the expense search and the relinking below
            ' see the saved clones.
            LinkEsercizioDestinazione.TabelleMillesimali.Ricarica(Me, True)
            LinkEsercizioDestinazione.Capitoli(True)
            LinkEsercizioDestinazione.RegoleDiRipartizione.Ricarica(Me, True)
            Dim vNuovoNumeroRegistrazione As Integer = 0
            Dim vRegolaAttuale As CRegolaDiRipartizione
            Dim vPrimaSpesa As CRegistrazioneContabile

            ' The next registration number is requested once, through a temporary registration of
            ' the destination with the first picked expense's type; each moved expense then takes
            ' the following number, whatever its own type.
            If Spese.Count > 0 Then
                vPrimaSpesa = CType(Spese(0), CRegistrazioneContabile)
                vNuovoNumeroRegistrazione = (New CRegistrazioneContabile With {.LinkEsercizio = LinkEsercizioDestinazione, .LinkTipo = vPrimaSpesa.LinkTipo}).GetNuovoNumeroRegistrazione()
            End If

            For Each vSpesa As CRegistrazioneContabile In Spese
                Dim vColCercaClone As New CPerCollection(GetType(CRegistrazioneContabile), Nothing, Nothing)
                ' An expense counts as already copied when the destination has a registration with
                ' the same type and date whose description matches without regard to case:
                ' SqlLower is applied to the column and LCase to the quoted value. E.g. "Pulizia
                ' Scale" and "pulizia scale" on the same date match, and the expense is skipped
                ' with a warning.
                vColCercaClone.ListaCondizioni.AggiungiFiltro("", MainDB.SqlLower() & "(Descrizione)", " = ", LCase(MainDB.SqlString(vSpesa.Descrizione)), "", False, " AND ", "", "", Nothing, Nothing)
                vColCercaClone.ListaCondizioni.AggiungiFiltro("", "Data", " = ", MainDB.SqlDate(vSpesa.Data), "", False, " AND ", "", "", Nothing, Nothing)
                vColCercaClone.ListaCondizioni.AggiungiFiltro("", "id_esercizio", " = ", LinkEsercizioDestinazione.Id, "", True, " AND ", "", "", Nothing, Nothing)
                vColCercaClone.ListaCondizioni.AggiungiFiltro("", "Id_Tipo", " = ", vSpesa.LinkTipo.Id, "", True, " AND ", "", "", Nothing, Nothing)
                vColCercaClone.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
                If vColCercaClone.Count = 0 Then
                    Dim vSpesaClone As New CRegistrazioneContabile
                    ' Copies the expense into a new registration, then spreads the original amount
                    ' over the clone's details in proportion.
                    vSpesa.Clona(False, vSpesaClone, "", False, False, False, Nothing)
                    vSpesaClone.ApplicaImportoInProporzioneAiDettagli(vSpesa, vSpesa.Importo)

                    If vSpesaClone IsNot Nothing Then
                        ' The move receives the current number; only a successful move advances
                        ' the counter and collects the clone for saving.
                        If LinkEsercizioOrigine.SpostaRegistrazioneContabileInAltroEsercizio(pLog, vSpesaClone, LinkEsercizioDestinazione, False, False, vNuovoNumeroRegistrazione) Then
                            vNuovoNumeroRegistrazione += 1
                            vColRegistrazioniBuone.AggiungiNuovo(vSpesaClone, -1, Nothing, True, Nothing, True)
                            Dim vMsg As New CMessaggio(My.Resources.Lvw_Ok16, vSpesa.CreaDescrizioneBreve(False), "Spese duplicate correttamente", "", False)
                            pLog.Add(vMsg)
                        End If
                    Else
                        Dim vMsg As New CMessaggio(My.Resources.Lvw_Errore16, vSpesa.CreaDescrizioneBreve(False), "Spese non duplicate - errore di clonazione", "", False)
                        pLog.Add(vMsg)
                    End If
                Else
                    Dim vMsg As New CMessaggio(My.Resources.Lvw_Warning16, vSpesa.CreaDescrizioneBreve(False), "Spese già esistenti", "", False)
                    pLog.Add(vMsg)
                End If
                vContatore += 1
            Next

            ' When the transaction was confirmed above, these saves are no longer part of it, so a
            ' failure here leaves the saved tables, chapters and rules in place.
            If vColRegistrazioniBuone.Count > 0 Then
                vCaricato = vColRegistrazioniBuone.Persisti(True, True, True, False, "")
                If vCaricato = SqlClient.SqlRisultato.srOk Then
                    Dim vMsg As New CMessaggio(My.Resources.Lvw_Ok16, "Operazione completata con successo", "Duplicazione rendiconto", "", False)
                    pLog.Add(vMsg)
                Else
                    Dim vMsg As New CMessaggio(My.Resources.Lvw_Errore16, "Errore durante la memorizzazione delle spese", "Duplicazione rendiconto", "", False)
                    pLog.Add(vMsg)
                End If
            End If


            ' Relinks allocation rules, and only when new chapters were created. For each origin
            ' subchapter that has a rule, the destination subchapter with the same non-empty Tag
            ' among the new chapters gets the rule returned for the destination Esercizio;
            ' vTrovato ends the search at the first match.
            If vColCapitoliBuoni.Count > 0 Then
                For Each vCapitoloOrigine As CCapitolo In Capitoli
                    For Each vSottoCapitoloOrigine As CSottocapitolo In vCapitoloOrigine.Sottocapitoli
                        Dim vTrovato As Boolean = False
                        If AssignedAndSet(vSottoCapitoloOrigine.LinkRegolaDiRipartizione) Then
                            For Each vCapitoloDestinazione As CCapitolo In vColCapitoliBuoni
                                For Each vSottoCapitoloDestinazione As CSottocapitolo In vCapitoloDestinazione.Sottocapitoli
                                    If vSottoCapitoloOrigine.Tag <> "" AndAlso vSottoCapitoloDestinazione.Tag = vSottoCapitoloOrigine.Tag Then
                                        vRegolaAttuale = vSottoCapitoloDestinazione.GetRegolaAttualeDaVecchioSottocapitolo(vSottoCapitoloOrigine, pLog, LinkEsercizioDestinazione)
                                        vSottoCapitoloDestinazione.LinkRegolaDiRipartizione = vRegolaAttuale
                                        ' Debug-only block: it breaks into the debugger when the
                                        ' link read back differs from the rule just assigned, then
                                        ' assigns it again; outside debugging it has no effect.
                                        If MainController.IsDebugging() Then
                                            If vRegolaAttuale Is Nothing And vSottoCapitoloDestinazione.LinkRegolaDiRipartizione IsNot Nothing Then
                                                If MainController.IsDebugging() Then
                                                    Debugger.Break()
                                                End If
                                            ElseIf vSottoCapitoloDestinazione.LinkRegolaDiRipartizione IsNot vRegolaAttuale Then
                                                If MainController.IsDebugging() Then
                                                    Debugger.Break()
                                                End If
                                            End If
                                            My.Application.DoEvents()
                                            vSottoCapitoloDestinazione.LinkRegolaDiRipartizione = vRegolaAttuale
                                        End If
                                        ' Saved only when the assignment changed its state; a
                                        ' failed save is logged as two warning lines naming the
                                        ' account and the rule.
                                        If vSottoCapitoloDestinazione.State <> PerState.psNoModificato Then
                                            Dim vRisultatoS As SqlClient.SqlRisultato = vSottoCapitoloDestinazione.Persisti(True, True, False, Nothing, False, True, True)
                                            If vRisultatoS <> SqlClient.SqlRisultato.srOk Then
                                                Dim vMsg As New CMessaggio(My.Resources.Lvw_Warning16, "", "", "", False)
                                                vMsg.Gruppo = "COLLEGAMENTO SOTTOCAPITOLI - REGOLE"
                                                vMsg.Testo = "Conto " & vSottoCapitoloDestinazione.LinkCapitolo.Nome & " - " & vSottoCapitoloDestinazione.Descrizione
                                                pLog.Add(vMsg)
                                                vMsg = New CMessaggio(Nothing, "", "", "", False)
                                                vMsg.Gruppo = "COLLEGAMENTO SOTTOCAPITOLI - REGOLE"
                                                vMsg.Testo = "  la regola di ripartizione " & vSottoCapitoloDestinazione.LinkRegolaDiRipartizione.Nome & " è stata trovata ma non è stato possibile associarla al conto indicato sopra"

                                                pLog.Add(vMsg)
                                            End If
                                        End If
                                        vTrovato = True
                                        Exit For
                                    End If
                                Next
                                ' Leaves the chapter loop as well once this subchapter has been
                                ' matched.
                                If vTrovato Then Exit For
                            Next
                        End If
                    Next
                Next
            End If


            'Inserito per aggiornare Conti - Fondi
            If getCampo("Impostazioni_CC").AsBoolean = True Then
                ' For each origin account link, copies the active flag, the default flag and the
                ' F24 default to the destination link with the same LinkConto.Id. Destination
                ' links without a match keep their settings. The whole destination Esercizio is
                ' then saved and its account control refreshed.
                For Each vContoEsercizioOrigine As CPonteEsercizioConto In LinkEsercizioOrigine.ContiEsercizio
                    For Each vContoEsercizioDestinazione As CPonteEsercizioConto In LinkEsercizioDestinazione.ContiEsercizio
                        If vContoEsercizioDestinazione.LinkContoCondominio.LinkConto.Id = vContoEsercizioOrigine.LinkContoCondominio.LinkConto.Id Then
                            vContoEsercizioDestinazione.Attivo = vContoEsercizioOrigine.Attivo
                            vContoEsercizioDestinazione.SetPredefinito(vContoEsercizioOrigine.GetPredefinito(Nothing))
                            vContoEsercizioDestinazione.PredefinitoF24 = vContoEsercizioOrigine.PredefinitoF24
                            Exit For
                        End If
                    Next
                Next
                ' Overwrites vCaricato, so this save decides the returned value.
                vCaricato = LinkEsercizioDestinazione.Persisti(True, True, False, Nothing, False, True, True)
                If vCaricato = SqlClient.SqlRisultato.srOk Then
                    MainController.RefreshControl(LinkEsercizioDestinazione.ContiEsercizio, False)
                    Dim vMsg As New CMessaggio(Nothing, "", "", "", False)
                    vMsg.Icona = My.Resources.Lvw_Ok16
                    vMsg.Gruppo = "CONTI / FONDI"
                    vMsg.Testo = "Impostazioni conti correnti e fondi"
                    pLog.Add(vMsg)
                Else
                    Dim vMsg As New CMessaggio(Nothing, "", "", "", False)
                    vMsg.Icona = My.Resources.Lvw_Errore16
                    vMsg.Gruppo = "CONTI / FONDI"
                    vMsg.Testo = "Errore nelle impostazioni di conti correnti e fondi"
                    pLog.Add(vMsg)
                End If
            End If

            ' A skipped table clone turns the summary message into a warning.
            If vLogSkip Then
                vOk.Icona = My.Resources.Lvw_Warning16
                vOk.Testo = "Alcuni dati potrebbero non essere stati duplicati, verificare il seguente dettaglio"
            End If

        Else
            vOk.Icona = My.Resources.Lvw_Errore16
            vOk.Testo = "Errore nella memorizzazione dei dati, operazione annullata"
            ' Rolls back and marks the summary message as an error.
            MainDB.AnnullaTransazione()
        End If
        ' Marks this element as unmodified whatever the outcome.
        ForzaStato(PerState.psNoModificato)

        vFormAttesa.Close()
        ' Leaves no transaction open on any path, e.g. when a stage returned srNonEseguito and the
        ' commit was never reached.
        If MainDB.InTransazione Then
            MainDB.AnnullaTransazione()
        End If

        Return vCaricato
    End Function

    Public ReadOnly Property TabelleMillesimali() As CPerCollection
        Get
            Return fCollMillesimi
        End Get
    End Property

    Public ReadOnly Property Capitoli() As CPerCollection
        Get
            Return fColCapitoli
        End Get
    End Property

    Public ReadOnly Property Regole() As CPerCollection
        Get
            Return fColRegole
        End Get
    End Property

    Public ReadOnly Property Spese() As CPerCollection
        Get
            Return fColSpese
        End Get
    End Property

    ''' <summary>
    ''' Both descriptions are empty, since CreaDescrizioneBreve returns "".
    ''' </summary>
    Public Overrides Function CreaDescrizioneLunga(Optional ByVal vFromEditor As Boolean = False) As String
        Return CreaDescrizioneBreve(False)
    End Function

    ''' <summary>
    ''' Read and written through the Id_Esercizio_Origine linker field, whose pick list leaves out
    ''' the destination Esercizio.
    ''' </summary>
    Public Property LinkEsercizioOrigine() As CEsercizio
        Get
            Return CType(CType(getCampo("Id_Esercizio_Origine"), CPerLinkField).LinkedElement, CEsercizio)
        End Get
        Set(ByVal Value As CEsercizio)
            CType(getCampo("Id_Esercizio_Origine"), CPerLinkField).LinkedElement = Value
        End Set
    End Property

    ''' <summary>
    ''' Read and written through its linker field; its value also filters the origin pick list.
    ''' </summary>
    Public Property LinkEsercizioDestinazione() As CEsercizio
        Get
            Return CType(CType(getCampo("Id_Esercizio_Destinazione"), CPerLinkField).LinkedElement, CEsercizio)
        End Get
        Set(ByVal Value As CEsercizio)
            CType(getCampo("Id_Esercizio_Destinazione"), CPerLinkField).LinkedElement = Value
        End Set
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional ByVal vFromEditor As Boolean = False) As String
        Return ""
    End Function

    Public Property GeneraPreventivoDaRendiconto() As Boolean
        Get
            Dim vRisultato As Object
            ' The field value may come back as a Boolean or as a flag string; for a string only
            ' "S" counts as True, and setting writes through AsBoolean.
            vRisultato = getCampo("Genera_Preventivo_Da_Rendiconto").GetControlValueValido(True, True)
            If IsBoolean(vRisultato) Then
                Return CType(vRisultato, Boolean)
            Else
                Return (vRisultato = "S")
            End If
        End Get
        Set(ByVal Value As Boolean)
            getCampo("Genera_Preventivo_Da_Rendiconto").AsBoolean = Value
        End Set
    End Property

    Public Property ArrotondaA() As Decimal
        Get
            ' Converts the field value to Decimal; DuplicaDati passes it to chapter cloning as the
            ' rounding amount.
            Return CType(getCampo("Arrotonda_A").GetControlValueValido(True, True), Decimal)
        End Get
        Set(ByVal Value As Decimal)
            getCampo("Arrotonda_A").AsCurrency = Value
        End Set
    End Property
End Class
