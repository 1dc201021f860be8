''' <summary>
''' Riga generica dei dati passati ai report (tabelle del report): oltre ai campi di
''' CStampaGenerica_Dettaglio altri testi, importi, identificativi e chiavi di ordinamento.
''' </summary>
Public Class CCR_Item1
    Inherits CStampaGenerica_Dettaglio

    Public Property Id2 As Integer
    Public Property Id3 As Integer
    Public Property Testo6 As String = ""
    Public Property Testo7 As String = ""
    Public Property Testo8 As String = ""
    Public Property Testo9 As String = ""
    Public Property Testo10 As String = ""
    Public Property Testo11 As String = ""
    Public Property Testo12 As String = ""
    Public Property Testo13 As String = ""
    Public Property Testo14 As String = ""
    Public Property Testo15 As String = ""
    Public Property Testo16 As String = ""
    Public Property Importo5 As Double
    Public Property Importo6 As Double
    Public Property Importo7 As Double
    Public Property Importo8 As Double
    Public Property Double1 As Double
    Public Property Booleano1 As Boolean
    Public Property Tipo1 As String = ""
    Public Property IntestazionePostSang As String = ""
    Public Property PosizioneC3 As String = ""
    Public Property PosizioneC4 As String = ""

End Class
