''' <summary>
''' Una filiale (sportello, CAB) di una banca, con i conti correnti aperti presso di essa.
''' </summary>
Public Class CFiliale
    Inherits CPerElement

    ''' <summary>
    ''' Holds the current-accounts collection that ContiCorrenti fills through
    ''' ElencoDettagli.Carica.
    ''' </summary>
    Private fCollConti As CPerDetails

    Public Sub New()
        MyBase.New()
        NomeTabella = "Filiali"
        DescrizioneTabella = "Filiali"
        NomeSingolo = "Filiale"
        NomeSequence = "Seq" & NomeTabella

        ' Links the branch to its CBanca; both descriptions read the bank's Nome and ABI through
        ' this link.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Banca", PerFieldType.ftInteger, GetType(CBanca), "Banca", 0, False, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampo("Nome", PerFieldType.ftString, 250, False, True, "", Nothing, "", Nothing, "").CampoDescrittivo = True
        ' The CAB code is limited to 5 characters.
        ElencoCampi.CreaEAggiungiCampo("CAB", PerFieldType.ftString, 5, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Indirizzo", PerFieldType.ftString, 250, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Comune", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing, "")
    End Sub

    Public Property Nome As String
        Get
            Return getCampo("Nome").AsString
        End Get
        Set(value As String)
            getCampo("Nome").AsString = value
        End Set
    End Property

    Public Property CAB As String
        Get
            Return getCampo("CAB").AsString
        End Get
        Set(value As String)
            getCampo("CAB").AsString = value
        End Set
    End Property

    Public Property LinkBanca As CBanca
        Get
            Return DirectCast(getCampo("Id_Banca"), CPerLinkField).LinkedElement
        End Get
        Set(value As CBanca)
            DirectCast(getCampo("Id_Banca"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Calls the base first, then registers CContoCorrente details whose Id_Filiale must match this
    ''' record's Id. Unlike the building's stairs, no sort order is added.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vJoins As New CPerListaJoins
        MyBase.DoLoadDetails(vSender)
        vJoins.Add(New CPerJoin("Id_Filiale", getCampo("Id")))
        DirectCast(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CContoCorrente), vJoins, "Conti correnti")
    End Sub

    Public ReadOnly Property ContiCorrenti As CPerDetails
        Get
            ElencoDettagli.Carica(fCollConti, GetType(CContoCorrente))
            Return fCollConti
        End Get
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vBanca As String = ""
        ' With no bank linked, vBanca stays "" and only the branch name is joined.
        If AssignedAndSet(LinkBanca) Then vBanca = LinkBanca.Nome
        Return Txt_ConcatenaStringa(vBanca, Nome, " - ")
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim vAbi As String = ""
        If AssignedAndSet(LinkBanca) Then vAbi = LinkBanca.ABI
        ' ABI and CAB each get a label only when they are not empty. For example, bank "Banca",
        ' branch "Centro", ABI 01234 and CAB 56789 give "Banca - Centro - ABI 01234 CAB 56789".
        ' vFromEditor only reaches CreaDescrizioneBreve, which does not use it.
        Return Txt_ConcatenaStringa(CreaDescrizioneBreve(vFromEditor), Txt_ConcatenaStringa(IIf(vAbi <> "", "ABI " & vAbi, ""), IIf(CAB <> "", "CAB " & CAB, ""), " "), " - ")
    End Function

End Class
