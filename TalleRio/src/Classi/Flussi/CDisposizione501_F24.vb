''' <summary>
''' Record 50 sottotipo 01 (conto di addebito) di una delega F24 CBI. Tracciato: 2-3 "50", 4-10 progressivo,
''' 11-12 "01", 13-14 paese, 15-16 check digit, 17 CIN, 18-22 ABI, 23-27 CAB, 28-39 conto, 40-120 filler.
''' </summary>
Public Class CDisposizione501_F24
    Inherits CDisposizioneBase

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Disposizione 50/1 F24"
        NomeSingolo = "Disposizione 50/1 F24"
        NomeTabella = "Disposizione501F24"
        NomeSequence = "Seq" & NomeTabella
        ElencoCampi.getCampo("Id_Testa").ClasseElemento = GetType(CDisposizione10_F24)
        TipoRecord = "50"

        ' The default 01 marks the debit-account subtype at positions 11-12.
        ElencoCampi.CreaEAggiungiCampo("Sottotipo", PerFieldType.ftString, 2, False, True, "01")
        ElencoCampi.CreaEAggiungiCampo("Codice_Paese", PerFieldType.ftString, 2, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Check_Digit", PerFieldType.ftString, 2, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("CIN", PerFieldType.ftString, 1, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("ABI", PerFieldType.ftString, 5, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("CAB", PerFieldType.ftString, 5, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Conto", PerFieldType.ftString, 12, False, True, "")
        ' The filler is 81 because the sottotipo takes two of the positions that records 16 and 17
        ' give to filler.
        ElencoCampi.CreaEAggiungiCampo("filler", PerFieldType.ftString, 81, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("break_out", PerFieldType.ftString, 1, False, False, "-")
    End Sub

    ''' <summary>Scompone l'IBAN del conto di addebito; un conto senza IBAN completo è un errore del flusso.</summary>
    Public Sub AssegnaIBAN(pIBAN As String)
        ' Unlike records 16 and 17, any length other than exactly 27 after removing spaces throws
        ' CMsFlussoException, so a partial account never reaches the delega; the parts are stored
        ' untrimmed.
        Dim vIBAN As String = If(pIBAN, "").Replace(" ", "").ToUpper
        If vIBAN.Length <> 27 Then Throw New CMsFlussoException("IBAN del conto di addebito non valido (" & vIBAN & ").")
        ' Fixed Italian IBAN offsets: country 0-1, check 2-3, CIN 4, ABI 5-9, CAB 10-14, conto
        ' 15-26.
        getCampo("Codice_Paese").AsString = vIBAN.Substring(0, 2)
        getCampo("Check_Digit").AsString = vIBAN.Substring(2, 2)
        getCampo("CIN").AsString = vIBAN.Substring(4, 1)
        getCampo("ABI").AsString = vIBAN.Substring(5, 5)
        getCampo("CAB").AsString = vIBAN.Substring(10, 5)
        getCampo("Conto").AsString = vIBAN.Substring(15, 12)
    End Sub

    ''' <summary>Il conto completo (l'IBAN) ricomposto dai campi del record.</summary>
    Public Function CalcolaContoCompleto() As String
        ' Rejoins the six parts; after a successful AssegnaIBAN this is the same 27-character
        ' IBAN, which CreaTestoV writes as the debit account.
        Return getCampo("Codice_Paese").AsString & getCampo("Check_Digit").AsString & getCampo("CIN").AsString &
               getCampo("ABI").AsString & getCampo("CAB").AsString & getCampo("Conto").AsString
    End Function

End Class
