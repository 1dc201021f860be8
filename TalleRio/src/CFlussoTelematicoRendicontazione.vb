Imports TalleRio.FunzioniGlobali
Imports TalleRio.FunzioniEStampeBralaTix
Imports TalleRio.FunzioniFrameWorkMS



''' <summary>
''' Works on bank statement movements received for the condominiums. Each operation follows the same
''' steps: check the codes, classify each movement, log the result, ask for confirmation, then
''' record.
''' </summary>
Public Class CFlussoTelematicoRendicontazione
    Inherits CFlussoTelematico
    ''' <summary>
    ''' The four cache fields are public, so other code can fill, read or replace them. ResettaCache
    ''' sets each of them back to Nothing after the base class caches are cleared, and it touches no
    ''' other field of this class.
    ''' </summary>
    Public CacheRegistrazioniContabiliIncassi As CPerCollection
    Public CacheRegistrazioniContabiliMovimentiGenerici As CPerCollection
    Public CacheRegistrazioniContabiliRendiconto As CPerCollection
    Public CachePagamentiRendiconto As CPerCollection

    ''' <summary>
    ''' Clears the cached registration and payment collections on top of the base class caches.
    ''' </summary>
    Public Overrides Sub ResettaCache()
        MyBase.ResettaCache()
        CacheRegistrazioniContabiliIncassi = Nothing
        CacheRegistrazioniContabiliMovimentiGenerici = Nothing
        CacheRegistrazioniContabiliRendiconto = Nothing
        CachePagamentiRendiconto = Nothing

    End Sub
    ''' <summary>
    ''' Returns the folder offered when a flow is imported. The path comes from the local parameter
    ''' BONEsiti in the Cartelle section. A non-empty configured path is returned as it is, with no
    ''' check that the folder exists.
    ''' </summary>
    Public Overrides Function GetCartellaImportaFlusso() As String
        Dim wCartellaPath As CParametroSistema
        Dim rVal As String
        ' ValorePath is read straight away, with no Nothing check. GetParametroLocale must
        ' therefore return a parameter object even when nothing is configured.
        wCartellaPath = MainInstaller.GetParametroLocale("Cartelle", "BONEsiti")
        ' An empty configured folder falls back to a fixed path while debugging, and to the
        ' documents folder otherwise.
        If wCartellaPath.ValorePath = "" Then
            If MainController.IsDebugging Then
                rVal = "c:\progetti\clienti"
            Else
                rVal = GetCartellaMyDocument()
            End If

        Else
            rVal = wCartellaPath.ValorePath
        End If
        Return rVal

    End Function
    ''' <summary>
    ''' The code lists are built on first read and kept. Setting Nothing makes the next read build
    ''' them again. ResettaCache clears only the Cache fields, so these lists survive it.
    ''' </summary>
    Private mCausaliPagamentiFornitori As CPerCollection
    ''' <summary>
    ''' Reading this property builds the supplier payment list on first use. Assigning Nothing makes
    ''' the next read build it again from the catalogue.
    ''' </summary>
    Public Property CausaliPagamentiFornitori As CPerCollection
        Get
            If mCausaliPagamentiFornitori Is Nothing Then
                ' Flags in GetListaCausaliEsclusiveCBI order: only the payment-order confirmation
                ' codes.
                mCausaliPagamentiFornitori = GetListaCausaliEsclusiveCBI(False, False, False, False, True, False)
            End If
            Return mCausaliPagamentiFornitori
        End Get
        Set(value As CPerCollection)
            mCausaliPagamentiFornitori = value
        End Set
    End Property
    Private mCausaliRendiconto As CPerCollection
    ''' <summary>
    ''' Only the reporting flag is passed. The list built is the one from
    ''' GetListaCausaliEsclusiveCBI_DaRendicontare: codes 16, 18, 66 and 48.
    ''' </summary>
    Public Property CausaliRendiconto As CPerCollection
        Get
            If mCausaliRendiconto Is Nothing Then
                mCausaliRendiconto = GetListaCausaliEsclusiveCBI(True, False, False, False, False, False)
            End If
            Return mCausaliRendiconto
        End Get
        Set(value As CPerCollection)
            mCausaliRendiconto = value
        End Set
    End Property
    Private mCausaliMovimentiGenerici As CPerCollection
    ''' <summary>
    ''' Only the generic-movement flag is passed, so the list holds codes 78, Z2, 05, 34 and 52.
    ''' </summary>
    Public Property CausaliMovimentiGenerici As CPerCollection
        Get
            If mCausaliMovimentiGenerici Is Nothing Then
                mCausaliMovimentiGenerici = GetListaCausaliEsclusiveCBI(False, False, False, True, False, False)
            End If
            Return mCausaliMovimentiGenerici
        End Get
        Set(value As CPerCollection)
            mCausaliMovimentiGenerici = value
        End Set
    End Property
    Private mCausaliIncassiGenerici As CPerCollection
    ''' <summary>
    ''' Only the collections flag is passed, so the list holds codes 48 and ZI.
    ''' </summary>
    Public Property CausaliIncassiGenerici As CPerCollection
        Get
            If mCausaliIncassiGenerici Is Nothing Then
                mCausaliIncassiGenerici = GetListaCausaliEsclusiveCBI(False, True, False, False, False, False)
            End If
            Return mCausaliIncassiGenerici
        End Get
        Set(value As CPerCollection)
            mCausaliIncassiGenerici = value
        End Set
    End Property

    ''' <summary>
    ''' Adds nothing to the base constructor. Every code list property stays Nothing until its first
    ''' read.
    ''' </summary>
    Public Sub New()
        MyBase.New()


    End Sub
    Private mCausaliIncassiFreccia As CPerCollection
    ''' <summary>
    ''' Only the Freccia flag is passed, so the list holds the single code ZT.
    ''' </summary>
    Public Property CausaliIncassiFreccia As CPerCollection
        Get
            If mCausaliIncassiFreccia Is Nothing Then
                mCausaliIncassiFreccia = GetListaCausaliEsclusiveCBI(False, False, False, False, False, True)
            End If
            Return mCausaliIncassiFreccia
        End Get
        Set(value As CPerCollection)
            mCausaliIncassiFreccia = value
        End Set
    End Property
    ''' <summary>
    ''' Runs before every operation in this class to check the codes of the selected movements.
    ''' pCausaliDaNonGestire is a blacklist and pCausaliDaGestire a whitelist. A movement is flagged
    ''' when its code is in the first list or missing from a non-empty second list. Each caller in
    ''' this class fills one list and passes Nothing for the other. With messages on, the result is
    ''' True only when no code is flagged and the user accepts, or when the selection holds a single
    ''' distinct code.
    ''' </summary>
    Public Overrides Function VerificaElaboraFlusso(ByRef pDisposizioniDaElaborare As CPerCollection, ByRef pCausaliDaNonGestire As CPerCollection, Optional pCausaliDaGestire As CPerCollection = Nothing, Optional pMostraAvviso As Boolean = True) As Boolean
        Dim rVal As Boolean
        Dim wAvvisi As New List(Of String)
        Dim wAvviso As String
        Dim wNumeroDiverseCausaliSelezionate As Integer
        Dim wInfo As String
        Dim wDisposizione As CFlussoTelematicoRendicontazione_Disposizione
        Dim wNomeCausale As String

        ' Every path that shows a warning leaves the result False, so callers stop without further
        ' messages.
        rVal = False
        ' Both guards apply only when messages are shown. In silent mode an empty selection gives
        ' True, because there is nothing to flag.
        If pMostraAvviso AndAlso pDisposizioniDaElaborare.Count = 0 Then
            MSMsgBox("Selezionare i dati da elaborare", Nothing, vbExclamation, Nothing)
        ElseIf pMostraAvviso AndAlso GetNumeroElaborabili() = 0 Then
            MSMsgBox("Nessun dato selezionato può essere elaborato...", Nothing, vbExclamation, Nothing)
        Else

            wAvviso = ""
            ' The first pass only collects flagged codes. Matching is by catalogue id, taken from
            ' each movement's GetCatalogoCausaleCBI.
            For Each wDisposizione In pDisposizioniDaElaborare
                ' Blacklist check: a code found in pCausaliDaNonGestire is flagged. The check runs
                ' only when the list has items.
                If COLL_IsNotEmpty(pCausaliDaNonGestire) AndAlso pCausaliDaNonGestire.TrovaIlPrimoDalValoreDelCampo("id", wDisposizione.GetCatalogoCausaleCBI.Id) IsNot Nothing Then
                    wNomeCausale = wDisposizione.GetCausale & " - " & wDisposizione.GetDescrizioneCausale
                    ' Each code and description is listed once, however many movements share it.
                    If Not wAvvisi.Contains(wNomeCausale) Then
                        wAvvisi.Add(wNomeCausale)
                    End If

                End If
                ' Whitelist check: a code missing from pCausaliDaGestire is flagged. An empty or
                ' absent list accepts every code.
                If COLL_IsNotEmpty(pCausaliDaGestire) AndAlso pCausaliDaGestire.TrovaIlPrimoDalValoreDelCampo("id", wDisposizione.GetCatalogoCausaleCBI.Id) Is Nothing Then
                    wNomeCausale = wDisposizione.GetCausale & " - " & wDisposizione.GetDescrizioneCausale
                    If Not wAvvisi.Contains(wNomeCausale) Then
                        wAvvisi.Add(wNomeCausale)
                    End If

                End If


            Next

            ' In silent mode this branch is skipped even when codes were flagged. The else branch
            ' then returns False through the count check.
            If pMostraAvviso AndAlso wAvvisi.Count > 0 Then
                wAvviso = "Causali non compatibili con l'operazione selezionata:" & vbNewLine & vbNewLine & ListOf_CreaStringaSeparata(wAvvisi, vbNewLine)
                MSMsgBox(wAvviso, Nothing, vbExclamation + vbOKOnly, Nothing)
            Else
                ' The second pass runs only when nothing was flagged, or in silent mode. It builds
                ' the list of distinct codes shown in the confirmation question.
                wNumeroDiverseCausaliSelezionate = 0
                wAvviso = ""
                For Each wDisposizione In pDisposizioniDaElaborare

                    ' Example: two movements with code 48 and one with Z2 give two lines and a
                    ' count of 2, so the question is asked. Three movements all with 48 give one
                    ' line and no question.
                    wInfo = "- causale """ & wDisposizione.GetCausale & " - " & wDisposizione.GetDescrizioneCausale & """"
                    ' Distinct codes are counted by searching the text built so far. With a single
                    ' code the confirmation question is not asked.
                    If Not wAvviso.Contains(wInfo) Then
                        wAvviso = Txt_ConcatenaStringa(wAvviso, wInfo, vbNewLine)
                        wNumeroDiverseCausaliSelezionate += 1
                    End If


                Next

                ' Silent mode returns True only when no code was flagged, and never asks the user.
                If pMostraAvviso = False Then
                    rVal = (wAvvisi.Count = 0)
                Else

                    ' OrElse short-circuits, so with exactly one distinct code the message box is
                    ' never shown. Answering No leaves the result False.
                    If wNumeroDiverseCausaliSelezionate = 1 OrElse MSMsgBox("Elaboro le disposizioni selezionate appartenenti alle seguenti causali?" & vbNewLine & vbNewLine & wAvviso, Nothing, vbQuestion + vbYesNo, Nothing) = vbYes Then
                        rVal = True
                    End If
                End If
            End If
        End If


        Return rVal
    End Function
    ''' <summary>
    ''' Counts the movements in all groups of this flow whose status is Elaborabile, not only the
    ''' selected ones. VerificaElaboraFlusso uses the count to stop early when nothing in the flow
    ''' can be processed at all.
    ''' </summary>
    Public Overrides Function GetNumeroElaborabili() As Integer
        Dim rVal As Integer = 0
        Dim wGruppo As CFlussoTelematicoRendicontazione_Gruppo
        Dim wDisposizione As CFlussoTelematico_Disposizione

        For Each wGruppo In Me.Gruppi
            ' The loop variable has the base movement type, so each item in a group is cast to it.
            For Each wDisposizione In wGruppo.Disposizioni
                If wDisposizione.Stato = eFlussoTelematicoStatoDisposizione.Elaborabile Then
                    rVal += 1
                End If

            Next

        Next

        Return rVal


    End Function


    ''' <summary>
    ''' After an import, pDato works as an optional Boolean switch. For the return type, the edit
    ''' view opens through RichiamaModifica unless pDato converts to False.
    ''' </summary>
    Public Overrides Function AzioneDopoImportazione(Optional pDato As Object = Nothing, Optional pMostraLog As Boolean = True) As Boolean
        Dim wAvviaVerifiche As Boolean


        ' Only the return type triggers the checks. Every other type returns True and does
        ' nothing.
        Select Case MainGestoreFlussiTelematici.GetEnumTipo(Me.LinkTipo)

            Case eTipoBollettinoTelematico.Ritorno

                ' A missing pDato means the checks run. A value that cannot convert to Boolean
                ' raises an error in CBool.
                If pDato Is Nothing Then
                    wAvviaVerifiche = True
                Else
                    wAvviaVerifiche = CBool(pDato)
                End If
                If wAvviaVerifiche Then
                    Me.RichiamaModifica()
                End If

        End Select

        ' The result is True on every path, including the return type with the checks turned off.
        Return True
    End Function

    ''' <summary>
    ''' Returns the unconfirmed F24 of the movement's condominium whose payment date equals its
    ''' value date and whose total paid plus offset is within one cent of the movement's amount,
    ''' ignoring sign. pListaIdF24DaEscludere must be a non-empty comma-separated list of ids.
    ''' </summary>
    Public Function GetF24Associabili(ByRef pDisposizione As CFlussoTelematicoRendicontazione_Disposizione, pListaIdF24DaEscludere As String) As CPerCollection
        Dim rVal As CPerCollection
        Dim wSQL As String

        ' Builds a subquery that returns F24 ids. It is not run on its own: it becomes the value
        ' of an Id IN filter on the collection loaded below.
        wSQL = "Select F24.id"
        wSQL &= " FROM"
        wSQL &= " F24,"
        wSQL &= " F24erariodettaglio"
        wSQL &= " Where"
        ' The condominium id and the date are written into the SQL text. The date goes through
        ' SqlDate so that it matches the database's date format.
        wSQL &= " (F24.id_condominio = " & pDisposizione.LinkCondominio.Id & ")"
        ' GetDataValuta(True) is the same call ConfermaF24 uses to group movements, so grouping
        ' and matching use the same date.
        wSQL &= " and (F24.Data_Versamento = " & MainDB.SqlDate(pDisposizione.GetDataValuta(True)) & ")"
        ' Only F24 not yet confirmed are candidates, so an F24 already paid is never offered
        ' again.
        wSQL &= " and (F24.Confermato = " & MainDB.SqlString("N") & ")" 'non pagati!!!
        ' The exclusion list is inserted verbatim inside NOT IN. F24 already paired earlier in the
        ' same run are therefore left out.
        wSQL &= " and (f24.id not In (" & pListaIdF24DaEscludere & "))"
        ' This is an inner join on the detail lines, so an F24 with no detail lines produces no
        ' rows and is never returned.
        wSQL &= " and (F24erariodettaglio.id_f24 = f24.id)"
        ' Grouping by F24 lets the HAVING clause compare the total of all detail lines of each F24
        ' with the movement.
        wSQL &= " Group By F24.id"
        ' Tolerance of one cent on the absolute difference. Example: detail lines of 120.00 and
        ' 30.00 against a movement of -150.00 give a difference of 0 and match.
        wSQL &= " having " & MainDB.SqlABS("sum( F24erariodettaglio.importo_versato + F24erariodettaglio.importo_compensato) - " & MainDB.SqlDouble(Math.Abs(pDisposizione.GetImporto))) & " < 0.01"

        ' An empty collection comes back when no F24 matches. ConfermaF24 then marks the group as
        ' not linked, because zero is not equal to the group size.
        rVal = New CPerCollection(True, Me, MainDB)
        rVal.CaricaElementi(GetType(CF24), , False, TipoCaricamentoFigli.Delegato, , 0)

        ' No ORDER BY is given here, and ConfermaF24 pairs the returned F24 with its movements by
        ' position.
        rVal.ListaCondizioni.AggiungiFiltro("", "Id", " in ", "(" & wSQL & ")", "", True, " AND ")
        rVal.Carica()
        Return rVal
    End Function


    Public Sub AssociaDisposizioniModelli()

    End Sub
    ''' <summary>
    ''' Pairs selected bank movements with unconfirmed F24 forms of the same condominium, value date
    ''' and amount. Every movement and pairing is logged, and a summary is shown. After a yes,
    ''' frmConfermaF24 opens with the paired forms, each briefly carrying its bank movement. Returns
    ''' True once that form has been shown; returns False when the codes are refused, nothing pairs
    ''' or the user answers No.
    ''' </summary>
    Public Function ConfermaF24(ByRef pDisposizioni As CPerCollection) As Boolean
        Dim rVal As Boolean
        Dim wDisposizione As CFlussoTelematico_Disposizione
        Dim wNumeriIDConfermati As String
        Dim wF24Associabili As CPerCollection
        Dim wMsgRiepilogo As CMessaggio
        Dim wMsg As CMessaggio
        Dim wTotaleOperazioni As Integer
        Dim wDisposizioneDaElaborare As CFlussoTelematico_Disposizione_DaElaborare_PagamentoF24
        Dim wDaElaborare As CPerCollection
        Dim wImageDaElaborare As System.Drawing.Image
        Dim wIdxDisposizione As Integer
        Dim wIdxTest As Integer
        Dim wDisposizioneDaElaborareTest As CFlussoTelematico_Disposizione_DaElaborare_PagamentoF24
        Dim wF24Collegati As CPerCollection
        Dim wDisposizioneDaRegistrare As CFlussoTelematicoRendicontazione_Disposizione
        Dim wF24 As CF24
        Dim wMessaggio As String
        Dim wFormMessaggio As frmMessaggio
        Dim wDomanda As String
        Dim wCausaliGestite As Boolean
        Dim w24frmElabora As frmConfermaF24

        rVal = False

        ' Blacklist of every list except F24. Any code outside those lists is accepted.
        wCausaliGestite = VerificaElaboraFlusso(pDisposizioni, GetListaCausaliEsclusiveCBI(True, True, False, True, True, True), Nothing, True)

        If wCausaliGestite Then
            ' Starts with "0" so the NOT IN list sent to GetF24Associabili is never empty. An
            ' empty IN list is not valid SQL.
            wNumeriIDConfermati = "0"
            ' LOG is shared by the whole flow object. Clearing it here drops the messages of any
            ' earlier operation before this one starts writing.
            LOG.Clear()

            ' Holds one wrapper per selected movement, in selection order. The statuses set on
            ' these wrappers drive every later step of the method.
            wDaElaborare = New CPerCollection(True, Me, MainDB)
            wDaElaborare.CaricaElementi(GetType(CFlussoTelematico_Disposizione_DaElaborare_PagamentoF24))
            wImageDaElaborare = My.Resources.F2416
            wMsg = New CMessaggio(wImageDaElaborare, "Importazione pagamenti F24", "Verifica importazione", "", False)
            LOG.Add(wMsg)
            ' The heading message is kept so that its text can be replaced with the final count
            ' once all groups have been examined.
            wMsgRiepilogo = wMsg

            For Each wDisposizione In pDisposizioni
                wDisposizioneDaElaborare = New CFlussoTelematico_Disposizione_DaElaborare_PagamentoF24
                wDisposizioneDaElaborare.LinkDisposizione = wDisposizione
                ' Riferimento is the text shown in the log: the amount, the value date in Italian
                ' format and the movement's full description.
                wDisposizioneDaElaborare.Riferimento = FormattaValuta(wDisposizione.GetImporto, , , " ") & " - " & FormattaData(wDisposizione.GetDataValuta, eTipoFormatoData.eTFD_Italiano) & " - " & wDisposizione.GetDescrizioneCompleta
                wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Non_Definito
                ' The base check may already give the wrapper a final status. Only wrappers still
                ' Non_Definito take part in the pairing below.
                VerificaBaseDisposizioniDaImportare(wDisposizioneDaElaborare)
                wDaElaborare.AggiungiNuovo(wDisposizioneDaElaborare)
            Next
            'adesso verifico che eventuali R.H. trovate successivamente possano essere legate a F24 esistenti


            wTotaleOperazioni = 0

            ' Each wrapper placed in a group gets a final status. When the outer loop reaches it
            ' later, it is skipped because it is no longer Non_Definito.
            For wIdxTest = 0 To wDaElaborare.Count - 1
                wDisposizioneDaElaborare = wDaElaborare.Item(wIdxTest)

                If wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Non_Definito Then
                    ' The group of movements starts with the current wrapper. Only wrappers after
                    ' it in the list are tested, so each group is built once.
                    wF24Collegati = New CPerCollection(True, Me, MainDB)
                    wF24Collegati.CaricaElementi(GetType(CFlussoTelematico_Disposizione_DaElaborare_PagamentoF24))
                    wF24Collegati.AggiungiNuovo(wDisposizioneDaElaborare)


                    ' Later undecided wrappers with the same value date, amount and condominium
                    ' join the group. Example: three payments of 150.00 on the same day for one
                    ' condominium form one group of three, and the query must then return exactly
                    ' three F24.
                    For wIdxDisposizione = wIdxTest + 1 To wDaElaborare.Count - 1

                        wDisposizioneDaElaborareTest = wDaElaborare.Item(wIdxDisposizione)
                        If wDisposizioneDaElaborareTest.Stato = eFlussoTelematicoStatoVerificaElaborazione.Non_Definito AndAlso
                           wDisposizioneDaElaborare.LinkDisposizione.GetDataValuta(True) = wDisposizioneDaElaborareTest.LinkDisposizione.GetDataValuta(True) AndAlso
                           wDisposizioneDaElaborare.LinkDisposizione.GetImporto = wDisposizioneDaElaborareTest.LinkDisposizione.GetImporto AndAlso
                           wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.Id = wDisposizioneDaElaborareTest.LinkDisposizione.LinkCondominio.Id Then

                            wF24Collegati.AggiungiNuovo(wDisposizioneDaElaborareTest)
                        End If
                    Next
                    wDisposizioneDaRegistrare = wDisposizioneDaElaborare.LinkDisposizione

                    ' One lookup per group is enough, made with the first movement, because every
                    ' member shares date, amount and condominium.
                    wF24Associabili = GetF24Associabili(wDisposizioneDaRegistrare, wNumeriIDConfermati)
                    wDisposizioneDaElaborare.LinkDisposizione = wDisposizioneDaRegistrare
                    ' The group is linked only when the number of matching unconfirmed F24 equals
                    ' the number of movements in it. The F24 are then paired with the movements by
                    ' position. Any other count marks the whole group as not linked, so nothing is
                    ' guessed.
                    If wF24Associabili.Count = wF24Collegati.Count Then
                        'sono sicuro
                        For wIdxDisposizione = 0 To wF24Collegati.Count - 1
                            wDisposizioneDaElaborareTest = wF24Collegati.Item(wIdxDisposizione)
                            wDisposizioneDaElaborareTest.LinkF24 = wF24Associabili.Item(wIdxDisposizione)
                            wDisposizioneDaElaborareTest.Stato = eFlussoTelematicoStatoVerificaElaborazione.Elaborabile
                            ' The paired F24 id is appended to the exclusion list, so later groups
                            ' in this run cannot take it again. Example: after pairing an F24 with
                            ' id 17, the list reads "0, 17".
                            wNumeriIDConfermati = Txt_ConcatenaStringa(wNumeriIDConfermati, wDisposizioneDaElaborareTest.LinkF24.Id, ", ")
                            wMessaggio = "Pagamenti pronti da registrare"
                            wImageDaElaborare = My.Resources.Lvw_Info16
                            ' Two log lines per paired movement: a header with the condominium
                            ' name, then the movement reference. The header uses the group's first
                            ' wrapper, which has the same condominium as every member.
                            wMsg = New CMessaggio(wImageDaElaborare, wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.Nome, wMessaggio, "", False)
                            LOG.Add(wMsg)
                            wImageDaElaborare = Nothing
                            wMsg = New CMessaggio(wImageDaElaborare, " - " & wDisposizioneDaElaborareTest.Riferimento, wMessaggio, "", False)
                            LOG.Add(wMsg)
                            ' Counts paired movements, not groups. A group of three adds three.
                            wTotaleOperazioni += 1
                        Next
                    Else
                        For Each wDisposizioneDaElaborareTest In wF24Collegati
                            wDisposizioneDaElaborareTest.Stato = eFlussoTelematicoStatoVerificaElaborazione.Oggetto_DB_Non_Associato
                            wMessaggio = "Impossibile selezionare automaticamente il modello F24 corrispondente"
                            wImageDaElaborare = My.Resources.Lvw_Warning16
                            wMsg = New CMessaggio(wImageDaElaborare, wDisposizioneDaElaborareTest.LinkDisposizione.LinkCondominio.Nome, wMessaggio, "", False)
                            LOG.Add(wMsg)
                            wImageDaElaborare = Nothing
                            wMsg = New CMessaggio(wImageDaElaborare, "  " & wDisposizioneDaElaborareTest.Riferimento, wMessaggio, "", False)
                            LOG.Add(wMsg)
                        Next

                    End If
                End If
            Next
            ' The summary uses the number of paired movements and the number selected. Example: 3
            ' paired out of 4 selected gives a count of 3 against 4.
            wMsgRiepilogo.Testo = " - creazione di " & Txt_SingolarePlurale(wTotaleOperazioni, "un pagamento", "pagamenti", , True) & " F24 su " & pDisposizioni.Count & " selezionati"


            ' The heading message was added to LOG before the loops, so the count is always above
            ' zero and the summary form is always loaded.
            If LOG.Count > 0 Then
                wFormMessaggio = New frmMessaggio

                wFormMessaggio.Carica(eTipoFrmMessaggio.RH_Registrazione,
                                      LOG,
                                      "REGISTRAZIONE PAGAMENTI F24",
                                      "",
                                      "Riepilogo disposizioni selezionate",
                                      "Dettagli")
            End If

            ' With no pairs the user is told, nothing is confirmed and the result stays False.
            If wTotaleOperazioni = 0 Then
                MSMsgBox("Nessun pagamento disponibile per la registrazione...", Nothing, vbCritical, Nothing)
            Else

                ' The plain question is used only when every selected movement was paired.
                ' Otherwise the question warns about errors and states how many can be confirmed.
                If wTotaleOperazioni = pDisposizioni.Count Then
                    wDomanda = "Si desidera procedere con la conferma dei modelli F24 selezionati?"
                Else
                    wDomanda = "Sono presenti errori e/o avvisi, ma è possibile confermare il pagamento di " & Txt_SingolarePlurale(wTotaleOperazioni, "modello", "modelli", , True) & " F24: si desidera procedere ugualmente?"
                End If
                If MSMsgBox(wDomanda, Nothing, vbQuestion + vbYesNo, Nothing) = vbYes Then

                    ' The variable is reused here to hold the paired F24 forms rather than
                    ' movement wrappers.
                    wF24Collegati = New CPerCollection(True, Me, MainDB)
                    wF24Collegati.CaricaElementi(GetType(CF24))
                    For Each wDisposizioneDaElaborare In wDaElaborare
                        If wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Elaborabile Then
                            ' The bank movement is attached to each F24 only while the
                            ' confirmation form is open. The loop after the form clears it, so the
                            ' F24 objects do not keep that link.
                            wDisposizioneDaElaborare.LinkF24.DisposizionePagamento = wDisposizioneDaElaborare.LinkDisposizione
                            wF24Collegati.AggiungiNuovo(wDisposizioneDaElaborare.LinkF24)
                        End If
                    Next

                    w24frmElabora = New frmConfermaF24
                    ' The forms are handed over for confirmation. What the user does inside the
                    ' form is not read back here.
                    w24frmElabora.Mostra(wF24Collegati, False)
                    For Each wF24 In wF24Collegati
                        wF24.DisposizionePagamento = Nothing
                    Next


                    ' Set once the form has been shown, whatever the user did inside it.
                    rVal = True
                End If

            End If
        End If

        Return rVal

    End Function

    ''' <summary>
    ''' Prepares a personal account situation for the payer named by a bank movement. Payments are
    ''' grouped, the end date comes from a tolerance parameter, and the years come from the
    ''' movement's condominium and bank account. Owner quotas are then loaded for those years.
    ''' CreaIncassi calls this before reading the amount due.
    ''' </summary>
    Public Sub InizializzaSituazionePersonale(ByRef pSituazionePersonale As CSituazionePersonale, ByRef pDisposizione As CFlussoTelematicoRendicontazione_Disposizione, pAncheSpesePersonali As Boolean)
        Dim wTolleranza As CParametroSistema
        Dim wDataFine As Date
        Dim wDataInizio As Date
        Dim wScartaIncassati As Boolean
        wScartaIncassati = GetParametroProgramma("FlussiTelematici", "Bollettini_ScartaIncassatiDopoFineEsercizio", True).ValoreBooleano

        pSituazionePersonale.RaggruppaVersamenti = True

        ' Decides whether personal expenses count in the situation. CreaIncassi passes False, so
        ' its amount due leaves them out.
        pSituazionePersonale.IncludiSpesePersonali = pAncheSpesePersonali
        wTolleranza = GetParametroProgramma("FlussiTelematici", "RH_GiorniTolleranzaRate", True)
        ' Positive tolerance days push the end date forward. Example: 10 days includes instalments
        ' falling due up to today plus 10. With 0 the end date is today.
        If wTolleranza.ValoreNumerico = 0 Then
            wDataFine = Today.Date
        Else
            wDataFine = Today.Date.AddDays(wTolleranza.ValoreNumerico)
        End If
        pSituazionePersonale.DataFine = wDataFine

        ' With the parameter on, the years searched start from the movement's operation date. With
        ' it off, Date.MinValue is passed and every year is included.
        If wScartaIncassati Then
            wDataInizio = pDisposizione.GetDataOperazione
        Else
            wDataInizio = Date.MinValue
        End If
        ' Years are taken from the movement's condominium and limited to the bank account on the
        ' movement. The flags True and False are the same ones CreaMovimentiGenerici passes.
        pSituazionePersonale.Esercizi = pDisposizione.LinkCondominio.GetEsercizi(True, False, wDataInizio, pDisposizione.LinkContoCorrente)

        ' Owner quotas are loaded only when at least one year was found. Otherwise the situation
        ' stays without quotas.
        If pSituazionePersonale.Esercizi.Count > 0 Then
            ' Quotas are looked up by the anagrafica id on the movement, so LinkAnagrafica must be
            ' set. CreaIncassi checks this before calling.
            pSituazionePersonale.QuotePersona.AggiungiSottoCollezione(QuotePersone_Get(pDisposizione.LinkAnagrafica.Id, pSituazionePersonale.Esercizi), True, False, False, True)
        End If

    End Sub

    ''' <summary>
    ''' Records movements with generic codes as MOV accounting registrations. Each movement is
    ''' checked for an earlier copy, at least one open year and, for some codes, a cash account.
    ''' After a yes, a form lets the user complete the list. Then one registration per ready
    ''' movement is saved, with a second cash transfer payment for cash codes. Returns True only if
    ''' the form closes with OK and every save succeeds.
    ''' </summary>
    Public Function CreaMovimentiGenerici(ByRef pDisposizioni As CPerCollection) As Boolean
        Dim rVal As Boolean
        Dim wDisposizione As CFlussoTelematico_Disposizione
        Dim wCassaAttesaNecessaria As CPerCollection
        Dim wCassaAttesaPossibile As CPerCollection
        Dim wMsgRiepilogo As CMessaggio
        Dim wMsg As CMessaggio
        Dim wDisposizioneDaElaborare As CFlussoTelematico_Disposizione_DaElaborare_MovimentoGenerico
        Dim wDaElaborare As CPerCollection
        Dim wImageDaElaborare As System.Drawing.Image
        Dim wNomeCausale As String
        Dim wQuery As String
        Dim wDataSuDB As String
        Dim wMovimenti As CPerCollection
        Dim wIdxDisposizione As Integer
        Dim wEserciziAperti As CPerCollection
        Dim wEsaminaRegistrazione As Boolean
        Dim wPontiCassaEsercizio As CPonteEsercizioConto
        Dim wMessaggio As String
        Dim wFormMessaggio As frmMessaggio
        Dim wDomanda As String
        Dim wCausaliGestite As Boolean
        Dim wCreaRegistrazione As CAssociaOggettoAdOggetto
        Dim wRegistrazioniDaCreare As CPerCollection
        Dim wCausaleContanti As CCatalogo
        Dim wTipoOperazionePagamento As CCatalogo
        Dim wCassaEsercizio As CPonteEsercizioConto
        Dim wRegistrazioneContabile As CRegistrazioneContabile
        Dim wPagamento As CRegistrazioneContabile_Pagamento
        Dim wGiroconto As CRegistrazioneContabile_Pagamento


        rVal = False

        ' The whitelist is the generic-movement list, so only codes 78, Z2, 05, 34 and 52 pass.
        wCausaliGestite = VerificaElaboraFlusso(pDisposizioni, Nothing, GetListaCausaliEsclusiveCBI(False, False, False, True, False, False), True)

        If wCausaliGestite Then
            ' Despite its name, this variable counts the movements ready to register; it is not a
            ' position.
            wIdxDisposizione = 0
            LOG.Clear()
            wDaElaborare = New CPerCollection(True, Me, MainDB)
            wDaElaborare.CaricaElementi(GetType(CFlussoTelematico_Disposizione))
            wImageDaElaborare = My.Resources.Incasso16
            wMsg = New CMessaggio(wImageDaElaborare, "Creazione movimenti generici", "Verifica importazione", "", False)
            LOG.Add(wMsg)
            wMsgRiepilogo = wMsg

            For Each wDisposizione In pDisposizioni
                wDisposizioneDaElaborare = New CFlussoTelematico_Disposizione_DaElaborare_MovimentoGenerico
                wDisposizioneDaElaborare.LinkDisposizione = wDisposizione
                wDisposizioneDaElaborare.Riferimento = FormattaValuta(wDisposizione.GetImporto, , , " ") & " - " & FormattaData(wDisposizione.GetDataValuta, eTipoFormatoData.eTFD_Italiano) & " - " & wDisposizione.GetDescrizioneCompleta
                wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Non_Definito
                VerificaBaseDisposizioniDaImportare(wDisposizioneDaElaborare)
                wDaElaborare.AggiungiNuovo(wDisposizioneDaElaborare)
            Next
            ' Both cash lists are read once, before the loop, and are used again after the form
            ' when the cash flag is set.
            wCassaAttesaNecessaria = GetListaCausaliCBI_NecessariaCassa()
            wCassaAttesaPossibile = GetListaCausaliCBI_PossibileCassa()


            For Each wDisposizioneDaElaborare In wDaElaborare

                If wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Non_Definito Then


                    ' 1) vado a caccia di eventuali replicazioni
                    wQuery = "Select RegistrazioniContabili.id"
                    wQuery &= " From RegistrazioniContabili,"
                    wQuery &= " Registrazionicontabilipagamenti,"
                    wQuery &= " ContiEsercizi,"
                    wQuery &= " ContiCondominio,"
                    wQuery &= " Catalogo as TipoRegistrazione"
                    ' Only MOV registrations count as earlier copies. They must have a payment on
                    ' the same bank account for the same signed amount.
                    wQuery &= " Where (RegistrazioniContabili.Id_Tipo = TipoRegistrazione.id)"
                    wQuery &= " And (TipoRegistrazione.Valore = " & MainDB.SqlString("MOV") & ")"
                    wQuery &= " And (RegistrazioniContabiliPagamenti.id_registrazione_contabile = RegistrazioniContabili.id)"
                    wQuery &= " And (RegistrazioniContabiliPagamenti.id_conto_esercizio = ContiEsercizi.id)"
                    wQuery &= " And (ContiEsercizi.id_conto_condominio = ContiCondominio.id)"
                    wQuery &= " And (ContiCondominio.id_conto = " & wDisposizioneDaElaborare.LinkDisposizione.LinkContoCorrente.Id & ")"
                    wQuery &= " And (RegistrazioniContabiliPagamenti.Importo = " & MainDB.SqlDouble(wDisposizioneDaElaborare.LinkDisposizione.GetImporto) & ")"
                    ' A payment matches when its date or value date equals either the movement's
                    ' operation date or its value date. Example: operation date the 3rd and value
                    ' date the 5th; a payment with value date the 5th matches.
                    wQuery &= " And ("
                    wDataSuDB = MainDB.SqlDate(wDisposizioneDaElaborare.LinkDisposizione.GetDataOperazione)
                    wQuery &= " (RegistrazioniContabiliPagamenti.Data = " & wDataSuDB & " Or RegistrazioniContabiliPagamenti.Data_Valuta = " & wDataSuDB & ")"
                    wDataSuDB = MainDB.SqlDate(wDisposizioneDaElaborare.LinkDisposizione.GetDataValuta)
                    wQuery &= " OR "
                    wQuery &= " (RegistrazioniContabiliPagamenti.Data = " & wDataSuDB & " Or RegistrazioniContabiliPagamenti.Data_Valuta = " & wDataSuDB & ")"
                    wQuery &= " )"
                    ' Group By returns each registration once, even when several of its payments
                    ' match.
                    wQuery &= " Group By RegistrazioniContabili.id"
                    ' The collection is loaded by Id IN, using the subquery. Only its count is
                    ' used below.
                    wMovimenti = New CPerCollection(GetType(CRegistrazioneContabile))
                    wMovimenti.ListaCondizioni.AggiungiFiltro("", "Id", " IN ", "(" & wQuery & ")", "", True, " AND ")
                    wMovimenti.Carica()

                    ' Any earlier registration found marks the movement as similar, and it is not
                    ' recorded.
                    If wMovimenti.Count > 0 Then

                        'registrazione stranamente ripetuta
                        wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Eiste_Registrazione_Simile
                        wNomeCausale = "Presenza di movimenti ""simili"": " & wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.Nome
                        wImageDaElaborare = My.Resources.Lvw_Warning16
                        wMsg = New CMessaggio(wImageDaElaborare, wDisposizioneDaElaborare.Riferimento, wNomeCausale, "", False)
                        LOG.Add(wMsg)
                    Else
                        ' Date.MinValue as the start date includes every year. The check only
                        ' needs at least one to exist.
                        wEserciziAperti = wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.GetEsercizi(True, False, Date.MinValue, wDisposizioneDaElaborare.LinkDisposizione.LinkContoCorrente)
                        If wEserciziAperti.Count = 0 Then
                            wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Esercizio_Non_Trovato
                            wNomeCausale = "Nessun esercizio aperto: " & wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.Nome
                            wImageDaElaborare = My.Resources.Lvw_Warning16
                            wMsg = New CMessaggio(wImageDaElaborare, wDisposizioneDaElaborare.Riferimento, wNomeCausale, "", False)
                            LOG.Add(wMsg)
                        Else


                            ' True by default, so every code not rejected below is treated as
                            ' ready.
                            wEsaminaRegistrazione = True
                            ' Z2 never needs a cash account. Any other code in the necessary-cash
                            ' list is rejected when the condominium has no account of the kind
                            ' returned by Catalogo_GetBancaPostaCassa. The rejection reuses the
                            ' Esercizio_Non_Trovato status.
                            Select Case wDisposizioneDaElaborare.LinkDisposizione.GetCausale
                                Case "Z2"
                                    wEsaminaRegistrazione = True
                                Case Else
                                    If wCassaAttesaNecessaria.TrovaIlPrimoDalValoreDelCampo("Valore", wDisposizioneDaElaborare.LinkDisposizione.GetCausale) IsNot Nothing AndAlso
                                       wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.GetCContiCorrenti(True, Catalogo_GetBancaPostaCassa(False, True)).Count = 0 Then

                                        wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Esercizio_Non_Trovato
                                        wNomeCausale = "Necessaria ""cassa contanti"": " & wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.Nome
                                        wImageDaElaborare = My.Resources.Lvw_Warning16
                                        wMsg = New CMessaggio(wImageDaElaborare, wDisposizioneDaElaborare.Riferimento, wNomeCausale, "", False)
                                        LOG.Add(wMsg)
                                        wEsaminaRegistrazione = False
                                    End If
                            End Select
                            If wEsaminaRegistrazione Then
                                ' Each ready movement gets one log line and adds one to the count.
                                wNomeCausale = "Movimenti pronti da registrare: " & wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.Nome
                                wImageDaElaborare = My.Resources.Lvw_Info16
                                wMsg = New CMessaggio(wImageDaElaborare, wDisposizioneDaElaborare.Riferimento, wNomeCausale, "", False)
                                LOG.Add(wMsg)

                                wIdxDisposizione += 1
                                wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Elaborabile
                            End If

                        End If
                    End If
                End If
            Next

            wMsgRiepilogo.Testo = " - creazione di " & Txt_SingolarePlurale(wIdxDisposizione, "un movimento generico", "movimenti generici", , True) & " su " & pDisposizioni.Count & " selezionati"


            If LOG.Count > 0 Then
                wFormMessaggio = New frmMessaggio

                wFormMessaggio.Carica(eTipoFrmMessaggio.RH_Registrazione,
                                      LOG,
                                      "REGISTRAZIONE MOVIMENTI GENERICI",
                                      "",
                                      "Riepilogo disposizioni selezionate",
                                      "Dettagli")
            End If

            ' LOG is cleared after the check summary is shown, so the save results below start
            ' from an empty log.
            LOG.Clear()
            If wIdxDisposizione = 0 Then
                MSMsgBox("Nessun movimento disponibile per la registrazione...", Nothing, vbCritical, Nothing)
            Else

                ' The plain question is used only when every selected movement is ready.
                If wIdxDisposizione = pDisposizioni.Count Then
                    wDomanda = "Si desidera procedere con la conferma dei movimenti selezionati?"
                Else
                    wDomanda = "Sono presenti errori e/o avvisi, ma è possibile confermare " & Txt_SingolarePlurale(wIdxDisposizione, "incasso", "incassi", , True) & " : si desidera procedere ugualmente?"
                End If
                If MSMsgBox(wDomanda, Nothing, vbQuestion + vbYesNo, Nothing) = vbYes Then

                    ' One CAssociaOggettoAdOggetto is made per ready movement. These objects carry
                    ' the condominium, year, texts and cash flag into the edit form and back to
                    ' the save loop.
                    wRegistrazioniDaCreare = New CPerCollection(GetType(CAssociaOggettoAdOggetto))
                    For Each wDisposizioneDaElaborare In wDaElaborare
                        If wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Elaborabile Then
                            wCreaRegistrazione = CType(wRegistrazioniDaCreare.AggiungiNuovo, CAssociaOggettoAdOggetto)
                            wCreaRegistrazione.LinkCondominio = wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio

                            ' The start date here is the value date, not Date.MinValue as in the
                            ' check. The years found may therefore differ from those counted
                            ' earlier.
                            wEserciziAperti = wCreaRegistrazione.LinkCondominio.GetEsercizi(True, False, wDisposizioneDaElaborare.LinkDisposizione.GetDataValuta, wDisposizioneDaElaborare.LinkDisposizione.LinkContoCorrente)
                            ' The year is filled in only when exactly one open year exists at the
                            ' value date. With none or several, LinkEsercizio is left unset when
                            ' the form opens.
                            If wEserciziAperti.Count = 1 Then
                                wCreaRegistrazione.LinkEsercizio = wEserciziAperti(0)
                            End If
                            ' Descrizione shows the amount and value date, and Descrizione1 the
                            ' code's description. Descrizione2 holds the full description, which
                            ' later becomes the registration's description.
                            wCreaRegistrazione.Descrizione = FormattaValuta(wDisposizioneDaElaborare.LinkDisposizione.GetImporto, , , " ") & " - " & FormattaData(wDisposizioneDaElaborare.LinkDisposizione.GetDataValuta, eTipoFormatoData.eTFD_Italiano)
                            wCreaRegistrazione.Descrizione1 = wDisposizioneDaElaborare.LinkDisposizione.GetDescrizioneCausale
                            wCreaRegistrazione.Descrizione2 = wDisposizioneDaElaborare.LinkDisposizione.GetDescrizioneCompleta
                            ' Links back to the wrapper, so the save loop can reach the bank
                            ' movement and its reference again.
                            wCreaRegistrazione.LinkOggettoCollegato = wDisposizioneDaElaborare

                            Select Case wDisposizioneDaElaborare.LinkDisposizione.GetCausale
                                Case "Z2"
                                    ' non si fa niente
                                Case Else
                                    ' Booleano1 marks movements whose code is in the
                                    ' necessary-cash or the possible-cash list. Those movements
                                    ' get a second payment that moves the amount to the cash
                                    ' account.
                                    wCreaRegistrazione.Booleano1 = (wCassaAttesaNecessaria.TrovaIlPrimoDalValoreDelCampo("Valore", wDisposizioneDaElaborare.LinkDisposizione.GetCausale) IsNot Nothing OrElse
                                                                   wCassaAttesaPossibile.TrovaIlPrimoDalValoreDelCampo("Valore", wDisposizioneDaElaborare.LinkDisposizione.GetCausale) IsNot Nothing)

                                    ' The cash account can only be looked up once the year is
                                    ' known, so a movement without a year reaches saving with no
                                    ' cash account.
                                    If wCreaRegistrazione.Booleano1 AndAlso AssignedAndSet(wCreaRegistrazione.LinkEsercizio) Then
                                        ' Looks in the year for an account of the kind returned by
                                        ' Catalogo_GetBancaPostaCassa. If none is returned,
                                        ' LinkCassaEsercizio stays unset and the save loop logs a
                                        ' warning instead of adding the cash transfer.
                                        wPontiCassaEsercizio = wCreaRegistrazione.LinkEsercizio.GetPonteContoCorrente(True, Catalogo_GetBancaPostaCassa(False, True), True, True, False)
                                        If AssignedAndSet(wPontiCassaEsercizio) Then
                                            wCreaRegistrazione.LinkCassaEsercizio = wPontiCassaEsercizio
                                        End If
                                    End If

                            End Select
                        End If
                    Next

                    ' The registrations are created only when this form closes with OK.
                    MainController.CreaForm(wRegistrazioniDaCreare, Me, Nothing, Nothing, Nothing, Nothing, Me, False, True, False)
                    ' Any other result leaves the result False and saves nothing.
                    If MainController.LastModalResult = DialogResult.OK Then

                        ' The (0) index assumes the catalogues hold a MOV entry and a
                        ' general-operation entry. An empty result raises an error here.
                        wCausaleContanti = CType(MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaDalValoreDelCampo("Valore", "MOV")(0), CCatalogo)
                        ' The general-operation payment type is used on the bank payment and, by
                        ' copy, on the cash transfer.
                        wTipoOperazionePagamento = CType(MainDB.TrovaCollezioneGlobale("TipiOperazioniPagamento").TrovaDalValoreDelCampo("Valore", eOperazioneRegistrazioneContabilePagamento.eORCP_Generale)(0), CCatalogo)
                        ' The result starts True. Any failed save below sets it back to False.
                        rVal = True

                        For Each wCreaRegistrazione In wRegistrazioniDaCreare
                            wDisposizioneDaElaborare = wCreaRegistrazione.LinkOggettoCollegato
                            wRegistrazioneContabile = New CRegistrazioneContabile
                            ' The year is whatever LinkEsercizio holds once the form has closed.
                            wRegistrazioneContabile.LinkEsercizio = wCreaRegistrazione.LinkEsercizio
                            wRegistrazioneContabile.LinkTipo = wCausaleContanti
                            wRegistrazioneContabile.DoSuggerisciNumeroRegistrazione(wRegistrazioneContabile.getCampo("Numero"))
                            ' ScegliDataRegistrazione chooses between the operation date and the
                            ' value date. Every operation in this class uses the same choice for
                            ' its booking date.
                            wRegistrazioneContabile.Data = MainGestoreFlussiTelematici.ScegliDataRegistrazione(wDisposizioneDaElaborare.LinkDisposizione.GetDataOperazione, wDisposizioneDaElaborare.LinkDisposizione.GetDataValuta)
                            wRegistrazioneContabile.Descrizione = wCreaRegistrazione.Descrizione2
                            ' SysUtils keeps the bank movement's tag on the registration.
                            wRegistrazioneContabile.SysUtils = wDisposizioneDaElaborare.LinkDisposizione.GetTAG_OggettoCollegato

                            wPagamento = New CRegistrazioneContabile_Pagamento()
                            ' The payment used is the one that AggiungiNuovo returns, which is
                            ' already in the registration's Pagamenti.
                            wPagamento = wRegistrazioneContabile.Pagamenti.AggiungiNuovo
                            wPagamento.Data = wDisposizioneDaElaborare.LinkDisposizione.GetDataOperazione
                            wPagamento.DataValuta = wDisposizioneDaElaborare.LinkDisposizione.GetDataValuta
                            wPagamento.LinkEsercizio = wRegistrazioneContabile.LinkEsercizio
                            ' The bank payment goes to the year's account linked to the movement's
                            ' bank account.
                            wPagamento.LinkContoEsercizio = wPagamento.LinkEsercizio.GetContoCorrente(wDisposizioneDaElaborare.LinkDisposizione.LinkContoCorrente, False)
                            wPagamento.DoSuggerisciNumeroPagamento(wPagamento.getCampo("Numero_Pagamento"))
                            ' The movement's amount is copied with its sign unchanged.
                            wPagamento.Importo = wDisposizioneDaElaborare.LinkDisposizione.GetImporto
                            wPagamento.LinkTipoOperazione = wTipoOperazionePagamento
                            If wCreaRegistrazione.Booleano1 Then
                                wCassaEsercizio = wCreaRegistrazione.LinkCassaEsercizio
                                If Not AssignedAndSet(wCassaEsercizio) Then
                                    wMessaggio = "Impossibile registrare automaticamente la parte di operazione riguardante il giroconto (cassa non trovata o presenza di più casse)"
                                    wImageDaElaborare = My.Resources.Lvw_Warning16
                                    wMsg = New CMessaggio(wImageDaElaborare, "Condominio " & wRegistrazioneContabile.LinkEsercizio.LinkCondominio.Codice & " - " & wDisposizioneDaElaborare.Riferimento, wMessaggio, "", False)
                                    LOG.Add(wMsg)

                                Else
                                    ' The second payment has the same number and date as the bank
                                    ' payment but the opposite sign. Example: +200 on the bank
                                    ' account and -200 on cash, so the total at 678 is 0. When no
                                    ' cash account is found only the bank payment is saved, and a
                                    ' warning is logged.
                                    wGiroconto = DirectCast(wRegistrazioneContabile.Pagamenti.AggiungiNuovo(), CRegistrazioneContabile_Pagamento)
                                    wGiroconto.Data = wPagamento.Data
                                    wGiroconto.DataValuta = wPagamento.DataValuta
                                    wGiroconto.LinkEsercizio = wPagamento.LinkEsercizio
                                    wGiroconto.LinkContoEsercizio = wCassaEsercizio
                                    wGiroconto.NumeroPagamento = wPagamento.NumeroPagamento
                                    wGiroconto.Importo = -wPagamento.Importo
                                    wGiroconto.LinkTipoOperazione = wPagamento.LinkTipoOperazione

                                End If
                            End If


                            ' The registration amount is always the sum of its payments. So it
                            ' equals the bank amount, or zero when the cash transfer was added.
                            wRegistrazioneContabile.Importo = wRegistrazioneContabile.Pagamenti.SommaDiCampo("Importo", False)

                            ' A failed save only clears rVal. The loop goes on, and registrations
                            ' saved earlier in it stay saved.
                            If Not wRegistrazioneContabile.Persisti = eCGE.OK Then
                                rVal = False

                                wImageDaElaborare = My.Resources.Lvw_Errore16


                                wMsg = New CMessaggio(wImageDaElaborare, "Condominio " & wRegistrazioneContabile.LinkEsercizio.LinkCondominio.Codice & " - " & wDisposizioneDaElaborare.Riferimento, "Errore nella memorizzazione del movimento generico", "", False)
                                LOG.Add(wMsg)

                            Else
                                wMessaggio = "Movimenti creati con successo"
                                wImageDaElaborare = My.Resources.Lvw_Ok16
                                wMsg = New CMessaggio(wImageDaElaborare, "Condominio " & wRegistrazioneContabile.LinkEsercizio.LinkCondominio.Codice & " - " & wDisposizioneDaElaborare.Riferimento, wMessaggio, "", False)
                                LOG.Add(wMsg)
                                wImageDaElaborare = Nothing
                                ' The second success line gives the year's extended name and the
                                ' number given to the registration.
                                wMsg = New CMessaggio(wImageDaElaborare, " - registrato in " & wRegistrazioneContabile.LinkEsercizio.NomeEsteso & " - rif. " & wRegistrazioneContabile.Numero, wMessaggio, "", False)
                                LOG.Add(wMsg)

                            End If
                        Next

                        ' Each registration adds at least one line to the cleared LOG, so the
                        ' result form appears whenever anything was processed.
                        If LOG.Count > 0 Then
                            wFormMessaggio = New frmMessaggio
                            wFormMessaggio.Carica(eTipoFrmMessaggio.RH_Registrazione,
                                                  LOG,
                                                  "REGISTRAZIONE MOVIMENTI GENERICI",
                                                  "",
                                                  "Dettagli del messaggio",
                                                  "Risultato importazione")

                        End If

                    End If

                End If

            End If

        End If

        Return rVal

    End Function

    ''' <summary>
    ''' Confirms payments made through payment orders once the bank reports them. The slip code on
    ''' each movement is split to find the payment flow that created it and that flow's records 10.
    ''' A movement with at least one payment still in the archive is ready. After a yes, its
    ''' payments are confirmed through PAGAMENTI_Conferma.
    ''' </summary>
    Public Function ConfermaOrdiniDiPagamento(ByRef pDisposizioni As CPerCollection) As Boolean
        Dim rVal As Boolean
        Dim wDisposizione As CFlussoTelematico_Disposizione
        Dim wTotaleOperazioni As Integer
        Dim wDaElaborare As CPerCollection
        Dim wMsg As CMessaggio
        Dim wMsgConferma As CMessaggio
        Dim wMessaggioLog As String
        Dim wDisposizioneDaElaborare As CFlussoTelematico_Disposizione_DaElaborare_ConfermaOrdineDiPagamento
        Dim wImageDaElaborare As System.Drawing.Image
        Dim wScomponiCodiceOrdinePagamento As STRUCT_CodiceBollettinoOrdinePagamento
        Dim wFlussoPagamento As CFlussoPagamento
        Dim wDisposizione10 As CDisposizione10
        Dim wPagamenti As CPerCollection
        Dim wPagamento As CRegistrazioneContabile_Pagamento
        Dim wPendenteIncassato As Boolean
        Dim wPendentePerDaIncassare As Boolean
        Dim wMsgConserva As CMessaggio
        Dim wMsgRipristina As CMessaggio, wMsgRimuovibile As CMessaggio
        Dim wFormMessaggio As frmMessaggio
        Dim wDomanda As String
        Dim wCausaliGestite As Boolean
        Dim wDaConfermare As CPerCollection
        Dim wDaConfermareCorrente As CPagamento_Da_Confermare
        Dim wCodiceBollettinoOrdinePagamento As STRUCT_CodiceBollettinoOrdinePagamento

        rVal = False

        ' Blacklist of every list except payment-order confirmation. Codes not in any list also
        ' pass.
        wCausaliGestite = VerificaElaboraFlusso(pDisposizioni, GetListaCausaliEsclusiveCBI(True, True, True, True, False, True), Nothing, True)

        If wCausaliGestite Then
            wDisposizione = Nothing
            wTotaleOperazioni = 0
            LOG.Clear()

            wDaElaborare = New CPerCollection(True, Me, MainDB)
            ' Holds one wrapper per selected movement, in selection order.
            wDaElaborare.CaricaElementi(GetType(CFlussoTelematico_Disposizione))
            wImageDaElaborare = My.Resources.Incasso16
            wMsg = New CMessaggio(wImageDaElaborare, "Conferma ordini di pagamento", "Verifica importazione", "", False)
            LOG.Add(wMsg)

            For Each wDisposizione In pDisposizioni
                wDisposizioneDaElaborare = New CFlussoTelematico_Disposizione_DaElaborare_ConfermaOrdineDiPagamento
                wDisposizioneDaElaborare.LinkDisposizione = wDisposizione
                wDisposizioneDaElaborare.Riferimento = FormattaValuta(wDisposizione.GetImporto, , , " ") & " - " & FormattaData(wDisposizione.GetDataValuta, eTipoFormatoData.eTFD_Italiano) & " - " & wDisposizione.GetDescrizioneCompleta
                wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Non_Definito
                VerificaBaseDisposizioniDaImportare(wDisposizioneDaElaborare)
                wDaElaborare.AggiungiNuovo(wDisposizioneDaElaborare)
            Next


            For Each wDisposizioneDaElaborare In wDaElaborare

                If wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Non_Definito Then


                    ' Without a slip code the movement cannot be traced back to its order and is
                    ' rejected as not matching.
                    If wDisposizioneDaElaborare.LinkDisposizione.CodiceBollettino <> "" Then
                        ' ScorporaCodiceBollettinoOrdinePagamento splits the slip code into a
                        ' structure whose IdFlusso names the payment flow.
                        wScomponiCodiceOrdinePagamento = wDisposizioneDaElaborare.LinkDisposizione.ScorporaCodiceBollettinoOrdinePagamento

                        wFlussoPagamento = Nothing
                        ' An IdFlusso of 0 skips the lookup, so the movement falls into the "flow
                        ' no longer exists" branch below.
                        If wScomponiCodiceOrdinePagamento.IdFlusso <> 0 Then

                            ' Loads the payment flow by its id. AssignedAndSet below tells whether
                            ' it still exists.
                            wFlussoPagamento = MainDB.CaricaOggettoDaCampoNumerico(GetType(CFlussoPagamento), "id", wScomponiCodiceOrdinePagamento.IdFlusso)

                        End If


                        If AssignedAndSet(wFlussoPagamento) Then

                            ' GetDisposizioni10 returns the records 10 matched by the split code.
                            ' Empty entries in that list are skipped.
                            For Each wDisposizione10 In wDisposizioneDaElaborare.GetDisposizioni10(wScomponiCodiceOrdinePagamento)
                                If AssignedAndSet(wDisposizione10) Then
                                    wPendenteIncassato = False
                                    wPendentePerDaIncassare = False
                                    wPagamenti = wDisposizione10.GetPagamenti(True, True)

                                    ' An empty entry in the list stands for a payment that is no
                                    ' longer in the archive. One existing payment is enough to
                                    ' make the movement confirmable. Missing ones only add a
                                    ' warning.
                                    For Each wPagamento In wPagamenti
                                        If AssignedAndSet(wPagamento) Then
                                            wPendenteIncassato = True
                                        Else
                                            wPendentePerDaIncassare = True
                                        End If
                                    Next
                                    If wPendenteIncassato Then
                                        wMessaggioLog = "Ordini di pagamento pronti da confermare"
                                        wImageDaElaborare = My.Resources.Lvw_Info16
                                        wMsgConferma = New CMessaggio(wImageDaElaborare, wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.Nome, wMessaggioLog, "", False)
                                        LOG.Add(wMsgConferma)
                                        wImageDaElaborare = Nothing
                                        ' The second log line carries the text
                                        ' GetDescrizioneDaDisposizioni5060 builds for this record
                                        ' 10.
                                        wMsgConserva = New CMessaggio(wImageDaElaborare, wDisposizione10.GetDescrizioneDaDisposizioni5060(), wMessaggioLog, "", False)
                                        LOG_AggiungiMessaggio(LOG, wMsgConserva, 100, StringSplitOptions.RemoveEmptyEntries, -1)

                                        ' Counts each record 10 that has at least one existing
                                        ' payment, not each selected movement.
                                        wTotaleOperazioni += 1
                                        ' One record 10 with an existing payment is enough to mark
                                        ' the whole movement Elaborabile.
                                        wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Elaborabile
                                    End If
                                    ' Missing payments add three lines to the log but leave the
                                    ' status as it was set above.
                                    If wPendentePerDaIncassare Then
                                        wMessaggioLog = "Uno o più pagamenti associati a questa disposizione non sono più presenti in archivio"
                                        wImageDaElaborare = My.Resources.Lvw_Errore16
                                        wMsgConserva = New CMessaggio(wImageDaElaborare, wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.Nome, wMessaggioLog, "", False)
                                        LOG.Add(wMsgConserva)
                                        wImageDaElaborare = Nothing
                                        wMsgRipristina = New CMessaggio(wImageDaElaborare, " - " & wDisposizioneDaElaborare.Riferimento, wMessaggioLog, "", False)
                                        LOG.Add(wMsgRipristina)
                                        wImageDaElaborare = Nothing
                                        wMsgRimuovibile = New CMessaggio(wImageDaElaborare, " - verranno confermati solo i pagamenti validi contenuti in questa disposizione", wMessaggioLog, "", False)
                                        LOG.Add(wMsgRimuovibile)
                                    End If
                                End If
                            Next
                        Else
                            ' The same Dati_Non_Corrispondenti status is used both when the flow
                            ' is gone and when the slip code is missing.
                            wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Dati_Non_Corrispondenti

                            wMessaggioLog = "Il flusso che ha originato questa disposizione non esiste più"
                            wImageDaElaborare = My.Resources.Lvw_Errore16
                            wMsgConserva = New CMessaggio(wImageDaElaborare, wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.Nome, wMessaggioLog, "", False)
                            LOG.Add(wMsgConserva)
                            wImageDaElaborare = Nothing
                            wMsgRimuovibile = New CMessaggio(wImageDaElaborare, " - codice flusso: " & wScomponiCodiceOrdinePagamento.IdFlusso, wMessaggioLog, "", False)
                            LOG.Add(wMsgRimuovibile)
                        End If
                    Else '>operazione pagamento non riferita ad altro flusso
                        wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Dati_Non_Corrispondenti

                        wMessaggioLog = "L'istituto non ha restituito il codice associato all'ordine di pagamento"
                        wImageDaElaborare = My.Resources.Lvw_Errore16
                        wMsgConserva = New CMessaggio(wImageDaElaborare, wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.Nome, wMessaggioLog, "", False)
                        LOG.Add(wMsgConserva)
                        wImageDaElaborare = Nothing
                        wMsgRimuovibile = New CMessaggio(wImageDaElaborare, " - mancano i riferimenti al campo ""63-Id1"": " & wDisposizioneDaElaborare.Riferimento, wMessaggioLog, "", False)
                        LOG.Add(wMsgRimuovibile)
                    End If
                End If
            Next
            ' Set after the loop because the count is only known now. This is the heading message
            ' added before the loop.
            wMsg.Testo = " - conferma di " & Txt_SingolarePlurale(wTotaleOperazioni, "un ordine di pagamento", "ordini di pagamento", , True) & " su " & pDisposizioni.Count & " selezionati"


            If LOG.Count > 0 Then
                wFormMessaggio = New frmMessaggio

                wFormMessaggio.Carica(eTipoFrmMessaggio.RH_Registrazione,
                                      LOG,
                                      "CONFERMA ORDINI DI PAGAMENTO",
                                      "",
                                      "Riepilogo disposizioni selezionate",
                                      "Dettagli")
            End If

            ' LOG is cleared once the check summary has been shown, so PAGAMENTI_Conferma writes
            ' into an empty log.
            LOG.Clear()
            If wTotaleOperazioni = 0 Then
                MSMsgBox("Nessun movimento disponibile per la registrazione...", Nothing, vbCritical, Nothing)
            Else

                ' The counter counts records 10, not movements. Example: one movement with two
                ' records gives 2 against 1, so the question about errors is asked.
                If wTotaleOperazioni = pDisposizioni.Count Then
                    wDomanda = "Si desidera procedere con la conferma dei pagamenti selezionati?"
                Else
                    wDomanda = "Sono presenti errori e/o avvisi, ma è possibile confermare " & Txt_SingolarePlurale(wTotaleOperazioni, "ordine di pagamento", "ordini di pagamento", , True) & " : si desidera procedere ugualmente?"
                End If
                If MSMsgBox(wDomanda, Nothing, vbQuestion + vbYesNo, Nothing) = vbYes Then
                    ' Collects one CPagamento_Da_Confermare for each payment found for each ready
                    ' movement.
                    wDaConfermare = New CPerCollection(GetType(CPagamento_Da_Confermare))

                    For Each wDisposizioneDaElaborare In wDaElaborare
                        If wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Elaborabile Then
                            With wDisposizioneDaElaborare.LinkDisposizione
                                ' The code is split again at confirmation time, and the payments
                                ' are read from it rather than from the records used during the
                                ' check.
                                wCodiceBollettinoOrdinePagamento = wDisposizioneDaElaborare.LinkDisposizione.ScorporaCodiceBollettinoOrdinePagamento
                                wPagamenti = .GetPagamentiDaCodiceOrdinePagamento(wCodiceBollettinoOrdinePagamento)


                                For Each wPagamento In wPagamenti
                                    wDaConfermareCorrente = New CPagamento_Da_Confermare
                                    ' Inizializza ties the payment to the bank movement that
                                    ' reports it.
                                    wDaConfermareCorrente.Inizializza(wPagamento, wDisposizioneDaElaborare.LinkDisposizione)
                                    ' The movement's tag is stored as the payment slip code.
                                    wDaConfermareCorrente.CodiceDistintaPagamento = wDisposizioneDaElaborare.LinkDisposizione.GetTAG_OggettoCollegato
                                    wDaConfermare.AggiungiNuovo(wDaConfermareCorrente)

                                Next

                            End With
                        End If
                    Next
                    ' The summary log is shown only when the confirmation succeeds.
                    rVal = PAGAMENTI_Conferma(wDaConfermare, LOG, False, Date.MinValue, False)
                    If rVal Then
                        ' The log is shown under the same title used for the check summary.
                        PAGAMENTI_MostraLog(LOG, "CONFERMA ORDINI DI PAGAMENTO", "Riepilogo conferma pagamenti")
                    End If

                End If
            End If
        End If
        Return rVal
    End Function

    ''' <summary>
    ''' Manual path for one payment-order movement. The user picks a year, then a registration with
    ''' a residual amount. A confirmed payment for the movement is added to that registration, which
    ''' is then saved. Returns True only when the save succeeds; every cancel or failed check
    ''' returns False.
    ''' </summary>
    Public Function ConfermaOrdineDePagamentoManuale_Registrazione(ByRef pDisposizione As CFlussoTelematico_Disposizione) As Boolean
        Dim rVal As Boolean
        Dim wDisposizioneDaElaborare As CFlussoTelematico_Disposizione_DaElaborare_ConfermaOrdineDiPagamento
        Dim wEsercizio As CEsercizio
        Dim wRegistrazione As CRegistrazioneContabile
        Dim wTestoPerFormRegistrazioni As String
        Dim wSceltaRendiconto As CSceltaRendiconto
        Dim wContoPagamento As CContoCorrente
        Dim wPonteConto As CPonteEsercizioConto
        Dim wTelestoValore As String
        Dim wSommaImporto As Decimal

        rVal = False
        wDisposizioneDaElaborare = New CFlussoTelematico_Disposizione_DaElaborare_ConfermaOrdineDiPagamento
        wDisposizioneDaElaborare.LinkDisposizione = pDisposizione
        wDisposizioneDaElaborare.Riferimento = FormattaValuta(pDisposizione.GetImporto, , , " ") & " - " & FormattaData(pDisposizione.GetDataValuta, eTipoFormatoData.eTFD_Italiano) & " - " & pDisposizione.GetDescrizioneCompleta
        wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Non_Definito
        VerificaBaseDisposizioniDaImportare(wDisposizioneDaElaborare)
        ' Continues only if the base check left the movement undecided. A movement it has already
        ' classed is skipped without a message.
        If wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Non_Definito Then
            ' The year is chosen among those offered for order-payment competence of the
            ' movement's condominium. Cancelling ends the method with False.
            wEsercizio = SelezionaEsercizio(Nothing, Nothing, pDisposizione.LinkCondominio, False, "", Nothing, eTipoSceltaCollection.RH_EsercizioPerCompetenzaOrdinePagamento)
            If AssignedAndSet(wEsercizio) Then
                wSceltaRendiconto = New CSceltaRendiconto
                wSceltaRendiconto.Condomini.AggiungiNuovo(pDisposizione.LinkCondominio)
                wSceltaRendiconto.Esercizi.AggiungiNuovo(wEsercizio)
                wSceltaRendiconto.Tipo = eTipoSceltaRendiconto.Registrazione
                ' Only registrations with a residual amount are offered for the link.
                wSceltaRendiconto.SoloResidui = True
                ' Both conditions must hold: the modal view must return True and a registration
                ' must be selected.
                If wSceltaRendiconto.RichiamaModificaModale(Nothing, Me) AndAlso Assigned(wSceltaRendiconto.Registrazioni.Selezionato) Then
                    wRegistrazione = wSceltaRendiconto.Registrazioni.Selezionato
                    If AssignedAndSet(wRegistrazione) Then
                        wContoPagamento = pDisposizione.LinkContoCorrente
                        ' The account is matched in the chosen year by ABI, CAB, cleaned account
                        ' number and SIA code, and must be active there. If it is not, the user is
                        ' told and nothing is saved.
                        wPonteConto = wEsercizio.GetContoCorrente(wContoPagamento.LinkFiliale.LinkBanca.ABI, wContoPagamento.LinkFiliale.CAB, wContoPagamento.GetNumeroPulito, wContoPagamento.CodiceSIA, True, Nothing)
                        If AssignedAndSet(wPonteConto) Then
                            ' The new payment is added to the chosen registration's Pagamenti and
                            ' filled in place.
                            With CType(wRegistrazione.Pagamenti.AggiungiNuovo, CRegistrazioneContabile_Pagamento)
                                wSommaImporto = pDisposizione.GetImporto
                                ' LinkTipo.Valore must be numeric text, because CDbl is applied to
                                ' it. When it equals 2 the sign is flipped. Example: a movement of
                                ' -80.00 becomes a payment of 80.00.
                                If CDbl(wRegistrazione.LinkTipo.Valore) = 2 Then
                                    wSommaImporto = -wSommaImporto
                                End If
                                ' The payment date uses the same choice between operation and
                                ' value date as the other operations.
                                .InizializzaDaRegistrazioneContabile(Nothing, pDisposizione.GetCatalogoTipoPagamento, pDisposizione, wPonteConto, MainGestoreFlussiTelematici.ScegliDataRegistrazione(pDisposizione.GetDataOperazione, pDisposizione.GetDataValuta), wSommaImporto)
                                ' TestoValore_SetStringa sets the movement's tag in SysUtils, with
                                ' | as the separator, so other values already held there are kept.
                                .SysUtils = TestoValore_SetStringa(.SysUtils, wDisposizioneDaElaborare.LinkDisposizione.GetTAG_OggettoCollegato, "|")

                                .Confermato = True
                            End With
                            wTelestoValore = wRegistrazione.Descrizione
                            wRegistrazione.Descrizione = "dfsgre4t"
                            wRegistrazione.Descrizione = wTelestoValore
                            ' When the save fails, Carica is called on the registration and the
                            ' result stays False.
                            If wRegistrazione.Persisti = eCGE.OK Then
                                rVal = True
                            Else
                                wRegistrazione.Carica()
                            End If
                        Else
                            ' The message lists the movement's ABI, CAB, cleaned account number
                            ' and SIA code, so the user can see which account is missing from the
                            ' year.
                            wTestoPerFormRegistrazioni = "Il conto corrente ABI: " & wContoPagamento.LinkFiliale.LinkBanca.ABI & " - CAB: " & wContoPagamento.LinkFiliale.CAB
                            wTestoPerFormRegistrazioni &= " - n. " & wContoPagamento.GetNumeroPulito & " - SIA: " & wContoPagamento.CodiceSIA & " non è tra i conti correnti ATTIVI dell'esercizio " & wEsercizio.NomeEsteso
                            MSMsgBox(wTestoPerFormRegistrazioni, Nothing, vbExclamation, Nothing)

                        End If

                    End If

                End If


            End If


        End If

        Return rVal

    End Function
    ''' <summary>
    ''' Manual path that links a payment-order movement to a payment already in the archive. The
    ''' user confirms a date window and picks a payment on the movement's account and condominium.
    ''' That payment takes the bank dates and the movement tag, is marked confirmed, and its
    ''' registration is saved. Returns True only when the save succeeds.
    ''' </summary>
    Public Function ConfermaOrdineDePagamentoManuale_Pagamento(ByRef pDisposizione As CFlussoTelematico_Disposizione) As Boolean
        Dim rVal As Boolean
        Dim wDisposizioneDaElaborare As CFlussoTelematico_Disposizione_DaElaborare_ConfermaOrdineDiPagamento
        Dim wDataInizio As Date, wDataFine As Date
        Dim wTelestoValore As String, wScartaDaGiorni As Integer
        Dim wSceltaPagamento As Object
        Dim wPagamento As CRegistrazioneContabile_Pagamento
        Dim wRegistrazione As CRegistrazioneContabile

        rVal = False
        wDisposizioneDaElaborare = New CFlussoTelematico_Disposizione_DaElaborare_ConfermaOrdineDiPagamento
        wDisposizioneDaElaborare.LinkDisposizione = pDisposizione
        wDisposizioneDaElaborare.Riferimento = FormattaValuta(pDisposizione.GetImporto, , , " ") & " - " & FormattaData(pDisposizione.GetDataValuta, eTipoFormatoData.eTFD_Italiano) & " - " & pDisposizione.GetDescrizioneCompleta
        wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Non_Definito
        VerificaBaseDisposizioniDaImportare(wDisposizioneDaElaborare)
        If wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Non_Definito Then

            ' Search window around the booking date. Example: a tolerance of 5 days on day D gives
            ' D-5 to D+5. With 0 only that day is searched.
            wScartaDaGiorni = CInt(GetParametroProgramma("FlussiTelematici", "RH_GiorniTolleranzaPagamenti", True).ValoreNumerico)
            ' Both ends are built from the same booking date, chosen between operation and value
            ' date.
            wDataInizio = MainGestoreFlussiTelematici.ScegliDataRegistrazione(pDisposizione.GetDataOperazione, pDisposizione.GetDataValuta).AddDays(-wScartaDaGiorni)
            wDataFine = MainGestoreFlussiTelematici.ScegliDataRegistrazione(pDisposizione.GetDataOperazione, pDisposizione.GetDataValuta).AddDays(wScartaDaGiorni)
            Dim wFormDateAssociazione As frmChiediIntervalloDate

            wFormDateAssociazione = New frmChiediIntervalloDate
            ' Mostra returns False when the user cancels, and the method then ends with False.
            If wFormDateAssociazione.Mostra("FLUSSO RH", "Associazione RH a movimento in archivio", "Pagamento di " & FormattaValuta(pDisposizione.GetImporto, , , " ") & " nel periodo:", wDataInizio, wDataFine) Then

                ' The choice is limited to the movement's own bank account.
                Dim wContiCorrenti As New CPerCollection(GetType(CContoCorrente))
                wContiCorrenti.AggiungiNuovo(pDisposizione.LinkContoCorrente)

                ' The movement's amount is passed along with the window, the condominium and the
                ' account.
                wSceltaPagamento = SelezionaPagamento(wContiCorrenti, pDisposizione.LinkCondominio, wDataInizio, wDataFine, True, True, pDisposizione.GetImporto)

                ' wSceltaPagamento is an Object. Assigning it to the typed variable converts it,
                ' so the selection must be a payment or Nothing.
                wPagamento = wSceltaPagamento
                If AssignedAndSet(wPagamento) Then
                    wRegistrazione = wPagamento.LinkRegistrazioneContabile

                    ' The chosen payment is taken again from its registration's own Pagamenti
                    ' collection, so the edits below are made on the instance the registration
                    ' holds.
                    wPagamento = wRegistrazione.Pagamenti.TrovaConId(wPagamento.Id)
                    ' The stored dates are replaced with the bank's operation and value dates.
                    wPagamento.Data = pDisposizione.GetDataOperazione
                    wPagamento.DataValuta = pDisposizione.GetDataValuta
                    ' Other values already in SysUtils are kept, and the tag is set with | as the
                    ' separator.
                    wPagamento.SysUtils = TestoValore_SetStringa(wPagamento.SysUtils, wDisposizioneDaElaborare.LinkDisposizione.GetTAG_OggettoCollegato, "|")

                    wPagamento.Confermato = True
                    wTelestoValore = wRegistrazione.Descrizione
                    wRegistrazione.Descrizione = "dfsgre4t"
                    wRegistrazione.Descrizione = wTelestoValore
                    If wRegistrazione.Persisti = eCGE.OK Then
                        rVal = True
                    Else
                        wRegistrazione.Carica()
                    End If

                End If

            End If

        End If

        Return rVal

    End Function

    ''' <summary>
    ''' Joins the code lists whose flags are True. Argument order: reporting, collections, F24,
    ''' generic movements, payment-order confirmation, Freccia. A code in more than one list, such
    ''' as 48, can appear twice. Lookups take the first match, so membership tests are unaffected.
    ''' </summary>
    Public Function GetListaCausaliEsclusiveCBI(Optional pIncludiRendiconto As Boolean = True,
                                                Optional pIncludiIncassi As Boolean = True,
                                                Optional pIncludiF24 As Boolean = True,
                                                Optional pIncludiMovimentiGenerici As Boolean = True,
                                                Optional pIncludiConfermaOrdinePagamento As Boolean = True,
                                                Optional pIncludiFreccia As Boolean = True) As CPerCollection
        ' Sub-collections are appended in argument order. With every flag False the list is empty.
        Dim rVal As CPerCollection
        rVal = New CPerCollection(GetType(CCatalogo))


        If pIncludiRendiconto Then
            rVal.AggiungiSottoCollezione(GetListaCausaliEsclusiveCBI_DaRendicontare)
        End If
        If pIncludiIncassi Then
            rVal.AggiungiSottoCollezione(GetListaCausaliEsclusiveCBI_Incassi)
        End If
        If pIncludiF24 Then
            rVal.AggiungiSottoCollezione(GetListaCausaliEsclusiveCBI_PagamentoF24)
        End If
        If pIncludiMovimentiGenerici Then
            rVal.AggiungiSottoCollezione(GetListaCausaliEsclusiveCBI_MovimentiGenerici)
        End If
        If pIncludiConfermaOrdinePagamento Then
            rVal.AggiungiSottoCollezione(GetListaCausaliEsclusiveCBI_ConfermaOrdinePagamento)
        End If
        If pIncludiFreccia Then
            rVal.AggiungiSottoCollezione(GetListaCausaliEsclusiveCBI_Freccia)
        End If

        Return rVal
    End Function
    ''' <summary>
    ''' Records collections against the payer's instalments. For each payer and condominium, the
    ''' amount due is checked against the received amount and instalments are chosen by up to three
    ''' strategies. A barcode record then splits the amount over them. After a yes,
    ''' CFlussoTelematico_Rate.IncassaFlusso records the ready items. Movements for a payer already
    ''' handled in the same round are deferred to a recursive call.
    ''' </summary>
    Public Function CreaIncassi(ByRef pDisposizioni As CPerCollection) As Boolean
        Dim rVal As Boolean
        Dim wDisposizione As CFlussoTelematico_Disposizione
        Dim wDaElaborare As CPerCollection
        Dim wMsg As CMessaggio, wMsgANomeDellaQuota As CMessaggio, wTitle As String
        Dim wDisposizioneDaElaborare As CFlussoTelematico_Disposizione_DaElaborare_Incasso
        Dim wImageDaElaborare As System.Drawing.Image
        Dim wNomeCausale As String
        Dim wRataScorriData As CRata
        Dim wIDTrovatiSingole As Integer
        Dim wControllo As Boolean
        Dim wMessaggioLog As String
        Dim wTolleranza As Decimal
        Dim wTotaleDove As Decimal
        Dim wSituazionePersonale As CSituazionePersonale
        Dim wDebito As Decimal
        Dim wEscludiRataCreditoAmmessa As Boolean
        Dim wEscludiRateDCredito As Boolean
        Dim wGestionePerScala As Boolean
        Dim wRataAggiuntiva As CRata
        Dim wQuoteDaIncassare As CPerCollection
        Dim wSituazioneQP As CSituazionePersonale_Dettaglio
        Dim wRatePerScadenza As CPerCollection
        Dim wRatePerGruppoRate As CPerCollection
        Dim wScadenzaControllo As CSituazionePersonale_Dettaglio_RatePerScadenza
        Dim wRataTrovataPerScadenza As Boolean
        Dim wImportoDaRendere As Decimal
        Dim wImportoDaAppoggio As Decimal
        Dim wImportoAppoggio As Decimal
        Dim wFormMessaggio As frmMessaggio
        Dim wBarcodeRata As CBarCodeRata
        Dim wIdxRataEccedente As Integer
        Dim wIdxDisposizione As Integer
        Dim wIdxTest As Integer
        Dim wSituazionePersonale_Dettaglio_RatePerGruppoRate As CSituazionePersonale_Dettaglio_RatePerGruppoRate
        Dim wElencoID_anagrafiche_condomini As List(Of String)
        Dim wElencoID_anagrafiche_condomini_corrente As String
        Dim wDisposizioniRigetate As CPerCollection
        Dim wDisposizioniDaIncassare As CPerCollection
        Dim wFlussoRate_ConfermaIncasso As CFlussoTelematico_Rate



        rVal = False
        ' Whitelist: only the collection codes 48 and ZI are accepted.
        If VerificaElaboraFlusso(pDisposizioni, Nothing, GetListaCausaliEsclusiveCBI(False, True, False, False, False, False), True) Then
            wIDTrovatiSingole = 0
            ' Both parameters are read on every call, so a deferred round reads them again.
            wEscludiRataCreditoAmmessa = GetParametroProgramma("FlussiTelematici", "RH_EscludiRataCredito", True).ValoreBooleano
            wGestionePerScala = GetParametroProgramma("FlussiTelematici", "RH_Versamenti_Scala", True).ValoreBooleano
            LOG.Clear()

            wDaElaborare = New CPerCollection(True, Me, MainDB)
            wDaElaborare.CaricaElementi(GetType(CFlussoTelematico_Disposizione_DaElaborare_Incasso))
            wImageDaElaborare = My.Resources.Incasso16
            wMsg = New CMessaggio(wImageDaElaborare, "Importazione incassi", "Verifica importazione", "", False)
            LOG.Add(wMsg)

            For Each wDisposizione In pDisposizioni
                wDisposizioneDaElaborare = New CFlussoTelematico_Disposizione_DaElaborare_Incasso
                wDisposizioneDaElaborare.LinkDisposizione = wDisposizione
                wDisposizioneDaElaborare.Riferimento = FormattaValuta(wDisposizione.GetImporto, , , " ") & " - " & FormattaData(wDisposizione.GetDataValuta, eTipoFormatoData.eTFD_Italiano) & " - " & wDisposizione.GetDescrizioneCompleta
                wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Non_Definito
                VerificaBaseDisposizioniDaImportare(wDisposizioneDaElaborare)
                wDaElaborare.AggiungiNuovo(wDisposizioneDaElaborare)
            Next

            ' The tolerance is an amount in currency. It allows a gap between the received amount
            ' and either the amount due or an instalment's balance.
            wTolleranza = CDec(GetParametroProgramma("FlussiTelematici", "RH_TolleranzaIncasso", True).ValoreNumerico)
            ' Holds the payer-and-condominium keys already handled in this round. It is rebuilt
            ' empty in each recursive call.
            wElencoID_anagrafiche_condomini = New List(Of String)
            wDisposizioniRigetate = New CPerCollection(GetType(CFlussoTelematico_Disposizione))

            For Each wDisposizioneDaElaborare In wDaElaborare
                If wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Non_Definito Then
                    ' The status is set before any check, so every path that does not reach
                    ' Elaborabile leaves the movement marked as not linked.
                    wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Oggetto_DB_Non_Associato
                    If AssignedAndSet(wDisposizioneDaElaborare.LinkDisposizione.LinkAnagrafica) Then

                        ' The key is anagrafica id and condominium id joined by an underscore.
                        ' Only the first movement for each key is checked in this pass. Later
                        ' movements for the same key go to wDisposizioniRigetate and are processed
                        ' in a later round, after this one has been collected.
                        wElencoID_anagrafiche_condomini_corrente = wDisposizioneDaElaborare.LinkDisposizione.LinkAnagrafica.Id & "_" & wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.Id

                        If Not wElencoID_anagrafiche_condomini.Contains(wElencoID_anagrafiche_condomini_corrente) Then
                            wElencoID_anagrafiche_condomini.Add(wElencoID_anagrafiche_condomini_corrente)
                            ' The signed amount received, used by every check below.
                            wTotaleDove = wDisposizioneDaElaborare.LinkDisposizione.GetImporto
                            wSituazionePersonale = New CSituazionePersonale
                            InizializzaSituazionePersonale(wSituazionePersonale, wDisposizioneDaElaborare.LinkDisposizione, False)
                            wDebito = wSituazionePersonale.TotaleDaVersare(False)
                            wEscludiRateDCredito = False
                            ' The payment is accepted only if the amount due plus the tolerance
                            ' covers it. Example: amount due 200, tolerance 1. A payment of 201
                            ' passes; a payment of 202 goes on to the second check below.
                            wControllo = (wDebito + wTolleranza >= wTotaleDove)
                            If Not wControllo Then
                                ' Second chance, only when the parameter allows it. The amount due
                                ' is worked out again without credit instalments, and the same
                                ' rule is applied to that total.
                                If wEscludiRataCreditoAmmessa Then
                                    wEscludiRateDCredito = True
                                    wControllo = (wSituazionePersonale.TotaleDaVersare(wEscludiRataCreditoAmmessa) + wTolleranza >= wTotaleDove)
                                End If
                            End If

                            ' Reset before each check, so no running total carries over from the
                            ' movement before.
                            wImportoDaRendere = 0
                            If wControllo Then
                                ' The flag that allowed the second check also decides whether
                                ' credit instalments are left out of the schedules searched.
                                wRatePerScadenza = wSituazionePersonale.GetRatePerScadenza(wEscludiRateDCredito)
                                ' First strategy: take a single instalment whose balance is within
                                ' the tolerance of the received amount. Schedules are scanned in
                                ' order and the first match stops both loops. Instalments with a
                                ' zero balance are never matched.
                                For Each wScadenzaControllo In wRatePerScadenza
                                    wRataTrovataPerScadenza = False
                                    For Each wRataAggiuntiva In wScadenzaControllo.Rate
                                        ' The instalment balance is converted to Decimal for the
                                        ' comparison.
                                        wImportoAppoggio = CDec(wRataAggiuntiva.SaldoRata)
                                        ' Example: received 120.00 with a tolerance of 0.50. An
                                        ' instalment with a balance of 119.80 differs by 0.20 and
                                        ' matches.
                                        If wImportoAppoggio <> 0 AndAlso Math.Abs(wTotaleDove - wImportoAppoggio) <= wTolleranza Then
                                            wDisposizioneDaElaborare.RateDaIncassare.AggiungiNuovo(wRataAggiuntiva)

                                            wRataTrovataPerScadenza = True
                                            Exit For
                                        End If
                                    Next
                                    If wRataTrovataPerScadenza Then
                                        Exit For
                                    End If

                                Next

                                ' Second strategy, used only when no single instalment matched:
                                ' ask each instalment group for a set of instalments that adds up
                                ' to the amount. The first group that returns a non-empty set
                                ' wins.
                                If wDisposizioneDaElaborare.RateDaIncassare.Count = 0 Then


                                    ' Groups are built from the same schedules, so credit
                                    ' instalments left out above stay out.
                                    wRatePerGruppoRate = wSituazionePersonale.GetRatePerGruppoRate(wRatePerScadenza)
                                    For Each wSituazionePersonale_Dettaglio_RatePerGruppoRate In wRatePerGruppoRate

                                        wQuoteDaIncassare = wSituazionePersonale_Dettaglio_RatePerGruppoRate.GetRatePerIncassareQuestoImporto(wTotaleDove, wTolleranza)
                                        If COLL_IsNotEmpty(wQuoteDaIncassare) Then
                                            wDisposizioneDaElaborare.RateDaIncassare.AggiungiSottoCollezione(wQuoteDaIncassare)
                                            Exit For
                                        End If
                                    Next
                                End If
                                ' Third strategy, only with the per-stairwell parameter on: take
                                ' every instalment with a non-zero balance. The spreading loop
                                ' below then cuts the list down to the received amount.
                                If wGestionePerScala AndAlso wDisposizioneDaElaborare.RateDaIncassare.Count = 0 Then
                                    For Each wScadenzaControllo In wRatePerScadenza
                                        For Each wRataAggiuntiva In wScadenzaControllo.Rate
                                            If wRataAggiuntiva.SaldoRata <> 0 Then
                                                wDisposizioneDaElaborare.RateDaIncassare.AggiungiNuovo(wRataAggiuntiva)
                                            End If
                                        Next
                                    Next
                                End If
                                If wDisposizioneDaElaborare.RateDaIncassare.Count > 0 Then
                                    ' Counted as soon as instalments are found. The duplicate
                                    ' check below may take the count back.
                                    wIDTrovatiSingole += 1
                                    wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Elaborabile
                                    wBarcodeRata = New CBarCodeRata
                                    With wDisposizioneDaElaborare.LinkDisposizione
                                        ' The barcode record carries the full received amount. The
                                        ' detail lines below split that same amount across the
                                        ' instalments, and they always add up to it.
                                        wBarcodeRata.Inizializza(.LinkAnagrafica, .LinkCondominio, wTotaleDove, Today, Now, LinkOrigine, .LinkContoCorrente, .GetCodiceBollettinoPerIncasso, .GetDataValuta, "")
                                    End With
                                    wImportoDaRendere = 0
                                    wIdxRataEccedente = -1
                                    ' Spreads the received amount over the selected instalments in
                                    ' order. Each detail takes the instalment's balance. The first
                                    ' instalment that would overshoot is cut to what is left and
                                    ' ends the loop. If the last instalment leaves money over, it
                                    ' takes the remainder. Example: 150 received against balances
                                    ' 100 and 80 gives details of 100 and 50. 150 against 100 and
                                    ' 30 gives 100 and 50.
                                    For wIdxDisposizione = 0 To wDisposizioneDaElaborare.RateDaIncassare.Count - 1
                                        wRataScorriData = wDisposizioneDaElaborare.RateDaIncassare.Item(wIdxDisposizione)
                                        With CType(wBarcodeRata.Dettagli.AggiungiNuovo, CBarCodeRata_Dettaglio)
                                            wImportoAppoggio = CDec(wRataScorriData.SaldoRata)
                                            ' Remainder still to assign after this instalment. It
                                            ' goes negative when the instalment's balance is more
                                            ' than what is left of the received amount.
                                            wImportoDaAppoggio = wTotaleDove - wImportoDaRendere - wImportoAppoggio
                                            If wImportoDaAppoggio < 0 Then
                                                wImportoAppoggio += wImportoDaAppoggio
                                                ' Holds the index just after the instalment that was
                                                ' cut. The cut instalment stays in RateDaIncassare
                                                ' and only the ones after it are dropped below.
                                                wIdxRataEccedente = wIdxDisposizione + 1
                                            End If
                                            ' Only the last instalment takes the surplus. Earlier
                                            ' instalments are never raised above their own
                                            ' balance.
                                            If wImportoDaAppoggio > 0 AndAlso wIdxDisposizione = wDisposizioneDaElaborare.RateDaIncassare.Count - 1 Then
                                                If wIdxRataEccedente <> -1 AndAlso MainController.IsDebugging Then Stop
                                                wImportoAppoggio += wImportoDaAppoggio
                                            End If

                                            wImportoDaRendere += wImportoAppoggio
                                            ' Each detail is tied to the instalment's group and
                                            ' owner quota, and carries the amount worked out
                                            ' above.
                                            .Inizializza(wRataScorriData.LinkGruppoRate_Scadenza.LinkGruppoRate, wRataScorriData.LinkGruppoRate_QuotaPersona.LinkQuotaPersona, wImportoAppoggio, wRataScorriData.Codice, wRataScorriData.Data, "", Nothing)
                                            ' The detail keeps the instalment object it was built
                                            ' from.
                                            .IsRichiedente = wRataScorriData
                                            If wIdxRataEccedente <> -1 Then
                                                Exit For
                                            End If
                                        End With
                                    Next
                                    ' Removes from the end down to the stored index so that
                                    ' removing items does not shift the positions still to be
                                    ' visited. With two instalments and the cut on the second one,
                                    ' the index is 2 and nothing is removed.
                                    If wIdxRataEccedente <> -1 Then
                                        For wIdxTest = wDisposizioneDaElaborare.RateDaIncassare.Count - 1 To wIdxRataEccedente Step -1
                                            wDisposizioneDaElaborare.RateDaIncassare.RemoveAt(wIdxTest)
                                        Next
                                    End If
                                    ' The barcode record and its details travel with the wrapper
                                    ' to the recording step.
                                    wDisposizioneDaElaborare.LinkBarcodeRata = wBarcodeRata
                                    If wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Elaborabile Then

                                        For Each wSituazioneQP In wSituazionePersonale.Versamenti
                                            ' A movement is treated as already recorded when an
                                            ' existing payment has the same amount and is dated on
                                            ' its operation date or its value date.
                                            If wSituazioneQP.Importo = wTotaleDove AndAlso (wSituazioneQP.Data = wDisposizioneDaElaborare.LinkDisposizione.GetDataOperazione Or wSituazioneQP.Data = wDisposizioneDaElaborare.LinkDisposizione.GetDataValuta) Then
                                                wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Eiste_Registrazione_Simile
                                                Exit For
                                            End If
                                        Next

                                        If wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Elaborabile Then
                                            wNomeCausale = "Incassi pronti da registrare: " & wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.Nome
                                            wMessaggioLog = "Verrà creato un versamento collegato a: " & vbNewLine
                                            wMessaggioLog &= " " & wDisposizioneDaElaborare.Riferimento
                                            wImageDaElaborare = My.Resources.Lvw_Info16
                                            wMsgANomeDellaQuota = New CMessaggio(wImageDaElaborare, wMessaggioLog, wNomeCausale, "", False)
                                            LOG_AggiungiMessaggio(LOG, wMsgANomeDellaQuota, 999, StringSplitOptions.RemoveEmptyEntries, -1)
                                            wMessaggioLog = ""
                                            ' With more than one instalment, the group references
                                            ' start on a new line.
                                            If wDisposizioneDaElaborare.RateDaIncassare.Count > 1 Then
                                                wMessaggioLog &= vbNewLine & wDisposizioneDaElaborare.GetRiferimentoGruppiRate(True)
                                            Else
                                                wMessaggioLog &= " " & wDisposizioneDaElaborare.GetRiferimentoGruppiRate(True)
                                            End If
                                            wImageDaElaborare = Nothing
                                            wMsgANomeDellaQuota = New CMessaggio(wImageDaElaborare, wMessaggioLog, wNomeCausale, "", False)
                                            LOG_AggiungiMessaggio(LOG, wMsgANomeDellaQuota, 999, StringSplitOptions.RemoveEmptyEntries, -1)

                                        Else
                                            wNomeCausale = "Presenza di incassi ""simili"": " & wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.Nome
                                            wImageDaElaborare = My.Resources.Lvw_Warning16
                                            wMsgANomeDellaQuota = New CMessaggio(wImageDaElaborare, wDisposizioneDaElaborare.Riferimento, wNomeCausale, "", False)
                                            LOG.Add(wMsgANomeDellaQuota)
                                            ' Cancels the count added when the movement was marked
                                            ' collectable, because it has just been reclassed as
                                            ' similar to an existing record.
                                            wIDTrovatiSingole -= 1
                                        End If


                                    End If
                                Else
                                    wNomeCausale = "Impossibile selezionare la rata da collegare all'incasso"
                                    wImageDaElaborare = My.Resources.Lvw_Warning16
                                    wMsgANomeDellaQuota = New CMessaggio(wImageDaElaborare, wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.Nome, wNomeCausale, "", False)
                                    LOG.Add(wMsgANomeDellaQuota)
                                    wImageDaElaborare = Nothing
                                    wMsgANomeDellaQuota = New CMessaggio(wImageDaElaborare, "  " & wDisposizioneDaElaborare.Riferimento, wNomeCausale, "", False)
                                    LOG.Add(wMsgANomeDellaQuota)

                                End If
                            Else
                                wNomeCausale = "Debito personale non sufficiente per accettare l'incasso"
                                ' The amount shown is always the one computed with credit
                                ' instalments, even when the second check left them out.
                                wMessaggioLog = wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.Nome & " - debito attuale " & FormattaValuta(wSituazionePersonale.TotaleDaVersare(False), , , " ")
                                wImageDaElaborare = My.Resources.Movimento16
                                wMsgANomeDellaQuota = New CMessaggio(wImageDaElaborare, wMessaggioLog, wNomeCausale, "", False)
                                LOG.Add(wMsgANomeDellaQuota)
                                wImageDaElaborare = Nothing
                                wMsgANomeDellaQuota = New CMessaggio(wImageDaElaborare, "  " & wDisposizioneDaElaborare.Riferimento, wNomeCausale, "", False)
                                LOG.Add(wMsgANomeDellaQuota)

                            End If


                        Else
                            ' The movement is deferred, not its wrapper, so the recursive call
                            ' builds a fresh wrapper and runs the base check again.
                            wDisposizioniRigetate.AggiungiNuovo(wDisposizioneDaElaborare.LinkDisposizione)
                            wNomeCausale = "Presenza di più incassi per il solito nominativo / condominio (vanno incassati uno alla volta)"
                            wMessaggioLog = wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.Nome & " - " & wDisposizioneDaElaborare.LinkDisposizione.LinkAnagrafica.RagioneSociale
                            wImageDaElaborare = My.Resources.Lvw_Warning16
                            wMsgANomeDellaQuota = New CMessaggio(wImageDaElaborare, wMessaggioLog, wNomeCausale, "", False)
                            LOG.Add(wMsgANomeDellaQuota)
                            wImageDaElaborare = Nothing
                            wMsgANomeDellaQuota = New CMessaggio(wImageDaElaborare, "  " & wDisposizioneDaElaborare.Riferimento, wNomeCausale, "", False)
                            LOG.Add(wMsgANomeDellaQuota)

                        End If

                    Else
                        wNomeCausale = "Impossibile selezionare il nominativo da collegare all'incasso"
                        wImageDaElaborare = My.Resources.Lvw_Warning16
                        wMsgANomeDellaQuota = New CMessaggio(wImageDaElaborare, wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.Nome, wNomeCausale, "", False)
                        LOG.Add(wMsgANomeDellaQuota)
                        wImageDaElaborare = Nothing
                        wMsgANomeDellaQuota = New CMessaggio(wImageDaElaborare, "  " & wDisposizioneDaElaborare.Riferimento, wNomeCausale, "", False)
                        LOG.Add(wMsgANomeDellaQuota)

                    End If

                End If

            Next

            ' The summary text of the heading message can only be written once every movement has
            ' been checked.
            wMsg.Testo = " - creazione di " & Txt_SingolarePlurale(wIDTrovatiSingole, "un incasso", "incassi", , True) & " su " & pDisposizioni.Count & " selezionati"
            ' The notice is added only when some movement was deferred.
            If wDisposizioniRigetate.Count > 0 Then
                ' The deferred notice is filed under the heading's group so it appears with the
                ' summary.
                wTitle = wMsg.Gruppo
                wMessaggioLog = " - " & Txt_SingolarePlurale(wDisposizioniRigetate.Count, "incasso sarà registrato", "incassi saranno registrati", , True) & " successivamente" & vbNewLine
                wMessaggioLog &= "  (gli incassi dello stesso nominativo per lo stesso condominio verranno registrati in sequenza)"
                wImageDaElaborare = My.Resources.Lvw_Warning16
                wMsgANomeDellaQuota = New CMessaggio(wImageDaElaborare, wMessaggioLog, wTitle, "", False)

                LOG_AggiungiMessaggio(LOG, wMsgANomeDellaQuota, 999, StringSplitOptions.RemoveEmptyEntries, 1)

            End If

            If LOG.Count > 0 Then
                wFormMessaggio = New frmMessaggio

                wFormMessaggio.Carica(eTipoFrmMessaggio.RH_Registrazione,
                                      LOG,
                                      "CREAZIONE INCASSI",
                                      "",
                                      "Riepilogo disposizioni selezionate",
                                      "Dettagli")

            End If

            If wIDTrovatiSingole = 0 Then
                MSMsgBox("Nessun incasso disponibile per la registrazione...", Nothing, vbCritical, Nothing)
            Else

                ' Deferred movements are taken out of the total so that they do not count as
                ' errors. Example: 5 selected, 2 deferred, 3 found gives the plain confirmation
                ' question.
                If wIDTrovatiSingole = pDisposizioni.Count - wDisposizioniRigetate.Count Then
                    wMessaggioLog = "Si desidera procedere con la conferma degli incassi selezionati?"
                Else
                    wMessaggioLog = "Sono presenti errori e/o avvisi, ma è possibile confermare " & Txt_SingolarePlurale(wIDTrovatiSingole, "incasso", "incassi", , True) & " : si desidera procedere ugualmente?"
                End If
                ' Adds a note with the number of deferred movements to whichever question was
                ' chosen.
                If wDisposizioniRigetate.Count > 0 Then
                    wMessaggioLog &= vbNewLine & vbNewLine
                    wMessaggioLog &= "N.B. Alcuni incassi (" & wDisposizioniRigetate.Count & ") sono stati momentaneamente ignorati e verranno riproposti dopo la fine di questa operazione"

                End If

                If MSMsgBox(wMessaggioLog, Nothing, vbQuestion + vbYesNo, Nothing) = vbYes Then

                    wDisposizioniDaIncassare = New CPerCollection(True, Me, MainDB)
                    wDisposizioniDaIncassare.CaricaElementi(GetType(CFlussoTelematico_Disposizione_DaElaborare_Incasso))


                    ' A rate flow with the same origin and type as this flow does the recording.
                    wFlussoRate_ConfermaIncasso = New CFlussoTelematico_Rate
                    wFlussoRate_ConfermaIncasso.LinkOrigine = Me.LinkOrigine
                    wFlussoRate_ConfermaIncasso.LinkTipo = Me.LinkTipo

                    For Each wDisposizioneDaElaborare In wDaElaborare
                        If wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Elaborabile Then
                            wDisposizioniDaIncassare.AggiungiNuovo(wDisposizioneDaElaborare)
                        End If
                    Next
                    ' Only wrappers still Elaborabile are passed. Those reclassed as similar are
                    ' left out.
                    rVal = wFlussoRate_ConfermaIncasso.IncassaFlusso(wDisposizioniDaIncassare, True)
                    If wDisposizioniRigetate.Count > 0 Then
                        ' Runs the whole procedure again on the deferred movements. Each round
                        ' takes at least the first movement of every key out of the list, so the
                        ' list shrinks every time. rVal is then True only if both rounds
                        ' succeed. The round does not run if the user answers No, or if no
                        ' movement was collectable.
                        rVal = CreaIncassi(wDisposizioniRigetate) AndAlso rVal
                    End If
                End If



            End If
        End If ' verifica causali ammissibili

        Return rVal


    End Function

    ''' <summary>
    ''' A single code, ZT, taken from the global CausaliCBI catalogue. It is used as the whitelist
    ''' of IncassaFreccia.
    ''' </summary>
    Public Function GetListaCausaliEsclusiveCBI_Freccia() As CPerCollection
        Dim rVal As CPerCollection
        rVal = New CPerCollection(GetType(CCatalogo))

        rVal.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", "ZT"))

        Return rVal

    End Function
    ''' <summary>
    ''' A single code, 48, used as the whitelist of IncassaBollettiniPagoPA. Code 48 is also in the
    ''' collections list, so the same movements can also be accepted by CreaIncassi.
    ''' </summary>
    Public Function GetListaCausaliEsclusiveCBI_PagoPA() As CPerCollection
        Dim rVal As CPerCollection
        rVal = New CPerCollection(GetType(CCatalogo))

        rVal.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", "48"))

        Return rVal

    End Function

    ''' <summary>
    ''' Collects PagoPA transfers. PagoPA slip statuses are refreshed for the condominiums involved.
    ''' Each transfer is then checked against the total of the slips issued for its code. Each slip
    ''' of a consistent transfer becomes an item for IncassaBollettini, which asks the user and
    ''' records. Inconsistent transfers are only logged.
    ''' </summary>
    Public Function IncassaBollettiniPagoPA(ByRef pDisposizioni As CPerCollection) As Boolean
        Dim rVal As Boolean
        Dim wDaElaborare As CPerCollection
        Dim wMsg As CMessaggio
        Dim wDisposizioneDaElaborare As CFlussoTelematico_Disposizione_DaElaborare_Incasso
        Dim wImageDaElaborare As System.Drawing.Image
        Dim wMessaggioLog As String
        Dim wSottoflussoPagoPA_ConfermaIncasso As CFlussoTelematico
        Dim wDettaglioFlussi As CFlussiTelematici_Dettaglio
        Dim wDisposizioneCorrentePagoPA As CFlussoTelematicoPagoPA_Disposizione
        Dim wImportoNelBancoABRuota As Decimal
        Dim wFlussoTelematicoCorrente As CFlussiTelematici
        Dim wCausaliGestite As Boolean
        Dim wDisposizioneRiferimentoCorrente As CFlussoTelematicoRendicontazioneRH_Disposizione
        Dim wCodiceBollettinoCorrente As String
        Dim wImportoCorrente As Decimal
        Dim wCondominioCorrente As CCondominio
        Dim wMessaggiFlussoPagoPA As CPerCollection
        Dim wFlussoPagoPA_Disposizione As String
        Dim wFlussoPagoPA_Messaggio As String
        Dim wMotivoIncoerenza As String
        Dim wMsgRiepilogo As CMessaggio

        rVal = False
        wCausaliGestite = VerificaElaboraFlusso(pDisposizioni, Nothing, GetListaCausaliEsclusiveCBI_PagoPA, True)
        ' The same text is used as the title of the heading message and, upper-cased by
        ' IncassaBollettini, as the title of the form.
        wMessaggioLog = "Incasso bollettini PagoPA"
        If wCausaliGestite Then

            LOG.Clear()
            wDaElaborare = New CPerCollection(GetType(CFlussoTelematico_Disposizione_DaElaborare_Incasso))
            wImageDaElaborare = My.Resources.Incasso16
            wMsg = New CMessaggio(wImageDaElaborare, wMessaggioLog, "Verifica operazione", "", False)
            LOG.Add(wMsg)
            wMsgRiepilogo = wMsg

            ' With an empty selection nothing is checked and rVal stays False.
            If pDisposizioni.Count > 0 Then
                'verifico importi e confermo pendenze


                MainGestoreFlussiTelematici.GetCatalogoOrigine(eOrigineBollettinoTelematico.PagoPA)
                ' A query object limited to the PagoPA origin and, through the loop below, to
                ' every condominium in the selection.
                wFlussoTelematicoCorrente = New CFlussiTelematici()
                wFlussoTelematicoCorrente.Origini.AggiungiNuovo(MainGestoreFlussiTelematici.GetCatalogoOrigine(eOrigineBollettinoTelematico.PagoPA))
                ' The loop variable has the RH movement type, so each selected item is cast to it.
                For Each wDisposizioneRiferimentoCorrente In pDisposizioni
                    wCondominioCorrente = wDisposizioneRiferimentoCorrente.LinkCondominio

                    ' Each condominium is added once, however many transfers it has.
                    If Not wFlussoTelematicoCorrente.Condomini.Contains(wCondominioCorrente) Then
                        wFlussoTelematicoCorrente.Condomini.AggiungiNuovo(wCondominioCorrente)

                    End If

                Next

                Dim wDisposizioniPagoPA As CPerCollection
                wDisposizioniPagoPA = New CPerCollection(GetType(CFlussoTelematico_Disposizione))

                For Each wDettaglioFlussi In wFlussoTelematicoCorrente.Dettagli
                    wSottoflussoPagoPA_ConfermaIncasso = wDettaglioFlussi.LinkFlusso
                    ' Only sub-flows that have a SubmissionId are read, and only movements allowed
                    ' to change status are collected.
                    If wSottoflussoPagoPA_ConfermaIncasso.SubmissionId <> "" Then
                        For Each wDisposizioneCorrentePagoPA In wSottoflussoPagoPA_ConfermaIncasso.GetDisposizioniDaDB
                            If wDisposizioneCorrentePagoPA.PuòCambiareStato Then
                                wDisposizioniPagoPA.AggiungiNuovo(wDisposizioneCorrentePagoPA)
                            End If
                        Next
                    End If
                Next
                ' The PagoPA statuses are refreshed before the amounts are compared below.
                PagoPA_AggiornaStatoDisposizioni(MainGestoreServizi.GetParametroPagoPA_UltimaVerificaStato.ValoreData, True)

                For Each wDisposizioneRiferimentoCorrente In pDisposizioni
                    wCodiceBollettinoCorrente = wDisposizioneRiferimentoCorrente.CodiceBollettino
                    wImportoCorrente = wDisposizioneRiferimentoCorrente.GetImporto
                    ' Returns the issued slips tied to this transfer. Their total is compared with
                    ' the credited amount.
                    wMessaggiFlussoPagoPA = wDisposizioneRiferimentoCorrente.GetBollettiniPagoPA
                    wImportoNelBancoABRuota = wDisposizioneRiferimentoCorrente.GetImportoBollettiniEmessiPagoPA(wMessaggiFlussoPagoPA)
                    wMotivoIncoerenza = ""
                    ' When the issued slips do not add up to the credited amount, the movement is
                    ' only logged and nothing is added for collection.
                    If Not wDisposizioneRiferimentoCorrente.IsImportoCoerente(wImportoNelBancoABRuota, wMotivoIncoerenza) Then
                        wFlussoPagoPA_Disposizione = "Importo non corrispondente"
                        wFlussoPagoPA_Messaggio = "PagoPA " & wCodiceBollettinoCorrente & ": l'importo collegato ai bollettini emessi (" & FormattaValuta(wImportoNelBancoABRuota, , , " ") & ") è diverso dall'importo accreditato sul C/C (" & FormattaValuta(wImportoCorrente, , , " ") & ")"
                        wImageDaElaborare = My.Resources.Lvw_WarningRed16
                        wMsg = New CMessaggio(wImageDaElaborare, wFlussoPagoPA_Messaggio, wFlussoPagoPA_Disposizione, "", False)
                        LOG.Add(wMsg)
                        ' With no slip linked, one line says so. Otherwise each slip is listed
                        ' with its reference.
                        If wMessaggiFlussoPagoPA.Count = 0 Then
                            wFlussoPagoPA_Messaggio = "  - nessun bollettino emesso risulta collegato a questo ""codice di riversamento"" (" & wCodiceBollettinoCorrente & ")"
                            wImageDaElaborare = Nothing
                            wMsg = New CMessaggio(wImageDaElaborare, wFlussoPagoPA_Messaggio, wFlussoPagoPA_Disposizione, "", False)
                            LOG.Add(wMsg)
                        Else
                            For Each wDisposizioneCorrentePagoPA In wMessaggiFlussoPagoPA
                                wFlussoPagoPA_Messaggio = "  - " & CreaDescrizioneRiferimentoPagoPA(wDisposizioneRiferimentoCorrente, wDisposizioneCorrentePagoPA)

                                wImageDaElaborare = Nothing
                                wMsg = New CMessaggio(wImageDaElaborare, wFlussoPagoPA_Messaggio, wFlussoPagoPA_Disposizione, "", False)
                                LOG.Add(wMsg)

                            Next

                        End If


                    Else
                        ' One collection item is made per issued slip. Each item points to the
                        ' same bank movement and carries that slip's barcode.
                        For Each wDisposizioneCorrentePagoPA In wMessaggiFlussoPagoPA

                            ' The PagoPA subtype is stored in a variable of the base
                            ' collection-wrapper type.
                            wDisposizioneDaElaborare = New CFlussoTelematico_Disposizione_DaElaborare_Incasso_PagoPA
                            wDisposizioneDaElaborare.LinkDisposizione = wDisposizioneRiferimentoCorrente
                            wDisposizioneDaElaborare.Riferimento = CreaDescrizioneRiferimentoPagoPA(wDisposizioneRiferimentoCorrente, wDisposizioneCorrentePagoPA)
                            ' The slip's barcode is attached here, so IncassaBollettini does not
                            ' look it up by slip code.
                            wDisposizioneDaElaborare.LinkBarcodeRata = wDisposizioneCorrentePagoPA.LinkBarcode
                            wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Non_Definito
                            VerificaBaseDisposizioniDaImportare(wDisposizioneDaElaborare)
                            wDaElaborare.AggiungiNuovo(wDisposizioneDaElaborare)

                        Next
                    End If


                Next

                ' When no transfer was consistent, IncassaBollettini still runs with an empty list
                ' and tells the user that nothing is available.
                rVal = IncassaBollettini(wDaElaborare, wMessaggioLog, wMsgRiepilogo)
            End If
        End If


        Return rVal


    End Function

    ''' <summary>
    ''' Builds the log reference for one issued slip. It holds the transfer code, the slip amount
    ''' and the transfer's value date, followed by the slip's description and, after " C/C ", its
    ''' IBAN.
    ''' </summary>
    Public Function CreaDescrizioneRiferimentoPagoPA(pDisposizioneRH As CFlussoTelematicoRendicontazioneRH_Disposizione, pBollettinoEmesso As CFlussoTelematicoPagoPA_Disposizione) As String
        Return Txt_ConcatenaStringa(
            Txt_ConcatenaStringa("PagoPA " & pDisposizioneRH.CodiceBollettino & ": " & FormattaValuta(pBollettinoEmesso.GetImporto, , , " ") & " - " & FormattaData(pDisposizioneRH.GetDataValuta, eTipoFormatoData.eTFD_Italiano), pBollettinoEmesso.GetDescrizioneCompleta, "  "), pBollettinoEmesso.GetIBAN, " C/C ")

    End Function

    ''' <summary>
    ''' Shared final step for PagoPA and Freccia items. For each undecided item it finds the barcode
    ''' record, looks for an existing collection of the same amount and logs the outcome. It then
    ''' writes the final count into the caller's heading message and shows the summary. After a yes,
    ''' the collectable items are recorded through CFlussoTelematico_Rate.IncassaFlusso, whose
    ''' result is returned.
    ''' </summary>
    Public Function IncassaBollettini(ByRef pDisposizioniDaIncassare As CPerCollection, pTitolo As String, pMessaggioRiepilogo As CMessaggio) As Boolean
        Dim rVal As Boolean
        Dim wDisposizioneDaElaborare As CFlussoTelematico_Disposizione_DaElaborare_Incasso
        Dim wMsg As CMessaggio
        Dim wIdxDisposizione As Integer
        Dim wImageDaElaborare As System.Drawing.Image
        Dim wNomeCausale As String
        Dim wNumeroBollettinoSuRH As String
        Dim wFormMessaggio As frmMessaggio
        Dim wMessaggioLog As String
        Dim wBollettino As String
        Dim wDisposizioniDaElaborare As CPerCollection
        Dim wDisposizioneDaElaborareCorrente As CFlussoTelematico_Disposizione_DaElaborare_Incasso

        rVal = False
        wIdxDisposizione = 0
        For Each wDisposizioneDaElaborare In pDisposizioniDaIncassare
            ' Only items the base check left undecided are counted. Items it has already classed
            ' are skipped, but they still count in the total used at 1658.
            If wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Non_Definito Then
                ' Marked collectable first. The checks below can move it to an invalid code or to
                ' similar.
                wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Elaborabile
                wIdxDisposizione += 1
                wNumeroBollettinoSuRH = ""
                ' The barcode is read from the slip code only when none is attached already.
                ' PagoPA items arrive with one attached; Freccia items do not.
                If Not AssignedAndSet(wDisposizioneDaElaborare.LinkBarcodeRata) Then
                    wDisposizioneDaElaborare.LinkBarcodeRata = MainDB.CaricaOggettoDaCampoTesto(GetType(CBarCodeRata), "Barcode", wDisposizioneDaElaborare.LinkDisposizione.GetCodiceBollettinoPerIncasso, False, True)

                End If
                If AssignedAndSet(wDisposizioneDaElaborare.LinkBarcodeRata) Then
                    ' The log text is the payer name followed by the instalment description from
                    ' the barcode record.
                    wNumeroBollettinoSuRH = wDisposizioneDaElaborare.LinkBarcodeRata.LinkAnagrafica.RagioneSociale
                    wNumeroBollettinoSuRH = Txt_ConcatenaStringa(wNumeroBollettinoSuRH, wDisposizioneDaElaborare.LinkBarcodeRata.GetDescrizioneRate, " - ")
                Else

                    wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Codice_Bollettino_Non_Valido


                    wNumeroBollettinoSuRH = wDisposizioneDaElaborare.LinkDisposizione.GetCodiceBollettinoPerIncasso

                    wNomeCausale = "Codici bollettini non validi - " & wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.Nome
                    wImageDaElaborare = My.Resources.Lvw_Warning16
                    wMsg = New CMessaggio(wImageDaElaborare, wNumeroBollettinoSuRH, wNomeCausale, "", False)
                    LOG.Add(wMsg)

                    wImageDaElaborare = Nothing
                    wMsg = New CMessaggio(wImageDaElaborare, " - " & wDisposizioneDaElaborare.Riferimento, wNomeCausale, "", False)
                    LOG.Add(wMsg)

                End If

                If wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Elaborabile Then
                    ' A collections query limited to the barcode's payer, condominium and year,
                    ' and to a date range.
                    Dim wRegistrazioniIncassiCorrente As New CRegistrazioniIncassi
                    Dim wDataOperazione As Date
                    Dim wDataValuta As Date

                    wDataOperazione = wDisposizioneDaElaborare.LinkDisposizione.GetDataOperazione
                    wDataValuta = wDisposizioneDaElaborare.LinkDisposizione.GetDataValuta

                    wRegistrazioniIncassiCorrente.LinkAnagrafica = wDisposizioneDaElaborare.LinkBarcodeRata.LinkAnagrafica
                    With wRegistrazioniIncassiCorrente
                        Data_GiorniSovrapposti(wDataOperazione, wDataValuta, wDataValuta, wDataOperazione, .DataInizio, .DataFine)
                    End With
                    wRegistrazioniIncassiCorrente.Condomini.AggiungiNuovo(wDisposizioneDaElaborare.LinkBarcodeRata.LinkCondominio)
                    wRegistrazioniIncassiCorrente.Esercizi.AggiungiNuovo(wDisposizioneDaElaborare.LinkBarcodeRata.GetEsercizio)
                    ' An existing collection of the same amount within the date range derived from
                    ' the two dates marks the item as similar. Nothing is recorded for it.
                    For Each wDettaglio As CRegistrazioniIncassi_Dettaglio In wRegistrazioniIncassiCorrente.Dettagli
                        ' The comparison uses the bank movement's full amount, even for PagoPA
                        ' items that each carry a single slip.
                        If wDettaglio.Importo = wDisposizioneDaElaborare.LinkDisposizione.GetImporto Then
                            wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Eiste_Registrazione_Simile
                            wNomeCausale = "Presenza di incassi ""simili"": " & wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.Nome
                            wImageDaElaborare = My.Resources.Lvw_Warning16
                            wMsg = New CMessaggio(wImageDaElaborare, wDisposizioneDaElaborare.LinkBarcodeRata.LinkAnagrafica.RagioneSociale, wNomeCausale, "", False)
                            LOG.Add(wMsg)
                            wImageDaElaborare = Nothing
                            wMsg = New CMessaggio(wImageDaElaborare, " - " & wDisposizioneDaElaborare.Riferimento, wNomeCausale, "", False)
                            LOG.Add(wMsg)
                            Exit For
                        End If

                    Next

                End If
                If wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Elaborabile Then
                    wNomeCausale = "Incassi pronti da registrare: " & wDisposizioneDaElaborare.LinkDisposizione.LinkCondominio.Nome

                    wBollettino = "Verrà creato un versamento collegato a: " & wNumeroBollettinoSuRH

                    wImageDaElaborare = My.Resources.Lvw_Info16
                    wMsg = New CMessaggio(wImageDaElaborare, wBollettino, wNomeCausale, "", False)
                    LOG.Add(wMsg)
                    wImageDaElaborare = Nothing
                    wMsg = New CMessaggio(wImageDaElaborare, " - " & wDisposizioneDaElaborare.Riferimento, wNomeCausale, "", False)
                    LOG.Add(wMsg)

                Else
                    ' Cancels the count added at 1565 for items that did not stay collectable.
                    wIdxDisposizione -= 1
                End If

            End If
        Next
        ' Overwrites the text of the message passed in by the caller with the final count.
        pMessaggioRiepilogo.Testo = " - creazione di " & Txt_SingolarePlurale(wIdxDisposizione, "un incasso", "incassi", , True) & " su " & pDisposizioniDaIncassare.Count & " selezionati"

        ' Both callers add their heading message to LOG first, so the summary form always appears.
        If LOG.Count > 0 Then
            wFormMessaggio = New frmMessaggio

            wFormMessaggio.Carica(eTipoFrmMessaggio.RH_Registrazione,
                                  LOG,
                                  pTitolo.ToUpper,
                                  "",
                                  "Riepilogo disposizioni selezionate",
                                  "Dettagli")

        End If

        If wIdxDisposizione = 0 Then
            MSMsgBox("Nessun incasso disponibile per la registrazione...", Nothing, vbCritical, Nothing)
        Else

            ' Items already classed by the base check still count in the total, so they make the
            ' question mention errors.
            If wIdxDisposizione = pDisposizioniDaIncassare.Count Then
                wMessaggioLog = "Si desidera procedere con la conferma degli incassi selezionati?"
            Else
                wMessaggioLog = "Sono presenti errori e/o avvisi, ma è possibile confermare " & Txt_SingolarePlurale(wIdxDisposizione, "incasso", "incassi", , True) & " : si desidera procedere ugualmente?"
            End If
            If MSMsgBox(wMessaggioLog, Nothing, vbQuestion + vbYesNo, Nothing) = vbYes Then

                Dim wFlussoPagoPA_ConfermaIncasso As CFlussoTelematico_Rate
                wDisposizioniDaElaborare = New CPerCollection(True, Me, MainDB)
                wDisposizioniDaElaborare.CaricaElementi(GetType(CFlussoTelematico_Disposizione_DaElaborare_Incasso))


                wFlussoPagoPA_ConfermaIncasso = New CFlussoTelematico_Rate
                wFlussoPagoPA_ConfermaIncasso.LinkOrigine = Me.LinkOrigine
                wFlussoPagoPA_ConfermaIncasso.LinkTipo = Me.LinkTipo

                For Each wDisposizioneDaElaborareCorrente In pDisposizioniDaIncassare
                    If wDisposizioneDaElaborareCorrente.Stato = eFlussoTelematicoStatoVerificaElaborazione.Elaborabile Then
                        wDisposizioniDaElaborare.AggiungiNuovo(wDisposizioneDaElaborareCorrente)
                    End If
                Next
                ' Only items still Elaborabile are passed. Similar and invalid ones are left out.
                rVal = wFlussoPagoPA_ConfermaIncasso.IncassaFlusso(wDisposizioniDaElaborare, True)

            End If

        End If
        Return rVal

    End Function
    ''' <summary>
    ''' Collects Freccia slips. Each selected movement becomes a wrapper that goes through the base
    ''' check and then through IncassaBollettini, which looks up the barcode from the movement's
    ''' slip code.
    ''' </summary>
    Public Function IncassaFreccia(ByRef pDisposizioni As CPerCollection) As Boolean
        Dim rVal As Boolean
        Dim wDisposizioneDaElaborare As CFlussoTelematico_Disposizione_DaElaborare_Incasso
        Dim wDisposizione As CFlussoTelematico_Disposizione
        Dim wMsg As CMessaggio
        Dim wMessaggioLog As String
        Dim wDisposizioniDaElaborare As CPerCollection
        Dim wImageDaElaborare As System.Drawing.Image

        rVal = False

        If VerificaElaboraFlusso(pDisposizioni, Nothing, GetListaCausaliEsclusiveCBI_Freccia, True) Then
            ' The same text becomes the title of the summary form.
            wMessaggioLog = "Incasso bollettini Freccia"

            LOG.Clear()
            wDisposizioniDaElaborare = New CPerCollection(GetType(CFlussoTelematico_Disposizione_DaElaborare_Incasso))
            wImageDaElaborare = My.Resources.Incasso16
            ' The text is left empty here. IncassaBollettini writes it once the items have been
            ' counted.
            wMsg = New CMessaggio(wImageDaElaborare, "", "Verifica operazione", "", False)
            LOG.Add(wMsg)

            If pDisposizioni.Count > 0 Then

                For Each wDisposizione In pDisposizioni
                    wDisposizioneDaElaborare = New CFlussoTelematico_Disposizione_DaElaborare_Incasso
                    wDisposizioneDaElaborare.LinkDisposizione = wDisposizione
                    wDisposizioneDaElaborare.Riferimento = FormattaValuta(wDisposizione.GetImporto, , , " ") & " - " & FormattaData(wDisposizione.GetDataValuta, eTipoFormatoData.eTFD_Italiano) & " - " & wDisposizione.GetDescrizioneCompleta
                    wDisposizioneDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Non_Definito

                    VerificaBaseDisposizioniDaImportare(wDisposizioneDaElaborare)
                    wDisposizioniDaElaborare.AggiungiNuovo(wDisposizioneDaElaborare)
                Next
            End If
            rVal = IncassaBollettini(wDisposizioniDaElaborare, wMessaggioLog, wMsg)
        End If
        Return rVal
    End Function

    ''' <summary>
    ''' Five codes from the CausaliCBI catalogue: 78, Z2, 05, 34 and 52. Codes 05 and 52 are also in
    ''' the necessary-cash list, 78 is in the possible-cash list, and CreaMovimentiGenerici handles
    ''' Z2 apart.
    ''' </summary>
    Public Function GetListaCausaliEsclusiveCBI_MovimentiGenerici() As CPerCollection
        Dim rVal As CPerCollection
        rVal = New CPerCollection(GetType(CCatalogo))

        ' NON gestibile, perchè da rendicontare
        rVal.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", "78"))
        rVal.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", "Z2"))
        rVal.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", "05")) 'pubblico
        rVal.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", "34")) 'pubblico
        rVal.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", "52")) 'pubblico

        Return rVal
    End Function

    ''' <summary>
    ''' Codes 48 and ZI. Code 48 also appears in the reporting and PagoPA lists.
    ''' </summary>
    Public Function GetListaCausaliEsclusiveCBI_Incassi() As CPerCollection
        Dim rVal As CPerCollection
        Dim wCatalogoCausale As CCatalogo
        rVal = New CPerCollection(GetType(CCatalogo))
        wCatalogoCausale = MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", "48")
        rVal.AggiungiNuovo(wCatalogoCausale)
        wCatalogoCausale = MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", "ZI")
        rVal.AggiungiNuovo(wCatalogoCausale)
        Return rVal
    End Function
    ''' <summary>
    ''' Always returns an empty list, so the F24 flag adds no codes.
    ''' </summary>
    Public Function GetListaCausaliEsclusiveCBI_PagamentoF24() As CPerCollection
        Dim rVal As CPerCollection
        rVal = New CPerCollection(GetType(CCatalogo))
        Return rVal
    End Function

    ''' <summary>
    ''' Reporting codes 16, 18, 66 and 48. CreaRendiconto leaves this list out of its blacklist, and
    ''' removes 48 from the other lists.
    ''' </summary>
    Public Function GetListaCausaliEsclusiveCBI_DaRendicontare() As CPerCollection
        Dim rVal As CPerCollection
        rVal = New CPerCollection(GetType(CCatalogo))

        ' NON gestibile, perchè da rendicontare
        rVal.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", "16"))
        rVal.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", "18"))
        rVal.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", "66"))
        rVal.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", "66"))

        rVal.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", "48"))

        Return rVal
    End Function

    ''' <summary>
    ''' A single code, 26. ConfermaOrdiniDiPagamento leaves this list out of its blacklist, so
    ''' movements with 26 are accepted there.
    ''' </summary>
    Public Function GetListaCausaliEsclusiveCBI_ConfermaOrdinePagamento() As CPerCollection
        Dim rVal As CPerCollection
        rVal = New CPerCollection(GetType(CCatalogo))

        ' NON gestibile, perchè da riconfermare in maniera apposita
        rVal.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", "26"))

        Return rVal

    End Function

    ''' <summary>
    ''' Codes that need a cash account in the condominium before a generic movement can be created.
    ''' </summary>
    Public Function GetListaCausaliCBI_NecessariaCassa() As CPerCollection
        ' Codes 05, 52 and 90. CreaMovimentiGenerici rejects these when the condominium has no
        ' cash account, and otherwise adds a cash transfer.
        Dim rVal As CPerCollection
        rVal = New CPerCollection(GetType(CCatalogo))

        rVal.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", "05"))
        rVal.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", "52"))
        rVal.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", "90"))
        Return rVal
    End Function
    ''' <summary>
    ''' Codes that get a cash transfer only when a cash account exists. A missing account does not
    ''' reject the movement.
    ''' </summary>
    Public Function GetListaCausaliCBI_PossibileCassa() As CPerCollection
        ' Only code 78. It sets the cash flag in CreaMovimentiGenerici without any check for a
        ' cash account.
        Dim rVal As CPerCollection
        rVal = New CPerCollection(GetType(CCatalogo))

        rVal.AggiungiNuovo(MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", "78"))

        Return rVal
    End Function

    ''' <summary>
    ''' Turns reporting movements into telematic invoice documents, each with a payment from the
    ''' movement's account. It then shows their status and, if accepted, opens the selection of
    ''' documents to process. pModale is passed on to that selection.
    ''' </summary>
    Public Function CreaRendiconto(ByRef pDisposizioni As CPerCollection, Optional pModale As Boolean = False) As Boolean
        Dim rVal As Boolean
        Dim wCausaliDaNonGestire As CPerCollection
        Dim wCausaleIncasso As CCatalogo
        Dim wDisposizioneCorrente As CFlussoTelematicoRendicontazione_Disposizione
        Dim wFatturaCorrente As CFattureTelematiche_Fattura
        Dim wLogicaElaborazione As String
        Dim wFatturaManuali As CFattureTelematiche_RegistrazioniManuali
        Dim wPagamentoTelematico As CFattureTelematiche_Pagamento
        Dim wEsercizioPagamento As CEsercizio


        rVal = False
        ' Builds a blacklist of every list except the reporting list. Code 48 is then taken out of
        ' it: 48 is in the collections list, and without this step it would block movements that
        ' the reporting list accepts.
        wCausaliDaNonGestire = GetListaCausaliEsclusiveCBI(False, True, True, True, True, True)
        wCausaleIncasso = MainDB.TrovaCollezioneGlobale("CausaliCBI").TrovaIlPrimoDalValoreDelCampo("Valore", "48")
        wCausaliDaNonGestire.Remove(wCausaleIncasso)
        If VerificaElaboraFlusso(pDisposizioni, wCausaliDaNonGestire, Nothing, True) Then
            wLogicaElaborazione = "CREAZIONE RENDICONTO - RH"
            ' One holder collects every document built, and then shows their status.
            wFatturaManuali = New CFattureTelematiche_RegistrazioniManuali
            For Each wDisposizioneCorrente In pDisposizioni
                ' Only movements whose status is Elaborabile become documents. The rest of the
                ' selection is skipped without a message.
                If wDisposizioneCorrente.Stato = eFlussoTelematicoStatoDisposizione.Elaborabile Then
                    wFatturaCorrente = New CFattureTelematiche_Fattura
                    wFatturaCorrente.LinkDisposizioneDaRendicontare = wDisposizioneCorrente
                    wFatturaCorrente.LinkCondominio = wDisposizioneCorrente.LinkCondominio
                    ' Uses the movement's description as the flow code, and the additional
                    ' description when that is empty.
                    wFatturaCorrente.CodiceFlusso = wDisposizioneCorrente.GetDescrizione
                    If wFatturaCorrente.CodiceFlusso = "" Then
                        wFatturaCorrente.CodiceFlusso = wDisposizioneCorrente.GetDescrizioneAggiuntiva
                    End If
                    ' The document date uses the same choice between operation and value date as
                    ' the other operations.
                    wFatturaCorrente.DataDocumento = MainGestoreFlussiTelematici.ScegliDataRegistrazione(wDisposizioneCorrente.GetDataOperazione, wDisposizioneCorrente.GetDataValuta)
                    wFatturaCorrente.Descrizione = wDisposizioneCorrente.GetDescrizioneCompleta
                    wFatturaCorrente.ForzaConfermaPagamento = True
                    ' The sign is inverted. Example: a bank debit of -300.00 becomes a document
                    ' total of 300.00.
                    wFatturaCorrente.ImportoNetto = -wDisposizioneCorrente.GetImporto
                    wFatturaCorrente.ImportoTotale = -wDisposizioneCorrente.GetImporto
                    ' SysUtils keeps the movement's tag on the document.
                    wFatturaCorrente.SysUtils = wDisposizioneCorrente.GetTAG_OggettoCollegato
                    wEsercizioPagamento = Nothing
                    ' The year starts as Nothing and is passed to CreaPagamentoTelematico. The
                    ' payment uses the inverted total, the value date and the IBAN of the
                    ' movement's account.
                    wPagamentoTelematico = wFatturaCorrente.CreaPagamentoTelematico(wFatturaCorrente.ImportoTotale, wDisposizioneCorrente.GetDataValuta, "", "", "", wEsercizioPagamento, Nothing, wDisposizioneCorrente.LinkContoCorrente.IBAN)
                    ' The document is created even without a payment. The payment is attached only
                    ' when one is returned.
                    If wPagamentoTelematico IsNot Nothing Then
                        wFatturaCorrente.Pagamenti.AggiungiNuovo(wPagamentoTelematico)
                    End If
                    ' Gives the document its status, using the processing label and the movement's
                    ' bank account.
                    wFatturaManuali.AssegnaStatoFattura(wFatturaCorrente, wLogicaElaborazione, True, wDisposizioneCorrente.LinkContoCorrente)
                    wFatturaManuali.FattureDisponibili.AggiungiNuovo(wFatturaCorrente)
                End If

            Next
            ' When no selected movement was Elaborabile, the user is told and the result stays
            ' False.
            If wFatturaManuali.FattureDisponibili.Count > 0 Then
                If wFatturaManuali.MostraStatoFattureDisponibili("") Then
                    wFatturaManuali.ApriSelezioneFattureDaElaborare("", pModale)
                    ' True once the status view is accepted, whatever happens in the selection
                    ' that follows.
                    rVal = True
                End If
            Else
                MSMsgBox("Non sono state selezionate disposizioni da poter rendicontare....", Nothing, vbExclamation, Nothing)

            End If


        End If

        Return rVal

    End Function


End Class
