''' <summary>
''' Un flusso MAV (CBI) letto o scritto: tipo (invio, ritorno), data, nome del file, testo del record di testa IM e i suoi MAV (record 14 con 20, 30 e 51).
''' </summary>
Public Class CMAV_Testa
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        NomeTabella = "MAVTeste"
        DescrizioneTabella = "Flussi MAV"
        NomeSingolo = "Flusso MAV"
        NomeSequence = "Seq" & NomeTabella

        ElencoCampi.CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, "null")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, 0, "TipiFlussiMAV")
        ElencoCampi.CreaEAggiungiCampo("Nome_File", PerFieldType.ftString, 250, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Testa", PerFieldType.ftString, 120, False, True, "")
    End Sub

    Public Property Data As Date
        Get
            Return getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data").AsDateTime = value
        End Set
    End Property

    Public Property LinkTipo As CCatalogo
        Get
            Return getCampo("Id_Tipo").LinkedElement
        End Get
        Set(value As CCatalogo)
            getCampo("Id_Tipo").LinkedElement = value
        End Set
    End Property

    Public Property NomeFile As String
        Get
            Return getCampo("Nome_File").AsString
        End Get
        Set(value As String)
            getCampo("Nome_File").AsString = value
        End Set
    End Property

    Public Property Testa As String
        Get
            Return getCampo("Testa").AsString
        End Get
        Set(value As String)
            getCampo("Testa").AsString = value
        End Set
    End Property

    Private fCollR14 As CPerDetails

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim vJoin As New CPerListaJoins
        vJoin.Add(New CPerJoin("Id_Testa", getCampo("Id")))
        CType(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CMAV_Record14), vJoin, "Record 14")
    End Sub

    ''' <summary>I MAV del flusso (record 14).</summary>
    Public ReadOnly Property R14 As CPerDetails
        Get
            ElencoDettagli.CaricaDalNome(fCollR14, "Record 14")
            Return fCollR14
        End Get
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vTipo As String = ""
        If AssignedAndSet(LinkTipo) Then vTipo = LinkTipo.Descrizione
        Return Txt_ConcatenaStringa(Txt_ConcatenaStringa("MAV", vTipo, " - "), FormattaData(Data, eTipoFormatoData.eFTD_ItalianoCorto), " del ")
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Return Txt_ConcatenaStringa(CreaDescrizioneBreve(vFromEditor), NomeFile, " - ")
    End Function

End Class
