' Kind of a fiscal submission, the Valore of the "FiscaliTipologiaInvio" catalogue (Patch_FiscaliTipologiaInvio
' gives NU 0, SOST 1, ANN 2). Ordinaria and Sostitutiva are the names the 770 uses for Nuova and Sostituzione.
Public Enum eFiscali_TipologiaInvio
    Nuova = 0
    Ordinaria = 0
    Sostituzione = 1
    Sostitutiva = 1
    Annullamento = 2
End Enum
