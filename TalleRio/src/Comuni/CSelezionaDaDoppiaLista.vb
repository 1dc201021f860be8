''' <summary>
''' The object behind frmSelezionaDaDoppiaLista: the kind of choice and the building and
''' financial year it is bound to (forms opened from it read them through the controller).
''' </summary>
Public Class CSelezionaDaDoppiaLista

    Public Property TipoScelta As eTipoSceltaCollection
    Public Property LinkCondominio As CPerElement
    Public Property LinkEsercizio As CPerElement
    ''' <summary>The building may not be changed by the user.</summary>
    Public Property CondominioVincolante As Boolean
    ''' <summary>The financial year may not be changed by the user.</summary>
    Public Property EsercizioVincolante As Boolean

End Class
