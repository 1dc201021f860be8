Imports System.Windows.Forms

''' <summary>
''' A person's card and what hangs on it: the attachments added from its Allegati list belong to that person; the people
''' list, whose cards are opened and saved from it, has nothing of its own to save.
''' </summary>
<Collection("Archivio")>
Public Class SchedeEFlussiTests

    Private ReadOnly fArchivio As ArchivioDiProva

    Public Sub New(pArchivio As ArchivioDiProva)
        fArchivio = pArchivio
    End Sub

    ''' <summary>
    ''' The card's Allegati list > Nuovo: the attachment, saved from its editor, is the person's (Id and class), so the
    ''' person's attachments (CAllegatiOggetto) and its owner (LinkOggetto) find each other.
    ''' </summary>
    <Fact>
    Public Sub LAllegatoAggiuntoDallaSchedaDiUnaPersonaEDiQuellaPersona()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim lPersona As New CAnagrafica
        lPersona.GestoreDb = MainDB
        lPersona.RagioneSociale = "Allegata " & Guid.NewGuid.ToString("N").Substring(0, 8)
        Assert.Equal(SqlRisultato.srOk, lPersona.Persisti(True, False))

        Dim lAllegato As CAllegato = lPersona.Allegati.AggiungiNuovo()
        lAllegato.Descrizione = "Lettera"
        lAllegato.Percorso = "lettera.pdf"
        Assert.Equal(SqlRisultato.srOk, lAllegato.Persisti(True, False))

        Dim lDellaPersona As New CAllegatiOggetto
        lDellaPersona.LinkOggetto = lPersona
        Assert.Equal({lAllegato.Id}, lDellaPersona.Allegati.Cast(Of CAllegato).Select(Function(a) a.Id))
        Dim lRiletto As CAllegato = MainDB.CreaECaricaElemento(GetType(CAllegato), lAllegato.Id)
        Assert.Equal(lPersona.Id, lRiletto.LinkOggetto.Id)
        Assert.IsType(Of CAnagrafica)(lRiletto.LinkOggetto)
    End Sub


    ''' <summary>
    ''' Anagrafiche as frmMain opens it: Aggiungi twice, the new card once left with Annulla and once filled and saved
    ''' (Salva e chiudi), then the list is closed as the user does. The texts of the messages that came up (each answered No).
    ''' </summary>
    Private Shared Function MessaggiDellElencoAnagrafiche(pCognome As String) As List(Of String)
        Dim lPrecedenti = Application.OpenForms.OfType(Of frmEditorGenerico).ToList()
        Dim lElenco As New CAnagrafiche
        lElenco.Nominativo = "dsfgoierotot"
        lElenco.GetDettagli(True, eTipoOrdinamento.eTO_Condominio)
        lElenco.Nominativo = ""
        lElenco.RichiamaModifica()
        Dim lEditor = Application.OpenForms.OfType(Of frmEditorGenerico).Except(lPrecedenti).Single()
        Dim lAggiungi As Button = MaschereGenerateTests.Discendenti(lEditor).OfType(Of Button).Single(Function(b) b.Text = "Aggiungi")
        Dim lMessaggi As New List(Of String)
        Dim bSalva As Boolean = False
        Using lTimer As New Timer With {.Interval = 100}
            AddHandler lTimer.Tick, Sub()
                                        For Each lForm In Application.OpenForms.Cast(Of Form).ToList()
                                            If lForm Is lEditor OrElse Not lForm.Modal OrElse Not lForm.Visible OrElse lForm.DialogResult <> DialogResult.None Then Continue For
                                            Dim lScheda As frmAnagrafica = TryCast(lForm, frmAnagrafica)
                                            If lScheda IsNot Nothing Then
                                                If lScheda.Tag Is Nothing Then
                                                    lScheda.Tag = "visto"
                                                    lScheda.BeginInvoke(New Action(Sub()
                                                                                       If Not bSalva Then lScheda.Close() : Exit Sub
                                                                                       lScheda.txtCognome.Text = pCognome
                                                                                       MaschereGenerateTests.Discendenti(lScheda).OfType(Of Button).Single(Function(b) b.Text = "Salva e chiudi").PerformClick()
                                                                                   End Sub))
                                                End If
                                                Continue For
                                            End If
                                            ' The message box's text is a field of its own (it draws it).
                                            lMessaggi.Add(String.Join(" ", lForm.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
                                                                      Where(Function(f) f.FieldType Is GetType(String)).Select(Function(f) CStr(f.GetValue(lForm)))))
                                            lForm.DialogResult = DialogResult.No
                                        Next
                                    End Sub
            lTimer.Start()
            lAggiungi.PerformClick()
            bSalva = True
            lAggiungi.PerformClick()
            lEditor.Close()
        End Using
        Assert.True(lEditor.IsDisposed OrElse Not lEditor.Visible)
        Return lMessaggi
    End Function

    ''' <summary>
    ''' The people list, a search with nothing of its own to save: a card opened from Aggiungi, left or saved, leaves it
    ''' untouched, so it closes without asking; the person saved is in the archive.
    ''' </summary>
    <Fact>
    Public Sub LElencoAnagraficheDopoAggiungiSiChiudeSenzaChiedereDiSalvare()
        Assert.True(fArchivio.InstallazioneRiuscita, fArchivio.MessaggioInstallazione)
        Dim sCognome As String = "Aggiunto " & Guid.NewGuid.ToString("N").Substring(0, 8)
        Assert.Empty(MessaggiDellElencoAnagrafiche(sCognome))
        Dim lCerca As New CAnagrafiche
        lCerca.Nominativo = sCognome
        Assert.Single(lCerca.GetDettagli(True).Cast(Of CAnagrafiche_Dettaglio))
    End Sub

End Class
