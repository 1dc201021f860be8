''' <summary>A notice published on the services server (row "02|id|date|title|text|link|highlighted 0/1").</summary>
Public Class CAvvisiWeb_Dettaglio
    Public Id As String = ""
    Public Data As Date
    Public Titolo As String = ""
    Public Testo As String = ""
    Public Link As String = ""
    Public InEvidenza As Boolean

    ''' <summary>The notice as a CNotifica for the notifications window.</summary>
    Public Function CreaNotifica() As CNotifica
        Dim lNotifica As New CNotifica
        lNotifica.SysDescrizioneBreve = Titolo
        lNotifica.SysDescrizioneLunga = Testo
        lNotifica.Data = Data
        lNotifica.Link = Link
        Return lNotifica
    End Function
End Class
