' Stand-in for the class ClassiDati.CRichiestaDurcApi of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco.ClassiDati

    ''' <summary>State of the DURC request for one fiscal code.</summary>
    Public Class CRichiestaDurcApi
        ''' <summary>0 never requested, 1 accepted, 10 in progress, 20 unavailable, 30 expired, 40/99 PDF, 50/60 no PDF, 70 supplier to add.</summary>
        Public esito As Integer
        Public durc As CDurcApi
    End Class

End Namespace
