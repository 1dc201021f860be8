' Loads catalogue lookup lists from the database and registers each one on the database manager
' passed in, where it can be reached by a string key. The single override builds every list the
' same way. It creates a fresh CPerCollection, attaches conditions that pick catalogue rows by
' their Dominio and Sotto_Dominio columns, and loads those rows as CCatalogo items with
' TipoCaricamentoFigli.Immediato. It then adds the filled collection to
' vGestoreDb.CollezioniGlobali. The blocks run strictly top to bottom and share only the reused
' local variable and that registry, and the method reports True once the last list is added.
Imports TalleRio.FunzioniComuni

Partial Public Class CMSInstaller
    Inherits CBaseInstaller

    ''' <summary>
    ''' Returns True whenever it reaches its last statement. Nothing here catches exceptions, so a
    ''' failure in any constructor, load or Add ends the method with the earlier lists already
    ''' registered and the later ones absent. Each call adds every key again, so calling it twice on
    ''' the same manager repeats all of those Add calls. The manager passed in receives every load
    ''' call and every registration, whichever database object each constructor is given.
    ''' </summary>
    Public Overrides Function InizializzaCollezioniGlobali(ByVal vGestoreDb As CGestoreDB) As Boolean

        ' The constructor arguments True and Nothing are the same in every block. The third
        ' argument here is the caller's manager, as it is in the first six blocks only.
        Dim miaPerCollection As New CPerCollection(True, Nothing, vGestoreDb)

        ' Clears LimitaRecordRisultati before any condition is added or any load runs. Blocks that
        ' omit this assignment leave the property at whatever value the constructor gives it.
        miaPerCollection.LimitaRecordRisultati = False

        ' The quote marks are joined onto the value, so "'" & "Catalogo" & "'" becomes the text
        ' 'Catalogo', quotes included, which the filter gets as its comparison value for the
        ' Dominio field. Because the quotes come from plain concatenation, a value with its own
        ' single quote would break the quoting. FiltroDominio is the name given to the Dominio
        ' condition in every block.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Catalogo" & "'", True, "", "FiltroDominio"))
        ' Paired with the domain condition, this narrows the rows to one Dominio and Sotto_Dominio
        ' pair. Here the condition carries the name FiltroSotto_Dominio, while several later
        ' blocks leave that name empty.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Tipi_Dominio" & "'", True, "", "FiltroSotto_Dominio"))
        ' The arguments are, in order: the item type CCatalogo, a caption string, False, the
        ' child-loading mode Immediato and the caller's manager. Only the two print-layout blocks
        ' further down pass True in the third position.
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipologie Dati di Catalogo", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        ' Registration follows the load, so the object stored under TipiDominio is already filled
        ' when the method moves on. The registry keeps its own reference, so giving
        ' miaPerCollection a new instance below does not change what is stored here.
        vGestoreDb.CollezioniGlobali.Add("TipiDominio", miaPerCollection)

        'livelli permessi
        miaPerCollection = New CPerCollection(True, Nothing, vGestoreDb)
        ' A new instance is built before each list. Without it, the conditions below would be
        ' added to the collection already registered under TipiDominio, and the Add call would
        ' store the same object a second time.
        miaPerCollection.LimitaRecordRisultati = False

        ' The Utenti domain with Id_Livello_Permesso is registered as LivelliPermessi. Neither
        ' filter value is spelled like the key, so a lookup must use the key string itself.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Utenti" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Livello_Permesso" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Livelli Permessi", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("LivelliPermessi", miaPerCollection)

        'Tipi votazioni verbali
        miaPerCollection = New CPerCollection(True, Nothing, vGestoreDb)
        ' Same uncapping step as in the first block, again before the conditions are attached.
        miaPerCollection.LimitaRecordRisultati = False

        ' The domain text contains a space. Since the whole value is wrapped in quotes in one
        ' piece, it reaches the filter as 'Votazioni Verbali'.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Votazioni Verbali" & "'", True, "", "FiltroDominio"))
        ' Id_Tipo is the subdomain of many lists in this method, among them Verbali, Unità
        ' Immobiliari, Assemblee, Contatori, Tabelle Millesimali and Registrazioni Contabili. Only
        ' the Dominio condition keeps those lists apart.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo" & "'", True, "", "FiltroSotto_Dominio"))
        ' The caption Votazioni Verbali differs from the key TipiVotazioniVerbale used in the Add
        ' call.
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Votazioni Verbali", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiVotazioniVerbale", miaPerCollection)

        'Oggetti di sistema
        miaPerCollection = New CPerCollection(True, Nothing, vGestoreDb)
        miaPerCollection.LimitaRecordRisultati = False

        ' The domain Permessi differs from DettagliPermessi, which the TipiOggettiPermessi block
        ' uses further down. The two lists filter on different Dominio values and different
        ' subdomains.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Permessi" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Tipo_Oggetto_di_Sistema" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Oggetti di Sistema", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        ' The key OggettiSistema is shorter than the subdomain Tipo_Oggetto_di_Sistema, so the two
        ' strings cannot stand in for each other when the list is looked up.
        vGestoreDb.CollezioniGlobali.Add("OggettiSistema", miaPerCollection)

        'tipi sottodominio
        miaPerCollection = New CPerCollection(True, Nothing, vGestoreDb)
        miaPerCollection.LimitaRecordRisultati = False

        ' Only this block adds no Dominio condition. The list is bounded by Sotto_Dominio alone
        ' and takes Tipi_Sotto_Dominio rows whatever their domain.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Tipi_Sotto_Dominio" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipologie Sottodominio", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiSottoDominio", miaPerCollection)

        'tipi recapiti
        miaPerCollection = New CPerCollection(True, Nothing, vGestoreDb)
        miaPerCollection.LimitaRecordRisultati = False

        ' Recapiti with Id_Tipo_Recapito is the last list whose constructor receives the caller's
        ' manager.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Recapiti" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo_Recapito" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipologie Recapiti", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiRecapiti", miaPerCollection)

        'tipi Verbali
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)
        ' From this block on, the constructor receives FunzioniEStampeBralaTix.MainDB instead
        ' of vGestoreDb. CaricaElementi and the registration still receive vGestoreDb.
        miaPerCollection.LimitaRecordRisultati = False

        ' This differs from the Votazioni Verbali block above only in the domain text, Verbali.
        ' The subdomain Id_Tipo is the same, so the domain alone separates TipiVerbali from
        ' TipiVotazioniVerbale.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Verbali" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipologie Verbali", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiVerbali", miaPerCollection)

        'tipi ruoli
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)
        miaPerCollection.LimitaRecordRisultati = False

        ' Ruoli with Id_Tipo_Ruolo is registered as TipiRuoli. The caption Tipologie Ruoli is a
        ' separate argument and is not used as the key.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Ruoli" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo_Ruolo" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipologie Ruoli", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiRuoli", miaPerCollection)

        'tipi Numeri Utili
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)
        miaPerCollection.LimitaRecordRisultati = False

        ' NumeriUtili is written without a space, unlike most multiword domains here. The equality
        ' condition compares against exactly that spelling.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "NumeriUtili" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo_NumeroUtile" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipi Numeri Utili", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiNumeriUtili", miaPerCollection)

        'tipi Oggetti Permessi
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)
        miaPerCollection.LimitaRecordRisultati = False

        ' DettagliPermessi with Id_Tipo_Oggetto is a different domain from Permessi above, so the
        ' OggettiSistema and TipiOggettiPermessi lists do not share rows through these conditions.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "DettagliPermessi" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo_Oggetto" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipi Oggetti Permesso", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiOggettiPermessi", miaPerCollection)

        'tipi UI
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)
        miaPerCollection.LimitaRecordRisultati = False

        ' Unità Immobiliari is also the domain of TipologiaImmobileCatastale and
        ' TipologiaImmobiliareAbitativa below, each with its own subdomain. The accented letter in
        ' the literal stays intact only as long as the source file's encoding keeps it.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Unità Immobiliari" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipi UI", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiUI", miaPerCollection)

        'tipi indirizzi
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)
        miaPerCollection.LimitaRecordRisultati = False

        ' Indirizzi with Id_Tipo_Indirizzo is registered as TipiIndirizzi. The pattern matches the
        ' blocks around it, with LimitaRecordRisultati cleared first.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Indirizzi" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo_Indirizzo" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipologie Indirizzi", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiIndirizzi", miaPerCollection)

        'tipi Titoli
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)
        miaPerCollection.LimitaRecordRisultati = False

        ' Anagrafica is the domain of six lists in this method: titles, categories,
        ' REA_SocioUnico, REA_Liquidazione, Sesso and TipoFrontalieroSvizzero. Each is told apart
        ' only by its Sotto_Dominio value.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Anagrafica" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo_Titolo" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipologie Titoli Onorifici", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiTitoliOnorifici", miaPerCollection)

        'tipi categorie
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)
        miaPerCollection.LimitaRecordRisultati = False

        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Anagrafica" & "'", True, "", "FiltroDominio"))
        ' Same domain as the titles list just above, with the subdomain Id_Categoria. The result
        ' is registered as TipiCategorie, while the caption says Categorie Anagrafica.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Categoria" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Categorie Anagrafica", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiCategorie", miaPerCollection)


        'tipi esercizi
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)
        miaPerCollection.LimitaRecordRisultati = False

        ' Esercizi with Id_Tipo_Esercizio is registered as TipiEsercizi.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Esercizi" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo_Esercizio" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipologie di Esercizi", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiEsercizi", miaPerCollection)

        'tipi assemblea
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)
        miaPerCollection.LimitaRecordRisultati = False

        ' Assemblee is yet another domain that uses the shared subdomain Id_Tipo. This list is
        ' registered as TipiAssemblea.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Assemblee" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipi di assemblea", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiAssemblea", miaPerCollection)

        'tipi capitoli
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)
        ' Last block, until the TipologiaSoggettoLavoriPartiComuni and CausaliCBI lists, that
        ' clears LimitaRecordRisultati. The blocks in between skip the assignment.
        miaPerCollection.LimitaRecordRisultati = False

        ' The domain Piano dei conti contains spaces and is passed inside one pair of quotes, so
        ' it reaches the filter as 'Piano dei conti'.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Piano dei conti" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo_Capitolo" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipo capitoli di spesa", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiCapitoli", miaPerCollection)

        'Codici tributo F24
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Fiscali is also the domain of F24_TipoVersamentoCumulativo and FiscaliTipologiaInvio
        ' further down.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Fiscali" & "'", True, "", "FiltroDominio"))
        ' This Sotto_Dominio condition gets an empty name instead of FiltroSotto_Dominio. The same
        ' empty name recurs in a run of blocks down to TipiTabelleMillesimale and in several
        ' Fiscali, accounting and FatturazioneElettronica blocks later.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Codice_Tributo_F24" & "'", True, "", ""))
        ' Here, as from this block onward except where set explicitly, no LimitaRecordRisultati
        ' assignment comes before the load.
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Codici tributo F24", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("CodiciTributoF24", miaPerCollection)


        'Diciture condomini
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Condomini with Id_Tipo_Dicitura is registered under TipiDicitura. The caption Diciture
        ' condomini is not the key.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Condomini" & "'", True, "", "FiltroDominio"))
        ' Empty condition name again. The filter value is still compared the same way as in the
        ' named conditions.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo_Dicitura" & "'", True, "", ""))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Diciture condomini", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiDicitura", miaPerCollection)

        'Tipi Banche
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Banche with Id_Tipo_Banca is registered as TipiBanca.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Banche" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo_Banca" & "'", True, "", ""))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipologie banche", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiBanca", miaPerCollection)
        'tipi Causali Registrazione
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Registrazioni Contabili is also the domain of CategorieRegistrazione later on, so this
        ' list and that one differ only in the subdomain.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Registrazioni Contabili" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo" & "'", True, "", ""))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipologie Registrazioni Contabili", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiRegistrazione", miaPerCollection)

        'tipi Causali Fattura
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Fatture is also the domain of TipiFattura further down. That block filters on
        ' Id_Tipo_Fattura rather than Id_Tipo_Causale.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Fatture" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo_Causale" & "'", True, "", ""))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipologie Causali", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiCausale", miaPerCollection)


        'tipi Registrazione (Pagamento)
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Registrazioni Contabili Pagamenti is shared by TipiPagamento, TipiOperazioniPagamento
        ' and TipiVerificaPagamento. The three lists differ only in the Sotto_Dominio value.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Registrazioni Contabili Pagamenti" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo_Pagamento" & "'", True, "", ""))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipologie Registrazioni Pagamenti", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiPagamento", miaPerCollection)

        'tipi Contatori
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Contatori with Id_Tipo is registered as TipiContatore. The
        ' Contatori_CriterioRettificaConsumi list below uses the same domain with its own
        ' subdomain.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Contatori" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo" & "'", True, "", ""))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipi di contatore", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiContatore", miaPerCollection)

        'tipi regitrazioni operazione
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Same domain as TipiPagamento above, but with Id_Tipo_Operazione as the subdomain, so the
        ' two lists select different rows.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Registrazioni Contabili Pagamenti" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo_Operazione" & "'", True, "", ""))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipologie Operazioni Pagamenti", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiOperazioniPagamento", miaPerCollection)

        'Tipi tabelle millesimali
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Tabelle Millesimali with the shared subdomain Id_Tipo is registered as
        ' TipiTabelleMillesimale, a key that differs from the caption.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Tabelle Millesimali" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo" & "'", True, "", ""))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipi di tabelle millesimali", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiTabelleMillesimale", miaPerCollection)

        'Tipi schede lavori
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Scheda lavoro is the domain of two lists in a row, TipiSchedeLavori and
        ' EsitiSchedeLavori. They differ only in the subdomain, Tipi versus Esiti.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Scheda lavoro" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Tipi" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipologie delle schede di lavoro", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiSchedeLavori", miaPerCollection)

        'Esiti schede lavori
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Same domain as the block above, with the subdomain Esiti, so the rows of the two lists
        ' are selected separately.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Scheda lavoro" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Esiti" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Esiti delle schede di lavoro", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("EsitiSchedeLavori", miaPerCollection)

        'tPriorità schede lavori
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Both the domain and the subdomain contain accented letters, and the subdomain Ordine di
        ' priorità also contains spaces. Each is sent whole between the added quotes.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Priorità" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Ordine di priorità" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Priorità", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("OrdineDiPriorità", miaPerCollection)

        'Tipi impaginazione modello stampa
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Modello di Stampa with Id_Tipo_Impaginazione is shared by this list and
        ' TipiImpaginazioneTesto. A third condition on SysUtils decides which rows each of them
        ' gets.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Modello di Stampa" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo_Impaginazione" & "'", True, "", "FiltroSotto_Dominio"))
        ' The operator has spaces on both sides and the value null is passed without quotes,
        ' unlike the quoted comparison values elsewhere. This list therefore takes the rows whose
        ' SysUtils is null.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "SysUtils", " is ", "null", True, "", "FiltroUtils"))
        ' True in the third argument position appears only here and in the Testo variant below.
        ' Every other load passes False.
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipi di impaginazione del modello di stampa", True, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiImpaginazione", miaPerCollection)

        'Tipi impaginazione modello stampa testo
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' The same domain and subdomain as TipiImpaginazione just above. Only the SysUtils
        ' condition that follows tells the two lists apart.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Modello di Stampa" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo_Impaginazione" & "'", True, "", "FiltroSotto_Dominio"))
        ' Compares SysUtils with the quoted text Testo. A value cannot be both null and Testo, so
        ' this condition and the null one above select different rows for that column.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "SysUtils", " = ", "'Testo'", True, "", "FiltroUtils"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipi di impaginazione del modello di stampa Testo", True, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiImpaginazioneTesto", miaPerCollection)

        'tipi fatture
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Fatture with Id_Tipo_Fattura is registered as TipiFattura. Unlike the TipiCausale block,
        ' this condition keeps the name FiltroSotto_Dominio.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Fatture" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo_Fattura" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipologie fatture", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiFattura", miaPerCollection)

        'tipi allineamento righe modelli di stampa
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' A third list from Modello di Stampa, with subdomain Id_Tipo_Allineamento. It adds no
        ' SysUtils condition, so that column does not narrow it.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Modello di Stampa" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo_Allineamento" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipologie Allineamento", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiAllineamento", miaPerCollection)

        'Tipi flussi MAV
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Flussi is the domain of two lists, TipiFlussiMAV and TipiFlussiBON. Here the subdomain
        ' is MAV.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Flussi" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "MAV" & "'", True, "", "FiltroSotto_Dominio"))
        ' The caption string starts with a space, and so does the one in the next block.
        miaPerCollection.CaricaElementi(GetType(CCatalogo), " Tipologie flussi MAV", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiFlussiMAV", miaPerCollection)

        'Tipi flussi pagamento
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Flussi" & "'", True, "", "FiltroDominio"))
        ' Flussi with Id_Tipo_Flusso is registered as TipiFlussiBON. That key appears in neither
        ' filter value, so it must be used exactly as written in the Add call.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo_Flusso" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), " Tipologie flussi pagamenti", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiFlussiBON", miaPerCollection)

        'Origine Barcode
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Codici rate with Origine is registered as OrigineBarcode. The caption Origine is also
        ' reused by the Lettere stato block below.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Codici rate" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Origine" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Origine", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("OrigineBarcode", miaPerCollection)

        'Tipi sollecito
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Lettere is the domain of three consecutive lists. This one takes the subdomain Sollecito
        ' and is registered as TipiLettereSollecito.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Lettere" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Sollecito" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipo lettere sollecito", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiLettereSollecito", miaPerCollection)

        'Coda invio Lettere stato
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Lettere" & "'", True, "", "FiltroDominio"))
        ' Lettere with Stato is registered under the key Lettere. The caption Origine is the same
        ' string passed for OrigineBarcode above.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Stato" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Origine", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("Lettere", miaPerCollection)

        'Coda invio Lettere per tipo rete
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' The filter pair here is identical to the previous block's, Lettere with Stato. The rows
        ' selected match, but this block builds and registers its own separate collection instance
        ' under TipiUpload.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Lettere" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Stato" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipi di trasmissione dati", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiUpload", miaPerCollection)

        'Tipi flussi
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' The quotes are written straight into the literal. 'Multidialogo' here is the same text
        ' that "'" & "Multidialogo" & "'" produces in the blocks that follow.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'Multidialogo'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'MD_Tipo_Flusso'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "MD_Tipo_Flusso", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        ' For this list the caption, the subdomain and the key are all MD_Tipo_Flusso.
        vGestoreDb.CollezioniGlobali.Add("MD_Tipo_Flusso", miaPerCollection)

        'Modalitò
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Multidialogo is the domain of ten lists in this method, each picked out by its own MD_
        ' or FornitoreServizio subdomain.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Multidialogo" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "MD_Posta_Mode" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "MD_Posta_Mode", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("MD_Posta_Mode", miaPerCollection)

        'PageMode
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Subdomain MD_Posta_PageMode, registered under the same string as its key.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Multidialogo" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "MD_Posta_PageMode" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "MD_Posta_PageMode", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("MD_Posta_PageMode", miaPerCollection)

        'PrintColor
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Subdomain MD_Posta_PrintColor. The caption and the key again repeat the subdomain text.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Multidialogo" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "MD_Posta_PrintColor" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "MD_Posta_PrintColor", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("MD_Posta_PrintColor", miaPerCollection)

        'DeliveryTipe
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Multidialogo" & "'", True, "", "FiltroDominio"))
        ' The subdomain, the caption and the key all use the spelling MD_Posta_DeliveryTipe. A
        ' lookup has to use that exact spelling.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "MD_Posta_DeliveryTipe" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "MD_Posta_DeliveryTipe", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("MD_Posta_DeliveryTipe", miaPerCollection)

        'MD_StatoSpedizione
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Multidialogo" & "'", True, "", "FiltroDominio"))
        ' Subdomain MD_Stato, registered as MD_Stato.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "MD_Stato" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "MD_Stato", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("MD_Stato", miaPerCollection)

        'MD_SMS_DeliveryType
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Multidialogo" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "MD_SMS_DeliveryType" & "'", True, "", "FiltroSotto_Dominio"))
        ' The caption MD_Stato is the same as in the previous block, while the subdomain and the
        ' key are MD_SMS_DeliveryType.
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "MD_Stato", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("MD_SMS_DeliveryType", miaPerCollection)

        'TipiAllegato
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Allegati with TipiAllegato is registered as TipiAllegato. The caption and the key match
        ' the subdomain.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Allegati" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "TipiAllegato" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "TipiAllegato", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiAllegato", miaPerCollection)


        'RaggruppamentoCreazioneF24
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)
        ' The domain F24 is different from Fiscali, which holds CodiciTributoF24. The two F24
        ' grouping lists below come only from F24.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "F24" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "RaggruppamentoCreazioneF24" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "RaggruppamentoCreazioneF24", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("RaggruppamentoCreazioneF24", miaPerCollection)

        'RaggruppamentoCreazioneF24Erario
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Same F24 domain as the list above. The subdomain RaggruppamentoCreazioneF24Erario keeps
        ' its rows apart from RaggruppamentoCreazioneF24.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "F24" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "RaggruppamentoCreazioneF24Erario" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "RaggruppamentoCreazioneF24Erario", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("RaggruppamentoCreazioneF24Erario", miaPerCollection)

        'TipiAnticipi
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Anticipi with TipiAnticipi is registered under that same name.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Anticipi" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "TipiAnticipi" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "TipiAnticipi", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiAnticipi", miaPerCollection)

        'TipiAgenda
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Agenda is the domain of this list and the unit-of-measure list below, which are
        ' separated by the subdomains TipiAgenda and Id_Tipo_UM_x_Alert.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Agenda" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "TipiAgenda" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "TipiAgenda", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiAgenda", miaPerCollection)

        'Tipi Unità Misura Agenda
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Agenda" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo_UM_x_Alert" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipi Unità Misura Agenda", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        ' This key contains spaces and an accented letter, Tipi Unità Misura Agenda, unlike the
        ' compact keys around it.
        vGestoreDb.CollezioniGlobali.Add("Tipi Unità Misura Agenda", miaPerCollection)

        'ServiziGeCo
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' GestoreServizi is the domain of two lists in a row, ServiziGeCo and Rivenditori, which
        ' differ only in the subdomain.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "GestoreServizi" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "ServiziGeCo" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "ServiziGeCo", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("ServiziGeCo", miaPerCollection)

        'Rivenditori
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Same domain as ServiziGeCo, with the subdomain Rivenditori.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "GestoreServizi" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Rivenditori" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Rivenditori", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("Rivenditori", miaPerCollection)

        'Tipi Eccezioni
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Eccezioni is the domain of TipiEccezioni and AzioniEccezioni, which are separated by the
        ' subdomain.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Eccezioni" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "TipiEccezioni" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "TipiEccezioni", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiEccezioni", miaPerCollection)

        'AzioniEccezioni
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Same domain as TipiEccezioni, with the subdomain AzioniEccezioni.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Eccezioni" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "AzioniEccezioni" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "AzioniEccezioni", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("AzioniEccezioni", miaPerCollection)


        'Tipi Beni Comuni
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Categorie Beni Comuni uses the shared subdomain Id_Tipo, so only this domain text
        ' separates the list from the other Id_Tipo lists.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Categorie Beni Comuni" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "TipiCategorieBeniComuni", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiCategorieBeniComuni", miaPerCollection)

        'Vettori
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Pre-quoted literals as in the MD_Tipo_Flusso block. MD_Vettore is the subdomain, the
        ' caption and the key.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'Multidialogo'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'MD_Vettore'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "MD_Vettore", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("MD_Vettore", miaPerCollection)

        'Categorie dati mancanti
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "DatiMancanti" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "CategoriaDatiMancanti" & "'", True, "", "FiltroSotto_Dominio"))
        ' The caption VerificaDatiMancanti differs from the subdomain CategoriaDatiMancanti, which
        ' is also the registration key.
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "VerificaDatiMancanti", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("CategoriaDatiMancanti", miaPerCollection)

        'Stato Non conformita
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' The domain Non Conformità contains an accented letter. The subdomain Id_Tipo_Stato is
        ' registered as TipiStatoNonConformità.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Non Conformità" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "Id_Tipo_Stato" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "TipiStatoNonConformità", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiStatoNonConformità", miaPerCollection)

        'TipiModelliAvvisi
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' ModelliAvvisi is also the domain of CanaliAttivitàModelliAvvisi further down.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "ModelliAvvisi" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "TipiModelliAvvisi" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "TipiModelliAvvisi", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiModelliAvvisi", miaPerCollection)

        'DopoPubblicazioneDocumento
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' The domain PubblicazioneSuGecoonline with DopoPubblicazioneDocumento is registered under
        ' the subdomain's name.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "PubblicazioneSuGecoonline" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "DopoPubblicazioneDocumento" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "DopoPubblicazioneDocumento", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("DopoPubblicazioneDocumento", miaPerCollection)

        'TipoSpesaCertificazioneStraordinaria
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' CertificazioneStraordinaria is the domain of three lists: this one,
        ' TipologiaSoggettoLavoriPartiComuni and TipoIntervento18.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "CertificazioneStraordinaria" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "TipoSpesaCertificazioneStraordinaria" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "TipoSpesaCertificazioneStraordinaria", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipoSpesaCertificazioneStraordinaria", miaPerCollection)

        'TipologiaImmobileCatastale
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' The second list from Unità Immobiliari, taking the subdomain TipologiaImmobileCatastale
        ' instead of Id_Tipo.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Unità Immobiliari" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "TipologiaImmobileCatastale" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "TipologiaImmobileCatastale", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipologiaImmobileCatastale", miaPerCollection)

        'TipologiaSoggettoLavoriPartiComuni
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)
        ' This block clears LimitaRecordRisultati again, as do CausaliCBI and the blocks up to
        ' TipiCapitoli. The lists in between leave it unset.
        miaPerCollection.LimitaRecordRisultati = False

        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "CertificazioneStraordinaria" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "TipologiaSoggettoLavoriPartiComuni" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "TipologiaSoggettoLavoriPartiComuni", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipologiaSoggettoLavoriPartiComuni", miaPerCollection)

        'CausaliCBI
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)
        ' Cleared before the conditions, in the same order as the earliest blocks.
        miaPerCollection.LimitaRecordRisultati = False

        ' The domain CBI with the subdomain CausaliCBI is registered as CausaliCBI.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "CBI" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "CausaliCBI" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "CausaliCBI", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("CausaliCBI", miaPerCollection)

        'Fornitori servizio
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Multidialogo" & "'", True, "", "FiltroDominio"))
        ' FornitoreServizio carries no MD_ prefix in the subdomain or the caption, but the key
        ' adds one: MD_FornitoreServizio.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "FornitoreServizio" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "FornitoreServizio", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("MD_FornitoreServizio", miaPerCollection)

        'TipologiaImmobiliareAbitativa
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' The third list from Unità Immobiliari, with subdomain TipologiaImmobiliareAbitativa.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Unità Immobiliari" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "TipologiaImmobiliareAbitativa" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "TipologiaImmobiliareAbitativa", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipologiaImmobiliareAbitativa", miaPerCollection)

        'MD_Fatturazione
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' The last Multidialogo list, subdomain MD_Fatturazione, registered under that same
        ' string.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Multidialogo" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "MD_Fatturazione" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "MD_Fatturazione", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("MD_Fatturazione", miaPerCollection)


        'TipiVerificaPagamento
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' The third list from Registrazioni Contabili Pagamenti, with the subdomain
        ' TipiVerificaPagamento.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Registrazioni Contabili Pagamenti" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "TipiVerificaPagamento" & "'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "TipiVerificaPagamento", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipiVerificaPagamento", miaPerCollection)

        'F24_TipoVersamentoCumulativo
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Fiscali" & "'", True, "", "FiltroDominio"))
        ' Fiscali again, with the empty condition name on the subdomain, as in the
        ' CodiciTributoF24 block.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "F24_TipoVersamentoCumulativo" & "'", True, "", ""))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "F24_TipoVersamentoCumulativo", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("F24_TipoVersamentoCumulativo", miaPerCollection)

        'RegimeFiscale
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' FatturazioneElettronica is the domain of seven lists in this method, and each of them
        ' leaves the subdomain condition name empty.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "FatturazioneElettronica" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "RegimeFiscale" & "'", True, "", ""))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "RegimeFiscale", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("RegimeFiscale", miaPerCollection)

        'TipoRitenutaAcconto
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Subdomain TipoRitenutaAcconto, registered under that same name.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "FatturazioneElettronica" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "TipoRitenutaAcconto" & "'", True, "", ""))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "TipoRitenutaAcconto", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipoRitenutaAcconto", miaPerCollection)

        'TipoCassaPrevidenziale
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Subdomain TipoCassaPrevidenziale, registered under that same name.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "FatturazioneElettronica" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "TipoCassaPrevidenziale" & "'", True, "", ""))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "TipoCassaPrevidenziale", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipoCassaPrevidenziale", miaPerCollection)

        'NaturaEsenzioneIVA
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Subdomain NaturaEsenzioneIVA, registered under that same name.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "FatturazioneElettronica" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "NaturaEsenzioneIVA" & "'", True, "", ""))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "NaturaEsenzioneIVA", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("NaturaEsenzioneIVA", miaPerCollection)

        'FormatoTrasmissione
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Subdomain FormatoTrasmissione, registered under that same name.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "FatturazioneElettronica" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "FormatoTrasmissione" & "'", True, "", ""))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "FormatoTrasmissione", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("FormatoTrasmissione", miaPerCollection)

        'CategorieRegistrazione
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Registrazioni Contabili with CategorieRegistrazione, the second list from this domain
        ' after TipiRegistrazione. It also has an empty subdomain condition name.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Registrazioni Contabili" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "CategorieRegistrazione" & "'", True, "", ""))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Categorie Registrazioni Contabili", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("CategorieRegistrazione", miaPerCollection)

        'SDI_StatoXML
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Subdomain SDI_StatoXML, which is also the caption and the key.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "FatturazioneElettronica" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "SDI_StatoXML" & "'", True, "", ""))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "SDI_StatoXML", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("SDI_StatoXML", miaPerCollection)

        'CondizioniPagamento
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' The last FatturazioneElettronica list, subdomain CondizioniPagamento.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "FatturazioneElettronica" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "CondizioniPagamento" & "'", True, "", ""))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "CondizioniPagamento", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("CondizioniPagamento", miaPerCollection)

        'REA_SocioUnico
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' From here the blocks often write pre-quoted literals such as 'Anagrafica'. These give
        ' the same text as the concatenated form.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'Anagrafica'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'REA_SocioUnico'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "REA Socio Unico", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("REA_SocioUnico", miaPerCollection)

        'REA_Liquidazione
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Same domain as REA_SocioUnico, with the subdomain REA_Liquidazione. The caption REA
        ' Stato Liquidazione is not the key.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'Anagrafica'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'REA_Liquidazione'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "REA Stato Liquidazione", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("REA_Liquidazione", miaPerCollection)

        'Contatori_CriterioRettificaConsumi
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' The second list from Contatori. Unlike TipiContatore, its subdomain condition keeps the
        ' name FiltroSotto_Dominio.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'Contatori'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'Contatori_CriterioRettificaConsumi'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Criteri rettifica consumi", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("Contatori_CriterioRettificaConsumi", miaPerCollection)

        'CLPC_TipoCessioneCredito
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' CLPC is the domain of three lists. Here the subdomain TipoCessioneCredito has no prefix,
        ' while the key adds CLPC_.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'CLPC'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'TipoCessioneCredito'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipologia di cessione del credito", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("CLPC_TipoCessioneCredito", miaPerCollection)

        'TipoCodiceFlussoFattureTelematiche
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' FattureTelematiche with TipoCodiceFlusso is registered under the longer key
        ' TipoCodiceFlussoFattureTelematiche.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'FattureTelematiche'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'TipoCodiceFlusso'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Tipologia codice flusso", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipoCodiceFlussoFattureTelematiche", miaPerCollection)

        'CLPC_CriterioAccorpamentoInterventi
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' Same CLPC domain, but this subdomain already carries the CLPC_ prefix. The key is
        ' CLPC_CriterioAccorpamentoInterventi.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'CLPC'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'CLPC_CriterioAccorpamentoInterventi'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Criterio di accorpamento interventi", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("CLPC_CriterioAccorpamentoInterventi", miaPerCollection)

        'CodificaTesto
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' The domain Impostazioni with subdomain CodificaTesto is registered as CodificaTesto.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'Impostazioni'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'CodificaTesto'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "CodificaTesto", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("CodificaTesto", miaPerCollection)

        'CR_AllineamentoOrizzontale
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' The domain CrystalReport with subdomain CR_AllineamentoOrizzontale. Its caption and key
        ' repeat the subdomain.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'CrystalReport'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'CR_AllineamentoOrizzontale'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "CR_AllineamentoOrizzontale", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("CR_AllineamentoOrizzontale", miaPerCollection)

        'Sesso
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' The Anagrafica list with subdomain Id_Tipo_Sesso is registered under the short key
        ' Sesso.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'Anagrafica'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'Id_Tipo_Sesso'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "Sesso", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("Sesso", miaPerCollection)

        'CanaliAttivitàModelliAvvisi
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' The second ModelliAvvisi list. Its subdomain, caption and key contain an accented
        ' letter.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'ModelliAvvisi'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'CanaliAttivitàModelliAvvisi'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "CanaliAttivitàModelliAvvisi", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("CanaliAttivitàModelliAvvisi", miaPerCollection)
        'FiscaliTipologiaInvio
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' The third Fiscali list, again with an empty subdomain condition name.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'" & "Fiscali" & "'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'" & "FiscaliTipologiaInvio" & "'", True, "", ""))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "FiscaliTipologiaInvio", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("FiscaliTipologiaInvio", miaPerCollection)

        'TipoIntervento18
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' The last CertificazioneStraordinaria list, subdomain TipoIntervento18.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'CertificazioneStraordinaria'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'TipoIntervento18'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "TipoIntervento18", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipoIntervento18", miaPerCollection)

        'CLPC_TipoCessionario
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' The third CLPC list. The subdomain TipoCessionario has no prefix, and the key
        ' CLPC_TipoCessionario adds it.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'CLPC'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'TipoCessionario'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "CLPC_TipoCessionario", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("CLPC_TipoCessionario", miaPerCollection)

        'ISA_CriterioCalcoloSpeseAmministrate
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' The domain ModelloISA with subdomain ISA_CriterioCalcoloSpeseAmministrate is registered
        ' under that same string.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'ModelloISA'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'ISA_CriterioCalcoloSpeseAmministrate'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "ISA_CriterioCalcoloSpeseAmministrate", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("ISA_CriterioCalcoloSpeseAmministrate", miaPerCollection)

        'TipoFrontalieroSvizzero
        miaPerCollection = New CPerCollection(True, Nothing, FunzioniEStampeBralaTix.MainDB)

        ' The last Anagrafica list, subdomain TipoFrontalieroSvizzero.
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Dominio", "=", "'Anagrafica'", True, "", "FiltroDominio"))
        miaPerCollection.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "=", "'TipoFrontalieroSvizzero'", True, "", "FiltroSotto_Dominio"))
        miaPerCollection.CaricaElementi(GetType(CCatalogo), "TipoFrontalieroSvizzero", False, TipoCaricamentoFigli.Immediato, vGestoreDb)
        vGestoreDb.CollezioniGlobali.Add("TipoFrontalieroSvizzero", miaPerCollection)
        ' Reached only when every block above has run without an exception, so True is the only
        ' value this method returns.
        Return True
    End Function

End Class
