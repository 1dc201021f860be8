' Imports CSV exports from a PIGC source into the application's condominium, supplier, unit and
' exercise objects. The constructor registers the fields that hold each source file path and the
' exercise data. ImportaDatiSpecifici runs, in a fixed order, each import step whose path is set,
' and stops at the first one that fails. Exercise-level steps first obtain their exercise from
' GetEsercizio, which reuses LinkEsercizio once it is set. ImportaMillesimi reads units and
' millesimal shares, matching units by the tag GetTagImportazioneUI builds, then saves the changed
' tables.
Imports System.IO
Imports ErrForm
Imports VB = Microsoft.VisualBasic

Partial Public Class CImportaDati_PIGC
    Inherits CGestoreImportaDati

    ''' <summary>
    ''' Registers one string field per source file, plus the exercise name, dates and type. The
    ''' properties below read and write these fields by name, so renaming a field here means
    ''' renaming the name used in its property too.
    ''' </summary>
    Public Sub New()
        Origine = eImportazioneDati_Origine.PIGC

        ElencoCampi.CreaEAggiungiCampo("File_Condomini", PerFieldType.ftString)
        ElencoCampi.CreaEAggiungiCampo("File_Condomini_IBAN", PerFieldType.ftString)
        ElencoCampi.CreaEAggiungiCampo("File_Anagrafiche_UI", PerFieldType.ftString)
        ElencoCampi.CreaEAggiungiCampo("File_Registro_Anagrafe", PerFieldType.ftString)
        ElencoCampi.CreaEAggiungiCampo("File_Fornitori_CF", PerFieldType.ftString)
        ElencoCampi.CreaEAggiungiCampo("File_Fornitori_IBAN", PerFieldType.ftString)
        ElencoCampi.CreaEAggiungiCampo("File_Millesimi", PerFieldType.ftString)
        ElencoCampi.CreaEAggiungiCampo("File_Preventivo", PerFieldType.ftString)
        ElencoCampi.CreaEAggiungiCampo("File_Rate", PerFieldType.ftString)
        ElencoCampi.CreaEAggiungiCampo("File_Libro_Cassa_Movimenti", PerFieldType.ftString)
        ElencoCampi.CreaEAggiungiCampo("File_Spese_Per_Conto", PerFieldType.ftString)
        ElencoCampi.CreaEAggiungiCampo("File_Fornitori_Codici_Tributo", PerFieldType.ftString)
        ElencoCampi.CreaEAggiungiCampo("File_Residui", PerFieldType.ftString)
        ElencoCampi.CreaEAggiungiCampo("File_Fondi", PerFieldType.ftString)

        ElencoCampi.CreaEAggiungiCampo("Nome_Esercizio", PerFieldType.ftString)
        ElencoCampi.CreaEAggiungiCampo("Data_Inizio_Esercizio", PerFieldType.ftDateTime, 0, False, True, Nothing)
        ElencoCampi.CreaEAggiungiCampo("Data_Fine_Esercizio", PerFieldType.ftDateTime, 0, False, True, Nothing)
        ' Id_Tipo_Esercizio is a link field to a CCatalogo. LinkTipoEsercizio reads it back
        ' through a cast to CPerLinkField, and GetEsercizio passes it on when it builds a new
        ' exercise.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo_Esercizio", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, 0, "TipiEsercizi")

    End Sub


    ''' <summary>
    ''' Splits a unit description at "int." into an Interno part and a Scala part. When the Scala
    ''' part starts with "ed." in any letter case, it is split again at a space into Edificio and
    ''' Scala. The boolean arguments of Txt_GetSubString pick which side of the separator each part
    ''' is taken from.
    ''' </summary>
    Private Function ScorporaDatiInterno(ByVal pTesto As String) As CPIGC_DatiInterno

        Dim lIntestRis As New CPIGC_DatiInterno

        lIntestRis.Interno = Txt_GetSubString(pTesto, "int.", False, False).Trim
        lIntestRis.Scala = Txt_GetSubString(pTesto, "int.", True, False).Trim

        If lIntestRis.Scala.ToLower.StartsWith("ed.") Then
            lIntestRis.Edificio = Txt_GetSubString(lIntestRis.Scala, " ", True, False).Trim
            lIntestRis.Scala = Txt_GetSubString(lIntestRis.Scala, " ", False, False).Trim
        End If

        Return lIntestRis

    End Function

    ''' <summary>
    ''' Returns the exercise the exercise-level steps work on. Once LinkEsercizio is set it is
    ''' returned with its QuotePersona children loaded, so every step of one run shares the same
    ''' exercise object.
    ''' </summary>
    Public Overrides Function GetEsercizio(ByVal pGruppoLog As String) As CEsercizio

        If AssignedAndSet(LinkEsercizio) Then

            LinkEsercizio.QuotePersona.Carica(True, TipoCaricamentoFigli.Delegato)

            Return LinkEsercizio

        Else

            ' The tag depends on condominium, exercise name and log group, so the same name in the
            ' same condominium finds the exercise an earlier import created instead of adding
            ' another.
            Dim lTag As String = GetTagImportazioneEsercizio(LinkCondominio, NomeEsercizio, pGruppoLog)
            Dim lEsercizio As CEsercizio = GetOggettoImportato(GetType(CEsercizio), lTag, False)

            If Not AssignedAndSet(lEsercizio) Then

                ' A new exercise is built from NomeEsercizio, the two dates and LinkTipoEsercizio
                ' only when no imported exercise carries the tag.
                lEsercizio = CreaEsercizioFittizio(LinkCondominio, lTag, "", NomeEsercizio, DataInizioEsercizio, DataFineEsercizio, pGruppoLog, True, True, LinkTipoEsercizio, True)

            End If

            ' Storing the result here makes every later call take the first branch.
            LinkEsercizio = lEsercizio

            Return lEsercizio

        End If

    End Function

    ''' <summary>
    ''' Each step runs only when its file path is non-empty: condominium and supplier data first,
    ''' then units and the registry, then exercise data. The first step returning False ends the run
    ''' with False, and later steps are not attempted. Returns True when every selected step
    ''' succeeds or when no path is set.
    ''' </summary>
    Public Overrides Function ImportaDatiSpecifici(ByVal pGruppoLogRisultato As String) As Boolean

        ' The condominium name serves as the log group for GetEsercizio; it is empty when no
        ' condominium is linked.
        Dim lNomeCondominio As String = If(LinkCondominio Is Nothing, "", LinkCondominio.Nome)

        ' Dati relativi al Condominio
        If FileCondomini <> "" Then
            If Not ImportaCondomini(True) Then Return False
        End If

        If FileCondominiIBAN <> "" Then
            If Not ImportaCondominiIBAN(True) Then Return False
        End If

        'Dati relativi ai Fornitori
        If FileFornitoriCF <> "" Then
            If Not ImportaFornitoriCF(True) Then Return False
        End If

        If FileFornitoriCodiciTributo <> "" Then
            If Not ImportaFornitoriCodiciTributo(True) Then Return False
        End If

        If FileFornitoriIBAN <> "" Then
            If Not ImportaFornitoriIBAN(True) Then Return False
        End If

        If FileAnagraficheUI <> "" Then
            If Not ImportaAnagraficheUI(True) Then Return False
        End If


        If FileRegistroAnagrafe <> "" Then
            If Not ImportaRegistroAnagrafe(True) Then Return False
        End If


        '   DATI RELATIVI ALL'ESERCIZIO

        If FileResidui <> "" OrElse _
           FileLibroCassaMovimenti <> "" OrElse _
           FilePreventivo <> "" OrElse _
           FileMillesimi <> "" OrElse _
           FileRate <> "" OrElse _
           FileSpesePerConto <> "" OrElse _
           FileFondi <> "" Then

            ' The exercise is resolved once, before any exercise-level step, and cached in
            ' LinkEsercizio for the steps that follow.
            If Not AssignedAndSet(GetEsercizio(lNomeCondominio)) Then
                Return False
            End If

            ' The bank/cash account check runs only when residui or cash-book movements are
            ' imported, and it runs before any exercise data is written.
            If (FileResidui <> "" OrElse FileLibroCassaMovimenti <> "") AndAlso Not VerificaPresenzaContoBancaCassaEsercizio("Verifica esercizio") Then
                Return False
            End If

            ' Millesimi come first in this block, then preventivo, rate, residui, spese per conto,
            ' cash book and fondi; each runs only after the earlier ones have succeeded.
            If FileMillesimi <> "" AndAlso Not (ImportaMillesimi(True)) Then
                Return False
            End If

            If FilePreventivo <> "" AndAlso Not ImportaPreventivo(True) Then
                Return False
            End If

            If FileRate <> "" AndAlso Not ImportaRate(True) Then
                Return False
            End If

            If FileResidui <> "" AndAlso Not ImportaResidui(True) Then
                Return False
            End If

            If FileSpesePerConto <> "" AndAlso Not ImportaSpesePerConto(True) Then
                Return False
            End If

            If FileLibroCassaMovimenti <> "" AndAlso Not ImportaLibroCassaMovimenti(True) Then
                Return False
            End If

            If FileFondi <> "" AndAlso Not ImportaFondi(True) Then
                Return False
            End If

        End If

        Return True

    End Function


    ''' <summary>
    ''' Reads a semicolon-separated file. A row whose first cell is "num" is a header naming the
    ''' num, scala, interno and condomino columns, and every non-empty header cell after condomino
    ''' names a millesimal table. Later rows with a numeric first cell are units, with one share per
    ''' table column. Returns False on an empty file, a bad header, a missing table or a failed
    ''' save.
    ''' </summary>
    Public Function ImportaMillesimi(ByVal pMostraProgresso As Boolean) As Boolean

        Dim lId_ColumnNumero As Integer = -1
        Dim lId_ColumnInterno As Integer = -1
        Dim lId_ColumnScala As Integer = -1
        Dim lId_ColumnTabelle As New List(Of Integer)

        Dim lTabella As Integer
        Dim lCollTabelle As New CPerCollection(GetType(CTabellaMillesimale))

        Dim lTabellaMillesimale As CTabellaMillesimale

        Dim lRecord As String()
        Dim lRecordIntestazione As String() = Nothing
        Dim lCampoRecord As String

        Dim lMessaggio As CMessaggio

        Dim lI As Integer

        Dim lErrore2 As Boolean = False

        Dim lSoluzione As String = "Importazione millesimi"

        Dim ii As Integer
        Dim lDatiInResiTrimmati As String
        Dim lUnitàImmobiliare As CUnitàImmobiliare

        Dim lDatiRow As List(Of String()) = Nothing

        lDatiRow = LeggiFileCSV(FileMillesimi, ";")
        ' A file that yields no rows ends with a message box and False; nothing is logged to LOG.
        If lDatiRow.Count > 0 Then

            Dim lEsercizio As CEsercizio = GetEsercizio(lSoluzione)
            If AssignedAndSet(lEsercizio) Then

                Dim lNumControlliProgresso As Integer

                ' Loading the exercise's saved tables into lCollTabelle lets header columns match
                ' existing tables, so a re-import updates those tables instead of duplicating
                ' them.
                lEsercizio.TabelleMillesimali.Carica(True, TipoCaricamentoFigli.Delegato)
                lCollTabelle.AggiungiSottoCollezione(lEsercizio.TabelleMillesimali, True)

                lNumControlliProgresso = lDatiRow.Count

                Dim lCollScale As New CPerCollection(GetType(CScala))

                Dim lNumRecTotInseriti As Integer = 0

                Dim lContaControlloTabellaFittizzia As Integer

                ' Files of ten rows or fewer run without the progress window.
                If lNumControlliProgresso <= 10 Then
                    pMostraProgresso = False
                End If

                Dim lProgressoOperazione As CProgressoOperazione = Nothing

                If pMostraProgresso Then

                    lProgressoOperazione = New CProgressoOperazione
                    lProgressoOperazione.Inizializza(True, 0, lNumControlliProgresso, 1)

                End If

                lCollScale.ListaCondizioni.AggiungiFiltro("Edifici", "Id", " = ", "scale.id_edificio")
                lCollScale.ListaCondizioni.AggiungiFiltro("Edifici", "Id_Condominio", " = ", CStr(LinkCondominio.Id))

                lCollScale.Carica(True, TipoCaricamentoFigli.Delegato)

                ' Rows are handled in file order, so a header must come before the data rows it
                ' describes. A later "num" row replaces the column layout for every row after it.
                For lContaControlloTabellaFittizzia = 0 To lNumControlliProgresso - 1

                    lRecord = lDatiRow(lContaControlloTabellaFittizzia)
                    ' The whole row, joined with spaces, is passed to GetOggettoImportato
                    ' alongside the unit tag.
                    lDatiInResiTrimmati = ListOf_CreaStringaSeparata(ListOf_ImportaDaVettore(lRecord), " ")

                    lCampoRecord = lRecord(0).Trim

                    ' Rows whose first cell is empty, or is neither "num" nor numeric, are
                    ' skipped.
                    If lCampoRecord <> "" Then

                        If lCampoRecord.ToLower = "num" Then

                            lRecordIntestazione = lRecord

                            ' The column indexes are reset so that a second header does not keep
                            ' the columns of the first.
                            lId_ColumnNumero = -1
                            lId_ColumnScala = -1
                            lId_ColumnInterno = -1
                            lId_ColumnTabelle.Clear()

                            For lI = 0 To lRecordIntestazione.GetUpperBound(0)

                                Select Case lRecordIntestazione(lI).ToLower

                                    Case "num"

                                        lId_ColumnNumero = lI

                                    Case "scala"

                                        lId_ColumnScala = lI

                                    Case "interno"

                                        lId_ColumnInterno = lI

                                    ' Every non-empty cell after "condomino" is taken as a table
                                    ' column. The Exit For below ends the header scan here, so
                                    ' num, scala and interno are recognised only when they come
                                    ' before condomino.
                                    Case "condomino"

                                        For ii = lI + 1 To lRecordIntestazione.GetUpperBound(0)

                                            lCampoRecord = lRecordIntestazione(ii).Trim

                                            If lCampoRecord <> "" Then

                                                ' An existing table is matched by its description; a
                                                ' new one is created only when no table in the
                                                ' collection has that description.
                                                lTabellaMillesimale = lCollTabelle.TrovaIlPrimoDalValoreDelCampo("Descrizione", lCampoRecord, False)

                                                If Not Assigned(lTabellaMillesimale) Then

                                                    lTabellaMillesimale = New CTabellaMillesimale

                                                    lTabellaMillesimale.LinkEsercizio = lEsercizio
                                                    lTabellaMillesimale.Descrizione = lRecordIntestazione(ii).Trim

                                                    lCampoRecord = lTabellaMillesimale.Descrizione

                                                    ' Codice is the text before the first slash,
                                                    ' trimmed, or the whole description when there is no
                                                    ' slash. For example, "A / Generali" gives Codice
                                                    ' "A", and "Scale" gives "Scale".
                                                    Dim lPosInizioDescrizione As Integer = lCampoRecord.IndexOf("/")

                                                    If lPosInizioDescrizione = -1 Then
                                                        lTabellaMillesimale.Codice = lCampoRecord
                                                    Else
                                                        lTabellaMillesimale.Codice = lCampoRecord.Substring(0, lPosInizioDescrizione).Trim
                                                    End If

                                                    CompletaTabellaMillesimale(lTabellaMillesimale)

                                                    lCollTabelle.AggiungiNuovo(lTabellaMillesimale, -1, Nothing, True)

                                                End If

                                                lId_ColumnTabelle.Add(ii)

                                            End If

                                        Next

                                        Exit For

                                End Select

                            Next

                        ElseIf IsNumeric(lCampoRecord) Then

                            ' A data row that arrives before a complete header (num, scala,
                            ' interno and at least one table column) ends the whole row loop with
                            ' an error, and then no table is saved.
                            If lId_ColumnNumero = -1 OrElse lId_ColumnInterno = -1 OrElse lId_ColumnScala = -1 OrElse lId_ColumnTabelle.Count = 0 Then

                                lErrore2 = True

                                CreaMessaggioIntestazioniNonValide(lSoluzione)

                                Exit For

                            Else

                                ' The unit is found by the tag built from the num column, so it
                                ' must have been imported under the same condominium fiscal code
                                ' and number. A row whose unit is not found adds no shares.
                                lUnitàImmobiliare = GetOggettoImportato(GetType(CUnitàImmobiliare), GetTagImportazioneUI(CInt(lRecord(lId_ColumnNumero)), lSoluzione), True, lSoluzione, lDatiInResiTrimmati)
                                If AssignedAndSet(lUnitàImmobiliare) Then

                                    For ii = 0 To lId_ColumnTabelle.Count - 1


                                        lTabella = lId_ColumnTabelle(ii)

                                        ' The table is looked up again by the header text stored
                                        ' for this column, which finds both saved tables and
                                        ' tables created while reading the header.
                                        lTabellaMillesimale = lCollTabelle.TrovaIlPrimoDalValoreDelCampo("Descrizione", lRecordIntestazione(lTabella).Trim, False)

                                        If lTabellaMillesimale Is Nothing Then

                                            If FunzioniEStampeBralaTix.MainController.IsDebugging Then Stop

                                            lMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Tabella " & lRecordIntestazione(lTabella).Trim & " non inizializzata", lSoluzione, "", False)

                                            LOG.Add(lMessaggio)

                                            lErrore2 = True

                                            Exit For

                                        Else

                                            ' A unit that already has a share in this table keeps
                                            ' it: the row value is written only to new entries. A
                                            ' repeated unit row, or a re-import, therefore leaves
                                            ' the first value in place.
                                            Dim lMillesimiUI As CMillesimiUI = lTabellaMillesimale.Millesimi.TrovaIlPrimoDalValoreDelCampo("Id_UI", lUnitàImmobiliare.Id)

                                            If Not AssignedAndSet(lMillesimiUI) Then

                                                lMillesimiUI = lTabellaMillesimale.Millesimi.AggiungiNuovo(Nothing, -1, Nothing, True)
                                                lMillesimiUI.LinkUI = lUnitàImmobiliare

                                                ' An empty or non-numeric cell is read with 0 passed
                                                ' as the default value.
                                                lMillesimiUI.Millesimi = CSV_LeggiCampoNumerico(lRecord(lTabella), 0)

                                                ' The new share is valid for the whole period of the
                                                ' exercise.
                                                lMillesimiUI.DataInizio = lEsercizio.DataInizio
                                                lMillesimiUI.DataFine = lEsercizio.DataFine

                                                Dim lPercentualeRuoliUI As CPercentualeRuoli
                                                ' The owner role of the new entry is given 100
                                                ' percent of the share.
                                                lPercentualeRuoliUI = lMillesimiUI.Percentuali.TrovaIlPrimoDalValoreDelCampo("Id_Tipo_Ruolo", LinkProprietario.Id)
                                                lPercentualeRuoliUI.Percentuale = 100

                                            End If

                                        End If

                                    Next

                                End If

                                ' A missing table ends the row loop too, not only the loop over
                                ' columns.
                                If lErrore2 Then Exit For
                            End If

                        End If

                    End If

                    If Not lProgressoOperazione Is Nothing Then
                        ' Each row waits 10 ms before the progress update, so a 1000-row file
                        ' spends at least ten seconds here.
                        Threading.Thread.Sleep(10)
                        lProgressoOperazione.Aggiorna(lContaControlloTabellaFittizzia, lSoluzione, "Dettaglio " & lContaControlloTabellaFittizzia)
                    End If

                Next

                If Not lProgressoOperazione Is Nothing Then lProgressoOperazione.Termina()

                ' Tables are saved only after every row has been read without error, so a header
                ' error or a missing table saves nothing.
                If Not lErrore2 Then

                    Dim lFormAttesa As New frmAttesa

                    lFormAttesa.Mostra("Memorizzazione tabelle in corso...")

                    Dim lNumElaborati As Integer = 0
                    Dim lNumTotali As Integer = lCollTabelle.Count

                    For Each lTabellaMillesimale In lCollTabelle

                        lNumElaborati += 1
                        lFormAttesa.Mostra("Elaborazione tabella " & lNumElaborati & "/" & lNumTotali & ": " & lTabellaMillesimale.Descrizione)

                        ' Only tables created or changed in this run are saved, and
                        ' lNumRecTotInseriti counts the ones saved, not every table in the
                        ' collection.
                        If lTabellaMillesimale.State <> PerState.psNoModificato Then

                            Select Case lTabellaMillesimale.Persisti(True)

                                Case SqlRisultato.srOk
                                    lNumRecTotInseriti += 1


                                Case Else

                                    lMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Errore salvataggio tabella " & lTabellaMillesimale.Descrizione, lSoluzione, "", False)

                                    LOG.Add(lMessaggio)

                                    lFormAttesa.Close()
                                    ' A failed save returns at once. Tables saved before it stay
                                    ' saved, and FileMillesimi keeps its value.
                                    Return False

                            End Select

                        End If

                    Next


                    lFormAttesa.Close()

                End If

                ' After an error this reads "Importate 0 tabelle", because the count only grows in
                ' the save loop, which is skipped on error.
                Dim lMsgRis As String = "Importate " & lNumRecTotInseriti & " tabelle"

                If Not lErrore2 Then

                    lMessaggio = New CMessaggio(My.Resources.Lvw_Info16, lMsgRis, lSoluzione, "", False)

                    LOG.Add(lMessaggio)

                Else

                    lMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, lMsgRis, lSoluzione, "", False)

                    LOG.Add(lMessaggio)

                End If

            End If

        Else

            MSMsgBox("Impossibile leggere dal file di importazione...", Nothing, MsgBoxStyle.Exclamation, Nothing)
            Return False

        End If

        If lErrore2 Then

            lMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Alcuni dati non sono stati importati", lSoluzione, "", False)
            LOG.Add(lMessaggio)

        End If

        ' Clearing the path after success makes a later ImportaDatiSpecifici skip this step, since
        ' that step runs only for a non-empty path.
        If Not lErrore2 Then

            'Azzera Stringa Nome File Millesimi
            FileMillesimi = ""

        End If

        Return Not lErrore2

    End Function

    ''' <summary>
    ''' The name and dates are read through GetControlValueValido, while the file paths use
    ''' AsString.
    ''' </summary>
    Public Property NomeEsercizio As String
        Get
            Return getCampo("Nome_Esercizio").GetControlValueValido
        End Get
        Set(ByVal Value As String)
            getCampo("Nome_Esercizio").AsString = Value
        End Set
    End Property

    Public Property DataInizioEsercizio As Date
        Get
            Return getCampo("Data_Inizio_Esercizio").GetControlValueValido
        End Get
        Set(ByVal Value As Date)
            getCampo("Data_Inizio_Esercizio").AsDateTime = Value
        End Set
    End Property

    Public Property DataFineEsercizio As Date
        Get
            Return getCampo("Data_Fine_Esercizio").GetControlValueValido
        End Get
        Set(ByVal Value As Date)
            getCampo("Data_Fine_Esercizio").AsDateTime = Value
        End Set
    End Property

    Public Property LinkTipoEsercizio As CCatalogo
        Get
            Return CType(getCampo("Id_Tipo_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(ByVal Value As CCatalogo)
            CType(getCampo("Id_Tipo_Esercizio"), CPerLinkField).LinkedElement = Value
        End Set
    End Property

    ''' <summary>
    ''' In all the file path properties, an empty value means ImportaDatiSpecifici skips the
    ''' matching step.
    ''' </summary>
    Public Property FileAnagraficheUI As String
        Get
            Return getCampo("File_Anagrafiche_UI").AsString
        End Get
        Set(ByVal Value As String)
            getCampo("File_Anagrafiche_UI").AsString = Value
        End Set
    End Property

    Public Property FileRegistroAnagrafe As String
        Get
            Return getCampo("File_Registro_Anagrafe").AsString
        End Get
        Set(ByVal Value As String)
            getCampo("File_Registro_Anagrafe").AsString = Value
        End Set
    End Property

    Public Property FileFornitoriCF As String
        Get
            Return getCampo("File_Fornitori_CF").AsString
        End Get
        Set(ByVal Value As String)
            getCampo("File_Fornitori_CF").AsString = Value
        End Set
    End Property

    Public Property FileFornitoriCodiciTributo As String
        Get
            Return getCampo("File_Fornitori_Codici_Tributo").AsString
        End Get
        Set(ByVal Value As String)
            getCampo("File_Fornitori_Codici_Tributo").AsString = Value
        End Set
    End Property

    Public Property FileFornitoriIBAN As String
        Get
            Return getCampo("File_Fornitori_IBAN").AsString
        End Get
        Set(ByVal Value As String)
            getCampo("File_Fornitori_IBAN").AsString = Value
        End Set
    End Property

    Public Property FileMillesimi As String
        Get
            Return getCampo("File_Millesimi").AsString
        End Get
        Set(ByVal Value As String)
            getCampo("File_Millesimi").AsString = Value
        End Set
    End Property

    Public Property FileResidui As String
        Get
            Return getCampo("File_Residui").AsString
        End Get
        Set(ByVal Value As String)
            getCampo("File_Residui").AsString = Value
        End Set
    End Property

    Public Property FileFondi As String
        Get
            Return getCampo("File_Fondi").AsString
        End Get
        Set(ByVal Value As String)
            getCampo("File_Fondi").AsString = Value
        End Set
    End Property

    Public Property FileSpesePerConto As String
        Get
            Return getCampo("File_Spese_Per_Conto").AsString
        End Get
        Set(ByVal Value As String)
            getCampo("File_Spese_Per_Conto").AsString = Value
        End Set
    End Property

    Public Property FilePreventivo As String
        Get
            Return getCampo("File_Preventivo").AsString
        End Get
        Set(ByVal Value As String)
            getCampo("File_Preventivo").AsString = Value
        End Set
    End Property


    Public Property FileCondomini As String
        Get
            Return getCampo("File_Condomini").AsString
        End Get
        Set(ByVal Value As String)
            getCampo("File_Condomini").AsString = Value
        End Set
    End Property

    Public Property FileRate As String
        Get
            Return getCampo("File_Rate").AsString
        End Get
        Set(ByVal Value As String)
            getCampo("File_Rate").AsString = Value
        End Set
    End Property


    Public Property FileLibroCassaMovimenti As String
        Get
            Return getCampo("File_Libro_Cassa_Movimenti").AsString
        End Get
        Set(ByVal Value As String)
            getCampo("File_Libro_Cassa_Movimenti").AsString = Value
        End Set
    End Property

    Public Property FileCondominiIBAN As String
        Get
            Return getCampo("File_Condomini_IBAN").AsString
        End Get
        Set(ByVal Value As String)
            getCampo("File_Condomini_IBAN").AsString = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds the prefix, "=", the condominium fiscal code, "_", the unit number and the closing
    ''' part. For example, number 15 gives the prefix, then "=", the code, "_15" and the closing. A
    ''' zero number logs a "Calcolo TAG UI" error and returns an empty string, which callers still
    ''' use as the tag.
    ''' </summary>
    Public Function GetTagImportazioneUI(ByVal pNumero As Integer, ByVal pGruppoLog As String) As String

        If pNumero <> 0 Then

            Return GetPrefissoTAG() & "=" & LinkCondominio.CodiceFiscale & "_" & pNumero & GetChiusuraTagImportazione()

        Else

            Dim lMessaggio As CMessaggio

            lMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Calcolo TAG UI", pGruppoLog, "", False)

            LOG.Add(lMessaggio)

            Return ""

        End If

    End Function


End Class
