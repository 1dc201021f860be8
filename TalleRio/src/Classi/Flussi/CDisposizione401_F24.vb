''' <summary>
''' Record 40 sottotipo 01 (sezione erario) di una delega F24 CBI: una riga di tributo. Tracciato: 2-3 "40",
''' 4-10 progressivo, 11-12 "01", 13-16 codice tributo, 17-20 rateazione/mese, 21-24 anno di riferimento, 25-39
''' importo a debito, 40-54 importo a credito compensato (in centesimi), 55-120 filler.
''' </summary>
Public Class CDisposizione401_F24
    Inherits CDisposizioneBase

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Disposizione 40/1 F24"
        NomeSingolo = "Disposizione 40/1 F24"
        NomeTabella = "Disposizione401F24"
        NomeSequence = "Seq" & NomeTabella
        ' The parent is the F24 header record 10, so these rows are loaded as its 40/01 details.
        ElencoCampi.getCampo("Id_Testa").ClasseElemento = GetType(CDisposizione10_F24)
        TipoRecord = "40"

        ' The default 01 marks the erario section and is written at positions 11-12.
        ElencoCampi.CreaEAggiungiCampo("Sottotipo", PerFieldType.ftString, 2, False, True, "01")
        ElencoCampi.CreaEAggiungiCampo("Codice_Tributo", PerFieldType.ftString, 4, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Rateazione", PerFieldType.ftString, 4, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Anno_Riferimento", PerFieldType.ftString, 4, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Importo_Debito", PerFieldType.ftCurrency, 15, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("Importo_Credito", PerFieldType.ftCurrency, 15, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("filler", PerFieldType.ftString, 66, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("break_out", PerFieldType.ftString, 1, False, False, "-")
        ' This linker comes after break_out: it ties the row to its erario line but is not part of
        ' the 120-character text.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Erario_Dettaglio", PerFieldType.ftInteger, GetType(CF24_Erario_Dettaglio), "", 0, True)
    End Sub

    ''' <summary>
    ''' Amounts are kept in euro; FormattaCampo writes them in cents, e.g. 250.40 as
    ''' 000000000025040.
    ''' </summary>
    Public Property ImportoDebito As Decimal
        Get
            Return getCampo("Importo_Debito").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Debito").AsCurrency = value
        End Set
    End Property

    Public Property ImportoCreditoCompensato As Decimal
        Get
            Return getCampo("Importo_Credito").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Credito").AsCurrency = value
        End Set
    End Property

    ''' <summary>Riempie la riga da una riga erario dell'F24.</summary>
    Public Sub RecuperaDatiDaErario(pRiga As CF24_Erario_Dettaglio)
        getCampo("Id_Erario_Dettaglio").LinkedElement = pRiga
        ' Without a linked tax code the field keeps its previous value.
        If AssignedAndSet(pRiga.LinkCodiceTributo) Then getCampo("Codice_Tributo").AsString = pRiga.LinkCodiceTributo.Valore
        ' A month above zero becomes two digits padded to four, e.g. 3 as 0003; zero leaves the
        ' field blank.
        getCampo("Rateazione").AsString = If(pRiga.MeseRiferimento > 0, pRiga.MeseRiferimento.ToString("00").PadLeft(4, "0"c), "")
        ' Year zero leaves the field blank rather than writing 0.
        getCampo("Anno_Riferimento").AsString = If(pRiga.AnnoRiferimento > 0, pRiga.AnnoRiferimento.ToString, "")
        ' The paid amount becomes the debit and the offset amount the credit, which GetSaldo
        ' subtracts.
        ImportoDebito = pRiga.ImportoVersato
        ImportoCreditoCompensato = pRiga.ImportoCompensato
    End Sub

End Class
