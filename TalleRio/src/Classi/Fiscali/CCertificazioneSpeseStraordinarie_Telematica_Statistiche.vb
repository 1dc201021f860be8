''' <summary>
''' Statistics of CLPC telematic files (as CFiscali_Modello_CLPC writes them): condominiums,
''' communications, persons, amounts, particular situations; per condominium on request.
''' </summary>
Public Class CCertificazioneSpeseStraordinarie_Telematica_Statistiche

    ''' <summary>
    ''' One accumulator for the grand total and one per condominium fiscal code; CodiciFiscali keeps
    ''' distinct person codes, so only its count is reported, not each occurrence.
    ''' </summary>
    Private Class CTotali
        Public Comunicazioni As Integer
        Public SituazioniParticolari As Integer
        Public Importo As Decimal
        Public CodiciFiscali As New List(Of String)
    End Class

    Public Sub ElaboraStatistiche(ByVal pFile As List(Of String), ByVal pDettaglioCondomini As Boolean)
        Dim lLog As New List(Of CMessaggio)
        Dim lTotale As New CTotali
        Dim lPerCondominio As New Dictionary(Of String, CTotali)
        Const cGruppo As String = "Totali"

        For Each lFile As String In pFile
            Dim lTesto As String
            Try
                ' A file that cannot be read gets an error line in the log and is skipped, while
                ' the other files are still counted.
                lTesto = IO.File.ReadAllText(lFile, System.Text.Encoding.ASCII)
            Catch ex As Exception
                lLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, lFile & ": " & ex.Message, "File"))
                Continue For
            End Try
            lLog.Add(New CMessaggio(My.Resources.Lvw_Info16, lFile, "File"))
            ' Removing CR before splitting on LF handles both CRLF and LF endings; empty or
            ' trailing lines then fall to the length check.
            For Each lRiga As String In lTesto.Replace(vbCr, "").Split(vbLf(0))
                If lRiga.Length < InizioCampiNonPosizionali Then Continue For
                ' Characters 2 to 17 of every record are taken as the condominium fiscal code,
                ' trimmed.
                Dim lCF As String = lRiga.Substring(1, 16).Trim
                ' A B record registers its condominium even if no D record follows, so
                ' condominiums without communications still count in "Condomini".
                If lRiga(0) = "B"c AndAlso Not lPerCondominio.ContainsKey(lCF) Then lPerCondominio(lCF) = New CTotali
                If lRiga(0) <> "D"c Then Continue For
                ' A D record whose condominium had no earlier B record still gets its own entry.
                If Not lPerCondominio.ContainsKey(lCF) Then lPerCondominio(lCF) = New CTotali
                Dim lCampi As Dictionary(Of String, String) = CFiscali_Tracciato_CIR.LeggiCampi(lRiga)
                Dim lImporto As Decimal = 0
                ' The amount comma becomes a dot and is parsed in invariant culture; if the field
                ' is missing or TryParse fails, the amount stays 0 and the communication is still
                ' counted.
                If lCampi.ContainsKey("CP004003") Then Decimal.TryParse(lCampi("CP004003").Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, lImporto)
                Dim lSoggetto As String = If(lCampi.ContainsKey("CP004001"), lCampi("CP004001"), "")
                ' Only the presence of field CP004006 marks a particular situation; its value is
                ' not read.
                Dim lParticolare As Boolean = lCampi.ContainsKey("CP004006")
                ' Each D record feeds both the grand total and its condominium. Example: two D
                ' records for the same person in one condominium give Comunicazioni 2 and one
                ' fiscal code in both.
                For Each lT As CTotali In {lTotale, lPerCondominio(lCF)}
                    lT.Comunicazioni += 1
                    lT.Importo += lImporto
                    If lParticolare Then lT.SituazioniParticolari += 1
                    If lSoggetto <> "" AndAlso Not lT.CodiciFiscali.Contains(lSoggetto) Then lT.CodiciFiscali.Add(lSoggetto)
                Next
            Next
        Next

        ' The condominium count is the number of distinct codes collected from B and D records.
        lLog.Add(New CMessaggio(My.Resources.Lvw_Info16, "Condomini: " & lPerCondominio.Count, cGruppo))
        lLog.Add(New CMessaggio(My.Resources.Lvw_Info16, "Comunicazioni: " & lTotale.Comunicazioni & " (situazioni particolari: " & lTotale.SituazioniParticolari & ")", cGruppo))
        lLog.Add(New CMessaggio(My.Resources.Lvw_Info16, "Codici fiscali: " & lTotale.CodiciFiscali.Count, cGruppo))
        lLog.Add(New CMessaggio(My.Resources.Lvw_Info16, "Importo certificato: " & FormattaValuta(lTotale.Importo, True), cGruppo))
        ' Per-condominium lines are added only on request, one log group per condominium code.
        If pDettaglioCondomini Then
            For Each lCoppia In lPerCondominio
                Dim lGruppo As String = "Condominio C.F. " & lCoppia.Key
                lLog.Add(New CMessaggio(Nothing, "Comunicazioni: " & lCoppia.Value.Comunicazioni & " - codici fiscali: " & lCoppia.Value.CodiciFiscali.Count &
                                        " - importo: " & FormattaValuta(lCoppia.Value.Importo, True), lGruppo))
            Next
        End If

        Dim lFrm As New frmMessaggio
        lFrm.Carica(eTipoFrmMessaggio.eMSGeventi, lLog, "STATISTICHE FILE TELEMATICI CLPC")
    End Sub
End Class
