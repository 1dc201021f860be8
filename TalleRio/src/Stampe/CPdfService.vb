Imports System.IO
Imports System.Text.RegularExpressions
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

''' <summary>
''' Splits an exported PDF into one file per recipient. Every personal document of a report prints the tag built by
''' CR_CreaIntestazioneDocumentoMuldialogo ("&lt;@@@ ... @@@&gt;"); a page with a tag belongs to that tag's recipient,
''' a page without one to the recipient of the page before (pages before the first tag are common). Pages of the
''' same recipient are gathered in one document even when they are not next to each other. The text is read with
''' PdfPig, the files are written with PDFsharp.
''' </summary>
Public Class CPdfService
    Private Shared ReadOnly mRegexTag As New Regex("<@@@.*?@@@>", RegexOptions.Singleline)

    Private mFileOrigine As String = ""
    Private mPrefissoNomeFile As String = ""
    Private mNumeroPagine As Integer
    Private mPagineComuni As New List(Of Integer)
    Private mDocumentiPersonali As New CPdfServiceDocumentList
    Private mDocumentoUnico As CPdfServiceDocument

    ''' <summary>Keeps the documents of one recipient in different condominiums apart.</summary>
    Public Property TieniSeparatiCondomini As Boolean

    ''' <summary>Folder of the personal files; "" means the folder of the source file.</summary>
    Public Property OutputDirectory As String = ""

    ''' <summary>Errors and warnings of the last operations.</summary>
    Public Property Log As New List(Of CMessaggio)

    ''' <summary>One document per recipient found by the last split.</summary>
    Public ReadOnly Property Risultato_DocumentiPersonali As CPdfServiceDocumentList
        Get
            Return mDocumentiPersonali
        End Get
    End Property

    ''' <summary>
    ''' The personal documents, followed by the whole file as one document without recipient when ElaboraFile
    ''' was asked for it or when the file has no personal documents.
    ''' </summary>
    Public ReadOnly Property Risultato_DocumentiTutti As CPdfServiceDocumentList
        Get
            Dim r As New CPdfServiceDocumentList
            r.AddRange(mDocumentiPersonali)
            If mDocumentoUnico IsNot Nothing Then r.Add(mDocumentoUnico)
            Return r
        End Get
    End Property

    ''' <summary>
    ''' Reads the tags of pPercorso and builds Risultato_DocumentiPersonali (no file is written). With
    ''' pCaricaAnagrafiche the recipients are loaded from the database. With pAggiungiPagineComuni the pages
    ''' before the first tag open every personal document. pPrefissoNomeFile is kept for SalvaFile. Returns False
    ''' when the file cannot be read.
    ''' </summary>
    Public Function SplitListaDiFilesDalTag(pPercorso As String, pCaricaAnagrafiche As Boolean, Optional pPrefissoNomeFile As String = "", Optional pAggiungiPagineComuni As Boolean = False) As Boolean
        Dim lDocumenti As New Dictionary(Of String, CPdfServiceDocument)
        Dim lCorrente As CPdfServiceDocument = Nothing
        Dim lDoc As CPdfServiceDocument
        Dim lChiave As String

        mFileOrigine = pPercorso
        mPrefissoNomeFile = pPrefissoNomeFile
        mDocumentiPersonali = New CPdfServiceDocumentList
        mPagineComuni = New List(Of Integer)
        mDocumentoUnico = Nothing

        Try
            Using lPdf As UglyToad.PdfPig.PdfDocument = UglyToad.PdfPig.PdfDocument.Open(pPercorso)
                mNumeroPagine = lPdf.NumberOfPages
                For Each lPagina As UglyToad.PdfPig.Content.Page In lPdf.GetPages()
                    Dim lIndice As Integer = lPagina.Number - 1
                    Dim lTrovato As Match = mRegexTag.Match(lPagina.Text)
                    If lTrovato.Success Then
                        lDoc = New CPdfServiceDocument
                        If lDoc.CaricaDaTag(lTrovato.Value) Then
                            lChiave = lDoc.GetChiave(TieniSeparatiCondomini)
                            If lDocumenti.ContainsKey(lChiave) Then
                                lCorrente = lDocumenti(lChiave)
                            Else
                                lCorrente = lDoc
                                lDocumenti.Add(lChiave, lCorrente)
                                mDocumentiPersonali.Add(lCorrente)
                            End If
                        End If
                    End If
                    If lCorrente Is Nothing Then
                        mPagineComuni.Add(lIndice)
                    Else
                        lCorrente.Pagine.Add(lIndice)
                    End If
                Next
            End Using
        Catch ex As Exception
            AggiungiLog(My.Resources.Lvw_Errore16, "Impossibile leggere il file " & pPercorso & ": " & ex.Message)
            Return False
        End Try

        For Each lDoc In mDocumentiPersonali
            If pAggiungiPagineComuni Then lDoc.Pagine.InsertRange(0, mPagineComuni)
            If pCaricaAnagrafiche AndAlso lDoc.IdAnagrafica <> 0 Then
                lDoc.Anagrafica = CType(MainDB.CreaECaricaElemento(GetType(CAnagrafica), lDoc.IdAnagrafica, TipoCaricamentoFigli.Delegato, False), CAnagrafica)
                If Not FunzioniFrameWorkMS.AssignedAndSet(lDoc.Anagrafica) Then
                    lDoc.Anagrafica = Nothing
                    AggiungiLog(My.Resources.Lvw_Warning16, "Destinatario non trovato in archivio: " & lDoc.EtichettaDestinatario & " (id " & lDoc.IdAnagrafica & ")")
                End If
            End If
        Next
        Return True
    End Function


    ''' <summary>
    ''' Writes one PDF per personal document of the last split of pPercorso into OutputDirectory (the folder of
    ''' pPercorso when empty), named "[prefix]&lt;file name&gt; - &lt;recipient&gt;.pdf" (plus the condominium when the
    ''' condominiums are kept apart and a recipient has documents in several). An existing file is overwritten
    ''' with pSovrascrivi, otherwise a number is added to the name. Returns False when there is nothing to write
    ''' or a file cannot be written.
    ''' </summary>
    Public Function SalvaFile(pPercorso As String, pSovrascrivi As Boolean, Optional pPrefissoNomeFile As String = Nothing) As Boolean
        Dim lCartella, lBase, lNome, lFile As String
        Dim lContaNomi As New Dictionary(Of String, Integer)
        Dim lOk As Boolean = True

        If pPrefissoNomeFile Is Nothing Then pPrefissoNomeFile = mPrefissoNomeFile
        If Not String.Equals(pPercorso, mFileOrigine, StringComparison.OrdinalIgnoreCase) Then
            If Not SplitListaDiFilesDalTag(pPercorso, True, pPrefissoNomeFile) Then Return False
        End If
        If mDocumentiPersonali.Count = 0 Then Return False

        lCartella = OutputDirectory
        If lCartella = "" Then lCartella = Path.GetDirectoryName(pPercorso)
        lBase = pPrefissoNomeFile & Path.GetFileNameWithoutExtension(pPercorso)

        For Each lDoc As CPdfServiceDocument In mDocumentiPersonali
            lNome = lDoc.GetNomeDestinatario()
            If lContaNomi.ContainsKey(lNome.ToUpper) Then lContaNomi(lNome.ToUpper) += 1 Else lContaNomi.Add(lNome.ToUpper, 1)
        Next

        Try
            Using lOrigine As PdfDocument = PdfReader.Open(pPercorso, PdfDocumentOpenMode.Import)
                For Each lDoc As CPdfServiceDocument In mDocumentiPersonali
                    lNome = lDoc.GetNomeDestinatario()
                    If TieniSeparatiCondomini AndAlso lContaNomi(lNome.ToUpper) > 1 Then lNome &= " - " & GetNomeCondominio(lDoc.IdCondominio)
                    lFile = Path.Combine(lCartella, FunzioniGlobali.FILE_FixName(lBase & " - " & lNome) & ".pdf")
                    If Not pSovrascrivi Then lFile = GetNomeLibero(lFile)
                    Try
                        Using lNuovo As New PdfDocument
                            For Each i As Integer In lDoc.Pagine
                                lNuovo.AddPage(lOrigine.Pages(i))
                            Next
                            lNuovo.Save(lFile)
                        End Using
                        lDoc.NomeFileCreato = lFile
                    Catch ex As Exception
                        AggiungiLog(My.Resources.Lvw_Errore16, "Impossibile scrivere il file " & lFile & ": " & ex.Message)
                        lOk = False
                    End Try
                Next
            End Using
        Catch ex As Exception
            AggiungiLog(My.Resources.Lvw_Errore16, "Impossibile leggere il file " & pPercorso & ": " & ex.Message)
            Return False
        End Try
        Return lOk
    End Function

    ''' <summary>
    ''' Split and save in one step, into pCartellaDestinazione (OutputDirectory when ""). With pAncheFileUnico,
    ''' Risultato_DocumentiTutti also holds the whole file; a file without tags always gives the whole file as
    ''' its one document. Returns False on a read or write error.
    ''' </summary>
    Public Function ElaboraFile(pPercorso As String, pPrefissoNomeFile As String, pAncheFileUnico As Boolean, pCartellaDestinazione As String, pAggiungiPagineComuni As Boolean) As Boolean
        If pCartellaDestinazione <> "" Then OutputDirectory = pCartellaDestinazione
        If Not SplitListaDiFilesDalTag(pPercorso, True, pPrefissoNomeFile, pAggiungiPagineComuni) Then Return False
        If mDocumentiPersonali.Count > 0 Then
            If Not SalvaFile(pPercorso, True, pPrefissoNomeFile) Then Return False
        End If
        If pAncheFileUnico OrElse mDocumentiPersonali.Count = 0 Then
            mDocumentoUnico = New CPdfServiceDocument
            mDocumentoUnico.NomeFileCreato = pPercorso
            For i As Integer = 0 To mNumeroPagine - 1
                mDocumentoUnico.Pagine.Add(i)
            Next
        End If
        Return True
    End Function

    Private Function GetNomeCondominio(pIdCondominio As Integer) As String
        Dim lCondominio As CCondominio
        If pIdCondominio <> 0 Then
            lCondominio = CType(MainDB.CreaECaricaElemento(GetType(CCondominio), pIdCondominio, TipoCaricamentoFigli.Delegato, False), CCondominio)
            If FunzioniFrameWorkMS.AssignedAndSet(lCondominio) Then Return lCondominio.Nome
        End If
        Return "condominio " & pIdCondominio
    End Function

    Private Shared Function GetNomeLibero(pFile As String) As String
        Dim r As String = pFile
        Dim n As Integer = 1
        While File.Exists(r)
            n += 1
            r = Path.Combine(Path.GetDirectoryName(pFile), Path.GetFileNameWithoutExtension(pFile) & " (" & n & ")" & Path.GetExtension(pFile))
        End While
        Return r
    End Function

    Private Sub AggiungiLog(pImmagine As Image, pTesto As String)
        Log.Add(New CMessaggio(pImmagine, pTesto, "Documenti personali", "", False))
    End Sub

End Class
