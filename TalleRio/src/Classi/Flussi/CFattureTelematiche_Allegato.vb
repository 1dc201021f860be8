''' <summary>
''' Un allegato di una fattura telematica (il file XML, il PDF di cortesia, gli allegati del documento): un
''' allegato senza tabella, legato alla fattura telematica, che diventa allegato della registrazione.
''' </summary>
Public Class CFattureTelematiche_Allegato
    Inherits CAllegato

    Public Sub New()
        MyBase.New()
        VirtualDB = True
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Fattura_Telematica", PerFieldType.ftInteger, GetType(CFattureTelematiche_Fattura), "", 0, True)
    End Sub

End Class
