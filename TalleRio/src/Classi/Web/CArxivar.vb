''' <summary>
''' L'archiviazione documentale Arxivar (MainArxivar): le impostazioni comuni (un set di
''' parametri) e quelle di questa postazione (LinkImpostazioniLocali); esporta i documenti nella
''' cartella di Arxivar e ne avvia il programma.
''' </summary>
Public Class CArxivar
    Inherits CSetDiParametri

    Private mImpostazioniLocali As CArxivar_ImpostazioniLocali

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Impostazioni Arxivar"
        ElencoCampi.CreaEAggiungiCampo("Attivo", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Prefisso_Documenti", PerFieldType.ftString, 50, False, True, "", Nothing, "", Nothing, "")
    End Sub

    Public Overrides Function GetValoreChiave() As String
        Return "Arxivar"
    End Function

    Public ReadOnly Property Attivo As Boolean
        Get
            Return getCampo("Attivo").AsBoolean
        End Get
    End Property

    Public ReadOnly Property LinkImpostazioniLocali As CArxivar_ImpostazioniLocali
        Get
            If mImpostazioniLocali Is Nothing Then
                mImpostazioniLocali = New CArxivar_ImpostazioniLocali
                mImpostazioniLocali.Carica(TipoCaricamentoFigli.Immediato, Nothing, Nothing, False)
            End If
            Return mImpostazioniLocali
        End Get
    End Property

    ''' <summary>
    ''' Copia un file nella cartella di esportazione di Arxivar (col prefisso dei documenti) e
    ''' restituisce il percorso copiato; "" se la cartella non è impostata o la copia fallisce.
    ''' </summary>
    Public Function EsportaDocumento(pPercorso As String) As String
        Dim sCartella As String = LinkImpostazioniLocali.CartellaEsportaArxivarLocale
        If sCartella = "" OrElse Not My.Computer.FileSystem.FileExists(pPercorso) Then Return ""
        Try
            If Not My.Computer.FileSystem.DirectoryExists(sCartella) Then My.Computer.FileSystem.CreateDirectory(sCartella)
            Dim sDestinazione As String = IO.Path.Combine(sCartella, getCampo("Prefisso_Documenti").AsString & IO.Path.GetFileName(pPercorso))
            My.Computer.FileSystem.CopyFile(pPercorso, sDestinazione, True)
            Return sDestinazione
        Catch ex As IO.IOException
            MSMsgBox("Impossibile esportare il documento in " & sCartella & ": " & ex.Message, , MsgBoxStyle.Exclamation)
            Return ""
        End Try
    End Function

    Public Overrides Function Persisti(vAncheFigli As Boolean, vLog As Boolean, Optional vNoTrans As Boolean = False, Optional vSender As Object = Nothing, Optional vOptimisticLock As Boolean = False, Optional vRefreshControls As Boolean = True, Optional pCaricaCache As Boolean = True) As SqlRisultato
        If mImpostazioniLocali IsNot Nothing AndAlso mImpostazioniLocali.State <> PerState.psNoModificato Then mImpostazioniLocali.Persisti(vAncheFigli, vLog, vNoTrans)
        Return MyBase.Persisti(vAncheFigli, vLog, vNoTrans, vSender, vOptimisticLock, vRefreshControls, pCaricaCache)
    End Function

    Public Overrides Sub Annulla(vSender As Object)
    End Sub

End Class
