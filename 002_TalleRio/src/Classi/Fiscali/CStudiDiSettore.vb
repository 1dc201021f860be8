''' <summary>
''' The choices of the sector studies (studi di settore) job, kept as a parameter set: the fiscal
''' year and the fiscal representative; GetCondomini gives the condominiums enabled for sector
''' studies (of that representative, when one is chosen).
''' </summary>
Public Class CStudiDiSettore
    Inherits CSetDiParametri

    Public Sub New()
        NomeSingolo = "Studi di settore"
        DescrizioneTabella = "Studi di settore"
        ElencoCampi.CreaEAggiungiCampo("Anno_Fiscale", PerFieldType.ftInteger, 0, False, True, Today.Year - 1, Nothing, "Anno fiscale", Nothing, "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Rappresentante_Fiscale", PerFieldType.ftInteger, GetType(CAmministratore), "Rappresentante fiscale", 0, True, False, 0, "", Nothing)
    End Sub

    Public Property AnnoFiscale As Integer
        Get
            Return getCampo("Anno_Fiscale").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Anno_Fiscale").AsInteger = value
        End Set
    End Property

    Public Property LinkRappresentanteFiscale As CAmministratore
        Get
            Return CType(CType(getCampo("Id_Rappresentante_Fiscale"), CPerLinkField).LinkedElement, CAmministratore)
        End Get
        Set(value As CAmministratore)
            CType(getCampo("Id_Rappresentante_Fiscale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Function GetCondomini() As CPerCollection
        Dim lColl As New CPerCollection(True, Me, MainDB)
        lColl.CaricaElementi(GetType(CCondominio))
        lColl.ListaCondizioni.AggiungiFiltro("", "Abilita_Studi_Di_Settore", " = ", MainDB.SqlString("S"))
        If AssignedAndSet(LinkRappresentanteFiscale) Then
            lColl.ListaCondizioni.AggiungiFiltro("", "Id_Rappresentante_Fiscale_SDS", " = ", LinkRappresentanteFiscale.Id)
        End If
        lColl.ListaOrdinamenti.Add("Nome")
        lColl.Carica()
        Return lColl
    End Function
End Class
