''' <summary>
''' Il client REST del servizio di postalizzazione: raccoglie le classi di supporto (MD_Utils,
''' MD_ErrorUtils) e i DTO (MD_Dto) delle API. Le classi stanno ciascuna nel proprio file.
''' </summary>
Partial Public Module RestMultidialogoClient

    ''' <summary>Prefisso dei percorsi REST degli utenti.</summary>
    Public Const MD_PERCORSO_UTENTI As String = "/users/"

End Module
