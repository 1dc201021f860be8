''' <summary>
''' Riga di terzo livello dei dati passati ai report (per esempio gli interventi di una scheda lavoro).
''' </summary>
Public Class CCR_Item3
    Inherits CStampaGenerica_Dettaglio

    Public Property Id2 As Integer
    Public Property Id3 As Integer
    Public Property Testo6 As String = ""
    Public Property Testo7 As String = ""
    Public Property Testo8 As String = ""
    Public Property Data2 As Date

End Class
