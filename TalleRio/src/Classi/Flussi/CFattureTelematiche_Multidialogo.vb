''' <summary>
''' Le fatture elettroniche arrivate da Multidialogo con una licenza del servizio.
''' </summary>
Public Class CFattureTelematiche_Multidialogo
    Inherits CFattureTelematiche_FatturazioneElettronica

    ''' <summary>
    ''' The licence is held in a plain member, not in a registered field as in
    ''' CFattureTelematiche_ImpostazioniPC. It therefore stays only on this instance.
    ''' </summary>
    Private mLinkLicenza As CMultidialogo_Licenza

    Public Sub New()
        MyBase.New()
        Partner = eFattureTelematiche_Partner.Multifatture_By_Multidialogo
    End Sub

    Public Property LinkLicenza As CMultidialogo_Licenza
        Get
            Return mLinkLicenza
        End Get
        Set(value As CMultidialogo_Licenza)
            mLinkLicenza = value
        End Set
    End Property

    Private mImpostazioniMultidialogo As CFattureTelematiche_Multidialogo_ImpostazioniGlobali

    Public ReadOnly Property LinkImpostazioniMultidialogo_Programma As CFattureTelematiche_Multidialogo_ImpostazioniGlobali
        Get
            ' The settings object is created on first read. Because its constructor calls
            ' CaricaImpostazioni, the settings are loaded at that moment, once per manager
            ' instance.
            If mImpostazioniMultidialogo Is Nothing Then mImpostazioniMultidialogo = New CFattureTelematiche_Multidialogo_ImpostazioniGlobali
            Return mImpostazioniMultidialogo
        End Get
    End Property

End Class
