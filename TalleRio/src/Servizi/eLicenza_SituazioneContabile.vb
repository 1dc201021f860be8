''' <summary>The customer's accounting position as the licence server reports it; Moroso = payments in arrears.</summary>
Public Enum eLicenza_SituazioneContabile
    NonDefinita = 0
    Regolare = 1
    Moroso = 2
End Enum
