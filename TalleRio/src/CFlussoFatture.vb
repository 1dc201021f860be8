' Imports supplier invoice files, which are semicolon-separated text, into a flow record. Each
' data row becomes a detail, which is matched to a condominium, a meter and an allocation rule;
' ready details are then posted as accounting entries. The calls run in order:
' VerificaRequisitiFlusso sets the supplier link, then ImportaFile picks the file, runs the
' importer chosen by CodiceFornitoreFlusso and reports each detail's state in Log. Contabilizza
' then lets the user confirm the settings before CreaSpeseConsuntive and SalvaSpeseConsuntive
' create and persist the entries. The importers share one pattern: read the file as ISO-8859-1,
' split it on carriage returns, map columns through a per-layout index enum, pick invoice or
' credit note from the sign of the total, and record the first failed lookup in Stato. The detail
' collection and the Log list are the state every method shares, and ImportaFile clears both at
' the start of each import.
Imports TalleRio.FunzioniGlobali
Imports TalleRio.FunzioniFrameWorkMS
''' <summary>
''' Persistent record built on CVirtualElement. Its stored fields are the supplier code, the linked
''' supplier, the file path and the global settings link, all declared in the constructor. Parsed
''' invoices live in the child detail collection that DoLoadDetails declares.
''' </summary>
Public Class CFlussoFatture
    Inherits CVirtualElement

    Public Enum eTMAX_CampiFatture_Fattura
        ''' <summary>
        ''' Column positions 0 to 13, numbered in declaration order by implicit increments.
        ''' </summary>
        CodiceRiga = 0
        CodiceFornitore
        CodiceFlusso
        IdWeb
        NomeCondominio
        CF_Condominio
        DataDocumento
        NumeroDocumento
        Descrizione
        Imponibile
        IVA
        RitenutaAcconto
        PeriodoDal
        PeriodoAl
    End Enum
    'Campi file Unogas (Linx solar)
    Private Enum eIndiciCampiUNOGAS
        ''' <summary>
        ''' Implicit numbering runs from 0 to 17, so a row needs at least 18 fields before the
        ''' highest index is read. Positions 9 to 12 (TotaleNonImponibile, TotaleEscluse,
        ''' TotaleEsenti, TotaleFuoriCampoIVA) are summed into one non-taxable amount.
        ''' DataCompetenza at 16 fills both ends of the supply period.
        ''' </summary>
        NumeroDocumento = 0
        DataDocumento
        Descrizione
        CodiceUtenza
        NomeCondominio
        CFCondominio
        TotaleDaPagare
        TotaleImponibile
        TotaleIVA
        TotaleNonImponibile
        TotaleEscluse
        TotaleEsenti
        TotaleFuoriCampoIVA
        TipoPagamento
        DescrizioneTipoPagamento
        DataScadenza
        DataCompetenza
        FilePDF
    End Enum
    'Campi file Dolomiti energia
    Private Enum eIndiciCampiDOLOMITI_00
        ''' <summary>
        ''' Positions in rows whose column 0 is '00'; such a row opens a new document. The gaps in
        ''' the numbering (3, 7, 9, 10) are columns the importer does not read.
        ''' </summary>
        CodiceRiga = 0
        NumeroUtenza = 1
        NumeroFattura = 2
        RagioneSociale = 4
        DataFattura = 5
        DataScadenza = 6
        MetodoPagamento = 8
        TotaleDaPagare = 11

    End Enum
    Private Enum eIndiciCampiDOLOMITI_01
        ''' <summary>
        ''' Positions in the '01' rows that directly follow a header. Their columns 5 and 6 are
        ''' added to the header's taxable and VAT amounts.
        ''' </summary>
        CodiceRiga = 0
        Imponibile = 5
        IVA = 6
    End Enum
    Private Enum eIndiciCampiDOLOMITI_03
        ''' <summary>
        ''' Positions in '03' rows. Column 4 becomes the detail's CodiceFlusso, and columns 10 and
        ''' 11 become the start and end of its supply period.
        ''' </summary>
        CodiceRiga = 0
        POD = 4
        PeriodoDal = 10
        PeriodoAl = 11
    End Enum
    Private Enum eIndiciCampiDUFERCO
        ''' <summary>
        ''' Implicit numbering after the explicit values gives CFCondominio 2, DataDocumento 3,
        ''' NumeroDocumento 4, Descrizione 5, TotaleNonImponibile 8, TotaleIVA 9, TotaleNetto 10,
        ''' PeriodoDal 13, PeriodoAl 14, NomeFilePDF 15, DataScadenza 16 and TipoPagamento 17. A row
        ''' therefore needs 18 fields, and positions 6 and 11 are never read.
        ''' </summary>
        POD = 0
        NomeCondominio
        CFCondominio
        DataDocumento
        NumeroDocumento
        Descrizione
        TotaleImponibile = 7
        TotaleNonImponibile
        TotaleIVA
        TotaleNetto
        TotaleFattura = 12
        PeriodoDal
        PeriodoAl
        NomeFilePDF
        DataScadenza
        TipoPagamento
    End Enum
    Private Enum eIndiciCampiENEL
        ''' <summary>
        ''' Every position is explicit, up to FlussoXml at 39, so a row must split into at least 40
        ''' fields. The importer reads the DataDocumento column for both ends of the supply period.
        ''' </summary>
        NumeroDocumento = 0
        DataDocumento = 2
        DataScadenza = 3
        Descrizione = 4
        CodiceUtenza = 6
        NomeCondominio = 8
        CFCondominio = 10
        TipoPagamento = 19
        TotaleDaPagare = 22
        TotaleImponibile = 31
        TotaleIVA = 32
        TotaleFuoriCampoIVA = 35
        FlussoXml = 39
    End Enum
    Private Enum eIndiciCampiENERGRID
        ''' <summary>
        ''' The importer mostly indexes rows with literal numbers equal to these values (4, 5, 8 and
        ''' 16 to 20). It goes through the enum only for amount columns 39, 41 and 42 and for the
        ''' duplicate-invoice lookup.
        ''' </summary>
        NomeCondominio = 4
        CFCondominio = 5
        CodiceUtenza = 8
        NumeroDocumento = 16
        DataDocumento = 17
        DataScadenza = 18
        PeriodoDal = 19
        PeriodoAl = 20
        TotaleImponibile = 39
        TotaleIVA = 41
        TotaleDocumento = 42
        TipoPagamento = 4
    End Enum
    Private Enum eIndiciCampiEON
        ''' <summary>
        ''' Implicit numbering continues from CodiceUtenza = 7: AnnoDocumento 8, NumeroDocumento 9,
        ''' DataScadenza 10, DataDocumento 11, PeriodoDal 12, TotaleDaPagare 13 and Mensilità 14, so
        ''' a row needs 15 fields. There is no period-end column; the end is derived from PeriodoDal
        ''' plus the month count.
        ''' </summary>
        NomeCondominio = 0
        CFCondominio
        CodiceUtenza = 7
        AnnoDocumento
        NumeroDocumento
        DataScadenza
        DataDocumento
        PeriodoDal
        TotaleDaPagare
        Mensilità
    End Enum
    Private Enum eIndiciCampiERRECI
        ''' <summary>
        ''' Contiguous positions 0 to 12. PeriodoDal and PeriodoAl are the last two columns read.
        ''' </summary>
        NumeroDocumento = 0
        DataDocumento = 1
        CodiceUtenza = 2
        NomeCondominio = 3
        CFCondominio = 4
        TotaleImponibile = 5
        TotaleIVA = 6
        TotaleFuoriCampoIVA = 7
        TotaleDaPagare = 8
        DataScadenza = 9
        TipoPagamento = 10
        PeriodoDal = 11
        PeriodoAl = 12
    End Enum
    Private Enum eIndiciCampiEnerxenia
        CFCondominio = 3
        NomeCondominio
        CodiceUtenza = 6
        TipoServizio = 7
        NumeroDocumento = 8
        DataDocumento = 9
        PeriodoDal = 10
        PeriodoAl = 11
        TotaleImponibile = 12
        TotaleIVA = 13
        TotaleDocumento
        DataScadenza
        TipoPagamento
        NomeFilePDF = 18
    End Enum

    Private Enum eIndiciCampiAMCasalese
        ''' <summary>
        ''' Implicit numbering runs from 0 to 20 in declaration order, so TipoPagamento is index 20
        ''' and a row needs 21 fields. The importer does not read TipoUtenza, TipoDocumento, Netto
        ''' or NomeFilePDF. Column 0 is only tested for emptiness.
        ''' </summary>
        Identificativo = 0
        NomeCondominio
        CFCondominio
        CodiceUtenza
        TipoUtenza
        TipoDocumento
        DataDocumento
        NumeroDocumento
        Descrizione
        NonImponibile
        Imponibile
        RitPrev
        Iva
        Netto
        RitAcc
        TotaleDocumento
        PeriodoDal
        PeriodoAl
        NomeFilePDF
        DataPagamento
        TipoPagamento
    End Enum
    Private Enum eIndiciCampiSIMECOM
        ''' <summary>
        ''' CFCondominio is 3 and NomeCondominio 4. CodiceUtenza starts again at 6, and implicit
        ''' values reach TipoPagamento at 16. NomeFilePDF jumps to 18, so position 17 is skipped;
        ''' the importer does not read TipoServizio at 7.
        ''' </summary>
        CFCondominio = 3
        NomeCondominio
        CodiceUtenza = 6
        TipoServizio
        NumeroDocumento
        DataDocumento
        PeriodoDal
        PeriodoAl
        TotaleImponibile
        TotaleIVA
        TotaleDocumento
        DataScadenza
        TipoPagamento
        NomeFilePDF = 18
    End Enum
    Private Enum eIndiciCampiSingoloFornitore
        ''' <summary>
        ''' Positions 0 to 16 in declaration order for the generic file. Column 0 is the flow code
        ''' that is matched against rule codes. DataPagamento at 16 is optional and is read only
        ''' when a row reaches that index, so a row needs at least 16 fields (indices 0 to 15).
        ''' </summary>
        CodiceFlusso = 0
        NomeCondominio
        CFCondominio
        DataDoc
        NumeroDoc
        Descrizione
        NonImponibile
        Imponibile
        RitePrev
        Iva
        Netto
        RitAcc
        TotaleDoc
        PeriodoDal
        PeriodoAl
        NomeFilePDF
        DataPagamento
    End Enum

    ''' <summary>
    ''' Detail collection cached by GetDettagli on its first call. Every later access returns this
    ''' same instance.
    ''' </summary>
    Private mFatture As CPerDetails
    ''' <summary>
    ''' Messages collected by import, posting and attachment checks. ImportaFile and Contabilizza
    ''' clear it before starting, and show it in a message form at the end.
    ''' </summary>
    Private mLog As New List(Of CMessaggio)
    Public Sub New()
        ' Registers the four persisted fields. The supplier code defaults to Non_Definito, which
        ' VerificaRequisitiFlusso rejects before any import can run.
        ElencoCampi.CreaEAggiungiCampo("Codice_Fornitore_Flusso", PerFieldType.ftInteger, 0, False, False, eFlussoFatture_CodiceFornitoreFlusso.Non_Definito)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Fornitore", PerFieldType.ftInteger, GetType(CAnagrafica))
        ElencoCampi.CreaEAggiungiCampo("Percorso", PerFieldType.ftString, -1, False, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Impostazioni_Globali", PerFieldType.ftInteger, GetType(CFlussoFatture_ImpostazioniGlobali), "", 0, True)
    End Sub
    Public Property LinkImpostazioniGlobali As CFlussoFatture_ImpostazioniGlobali
        Get
            ' Reads the linked global settings element through the link field registered in the
            ' constructor. The importers check its ImportaPDF flag, and ImportaFile reads its
            ' payment and report flags and supplier links.
            Return CType(getCampo("Id_Impostazioni_Globali"), CPerLinkField).LinkedElement
        End Get
        Set(value As CFlussoFatture_ImpostazioniGlobali)
            CType(getCampo("Id_Impostazioni_Globali"), CPerLinkField).LinkedElement = value
        End Set
    End Property
    Public Function GetFornitore() As CAnagrafica
        ' Maps the supplier code to the matching supplier link, read from a newly created global
        ' settings object. VerificaRequisitiFlusso copies the result into LinkFornitore.
        Dim vRes As CAnagrafica
        Dim vImpostazioniGlobali As New CFlussoFatture_ImpostazioniGlobali

        If CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.DUFERCO Then
            vRes = vImpostazioniGlobali.LinkDuferco
        ElseIf CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.ENERGRID Then
            vRes = vImpostazioniGlobali.LinkEnergrid
        ElseIf CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.DOLOMITI Then
            vRes = vImpostazioniGlobali.LinkDolomitiEnergia
        ElseIf CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.ENEL Then
            vRes = vImpostazioniGlobali.LinkEnel
        ElseIf CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.TMAX Then
            vRes = vImpostazioniGlobali.LinkTMAX
        ElseIf CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.EON Then
            vRes = vImpostazioniGlobali.LinkEON
        ElseIf CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.MBS Then
            vRes = vImpostazioniGlobali.LinkMBS
        ElseIf CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.UNOGAS Then
            vRes = vImpostazioniGlobali.LinkUnogas
        ElseIf CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.GEONORDEST Then
            vRes = vImpostazioniGlobali.LinkGeoNordEst
        ElseIf CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.ERRECI Then
            vRes = vImpostazioniGlobali.LinkErreci
        ElseIf CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.SIMECOM Then
            vRes = vImpostazioniGlobali.LinkSimecom
        ElseIf CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.AMCASALESE Then
            vRes = vImpostazioniGlobali.LinkAMCasalese
        Else
            ' Codes with no branch return Nothing. When debugging, Stop breaks into the debugger
            ' for any such code except SingoloFornitore, because that code gets its supplier by
            ' manual choice instead.
            If MainController.IsDebugging AndAlso CodiceFornitoreFlusso <> eFlussoFatture_CodiceFornitoreFlusso.SingoloFornitore Then
                Stop
            End If
            vRes = Nothing
        End If

        Return vRes
    End Function
    Public Function EsistonoDatiElaborabili() As Boolean
        ' Returns True as soon as one detail is processable. If none is, the loop ends without a
        ' Return and the function yields Boolean's default, False. ImportaFile uses it to decide
        ' whether a file with errors may still be posted.
        Dim vDett As CFlussoFatture_Dettaglio
        For Each vDett In Dettagli
            If vDett.DatoElaborabile Then
                Return True
            End If
        Next
    End Function
    Public Overrides Sub DoLoadDetails(vSender As Object)
        ' Runs the base loading first, then declares the child details: they are joined by their
        ' Id_Flusso to this record's Id and exposed under the collection name Dettagli.
        MyBase.DoLoadDetails(vSender)


        Dim vColl As CPerCollDetails = vSender
        Dim vJoins As New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Flusso", Me.getCampo("Id")))
        vColl.AggiungiDettagli(1, 1, GetType(CFlussoFatture_Dettaglio), vJoins, "Dettagli")
    End Sub
    Public Property Percorso As String
        Get
            ' Full path of the file being imported. Every importer reads it, and PDF attachment
            ' paths are built from its parent folder.
            Return getCampo("Percorso").AsString
        End Get
        Set(value As String)
            getCampo("Percorso").AsString = value
        End Set
    End Property
    ''' <summary>
    ''' Il codice del fornitore gestito da questo flusso di fatture.
    ''' Ad esempio Enel, Duferco Energia, Energrid, ecc.
    ''' </summary>
    Public Property CodiceFornitoreFlusso As eFlussoFatture_CodiceFornitoreFlusso
        Get
            ' Stored as an integer and converted to the enum on read, so whatever integer the
            ' field holds is returned as the supplier code.
            Return getCampo("Codice_Fornitore_Flusso").AsInteger
        End Get
        Set(value As eFlussoFatture_CodiceFornitoreFlusso)
            getCampo("Codice_Fornitore_Flusso").AsInteger = value
        End Set
    End Property
    Public Property LinkFornitore As CAnagrafica
        Get
            ' Supplier whose invoices this flow posts. EsisteFattura filters by its Id, and
            ' ImportaFile and Contabilizza show its name, so it must be set before importing,
            ' normally by VerificaRequisitiFlusso.
            Return CType(getCampo("Id_Fornitore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            CType(getCampo("Id_Fornitore"), CPerLinkField).LinkedElement = value
        End Set
    End Property
    Public ReadOnly Property Log As List(Of CMessaggio)
        Get
            ' Returns the same list instance each time, so callers see messages added later, and
            ' the Clear calls here empty it for them too.
            Return mLog
        End Get
    End Property
    Public Function GetDettagli() As CPerDetails
        ' Loads the details only while mFatture is unassigned. Later calls return the cached
        ' collection, and so does every Dettagli access inside the import loops; Dettagli.Clear in
        ' ImportaFile therefore empties this cache rather than triggering a reload.
        If Not Assigned(mFatture) Then
            ElencoDettagli.Carica(mFatture, GetType(CFlussoFatture_Dettaglio))
        End If

        Return mFatture
    End Function
    Public ReadOnly Property Dettagli() As CPerDetails
        Get
            ' Every access goes through GetDettagli, so additions made by the importers and reads
            ' made by the reporting and posting loops all work on one collection.
            Return GetDettagli()
        End Get
    End Property

    Public Function GetContatore(pCondominio As CCondominio, pNumero As String) As CContatore
        ' Linear search over the condominium's meters. The lower-cased code is compared with both
        ' the utility number and the serial number, and the first meter matching either one wins.
        ' Example: code 'AB12' matches a meter whose Matricola is 'ab12', even if its NumeroUtenza
        ' differs. Nothing is returned when no meter matches.
        Dim vCercato As String = pNumero.ToLower
        Dim vContatore As CContatore

        For Each vContatore In pCondominio.Contatori
            If vContatore.NumeroUtenza.ToLower = vCercato Or vContatore.Matricola.ToLower = vCercato Then
                Return vContatore
            End If
        Next

        Return Nothing
    End Function
    Public Function SelezionaRegola(pIdCondominio As Integer, pCodiceFlusso As String, pDataRiferimento As Date, Optional pSoloEserciziOrdinari As Boolean = True) As CRegolaDiRipartizione
        ' Finds the single allocation rule for a code in a condominium. The query narrows rules to
        ' active exercises of that condominium: ordinary ones only, or extraordinary ones too when
        ' pSoloEserciziOrdinari is False. The loop then keeps only rules whose exercise covers
        ' pDataRiferimento. The result is the function's implicit return variable, so an empty
        ' pCodiceFlusso, no covering rule, or more than one covering rule all give Nothing.
        Dim vDtR As Date
        Dim vStrSQL As String
        Dim vColl As New CPerCollection(True, Nothing, MainDB)

        If pCodiceFlusso <> "" Then
            'Questa query è abbastanza easy, alla fine basta che pCodiceFlusso sia uguale al numero utenza o alla matricola
            'del contatore collegato alla regola.
            'Questo permette di gestire poi anche il caso in cui una regola riguarda tutto lo scambiatore di calore (senza contatore collegato)
            'e il codcie flusso riportato nel file è l'ID dello scabiatore
            vStrSQL = "SELECT RegoleDiRipartizione.*"
            vStrSQL = vStrSQL & " FROM RegoleDiRipartizione,"

            ' Utility flows need the Contatori table because their code is matched against the
            ' meter linked to the rule, not against the rule's own code column.
            If IsFlussoUtenza() Then vStrSQL = vStrSQL & " Contatori,"

            vStrSQL = vStrSQL & " Esercizi,"
            vStrSQL = vStrSQL & " Condomini,"
            vStrSQL = vStrSQL & " Catalogo"

            vStrSQL = vStrSQL & " WHERE (RegoleDiRipartizione.Id_Esercizio = Esercizi.Id)"
            vStrSQL = vStrSQL & " And (Esercizi.Id_condominio = Condomini.Id)"

            If IsFlussoUtenza() Then
                'Sono legato alle utenze, e quindi devo filtrare per il contatore specifico
                vStrSQL = vStrSQL & " And (Contatori.Id_Condominio = Condomini.Id)"
                vStrSQL = vStrSQL & " And (RegoleDiRipartizione.Id_Contatore = Contatori.Id)"
                ' The comparison ignores case on both sides: the database's lower function is
                ' applied to the column, ToLower to the code, and SqlString quotes the literal. A
                ' match on either the utility number or the serial number is enough.
                vStrSQL = vStrSQL & " And ((" & MainDB.SqlLower & "(Contatori.Numero_Utenza) = " & MainDB.SqlString(pCodiceFlusso.ToLower) & ")"
                vStrSQL = vStrSQL & " OR (" & MainDB.SqlLower & "(Contatori.Matricola) = " & MainDB.SqlString(pCodiceFlusso.ToLower) & "))"
            Else            'se non ho utenze associate e quindi cerco direttamente il codice del POD e/o CEL
                ' Single-supplier flows compare the rule's own Codice_Flusso column, lower-cased
                ' in the same way.
                vStrSQL = vStrSQL & " And (" & MainDB.SqlLower & "(RegoleDiRipartizione.Codice_Flusso) = " & MainDB.SqlString(pCodiceFlusso.ToLower) & ")"
            End If
            ' The integer condominium Id is concatenated directly. The next conditions keep only
            ' active exercises, and join the exercise type to the catalog so it can be filtered by
            ' its value.
            vStrSQL = vStrSQL & " And (Condomini.Id = " & pIdCondominio & ")"

            vStrSQL = vStrSQL & " And (Esercizi.Attivo = 'S')"
            vStrSQL = vStrSQL & " And (Esercizi.Id_Tipo_Esercizio = Catalogo.Id)"
            If pSoloEserciziOrdinari Then
                vStrSQL = vStrSQL & " And (Catalogo.Valore = 'ORD')"
            Else
                vStrSQL = vStrSQL & " And ((Catalogo.Valore = 'ORD') Or (Catalogo.Valore = 'STRA'))"
            End If

            ' This ordering cannot change the outcome: the loop below turns any second match into
            ' Nothing, whatever order the matches arrive in.
            vStrSQL = vStrSQL & " Order By Esercizi.Data_Inizio ASC,"
            vStrSQL = vStrSQL & " Catalogo.Valore ASC"

            vColl.CaricaDaQuery(vStrSQL, False, MainDB, GetType(CRegolaDiRipartizione), , True)
            For Each vReg As CRegolaDiRipartizione In vColl
                vDtR = pDataRiferimento
                ' Both ends of the exercise are inclusive. Example: if an ordinary and an
                ' extraordinary exercise both span the reference date and each has a matching
                ' rule, the second rule found resets the result to Nothing and the loop stops.
                ' Ambiguous cases therefore never pick a rule.
                If (vReg.LinkEsercizio.DataInizio <= vDtR) And (vDtR <= vReg.LinkEsercizio.DataFine) Then
                    If Not Assigned(SelezionaRegola) Then
                        SelezionaRegola = vReg
                    Else
                        SelezionaRegola = Nothing
                        Exit For
                    End If
                End If
            Next
        End If

    End Function

    Private Function ImportaENERGRID() As Boolean
        ' Importer that merges several rows of one document into a single detail. Rows share a
        ' detail when document number, date, utility code and condominium fiscal code all match,
        ' and their amounts are added together. It returns True on every path; a file without
        ' carriage returns simply yields no details, and per-row problems go into each detail's
        ' Stato.
        Dim vTestoFile As String
        Dim i As Integer


        Dim vSplittato() As String
        Dim vEntrato As Boolean

        Dim vRes As Boolean = True
        vTestoFile = FILE_ReadAllText(Percorso, System.Text.Encoding.GetEncoding("iso-8859-1"))
        If vTestoFile <> "" Then
            Dim vRighe() As String
            Dim vNumeroRighe As Integer
            Dim vMostraBarra As Boolean

            ' The text is split on carriage return alone. UBound is the last index, and the loop
            ' starts at 1, so element 0, the header row, is never parsed. Example: a header plus
            ' 25 rows with no trailing terminator gives 26 elements and UBound 25, so rows 1 to 25
            ' are read.
            vRighe = vTestoFile.Split(vbCr)
            vNumeroRighe = UBound(vRighe)

            ' The progress bar is created only for more than ten rows. Every later use of vBarra
            ' is guarded by the same flag, so it is never touched when unassigned.
            If vNumeroRighe <= 10 Then
                vMostraBarra = False
            Else
                vMostraBarra = True
            End If

            Dim vBarra As frmProgressBar
            If vMostraBarra Then
                vBarra = New frmProgressBar
                vBarra.Inizializza(0, vNumeroRighe)
                vBarra.Show()
                vBarra.Aggiorna(0, "Importazione dati ENERGRID", "Lettura documenti...")
            End If

            Dim vCatFatture As CCatalogo
            Dim vCatNCredito As CCatalogo
            Dim vDettaglio As CFlussoFatture_Dettaglio
            Dim vCondomino As CCondominio

            ' Catalog entries for the two document types. A negative total selects the TD04 entry
            ' and any other total the TD01 entry; in the final report, TD01 prints as 'FT.' and
            ' anything else as 'N.C.'.
            vCatFatture = MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD01")
            vCatNCredito = MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD04")

            For i = 1 To vNumeroRighe
                vTestoFile = vRighe(i)

                vSplittato = CSV_FixCaratteriNonValidi(vTestoFile).Split(";")
                ' Rows whose first field is blank after trimming are skipped entirely, but they
                ' still count towards the every-tenth-row progress update.
                If vSplittato(0).Trim <> "" Then
                    vEntrato = False
                    ' Searches existing details from the end for the same document, so rows just
                    ' added are checked first. CDate on column 17 raises InvalidCastException if
                    ' the text is not a valid date in the current culture.
                    For j As Integer = (Dettagli.Count - 1) To 0 Step -1
                        vDettaglio = Dettagli(j)
                        If vDettaglio.NumeroDocumento = vSplittato(16) AndAlso vDettaglio.DataDocumento = CDate(vSplittato(17)) AndAlso vDettaglio.CodiceFlusso = vSplittato(8) AndAlso vDettaglio.CodiceFiscaleCondominio = vSplittato(5) Then
                            vEntrato = True
                            Exit For
                        End If
                    Next
                    If Not vEntrato Then
                        vDettaglio = Dettagli.AggiungiNuovo
                    End If
                    vDettaglio.CodiceFiscaleCondominio = vSplittato(5)
                    vDettaglio.NomeCondominio = vSplittato(4)
                    vDettaglio.CodiceFlusso = vSplittato(8)
                    vDettaglio.DataDocumento = vSplittato(17)
                    vDettaglio.NumeroDocumento = vSplittato(16)
                    vDettaglio.DataScadenza = CDate(vSplittato(18))

                    ' Amounts from the string columns are converted implicitly and added to the
                    ' matched detail. Example: two rows of one document with taxable 100 and 50
                    ' leave ImportoImponibile at 150. The invoice or credit-note choice is redone
                    ' on the running total, and the net amount always equals it.
                    vDettaglio.ImportoImponibile += vSplittato(eIndiciCampiENERGRID.TotaleImponibile)
                    vDettaglio.ImportoIva += vSplittato(eIndiciCampiENERGRID.TotaleIVA)
                    vDettaglio.ImportoTotale += vSplittato(eIndiciCampiENERGRID.TotaleDocumento)
                    If vDettaglio.ImportoTotale < 0 Then
                        vDettaglio.LinkTipoDocumento = vCatNCredito
                    Else
                        vDettaglio.LinkTipoDocumento = vCatFatture
                    End If
                    vDettaglio.ImportoNetto = vDettaglio.ImportoTotale


                    'E' necessario ciclare su tutte le righe associate al codice di fornitura
                    'Verifico quale sia il periodo massimo, coperto da questa fornitura.
                    'Questa operazione serve per alcune utenze un po' particolari
                    If CDate(vDettaglio.FornituraDal) = CDate(Nothing) OrElse CDate(vSplittato(19)) <= CDate(vDettaglio.FornituraDal) Then
                        vDettaglio.FornituraDal = CDate(vSplittato(19))
                    End If

                    If CDate(vSplittato(20)) >= CDate(vDettaglio.FornituraAl) Then
                        vDettaglio.FornituraAl = CDate(vSplittato(20))
                    End If
                    vDettaglio.Descrizione = "Fornitura dal " & FormattaData(vDettaglio.FornituraDal, eTipoFormatoData.eTFD_Italiano) &
                                             " al " & FormattaData(vDettaglio.FornituraAl, eTipoFormatoData.eTFD_Italiano)

                    'Cerco il condominio, in modo da poter legare automaticamente il contatore
                    If Not AssignedAndSet(vCondomino) OrElse vCondomino.Codice <> vDettaglio.CodiceFiscaleCondominio Then
                        vCondomino = MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", vDettaglio.CodiceFiscaleCondominio)
                        If Not AssignedAndSet(vCondomino) Then
                            vDettaglio.Stato = eFlussoFatture_Stato.CondominioNonTrovato
                        End If
                    End If

                    ' Each check runs only while Stato is still NessunErrore, so the first failure
                    ' in the order condominium, duplicate invoice, meter, rule is the one
                    ' reported. A merged detail that already failed keeps its earlier state.
                    If vDettaglio.Stato = eFlussoFatture_Stato.NessunErrore Then
                        If AssignedAndSet(EsisteFattura(vSplittato(eIndiciCampiENERGRID.DataDocumento), vSplittato(eIndiciCampiENERGRID.NumeroDocumento))) Then
                            vDettaglio.Stato = eFlussoFatture_Stato.FatturaGiàRegistrata
                        End If
                    End If

                    Dim vContatore As CContatore

                    If vDettaglio.Stato = eFlussoFatture_Stato.NessunErrore Then
                        ' The meter must be found before the rule is searched, and the supply end
                        ' date is used as the reference date for choosing the rule.
                        vContatore = GetContatore(vCondomino, vDettaglio.CodiceFlusso)
                        If vContatore Is Nothing Then
                            vDettaglio.Stato = eFlussoFatture_Stato.UtenzaNonTrovata
                        Else
                            vDettaglio.LinkContatore = vContatore
                        End If

                        If vDettaglio.Stato = eFlussoFatture_Stato.NessunErrore Then
                            vDettaglio.LinkRegolaRiparizione = SelezionaRegola(vCondomino.Id, vDettaglio.CodiceFlusso, vDettaglio.FornituraAl)
                            If Not AssignedAndSet(vDettaglio.LinkRegolaRiparizione) Then
                                vDettaglio.Stato = eFlussoFatture_Stato.RegolaNonTrovata
                            End If
                        End If
                    End If
                End If

                If vMostraBarra AndAlso i Mod 10 = 0 Then
                    ' Updates the bar only on every tenth row to limit redraws. The row index is
                    ' passed as the position, matching the maximum given to Inizializza.
                    vBarra.Aggiorna(i, "Importazione dati", "Importati " & i & " elementi...")
                End If
            Next

            If vMostraBarra Then
                vBarra.Close()
            End If
        End If
        Return vRes
    End Function
    ''' <summary>
    ''' Importer in which every non-empty row becomes a new detail. A file with no carriage return
    ''' is rejected with a message and False. Otherwise the result stays True, and per-row problems
    ''' are recorded in Stato.
    ''' </summary>
    Private Function ImportaDUFERCO() As Boolean
        Dim vTestoFile As String
        Dim i As Integer
        Dim vSplittato() As String
        Dim vRes As Boolean = True
        vTestoFile = FILE_ReadAllText(Percorso, System.Text.Encoding.GetEncoding("iso-8859-1"))
        If vTestoFile <> "" Then
            Dim vRighe() As String
            Dim vNumeroRighe As Integer
            Dim vCodFlusso As String

            vRighe = vTestoFile.Split(vbCr)
            vNumeroRighe = UBound(vRighe)

            ' UBound 0 means a single element, that is, no carriage return anywhere in the text,
            ' so there is no data row after the header.
            If vNumeroRighe = 0 Then
                MSMsgBox("Il file non contiene terminatori di riga validi...", , vbExclamation)
                vRes = False
            Else
                Dim vBarra As frmProgressBar
                If vNumeroRighe > 10 Then
                    vBarra = New frmProgressBar
                    vBarra.Inizializza(0, vNumeroRighe)
                    vBarra.Show()
                    vBarra.Aggiorna(0, "Importazione fatture DUFERCO", "Lettura documenti...")
                End If

                Dim vCatFatture As CCatalogo
                Dim vCatNCredito As CCatalogo
                Dim vDettaglio As CFlussoFatture_Dettaglio
                Dim vCondomino As CCondominio
                Dim vContatore As CContatore
                Dim vCF As String
                Dim vImportoNonImponibile As Decimal
                Dim vSDD As Boolean
                Dim vArrElenco As List(Of String)

                vCatFatture = MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD01")
                vCatNCredito = MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD04")

                For i = 1 To vNumeroRighe
                    vTestoFile = vRighe(i)
                    'File scaricabile da HubINRG -> gestione delle fatture
                    'e selezionando tra i parametri PDF, FLUSSO BICOMPONENTE e DATA COMPETENZA DA / A
                    vSplittato = CSV_FixCaratteriNonValidi(vTestoFile).Split(";")

                    If vSplittato(0) <> "" Then
                        vDettaglio = Dettagli.AggiungiNuovo
                        ' Apostrophes and surrounding spaces are removed from the fiscal code
                        ' before it is stored. The condominium lookup and the report both use this
                        ' cleaned value.
                        vCF = vSplittato(eIndiciCampiDUFERCO.CFCondominio).Replace("'", "").Trim
                        vDettaglio.CodiceFiscaleCondominio = vCF
                        vDettaglio.NomeCondominio = vSplittato(eIndiciCampiDUFERCO.NomeCondominio)
                        vDettaglio.CodiceFlusso = vSplittato(eIndiciCampiDUFERCO.POD)
                        vDettaglio.DataDocumento = vSplittato(eIndiciCampiDUFERCO.DataDocumento)
                        vDettaglio.DataScadenza = vSplittato(eIndiciCampiDUFERCO.DataScadenza)

                        vDettaglio.NumeroDocumento = vSplittato(eIndiciCampiDUFERCO.NumeroDocumento)
                        vDettaglio.ImportoImponibile = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiDUFERCO.TotaleImponibile))
                        ' Payment is enabled only when the payment type is 'sdd' (case ignored)
                        ' and a due date is present; any other type leaves it off even when a due
                        ' date is given.
                        vCodFlusso = vSplittato(eIndiciCampiDUFERCO.TipoPagamento).ToLower
                        If vCodFlusso = "sdd" Then
                            vSDD = True
                        Else
                            vSDD = False
                        End If
                        'Se il flusso non è di tipo SDD, non abilito il pagamento. Non importa se poi nei file di esempio
                        'c'è un valore, devo per forza attenermi a questo.
                        vDettaglio.AbilitaPagamento = vSDD AndAlso vDettaglio.DataScadenza <> CDate(Nothing)

                        vImportoNonImponibile = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiDUFERCO.TotaleNonImponibile))
                        vDettaglio.ImportoNonImponibile = vImportoNonImponibile
                        vDettaglio.ImportoIva = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiDUFERCO.TotaleIVA))
                        vDettaglio.ImportoTotale = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiDUFERCO.TotaleFattura))
                        If vDettaglio.ImportoTotale < 0 Then
                            vDettaglio.LinkTipoDocumento = vCatNCredito
                        Else
                            vDettaglio.LinkTipoDocumento = vCatFatture
                        End If

                        vDettaglio.ImportoNetto = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiDUFERCO.TotaleNetto))

                        vDettaglio.FornituraDal = CSV_LeggiCampoData(vSplittato(eIndiciCampiDUFERCO.PeriodoDal))
                        vDettaglio.FornituraAl = CSV_LeggiCampoData(vSplittato(eIndiciCampiDUFERCO.PeriodoAl))


                        vDettaglio.Descrizione = vSplittato(eIndiciCampiDUFERCO.Descrizione)
                        ' The period is appended only when at least one end was read, and
                        ' Data_TestoPeriodo formats the pair.
                        If vDettaglio.FornituraDal <> CDate(Nothing) OrElse vDettaglio.FornituraAl <> CDate(Nothing) Then
                            vDettaglio.Descrizione &= " - periodo " & Data_TestoPeriodo(vDettaglio.FornituraDal, vDettaglio.FornituraAl)
                        End If

                        If LinkImpostazioniGlobali.ImportaPDF Then
                            ' The PDF is expected beside the imported file under the name given in
                            ' the row. Whether it exists is checked later, by AggiornaLogAllegato,
                            ' for processable details.
                            vDettaglio.PercorsoAllegato = My.Computer.FileSystem.GetParentPath(Percorso) & "\" & vSplittato(eIndiciCampiDUFERCO.NomeFilePDF)
                        End If

                        'Cerco il condominio, in modo da poter legare automaticamente il contatore
                        If Not AssignedAndSet(vCondomino) OrElse vCondomino.Codice <> vDettaglio.CodiceFiscaleCondominio Then
                            vCondomino = MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", vDettaglio.CodiceFiscaleCondominio)
                            If Not AssignedAndSet(vCondomino) Then
                                vDettaglio.Stato = eFlussoFatture_Stato.CondominioNonTrovato
                            End If
                        End If
                        ' The condominium is linked whenever its lookup succeeded, even if a later
                        ' check fails, so Contabilizza and the report still know it.
                        If vDettaglio.Stato <> eFlussoFatture_Stato.CondominioNonTrovato Then
                            vDettaglio.LinkCondominio = vCondomino
                        End If


                        If vDettaglio.Stato = eFlussoFatture_Stato.NessunErrore Then
                            If AssignedAndSet(EsisteFattura(vSplittato(eIndiciCampiDUFERCO.DataDocumento), vSplittato(eIndiciCampiDUFERCO.NumeroDocumento))) Then
                                vDettaglio.Stato = eFlussoFatture_Stato.FatturaGiàRegistrata
                            End If
                        End If

                        If vDettaglio.Stato = eFlussoFatture_Stato.NessunErrore Then
                            ' The rule is looked up by document date. If none is found the state
                            ' becomes RegolaNonTrovata, and a missing meter then overrides it with
                            ' UtenzaNonTrovata; if the meter exists it is linked, so the state
                            ' stays RegolaNonTrovata. When a rule is found, the meter comes from
                            ' the rule instead of being searched.
                            vDettaglio.LinkRegolaRiparizione = SelezionaRegola(vCondomino.Id, vDettaglio.CodiceFlusso, vDettaglio.DataDocumento)
                            If Not AssignedAndSet(vDettaglio.LinkRegolaRiparizione) Then
                                vDettaglio.Stato = eFlussoFatture_Stato.RegolaNonTrovata
                                vContatore = GetContatore(vCondomino, vDettaglio.CodiceFlusso)
                                If vContatore Is Nothing Then
                                    vDettaglio.Stato = eFlussoFatture_Stato.UtenzaNonTrovata
                                Else
                                    vDettaglio.LinkContatore = vContatore
                                End If
                            Else
                                vDettaglio.LinkContatore = vDettaglio.LinkRegolaRiparizione.LinkContatore
                            End If
                        End If
                    End If

                    ' vBarra is assigned only when there are more than ten rows, so the Nothing
                    ' test guards it the way the flag does in the other importers.
                    If vBarra IsNot Nothing AndAlso i Mod 10 = 0 Then
                        vBarra.Aggiorna(i, "Importazione dati", "Importati " & i & " elementi...")
                    End If

                Next
                If vBarra IsNot Nothing Then
                    vBarra.Close()
                End If

                'Raccolgo l'elenco di file da caricare
                vArrElenco = New List(Of String)
                For Each vDettaglio In Dettagli
                    If vDettaglio.PercorsoAllegato <> "" AndAlso vDettaglio.DatoElaborabile Then
                        vArrElenco.Add(My.Computer.FileSystem.GetName(vDettaglio.PercorsoAllegato))
                    End If
                Next
            End If

        End If
        Return vRes
    End Function
    ''' <summary>
    ''' Generic importer, used for SingoloFornitore and for any supplier code without its own branch
    ''' in ImportaFile. Column 0 is the flow code matched against the rules' Codice_Flusso. It is
    ''' the only importer here that reads withholding columns, which SalvaSpeseConsuntive later
    ''' posts as a second entry.
    ''' </summary>
    Private Function ImportaFattureSingoloFornitore() As Boolean
        Dim vTestoFile As String
        Dim i As Integer
        Dim vSplittato() As String
        Dim vRes As Boolean = True
        vTestoFile = FILE_ReadAllText(Percorso, System.Text.Encoding.GetEncoding("iso-8859-1"))
        If vTestoFile <> "" Then
            Dim vRighe() As String
            Dim vNumeroRighe As Integer
            Dim vMostraBarra As Boolean

            vRighe = vTestoFile.Split(vbCr)
            vNumeroRighe = UBound(vRighe)

            If vNumeroRighe <= 10 Then
                vMostraBarra = False
            Else
                vMostraBarra = True
            End If

            Dim vBarra As frmProgressBar
            If vMostraBarra Then
                vBarra = New frmProgressBar
                vBarra.Inizializza(0, vNumeroRighe)
                vBarra.Show()
                vBarra.Aggiorna(0, "Importazione fatture singolo fornitore", "Lettura documenti...")
            End If

            Dim vCatFatture As CCatalogo
            Dim vCatNCredito As CCatalogo
            Dim vDettaglio As CFlussoFatture_Dettaglio
            Dim vCondomino As CCondominio
            Dim vCF As String

            vCatFatture = MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD01")
            vCatNCredito = MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD04")

            For i = 1 To vNumeroRighe
                vTestoFile = vRighe(i)
                vSplittato = CSV_FixCaratteriNonValidi(vTestoFile).Split(";")

                If vSplittato(0) <> "" Then
                    vDettaglio = Dettagli.AggiungiNuovo
                    ' Unlike the other importers, the fiscal code is stored as read, with no
                    ' trimming or apostrophe removal before the condominium lookup.
                    vDettaglio.CodiceFiscaleCondominio = vSplittato(eIndiciCampiSingoloFornitore.CFCondominio)
                    vDettaglio.NomeCondominio = vSplittato(eIndiciCampiSingoloFornitore.NomeCondominio)
                    vDettaglio.CodiceFlusso = vSplittato(eIndiciCampiSingoloFornitore.CodiceFlusso)
                    vDettaglio.DataDocumento = vSplittato(eIndiciCampiSingoloFornitore.DataDoc)
                    vDettaglio.NumeroDocumento = vSplittato(eIndiciCampiSingoloFornitore.NumeroDoc)
                    vDettaglio.ImportoNonImponibile = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiSingoloFornitore.NonImponibile))
                    vDettaglio.ImportoImponibile = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiSingoloFornitore.Imponibile))
                    vDettaglio.ImportoIva = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiSingoloFornitore.Iva))
                    vDettaglio.ImportoRitenutaPrevidenziale = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiSingoloFornitore.RitePrev))
                    vDettaglio.ImportoRitenutaAcconto = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiSingoloFornitore.RitAcc))
                    vDettaglio.ImportoTotale = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiSingoloFornitore.TotaleDoc))
                    If vDettaglio.ImportoTotale < 0 Then
                        vDettaglio.LinkTipoDocumento = vCatNCredito
                    Else
                        vDettaglio.LinkTipoDocumento = vCatFatture
                    End If

                    vDettaglio.ImportoNetto = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiSingoloFornitore.Netto))

                    ' Both supply dates are read with the document date as second argument.
                    ' FornituraAl, not the document date, is what SelezionaRegola later receives
                    ' as reference date.
                    vDettaglio.FornituraAl = CSV_LeggiCampoData(vSplittato(eIndiciCampiSingoloFornitore.PeriodoAl), vDettaglio.DataDocumento)
                    vDettaglio.FornituraDal = CSV_LeggiCampoData(vSplittato(eIndiciCampiSingoloFornitore.PeriodoDal), vDettaglio.DataDocumento)
                    ' An empty description is replaced by the type's short text, the number and
                    ' the Italian-formatted date. Example: short text 'Fattura' and number 12 give
                    ' 'Fattura n. 12 del ' followed by the date.
                    If vSplittato(eIndiciCampiSingoloFornitore.Descrizione) <> "" Then
                        vDettaglio.Descrizione = vSplittato(eIndiciCampiSingoloFornitore.Descrizione)
                    Else
                        vDettaglio.Descrizione = vDettaglio.LinkTipoDocumento.DescrizioneBreve & " n. " & vDettaglio.NumeroDocumento & " del " & FormattaData(vDettaglio.DataDocumento, eTipoFormatoData.eTFD_Italiano)
                    End If


                    ' The payment date column is optional. A row with 16 fields has upper bound
                    ' 15, which is below 16, so DataScadenza keeps whatever the new detail holds,
                    ' and AbilitaPagamento then depends only on that value.
                    If vSplittato.GetUpperBound(0) >= eIndiciCampiSingoloFornitore.DataPagamento Then
                        vDettaglio.DataScadenza = CSV_LeggiCampoData(vSplittato(eIndiciCampiSingoloFornitore.DataPagamento))
                    End If
                    vDettaglio.AbilitaPagamento = vDettaglio.DataScadenza <> CDate(Nothing)


                    'Cerco il condominio, in modo da poter legare automaticamente il contatore
                    If Not AssignedAndSet(vCondomino) OrElse vCondomino.Codice <> vDettaglio.CodiceFiscaleCondominio Then
                        vCondomino = MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", vDettaglio.CodiceFiscaleCondominio)
                        If Not AssignedAndSet(vCondomino) Then
                            vDettaglio.Stato = eFlussoFatture_Stato.CondominioNonTrovato
                        End If
                    End If

                    If vDettaglio.Stato <> eFlussoFatture_Stato.CondominioNonTrovato Then
                        vDettaglio.LinkCondominio = vCondomino
                    End If

                    If vDettaglio.Stato = eFlussoFatture_Stato.NessunErrore Then
                        If AssignedAndSet(EsisteFattura(vSplittato(eIndiciCampiSingoloFornitore.DataDoc), vSplittato(eIndiciCampiSingoloFornitore.NumeroDoc))) Then
                            vDettaglio.Stato = eFlussoFatture_Stato.FatturaGiàRegistrata
                        End If
                    End If

                    If vDettaglio.Stato = eFlussoFatture_Stato.NessunErrore Then
                        ' No meter is searched in this importer; the rule lookup, dated by the
                        ' supply end, alone decides the state.
                        vDettaglio.LinkRegolaRiparizione = SelezionaRegola(vCondomino.Id, vDettaglio.CodiceFlusso, vDettaglio.FornituraAl)
                        If Not AssignedAndSet(vDettaglio.LinkRegolaRiparizione) Then
                            vDettaglio.Stato = eFlussoFatture_Stato.RegolaNonTrovata
                        End If
                    End If

                    If LinkImpostazioniGlobali.ImportaPDF Then
                        ' vCF is reused to hold the PDF file name, and an empty name leaves the
                        ' detail without an attachment.
                        vCF = vSplittato(eIndiciCampiSingoloFornitore.NomeFilePDF)
                        If vCF <> "" Then
                            vDettaglio.PercorsoAllegato = My.Computer.FileSystem.GetParentPath(Percorso) & "\" & vCF
                        End If
                    End If
                End If

                If vMostraBarra AndAlso i Mod 10 = 0 Then
                    vBarra.Aggiorna(i, "Importazione dati", "Importati " & i & " elementi...")
                End If

            Next

            If vMostraBarra Then
                vBarra.Close()
            End If
        End If
        Return vRes
    End Function
    ''' <summary>
    ''' Importer shaped like the single-supplier one but with its own columns, payment test and
    ''' description. The loop starts at index 0, so the first row is parsed as data too and is
    ''' skipped only if its first field is empty.
    ''' </summary>
    Private Function ImportaAMCasalese() As Boolean
        Dim vTestoFile As String
        Dim i As Integer
        Dim vSplittato() As String
        Dim vRes As Boolean = True
        vTestoFile = FILE_ReadAllText(Percorso, System.Text.Encoding.GetEncoding("iso-8859-1"))
        If vTestoFile <> "" Then
            Dim vRighe() As String
            Dim vNumeroRighe As Integer
            Dim vMostraBarra As Boolean

            vRighe = vTestoFile.Split(vbCr)
            vNumeroRighe = UBound(vRighe)

            If vNumeroRighe <= 10 Then
                vMostraBarra = False
            Else
                vMostraBarra = True
            End If

            Dim vBarra As frmProgressBar
            If vMostraBarra Then
                vBarra = New frmProgressBar
                vBarra.Inizializza(0, vNumeroRighe)
                vBarra.Show()
                vBarra.Aggiorna(0, "Importazione fatture singolo fornitore", "Lettura documenti...")
            End If

            Dim vCatFatture As CCatalogo
            Dim vCatNCredito As CCatalogo
            Dim vDettaglio As CFlussoFatture_Dettaglio
            Dim vCondomino As CCondominio

            vCatFatture = MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD01")
            vCatNCredito = MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD04")

            For i = 0 To vNumeroRighe
                vTestoFile = vRighe(i)
                vSplittato = CSV_FixCaratteriNonValidi(vTestoFile).Split(";")

                If vSplittato(0) <> "" Then
                    vDettaglio = Dettagli.AggiungiNuovo
                    vDettaglio.CodiceFiscaleCondominio = vSplittato(eIndiciCampiAMCasalese.CFCondominio)
                    vDettaglio.NomeCondominio = vSplittato(eIndiciCampiAMCasalese.NomeCondominio)
                    vDettaglio.CodiceFlusso = vSplittato(eIndiciCampiAMCasalese.CodiceUtenza)
                    vDettaglio.DataDocumento = vSplittato(eIndiciCampiAMCasalese.DataDocumento)
                    vDettaglio.NumeroDocumento = vSplittato(eIndiciCampiAMCasalese.NumeroDocumento)
                    vDettaglio.ImportoNonImponibile = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiAMCasalese.NonImponibile))
                    vDettaglio.ImportoImponibile = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiAMCasalese.Imponibile))
                    vDettaglio.ImportoIva = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiAMCasalese.Iva))
                    vDettaglio.ImportoRitenutaPrevidenziale = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiAMCasalese.RitPrev))
                    vDettaglio.ImportoRitenutaAcconto = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiAMCasalese.RitAcc))
                    vDettaglio.ImportoTotale = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiAMCasalese.TotaleDocumento))
                    ' The net amount is set equal to the total; the file's Netto column is not
                    ' read.
                    vDettaglio.ImportoNetto = vDettaglio.ImportoTotale

                    If vDettaglio.ImportoTotale < 0 Then
                        vDettaglio.LinkTipoDocumento = vCatNCredito
                    Else
                        vDettaglio.LinkTipoDocumento = vCatFatture
                    End If

                    vDettaglio.FornituraDal = CSV_LeggiCampoData(vSplittato(eIndiciCampiAMCasalese.PeriodoDal), vDettaglio.DataDocumento)
                    vDettaglio.FornituraAl = CSV_LeggiCampoData(vSplittato(eIndiciCampiAMCasalese.PeriodoAl), vDettaglio.DataDocumento)
                    If vSplittato(eIndiciCampiAMCasalese.Descrizione) <> "" Then
                        ' A non-empty description gets the formatted period appended with ' - '
                        ' through Txt_ConcatenaStringa. An empty one falls back to the type's
                        ' short text, number and date.
                        vDettaglio.Descrizione = Txt_ConcatenaStringa(vSplittato(eIndiciCampiAMCasalese.Descrizione), Data_TestoPeriodo(vDettaglio.FornituraDal, vDettaglio.FornituraAl), " - ", False)
                    Else
                        vDettaglio.Descrizione = vDettaglio.LinkTipoDocumento.DescrizioneBreve & " n. " & vDettaglio.NumeroDocumento & " del " & FormattaData(vDettaglio.DataDocumento, eTipoFormatoData.eTFD_Italiano)
                    End If


                    vDettaglio.DataScadenza = CSV_LeggiCampoData(vSplittato(eIndiciCampiAMCasalese.DataPagamento), Nothing)
                    ' Payment is enabled only when a due date exists and the payment type is
                    ' 'rid', with case ignored.
                    vDettaglio.AbilitaPagamento = vDettaglio.DataScadenza <> CDate(Nothing) AndAlso vSplittato(eIndiciCampiAMCasalese.TipoPagamento).ToLower = "rid"


                    'Cerco il condominio, in modo da poter legare automaticamente il contatore
                    If Not AssignedAndSet(vCondomino) OrElse vCondomino.Codice <> vDettaglio.CodiceFiscaleCondominio Then
                        vCondomino = MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", vDettaglio.CodiceFiscaleCondominio)
                        If Not AssignedAndSet(vCondomino) Then
                            vDettaglio.Stato = eFlussoFatture_Stato.CondominioNonTrovato
                        End If
                    End If

                    If vDettaglio.Stato <> eFlussoFatture_Stato.CondominioNonTrovato Then
                        vDettaglio.LinkCondominio = vCondomino
                    End If

                    If vDettaglio.Stato = eFlussoFatture_Stato.NessunErrore Then
                        If AssignedAndSet(EsisteFattura(vSplittato(eIndiciCampiAMCasalese.DataDocumento), vSplittato(eIndiciCampiAMCasalese.NumeroDocumento))) Then
                            vDettaglio.Stato = eFlussoFatture_Stato.FatturaGiàRegistrata
                        End If
                    End If

                    If vDettaglio.Stato = eFlussoFatture_Stato.NessunErrore Then
                        vDettaglio.LinkRegolaRiparizione = SelezionaRegola(vCondomino.Id, vDettaglio.CodiceFlusso, vDettaglio.FornituraAl)
                        If Not AssignedAndSet(vDettaglio.LinkRegolaRiparizione) Then
                            vDettaglio.Stato = eFlussoFatture_Stato.RegolaNonTrovata
                        End If
                    End If
                End If

                If vMostraBarra AndAlso i Mod 10 = 0 Then
                    vBarra.Aggiorna(i, "Importazione dati", "Importati " & i & " elementi...")
                End If

            Next

            If vMostraBarra Then
                vBarra.Close()
            End If
        End If
        Return vRes
    End Function
    ''' <summary>
    ''' Importer that skips rows whose document number is empty, and builds each PDF name from the
    ''' XML flow column. A file with no carriage return is rejected with a message and False.
    ''' </summary>
    Private Function ImportaENEL() As Boolean
        Dim vTestoFile As String
        Dim i As Integer

        Dim vSplittato() As String
        Dim vRes As Boolean = True
        vTestoFile = FILE_ReadAllText(Percorso, System.Text.Encoding.GetEncoding("iso-8859-1"))
        If vTestoFile <> "" Then
            Dim vRighe() As String
            Dim vNumeroRighe As Integer
            Dim vFlusso As String
            Dim vMostraBarra As Boolean


            vRighe = vTestoFile.Split(vbCr)
            vNumeroRighe = UBound(vRighe)


            If vNumeroRighe = 0 Then
                MSMsgBox("Il file non contiene terminatori di riga validi...", , vbExclamation)
                vRes = False
            Else


                If vNumeroRighe <= 10 Then
                    vMostraBarra = False
                Else
                    vMostraBarra = True
                End If

                Dim vBarra As frmProgressBar
                If vMostraBarra Then
                    vBarra = New frmProgressBar
                    vBarra.Inizializza(0, vNumeroRighe)
                    vBarra.Show()
                    vBarra.Aggiorna(0, "Importazione fatture ENEL", "Lettura documenti...")
                End If

                Dim vCatFatture As CCatalogo
                Dim vCatNCredito As CCatalogo
                Dim vDett As CFlussoFatture_Dettaglio
                Dim vCondomino As CCondominio
                Dim vCodice As String
                Dim vContatore As CContatore

                vCatFatture = MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD01")
                vCatNCredito = MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD04")

                For i = 1 To vNumeroRighe
                    vTestoFile = vRighe(i)
                    vSplittato = CSV_FixCaratteriNonValidi(vTestoFile).Split(";")

                    If vSplittato(eIndiciCampiENEL.NumeroDocumento) <> "" Then
                        vDett = Dettagli.AggiungiNuovo
                        vCodice = vSplittato(eIndiciCampiENEL.CFCondominio).Replace("'", "").Trim
                        vDett.CodiceFiscaleCondominio = vCodice
                        vDett.NomeCondominio = vSplittato(eIndiciCampiENEL.NomeCondominio)
                        vDett.CodiceFlusso = vSplittato(eIndiciCampiENEL.CodiceUtenza)
                        vDett.DataDocumento = vSplittato(eIndiciCampiENEL.DataDocumento)
                        vDett.DataScadenza = vSplittato(eIndiciCampiENEL.DataScadenza)

                        vDett.NumeroDocumento = vSplittato(eIndiciCampiENEL.NumeroDocumento)
                        vDett.ImportoImponibile = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiENEL.TotaleImponibile))
                        ' Payment is enabled for any payment type starting with 'rid_' (case
                        ' ignored), provided a due date exists.
                        vDett.AbilitaPagamento = vSplittato(eIndiciCampiENEL.TipoPagamento).ToLower.StartsWith("rid_") AndAlso vDett.DataScadenza <> CDate(Nothing)
                        vDett.ImportoNonImponibile = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiENEL.TotaleFuoriCampoIVA))
                        vDett.ImportoIva = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiENEL.TotaleIVA))

                        ' Withholding amounts are set to zero explicitly, so SalvaSpeseConsuntive
                        ' never creates a withholding entry for these details.
                        vDett.ImportoRitenutaPrevidenziale = 0
                        vDett.ImportoRitenutaAcconto = 0

                        vDett.ImportoTotale = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiENEL.TotaleDaPagare))
                        If vDett.ImportoTotale < 0 Then
                            vDett.LinkTipoDocumento = vCatNCredito
                        Else
                            vDett.LinkTipoDocumento = vCatFatture
                        End If
                        vDett.ImportoNetto = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiENEL.TotaleDaPagare))

                        ' Both ends of the supply period come from the document date column, so
                        ' the period is that single day, and the description instead carries the
                        ' row's own period text.
                        vDett.FornituraAl = CSV_LeggiCampoData(vSplittato(eIndiciCampiENEL.DataDocumento), vDett.DataDocumento)
                        vDett.FornituraDal = CSV_LeggiCampoData(vSplittato(eIndiciCampiENEL.DataDocumento), vDett.DataDocumento)
                        vDett.Descrizione = "Periodo " & vSplittato(eIndiciCampiENEL.Descrizione)

                        If LinkImpostazioniGlobali.ImportaPDF Then
                            ' The PDF name is derived: drop the first three characters of the XML
                            ' flow value, cut at the first '-', then append '_' and the document
                            ' number. Example: 'XX_A12-7' becomes 'A12', so the file sought is
                            ' 'A12_<number>.pdf' beside the import file. It is linked only if it
                            ' already exists, and a value with no '-' gives no attachment.
                            vCodice = vSplittato(eIndiciCampiENEL.FlussoXml)
                            If vCodice <> "" Then
                                vFlusso = vCodice.Substring(3)
                                Dim vPos As Integer
                                vPos = vFlusso.IndexOf("-")
                                If vPos <> -1 Then
                                    vFlusso = vFlusso.Substring(0, vPos)
                                    If vFlusso <> "" Then
                                        vFlusso = My.Computer.FileSystem.GetParentPath(Percorso) & "\" & vFlusso & "_" & vDett.NumeroDocumento & ".pdf"
                                        If My.Computer.FileSystem.FileExists(vFlusso) Then
                                            vDett.PercorsoAllegato = vFlusso
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        'Cerco il condominio, in modo da poter legare automaticamente il contatore
                        If Not AssignedAndSet(vCondomino) OrElse vCondomino.Codice <> vDett.CodiceFiscaleCondominio Then
                            vCondomino = MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", vDett.CodiceFiscaleCondominio)
                            If Not AssignedAndSet(vCondomino) Then
                                vDett.Stato = eFlussoFatture_Stato.CondominioNonTrovato
                            End If
                        End If

                        If vDett.Stato <> eFlussoFatture_Stato.CondominioNonTrovato Then
                            vDett.LinkCondominio = vCondomino
                        End If


                        If vDett.Stato = eFlussoFatture_Stato.NessunErrore Then
                            If AssignedAndSet(EsisteFattura(vSplittato(eIndiciCampiENEL.DataDocumento), vSplittato(eIndiciCampiENEL.NumeroDocumento))) Then
                                vDett.Stato = eFlussoFatture_Stato.FatturaGiàRegistrata
                            End If
                        End If

                        If vDett.Stato = eFlussoFatture_Stato.NessunErrore Then
                            ' Same fallback as the other document-date importers: the rule is
                            ' searched first, and the meter search only tells a missing rule apart
                            ' from a missing meter; a found rule supplies the meter.
                            vDett.LinkRegolaRiparizione = SelezionaRegola(vCondomino.Id, vDett.CodiceFlusso, vDett.DataDocumento)
                            If Not AssignedAndSet(vDett.LinkRegolaRiparizione) Then
                                vDett.Stato = eFlussoFatture_Stato.RegolaNonTrovata
                                vContatore = GetContatore(vCondomino, vDett.CodiceFlusso)
                                If vContatore Is Nothing Then
                                    vDett.Stato = eFlussoFatture_Stato.UtenzaNonTrovata
                                Else
                                    vDett.LinkContatore = vContatore
                                End If
                            Else
                                vDett.LinkContatore = vDett.LinkRegolaRiparizione.LinkContatore
                            End If
                        End If
                    End If

                    If vMostraBarra AndAlso i Mod 10 = 0 Then
                        vBarra.Aggiorna(i, "Importazione dati", "Importati " & i & " elementi...")
                    End If
                Next

                If vMostraBarra Then
                    vBarra.Close()
                End If
            End If
        End If
        Return vRes
    End Function
    ''' <summary>
    ''' Importer whose rows start with unused leading columns. Apostrophes are removed from the
    ''' fiscal code and also from the utility code, which then feeds the meter and rule lookups.
    ''' </summary>
    Private Function ImportaSIMECOM() As Boolean
        Dim vTestoFile As String
        Dim i As Integer

        Dim vSplittato() As String
        Dim vRes As Boolean = True
        vTestoFile = FILE_ReadAllText(Percorso, System.Text.Encoding.GetEncoding("iso-8859-1"))
        If vTestoFile <> "" Then
            Dim vRighe() As String
            Dim vNumeroRighe As Integer
            Dim vMostraBarra As Boolean


            vRighe = vTestoFile.Split(vbCr)
            vNumeroRighe = UBound(vRighe)


            If vNumeroRighe = 0 Then
                MSMsgBox("Il file non contiene terminatori di riga validi...", , vbExclamation)
                vRes = False
            Else


                If vNumeroRighe <= 10 Then
                    vMostraBarra = False
                Else
                    vMostraBarra = True
                End If

                Dim vBarra As frmProgressBar
                If vMostraBarra Then
                    vBarra = New frmProgressBar
                    vBarra.Inizializza(0, vNumeroRighe)
                    vBarra.Show()
                    vBarra.Aggiorna(0, "Importazione fatture SIMECOM", "Lettura documenti...")
                End If

                Dim vCatFatture As CCatalogo
                Dim vCatNCredito As CCatalogo
                Dim vDett As CFlussoFatture_Dettaglio
                Dim vCondomino As CCondominio
                Dim vCodice As String
                Dim vContatore As CContatore

                vCatFatture = MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD01")
                vCatNCredito = MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD04")

                For i = 1 To vNumeroRighe
                    vTestoFile = vRighe(i)
                    vSplittato = CSV_FixCaratteriNonValidi(vTestoFile).Split(";")

                    If vSplittato(0) <> "" Then
                        vDett = Dettagli.AggiungiNuovo
                        vCodice = vSplittato(eIndiciCampiSIMECOM.CFCondominio).Replace("'", "").Trim
                        vDett.CodiceFiscaleCondominio = vCodice
                        vDett.NomeCondominio = vSplittato(eIndiciCampiSIMECOM.NomeCondominio)
                        vDett.CodiceFlusso = vSplittato(eIndiciCampiSIMECOM.CodiceUtenza).Replace("'", "")
                        vDett.DataDocumento = vSplittato(eIndiciCampiSIMECOM.DataDocumento)
                        vDett.DataScadenza = vSplittato(eIndiciCampiSIMECOM.DataScadenza)
                        vDett.NumeroDocumento = vSplittato(eIndiciCampiSIMECOM.NumeroDocumento)
                        vDett.ImportoImponibile = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiSIMECOM.TotaleImponibile))
                        vDett.AbilitaPagamento = False
                        ' vTestoFile is reused to hold the lower-cased payment type; the next
                        ' iteration overwrites it from vRighe. Any type beginning with 'sepa'
                        ' enables payment when a due date exists, and every other type keeps it
                        ' disabled.
                        vTestoFile = vSplittato(eIndiciCampiSIMECOM.TipoPagamento).ToLower
                        If vTestoFile.StartsWith("sepa") Then
                            vDett.AbilitaPagamento = vDett.DataScadenza <> CDate(Nothing)
                        End If
                        vDett.ImportoIva = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiSIMECOM.TotaleIVA))

                        vDett.ImportoRitenutaPrevidenziale = 0
                        vDett.ImportoRitenutaAcconto = 0

                        vDett.ImportoTotale = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiSIMECOM.TotaleDocumento))
                        If vDett.ImportoTotale < 0 Then
                            vDett.LinkTipoDocumento = vCatNCredito
                        Else
                            vDett.LinkTipoDocumento = vCatFatture
                        End If

                        vDett.ImportoNetto = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiSIMECOM.TotaleDocumento))


                        vDett.FornituraDal = CSV_LeggiCampoData(vSplittato(eIndiciCampiSIMECOM.PeriodoDal), vDett.DataDocumento)
                        vDett.FornituraAl = CSV_LeggiCampoData(vSplittato(eIndiciCampiSIMECOM.PeriodoAl), vDett.DataDocumento)
                        vDett.Descrizione = "Periodo " & Data_TestoPeriodo(vDett.FornituraDal, vDett.FornituraAl)


                        If LinkImpostazioniGlobali.ImportaPDF Then
                            ' The path is set without checking that the file exists. For
                            ' processable details, AggiornaLogAllegato clears it later if the file
                            ' is missing.
                            vDett.PercorsoAllegato = My.Computer.FileSystem.GetParentPath(Percorso) & "\" & vSplittato(eIndiciCampiSIMECOM.NomeFilePDF)
                        End If

                        'Cerco il condominio, in modo da poter legare automaticamente il contatore
                        If Not AssignedAndSet(vCondomino) OrElse vCondomino.Codice <> vDett.CodiceFiscaleCondominio Then
                            vCondomino = MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", vDett.CodiceFiscaleCondominio)
                            If Not AssignedAndSet(vCondomino) Then
                                vDett.Stato = eFlussoFatture_Stato.CondominioNonTrovato
                            End If
                        End If

                        If vDett.Stato <> eFlussoFatture_Stato.CondominioNonTrovato Then
                            vDett.LinkCondominio = vCondomino
                        End If

                        If vDett.Stato = eFlussoFatture_Stato.NessunErrore Then
                            If AssignedAndSet(EsisteFattura(vSplittato(eIndiciCampiSIMECOM.DataDocumento), vSplittato(eIndiciCampiSIMECOM.NumeroDocumento))) Then
                                vDett.Stato = eFlussoFatture_Stato.FatturaGiàRegistrata
                            End If
                        End If

                        If vDett.Stato = eFlussoFatture_Stato.NessunErrore Then
                            vDett.LinkRegolaRiparizione = SelezionaRegola(vCondomino.Id, vDett.CodiceFlusso, vDett.DataDocumento)
                            If Not AssignedAndSet(vDett.LinkRegolaRiparizione) Then
                                vDett.Stato = eFlussoFatture_Stato.RegolaNonTrovata
                                vContatore = GetContatore(vCondomino, vDett.CodiceFlusso)
                                If vContatore Is Nothing Then
                                    vDett.Stato = eFlussoFatture_Stato.UtenzaNonTrovata
                                Else
                                    vDett.LinkContatore = vContatore
                                End If
                            Else
                                vDett.LinkContatore = vDett.LinkRegolaRiparizione.LinkContatore
                            End If
                        End If
                    End If
                    If vMostraBarra AndAlso i Mod 10 = 0 Then
                        vBarra.Aggiorna(i, "Importazione dati", "Importati " & i & " elementi...")
                    End If
                Next

                If vMostraBarra Then
                    vBarra.Close()
                End If
            End If
        End If
        Return vRes
    End Function
    Private Function ImportaENEXERNIA() As Boolean

        Return True
    End Function
    ''' <summary>
    ''' Importer with contiguous columns. Payment is enabled only for type 'rid' with a due date,
    ''' the non-taxable amount comes from the out-of-scope VAT column, and no PDF path is set.
    ''' </summary>
    Private Function ImportaERRECI() As Boolean
        Dim vTestoFile As String
        Dim i As Integer

        Dim vSplittato() As String
        Dim vRes As Boolean = True
        vTestoFile = FILE_ReadAllText(Percorso, System.Text.Encoding.GetEncoding("iso-8859-1"))
        If vTestoFile <> "" Then
            Dim vRighe() As String
            Dim vNumeroRighe As Integer
            Dim vMostraBarra As Boolean


            vRighe = vTestoFile.Split(vbCr)
            vNumeroRighe = UBound(vRighe)


            If vNumeroRighe = 0 Then
                MSMsgBox("Il file non contiene terminatori di riga validi...", , vbExclamation)
                vRes = False
            Else


                If vNumeroRighe <= 10 Then
                    vMostraBarra = False
                Else
                    vMostraBarra = True
                End If

                Dim vBarra As frmProgressBar
                If vMostraBarra Then
                    vBarra = New frmProgressBar
                    vBarra.Inizializza(0, vNumeroRighe)
                    vBarra.Show()
                    vBarra.Aggiorna(0, "Importazione fatture ERRECI", "Lettura documenti...")
                End If

                Dim vCatFatture As CCatalogo
                Dim vCatNCredito As CCatalogo
                Dim vDett As CFlussoFatture_Dettaglio
                Dim vCondomino As CCondominio
                Dim vCodice As String
                Dim vContatore As CContatore

                vCatFatture = MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD01")
                vCatNCredito = MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD04")

                For i = 1 To vNumeroRighe
                    vTestoFile = vRighe(i)
                    vSplittato = CSV_FixCaratteriNonValidi(vTestoFile).Split(";")

                    If vSplittato(0) <> "" Then
                        vDett = Dettagli.AggiungiNuovo
                        vCodice = vSplittato(eIndiciCampiERRECI.CFCondominio).Replace("'", "").Trim
                        vDett.CodiceFiscaleCondominio = vCodice
                        vDett.NomeCondominio = vSplittato(eIndiciCampiERRECI.NomeCondominio)
                        vDett.CodiceFlusso = vSplittato(eIndiciCampiERRECI.CodiceUtenza)
                        vDett.DataDocumento = vSplittato(eIndiciCampiERRECI.DataDocumento)

                        vDett.DataScadenza = vSplittato(eIndiciCampiERRECI.DataScadenza)
                        vDett.NumeroDocumento = vSplittato(eIndiciCampiERRECI.NumeroDocumento)
                        vDett.ImportoImponibile = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiERRECI.TotaleImponibile))
                        vDett.AbilitaPagamento = vSplittato(eIndiciCampiERRECI.TipoPagamento).ToLower = "rid" AndAlso vDett.DataScadenza <> CDate(Nothing)

                        ' The out-of-scope VAT column is the only source of the non-taxable amount
                        ' here.
                        vDett.ImportoNonImponibile = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiERRECI.TotaleFuoriCampoIVA))
                        vDett.ImportoIva = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiERRECI.TotaleIVA))

                        vDett.ImportoRitenutaPrevidenziale = 0
                        vDett.ImportoRitenutaAcconto = 0

                        vDett.ImportoTotale = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiERRECI.TotaleDaPagare))
                        If vDett.ImportoTotale < 0 Then
                            vDett.LinkTipoDocumento = vCatNCredito
                        Else
                            vDett.LinkTipoDocumento = vCatFatture
                        End If

                        vDett.ImportoNetto = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiERRECI.TotaleDaPagare))


                        vDett.FornituraDal = CSV_LeggiCampoData(vSplittato(eIndiciCampiERRECI.PeriodoDal), vDett.DataDocumento)
                        vDett.FornituraAl = CSV_LeggiCampoData(vSplittato(eIndiciCampiERRECI.PeriodoAl), vDett.DataDocumento)
                        ' The description is 'Fornitura ' followed by the period text; both dates
                        ' are read with the document date as second argument.
                        vDett.Descrizione = "Fornitura " & Data_TestoPeriodo(vDett.FornituraDal, vDett.FornituraAl)

                        'Cerco il condominio, in modo da poter legare automaticamente il contatore
                        If Not AssignedAndSet(vCondomino) OrElse vCondomino.Codice <> vDett.CodiceFiscaleCondominio Then
                            vCondomino = MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", vDett.CodiceFiscaleCondominio)
                            If Not AssignedAndSet(vCondomino) Then
                                vDett.Stato = eFlussoFatture_Stato.CondominioNonTrovato
                            End If
                        End If

                        If vDett.Stato <> eFlussoFatture_Stato.CondominioNonTrovato Then
                            vDett.LinkCondominio = vCondomino
                        End If


                        If vDett.Stato = eFlussoFatture_Stato.NessunErrore Then
                            If AssignedAndSet(EsisteFattura(vSplittato(eIndiciCampiERRECI.DataDocumento), vSplittato(eIndiciCampiERRECI.NumeroDocumento))) Then
                                vDett.Stato = eFlussoFatture_Stato.FatturaGiàRegistrata
                            End If
                        End If

                        If vDett.Stato = eFlussoFatture_Stato.NessunErrore Then
                            vDett.LinkRegolaRiparizione = SelezionaRegola(vCondomino.Id, vDett.CodiceFlusso, vDett.DataDocumento)
                            If Not AssignedAndSet(vDett.LinkRegolaRiparizione) Then
                                vDett.Stato = eFlussoFatture_Stato.RegolaNonTrovata
                                vContatore = GetContatore(vCondomino, vDett.CodiceFlusso)
                                If vContatore Is Nothing Then
                                    vDett.Stato = eFlussoFatture_Stato.UtenzaNonTrovata
                                Else
                                    vDett.LinkContatore = vContatore
                                End If
                            Else
                                vDett.LinkContatore = vDett.LinkRegolaRiparizione.LinkContatore
                            End If
                        End If
                    End If
                    If vMostraBarra AndAlso i Mod 10 = 0 Then
                        vBarra.Aggiorna(i, "Importazione dati", "Importati " & i & " elementi...")
                    End If
                Next
                If vMostraBarra Then
                    vBarra.Close()
                End If

            End If
        End If
        Return vRes
    End Function
    ''' <summary>
    ''' Logica di importazione dei dati Unogas.
    ''' Copiata dalla logica originale di GasNetwork.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ImportaUNOGAS() As Boolean
        Dim vTestoFile As String
        Dim i As Integer
        Dim vSplittato() As String
        Dim vRes As Boolean = True
        ' Reads the file with the ISO-8859-1 code page, as every importer here does, so accented
        ' characters in names and descriptions survive the read.
        vTestoFile = FILE_ReadAllText(Percorso, System.Text.Encoding.GetEncoding("iso-8859-1"))
        If vTestoFile <> "" Then
            Dim vRighe() As String
            Dim vNumeroRighe As Integer


            vRighe = vTestoFile.Split(vbCr)
            vNumeroRighe = UBound(vRighe)


            If vNumeroRighe = 0 Then
                MSMsgBox("Il file non contiene terminatori di riga validi...", , vbExclamation)
                vRes = False
            Else


                Dim vBarra As frmProgressBar
                If vNumeroRighe > 10 Then
                    vBarra = New frmProgressBar
                    vBarra.Inizializza(0, vNumeroRighe)
                    vBarra.Show()
                    vBarra.Aggiorna(0, "Importazione fatture", "Lettura documenti...")
                End If

                Dim vCatFatture As CCatalogo
                Dim vCatNCredito As CCatalogo
                Dim vDett As CFlussoFatture_Dettaglio
                Dim vCondomino As CCondominio
                Dim vCodice As String
                Dim vContatore As CContatore
                Dim vTotaleNonImponibile As Decimal
                Dim vArrAllegati As List(Of String)

                vCatFatture = MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD01")
                vCatNCredito = MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD04")

                For i = 1 To vNumeroRighe
                    vTestoFile = vRighe(i)
                    'File scaricabile da portale Gasnetwork, o Linx solar, stando attenti alla codepage con cui viene aperto il file in lettura
                    '(giusto per non complicarmi la vita)
                    vSplittato = CSV_FixCaratteriNonValidi(vTestoFile).Split(";")

                    If vSplittato(0) <> "" Then
                        vDett = Dettagli.AggiungiNuovo
                        vCodice = vSplittato(eIndiciCampiUNOGAS.CFCondominio).Replace("'", "").Trim
                        vDett.CodiceFiscaleCondominio = vCodice
                        vDett.NomeCondominio = vSplittato(eIndiciCampiUNOGAS.NomeCondominio)
                        vDett.CodiceFlusso = vSplittato(eIndiciCampiUNOGAS.CodiceUtenza)
                        vDett.DataDocumento = vSplittato(eIndiciCampiUNOGAS.DataDocumento)
                        vDett.DataScadenza = vSplittato(eIndiciCampiUNOGAS.DataScadenza)

                        vDett.NumeroDocumento = vSplittato(eIndiciCampiUNOGAS.NumeroDocumento)
                        vDett.ImportoImponibile = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiUNOGAS.TotaleImponibile))

                        vCodice = vSplittato(eIndiciCampiUNOGAS.TipoPagamento).ToUpper
                        ' An upper-cased payment code of '2' or 'D' enables payment, again only
                        ' when a due date is present.
                        vDett.AbilitaPagamento = (vCodice = "2" OrElse vCodice = "D") AndAlso vDett.DataScadenza <> CDate(Nothing)

                        ' The non-taxable total is reset for every row and then summed from four
                        ' columns. Example: 10 non-taxable, 2.5 out of scope, 0 exempt and 0
                        ' excluded give 12.5.
                        vTotaleNonImponibile = 0
                        vTotaleNonImponibile += CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiUNOGAS.TotaleNonImponibile))
                        vTotaleNonImponibile += CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiUNOGAS.TotaleFuoriCampoIVA))
                        vTotaleNonImponibile += CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiUNOGAS.TotaleEsenti))
                        vTotaleNonImponibile += CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiUNOGAS.TotaleEscluse))

                        vDett.ImportoNonImponibile = vTotaleNonImponibile
                        vDett.ImportoIva = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiUNOGAS.TotaleIVA))

                        vDett.ImportoRitenutaPrevidenziale = 0
                        vDett.ImportoRitenutaAcconto = 0

                        vDett.ImportoTotale = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiUNOGAS.TotaleDaPagare))
                        If vDett.ImportoTotale < 0 Then
                            vDett.LinkTipoDocumento = vCatNCredito
                        Else
                            vDett.LinkTipoDocumento = vCatFatture
                        End If

                        vDett.ImportoNetto = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiUNOGAS.TotaleDaPagare))


                        ' The competence date fills both ends of the period, and the description
                        ' shows it after ' - competenza al '.
                        vDett.FornituraDal = CSV_LeggiCampoData(vSplittato(eIndiciCampiUNOGAS.DataCompetenza), vDett.DataDocumento)
                        vDett.FornituraAl = CSV_LeggiCampoData(vSplittato(eIndiciCampiUNOGAS.DataCompetenza), vDett.DataDocumento)
                        vDett.Descrizione = vSplittato(eIndiciCampiUNOGAS.Descrizione) &
                        " - competenza al " & FormattaData(vDett.FornituraAl, eTipoFormatoData.eTFD_Italiano)

                        ' ImportaFile routes two supplier codes to this importer. Only the code
                        ' tested here gets attachment paths, so flows of the other code never
                        ' collect PDFs or call the scraper.
                        If CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.UNOGAS AndAlso LinkImpostazioniGlobali.ImportaPDF Then
                            vDett.PercorsoAllegato = My.Computer.FileSystem.GetParentPath(Percorso) & "\" & vSplittato(eIndiciCampiUNOGAS.FilePDF)
                        End If

                        'Cerco il condominio, in modo da poter legare automaticamente il contatore
                        If Not AssignedAndSet(vCondomino) OrElse vCondomino.Codice <> vDett.CodiceFiscaleCondominio Then
                            vCondomino = MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", vDett.CodiceFiscaleCondominio)
                            If Not AssignedAndSet(vCondomino) Then
                                vDett.Stato = eFlussoFatture_Stato.CondominioNonTrovato
                            End If
                        End If

                        If vDett.Stato <> eFlussoFatture_Stato.CondominioNonTrovato Then
                            vDett.LinkCondominio = vCondomino
                        End If


                        If vDett.Stato = eFlussoFatture_Stato.NessunErrore Then
                            If AssignedAndSet(EsisteFattura(vSplittato(eIndiciCampiUNOGAS.DataDocumento), vSplittato(eIndiciCampiUNOGAS.NumeroDocumento))) Then
                                vDett.Stato = eFlussoFatture_Stato.FatturaGiàRegistrata
                            End If
                        End If

                        If vDett.Stato = eFlussoFatture_Stato.NessunErrore Then
                            vDett.LinkRegolaRiparizione = SelezionaRegola(vCondomino.Id, vDett.CodiceFlusso, vDett.DataDocumento)
                            If Not AssignedAndSet(vDett.LinkRegolaRiparizione) Then
                                vDett.Stato = eFlussoFatture_Stato.RegolaNonTrovata
                                vContatore = GetContatore(vCondomino, vDett.CodiceFlusso)
                                If vContatore Is Nothing Then
                                    vDett.Stato = eFlussoFatture_Stato.UtenzaNonTrovata
                                Else
                                    vDett.LinkContatore = vContatore
                                End If
                            Else
                                vDett.LinkContatore = vDett.LinkRegolaRiparizione.LinkContatore
                            End If
                        End If
                    End If

                    If vBarra IsNot Nothing AndAlso i Mod 10 = 0 Then
                        vBarra.Aggiorna(i, "Importazione dati", "Importati " & i & " elementi...")
                    End If
                Next
                If vBarra IsNot Nothing Then
                    vBarra.Close()
                End If

                'Raccolgo l'elenco di file da caricare
                vArrAllegati = New List(Of String)
                ' After the loop, the attachment names of processable details are passed to the
                ' scraper together with the import folder, and its messages are copied into Log.
                ' This runs before ImportaFile checks that the attachments exist, so whatever
                ' ScaricaPDF places in that folder is seen by that check.
                For Each vDett In Dettagli
                    If vDett.PercorsoAllegato <> "" AndAlso vDett.DatoElaborabile Then
                        vArrAllegati.Add(My.Computer.FileSystem.GetName(vDett.PercorsoAllegato))
                    End If
                Next
                If vArrAllegati.Count > 0 Then
                    Dim vScraper As New CFattureTelematiche_Unogas
                    vScraper.ScaricaPDF(My.Computer.FileSystem.GetParentPath(Percorso), vArrAllegati)
                    FunzioniEStampeBralaTix.LOG_CopiaInAltroLog(vScraper.LOG, Log)
                End If

            End If
        End If
        Return vRes
    End Function

    ''' <summary>
    ''' Importer that builds the document number from two columns and computes the supply end from a
    ''' month count. Payment is enabled for every row that has a due date, whatever its payment
    ''' type.
    ''' </summary>
    Private Function ImportaEON() As Boolean
        Dim vTestoFile As String
        Dim i As Integer

        Dim vSplittato() As String
        Dim vRes As Boolean = True
        vTestoFile = FILE_ReadAllText(Percorso, System.Text.Encoding.GetEncoding("iso-8859-1"))
        If vTestoFile <> "" Then
            Dim vRighe() As String
            Dim vNumeroRighe As Integer
            Dim vMostraBarra As Boolean
            Dim vMesi As Integer
            Dim vData As Date

            vRighe = vTestoFile.Split(vbCr)
            vNumeroRighe = UBound(vRighe)

            If vNumeroRighe = 0 Then
                MSMsgBox("Il file non contiene terminatori di riga validi...", , vbExclamation)
                vRes = False
            Else
                If vNumeroRighe <= 10 Then
                    vMostraBarra = False
                Else
                    vMostraBarra = True
                End If

                Dim vBarra As frmProgressBar
                If vMostraBarra Then
                    vBarra = New frmProgressBar
                    vBarra.Inizializza(0, vNumeroRighe)
                    vBarra.Show()
                    vBarra.Aggiorna(0, "Importazione fatture E.ON", "Lettura documenti...")
                End If

                Dim vCatFatture As CCatalogo
                Dim vCatNCredito As CCatalogo
                Dim vDett As CFlussoFatture_Dettaglio
                Dim vCondomino As CCondominio
                Dim vCodice As String
                Dim vContatore As CContatore

                vCatFatture = MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD01")
                vCatNCredito = MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD04")

                For i = 1 To vNumeroRighe
                    vTestoFile = vRighe(i)
                    vSplittato = CSV_FixCaratteriNonValidi(vTestoFile).Split(";")

                    If vSplittato(0) <> "" Then
                        vDett = Dettagli.AggiungiNuovo
                        ' The fiscal code is used as read, with no apostrophe removal or trimming.
                        vCodice = vSplittato(eIndiciCampiEON.CFCondominio)
                        vDett.CodiceFiscaleCondominio = vCodice
                        vDett.NomeCondominio = vSplittato(eIndiciCampiEON.NomeCondominio)
                        vDett.CodiceFlusso = vSplittato(eIndiciCampiEON.CodiceUtenza)
                        vDett.DataDocumento = vSplittato(eIndiciCampiEON.DataDocumento)
                        vDett.DataScadenza = vSplittato(eIndiciCampiEON.DataScadenza)
                        ' The number and the year column are joined with '/'; for example, 345 and
                        ' year column value YY give '345/YY'. The duplicate check below uses this
                        ' joined value and the detail's date, not the raw columns.
                        vDett.NumeroDocumento = vSplittato(eIndiciCampiEON.NumeroDocumento) & "/" & vSplittato(eIndiciCampiEON.AnnoDocumento)

                        vDett.AbilitaPagamento = vDett.DataScadenza <> CDate(Nothing)

                        ' Dots are turned into commas before parsing, so a value like '123.45'
                        ' reaches CSV_LeggiCampoNumerico as '123,45'.
                        vDett.ImportoTotale = CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiEON.TotaleDaPagare).Replace(".", ","))
                        If vDett.ImportoTotale < 0 Then
                            vDett.LinkTipoDocumento = vCatNCredito
                        Else
                            vDett.LinkTipoDocumento = vCatFatture
                        End If

                        vDett.ImportoNetto = vDett.ImportoTotale


                        ' The month count sets the end date: the start plus that many months,
                        ' minus one day. Example: a start on the 1st of a month with 3 months ends
                        ' on the last day of the third month. Zero months makes start and end the
                        ' same day.
                        vMesi = CInt(CSV_LeggiCampoNumerico(vSplittato(eIndiciCampiEON.Mensilità)))
                        vDett.FornituraDal = CSV_LeggiCampoData(vSplittato(eIndiciCampiEON.PeriodoDal), Nothing)
                        If vMesi = 0 Then
                            vData = vDett.FornituraDal
                        Else
                            vData = vDett.FornituraDal.AddMonths(vMesi)
                            vData = vData.AddDays(-1)
                        End If

                        vDett.FornituraAl = vData


                        vDett.Descrizione = "Fornitura " & Data_TestoPeriodo(vDett.FornituraDal, vDett.FornituraAl)

                        'Cerco il condominio, in modo da poter legare automaticamente il contatore
                        If Not AssignedAndSet(vCondomino) OrElse vCondomino.Codice <> vDett.CodiceFiscaleCondominio Then
                            vCondomino = MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", vDett.CodiceFiscaleCondominio)
                            If Not AssignedAndSet(vCondomino) Then
                                vDett.Stato = eFlussoFatture_Stato.CondominioNonTrovato
                            End If
                        End If

                        If vDett.Stato <> eFlussoFatture_Stato.CondominioNonTrovato Then
                            vDett.LinkCondominio = vCondomino
                        End If


                        If vDett.Stato = eFlussoFatture_Stato.NessunErrore Then
                            If AssignedAndSet(EsisteFattura(vDett.DataDocumento, vDett.NumeroDocumento)) Then
                                vDett.Stato = eFlussoFatture_Stato.FatturaGiàRegistrata
                            End If
                        End If

                        If vDett.Stato = eFlussoFatture_Stato.NessunErrore Then
                            vDett.LinkRegolaRiparizione = SelezionaRegola(vCondomino.Id, vDett.CodiceFlusso, vDett.DataDocumento)
                            If Not AssignedAndSet(vDett.LinkRegolaRiparizione) Then
                                vDett.Stato = eFlussoFatture_Stato.RegolaNonTrovata
                                vContatore = GetContatore(vCondomino, vDett.CodiceFlusso)
                                If vContatore Is Nothing Then
                                    vDett.Stato = eFlussoFatture_Stato.UtenzaNonTrovata
                                Else
                                    vDett.LinkContatore = vContatore
                                End If
                            Else
                                vDett.LinkContatore = vDett.LinkRegolaRiparizione.LinkContatore
                            End If
                        End If
                    End If

                    If vMostraBarra AndAlso i Mod 10 = 0 Then
                        vBarra.Aggiorna(i, "Importazione dati", "Importati " & i & " elementi...")
                    End If
                Next

                If vMostraBarra Then
                    vBarra.Close()
                End If
            End If
        End If
        Return vRes
    End Function
    ''' <summary>
    ''' Importer for a file with several record types. A '00' row opens a document, the '01' rows
    ''' directly after it add taxable and VAT amounts, and '03' rows up to the next '00' give the
    ''' code and period. Meters are searched across all condominiums by code, and the condominium
    ''' and its fiscal code are taken from the meter found.
    ''' </summary>
    Private Function ImportaDOLOMITI() As Boolean
        Dim vTestoFile As String
        Dim i, vRigaCorrente, vConta As Integer
        Dim j As Integer
        Dim vSplittato() As String

        Dim vRes As Boolean = True
        vTestoFile = FILE_ReadAllText(Percorso, System.Text.Encoding.GetEncoding("iso-8859-1"))
        If vTestoFile <> "" Then
            Dim vRighe() As String
            Dim vNumeroRighe As Integer
            Dim vMostraBarra As Boolean

            vRighe = vTestoFile.Split(vbCr)
            vNumeroRighe = UBound(vRighe)

            Dim vSplittatoAssoc() As String

            vRigaCorrente = 0
            vConta = 0
            ' The first pass only counts '03' rows to size the progress bar; the second pass does
            ' the import. Both passes start at index 0 and recognise rows by their record type, so
            ' rows of other types are ignored.
            For i = 0 To vNumeroRighe
                vTestoFile = vRighe(i)
                vSplittato = CSV_FixCaratteriNonValidi(vTestoFile).Split(";")
                If vSplittato(0) = "03" Then
                    vConta += 1
                End If
            Next

            If vConta <= 10 Then
                vMostraBarra = False
            Else
                vMostraBarra = True
            End If

            Dim vBarra As frmProgressBar
            If vMostraBarra Then
                vBarra = New frmProgressBar
                vBarra.Inizializza(0, vConta)
                vBarra.Show()
                vBarra.Aggiorna(0, "Importazione dati DOLOMITI ENERGIA", "Lettura dati...")
            End If


            Dim vCatFatture As CCatalogo
            Dim vDett As CFlussoFatture_Dettaglio
            Dim vCollCont As CPerCollection
            Dim vCond As CCondominio
            Dim vContatore As CContatore
            Dim vIn As String
            Dim vNumero As String

            vCatFatture = MainDB.TrovaCollezioneGlobale("TipiFattura").TrovaIlPrimoDalValoreDelCampo("Valore", "TD01")
            vContatore = New CContatore


            For i = 0 To vNumeroRighe
                vTestoFile = vRighe(i)
                'File scaricabile da portale Dolomiti Energia
                vSplittato = CSV_FixCaratteriNonValidi(vTestoFile).Split(";")
                If vSplittato(0) = "00" Then
                    vRigaCorrente = vRigaCorrente + 1
                    vDett = Dettagli.AggiungiNuovo

                    vDett.NomeCondominio = vSplittato(eIndiciCampiDOLOMITI_00.RagioneSociale)
                    vDett.DataDocumento = vSplittato(eIndiciCampiDOLOMITI_00.DataFattura)
                    vDett.NumeroDocumento = vSplittato(eIndiciCampiDOLOMITI_00.NumeroFattura)
                    vDett.DataScadenza = vSplittato(eIndiciCampiDOLOMITI_00.DataScadenza)
                    ' The total is assigned from the raw string by implicit conversion, and the
                    ' net equals it. Every document is typed with the TD01 entry, whatever the
                    ' sign of its total.
                    vDett.ImportoTotale = vSplittato(eIndiciCampiDOLOMITI_00.TotaleDaPagare)
                    vDett.ImportoNetto = vDett.ImportoTotale

                    vNumero = vSplittato(eIndiciCampiDOLOMITI_00.MetodoPagamento).ToLower
                    ' Lower-cased payment codes 'r', 'p' and 's' enable payment when a due date
                    ' exists. For any other code, AbilitaPagamento is left untouched.
                    If vNumero = "r" Or vNumero = "p" Or vNumero = "s" Then
                        vDett.AbilitaPagamento = vDett.DataScadenza <> CDate(Nothing)
                    End If

                    'Calcolo l'imponibile e l'IVA
                    For j = (i + 1) To vNumeroRighe
                        vTestoFile = vRighe(j)
                        vSplittatoAssoc = CSV_FixCaratteriNonValidi(vTestoFile).Split(";")
                        If vSplittatoAssoc(0) = "01" Then
                            vDett.ImportoImponibile += vSplittatoAssoc(eIndiciCampiDOLOMITI_01.Imponibile)
                            vDett.ImportoIva += vSplittatoAssoc(eIndiciCampiDOLOMITI_01.IVA)
                        Else
                            Exit For
                        End If
                    Next


                    vDett.LinkTipoDocumento = vCatFatture

                    ' Scans forward until the next '00' row. If several '03' rows appear, the last
                    ' one decides the code, the period and the description.
                    For j = (i + 1) To vNumeroRighe
                        vTestoFile = vRighe(j)
                        vSplittatoAssoc = CSV_FixCaratteriNonValidi(vTestoFile).Split(";")
                        If vSplittatoAssoc(0) = "03" Then
                            vDett.CodiceFlusso = vSplittatoAssoc(eIndiciCampiDOLOMITI_03.POD)
                            vDett.FornituraDal = CSV_LeggiCampoData(vSplittatoAssoc(eIndiciCampiDOLOMITI_03.PeriodoDal), vDett.DataDocumento)
                            vDett.FornituraAl = CSV_LeggiCampoData(vSplittatoAssoc(eIndiciCampiDOLOMITI_03.PeriodoAl), vDett.DataDocumento)
                            vDett.Descrizione = "Fornitura dal " & FormattaData(vDett.FornituraDal, eTipoFormatoData.eTFD_Italiano) &
                                " al " & FormattaData(vDett.FornituraAl, eTipoFormatoData.eTFD_Italiano)
                        Else
                            If vSplittatoAssoc(0) = "00" Then
                                Exit For
                            End If
                        End If
                    Next

                    'Cerco il condominio associato al numero di utenza
                    If vContatore.NumeroUtenza <> vSplittato(eIndiciCampiDOLOMITI_00.NumeroUtenza) Then
                        vCollCont = New CPerCollection(True, Me, MainDB)
                        vCollCont.CaricaElementi(GetType(CContatore))

                        vIn = "Select Id From Contatori Where (Numero_Utenza = " & MainDB.SqlString(vDett.CodiceFlusso) & " or Matricola = " & MainDB.SqlString(vDett.CodiceFlusso) & ")"
                        vCollCont.ListaCondizioni.AggiungiFiltro("", "Id", " In ", "(" & vIn & ")")
                        vCollCont.Carica()
                        vCond = New CCondominio
                        vContatore = New CContatore
                    End If

                    ' Zero meters means UtenzaNonTrovata. More than one means UtenzaNonUnivoca,
                    ' keeping a condominium only if all meters share it. Exactly one supplies both
                    ' the meter and its condominium.
                    If vCollCont.Count = 0 Then
                        'CONTATORE NON TROVATO
                        vDett.Stato = eFlussoFatture_Stato.UtenzaNonTrovata
                    ElseIf vCollCont.Count > 1 Then
                        'TROPPI CONTATORI
                        vDett.Stato = eFlussoFatture_Stato.UtenzaNonUnivoca

                        Dim vCondomino As CCondominio
                        Dim vCont As CContatore
                        vCondomino = New CCondominio
                        ' When several meters match, the condominium of the first is kept while
                        ' the others agree. The first difference replaces it with an empty
                        ' CCondominio and ends the loop.
                        For Each vCont In vCollCont
                            If vCondomino.Id = 0 Then
                                vCondomino = vCont.LinkCondominio
                            Else
                                If vCondomino.Id <> vCont.LinkCondominio.Id Then
                                    vCondomino = New CCondominio
                                    Exit For
                                End If
                            End If
                        Next
                        If AssignedAndSet(vCont) Then
                            vCond = vCondomino
                        End If

                    Else
                        vContatore = vCollCont(0)
                        vCond = vContatore.LinkCondominio
                    End If


                    vDett.LinkCondominio = vCond
                    vDett.LinkContatore = vContatore
                    vDett.CodiceFiscaleCondominio = vCond.CodiceFiscale

                    ' Unlike the other importers, this duplicate check does not depend on Stato.
                    ' An already registered invoice reports FatturaGiàRegistrata even when the
                    ' meter was missing or not unique.
                    If AssignedAndSet(EsisteFattura(vSplittato(eIndiciCampiDOLOMITI_00.DataFattura), vSplittato(eIndiciCampiDOLOMITI_00.NumeroFattura))) Then
                        vDett.Stato = eFlussoFatture_Stato.FatturaGiàRegistrata
                    End If

                    If vDett.Stato = eFlussoFatture_Stato.NessunErrore Then
                        ' The rule is chosen with the meter's condominium Id and the supply end
                        ' date taken from the last '03' row.
                        vDett.LinkRegolaRiparizione = SelezionaRegola(vCond.Id, vDett.CodiceFlusso, vDett.FornituraAl)
                        If Not AssignedAndSet(vDett.LinkRegolaRiparizione) Then
                            vDett.Stato = eFlussoFatture_Stato.RegolaNonTrovata
                        End If
                    End If
                End If

                If vMostraBarra AndAlso vConta Mod 10 = 0 Then
                    vBarra.Aggiorna(i, "Importazione dati", "Importati " & vRigaCorrente & " elementi...")
                End If
            Next
            If vMostraBarra Then
                vBarra.Close()
            End If
        End If

        Return vRes
    End Function
    Public Function IsFlussoUtenza() As Boolean
        ' Every code except SingoloFornitore counts as a utility flow. This decides how
        ' SelezionaRegola matches codes and how Contabilizza describes and links each entry.
        Return CodiceFornitoreFlusso <> eFlussoFatture_CodiceFornitoreFlusso.SingoloFornitore
    End Function
    ''' <summary>
    ''' Posts the processable details after user confirmation. It builds one registration-settings
    ''' item per detail, checks the payment exceptions, opens the editing form, copies the choices
    ''' back, then creates and saves the entries. It returns False when there are no details, when
    ''' the exception check fails or when the form is not confirmed.
    ''' </summary>
    Public Function Contabilizza() As Boolean
        Dim vContabilizzato As Boolean = False

        If Dettagli.Count > 0 Then
            ' Declared as Object, so AggiungiNuovo and the For Each loops over it are late-bound.
            Dim vColl As Object
            Dim vFlusso As CFlussoFatture_Dettaglio
            Dim vImpReg As CFlussoFatture_ImpostazioniRegistrazione

            ' Messages left over from the import are discarded, so the final log shows only
            ' posting results.
            Log.Clear()
            vColl = New CPerCollection(True, Me, MainDB)
            vColl.ClasseElementi = GetType(CFlussoFatture_ImpostazioniRegistrazione)

            For Each vFlusso In Dettagli
                If vFlusso.DatoElaborabile Then
                    ' Each settings item keeps its detail in LinkOggettoCollegato. The copy-back
                    ' loop later finds the detail again by reference identity.
                    vImpReg = vColl.AggiungiNuovo
                    vImpReg.LinkOggettoCollegato = vFlusso

                    If IsFlussoUtenza() Then
                        vImpReg.Descrizione = "Utenza " & vFlusso.CodiceFlusso & " - " & vFlusso.Descrizione
                        vImpReg.LinkContatore = vFlusso.LinkContatore
                        ' If the import did not link a condominium, the meter's own condominium is
                        ' used instead.
                        If AssignedAndSet(vFlusso.LinkCondominio) Then
                            vImpReg.LinkCondominio = vFlusso.LinkCondominio
                        Else
                            'Non dimenticarsi di registrare anche il condominio a cui appartiene l'utenza selezionata
                            If AssignedAndSet(vFlusso.LinkContatore.LinkCondominio) Then
                                vImpReg.LinkCondominio = vFlusso.LinkContatore.LinkCondominio
                            End If

                        End If
                    Else
                        vImpReg.LinkCondominio = vFlusso.LinkCondominio
                        vImpReg.Descrizione = "Flusso " & vFlusso.CodiceFlusso & " - " & vFlusso.Descrizione
                    End If
                    ' The formatted net amount is put in front of the description, giving for
                    ' example the currency text of 120 followed by 'Utenza <code> -
                    ' <description>'.
                    vImpReg.Descrizione = FormattaValuta(vFlusso.ImportoNetto) & " " & vImpReg.Descrizione

                    vImpReg.ChiediContoPagamento = vFlusso.AbilitaPagamento
                    If AssignedAndSet(vFlusso.LinkRegolaRiparizione) Then
                        vImpReg.LinkEsercizio = vFlusso.LinkRegolaRiparizione.LinkEsercizio
                        vImpReg.LinkRegola = vFlusso.LinkRegolaRiparizione
                    End If

                    ' A predefined bridge account of the exercise is proposed only when the rule
                    ' provided an exercise and a payment account is requested.
                    If AssignedAndSet(vImpReg.LinkEsercizio) AndAlso vImpReg.ChiediContoPagamento Then
                        vImpReg.LinkPonteEsercizioConto = vImpReg.LinkEsercizio.GetPonteEsercizioContoPredefinito_BancaPosta
                    End If

                End If
            Next

            Dim vLogEccezioni As New List(Of CMessaggio)

            'Carico le eccezioni per chiedere conferma
            Dim vEccezioni As CPerCollection
            vEccezioni = New CPerCollection(True, Me, MainDB)
            vEccezioni.CaricaElementi(GetType(CEccezione))

            ' Exceptions are gathered only for items that request a payment account, using today's
            ' date, the item's condominium and the flow's supplier.
            For Each vImpReg In vColl
                If vImpReg.ChiediContoPagamento Then
                    vEccezioni.AggiungiSottoCollezione(MainGestoreEccezioni.GetEccezioni(eEccezioniTipo.PagamentoFornitore, Today.Date, vImpReg.LinkCondominio, LinkFornitore))
                End If
            Next

            'Devo verificare eventuali eccezioni, perchè devo attribuire se le eccezioni lo richiedono dei Conti Bancari specifici
            If Not MainGestoreEccezioni.VerificaEccezioni(MainGestoreEccezioni.GetCatalogoTipo(eEccezioniTipo.PagamentoFornitore), vEccezioni, vLogEccezioni) Then
                Return False
            End If

            ' The form edits the settings items in place, and its outcome is read back from
            ' MainController.LastModalResult.
            MainController.CreaForm(vColl, Me, Nothing, Nothing, Nothing, Nothing, Me, False, True, False)


            If MainController.LastModalResult = DialogResult.OK Then


                Dim vImpostazioni As CFlussoFatture_ImpostazioniRegistrazione
                For Each vImpostazioni In vColl
                    ' For each confirmed item, the matching detail receives the possibly edited
                    ' rule and, when payment is requested, the bridge account. Its state is forced
                    ' to NessunErrore so CreaSpeseConsuntive will process it.
                    For Each vFlusso In Dettagli
                        If vImpostazioni.LinkOggettoCollegato Is vFlusso Then
                            vFlusso.LinkRegolaRiparizione = vImpostazioni.LinkRegola
                            If vImpostazioni.ChiediContoPagamento Then
                                vFlusso.LinkPonteEsercizioConto = vImpostazioni.LinkPonteEsercizioConto
                            End If
                            vFlusso.Stato = eFlussoFatture_Stato.NessunErrore
                            Exit For
                        End If
                    Next
                Next
                ' The result is True only if every entry was created and every save succeeded. Any
                ' resulting messages are then shown under the supplier's name.
                vContabilizzato = CreaSpeseConsuntive()

                If Log.Count > 0 Then
                    Dim vRis As New frmMessaggio
                    vRis.Carica(0, Log, "FLUSSO FATTURE " & LinkFornitore.RagioneSociale, , "Risultato importazione automatica fatture", "Dettagli")
                End If

            End If


        End If

        Return vContabilizzato

    End Function
    ''' <summary>
    ''' Checks before import. A defined supplier code is required, and so is a supplier link.
    ''' Utility flows take the supplier from the global settings; if it is missing, they open the
    ''' settings editor and fail. Single-supplier flows ask the user to choose a supplier and fail
    ''' only if the choice is cancelled.
    ''' </summary>
    Public Function VerificaRequisitiFlusso() As Boolean
        Dim vAna As CAnagrafica
        If CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.Non_Definito Then
            MSMsgBox("Indicare il tipo di flusso da importare...", , MsgBoxStyle.Exclamation)
            Return False
        End If


        LinkFornitore = GetFornitore()
        If Not AssignedAndSet(LinkFornitore) Then
            If CodiceFornitoreFlusso <> eFlussoFatture_CodiceFornitoreFlusso.SingoloFornitore Then
                MSMsgBox("E' necessario impostare il fornitore da associare automaticamente a questo flusso di utenze...", , MsgBoxStyle.Exclamation)
                Dim vImpostazioniGlobali As New CFlussoFatture_ImpostazioniGlobali
                vImpostazioniGlobali.RichiamaModifica()
                Return False
            Else
                vAna = SelezionaAnagrafica(, , , , eTipoSceltaCollection.FlussoFatture_FornitoreGenerico)
                If vAna IsNot Nothing Then
                    LinkFornitore = vAna
                Else
                    Return False
                End If
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' Aggiorna i log relativi all'allegato, inserendo il file da importare o provvedendo ad annullarne l'importazione
    ''' se non è assegnato a questo dettaglio del flusso. Non blocca l'importazione dei dati, ma blocca il collegamento dell'allegato
    ''' ad un certo dettaglio. Lo aggiunge ad un log che deve poi essere caricato nell'elenco dell'output.
    ''' </summary>
    ''' <param name="pDettaglio">Dettaglio della fattura a cui è associato l'allegato</param>
    ''' <param name="pGruppoLog">gruppo del messaggio</param>
    ''' <remarks></remarks>
    Public Sub AggiornaLogAllegato(ByVal pDettaglio As CFlussoFatture_Dettaglio, ByVal pGruppoLog As String)
        If pDettaglio.PercorsoAllegato <> "" Then
            Dim vMsg As CMessaggio
            vMsg = New CMessaggio(, , pGruppoLog, )
            If Not My.Computer.FileSystem.FileExists(pDettaglio.PercorsoAllegato) Then
                vMsg.Icona = My.Resources.Lvw_Warning16
                vMsg.Testo = " - impossibile trovare il file PDF da allegare automaticamente: " & My.Computer.FileSystem.GetName(pDettaglio.PercorsoAllegato)
                ' Clearing the path means SalvaSpeseConsuntive will not create an attachment for
                ' this detail. The import itself is not blocked.
                pDettaglio.PercorsoAllegato = ""
            Else
                vMsg.Testo = " - verrà allegato il file " & My.Computer.FileSystem.GetName(pDettaglio.PercorsoAllegato)
            End If
            Log.Add(vMsg)
        End If
    End Sub
    ''' <summary>
    ''' Gets or receives the file, clears the previous details and log, runs the importer for the
    ''' supplier code, checks attachment storage, logs each detail under a group by its state, and
    ''' asks whether to continue when some details failed. It returns True when every detail is
    ''' clean, or when the user agrees to go on with the processable ones.
    ''' </summary>
    Public Function ImportaFile(ByVal pSender As Object, Optional pPercorso As String = "") As Boolean
        Dim vRes As Boolean = True

        ' Percorso is blanked first, so a cancelled dialog leaves no stale path behind.
        Percorso = ""

        If pPercorso = "" Then
            Dim vDlg As New OpenFileDialog
            Dim vParam As CParametroSistema
            vParam = MainInstaller.GetParametroLocale("Cartelle", "Utenze", True, False)

            If MainController.IsDebuggingDorrezo Then
                vDlg.InitialDirectory = "c:\progetti\clienti"
            Else
                vDlg.InitialDirectory = vParam.ValorePath
            End If

            vDlg.Filter = "Flussi|*.csv"
            ' The title uses LinkFornitore, so VerificaRequisitiFlusso must have set it before
            ' this is called.
            vDlg.Title = LinkFornitore.RagioneSociale & " - Selezionare il flusso da importare"

            If vDlg.ShowDialog = DialogResult.OK Then
                Percorso = vDlg.FileName
            Else
                Return False
            End If
        Else
            Percorso = pPercorso
        End If


        ' A missing file returns before anything is cleared, so the details and log of an earlier
        ' import remain.
        If Not My.Computer.FileSystem.FileExists(Percorso) Then
            MSMsgBox("Il percorso " & pPercorso & " non è un file valido...", pSender, MsgBoxStyle.Exclamation)
            Return False
        End If

        'Carico e avvio i log
        Dim vMsg As CMessaggio

        'Svuoto gli eventuali file precedentemente importati
        Dettagli.Clear()
        Log.Clear()

        vMsg = New CMessaggio(My.Resources.Lvw_Info16, "", "Parametri di importazione", )
        ' The first log line records which payment confirmation setting is active. Because it is
        ' always added, the log is never empty when the final block runs.
        If LinkImpostazioniGlobali.ConfermaSoloIPagamentiScaduti Then
            vMsg.Testo = "Conferma solo i pagamenti scaduti: " & "SI"
        Else
            vMsg.Testo = "Conferma tutti i pagamenti: " & IIf(LinkImpostazioniGlobali.ConfermaIPagamenti, "SI", "NO")
        End If
        Log.Add(vMsg)

        ' Each branch logs the supplier name from its own link in the global settings, then runs
        ' its importer. Codes with no branch, including SingoloFornitore, use the generic importer
        ' and log no supplier line.
        If CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.DUFERCO Then
            vMsg = New CMessaggio(My.Resources.Lvw_Info16, "Fornitore: " & LinkImpostazioniGlobali.LinkDuferco.RagioneSociale, "Parametri di importazione", )
            Log.Add(vMsg)
            vRes = ImportaDUFERCO()
        ElseIf CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.ENERGRID Then
            vMsg = New CMessaggio(My.Resources.Lvw_Info16, "Fornitore: " & LinkImpostazioniGlobali.LinkEnergrid.RagioneSociale, "Parametri di importazione", )
            Log.Add(vMsg)
            vRes = ImportaENERGRID()
        ElseIf CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.DOLOMITI Then
            vMsg = New CMessaggio(My.Resources.Lvw_Info16, "Fornitore: " & LinkImpostazioniGlobali.LinkDolomitiEnergia.RagioneSociale, "Parametri di importazione", )
            Log.Add(vMsg)
            vRes = ImportaDOLOMITI()
        ElseIf CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.ENEL Then
            vMsg = New CMessaggio(My.Resources.Lvw_Info16, "Fornitore: " & LinkImpostazioniGlobali.LinkEnel.RagioneSociale, "Parametri di importazione", )
            Log.Add(vMsg)
            vRes = ImportaENEL()
        ElseIf CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.EON Then
            vMsg = New CMessaggio(My.Resources.Lvw_Info16, "Fornitore: " & LinkImpostazioniGlobali.LinkEON.RagioneSociale, "Parametri di importazione", )
            Log.Add(vMsg)
            vRes = ImportaEON()
        ElseIf CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.UNOGAS Then
            vMsg = New CMessaggio(My.Resources.Lvw_Info16, "Fornitore: " & LinkImpostazioniGlobali.LinkUnogas.RagioneSociale, "Parametri di importazione", )
            Log.Add(vMsg)
            vRes = ImportaUNOGAS()
        ElseIf CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.GEONORDEST Then
            vMsg = New CMessaggio(My.Resources.Lvw_Info16, "Fornitore: " & LinkImpostazioniGlobali.LinkGeoNordEst.RagioneSociale, "Parametri di importazione", )
            Log.Add(vMsg)
            ' Calls the same importer as the branch above. Inside it, attachment paths are set
            ' only for the other code, so this branch never collects PDFs.
            vRes = ImportaUNOGAS()
        ElseIf CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.ERRECI Then
            vMsg = New CMessaggio(My.Resources.Lvw_Info16, "Fornitore: " & LinkImpostazioniGlobali.LinkErreci.RagioneSociale, "Parametri di importazione", )
            Log.Add(vMsg)
            vRes = ImportaERRECI()
        ElseIf CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.SIMECOM Then
            vMsg = New CMessaggio(My.Resources.Lvw_Info16, "Fornitore: " & LinkImpostazioniGlobali.LinkSimecom.RagioneSociale, "Parametri di importazione", )
            Log.Add(vMsg)
            vRes = ImportaSIMECOM()
        ElseIf CodiceFornitoreFlusso = eFlussoFatture_CodiceFornitoreFlusso.AMCASALESE Then
            vMsg = New CMessaggio(My.Resources.Lvw_Info16, "Fornitore: " & LinkImpostazioniGlobali.LinkAMCasalese.RagioneSociale, "Parametri di importazione", )
            Log.Add(vMsg)
            vRes = ImportaAMCasalese()
        Else
            vRes = ImportaFattureSingoloFornitore()
        End If

        If vRes Then
            Dim vDett As CFlussoFatture_Dettaglio
            'Verifico la cartella condivisa, necessaria per l'archiviazione automatica dei PDF
            If ServeImportazioneAllegati() Then
                Dim vErroreMessaggio As Boolean = False
                Dim vPercorsoArchivioCond As String = ""

                If CartellaCondivisa_GetPercorso(vErroreMessaggio, vPercorsoArchivioCond) = "" Then
                    vMsg = New CMessaggio(My.Resources.Lvw_Warning16, "", "Parametri di importazione", )
                    vMsg.Testo = "L'archiviazione degli eventuali PDF con le fatture non sarà effettuata:"
                    Log.Add(vMsg)
                    vMsg = New CMessaggio(, "", "Parametri di importazione", )
                    vMsg.Testo = " - la cartella dei documenti condivisi non è ancora stata impostata o non è più accessibile"
                    Log.Add(vMsg)
                    For Each vDett In Dettagli
                        vDett.PercorsoAllegato = ""
                    Next
                End If
            End If

            Dim vGruppo As String

            ' Each detail yields one message, grouped by its state. Processable details also get
            ' an attachment line from AggiornaLogAllegato under the same group.
            For Each vDett In Dettagli
                vMsg = Nothing
                Select Case vDett.Stato
                    Case eFlussoFatture_Stato.NessunErrore
                        'reimposto il gruppo (nel caso avessi più fatture nello stesso condominio darei errore
                        vGruppo = "Documenti pronti per la registrazione"
                        vMsg = New CMessaggio(My.Resources.Lvw_Info16, "", , )
                        vMsg.Gruppo = vGruppo
                        vMsg.Testo = vDett.NomeCondominio & " - codice " & vDett.CodiceFlusso & " - " & vDett.Descrizione
                        Log.Add(vMsg)
                    Case eFlussoFatture_Stato.RegolaNonTrovata
                        'reimposto il gruppo (nel caso avessi più fatture nello stesso condominio darei errore
                        vGruppo = "Documenti che necessitano di intervento manuale per essere elaborati"
                        vMsg = New CMessaggio(My.Resources.Lvw_Warning16, "", , )
                        vMsg.Gruppo = vGruppo
                        vMsg.Testo = vDett.NomeCondominio & " - codice " & vDett.CodiceFlusso &
                                                    ": in data " & IIf(vDett.DataScadenza <> CDate(Nothing), FormattaData(vDett.DataScadenza, eTipoFormatoData.eTFD_Italiano), FormattaData(vDett.DataDocumento, eTipoFormatoData.eTFD_Italiano)) &
                                                    " impossibile selezionare una regola di ripartizione"
                        Log.Add(vMsg)
                    Case eFlussoFatture_Stato.UtenzaNonTrovata
                        'reimposto il gruppo (nel caso avessi più fatture nello stesso condominio darei errore
                        vGruppo = "Utenze non trovate"
                        vMsg = New CMessaggio(My.Resources.Lvw_Errore16, "", , )
                        vMsg.Gruppo = vGruppo
                        vMsg.Testo = vDett.NomeCondominio & " - utenza " & vDett.CodiceFlusso &
                                                    ": impossibile trovare il contatore"
                        Log.Add(vMsg)
                    Case eFlussoFatture_Stato.UtenzaNonUnivoca
                        'reimposto il gruppo (nel caso avessi più fatture nello stesso condominio darei errore
                        vGruppo = "Contatori duplicati"
                        vMsg = New CMessaggio(My.Resources.Lvw_Warning16, "", , )
                        vMsg.Gruppo = vGruppo
                        vMsg.Testo = vDett.NomeCondominio & " - utenza " & vDett.CodiceFlusso &
                                                    ": esistono più contatori con questo codice"
                        Log.Add(vMsg)
                    Case eFlussoFatture_Stato.CodiceFlussoNonTrovato
                        'reimposto il gruppo (nel caso avessi più fatture nello stesso condominio darei errore
                        vGruppo = "Codice flusso non trovato"
                        vMsg = New CMessaggio(My.Resources.Lvw_Errore16, "", , )
                        vMsg.Gruppo = vGruppo
                        vMsg.Testo = vDett.NomeCondominio & " - codice " & vDett.CodiceFlusso &
                                                    ": impossibile trovare una regola collegata a questo codice"
                        Log.Add(vMsg)
                    Case eFlussoFatture_Stato.CondominioNonTrovato
                        'NON FACCIO NULLA PER ORA... NON CARICO NULLA e NON creo le spese.
                        'All'inizio ho un log con i condomini non caricati con un messaggio critico
                        vGruppo = "Condomini non trovati"
                        vMsg = New CMessaggio(My.Resources.Lvw_Errore16, "C.F. " & vDett.CodiceFiscaleCondominio & " - " & vDett.NomeCondominio & ": non presente in archivio", , )
                        vMsg.Gruppo = vGruppo
                        Log.Add(vMsg)

                    Case eFlussoFatture_Stato.FatturaGiàRegistrata
                        'NON FACCIO NULLA PER ORA... NON CARICO NULLA e NON creo le spese.
                        vGruppo = "Documento già registrato"
                        vMsg = New CMessaggio(My.Resources.Lvw_Ok16, "", , )
                        vMsg.Gruppo = vGruppo
                        Dim vTesto As String
                        vTesto = vDett.NomeCondominio & " - codice " & vDett.CodiceFlusso & ": "
                        If vDett.LinkTipoDocumento.Valore = "TD01" Then
                            vTesto = vTesto & " FT. "
                        Else
                            vTesto = vTesto & " N.C. "
                        End If
                        vTesto = vTesto & vDett.NumeroDocumento & " del " & FormattaData(vDett.DataDocumento, eTipoFormatoData.eTFD_Italiano) & " già registrata in precedenza"
                        vMsg.Testo = vTesto
                        Log.Add(vMsg)

                    ' Any state not listed above halts in the debugger through Stop.
                    Case Else
                        Stop

                End Select

                If vDett.DatoElaborabile Then
                    'Aggiungo questo documento al log.
                    'con l'utilizzo del gruppo vgruppo e l'assegnamento del documento che è già stato caricato
                    AggiornaLogAllegato(vDett, vGruppo)
                End If
                ' With SeparaCondominiInReport set, an empty Gruppo is filled with the
                ' condominium's name and fiscal code. CreaSpeseConsuntive and SalvaSpeseConsuntive
                ' later use it as the page separator of their messages.
                If vDett.Gruppo = "" AndAlso LinkImpostazioniGlobali.SeparaCondominiInReport Then
                    vDett.Gruppo = vDett.NomeCondominio & " - C.F. " & vDett.CodiceFiscaleCondominio
                End If

                ' Any detail that is not clean makes the overall result False, even when other
                ' details are ready.
                If vDett.Stato <> eFlussoFatture_Stato.NessunErrore Then
                    vRes = False
                End If

            Next
        End If

        ' The parameters message guarantees the log is not empty here, so this block decides the
        ' return. Errors together with processable details ask the user whether to continue;
        ' errors with none show a critical message and return False.
        If Log.Count > 0 Then
            Dim vRis As New frmMessaggio
            vRis.Carica(0, Log, "FLUSSO FATTURE " & LinkFornitore.RagioneSociale, , "Risultato importazione file", "Dettagli")
            If Not vRes Then
                Dim vTesto As String
                vTesto = "Sono stati trovati errori durante la verifica del file"

                If EsistonoDatiElaborabili() Then
                    vTesto &= " ma alcune fatture sono state lette correttamente e possono essere importate, si desidera continuare ugualmente?"
                    If MSMsgBox(vTesto, , MsgBoxStyle.Question Or MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    vTesto &= " e non sono state trovate fatture da poter importare, l'operazione verrà annullata."
                    MSMsgBox(vTesto, , MsgBoxStyle.Critical)
                    Return False
                End If
            Else
                Return True
            End If
        End If


        Return vRes
    End Function
    ''' <summary>
    ''' Cerca una fattura del tipo pData/pNumero associato a questo fornitore
    ''' </summary>
    Public Function EsisteFattura(pData As Date, pNumero As String) As CFattura
        ' Queries the current supplier's invoices with exactly this date and with the number
        ' compared lower-cased on both sides. It returns the first match, or Nothing when there is
        ' none. The importers pass string columns, so pData is converted from text implicitly, and
        ' an unparsable date raises InvalidCastException.
        Dim vColl As New CPerCollection(True, Me, MainDB)

        vColl.CaricaElementi(GetType(CFattura))
        vColl.ListaCondizioni.AggiungiFiltro("", "Id_Anagrafica", " = ", LinkFornitore.Id)
        vColl.ListaCondizioni.AggiungiFiltro("", "Data", " = ", MainDB.SqlDate(pData))
        vColl.ListaCondizioni.AggiungiFiltro("", MainDB.SqlLower & "(Numero_Fattura)", " = ", LCase(MainDB.SqlString(pNumero)))
        vColl.Carica()

        If vColl.Count > 0 Then
            Return vColl(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Asks each clean detail to build its accounting entry. Failures are logged under one group,
    ''' with the detail's Gruppo as page separator, and then the entries are saved. And does not
    ''' short-circuit, so SalvaSpeseConsuntive runs even when some creations failed; the result is
    ''' True only if both steps succeeded.
    ''' </summary>
    Private Function CreaSpeseConsuntive(Optional pSalva As Boolean = True) As Boolean
        Dim vRes As Boolean
        Dim vDett As CFlussoFatture_Dettaglio
        Dim vTuttoBene As Boolean = True
        Dim vEr As CMessaggio

        For Each vDett In Dettagli
            If (vDett.Stato = eFlussoFatture_Stato.NessunErrore) Then

                If Not vDett.CreaSpesaConsuntiva Then
                    vEr = New CMessaggio(My.Resources.Lvw_Warning16, , , )
                    vEr.Gruppo = "Errore nella creazione delle spese"
                    vEr.Testo = vDett.NomeCondominio & " - codice " & vDett.CodiceFlusso & " - " & vDett.Descrizione
                    vEr.SeparatorePagina = vDett.Gruppo
                    Log.Add(vEr)
                    vTuttoBene = False
                End If
            End If
        Next

        If pSalva Then
            vRes = SalvaSpeseConsuntive() And vTuttoBene
        Else
            vRes = vTuttoBene
        End If


        Return vRes
    End Function
    ''' <summary>
    ''' True as soon as any detail still has an attachment path. Both ImportaFile and
    ''' SalvaSpeseConsuntive use it to decide whether the shared folder must be looked up.
    ''' </summary>
    Public Function ServeImportazioneAllegati() As Boolean
        Dim vDett As CFlussoFatture_Dettaglio
        For Each vDett In Dettagli
            If vDett.PercorsoAllegato <> "" Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Persists the entry of each clean detail whose registration exists and is not marked Ignora.
    ''' It assigns numbers, attaches the PDF if there is one, saves, and logs the result. When the
    ''' detail has a withholding amount, it also creates and saves a second linked entry. It returns
    ''' False if any save failed.
    ''' </summary>
    Private Function SalvaSpeseConsuntive() As Boolean
        Dim vDett As CFlussoFatture_Dettaglio
        Dim vReg As CRegistrazioneContabile
        Dim vTuttoBene As Boolean = True
        Dim vEr As CMessaggio
        Dim vOwner As String

        If vTuttoBene Then
            Dim vPath As String = ""
            Dim vTmp As Boolean
            If ServeImportazioneAllegati() Then
                vTmp = False
                CartellaCondivisa_GetPercorso(vTmp, vPath)
            End If


            For Each vDett In Dettagli
                If vDett.Stato = eFlussoFatture_Stato.NessunErrore Then
                    vReg = vDett.LinkRegistrazioneContabile
                    If Assigned(vReg) AndAlso Not vReg.Ignora Then
                        Dim vErAll As CMessaggio = Nothing
                        vOwner = vReg.LinkEsercizio.LinkCondominio.Codice & " - codice " & vDett.CodiceFlusso & " - " & vReg.Descrizione
                        vEr = New CMessaggio(, , vOwner, )
                        vEr.SeparatorePagina = vDett.Gruppo
                        ' The registration number is taken just before saving, and each payment
                        ' then gets a suggested number from its own field.
                        vReg.Numero = vReg.GetNuovoNumeroRegistrazione

                        Dim vPag As CRegistrazioneContabile_Pagamento

                        For Each vPag In vReg.Pagamenti
                            vPag.DoSuggerisciNumeroPagamento(vPag.getCampo("Numero_Pagamento"))
                        Next

                        'Attacco il documento alla fattura
                        Dim vFatt As CFattura
                        ' The first invoice of the registration supplies the short description
                        ' used in the success message.
                        vFatt = vReg.Fatture(0)

                        If vDett.PercorsoAllegato <> "" Then
                            Dim vAll As CAllegato
                            Try
                                ' The attachment is typed with the 'FT' catalog entry, and its
                                ' description and date are proposed from its linked object.
                                ' Barcode and TAG both carry the detail's invoice tag. If any step
                                ' throws, the attachment is removed and the exception text is
                                ' logged, but the registration is still saved.
                                vAll = vReg.Allegati.AggiungiNuovo
                                vAll.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiAllegato").TrovaIlPrimoDalValoreDelCampo("Valore", "FT")
                                vAll.Percorso = vDett.PercorsoAllegato
                                vAll.Descrizione = vAll.ProponiDescrizioneDaOggettoCollegato
                                vAll.Data = vAll.ProponiDataDaOggettoCollegato
                                vAll.Barcode = vDett.GetTagFatturaPerAllegato
                                vAll.TAG = vAll.Barcode
                                ' With the global setting on, the attachment is flagged for online
                                ' publication and its access rights are set from the registration.
                                If LinkImpostazioniGlobali.Gecoonline Then
                                    vAll.Gecoonline = True
                                    DIRITTI_InizializzaPerGecoonline(vAll, vAll.DirittiGecoonline, vReg)
                                End If

                                vErAll = New CMessaggio(, " - allegato file " & vAll.Percorso, vOwner, )
                                vErAll.SeparatorePagina = vDett.Gruppo
                            Catch ex As Exception
                                vReg.Allegati.Remove(vAll)
                                Dim vErEx As CMessaggio
                                vErEx = New CMessaggio(My.Resources.Lvw_Errore16, "Errore nel salvataggio del documento", vOwner, )
                                vErEx.SeparatorePagina = vDett.Gruppo
                                Log.Add(vErEx)

                                vErEx = New CMessaggio(, ex.Message, vOwner, )
                                vErEx.SeparatorePagina = vDett.Gruppo
                                Log.Add(vErEx)

                            End Try
                        End If

                        ' A non-zero result from Persisti means the save failed. The attachment
                        ' message is logged only after a successful save, so a failed entry never
                        ' reports an attached file.
                        If vReg.Persisti(True, True, False, Nothing, False, True, True) <> 0 Then
                            vTuttoBene = False
                            vEr.Icona = My.Resources.Lvw_Errore16
                            vEr.Testo = "  Errore nella memorizzazione della spesa"
                            Log.Add(vEr)
                        Else
                            vEr.Icona = My.Resources.Lvw_Ok16
                            vEr.Testo = vFatt.CreaDescrizioneBreve & " - Memorizzata in " & vReg.LinkEsercizio.NomeEsteso & " - rif. " & vReg.Numero & ": importo " & FormattaValuta(vReg.Importo)
                            Log.Add(vEr)
                            If Not vErAll Is Nothing Then
                                Log.Add(vErAll)
                            End If

                            ' A non-zero withholding creates a second registration through
                            ' InizializzaRegistrazioneConRitenutaAcconto, dated like the main one.
                            ' Its number is suggested only while still 0, and its outcome is
                            ' logged separately and can also make the result False.
                            If vDett.ImportoRitenutaAcconto <> 0 Then
                                Dim vRegRitenuta As CRegistrazioneContabile
                                vRegRitenuta = vReg.InizializzaRegistrazioneConRitenutaAcconto(, eTipoRitenutaAcconto.RitenutaAcconto, vDett.ImportoRitenutaAcconto, vReg.Data)
                                If vRegRitenuta.Numero = 0 Then
                                    vRegRitenuta.DoSuggerisciNumeroRegistrazione(vRegRitenuta.getCampo("Numero"))
                                End If


                                vEr = New CMessaggio(, , vOwner, )
                                vEr.SeparatorePagina = vDett.Gruppo
                                If vRegRitenuta.Persisti(True, True, False, Nothing, False, True, True) <> 0 Then
                                    vTuttoBene = False
                                    vEr.Icona = My.Resources.Lvw_Errore16
                                    vEr.Testo = "  Errore nella memorizzazione della spesa con la ritenuta d'acconto"
                                Else
                                    vEr.Icona = My.Resources.Lvw_Ok16
                                    vEr.Testo = "  Ritenuta d'acconto memorizzata in " & vRegRitenuta.LinkEsercizio.NomeEsteso & " - rif. " & vRegRitenuta.Numero & ": importo " & FormattaValuta(vRegRitenuta.Importo, False)
                                End If
                                Log.Add(vEr)

                            End If

                        End If

                    End If
                End If
            Next
        End If

        Return vTuttoBene
    End Function
    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' Returns a fixed literal whatever the argument and whatever the record's fields hold.
        Return "<descrizione lunga>"
    End Function
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Returns a fixed literal whatever the argument and whatever the record's fields hold.
        Return "<descrizione breve>"
    End Function
End Class
