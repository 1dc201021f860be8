''' <summary>
''' I valori proposti alle fatture telematiche nuove: regola di ripartizione e tipo di pagamento.
''' </summary>
Public Class CFattureTelematiche_ImpostazioniDefault
    Inherits CVirtualElement

    ''' <summary>
    ''' The payment type field registered below uses the same TipiPagamento catalogue argument as
    ''' the payment mode field in CFattureTelematiche_Pagamento.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' The rule is stored as an integer id linked to CRegolaDiRipartizione, with 0 as the
        ' default, which means no rule chosen.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Regola_Ripartizione", PerFieldType.ftInteger, GetType(CRegolaDiRipartizione), "", 0, True)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo_Pagamento", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, 0, "TipiPagamento")
    End Sub

    Public Property LinkRegola As CRegolaDiRipartizione
        Get
            ' The link lives in the registered field, not in a private member, so it is kept with
            ' the record's other fields.
            Return getCampo("Id_Regola_Ripartizione").LinkedElement
        End Get
        Set(value As CRegolaDiRipartizione)
            getCampo("Id_Regola_Ripartizione").LinkedElement = value
        End Set
    End Property

    Public Property LinkTipoPagamento As CCatalogo
        Get
            Return getCampo("Id_Tipo_Pagamento").LinkedElement
        End Get
        Set(value As CCatalogo)
            getCampo("Id_Tipo_Pagamento").LinkedElement = value
        End Set
    End Property

End Class
