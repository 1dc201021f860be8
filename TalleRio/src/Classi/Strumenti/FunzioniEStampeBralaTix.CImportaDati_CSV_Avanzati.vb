Imports System.IO
Imports System.Text

Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>
    ''' Import of the CSV pack of another program (Condomini.csv, Nominativi.csv, Ui.csv, Esercizi.csv,
    ''' Tabelle_millesimali.csv, Piano_dei_conti.csv; first row = column names, separator ";"). Columns are found by
    ''' name (GetAliasColonna gives the names each program uses); a file lacking a column it needs is reported with
    ''' CreaMessaggioIntestazioniNonValide and not imported. Rows already in the archive (condominium by tax code or
    ''' code, person by tax code/VAT number or name, unit by building/stair/internal) are not created again. The
    ''' editor's confirmation (salva) runs the import.
    ''' </summary>
    Public Class CImportaDati_CSV_Avanzati
        Inherits CGestoreImportaDati

        ''' <summary>Condominium of the pack (its "codice") -> condominium of the archive.</summary>
        Protected mCondomini As New Dictionary(Of String, CCondominio)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Person of the pack (its "Id") -> person of the archive.</summary>
        Protected mNominativi As New Dictionary(Of String, CAnagrafica)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Unit of the pack (its "Id") -> unit of the archive.</summary>
        Protected mUI As New Dictionary(Of String, CUnitàImmobiliare)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Subclasses call this constructor first and then set their own Origine and NomeSingolo,
        ''' so the values set here are only the generic import's.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Origine = eImportazioneDati_Origine.Condominio_Sicuro
            ' GetTitolo is overridable, so a subclass's title is the one used here too.
            NomeSingolo = GetTitolo()
            ' Each file field holds the path of one file of the pack; an empty path means that
            ' file is not imported.
            ElencoCampi.CreaEAggiungiCampo("File_Condomini", PerFieldType.ftString)
            ElencoCampi.CreaEAggiungiCampo("File_Nominativi", PerFieldType.ftString)
            ElencoCampi.CreaEAggiungiCampo("File_UI", PerFieldType.ftString)
            ElencoCampi.CreaEAggiungiCampo("File_Esercizi", PerFieldType.ftString)
            ElencoCampi.CreaEAggiungiCampo("File_Millesimi", PerFieldType.ftString)
            ElencoCampi.CreaEAggiungiCampo("File_Piano_Dei_Conti", PerFieldType.ftString)
            ' One character, ";" by default; the Separatore property also falls back to ";" when
            ' the field is empty.
            ElencoCampi.CreaEAggiungiCampo("Separatore", PerFieldType.ftString, 1, False, True, ";")
        End Sub

        Public Overridable Function GetTitolo() As String
            Return "Importazione dati da file CSV"
        End Function

#Region "File"
        Public Property FileCondomini As String
            Get
                Return getCampo("File_Condomini").AsString
            End Get
            Set(value As String)
                getCampo("File_Condomini").AsString = value
            End Set
        End Property
        Public Property FileNominativi As String
            Get
                Return getCampo("File_Nominativi").AsString
            End Get
            Set(value As String)
                getCampo("File_Nominativi").AsString = value
            End Set
        End Property
        Public Property FileUI As String
            Get
                Return getCampo("File_UI").AsString
            End Get
            Set(value As String)
                getCampo("File_UI").AsString = value
            End Set
        End Property
        Public Property FileEsercizi As String
            Get
                Return getCampo("File_Esercizi").AsString
            End Get
            Set(value As String)
                getCampo("File_Esercizi").AsString = value
            End Set
        End Property
        Public Property FileMillesimi As String
            Get
                Return getCampo("File_Millesimi").AsString
            End Get
            Set(value As String)
                getCampo("File_Millesimi").AsString = value
            End Set
        End Property
        Public Property FilePianoDeiConti As String
            Get
                Return getCampo("File_Piano_Dei_Conti").AsString
            End Get
            Set(value As String)
                getCampo("File_Piano_Dei_Conti").AsString = value
            End Set
        End Property
        Public Property Separatore As String
            Get
                Dim lSep As String = getCampo("Separatore").AsString
                ' An empty separator is never passed to the CSV reader: ";" stands in for it.
                Return If(lSep = "", ";", lSep)
            End Get
            Set(value As String)
                getCampo("Separatore").AsString = value
            End Set
        End Property
#End Region

#Region "Colonne"

        ''' <summary>
        ''' The names a column may have in the files of this program (compared without case, spaces and
        ''' underscores). The first is the name of the pack written by the web-scraping library.
        ''' </summary>
        Public Overridable Function GetAliasColonna(pColonna As String) As String()
            ' The order of the aliases is their priority: GetIndiceColonna returns the first alias
            ' found among the headers, and LeggiFile reports a missing column by its first alias.
            ' A column with no case here has only its own name.
            Select Case pColonna
                Case "codice" : Return {"codice", "cod_condominio", "codcond", "codice condominio"}
                Case "c_fisc" : Return {"c_fisc", "codice_fiscale", "codicefiscale", "cf"}
                Case "nome" : Return {"nome", "denominazione", "nome_condominio"}
                Case "indirizzo" : Return {"indirizzo", "via"}
                Case "civico" : Return {"civico", "numerocivico", "numero_civico", "n_civico"}
                Case "cap" : Return {"cap"}
                Case "comune" : Return {"comune", "citta", "città", "localita"}
                Case "provincia" : Return {"sigla_provincia", "provincia", "prov"}
                ' "Id" also matches a header "codice", and "id_ui" a header "id", so in
                ' Nominativi.csv and Ui.csv a column called codice or id is taken as the row key.
                Case "Id" : Return {"id", "codice", "id_nominativo"}
                Case "CodiceFiscale" : Return {"codicefiscale", "codice_fiscale", "cf", "c_fisc"}
                Case "Cognome" : Return {"cognome"}
                Case "Nome" : Return {"nome"}
                Case "RagioneSociale" : Return {"ragionesociale", "ragione_sociale", "nominativo", "denominazione"}
                Case "PartitaIva" : Return {"partitaiva", "partita_iva", "piva", "p_iva"}
                ' With both "Email1" and "Email" in the header, Email1 wins because it comes
                ' first.
                Case "Email" : Return {"email1", "email", "e-mail"}
                Case "Pec" : Return {"pec"}
                Case "Tel" : Return {"tel1", "telefono", "tel"}
                Case "Cell" : Return {"tel2", "cellulare", "cell"}
                Case "id_condominio" : Return {"id_condominio", "cod_condominio", "codcond", "codice_condominio"}
                Case "id_ui" : Return {"id_ui", "codice_ui", "id"}
                Case "cod_edificio" : Return {"cod_edificio", "codedificio", "edificio"}
                Case "nome_edificio" : Return {"nome_edificio"}
                Case "cod_scala" : Return {"cod_scala", "codscala", "scala"}
                Case "nome_scala" : Return {"nome_scala"}
                Case "interno" : Return {"interno", "int"}
                Case "piano" : Return {"piano"}
                Case "ruolo" : Return {"ruolo", "titolo", "tipo_ruolo"}
                Case "id_nominativo" : Return {"id_nominativo", "cod_nominativo", "codice_nominativo"}
                Case "percentuale_proprieta" : Return {"percentuale_proprieta", "percentuale", "perc"}
                Case "TipoEs" : Return {"tipoes", "tipo_esercizio", "tipo"}
                Case "NomeBreve" : Return {"nomebreve", "nome_breve", "nome_esercizio"}
                Case "NomeEsteso" : Return {"nomeesteso", "nome_esteso", "descrizione"}
                Case "DataInizio" : Return {"datainizio", "data_inizio", "dal"}
                Case "DataFine" : Return {"datafine", "data_fine", "al"}
                Case "NomeEsercizio" : Return {"nomebreveesercizio", "nomeesercizio", "nome_esercizio", "esercizio"}
                Case "Cod_Tab" : Return {"cod_tab", "codtab", "codice_tabella"}
                Case "Nome_Tab" : Return {"nome_tab", "nometab", "tabella"}
                ' NormalizzaNome keeps dots, so a header "Mill." matches only through the "mill."
                ' alias.
                Case "Mill" : Return {"mill.", "mill", "millesimi"}
            End Select
            Return {pColonna}
        End Function

        Private Shared Function NormalizzaNome(pNome As String) As String
            ' Nothing becomes ""; surrounding spaces and a byte order mark are trimmed, then
            ' spaces and underscores removed and the rest lowercased: "Codice Fiscale",
            ' "CODICE_FISCALE" and "codicefiscale" all give "codicefiscale".
            Return If(pNome, "").Trim.Trim(ChrW(&HFEFF)).Replace(" ", "").Replace("_", "").ToLowerInvariant
        End Function

        ''' <summary>Index of the column pColonna in the header row (-1: not there).</summary>
        Public Function GetIndiceColonna(pIntestazioni() As String, pColonna As String) As Integer
            ' The headers are normalised once, then each alias is looked up among them.
            Dim lNomi As New List(Of String)
            For Each lIntestazione As String In pIntestazioni
                lNomi.Add(NormalizzaNome(lIntestazione))
            Next
            For Each lAlias As String In GetAliasColonna(pColonna)
                ' With the same header twice IndexOf gives the leftmost one.
                Dim lIndice As Integer = lNomi.IndexOf(NormalizzaNome(lAlias))
                If lIndice >= 0 Then Return lIndice
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Reads pFile: Nothing (with CreaMessaggioIntestazioniNonValide) when a column of pObbligatorie is missing;
        ''' pIndici gets the index of every column of pColonne.
        ''' </summary>
        Public Function LeggiFile(pFile As String, pColonne As String(), pObbligatorie As String(), ByRef pIndici As Dictionary(Of String, Integer), pGruppoLog As String) As List(Of String())
            ' The whole file is read as BOM-less UTF-8 with the current separator; an empty list
            ' (empty or unreadable file) stops here with an error.
            Dim lRighe As List(Of String()) = LeggiFileCSV(pFile, Separatore, New UTF8Encoding(False))
            If lRighe.Count = 0 Then
                LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, cCODERR_FileNonConforme & " - file vuoto o illeggibile: " & pFile, pGruppoLog))
                Return Nothing
            End If
            ' Every column of pColonne gets an entry, -1 when absent, so Valore can be called for
            ' optional columns and returns "" for them.
            pIndici = New Dictionary(Of String, Integer)
            For Each lColonna As String In pColonne
                pIndici(lColonna) = GetIndiceColonna(lRighe(0), lColonna)
            Next
            Dim lMancanti As New List(Of String)
            For Each lColonna As String In pObbligatorie
                ' The columns of pObbligatorie must also be in pColonne, or the dictionary lookup
                ' throws. A required column that is missing is named by its first alias, such as
                ' "c_fisc".
                If pIndici(lColonna) < 0 Then lMancanti.Add(GetAliasColonna(lColonna)(0))
            Next
            ' Missing required columns reject the whole file: no row of it is imported.
            If lMancanti.Count > 0 Then
                CreaMessaggioIntestazioniNonValide(pGruppoLog)
                LOG.Add(New CMessaggio(Nothing, Path.GetFileName(pFile) & ": colonne mancanti " & String.Join(", ", lMancanti), pGruppoLog))
                Return Nothing
            End If
            ' Only the header row is dropped; data rows may have any number of fields, which
            ' Valore guards against.
            lRighe.RemoveAt(0)
            Return lRighe
        End Function

        ''' <summary>A date of the files: dd/MM/yyyy, yyyy-MM-dd or the machine's format; Date.MinValue when none.</summary>
        Protected Shared Function LeggiData(pTesto As String) As Date
            Dim lData As Date
            ' The exact formats are tried first with the invariant culture, so "31/12/2023",
            ' "1/2/2023" and "2023-12-31" are read the same on every machine; only then IsDate and
            ' CDate try the machine's own format.
            If Date.TryParseExact(pTesto, {"dd/MM/yyyy", "d/M/yyyy", "yyyy-MM-dd", "dd/MM/yyyy HH:mm:ss", "yyyy-MM-ddTHH:mm:ss"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, lData) Then Return lData
            If IsDate(pTesto) Then Return CDate(pTesto)
            ' Date.MinValue is the "no date" marker that ImportaEsercizi checks for.
            Return Date.MinValue
        End Function

        Protected Shared Function Valore(pRiga() As String, pIndici As Dictionary(Of String, Integer), pColonna As String) As String
            Dim lIndice As Integer = -1
            ' An unknown column, a column absent from the header (-1) or an index past the end of
            ' a short row all give "", never an exception; a present value is trimmed.
            If Not pIndici.TryGetValue(pColonna, lIndice) OrElse lIndice < 0 OrElse lIndice > pRiga.GetUpperBound(0) Then Return ""
            Return If(pRiga(lIndice), "").Trim
        End Function

#End Region

#Region "Importazione"

        ''' <summary>The editor's confirmation runs the import.</summary>
        Public Overrides Function salva(vControlloChiamante As Object, vCaller As Object, vMascheraInChiusura As Form, vParent As Object, vFormChiamante As Form,
                                        e As FormClosingEventArgs) As Boolean
            ' The check is on the concatenation, so it fails only when all five files named in it
            ' are empty.
            If FileCondomini & FileNominativi & FileUI & FileEsercizi & FileMillesimi = "" Then
                MSMsgBox("Indicare almeno un file da importare", Nothing, MsgBoxStyle.Exclamation, Nothing)
                Return False
            End If
            ImportaDati()
            ' True is returned once the import has been run; how it went is reported through LOG.
            Return True
        End Function

        Public Overrides Function ImportaDatiSpecifici(pGruppoLogRisultato As String) As Boolean
            ' The order matters: condominiums fill mCondomini, persons fill mNominativi, units use
            ' both and fill mUI, and the fiscal years and thousandths use the condominiums and the
            ' units. The first step that fails skips all the later ones.
            Dim lOk As Boolean = True
            If FileCondomini <> "" AndAlso Not ImportaCondomini(pGruppoLogRisultato) Then lOk = False
            If lOk AndAlso FileNominativi <> "" AndAlso Not ImportaNominativi(pGruppoLogRisultato) Then lOk = False
            If lOk AndAlso FileUI <> "" AndAlso Not ImportaUI(pGruppoLogRisultato) Then lOk = False
            If lOk AndAlso FileEsercizi <> "" AndAlso Not ImportaEsercizi(pGruppoLogRisultato) Then lOk = False
            If lOk AndAlso FileMillesimi <> "" AndAlso Not ImportaMillesimi(pGruppoLogRisultato) Then lOk = False
            Return lOk
        End Function

        Private Function CaricaCondominiEsistenti() As CPerCollection
            Dim lCondomini As New CPerCollection(GetType(CCondominio))
            ' All condominiums of the archive are loaded so that their count can be checked
            ' against the licence.
            lCondomini.Carica(, TipoCaricamentoFigli.Delegato)
            Return lCondomini
        End Function

        ''' <summary>The condominium of the pack code pCodice (this run's, else the archive's with that code or tax code).</summary>
        Protected Function TrovaCondominio(pCodice As String) As CCondominio
            Dim lCondominio As CCondominio = Nothing
            ' An empty code finds nothing. Otherwise this run's map is checked first, then the
            ' archive by Codice, then by CF; a hit is cached under the pack code, a miss is not,
            ' so it is searched for again on the next row with that code.
            If pCodice = "" Then Return Nothing
            If mCondomini.TryGetValue(pCodice, lCondominio) Then Return lCondominio
            lCondominio = CType(MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "Codice", pCodice, False), CCondominio)
            If lCondominio Is Nothing Then lCondominio = CType(MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", pCodice, False), CCondominio)
            If lCondominio IsNot Nothing Then mCondomini(pCodice) = lCondominio
            Return lCondominio
        End Function

        Public Overridable Function ImportaCondomini(pGruppoLog As String) As Boolean
            Dim lTitolo As String = "Importazione condomini"
            Dim lIndici As Dictionary(Of String, Integer) = Nothing
            ' Only the headers c_fisc and nome are required; rows may still have them empty, and
            ' rows with both empty are skipped below.
            Dim lRighe = LeggiFile(FileCondomini, {"codice", "c_fisc", "nome", "indirizzo", "civico", "cap", "comune", "provincia"}, {"c_fisc", "nome"}, lIndici, lTitolo)
            If lRighe Is Nothing Then Return False

            ' The administrator is asked once for the whole file; with none chosen nothing is
            ' imported and the step fails.
            Dim lAmministratore As CAmministratore = SelezionaAmministratore(Nothing, Nothing, eTipoSceltaCollection.NonDefinito, Nothing)
            If Not AssignedAndSet(lAmministratore) Then
                LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, cCODERR_NessunAmministratore & " - non è stato selezionato l'amministratore a cui collegare questi condomini", lTitolo))
                Return False
            End If

            Dim lEsistenti As CPerCollection = CaricaCondominiEsistenti()
            Dim lLicenza As CGestoreServizi_LicenzaGeCo = MainGestoreServizi().GetLicenzaGeCo
            Dim lNuovi As Integer = 0, lGiaPresenti As Integer = 0
            Dim lOk As Boolean = True
            For Each lRiga As String() In lRighe
                ' Uppercased so that the lookup and the stored tax code agree whatever the case in
                ' the file.
                Dim lCF As String = Valore(lRiga, lIndici, "c_fisc").ToUpperInvariant
                Dim lNome As String = Valore(lRiga, lIndici, "nome")
                Dim lCodice As String = Valore(lRiga, lIndici, "codice")
                If lCF = "" AndAlso lNome = "" Then Continue For
                ' With no code of its own the condominium is keyed by its tax code, so the other
                ' files can refer to it by CF.
                If lCodice = "" Then lCodice = lCF
                Dim lRiferimento As String = String.Join(Separatore, lRiga)

                Dim lCondominio As CCondominio = Nothing
                ' An existing condominium is found by tax code only; a row without CF always
                ' creates a new one. A second row with the same CF finds the one just saved and
                ' counts as already present.
                If lCF <> "" Then lCondominio = CType(MainDB.CaricaOggettoDaCampoTesto(GetType(CCondominio), "CF", lCF, False), CCondominio)
                If lCondominio IsNot Nothing Then
                    lGiaPresenti += 1
                    LOG.Add(New CMessaggio(My.Resources.Lvw_Warning16, "Condominio già presente: " & lCondominio.Nome & " (" & lCF & ")", lTitolo))
                    ' Mapped under the pack code so that units, fiscal years and thousandths of
                    ' the other files reach the existing condominium.
                    mCondomini(lCodice) = lCondominio
                    Continue For
                End If
                ' Existing condominiums plus those created in this run plus this one must fit the
                ' licence: with a limit of 50, 48 existing and 2 already created, the next new row
                ' gives 51 and stops the import, leaving the rest of the file unread. Rows already
                ' present do not count.
                If lEsistenti.Count + lNuovi + 1 > lLicenza.NumeroCondomini Then
                    LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, cCODERR_TroppiCondomini & " - la licenza attuale permette al massimo " & lLicenza.NumeroCondomini & " condomini", lTitolo))
                    lOk = False
                    Exit For
                End If

                lCondominio = New CCondominio
                lCondominio.Codice = lCodice
                lCondominio.Nome = lNome
                lCondominio.CodiceFiscale = lCF
                lCondominio.LinkAnagraficaStudio = MainInstaller().AnagraficaStudio
                lCondominio.LinkRappresentanteFiscale = lAmministratore
                lCondominio.SysUtils = TestoValore_SetStringa(lCondominio.SysUtils, GetTagImportazione(lCodice, lTitolo))
                ' The first address of the new condominium is used, or one is added when it has
                ' none.
                Dim lIndirizzo As CIndirizzo = If(lCondominio.Indirizzi.Count > 0, CType(lCondominio.Indirizzi(0), CIndirizzo), CType(lCondominio.Indirizzi.AggiungiNuovo, CIndirizzo))
                lIndirizzo.Indirizzo = Valore(lRiga, lIndici, "indirizzo")
                lIndirizzo.NumeroCivico = Valore(lRiga, lIndici, "civico")
                lIndirizzo.CAP = Valore(lRiga, lIndici, "cap")
                lIndirizzo.Comune = Valore(lRiga, lIndici, "comune")
                lIndirizzo.Provincia = Valore(lRiga, lIndici, "provincia")
                ' When the file gives no province, it is derived from the municipality and
                ' postcode.
                If lIndirizzo.Provincia = "" Then lIndirizzo.Provincia = GetProvincia(lIndirizzo.Comune, lIndirizzo.CAP)
                CompletaIndirizzo(lIndirizzo, lNome, lTitolo, lRiferimento)
                CompletaCondominio(lCondominio)
                ' A failed save marks the step as failed but the loop goes on with the next row.
                If SalvaOggetto(lCondominio, lNome, lTitolo, False) Then
                    lNuovi += 1
                    mCondomini(lCodice) = lCondominio
                Else
                    lOk = False
                End If
            Next
            LOG.Add(New CMessaggio(My.Resources.Lvw_Info16, "Importati " & lNuovi & " condomini, " & lGiaPresenti & " già presenti", lTitolo))
            Return lOk
        End Function

        Public Overridable Function ImportaNominativi(pGruppoLog As String) As Boolean
            Dim lTitolo As String = "Importazione nominativi"
            Dim lIndici As Dictionary(Of String, Integer) = Nothing
            Dim lColonne As String() = {"Id", "CodiceFiscale", "Cognome", "Nome", "RagioneSociale", "PartitaIva", "indirizzo", "civico", "cap", "comune", "provincia", "Email", "Pec", "Tel", "Cell"}
            Dim lRighe = LeggiFile(FileNominativi, lColonne, {"CodiceFiscale", "Cognome", "Nome"}, lIndici, lTitolo)
            If lRighe Is Nothing Then Return False
            Dim lNuovi As Integer = 0, lGiaPresenti As Integer = 0
            Dim lOk As Boolean = True
            For Each lRiga As String() In lRighe
                Dim lId As String = Valore(lRiga, lIndici, "Id")
                Dim lCF As String = Valore(lRiga, lIndici, "CodiceFiscale").ToUpperInvariant
                Dim lPIva As String = Valore(lRiga, lIndici, "PartitaIva")
                ' The company name is built from the RagioneSociale column or from surname and
                ' name.
                Dim lRagSoc As String = CreaRagioneSociale(Valore(lRiga, lIndici, "RagioneSociale"), Valore(lRiga, lIndici, "Cognome"), Valore(lRiga, lIndici, "Nome"))
                ' A row with no tax code, VAT number or name is skipped without a message.
                If lCF & lPIva & lRagSoc = "" Then Continue For
                Dim lErrore As Boolean = False
                ' The person is searched by tax code or VAT number; the name is used only when
                ' both are empty, so two rows with the same name and no codes lead to the same
                ' person.
                Dim lAnagrafica As CAnagrafica = GetNominativo(lId, CreaCF_PIVA(lCF, lPIva), "", If(lCF & lPIva = "", lRagSoc, ""), lTitolo, False, lErrore)
                If AssignedAndSet(lAnagrafica) Then
                    lGiaPresenti += 1
                    ' An existing person is mapped under the pack Id too, so Ui.csv rows with that
                    ' id_nominativo reach them.
                    If lId <> "" Then mNominativi(lId) = lAnagrafica
                    Continue For
                End If
                lAnagrafica = New CAnagrafica
                lAnagrafica.CodiceFiscale = lCF
                lAnagrafica.PartitaIva = lPIva
                lAnagrafica.Cognome = Valore(lRiga, lIndici, "Cognome")
                lAnagrafica.Nome = Valore(lRiga, lIndici, "Nome")
                lAnagrafica.RagioneSociale = lRagSoc
                lAnagrafica.SysUtils = TestoValore_SetStringa(lAnagrafica.SysUtils, GetTagImportazione(If(lId <> "", lId, lCF), lTitolo))
                ' The address is written only when the street is given; postcode, municipality and
                ' province alone are not kept.
                If Valore(lRiga, lIndici, "indirizzo") <> "" Then
                    Dim lIndirizzo As CIndirizzo = If(lAnagrafica.Indirizzi.Count > 0, CType(lAnagrafica.Indirizzi(0), CIndirizzo), CType(lAnagrafica.Indirizzi.AggiungiNuovo, CIndirizzo))
                    lIndirizzo.Indirizzo = Valore(lRiga, lIndici, "indirizzo")
                    lIndirizzo.NumeroCivico = Valore(lRiga, lIndici, "civico")
                    lIndirizzo.CAP = Valore(lRiga, lIndici, "cap")
                    lIndirizzo.Comune = Valore(lRiga, lIndici, "comune")
                    lIndirizzo.Provincia = Valore(lRiga, lIndici, "provincia")
                End If
                ' The contacts are added by TipiRecapiti value; AggiungiRecapito skips empty
                ' values, unknown types and duplicates.
                AggiungiRecapito(lAnagrafica, "email", Valore(lRiga, lIndici, "Email"))
                AggiungiRecapito(lAnagrafica, "pec", Valore(lRiga, lIndici, "Pec"))
                AggiungiRecapito(lAnagrafica, "tel", Valore(lRiga, lIndici, "Tel"))
                AggiungiRecapito(lAnagrafica, "cell", Valore(lRiga, lIndici, "Cell"))
                CompletaAnagrafica(lAnagrafica)
                If SalvaOggetto(lAnagrafica, lRagSoc, lTitolo, False) Then
                    lNuovi += 1
                    ' A person without an Id is saved but not mapped, so Ui.csv rows can reach
                    ' them only by tax code, VAT number or name.
                    If lId <> "" Then mNominativi(lId) = lAnagrafica
                Else
                    lOk = False
                End If
            Next
            LOG.Add(New CMessaggio(My.Resources.Lvw_Info16, "Importati " & lNuovi & " nominativi, " & lGiaPresenti & " già presenti", lTitolo))
            Return lOk
        End Function

        ''' <summary>Adds the contact pValore of type pTipo (TipiRecapiti's Valore) when not already there.</summary>
        Protected Sub AggiungiRecapito(pAnagrafica As CAnagrafica, pTipo As String, pValore As String)
            If pValore = "" Then Exit Sub
            ' The contact type is looked up by its Valore; if the catalogue has none, the contact
            ' is dropped without a message.
            Dim lTipo As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", pTipo, False)
            If lTipo Is Nothing Then Exit Sub
            For Each lEsistente As CRecapito In pAnagrafica.Recapiti
                ' A contact with the same type and the same value is not added again, so importing
                ' the same file twice adds no copies.
                If AssignedAndSet(lEsistente.LinkTipoRecapito) AndAlso lEsistente.LinkTipoRecapito.Id = lTipo.Id AndAlso lEsistente.ValoreVoce = pValore Then Exit Sub
            Next
            Dim lRecapito As CRecapito = pAnagrafica.Recapiti.AggiungiNuovo
            lRecapito.LinkTipoRecapito = lTipo
            lRecapito.ValoreVoce = pValore
        End Sub

        ''' <summary>The building and stair of the unit (created when missing), then the unit.</summary>
        Public Overridable Function ImportaUI(pGruppoLog As String) As Boolean
            Dim lTitolo As String = "Importazione unità immobiliari"
            Dim lIndici As Dictionary(Of String, Integer) = Nothing
            Dim lColonne As String() = {"id_ui", "id_condominio", "cod_edificio", "nome_edificio", "cod_scala", "nome_scala", "interno", "piano", "ruolo", "id_nominativo",
                                        "CodiceFiscale", "Cognome", "Nome", "RagioneSociale", "PartitaIva", "percentuale_proprieta"}
            Dim lRighe = LeggiFile(FileUI, lColonne, {"id_condominio", "interno"}, lIndici, lTitolo)
            If lRighe Is Nothing Then Return False
            Dim lNuove As Integer = 0
            Dim lOk As Boolean = True
            ' Each condominium touched is saved once, after the loop, together with the buildings,
            ' stairs, units and links added to it; until then those additions exist only in
            ' memory.
            Dim lDaSalvare As New List(Of CCondominio)
            For Each lRiga As String() In lRighe
                Dim lRiferimento As String = String.Join(Separatore, lRiga)
                ' The condominium comes from this run's Condomini.csv or from the archive, by code
                ' or by tax code.
                Dim lCondominio As CCondominio = TrovaCondominio(Valore(lRiga, lIndici, "id_condominio"))
                If lCondominio Is Nothing Then
                    LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, cCODERR_DatoNonTrovatoInArchivio & " - condominio " & Valore(lRiga, lIndici, "id_condominio") & " non trovato (" & lRiferimento & ")", lTitolo))
                    lOk = False
                    Continue For
                End If
                Dim lCodEdificio As String = Valore(lRiga, lIndici, "cod_edificio")
                ' An empty building code, and below an empty stair code, becomes "A", the same
                ' default ImportaMillesimi uses, so both files find the same unit.
                If lCodEdificio = "" Then lCodEdificio = "A"
                Dim lEdificio As CEdificio = lCondominio.Edifici.TrovaIlPrimoDalValoreDelCampo("Codice", lCodEdificio, False)
                If lEdificio Is Nothing Then
                    lEdificio = lCondominio.Edifici.AggiungiNuovo
                    lEdificio.Codice = lCodEdificio
                    ' A new building without a name in the file is called "EDIFICIO <code>", for
                    ' example "EDIFICIO A"; a new stair, "Scala <code>".
                    lEdificio.Nome = If(Valore(lRiga, lIndici, "nome_edificio") <> "", Valore(lRiga, lIndici, "nome_edificio"), "EDIFICIO " & lCodEdificio)
                End If
                Dim lCodScala As String = Valore(lRiga, lIndici, "cod_scala")
                If lCodScala = "" Then lCodScala = "A"
                Dim lScala As CScala = lEdificio.Scale.TrovaIlPrimoDalValoreDelCampo("Codice", lCodScala, False)
                If lScala Is Nothing Then
                    lScala = lEdificio.Scale.AggiungiNuovo
                    lScala.Codice = lCodScala
                    lScala.Nome = If(Valore(lRiga, lIndici, "nome_scala") <> "", Valore(lRiga, lIndici, "nome_scala"), "Scala " & lCodScala)
                    CompletaScala(lScala)
                End If
                Dim lInterno As String = Valore(lRiga, lIndici, "interno")
                Dim lErrore As Boolean = False
                Dim lUI As CUnitàImmobiliare = GetUI(lRiferimento, lScala, lInterno, lTitolo, False, lErrore)
                ' A lookup error skips the row; a unit that is simply not found (Nothing with no
                ' error) is created below.
                If lErrore Then
                    lOk = False
                    Continue For
                End If
                If lUI Is Nothing Then
                    lUI = lScala.UnitàImmobiliari.AggiungiNuovo
                    lUI.Interno = lInterno
                    lUI.Piano = Valore(lRiga, lIndici, "piano")
                    ' Named from the internal number, so interno "5" gives "Int. 5".
                    lUI.Nome = "Int. " & lInterno
                    lUI.SysUtils = TestoValore_SetStringa(lUI.SysUtils, GetTagImportazione(Valore(lRiga, lIndici, "id_ui"), lTitolo))
                    CompletaUI(lUI)
                    lNuove += 1
                End If
                ' Mapped whether the unit is new or already existed, so Millesimi.csv rows with
                ' this id_ui find it.
                If Valore(lRiga, lIndici, "id_ui") <> "" Then mUI(Valore(lRiga, lIndici, "id_ui")) = lUI

                Dim lAnagrafica As CAnagrafica = Nothing
                Dim lIdNominativo As String = Valore(lRiga, lIndici, "id_nominativo")
                ' The person is taken first from this run's Nominativi.csv by id_nominativo, and
                ' only failing that searched by tax code or VAT number, or by name when both are
                ' empty.
                If lIdNominativo <> "" Then mNominativi.TryGetValue(lIdNominativo, lAnagrafica)
                If lAnagrafica Is Nothing Then
                    Dim lCF As String = CreaCF_PIVA(Valore(lRiga, lIndici, "CodiceFiscale"), Valore(lRiga, lIndici, "PartitaIva"))
                    Dim lRagSoc As String = CreaRagioneSociale(Valore(lRiga, lIndici, "RagioneSociale"), Valore(lRiga, lIndici, "Cognome"), Valore(lRiga, lIndici, "Nome"))
                    If lCF & lRagSoc <> "" Then
                        Dim lErr As Boolean
                        lAnagrafica = GetNominativo(lRiferimento, lCF, "", If(lCF = "", lRagSoc, ""), lTitolo, True, lErr)
                    End If
                End If
                If AssignedAndSet(lAnagrafica) Then
                    ' A role starting with "IN" (such as "Inquilino") makes the person a tenant;
                    ' anything else, an empty role included, an owner.
                    Dim lRuolo As CCatalogo = If(Valore(lRiga, lIndici, "ruolo").ToUpperInvariant.StartsWith("IN"), LinkInquilino, LinkProprietario)
                    AssegnaNominativoAUI(lUI, lAnagrafica, lRuolo, Valore(lRiga, lIndici, "percentuale_proprieta"))
                End If
                ' Each condominium is queued once, however many of its units are in the file.
                If Not lDaSalvare.Contains(lCondominio) Then lDaSalvare.Add(lCondominio)
            Next
            For Each lCondominio As CCondominio In lDaSalvare
                ' A failed save fails the step, but the other condominiums are still saved.
                If Not SalvaOggetto(lCondominio, lCondominio.Nome, lTitolo, False) Then lOk = False
            Next
            LOG.Add(New CMessaggio(My.Resources.Lvw_Info16, "Importate " & lNuove & " unità immobiliari", lTitolo))
            Return lOk
        End Function

        ''' <summary>
        ''' Links the person to the unit with the role (once): the percentage of the file, else the role's 100% split
        ''' evenly among its holders.
        ''' </summary>
        Protected Sub AssegnaNominativoAUI(pUI As CUnitàImmobiliare, pAnagrafica As CAnagrafica, pRuolo As CCatalogo, pPercentuale As String)
            ' Without a role nothing is linked.
            If pRuolo Is Nothing Then Exit Sub
            Dim lStessoRuolo As CPerCollection = pUI.QuotePonte.TrovaDalValoreDelCampo("Id_Tipo_Ruolo", pRuolo.Id)
            For Each lPonte As CPonteQuotaUI In lStessoRuolo
                ' The person is not linked twice with the same role: a match is the same object,
                ' or the same saved id; the id check needs Id > 0 because unsaved records share id
                ' 0.
                If AssignedAndSet(lPonte.LinkAnagrafica) AndAlso lPonte.LinkAnagrafica Is pAnagrafica Then Exit Sub
                If pAnagrafica.Id > 0 AndAlso lPonte.LinkAnagrafica IsNot Nothing AndAlso lPonte.LinkAnagrafica.Id = pAnagrafica.Id Then Exit Sub
            Next
            Dim lPercentuale As Double
            ' A numeric percentage in the file is used as it is after dropping "%", so "50%" gives
            ' 50; IsNumeric and CDbl read it in the machine's culture.
            Dim lDalFile As Boolean = IsNumeric(pPercentuale.Replace("%", ""))
            If lDalFile Then
                lPercentuale = CDbl(pPercentuale.Replace("%", ""))
            Else
                ' Otherwise 100 is split evenly among the holders of the role, rounded to 2
                ' decimals, and the existing holders are rewritten: with two owners already linked
                ' each of the three gets 33.33, 99.99 in all. Holders whose share came from the
                ' file are rewritten too.
                lPercentuale = Math.Round(100 / (lStessoRuolo.Count + 1), 2)
                For Each lPonte As CPonteQuotaUI In lStessoRuolo
                    lPonte.Percentuale = lPercentuale
                    lPonte.PercentualeCatastale = lPercentuale
                    lPonte.PercentualeDetrazionePartiComuni = lPercentuale
                Next
            End If
            Dim lNuovo As CPonteQuotaUI = pUI.QuotePonte.AggiungiNuovo
            lNuovo.LinkAnagrafica = pAnagrafica
            lNuovo.LinkTipoRuolo = pRuolo
            ' The link starts on the condominium's DataCostituzione.
            lNuovo.DataInizio = pUI.LinkScala.LinkEdificio.LinkCondominio.DataCostituzione
            lNuovo.Percentuale = lPercentuale
            lNuovo.PercentualeCatastale = lPercentuale
            lNuovo.PercentualeDetrazionePartiComuni = lPercentuale
            ' A holder with 0% is left out of communications.
            lNuovo.IncludiInComunicazioni = (lPercentuale <> 0)
            CompletaPonteQuotaUI(lNuovo)
        End Sub

        Public Overridable Function ImportaEsercizi(pGruppoLog As String) As Boolean
            Dim lTitolo As String = "Importazione esercizi"
            Dim lIndici As Dictionary(Of String, Integer) = Nothing
            ' The short name and both dates are required headers; TipoEs and NomeEsteso are
            ' optional.
            Dim lRighe = LeggiFile(FileEsercizi, {"id_condominio", "TipoEs", "NomeBreve", "NomeEsteso", "DataInizio", "DataFine"}, {"id_condominio", "NomeBreve", "DataInizio", "DataFine"}, lIndici, lTitolo)
            If lRighe Is Nothing Then Return False
            Dim lOk As Boolean = True
            Dim lNuovi As Integer = 0
            For Each lRiga As String() In lRighe
                Dim lRiferimento As String = String.Join(Separatore, lRiga)
                Dim lCondominio As CCondominio = TrovaCondominio(Valore(lRiga, lIndici, "id_condominio"))
                If lCondominio Is Nothing Then
                    LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, cCODERR_DatoNonTrovatoInArchivio & " - condominio " & Valore(lRiga, lIndici, "id_condominio") & " non trovato (" & lRiferimento & ")", lTitolo))
                    lOk = False
                    Continue For
                End If
                Dim lNome As String = Valore(lRiga, lIndici, "NomeBreve")
                ' The import tag is built before the existence check, for the fiscal year this row
                ' may create.
                Dim lTag As String = GetTagImportazioneEsercizio(lCondominio, lNome, lTitolo)
                ' A fiscal year whose name the condominium already has is skipped without a
                ' message and not counted.
                If lCondominio.Esercizi.TrovaIlPrimoDalValoreDelCampo("Nome", lNome, False) IsNot Nothing Then Continue For
                Dim lInizio As Date = LeggiData(Valore(lRiga, lIndici, "DataInizio"))
                Dim lFine As Date = LeggiData(Valore(lRiga, lIndici, "DataFine"))
                ' Both dates must be readable by LeggiData, otherwise the row is an error and the
                ' year is not created.
                If lInizio = Date.MinValue OrElse lFine = Date.MinValue Then
                    LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, cCODERR_DatiIncompleti & " - date dell'esercizio non valide (" & lRiferimento & ")", lTitolo))
                    lOk = False
                    Continue For
                End If
                ' Without an extended name the short name is used for both.
                Dim lEsercizio As CEsercizio = CreaEsercizioFittizio(lCondominio, lTag, lNome, If(Valore(lRiga, lIndici, "NomeEsteso") <> "", Valore(lRiga, lIndici, "NomeEsteso"), lNome),
                                                                     lInizio, lFine, lTitolo)
                If AssignedAndSet(lEsercizio) Then
                    lNuovi += 1
                    ' The condominium's list, loaded by the search above, gets the new year (the thousandths look it up there).
                    lCondominio.Esercizi.Ricarica()
                Else
                    lOk = False
                End If
            Next
            LOG.Add(New CMessaggio(My.Resources.Lvw_Info16, "Importati " & lNuovi & " esercizi", lTitolo))
            Return lOk
        End Function

        ''' <summary>Tables of thousandths of each fiscal year, with the thousandths of the units.</summary>
        Public Overridable Function ImportaMillesimi(pGruppoLog As String) As Boolean
            Dim lTitolo As String = "Importazione tabelle millesimali"
            Dim lIndici As Dictionary(Of String, Integer) = Nothing
            Dim lRighe = LeggiFile(FileMillesimi, {"id_condominio", "NomeEsercizio", "Cod_Tab", "Nome_Tab", "id_ui", "cod_edificio", "cod_scala", "interno", "Mill"},
                                   {"id_condominio", "NomeEsercizio", "Cod_Tab", "interno", "Mill"}, lIndici, lTitolo)
            If lRighe Is Nothing Then Return False
            Dim lOk As Boolean = True
            For Each lRiga As String() In lRighe
                Dim lRiferimento As String = String.Join(Separatore, lRiga)
                Dim lErrore As Boolean
                Dim lCondominio As CCondominio = TrovaCondominio(Valore(lRiga, lIndici, "id_condominio"))
                If lCondominio Is Nothing Then
                    LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, cCODERR_DatoNonTrovatoInArchivio & " - condominio " & Valore(lRiga, lIndici, "id_condominio") & " non trovato (" & lRiferimento & ")", lTitolo))
                    lOk = False
                    Continue For
                End If
                ' The fiscal year is looked up by name in the condominium; one not found fails the
                ' row.
                Dim lEsercizio As CEsercizio = GetEsercizio(lRiferimento, lCondominio, Valore(lRiga, lIndici, "NomeEsercizio"), lTitolo, True, lErrore)
                If Not AssignedAndSet(lEsercizio) Then
                    lOk = False
                    Continue For
                End If
                ' The table is looked up by code in the fiscal year and created when missing,
                ' named after Nome_Tab or else after its code.
                Dim lTabella As CTabellaMillesimale = GetTabella(lRiferimento, lEsercizio, Valore(lRiga, lIndici, "Cod_Tab"), lTitolo, False)
                If Not AssignedAndSet(lTabella) Then
                    lTabella = CreaTabellaFittizia(lEsercizio, Valore(lRiga, lIndici, "Cod_Tab"), If(Valore(lRiga, lIndici, "Nome_Tab") <> "", Valore(lRiga, lIndici, "Nome_Tab"), Valore(lRiga, lIndici, "Cod_Tab")),
                                                   GetTagImportazione(lEsercizio, Valore(lRiga, lIndici, "Cod_Tab"), lTitolo), lRiferimento, lTitolo)
                    If lTabella Is Nothing Then
                        lOk = False
                        Continue For
                    End If
                End If
                Dim lUI As CUnitàImmobiliare = Nothing
                ' The unit comes first from this run's Ui.csv by id_ui, otherwise from building,
                ' stair and internal number, with the same "A" defaults as ImportaUI.
                If Valore(lRiga, lIndici, "id_ui") <> "" Then mUI.TryGetValue(Valore(lRiga, lIndici, "id_ui"), lUI)
                If lUI Is Nothing Then
                    lUI = GetUI(lRiferimento, lCondominio, If(Valore(lRiga, lIndici, "cod_edificio") = "", "A", Valore(lRiga, lIndici, "cod_edificio")),
                                If(Valore(lRiga, lIndici, "cod_scala") = "", "A", Valore(lRiga, lIndici, "cod_scala")), Valore(lRiga, lIndici, "interno"), lTitolo, True, lErrore)
                End If
                If lUI Is Nothing Then
                    lOk = False
                    Continue For
                End If
                ' A thousandth the unit already has in this table is overwritten, otherwise one is
                ' added, so importing the file again updates the values instead of duplicating
                ' them.
                Dim lMillesimi As CMillesimiUI = GetMillesimoUI(lRiferimento, lTabella, lUI, lTitolo, False)
                If lMillesimi Is Nothing Then
                    lMillesimi = lTabella.Millesimi.AggiungiNuovo
                    lMillesimi.LinkUI = lUI
                End If
                lMillesimi.Millesimi = CSV_LeggiCampoNumerico(Valore(lRiga, lIndici, "Mill"))
                ' The table is saved after every row, so each row's value is stored even when a
                ' later row fails.
                If Not SalvaOggetto(lTabella, lTabella.Descrizione, lTitolo, False) Then lOk = False
            Next
            Return lOk
        End Function

#End Region

    End Class

End Module
