''' <summary>
''' Import of the CSV files exported by Sfera: the layout of CImportaDati_CSV_Avanzati, with the column names
''' that program uses added to the common ones.
''' </summary>
Public Class CImportaDati_Sfera
    Inherits FunzioniEStampeBralaTix.CImportaDati_CSV_Avanzati

    Public Sub New()
        MyBase.New()
        Origine = eImportazioneDati_Origine.Sfera
        NomeSingolo = GetTitolo()
    End Sub

    Public Overrides Function GetTitolo() As String
        Return "Importazione dati da Sfera"
    End Function

    Public Overrides Function GetAliasColonna(pColonna As String) As String()
        Dim lAlias As New List(Of String)(MyBase.GetAliasColonna(pColonna))
        Select Case pColonna
            Case "codice" : lAlias.AddRange({"cod. condominio", "n. condominio"})
            Case "c_fisc", "CodiceFiscale" : lAlias.AddRange({"cod. fiscale", "c.f."})
            Case "interno" : lAlias.AddRange({"unità", "n. interno"})
            Case "id_condominio" : lAlias.AddRange({"cod. condominio", "n. condominio"})
            Case "RagioneSociale" : lAlias.AddRange({"nominativo condomino"})
        End Select
        Return lAlias.ToArray
    End Function

End Class
