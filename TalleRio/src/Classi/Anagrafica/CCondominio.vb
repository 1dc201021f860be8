''' <summary>
''' Il condominio amministrato: dati fiscali, rappresentanti fiscali per i modelli, edifici, esercizi,
''' conti correnti, fornitori, contatori e indirizzi.
''' </summary>
Public Class CCondominio
    Inherits CPerElement

    ''' <summary>
    ''' These detail collections are filled on first read by the matching read-only properties, from
    ''' the details registered in DoLoadDetails. They stay Nothing until then.
    ''' </summary>
    Private fCollEdifici As CPerDetails
    Private fCollEsercizi As CPerDetails
    Private fCollFornitori As CPerDetails
    Private fCollPontiContiCorrenti As CPerDetails
    Private fCollContatori As CPerDetails
    Private fCollIndirizzi As CPerDetails
    Private fCollAltriResponsabiliPrivacy As CPerDetails
    ''' <summary>
    ''' Caches the result of UnitàImmobiliari. It is Nothing until the first call and is rebuilt
    ''' only when that method gets pRicarica = True.
    ''' </summary>
    Private fCollUnitàImmobiliari As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeTabella = "Condomini"
        DescrizioneTabella = "Condomini"
        NomeSingolo = "Condominio"
        NomeSequence = "Seq" & NomeTabella

        ' Codice and Nome together make the short description "Codice - Nome". Nome is the
        ' descriptive field, and VerificaElemento requires it.
        ElencoCampi.CreaEAggiungiCampo("Codice", PerFieldType.ftString, 20, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Nome", PerFieldType.ftString, 250, False, False, "", Nothing, "", Nothing, "").CampoDescrittivo = True
        ' The type links to a catalogue entry limited to the TipiDicitura list.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo", 0, True, False, 0, "TipiDicitura", "")
        ' CF is validated by VerificaElemento. It is also the key GetSchedaAnagrafica uses to find
        ' the matching person record, and the fallback of GetCodiceAziendaBP.
        ElencoCampi.CreaEAggiungiCampo("CF", PerFieldType.ftString, 40, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("PIva", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Data_Costituzione", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "", Nothing, "")
        ' The flags are stored as one-character strings. A new condominium starts with Attivo "S"
        ' and Ceduto "N", so it passes the Attivo = 'S' / Ceduto <> 'S' filter of the CCondomini
        ' search.
        ElencoCampi.CreaEAggiungiCampo("Attivo", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Ceduto", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Online", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ' This link to the studio record is filled by VerificaElemento with the installation's
        ' studio when it is left empty.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica_Licenza", PerFieldType.ftInteger, GetType(CAnagraficaStudio), "Studio", 0, True, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Esercizio_Previsto", PerFieldType.ftInteger, GetType(CEsercizio), "Esercizio previsto", 0, True, False, 0, "", "")
        ' There are four separate fiscal representatives. The general one is the PEC fallback in
        ' GetPEC, and the CCondomini search filters on either it or the 770 one, depending on the
        ' type of representative chosen.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Rappresentante_Fiscale", PerFieldType.ftInteger, GetType(CAmministratore), "Rappresentante fiscale", 0, True, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Rappresentante_Fiscale_770", PerFieldType.ftInteger, GetType(CAmministratore), "Rappresentante fiscale 770", 0, True, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Rappresentante_Fiscale_AC", PerFieldType.ftInteger, GetType(CAmministratore), "Rappresentante fiscale quadro AC", 0, True, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Rappresentante_Fiscale_SDS", PerFieldType.ftInteger, GetType(CAmministratore), "Rappresentante fiscale studi di settore", 0, True, False, 0, "", "")
        ' Of the three return flags only Abilita_770 starts enabled; AC and the sector studies
        ' default to "N".
        ElencoCampi.CreaEAggiungiCampo("Abilita_AC", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Abilita_Studi_Di_Settore", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Abilita_770", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("CF_Intermediario_770", PerFieldType.ftString, 40, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("CF_Altro_Intermediario_770", PerFieldType.ftString, 40, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("CF_IntermediarioCIR", PerFieldType.ftString, 40, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("CF_IntermediarioCLPC", PerFieldType.ftString, 40, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Responsabile_Privacy", PerFieldType.ftInteger, GetType(CAnagrafica), "Responsabile privacy", 0, True, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampo("Dicitura_Informativa_Privacy", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
        ' The length of this code follows the database's MaxStringLength rather than a fixed
        ' number.
        ElencoCampi.CreaEAggiungiCampo("Codice_TPhone", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Link_Vmeet", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Annotazioni", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Natura_Giuridica", PerFieldType.ftString, 10, False, True, "51", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Codice_Attivita", PerFieldType.ftString, 10, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Sezione", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Mappale", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
    End Sub

    ''' <summary>
    ''' Tells the online parser to treat this record as a condominium.
    ''' </summary>
    Public Overrides Function GetParserGeCoOnline() As eGecoonline_TipoDatoParser
        Return eGecoonline_TipoDatoParser.Condominio
    End Function

#Region "Campi"

    Public Property Codice As String
        Get
            Return getCampo("Codice").AsString
        End Get
        Set(value As String)
            getCampo("Codice").AsString = value
        End Set
    End Property

    Public Property Nome As String
        Get
            Return getCampo("Nome").AsString
        End Get
        Set(value As String)
            getCampo("Nome").AsString = value
        End Set
    End Property

    Public Property CodiceFiscale As String
        Get
            Return getCampo("CF").AsString
        End Get
        Set(value As String)
            getCampo("CF").AsString = value
        End Set
    End Property

    Public Property PartitaIva As String
        Get
            Return getCampo("PIva").AsString
        End Get
        Set(value As String)
            getCampo("PIva").AsString = value
        End Set
    End Property

    Public Property DataCostituzione As Date
        Get
            Return getCampo("Data_Costituzione").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Costituzione").AsDateTime = value
        End Set
    End Property

    Public Property Attivo As Boolean
        Get
            Return getCampo("Attivo").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Attivo").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Un condominio ceduto ad altro amministratore resta in archivio ma non si gestisce più.
    ''' </summary>
    Public Property Ceduto As Boolean
        Get
            Return getCampo("Ceduto").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Ceduto").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Vero quando il sito condominiale del condominio è in uso.
    ''' </summary>
    Public Property Online As Boolean
        Get
            Return getCampo("Online").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Online").AsBoolean = value
        End Set
    End Property

    Public Property AbilitaAC As Boolean
        Get
            Return getCampo("Abilita_AC").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Abilita_AC").AsBoolean = value
        End Set
    End Property

    Public Property AbilitaStudiDiSettore As Boolean
        Get
            Return getCampo("Abilita_Studi_Di_Settore").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Abilita_Studi_Di_Settore").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Il condominio presenta il modello 770.
    ''' </summary>
    Public Property Abilita770 As Boolean
        Get
            Return getCampo("Abilita_770").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Abilita_770").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Il codice fiscale dell'intermediario che invia la parte del 770 relativa ai dipendenti, quando
    ''' non è lo stesso della parte del condominio.
    ''' </summary>
    Public Property CodiceFiscaleAltroIntermediario770 As String
        Get
            Return getCampo("CF_Altro_Intermediario_770").AsString
        End Get
        Set(value As String)
            getCampo("CF_Altro_Intermediario_770").AsString = value
        End Set
    End Property

    Public Property CodiceFiscaleIntermediario770 As String
        Get
            Return getCampo("CF_Intermediario_770").AsString
        End Get
        Set(value As String)
            getCampo("CF_Intermediario_770").AsString = value
        End Set
    End Property

    Public Property CodicefiscaleIntermediarioCIR As String
        Get
            Return getCampo("CF_IntermediarioCIR").AsString
        End Get
        Set(value As String)
            getCampo("CF_IntermediarioCIR").AsString = value
        End Set
    End Property

    Public Property CodicefiscaleIntermediarioCLPC As String
        Get
            Return getCampo("CF_IntermediarioCLPC").AsString
        End Get
        Set(value As String)
            getCampo("CF_IntermediarioCLPC").AsString = value
        End Set
    End Property

    Public Property DicituraInformativaPrivacy As String
        Get
            Return getCampo("Dicitura_Informativa_Privacy").AsString
        End Get
        Set(value As String)
            getCampo("Dicitura_Informativa_Privacy").AsString = value
        End Set
    End Property

    Public Property CodiceTPhone As String
        Get
            Return getCampo("Codice_TPhone").AsString
        End Get
        Set(value As String)
            getCampo("Codice_TPhone").AsString = value
        End Set
    End Property

    Public Property LinkVmeet As String
        Get
            Return getCampo("Link_Vmeet").AsString
        End Get
        Set(value As String)
            getCampo("Link_Vmeet").AsString = value
        End Set
    End Property

    Public Property Annotazioni As String
        Get
            Return getCampo("Annotazioni").AsString
        End Get
        Set(value As String)
            getCampo("Annotazioni").AsString = value
        End Set
    End Property

    Public Property LinkTipo As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Tipo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Tipo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkAnagraficaStudio As CAnagraficaStudio
        Get
            Return DirectCast(getCampo("Id_Anagrafica_Licenza"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagraficaStudio)
            DirectCast(getCampo("Id_Anagrafica_Licenza"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkEsercizioPrevisto As CEsercizio
        Get
            Return DirectCast(getCampo("Id_Esercizio_Previsto"), CPerLinkField).LinkedElement
        End Get
        Set(value As CEsercizio)
            DirectCast(getCampo("Id_Esercizio_Previsto"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' GetPEC reads this representative's person record only when the privacy manager has no
    ''' certified e-mail.
    ''' </summary>
    Public Property LinkRappresentanteFiscale As CAmministratore
        Get
            Return DirectCast(getCampo("Id_Rappresentante_Fiscale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAmministratore)
            DirectCast(getCampo("Id_Rappresentante_Fiscale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkRappresentanteFiscale770 As CAmministratore
        Get
            Return DirectCast(getCampo("Id_Rappresentante_Fiscale_770"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAmministratore)
            DirectCast(getCampo("Id_Rappresentante_Fiscale_770"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkRappresentanteFiscaleAC As CAmministratore
        Get
            Return DirectCast(getCampo("Id_Rappresentante_Fiscale_AC"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAmministratore)
            DirectCast(getCampo("Id_Rappresentante_Fiscale_AC"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkRappresentanteFiscaleStudiDiSettore As CAmministratore
        Get
            Return DirectCast(getCampo("Id_Rappresentante_Fiscale_SDS"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAmministratore)
            DirectCast(getCampo("Id_Rappresentante_Fiscale_SDS"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' The privacy manager is the first place GetPEC looks for a certified e-mail.
    ''' </summary>
    Public Property LinkResponsabilePrivacy As CAnagrafica
        Get
            Return DirectCast(getCampo("Id_Responsabile_Privacy"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(getCampo("Id_Responsabile_Privacy"), CPerLinkField).LinkedElement = value
        End Set
    End Property

#End Region

#Region "Dettagli"

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vColl As CPerCollDetails
        Dim vJoins As CPerListaJoins
        Dim vDett As CPerDetails

        ' The base details are registered first, then each child list is joined to this record's
        ' Id through its Id_Condominio column.
        MyBase.DoLoadDetails(vSender)
        vColl = DirectCast(vSender, CPerCollDetails)

        ' Every detail gets a fresh join list of its own; none is shared between two
        ' AggiungiDettagli calls.
        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Condominio", getCampo("Id")))
        vDett = vColl.AggiungiDettagli(0, 0, GetType(CEdificio), vJoins, "Edifici")
        ' Buildings are ordered by Posizione, which UnitàImmobiliari also uses as its first sort
        ' key.
        vDett.ListaOrdinamenti.Add("Posizione")

        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Condominio", getCampo("Id")))
        vDett = vColl.AggiungiDettagli(0, 0, GetType(CEsercizio), vJoins, "Esercizi")
        ' Fiscal years are ordered by Data_Inizio, which is why GetEsercizi returns them in start
        ' order. The detail is also marked NonEliminare.
        vDett.ListaOrdinamenti.Add("Data_Inizio")
        vDett.NonEliminare = True

        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Condominio", getCampo("Id")))
        ' These are bridge rows, not accounts. Each carries its own Attivo flag and a LinkConto,
        ' which the three account methods read.
        vDett = vColl.AggiungiDettagli(0, 0, GetType(CPonteCondominioConto), vJoins, "Conti correnti")

        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Condominio", getCampo("Id")))
        vColl.AggiungiDettagli(0, 0, GetType(CFornitoreCondominio), vJoins, "Fornitori")

        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Condominio", getCampo("Id")))
        vColl.AggiungiDettagli(0, 0, GetType(CContatore), vJoins, "Contatori")

        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Condominio", getCampo("Id")))
        vColl.AggiungiDettagli(0, 0, GetType(CAltriResponsabiliPrivacyCondominio), vJoins, "Altri responsabili privacy")

        ' Addresses are joined on Id_Oggetto, as for the people.
        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Oggetto", getCampo("Id")))
        vColl.AggiungiDettagli(0, 0, GetType(CIndirizzo), vJoins, "Indirizzi")
    End Sub

    Public ReadOnly Property Edifici As CPerDetails
        Get
            ' Each accessor in this region fills its private field from the detail of the given
            ' type before returning it. Callers must use the property; the field alone may still
            ' be Nothing.
            ElencoDettagli.Carica(fCollEdifici, GetType(CEdificio))
            Return fCollEdifici
        End Get
    End Property

    Public ReadOnly Property Esercizi As CPerDetails
        Get
            ElencoDettagli.Carica(fCollEsercizi, GetType(CEsercizio))
            Return fCollEsercizi
        End Get
    End Property

    Public ReadOnly Property PontiContiCorrenti As CPerDetails
        Get
            ElencoDettagli.Carica(fCollPontiContiCorrenti, GetType(CPonteCondominioConto))
            Return fCollPontiContiCorrenti
        End Get
    End Property

    Public ReadOnly Property Fornitori As CPerDetails
        Get
            ElencoDettagli.Carica(fCollFornitori, GetType(CFornitoreCondominio))
            Return fCollFornitori
        End Get
    End Property

    Public ReadOnly Property Contatori As CPerDetails
        Get
            ElencoDettagli.Carica(fCollContatori, GetType(CContatore))
            Return fCollContatori
        End Get
    End Property

    Public ReadOnly Property AltriResponsabiliPrivacy As CPerDetails
        Get
            ElencoDettagli.Carica(fCollAltriResponsabiliPrivacy, GetType(CAltriResponsabiliPrivacyCondominio))
            Return fCollAltriResponsabiliPrivacy
        End Get
    End Property

    Public ReadOnly Property Indirizzi As CPerDetails
        Get
            ' For a saved condominium the list is returned as loaded, even when empty. Only Id = 0
            ' gets the blank address, and because Count is then 1, a later read does not add a
            ' second one.
            ElencoDettagli.Carica(fCollIndirizzi, GetType(CIndirizzo))
            ' A new condominium is born with its address: the importers fill Indirizzi(0) of a New CCondominio.
            If Id = 0 AndAlso fCollIndirizzi.Count = 0 Then fCollIndirizzi.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
            Return fCollIndirizzi
        End Get
    End Property

    ''' <summary>
    ''' Le unità immobiliari di tutte le scale di tutti gli edifici del condominio, in ordine di edificio,
    ''' scala e posizione. La collezione è tenuta finché pRicarica non chiede di rileggerla.
    ''' </summary>
    Public Function UnitàImmobiliari(Optional ByVal pRicarica As Boolean = False) As CPerCollection
        ' The collection is rebuilt only when nothing is cached or pRicarica is True. Otherwise
        ' the earlier result is returned, even if buildings, stairs or units have changed since.
        If fCollUnitàImmobiliari Is Nothing OrElse pRicarica Then
            fCollUnitàImmobiliari = New CPerCollection(True, Me, GestoreDb)
            fCollUnitàImmobiliari.CaricaElementi(GetType(CUnitàImmobiliare), "Unità immobiliari", False, TipoCaricamentoFigli.Delegato, GestoreDb)
            ' The result limit is switched off, so every unit of the condominium is returned
            ' however many there are.
            fCollUnitàImmobiliari.LimitaRecordRisultati = False
            ' These conditions chain unit to stair and stair to building by comparing columns with
            ' column names. The last condition ties the building to this condominium's Id as a
            ' literal number.
            fCollUnitàImmobiliari.ListaCondizioni.AggiungiFiltro("Scale", "Id", " = ", "UnitaImmobiliari.Id_Scala")
            fCollUnitàImmobiliari.ListaCondizioni.AggiungiFiltro("Edifici", "Id", " = ", "Scale.Id_Edificio")
            fCollUnitàImmobiliari.ListaCondizioni.AggiungiFiltro("Edifici", "Id_Condominio", " = ", CStr(Id))
            ' The sort runs building, then stair, then unit position. For example, every unit of
            ' the building in position 1 comes before any unit of the building in position 2,
            ' whatever the unit positions are.
            fCollUnitàImmobiliari.ListaOrdinamenti.Add("Edifici.Posizione")
            fCollUnitàImmobiliari.ListaOrdinamenti.Add("Scale.Posizione")
            fCollUnitàImmobiliari.ListaOrdinamenti.Add("UnitaImmobiliari.Posizione")
            fCollUnitàImmobiliari.Carica()
        End If
        Return fCollUnitàImmobiliari
    End Function

    ''' <summary>
    ''' Gli esercizi del condominio: solo quelli attivi (aperti) se pSoloAttivi, che finiscono non prima
    ''' di pDallaData (Date.MinValue = tutti) e, se pConto è dato, che usano quel conto (con
    ''' pSoloContoAttivo solo se il conto vi è attivo). In ordine di inizio.
    ''' </summary>
    Public Function GetEsercizi(ByVal pSoloAttivi As Boolean, ByVal pSoloContoAttivo As Boolean, ByVal pDallaData As Date,
                                Optional ByVal pConto As CContoCorrente = Nothing) As CPerCollection
        ' The returned collection only gathers existing CEsercizio objects taken from Esercizi; it
        ' is never loaded from the database itself.
        Dim vRet As New CPerCollection(GetType(CEsercizio), Me, GestoreDb)

        ' This walks the valid fiscal years of the Esercizi detail, which are already ordered by
        ' Data_Inizio, so the output keeps that order.
        For Each vEs As CEsercizio In Esercizi.Validi(True)
            ' With pSoloAttivi False, closed years are kept as well.
            If pSoloAttivi AndAlso Not vEs.Attivo Then Continue For
            ' An open year (DataFine = Date.MinValue) always passes. A year ending before
            ' pDallaData is skipped, while one ending exactly on that date is kept because the
            ' test is strictly less-than.
            If pDallaData <> Date.MinValue AndAlso vEs.DataFine <> Date.MinValue AndAlso vEs.DataFine < pDallaData Then Continue For
            ' Without pConto no account filter applies, and every year that survived the earlier
            ' tests is added.
            If AssignedAndSet(pConto) Then
                Dim vUsaConto As Boolean = False
                For Each vPonte As CPonteEsercizioConto In vEs.ContiEsercizio
                    ' The match goes from the year's account bridge to the condominium account to
                    ' the account's Id, skipping any unassigned link. With pSoloContoAttivo set,
                    ' that bridge row's Attivo must also be true.
                    If AssignedAndSet(vPonte.LinkContoCondominio) AndAlso AssignedAndSet(vPonte.LinkContoCondominio.LinkConto) AndAlso
                       vPonte.LinkContoCondominio.LinkConto.Id = pConto.Id AndAlso (Not pSoloContoAttivo OrElse vPonte.Attivo) Then
                        vUsaConto = True
                        Exit For
                    End If
                Next
                ' A year with no matching bridge row is left out.
                If Not vUsaConto Then Continue For
            End If
            vRet.AggiungiNuovo(vEs)
        Next
        Return vRet
    End Function

#End Region

#Region "Conti correnti"

    ''' <summary>
    ''' I conti correnti del condominio (solo quelli attivi se pSoloAttivi), eventualmente ristretti ai
    ''' tipi di banca indicati (catalogo TipiBanca).
    ''' </summary>
    Public Function GetCContiCorrenti(ByVal pSoloAttivi As Boolean, Optional ByVal pTipiBanca As CPerCollection = Nothing) As CPerCollection
        Dim vRet As New CPerCollection(GetType(CContoCorrente), Me, GestoreDb)
        Dim vConto As CContoCorrente

        ' Inactive bridge rows are skipped only when pSoloAttivi is True, and rows without a
        ' linked account are always skipped.
        For Each vPonte As CPonteCondominioConto In PontiContiCorrenti.Validi
            If Not pSoloAttivi OrElse vPonte.Attivo Then
                vConto = vPonte.LinkConto
                If AssignedAndSet(vConto) Then
                    ' pTipiBanca = Nothing means no type filter. Otherwise the account's bank
                    ' type, reached through branch and bank, must be among the ids in pTipiBanca.
                    If pTipiBanca Is Nothing OrElse pTipiBanca.TrovaConId(vConto.LinkFiliale.LinkBanca.LinkTipo.Id) IsNot Nothing Then
                        vRet.AggiungiNuovo(vConto)
                    End If
                End If
            End If
        Next
        Return vRet
    End Function

    ''' <summary>
    ''' Il conto del condominio con questi ABI, CAB, numero e SIA (un valore vuoto non si confronta).
    ''' Senza risultato si riprova senza SIA.
    ''' </summary>
    Public Function GetContoCorrente(ByVal pABI As String, ByVal pCAB As String, ByVal pNumero As String, ByVal pSIA As String, ByVal pTipo As CCatalogo) As CPonteCondominioConto
        ' Bridge rows are tried in list order, and the first whose account matches is returned.
        For Each vPonte As CPonteCondominioConto In PontiContiCorrenti.Validi
            If AssignedAndSet(vPonte.LinkConto) Then
                ' The comparison of ABI, CAB, number, SIA and type is done by
                ' CC_VerificaUguaglianza; this method only supplies the candidates.
                If FunzioniEStampeBralaTix.CC_VerificaUguaglianza(pABI, pCAB, pNumero, pSIA, pTipo, vPonte.LinkConto) Then
                    Return vPonte
                End If
            End If
        Next
        ' The retry runs only when a SIA was given. Because the second call passes "", it cannot
        ' recurse again, so there are at most two scans.
        If pSIA <> "" Then
            Return GetContoCorrente(pABI, pCAB, pNumero, "", pTipo)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Il conto predefinito del condominio: il primo conto attivo di tipo banca o posta; in mancanza
    ''' (e se pAncheNonBancari) il primo conto attivo.
    ''' </summary>
    Public Function GetContoCorrentePredefinito(Optional ByVal pAncheNonBancari As Boolean = False) As CPonteCondominioConto
        ' These are the catalogue types that count as banking for the default account; the first
        ' active account whose bank type is among them is returned.
        Dim vTipi As CPerCollection = FunzioniEStampeBralaTix.Catalogo_GetBancaPostaCassa(True, False)
        Dim vPrimo As CPonteCondominioConto = Nothing

        ' A single pass records the first active account of any type while looking for the first
        ' banking one.
        For Each vPonte As CPonteCondominioConto In PontiContiCorrenti.Validi
            If vPonte.Attivo AndAlso AssignedAndSet(vPonte.LinkConto) Then
                ' For example, with an active cash account listed before an active bank account,
                ' the bank account is returned. With only the cash account active, it is returned
                ' only when pAncheNonBancari is True, and Nothing is returned otherwise.
                If vPrimo Is Nothing Then vPrimo = vPonte
                If vTipi.TrovaConId(vPonte.LinkConto.LinkFiliale.LinkBanca.LinkTipo.Id) IsNot Nothing Then
                    Return vPonte
                End If
            End If
        Next
        If pAncheNonBancari Then Return vPrimo
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' La scheda anagrafica del condominio come soggetto (l'anagrafica con il suo stesso codice
    ''' fiscale), Nothing se non c'è o se il condominio non ha codice fiscale.
    ''' </summary>
    Public Function GetSchedaAnagrafica() As CAnagrafica
        ' A code fiscale made only of spaces counts as none, and the lookup uses the trimmed
        ' value.
        If CodiceFiscale.Trim = "" Then Return Nothing
        Return CType(MainDB.CaricaOggettoDaCampoTesto(GetType(CAnagrafica), "CF", CodiceFiscale.Trim), CAnagrafica)
    End Function

    ''' <summary>
    ''' La PEC del condominio: il recapito email certificato del suo responsabile privacy o, in mancanza,
    ''' quello del rappresentante fiscale.
    ''' </summary>
    Public Function GetPEC() As String
        Dim vRec As CRecapito = Nothing

        If AssignedAndSet(LinkResponsabilePrivacy) Then
            ' The privacy manager's records are searched first.
            vRec = Recapiti_GetPredefinito(LinkResponsabilePrivacy.Recapiti, "email", False, False, True, True)
        End If
        ' The fiscal representative is consulted only when the privacy manager gave no record, and
        ' only if both the representative and its person record are assigned.
        If Not AssignedAndSet(vRec) AndAlso AssignedAndSet(LinkRappresentanteFiscale) AndAlso AssignedAndSet(LinkRappresentanteFiscale.LinkAnagrafica) Then
            vRec = Recapiti_GetPredefinito(LinkRappresentanteFiscale.LinkAnagrafica.Recapiti, "email", False, False, True, True)
        End If
        ' Returns "" when neither source yields a record.
        If AssignedAndSet(vRec) Then Return vRec.ValoreVoce
        Return ""
    End Function

    ''' <summary>
    ''' Le anagrafiche che hanno quote sulle unità del condominio: con pSoloQuote le sole persone delle
    ''' quote passate, altrimenti quelle delle quote di tutti gli esercizi.
    ''' </summary>
    Public Function GetAnagraficheFiltrate(ByVal pSoloQuote As Boolean, ByVal pQuotePersona As CPerCollection) As CPerCollection
        Dim vRet As New CPerCollection(GetType(CAnagrafica), Me, GestoreDb)

        ' With pSoloQuote True but pQuotePersona Nothing, execution falls through to the database
        ' query branch.
        If pSoloQuote AndAlso pQuotePersona IsNot Nothing Then
            For Each vQuota As CQuotaPersona In pQuotePersona
                ' A person holding several shares is added once, and people appear in the order of
                ' their first share.
                If AssignedAndSet(vQuota.LinkAnagrafica) AndAlso Not vRet.Contains(vQuota.LinkAnagrafica) Then
                    vRet.AggiungiNuovo(vQuota.LinkAnagrafica)
                End If
            Next
        Else
            ' The subquery walks share, unit, stair, building and condominium, so every person
            ' with a share in any unit of this condominium is selected, whatever the fiscal year.
            vRet.ListaCondizioni.AggiungiFiltro("", "Id", " In ", "(Select PonteQuoteUI.Id_Anagrafica From PonteQuoteUI, UnitaImmobiliari, Scale, Edifici" &
                                                " Where PonteQuoteUI.Id_UI = UnitaImmobiliari.Id And UnitaImmobiliari.Id_Scala = Scale.Id" &
                                                " And Scale.Id_Edificio = Edifici.Id And Edifici.Id_Condominio = " & Id & ")")
            ' The Ragione_Sociale order applies only to the query branch; the list branch keeps
            ' the order of the shares.
            vRet.ListaOrdinamenti.Add("Ragione_Sociale")
            vRet.Carica()
        End If
        Return vRet
    End Function

    ''' <summary>
    ''' Vero quando la licenza non permette un altro condominio: i condomini in archivio hanno già
    ''' raggiunto il numero massimo della licenza.
    ''' </summary>
    Public Function LimiteIstanzeSuperato(ByVal pGestoreDb As CGestoreDB) As Boolean
        ' The count covers every condominium row with no Attivo or Ceduto filter, so ceded and
        ' inactive ones use up the licence too.
        Dim vColl As New CPerCollection(GetType(CCondominio), Nothing, pGestoreDb)
        Dim vLicenza As CGestoreServizi_LicenzaGeCo

        vLicenza = FunzioniEStampeBralaTix.MainGestoreServizi().GetLicenzaGeCo
        ' Without a licence the limit counts as already reached.
        If vLicenza Is Nothing Then Return True
        ' For example, a licence for 10 condominiums with 10 rows stored gives True; with 9 rows
        ' stored it gives False.
        Return vColl.GetDBCount >= vLicenza.NumeroCondomini
    End Function

    ''' <summary>
    ''' Il codice con cui il condominio è registrato presso BancoPosta per i flussi di rendicontazione
    ''' (SysUtils, chiave "AziendaBP"); in mancanza il codice fiscale del condominio.
    ''' </summary>
    Public Function GetCodiceAziendaBP() As String
        ' SysUtils holds name/value text, and an empty or absent AziendaBP value falls back to the
        ' code fiscale.
        Dim vCodice As String = TestoValore_GetValore(SysUtils, "AziendaBP")
        If vCodice = "" Then vCodice = CodiceFiscale
        Return vCodice
    End Function

    ''' <summary>
    ''' Registra il codice BancoPosta del condominio in SysUtils (chiave "AziendaBP"); un codice vuoto toglie
    ''' la chiave, e il condominio resta fuori dallo scarico da BancoPosta.
    ''' </summary>
    Public Sub SetCodiceAziendaBP(pValore As String)
        ' After the key is removed, GetCodiceAziendaBP returns the code fiscale again.
        If pValore = "" Then
            SysUtils = TestoValore_RimuoviNome(SysUtils, "AziendaBP")
        Else
            SysUtils = TestoValore_SetValore(SysUtils, "AziendaBP", pValore)
        End If
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If vFromEditor Then
            ' From the editor both pieces are read from the controls, so the caption follows
            ' unsaved edits of code and name.
            Return Txt_ConcatenaStringa(CStr(getCampo("Codice").GetControlValueValido), CStr(getCampo("Nome").GetControlValueValido), " - ")
        End If
        Return Txt_ConcatenaStringa(Codice, Nome, " - ")
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim vDesc As String = CreaDescrizioneBreve(vFromEditor)
        ' For example, "C01 - Via Roma" with CF "80012345678" becomes "C01 - Via Roma - C.F.
        ' 80012345678". With no CF the short description is returned unchanged.
        If CodiceFiscale <> "" Then vDesc = Txt_ConcatenaStringa(vDesc, "C.F. " & CodiceFiscale, " - ")
        Return vDesc
    End Function

    ''' <summary>
    ''' Il nome è obbligatorio e il codice fiscale, se presente, deve essere valido.
    ''' </summary>
    Public Overrides Function VerificaElemento(vSender As Object) As Boolean
        ' The checks read the values currently in the editor controls, so they test what was typed
        ' before it is stored.
        Dim vNome As String = CStr(getCampo("Nome").GetControlValueValido)
        Dim vCF As String = CStr(getCampo("CF").GetControlValueValido)
        Dim vErrore As String = ""

        ' A name made only of spaces is rejected as empty.
        If Trim(vNome) = "" Then
            MSMsgBox("Attenzione! E' necessario specificare il nome del condominio.", Me, vbCritical)
            Return False
        End If
        ' An empty CF is allowed. A CF that is present must pass ValidazioneCodiceFiscale, which
        ' fills vErrore with the reason that is shown.
        If vCF <> "" AndAlso Not ValidazioneCodiceFiscale(vCF, True, vErrore) Then
            MSMsgBox("Attenzione! Codice fiscale del condominio non valido: " & vErrore, Me, vbCritical)
            Return False
        End If
        ' A new condominium belongs to the licence's studio (as the imports set it): every print heading reads it.
        If Not AssignedAndSet(LinkAnagraficaStudio) Then LinkAnagraficaStudio = MainInstaller.AnagraficaStudio
        ' The base checks run only after this class's own checks pass and the studio link is
        ' filled.
        Return MyBase.VerificaElemento(vSender)
    End Function

    Friend Overrides Function CheckDati(ByVal vFermaSuErrore As Boolean, ByVal vSender As Object) As Boolean
        ' A failed VerificaElemento returns False straight away, without reaching the base
        ' CheckDati.
        If Not VerificaElemento(vSender) Then Return False
        Return MyBase.CheckDati(vFermaSuErrore, vSender)
    End Function

End Class
