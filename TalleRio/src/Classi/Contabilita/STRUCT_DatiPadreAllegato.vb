''' <summary>The condominium and the year an attachment belongs to through the object it is attached to.</summary>
Public Structure STRUCT_DatiPadreAllegato
    Public LinkCondominio As CCondominio
    Public LinkEsercizio As CEsercizio
End Structure
