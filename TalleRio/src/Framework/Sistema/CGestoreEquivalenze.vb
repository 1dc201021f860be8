''' <summary>
''' Looks up the equivalences (CEquivalenza) kept for the data imports (MainGestoreEquivalenze).
''' </summary>
Public Class CGestoreEquivalenze

    Public Sub New()
    End Sub

    ''' <summary>The first equivalence of the text for that origin and class, or Nothing.</summary>
    Public Function GetEquivalenza(pValore As String, pRiferimentoOrigine As String, pClasse As Type) As CEquivalenza
        Dim vColl As CPerCollection = GetEquivalenze(pValore, pRiferimentoOrigine, pClasse)
        If vColl.Count = 0 Then Return Nothing
        Return vColl.Item(0)
    End Function

    ''' <summary>The equivalences of the text for that origin and class.</summary>
    Public Function GetEquivalenze(pValore As String, pRiferimentoOrigine As String, pClasse As Type) As CPerCollection
        Dim vColl As New CPerCollection(GetType(CEquivalenza), Nothing, MainDB)
        vColl.ListaCondizioni.AggiungiFiltro("", "Valore_Stringa", " = ", MainDB.SqlString(If(pValore, "")))
        If pRiferimentoOrigine IsNot Nothing AndAlso pRiferimentoOrigine <> "" Then
            vColl.ListaCondizioni.AggiungiFiltro("", "Riferimento_Origine", " = ", MainDB.SqlString(pRiferimentoOrigine))
        End If
        If pClasse IsNot Nothing Then vColl.ListaCondizioni.AggiungiFiltro("", "Nome_Classe", " = ", MainDB.SqlString(pClasse.Name))
        vColl.CaricaElementi(GetType(CEquivalenza), "Equivalenze", True, TipoCaricamentoFigli.Delegato, MainDB)
        Return vColl
    End Function

    ''' <summary>The equivalences (aliases) of an object.</summary>
    Public Function GetEquivalenze(pOggetto As CPerElement) As CPerCollection
        Dim vColl As New CPerCollection(GetType(CEquivalenza), Nothing, MainDB)
        If pOggetto Is Nothing OrElse pOggetto.Id = 0 Then Return vColl
        vColl.ListaCondizioni.AggiungiFiltro("", "Nome_Classe", " = ", MainDB.SqlString(pOggetto.GetType.Name))
        vColl.ListaCondizioni.AggiungiFiltro("", "Id_Oggetto_Padre", " = ", pOggetto.Id)
        vColl.CaricaElementi(GetType(CEquivalenza), "Equivalenze", True, TipoCaricamentoFigli.Delegato, MainDB)
        Return vColl
    End Function

End Class
