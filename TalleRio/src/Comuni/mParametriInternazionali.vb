''' <summary>
''' International settings of the program (currency, country, language), filled from the
''' program parameters by AggiornaOpzioniProgramma into GlobParametriInternazionali.
''' </summary>
Public Module mParametriInternazionali

    Public Class cParametriInternazionali
        ''' <summary>True once the values have been read from the program parameters.</summary>
        Public Property Inizializzato As Boolean
        ''' <summary>Currency symbol written beside amounts (e.g. "€").</summary>
        Public Property SimboloValuta As String = "€"
        ''' <summary>Decimals of the currency.</summary>
        Public Property DecimaliValuta As Integer = 2
        ''' <summary>Country code of the installation (e.g. "IT").</summary>
        Public Property CodiceStato As String = ""
        Public Property Lingua As FunzioniEStampeBralaTix.eLingua
    End Class

End Module
