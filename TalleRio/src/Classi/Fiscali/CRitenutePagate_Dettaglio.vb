''' <summary>
''' One withholding payment (a payment movement of a withholding registration) of a fiscal year,
''' with the F24 Erario line that paid it, if any.
''' </summary>
Public Class CRitenutePagate_Dettaglio
    Inherits CVirtualElement

    ''' <summary>
    ''' Registers the six stored fields. Every property below reads and writes them through getCampo
    ''' by these exact names, so a renamed field must be renamed in both places.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        With ElencoCampi
            ' Linker fields keep an integer id, and the Link properties reach the linked object
            ' through CPerLinkField.LinkedElement.
            .CreaEAggiungiCampoLinker("Id_Pagamento", PerFieldType.ftInteger, GetType(CRegistrazioneContabile_Pagamento), "Pagamento", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_F24_Erario", PerFieldType.ftInteger, GetType(CF24_Erario_Dettaglio), "Riga F24", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Importo", Nothing, "")
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "Data", Nothing, "")
            .CreaEAggiungiCampo("Versamento_In_Eccesso", PerFieldType.ftBoolean, 0, False, True, False, Nothing, "Versamento in eccesso", Nothing, "")
        End With
    End Sub

    Public Property LinkPagamento As CRegistrazioneContabile_Pagamento
        Get
            ' DirectCast throws if the field registered as Id_Pagamento is not a CPerLinkField, so
            ' it must stay registered with CreaEAggiungiCampoLinker.
            Return DirectCast(Me.getCampo("Id_Pagamento"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRegistrazioneContabile_Pagamento)
            DirectCast(Me.getCampo("Id_Pagamento"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>The F24 Erario line that paid this movement; Nothing when none.</summary>
    Public Property LinkF24Erario As CF24_Erario_Dettaglio
        Get
            ' The same casting rule applies here: Id_F24_Erario must stay a linker field.
            Return DirectCast(Me.getCampo("Id_F24_Erario"), CPerLinkField).LinkedElement
        End Get
        Set(value As CF24_Erario_Dettaglio)
            DirectCast(Me.getCampo("Id_F24_Erario"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Importo As Decimal
        Get
            ' The amount is stored in the currency-typed field and exchanged as Decimal.
            Return Me.getCampo("Importo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo").AsCurrency = value
        End Set
    End Property

    Public Property Data As Date
        Get
            ' The date is read from and written to the date-time field registered as Data.
            Return Me.getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data").AsDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' The payment paid more withholding than was due (recorded on the movement as
    ''' "VersamentoRitAccInEccesso" in its SysUtils).
    ''' </summary>
    Public Property VersamentoInEccesso As Boolean
        Get
            ' This getter and the setter below read and write the Boolean field
            ' Versamento_In_Eccesso.
            Return Me.getCampo("Versamento_In_Eccesso").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Versamento_In_Eccesso").AsBoolean = value
        End Set
    End Property

    Public Function HaF24() As Boolean
        ' Tests the raw stored id instead of going through LinkF24Erario. A stored 0 counts as no
        ' F24 line, and any other id counts as one.
        Return Me.getCampo("Id_F24_Erario").AsInteger <> 0
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Joins the date in Italian format and the currency-formatted amount with " - ", so the
        ' date always comes first and the amount second.
        Return FormattaData(Data, eTipoFormatoData.eTFD_Italiano) & " - " & FormattaValuta(Importo, True)
    End Function
End Class
