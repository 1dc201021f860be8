''' <summary>
''' Settings of the birthday greetings service ("COMPL"): whether it is released to every user, how many days ahead
''' the birthdays are looked for and the text of the greetings. Kept as a set of parameters and edited with the
''' generic editor.
''' </summary>
Public Class CCompleanni_Impostazioni
    Inherits CSetDiParametri

    Public Const CODICE_SERVIZIO As String = "COMPL"

    Public Sub New()
        MyBase.New()
        ElencoCampi.CreaEAggiungiCampo("Rilasciato_Per_Tutti", PerFieldType.ftBoolean, 1, False, True)
        ElencoCampi.CreaEAggiungiCampo("Giorni_Anticipo", PerFieldType.ftInteger, 0, False, True)
        ElencoCampi.CreaEAggiungiCampo("Testo_Auguri", PerFieldType.ftString, MainDB.MaxStringLength, False, True)
    End Sub

    ''' <summary>True when the service's menu and the people's greeting flag are shown to every user.</summary>
    Public Property RilasciatoPerTutti As Boolean
        Get
            Return getCampo("Rilasciato_Per_Tutti").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Rilasciato_Per_Tutti").AsBoolean = value
        End Set
    End Property

    Public Property GiorniAnticipo As Integer
        Get
            Return getCampo("Giorni_Anticipo").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Giorni_Anticipo").AsInteger = value
        End Set
    End Property

    Public Property TestoAuguri As String
        Get
            Return getCampo("Testo_Auguri").AsString
        End Get
        Set(value As String)
            getCampo("Testo_Auguri").AsString = value
        End Set
    End Property

    ''' <summary>Shows the state of the service and offers its page on the product site.</summary>
    Public Sub MostraInfoServizioCompleanni()
        Dim lServizio As CGestoreServizi_Principale = MainGestoreServizi.GetServizioPrincipale(CODICE_SERVIZIO, True, False)
        Dim lTesto As String = lServizio.GetStatoServizio(True).Descrizione
        Dim lSito As String = If(gConfigurazioneVersione.File.URL_SitoProdotto, "")
        If lSito = "" Then
            MSMsgBox(lTesto, Nothing, MsgBoxStyle.Information, "Servizio compleanni")
        ElseIf MSMsgBox(lTesto & vbCrLf & vbCrLf & "Si desidera aprire la pagina informativa del servizio?", Nothing, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Servizio compleanni") = MsgBoxResult.Yes Then
            Try
                Process.Start(If(lSito.Contains("://"), lSito, "https://" & lSito) & "/compleanni.php")
            Catch ex As Exception
                MSMsgBox(ex.Message, Nothing, MsgBoxStyle.Exclamation, Nothing)
            End Try
        End If
    End Sub

    ''' <summary>Key of the set in the parameters.</summary>
    Public Overrides Function GetValoreChiave() As String
        Return "Compleanni"
    End Function

End Class
