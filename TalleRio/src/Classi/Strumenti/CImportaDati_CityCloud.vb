''' <summary>
''' Import of the CSV files exported by CityCloud: the layout of CImportaDati_CSV_Avanzati, with the column names
''' that program uses added to the common ones.
''' </summary>
Public Class CImportaDati_CityCloud
    Inherits FunzioniEStampeBralaTix.CImportaDati_CSV_Avanzati

    Public Sub New()
        MyBase.New()
        Origine = eImportazioneDati_Origine.CityCloud
        NomeSingolo = GetTitolo()
    End Sub

    Public Overrides Function GetTitolo() As String
        Return "Importazione dati da CityCloud"
    End Function

    Public Overrides Function GetAliasColonna(pColonna As String) As String()
        Dim lAlias As New List(Of String)(MyBase.GetAliasColonna(pColonna))
        Select Case pColonna
            Case "codice", "id_condominio" : lAlias.AddRange({"idcondominio", "codicestabile", "stabile"})
            Case "c_fisc", "CodiceFiscale" : lAlias.AddRange({"codfiscale"})
            Case "interno" : lAlias.AddRange({"unita", "numerointerno"})
            Case "id_nominativo", "Id" : lAlias.AddRange({"idanagrafica", "idsoggetto"})
        End Select
        Return lAlias.ToArray
    End Function

End Class
