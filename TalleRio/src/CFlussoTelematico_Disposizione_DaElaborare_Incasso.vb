''' <summary>
''' Processing entries for collections, plus a separate record for a payment awaiting confirmation.
''' The Incasso entry links a CBarCodeRata and keeps an in-memory collection of CRata. It joins the
''' rates' group descriptions into a reference text, and for causal value ZT it builds its long
''' description from the barcode data. CPagamento_Da_Confermare links a payment and copies the
''' operation and value dates from a disposition when one is supplied.
''' </summary>
Public Class CFlussoTelematico_Disposizione_DaElaborare_Incasso
    Inherits CFlussoTelematico_Disposizione_DaElaborare

    ''' <summary>
    ''' Not registered as a field. It is created empty on first read, and again after being set to
    ''' Nothing, so RateDaIncassare never returns Nothing.
    ''' </summary>
    Private mRateDaIncassare As CPerCollection
    Sub New()
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Barcode_Rata", PerFieldType.ftInteger, GetType(CBarCodeRata))
    End Sub
    Public Overloads Property LinkBarcodeRata As CBarCodeRata
        Get
            Return CType(getCampo("Id_Barcode_Rata"), CPerLinkField).LinkedElement
        End Get
        Set(value As CBarCodeRata)
            CType(getCampo("Id_Barcode_Rata"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property RateDaIncassare As CPerCollection
        Get
            If mRateDaIncassare Is Nothing Then
                mRateDaIncassare = New CPerCollection(GetType(CRata))
            End If
            Return mRateDaIncassare
        End Get
        Set(value As CPerCollection)
            mRateDaIncassare = value
        End Set
    End Property
    ''' <summary>
    ''' Keeps each distinct long description of a rate's LinkGruppoRate_Scadenza once, in order of
    ''' first appearance, and joins them with CRLF. For example, rates in groups A, B, A give "A"
    ''' CRLF "B".
    ''' </summary>
    Public Function GetRiferimentoGruppiRate(pIncludiACapo As Boolean) As String
        Dim vCollRiferimenti As New List(Of String)
        Dim vRiferimento As String
        For Each vRata As CRata In RateDaIncassare
            vRiferimento = vRata.LinkGruppoRate_Scadenza.CreaDescrizioneLunga
            If Not vCollRiferimenti.Contains(vRiferimento) Then
                vCollRiferimenti.Add(vRiferimento)
            End If
        Next
        Return ListOf_CreaStringaSeparata(vCollRiferimenti, vbCrLf)

    End Function
    ''' <summary>
    ''' The text is built only when GetCatalogoCausaleCBI of the linked disposition has value "ZT".
    ''' It joins the RagioneSociale of the barcode's LinkAnagrafica and its rate description with "
    ''' - ", so LinkBarcodeRata and its LinkAnagrafica must be set. Any other causal falls back to
    ''' the base text, which comes from the linked disposition.
    ''' </summary>
    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        If LinkDisposizione.GetCatalogoCausaleCBI.Valore = "ZT" Then
            Dim vTXT As String
            vTXT = Me.LinkBarcodeRata.LinkAnagrafica.RagioneSociale
            vTXT = Txt_ConcatenaStringa(vTXT, Me.LinkBarcodeRata.GetDescrizioneRate(), " - ")
            Return vTXT
        Else
            Return MyBase.CreaDescrizioneLunga(vFromEditor)
        End If
    End Function


    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return MyBase.CreaDescrizioneBreve(vFromEditor)
    End Function

End Class


''' <summary>
''' Record for a payment awaiting confirmation: links the payment through Id_Pagamento and holds
''' Codice_Distinta_Pagamento plus operation and value dates that default to null.
''' </summary>
Public Class CPagamento_Da_Confermare
    Inherits CVirtualElement

    Public Overloads Property DataValuta As Date
        Get
            Return getCampo("Data_Valuta").GetControlValueValido
        End Get
        Set(value As Date)
            getCampo("Data_Valuta").AsDateTime = value
        End Set
    End Property

    Public Overloads Property DataOperazione As Date
        Get
            Return getCampo("Data_Operazione").GetControlValueValido
        End Get
        Set(value As Date)
            getCampo("Data_Operazione").AsDateTime = value
        End Set
    End Property
    Sub New()
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Pagamento", PerFieldType.ftInteger, GetType(CRegistrazioneContabile_Pagamento), , , True, , 0)
        ElencoCampi.CreaEAggiungiCampo("Codice_Distinta_Pagamento", PerFieldType.ftString, -1, , True, "")
        ElencoCampi.CreaEAggiungiCampo("Data_Operazione", PerFieldType.ftDateTime, , , True, "null")
        ElencoCampi.CreaEAggiungiCampo("Data_Valuta", PerFieldType.ftDateTime, , , True, "null")
    End Sub

    ''' <summary>
    ''' Always sets the payment link. The two dates are copied only when a disposition is passed,
    ''' with the value date taken through GetDataValuta(True). Without a disposition, the dates keep
    ''' their defaults.
    ''' </summary>
    Public Sub Inizializza(ByRef pPagamento As CRegistrazioneContabile_Pagamento, Optional ByRef pDisposizione As CFlussoTelematico_Disposizione = Nothing)

        Me.LinkPagamento = pPagamento
        If pDisposizione IsNot Nothing Then
            Me.DataOperazione = pDisposizione.GetDataOperazione
            Me.DataValuta = pDisposizione.GetDataValuta(True)
        End If
    End Sub

    Public Overloads Property LinkPagamento As CRegistrazioneContabile_Pagamento
        Get
            Return CType(getCampo("Id_Pagamento"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRegistrazioneContabile_Pagamento)
            CType(getCampo("Id_Pagamento"), CPerLinkField).LinkedElement = value
        End Set
    End Property
    Public Property CodiceDistintaPagamento As String
        Get
            Return getCampo("Codice_Distinta_Pagamento").AsString
        End Get
        Set(value As String)
            getCampo("Codice_Distinta_Pagamento").AsString = value
        End Set
    End Property
End Class
