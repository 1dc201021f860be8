''' <summary>
''' One communication of a person in the bonus-expense file: its reference (intervention and
''' unit), whether the deduction is possible, whether it is a particular situation and whether
''' the credit was transferred.
''' </summary>
Public Class CCertificazioneSpeseStraordinarie_Telematica_RiepilogoNominativoComunicazione
    Inherits CVirtualElement

    Public Property Riferimento As String = ""
    Public Property DetrazionePossibile As Boolean
    Public Property SituazioneParticolare As Boolean
    Public Property CreditoCeduto As Boolean
    Public Property LinkDettaglio As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Riferimento
    End Function
End Class
