''' <summary>
''' Record 50 o 60 (riferimenti al debito, la causale del bonifico) di un bonifico CBI: 2-3 "50"/"60", 4-10
''' progressivo, 11-100 testo (90 caratteri), 101-120 filler. Una causale più lunga di 90 caratteri va su più
''' record 60.
''' </summary>
Public Class CDisposizione5060
    Inherits CDisposizioneBase

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Disposizione 50/60"
        NomeSingolo = "Disposizione 50/60"
        NomeTabella = "Disposizione5060"
        NomeSequence = "Seq" & NomeTabella
        ElencoCampi.getCampo("Id_Testa").ClasseElemento = GetType(CDisposizione10)
        TipoRecord = "50"

        ElencoCampi.CreaEAggiungiCampo("Testo", PerFieldType.ftString, 90, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("filler", PerFieldType.ftString, 20, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("break_out", PerFieldType.ftString, 1, False, False, "-")
    End Sub

    Public Sub AssegnaTesto(pTesto As String)
        getCampo("Testo").AsString = SubStringSenzaErrore(If(pTesto, ""), 0, 90)
    End Sub

    Public Function GetDescrizione() As String
        Return getCampo("Testo").AsString
    End Function

    ''' <summary>La causale: la descrizione del pagamento, o il riferimento della fattura.</summary>
    Public Overrides Function RecuperaDati(vNumeroProgressivo As Integer, vElement As CPerElement, vFattura As CFattura, Optional vValue As Object = Nothing) As Boolean
        MyBase.RecuperaDati(vNumeroProgressivo, vElement, vFattura, vValue)
        Dim vPag As CRegistrazioneContabile_Pagamento = CType(vElement, CRegistrazioneContabile_Pagamento)
        Dim vTesto As String = ""
        If AssignedAndSet(vFattura) Then vTesto = vFattura.GetRiferimento
        If vTesto = "" Then vTesto = vPag.Descrizione
        AssegnaTesto(vTesto.Replace(vbCrLf, " "))
        Return True
    End Function

End Class
