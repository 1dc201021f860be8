''' <summary>
''' Le fatture elettroniche scaricate dal cassetto fiscale dell'Agenzia delle Entrate; con PermettiIgnoraSDI_TMAX si tralasciano quelle già arrivate dallo SDI.
''' </summary>
Public Class CFattureTelematiche_ADE
    Inherits CFattureTelematiche_FatturazioneElettronica

    Private mPermettiIgnoraSDI_TMAX As Boolean

    Public Sub New()
        MyBase.New()
        Partner = eFattureTelematiche_Partner.ADE
    End Sub

    Public Property PermettiIgnoraSDI_TMAX As Boolean
        Get
            Return mPermettiIgnoraSDI_TMAX
        End Get
        Set(value As Boolean)
            mPermettiIgnoraSDI_TMAX = value
        End Set
    End Property

End Class
