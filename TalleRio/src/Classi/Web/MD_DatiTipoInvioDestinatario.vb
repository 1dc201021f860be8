''' <summary>
''' Come raggiungere un destinatario di un flusso: canale (catalogo e enum), recapito (email o
''' cellulare), indirizzo postale, vettore e tipo di spedizione postale.
''' Struttura: assegnarle Nothing azzera tutti i campi.
''' </summary>
Public Structure MD_DatiTipoInvioDestinatario
    Public CatalogoInvio As CCatalogo
    Public EnumTipoInvio As eMD_TipoInvio
    Public Recapito As CRecapito
    Public Indirizzo As CIndirizzo
    Public Vector As CCatalogo
    Public DeliveryTypePosta As CCatalogo

    ''' <summary>Il testo "inviare a" (recapito, oppure tipo spedizione, vettore e indirizzo).</summary>
    Public ReadOnly Property GetInviareA As String
        Get
            Return MainPostalizzazione.CalcolaInviareA(Recapito, Indirizzo, Vector, DeliveryTypePosta)
        End Get
    End Property

    Public Function Clona() As MD_DatiTipoInvioDestinatario
        Return Me
    End Function
End Structure
