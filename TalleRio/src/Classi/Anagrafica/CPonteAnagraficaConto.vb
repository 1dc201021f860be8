''' <summary>
''' Legame fra una scheda anagrafica e un suo conto corrente (tabella PontiAnagraficheConti).
''' </summary>
Public Class CPonteAnagraficaConto
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        NomeTabella = "PontiAnagraficheConti"
        DescrizioneTabella = "Conti correnti delle anagrafiche"
        NomeSingolo = "Conto corrente dell'anagrafica"
        NomeSequence = "Seq" & NomeTabella

        ' Both sides are linker fields, so a person can have many accounts through many bridge
        ' rows.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Anagrafica", 0, False, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Conto", PerFieldType.ftInteger, GetType(CContoCorrente), "Conto corrente", 0, False, False, 0, "", "")
    End Sub

    ''' <summary>
    ''' A new account set on the bridge (the one made from an IBAN by the imports of people and invoices) is saved before
    ''' the bridge, so that the bridge keeps its Id and not 0.
    ''' </summary>
    Public Overloads Overrides Function Persisti(vAncheFigli As Boolean, vLog As Boolean, Optional vNoTrans As Boolean = False, Optional vSender As Object = Nothing,
                                                 Optional vOptimisticLock As Boolean = False, Optional vRefreshControls As Boolean = True,
                                                 Optional pCaricaCache As Boolean = True) As SqlRisultato
        ' The linked account is saved first only when the bridge is Valido. If that save fails,
        ' the bridge is not persisted at all and a generic error is returned, so no bridge is
        ' written pointing at an unsaved account.
        If Valido AndAlso DirectCast(getCampo("Id_Conto"), CPerLinkField).SalvaCollegatoNuovo(vLog, vSender) <> SqlRisultato.srOk Then Return SqlRisultato.srErroreGenerico
        ' All arguments are passed through unchanged, so children, logging and transaction
        ' behaviour are those of the base save.
        Return MyBase.Persisti(vAncheFigli, vLog, vNoTrans, vSender, vOptimisticLock, vRefreshControls, pCaricaCache)
    End Function

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkConto As CContoCorrente
        Get
            Return DirectCast(getCampo("Id_Conto"), CPerLinkField).LinkedElement
        End Get
        Set(value As CContoCorrente)
            DirectCast(getCampo("Id_Conto"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The description is the account's own, and the base description is used only while no
        ' account is linked.
        If AssignedAndSet(LinkConto) Then Return LinkConto.CreaDescrizioneBreve(vFromEditor)
        Return MyBase.CreaDescrizioneBreve(vFromEditor)
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' Same delegation as the short description, using the account's long text.
        If AssignedAndSet(LinkConto) Then Return LinkConto.CreaDescrizioneLunga(vFromEditor)
        Return MyBase.CreaDescrizioneLunga(vFromEditor)
    End Function

End Class
