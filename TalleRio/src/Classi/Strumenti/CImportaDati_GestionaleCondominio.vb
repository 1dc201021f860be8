''' <summary>
''' Import of the CSV files exported by Gestionale Condominio: the layout of CImportaDati_CSV_Avanzati, with the column names
''' that program uses added to the common ones.
''' </summary>
Public Class CImportaDati_GestionaleCondominio
    Inherits FunzioniEStampeBralaTix.CImportaDati_CSV_Avanzati

    Public Sub New()
        MyBase.New()
        Origine = eImportazioneDati_Origine.Gestionale_Condominio
        NomeSingolo = GetTitolo()
    End Sub

    Public Overrides Function GetTitolo() As String
        Return "Importazione dati da Gestionale Condominio"
    End Function

    Public Overrides Function GetAliasColonna(pColonna As String) As String()
        Dim lAlias As New List(Of String)(MyBase.GetAliasColonna(pColonna))
        Select Case pColonna
            Case "codice", "id_condominio" : lAlias.AddRange({"idcondominio", "codcondominio"})
            Case "c_fisc", "CodiceFiscale" : lAlias.AddRange({"codfisc"})
            Case "interno" : lAlias.AddRange({"nint", "numinterno"})
            Case "id_nominativo", "Id" : lAlias.AddRange({"idcondomino", "codcondomino"})
        End Select
        Return lAlias.ToArray
    End Function

End Class
