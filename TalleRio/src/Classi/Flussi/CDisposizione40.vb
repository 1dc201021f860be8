''' <summary>
''' Record 40 (indirizzo del beneficiario) di un bonifico CBI: 2-3 "40", 4-10 progressivo, 11-40 indirizzo,
''' 41-45 CAP, 46-70 comune e provincia, 71-120 banca/sportello domiciliatari.
''' </summary>
Public Class CDisposizione40
    Inherits CDisposizioneBase

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Disposizione 40"
        NomeSingolo = "Disposizione 40"
        NomeTabella = "Disposizione40"
        NomeSequence = "Seq" & NomeTabella
        ElencoCampi.getCampo("Id_Testa").ClasseElemento = GetType(CDisposizione10)
        TipoRecord = "40"

        ElencoCampi.CreaEAggiungiCampo("Indirizzo", PerFieldType.ftString, 30, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("CAP", PerFieldType.ftString, 5, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Comune", PerFieldType.ftString, 25, False, True, "")
        ' One 50-character field covers positions 71-120 for bank and branch together.
        ElencoCampi.CreaEAggiungiCampo("Banca_Domiciliataria", PerFieldType.ftString, 50, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("break_out", PerFieldType.ftString, 1, False, False, "-")
    End Sub

    Public Overrides Function RecuperaDati(vNumeroProgressivo As Integer, vElement As CPerElement, vFattura As CFattura, Optional vValue As Object = Nothing) As Boolean
        MyBase.RecuperaDati(vNumeroProgressivo, vElement, vFattura, vValue)
        ' Only a postal-type address is used; if the supplier has none, the address, CAP and
        ' comune fields stay at their defaults.
        Dim vInd As CIndirizzoBase = vFattura.LinkAnagrafica.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale)
        If vInd IsNot Nothing Then
            getCampo("Indirizzo").AsString = Txt_ConcatenaStringa(vInd.Indirizzo, vInd.NumeroCivico, " ")
            getCampo("CAP").AsString = vInd.CAP
            ' Comune and provincia share the 25-character field, joined by a space and cut to 25
            ' on output.
            getCampo("Comune").AsString = Txt_ConcatenaStringa(vInd.Comune, vInd.Provincia, " ")
        End If
        ' The bank branch is filled only when the invoice's account, its conto and the filiale are
        ' all set, so any missing link simply leaves the field blank.
        If AssignedAndSet(vFattura.LinkContoCorrente) AndAlso AssignedAndSet(vFattura.LinkContoCorrente.LinkConto) AndAlso AssignedAndSet(vFattura.LinkContoCorrente.LinkConto.LinkFiliale) Then
            getCampo("Banca_Domiciliataria").AsString = vFattura.LinkContoCorrente.LinkConto.LinkFiliale.CreaDescrizioneBreve
        End If
        Return True
    End Function

End Class
