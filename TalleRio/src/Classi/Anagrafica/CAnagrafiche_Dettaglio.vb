''' <summary>
''' Riga (senza tabella) della ricerca delle anagrafiche.
''' </summary>
Public Class CAnagrafiche_Dettaglio
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        NomeTabella = ""
        DescrizioneTabella = "Righe della ricerca delle anagrafiche"
        NomeSingolo = "Anagrafica"

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Anagrafica", 0, False, False, 0, "", "")
    End Sub

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Overrides Sub DoCreaCampiNonPersistenti(ByVal vSender As Object)
        MyBase.DoCreaCampiNonPersistenti(vSender)
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Ragione_Sociale")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Codice")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("CF")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("PIva")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Indirizzo")
    End Sub

    Public Overrides Sub DoAssegnaEventiACampi(ByVal vSender As Object)
        MyBase.DoAssegnaEventiACampi(vSender)
        For Each vNome As String In New String() {"Ragione_Sociale", "Codice", "CF", "PIva", "Calc_Indirizzo"}
            Dim vNomeCampo As String = vNome
            ElencoCampiNonPersistenti.getCampo(vNomeCampo).EventManager.OnCalcolaCampo =
                Sub(ByRef Sender As Object)
                    If LinkAnagrafica Is Nothing Then
                        Sender = ""
                    Else
                        Sender = LinkAnagrafica.getCampo(vNomeCampo).FieldValue
                    End If
                End Sub
        Next
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If LinkAnagrafica IsNot Nothing Then Return LinkAnagrafica.CreaDescrizioneBreve
        Return MyBase.CreaDescrizioneBreve(vFromEditor)
    End Function

    Public Overrides Sub RichiamaModifica(vSender As Object, vCallerObject As Object)
        If LinkAnagrafica IsNot Nothing Then LinkAnagrafica.RichiamaModifica(vSender, vCallerObject)
    End Sub

    ''' <summary>
    ''' Aggiungi e Apri dell'elenco: una riga nuova crea un nominativo e ne apre la scheda (la riga resta
    ''' solo se viene salvato); le altre aprono la scheda del loro nominativo.
    ''' </summary>
    Public Overrides Function RichiamaModificaModale(vSender As Object, vCallerObject As Object) As Boolean
        If AssignedAndSet(LinkAnagrafica) Then Return LinkAnagrafica.RichiamaModificaModale(vSender, vCallerObject)
        Dim vNuovo As New CAnagrafica
        vNuovo.RichiamaModificaModale(vSender, vCallerObject)
        If vNuovo.Id = 0 Then
            Valido = False
            Return False
        End If
        LinkAnagrafica = vNuovo
        ' The row shows the one saved by its card, as a row of the search (Cerca) does: nothing left for the list to save.
        SetState(PerState.psNoModificato)
        Return True
    End Function

End Class
