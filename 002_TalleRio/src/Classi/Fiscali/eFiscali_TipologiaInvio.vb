' Kind of a fiscal submission, the Valore of the "FiscaliTipologiaInvio" catalogue. Ordinaria and
' Sostitutiva are the names the 770 uses for Nuova and Sostituzione.
Public Enum eFiscali_TipologiaInvio
    Nuova = 1
    Ordinaria = 1
    Sostituzione = 2
    Sostitutiva = 2
    Annullamento = 3
End Enum
