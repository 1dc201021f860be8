''' <summary>
''' Il canale di un invio di postalizzazione.
''' </summary>
Public Enum eMD_TipoInvio
    Vuoto = -1
    NonDefinito = 0
    Posta = 1
    Email = 2
    Sms = 3
    ''' <summary>Multinvio: email e, per chi non la riceve, posta.</summary>
    Preferenziale = 4
End Enum
