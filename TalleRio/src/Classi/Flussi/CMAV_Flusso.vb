''' <summary>
''' Importazione di un file MAV (CBI) di ritorno: ogni record di testa IM apre un flusso (CMAV_Testa), ogni
''' record 14 un MAV a cui si legano i record 20, 30 e 51 che lo seguono; EF chiude il flusso. I flussi letti si
''' salvano.
''' </summary>
Public Class CMAV_Flusso

    ''' <summary>
    ''' Holds the messages of the latest import only. ImportaFile clears it after the file has been
    ''' chosen, so a cancelled dialog leaves the previous messages in place.
    ''' </summary>
    Private mLOG As New List(Of CMessaggio)

    Public ReadOnly Property LOG As List(Of CMessaggio)
        Get
            Return mLOG
        End Get
    End Property

    ''' <summary>
    ''' Importa il file pPercorso (chiesto all'utente se vuoto). True se almeno un flusso è stato letto e salvato;
    ''' gli errori (righe fuori sequenza comprese) vanno nel LOG, mostrato alla fine.
    ''' </summary>
    Public Function ImportaFile(pSender As Object, pPercorso As String) As Boolean
        ' An empty path opens the file dialog. Cancelling it returns False before the log is
        ' cleared and before any window is shown.
        If pPercorso = "" Then
            Using vDlg As New OpenFileDialog
                vDlg.Filter = "Flussi MAV|*.txt;*.cbi;*.mav|Tutti i file|*.*"
                vDlg.Title = "Selezionare il flusso MAV da importare"
                If vDlg.ShowDialog() <> DialogResult.OK Then Return False
                pPercorso = vDlg.FileName
            End Using
        End If
        Dim vGruppo As String = "Importazione " & IO.Path.GetFileName(pPercorso)
        Dim vTipoRitorno As CCatalogo = MainGestoreFlussiTelematici.GetCatalogoTipo(eTipoBollettinoTelematico.Ritorno)
        Dim vTeste As New List(Of CMAV_Testa)
        Dim vTesta As CMAV_Testa = Nothing
        Dim vR14 As CMAV_Record14 = Nothing
        Dim vNumeroRiga As Integer = 0
        mLOG.Clear()
        Try
            For Each vRiga As String In IO.File.ReadAllLines(pPercorso)
                vNumeroRiga += 1
                If vRiga.Trim = "" Then Continue For
                ' The record type is the text LeggiDaRiga returns for positions 2 to 3 of the
                ' line, such as IM, 14, 20, 30, 51 or EF.
                Dim vTipo As String = MainGestoreFlussiTelematici.LeggiDaRiga(vRiga, 2, 3)
                If vTipo = "IM" Then
                    vTesta = New CMAV_Testa
                    vTesta.Testa = vRiga
                    vTesta.LinkTipo = vTipoRitorno
                    vTesta.Data = Today
                    vTesta.NomeFile = IO.Path.GetFileName(pPercorso)
                    vTesta.Descrizione = "Ritorno " & vTesta.NomeFile
                    vTeste.Add(vTesta)
                    ' A new header drops the previous record 14, so record 20, 30 and 51 lines
                    ' attach only to a 14 of the same flow.
                    vR14 = Nothing
                ElseIf vTesta Is Nothing Then
                    mLOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Riga " & vNumeroRiga & ": attesa la testa IM, trovato: " & vRiga, vGruppo))
                    Return MostraEsito(False)
                ElseIf vTipo = "14" Then
                    vR14 = CType(vTesta.R14.AggiungiNuovo(), CMAV_Record14)
                    vR14.LeggiRecord(vRiga)
                ElseIf vTipo = "EF" Then
                    vTesta = Nothing
                    vR14 = Nothing
                ElseIf vR14 Is Nothing Then
                    mLOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Riga " & vNumeroRiga & ": record " & vTipo & " prima di un record 14", vGruppo))
                    Return MostraEsito(False)
                ElseIf vTipo = "20" Then
                    CType(vR14.R20.AggiungiNuovo(), CMAV_Record20).LeggiRecord(vRiga)
                ElseIf vTipo = "30" Then
                    CType(vR14.R30.AggiungiNuovo(), CMAV_Record30).LeggiRecord(vRiga)
                ElseIf vTipo = "51" Then
                    CType(vR14.R51.AggiungiNuovo(), CMAV_Record51).LeggiRecord(vRiga)
                End If
            Next
        Catch ex As Exception
            mLOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Riga " & vNumeroRiga & ": " & ex.Message, vGruppo))
            Return MostraEsito(False)
        End Try
        If vTeste.Count = 0 Then
            mLOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Nessun flusso MAV nel file", vGruppo))
            Return MostraEsito(False)
        End If
        ' Each flow is saved on its own. A failed save is logged and the remaining flows are still
        ' saved, and the result is False if any save failed.
        Dim vOk As Boolean = True
        For Each vT As CMAV_Testa In vTeste
            If vT.Persisti(True, True) <> SqlRisultato.srOk Then
                vOk = False
                mLOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Flusso non salvato: " & vT.CreaDescrizioneBreve, vGruppo))
            Else
                mLOG.Add(New CMessaggio(My.Resources.Lvw_Ok16, vT.CreaDescrizioneBreve & ": " & vT.R14.Count & " MAV", vGruppo))
            End If
        Next
        Return MostraEsito(vOk)
    End Function

    ''' <summary>
    ''' Shows the log window only when there are messages and returns pOk unchanged. After the save
    ''' loop the log holds one message per flow, so the window always opens at that point.
    ''' </summary>
    Private Function MostraEsito(pOk As Boolean) As Boolean
        If mLOG.Count > 0 Then
            Dim vFrm As New frmMessaggio
            vFrm.Carica(eTipoFrmMessaggio.Log, mLOG, "FLUSSI MAV", "Importazione")
        End If
        Return pOk
    End Function

End Class
