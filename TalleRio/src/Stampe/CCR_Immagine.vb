''' <summary>
''' Immagine passata a un report (firma, logo, codice a barre), collegata a una riga tramite IdPerCollegamento.
''' </summary>
Public Class CCR_Immagine

    Public Property IdPerCollegamento As Integer
    Public Property Immagine As Byte()

End Class
