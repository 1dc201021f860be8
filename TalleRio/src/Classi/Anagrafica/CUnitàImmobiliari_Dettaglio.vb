''' <summary>
''' Riga (senza tabella) dell'elenco delle unità immobiliari: l'unità (Id_UI) con le colonne e i
''' raggruppamenti che l'elenco mostra, presi dall'unità stessa.
''' </summary>
Public Class CUnitàImmobiliari_Dettaglio
    Inherits CVirtualElement

    ''' <summary>
    ''' Campi dell'unità mostrati nelle colonne e nei gruppi dell'elenco.
    ''' </summary>
    Private Shared ReadOnly CampiDaUI As String() = {"Nome", "Codice", "Piano", "Interno", "Subalterno", "Tipo_UI",
        "Calc_EsistonoAllegati", "Calc_SiglaLvwAbitativa", "Calc_IsPertinenza", "Calc_NomeCondominioEdificio", "Calc_Scala_Attivo",
        "Calc_GruppoEdificioScalaPerPertinenze", "Calc_GruppoUIPertinenze", "Calc_StringaPosizione", "Calc_Proprietari", "Calc_Inquilini"}

    Public Sub New()
        MyBase.New()
        NomeTabella = ""
        DescrizioneTabella = "Righe dell'elenco delle unità immobiliari"
        NomeSingolo = "Unità immobiliare"

        ElencoCampi.CreaEAggiungiCampoLinker("Id_UI", PerFieldType.ftInteger, GetType(CUnitàImmobiliare), "Unità immobiliare", 0, False, False, 0, "", "")
    End Sub

    Public Property LinkUI As CUnitàImmobiliare
        Get
            Return DirectCast(getCampo("Id_UI"), CPerLinkField).LinkedElement
        End Get
        Set(value As CUnitàImmobiliare)
            DirectCast(getCampo("Id_UI"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Overrides Sub DoCreaCampiNonPersistenti(ByVal vSender As Object)
        MyBase.DoCreaCampiNonPersistenti(vSender)
        For Each vNome As String In CampiDaUI
            ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente(vNome)
        Next
    End Sub

    Public Overrides Sub DoAssegnaEventiACampi(ByVal vSender As Object)
        MyBase.DoAssegnaEventiACampi(vSender)
        For Each vNome As String In CampiDaUI
            Dim vNomeCampo As String = vNome
            ElencoCampiNonPersistenti.getCampo(vNomeCampo).EventManager.OnCalcolaCampo =
                Sub(ByRef Sender As Object)
                    Sender = ValoreDaUI(vNomeCampo)
                End Sub
        Next
    End Sub

    ''' <summary>
    ''' Il valore del campo nell'unità; per Tipo_UI la descrizione del tipo, per Calc_EsistonoAllegati se ha allegati.
    ''' </summary>
    Private Function ValoreDaUI(ByVal pNomeCampo As String) As Object
        Dim vUI As CUnitàImmobiliare = LinkUI
        If vUI Is Nothing Then Return ""
        If pNomeCampo = "Tipo_UI" Then
            If AssignedAndSet(vUI.LinkTipoUI) Then Return vUI.LinkTipoUI.Descrizione
            Return ""
        End If
        ' The unit has no field for its attachments: the column tells whether it has any.
        If pNomeCampo = "Calc_EsistonoAllegati" Then Return vUI.GetAllegati().Count > 0
        Return vUI.getCampo(pNomeCampo).FieldValue
    End Function

    Public Overrides Function GetIcona16() As Image
        If LinkUI IsNot Nothing Then Return LinkUI.GetIcona16
        Return MyBase.GetIcona16
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If LinkUI IsNot Nothing Then Return LinkUI.CreaDescrizioneBreve
        Return MyBase.CreaDescrizioneBreve(vFromEditor)
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        If LinkUI IsNot Nothing Then Return LinkUI.CreaDescrizioneLunga
        Return MyBase.CreaDescrizioneLunga(vFromEditor)
    End Function

    ''' <summary>
    ''' Modificare la riga vuol dire modificare la sua unità.
    ''' </summary>
    Public Overrides Sub RichiamaModifica(vSender As Object, vCallerObject As Object)
        If LinkUI IsNot Nothing Then LinkUI.RichiamaModifica(vSender, vCallerObject)
    End Sub

End Class
