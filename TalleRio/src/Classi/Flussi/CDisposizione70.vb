''' <summary>
''' Record 70 (chiusura della disposizione) di un bonifico CBI: 2-3 "70", 4-10 progressivo, 11-120 campi non
''' usati (spazi).
''' </summary>
Public Class CDisposizione70
    Inherits CDisposizioneBase

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Disposizione 70"
        NomeSingolo = "Disposizione 70"
        NomeTabella = "Disposizione70"
        NomeSequence = "Seq" & NomeTabella
        ElencoCampi.getCampo("Id_Testa").ClasseElemento = GetType(CDisposizione10)
        TipoRecord = "70"

        ElencoCampi.CreaEAggiungiCampo("filler", PerFieldType.ftString, 110, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("break_out", PerFieldType.ftString, 1, False, False, "-")
    End Sub

End Class
