''' <summary>
''' A notice shown in the notifications window at start-up (web notices, expired password...): SysDescrizioneBreve is
''' its title, SysDescrizioneLunga its text; Link an optional page to open.
''' </summary>
Public Class CNotifica
    Inherits CVirtualElement

    Public Data As Date = Now
    Public Link As String = ""
    Public Icona As Image

    Public Sub New()
        MyBase.New()
        Me.NomeSingolo = "Notifica"
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return SysDescrizioneBreve
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Return SysDescrizioneLunga
    End Function

End Class
