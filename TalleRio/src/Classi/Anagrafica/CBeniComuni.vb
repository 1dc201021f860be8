''' <summary>
''' Modello (senza tabella) della gestione dei beni comuni: il condominio scelto e i suoi beni comuni
''' (Dettagli), con il catalogo dei tipi di bene.
''' </summary>
Public Class CBeniComuni
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        NomeTabella = ""
        DescrizioneTabella = "Beni comuni"
        NomeSingolo = "Beni comuni"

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

    ''' <summary>
    ''' I beni comuni del condominio scelto, uniti al condominio dal suo Id.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vJoins As New CPerListaJoins
        MyBase.DoLoadDetails(vSender)
        vJoins.Add(New CPerJoin("Id_Condominio", getCampo("Id_Condominio")))
        DirectCast(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CBeneComune), vJoins, "Beni comuni")
    End Sub

End Class
