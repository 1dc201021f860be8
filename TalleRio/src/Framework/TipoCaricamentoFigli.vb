''' <summary>Come caricare i dettagli di un elemento: Immediato subito, Delegato al primo accesso, Nessuno per niente.</summary>
Public Enum TipoCaricamentoFigli
    Immediato = 0
    Delegato = 1
    Nessuno = 2
End Enum
