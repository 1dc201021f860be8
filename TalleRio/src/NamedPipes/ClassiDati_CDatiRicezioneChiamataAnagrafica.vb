' Stand-in for the class ClassiDati.CDatiRicezioneChiamataAnagrafica of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco.ClassiDati

    ''' <summary>One person matching an incoming call.</summary>
    Public Class CDatiRicezioneChiamataAnagrafica
        Public IdAnagrafica As Integer
    End Class

End Namespace
