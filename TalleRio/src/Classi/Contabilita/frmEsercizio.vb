''' <summary>
''' L'editor di un esercizio (CEsercizio): l'editor generico dei suoi campi, dettagli e procedure, con il pulsante che
''' riporta nelle quote di questo esercizio i saldi finali delle persone dell'esercizio precedente collegato
''' (ImportaSaldiPersone; l'esercizio precedente si collega in "Esercizi collegati").
''' </summary>
Public Class frmEsercizio
    Inherits frmEditorGenerico

    Private WithEvents cmdImportaSaldi As New Button

    Protected Overrides Sub AggiungiControlliAggiuntivi()
        cmdImportaSaldi.Text = "Importa i saldi dall'esercizio precedente"
        cmdImportaSaldi.AutoSize = True
        AggiungiRiga("Saldi iniziali", cmdImportaSaldi)
    End Sub

    Private Sub cmdImportaSaldi_Click(sender As Object, e As EventArgs) Handles cmdImportaSaldi.Click
        Dim vEsercizio As CEsercizio = TryCast(Elemento, CEsercizio)
        If vEsercizio Is Nothing Then Exit Sub
        Dim vPrecedente As CEsercizio = vEsercizio.GetEsercizioPrecedente()
        If Not AssignedAndSet(vPrecedente) Then
            MSMsgBox("Collegare l'esercizio precedente in ""Esercizi collegati""", Me, MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        Cursor = Cursors.WaitCursor
        Try
            vEsercizio.ImportaSaldiPersone(vPrecedente, False)
        Finally
            Cursor = Cursors.Default
        End Try
        vEsercizio.SetState(PerState.psDettagliModificati)
        AggiornaControlli()
    End Sub

End Class
