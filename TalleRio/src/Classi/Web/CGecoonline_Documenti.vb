''' <summary>
''' L'elenco dei documenti pubblicati sul sito condominiale dalla data iniziale (DataInizio),
''' da consultare e modificare.
''' </summary>
Public Class CGecoonline_Documenti
    Inherits CVirtualElement

    Private mDocumenti As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Documenti del sito condominiale"
        ElencoCampi.CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "", Nothing, "")
    End Sub

    Public Property DataInizio As Date
        Get
            Return getCampo("Data_Inizio").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Inizio").AsDateTime = value
            mDocumenti = Nothing
        End Set
    End Property

    ''' <summary>I documenti con data dalla DataInizio (tutti se non indicata), i più recenti prima.</summary>
    Public ReadOnly Property Documenti As CPerCollection
        Get
            If mDocumenti Is Nothing Then
                mDocumenti = New CPerCollection(GetType(CGecoonline_Documento), Nothing, Nothing)
                If DataInizio <> Nothing Then mDocumenti.ListaCondizioni.AggiungiFiltro("", "Data", " >= ", MainDB.SqlDate(DataInizio), "", True, " AND ", "", "", Nothing, Nothing)
                mDocumenti.ListaOrdinamenti.Add("Data DESC")
                mDocumenti.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
            End If
            Return mDocumenti
        End Get
    End Property

End Class
