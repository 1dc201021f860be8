''' <summary>
''' Riga di secondo livello dei dati passati ai report (dettagli di una riga CCR_Item1, collegati da Id2).
''' </summary>
Public Class CCR_Item2
    Inherits CStampaGenerica_Dettaglio

    ''' <summary>
    ''' All strings start empty. Numbers start at zero and Data2 at Date.MinValue, so a field left
    ''' unset prints as a blank, zero or that date.
    ''' </summary>
    Public Property Id2 As Integer
    Public Property Testo6 As String = ""
    Public Property Testo7 As String = ""
    Public Property Testo8 As String = ""
    Public Property Testo9 As String = ""
    Public Property Testo10 As String = ""
    Public Property Testo11 As String = ""
    Public Property Testo12 As String = ""
    Public Property Testo13 As String = ""
    Public Property Testo14 As String = ""
    Public Property Importo5 As Double
    Public Property Importo6 As Double
    Public Property Importo7 As Double
    Public Property Importo8 As Double
    Public Property Importo9 As Double
    Public Property Importo10 As Double
    Public Property Importo11 As Double
    Public Property Importo12 As Double
    Public Property Data2 As Date
    Public Property Double1 As Double
    Public Property Tipo1 As String = ""
    ''' <summary>
    ''' Oggetto1 and Oggetto2 are typed Object and start as Nothing. A report field bound to them
    ''' receives whatever object the caller stores.
    ''' </summary>
    Public Property Oggetto1 As Object
    Public Property Oggetto2 As Object

End Class
