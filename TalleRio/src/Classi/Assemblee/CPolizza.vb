''' <summary>
''' Una polizza assicurativa di un condominio: compagnia, numero, tipo, decorrenza, scadenza (in
''' agenda finché la polizza è attiva), premio e massimale, e gli indirizzi della filiale.
''' </summary>
Public Class CPolizza
    Inherits CPerElement

    ''' <summary>
    ''' Cache for the address details list. The Indirizzi getter fills it through
    ''' ElencoDettagli.Carica; the constructor does not.
    ''' </summary>
    Private fCollIndirizzi As CPerDetails

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "Polizze"
        Me.DescrizioneTabella = "Polizze assicurative dei condomini"
        Me.NomeSingolo = "Polizza"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        ' Marks the policy as managed in the agenda. AggiornaInAgenda below builds the expiry
        ' entry that the policy contributes.
        Me.GestisciAgenda = True
        With Me.ElencoCampi
            Dim vCampo As CPerField = .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, False)
            ' The condominium field is also added to ElencoChiediCampi. It is the only field added
            ' to that list in this constructor.
            Me.ElencoChiediCampi.Add(vCampo)
            .CreaEAggiungiCampoLinker("Id_Compagnia", PerFieldType.ftInteger, GetType(CAnagrafica), "Compagnia", 0, True)
            .CreaEAggiungiCampo("Numero", PerFieldType.ftString, 50, False, True, "", Nothing, "Numero polizza")
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "", Nothing, "Descrizione")
            ' Decorrenza and Scadenza have Nothing as their default. The code below treats a
            ' Scadenza equal to Date.MinValue as "no expiry".
            .CreaEAggiungiCampo("Data_Decorrenza", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "Decorrenza")
            .CreaEAggiungiCampo("Scadenza", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "Scadenza")
            .CreaEAggiungiCampo("Premio", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Premio annuo")
            .CreaEAggiungiCampo("Massimale", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Massimale")
            ' Attiva defaults to "S". AggiornaInAgenda marks the expiry entry completed whenever
            ' Attiva is False.
            .CreaEAggiungiCampo("Attiva", PerFieldType.ftStrBool, 1, False, False, "S", Nothing, "Attiva")
            .CreaEAggiungiCampo("Note", PerFieldType.ftString, -1, False, True, "", Nothing, "Note")
        End With
    End Sub

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vCollDettagli As CPerCollDetails
        Dim vListaJoins As CPerListaJoins
        ' The base details are loaded first, and the address list is added after them.
        MyBase.DoLoadDetails(vSender)
        vCollDettagli = DirectCast(vSender, CPerCollDetails)
        vListaJoins = New CPerListaJoins
        ' Addresses are matched through their Id_Oggetto column against this policy's Id.
        vListaJoins.Add(New CPerJoin("Id_Oggetto", Me.getCampo("Id")))
        vCollDettagli.AggiungiDettagli(0, 0, GetType(CIndirizzo), vListaJoins, "Indirizzi", False)
    End Sub

    ''' <summary>La scadenza della polizza in agenda, completata quando la polizza non è più attiva.</summary>
    Public Overrides Function AggiornaInAgenda(ByVal vSender As Object) As CPerCollection
        ' The collection is returned on every path, including the early return when there is no
        ' expiry.
        Dim vColl As New CPerCollection(True, Me, GestoreDb)
        ' CMSAgenda_Elemento items are loaded into the collection before the expiry is checked.
        ' Without an expiry, that loaded collection is returned unchanged.
        vColl.CaricaElementi(GetType(CMSAgenda_Elemento), , False, TipoCaricamentoFigli.Delegato)
        ' With no expiry date there is nothing to schedule, so no entry is built or added.
        If Me.Scadenza = Date.MinValue Then Return vColl

        ' The insurance agenda type (eTA_Assicurazioni) supplies the catalogue. The same catalogue
        ' is passed to both GetElementoInAgenda and Inizializza.
        Dim vCatalogo As CCatalogo = MainAgenda().GetCatalogoTipo(CMSGestoreAgenda.eTipoAgenda.eTA_Assicurazioni)
        Dim vScad As CMSAgenda_Elemento = GetElementoInAgenda(GetType(CMSAgenda_Elemento), vCatalogo)
        vScad.LinkCondominio = Me.LinkCondominio
        ' The entry is dated at the expiry and passes Date.MinValue as the second date. Its text
        ' is "Scadenza polizza " followed by the short description, which is the number and the
        ' company.
        vScad.Inizializza(Me, Me.Scadenza, Date.MinValue, "Scadenza polizza " & Me.CreaDescrizioneBreve(False), vCatalogo)
        ' The entry counts as completed exactly when the policy is not active. Deactivating the
        ' policy and running this again marks the deadline as done.
        vScad.Completato = Not Me.Attiva
        vColl.AggiungiNuovo(vScad)
        Return vColl
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vCompagnia As String = ""
        ' The company name is used only when the link is set; otherwise only the policy number
        ' remains.
        If AssignedAndSet(Me.LinkCompagnia) Then vCompagnia = Me.LinkCompagnia.RagioneSociale
        Return Txt_ConcatenaStringa(Me.Numero, vCompagnia, " - ")
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim vRet As String = Me.CreaDescrizioneBreve(vFromEditor)
        ' The condominium code goes first, when there is one. The short description follows it.
        If AssignedAndSet(Me.LinkCondominio) Then vRet = Txt_ConcatenaStringa(Me.LinkCondominio.Codice, vRet, " - ")
        ' The text "scad. " plus the formatted expiry is added only when Scadenza is not
        ' Date.MinValue. Example: code, then number and company, then "scad. " with the date, each
        ' joined by " - ".
        If Me.Scadenza <> Date.MinValue Then vRet = Txt_ConcatenaStringa(vRet, "scad. " & FormattaData(Me.Scadenza), " - ")
        Return vRet
    End Function

    Public ReadOnly Property Indirizzi As CPerDetails
        Get
            ' fCollIndirizzi is passed to ElencoDettagli.Carica before it is returned, so this
            ' getter relies on Carica filling it.
            Me.ElencoDettagli.Carica(fCollIndirizzi, GetType(CIndirizzo))
            Return fCollIndirizzi
        End Get
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCompagnia As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Compagnia"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Compagnia"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Numero As String
        Get
            Return Me.getCampo("Numero").AsString
        End Get
        Set(value As String)
            Me.getCampo("Numero").AsString = value
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return Me.getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property DataDecorrenza As Date
        Get
            Return Me.getCampo("Data_Decorrenza").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Decorrenza").AsDateTime = value
        End Set
    End Property

    Public Property Scadenza As Date
        Get
            Return Me.getCampo("Scadenza").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Scadenza").AsDateTime = value
        End Set
    End Property

    Public Property Premio As Decimal
        Get
            ' Premio and Massimale are currency fields, read and written as Decimal.
            Return Me.getCampo("Premio").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Premio").AsCurrency = value
        End Set
    End Property

    Public Property Massimale As Decimal
        Get
            Return Me.getCampo("Massimale").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Massimale").AsCurrency = value
        End Set
    End Property

    Public Property Attiva As Boolean
        Get
            Return Me.getCampo("Attiva").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Attiva").AsBoolean = value
        End Set
    End Property

    Public Property Note As String
        Get
            Return Me.getCampo("Note").AsString
        End Get
        Set(value As String)
            Me.getCampo("Note").AsString = value
        End Set
    End Property
End Class
