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

    ''' <summary>
    ''' Saving the choices of Fiscali > Studi di settore shows the condominiums administered in the year.
    ''' </summary>
    Public Overrides Function salva(vControlloChiamante As Object, vCaller As Object, vMascheraInChiusura As Form, vParent As Object, vFormChiamante As Form,
                                    e As FormClosingEventArgs) As Boolean
        If Not MyBase.salva(vControlloChiamante, vCaller, vMascheraInChiusura, vParent, vFormChiamante, e) Then Return False
        Dim lFrm As New frmMessaggio
        lFrm.Carica(eTipoFrmMessaggio.eMSGeventi, GetRiepilogo(), "STUDI DI SETTORE " & AnnoFiscale, "Condomini amministrati nell'anno fiscale")
        Return True
    End Function

    ''' <summary>
    ''' The data of the sector study for the year: a line per condominium of GetCondomini with a year enabled
    ''' for sector studies in the fiscal year (its fiscal code, its units and those years), then the totals of
    ''' condominiums and units.
    ''' </summary>
    Public Function GetRiepilogo() As List(Of CMessaggio)
        Dim lRit As New List(Of CMessaggio)
        Dim lInizio As New Date(AnnoFiscale, 1, 1)
        Dim lFine As New Date(AnnoFiscale, 12, 31)
        Dim lCondomini As Integer = 0
        Dim lUnità As Integer = 0
        For Each lCondominio As CCondominio In GetCondomini()
            Dim lEsercizi As New List(Of String)
            For Each lEs As CEsercizio In lCondominio.Esercizi.Validi(True)
                If lEs.AbilitaStudiDiSettore AndAlso lEs.DataInizio <= lFine AndAlso (lEs.DataFine = Date.MinValue OrElse lEs.DataFine >= lInizio) Then lEsercizi.Add(lEs.Nome)
            Next
            If lEsercizi.Count = 0 Then Continue For
            Dim lNumeroUnità As Integer = lCondominio.UnitàImmobiliari(True).Count
            lCondomini += 1
            lUnità += lNumeroUnità
            lRit.Add(New CMessaggio(Nothing, lCondominio.Nome & " - C.F. " & lCondominio.CodiceFiscale & " - unità immobiliari: " & lNumeroUnità &
                                    " - esercizi: " & String.Join(", ", lEsercizi), "Condomini"))
        Next
        lRit.Add(New CMessaggio(Nothing, "Condomini amministrati: " & lCondomini, "Totali"))
        lRit.Add(New CMessaggio(Nothing, "Unità immobiliari amministrate: " & lUnità, "Totali"))
        Return lRit
    End Function
End Class
