''' <summary>
''' Archive patches that add catalogue entries (through CatalogoGlobale_Crea: entries already present are kept,
''' looked up by Valore, else by Descrizione_Breve, else by Descrizione).
''' </summary>
Partial Public Module mMSPatch

    ''' <summary>
    ''' Adds the entries of pVoci (rows of {Descrizione_Breve, Descrizione, Valore}) to the catalogue pCollezione.
    ''' Stops at the first entry that can't be saved and returns False.
    ''' </summary>
    Private Function Catalogo_AggiungiVoci(pCollezione As String, pVoci(,) As String, Optional pProtetto As Boolean = True) As Boolean
        ' The target collection must already exist. If it is missing, an error is logged under
        ' "Patch" and the function returns False before any row is touched, so an unknown
        ' catalogue leaves nothing half-written.
        If MainDB.TrovaCollezioneGlobale(pCollezione) Is Nothing Then
            MainController.ScriviLog(TipoLog.Errore, "Catalogo non definito: " & pCollezione, "Patch", "", Nothing)
            Return False
        End If
        ' GetUpperBound(0) is the last row index, so a three-row array runs lIndice 0, 1, 2.
        ' Columns are read at fixed indexes 0, 1 and 2, so each array passed in must have three
        ' columns per row.
        For lIndice As Integer = 0 To pVoci.GetUpperBound(0)
            ' The row maps onto the call by position: column 0 goes in as the second argument,
            ' column 1 as the third and column 2 as the eighth, with pProtetto forwarded and the
            ' other arguments fixed. For {"FSM10", "Fattura semplificata", "FSM10"} this means
            ' "FSM10", "Fattura semplificata", then "FSM10" again in eighth place.
            Dim lCatalogo As CCatalogo = CatalogoGlobale_Crea(pCollezione, pVoci(lIndice, 0), pVoci(lIndice, 1), True, Nothing, pProtetto, False, pVoci(lIndice, 2), "", 0, False)
            ' A result that is not assigned counts as a failed save. Rows saved before it stay
            ' saved and later rows are not attempted, so rerunning the patch has to cope with
            ' entries that already exist from the partial run.
            If Not Assigned(lCatalogo) Then
                MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo: " & pCollezione & " - " & pVoci(lIndice, 1), "Patch", "", Nothing)
                Return False
            End If
        Next
        ' The function reaches this line only when every row produced an entry; an array with no
        ' rows also ends here with True.
        Return True
    End Function

    Public Function PatchAggiornaCatalogoEFatt_Semplificata(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' AndAlso short-circuits the two calls. If the FormatoTrasmissione entry fails, the three
        ' TipiFattura rows are never attempted and the patch returns False.
        Return Catalogo_AggiungiVoci("FormatoTrasmissione", New String(,) {{"FSM10", "Fattura semplificata", "FSM10"}}) AndAlso
               Catalogo_AggiungiVoci("TipiFattura", New String(,) {
                   {"TD07", "Fattura semplificata", "TD07"},
                   {"TD08", "Nota di credito semplificata", "TD08"},
                   {"TD09", "Nota di debito semplificata", "TD09"}})
    End Function

    Public Function PatchAggiornaCatalogoFattura_Preventivo(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Even a single entry is written as a two-dimensional literal {{...}}, so GetUpperBound(0)
        ' is 0 and the loop runs exactly once.
        Return Catalogo_AggiungiVoci("TipiFattura", New String(,) {{"PREV", "Preventivo", "PREV"}})
    End Function

    Public Function PatchAggiornaCatalogoFattura_RicevutaFiscale(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Return Catalogo_AggiungiVoci("TipiFattura", New String(,) {{"RICFIS", "Ricevuta fiscale", "RICFIS"}})
    End Function

    Public Function PatchAggiornaCatalogoFattura_Scontrino(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Return Catalogo_AggiungiVoci("TipiFattura", New String(,) {{"SCONTR", "Scontrino", "SCONTR"}})
    End Function

    Public Function PatchAggiungiDatiCatalogoFattura(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Here the short code and Valore differ, for example "FATT" with Valore "TD01" and "NC"
        ' with "TD04", so column 0 and column 2 end up in different arguments of the creation
        ' call.
        Return Catalogo_AggiungiVoci("TipiFattura", New String(,) {
            {"FATT", "Fattura", "TD01"},
            {"NC", "Nota di credito", "TD04"},
            {"ND", "Nota di debito", "TD05"},
            {"PARC", "Parcella", "TD06"}})
    End Function

    Public Function PatchAggiungiDatiCatalogoCausalePrestazioneFattura(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Four rows go into TipiCausale in array order; "ZO" is created only if "A", "M" and "W"
        ' were all saved first.
        Return Catalogo_AggiungiVoci("TipiCausale", New String(,) {
            {"A", "Prestazioni di lavoro autonomo", "A"},
            {"M", "Prestazioni di lavoro autonomo non esercitate abitualmente", "M"},
            {"W", "Corrispettivi per contratti di appalto", "W"},
            {"ZO", "Altro", "ZO"}})
    End Function

    Public Function PatchAggiornaCatalogoMultidialogo_StatoInvio(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' There are five rows, at indexes 0 to 4. If "ERROR" (index 3) fails, "DRAFT", "SENT" and
        ' "DELIVERED" remain saved, "CANCELED" is skipped and the patch returns False.
        Return Catalogo_AggiungiVoci("MD_Stato", New String(,) {
            {"DRAFT", "In preparazione", "DRAFT"},
            {"SENT", "Inviato", "SENT"},
            {"DELIVERED", "Consegnato", "DELIVERED"},
            {"ERROR", "In errore", "ERROR"},
            {"CANCELED", "Annullato", "CANCELED"}})
    End Function

    Public Function PatchAggiornaCatalogoStatoEFATT(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The six SDI_StatoXML rows use the same text for short code and Valore, so either
        ' argument identifies the entry.
        Return Catalogo_AggiungiVoci("SDI_StatoXML", New String(,) {
            {"RC", "Ricevuta di consegna", "RC"},
            {"NS", "Notifica di scarto", "NS"},
            {"MC", "Mancata consegna", "MC"},
            {"NE", "Notifica esito", "NE"},
            {"DT", "Decorrenza termini", "DT"},
            {"AT", "Attestazione di avvenuta trasmissione", "AT"}})
    End Function

    Public Function PatchAggiungTipoPagamento_BonificoNonSpeciale(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' TipiPagamento also receives entries from PatchAggiungiTipoPagamentoSaldoIniziale and
        ' PatchModificaTipoPagamentoOpzioniCIR. Each patch adds only its own rows, so the order in
        ' which they run does not change the final set.
        Return Catalogo_AggiungiVoci("TipiPagamento", New String(,) {{"BONNS", "Bonifico non speciale", "BONNS"}})
    End Function

    Public Function PatchAggiungiTipoPagamentoSaldoIniziale(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Return Catalogo_AggiungiVoci("TipiPagamento", New String(,) {{"SALDOINI", "Saldo iniziale vecchio programma", "SALDOINI"}})
    End Function

    Public Function PatchAggiungiCatalogImpiantiFascicoloCondominio(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' TipiAllegato is filled by this patch and by PatchAggiungiTipiAllegatoPerFattura,
        ' PatchAggiungiTipiAllegato_2 and PatchCreaCatalogoAllegati_3, each contributing three
        ' distinct codes.
        Return Catalogo_AggiungiVoci("TipiAllegato", New String(,) {
            {"FASCIMP", "Fascicolo condominio - impianti", "FASCIMP"},
            {"FASCSIC", "Fascicolo condominio - sicurezza", "FASCSIC"},
            {"FASCCERT", "Fascicolo condominio - certificazioni", "FASCCERT"}})
    End Function

    Public Function PatchAggiungiCatalogoModelloBollettinoRate(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Only one entry is added, protected, because the optional pProtetto keeps its default of
        ' True.
        Return Catalogo_AggiungiVoci("TipiImpaginazione", New String(,) {{"BOLLRATEPERS", "Bollettino rate personalizzato", "BOLLRATEPERS"}})
    End Function

    Public Function PatchAggiungiCatalogoNumeriUtili(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The four TipiNumeriUtili rows are created in array order and the first failure stops the
        ' rest.
        Return Catalogo_AggiungiVoci("TipiNumeriUtili", New String(,) {
            {"AMM", "Amministrazione", "AMM"},
            {"EMER", "Emergenze", "EMER"},
            {"MANUT", "Manutenzione", "MANUT"},
            {"UTEN", "Utenze", "UTEN"}})
    End Function

    Public Function PatchAggiungiCatalogoRendicontazioneRH(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' OrigineBarcode also receives "BPP" from PatchAggiungiOrigineBPPremarcato; the two
        ' patches add different codes to the same collection.
        Return Catalogo_AggiungiVoci("OrigineBarcode", New String(,) {{"RH", "Rendicontazione RH", "RH"}})
    End Function

    Public Function PatchAggiungiCatalogoTipiFornitori1(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The four professional categories go into TipiCategorie, with short code and Valore
        ' equal.
        Return Catalogo_AggiungiVoci("TipiCategorie", New String(,) {
            {"AMMIN", "Amministratore", "AMMIN"},
            {"AVV", "Avvocato", "AVV"},
            {"GEOM", "Geometra", "GEOM"},
            {"ING", "Ingegnere", "ING"}})
    End Function

    Public Function PatchAggiungiCatalogoTipoUI(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' TipiUI is extended by this patch and by PatchAggiungiCatalogoTipoUI_1, _Rustico and
        ' _Solaio. Their codes do not overlap, so together they give twelve unit types however
        ' they are ordered.
        Return Catalogo_AggiungiVoci("TipiUI", New String(,) {
            {"APP", "Appartamento", "APP"},
            {"BOX", "Box", "BOX"},
            {"CAN", "Cantina", "CAN"},
            {"NEG", "Negozio", "NEG"},
            {"UFF", "Ufficio", "UFF"}})
    End Function

    Public Function PatchAggiungiCatalogoTipoUI_1(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The three further TipiUI rows are processed exactly like those of
        ' PatchAggiungiCatalogoTipoUI.
        Return Catalogo_AggiungiVoci("TipiUI", New String(,) {
            {"MAG", "Magazzino", "MAG"},
            {"PA", "Posto auto", "PA"},
            {"LAB", "Laboratorio", "LAB"}})
    End Function

    Public Function PatchAggiungiCatalogoTipoUI_Rustico(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Return Catalogo_AggiungiVoci("TipiUI", New String(,) {{"RUS", "Rustico", "RUS"}})
    End Function

    Public Function PatchAggiungiCatalogoTipoUI_Solaio(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Return Catalogo_AggiungiVoci("TipiUI", New String(,) {{"SOL", "Solaio", "SOL"}})
    End Function

    Public Function PatchAggiungiDatiCatalogoContatoreNonDefinito(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' "ND" also appears in TipiFattura (PatchAggiungiDatiCatalogoFattura), but there it is the
        ' short code of a different collection, so the two entries are independent.
        Return Catalogo_AggiungiVoci("TipiContatore", New String(,) {{"ND", "Non definito", "ND"}})
    End Function

    Public Function PatchAggiungiDatiCatalogoF24_Mora(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The tax codes are numeric text but are passed as String in every column, so they are
        ' stored exactly as written, with no numeric conversion.
        Return Catalogo_AggiungiVoci("CodiciTributoF24", New String(,) {
            {"1989", "Interessi sul ravvedimento - IRPEF", "1989"},
            {"1991", "Interessi sul ravvedimento - addizionale regionale", "1991"},
            {"8906", "Sanzione pecuniaria sostituti d'imposta", "8906"}})
    End Function

    Public Function PatchAggiungiOrigineBPPremarcato(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Return Catalogo_AggiungiVoci("OrigineBarcode", New String(,) {{"BPP", "Bollettino postale premarcato", "BPP"}})
    End Function

    Public Function PatchAggiungiTipiAllegatoPerFattura(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The three codes "FATT", "FATTXML" and "FATTPDF" differ from those added to TipiAllegato
        ' by the other patches.
        Return Catalogo_AggiungiVoci("TipiAllegato", New String(,) {
            {"FATT", "Fattura", "FATT"},
            {"FATTXML", "Fattura elettronica (XML)", "FATTXML"},
            {"FATTPDF", "Fattura elettronica (PDF)", "FATTPDF"}})
    End Function

    Public Function PatchAggiungiTipiAllegato_2(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Three more TipiAllegato rows are added, with protection left at the default.
        Return Catalogo_AggiungiVoci("TipiAllegato", New String(,) {
            {"POLIZZA", "Polizza", "POLIZZA"},
            {"CONTR", "Contratto", "CONTR"},
            {"REGCOND", "Regolamento condominiale", "REGCOND"}})
    End Function

    Public Function PatchCreaCatalogoAllegati_3(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Three more TipiAllegato rows are added in the same way as in
        ' PatchAggiungiTipiAllegato_2.
        Return Catalogo_AggiungiVoci("TipiAllegato", New String(,) {
            {"VERB", "Verbale", "VERB"},
            {"CONV", "Convocazione", "CONV"},
            {"BIL", "Bilancio", "BIL"}})
    End Function

    Public Function PatchAggiungiTipoCondominio_Unione(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' A single TipiDicitura entry is added.
        Return Catalogo_AggiungiVoci("TipiDicitura", New String(,) {{"UN", "Unione di condomini", "UN"}})
    End Function

    Public Function PatchCreaCatalogoCausaliCBI(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Four rows, "78", "05", "34" and "Z2", share the description "Movimento generico" but
        ' have distinct short codes and values, so each is its own call and its own entry. Codes
        ' such as "05" keep their leading zero because they are text.
        Return Catalogo_AggiungiVoci("CausaliCBI", New String(,) {
            {"48000", "Bonifico", "48000"},
            {"27000", "Giroconto", "27000"},
            {"79000", "Pagamento utenze", "79000"},
            {"16", "Commissioni e spese", "16"},
            {"18", "Interessi e competenze", "18"},
            {"26", "Disposizione di pagamento", "26"},
            {"48", "Bonifico a favore", "48"},
            {"66", "Spese", "66"},
            {"78", "Movimento generico", "78"},
            {"05", "Movimento generico", "05"},
            {"34", "Movimento generico", "34"},
            {"Z2", "Movimento generico", "Z2"},
            {"ZI", "Incasso", "ZI"},
            {"ZT", "Incasso bollettino Freccia", "ZT"}})
    End Function

    Public Function PatchCreaCatalogoFatturazioneElettronica(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' As in PatchAggiornaCatalogoEFatt_Semplificata, the RegimeFiscale rows are attempted only
        ' when both FormatoTrasmissione rows were saved.
        Return Catalogo_AggiungiVoci("FormatoTrasmissione", New String(,) {
            {"FPR12", "Fattura verso privati", "FPR12"},
            {"FPA12", "Fattura verso pubblica amministrazione", "FPA12"}}) AndAlso
            Catalogo_AggiungiVoci("RegimeFiscale", New String(,) {
            {"RF01", "Ordinario", "RF01"},
            {"RF19", "Forfettario", "RF19"}})
    End Function

    Public Function PatchCreaCatalogoFornitoriPostalizzazione(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Two service-provider entries go into MD_FornitoreServizio.
        Return Catalogo_AggiungiVoci("MD_FornitoreServizio", New String(,) {
            {"MD", "Multidialogo", "MD"},
            {"DP", "Documenti Postali", "DP"}})
    End Function

    Public Function PatchCreaCatalogoTipologiaImmobileCatastale(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Two single-letter codes go into TipologiaImmobileCatastale.
        Return Catalogo_AggiungiVoci("TipologiaImmobileCatastale", New String(,) {
            {"F", "Fabbricato", "F"},
            {"T", "Terreno", "T"}})
    End Function

    Public Function PatchCreaTipologiaSoggettoDetrazione(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Short codes "1" and "2" are text and equal their Valore.
        Return Catalogo_AggiungiVoci("TipologiaSoggettoLavoriPartiComuni", New String(,) {
            {"1", "Persona fisica", "1"},
            {"2", "Soggetto diverso da persona fisica", "2"}})
    End Function

    Public Function PatchCreafileMAV(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Five TipiFlussiMAV rows are created in order; a failure stops at that row.
        Return Catalogo_AggiungiVoci("TipiFlussiMAV", New String(,) {
            {"CBI", "Codifica CBI", "CBI"},
            {"CBIXML", "Codifica CBI XML", "CBIXML"},
            {"IN", "Invio", "IN"},
            {"CANC", "Cancellazione", "CANC"},
            {"RIT", "Ritorno", "RIT"}})
    End Function

    Public Function PatchRicreaUMAlertAgenda(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The collection name contains spaces and an accented letter and is passed verbatim to
        ' TrovaCollezioneGlobale, so it must match the stored name exactly. The Valore column
        ' ("1", "60", "1440", "10080") differs from the short codes.
        Return Catalogo_AggiungiVoci("Tipi Unità Misura Agenda", New String(,) {
            {"MIN", "Minuti", "1"},
            {"ORE", "Ore", "60"},
            {"GG", "Giorni", "1440"},
            {"SETT", "Settimane", "10080"}})
    End Function

    Public Function PatchTipoRecapitoWA(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' A single TipiRecapiti entry is added.
        Return Catalogo_AggiungiVoci("TipiRecapiti", New String(,) {{"WA", "WhatsApp", "WA"}})
    End Function

    Public Function PatchTipoInterventiCLPC_2022(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Two TipoSpesaCertificazioneStraordinaria entries are added, with short code and Valore
        ' equal.
        Return Catalogo_AggiungiVoci("TipoSpesaCertificazioneStraordinaria", New String(,) {
            {"BB22", "Superamento barriere architettoniche 75%", "BB22"},
            {"SB22", "Superbonus 2022", "SB22"}})
    End Function

    ''' <summary>The CU setting "accorpa modelli per percipiente" is stored explicitly (off unless already set).</summary>
    Public Function PatchStatoAccorpaCU(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The call gives the object that holds the program's fiscal settings; its CU property and
        ' its field are read and saved through this same instance.
        Dim lImpostazioni As CFiscali_ImpostazioniGlobali = MainFiscali_ImpostazioniGlobali()
        ' Assigning the property to itself routes the current value, whether loaded or the
        ' default, through the setter, so the field behind it holds an explicit value before it is
        ' saved.
        lImpostazioni.CU_AccorpaModelliPerPercipiente = lImpostazioni.CU_AccorpaModelliPerPercipiente
        ' Only the one field named "CU_Accorpa_Modelli_Per_Percipiente" is written as a parameter.
        ' This name must match the field behind CU_AccorpaModelliPerPercipiente, and the patch
        ' returns whatever the save reports.
        Return lImpostazioni.SalvaCampoComeParametro(lImpostazioni.getCampo("CU_Accorpa_Modelli_Per_Percipiente"))
    End Function

    ''' <summary>As PatchStatoAccorpaCU, again for the archives where it ran before the setting existed.</summary>
    Public Function PatchStatoAccorpaCU_1(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' The same arguments are passed through, so the result is exactly that of
        ' PatchStatoAccorpaCU run again.
        Return PatchStatoAccorpaCU(vSender, vCheckList)
    End Function

    Public Function PatchCreaCriteriRettificaConsumiLettura(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' Valore holds "0", "1" and "2" while the short codes are words, so an entry can be found
        ' by either without confusion.
        Return Catalogo_AggiungiVoci("Contatori_CriterioRettificaConsumi", New String(,) {
            {"NESSUNO", "Nessuna rettifica", "0"},
            {"PROP", "Rettifica proporzionale ai consumi", "1"},
            {"MILL", "Rettifica in base ai millesimi", "2"}})
    End Function

    Public Function PatchModificaTipoPagamentoOpzioniCIR(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        ' One TipiPagamento entry is added with the default protection.
        Return Catalogo_AggiungiVoci("TipiPagamento", New String(,) {
            {"BONPAR", "Bonifico parlante per detrazioni", "BONPAR"}})
    End Function

End Module
