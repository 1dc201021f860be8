''' <summary>
''' An F24 tax payment form of a condominium: the bank account it is paid from, the payment date
''' and its Erario lines (CF24_Erario_Dettaglio). The amount paid is the sum of the lines paid
''' less the credits offset on them.
''' </summary>
Public Class CF24
    Inherits CPerElement

    ''' <summary>
    ''' Filled on demand by ElencoDettagli.Carica in Erario, from the detail registered in
    ''' DoLoadDetails.
    ''' </summary>
    Private fCollErario As CPerDetails

    ''' <summary>
    ''' The forms are rows of table F24, numbered by sequence SeqF24.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeTabella = "F24"
        DescrizioneTabella = "Modelli F24"
        NomeSingolo = "Modello F24"
        NomeSequence = "Seq" & NomeTabella

        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "", 0, False, False, 0, "", Nothing)
            ' The bridge between condominium and bank account, i.e. the account the form is paid
            ' from.
            .CreaEAggiungiCampoLinker("Id_Ponte_CC", PerFieldType.ftInteger, GetType(CPonteCondominioConto), "", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Amministratore", PerFieldType.ftInteger, GetType(CAmministratore), "", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Filiale", PerFieldType.ftInteger, GetType(CFiliale), "", 0, True, False, 0, "", Nothing)
            ' The payment order of the bank flow. It stays empty until a flow pays this form.
            .CreaEAggiungiCampoLinker("Id_Disposizione_Pagamento", PerFieldType.ftInteger, GetType(CFlussoTelematico_Disposizione), "", 0, True, False, 0, "", Nothing)
            ' The default is "null"; CreaDescrizioneBreve treats Date.MinValue as "no payment
            ' date".
            .CreaEAggiungiCampo("Data_Versamento", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
            ' One-character flag with default "N", so a new form is unconfirmed.
            .CreaEAggiungiCampo("Confermato", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        End With
    End Sub

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        ' The base class registers its details first, then the Erario lines are added.
        MyBase.DoLoadDetails(vSender)

        Dim lJoins As New CPerListaJoins
        ' The Erario lines are the rows whose Id_F24 equals this form's Id. A form that is not yet
        ' saved therefore has none to load.
        lJoins.Add(New CPerJoin("Id_F24", Me.getCampo("Id")))
        ' The detail is registered under the name "Erario"; Erario() loads it into fCollErario by
        ' type.
        CType(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CF24_Erario_Dettaglio), lJoins, "Erario")
    End Sub

    Public Function Erario() As CPerDetails
        ' Loads the lines on first use and returns the same details afterwards.
        ElencoDettagli.Carica(fCollErario, GetType(CF24_Erario_Dettaglio))
        Return fCollErario
    End Function

    ''' <summary>
    ''' The Erario lines with the same tax code, reference year and month and group form one line
    ''' of the printed form; the result has one element (the first line) for each of them.
    ''' </summary>
    Public Function GetErarioRaggruppato() As CPerCollection
        ' The result is a separate collection. Lines repeated under a key already seen are left
        ' out of it.
        Dim lRit As New CPerCollection(GetType(CF24_Erario_Dettaglio))
        Dim lChiavi As New List(Of String)

        ' Only the valid lines are grouped; the same filter is used by GetImportoVersato, so both
        ' work on one set of lines.
        For Each lRiga As CF24_Erario_Dettaglio In Erario.Validi(True)
            Dim lChiave As String = lRiga.GetChiaveRaggruppamento
            If Not lChiavi.Contains(lChiave) Then
                lChiavi.Add(lChiave)
                lRit.AggiungiNuovo(lRiga)
            End If
        Next
        Return lRit
    End Function

    ''' <summary>
    ''' Amount paid with the form: lines paid less credits offset.
    ''' </summary>
    Public Function GetImportoVersato() As Decimal
        Dim lRit As Decimal = 0
        For Each lRiga As CF24_Erario_Dettaglio In Erario.Validi(True)
            ' Each line adds its net amount. A line paying 500.00 with 200.00 offset, plus one
            ' paying 100.00 with nothing offset, gives 400.00. Offsets larger than payments can
            ' make the result negative.
            lRit += lRiga.ImportoVersato - lRiga.ImportoCompensato
        Next
        Return lRit
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lRit As String = ""
        ' Without a condominium the description starts empty.
        If AssignedAndSet(LinkCondominio) Then lRit = LinkCondominio.SysDescrizioneBreve
        ' The payment date is appended after "del" only when it is set, separated by a space.
        If DataVersamento <> Date.MinValue Then lRit = Txt_ConcatenaStringa(lRit, "del " & FormattaData(DataVersamento, eTipoFormatoData.eTFD_Italiano), " ", False)
        Return lRit
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' The long description adds the net amount paid, after " - ", to the short description.
        Return Txt_ConcatenaStringa(CreaDescrizioneBreve(vFromEditor), FormattaValuta(GetImportoVersato, True, 0, " "), " - ", False)
    End Function

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkPonteCC As CPonteCondominioConto
        Get
            Return DirectCast(Me.getCampo("Id_Ponte_CC"), CPerLinkField).LinkedElement
        End Get
        Set(value As CPonteCondominioConto)
            DirectCast(Me.getCampo("Id_Ponte_CC"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkAmministratore As CAmministratore
        Get
            Return DirectCast(Me.getCampo("Id_Amministratore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAmministratore)
            DirectCast(Me.getCampo("Id_Amministratore"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkFiliale As CFiliale
        Get
            Return DirectCast(Me.getCampo("Id_Filiale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CFiliale)
            DirectCast(Me.getCampo("Id_Filiale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' The payment order (bank flow) that pays this form; Nothing until a flow is made.
    ''' </summary>
    Public Property DisposizionePagamento As CFlussoTelematico_Disposizione
        Get
            Return DirectCast(Me.getCampo("Id_Disposizione_Pagamento"), CPerLinkField).LinkedElement
        End Get
        Set(value As CFlussoTelematico_Disposizione)
            DirectCast(Me.getCampo("Id_Disposizione_Pagamento"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property DataVersamento As Date
        Get
            Return Me.getCampo("Data_Versamento").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Versamento").AsDateTime = value
        End Set
    End Property

    Public Property Confermato As Boolean
        Get
            Return Me.getCampo("Confermato").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Confermato").AsBoolean = value
        End Set
    End Property
End Class
