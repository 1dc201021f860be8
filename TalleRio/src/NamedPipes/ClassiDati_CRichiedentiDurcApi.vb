' Stand-in for the class ClassiDati.CRichiedentiDurcApi of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco.ClassiDati

    ''' <summary>DURC answer for one fiscal code.</summary>
    Public Class CRichiedentiDurcApi
        Public cf As String
        Public richiesta As CRichiestaDurcApi
    End Class

End Namespace
