' Stand-in for the class ClassiDati.CDatiRicezioneChiamataVoip of the launcher's message library (MessaggiTrayGeco), which is not available.
Namespace Global.MessaggiTrayGeco.ClassiDati

    ''' <summary>Payload (Dati, JSON) of ApriListaAnagraficaUI: the people matching an incoming call.</summary>
    Public Class CDatiRicezioneChiamataVoip
        Public Anagrafiche As New List(Of CDatiRicezioneChiamataAnagrafica)
    End Class

End Namespace
