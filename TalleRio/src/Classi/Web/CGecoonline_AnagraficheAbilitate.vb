''' <summary>
''' Le anagrafiche con accesso al sito condominiale (utente online impostato), da consultare e
''' modificare.
''' </summary>
Public Class CGecoonline_AnagraficheAbilitate
    Inherits CVirtualElement

    ''' <summary>
    ''' Cached on the first read of Anagrafiche and kept for this object's lifetime, so accounts
    ''' added or changed later do not appear until a new instance is made.
    ''' </summary>
    Private mAnagrafiche As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Account del sito condominiale"
    End Sub

    Public ReadOnly Property Anagrafiche As CPerCollection
        Get
            If mAnagrafiche Is Nothing Then
                mAnagrafiche = New CPerCollection(GetType(CAnagrafica), Nothing, Nothing)
                ' Coalesce turns a null Utente_Online into '', so both null and empty users are
                ' excluded.
                mAnagrafiche.ListaCondizioni.AggiungiFiltro("", "Coalesce(Utente_Online, '')", " <> ", "''", "", True, " AND ", "", "", Nothing, Nothing)
                mAnagrafiche.ListaOrdinamenti.Add("Ragione_Sociale")
                mAnagrafiche.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
            End If
            Return mAnagrafiche
        End Get
    End Property

End Class
