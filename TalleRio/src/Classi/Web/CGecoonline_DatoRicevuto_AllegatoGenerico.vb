''' <summary>
''' Un documento caricato sul sito: l'allegato dell'archivio (con l'identificativo sul sito) e il
''' nome del file.
''' </summary>
Public Class CGecoonline_DatoRicevuto_AllegatoGenerico
    Inherits CGecoonline_DatoRicevuto

    Public Property NomeFile As String = ""
    Public Property IdAllegatoWeb As String = ""

    ''' <summary>
    ''' L'allegato dell'archivio con quell'identificativo sul sito; se non c'è, uno nuovo (non
    ''' salvato) che lo punta.
    ''' </summary>
    Public ReadOnly Property LinkOggettoDaWeb As CAllegato
        Get
            Dim vAllegato As CAllegato = Nothing
            If IdOggetto <> 0 Then vAllegato = MainDB.CaricaOggettoDaCampoNumerico(GetType(CAllegato), "Id", IdOggetto, True)
            If Not AssignedAndSet(vAllegato) Then
                vAllegato = New CAllegato
                vAllegato.IdEsterno = IdAllegatoWeb
                vAllegato.Gecoonline = True
            End If
            Return vAllegato
        End Get
    End Property

End Class
