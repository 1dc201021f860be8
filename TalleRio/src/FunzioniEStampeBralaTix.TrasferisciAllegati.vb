' Helper routines that pick a single attachment by type, build short text for the top panel,
' report and check process memory on the main form's info label, load and choose catalogue
' entries, choose work sheets, and delete, send to a postal flow or move attachments to another
' owner object. The attachment routines share one pattern: a collection of CAllegato comes in, the
' user confirms or picks in a modal dialog, then each attachment is handled one at a time and the
' affected owners are reloaded and refreshed on screen. The single-attachment ALLEGATI_Trasferisci
' wraps the collection version, and SelezionaSchedaLavoro narrows SelezionaSchedeLavori to one
' result. The memory and catalogue helpers read process data or the main database directly and
' hold no state of their own.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Runtime.InteropServices
Imports Ionic.Zip
Imports TalleRio.GestMSDataSet


Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>
    ''' Returns the one attachment whose LinkTipo is the very same CCatalogo instance as pTipo,
    ''' compared by reference with Is rather than by Id. If nothing matches, or pTipo is not set,
    ''' the result is Nothing. If a second match turns up, the loop stops at once and also returns
    ''' Nothing, so callers get an attachment only when the type is unambiguous. Example:
    ''' attachments typed A, B, A with pTipo A give Nothing.
    ''' </summary>
    Public Function ALLEGATI_GetPerTipo(pTipo As CCatalogo, ByRef pAllegati As CPerCollection) As CAllegato
        Dim lRis As CAllegato

        lRis = Nothing
        If AssignedAndSet(pTipo) Then
            For Each lAllegato As CAllegato In pAllegati
                If lAllegato.LinkTipo Is pTipo Then
                    If lRis Is Nothing Then
                        lRis = lAllegato
                    Else
                        Return Nothing
                    End If
                End If
            Next
        End If

        Return lRis

    End Function

    ''' <summary>
    ''' Builds the text for the top panel: the building's name, optionally followed by its fiscal
    ''' code. When no building is passed or it is not set, a fixed placeholder message is returned
    ''' instead.
    ''' </summary>
    Public Function TESTO_InfoCondominioMSTopPanel(ByVal pCondominio As CCondominio) As String
        Dim lRis As String
        If AssignedAndSet(pCondominio) Then
            lRis = pCondominio.Nome
            ' The fiscal code is appended only when the studio's IsFentatix flag is set. Otherwise
            ' only the name is shown.
            If MainInstaller.AnagraficaStudio.IsFentatix Then
                lRis = Txt_ConcatenaStringa(lRis, pCondominio.CodiceFiscale, " - C.F. ", False)
            End If
        Else
            lRis = "Nessun condominio selezionato"
        End If
        Return lRis
    End Function

    ''' <summary>
    ''' Formats the three figures from GetApplicationSizeInMemory as whole numbers with thousands
    ''' separators and writes them to the main form's information label. If the call reports
    ''' failure, an error text is shown instead. MainController.MainForm must exist when this is
    ''' called.
    ''' </summary>
    Public Sub MostraInformazioniMemoria()
        Dim lFisica As Double
        Dim lPaged As Double
        Dim lTotale As Double

        If GetApplicationSizeInMemory(lFisica, lPaged, lTotale) Then
            MainController.MainForm.lblInformazioni.Text = "Memoria - Fisica:" & FormattaNumero(CDec(lFisica), 0, bUsaSeparatoreMigliaia:=True) _
                                         & " - Paged: " & FormattaNumero(CDec(lPaged), 0, bUsaSeparatoreMigliaia:=True) _
                                         & " - Totale: " & FormattaNumero(CDec(lTotale), 0, bUsaSeparatoreMigliaia:=True)
        Else
            MainController.MainForm.lblInformazioni.Text = "Errore recupero dati dal sistema!"
        End If
    End Sub

    ''' <summary>
    ''' Returns True when either the physical or the paged figure, divided by 1024, reaches
    ''' pValoreLimiteMB; the total is displayed but never tested. Example with limit 512: lFisica
    ''' 600000 gives 585.9, which is at least 512, so the result is True. lFisica 400000 and lPaged
    ''' 300000 give 390.6 and about 293, so the result is False. Like MostraInformazioniMemoria, it
    ''' also refreshes the main form's label on every call.
    ''' </summary>
    Public Function VicinoAFineMemoria(pValoreLimiteMB As Double) As Boolean
        Dim lFisica As Double
        Dim lPaged As Double
        Dim lTotale As Double

        VicinoAFineMemoria = False
        If GetApplicationSizeInMemory(lFisica, lPaged, lTotale) Then
            MainController.MainForm.lblInformazioni.Text = "Memoria - Fisica:" & FormattaNumero(CDec(lFisica), 0, bUsaSeparatoreMigliaia:=True) _
                                         & " - Paged: " & FormattaNumero(CDec(lPaged), 0, bUsaSeparatoreMigliaia:=True) _
                                         & " - Totale: " & FormattaNumero(CDec(lTotale), 0, bUsaSeparatoreMigliaia:=True)
            'Applico i valori limiti di memoria
            'controllo che non sia maggiore della soglia
            If lFisica / 1024 >= pValoreLimiteMB Then
                VicinoAFineMemoria = True
            ElseIf lPaged / 1024 >= pValoreLimiteMB Then
                VicinoAFineMemoria = True
            Else
                VicinoAFineMemoria = False
            End If
        Else
            ' On failure the label still shows the three figures, holding whatever the outputs
            ' contain after the failed call. The function then reports False, so a failed reading
            ' never signals low memory.
            MainController.MainForm.lblInformazioni.Text = "Memoria - Fisica:" & FormattaNumero(CDec(lFisica), 0, bUsaSeparatoreMigliaia:=True) _
                         & " - Paged: " & FormattaNumero(CDec(lPaged), 0, bUsaSeparatoreMigliaia:=True) _
                         & " - Totale: " & FormattaNumero(CDec(lTotale), 0, bUsaSeparatoreMigliaia:=True)
            'Errore
            'in errore ritorno falso
            VicinoAFineMemoria = False
        End If
    End Function

    ''' <summary>
    ''' Loads the CCatalogo records whose Id is in a comma-separated list, sorted by Descrizione.
    ''' The list is inserted literally into an IN clause, so it is first checked to contain only
    ''' digits, whitespace, commas and minus signs. An empty or rejected list becomes 0, which makes
    ''' the clause IN (0). Example: "3, 7,12" yields Id IN (3, 7,12), while "3;x" yields Id IN (0).
    ''' </summary>
    Public Function CATALOGO_GetDaListaID(pListaID As String) As CPerCollection
        Dim lRis As CPerCollection
        Dim lCondizione As String


        lRis = New CPerCollection(True, Nothing, MainDB())
        lRis.CaricaElementi(GetType(CCatalogo), , False)

        lCondizione = pListaID
        If lCondizione = "" Then lCondizione = "0"
        'Accetto solo liste di identificativi numerici
        If Not System.Text.RegularExpressions.Regex.IsMatch(lCondizione, "^[0-9\s,\-]*$") Then lCondizione = "0"

        ' The filter and sort order are added after CaricaElementi and before Carica, which then
        ' loads the records with them applied.
        lRis.ListaCondizioni.AggiungiFiltro("", "Id", " IN ", "(" & lCondizione & ")", , True)
        lRis.ListaOrdinamenti.Add("Descrizione")
        lRis.Carica()

        Return lRis
    End Function


    ''' <summary>
    ''' Lets the user pick several entries from pCollCatalogo, leaving out those in
    ''' pElementiDaEscludere and showing those in pElementiDaSelezionare as already ticked. Removals
    ''' are made on lCollezione, not on pCollCatalogo itself. If the dialog returns nothing, the
    ''' preselected collection is handed back unchanged, so cancelling keeps the previous choice.
    ''' </summary>
    Public Function CATALOGO_ScegliAncoraDisponibili(ByRef pFormChiamante As Form, _
                                                     pDescrizione As String, _
                                                     ByRef pCollCatalogo As CPerCollection, _
                                                     ByRef pElementiDaSelezionare As CPerCollection, _
                                                     ByRef pElementiDaEscludere As CPerCollection) As CPerCollection
        Dim lRis As CPerCollection
        Dim lCatalogo As CCatalogo
        Dim lCollezione As CPerCollection

        lCollezione = New CPerCollection(GetType(CCatalogo), Nothing, Nothing)
        lCollezione.AggiungiSottoCollezione(pCollCatalogo, True)


        ' Exclusions run before preselection, so an item present in both lists ends up neither
        ' shown nor ticked.
        If Not pElementiDaEscludere Is Nothing Then
            For Each lCatalogo In pElementiDaEscludere
                If lCollezione.Contains(lCatalogo) Then lCollezione.Remove(lCatalogo)
            Next
        End If
        If Not pElementiDaSelezionare Is Nothing Then
            For Each lCatalogo In pElementiDaSelezionare
                If lCollezione.Contains(lCatalogo) Then
                    lCollezione.SettaInSelezionati(lCatalogo, True)
                End If
            Next
        End If


        lCollezione.StatoDiRicerca = True
        lCollezione.MultiSelezione = True
        lCollezione.DescrizioneBreve = pDescrizione
        lRis = lCollezione.SceglineMolti(pFormChiamante, , , pFormChiamante, pFormChiamante)
        If COLL_IsNotEmpty(lRis) Then
            CATALOGO_ScegliAncoraDisponibili = lRis
        Else
            CATALOGO_ScegliAncoraDisponibili = pElementiDaSelezionare
        End If

    End Function

    ''' <summary>
    ''' Opens the work-sheet search dialog prefilled with the given building, if any, and a start
    ''' date six months before today. It returns the chosen sheets as a new collection. In
    ''' single-selection mode only the dialog's current Selezionato row is taken. When the dialog is
    ''' cancelled, the returned collection is empty rather than Nothing.
    ''' </summary>
    Public Function SelezionaSchedeLavori(ByRef pFormChiamante As Form, Optional ByRef pCondominio As CCondominio = Nothing, Optional pSelezioneMultipla As Boolean = True) As CPerCollection
        Dim lRis As New CPerCollection(GetType(CSchedaLavoro))
        Dim lScelta As New CSceltaSchedeLavori
        Dim lDettaglio As CSchedeLavori_Dettaglio
        'Il pCondominio potrebbe essere nulla
        If AssignedAndSet(pCondominio) Then
            lScelta.Condomini.AggiungiNuovo(pCondominio, , , True)
        End If
        lScelta.DataInizio = Today.Date.AddMonths(-6)
        lScelta.SelezioneMultipla = pSelezioneMultipla
        If lScelta.RichiamaModificaModale(pFormChiamante) Then
            If pSelezioneMultipla Then
                For Each lDettaglio In lScelta.Dettagli.Selezionati
                    lRis.AggiungiNuovo(lDettaglio.LinkSchedaLavoro, , , True)
                Next
            Else
                lDettaglio = lScelta.Dettagli.Selezionato
                lRis.AggiungiNuovo(lDettaglio.LinkSchedaLavoro, , , True)
            End If
        End If
        Return lRis
    End Function

    ''' <summary>
    ''' Single-choice wrapper over SelezionaSchedeLavori. It returns the first sheet of the result,
    ''' or Nothing when the user picked none or cancelled.
    ''' </summary>
    Public Function SelezionaSchedaLavoro(ByRef pFormChiamante As Form, ByRef pCondominio As CCondominio) As CSchedaLavoro
        Dim lRis As CPerCollection

        lRis = SelezionaSchedeLavori(pFormChiamante, pCondominio, False)
        If lRis.Count > 0 Then
            SelezionaSchedaLavoro = lRis(0)
        Else
            SelezionaSchedaLavoro = Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds the same prefilled work-sheet search object that SelezionaSchedeLavori uses (optional
    ''' building, start six months back) but does not show it; the caller opens it.
    ''' </summary>
    Public Function ALLEGATI_Trasferisci_CreaSceltaSchedeLavori(ByRef pCondominio As CCondominio) As CSceltaSchedeLavori
        Dim lRis As New CSceltaSchedeLavori
        'Il pCondominio potrebbe essere nulla
        If AssignedAndSet(pCondominio) Then
            lRis.Condomini.AggiungiNuovo(pCondominio, , , True)
        End If
        lRis.DataInizio = Today.Date.AddMonths(-6)
        Return lRis
    End Function

    ''' <summary>
    ''' Wraps one attachment in a new collection and delegates to the collection overload, so both
    ''' entry points share the same dialogs, checks and summary.
    ''' </summary>
    Public Function ALLEGATI_Trasferisci(ByRef pFormChiamante As Form, ByRef pAllegato As CAllegato) As Boolean
        Dim lRis As CPerCollection
        lRis = New CPerCollection(GetType(CAllegato))
        lRis.AggiungiNuovo(pAllegato, , , True)
        Return ALLEGATI_Trasferisci(pFormChiamante, lRis)
    End Function

    ''' <summary>
    ''' Asks for confirmation, with No as the default button. The prompt names the attachment and
    ''' its date when there is only one, or gives the count otherwise. It returns True only when the
    ''' user confirmed and every deletion went through. An empty collection or a No answer returns
    ''' the default False.
    ''' </summary>
    Public Function ALLEGATI_Elimina(ByRef pAllegati As CPerCollection) As Boolean
        Dim lTitolo As String
        Dim lRis As MsgBoxResult
        Dim lAllegato As CAllegato
        Dim lDescrLunga As String
        Dim lIndice As Integer
        Dim lConta As Integer

        ALLEGATI_Elimina = False
        lConta = pAllegati.Count
        If pAllegati.Count > 0 Then
            If pAllegati.Count = 1 Then
                lAllegato = pAllegati(0)
                lDescrLunga = lAllegato.CreaDescrizioneLunga(False)
                lTitolo = "Elimino l'allegato """ & lDescrLunga & """ del " & FormattaData(lAllegato.Data) & "?"
            Else
                lTitolo = "Si desidera eliminare " & lConta & " allegati?"
            End If
            lRis = MSMsgBox(lTitolo, Nothing, vbQuestion Or vbYesNo Or vbDefaultButton2)
            If lRis = MsgBoxResult.Yes Then
                ' Deletion runs from the last index down to 0, so the indices still to be visited
                ' stay valid even if removing an attachment also drops it from pAllegati.
                For lIndice = lConta - 1 To 0 Step -1
                    lAllegato = pAllegati(lIndice)
                    lDescrLunga = lAllegato.CreaDescrizioneLunga(False)
                    lAllegato.ForzaPersistenza = True
                    lAllegato.HideState = True
                    ' A True result from Elimina is handled as a failure here: an error naming the
                    ' attachment is shown and the loop stops. At that point the attachments at
                    ' higher indices are already gone while the lower ones remain.
                    If lAllegato.Elimina Then
                        MSMsgBox("Errore nell'eliminazione dell'allegato """ & lDescrLunga & """", Nothing, vbCritical Or vbOKOnly)
                        Return False
                    End If
                Next
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Sends the files of the given attachments to a postal flow. Candidate flows are those already
    ''' open in a flow window and still editable, plus a new flow placed first under a temporary
    ''' title. If no open flow qualifies, the new one is used without asking; otherwise the user
    ''' picks from a combo, and cancelling returns False. On success the calling form is closed, and
    ''' the flow window is refreshed and brought forward, or opened if the flow had none.
    ''' </summary>
    Public Function ALLEGATI_Postalizza(ByRef pAllegati As CPerCollection, pFormDaChiudere As Form) As Boolean
        Dim lAllegato As CAllegato
        Dim lListaNomiFile As New List(Of String)
        Dim lTitNuovo As String
        Dim lForm As Form
        Dim lCollezione As CPerCollection
        Dim lFlusso As CMultidialogo_Flusso
        Dim lFormFlusso As frmMultidialogo_Flusso

        lTitNuovo = "NUOVO FLUSSO"
        ' Full paths are gathered up front, because the flow receives file names rather than
        ' attachment objects.
        For Each lAllegato In pAllegati
            lListaNomiFile.Add(lAllegato.GetPercorsoCompleto)
        Next

        lCollezione = New CPerCollection(GetType(CMultidialogo_Flusso))


        'prima cerco tra i flussi già aperti
        For Each lForm In My.Application.OpenForms
            If TypeOf lForm Is frmMultidialogo_Flusso Then
                lFlusso = MainController.TrovaCaller(lForm)
                If lFlusso.IsModificabile(False) Then
                    lCollezione.AggiungiNuovo(lFlusso)
                End If
            End If
        Next


        'Inserisco un nuovo flusso
        lFlusso = New CMultidialogo_Flusso
        lFlusso.Inizializza()
        lFlusso.Descrizione = lTitNuovo
        ' Inserted at index 0 so the new flow is the first choice in the combo.
        lCollezione.AggiungiNuovo(lFlusso, 0)
        lCollezione.SetState(PerState.psNoModificato)
        If lCollezione.Count = 1 Then
            lFlusso = lCollezione(0)
        Else
            Dim lForm1 As frmChiediConCombo


            lForm1 = New frmChiediConCombo
            lFlusso = lForm1.Mostra("POSTALIZZA ALLEGATI (" & pAllegati.Count & ")", "Flussi disponibili", "Selezionare il flusso da creare / modificare", lCollezione, Nothing, "Calc_Riferimento", "", False, 0, Nothing)
        End If
        If lFlusso Is Nothing Then
            Return False
        Else
            ' The temporary title only marks the new flow in the combo. It is blanked before
            ' documents are added, so it is not kept as the flow's description.
            If lFlusso.Descrizione = lTitNuovo Then
                lFlusso.Descrizione = ""
            End If
            lFlusso.Log.Clear()
            If lFlusso.AggiungiDocumenti(lListaNomiFile) Then
                If Not pFormDaChiudere Is Nothing Then pFormDaChiudere.Close()
                lFormFlusso = MainController.TrovaMascheraDiUnOggetto(lFlusso)
                If Not lFormFlusso Is Nothing Then
                    lFormFlusso.RefreshLvw(True)
                    lFormFlusso.BringToFront()
                Else
                    lFlusso.RichiamaModifica()
                End If
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Moves attachments to a new owner object chosen by the user in two steps. First the user
    ''' picks the kind of object, from the database prototypes that have an Allegati detail; then a
    ''' type-specific picker chooses a concrete instance. Each attachment is then relinked and
    ''' persisted on its own, and a failure on one is recorded while the loop goes on with the rest.
    ''' The result is True only when an owner was chosen and every attachment was saved, and all
    ''' outcomes are listed in a summary window at the end.
    ''' </summary>
    Public Function ALLEGATI_Trasferisci(ByRef pFormChiamante As Form, ByRef pAllegatiDaTrasferire As CPerCollection) As Boolean
        Dim lListaMsg As New List(Of CMessaggio)
        Dim lMessaggio As CMessaggio
        Dim lAllegato As CAllegato
        Dim lItems As List(Of CCmbItem)
        Dim lItem As CCmbItem
        Dim lElementi As CPerCollection
        Dim lLinkCondominio As CCondominio = Nothing
        Dim lLinkEsercizio As CEsercizio = Nothing
        Dim lNuovoPadre As CPerElement
        Dim lNuovoPadreAssociato As CPerElement = Nothing
        Dim lPadre As STRUCT_DatiPadreAllegato


        ' With no attachments the function skips straight to the end and returns False without
        ' showing any dialog.
        If Not pAllegatiDaTrasferire Is Nothing AndAlso pAllegatiDaTrasferire.Count > 0 Then

            'Metto nella combo gli oggetti a cui posso assegnare un allegato
            lItems = New List(Of CCmbItem)
            For Each lNuovoPadreAssociato In MainDB.ListaPrototipi
                ' News items and virtual prototypes are never offered as targets.
                If Not TypeOf lNuovoPadreAssociato Is CGecoonline_Notizia AndAlso Not lNuovoPadreAssociato.VirtualDB Then
                    If Not lNuovoPadreAssociato.ElencoDettagli.TrovaDalNome("Allegati") Is Nothing Then

                        ' Accounting entries appear twice, keyed Incasso and Rendiconto, because
                        ' each key opens a different selection dialog below. All other types use
                        ' their type name as the key.
                        If TypeOf lNuovoPadreAssociato Is CRegistrazioneContabile Then
                            'metto due tipi di registrazione sia di incasso che di rendiconto
                            lItem = New CCmbItem("Rendiconto", "Rendiconto", lNuovoPadreAssociato, , )
                            lItems.Add(lItem)
                            lItem = New CCmbItem("Incasso", "Incasso", lNuovoPadreAssociato, , )
                            lItems.Add(lItem)
                        Else
                            'Metto il nome singolare e il prototipo per poterlo riutilizzare
                            lItem = New CCmbItem(lNuovoPadreAssociato.NomeSingolo, lNuovoPadreAssociato.GetType.Name, lNuovoPadreAssociato, , )
                            lItems.Add(lItem)
                        End If

                    End If
                End If
            Next

            'Verifico se gli allegati appartengono tutti a un unico condominio ed eventualmente a un unico esercizio
            For Each lAllegato In pAllegatiDaTrasferire
                lPadre = lAllegato.GetDatiPadre
                If lPadre.LinkCondominio Is Nothing Then
                    lLinkCondominio = Nothing
                    Exit For
                Else
                    If lLinkCondominio Is Nothing Then
                        lLinkCondominio = lPadre.LinkCondominio
                    Else
                        If lLinkCondominio.Id <> lPadre.LinkCondominio.Id Then
                            lLinkCondominio = Nothing
                            Exit For
                        End If
                    End If
                End If
            Next

            'Verifico se gli allegati appartengono tutti a un unico esercizio
            For Each lAllegato In pAllegatiDaTrasferire
                lPadre = lAllegato.GetDatiPadre
                If lPadre.LinkEsercizio Is Nothing Then
                    lLinkEsercizio = Nothing
                    Exit For
                Else
                    If lLinkEsercizio Is Nothing Then
                        lLinkEsercizio = lPadre.LinkEsercizio
                    Else
                        If lLinkEsercizio.Id <> lPadre.LinkEsercizio.Id Then
                            lLinkEsercizio = Nothing
                            Exit For
                        End If
                    End If
                End If
            Next

            Dim lForm As New frmChiediConCombo


            ' Cancelling this first combo leaves lItem unset, so nothing is transferred and the
            ' function returns False.
            lItem = lForm.Mostra("TRASFERIMENTO ALLEGATI", _
                                 "Associazione allegato - oggetto collegato", _
                                 "Selezionare a quale tipo di oggetto si vuole trasferire l'allegato", _
                                 lItems)
            If Assigned(lItem) Then
                lNuovoPadre = Nothing
                'A questo punto dopo aver scelto, devo capire se devo scegliere un oggetto
                'se devo scegliere sotto oggetti che stanno su condominio / esercizio lo scelgo, altrimenti devo gestire caso per caso
                'e.g. Preventivi
                If TypeOf lItem.Oggetto Is CEsercizio Then
                    lNuovoPadre = SelezionaEsercizio(pFormChiamante, , lLinkCondominio)
                ElseIf TypeOf lItem.Oggetto Is CCondominio Then
                    lNuovoPadre = SelezionaCondominio(pFormChiamante)
                ElseIf TypeOf lItem.Oggetto Is CAnagrafica Then
                    lNuovoPadre = SelezionaAnagrafica(pFormChiamante)
                ElseIf TypeOf lItem.Oggetto Is CUnitàImmobiliare Then
                    lNuovoPadre = SelezionaUnitàImmobiliare(pFormChiamante, , lLinkCondominio)
                ElseIf TypeOf lItem.Oggetto Is CSchedaLavoro Then
                    lNuovoPadre = SelezionaSchedaLavoro(pFormChiamante, lLinkCondominio)
                ElseIf TypeOf lItem.Oggetto Is CSchedaLavoro_Incarico Then
                    Dim lScheda As CSchedaLavoro
                    Dim lIncarico As CSchedaLavoro_Incarico

                    ' An incarico is reached through its work sheet: the user picks the sheet,
                    ' then one of its incarichi from a combo labelled with date and supplier name.
                    ' If the sheet has no incarichi, no owner is set.
                    lScheda = SelezionaSchedaLavoro(pFormChiamante, lLinkCondominio)
                    If AssignedAndSet(lScheda) Then
                        lItems = New List(Of CCmbItem)
                        For Each lIncarico In lScheda.Incarichi
                            lItem = New CCmbItem(FormattaData(lIncarico.DataIncarico) & " - " & lIncarico.LinkFornitore.RagioneSociale, lIncarico.Id, lIncarico)
                            lItems.Add(lItem)
                        Next
                        If lItems.Count > 0 Then
                            lForm = New frmChiediConCombo
                            lItem = lForm.Mostra("TRASFERIMENTO ALLEGATI", "Seleziona l'incarico a cui strasferire l'allegato", "Incarichi disponibili", lItems)
                            If Not lItem Is Nothing Then lNuovoPadre = lItem.Oggetto
                        End If
                    End If
                ElseIf TypeOf lItem.Oggetto Is CSchedaLavoro_Intervento Then
                    Dim lScheda As CSchedaLavoro
                    Dim lIncarico As CSchedaLavoro_Incarico
                    Dim lIntervento As CSchedaLavoro_Intervento
                    Dim lDesFornitore As String

                    ' Interventi are listed across all incarichi of the chosen sheet. Each is
                    ' labelled with its date, its time when Ora is set, and the supplier of the
                    ' parent incarico.
                    lScheda = SelezionaSchedaLavoro(pFormChiamante, lLinkCondominio)
                    If AssignedAndSet(lScheda) Then
                        lItems = New List(Of CCmbItem)
                        For Each lIncarico In lScheda.Incarichi
                            For Each lIntervento In lIncarico.Interventi
                                lDesFornitore = FormattaData(lIntervento.Data)
                                If lIntervento.Ora <> Nothing Then lDesFornitore = lDesFornitore & " " & FormattaOra(lIntervento.Ora)
                                lDesFornitore = lDesFornitore & " - " & lIncarico.LinkFornitore.RagioneSociale
                                lItem = New CCmbItem(lDesFornitore, lIntervento.Id, lIntervento)
                                lItems.Add(lItem)
                            Next
                        Next
                        If lItems.Count > 0 Then
                            lForm = New frmChiediConCombo
                            lItem = lForm.Mostra("TRASFERIMENTO ALLEGATI", "Seleziona l'intervento a cui strasferire l'allegato", "Interventi disponibili", lItems)
                            If Not lItem Is Nothing Then lNuovoPadre = lItem.Oggetto
                        End If
                    End If
                ElseIf TypeOf lItem.Oggetto Is CRegistrazioneContabile Then
                    ' The key set when the combo was built decides which dialog opens. Both
                    ' dialogs are prefilled with the shared building and year and return the
                    ' selected registration.
                    Select Case lItem.Chiave
                        Case "Incasso"
                            Dim lForm2 As New CSceltaIncassi
                            lForm2.Condomini.AggiungiNuovo(lLinkCondominio, , , True)
                            lForm2.Esercizi.AggiungiNuovo(lLinkEsercizio, , , True)
                            lForm2.Tipo = eTipoSceltaIncassi.Registrazione
                            If lForm2.RichiamaModificaModale(pFormChiamante) AndAlso Assigned(lForm2.Registrazioni.Selezionato) Then
                                lNuovoPadre = lForm2.Registrazioni.Selezionato
                            End If
                        Case "Rendiconto"
                            Dim lForm2 As New CSceltaRendiconto
                            lForm2.Condomini.AggiungiNuovo(lLinkCondominio, , , True)
                            lForm2.Esercizi.AggiungiNuovo(lLinkEsercizio, , , True)
                            lForm2.Tipo = eTipoSceltaRendiconto.Registrazione
                            If lForm2.RichiamaModificaModale(pFormChiamante) AndAlso Assigned(lForm2.Registrazioni.Selezionato) Then
                                lNuovoPadre = lForm2.Registrazioni.Selezionato
                            End If
                        Case Else
                            If MainController.IsDebugging Then Stop
                    End Select
                ElseIf TypeOf lItem.Oggetto Is CGecoonline_Documento Then
                    ' This object only marks the branch taken below: in the transfer loop, each
                    ' attachment gets its own newly saved document.
                    lNuovoPadre = New CGecoonline_Documento

                Else
                    'Seleziono le variabili interne
                    lElementi = New CPerCollection(True, pFormChiamante, MainDB)
                    lElementi.CaricaElementi(lItem.Oggetto.GetType)
                    lElementi.StatoDiRicerca = True
                    lNuovoPadre = MainController.CreaForm(lElementi, , , , , pFormChiamante)
                    lElementi.Free(pFormChiamante)
                    lElementi.StatoDiRicerca = False
                End If

                If Not lNuovoPadre Is Nothing Then
                    Dim lVecchioPadre As CPerElement
                    Dim lDescrAllegato As String
                    Dim lTitOK As String
                    Dim lTitEO As String

                    lDescrAllegato = ""
                    ' The success title is built once from the owner chosen above, before the loop
                    ' may replace that owner for each attachment.
                    lTitOK = "Trasferimento effettuato correttamente a " & lNuovoPadre.SysDescrizioneLunga
                    lTitEO = "Traferimento annullato"
                    ALLEGATI_Trasferisci = True

                    For Each lAllegato In pAllegatiDaTrasferire
                        lVecchioPadre = lAllegato.LinkOggetto
                        ' The description is computed while the attachment still points to its old
                        ' owner, and it then labels this attachment's line in the summary.
                        lAllegato.CalcolaRiferimentoOggetto(lDescrAllegato)
                        ' For a document target, a separate document is created and saved for each
                        ' attachment and becomes that attachment's owner. Its
                        ' LinkDopoPubblicazione is set to the first entry of the global list whose
                        ' Valore field matches "NULL".
                        If TypeOf lNuovoPadre Is CGecoonline_Documento Then
                            'FORZO IL CONTROLLO DELL'UTENTE
                            Dim lNewGecoonLineDocument As New CGecoonline_Documento
                            'PRIMA DI TRASFERIRE IMPOSTO COME VISUALIZZATO
                            lNewGecoonLineDocument = New CGecoonline_Documento With {.LinkDopoPubblicazione = MainDB.TrovaCollezioneGlobale("DopoPubblicazioneDocumento").TrovaIlPrimoDalValoreDelCampo("Valore", "NULL")}
                            lNewGecoonLineDocument.Persisti(True, True)
                            lNuovoPadre = lNewGecoonLineDocument
                        End If
                        lAllegato.LinkOggetto = lNuovoPadre
                        'Trasferisco i diritti
                        If Not (TypeOf lNuovoPadre Is CGecoonline_Documento) Then 'GecoonLine documento usa questo meccanismo
                            If lAllegato.Gecoonline Then
                                'aggiorno in cascata i diritti
                                If lAllegato.GetDirittiGecoonline.Count > 0 Then
                                    DIRITTI_ForzaDirittiDaPadre(lNuovoPadre, lAllegato, lAllegato.DirittiGecoonline)
                                Else
                                    DIRITTI_InizializzaPerGecoonline(lAllegato, lAllegato.DirittiGecoonline, lNuovoPadre)
                                End If
                            End If
                        End If
                        lAllegato.HideState = True
                        ' A Persisti result of 0 is handled as success. Both owners then reload
                        ' their Allegati detail, are reset to not modified and have their
                        ' operation controls refreshed, except that an old owner which is a
                        ' Gecoonline document is deleted instead.
                        If lAllegato.Persisti(True, True) = 0 Then
                            lVecchioPadre.ElencoDettagli.TrovaDalNome("Allegati").Carica()
                            If TypeOf lVecchioPadre Is CGecoonline_Documento Then
                                lVecchioPadre.Elimina(False)
                            Else
                                lVecchioPadre.ForzaStato(PerState.psNoModificato)
                                MainController.RefreshControls(lVecchioPadre.ElencoOperazioni, , True, True)
                            End If
                            lNuovoPadre.ElencoDettagli.TrovaDalNome("Allegati").Carica()
                            lNuovoPadre.ForzaStato(PerState.psNoModificato)
                            MainController.RefreshControls(lNuovoPadre.ElencoOperazioni, , True, True)
                            lMessaggio = New CMessaggio(My.Resources.Lvw_Ok16, lDescrAllegato, lTitOK)
                            lListaMsg.Add(lMessaggio)
                        Else
                            ' A failed save marks the overall result False, but the loop continues
                            ' with the remaining attachments.
                            lMessaggio = New CMessaggio(My.Resources.Lvw_Warning16, lDescrAllegato, lTitEO)
                            lListaMsg.Add(lMessaggio)
                            ALLEGATI_Trasferisci = False
                        End If
                    Next

                End If
            End If
        End If

        ' The summary opens only when at least one attachment reached the save step, so cancelling
        ' any picker shows nothing.
        If lListaMsg.Count > 0 Then
            Dim lFrm As New frmMessaggio

            lFrm.Carica(eTipoFrmMessaggio.eTFM_Informazione, lListaMsg, "TRASFERIMENTO ALLEGATI", "", "Risultato trasferimento allegati", "Dettagli")

        End If

    End Function

    ''' <summary>
    ''' Returns the first list item whose bound element has field pNomeCampo equal to pValore, or
    ''' Nothing if there is none. Items that are not MsListViewItem, have no bound element, or lack
    ''' the field are skipped.
    ''' </summary>
    Public Function LVW_TrovaConCaller(ByRef pLvw As MSListView, pNomeCampo As String, pValore As String) As MsListViewItem
        Dim lRis As ListViewItem

        For Each lRis In pLvw.Items
            If TypeOf lRis Is MsListViewItem Then
                Dim lElemento As CPerElement

                lElemento = MainController.TrovaCaller(lRis)
                If Not lElemento Is Nothing Then
                    Dim lCampo As CField

                    lCampo = lElemento.getCampo(pNomeCampo)
                    If Not lCampo Is Nothing AndAlso lCampo.FieldValue = pValore Then
                        Return lRis
                    End If
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Collapses runs of the separator into one, in place, and empties the text if only a single
    ''' separator is left. One Replace pass shortens a run only partly, so it repeats until no
    ''' doubled separator remains. Example with ";": "a;;;b" becomes "a;;b", then "a;b". Leading and
    ''' trailing single separators are kept. An empty separator skips the loop.
    ''' </summary>
    Public Sub TXT_EliminaSeparatoriInutili(ByRef pTesto As String, pSeparatore As String)
        Dim lPos As Integer

        If pSeparatore <> "" Then
            Do
                pTesto = pTesto.Replace(pSeparatore & pSeparatore, pSeparatore)
                lPos = pTesto.IndexOf(pSeparatore & pSeparatore)
            Loop While lPos <> -1
        End If

        If pTesto = pSeparatore Then pTesto = ""
    End Sub

    ''' <summary>
    ''' Loads the CQuotaPersona records of one person, optionally limited to the given financial
    ''' years. The Ids come from a subquery on quotepersona that becomes the IN list of the Id
    ''' filter. The person's Id is an Integer, so only digits enter the SQL from it. With pEsercizi
    ''' set to Nothing, no year condition is added.
    ''' </summary>
    Public Function QuotePersone_Get(pIdAnagrafica As Integer, ByRef pEsercizi As CPerCollection) As CPerCollection
        Dim lSQL As String
        Dim lRis As CPerCollection

        'Creo la query per la selezione
        lSQL = "Select Id"
        lSQL = lSQL & " From quotepersona"
        lSQL = lSQL & " Where"
        lSQL = lSQL & " (quotepersona.id_anagrafica = " & pIdAnagrafica & ")"
        If Not pEsercizi Is Nothing Then
            lSQL = lSQL & " And (quotepersona.id_esercizio IN (" & pEsercizi.ListaValoriSeparati("Id", False) & "))"
        End If

        lRis = New CPerCollection(True, Nothing, MainDB)
        lRis.CaricaElementi(GetType(CQuotaPersona))
        lRis.ListaCondizioni.AggiungiFiltro("", "id", " IN ", "(" & lSQL & ")", , True)
        lRis.Carica()

        Return lRis

    End Function
End Module
