''' <summary>
''' Tipo di istituto: è il Valore del catalogo "TipiBanca".
''' </summary>
Public Enum eTipoBanca
    eTB_Banca = 1
    eTB_Posta = 2
    eTB_Cassa = 3
    eTB_Fondo = 4
End Enum
