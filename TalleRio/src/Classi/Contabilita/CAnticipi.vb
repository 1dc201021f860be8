''' <summary>
''' The list of the studio's advances (CAnticipo) of the chosen condominium, with the totals
''' advanced, paid back and still to be paid back.
''' </summary>
Public Class CAnticipi
    Inherits CVirtualElement

    Private fCollAnticipi As CPerDetails

    Public Sub New()
        MyBase.New()
        NomeTabella = ""
        DescrizioneTabella = "Anticipi"
        NomeSingolo = "Anticipi"

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True, False, 0, "", "")
    End Sub

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>The advances of the chosen condominium, joined by its Id, by date.</summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vJoins As New CPerListaJoins
        MyBase.DoLoadDetails(vSender)
        vJoins.Add(New CPerJoin("Id_Condominio", getCampo("Id_Condominio")))
        DirectCast(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CAnticipo), vJoins, "Anticipi").ListaOrdinamenti.Add("Data")
    End Sub

    Public ReadOnly Property Anticipi As CPerDetails
        Get
            ElencoDettagli.Carica(fCollAnticipi, GetType(CAnticipo))
            Return fCollAnticipi
        End Get
    End Property

    ''' <summary>Total advanced (pSoloDaRimborsare: only what is still to be paid back).</summary>
    Public Function GetTotale(ByVal pSoloDaRimborsare As Boolean) As Decimal
        Dim lTotale As Decimal = 0
        For Each lAnticipo As CAnticipo In Me.Anticipi.Validi(True)
            If pSoloDaRimborsare AndAlso lAnticipo.Rimborsato Then Continue For
            lTotale += lAnticipo.Importo
        Next
        Return lTotale
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If AssignedAndSet(Me.LinkCondominio) Then Return "Anticipi - " & Me.LinkCondominio.CreaDescrizioneBreve()
        Return "Anticipi"
    End Function
End Class
