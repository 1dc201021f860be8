' Stand-in for the class ClassiDati.CRispostaDurcAPI of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco.ClassiDati

    ''' <summary>DURC service answer: one entry per requested fiscal code.</summary>
    Public Class CRispostaDurcAPI
        Public richiedenti As New List(Of CRichiedentiDurcApi)
    End Class

End Namespace
