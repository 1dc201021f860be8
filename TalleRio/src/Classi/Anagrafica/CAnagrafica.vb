''' <summary>
''' La scheda anagrafica di una persona o società: condòmini, inquilini, fornitori, amministratori.
''' Alla base (CAnagraficaBase: nome, codici fiscali, nascita, indirizzi, recapiti) aggiunge i dati
''' fiscali del fornitore, l'accesso online, le preferenze di invio e i conti correnti.
''' </summary>
Public Class CAnagrafica
    Inherits CAnagraficaBase

    Private fCollPontiConti As CPerDetails
    Private fCollAllegati As CPerDetails
    Private fCollCategorieSecondarie As CPerDetails
    Private fStringaPosizionePrimaUI As String = ""
    Private fIndirizziNuoviCreati As Boolean

    Public Sub New()
        MyBase.New()

        ElencoCampi.CreaEAggiungiCampo("Codice", PerFieldType.ftString, 20, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampo("Fornitore", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Categoria", PerFieldType.ftInteger, GetType(CCatalogo), "Categoria", 0, True, False, 0, "TipiCategorie", "")
        ElencoCampi.CreaEAggiungiCampo("Abilita_Clienti_Fornitori", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Abilita_Modelli_Fiscali", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Soggetto_Rit_Acc", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Codice_Tributo_F24", PerFieldType.ftInteger, GetType(CCatalogo), "Codice tributo ritenuta", 0, True, False, 0, "CodiciTributoF24", "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo_Ritenuta_Acconto", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo ritenuta", 0, True, False, 0, "TipoRitenutaAcconto", "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Regime_Fiscale", PerFieldType.ftInteger, GetType(CCatalogo), "Regime fiscale", 0, True, False, 0, "RegimeFiscale", "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo_Cassa_Previdenziale", PerFieldType.ftInteger, GetType(CCatalogo), "Cassa previdenziale", 0, True, False, 0, "TipoCassaPrevidenziale", "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Frontaliero_Svizzero", PerFieldType.ftInteger, GetType(CCatalogo), "Frontaliero svizzero", 0, True, False, 0, "TipoFrontalieroSvizzero", "")
        ElencoCampi.CreaEAggiungiCampo("Perc_IVA_Principale", PerFieldType.ftDouble, 0, False, True, 0, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Perc_Ritenuta_Acconto", PerFieldType.ftDouble, 0, False, True, 0, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Perc_Ritenuta_Previdenziale", PerFieldType.ftDouble, 0, False, True, 0, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Causale_Fattura", PerFieldType.ftInteger, GetType(CCatalogo), "Causale fattura", 0, True, False, 0, "TipiCausale", "")
        ElencoCampi.CreaEAggiungiCampo("Data_Scadenza_DURC", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Data_Scadenza_Visura", PerFieldType.ftDateTime, 0, False, True, Nothing, Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Verifica_Certificati", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Utente_Online", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Password_Online", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Utilizza_Email", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Utilizza_SMS", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Disabilita_Bollettini_Telematici", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Invia_Auguri_Compleanno", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Note", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Attivo", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Online", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Fornitore_Online", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Amministratore_Online", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Condomino_Online", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Modifica_Password_Online", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Regime_Minimi", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Soggetto_Rit_Prev", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Rit_Prev_Cassa_Professionale", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Indirizzo_Postale", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
    End Sub

#Region "Campi"

    Public Property Codice As String
        Get
            Return getCampo("Codice").AsString
        End Get
        Set(value As String)
            getCampo("Codice").AsString = value
        End Set
    End Property

    Public Property Fornitore As Boolean
        Get
            Return getCampo("Fornitore").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Fornitore").AsBoolean = value
        End Set
    End Property

    Public Property AbilitaClientiFornitori As Boolean
        Get
            Return getCampo("Abilita_Clienti_Fornitori").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Abilita_Clienti_Fornitori").AsBoolean = value
        End Set
    End Property

    Public Property AbilitaModelliFiscali As Boolean
        Get
            Return getCampo("Abilita_Modelli_Fiscali").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Abilita_Modelli_Fiscali").AsBoolean = value
        End Set
    End Property

    Public Property SoggettoRitAcc As Boolean
        Get
            Return getCampo("Soggetto_Rit_Acc").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Soggetto_Rit_Acc").AsBoolean = value
        End Set
    End Property

    Public Property DataScadenzaDURC As Date
        Get
            Return getCampo("Data_Scadenza_DURC").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Scadenza_DURC").AsDateTime = value
        End Set
    End Property

    Public Property DataScadenzaVisura As Date
        Get
            Return getCampo("Data_Scadenza_Visura").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Scadenza_Visura").AsDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' Aliquota IVA abituale del fornitore (proposta nelle sue fatture).
    ''' </summary>
    Public Property IvaPrincipale As Double
        Get
            Return getCampo("Perc_IVA_Principale").AsDouble
        End Get
        Set(value As Double)
            getCampo("Perc_IVA_Principale").AsDouble = value
        End Set
    End Property

    ''' <summary>
    ''' Percentuale della ritenuta d'acconto del fornitore.
    ''' </summary>
    Public Property RitenutaAcconto As Double
        Get
            Return getCampo("Perc_Ritenuta_Acconto").AsDouble
        End Get
        Set(value As Double)
            getCampo("Perc_Ritenuta_Acconto").AsDouble = value
        End Set
    End Property

    ''' <summary>
    ''' Percentuale della ritenuta previdenziale (rivalsa) del fornitore.
    ''' </summary>
    Public Property RitenutaPrevidenziale As Double
        Get
            Return getCampo("Perc_Ritenuta_Previdenziale").AsDouble
        End Get
        Set(value As Double)
            getCampo("Perc_Ritenuta_Previdenziale").AsDouble = value
        End Set
    End Property

    Public Property LinkCausaleFattura As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Causale_Fattura"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Causale_Fattura"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property VerificaCertificati As Boolean
        Get
            Return getCampo("Verifica_Certificati").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Verifica_Certificati").AsBoolean = value
        End Set
    End Property

    Public Property UtenteOnline As String
        Get
            Return getCampo("Utente_Online").AsString
        End Get
        Set(value As String)
            getCampo("Utente_Online").AsString = value
        End Set
    End Property

    Public Property PasswordOnline As String
        Get
            Return getCampo("Password_Online").AsString
        End Get
        Set(value As String)
            getCampo("Password_Online").AsString = value
        End Set
    End Property

    Public Property UtilizzaEmail As Boolean
        Get
            Return getCampo("Utilizza_Email").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Utilizza_Email").AsBoolean = value
        End Set
    End Property

    Public Property UtilizzaSMS As Boolean
        Get
            Return getCampo("Utilizza_SMS").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Utilizza_SMS").AsBoolean = value
        End Set
    End Property

    Public Property DisabilitaBollettiniTelematici As Boolean
        Get
            Return getCampo("Disabilita_Bollettini_Telematici").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Disabilita_Bollettini_Telematici").AsBoolean = value
        End Set
    End Property

    Public Property InviaAuguriCompleanno As Boolean
        Get
            Return getCampo("Invia_Auguri_Compleanno").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Invia_Auguri_Compleanno").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Il Valore del tipo di affrancatura preferito per il servizio postale DP ("" = nessuna
    ''' preferenza), tenuto in SysUtils come per la postalizzazione.
    ''' </summary>
    Public Property AffrancaturaDP As String
        Get
            Return MainPostalizzazione.GetAffrancaturaDP_DaSysUtils(SysUtils)
        End Get
        Set(value As String)
            Dim vSys As String = SysUtils
            MainPostalizzazione.SetAffrancaturaDP_InSysUtils(vSys, value)
            SysUtils = vSys
        End Set
    End Property

    Public Property AffrancaturaMD As String
        Get
            Return MainPostalizzazione.GetAffrancaturaMD_DaSysUtils(SysUtils)
        End Get
        Set(value As String)
            Dim vSys As String = SysUtils
            MainPostalizzazione.SetAffrancaturaMD_InSysUtils(vSys, value)
            SysUtils = vSys
        End Set
    End Property

    ''' <summary>
    ''' Il condominio che la scheda rappresenta (ad esempio come cliente dello studio), se c'è.
    ''' </summary>
    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCategoria As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Categoria"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Categoria"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCodiceRitenutaAcconto As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Codice_Tributo_F24"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Codice_Tributo_F24"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTipoRitenutaAcconto As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Tipo_Ritenuta_Acconto"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Tipo_Ritenuta_Acconto"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkRegimeFiscale As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Regime_Fiscale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Regime_Fiscale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTipoCassaPrevidenziale As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Tipo_Cassa_Previdenziale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Tipo_Cassa_Previdenziale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Catalogo TipoFrontalieroSvizzero; senza valore si dà la voce "N.D." del catalogo.
    ''' </summary>
    Public Property TipoFrontalieroSvizzero As CCatalogo
        Get
            Dim vCat As CCatalogo = DirectCast(getCampo("Id_Frontaliero_Svizzero"), CPerLinkField).LinkedElement
            If Not AssignedAndSet(vCat) Then
                vCat = MainDB.TrovaCollezioneGlobale("TipoFrontalieroSvizzero").TrovaIlPrimoDalValoreDelCampo("Valore", "N.D.")
            End If
            Return vCat
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Frontaliero_Svizzero"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Dato di lavoro non persistente: la posizione della prima unità della persona, calcolata dalle
    ''' liste di scelta.
    ''' </summary>
    Public Property StringaPosizionePrimaUI As String
        Get
            Return fStringaPosizionePrimaUI
        End Get
        Set(value As String)
            fStringaPosizionePrimaUI = value
        End Set
    End Property

    ''' <summary>
    ''' L'indirizzo postale in una riga (Indirizzo_Postale), scritto dalla patch che lo compone dall'indirizzo di tipo postale.
    ''' </summary>
    Public Property StringaIndirizzoPostale As String
        Get
            Return getCampo("Indirizzo_Postale").AsString
        End Get
        Set(value As String)
            getCampo("Indirizzo_Postale").AsString = value
        End Set
    End Property

    Public Function GetRagioneSociale() As String
        If RagioneSociale <> "" Then Return RagioneSociale
        Return Trim(Cognome & " " & Nome)
    End Function

#End Region

#Region "Dettagli"

    ''' <summary>
    ''' The base registers the "Indirizzi" list; here its elements are CIndirizzo, so it is found by
    ''' name.
    ''' </summary>
    Public Overrides Function GetIndirizzi() As CPerDetails
        ElencoDettagli.CaricaDalNome(fCollIndirizziBase, "Indirizzi", True)
        If Id = 0 AndAlso Not fIndirizziNuoviCreati Then
            fIndirizziNuoviCreati = True
            If fCollIndirizziBase.Count = 0 Then CreaIndirizziNuovaAnagrafica()
        End If
        Return fCollIndirizziBase
    End Function

    ''' <summary>
    ''' Una scheda nuova nasce con i suoi tre indirizzi, uno per tipo: Indirizzi(0) residenza,
    ''' (1) domicilio, (2) postale (i chiamanti li leggono per posizione o con GetIndirizzoPerTipo).
    ''' </summary>
    Private Sub CreaIndirizziNuovaAnagrafica()
        For Each vTipo As eTipoIndirizzo In New eTipoIndirizzo() {eTipoIndirizzo.eTI_Residenza, eTipoIndirizzo.eTI_Domicilio, eTipoIndirizzo.eTI_Postale}
            AggiungiIndirizzo(vTipo)
        Next
    End Sub

    ''' <summary>
    ''' Aggiunge alla scheda un indirizzo nuovo (vuoto) di tipo pTipo, come quelli di una scheda nuova: serve alle schede
    ''' che non l'hanno (importate o create da codice) quando lo si vuole indicare.
    ''' </summary>
    Public Function AggiungiIndirizzo(ByVal pTipo As eTipoIndirizzo) As CIndirizzo
        Dim vIndirizzo As CIndirizzo = DirectCast(Indirizzi.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True), CIndirizzo)
        vIndirizzo.TipoIndirizzo = pTipo
        Return vIndirizzo
    End Function

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vColl As CPerCollDetails = DirectCast(vSender, CPerCollDetails)
        Dim vJoins As CPerListaJoins
        Dim vConti As CDetailsContiAnagrafica

        MyBase.DoLoadDetails(vSender)
        ' The addresses of a person are CIndirizzo; addresses and contacts load on first use.
        vColl.TrovaDalNome("Indirizzi").ClasseElementi = GetType(CIndirizzo)
        vColl.TrovaDalNome("Indirizzi").AutoCaricamento = True
        vColl.TrovaDalNome("Recapiti").AutoCaricamento = True

        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Anagrafica", getCampo("Id")))
        vConti = New CDetailsContiAnagrafica(True, Me, GestoreDb)
        vConti.ListaJoins = vJoins
        vColl.Add(vConti)

        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Oggetto", getCampo("Id")))
        vColl.AggiungiDettagli(0, 0, GetType(CAllegato), vJoins, "Allegati").ListaOrdinamenti.Add("Data DESC")

        vJoins = New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Anagrafica", getCampo("Id")))
        vColl.AggiungiDettagli(0, 0, GetType(CAnagrafica_CategoriaSecondaria), vJoins, "Categorie secondarie")
    End Sub

    ''' <summary>
    ''' Le categorie assegnate alla scheda oltre alla principale.
    ''' </summary>
    Public ReadOnly Property CategorieSecondarie As CPerDetails
        Get
            ElencoDettagli.Carica(fCollCategorieSecondarie, GetType(CAnagrafica_CategoriaSecondaria))
            Return fCollCategorieSecondarie
        End Get
    End Property

    Public ReadOnly Property PontiContiCorrenti As CPerDetails
        Get
            ElencoDettagli.Carica(fCollPontiConti, GetType(CPonteAnagraficaConto))
            Return fCollPontiConti
        End Get
    End Property

    ''' <summary>
    ''' I conti correnti della persona: l'elenco dei ponti verso i conti (CPonteAnagraficaConto).
    ''' </summary>
    Public ReadOnly Property ContiCorrenti As CPerDetails
        Get
            Return PontiContiCorrenti
        End Get
    End Property

    Public ReadOnly Property Allegati As CPerDetails
        Get
            ElencoDettagli.Carica(fCollAllegati, GetType(CAllegato))
            Return fCollAllegati
        End Get
    End Property

    ''' <summary>
    ''' I ponti verso i conti della persona, restringendo (se pTipiBanca) ai tipi di banca indicati.
    ''' </summary>
    Public Function GetPontiContiCorrenti(ByVal pSoloValidi As Boolean, Optional ByVal pTipiBanca As CPerCollection = Nothing) As CPerCollection
        Dim vRet As New CPerCollection(GetType(CPonteAnagraficaConto), Me, GestoreDb)
        Dim vOrigine As CPerCollection = If(pSoloValidi, PontiContiCorrenti.Validi, PontiContiCorrenti)

        For Each vPonte As CPonteAnagraficaConto In vOrigine
            If AssignedAndSet(vPonte.LinkConto) Then
                If pTipiBanca Is Nothing OrElse pTipiBanca.TrovaConId(vPonte.LinkConto.LinkFiliale.LinkBanca.LinkTipo.Id) IsNot Nothing Then
                    vRet.AggiungiNuovo(vPonte)
                End If
            End If
        Next
        Return vRet
    End Function

    ''' <summary>
    ''' Il conto predefinito della persona: il primo ponte valido (di tipo banca o posta, se pSoloBancari).
    ''' </summary>
    ''' <summary>
    ''' Il ponte verso il conto della persona con questo IBAN (confronto sull'IBAN ripulito).
    ''' </summary>
    Public Function GetContoCorrente_IBAN(ByVal pIBAN As String) As CPonteAnagraficaConto
        Dim vIban As String = FunzioniEStampeBralaTix.IBAN_GetPulito(pIBAN)
        If vIban = "" Then Return Nothing
        For Each vPonte As CPonteAnagraficaConto In PontiContiCorrenti.Validi
            If AssignedAndSet(vPonte.LinkConto) AndAlso vPonte.LinkConto.GetIBANPulito = vIban Then Return vPonte
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Le rate (non annullate) della persona, in ordine di data. Con pFiltra si tengono solo quelle delle
    ''' scadenze indicate in pScadenze e delle quote in pQuotePersona (se date).
    ''' </summary>
    Public Function GetRateFiltrate(ByVal pFiltra As Boolean, ByVal pScadenze As CPerCollection, ByVal pQuotePersona As CPerCollection) As CPerCollection
        Dim vColl As New CPerCollection(GetType(CRata), Me, GestoreDb)

        vColl.LimitaRecordRisultati = False
        vColl.ListaCondizioni.AggiungiFiltro("GruppiRateQuotePersone", "Id", " = ", "Rate.Id_Gruppo_Rate_Quota_Persona")
        vColl.ListaCondizioni.AggiungiFiltro("GruppiRateAnagrafica", "Id", " = ", "GruppiRateQuotePersone.Id_Gruppo_Rate_Anagrafica")
        vColl.ListaCondizioni.AggiungiFiltro("GruppiRateAnagrafica", "Id_Anagrafica", " = ", CStr(Id))
        vColl.ListaCondizioni.AggiungiFiltro("", "Annullata", " <> ", "'S'")
        If pFiltra Then
            If COLL_IsNotEmpty(pScadenze) Then
                vColl.ListaCondizioni.AggiungiFiltro("", "Id_Gruppo_Rate_Scadenza", " In ", "(" & pScadenze.ListaValoriSeparati("Id", False, "", "", False, ", ") & ")")
            End If
            If COLL_IsNotEmpty(pQuotePersona) Then
                vColl.ListaCondizioni.AggiungiFiltro("GruppiRateQuotePersone", "Id_Quota_Persona", " In ", "(" & pQuotePersona.ListaValoriSeparati("Id", False, "", "", False, ", ") & ")")
            End If
        End If
        vColl.ListaOrdinamenti.Add("Rate.Data")
        vColl.ListaOrdinamenti.Add("Rate.Numero")
        vColl.Carica()
        Return vColl
    End Function

    Public Function GetContoCorrentePredefinito(Optional ByVal pSoloBancari As Boolean = False) As CPonteAnagraficaConto
        Dim vColl As CPerCollection
        If pSoloBancari Then
            vColl = GetPontiContiCorrenti(True, FunzioniEStampeBralaTix.Catalogo_GetBancaPostaCassa(True, False))
        Else
            vColl = GetPontiContiCorrenti(True)
        End If
        If vColl.Count > 0 Then Return vColl(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Le quote persona della scheda in tutti gli esercizi, con la condizione SQL pFiltro in più
    ''' ("" = nessuna), in ordine di inizio.
    ''' </summary>
    Public Function QuotePersona(Optional ByVal pFiltro As String = "") As CPerCollection
        Dim vColl As New CPerCollection(GetType(CQuotaPersona), Me, GestoreDb)
        vColl.LimitaRecordRisultati = False
        vColl.ListaCondizioni.AggiungiFiltro("", "Id_Anagrafica", " = ", CStr(Id))
        If pFiltro <> "" Then vColl.ListaCondizioni.AggiungiFiltro("", "(" & pFiltro & ")", " and ", "true")
        vColl.ListaOrdinamenti.Add("Data_Inizio")
        vColl.Carica()
        Return vColl
    End Function

#End Region

#Region "Unità immobiliari"

    ''' <summary>
    ''' I legami attuali (senza data di fine) della persona con le unità immobiliari, eventualmente
    ''' ristretti a un condominio.
    ''' </summary>
    Public Function GetPonteQuoteUI(Optional ByVal pCondominio As CCondominio = Nothing, Optional ByVal pSoloAttuali As Boolean = True) As CPerCollection
        Dim vColl As New CPerCollection(GetType(CPonteQuotaUI), Me, GestoreDb)

        vColl.ListaCondizioni.AggiungiFiltro("", "Id_Anagrafica", " = ", CStr(Id))
        If pSoloAttuali Then
            vColl.ListaCondizioni.AggiungiFiltro("", "Data_Fine", " is ", "null")
        End If
        If AssignedAndSet(pCondominio) Then
            vColl.ListaCondizioni.AggiungiFiltro("UnitaImmobiliari", "Id", " = ", "PonteQuoteUI.Id_UI")
            vColl.ListaCondizioni.AggiungiFiltro("Scale", "Id", " = ", "UnitaImmobiliari.Id_Scala")
            vColl.ListaCondizioni.AggiungiFiltro("Edifici", "Id", " = ", "Scale.Id_Edificio")
            vColl.ListaCondizioni.AggiungiFiltro("Edifici", "Id_Condominio", " = ", CStr(pCondominio.Id))
        End If
        vColl.ListaOrdinamenti.Add("PonteQuoteUI.Id")
        vColl.Carica()
        Return vColl
    End Function

    ''' <summary>
    ''' La prima unità della persona nel condominio: con pPreferisciProprietà prima quelle di cui è
    ''' proprietaria; pRuolo restringe a un ruolo; con pSoloAttuali solo i legami aperti.
    ''' </summary>
    Public Function GetPrimaUI(ByVal pCondominio As CCondominio, Optional ByVal pSoloAttuali As Boolean = True,
                               Optional ByVal pRuolo As CCatalogo = Nothing, Optional ByVal pPreferisciProprietà As Boolean = True) As CUnitàImmobiliare
        Dim vPrima As CPonteQuotaUI = Nothing

        For Each vPonte As CPonteQuotaUI In GetPonteQuoteUI(pCondominio, pSoloAttuali)
            If pRuolo Is Nothing OrElse (AssignedAndSet(vPonte.LinkTipoRuolo) AndAlso vPonte.LinkTipoRuolo.Id = pRuolo.Id) Then
                If pPreferisciProprietà AndAlso AssignedAndSet(vPonte.LinkTipoRuolo) AndAlso vPonte.LinkTipoRuolo.Valore = eTipoRuoloPersona.eTRP_Proprietaria Then
                    Return vPonte.LinkUI
                End If
                If vPrima Is Nothing Then vPrima = vPonte
            End If
        Next
        If vPrima IsNot Nothing Then Return vPrima.LinkUI
        Return Nothing
    End Function

    ''' <summary>
    ''' Gli interni delle unità della persona ("Int. 1, Int. 3"), dalle quote passate (o da tutti i legami
    ''' attuali); con pMostraPeriodi aggiunge il periodo di ogni quota; pSoloInterno toglie scala/edificio.
    ''' </summary>
    Public Function GetStringaInterniDaQuotePersona(ByVal pQuotePersona As CPerCollection, Optional ByVal pMostraPeriodi As Boolean = False,
                                                    Optional ByVal pSoloInterno As Boolean = False) As String
        Dim vStr As String = ""
        Dim vUI As CUnitàImmobiliare
        Dim vParte As String
        Dim vFatte As New List(Of String)

        For Each vQuota As CQuotaPersona In pQuotePersona
            If vQuota.LinkAnagrafica IsNot Nothing AndAlso vQuota.LinkAnagrafica.Id = Id Then
                vUI = vQuota.LinkUI
                If AssignedAndSet(vUI) Then
                    If pSoloInterno Then
                        vParte = vUI.GetStringaInterno()
                    Else
                        vParte = vUI.StringaPosizione(True, True, True, False, False)
                    End If
                    If pMostraPeriodi Then
                        vParte &= " (" & FormattaData(vQuota.DataInizio) & " - " & FormattaData(vQuota.DataFine) & ")"
                    End If
                    If Not vFatte.Contains(vParte) Then
                        vFatte.Add(vParte)
                        vStr = Txt_ConcatenaStringa(vStr, vParte, ", ")
                    End If
                End If
            End If
        Next
        Return vStr
    End Function

    ''' <summary>
    ''' Gli interni delle unità indicate (o dei legami attuali della persona), separati da pSeparatore,
    ''' troncati a pLunghezzaMassima caratteri (0 = nessun limite).
    ''' </summary>
    Public Function GetStringaInterni(ByVal pUI As CPerCollection, ByVal pIncludiEdificio As Boolean, ByVal pIncludiScala As Boolean,
                                      ByVal pLunghezzaMassima As Integer, ByVal pCondominio As CCondominio, ByVal pIncludiCondominio As Boolean,
                                      ByVal pIncludiRuolo As Boolean, ByVal pIncludiPercentuale As Boolean, ByVal pIgnoraSubalterno As Boolean,
                                      ByVal pSeparatore As String, ByVal pPrefisso As String) As String
        Dim vStr As String = ""
        Dim vParte As String
        Dim vColl As CPerCollection = pUI

        If vColl Is Nothing Then
            vColl = New CPerCollection(GetType(CUnitàImmobiliare), Me, GestoreDb)
            For Each vPonte As CPonteQuotaUI In GetPonteQuoteUI(pCondominio, True)
                If AssignedAndSet(vPonte.LinkUI) AndAlso Not vColl.Contains(vPonte.LinkUI) Then vColl.AggiungiNuovo(vPonte.LinkUI)
            Next
        End If

        For Each vElem As CPerElement In vColl
            Dim vUI As CUnitàImmobiliare
            Dim vPonte As CPonteQuotaUI = Nothing
            If TypeOf vElem Is CPonteQuotaUI Then
                vPonte = vElem
                vUI = vPonte.LinkUI
            Else
                vUI = vElem
            End If
            If AssignedAndSet(vUI) Then
                If pIncludiEdificio OrElse pIncludiScala OrElse pIncludiCondominio Then
                    vParte = vUI.StringaPosizione(pIncludiEdificio, pIncludiScala, True, pIncludiCondominio, False)
                Else
                    vParte = vUI.GetStringaInterno(pIgnoraSubalterno)
                End If
                If vPonte IsNot Nothing Then
                    If pIncludiRuolo AndAlso AssignedAndSet(vPonte.LinkTipoRuolo) Then vParte &= " " & vPonte.LinkTipoRuolo.Valore
                    If pIncludiPercentuale Then vParte &= " " & vPonte.Percentuale & "%"
                End If
                vStr = Txt_ConcatenaStringa(vStr, pPrefisso & vParte, pSeparatore)
            End If
        Next
        If pLunghezzaMassima > 0 AndAlso vStr.Length > pLunghezzaMassima Then vStr = vStr.Substring(0, pLunghezzaMassima)
        Return vStr
    End Function

#End Region

#Region "Dati fiscali"

    ''' <summary>
    ''' Il codice fiscale calcolato dai dati anagrafici (cognome, nome, nascita, sesso, comune);
    ''' "" se manca qualche dato. Con pDaEditor i dati si leggono dai controlli della scheda.
    ''' </summary>
    Public Function CalcolaCF(Optional ByVal pDaEditor As Boolean = False) As String
        Dim vCognome As String = CStr(If(pDaEditor, getCampo("Cognome").GetControlValueValido, Cognome))
        Dim vNome As String = CStr(If(pDaEditor, getCampo("Nome").GetControlValueValido, Nome))
        Dim vLuogo As String = CStr(If(pDaEditor, getCampo("Luogo_Nascita").GetControlValueValido, LuogoNascita))
        Dim vProvincia As String = CStr(If(pDaEditor, getCampo("Provincia_Nascita").GetControlValueValido, ProvinciaNascita))
        Dim vData As Date = CDate(If(pDaEditor, getCampo("Data_Nascita").GetControlValueValido, DataNascita))
        Dim vSesso As CCatalogo = CType(getCampo("Id_Sesso").GetControlValueValido(True), CCatalogo)
        Dim vCatastale As String
        Dim vMsg As String = ""

        If vCognome = "" OrElse vNome = "" OrElse vLuogo = "" OrElse vProvincia = "" OrElse vData = Date.MinValue OrElse Not AssignedAndSet(vSesso) Then
            Return ""
        End If
        If vProvincia.ToUpper = "EE" Then Return ""
        vCatastale = MainGestoreFiscali.TrovaComune(vLuogo, vProvincia, "", False, False).CodiceCatastale
        If vCatastale = "" Then Return ""
        Return CF_Calcola(vCognome, vNome, vData, IIf(vSesso.Valore = 1, "M", "F"), vCatastale, vMsg)
    End Function

    ''' <summary>
    ''' Il codice da usare nei modelli fiscali: il codice fiscale, o la partita IVA se il codice fiscale
    ''' manca.
    ''' </summary>
    Public Function GetCF_IVA_PerFiscali() As String
        If CodiceFiscale <> "" Then Return CodiceFiscale.ToUpper.Trim
        Return PartitaIva.Trim
    End Function

    ''' <summary>
    ''' Vero se per i modelli fiscali è una persona fisica: il codice usato (GetCF_IVA_PerFiscali) è
    ''' un codice fiscale di 16 caratteri, come in IsAnagraficaFiscaleCorretta.
    ''' </summary>
    Public Function IsPersonaFisicaFiscale() As Boolean
        Return GetCF_IVA_PerFiscali().Length = 16
    End Function

    ''' <summary>
    ''' Verifica che il fornitore abbia i dati fiscali necessari ai modelli: codice fiscale o partita IVA
    ''' validi, nome e, per le persone fisiche, i dati di nascita. pProblema riceve la descrizione del
    ''' primo difetto trovato.
    ''' </summary>
    Public Function IsAnagraficaFiscaleCorretta(ByRef pProblema As Object) As eFiscali_RisultatoVerificaDati
        Dim vErrore As String = ""
        Dim vCF As String = GetCF_IVA_PerFiscali()

        pProblema = ""
        If vCF = "" Then
            pProblema = "Codice fiscale e partita IVA mancanti"
            Return eFiscali_RisultatoVerificaDati.Errore
        End If
        If vCF.Length = 16 Then
            Return IsPersonaFisicaFiscaleCorretta(pProblema)
        End If
        If Not ValidazioneCodiceFiscale(vCF, True, vErrore) Then
            pProblema = vErrore
            Return eFiscali_RisultatoVerificaDati.Errore
        End If
        If RagioneSociale = "" Then
            pProblema = "Ragione sociale mancante"
            Return eFiscali_RisultatoVerificaDati.Errore
        End If
        Return eFiscali_RisultatoVerificaDati.Ok
    End Function

    ''' <summary>
    ''' Verifica i dati di una persona fisica per i modelli fiscali: codice fiscale di 16 caratteri
    ''' valido, cognome, nome, data e luogo di nascita, sesso. Un codice che non corrisponde ai dati
    ''' anagrafici è un probabile errore.
    ''' </summary>
    Public Function IsPersonaFisicaFiscaleCorretta(ByRef pProblema As Object) As eFiscali_RisultatoVerificaDati
        Dim vErrore As String = ""
        Dim vCF As String = CodiceFiscale.Trim.ToUpper
        Dim vCalcolato As String

        pProblema = ""
        If vCF.Length <> 16 OrElse Not ValidazioneCodiceFiscale(vCF, False, vErrore) Then
            pProblema = IIf(vErrore <> "", vErrore, "Codice fiscale di persona fisica non valido")
            Return eFiscali_RisultatoVerificaDati.Errore
        End If
        If Cognome = "" OrElse Nome = "" Then
            pProblema = "Cognome e nome mancanti per una persona fisica"
            Return eFiscali_RisultatoVerificaDati.Errore
        End If
        If DataNascita = Date.MinValue OrElse LuogoNascita = "" OrElse ProvinciaNascita = "" Then
            pProblema = "Dati di nascita mancanti per una persona fisica"
            Return eFiscali_RisultatoVerificaDati.Errore
        End If
        If Not AssignedAndSet(LinkSesso) Then
            pProblema = "Sesso non indicato"
            Return eFiscali_RisultatoVerificaDati.Errore
        End If
        vCalcolato = CalcolaCF(False)
        If vCalcolato <> "" AndAlso vCalcolato.ToUpper <> vCF Then
            pProblema = "Il codice fiscale non corrisponde ai dati anagrafici"
            Return eFiscali_RisultatoVerificaDati.ProbabileErrore
        End If
        Return eFiscali_RisultatoVerificaDati.Ok
    End Function

    ''' <summary>
    ''' Vero se il DURC del fornitore è in corso di validità alla data di oggi; con pMostraMessaggio si
    ''' avvisa l'utente di un DURC scaduto o mancante (pSoloSeScaduto: non per quello mancante).
    ''' </summary>
    Public Function VerificaDataDURC(ByVal pMostraMessaggio As Boolean, ByVal pSoloSeScaduto As Boolean, ByVal pTitolo As String) As Boolean
        Return VerificaScadenza(DataScadenzaDURC, "DURC", pMostraMessaggio, pSoloSeScaduto, pTitolo)
    End Function

    ''' <summary>
    ''' Come VerificaDataDURC, per la visura camerale.
    ''' </summary>
    Public Function VerificaDataVisura(ByVal pMostraMessaggio As Boolean, ByVal pSoloSeScaduto As Boolean, ByVal pTitolo As String) As Boolean
        Return VerificaScadenza(DataScadenzaVisura, "visura camerale", pMostraMessaggio, pSoloSeScaduto, pTitolo)
    End Function

    Private Function VerificaScadenza(ByVal pScadenza As Date, ByVal pDocumento As String, ByVal pMostraMessaggio As Boolean,
                                      ByVal pSoloSeScaduto As Boolean, ByVal pTitolo As String) As Boolean
        If Not VerificaCertificati Then Return True
        If pScadenza = Date.MinValue Then
            If pMostraMessaggio AndAlso Not pSoloSeScaduto Then
                MSMsgBox("Attenzione! Per " & GetRagioneSociale() & " non è indicata la scadenza del " & pDocumento & ".", Me, MsgBoxStyle.Exclamation, pTitolo)
            End If
            Return False
        End If
        If pScadenza < Today Then
            If pMostraMessaggio Then
                MSMsgBox("Attenzione! Il " & pDocumento & " di " & GetRagioneSociale() & " è scaduto il " & FormattaData(pScadenza) & ".", Me, MsgBoxStyle.Exclamation, pTitolo)
            End If
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Vero se il fornitore versa a una cassa previdenziale professionale (una cassa indicata che non
    ''' sia l'INPS, TC22).
    ''' </summary>
    Public ReadOnly Property IsCassaPrevidenzialeProfessionale As Boolean
        Get
            Return AssignedAndSet(LinkTipoCassaPrevidenziale) AndAlso LinkTipoCassaPrevidenziale.Valore.ToUpper <> "TC22"
        End Get
    End Property

    ''' <summary>
    ''' Vero se il domicilio fiscale (la residenza) è all'estero.
    ''' </summary>
    Public ReadOnly Property IsPercipienteEstero As Boolean
        Get
            Dim vInd As CIndirizzoBase = GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Residenza)
            Return vInd IsNot Nothing AndAlso (vInd.Comune <> "" OrElse vInd.CodiceNazione <> "") AndAlso Not vInd.IsIndirizzoItaliano
        End Get
    End Property

    ''' <summary>
    ''' Vero se il fornitore è nel regime dei minimi/forfettario (catalogo del regime fiscale RF02 o RF19);
    ''' pRegime riceve la voce del regime.
    ''' </summary>
    Public Function IsRegimeMinimi(Optional ByRef pRegime As CCatalogo = Nothing) As Boolean
        pRegime = LinkRegimeFiscale
        If Not AssignedAndSet(pRegime) Then Return False
        Return pRegime.Valore = "RF02" OrElse pRegime.Valore = "RF19"
    End Function

    ''' <summary>
    ''' Riporta il regime dei minimi sulle fatture del fornitore non ancora pagate.
    ''' </summary>
    Public Function AggiornaRegimeMinimiInFattura(ByVal pRegimeMinimi As Boolean, ByVal pAvvisaSeNessunaFattura As Boolean) As Boolean
        Dim vSql As String
        Dim vRis As Integer

        vSql = "Update Fatture set Regime_Minimi = " & MainDB.SqlString(IIf(pRegimeMinimi, "S", "N")) &
               " Where Id_Anagrafica = " & Id & " And (Regime_Minimi <> " & MainDB.SqlString(IIf(pRegimeMinimi, "S", "N")) & " Or Regime_Minimi is null)"
        vRis = MainDB.ExecuteSqlNow(vSql, True, -1, Nothing, True, False, True)
        If vRis <> 0 Then
            MSMsgBox("Errore nell'aggiornamento delle fatture del fornitore", Me, vbCritical)
            Return False
        End If
        If pAvvisaSeNessunaFattura Then
            MSMsgBox("Fatture del fornitore aggiornate.", Me, vbInformation)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Divide la ragione sociale in cognome e nome quando il codice fiscale (di persona fisica) lo
    ''' conferma: si cerca la divisione il cui codice calcolato coincide nelle prime sei lettere.
    ''' </summary>
    Public Function ScorporaRagioneSocialeConVerificaCF() As Boolean
        Dim vParti() As String
        Dim vCF As String = CodiceFiscale.ToUpper.Trim

        If vCF.Length <> 16 OrElse RagioneSociale = "" OrElse (Cognome <> "" AndAlso Nome <> "") Then Return False
        vParti = RagioneSociale.Trim.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        For i As Integer = 1 To vParti.Length - 1
            Dim vCognome As String = String.Join(" ", vParti, 0, i)
            Dim vNome As String = String.Join(" ", vParti, i, vParti.Length - i)
            Dim vMsg As String = ""
            Dim vCalc As String = CF_Calcola(vCognome, vNome, Date.Today, "M", "A000", vMsg)
            If vCalc.Length >= 6 AndAlso vCalc.Substring(0, 6).ToUpper = vCF.Substring(0, 6) Then
                Cognome = vCognome
                Nome = vNome
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Copia nella scheda i dati dell'anagrafica dello studio (la licenza): nome, codici, indirizzi e
    ''' recapiti.
    ''' </summary>
    Public Function InizializzaDaLicenza() As Boolean
        Dim vStudio As CAnagraficaStudio = MainInstaller.AnagraficaStudio
        Dim vNuovoInd As CIndirizzo
        Dim vNuovoRec As CRecapito

        RagioneSociale = vStudio.RagioneSociale
        PartitaIva = vStudio.PartitaIva
        CodiceFiscale = vStudio.CodiceFiscale
        Indirizzi.InvalidaTutti(METHOD_GetRiferimento(System.Reflection.MethodBase.GetCurrentMethod()))
        For Each vInd As CIndirizzo In vStudio.Indirizzi.Validi(True)
            vNuovoInd = Indirizzi.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
            vInd.Clona(False, vNuovoInd, "", True, False, False, Nothing)
        Next
        Recapiti.InvalidaTutti(METHOD_GetRiferimento(System.Reflection.MethodBase.GetCurrentMethod()))
        For Each vRec As CRecapito In vStudio.Recapiti.Validi(True)
            vNuovoRec = Recapiti.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
            vRec.Clona(False, vNuovoRec, "", True, False, False, Nothing)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Per ogni tipo di recapito, se nessuno è predefinito il primo diventa il predefinito.
    ''' </summary>
    Public Sub AssegnaAlmenoUnDefaultPerTipo()
        Dim vTipiVisti As New List(Of Integer)
        Dim vTipiConDefault As New List(Of Integer)

        For Each vRec As CRecapito In Recapiti.Validi(True)
            If vRec.DefaultPerTipo AndAlso AssignedAndSet(vRec.LinkTipoRecapito) Then vTipiConDefault.Add(vRec.LinkTipoRecapito.Id)
        Next
        For Each vRec As CRecapito In Recapiti.Validi(True)
            If AssignedAndSet(vRec.LinkTipoRecapito) Then
                Dim vIdTipo As Integer = vRec.LinkTipoRecapito.Id
                If Not vTipiConDefault.Contains(vIdTipo) AndAlso Not vTipiVisti.Contains(vIdTipo) Then
                    vRec.DefaultPerTipo = True
                    vTipiVisti.Add(vIdTipo)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Le proforme si usano per questo fornitore? L'indicazione sta in SysUtils (chiave "Proforme").
    ''' </summary>
    Public Function GetUtilizzaProforme_DaSysUtils(ByVal pSysUtils As String) As Boolean
        Return TestoValore_GetValore(pSysUtils, "Proforme", , False)
    End Function

    Public Sub SetUtilizzaProforme_InSysUtils(ByVal pSysUtils As String, ByVal pValore As Boolean)
        SysUtils = TestoValore_SetValore(pSysUtils, "Proforme", pValore)
    End Sub

    ''' <summary>
    ''' La voce del tipo di affrancatura scelta per il fornitore del servizio postale indicato (MD o DP);
    ''' Nothing senza preferenza.
    ''' </summary>
    Public Function GetCatalogoAffrancatura(ByVal pFornitoreServizio As CCatalogo) As CCatalogo
        Dim vValore As String
        Dim vFornitoreMD As CCatalogo
        If Not AssignedAndSet(pFornitoreServizio) Then Return Nothing
        vFornitoreMD = MainPostalizzazione.GetCatalogoFornitoreServizioMD
        If AssignedAndSet(vFornitoreMD) AndAlso vFornitoreMD.Id = pFornitoreServizio.Id Then
            vValore = AffrancaturaMD
        Else
            vValore = AffrancaturaDP
        End If
        If vValore = "" Then Return Nothing
        Return MainPostalizzazione.GetCollectionPostaDeliveryType(pFornitoreServizio).TrovaIlPrimoDalValoreDelCampo("Valore", vValore)
    End Function

    ''' <summary>
    ''' Il parametro programma che annota l'ultima richiesta del DURC di questo fornitore per il
    ''' condominio (codice fiscale): sottogruppo "RichiestaDURC", nome "CF fornitore_CF condominio",
    ''' come lo scrive DURC_InviaEmailRichiesta. Nothing se la richiesta non è mai stata fatta o
    ''' il fornitore non ha codice fiscale. Le richieste del servizio DURC e le altre sono annotate
    ''' allo stesso modo, quindi pTMAX non cambia la ricerca.
    ''' </summary>
    Public Function GetParametroRichiestaDUCR(ByVal pCodiceFiscaleCondominio As String, ByVal pTMAX As Boolean) As CParametroSistema
        Dim vCF As String = GetCF_IVA_PerFiscali()
        If vCF = "" Then Return Nothing
        Return GetParametroProgramma("RichiestaDURC", vCF & "_" & pCodiceFiscaleCondominio, False)
    End Function

#End Region

    Public Overrides Function GetParserGeCoOnline() As eGecoonline_TipoDatoParser
        Return eGecoonline_TipoDatoParser.Anagrafica
    End Function

    ''' <summary>
    ''' Il nominativo (o cognome) è obbligatorio; un codice fiscale presente deve essere valido.
    ''' </summary>
    Public Overrides Function VerificaElemento(vSender As Object) As Boolean
        Dim vRagSoc As String = CStr(getCampo("Ragione_Sociale").GetControlValueValido)
        Dim vCognome As String = CStr(getCampo("Cognome").GetControlValueValido)
        Dim vNome As String = CStr(getCampo("Nome").GetControlValueValido)
        Dim vCF As String = CStr(getCampo("CF").GetControlValueValido)
        Dim vErrore As String = ""

        If Trim(vRagSoc) = "" AndAlso Trim(vCognome & vNome) = "" Then
            MSMsgBox("Attenzione! E' necessario specificare il nominativo (ragione sociale o cognome e nome).", Me, vbCritical)
            Return False
        End If
        If Trim(vCF) <> "" AndAlso Not ValidazioneCodiceFiscale(vCF, True, vErrore) Then
            MSMsgBox("Attenzione! Codice fiscale non valido: " & vErrore, Me, vbCritical)
            Return False
        End If
        Return MyBase.VerificaElemento(vSender)
    End Function

    Friend Overrides Function CheckDati(ByVal vFermaSuErrore As Boolean, ByVal vSender As Object) As Boolean
        If Not VerificaElemento(vSender) Then Return False
        Return MyBase.CheckDati(vFermaSuErrore, vSender)
    End Function

End Class
