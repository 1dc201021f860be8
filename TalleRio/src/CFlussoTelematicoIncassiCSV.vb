''' <summary>
''' Imports a delimited payments file into one group of dispositions, matches each row against the
''' database, and later turns the rows that passed into collection entries. ImportaFlusso_Specifico
''' skips the first line, splits every other line with Separatore, and finds each field through the
''' GetIndiceCampo functions, whose positions depend on Schema; LeggiCampoDisposizione_CSV converts
''' each field. Each row is matched in turn to a condominium by tax code, a financial year by
''' extended name, a bank account, a person by name and a unit by internal number, and then gets a
''' final state and a LOG message. Condominium, year, account and person matches are cached across
''' consecutive rows, so repeated values skip the database lookup. AzioneDopoImportazione then
''' collects the rows left Elaborabile and, once the user confirms, passes them to IncassaFlusso.
''' </summary>
Public Class CFlussoTelematicoIncassiCSV
    Inherits CFlussoTelematico_Rate
    ''' <summary>
    ''' Only Generico has its own column positions; any other value makes every GetIndiceCampo
    ''' function return 0, so every field would be read from the first column.
    ''' </summary>
    Public Property Schema As eTipoFlussoTelematicoIncassoCSV = eTipoFlussoTelematicoIncassoCSV.Generico
    ''' <summary>
    ''' Used during import to split every data row into the array stored in each disposition's Riga.
    ''' </summary>
    Public Property Separatore As String = ";"

    ''' <summary>
    ''' Wraps every disposition in every group whose state is Elaborabile, together with the barcode
    ''' built for it during import. Returns True after a warning when there is nothing to process,
    ''' False when the user declines, and otherwise whatever IncassaFlusso returns.
    ''' </summary>
    Public Overrides Function AzioneDopoImportazione(Optional pDato As Object = Nothing, _
                                                      Optional pMostraLog As Boolean = True) As Boolean
        Dim vDaElaborare As New CPerCollection(True, Me, MainDB)
        Dim vIlGruppoDa As CFlussoTelematico_Gruppo
        Dim vDispo As CFlussoTelematicoIncassoCSV_Disposizione
        Dim vDaEla As CFlussoTelematico_Disposizione_DaElaborare_Incasso

        vDaElaborare.CaricaElementi((GetType(CFlussoTelematico_Disposizione_DaElaborare_Incasso)))
        For Each vIlGruppoDa In Gruppi
            For Each vDispo In vIlGruppoDa.Disposizioni()
                If vDispo.Stato = eFlussoTelematicoStatoDisposizione.Elaborabile Then
                    vDaEla = New CFlussoTelematico_Disposizione_DaElaborare_Incasso
                    vDaEla.LinkDisposizione = vDispo
                    ' Import sets a row to Elaborabile only after it has assigned that row's
                    ' barcode, so every wrapped disposition arrives here with a barcode.
                    vDaEla.LinkBarcodeRata = vDispo.LinkBarcode
                    vDaElaborare.AggiungiNuovo(vDaEla)
                End If
            Next
        Next
        ' The LOG is cleared before collection begins, so the messages written during import are
        ' gone by the time IncassaFlusso runs.
        LOG.Clear()
        If vDaElaborare.Count = 0 Then
            MSMsgBox("Nessun incasso disponibile per l'importazione!", , MsgBoxStyle.Exclamation)
            Return True
        End If
        ' Set to False first so that answering No to the confirmation reports that nothing was
        ' done.
        AzioneDopoImportazione = False
        If MSMsgBox("Si desidera procedere con la creazione di " & _
                    Txt_SingolarePlurale(vDaElaborare.Count, "incasso", "incassi") & "?", , MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
            AzioneDopoImportazione = IncassaFlusso(vDaElaborare, True)
        End If
    End Function

    ''' <summary>
    ''' In the Generico layout the columns are 0 tax code, 1 name, 2 year name, 3 date, 4 amount, 5
    ''' expense reference, 6 description, 7 bank or cash, 8 payment reference and 10 unit. None of
    ''' these functions returns position 9.
    ''' </summary>
    Public Function GetIndiceCampoCFCondominio() As Integer
        Select Case Schema
            Case eTipoFlussoTelematicoIncassoCSV.Generico
                Return 0
            Case Else
                Return 0
        End Select
    End Function
    Public Function GetIndiceCampoNomeEsercizio() As Integer
        Select Case Schema
            Case eTipoFlussoTelematicoIncassoCSV.Generico
                Return 2
            Case Else
                Return 0
        End Select
    End Function
    Public Function GetIndiceCampoNominativo() As Integer
        Select Case Schema
            Case eTipoFlussoTelematicoIncassoCSV.Generico
                Return 1
            Case Else
                Return 0
        End Select
    End Function
    ''' <summary>
    ''' Because of position 10, a Generico row that reaches the unit lookup must have at least 11
    ''' fields. A shorter row raises an index error, which ends the whole import through its Catch
    ''' block.
    ''' </summary>
    Public Function GetIndiceCampoUnitàDaCollegare() As Integer
        Select Case Schema
            Case eTipoFlussoTelematicoIncassoCSV.Generico
                Return 10
            Case Else
                Return 0
        End Select
    End Function
    Public Function GetIndiceCampoDataRegistrazione() As Integer
        Select Case Schema
            Case eTipoFlussoTelematicoIncassoCSV.Generico
                Return 3
            Case Else
                Return 0
        End Select
    End Function
    ''' <summary>
    ''' Uses the same column as the registration date, so in the Generico layout both dates come
    ''' from column 3.
    ''' </summary>
    Public Function GetIndiceCampoDataPagamento() As Integer
        Select Case Schema
            Case eTipoFlussoTelematicoIncassoCSV.Generico
                Return 3
            Case Else
                Return 0
        End Select
    End Function
    Public Function GetIndiceCampoImporto() As Integer
        Select Case Schema
            Case eTipoFlussoTelematicoIncassoCSV.Generico
                Return 4
            Case Else
                Return 0
        End Select
    End Function
    Public Function GetIndiceCampoNumRifSpesa() As Integer
        Select Case Schema
            Case eTipoFlussoTelematicoIncassoCSV.Generico
                Return 5
            Case Else
                Return 0
        End Select
    End Function
    Public Function GetIndiceCampoDescrizione() As Integer
        Select Case Schema
            Case eTipoFlussoTelematicoIncassoCSV.Generico
                Return 6
            Case Else
                Return 0
        End Select
    End Function
    Public Function GetIndiceCampoBancaCassa() As Integer
        Select Case Schema
            Case eTipoFlussoTelematicoIncassoCSV.Generico
                Return 7
            Case Else
                Return 0
        End Select
    End Function
    Public Function GetIndiceCampoNumRifPagamento() As Integer
        Select Case Schema
            Case eTipoFlussoTelematicoIncassoCSV.Generico
                Return 8
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Reads pRiga(pIndice) and converts it according to pTipo. For example, Data goes through
    ''' CSV_LeggiCampoData. Stringa and any other unlisted type return the raw text. An index
    ''' outside the array throws rather than returning Nothing.
    ''' </summary>
    Public Function LeggiCampoDisposizione_CSV(ByRef pRiga() As String, _
                                               ByVal pIndice As Integer, _
                                               ByVal pTipo As eTipoCampoCSV) As Object
        Select Case pTipo
            Case eTipoCampoCSV.Booleano
                Return CSV_LeggiCampoBooleano(pRiga(pIndice))
            Case eTipoCampoCSV.Data
                Return CSV_LeggiCampoData(pRiga(pIndice))
            Case eTipoCampoCSV.ImportoConVirgolaDecimale
                Return CSV_LeggiCampoNumerico(pRiga(pIndice))
            Case eTipoCampoCSV.NumericoConPuntoDecimale
                Return CSV_LeggiCampoNumericoConPuntoDecimale(pRiga(pIndice))
            Case Else
                Return pRiga(pIndice)
        End Select
    End Function

    ''' <summary>
    ''' The base class sets up its details first. This override then changes the "Gruppi" detail so
    ''' that it creates CFlussoTelematicoIncassiCSV_Gruppo elements and loads them automatically.
    ''' The import relies on this when it assigns Gruppi.AggiungiNuovo to a variable of that type.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim d As CPerDetails

        MyBase.DoLoadDetails((vSender))
        d = CType(vSender, CPerCollDetails).TrovaDalNome("Gruppi")
        d.ClasseElementi = GetType(CFlussoTelematicoIncassiCSV_Gruppo)
        d.AutoCaricamento = True
    End Sub
    ''' <summary>
    ''' Runs the base checks only while the item is still Elaborabile. It then also requires the
    ''' disposition to have a linked person, logging an error and setting Nominativo_Non_Associato
    ''' when it does not.
    ''' </summary>
    Public Overrides Sub VerificaBaseDisposizioniDaImportare(ByRef pDaElaborare As CFlussoTelematico_Disposizione_DaElaborare)
        If pDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Elaborabile Then
            MyBase.VerificaBaseDisposizioniDaImportare(pDaElaborare)
        End If
        If pDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Elaborabile Then
            If Not AssignedAndSet(pDaElaborare.LinkDisposizione.LinkAnagrafica) Then
                LOG.Add(New CMessaggio(My.Resources.Resources.Lvw_Errore16, pDaElaborare.LinkDisposizione.GetDescrizioneCompleta, "Nominativo non associato"))
                pDaElaborare.Stato = eFlussoTelematicoStatoVerificaElaborazione.Nominativo_Non_Associato
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns True unless an exception occurs. A failing row does not stop the loop, because it is
    ''' only marked Scartata. An exception stops all reading, but the dispositions already added
    ''' stay in the group.
    ''' </summary>
    Friend Overrides Function ImportaFlusso_Specifico(ByVal pPercorso As String, ByVal pGruppoLog As String) As Boolean
        Dim vProgresso As CProgressoOperazione = Nothing
        Dim vReader As IO.StreamReader = Nothing
        Dim vLinea As String = Nothing
        Dim vGruppoFlusso As CFlussoTelematicoIncassiCSV_Gruppo
        Dim vNuovaDisposizione As CFlussoTelematicoIncassoCSV_Disposizione
        Dim vInterrompi As Boolean = False
        Dim vMsg As CMessaggio
        Dim vCondominio As CCondominio = Nothing
        Dim vCoperCondom As CPerCollection
        Dim vEsercizioCorrato As CEsercizio = Nothing
        Dim vContoCorrente As String
        Dim vcoEsercizioCorrato As CPonteEsercizioConto = Nothing
        Dim vAnagraficaCorrente As CAnagrafica = Nothing
        Dim vElencoAnagrafica As CPerCollection = New CPerCollection(GetType(CFlussoTelematico_Disposizione_DaElaborare_Incasso))
        Dim vQuotaPersona As CQuotaPersona
        Dim vcoAnagrafica As CPerCollection
        Dim vNomeEsercizio As String
        Dim vNomePersona As String
        Dim vUnità As CUnitàImmobiliare
        Dim vBarcode As CBarCodeRata
        Dim vFileSizeB As Integer
        Dim vProgressoByte As Integer = 0
        Dim vIncassoCreato As Object
        Dim vRegCollegata As CRegistrazioneContabile

        Try
            vFileSizeB = My.Computer.FileSystem.GetFileInfo(pPercorso).Length
            ' A progress window is shown only for files larger than 1000 bytes. The counter adds
            ' up line lengths without line terminators, so it stays below the file size until the
            ' final update sets it to the maximum.
            If vFileSizeB > 1000 Then
                vProgresso = New CProgressoOperazione
                vProgresso.Inizializza(True, 0, vFileSizeB, 1)
            End If
            ' Clearing Gruppi makes a second import replace the first one. The whole file goes
            ' into one new group.
            Gruppi.Clear()
            vReader = New IO.StreamReader(pPercorso)
            ' Reads the first line and discards it as a header. In an empty file the group is
            ' still created, but with no dispositions, and the method returns True.
            vLinea = vReader.ReadLine
            vGruppoFlusso = Gruppi.AggiungiNuovo
            vGruppoFlusso.Testa = ""
            If vLinea IsNot Nothing Then
                vLinea = vReader.ReadLine
                While vLinea IsNot Nothing AndAlso Not vInterrompi
                    vProgressoByte += vLinea.Length
                    If vProgresso IsNot Nothing Then vProgresso.Aggiorna(vProgressoByte, pGruppoLog, "Letti " & vProgressoByte & " bytes su " & vFileSizeB)
                    vNuovaDisposizione = CType(vGruppoFlusso.Disposizioni.AggiungiNuovo(), CFlussoTelematicoIncassoCSV_Disposizione)
                    ' Starts each row as Non_Definito. Every branch below then sets it to
                    ' Elaborabile, Già_Elaborata or Scartata.
                    vNuovaDisposizione.Stato = eFlussoTelematicoStatoDisposizione.Non_Definito
                    vNuovaDisposizione.Testo = vLinea
                    ' The raw line is kept in Testo because the error messages below show it
                    ' instead of a description.
                    vNuovaDisposizione.Riga = vLinea.Split(Separatore)

                    'Cerco il condominio per Codice Fiscale
                    vContoCorrente = LeggiCampoDisposizione_CSV(vNuovaDisposizione.Riga, GetIndiceCampoCFCondominio(), eTipoCampoCSV.Stringa)
                    ' At this point vContoCorrente holds the condominium tax code. The database is
                    ' queried only when that code differs from the cached condominium's, and
                    ' exactly one match is needed; zero or several matches leave vCondominio
                    ' empty, and the row is rejected with "Condominio non trovato". A new
                    ' condominium also clears the cached year.
                    If vCondominio Is Nothing OrElse vCondominio.CodiceFiscale <> vContoCorrente Then
                        vCondominio = Nothing
                        vEsercizioCorrato = Nothing
                        vCoperCondom = New CPerCollection(GetType(CCondominio))
                        vCoperCondom = MainDB.CaricaOggettiDaCampoTesto(GetType(CCondominio), "CF", vContoCorrente)
                        If vCoperCondom.Count = 1 Then
                            vCondominio = vCoperCondom(0)
                        End If
                    End If
                    If AssignedAndSet(vCondominio) Then
                        vNuovaDisposizione.LinkCondominio = vCondominio
                        'Cerco l'esercizio per Nome
                        vContoCorrente = LeggiCampoDisposizione_CSV(vNuovaDisposizione.Riga, GetIndiceCampoBancaCassa(), eTipoCampoCSV.Stringa)
                        vNomeEsercizio = LeggiCampoDisposizione_CSV(vNuovaDisposizione.Riga, GetIndiceCampoNomeEsercizio(), eTipoCampoCSV.Stringa)
                        ' The year is looked up by Nome_Esteso only within the current
                        ' condominium's years. Finding a new year clears the cached account, so
                        ' the account is always resolved within that year.
                        If Not AssignedAndSet(vEsercizioCorrato) OrElse vEsercizioCorrato.NomeEsteso.ToLower <> vNomeEsercizio Then
                            vEsercizioCorrato = vNuovaDisposizione.LinkCondominio.Esercizi.TrovaIlPrimoDalValoreDelCampo("Nome_Esteso", vNomeEsercizio)
                            vcoEsercizioCorrato = Nothing
                        End If
                        If AssignedAndSet(vEsercizioCorrato) Then
                            If Not AssignedAndSet(vcoEsercizioCorrato) OrElse vcoEsercizioCorrato.LinkContoCondominio.LinkConto.Descrizione.ToLower <> vContoCorrente Then
                                ' vNomeEsercizio is reused to hold the bank or cash name, and that
                                ' name is passed to GetContoCorrentePerNome.
                                vNomeEsercizio = LeggiCampoDisposizione_CSV(vNuovaDisposizione.Riga, GetIndiceCampoBancaCassa(), eTipoCampoCSV.Stringa)
                                vcoEsercizioCorrato = vEsercizioCorrato.GetContoCorrentePerNome(vNomeEsercizio, True)
                            End If
                            vNomePersona = LeggiCampoDisposizione_CSV(vNuovaDisposizione.Riga, GetIndiceCampoNominativo(), eTipoCampoCSV.Stringa)
                            ' The cached person is reused when names match case-insensitively.
                            ' Otherwise Ragione_Sociale must match exactly one record. The person
                            ' cache is not cleared when the condominium changes, so a repeated
                            ' name carries over to the next condominium.
                            If vAnagraficaCorrente Is Nothing OrElse vAnagraficaCorrente.RagioneSociale.ToLower <> vNomePersona.ToLower Then
                                vAnagraficaCorrente = Nothing
                                vUnità = Nothing
                                vcoAnagrafica = New CPerCollection(GetType(CAnagrafica))
                                vcoAnagrafica = MainDB.CaricaOggettiDaCampoTesto(GetType(CAnagrafica), "Ragione_Sociale", vNomePersona)
                                If vcoAnagrafica.Count = 1 Then
                                    vAnagraficaCorrente = vcoAnagrafica(0)
                                End If
                            End If
                            vNuovaDisposizione.LinkAnagrafica = vAnagraficaCorrente
                            If AssignedAndSet(vNuovaDisposizione.LinkAnagrafica) Then
                                ' vNomeEsercizio now holds the unit column. It is matched against
                                ' "Interno" among the condominium's units, and a blank value
                                ' rejects the row without a lookup.
                                vNomeEsercizio = LeggiCampoDisposizione_CSV(vNuovaDisposizione.Riga, GetIndiceCampoUnitàDaCollegare(), eTipoCampoCSV.Stringa)
                                If vNomeEsercizio <> "" Then
                                    vUnità = vNuovaDisposizione.LinkCondominio.UnitàImmobiliari(True).TrovaIlPrimoDalValoreDelCampo("Interno", vNomeEsercizio)
                                    If AssignedAndSet(vUnità) Then
                                        ' The person's share for that unit in the year must exist,
                                        ' or the row is rejected with "Nominativo non trovato
                                        ' nell'unità".
                                        vQuotaPersona = vEsercizioCorrato.GetQuotaPersonaDaAnagrafica(vNuovaDisposizione.LinkAnagrafica, vUnità, Nothing, True)
                                        If AssignedAndSet(vQuotaPersona) Then
                                            ' The account is optional. Without one,
                                            ' LinkContoCorrente stays unset, but the barcode is
                                            ' still built.
                                            If AssignedAndSet(vcoEsercizioCorrato) Then
                                                vNuovaDisposizione.LinkContoCorrente = vcoEsercizioCorrato.LinkContoCondominio.LinkConto
                                            End If
                                            vBarcode = New CBarCodeRata
                                            With vNuovaDisposizione
                                                ' The barcode takes the person, condominium, amount,
                                                ' payment code and value date from the row, and uses
                                                ' the current date for both date arguments.
                                                vBarcode.Inizializza(.LinkAnagrafica, .LinkCondominio, .GetImporto, Today, Now, LinkOrigine,
                                                                     .LinkContoCorrente,
                                                                     .GetCodiceBollettinoPerIncasso, .GetDataValuta(True),
                                                                     "")
                                            End With
                                            ' A single detail ties the barcode to the person's
                                            ' share and to a new rate group in the matched year.
                                            With CType(vBarcode.Dettagli.AggiungiNuovo, CBarCodeRata_Dettaglio)
                                                .LinkQuotaPersona = vQuotaPersona
                                                .LinkGruppoRate = New CGruppoRate
                                                .LinkGruppoRate.LinkEsercizio = vEsercizioCorrato
                                                .LinkGruppoRate.Descrizione = "Importazione incassi"
                                            End With
                                            vNuovaDisposizione.LinkBarcode = vBarcode
                                            ' This incasso is built only to check whether a
                                            ' registration already exists for the row's payment
                                            ' code. If one exists, the row becomes Già_Elaborata,
                                            ' with its date, year and number logged. Otherwise the
                                            ' row becomes Elaborabile, the only state
                                            ' AzioneDopoImportazione collects.
                                            vIncassoCreato = New CIncassoRateBarcode
                                            vIncassoCreato.LinkOrigine = LinkOrigine
                                            vIncassoCreato.BarCode = vNuovaDisposizione.GetCodiceBollettinoPerIncasso
                                            vIncassoCreato.LinkBarcodeRate = vBarcode
                                            vRegCollegata = vIncassoCreato.GetRegistrazioneBarCode(True)
                                            If Not Assigned(vRegCollegata) Then
                                                vMsg = New CMessaggio(My.Resources.Resources.Lvw_Info16, vNuovaDisposizione.GetDescrizioneCompleta(), "Incasso pronto per la registrazione")
                                                LOG.Add(vMsg)
                                                vNuovaDisposizione.Stato = eFlussoTelematicoStatoDisposizione.Elaborabile
                                            Else
                                                vMsg = New CMessaggio(My.Resources.Resources.Lvw_Ok16, " - Già incassato il " & vRegCollegata.Data & " nell'esercizio " & vRegCollegata.LinkEsercizio.Nome & " (n.rif. " & vRegCollegata.Numero & ")", "Incasso già registrato")
                                                LOG.Add(vMsg)
                                                vNuovaDisposizione.Stato = eFlussoTelematicoStatoDisposizione.Già_Elaborata
                                            End If
                                        Else
                                            vMsg = New CMessaggio(My.Resources.Resources.Lvw_Errore16, vNuovaDisposizione.Testo(), "Nominativo non trovato nell'unità")
                                            LOG.Add(vMsg)
                                            vNuovaDisposizione.Stato = eFlussoTelematicoStatoDisposizione.Scartata
                                        End If
                                    Else
                                        vMsg = New CMessaggio(My.Resources.Resources.Lvw_Errore16, vNuovaDisposizione.Testo(), "Unità immobiliare non trovata")
                                        LOG.Add(vMsg)
                                        vNuovaDisposizione.Stato = eFlussoTelematicoStatoDisposizione.Scartata
                                    End If
                                Else
                                    vMsg = New CMessaggio(My.Resources.Resources.Lvw_Errore16, vNuovaDisposizione.Testo(), "Unità immobiliare non indicata")
                                    LOG.Add(vMsg)
                                    vNuovaDisposizione.Stato = eFlussoTelematicoStatoDisposizione.Scartata
                                End If
                            Else
                                vMsg = New CMessaggio(My.Resources.Resources.Lvw_Errore16, vNuovaDisposizione.Testo(), "Nominativo non trovato")
                                LOG.Add(vMsg)
                                vNuovaDisposizione.Stato = eFlussoTelematicoStatoDisposizione.Scartata
                            End If
                        Else
                            vMsg = New CMessaggio(My.Resources.Resources.Lvw_Errore16, vNuovaDisposizione.Testo(), "Esercizio non trovato")
                            LOG.Add(vMsg)
                            vNuovaDisposizione.Stato = eFlussoTelematicoStatoDisposizione.Scartata
                        End If
                    Else
                        vMsg = New CMessaggio(My.Resources.Resources.Lvw_Errore16, vNuovaDisposizione.Testo(), "Condominio non trovato")
                        LOG.Add(vMsg)
                        vNuovaDisposizione.Stato = eFlussoTelematicoStatoDisposizione.Scartata
                    End If
                    ' The next line is read at the end of the loop, so every branch above moves on
                    ' to the next row.
                    vLinea = vReader.ReadLine
                End While
            End If
        Catch ex As Exception
            ' Pauses in the debugger only when MainController reports a debugging session.
            If MainController.IsDebugging Then Stop
            vMsg = New CMessaggio(My.Resources.Resources.Lvw_Errore16, ex.Message, "Errore lettura file")
            LOG.Add(vMsg)
            ' vNomeEsercizio is reused to build the error text, which includes the line being
            ' processed when the exception occurred.
            vNomeEsercizio = ex.Message & vbCrLf & vbCrLf &
                "Riga: " & vLinea
            MSMsgBox(vNomeEsercizio, , MsgBoxStyle.Critical)
            vInterrompi = True
        End Try
        ' These cleanup steps sit after the Try block, so they run after both normal completion
        ' and a caught exception.
        If vReader IsNot Nothing Then vReader.Close()
        If vProgresso IsNot Nothing Then
            ' Moves the bar to its maximum, because the byte counter alone may never get there.
            vProgresso.Aggiorna(vProgresso.FrmProgressBar.pgbAttesa.Maximum, pGruppoLog, "Completamento operazione")
            vProgresso.Termina()
        End If
        Return Not vInterrompi
    End Function
    ''' <summary>
    ''' Label used for this flow's dispositions.
    ''' </summary>
    Public Overrides Function GetDicituraDisposizioni() As String
        Return "Versamento"
    End Function


End Class
