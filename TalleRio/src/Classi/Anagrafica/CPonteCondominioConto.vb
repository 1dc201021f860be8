''' <summary>
''' Legame fra un condominio e un suo conto corrente (tabella ContiCondominio, come la nomina l'SQL dei flussi). Ogni esercizio usa
''' i conti del condominio attraverso un CPonteEsercizioConto.
''' </summary>
Public Class CPonteCondominioConto
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        NomeTabella = "ContiCondominio"
        DescrizioneTabella = "Conti correnti dei condomini"
        NomeSingolo = "Conto corrente del condominio"
        NomeSequence = "Seq" & NomeTabella

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, False, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Conto", PerFieldType.ftInteger, GetType(CContoCorrente), "Conto corrente", 0, False, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampo("Attivo", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
    End Sub

    ''' <summary>
    ''' A new account set on the bridge (the cash account that the CSV invoice import adds to the condominium) is saved
    ''' before the bridge, so that the bridge keeps its Id and not 0.
    ''' </summary>
    Public Overloads Overrides Function Persisti(vAncheFigli As Boolean, vLog As Boolean, Optional vNoTrans As Boolean = False, Optional vSender As Object = Nothing,
                                                 Optional vOptimisticLock As Boolean = False, Optional vRefreshControls As Boolean = True,
                                                 Optional pCaricaCache As Boolean = True) As SqlRisultato
        If Valido AndAlso DirectCast(getCampo("Id_Conto"), CPerLinkField).SalvaCollegatoNuovo(vLog, vSender) <> SqlRisultato.srOk Then Return SqlRisultato.srErroreGenerico
        Return MyBase.Persisti(vAncheFigli, vLog, vNoTrans, vSender, vOptimisticLock, vRefreshControls, pCaricaCache)
    End Function

    Public Property Attivo As Boolean
        Get
            Return getCampo("Attivo").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Attivo").AsBoolean = value
        End Set
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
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

    ''' <summary>
    ''' Aggiunge il conto ai conti dell'esercizio (un nuovo CPonteEsercizioConto attivo) e lo restituisce.
    ''' </summary>
    Public Function CreaContoEsercizio(ByVal pEsercizio As CEsercizio) As CPonteEsercizioConto
        Dim vPonte As CPonteEsercizioConto = pEsercizio.ContiEsercizio.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
        vPonte.LinkContoCondominio = Me
        vPonte.Attivo = True
        Return vPonte
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If AssignedAndSet(LinkConto) Then Return LinkConto.CreaDescrizioneBreve(vFromEditor)
        Return MyBase.CreaDescrizioneBreve(vFromEditor)
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        If AssignedAndSet(LinkConto) Then Return LinkConto.CreaDescrizioneLunga(vFromEditor)
        Return MyBase.CreaDescrizioneLunga(vFromEditor)
    End Function

End Class
