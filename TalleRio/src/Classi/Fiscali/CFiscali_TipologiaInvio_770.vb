''' <summary>
''' Send type of a 770 model, with the credit figures of its SX frame: the previous year's credit,
''' the credit used in F24 (codes 6782 and 1628), the credit asked back and the payments in excess.
''' </summary>
Public Class CFiscali_TipologiaInvio_770
    Inherits CFiscali_TipologiaInvio

    Public Sub New()
        MyBase.New()
        ElencoCampi.CreaEAggiungiCampo("Credito_Anno_Precedente", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Credito dell'anno precedente", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Credito_Usato_F24_6782", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Credito usato in F24 (6782)", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Credito_Usato_F24_1628", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Credito usato in F24 (1628)", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Credito_Chiesto_Come_Rimborso", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Credito chiesto a rimborso", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Versamenti_In_Eccesso", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Versamenti in eccesso", Nothing, "")
    End Sub

    Public Property CreditoAnnoPrecedente As Decimal
        Get
            Return Me.getCampo("Credito_Anno_Precedente").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Credito_Anno_Precedente").AsCurrency = value
        End Set
    End Property

    Public Property CreditoUsatoInF24_6782 As Decimal
        Get
            Return Me.getCampo("Credito_Usato_F24_6782").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Credito_Usato_F24_6782").AsCurrency = value
        End Set
    End Property

    Public Property CreditoUsatoInF24_1628 As Decimal
        Get
            Return Me.getCampo("Credito_Usato_F24_1628").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Credito_Usato_F24_1628").AsCurrency = value
        End Set
    End Property

    Public Property CreditoChiestoComeRimborso As Decimal
        Get
            Return Me.getCampo("Credito_Chiesto_Come_Rimborso").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Credito_Chiesto_Come_Rimborso").AsCurrency = value
        End Set
    End Property

    Public Property VersamentiInEccesso As Decimal
        Get
            Return Me.getCampo("Versamenti_In_Eccesso").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Versamenti_In_Eccesso").AsCurrency = value
        End Set
    End Property

    ''' <summary>
    ''' Credit left to offset: previous credit plus payments in excess, less what was used in F24
    ''' and what is asked back (below zero when more was used than there was: the check reports it).
    ''' </summary>
    Public Function GetTotaleCreditoDaCompensare() As Decimal
        Return CreditoAnnoPrecedente + VersamentiInEccesso - CreditoUsatoInF24_6782 - CreditoUsatoInF24_1628 - CreditoChiestoComeRimborso
    End Function
End Class
