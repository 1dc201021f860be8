''' <summary>
''' L'elenco delle notizie del sito condominiale dalla data iniziale (DataInizio), da
''' consultare e modificare.
''' </summary>
Public Class CGecoonline_Notizie
    Inherits CVirtualElement

    Private mNotizie As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Notizie del sito condominiale"
        ElencoCampi.CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "", Nothing, "")
    End Sub

    Public Property DataInizio As Date
        Get
            Return getCampo("Data_Inizio").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Inizio").AsDateTime = value
            mNotizie = Nothing
        End Set
    End Property

    ''' <summary>Le notizie con data dalla DataInizio (tutte se non indicata), le più recenti prima.</summary>
    Public ReadOnly Property Notizie As CPerCollection
        Get
            If mNotizie Is Nothing Then
                mNotizie = New CPerCollection(GetType(CGecoonline_Notizia), Nothing, Nothing)
                If DataInizio <> Nothing Then mNotizie.ListaCondizioni.AggiungiFiltro("", "Data", " >= ", MainDB.SqlDate(DataInizio), "", True, " AND ", "", "", Nothing, Nothing)
                mNotizie.ListaOrdinamenti.Add("Data DESC")
                mNotizie.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
            End If
            Return mNotizie
        End Get
    End Property

End Class
