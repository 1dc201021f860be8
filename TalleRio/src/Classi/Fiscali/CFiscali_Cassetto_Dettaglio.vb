''' <summary>
''' One row of a tax-drawer (cassetto fiscale) file: an F24 line paid or offset, with its tax code,
''' reference month and year and payment date.
''' </summary>
Public Class CFiscali_Cassetto_Dettaglio
    Inherits CVirtualElement

    ''' <summary>
    ''' Registers the stored fields of a tax-drawer row. The names given here are the keys that the
    ''' properties below pass to getCampo, so a renamed field must be renamed in both places. The
    ''' two linker fields tie the row to its CFiscali_Cassetto and to an entry of the
    ''' "CodiciTributoF24" catalogue.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeSingolo = "Versamento del cassetto fiscale"
        DescrizioneTabella = "Versamenti del cassetto fiscale"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Cassetto", PerFieldType.ftInteger, GetType(CFiscali_Cassetto), "", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Codice_Tributo", PerFieldType.ftInteger, GetType(CCatalogo), "Codice tributo", 0, True, False, 0, "CodiciTributoF24", Nothing)
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "Data versamento", Nothing, "")
            .CreaEAggiungiCampo("Anno", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "Anno", Nothing, "")
            .CreaEAggiungiCampo("Mese", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "Mese", Nothing, "")
            .CreaEAggiungiCampo("Importo_Versato", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Importo versato", Nothing, "")
            .CreaEAggiungiCampo("Importo_Compensato", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Importo compensato", Nothing, "")
        End With
    End Sub

    Public Property LinkCodiceTributo As CCatalogo
        Get
            ' Reads the linked catalogue entry through the link field; CreaDescrizioneBreve checks
            ' it with AssignedAndSet before use and does not assume a code is linked.
            Return DirectCast(getCampo("Id_Codice_Tributo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Codice_Tributo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Data As Date
        Get
            Return getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data").AsDateTime = value
        End Set
    End Property

    Public Property Anno As Integer
        Get
            Return getCampo("Anno").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Anno").AsInteger = value
        End Set
    End Property

    Public Property Mese As Integer
        Get
            Return getCampo("Mese").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Mese").AsInteger = value
        End Set
    End Property

    Public Property ImportoVersato As Decimal
        Get
            ' The paid amount and the offset amount are stored in two separate currency fields, so
            ' one F24 line can carry both.
            Return getCampo("Importo_Versato").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Versato").AsCurrency = value
        End Set
    End Property

    Public Property ImportoCompensato As Decimal
        Get
            Return getCampo("Importo_Compensato").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Compensato").AsCurrency = value
        End Set
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lCodice As String = ""
        ' When no tax code is linked, lCodice stays empty and the description still builds,
        ' reading "tributo " followed by nothing.
        If AssignedAndSet(LinkCodiceTributo) Then lCodice = LinkCodiceTributo.Valore
        ' Format(Mese, "00") pads the month to two digits, so month 3 shows as "03" and month 11
        ' as "11". The year is appended as it stands, and the date is written in the Italian
        ' format.
        Return FormattaData(Data, eTipoFormatoData.eTFD_Italiano) & " - tributo " & lCodice & " - " & Format(Mese, "00") & "/" & Anno
    End Function
End Class
