''' <summary>The runner of the archive's patches (mMSPatch.* steps) and the exit after a failed patch.</summary>
Partial Public Module mMSPatch

    ''' <summary>
    ''' Runs the patch pPatch once: a patch already recorded in vParametriPatch (system parameters of Gruppo 'PATCH',
    ''' Sotto_Gruppo = the patch's method name) is skipped unless vForzaGiaEseguiti is set. A patch that returns True is
    ''' recorded (with pRegistraEsecuzione) with its description and the three texts as Nome_Classe / Nome_Oggetto /
    ''' Nome_Proprieta; one that returns False is not, so it runs again at the next start. Progress is shown in
    ''' vLabel and vCheckList when given. Exceptions of the patch reach the caller.
    ''' </summary>
    Public Function EseguiPatch(ByRef vSender As Object, vLabel As Label, vCheckList As CheckedListBox, vParametriPatch As CPerCollection,
                                pRegistraEsecuzione As Boolean, vForzaGiaEseguiti As Boolean, pPatch As SystemPatchEvent,
                                pDescrizione As String, pNomeClasse As String, pNomeOggetto As String, pNomeProprietà As String) As Boolean
        Dim lNomePatch As String = pPatch.Method.Name

        If vParametriPatch Is Nothing Then
            vParametriPatch = New CPerCollection(True, vSender, MainDB)
            vParametriPatch.ListaCondizioni.AggiungiFiltro("", "Gruppo", "=", "'PATCH'", "", True, " AND ", "", "", Nothing, Nothing)
            vParametriPatch.CaricaElementi(GetType(CParametroSistema), "", True, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        End If

        Dim lMarcatore As CParametroSistema = Nothing
        For Each lParametro As CParametroSistema In vParametriPatch
            If String.Equals(lParametro.SottoGruppo, lNomePatch, StringComparison.OrdinalIgnoreCase) Then
                lMarcatore = lParametro
                Exit For
            End If
        Next
        If lMarcatore IsNot Nothing AndAlso Not vForzaGiaEseguiti Then Return True

        If vLabel IsNot Nothing Then vLabel.Text = pDescrizione
        Dim lIndice As Integer = -1
        If vCheckList IsNot Nothing Then lIndice = vCheckList.Items.Add(pDescrizione, False)
        System.Windows.Forms.Application.DoEvents()

        Dim lEsito As Boolean = pPatch(vSender, vCheckList)

        If vCheckList IsNot Nothing AndAlso lIndice >= 0 AndAlso lIndice < vCheckList.Items.Count Then
            vCheckList.SetItemChecked(lIndice, lEsito)
            If Not lEsito Then vCheckList.Items(lIndice) = pDescrizione & ": FALLITO"
        End If

        If lEsito AndAlso pRegistraEsecuzione Then
            If lMarcatore Is Nothing Then
                lMarcatore = New CParametroSistema
                lMarcatore.Gruppo = "PATCH"
                lMarcatore.SottoGruppo = lNomePatch
                vParametriPatch.AggiungiNuovo(lMarcatore, -1, Nothing, True, Nothing, True)
            End If
            lMarcatore.Descrizione = pDescrizione
            lMarcatore.NomeClasse = pNomeClasse
            lMarcatore.NomeOggetto = pNomeOggetto
            lMarcatore.NomeProprietà = pNomeProprietà
            lMarcatore.ValoreBooleano = True
            lMarcatore.ValoreData = Now
            If lMarcatore.Persisti(True, False) = SqlRisultato.srErroreGenerico Then
                MainController.ScriviLog(TipoLog.Errore, "EseguiPatch", "Impossibile registrare la patch " & lNomePatch, MainDB.UltimoMessaggioErrore)
            End If
        ElseIf Not lEsito Then
            MainController.ScriviLog(TipoLog.Errore, "EseguiPatch", "Patch non riuscita: " & lNomePatch & " (" & pDescrizione & ")")
        End If

        Return lEsito
    End Function

    ''' <summary>
    ''' Ends the program after a database error during the patches: the archive may be half updated, so the user is
    ''' told, the start-up is marked as cancelled and the process ends.
    ''' </summary>
    Public Sub ChiudiProgramma_ErroreDB()
        MainInstaller.EsecuzioneApplicazioneAnnullata = True
        MainInstaller.UltimoMessaggio = "Errore durante l'aggiornamento dell'archivio: " & MainInstaller.Applicazione_GetNome() & " sarà chiuso"
        Try
            MSMsgBox(MainInstaller.UltimoMessaggio & vbCrLf & vbCrLf & MainDB.UltimoMessaggioErrore, Nothing, MsgBoxStyle.Critical, Nothing)
            MainDB.Close()
        Catch
        End Try
        Environment.Exit(1)
    End Sub

End Module
