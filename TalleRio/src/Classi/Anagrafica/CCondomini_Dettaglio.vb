''' <summary>
''' Riga (senza tabella) della ricerca dei condomini.
''' </summary>
Public Class CCondomini_Dettaglio
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        NomeTabella = ""
        DescrizioneTabella = "Righe dell'elenco dei condomini"
        NomeSingolo = "Condominio"

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, False, False, 0, "", "")
    End Sub

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Overrides Sub DoCreaCampiNonPersistenti(ByVal vSender As Object)
        MyBase.DoCreaCampiNonPersistenti(vSender)
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Codice")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Nome")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("CF")
    End Sub

    Public Overrides Sub DoAssegnaEventiACampi(ByVal vSender As Object)
        MyBase.DoAssegnaEventiACampi(vSender)
        For Each vNome As String In New String() {"Codice", "Nome", "CF"}
            Dim vNomeCampo As String = vNome
            ElencoCampiNonPersistenti.getCampo(vNomeCampo).EventManager.OnCalcolaCampo =
                Sub(ByRef Sender As Object)
                    If LinkCondominio Is Nothing Then
                        Sender = ""
                    Else
                        Sender = LinkCondominio.getCampo(vNomeCampo).FieldValue
                    End If
                End Sub
        Next
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If LinkCondominio IsNot Nothing Then Return LinkCondominio.CreaDescrizioneBreve
        Return MyBase.CreaDescrizioneBreve(vFromEditor)
    End Function

    Public Overrides Sub RichiamaModifica(vSender As Object, vCallerObject As Object)
        If LinkCondominio IsNot Nothing Then LinkCondominio.RichiamaModifica(vSender, vCallerObject)
    End Sub

    ''' <summary>
    ''' Aggiungi e Apri dell'elenco: una riga nuova crea un condominio e ne apre la scheda (la riga resta
    ''' solo se viene salvato); le altre aprono la scheda del loro condominio.
    ''' </summary>
    Public Overrides Function RichiamaModificaModale(vSender As Object, vCallerObject As Object) As Boolean
        If AssignedAndSet(LinkCondominio) Then Return LinkCondominio.RichiamaModificaModale(vSender, vCallerObject)
        Dim vNuovo As New CCondominio
        vNuovo.RichiamaModificaModale(vSender, vCallerObject)
        If vNuovo.Id = 0 Then
            Valido = False
            Return False
        End If
        LinkCondominio = vNuovo
        ' The row shows the one saved by its card, as a row of the search (Cerca) does: nothing left for the list to save.
        SetState(PerState.psNoModificato)
        Return True
    End Function

End Class
