''' <summary>
''' Elenco degli indirizzi di una scheda (elementi CIndirizzo), con il proprietario come elemento padre.
''' </summary>
Public Class CDetailsIndirizzi
    Inherits CPerDetails

    Public Sub New(vOwnsObjects As Boolean, vCallerNuovaIstanza As Object, vGestore As CGestoreDB)
        MyBase.New(vOwnsObjects, vCallerNuovaIstanza, vGestore)
        ClasseElementi = GetType(CIndirizzo)
        ParentElement = vCallerNuovaIstanza
        NomeDescrittivo = "Indirizzi"
        AutoCaricamento = True
    End Sub

End Class
