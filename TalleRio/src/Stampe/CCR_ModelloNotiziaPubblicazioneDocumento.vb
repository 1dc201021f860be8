''' <summary>
''' I dati dei campi unione della notizia che annuncia la pubblicazione di un documento sul sito:
''' la descrizione e la data del documento pubblicato.
''' </summary>
Public Class CCR_ModelloNotiziaPubblicazioneDocumento
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Pubblicazione documento"
        ElencoCampi.CreaEAggiungiCampo("Documento_Descrizione", PerFieldType.ftString, -1, False, True, "", Nothing, "Descrizione documento", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Documento_Data", PerFieldType.ftDate, 0, False, True, "null", Nothing, "Data documento", Nothing, "")
    End Sub

    ''' <summary>Prende descrizione e data dal primo allegato del documento.</summary>
    Public Sub Inizializza(pDocumento As CGecoonline_Documento)
        Dim lDoc As Object = pDocumento
        If lDoc Is Nothing OrElse lDoc.Allegati.Count = 0 Then Exit Sub
        Dim lAllegato As Object = lDoc.Allegati(0)
        getCampo("Documento_Descrizione").AsString = CStr(lAllegato.Descrizione)
        getCampo("Documento_Data").AsDateTime = CDate(lAllegato.Data)
    End Sub

End Class
