Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>The names a column of a CSV of people may have, for each datum (spaces, "_" and case ignored).</summary>
    Private ReadOnly mIntestazioniAnagrafiche As New Dictionary(Of TCSV_AssociaCampo, String()) From {
        {TCSV_AssociaCampo.eTC_Codice, {"codice", "id", "codice anagrafica"}},
        {TCSV_AssociaCampo.eTC_RagioneSociale, {"ragione sociale", "ragionesociale", "nominativo", "denominazione"}},
        {TCSV_AssociaCampo.eTC_Cognome, {"cognome"}},
        {TCSV_AssociaCampo.eTC_Nome, {"nome"}},
        {TCSV_AssociaCampo.eTC_CodiceFiscale, {"codice fiscale", "codicefiscale", "cf", "c.f."}},
        {TCSV_AssociaCampo.eTC_PiVa, {"partita iva", "partitaiva", "piva", "p.iva"}},
        {TCSV_AssociaCampo.eTC_Indirizzo, {"indirizzo", "via"}},
        {TCSV_AssociaCampo.eTC_Civico, {"civico", "numero civico", "numerocivico"}},
        {TCSV_AssociaCampo.eTC_CAP, {"cap"}},
        {TCSV_AssociaCampo.eTC_Comune, {"comune", "citta", "città"}},
        {TCSV_AssociaCampo.eTC_Provincia, {"provincia", "prov"}},
        {TCSV_AssociaCampo.eTC_Telefono, {"telefono", "tel", "tel1"}},
        {TCSV_AssociaCampo.eTC_Cellulare, {"cellulare", "cell", "tel2"}},
        {TCSV_AssociaCampo.eTC_Email, {"email", "e-mail", "email1"}},
        {TCSV_AssociaCampo.eTC_PEC, {"pec"}},
        {TCSV_AssociaCampo.eTC_Sesso, {"sesso"}},
        {TCSV_AssociaCampo.eTC_DataNascita, {"data nascita", "data di nascita", "datanascita"}},
        {TCSV_AssociaCampo.eTC_ComuneNascita, {"comune nascita", "luogo di nascita", "luogonascita"}},
        {TCSV_AssociaCampo.eTC_IBAN, {"iban"}},
        {TCSV_AssociaCampo.eTC_Note, {"note", "annotazioni"}}}

    ''' <summary>
    ''' The columns of the header row pIntestazioni tied to their data (CSV_ImportaAnagrafiche reads the rows
    ''' through these).
    ''' </summary>
    Public Function CSV_AssociaIntestazioniAnagrafiche(pIntestazioni() As String) As List(Of CCSV_AssociaCampo)
        ' The result holds at most one entry per datum of mIntestazioniAnagrafiche. A datum with
        ' no matching column is simply left out, and ImportaAnagrafichedaCSV reads that absence as
        ' a negative CSV_GetIndiceCampo.
        Dim lRis As New List(Of CCSV_AssociaCampo)
        Dim lNomi As New List(Of String)
        For Each lIntestazione As String In pIntestazioni
            lNomi.Add(If(lIntestazione, "").Trim.Trim(ChrW(&HFEFF)).Replace(" ", "").Replace("_", "").ToLowerInvariant)
        Next
        ' Data are tried in dictionary order and aliases in their listed order. For each datum the
        ' first alias found wins (Exit For). If a heading is repeated in the file, IndexOf returns
        ' the leftmost column.
        For Each lDato As KeyValuePair(Of TCSV_AssociaCampo, String()) In mIntestazioniAnagrafiche
            For Each lAlias As String In lDato.Value
                ' Dots are not removed, so "c.f." and "p.iva" only match headings written with the
                ' dot.
                Dim lIndice As Integer = lNomi.IndexOf(lAlias.Replace(" ", "").Replace("_", "").ToLowerInvariant)
                If lIndice >= 0 Then
                    ' The heading is kept as written in the file, not in its normalised form.
                    lRis.Add(New CCSV_AssociaCampo(lDato.Key, lIndice, "", pIntestazioni(lIndice)))
                    Exit For
                End If
            Next
        Next
        Return lRis
    End Function

    ''' <summary>
    ''' Imports a CSV of people chosen by the user (first row = column names; separator ";" or the one of the first
    ''' row): people already in the archive are updated, new ones created; the outcome is shown. A file without
    ''' tax code, VAT number and company name / surname columns is refused.
    ''' </summary>
    Public Sub ImportaAnagrafichedaCSV()
        Dim lFile As String
        ' The dialog is disposed as soon as a path is taken. Cancelling leaves before anything is
        ' read.
        Using lDialogo As New OpenFileDialog
            lDialogo.Title = "Selezionare il file CSV delle anagrafiche"
            lDialogo.Filter = "File CSV (*.csv;*.txt)|*.csv;*.txt|Tutti i file|*.*"
            If lDialogo.ShowDialog() <> DialogResult.OK Then Exit Sub
            lFile = lDialogo.FileName
        End Using
        Dim lRighe() As String = FILE_GetRigheTestoComeVettore(lFile)
        ' Two lines is the minimum: the header plus one person. A Nothing result also ends here.
        If lRighe Is Nothing OrElse lRighe.Length < 2 Then
            MSMsgBox("Il file non contiene anagrafiche da importare", Nothing, MsgBoxStyle.Exclamation, Nothing)
            Exit Sub
        End If
        ' ";" stays the default when no candidate appears, as in a one-column header.
        Dim lSeparatore As String = ";"
        ' The candidates are checked in this fixed order and the first one present in the header
        ' wins, not the most frequent. Example: "cf,nome;cognome" gives ";".
        For Each lCandidato As String In {";", vbTab, "|", ","}
            If lRighe(0).Contains(lCandidato) Then
                lSeparatore = lCandidato
                Exit For
            End If
        Next
        ' Every candidate is a single character, so splitting on its first character splits on the
        ' whole separator.
        Dim lAssociazioni As List(Of CCSV_AssociaCampo) = CSV_AssociaIntestazioniAnagrafiche(lRighe(0).Split(lSeparatore(0)))
        ' The import is refused only when none of the four identifying columns was tied; any one
        ' of them is enough.
        If CSV_GetIndiceCampo(TCSV_AssociaCampo.eTC_CodiceFiscale, lAssociazioni) < 0 AndAlso CSV_GetIndiceCampo(TCSV_AssociaCampo.eTC_PiVa, lAssociazioni) < 0 AndAlso
           CSV_GetIndiceCampo(TCSV_AssociaCampo.eTC_RagioneSociale, lAssociazioni) < 0 AndAlso CSV_GetIndiceCampo(TCSV_AssociaCampo.eTC_Cognome, lAssociazioni) < 0 Then
            MSMsgBox("Intestazioni non valide: il file deve avere almeno una colonna tra codice fiscale, partita IVA, ragione sociale e cognome", Nothing, MsgBoxStyle.Exclamation, Nothing)
            Exit Sub
        End If
        ' The handler is marked with origin CSV before CSV_ImportaAnagrafiche uses it.
        Dim lGestore As New CImportaDati_CSV_Avanzati
        lGestore.Origine = eImportazioneDati_Origine.CSV
        Dim lLog As New List(Of CMessaggio)
        ' Outcomes go into lLog rather than straight to the user, so they can be shown together
        ' afterwards.
        CSV_ImportaAnagrafiche(lLog, lGestore, "CSV", lRighe, lAssociazioni, True, True, lSeparatore, True, True)
        Dim lForm As New frmMessaggio
        ' The summary shows the whole log under the bare file name, without its folder.
        lForm.Carica(eTipoFrmMessaggio.RIEPILOGO, lLog, "IMPORTAZIONE ANAGRAFICHE", "", System.IO.Path.GetFileName(lFile), "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
    End Sub

End Module
