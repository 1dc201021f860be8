''' <summary>
''' Record 40 sottotipo 02 (sezione INPS) di una delega F24 CBI. Tracciato: 2-3 "40", 4-10 progressivo, 11-12
''' "02", 13-16 codice sede, 17-20 causale contributo, 21-37 matricola, 38-43 periodo da (MMAAAA), 44-49 periodo a
''' (MMAAAA), 50-64 importo a debito, 65-79 importo a credito (in centesimi), 80-120 filler.
''' </summary>
Public Class CDisposizione402_F24
    Inherits CDisposizioneBase

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Disposizione 40/2 F24"
        NomeSingolo = "Disposizione 40/2 F24"
        NomeTabella = "Disposizione402F24"
        NomeSequence = "Seq" & NomeTabella
        ElencoCampi.getCampo("Id_Testa").ClasseElemento = GetType(CDisposizione10_F24)
        TipoRecord = "40"

        ElencoCampi.CreaEAggiungiCampo("Sottotipo", PerFieldType.ftString, 2, False, True, "02")
        ElencoCampi.CreaEAggiungiCampo("Codice_Sede", PerFieldType.ftString, 4, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Causale_Contributo", PerFieldType.ftString, 4, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Matricola", PerFieldType.ftString, 17, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Periodo_Da", PerFieldType.ftString, 6, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Periodo_A", PerFieldType.ftString, 6, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Importo_Debito", PerFieldType.ftCurrency, 15, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("Importo_Credito", PerFieldType.ftCurrency, 15, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("filler", PerFieldType.ftString, 41, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("break_out", PerFieldType.ftString, 1, False, False, "-")
        ' Fuori dal tracciato: il saldo della sezione, che PatchSuSaldoSezione ricrea.
        ElencoCampi.CreaEAggiungiCampo("Saldo_Sezione", PerFieldType.ftCurrency, 15, False, True, 0)
    End Sub

End Class
