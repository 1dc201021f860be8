''' <summary>
''' Un intervento su una scheda lavoro inviato dal fornitore attraverso il sito.
''' </summary>
Public Class CGecoonline_DatoRicevuto_SchedaLavoro_Intervento
    Inherits CGecoonline_DatoRicevuto

    ''' <summary>Il fornitore propone di chiudere l'incarico come completato con successo.</summary>
    Public Property PropostaDiIncaricoCompletatoConSuccesso As Boolean = False

End Class
