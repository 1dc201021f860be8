''' <summary>
''' Le scelte di uno scaricamento di fatture telematiche: da quale data, quali condomini, fornitori e amministratori (nessuno indicato vuol dire tutti), solo fornitori di proforme, associazione delle fatture con numero simile e, per l'Agenzia delle Entrate, se tralasciare quelle arrivate dallo SDI.
''' </summary>
Public Class CFattureTelematiche_ImpostazioniDownload
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Gestore", PerFieldType.ftInteger, GetType(CGestoreFattureTelematiche), "", 0, True)
        ElencoCampi.CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, "null")
        ElencoCampi.CreaEAggiungiCampo("Solo_Fornitori_Proforme", PerFieldType.ftStrBool, 1, False, True, "N")
        ElencoCampi.CreaEAggiungiCampo("Abilita_Associazione_Fatture_Numero_Simile", PerFieldType.ftStrBool, 1, False, True, "N")
        ElencoCampi.CreaEAggiungiCampo("ADE_Ignora_SDI_TMAX", PerFieldType.ftStrBool, 1, False, True, "N")
    End Sub

    ''' <summary>
    ''' Impostazioni nuove (tutti i condomini, fornitori e amministratori) con la sola scelta
    ''' dell'associazione delle fatture con numero simile, usata quando si ricollegano le fatture
    ''' già registrate.
    ''' </summary>
    Public Sub New(pAbilitaAssociazioneFattureNumeroSimile As Boolean)
        Me.New()
        AbilitaAssociazioneFattureNumeroSimile = pAbilitaAssociazioneFattureNumeroSimile
    End Sub

    Public Property LinkGestore As CGestoreFattureTelematiche
        Get
            Return getCampo("Id_Gestore").LinkedElement
        End Get
        Set(value As CGestoreFattureTelematiche)
            getCampo("Id_Gestore").LinkedElement = value
        End Set
    End Property

    Public Property DataInizio As Date
        Get
            Return getCampo("Data_Inizio").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Inizio").AsDateTime = value
        End Set
    End Property

    Public Property SoloFornitoriProforme As Boolean
        Get
            Return getCampo("Solo_Fornitori_Proforme").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Solo_Fornitori_Proforme").AsBoolean = value
        End Set
    End Property

    Public Property AbilitaAssociazioneFattureNumeroSimile As Boolean
        Get
            Return getCampo("Abilita_Associazione_Fatture_Numero_Simile").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Abilita_Associazione_Fatture_Numero_Simile").AsBoolean = value
        End Set
    End Property

    Public Property ADE_IgnoraSDITMAX As Boolean
        Get
            Return getCampo("ADE_Ignora_SDI_TMAX").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("ADE_Ignora_SDI_TMAX").AsBoolean = value
        End Set
    End Property

    Private mCondomini As CPerCollection
    Private mFornitori As CPerCollection
    Private mAmministratori As CPerCollection

    Public ReadOnly Property Condomini As CPerCollection
        Get
            If mCondomini Is Nothing Then mCondomini = New CPerCollection(GetType(CCondominio))
            Return mCondomini
        End Get
    End Property

    Public ReadOnly Property Fornitori As CPerCollection
        Get
            If mFornitori Is Nothing Then mFornitori = New CPerCollection(GetType(CAnagrafica))
            Return mFornitori
        End Get
    End Property

    Public ReadOnly Property Amministratori As CPerCollection
        Get
            If mAmministratori Is Nothing Then mAmministratori = New CPerCollection(GetType(CAmministratore))
            Return mAmministratori
        End Get
    End Property

    ''' <summary>I primi pMassimo elementi (descrizione breve) separati da virgola, seguiti da "e altri n".</summary>
    Private Function GetDescrizione(pColl As CPerCollection, pMassimo As Integer) As String
        Dim vRis As String = ""
        Dim vN As Integer = 0
        For Each vEl As CPerElement In pColl
            vN += 1
            If pMassimo <= 0 OrElse vN <= pMassimo Then vRis = Txt_ConcatenaStringa(vRis, vEl.CreaDescrizioneBreve, ", ")
        Next
        If pMassimo > 0 AndAlso vN > pMassimo Then vRis &= " e altri " & (vN - pMassimo)
        Return vRis
    End Function

    Public Function GetDescrizioneCondomini(pMassimo As Integer) As String
        Return GetDescrizione(Condomini, pMassimo)
    End Function

    Public Function GetDescrizioneFornitori(pMassimo As Integer) As String
        Return GetDescrizione(Fornitori, pMassimo)
    End Function

    Public Function GetDescrizioneAmministratori(pMassimo As Integer) As String
        Return GetDescrizione(Amministratori, pMassimo)
    End Function

    Private Shared Function Uguale(pA As String, pB As String) As Boolean
        Return pA <> "" AndAlso pB <> "" AndAlso pA.Trim.ToLower = pB.Trim.ToLower
    End Function

    ''' <summary>True se i documenti del committente (codice fiscale o partita IVA) vanno scaricati.</summary>
    Public Function UsoQuestoCondominio(pCF As String, pPIVA As String) As Boolean
        If Condomini.Count = 0 Then Return True
        For Each vCond As CCondominio In Condomini
            If Uguale(vCond.CodiceFiscale, pCF) OrElse Uguale(vCond.CodiceFiscale, pPIVA) OrElse Uguale(vCond.PartitaIva, pPIVA) OrElse Uguale(vCond.PartitaIva, pCF) Then Return True
        Next
        Return False
    End Function

    ''' <summary>True se i documenti del prestatore (codice fiscale o partita IVA) vanno scaricati.</summary>
    Public Function UsoQuestoFornitore(pCF As String, pPIVA As String) As Boolean
        If Fornitori.Count = 0 Then Return True
        For Each vAna As CAnagrafica In Fornitori
            If Uguale(vAna.CodiceFiscale, pCF) OrElse Uguale(vAna.CodiceFiscale, pPIVA) OrElse Uguale(vAna.PartitaIva, pPIVA) OrElse Uguale(vAna.PartitaIva, pCF) Then Return True
        Next
        Return False
    End Function

End Class
