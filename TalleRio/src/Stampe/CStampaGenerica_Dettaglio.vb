''' <summary>
''' Riga generica di dettaglio delle stampe (rate, versamenti, conti correnti, quote delle persone);
''' è anche la base delle righe CCR_Item1, CCR_Item2, CCR_Item3 e CCR_Anagrafica.
''' </summary>
Public Class CStampaGenerica_Dettaglio

    Public Property Id1 As Integer
    Public Property Testo1 As String = ""
    Public Property Testo2 As String = ""
    Public Property Testo3 As String = ""
    Public Property Testo4 As String = ""
    Public Property Testo5 As String = ""
    Public Property Importo1 As Double
    Public Property Importo2 As Double
    Public Property Importo3 As Double
    Public Property Importo4 As Double
    Public Property Data1 As Date
    Public Property Intero1 As Integer
    Public Property Intero2 As Integer
    Public Property Intero3 As Integer
    Public Property PosizioneC1 As String = ""
    Public Property PosizioneC2 As String = ""
    Public Property PosizioneN1 As Integer

End Class
