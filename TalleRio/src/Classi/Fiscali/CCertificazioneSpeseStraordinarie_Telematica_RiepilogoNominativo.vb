''' <summary>
''' A person (fiscal code and name) of the bonus-expense file with its communications.
''' </summary>
Public Class CCertificazioneSpeseStraordinarie_Telematica_RiepilogoNominativo
    Inherits CVirtualElement

    ''' <summary>
    ''' Created on the first read of Comunicazioni, so a person without communications holds no
    ''' collection until one is asked for.
    ''' </summary>
    Private mComunicazioni As CPerCollection

    Public Property CodiceFiscale As String = ""
    Public Property Nominativo As String = ""

    Public ReadOnly Property Comunicazioni As CPerCollection
        Get
            If mComunicazioni Is Nothing Then mComunicazioni = New CPerCollection(GetType(CCertificazioneSpeseStraordinarie_Telematica_RiepilogoNominativoComunicazione))
            Return mComunicazioni
        End Get
    End Property

    Public Function GetRiferimentoNominativo() As String
        ' The same text is the short description; Nominativo and CodiceFiscale are passed to
        ' Txt_ConcatenaStringa with " - C.F. " as the separator.
        Return Txt_ConcatenaStringa(Nominativo, CodiceFiscale, " - C.F. ")
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return GetRiferimentoNominativo()
    End Function
End Class
