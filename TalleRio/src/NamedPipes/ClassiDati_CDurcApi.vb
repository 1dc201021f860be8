' Stand-in for the class ClassiDati.CDurcApi of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco.ClassiDati

    ''' <summary>A DURC document.</summary>
    Public Class CDurcApi
        Public nome_file As String
        ''' <summary>Expiry date as YYYY-MM-DD.</summary>
        Public data_scadenza As String
        ''' <summary>The PDF, base64.</summary>
        Public file As String
    End Class

End Namespace
