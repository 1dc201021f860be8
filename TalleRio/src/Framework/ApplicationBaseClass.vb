''' <summary>
''' Contenitore dell'enumerazione StatoRepository, con cui alcuni chiamanti confrontano l'esito di
''' EseguiSql e Persisti: Aggiornato vale come SqlRisultato.srOk.
''' </summary>
Public Class ApplicationBaseClass

    Public Class General

        Public Enum StatoRepository
            Aggiornato = 0
            NonAggiornato = 1
        End Enum

    End Class

End Class
