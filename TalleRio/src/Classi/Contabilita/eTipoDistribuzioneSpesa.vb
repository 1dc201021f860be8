' Whether an expense is shared by the condominium or charged to one person.
Public Enum eTipoDistribuzioneSpesa
    Condominiale = 0
    Personale = 1
End Enum
