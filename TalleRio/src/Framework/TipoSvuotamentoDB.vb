''' <summary>Come svuotare il database: ProteggiDatiSistema lascia le tabelle di sistema, Completo svuota tutto.</summary>
Public Enum TipoSvuotamentoDB
    ProteggiDatiSistema = 0
    Completo = 1
End Enum
