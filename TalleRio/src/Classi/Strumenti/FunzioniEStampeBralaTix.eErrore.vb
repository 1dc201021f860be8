Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>Outcome of a save (Persisti) in the imports: Nessuno (0) is success, like SqlRisultato.srOk.</summary>
    Public Enum eErrore
        Nessuno = 0
        NonEseguito = 1
        Generico = 2
    End Enum

End Module
