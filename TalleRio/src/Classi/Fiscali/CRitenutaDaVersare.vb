''' <summary>
''' A withholding not yet (fully) paid with F24: the withholding registration of a supplier
''' invoice, its reference month and year, the amount still to pay and, when the registration
''' already has a payment movement not paid through an F24, that movement's date (the F24 must
''' carry it).
''' </summary>
Public Class CRitenutaDaVersare
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Ritenuta da versare"
        DescrizioneTabella = "Ritenute da versare"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Registrazione_RA", PerFieldType.ftInteger, GetType(CRegistrazioneContabile), "Registrazione ritenuta", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Fattura", PerFieldType.ftInteger, GetType(CFattura), "Fattura", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Registrazione_Fattura", PerFieldType.ftInteger, GetType(CRegistrazioneContabile), "Registrazione fattura", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Anno_Riferimento", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "Anno", Nothing, "")
            .CreaEAggiungiCampo("Mese_Riferimento", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "Mese", Nothing, "")
            .CreaEAggiungiCampo("Ritenuta_Da_Versare", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Da versare", Nothing, "")
            .CreaEAggiungiCampo("Data_Versamento_Forzata", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "Data versamento", Nothing, "")
        End With
    End Sub

    Public Property LinkRegistrazioneRA As CRegistrazioneContabile
        Get
            Return DirectCast(Me.getCampo("Id_Registrazione_RA"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRegistrazioneContabile)
            DirectCast(Me.getCampo("Id_Registrazione_RA"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkFattura As CFattura
        Get
            Return DirectCast(Me.getCampo("Id_Fattura"), CPerLinkField).LinkedElement
        End Get
        Set(value As CFattura)
            DirectCast(Me.getCampo("Id_Fattura"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkRegistrazioneFattura As CRegistrazioneContabile
        Get
            Return DirectCast(Me.getCampo("Id_Registrazione_Fattura"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRegistrazioneContabile)
            DirectCast(Me.getCampo("Id_Registrazione_Fattura"), CPerLinkField).LinkedElement = value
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

    Public Property AnnoRiferimento As Integer
        Get
            Return Me.getCampo("Anno_Riferimento").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Anno_Riferimento").AsInteger = value
        End Set
    End Property

    Public Property MeseRiferimento As Integer
        Get
            Return Me.getCampo("Mese_Riferimento").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Mese_Riferimento").AsInteger = value
        End Set
    End Property

    Public Property RitenutaDaVersare As Decimal
        Get
            Return Me.getCampo("Ritenuta_Da_Versare").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Ritenuta_Da_Versare").AsCurrency = value
        End Set
    End Property

    ''' <summary>Nothing (Date.MinValue) when the F24 takes the date chosen by the user.</summary>
    Public Property DataVersamentoForzata As Date
        Get
            Return Me.getCampo("Data_Versamento_Forzata").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Versamento_Forzata").AsDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' The tax code: 8948 for late charges (mora), else the supplier's withholding code.
    ''' </summary>
    Public Function GetCatalogoCodiceTributo() As CCatalogo
        If LinkRegistrazioneRA.TipoRitenutaAcconto = eTipoRitenutaAcconto.eTRA_Mora Then
            ' A late-charges registration bypasses the supplier entirely and takes the global
            ' CodiciTributoF24 entry whose Valore field is that code. LinkRegistrazioneRA is read
            ' without a check, so Id_Registrazione_RA must be set first. CaricaRitenute sets it on
            ' every row it adds.
            Return MainDB.TrovaCollezioneGlobale("CodiciTributoF24").TrovaIlPrimoDalValoreDelCampo("Valore", "8948")
        End If
        ' The supplier's code is reached through the invoice's registry record. When either link
        ' is unset the result is Nothing, and ApplicaSoglia then groups the row under an empty
        ' code.
        If AssignedAndSet(LinkFattura) AndAlso AssignedAndSet(LinkFattura.LinkAnagrafica) Then Return LinkFattura.LinkAnagrafica.LinkCodiceRitenutaAcconto
        Return Nothing
    End Function

    ''' <summary>
    ''' The due date: the 16th of the month after the reference month, moved to the next working
    ''' day.
    ''' </summary>
    Public Function GetDataScadenza() As Date
        ' Uses the stored reference month and year, not the registration date. CaricaRitenute has
        ' already replaced missing values with the date's year and month.
        Return CalcolaDataScadenza(AnnoRiferimento, MeseRiferimento)
    End Function

    Public Shared Function CalcolaDataScadenza(ByVal pAnno As Integer, ByVal pMese As Integer) As Date
        ' A non-positive year or a month outside 1 to 12 returns Date.MinValue instead of letting
        ' the Date constructor throw.
        If pAnno <= 0 OrElse pMese < 1 OrElse pMese > 12 Then Return Date.MinValue
        ' The 16th is built first and a month is added afterwards, which is valid because every
        ' month has a 16th. AddMonths rolls the year over, so month 12 of year Y gives the 16th of
        ' January of Y+1 before DATA_TrovaNonFestiva moves it.
        Return DATA_TrovaNonFestiva(New Date(pAnno, pMese, 16).AddMonths(1), True)
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The "00" format pads the month, so month 3 of year Y gives "03/Y". A supplier name is
        ' appended only when both the invoice and its registry record are linked.
        Dim lRit As String = Format(MeseRiferimento, "00") & "/" & AnnoRiferimento
        If AssignedAndSet(LinkFattura) AndAlso AssignedAndSet(LinkFattura.LinkAnagrafica) Then lRit &= " - " & LinkFattura.LinkAnagrafica.RagioneSociale
        Return lRit & " - " & FormattaValuta(RitenutaDaVersare, True)
    End Function
End Class
