''' <summary>
''' Record 16 (coordinate dell'ordinante) di un bonifico CBI: paese, check digit, CIN, ABI, CAB e conto dell'IBAN del conto del condominio.
''' Tracciato: 2-3 "16", 4-10 progressivo, 11-12 paese, 13-14 check digit, 15 CIN, 16-20 ABI, 21-25 CAB,
''' 26-37 conto, 38-120 filler.
''' </summary>
Public Class CDisposizione16
    Inherits CDisposizioneBase

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Disposizione 16"
        NomeSingolo = "Disposizione 16"
        NomeTabella = "Disposizione16"
        NomeSequence = "Seq" & NomeTabella
        ' Record 16 belongs to a bonifico disposition, so its parent link targets CDisposizione10.
        ElencoCampi.getCampo("Id_Testa").ClasseElemento = GetType(CDisposizione10)
        TipoRecord = "16"

        ElencoCampi.CreaEAggiungiCampo("Codice_Paese", PerFieldType.ftString, 2, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Check_Digit", PerFieldType.ftString, 2, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("CIN", PerFieldType.ftString, 1, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("ABI", PerFieldType.ftString, 5, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("CAB", PerFieldType.ftString, 5, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Conto", PerFieldType.ftString, 12, False, True, "")
        ' The filler of 83 completes 3+7+2+2+1+5+5+12+83 = 120 characters.
        ElencoCampi.CreaEAggiungiCampo("filler", PerFieldType.ftString, 83, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("break_out", PerFieldType.ftString, 1, False, False, "-")
    End Sub

    ''' <summary>Scompone un IBAN italiano (27 caratteri) nei campi del record.</summary>
    Public Sub AssegnaIBAN(pIBAN As String)
        ' Spaces are removed and letters uppercased, then a short value is right-padded to 27 so
        ' every Substring below stays in range and blank parts trim to empty. Example:
        ' IT60X0542811101000000123456 gives IT, 60, X, 05428, 11101, 000000123456. Characters past
        ' the 27th are ignored.
        Dim vIBAN As String = If(pIBAN, "").Replace(" ", "").ToUpper
        If vIBAN.Length < 27 Then vIBAN = vIBAN.PadRight(27)
        getCampo("Codice_Paese").AsString = vIBAN.Substring(0, 2).Trim
        getCampo("Check_Digit").AsString = vIBAN.Substring(2, 2).Trim
        getCampo("CIN").AsString = vIBAN.Substring(4, 1).Trim
        getCampo("ABI").AsString = vIBAN.Substring(5, 5).Trim
        getCampo("CAB").AsString = vIBAN.Substring(10, 5).Trim
        getCampo("Conto").AsString = vIBAN.Substring(15, 12).Trim
    End Sub

    ''' <summary>L'IBAN ricomposto dai campi del record.</summary>
    Public Function GetIBAN() As String
        ' Plain concatenation of the six fields, so it returns a 27-character IBAN only when
        ' AssegnaIBAN received a complete one; trimmed blank parts make it shorter.
        Return getCampo("Codice_Paese").AsString & getCampo("Check_Digit").AsString & getCampo("CIN").AsString &
               getCampo("ABI").AsString & getCampo("CAB").AsString & getCampo("Conto").AsString
    End Function

    Public Overrides Function RecuperaDati(vNumeroProgressivo As Integer, vElement As CPerElement, vFattura As CFattura, Optional vValue As Object = Nothing) As Boolean
        MyBase.RecuperaDati(vNumeroProgressivo, vElement, vFattura, vValue)
        Dim vPag As CRegistrazioneContabile_Pagamento = CType(vElement, CRegistrazioneContabile_Pagamento)
        ' The ordering account is reached through the payment's esercizio account, the condominio
        ' account and its conto; each link in that chain must be set for the call to succeed.
        AssegnaIBAN(vPag.LinkContoEsercizio.LinkContoCondominio.LinkConto.GetIBANPulito)
        Return True
    End Function

End Class
