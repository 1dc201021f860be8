''' <summary>
''' L'account del sito condominiale nella versione precedente: i documenti da caricare
''' (DocumentiWebDaInviare), inviati uno per uno a {sito}/upload_documento.php con le credenziali
''' dell'amministratore; la risposta è testo con prima riga "00|OK" o "00|motivo".
''' </summary>
Public Class COnline
    Inherits CVirtualElement

    Private mDocumenti As CPerCollection

    Public Property ServerTest As Boolean = False
    Public LOG As New List(Of CMessaggio)

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Sito condominiale"
    End Sub

    Public ReadOnly Property DocumentiWebDaInviare As CPerCollection
        Get
            If mDocumenti Is Nothing Then mDocumenti = New CPerCollection(GetType(cOnline_Documento))
            Return mDocumenti
        End Get
    End Property

    ''' <summary>
    ''' Carica sul sito i documenti in coda (con pSovrascrivi sostituisce quelli con lo stesso
    ''' nome). Mostra il log se ci sono errori (o sempre con pMostraSempreLog). True se tutti
    ''' sono stati accettati.
    ''' </summary>
    Public Function InviaDocumenti(pSovrascrivi As Boolean, pAmministratore As CAmministratore, pMostraSempreLog As Boolean) As Boolean
        Const cGruppo As String = "Invio documenti al sito"
        Dim bOk As Boolean = True
        LOG.Clear()
        Dim vAnagrafica As CAnagrafica = If(AssignedAndSet(pAmministratore), pAmministratore.LinkAnagrafica, Nothing)
        For Each vDoc As cOnline_Documento In DocumentiWebDaInviare
            Dim sUrl As String = MainGecoonline.GetURL_Gecoonline(ServerTest) & "/upload_documento.php?" & WEB_StringaLogin(vAnagrafica) &
                "&titolo=" & Uri.EscapeDataString(vDoc.Titolo) & "&descrizione=" & Uri.EscapeDataString(vDoc.Descrizione) &
                "&cartella=" & vDoc.IdCartella & "&sovrascrivi=" & If(pSovrascrivi, "1", "0")
            If AssignedAndSet(vDoc.LinkCondominio) Then sUrl &= "&cf_condominio=" & Uri.EscapeDataString(vDoc.LinkCondominio.CodiceFiscale)
            If AssignedAndSet(vDoc.LinkEsercizio) Then sUrl &= "&id_esercizio=" & vDoc.LinkEsercizio.Id
            If AssignedAndSet(vDoc.LinkAnagrafica) Then sUrl &= "&cf_anagrafica=" & Uri.EscapeDataString(vDoc.LinkAnagrafica.GetCF_IVA_PerFiscali)
            Dim sRisposta As String = WEBClient_UploadFile(sUrl, vDoc.Percorso, LOG, cGruppo)
            Dim sPrima As String = If(sRisposta, "").Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)(0)
            If sPrima.StartsWith("00|OK") Then
                LOG.Add(New CMessaggio(My.Resources.Lvw_Ok16, vDoc.Titolo & ": inviato", cGruppo, "", False))
            Else
                bOk = False
                LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, vDoc.Titolo & ": " & If(sPrima.StartsWith("00|"), sPrima.Substring(3), "invio non riuscito"), cGruppo, "", False))
            End If
        Next
        If LOG.Count > 0 AndAlso (Not bOk OrElse pMostraSempreLog) Then
            Dim vFrm As New frmMessaggio
            vFrm.Carica(eTipoFrmMessaggio.ListaMessaggi, LOG, "SITO CONDOMINIALE", "", "Invio documenti", "Dettagli")
        End If
        Return bOk
    End Function

    ''' <summary>Cancella i file locali dei documenti in coda.</summary>
    Public Sub EliminaDocumentiLocali()
        For Each vDoc As cOnline_Documento In DocumentiWebDaInviare
            If vDoc.Percorso <> "" AndAlso My.Computer.FileSystem.FileExists(vDoc.Percorso) Then
                Try
                    My.Computer.FileSystem.DeleteFile(vDoc.Percorso)
                Catch ex As IO.IOException
                End Try
            End If
        Next
    End Sub

End Class
