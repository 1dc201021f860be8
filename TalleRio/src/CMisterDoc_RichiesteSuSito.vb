''' <summary>
''' Downloads the service's request list into an in-memory tree and returns it filtered and sorted.
''' ScaricaRichieste builds a URL from the base address, the login string and an optional date
''' range, saves the response to a text file, then parses it as coded, pipe-separated lines: a "00"
''' header, then "01" group rows, each followed by its "02" request rows, each followed by its "03"
''' document rows. Each group becomes a CMisterDoc_GruppoSuSito in Gruppi, holding its invoice data
''' and its requests; GetRichieste later flattens those requests across all groups. Both classes
''' reach their child lists lazily through details registered in DoLoadDetails, so that registration
''' has to happen before Gruppi or Richieste is first read.
''' </summary>
Public Class CMisterDoc_RichiesteSuSito
    Inherits CVirtualElement

    ''' <summary>
    ''' Field separator that SplitDati splits every downloaded line on.
    ''' </summary>
    Private Const cSEPARATORE$ = "|"
    ''' <summary>
    ''' Marker the server writes in place of line breaks inside a field; SplitDati turns it back
    ''' into CRLF before splitting, so a multi-line value still fits on one physical line.
    ''' </summary>
    Private Const cSOSTITUTO_A_CAPO$ = "#*#"

    Private mGruppi As CPerDetails
    Private mCondomini As CPerCollection
    Public Sub New()
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), , 0, True, , 0)
        ElencoCampi.CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime)
        ElencoCampi.CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime)
        ElencoCampi.CreaEAggiungiCampo("Escludi_Terminate", PerFieldType.ftBoolean, 1, False, True, True)
    End Sub
    Public Property Condomini As CPerCollection
        Get
            ' The first read loads every CCondominio element; a collection assigned through the
            ' setter replaces it, and assigning Nothing makes the next read load again.
            If mCondomini Is Nothing Then
                mCondomini = New CPerCollection(True, Me, MainDB)
                mCondomini.CaricaElementi(GetType(CCondominio))
            End If
            Return mCondomini
        End Get
        Set(ByVal value As CPerCollection)
            mCondomini = value
        End Set
    End Property
    ''' <summary>
    ''' Gives a result only when exactly one condominium is loaded; with zero or with two or more it
    ''' returns Nothing.
    ''' </summary>
    Public Function GetCondominio() As CCondominio
        If Condomini.Count = 1 Then
            Return Condomini(0)
        Else
            Return Nothing
        End If
    End Function
    Public Property EscludiTerminate As Boolean
        Get
            Return getCampo("Escludi_Terminate").GetControlValueBooleanoValido
        End Get
        Set(ByVal value As Boolean)
            getCampo("Escludi_Terminate").AsBoolean = value
        End Set
    End Property
    ''' <summary>
    ''' Appends the script name to the base URL, so a base of "X" gives "X/scaricadati.php"; an
    ''' empty base gives an empty result.
    ''' </summary>
    Public Function GetURL_ScaricaDati() As String
        Dim lUrl$
        lUrl = MainGestoreMisterDoc.GetURL_Base
        If lUrl <> "" Then
            Return lUrl & "/scaricadati.php"
        Else
            Return ""
        End If
    End Function
    Public Property DataInizio() As Date
        Get
            Return getCampo("Data_Inizio").GetControlValueValido(, True)
        End Get
        Set(ByVal value As Date)
            getCampo("Data_Inizio").AsDateTime = value
        End Set
    End Property
    Public Property DataFine() As Date
        Get
            Return getCampo("Data_Fine").GetControlValueValido(, True)
        End Get
        Set(ByVal value As Date)
            getCampo("Data_Fine").AsDateTime = value
        End Set
    End Property
    ''' <summary>
    ''' Builds a new collection from every group's request list and sorts it according to
    ''' pOrdinamento; the requests themselves are not copied.
    ''' </summary>
    Public Function GetRichieste(ByVal pApplicaFiltriAggiuntiviStatoRichieste As Boolean, ByVal pAccettaSempreSeGruppoBloccato As Boolean, ByVal pOrdinamento As eTipoOrdinamento) As CPerCollection
        Dim lColl As CPerCollection
        Dim lGruppo As CMisterDoc_GruppoSuSito

        lColl = New CPerCollection(True, Nothing, MainDB)
        lColl.CaricaElementi(GetType(CMisterDoc_RichiestaSuSito))

        ' Each group filters its own requests, so the filter flags are passed through unchanged.
        For Each lGruppo In Me.Gruppi
            lColl.AggiungiSottoCollezione(lGruppo.GetRichieste(pApplicaFiltriAggiuntiviStatoRichieste, pAccettaSempreSeGruppoBloccato), True, False, , True)
        Next

        ' Each ordering sorts on a calculated field; any other value keeps insertion order,
        ' meaning groups in Gruppi order and requests in their order within each group.
        If pOrdinamento = eTipoOrdinamento.eTO_Raggruppamento Then
            lColl.Sort(New CPerElementItemComparer("Calc_GruppoCondominio", SortOrder.Ascending, eCPerElementCompareType.Testo, True))
        ElseIf pOrdinamento = eTipoOrdinamento.eTO_Data Then
            lColl.Sort(New CPerElementItemComparer("Calc_DataRichiesta", SortOrder.Descending, eCPerElementCompareType.Data, True))
        ElseIf pOrdinamento = eTipoOrdinamento.eTO_Documento Then
            lColl.Sort(New CPerElementItemComparer("Calc_Tipo", SortOrder.Ascending, eCPerElementCompareType.Testo, True))
        ElseIf pOrdinamento = eTipoOrdinamento.eTO_NumeroRiferimento Then
            lColl.Sort(New CPerElementItemComparer("Calc_GruppoRichiesta", SortOrder.Descending, eCPerElementCompareType.Testo, True))
        End If
        Return lColl
    End Function
    ''' <summary>
    ''' Example: "03|a#*#b|c" becomes {"03", "a" &amp; CRLF &amp; "b", "c"}; the marker is replaced
    ''' first, so it is never split apart.
    ''' </summary>
    Public Function SplitDati(ByVal pLinea As String) As String()
        Dim lLinea$
        lLinea = pLinea
        ' While debugging, execution halts on a line that still ends with a carriage return.
        If MainController.IsDebugging AndAlso (lLinea.EndsWith(vbCr) Or lLinea.EndsWith(vbCrLf)) Then
            Stop
        End If
        lLinea = lLinea.Replace(cSOSTITUTO_A_CAPO, vbCrLf)
        Return lLinea.Split(cSEPARATORE)
    End Function
    ''' <summary>
    ''' Returns True only when the header code is "00" and the whole file parses without an
    ''' unexpected group code or an exception; on every other outcome the groups are emptied before
    ''' returning.
    ''' </summary>
    Public Function ScaricaRichieste() As Boolean
        Dim lStream As System.IO.StreamReader = Nothing
        Dim lAzione$
        Dim lLinea$
        Dim lMessaggio As CMessaggio
        Dim lGruppo As CMisterDoc_GruppoSuSito
        Dim lRichiesta As CMisterDoc_RichiestaSuSito
        Dim lDoc As CMisterDoc_Documento
        Dim lDati$()


        Dim lTipoDato$, lValoreDato$
        Dim lNumeroDocumenti%
        Dim lProgresso As New CProgressoOperazione
        Dim lPathDati$, lPath$

        lPath = "MisterDoc"
        ' The response is saved to a fixed file in the service folder and replaced on each run.
        lPathDati = MainGestoreMisterDoc.GetCartella() & "\Leggi_dati.txt"
        ' If the licence check fails, nothing is downloaded, the result keeps its default False
        ' and Gruppi is cleared at the end.
        If MainGestoreMisterDoc.VerificaLicenza() Then
            Try
                ' Cleared first so groups from a previous download are not mixed with the new
                ' ones.
                Me.Gruppi.Clear()
                lAzione = GetURL_ScaricaDati() & "?" & WEB_StringaLogin(Nothing)
                ' An unset Date equals Nothing, so a filter is sent only when the date was set,
                ' formatted as four-digit year, two-digit month and two-digit day.
                If DataInizio <> Nothing Then lAzione &= "&datainsinizio=" & Format(DataInizio, "yyyy-MM-dd")
                If DataFine <> Nothing Then lAzione &= "&datainsfine=" & Format(DataFine, "yyyy-MM-dd")
                'Lettura da file
                If My.Computer.FileSystem.FileExists(lPathDati) Then My.Computer.FileSystem.DeleteFile(lPathDati)
                ' Any previous file is deleted first, so the existence check below reflects only
                ' this download. The arguments are an empty user and password, a progress dialog
                ' shown, a 100000 ms connection timeout and overwrite allowed.
                My.Computer.Network.DownloadFile(lAzione, lPathDati, "", "", True, 100000, True)
                If My.Computer.FileSystem.FileExists(lPathDati) Then
                    Dim lLen%, lLetti%
                    ' The file length is the upper bound for the progress bar.
                    lLen = My.Computer.FileSystem.GetFileInfo(lPathDati).Length
                    lLetti = 0
                    lProgresso.Inizializza(True, 0, lLen)
                    lStream = New System.IO.StreamReader(lPathDati)
                    lLinea = lStream.ReadLine
                    ' lLetti adds up the characters of each line read, without the terminators
                    ' that ReadLine strips.
                    If lLinea IsNot Nothing Then lLetti = lLetti + lLinea.Length
                    lDati = SplitDati(lLinea)
                    ' The first field of the first line must be "00"; any other code is logged as
                    ' a warning and the result is False.
                    If lDati(0) = "00" Then
                        ' Set provisionally; the branches below set it back to False on an
                        ' unexpected code or an exception.
                        ScaricaRichieste = True
                        lLinea = lStream.ReadLine
                        If lLinea IsNot Nothing Then lLetti = lLetti + lLinea.Length
                        ' Each pass expects the current line to be a "01" group row; the inner
                        ' loops stop on the first line they cannot use and leave it in lLinea for
                        ' this loop to examine next.
                        While lLinea IsNot Nothing
                            lDati = SplitDati(lLinea)
                            If lDati(0) = "01" Then
                                Dim lCF$
                                lGruppo = Gruppi.AggiungiNuovo
                                ' Group fields by position: 1 date, 3 download flag, 4 tax code, 5
                                ' invoice number, 6 year, 7 invoice date, 8 total, 9 and 10 VAT
                                ' amount and rate, 11 and 12 RA amount and rate, 13 paid flag, 14
                                ' group id.
                                lGruppo.Data = FormattaData(CSV_LeggiCampoData(lDati(1)), eTipoFormatoData.eTFD_Italiano)
                                lCF = lDati(4)
                                ' "-1" means the site has no tax code for the group; otherwise the
                                ' condominium is looked up by its "CF" field.
                                If lCF = "-1" Then
                                    lGruppo.CFCondominioSuSito = ""
                                    lGruppo.LinkCondominio = Nothing
                                Else
                                    lGruppo.CFCondominioSuSito = lCF
                                    lGruppo.LinkCondominio = MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", lCF)
                                End If
                                ' Text fields go into typed properties through implicit
                                ' conversion, so a value that cannot be converted raises an
                                ' exception that the Catch below handles.
                                lGruppo.IdGruppo = lDati(14)
                                lGruppo.Download = lDati(3)
                                lGruppo.NumeroFattura = lDati(5)
                                lGruppo.AnnoFattura = lDati(6)
                                lGruppo.DataFattura = CSV_LeggiCampoData(lDati(7))

                                lGruppo.TotaleFattura = lDati(8)
                                lGruppo.ImportoIVA = lDati(9)
                                lGruppo.PercentualeIVA = lDati(10)
                                lGruppo.ImportoRA = lDati(11)
                                lGruppo.PercentualeRA = lDati(12)
                                lGruppo.Pagata = lDati(13)

                                lLinea = lStream.ReadLine
                                If lLinea IsNot Nothing Then lLetti = lLetti + lLinea.Length
                                ' Reads the requests of the current group and stops at the first
                                ' line that is not "02", for example the next "01".
                                While lLinea IsNot Nothing
                                    lDati = SplitDati(lLinea)
                                    If lDati(0) = "02" Then
                                        ' The service code picks the request subclass; an unknown
                                        ' code gets the base class and halts while debugging.
                                        Select Case MainGestoreMisterDoc.GetEnumServizio(lDati(1))
                                            Case eTipoServizioMisterDoc.VisuraFabbricato
                                                lRichiesta = New CMisterDoc_RichiestaSuSito_VisuraFabbricato
                                            Case eTipoServizioMisterDoc.VisuraUI
                                                lRichiesta = New CMisterDoc_RichiestaSuSito_VisuraUI
                                            Case eTipoServizioMisterDoc.ControlloResidenza
                                                lRichiesta = New CMisterDoc_RichiestaSuSito_ControlloResidenza
                                            Case eTipoServizioMisterDoc.DURC
                                                lRichiesta = New CMisterDoc_RichiestaSuSito_DURC
                                            Case eTipoServizioMisterDoc.VisuraCameraleSemplice
                                                lRichiesta = New CMisterDoc_RichiestaSuSito_VisuraAzienda
                                            Case eTipoServizioMisterDoc.VisuraCatastaleNazionale
                                                lRichiesta = New CMisterDoc_RichiestaSuSito_ImmobiliNominativo
                                            Case eTipoServizioMisterDoc.VerificaRegistroAnagrafe
                                                lRichiesta = New CMisterDoc_RichiestaSuSito_VerificaRegistroAnagrafe
                                            Case Else
                                                lRichiesta = New CMisterDoc_RichiestaSuSito
                                                If MainController.IsDebugging Then Stop
                                        End Select
                                        ' The request is added to the group before it reads its
                                        ' own fields from the row.
                                        lGruppo.Richieste.AggiungiNuovo(lRichiesta)
                                        lRichiesta.InizializzaDaDatiSito(lDati)
                                        lLinea = lStream.ReadLine
                                        If lLinea IsNot Nothing Then lLetti = lLetti + lLinea.Length
                                        ' Reset per request, so the "new documents" count covers
                                        ' only this request's "03" rows.
                                        lNumeroDocumenti = 0
                                        While lLinea IsNot Nothing
                                            ' Progress is updated only inside the document loop,
                                            ' once per line examined there.
                                            lProgresso.Aggiorna(lLetti, "Collegamento al sito", "Letti " & lLetti & " bytes su " & lLen)
                                            lDati = SplitDati(lLinea)
                                            If lDati(0) = "03" Then
                                                lDoc = lRichiesta.Documenti.AggiungiNuovo
                                                lDoc.InizializzaDaRigaTestoOnline(lDati)
                                                ' A document counts as new when the request has no
                                                ' attachment for its service type with the
                                                ' document's web id.
                                                If Not AssignedAndSet(lRichiesta.GetAllegato(MainGestoreMisterDoc.GetEnumServizio(lRichiesta.LinkTipo.Valore), lDoc.IdWeb)) Then
                                                    lDoc.Nuovo = True
                                                    ' A request that was not yet synchronised and whose
                                                    ' state is past InAttesaDiSincronizzazione is marked
                                                    ' as having new data.
                                                    If lRichiesta.GiàSincronizzato = False AndAlso lRichiesta.Stato > eMisterDoc_StatoRisposta.InAttesaDiSincronizzazione Then lRichiesta.Stato = eMisterDoc_StatoRisposta.DisponibiliNuoviDati
                                                    lNumeroDocumenti += 1
                                                End If
                                                lLinea = lStream.ReadLine
                                                If lLinea IsNot Nothing Then lLetti = lLetti + lLinea.Length
                                            Else
                                                Exit While
                                            End If
                                        End While
                                        ' Example: three new documents append "Nuovi documenti
                                        ' (3)" to any existing description.
                                        If lNumeroDocumenti > 0 Then lRichiesta.DescrizioneNuoviDati = Txt_ConcatenaStringa(lRichiesta.DescrizioneNuoviDati, "Nuovi documenti (" & lNumeroDocumenti & ")")
                                        ' When the request's group does not allow download, a
                                        ' request whose state is past InAttesaDiSincronizzazione
                                        ' becomes DownloadBloccato, overriding
                                        ' DisponibiliNuoviDati.
                                        If lRichiesta.Stato > eMisterDoc_StatoRisposta.InAttesaDiSincronizzazione AndAlso lRichiesta.LinkGruppo.Download = False Then lRichiesta.Stato = eMisterDoc_StatoRisposta.DownloadBloccato
                                    Else
                                        Exit While
                                    End If
                                End While

                            Else
                                ' Any code other than "01" where a group is expected stops
                                ' parsing: a warning is logged, the result is False, and Exit Try
                                ' skips to the stream close.
                                lMessaggio = New CMessaggio(My.Resources.Lvw_Warning16, "Prevista la riga con il gruppo delle richieste ma è stata ricevuta una riga con codice (" & lDati(0) & ") nei dati collegati al servizio")
                                lMessaggio.Gruppo = lPath
                                MainGestoreMisterDoc.LOG.Add(lMessaggio)
                                ScaricaRichieste = False
                                Exit Try
                            End If
                        End While
                    Else
                        lMessaggio = New CMessaggio(My.Resources.Lvw_Warning16, "Il server è stato contattato ma il codice di risposta non è quello corretto (codice ricevuto " & lDati(0) & ")")
                        lMessaggio.Gruppo = lPath
                        MainGestoreMisterDoc.LOG.Add(lMessaggio)
                        ScaricaRichieste = False
                    End If
                Else
                    lMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile scaricare i dati relativi al servizio...")
                    lMessaggio.Gruppo = lPath
                    MainGestoreMisterDoc.LOG.Add(lMessaggio)
                    ScaricaRichieste = False
                End If
            Catch ex As Exception
                ' Any exception, including a failed conversion or a row with too few fields, logs
                ' a general error and then the exception message as a second entry.
                lMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Errore durante la lettura dei dati del servizio")
                lMessaggio.Gruppo = lPath
                MainGestoreMisterDoc.LOG.Add(lMessaggio)
                lMessaggio = New CMessaggio(, "- " & ex.Message)
                lMessaggio.Gruppo = lPath
                MainGestoreMisterDoc.LOG.Add(lMessaggio)
                ScaricaRichieste = False
            End Try
            ' Reached after the Try on every path inside the licence branch, so an open reader is
            ' always closed.
            If Assigned(lStream) Then lStream.Close()

        End If
        lProgresso.Termina()
        ' On failure any groups parsed so far are discarded, so a failed download never leaves a
        ' partial tree.
        If Not ScaricaRichieste Then Me.Gruppi.Clear()
    End Function

    Public Property LinkCondominio() As CCondominio
        Get
            Return CType(getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(ByVal value As CCondominio)
            CType(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Empty override: closing the form does nothing for this element.
    ''' </summary>
    Public Overrides Sub DoChiudiMaschera(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)
    End Sub

    ''' <summary>
    ''' Cancelling just closes the form that shows this element.
    ''' </summary>
    Public Overrides Sub Annulla(ByVal vSender As Object)
        MainController.ChiudiForm(Me)
    End Sub

    ''' <summary>
    ''' Registers the "Gruppi" detail: group rows whose Id_Stato_Richieste equals this element's Id.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim lSender As CPerCollDetails
        Dim lJoins As CPerListaJoins

        MyBase.DoLoadDetails(vSender)

        lSender = vSender

        lJoins = New CPerListaJoins
        lJoins.Add(New CPerJoin("Id_Stato_Richieste", getCampo("Id")))

        lSender.AggiungiDettagli(0, 0, GetType(CMisterDoc_GruppoSuSito), lJoins, "Gruppi")
    End Sub


    ''' <summary>
    ''' Loaded on first call from the detail registered in DoLoadDetails and cached in mGruppi
    ''' afterwards.
    ''' </summary>
    Public Function Gruppi() As CPerCollection
        If Not Assigned(mGruppi) Then
            ElencoDettagli.CaricaDalNome(mGruppi, "Gruppi")
        End If
        Return mGruppi
    End Function

End Class


''' <summary>
''' One downloaded group of requests, carrying the invoice data from its "01" row and a lazily
''' loaded list of its requests.
''' </summary>
Public Class CMisterDoc_GruppoSuSito
    Inherits CVirtualElement

    Private mRichieste As CPerDetails
    Public Sub New()
        ' Id_Stato_Richieste links the group back to its parent and is the field the parent's
        ' "Gruppi" join matches on.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Stato_Richieste", PerFieldType.ftInteger, GetType(CMisterDoc_RichiesteSuSito), , 0, False, , 0)
        ElencoCampi.CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, , , True, Date.MinValue)
        ElencoCampi.CreaEAggiungiCampo("Download", PerFieldType.ftBoolean, , , True, False)

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), , 0, False, , 0)
        ElencoCampi.CreaEAggiungiCampo("CF_Condominio_Su_Sito", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing)
        ElencoCampi.CreaEAggiungiCampo("Numero_Fattura", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing)
        ElencoCampi.CreaEAggiungiCampo("Anno_Fattura", PerFieldType.ftInteger, , , True, 0)
        ElencoCampi.CreaEAggiungiCampo("Data_Fattura", PerFieldType.ftDateTime, , , True, Date.MinValue)
        ElencoCampi.CreaEAggiungiCampo("Importo_IVA", PerFieldType.ftCurrency, , , True, 0)
        ElencoCampi.CreaEAggiungiCampo("Percentuale_IVA", PerFieldType.ftCurrency, , , True, 0)
        ElencoCampi.CreaEAggiungiCampo("Importo_RA", PerFieldType.ftCurrency, , , True, 0)
        ElencoCampi.CreaEAggiungiCampo("Percentuale_RA", PerFieldType.ftCurrency, , , True, 0)
        ElencoCampi.CreaEAggiungiCampo("Totale_Fattura", PerFieldType.ftCurrency, , , True, 0)
        ElencoCampi.CreaEAggiungiCampo("Pagata", PerFieldType.ftBoolean, , , True, False)
        ElencoCampi.CreaEAggiungiCampo("Id_Gruppo", PerFieldType.ftInteger, , , True, 0)
    End Sub
    ''' <summary>
    ''' Registers the "Richieste" detail, joining requests on Id_Gruppo to this group's Id.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim lSender As CPerCollDetails
        Dim lJoins As CPerListaJoins

        MyBase.DoLoadDetails(vSender)

        lSender = vSender

        lJoins = New CPerListaJoins
        lJoins.Add(New CPerJoin("Id_Gruppo", getCampo("Id")))

        lSender.AggiungiDettagli(0, 0, GetType(CMisterDoc_RichiestaSuSito), lJoins, "Richieste")
    End Sub

    ''' <summary>
    ''' Loaded on first call from the "Richieste" detail and cached in mRichieste afterwards.
    ''' </summary>
    Public Function Richieste() As CPerCollection
        If Not Assigned(mRichieste) Then
            ElencoDettagli.CaricaDalNome(mRichieste, "Richieste")
        End If
        Return mRichieste
    End Function

    ''' <summary>
    ''' Returns a new collection; with pApplicaFiltriAggiuntiviStatoRichieste False it holds every
    ''' request, otherwise only those for which VerificaFiltriStatoRichieste, given
    ''' pAccettaSempreSeGruppoBloccato, returns True.
    ''' </summary>
    Public Function GetRichieste(ByVal pApplicaFiltriAggiuntiviStatoRichieste As Boolean, ByVal pAccettaSempreSeGruppoBloccato As Boolean) As CPerCollection
        Dim lColl As CPerCollection
        Dim lRichiesta As CMisterDoc_RichiestaSuSito

        lColl = New CPerCollection(True, Nothing, MainDB)
        lColl.CaricaElementi(GetType(CMisterDoc_RichiestaSuSito))

        For Each lRichiesta In Me.Richieste
            If pApplicaFiltriAggiuntiviStatoRichieste = False OrElse lRichiesta.VerificaFiltriStatoRichieste(pAccettaSempreSeGruppoBloccato) Then
                lColl.AggiungiNuovo(lRichiesta)
            End If
        Next
        Return lColl
    End Function

    ''' <summary>
    ''' Read by ScaricaRichieste after a group's requests are parsed; False turns pending requests
    ''' into DownloadBloccato.
    ''' </summary>
    Public Property Download() As Boolean
        Get
            Return getCampo("Download").GetControlValueBooleanoValido
        End Get
        Set(ByVal value As Boolean)
            getCampo("Download").AsBoolean = value
        End Set
    End Property
    Public Property Pagata() As Boolean
        Get
            Return getCampo("Pagata").GetControlValueBooleanoValido
        End Get
        Set(ByVal value As Boolean)
            getCampo("Pagata").AsBoolean = value
        End Set
    End Property
    Public Property IdGruppo() As Integer
        Get
            Return getCampo("Id_Gruppo").GetControlValueValido(, True)
        End Get
        Set(ByVal value As Integer)
            getCampo("Id_Gruppo").AsInteger = value
        End Set
    End Property
    ''' <summary>
    ''' Empty when the site sent "-1" for the group's tax code.
    ''' </summary>
    Public Property CFCondominioSuSito() As String
        Get
            Return getCampo("CF_Condominio_Su_Sito").AsString
        End Get
        Set(ByVal value As String)
            getCampo("CF_Condominio_Su_Sito").AsString = value
        End Set
    End Property
    Public Property DataFattura() As Date
        Get
            Return getCampo("Data_Fattura").AsDateTime
        End Get
        Set(ByVal value As Date)
            getCampo("Data_Fattura").AsDateTime = value
        End Set
    End Property
    Public Property NumeroFattura() As String
        Get
            Return getCampo("Numero_Fattura").AsString
        End Get
        Set(ByVal value As String)
            getCampo("Numero_Fattura").AsString = value
        End Set
    End Property
    Public Property AnnoFattura() As Integer
        Get
            Return getCampo("Anno_Fattura").AsInteger
        End Get
        Set(ByVal value As Integer)
            getCampo("Anno_Fattura").AsInteger = value
        End Set
    End Property
    Public Property ImportoIVA() As Decimal
        Get
            Return getCampo("Importo_IVA").AsCurrency
        End Get
        Set(ByVal value As Decimal)
            getCampo("Importo_IVA").AsCurrency = value
        End Set
    End Property
    Public Property PercentualeIVA() As Decimal
        Get
            Return getCampo("Percentuale_IVA").AsCurrency
        End Get
        Set(ByVal value As Decimal)
            getCampo("Percentuale_IVA").AsCurrency = value
        End Set
    End Property
    Public Property ImportoRA() As Decimal
        Get
            Return getCampo("Importo_RA").AsCurrency
        End Get
        Set(ByVal value As Decimal)
            getCampo("Importo_RA").AsCurrency = value
        End Set
    End Property
    Public Property PercentualeRA() As Decimal
        Get
            Return getCampo("Percentuale_RA").AsCurrency
        End Get
        Set(ByVal value As Decimal)
            getCampo("Percentuale_RA").AsCurrency = value
        End Set
    End Property
    Public Property TotaleFattura() As Decimal
        Get
            Return getCampo("Totale_Fattura").AsCurrency
        End Get
        Set(ByVal value As Decimal)
            getCampo("Totale_Fattura").AsCurrency = value
        End Set
    End Property
    Public Property TipoFatturazione() As eMisterDoc_TipoFatturazione
        Get
            Return getCampo("Tipo_Fatturazione").AsInteger
        End Get
        Set(ByVal value As eMisterDoc_TipoFatturazione)
            getCampo("Tipo_Fatturazione").AsInteger = value
        End Set
    End Property
    Public Property LinkStatoRichieste() As CMisterDoc_RichiesteSuSito
        Get
            Return CType(getCampo("Id_Stato_Richieste"), CPerLinkField).LinkedElement
        End Get
        Set(ByVal value As CMisterDoc_RichiesteSuSito)
            CType(getCampo("Id_Stato_Richieste"), CPerLinkField).LinkedElement = value
        End Set
    End Property
    Public Property LinkCondominio() As CCondominio
        Get
            Return CType(getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(ByVal value As CCondominio)
            CType(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property
    Public Property Data() As Date
        Get
            Return getCampo("Data").AsDateTime
        End Get
        Set(ByVal value As Date)
            getCampo("Data").AsDateTime = value

        End Set
    End Property
End Class
