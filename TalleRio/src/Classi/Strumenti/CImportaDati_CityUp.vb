''' <summary>
''' Import of the CSV files exported by CityUp: the layout of CImportaDati_CSV_Avanzati, with the column names
''' that program uses added to the common ones.
''' </summary>
Public Class CImportaDati_CityUp
    Inherits FunzioniEStampeBralaTix.CImportaDati_CSV_Avanzati

    Public Sub New()
        MyBase.New()
        Origine = eImportazioneDati_Origine.CityUp
        NomeSingolo = GetTitolo()
    End Sub

    Public Overrides Function GetTitolo() As String
        Return "Importazione dati da CityUp"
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
