' Defines a stored distribution rule that belongs to one exercise (Esercizio), can be tied to a
' meter (Contatore), and owns detail rows that each give a share (Quota) to a sub-chapter. The
' constructor declares the stored fields and the SQL filters for the meter picker.
' DoCreaCampiNonPersistenti creates the calculated fields, and DoAssegnaEventiACampi then connects
' each one to the Calcola... method that fills it. DoLoadDetails registers the detail collection
' joined on the rule's Id, and the Dettagli property loads that collection. ClonaInNuovoEsercizio
' copies a rule and its details into another exercise, matching each detail's sub-chapter by name
' and code, and writes every outcome to a message log.
Imports TalleRio.CFieldEventManager

Public Class CRegolaDiRipartizione
    Inherits CPerElement

    ''' <summary>
    ''' Backing store for the detail rows. It is read only in the Dettagli getter, which passes it
    ''' to ElencoDettagli.Carica on every access.
    ''' </summary>
    Private fCollDettagli As CPerDetails
    ''' <summary>
    ''' Prefix placed in front of display texts when the data fails IsDatiCoerenti. The detail class
    ''' uses the same constant, so rules and detail rows mark faulty data the same way.
    ''' </summary>
    Public Const cTESTO_ERRORE As String = "* errore *"

    Public Sub New()
        DescrizioneTabella = "Regole di ripartizione"
        NomeTabella = "RegoleDiRipartizione"

        NomeSingolo = "Regola di ripartizione"
        NomeSequence = "Seq" & NomeTabella

        ' The exercise link field is kept in a variable because the meter filter below takes its
        ' value from it.
        Dim vCampoLinakEs As CPerField = ElencoCampi.CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio))

        ElencoCampi.CreaEAggiungiCampo("Nome", PerFieldType.ftString)
        ElencoCampi.CreaEAggiungiCampo("Codice_Flusso", PerFieldType.ftString, , , True)

        ' Filtro il campo linker contatore per condominio
        Dim vFiltri As New CPerListaFiltriSql
        ' The first filter limits Esercizi to the row whose Id equals this rule's Id_Esercizio
        ' (the field passed as last argument). The second keeps only meters whose condominium
        ' matches that exercise's condominium, so the meter picker lists meters of the rule's own
        ' condominium. SelectDistinctEsercizio also looks up this filter by its name,
        ' FiltroEsercizio.
        Dim vFilter = New CPerFiltro("Esercizi", "Id", " = ", "", True, , "FiltroEsercizio", vCampoLinakEs)

        vFiltri.Add(vFilter)
        vFilter = New CPerFiltro("Contatori", "Id_Condominio", " = ", "Esercizi.Id_Condominio", True, , "FiltroCondominio")
        vFiltri.Add(vFilter)

        ' The meter link is optional: the handlers that use LinkContatore test it with
        ' AssignedAndSet before reading it.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Contatore", PerFieldType.ftInteger, GetType(CContatore), , 0, True, , , , vFiltri)

    End Sub

    Public Overrides Function GetParserGeCoOnline() As eGecoonline_TipoDatoParser
        Return eGecoonline_TipoDatoParser.RegolaRipartizione
    End Function

    ''' <summary>
    ''' Each name created here must match a getCampo lookup in DoAssegnaEventiACampi, which attaches
    ''' the handlers after this runs.
    ''' </summary>
    Public Overrides Sub DoCreaCampiNonPersistenti(vSender As Object)
        MyBase.DoCreaCampiNonPersistenti(vSender)

        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_NumeroDettagli")

        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Esercizio")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_EsercizioBreve")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_DescrizioneUtenza")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Condominio")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_NumeroUtenza")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Nome")

        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_DescrizioneCodiceFlusso")

    End Sub

    ''' <summary>
    ''' Each calculated field gets the method that computes its value. Calc_Esercizio also gets
    ''' SelectDistinctEsercizio, which supplies the SQL for its list of distinct values.
    ''' </summary>
    Public Overrides Sub DoAssegnaEventiACampi(vSender As Object)
        MyBase.DoAssegnaEventiACampi(vSender)

        ElencoCampiNonPersistenti.getCampo("Calc_NumeroDettagli").EventManager.OnCalcolaCampo = AddressOf CalcolaNumeroDettagli

        Dim vCampoSelect As CField
        vCampoSelect = ElencoCampiNonPersistenti.getCampo("Calc_Esercizio")
        vCampoSelect.EventManager.OnCalcolaCampo = AddressOf CalcolaEsercizio
        vCampoSelect.EventManager.OnGetSelectDistinctGruppo = AddressOf SelectDistinctEsercizio
        ElencoCampiNonPersistenti.getCampo("Calc_EsercizioBreve").EventManager.OnCalcolaCampo = AddressOf CalcolaEsercizioBreve

        ElencoCampiNonPersistenti.getCampo("Calc_DescrizioneUtenza").EventManager.OnCalcolaCampo = AddressOf CalcolaDescrizioneUtenza

        ElencoCampiNonPersistenti.getCampo("Calc_Condominio").EventManager.OnCalcolaCampo = AddressOf CalcolaCondominio

        ElencoCampiNonPersistenti.getCampo("Calc_NumeroUtenza").EventManager.OnCalcolaCampo = AddressOf CalcolaNumeroUtenza
        ElencoCampiNonPersistenti.getCampo("Calc_Nome").EventManager.OnCalcolaCampo = AddressOf CalcolaNome
        ElencoCampiNonPersistenti.getCampo("Calc_DescrizioneCodiceFlusso").EventManager.OnCalcolaCampo = AddressOf CalcolaDescrizioneCodiceFlusso

    End Sub


    ''' <summary>
    ''' Returns a copy of this rule linked to pEsercizioDestinazione. It returns Nothing when the
    ''' name is already taken and duplication is not allowed, or when any detail fails. pLog gets
    ''' one header entry for the rule, plus one entry for each failing detail.
    ''' </summary>
    Public Function ClonaInNuovoEsercizio(pEsercizioDestinazione As CEsercizio, pCapitoliDisponibili As CPerCollection, pLog As List(Of CMessaggio), Optional ByRef pDuplicaAncheSeGiàPresente As Boolean = False) As CRegolaDiRipartizione
        Dim vRet As CRegolaDiRipartizione = Nothing

        Dim vErrore As Boolean
        Dim vRDR_Dettaglio As CRegolaDiRipartizione_Dettaglio
        Dim vNuovoRDR_Dettaglio As CRegolaDiRipartizione_Dettaglio

        Dim vLogItem As CMessaggio
        Dim vLogItemDettaglio As CMessaggio
        Dim vCollAppoggio As CPerCollection
        Dim vNewNome As String
        Dim vCapitolo As CCapitolo
        Dim vSottocapitolo As CSottocapitolo
        Dim vContSottocap As Integer
        Dim vNewSottocapitolo As CSottocapitolo
        Dim vRiferimentoStringa As String

        Dim vIcona As Image = Nothing
        vLogItem = New CMessaggio(vIcona, "", "", "", False)
        vIcona = Nothing
        vLogItemDettaglio = New CMessaggio(vIcona, "", "", "", False)
        vErrore = False

        vNewNome = Nome
        vLogItem.Icona = My.Resources.Lvw_Ok16
        vLogItem.Gruppo = "REGOLE DI RIPARTIZIONE"
        vLogItem.Testo = "Duplicazione regola " & vNewNome
        ' The header is added before the outcome is known. Later changes to vLogItem's icon and
        ' text then mark the final status: warning for a skipped rule, error for a failed copy.
        pLog.Add(vLogItem)

        ' Controllo se esiste già in collection
        vCollAppoggio = pEsercizioDestinazione.RegoleDiRipartizione.TrovaDalValoreDelCampo("Nome", Nome, "", True)
        ' With duplication allowed, a counter is appended until the name is free. For example, if
        ' 'Acqua' and 'Acqua (1)' both exist, the copy is named 'Acqua (2)'.
        If vCollAppoggio.Count > 0 Then
            If pDuplicaAncheSeGiàPresente Then
                Dim vCount As Integer = 0
                Do
                    vCount += 1
                    vNewNome = Nome & " (" & vCount & ")"
                Loop While pEsercizioDestinazione.RegoleDiRipartizione.TrovaDalValoreDelCampo("Nome", vNewNome, "", True).Count <> 0
            Else
                ' Without permission to duplicate, the function returns Nothing before creating
                ' anything.
                vLogItem.Icona = My.Resources.Lvw_Warning16
                vLogItem.Testo &= " non eseguita: la regola esiste già"
                Return vRet
            End If
        End If

        ' From here on, vErrore collects failures instead of returning early. This way each faulty
        ' detail gets its own log line before the result is thrown away at the end.
        If Not vErrore AndAlso vRet Is Nothing Then
            ' Creo il nuovo elemento e aggiungo eventuale modifica
            vRet = New CRegolaDiRipartizione
            ' vRet is passed to Clona as the target. Its name and exercise link are then set for
            ' the destination.
            Me.Clona(, vRet)
            vRet.Nome = vNewNome
            vRet.LinkEsercizio = pEsercizioDestinazione

            ' Ora aggiungo i dettagli copiando le chiavi e testando i riferimenti ai sottocapitoli
            ' 1. creo nuovi dettagli (ma senza linkarli) e controllo i campi chiave
            For Each vRDR_Dettaglio In Dettagli
                ' Only details that pass IsDatiCoerenti are copied into the new rule.
                ' InizializzaCampiNonPersistenti reads the parent rule's exercise, so it is called
                ' only after the clone has been added to vRet.Dettagli.
                If vRDR_Dettaglio.IsDatiCoerenti Then
                    vNuovoRDR_Dettaglio = New CRegolaDiRipartizione_Dettaglio
                    vRDR_Dettaglio.Clona(, vNuovoRDR_Dettaglio)
                    vRet.Dettagli.AggiungiNuovo(vNuovoRDR_Dettaglio, , , True, , True)
                    vNuovoRDR_Dettaglio.InizializzaCampiNonPersistenti()
                Else
                    ' Controllo fallito: elemento non nuovo e campo visibile vuoto!
                    vIcona = Nothing
                    vLogItemDettaglio = New CMessaggio(vIcona, "", "", "", False)
                    vLogItemDettaglio.Gruppo = "REGOLE DI RIPARTIZIONE"
                    vLogItemDettaglio.Icona = My.Resources.Lvw_Errore16
                    ' CalcolaRiferimento fills vRiferimentoStringa through its ByRef argument with
                    ' the sub-chapter reference text.
                    vRDR_Dettaglio.CalcolaRiferimento(vRiferimentoStringa)
                    vLogItemDettaglio.Testo = vRiferimentoStringa & ": impostazioni non corrette..."
                    pLog.Add(vLogItemDettaglio)
                    vErrore = True
                End If
            Next

            ' 2. ricostruisco i riferimenti ai sottocapitoli
            For Each vRDR_Dettaglio In Dettagli
                vNewSottocapitolo = Nothing
                If Not AssignedAndSet(vRDR_Dettaglio.LinkSottocapitolo) Then
                    ' Il collegamento non c'è: messaggio di errore
                    vIcona = Nothing
                    vLogItemDettaglio = New CMessaggio(vIcona, "", "", "", False)
                    vLogItemDettaglio.Gruppo = "REGOLE DI RIPARTIZIONE"
                    vLogItemDettaglio.Icona = My.Resources.Lvw_Errore16
                    vRDR_Dettaglio.CalcolaRiferimento(vRiferimentoStringa)
                    vLogItemDettaglio.Testo = " - il dettaglio della regola non collegato ad un sottocapitolo (" & vRiferimentoStringa & ")..."
                    pLog.Add(vLogItemDettaglio)
                    vErrore = True
                Else
                    ' Rimango nella precedente collection e lancio il filtro
                    vCollAppoggio = vRet.Dettagli.TrovaDalValoreDelCampo("Id_Sottocapitolo", vRDR_Dettaglio.LinkSottocapitolo.Id, "", False)
                    If vCollAppoggio.Count = 0 Then
                        ' Non l'ha trovato! Ma non dovrebbe esistere questa casistica!
                        vIcona = Nothing
                        vLogItemDettaglio = New CMessaggio(vIcona, "", "", "", False)
                        vLogItemDettaglio.Gruppo = "REGOLE DI RIPARTIZIONE"
                        vLogItemDettaglio.Icona = My.Resources.Lvw_Errore16
                        vRDR_Dettaglio.CalcolaRiferimento(vRiferimentoStringa)
                        vLogItemDettaglio.Testo = " - collegamento al dettaglio " & vRiferimentoStringa & " non riuscito"
                        pLog.Add(vLogItemDettaglio)
                        vErrore = True
                    Else
                        vNuovoRDR_Dettaglio = vCollAppoggio(0)
                        ' Se il dettaglio è inconsistente, lo salto
                        If vNuovoRDR_Dettaglio.State <= PerObjectState.posCancellato Then
                            ' Cerco il sottocapitolo corrispondente tra i capitoli / sottocapitoli disponibili
                            vSottocapitolo = Nothing
                            vContSottocap = 0
                            ' A chapter qualifies when its trimmed name and code equal those of
                            ' the clone's current chapter; this comparison is case sensitive.
                            ' Inside a qualifying chapter, the first sub-chapter whose trimmed
                            ' description and code match the source sub-chapter, ignoring case, is
                            ' taken. vContSottocap counts qualifying chapters that gave a match,
                            ' at most one per chapter.
                            For Each vCapitolo In pCapitoliDisponibili
                                ' Se nome e codice del Capitolo (elemento PADRE) sono uguali, vuol dire
                                ' che il sottocapitolo che sto cercando è possibile che sia quello nel 
                                ' giusto bivio
                                If vCapitolo.Nome.Trim = vNuovoRDR_Dettaglio.LinkSottocapitolo.LinkCapitolo.Nome.Trim _
                                AndAlso vCapitolo.Codice.Trim = vNuovoRDR_Dettaglio.LinkSottocapitolo.LinkCapitolo.Codice.Trim Then
                                    For Each vSCap As CSottocapitolo In vCapitolo.Sottocapitoli
                                        If vRDR_Dettaglio.LinkSottocapitolo.Descrizione.Trim.ToLower = vSCap.Descrizione.Trim.ToLower _
                                        AndAlso vRDR_Dettaglio.LinkSottocapitolo.Codice.Trim.ToLower = vSCap.Codice.Trim.ToLower Then
                                            vSottocapitolo = vSCap
                                            vContSottocap += 1
                                            Exit For
                                        End If
                                    Next
                                End If
                            Next
                            ' Only exactly one hit links the clone. For example, two available
                            ' chapters both named 'Spese' with code '01', each holding a matching
                            ' sub-chapter, give vContSottocap = 2. That case is reported as
                            ' ambiguous rather than guessed.
                            If vContSottocap = 1 Then
                                ' Ho trovato quello giusto!
                                vNuovoRDR_Dettaglio.LinkSottocapitolo = vSottocapitolo
                            Else
                                ' Non ha trovato corrispondenze esatte
                                vLogItemDettaglio = New CMessaggio(My.Resources.Lvw_Errore16, "", "REGOLE DI RIPARTIZIONE", "", False)
                                vRDR_Dettaglio.CalcolaRiferimento(vRiferimentoStringa)
                                If vContSottocap = 0 Then
                                    vLogItemDettaglio.Testo = "- nessun sottocapitolo associato (" & vRiferimentoStringa & ")"
                                ElseIf vContSottocap > 1 Then
                                    vLogItemDettaglio.Testo = "- trovati capitoli / sottocapitoli con nome e codice uguali (" & vRiferimentoStringa & ")"
                                End If
                                pLog.Add(vLogItemDettaglio)
                                vErrore = True
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' Any logged error discards the whole copy: the header icon becomes an error and the
        ' caller receives Nothing.
        If vErrore Then
            vLogItem.Icona = My.Resources.Lvw_Errore16
            vRet = Nothing
        End If

        Return vRet

    End Function


    ''' <summary>
    ''' Adds up Quota over every row returned by Dettagli, with no Validi filter, unlike
    ''' CalcolaNumeroDettagli. A rule with no details gives 0.
    ''' </summary>
    Public Function CalcolaTotaleDettagli() As Double
        Dim vRet As Double = 0
        For Each vRipartizione_Dettaglio As CRegolaDiRipartizione_Dettaglio In Dettagli
            vRet += vRipartizione_Dettaglio.Quota
        Next
        Return vRet
    End Function


    ''' <summary>
    ''' Builds SQL that lists exercises as 'Nome_Esteso (Aperto)|Id_Esercizio=Id' or '(Chiuso)',
    ''' using GestoreDb helpers for concatenation and IF. For example, active exercise 5 named
    ''' 'Esercizio A' gives 'Esercizio A (Aperto)|Id_Esercizio=5'. When the filter list holds
    ''' FiltroEsercizio, only that exercise is listed; its value passes through Val, so a
    ''' non-numeric value becomes 0. Newest exercises come first.
    ''' </summary>
    Public Sub SelectDistinctEsercizio(ByRef vOutString As String, VFiltri As CPerListaFiltriSql)
        Dim vSql As String = ""
        vSql = "SELECT Esercizi.Nome_Esteso " & GestoreDb.SqlConcat() & GestoreDb.SqlIF("Esercizi.Attivo = 'S'", "' (Aperto)'", "' (Chiuso)'") & GestoreDb.SqlConcat() & "'|' " & GestoreDb.SqlConcat() & " 'Id_Esercizio=' " & GestoreDb.SqlConcat() & " Esercizi.Id "
        vSql &= " FROM Esercizi"

        Dim vFiltro As CPerFiltro = VFiltri.TrovaPerNome("FiltroEsercizio")
        If Assigned(vFiltro) Then
            vSql &= " WHERE Esercizi.Id = " & Val(vFiltro.Valore)
        End If
        vSql &= " Order By Esercizi.Data_Inizio DESC"
        vOutString = vSql


    End Sub

    ''' <summary>
    ''' Counts only rows returned by Validi(True). For example, three valid rows give '3 dettagli'.
    ''' </summary>
    Public Sub CalcolaNumeroDettagli(ByRef Sender As Object)
        Sender = Me.Dettagli.Validi(True).Count & " dettagli"
    End Sub

    ''' <summary>
    ''' No space is put between prefix and name, so a faulty rule named 'Acqua' shows '* errore
    ''' *Acqua'.
    ''' </summary>
    Public Sub CalcolaNome(ByRef Sender As Object)
        Sender = Me.Nome
        If Not IsDatiCoerenti() Then
            Sender = cTESTO_ERRORE & Me.Nome
        End If
    End Sub

    Public Sub CalcolaNumeroUtenza(ByRef Sender As Object)
        Sender = ""
        ' Empty when no meter is linked.
        If AssignedAndSet(LinkContatore) Then
            Sender = LinkContatore.NumeroUtenza
        End If
    End Sub

    ''' <summary>
    ''' The meter name, utility number and serial number are added only when a meter is linked. The
    ''' flow code is appended in every case, all joined with ' - ' through Txt_ConcatenaStringa.
    ''' </summary>
    Public Sub CalcolaDescrizioneUtenza(ByRef Sender As Object)
        Sender = ""
        If AssignedAndSet(LinkContatore) Then
            Sender = LinkContatore.Nome
            Sender = Txt_ConcatenaStringa(Sender, LinkContatore.NumeroUtenza, " - ")
            Sender = Txt_ConcatenaStringa(Sender, LinkContatore.Matricola, " - ")
        End If
        Sender = Txt_ConcatenaStringa(Sender, CodiceFlusso, " - ")

    End Sub

    ''' <summary>
    ''' Same pattern as CalcolaDescrizioneUtenza, but it starts from the rule's name instead of the
    ''' meter's name.
    ''' </summary>
    Public Sub CalcolaDescrizioneCodiceFlusso(ByRef Sender As Object)
        Sender = Me.Nome
        If AssignedAndSet(LinkContatore) Then
            Sender = Txt_ConcatenaStringa(Sender, LinkContatore.NumeroUtenza, " - ")
            Sender = Txt_ConcatenaStringa(Sender, LinkContatore.Matricola, " - ")
        End If
        Sender = Txt_ConcatenaStringa(Sender, CodiceFlusso, " - ")
    End Sub

    ''' <summary>
    ''' Expects LinkEsercizio and its condominium to be set; this method and the two below do not
    ''' check them.
    ''' </summary>
    Public Sub CalcolaCondominio(ByRef Sender As Object)
        Sender = LinkEsercizio.LinkCondominio.Nome
    End Sub

    ''' <summary>
    ''' Produces the same 'name (Aperto)' or 'name (Chiuso)' text as the SQL in
    ''' SelectDistinctEsercizio.
    ''' </summary>
    Public Sub CalcolaEsercizio(ByRef Sender As Object)
        Sender = LinkEsercizio.NomeEsteso & " " & IIf(LinkEsercizio.Attivo, "(Aperto)", "(Chiuso)")
    End Sub

    Public Sub CalcolaEsercizioBreve(ByRef Sender As Object)
        Sender = LinkEsercizio.Nome
    End Sub

    ''' <summary>
    ''' Registers the 'Dettagli' collection: CRegolaDiRipartizione_Dettaglio rows whose
    ''' Id_Regola_Di_Ripartizione equals this rule's Id field.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)

        Dim vColl As CPerCollDetails = vSender

        Dim vJoins As New CPerListaJoins
        Dim vJoin As CPerJoin
        vJoin = New CPerJoin("Id_Regola_Di_Ripartizione", Me.getCampo("Id"), , , )
        vJoins.Add(vJoin)

        vColl.AggiungiDettagli(1, 0, GetType(CRegolaDiRipartizione_Dettaglio), vJoins, "Dettagli", False)
    End Sub

    ''' <summary>
    ''' ElencoDettagli.Carica runs on every read before fCollDettagli is returned; whether it
    ''' reloads the rows or reuses them is decided inside Carica.
    ''' </summary>
    Public ReadOnly Property Dettagli As CPerDetails
        Get
            ElencoDettagli.Carica(fCollDettagli, GetType(CRegolaDiRipartizione_Dettaglio), True)
            Return fCollDettagli
        End Get
    End Property

    ''' <summary>
    ''' Typed access to the element linked through Id_Esercizio; assigning it changes the stored
    ''' link.
    ''' </summary>
    Public Property LinkEsercizio As CEsercizio
        Get
            Return DirectCast(DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement, CEsercizio)
        End Get
        Set(value As CEsercizio)
            DirectCast(Me.getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property
    Public Property LinkContatore As CContatore
        Get
            Return DirectCast(DirectCast(Me.getCampo("Id_Contatore"), CPerLinkField).LinkedElement, CContatore)
        End Get
        Set(value As CContatore)
            DirectCast(Me.getCampo("Id_Contatore"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Nome As String
        Get
            Return Me.getCampo("Nome").AsString
        End Get
        Set(value As String)
            Me.getCampo("Nome").AsString = value
        End Set
    End Property

    Public Property CodiceFlusso As String
        Get
            Return Me.getCampo("Codice_Flusso").AsString
        End Get
        Set(value As String)
            Me.getCampo("Codice_Flusso").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Reuses CalcolaNome, so the short description carries the same error prefix.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vTxt As String = ""
        Dim vSender As Object = vTxt
        Calcolanome(vSender)
        vTxt = vSender
        Return vTxt
    End Function

    ''' <summary>
    ''' The count uses every row, not Validi, so it can differ from the Calc_NumeroDettagli text.
    ''' </summary>
    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim vDescrizione As String = CreaDescrizioneBreve()
        vDescrizione &= " (ripartizione su " & Me.Dettagli.Count & " sottocapitoli)"
        Return vDescrizione
    End Function

    ''' <summary>
    ''' Returns True for a rule with no details, and stops at the first inconsistent detail.
    ''' </summary>
    Public Function IsDatiCoerenti() As Boolean

        For Each vRegolaDiRipartizione_Dettaglio As CRegolaDiRipartizione_Dettaglio In Me.dettagli
            If Not vRegolaDiRipartizione_Dettaglio.IsDatiCoerenti() Then
                Return False
            End If
        Next

        Return True
    End Function

End Class
