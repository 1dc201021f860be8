''' <summary>
''' Resellers of the licence; the value is kept as text in the Valore of the reseller's catalogue entry
''' (MainGestoreServizi.GetCatalogoRivenditore).
''' </summary>
Public Enum eRivenditore
    NonDefinito = 0
    TMAXLab = 1
    ComercializzaUnaPiattaforma_DraroVel = 2
End Enum
