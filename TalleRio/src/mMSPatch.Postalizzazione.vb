' Runs one-off data patches, each a Boolean function that reports success to its caller. Some add
' entries to global catalog collections through CatalogoGlobale_Crea, some import e-mail, SMS and
' notice texts for communication models, and one rewrites merge fields in print models. Others
' grant user rights or move values out of the pipe-separated SysUtils text into their own
' properties. The load-and-update patches load a CPerCollection, change each object, and persist
' it only when its State is no longer psNoModificato.
Partial Public Module mMSPatch


    ''' <summary>
    ''' Creates two entries in the "ServiziGeCo" collection, POSTMD and then POSTDP. Each call is
    ''' checked with Assigned, and the first failure logs the sigla and returns False, so POSTDP is
    ''' not attempted when POSTMD fails. Unlike the other catalog calls in this module, the sigla is
    ''' also passed as the eighth argument.
    ''' </summary>
    Public Function PatchCreaCatalogoServiziFornitoriPostalizzazione(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim NomeProduttore As String = "ServiziGeCo"
        Dim siglaProduttore As String = "POSTMD"
        Dim descrizioneProduttore As String = "Multidialogo"
        ' Set to True again before every creation below, so each call starts from the same flag
        ' value.
        Dim bValidoperch As Boolean = True
        If Not Assigned(CatalogoGlobale_Crea(NomeProduttore, siglaProduttore, descrizioneProduttore, bValidoperch, Nothing, True, False, siglaProduttore, "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: " & siglaProduttore, "Patch", "", Nothing)
            Return False
        End If

        ' All three variables are reassigned for the second entry, so nothing carries over from
        ' POSTMD.
        NomeProduttore = "ServiziGeCo"
        siglaProduttore = "POSTDP"
        descrizioneProduttore = "Documenti Postali"
        bValidoperch = True
        If Not Assigned(CatalogoGlobale_Crea(NomeProduttore, siglaProduttore, descrizioneProduttore, bValidoperch, Nothing, True, False, siglaProduttore, "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo GestoreServizi: " & siglaProduttore, "Patch", "", Nothing)
            Return False
        End If


        Return True

    End Function


    ''' <summary>
    ''' Adds seven entries across three collections: SAILPOST, DP and UNICA to MD_Vettore; LIBRO and
    ''' BOLLPOST to MD_Posta_PageMode; and POSTA4 and MULTIBOX to MD_Posta_DeliveryTipe. The steps
    ''' run in that order. The first failed creation logs its collection and value and returns
    ''' False, and any entries created before it are left in place.
    ''' </summary>
    Public Function PatchAggiornaCatalogoPostalizzazione_1(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim cNomeCollezione As String = "MD_Vettore"

        Const cSiglaProduttore As String = "SAILPOST"
        Const cDescrizioneProduttore As String = "SailPost"

        Dim bValidoperch As Boolean = True
        If Not Assigned(CatalogoGlobale_Crea(cNomeCollezione, cSiglaProduttore, cDescrizioneProduttore, bValidoperch, Nothing, True, False, "", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: MD_Vettore 'SAILPOST' ", "Patch", "", Nothing)
            Return False
        End If

        Dim cValore As String = "DP"
        Dim cDescrizione As String = "Documenti Postali"
        bValidoperch = True
        If Not Assigned(CatalogoGlobale_Crea(cNomeCollezione, cValore, cDescrizione, bValidoperch, Nothing, True, False, "", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: MD_Vettore 'DP' ", "Patch", "", Nothing)
            Return False
        End If

        cValore = "UNICA"
        cDescrizione = "Consegna unica"
        bValidoperch = True
        If Not Assigned(CatalogoGlobale_Crea(cNomeCollezione, cValore, cDescrizione, bValidoperch, Nothing, True, False, "", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: MD_Vettore 'UNICA' ", "Patch", "", Nothing)
            Return False
        End If

        ' The collection name switches here, so every call down to the delivery-type block writes
        ' to MD_Posta_PageMode.
        cNomeCollezione = "MD_Posta_PageMode"
        cValore = "LIBRO"
        cDescrizione = "Libro"
        bValidoperch = True
        If Not Assigned(CatalogoGlobale_Crea(cNomeCollezione, cValore, cDescrizione, bValidoperch, Nothing, True, False, "", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: MD_Posta_PageMode 'LIBRO' ", "Patch", "", Nothing)
            Return False
        End If

        cValore = "BOLLPOST"
        cDescrizione = "Bollettino postale"
        bValidoperch = True
        If Not Assigned(CatalogoGlobale_Crea(cNomeCollezione, cValore, cDescrizione, bValidoperch, Nothing, True, False, "", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: MD_Posta_PageMode 'BOLLPOST' ", "Patch", "", Nothing)
            Return False
        End If

        cNomeCollezione = "MD_Posta_DeliveryTipe"
        cValore = "POSTA4"
        cDescrizione = "Posta4"
        bValidoperch = True
        If Not Assigned(CatalogoGlobale_Crea(cNomeCollezione, cValore, cDescrizione, bValidoperch, Nothing, True, False, "", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: MD_Posta_DeliveryTipe 'POSTA4' ", "Patch", "", Nothing)
            Return False
        End If

        cValore = "MULTIBOX"
        cDescrizione = "MultiBox"
        bValidoperch = True
        If Not Assigned(CatalogoGlobale_Crea(cNomeCollezione, cValore, cDescrizione, bValidoperch, Nothing, True, False, "", "", 0, False)) Then
            MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: MD_Posta_DeliveryTipe 'MULTIBOX' ", "Patch", "", Nothing)
            Return False
        End If

        Return True

    End Function


    ''' <summary>
    ''' For each listed eCCRModelloTesto value, the catalog text code is resolved and its texts are
    ''' loaded once with GetCollTestiComunicazioni. That same collection is passed to every
    ''' ImportaTestoModelloStampa call for the code. The three Notizia models import only "Testo
    ''' notizia", while the Postalizzazione models import both "Testo EMAIL" and "Testo SMS". Import
    ''' results are not checked, and True is returned in every case.
    ''' </summary>
    Public Function PatchAggiungiTestiModelliComunicazioni(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Dim cCodiceCatalogoTesto As String = COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.NotiziaAssembleaConvocazione)
        Dim coll As CPerCollection = GetCollTestiComunicazioni(cCodiceCatalogoTesto)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo notizia", coll)

        cCodiceCatalogoTesto = COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.NotiziaDocumentoOnlinePubblicazione)
        coll = GetCollTestiComunicazioni(cCodiceCatalogoTesto)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo notizia", coll)

        cCodiceCatalogoTesto = COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.NotiziaRataScadenza)
        coll = GetCollTestiComunicazioni(cCodiceCatalogoTesto)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo notizia", coll)

        cCodiceCatalogoTesto = COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneAssembleaConvocazione)
        coll = GetCollTestiComunicazioni(cCodiceCatalogoTesto)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo EMAIL", coll)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo SMS", coll)

        cCodiceCatalogoTesto = COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneDocumentoOnlinePubblicazione)
        coll = GetCollTestiComunicazioni(cCodiceCatalogoTesto)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo EMAIL", coll)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo SMS", coll)

        cCodiceCatalogoTesto = COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneMorosoSituazione)
        coll = GetCollTestiComunicazioni(cCodiceCatalogoTesto)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo EMAIL", coll)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo SMS", coll)

        cCodiceCatalogoTesto = COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneNotiziaPubblicazioneOnline)
        coll = GetCollTestiComunicazioni(cCodiceCatalogoTesto)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo EMAIL", coll)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo SMS", coll)

        cCodiceCatalogoTesto = COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneRataScadenza)
        coll = GetCollTestiComunicazioni(cCodiceCatalogoTesto)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo EMAIL", coll)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo SMS", coll)

        cCodiceCatalogoTesto = COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneSchedaLavoroAperturaFornitore)
        coll = GetCollTestiComunicazioni(cCodiceCatalogoTesto)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo EMAIL", coll)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo SMS", coll)

        cCodiceCatalogoTesto = COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneSchedaLavoroAperturaSegnalatore)
        coll = GetCollTestiComunicazioni(cCodiceCatalogoTesto)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo EMAIL", coll)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo SMS", coll)

        cCodiceCatalogoTesto = COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneSchedaLavoroChiusura)
        coll = GetCollTestiComunicazioni(cCodiceCatalogoTesto)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo EMAIL", coll)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo SMS", coll)

        cCodiceCatalogoTesto = COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneSchedaLavoroIncaricoSollecito)
        coll = GetCollTestiComunicazioni(cCodiceCatalogoTesto)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo EMAIL", coll)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo SMS", coll)

        Return True
    End Function


    ''' <summary>
    ''' Adds the PostalizzazioneCreazioneBonifico code as a value in "TipiImpaginazioneTesto".
    ''' errSql stays srNonEseguito unless the creation returns an assigned object, so the result is
    ''' True only on srOk. Unlike the other creation patches, nothing is logged on failure.
    ''' </summary>
    Public Function PatchCatalogoModelloComunicazioneBonifico(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim errSql As SqlRisultato = SqlRisultato.srNonEseguito
        Dim cNomeCollezione As String = "TipiImpaginazioneTesto"
        Dim cSiglaProduttore As String = COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneCreazioneBonifico)
        Dim cDescrizione As String = "Postalizzazione - Bonifico - Notifica"

        Dim bValidoperch As Boolean = True
        ' The seventh argument is True here, while every other CatalogoGlobale_Crea call in this
        ' module passes False.
        If Assigned(CatalogoGlobale_Crea(cNomeCollezione, cSiglaProduttore, cDescrizione, bValidoperch, Nothing, True, True, "", "", 0, False)) Then
            errSql = SqlRisultato.srOk
        End If

        Return errSql = SqlRisultato.srOk

    End Function


    ''' <summary>
    ''' Imports the EMAIL and SMS texts for the bonifico code, with both imports sharing one loaded
    ''' collection. Their results are ignored, and True is returned.
    ''' </summary>
    Public Function PatchAggiungiTestiModelliComunicazioni_Bonifico(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean
        Dim cCodiceCatalogoTesto As String = COMUNICAZIONI_GetCodiceCatalogoTesto(eCCRModelloTesto.PostalizzazioneCreazioneBonifico)
        Dim coll As CPerCollection = GetCollTestiComunicazioni(cCodiceCatalogoTesto)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo EMAIL", coll)
        ImportaTestoModelloStampa(cCodiceCatalogoTesto, "Testo SMS", coll)
        Return True
    End Function


    ''' <summary>
    ''' Rewrites IBAN merge fields in the RTF of print models whose id_tipo_impaginazione is one of
    ''' a fixed set of catalogs, then persists the changed models. A failed persist clears tuttoOk,
    ''' but the loop carries on with the remaining models.
    ''' </summary>
    Public Function PatchFixCampiUnioneModelliStampa(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim tuttoOk As Boolean = True

        'prendo tutti i catalogi che hanno modelli da sistemare
        Dim collCatalogo As New CPerCollection(True, Nothing, MainDB)
        collCatalogo.CaricaElementi(GetType(CCatalogo), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        ' These catalogs are gathered only so their Id values can feed the IN filter below. Four
        ' are looked up by eCCRModelloTesto value and two by the literal codes "NOTRATSCA" and
        ' "POSTRATSCA".
        collCatalogo.AggiungiNuovo(COMUNICAZIONI_GetCatalogoModelloTesto(eCCRModelloTesto.PostalizzazioneMorosoSituazione), -1, Nothing, True, Nothing, True)
        collCatalogo.AggiungiNuovo(COMUNICAZIONI_GetCatalogoModelloTesto("NOTRATSCA"), -1, Nothing, True, Nothing, True)
        collCatalogo.AggiungiNuovo(COMUNICAZIONI_GetCatalogoModelloTesto("POSTRATSCA"), -1, Nothing, True, Nothing, True)
        collCatalogo.AggiungiNuovo(COMUNICAZIONI_GetCatalogoModelloTesto(eCCRModelloTesto.PostalizzazioneNotiziaPubblicazioneOnline), -1, Nothing, True, Nothing, True)
        collCatalogo.AggiungiNuovo(COMUNICAZIONI_GetCatalogoModelloTesto(eCCRModelloTesto.PostalizzazioneDocumentoOnlinePubblicazione), -1, Nothing, True, Nothing, True)
        collCatalogo.AggiungiNuovo(COMUNICAZIONI_GetCatalogoModelloTesto(eCCRModelloTesto.NotiziaDocumentoOnlinePubblicazione), -1, Nothing, True, Nothing, True)

        'cerco i modelli 
        Dim collModelli As New CPerCollection(True, Nothing, MainDB)
        collModelli.CaricaElementi(GetType(CModelloStampa), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)

        ' ListaValoriSeparati joins every catalog Id with ", ". With Ids 12 and 40, the filter
        ' becomes id_tipo_impaginazione IN (12, 40). The filter is added before Carica so the load
        ' is restricted to those models.
        collModelli.ListaCondizioni.AggiungiFiltro("", "id_tipo_impaginazione", " IN ", "(" & collCatalogo.ListaValoriSeparati("Id", False, "", "", False, ", ") & ")", "", True, " AND ", "", "", Nothing, Nothing)
        collModelli.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

        For Each modello As CModelloStampa In collModelli

            Dim clob As String = modello.TestoRTF

            ' The plain IBAN tags are mapped to "Conto corrente_" names, and the last replace
            ' collapses a double-underscore BancaFiliale tag. For example, "<#IBAN_BancaFiliale#>"
            ' and "<#Conto corrente__BancaFiliale#>" both end up as "<#Conto
            ' corrente_BancaFiliale#>". "<#IBAN#>" ends in "#>", so it never matches inside
            ' "<#IBAN_NoSpazi#>".
            clob = clob.Replace("<#IBAN#>", "<#Conto corrente_IBAN#>")
            clob = clob.Replace("<#IBAN_NoSpazi#>", "<#Conto corrente_IBANNoSpazi#>")
            clob = clob.Replace("<#IBAN_IntestatoA#>", "<#Conto corrente_IntestatoA#>")
            clob = clob.Replace("<#IBAN_BancaFiliale#>", "<#Conto corrente_BancaFiliale#>")
            clob = clob.Replace("<#Conto corrente__BancaFiliale#>", "<#Conto corrente_BancaFiliale#>")

            modello.TestoRTF = clob

            ' Only models that report a change are written, and a nonzero Persisti result counts
            ' as a failure.
            If modello.State <> PerState.psNoModificato Then
                If modello.Persisti(True, True, False, Nothing, False, True, True) <> 0 Then
                    tuttoOk = False
                End If
            End If
        Next

        Return tuttoOk
    End Function


    ''' <summary>
    ''' Finds the first entry with Valore "BASIC" in "MD_SMS_DeliveryType" and deletes it if
    ''' present. True is returned whether or not an entry existed, so a second run has nothing to
    ''' do.
    ''' </summary>
    Public Function PatchRimuoviCatalogoSMSBasic(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim catalogo As CCatalogo = MainDB.TrovaCollezioneGlobale("MD_SMS_DeliveryType").TrovaIlPrimoDalValoreDelCampo("Valore", "BASIC", False, "", False, "")
        If AssignedAndSet(catalogo) Then
            catalogo.Elimina(True, True, Nothing)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Loads every CUtente and grants each one Gestione_Utenti and Installa_ServicePack. Only users
    ''' whose State changed are persisted. The Persisti result is not checked, and True is always
    ''' returned.
    ''' </summary>
    Public Function Patch_InizializzaDirittiUtenti(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim collUtenti As New CPerCollection(GetType(CUtente), Nothing, Nothing)
        collUtenti.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
        For Each utente As CUtente In collUtenti
            utente.AggiornaDiritto(eDirittiUtente.Gestione_Utenti, True)
            utente.AggiornaDiritto(eDirittiUtente.Installa_ServicePack, True)

            If utente.State <> PerState.psNoModificato Then
                'persist shallow così da non scorrere tutti i sottoelementi
                utente.Persisti(True, True, True, Nothing, False, True, True)
            End If
        Next

        Return True
    End Function


    ''' <summary>
    ''' Follows the same pattern for the single right Visione_Fatture_Studio. Users whose State
    ''' AggiornaDiritto leaves at psNoModificato are not written.
    ''' </summary>
    Public Function Patch_AggiornaDirittiUtenti1(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim collUtenti As New CPerCollection(GetType(CUtente), Nothing, Nothing)
        collUtenti.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)
        For Each utente As CUtente In collUtenti
            utente.AggiornaDiritto(eDirittiUtente.Visione_Fatture_Studio, True)
            If utente.State <> PerState.psNoModificato Then
                'persist shallow così da non scorrere tutti i sottoelementi
                utente.Persisti(True, True, True, Nothing, False, True, True)
            End If
        Next

        Return True
    End Function


    ''' <summary>
    ''' Adds the "SOC" entry to "TipiFattura" only when IsIxvolor() is True. Otherwise nothing is
    ''' created and True is returned.
    ''' </summary>
    Public Function PatchAggiungiDatiCatalogoFattura_1(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Const cNomeCollezione As String = "TipiFattura"

        If MainInstaller.AnagraficaStudio.IsIxvolor() Then
            Const cSiglaProduttore As String = "SOC"
            Const cDescrizioneProduttore As String = "Società"

            Dim bValidoperch As Boolean = True
            If Not Assigned(CatalogoGlobale_Crea(cNomeCollezione, cSiglaProduttore, cDescrizioneProduttore, bValidoperch, Nothing, True, False, "", "", 0, False)) Then
                MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del tipo fattura: " & cDescrizioneProduttore, "Patch", "", Nothing)
                ' Exit Function leaves without assigning a return value, so the result is the
                ' Boolean default, False.
                Exit Function
            End If
        End If

        Return True
    End Function


    ''' <summary>
    ''' Moves "AnnoInizioLavoriStraordinari" from the SysUtils text of each matching registration
    ''' into AnnoCLPC. When the stored value is missing or zero, it falls back to the earliest
    ''' payment year.
    ''' </summary>
    Public Function PatchSysUtils_AnnoCLPC(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim coll As New CPerCollection(GetType(CRegistrazioneContabile), Nothing, Nothing)
        ' The catalog entry whose Valore is eTRC_Consuntivo supplies the Id for the Id_Tipo
        ' filter. Together with the non-null certification filter, this limits the load to those
        ' registrations.
        Dim cat As CCatalogo = CType(MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", eTipoRegistrazioneContabile.eTRC_Consuntivo, False, "", False, ""), CCatalogo)
        coll.ListaCondizioni.AggiungiFiltro("", "Id_Tipo_Certificazione_Straordinaria", " is not ", "null", "", False, " AND ", "", "", Nothing, Nothing)
        coll.ListaCondizioni.AggiungiFiltro("", "Id_Tipo", " = ", CStr(cat.Id), "", False, " AND ", "", "", Nothing, Nothing)
        coll.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

        Dim cont As Integer = 0
        Dim tot As Integer = coll.Count
        Dim prg As CProgressoOperazione = Nothing
        ' A progress window is created only for more than 30 registrations. Otherwise prg stays
        ' Nothing, which is why each later use is guarded.
        If tot > 30 Then
            prg = New CProgressoOperazione
            prg.Inizializza(True, 0, tot, 4, False, Nothing, False, Nothing, ContentAlignment.MiddleCenter)
        End If

        For Each registrazione As CRegistrazioneContabile In coll
            cont += 1
            If prg IsNot Nothing Then
                prg.Aggiorna(cont, "Aggiornamento anno CLPC", "Registrazione " & cont & " di " & tot)
            End If

            ' Val yields 0 for a missing or non-numeric value, so both cases fall into the
            ' recalculation below.
            Dim annoInizio As Integer = CInt(Val(TestoValore_GetValore(registrazione.SysUtils, "AnnoInizioLavoriStraordinari", "|", "", "")))
            If annoInizio = 0 Then
                'ricalcolo l'anno inizio
                For Each pagamento As CRegistrazioneContabile_Pagamento In registrazione.Pagamenti
                    ' Keeps the earliest year. With payments dated 2019, 2017 and 2018, the first
                    ' sets 2019, the second lowers it to 2017, and the third leaves it unchanged.
                    ' With no payments, annoInizio stays 0 and AnnoCLPC becomes 0.
                    If annoInizio = 0 OrElse pagamento.Data.Year < annoInizio Then
                        annoInizio = pagamento.Data.Year
                    End If
                Next
            End If
            registrazione.AnnoCLPC = annoInizio

            ' The key is removed in every case, so a later run finds no stored year and
            ' recalculates AnnoCLPC from the payments.
            registrazione.SysUtils = TestoValore_RimuoviNome(registrazione.SysUtils, "AnnoInizioLavoriStraordinari", "|")

            If registrazione.State <> PerState.psNoModificato Then
                registrazione.Persisti(True, True, True, Nothing, False, True, True)
            End If
        Next

        If prg IsNot Nothing Then
            prg.Termina()
        End If

        Return True
    End Function


    ''' <summary>
    ''' Moves "CFIntermediarioCLPC" from each condominium's SysUtils into
    ''' CodicefiscaleIntermediarioCLPC. Only condominiums with a non-null sysutils column are
    ''' loaded.
    ''' </summary>
    Public Function PatchSysUtils_CFIntermediarioCLPC(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim coll As New CPerCollection(GetType(CCondominio), Nothing, Nothing)
        coll.ListaCondizioni.AggiungiFiltro("", "sysutils", " is not ", "null", "", False, " AND ", "", "", Nothing, Nothing)
        coll.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

        Dim cf As String
        For Each condominio As CCondominio In coll
            If TestoValore_EsisteNome(condominio.SysUtils, "CFIntermediarioCLPC", "|") Then
                cf = TestoValore_GetValore(condominio.SysUtils, "CFIntermediarioCLPC", "|", "", "")
                ' An empty stored value leaves the property unchanged, but the key is still
                ' removed from SysUtils below.
                If cf <> "" Then
                    condominio.CodicefiscaleIntermediarioCLPC = cf
                End If
                condominio.SysUtils = TestoValore_RimuoviNome(condominio.SysUtils, "CFIntermediarioCLPC", "|")
            End If

            If condominio.State <> PerState.psNoModificato Then
                condominio.Persisti(True, True, True, Nothing, False, True, True)
            End If
        Next

        Return True
    End Function


    ''' <summary>
    ''' Converts each licence's "FornitoreServizio" SysUtils value into a link to the
    ''' "MD_FornitoreServizio" entry with that Valore, then removes the key. An empty value removes
    ''' the key without touching the link.
    ''' </summary>
    Public Function PatchSysUtils_FornitoreServizioPostalizzazione(ByRef vSender As Object, vCheckList As CheckedListBox) As Boolean

        Dim coll As New CPerCollection(GetType(CMultidialogo_Licenza), Nothing, Nothing)
        coll.Carica(True, TipoCaricamentoFigli.Delegato, Nothing, UserGrant.UNKNOWN, False, True)

        For Each licenza As CMultidialogo_Licenza In coll
            If TestoValore_EsisteNome(licenza.SysUtils, "FornitoreServizio", "|") Then
                Dim FornitoreServizio As String = TestoValore_GetValore(licenza.SysUtils, "FornitoreServizio", "|", "", "")
                If FornitoreServizio <> "" Then
                    licenza.LinkFornitoreServizio = CType(MainDB.TrovaCollezioneGlobale("MD_FornitoreServizio").TrovaIlPrimoDalValoreDelCampo("Valore", FornitoreServizio, False, "", False, ""), CCatalogo)
                End If
                licenza.SysUtils = TestoValore_RimuoviNome(licenza.SysUtils, "FornitoreServizio", "|")
            End If

            If licenza.State <> PerState.psNoModificato Then
                licenza.Persisti(True, True, True, Nothing, False, True, True)
            End If
        Next

        Return True
    End Function

End Module
