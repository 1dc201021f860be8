' Builds a payment flow from dispositions, each holding CDisposizione10 details that link
' accounting payment entries. From that tree it writes a text file and, when a program parameter
' allows, a matching XML file, after a save dialog picks the name. It then aligns each payment's
' dates to its detail's execution date, saves the changes and can mark the payments confirmed.
' Deleting the flow clears confirmation again. A second class holds year and condominium links
' plus beneficiaries, and turns them into a postal multi-dialogue flow.
Imports Microsoft.VisualBasic.PowerPacks
Imports System.Collections.Generic
Imports System.Xml
Public Class CFlussoPagamento
    Inherits CFlussoBase

    Public Sub New()
        MyBase.New()

        Me.DescrizioneTabella = "Flusso pagamenti bancari"
        Me.NomeSingolo = "Flusso Disposizioni Pagamenti"
        Me.NomeTabella = "FlussiDisposizioniPagamenti"
        ' The sequence name is derived from the table name, so it becomes
        ' "SeqFlussiDisposizioniPagamenti".
        Me.NomeSequence = "Seq" & Me.NomeTabella
    End Sub

#Region "Campi"

    Public Overrides Sub DoAssegnaEventiACampi(vSender As Object)
        MyBase.DoAssegnaEventiACampi(vSender)

        ' Calc_Periodo is the non-persistent field created in DoCreaCampiNonPersistenti; here its
        ' value is routed to CalcolaPeriodo.
        Me.getCampo("Calc_Periodo").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaPeriodo)
    End Sub

    Public Overrides Sub DoCreaCampiNonPersistenti(vSender As Object)
        MyBase.DoCreaCampiNonPersistenti(vSender)

        Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Periodo")
    End Sub

    ''' <summary>
    ''' The result goes back through the ByRef Sender: the month name and year of DataCreazione,
    ''' upper-cased. A creation date in March of year Y gives "MARCH Y" under an English culture;
    ''' the month name follows the current culture.
    ''' </summary>
    Public Sub CalcolaPeriodo(ByRef Sender As Object)
        Sender = UCase(Format(Me.DataCreazione, "MMMM") & " " & Year(Me.DataCreazione))
    End Sub

#End Region

    Public Overrides Function Elimina(Optional ByVal vChildren As Boolean = True, Optional ByVal vEliminazioneDiretta As Boolean = False, Optional vCaller As Object = Nothing) As SqlRisultato
        Dim vPags As CPerCollection, Ris As SqlRisultato

        ' Payments are gathered before the base delete runs, while the dispositions and details
        ' can still be walked. Afterwards they are un-confirmed only if the delete returned OK;
        ' payments already past their due date keep their flag (see AssegnaConfermato).
        vPags = Me.GetPagamentiNelFlusso
        Ris = MyBase.Elimina(vChildren, vEliminazioneDiretta, vCaller)

        If Ris = SqlRisultato.OK Then Me.AssegnaConfermato(vPags, False)

        Return Ris
    End Function

    Public Function GetPagamentiNelFlusso() As CPerCollection
        ' Flattens the payments of every detail of every disposition into one collection typed for
        ' CRegistrazioneContabile_Pagamento.
        Dim vColl As New CPerCollection(GetType(CRegistrazioneContabile_Pagamento))

        For Each vDisp As CDisposizionePagamento In Me.Disposizioni
            For Each vDett As CDisposizione10 In vDisp.Disposizioni10
                vColl.AggiungiSottoCollezione(vDett.GetPagamenti, True, False, False, True)
            Next
        Next

        Return vColl
    End Function

    Public Overrides Function CreaTesto() As String
        Dim vRis As String

        ' Concatenates each disposition's own text in collection order, with nothing between the
        ' parts.
        For Each vDisp As CDisposizionePagamento In Me.Disposizioni
            vRis &= vDisp.CreaTesto
        Next

        Return vRis
    End Function

    Public Function CreaTestoXML() As XmlDocument
        Dim vRis As New System.Xml.XmlDocument

        ' A single XmlDocument is passed to every disposition, so each one adds its content to the
        ' same tree.
        For Each vDisp As CDisposizionePagamento In Me.Disposizioni
            vDisp.CreaTestoXML(vRis)
        Next

        Return vRis
    End Function

    Public Overrides Function LeggiDati(ByVal vString As String) As Boolean
        ' The base result is ignored; this override returns True after the base call.
        MyBase.LeggiDati(vString)

        Return True
    End Function

#Region "Pagamenti Scelti"

    Private fCollPagamentiScelti As CPerCollection
    Public ReadOnly Property PagamentiScelti() As CPerCollection
        Get
            Return GetPagamentiScelti()
        End Get
    End Property
    ''' <summary>
    ''' RichiamaModificaModale tests this collection's Count for flows of type "IN".
    ''' </summary>
    Public Function GetPagamentiScelti() As CPerCollection
        Return Me.fCollPagamentiScelti
    End Function

#End Region

#Region "Procedure"

    Friend Overrides Sub DoLoadProcedure(Sender As Object)
        Dim vProcedura As CPerProcedura
        Dim vList As CPerProcedureList

        MyBase.DoLoadProcedure(Sender)

        ' The two procedures are added only when Sender is an assigned procedure list. Each one
        ' gets a callback that decides whether it is enabled.
        vList = Sender
        If FunzioniGlobali.Assigned(vList) Then
            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "Crea File"
            vProcedura.EventManager.OnEnabled = New CProcedureEventManager.EnabledEvent(AddressOf CreaFilePossibile)
            vList.Add(vProcedura)

            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "InviaComunicazione"
            vProcedura.EventManager.OnEnabled = New CProcedureEventManager.EnabledEvent(AddressOf InviaComunicazionePossibile)
            vList.Add(vProcedura)
        End If
    End Sub

    ''' <summary>
    ''' Returns False at once for type "ES", and also when the user cancels the dialog.
    ''' pFileXMLCreato is set only when the XML file is saved. The result is True only if neither
    ''' the text step nor the XML step recorded an error.
    ''' </summary>
    Public Overloads Function CreaFile(ByRef pFileXMLCreato As String, ByRef pCodificaFileXml As CCatalogo, Optional ByVal pCartella As String = "", Optional pChiediApriCartella As Boolean = True) As Boolean
        Dim vPath As String, vFile As String, vParametro As CParametroSistema, vErrori As Boolean
        Dim vDisp As CDisposizionePagamento, vDett As CDisposizione10, vPag As CRegistrazioneContabile_Pagamento
        Dim vMessaggio As String
        Dim vVal As String
        Dim vColValParametriNomeFile As New List(Of String)

        If Me.LinkTipo.Valore = "ES" Then
            Return False
        End If

        ' The maximum file-name length is read from a program parameter. A value of 0 or less
        ' turns off the length check in the loop below.
        vParametro = FunzioniFrameWorkMS.GetParametroProgramma("FlussiTelematici", "BON_LunghezzaMassimaNomeFile")
        vFile = ""
        vErrori = False
        vMessaggio = ""

        ' A caller-supplied folder is used only if it exists; otherwise the suggested folder is
        ' used.
        If FunzioniEStampeBralaTix.CARTELLA_Esiste(pCartella) Then
            vPath = pCartella
        Else
            vPath = SuggerisciCartella()
        End If

        Dim Dialog As New System.Windows.Forms.SaveFileDialog

        ' Collects the distinct ABI codes of the dispositions' banks, lower-cased and filled to 5
        ' characters with "0". FILE_FixNamePerBanca uses them to adjust the default name.
        For Each r As CDisposizionePagamento In Me.Disposizioni
            vVal = FunzioniGlobali.Txt_Fill(r.LinkBanca.ABI.ToLower, "0", 5, True, True, "")
            If Not vColValParametriNomeFile.Contains(vVal) Then
                vColValParametriNomeFile.Add(vVal)
            End If
        Next

        Dialog.InitialDirectory = vPath
        Dialog.Filter = "File bonifici (txt, xml)|*.txt;*.xml"
        Dialog.DefaultExt = ""


        ' The default name comes from SuggerisciNomeFile, truncated to the parameter length.
        Dialog.FileName = FunzioniGlobali.FILE_FixNamePerBanca(Me.SuggerisciNomeFile(Nothing, CInt(vParametro.ValoreNumerico)), vColValParametriNomeFile)

        ' The dialog reopens until a name is accepted, the user cancels, or the user declines to
        ' choose another name. The chosen name is always forced to ".txt": "flusso.xml" becomes
        ' "flusso.txt" and "flusso" becomes "flusso.txt".
        Do While True
            If Dialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                vFile = Dialog.FileName

                If vFile.ToLower.EndsWith(".xml") Then
                    vFile = vFile.Substring(0, vFile.Length - 4) & ".txt"
                Else
                    If Not vFile.ToLower.EndsWith(".txt") Then
                        vFile = vFile & ".txt"
                    End If
                End If


                ' The length is checked on the name without its extension. With a limit of 20 and
                ' a 25-character name, Yes keeps the name. No asks whether to choose another name:
                ' Yes reopens the dialog, and No clears vFile so no file is written.
                Dim v As String = FunzioniEStampeBralaTix.FILE_GetNomeSenzaEstensione(vFile, False)
                If vParametro.ValoreNumerico > 0 Then
                    If v.Length > vParametro.ValoreNumerico Then
                        If FunzioniGlobali.MSMsgBox("Il nome del file (" & v.Length & " caratteri) è più lungo della lunghezza consentita (" & vParametro.ValoreNumerico & " caratteri), si desidera proseguire ugualmente?", , MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            Exit Do
                        Else
                            ' The empty Yes branch leaves the loop running, so the dialog is shown
                            ' again.
                            If FunzioniGlobali.MSMsgBox("Si desidera indicare un altro nome file?", , MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            Else
                                vFile = ""
                                Exit Do
                            End If
                        End If
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Else
                vFile = ""
                Exit Do
            End If

        Loop
        Dialog.Dispose()

        If vFile <> "" Then
            Try
                Dim vOldFile As String = vFile
                ' The XML path shares the text file's name with ".xml". Both files are deleted
                ' first, because the text is written in append mode and an old XML must not
                ' survive when the XML step is off or fails.
                Dim vNewfilexml As String = vOldFile.Substring(0, vOldFile.Length - 4) & ".xml"

                If My.Computer.FileSystem.FileExists(vOldFile) Then My.Computer.FileSystem.DeleteFile(vOldFile)
                If My.Computer.FileSystem.FileExists(vNewfilexml) Then My.Computer.FileSystem.DeleteFile(vNewfilexml)

                ' vFile is reused here to hold the file contents rather than the path.
                vFile = CreaTesto()
                My.Computer.FileSystem.WriteAllText(vOldFile, vFile, True, System.Text.Encoding.ASCII)

                vMessaggio = "Il File CBI è stato generato correttamente."

                ' The XML step has its own Try, so a failure there still keeps the text file and
                ' goes on to update the payments. The function then returns False.
                If FunzioniFrameWorkMS.GetParametroProgramma("FlussiTelematici", "BON_AttivaSEPA").ValoreBooleano Then
                    Try
                        CreaTestoXML.Save(vNewfilexml)

                        ' When an encoding catalogue is given, the saved XML is read back and
                        ' rewritten (append False) in that encoding.
                        If FunzioniFrameWorkMS.AssignedAndSet(pCodificaFileXml) Then
                            Dim vStr As String = My.Computer.FileSystem.ReadAllText(vNewfilexml)
                            My.Computer.FileSystem.WriteAllText(vNewfilexml, vStr, False, FunzioniEStampeBralaTix.Codifica_CreaEncoding(pCodificaFileXml.Valore))
                        End If

                        vMessaggio &= vbCrLf & "Il File SEPA è stato generato correttamente."
                        pFileXMLCreato = vNewfilexml
                    Catch ex As Exception
                        vMessaggio &= vbCrLf & "Errore nella creazione del file SEPA: " & vbCrLf & ex.Message
                        vErrori = True

                    End Try
                End If

                ' Each payment's due date, date and value date are set to its detail's execution
                ' date. If the parent registration has changed, the registration is saved;
                ' otherwise the payment is saved directly with ForzaPersistenza.
                For Each vDisp In Me.Disposizioni
                    For Each vDett In vDisp.Disposizioni10
                        For Each vPag In vDett.GetPagamenti
                            If vPag.DataScadenza <> vDett.DataEsecuzione Then vPag.DataScadenza = vDett.DataEsecuzione
                            If vPag.Data <> vDett.DataEsecuzione Then vPag.Data = vDett.DataEsecuzione
                            If vPag.DataValuta <> vDett.DataEsecuzione Then vPag.DataValuta = vDett.DataEsecuzione

                            If vPag.LinkRegistrazioneContabile.State <> PerState.psNoModificato Then
                                vPag.LinkRegistrazioneContabile.Persisti(True, True, False)
                            ElseIf vPag.State <> PerState.psNoModificato Then
                                vPag.ForzaPersistenza = True
                                If vPag.State <> PerState.psNoModificato Then vPag.Persisti()
                            End If
                        Next
                    Next
                Next

                vParametro = FunzioniFrameWorkMS.GetParametroProgramma("FlussiTelematici", "BON_ConfermaAutomaticamenteDopoCreazioneFlusso")
                ' Automatic confirmation runs only when this parameter is on. It covers every
                ' payment in the flow.
                If vParametro.ValoreBooleano Then
                    Me.AssegnaConfermato(Me.GetPagamentiNelFlusso, True)
                End If

                ' The combined success and XML-error message is shown only when
                ' pChiediApriCartella is True. Answering Yes opens the folder of the text file.
                If pChiediApriCartella AndAlso FunzioniGlobali.MSMsgBox(vMessaggio & vbCrLf & vbCrLf & "Si desidera aprire la cartella di destinazione?", Me, MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then FunzioniEStampeBralaTix.MSShell_ApriCartella(My.Computer.FileSystem.GetParentPath(vOldFile))
            Catch ex As Exception
                ' Any failure while writing files or saving payments is shown, logged, and makes
                ' the function return False.
                FunzioniGlobali.MSMsgBox("Errore nella creazione del file CBI: " & vbCrLf & ex.Message, Me)
                FunzioniEStampeBralaTix.MainController.ScriviLog(TipoLog.Errore, "CreaFile", ex.Message, ex.StackTrace, ex)
                vErrori = True
            End Try

            CreaFile = Not vErrori
        Else
            CreaFile = False
        End If
    End Function

    ''' <summary>
    ''' Sets Confirmed on every payment in the collection, except when un-confirming: then payments
    ''' whose due date is before today are skipped. Each distinct parent registration is collected
    ''' once, matched by id, and is reloaded and saved after its payments.
    ''' </summary>
    Public Sub AssegnaConfermato(ByRef pPagamenti As CPerCollection, ByVal pConfermato As Boolean)
        Dim vPag As CRegistrazioneContabile_Pagamento, vPassa As Boolean
        Dim vRep As New CPerCollection(GetType(CRegistrazioneContabile))

        For Each vPag In pPagamenti
            vPassa = False
            If Not pConfermato Then
                If vPag.DataScadenza < Today.Date Then vPassa = True
            End If

            If Not vPassa Then
                ' The duplicate check on id keeps a registration shared by several payments from
                ' being processed twice.
                If vRep.TrovaIlPrimoDalValoreDelCampo("id", vPag.LinkRegistrazioneContabile.Id) Is Nothing Then vRep.AggiungiNuovo(vPag.LinkRegistrazioneContabile)
                vPag.Confermato = pConfermato
                vPag.ForzaPersistenza = True
                If vPag.State <> PerState.psNoModificato Then vPag.Persisti()
            End If
        Next

        For Each vReg As CRegistrazioneContabile In vRep
            ' Reloading brings the payments just saved into the registration's own list before it
            ' is saved.
            vReg.Pagamenti.Ricarica()
            Dim vTemp As String = vReg.Descrizione
            ' Descrizione is written with another value and then restored, so its text ends
            ' unchanged while the field has been written twice before the State test.
            vReg.Descrizione = "dsjkfldkgio4"
            vReg.Descrizione = vTemp

            If vReg.State <> PerState.psNoModificato Then vReg.Persisti()
        Next

    End Sub


    Public Sub CreaFilePossibile(ByVal Sender As Object)
        ' Enabled only for a flow that already has an Id and is not of type "ES".
        CType(Sender, CPerProcedura).Enabled = Me.Id > 0 And Me.LinkTipo.Valore <> "ES"
    End Sub
    Public Sub InviaComunicazionePossibile(ByVal Sender As Object)
        ' Also requires the flow to have no unsaved changes.
        CType(Sender, CPerProcedura).Enabled = Me.Id > 0 AndAlso Me.State = PerState.psNoModificato And Me.LinkTipo.Valore <> "ES"
    End Sub

#End Region


    Private fCollDisposizioni As CPerDetails
    Public ReadOnly Property Disposizioni() As CPerDetails
        Get
            Return Me.getDisposizioni
        End Get
    End Property
    ''' <summary>
    ''' ElencoDettagli.Carica is called on every access, unlike Beneficiari in the other class,
    ''' which loads only while its field is Nothing.
    ''' </summary>
    Public Function getDisposizioni() As CPerDetails
        Me.ElencoDettagli.Carica(Me.fCollDisposizioni, GetType(CDisposizionePagamento))
        Return Me.fCollDisposizioni
    End Function

    ''' <summary>
    ''' Counts the details across all dispositions; it is 0 when there are none.
    ''' </summary>
    Public Function GetNumeroDisposizioni10() As Integer
        Dim vRis As Integer

        For Each vDisp As CDisposizionePagamento In Me.Disposizioni
            vRis += vDisp.Disposizioni10.Count
        Next

        Return vRis
    End Function

    ''' <summary>
    ''' Sums the detail amounts over all dispositions. Two dispositions whose details hold 100, then
    ''' 50 and 25, give 175.
    ''' </summary>
    Public Function GetImportoTotale() As Decimal
        Dim vRis As Decimal

        For Each vDisp As CDisposizionePagamento In Me.Disposizioni
            For Each vDett As CDisposizione10 In vDisp.Disposizioni10
                vRis += vDett.Importo
            Next
        Next

        Return vRis
    End Function

    Public Overrides Function RichiamaModificaModale(ByVal vSender As Object, ByVal vCallerObject As Object) As Boolean
        ' Only type "IN" requires selected payments. "RIT" and every other type go straight to the
        ' base editor, and a confirmation message follows only if the base returns True.
        If Me.LinkTipo.Valore = "IN" Then
            If Me.PagamentiScelti.Count = 0 Then
                FunzioniGlobali.MSMsgBox("Nessun pagamento selezionato, operazione annullata", , MsgBoxStyle.Exclamation)
                Return False
            End If
        ElseIf Me.LinkTipo.Valore = "RIT" Then
            'Salto il controllo
        End If

        If MyBase.RichiamaModificaModale(vSender, vCallerObject) Then
            FunzioniGlobali.MSMsgBox("Operazione correttamente eseguita", Me)
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vColl As CPerCollDetails
        Dim vDet As CPerDetails
        Dim vList As CPerListaJoins

        MyBase.DoLoadDetails(vSender)

        vColl = vSender


        vList = New CPerListaJoins()
        ' Dispositions are joined on Id_Flusso equal to this flow's Id.
        vList.Add(New CPerJoin("Id_Flusso", Me.getCampo("Id"), "", "", ""))
        vDet = vColl.AggiungiDettagli(1, 0, GetType(CDisposizionePagamento), vList, "Disposizioni", False)


        ' A sub-detail built on the dispositions detail loads the CDisposizione10 records
        ' automatically and is added next to it.
        vDet = New CPerSubDetails(True, vDet, vColl.ParentElement.GestoreDb)
        vDet.ClasseElementi = GetType(CDisposizione10)
        vDet.NomeDescrittivo = "Disposizioni 10"
        vDet.ParentElement = Me
        vDet.AutoCaricamento = True

        vColl.Add(vDet)

    End Sub

    ''' <summary>
    ''' Without a description, a non-IsQuatenex setup gives "BON", then the base name, then the
    ''' content text, each joined with " - ". Truncation happens only for a positive length.
    ''' </summary>
    Public Overrides Function SuggerisciNomeFile(Sender As Object, Optional ByVal pLunghezzaMassimaNome As Integer = 0) As String
        Dim vNomeFile As String = ""

        ' A non-empty Descrizione replaces the whole suggested name. Otherwise "BON" is followed
        ' by the content and the base name, content first only for IsQuatenex.
        If Descrizione <> "" Then
            vNomeFile = FunzioniGlobali.Txt_ConcatenaStringa(vNomeFile, Descrizione, " - ")
        Else
            If FunzioniEStampeBralaTix.MainInstaller.AnagraficaStudio.IsQuatenex Then
                vNomeFile = "BON"
                vNomeFile = FunzioniGlobali.Txt_ConcatenaStringa(vNomeFile, SuggerisciDescrizioneContenuto(True), " - ")
                vNomeFile = FunzioniGlobali.Txt_ConcatenaStringa(vNomeFile, MyBase.SuggerisciNomeFile(Sender, 0), " - ")
            Else
                vNomeFile = "BON"
                vNomeFile = FunzioniGlobali.Txt_ConcatenaStringa(vNomeFile, MyBase.SuggerisciNomeFile(Sender, 0), " - ")
                vNomeFile = FunzioniGlobali.Txt_ConcatenaStringa(vNomeFile, SuggerisciDescrizioneContenuto(False), " - ")
            End If
        End If


        If pLunghezzaMassimaNome > 0 Then
            vNomeFile = FunzioniGlobali.Txt_Tronca(vNomeFile, pLunghezzaMassimaNome)
        End If

        Return vNomeFile
    End Function

    ''' <summary>
    ''' Collects the distinct condominiums and suppliers and the total amount of all details. The
    ''' condominium code (upper-cased) appears only when exactly one condominium is found, before or
    ''' after the amount according to the flag. The supplier name appears last, only when exactly
    ''' one supplier is found. The amount, with the currency symbol and 2 decimals, is added only
    ''' when it is not zero.
    ''' </summary>
    Private Function SuggerisciDescrizioneContenuto(ByVal pMettiPrimaCondominio As Boolean) As String
        Dim vRis As String
        Dim vImporto As Decimal
        Dim vColl_Condomini As New List(Of CCondominio), vColl_Anagrafiche As New List(Of CAnagrafica)

        For Each vDisp As CDisposizionePagamento In Me.Disposizioni
            For Each vDett As CDisposizione10 In vDisp.Disposizioni10
                For Each Cond As CCondominio In vDett.GetCondomini
                    If Not vColl_Condomini.Contains(Cond) Then vColl_Condomini.Add(Cond)
                Next
                For Each Ana As CAnagrafica In vDett.GetFornitori
                    If Not vColl_Anagrafiche.Contains(Ana) Then vColl_Anagrafiche.Add(Ana)
                Next

                vImporto += vDett.Importo
            Next
        Next

        vRis = ""

        If pMettiPrimaCondominio AndAlso vColl_Condomini.Count = 1 Then vRis = FunzioniGlobali.Txt_ConcatenaStringa(vRis, vColl_Condomini(0).Codice.ToUpper, " - ")
        If vImporto <> 0 Then
            vRis = FunzioniGlobali.Txt_ConcatenaStringa(vRis, FunzioniFrameWorkMS.GlobParametriInternazionali.SimboloValuta & " " & FunzioniGlobali.FixValutaTestuale(FunzioniGlobali.FormattaNumero(vImporto, 2), ",", "."), " ")
        End If
        If Not pMettiPrimaCondominio AndAlso vColl_Condomini.Count = 1 Then vRis = FunzioniGlobali.Txt_ConcatenaStringa(vRis, vColl_Condomini(0).Codice.ToUpper, " - ")
        If vColl_Anagrafiche.Count = 1 Then vRis = FunzioniGlobali.Txt_ConcatenaStringa(vRis, vColl_Anagrafiche(0).RagioneSociale, " - ")

        Return vRis
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Only "IN" flows get a short description, built from the suggested file name with no
        ' length limit.
        If Me.LinkTipo.Valore = "IN" Then
            CreaDescrizioneBreve = Me.SuggerisciNomeFile(Me)
        Else
            CreaDescrizioneBreve = ""
        End If
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Return Me.Descrizione
    End Function

#Region "Comunicazioni"
    Public Sub CreaComunicaziCreazioneBonifico()
        FunzioniEStampeBralaTix.BONIFICI_CreaComunicazione(Me.Disposizioni)
    End Sub

#End Region

End Class

#Region "Comunicazione"

''' <summary>
''' A virtual element holding year and condominium links and a list of beneficiaries, which
''' CreaFlussoMultidialogo turns into a postal flow.
''' </summary>
Public Class CFlussoPagamento_Comunicazione
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()

        ' Integer link fields point to CEsercizio and CCondominio, so the LinkEsercizio and
        ' LinkCondominio properties can resolve the linked objects.
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), , , True, , 0)
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), , , True, , 0)
    End Sub

    Public Overrides Sub DoLoadDetails(vSender As Object)
        Dim vColl As CPerCollDetails
        Dim vListp As CPerListaJoins

        MyBase.DoLoadDetails(vSender)

        vColl = vSender


        vListp = New CPerListaJoins()
        vListp.Add(New CPerJoin("Id_Comunicazione", Me.getCampo("Id"), "", "", ""))
        ' Beneficiaries are joined on Id_Comunicazione. Auto-loading is off, so they load only
        ' when the Beneficiari property is first read.
        vColl.AggiungiDettagli(0, 0, GetType(CFlussoPagamento_Comunicazione_Beneficiario), vListp, "Beneficiari", False).AutoCaricamento = False

    End Sub


    ''' <summary>
    ''' Creates one flow and adds it to pFLussiGiàCreati before any recipient is added, so it is in
    ''' the collection even if no beneficiary passes verification. The licence is looked up from the
    ''' year's administrator.
    ''' </summary>
    Public Overrides Function CreaFlussoMultidialogo(pDatiComunicazione As FunzioniEStampeBralaTix.STRUCT_DatiComunicazione, ByRef pFLussiGiàCreati As CPerCollection, ByRef pLog As List(Of CMessaggio)) As CMultidialogo_Flusso
        Dim vRis As New CMultidialogo_Flusso

        vRis.LinkEsercizio = Me.LinkEsercizio
        vRis.LinkLicenza = FunzioniEStampeBralaTix.MainPostalizzazione.GetLicenza(vRis.LinkEsercizio.LinkAmministratore)
        vRis.Descrizione = "Predisposizione bonifico telematico"
        vRis.AssegnaDatiComunicazione(pDatiComunicazione)

        pFLussiGiàCreati.AggiungiNuovo(vRis)

        For Each vBenef As CFlussoPagamento_Comunicazione_Beneficiario In Me.Beneficiari
            ' Only beneficiaries whose anagrafica passes verification for the chosen delivery type
            ' become recipients; pLog is handed to the verification call.
            If FunzioniEStampeBralaTix.MainPostalizzazione.ComunicazioneAutomatica_VerificaAnagrafica(vBenef.LinkAnagrafica, pDatiComunicazione.TipoInvioMD, , pLog) Then
                Dim vContr As New CCR_ModelloPostalizzazioneCreazioneBonifico
                vContr.Inizializza(vBenef)

                vRis.Comunicazione_AggiornaFlussoConDestinatario(vBenef.LinkAnagrafica, vContr)
            End If
        Next

        Return vRis
    End Function

    Public Property LinkEsercizio As CEsercizio
        Get
            Return CType(CType(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement, CEsercizio)
        End Get
        Set(value As CEsercizio)
            CType(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return CType(CType(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement, CCondominio)
        End Get
        Set(value As CCondominio)
            CType(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property


    Private mBeneficiari As CPerDetails
    Public ReadOnly Property Beneficiari() As CPerDetails
        Get
            ' Loads on first access only; later reads return the same details object.
            If Me.mBeneficiari Is Nothing Then Me.ElencoDettagli.Carica(Me.mBeneficiari, GetType(CFlussoPagamento_Comunicazione_Beneficiario))
            Return mBeneficiari
        End Get
    End Property

End Class


#End Region
