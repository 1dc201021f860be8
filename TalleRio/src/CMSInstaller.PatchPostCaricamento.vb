Partial Public Class CMSInstaller

  Inherits TalleRio.CBaseInstaller


  ''' <summary>
  ''' Runs every post-load upgrade step in a fixed order and reports progress through the given
  ''' checklist and label. vForzaGiaEseguiti is passed unchanged to almost every step; a few steps
  ''' get a literal True in that position instead. Returns True when the whole sequence has finished
  ''' and False when an exception was caught, boxed as Object.
  ''' </summary>
  Public Overrides Function EseguiPatchPostCaricamentoDati(ByVal vForzaGiaEseguiti As Boolean, ByVal vCheckList As System.Windows.Forms.CheckedListBox, ByVal vLabel As System.Windows.Forms.Label) As Object
    ' One Try covers the setup, every step and the final checklist update. An exception from any
    ' single step skips all the steps after it, and nothing resumes from the point of failure.
    Try

      ' The same text is used both to insert the progress entry and to find it again at the end.
      ' Both uses must read this variable so they cannot drift apart.
      Dim mKeyCheck As String = "Esecuzione Patch"
      ' Serves first as the position for Insert and is later overwritten with the position that
      ' IndexOf returns, so the starting value 0 is used only by the Insert call that puts the
      ' entry at the top of the list.
      Dim idx As Integer = 0
      ' Inserted at position 0, above whatever the list already holds. At the end the entry is
      ' found again by its text, not by this index, so it is located even if items are added above
      ' it in the meantime.
      vCheckList.Items.Insert(idx, mKeyCheck)                     ' Levo la spunta
      ' The steps run on the calling thread, so without this pump the new entry would not be
      ' painted until the whole sequence ends. DoEvents also processes any other queued input at
      ' this point.
      System.Windows.Forms.Application.DoEvents()

      ' Global flag held for the whole run. Only the success path clears it; the Catch branch
      ' leaves it set and goes on to close the program.
      gEsecuzionePatchInCorso = True

      ' A single parameter collection for the whole run, bound to MainDB.
      Dim mCollezioneParametri As New TalleRio.CPerCollection(True, Me, MainDB)
      ' Selects only the system parameters whose Gruppo is PATCH. The value is passed already
      ' quoted as an SQL literal, single quotes included.
      mCollezioneParametri.ListaCondizioni.AggiungiFiltro("", "Gruppo", "=", "'PATCH'", "", True, " AND ", "", "", Nothing, Nothing)
      ' Loaded once, before the first step. Every call below receives this same instance, so the
      ' parameters are not queried again between steps.
      mCollezioneParametri.CaricaElementi(GetType(CParametroSistema), "", True, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)

      ' Every step takes the same arguments in the same order: this installer, the label and
      ' checklist for progress, the shared parameter collection, a constant True, the force flag,
      ' the step itself as a delegate on mMSPatch, then four texts, the first of which is the
      ' readable description. Steps run one after another in source order, so a step that needs
      ' data created by another must stay below it.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchEFATT_SetDataUltimoControllo1, "Data ultimo controllo E-Fatt (1)", "Installer", "Catalogo", "Fatture elettroniche")

      ' Creates the electronic invoicing catalogue straight after the E-Fatt date step above.
      ' Every later E-Fatt step in this list runs after it.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoFatturazioneElettronica, "Creazione catalogo fatturazione elettronica", "Installer", "Catalogo", "Catalogo fatturazione elettronica")
      ' The numbered version steps run by position: 2.23, 2.24, 2.25, 2.25 - 1 and 2.27, then the
      ' 2.28 series and the first 2.29 step.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV223, "Versione 2.23", "Installer", "Catalogo", "Nuovi campi")
      ' Second of the numbered version steps. It sits between 2.23 and 2.25, and like its
      ' neighbours it passes Catalogo and Nuovi campi as the last two texts. Only the delegate and
      ' the description tell these calls apart.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV224, "Versione 2.24", "Installer", "Catalogo", "Nuovi campi")
      ' Version 2.25 runs before its sub-step 2.25 - 1 on the next line. Swapping the two lines
      ' would hand the sub-step to EseguiPatch before the base 2.25 delegate.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV225, "Versione 2.25", "Installer", "Catalogo", "Nuovi campi")
      ' Within this block, this is the one step whose last text carries a suffix, Nuovi campi - 1,
      ' instead of plain Nuovi campi.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV225_1, "Versione 2.25 - 1", "Installer", "Catalogo", "Nuovi campi - 1")
      ' Last step before the 2.28 series. Every call in that series below runs after it in the
      ' same pass.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV227, "Versione 2.27", "Installer", "Catalogo", "Nuovi campi")

      ' Start of the 2.28 series. The bracketed number in each description matches the delegate's
      ' suffix throughout the series.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV228, "Versione 2.28", "Installer", "Catalogo", "Nuovi campi")
      ' 2.28 (1) follows the unsuffixed 2.28 step directly. The series shares the texts Installer,
      ' Catalogo and Nuovi campi, so the description and the delegate are what change from one
      ' call to the next.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV228_1, "Versione 2.28 (1)", "Installer", "Catalogo", "Nuovi campi")
      ' 2.28 (2) is followed by 2.28 (5), not by 2.28 (3). The (3) step is placed further down,
      ' after (6).
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV228_2, "Versione 2.28 (2)", "Installer", "Catalogo", "Nuovi campi")
      ' 2.28 (5) runs ahead of both (6) and (3). On a database that needs all three, the (5)
      ' delegate is handed over first.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV228_5, "Versione 2.28 (5)", "Installer", "Catalogo", "Nuovi campi")

      ' PatchNuoviCampiV228_6 runs before PatchNuoviCampiV228_3. Execution follows the position in
      ' this list, not the number in the delegate name, so reordering these changes what runs
      ' first on a database that needs both.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV228_6, "Versione 2.28 (6)", "Installer", "Catalogo", "Nuovi campi")
      ' 2.28 (3) runs here, after (5) and (6). From this call onwards the series follows number
      ' order up to (19).
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV228_3, "Versione 2.28 (3)", "Installer", "Catalogo", "Nuovi campi")

      ' 2.28 (7) to (9) run back to back. Because the whole sequence shares one Try, an exception
      ' in (7) also keeps (8) and (9) from being called.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV228_7, "Versione 2.28 (7)", "Installer", "Catalogo", "Nuovi campi")
      ' 2.28 (8) is handed over after (7). Moving it above would change their relative order,
      ' since execution follows the position in this list.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV228_8, "Versione 2.28 (8)", "Installer", "Catalogo", "Nuovi campi")
      ' 2.28 (9) closes the first group of the series. A blank line separates it from (10) to
      ' (13), but the calls carry on in the same sequence with the same arguments.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV228_9, "Versione 2.28 (9)", "Installer", "Catalogo", "Nuovi campi")

      ' 2.28 (10): from here the suffixes have two digits, and the description keeps the same
      ' bracketed form, Versione 2.28 (10).
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV228_10, "Versione 2.28 (10)", "Installer", "Catalogo", "Nuovi campi")
      ' Like the other steps in this series, 2.28 (11) receives vForzaGiaEseguiti unchanged, so
      ' the caller's choice applies to it as well.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV228_11, "Versione 2.28 (11)", "Installer", "Catalogo", "Nuovi campi")
      ' 2.28 (12) runs after (11) and before (13). All three receive the same mCollezioneParametri
      ' instance that was loaded once before the first step.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV228_12, "Versione 2.28 (12)", "Installer", "Catalogo", "Nuovi campi")
      ' 2.28 (13) ends the (10) to (13) group. (14) follows after a blank line with no change of
      ' arguments.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV228_13, "Versione 2.28 (13)", "Installer", "Catalogo", "Nuovi campi")

      ' 2.28 (14) starts the (14) to (16) group. Its place in the list, not its suffix, is what
      ' makes it run after (13).
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV228_14, "Versione 2.28 (14)", "Installer", "Catalogo", "Nuovi campi")
      ' 2.28 (15) receives the same label and checklist objects as the other steps, passed in the
      ' same positions as for (14) just above.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV228_15, "Versione 2.28 (15)", "Installer", "Catalogo", "Nuovi campi")
      ' 2.28 (16) closes the (14) to (16) group. The next two calls, (17) and (18), are each
      ' separated by a blank line but keep the sequence.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV228_16, "Versione 2.28 (16)", "Installer", "Catalogo", "Nuovi campi")

      ' 2.28 (17) stands alone between blank lines. It still runs strictly after (16) and before
      ' (18).
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV228_17, "Versione 2.28 (17)", "Installer", "Catalogo", "Nuovi campi")

      ' 2.28 (18) runs just before (19), the last step of the series.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV228_18, "Versione 2.28 (18)", "Installer", "Catalogo", "Nuovi campi")
      ' Last step of the 2.28 series. The next call starts 2.29 and changes the third text from
      ' Catalogo to Allegati.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV228_19, "Versione 2.28 (19)", "Installer", "Catalogo", "Nuovi campi")
      'Inizio 2.29
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviCampiV229_1, "Versione 2.29 (1)", "Installer", "Allegati", "Nuovi campi")
      '/Fine 2.29


      'CLPC
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCLPC_CreaTipoAccorpamentoIntervento, "Creazione catalogo tipo accorpamento intervento CLPC", "Installer", "Catalogo", "CLPC")


      'Recapiti
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchTipoRecapitoWA, "Aggiunta tipo recapito WhatsApp", "Installer", "Recapiti", "WhatsApp")

      ' PatchAggiungiModelliTestuali is called again further down with identical texts, after the
      ' invoice-type catalogue step, so the same delegate is handed over twice in every run.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiModelliTestuali, "Inizializza alcuni modelli di stampa testuali", "Installer", "ModelliStampa", "Modelli")

      ' Runs between the first PatchAggiungiModelliTestuali call and the numeri utili catalogue
      ' step below. Its third text is Anagrafica, not Catalogo.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAnagrafica_Attivo, "Aggiorna il campo Attivo in Anagrafica", "Installer", "Anagrafica", "Numeri Utili")

      'Numeri utili
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCatalogoNumeriUtili, "Aggiunge nuove categorie di numeri utili", "Installer", "Catalogo", "Attivo")

      'Contatori
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiDatiCatalogoContatoreNonDefinito, "Aggiunge nuove categorie di contatori", "Installer", "Catalogo", "Contatori")

      'UI
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCatalogoTipoUI, "Aggiunge nuove categorie di unità immobiliari", "Installer", "Catalogo", "Unità Immobiliari")

      'Pagamenti
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaIdEsercizioPagamenti, "Aggiorna Id_Esercizio nei pagamenti", "Installer", "RegistrazioniContabiliPagamenti", "Id_Esercizio")

      'Catalogo
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiDatiCatalogoCausalePrestazioneFattura, "Aggiunge nuovi tipi di causale fattura", "Installer", "Catalogo", "Valori")

      'Incassi
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaIdAnagraficaNullaInIncassi, "Aggiornamento di AnagraficaIncasso dai dettagli", "Installer", "Incassi", "IdAnagrafica")

      'Modelli
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiModelliTestuali_Sollecito, "Inizializza alcuni modelli di stampa testuali", "Installer", "ModelliStampa", "Modelli")

      'Registrazioni contabili
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, True, AddressOf mMSPatch.PatchEliminaRegistrazioniContabiliPagamentiOrfani, "Verifica pagamenti registrazioni", "Installer", "Registrazioni Contabili", "Pagamenti")
      ' This call and the one just above it pass True where almost every other step passes
      ' vForzaGiaEseguiti, so both checks are requested on every run whatever the caller chose.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, True, AddressOf mMSPatch.PatchEliminaRegistrazioniContabiliDettagliOrfani, "Verifica dettagli registrazioni", "Installer", "Registrazioni Contabili", "Dettagli")
      ' Between the two forced checks and the F24 one, this step goes back to the caller's flag.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchEliminaFattureOrfane, "Elimina Fatture orfane", "Installer", "Fatture", "Fatture")

      ' Literal True in the force position again, so the F24 detail check is requested on every
      ' run, like the two registration checks above.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, True, AddressOf mMSPatch.PatchEliminaDettagliOrfaniF24, "Verifica dettagli F24", "Installer", "F24", "Dettagli")

      ' Runs before PatchIndirizziDefaultTipo further down. Both pass Indirizzi and
      ' Default_per_tipo as their last two texts.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchIndirizziAssegnaDefaultTipo, "Assegna almeno un indirizzo per tipo come default", "Installer", "Indirizzi", "Default_per_tipo")

      'Catalogo
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiDatiCatalogoFattura, "Aggiunge nuovi tipi di fattura", "Installer", "Catalogo", "Valori")
      'Modelli
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiModelliTestuali, "Inizializza alcuni modelli di stampa testuali", "Installer", "ModelliStampa", "Modelli")

      'Indirizzo
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCodiceNazioneIndirizzi, "Inizializza a IT il codice nazione degli indirizzi", "Installer", "Indirizzi", "Codice_Nazione")

      ' Adds the F24 late-payment codes before PatchImpostaMoraF24, which is passed the same
      ' description text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiDatiCatalogoF24_Mora, "Inserimenti codici mora F24", "Installer", "F24", "Mora")

      'F24
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchImpostaMoraF24, "Inserimenti codici mora F24", "Installer", "RegistrazioneContabile", "Mora")
      'Inizializzazione delle rate 0 in registrazione contabile dettaglio
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchRateZeroInRegistrazioni, "Corregge il valore NULL delle rate 0 nei dettagli delle registrazioni", "Installer", "CRegistrazioneContabile_Dettaglio", "Valore")

      'Migliorie per la gestione del'F24
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchImpostaInteresseF24, "Impostazione interesse F24 nelle registrazioni contabile", "Installer", "RegistrazioneContabile", "Interesse")
      ' Runs after PatchImpostaInteresseF24 and before PatchImpostaDataValutaPagamento. Together
      ' these three make up the F24 block that closes at the /Modifiche F24 marker.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchImpostaRegistrazioneContabileErarioF24, "Impostazione Id_Registrazione_Contabile nell'erario dell'F24", "Installer", "Erario F24", "Registrazione contabile")
      ' Last of the three F24 steps before the /Modifiche F24 marker. Its third text,
      ' Registrazioni contabili pagamento, differs from the RegistrazioneContabile and Erario F24
      ' texts of the two calls above it.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchImpostaDataValutaPagamento, "Impostazione Data_Valuta uguale a Data", "Installer", "Registrazioni contabili pagamento", "Data")

      '/Modifiche F24

      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchIndirizziDefaultTipo, "Assegna un valore al nuovo campo DEFAULT X TIPO", "Installer", "Indirizzi", "Default_per_tipo")

      'Gruppo Rate

      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchImpostaIgnoraNeiSollecitiGruppiRate, "Impostazione Ignora_Nei_Solleciti nelle rate", "Installer", "GruppoRate", "Ignora_Nei_Solleciti")

      'Catalogo
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiTipoPagamentoSaldoIniziale, "Creazione catalogo tipo saldo iniziale vecchio programma", "Installer", "Catalogo", "Saldo iniziale vecchio programma")

      ' Runs after the initial-balance payment type catalogue step and before the RID code insert.
      ' Its last two texts are Parametri and Numero comunicazione.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiParametroNumeroComunicazione, "Creazione parametro numero comunicazione", "Installer", "Parametri", "Numero comunicazione")

      ' Inserts the RID payment code. PatchModificaDicituraRID, much further down the list, runs
      ' after it in the same pass.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiDatiCatalogoPagamento_RID, "Inserimento codice RID", "Installer", "RegistrazioneContabilePagamento", "RID")

      ' Passes FatturaStudio and DescrizioneBreve as the last two texts. Later steps on studio
      ' invoices, such as the stamp amount initialisation, come after it.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaDescrizioneBreveFatturaStudio, "Modifica descrizione breve fatture studio", "Installer", "FatturaStudio", "DescrizioneBreve")

      'catalogo
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiDatiCatalogoModelloAvvisoRaccomandata, "Creazione categoria Avviso Ricevimento", "Installer", "Catalogo", "ModelliStampa")

      ' Its last two texts, Catalogo and ModelliStampa, are the same as those of the Avviso
      ' Ricevimento step above; only the delegate and the description differ.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiDatiCatalogoModelloNotaIntegrativa, "Creazione categoria Nota Integrativa Bilancio", "Installer", "Catalogo", "ModelliStampa")

      ' PatchFixNuovoCalcoloConsumiInTabelle runs later in the same pass, after this step.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchUsaNuovoCalcoloConsumiInTabelle, "Aggiornamento campo Usa_Nuovo_Calcolo_Consumi", "Installer", "TabelleMillesimali", "Nuovo calcolo consumi")

      ' Its description speaks of data taken from the fiscal code. It runs after the
      ' Usa_Nuovo_Calcolo_Consumi step and before the F24 code step, and no other call here passes
      ' Scorporo codice fiscale as the last text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchScorporaCodiceFiscaleAnagrafica, "Aggiornamento dati ricavati dal codice fiscale", "Installer", "Anagrafiche", "Scorporo codice fiscale")

      'F24 6782
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiDatiCatalogoF24_6782, "Inserimenti codice 6782 in F24", "Installer", "F24", "6782")

      'eliminaz categoria ufficio
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchEliminaCatalogoUfficio, "Eliminazione categoria recapito Ufficio", "Installer", "Catalogo", "Ufficio")

      ' Initialises the Attiva field of policies, going by its texts.
      ' PatchAggiornaDescrizionePolizze runs much later, after this initialisation.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchSetPolizzaAttiva, "Inizializzazione campo Attiva nelle polizze", "Installer", "Polizze", "Attiva")

      'Programma
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchImpostaModificaPasswordOnline, "Inizializzazione valore della modifica password online", "Installer", "Anagrafica", "Modifica password")

      'Fatture
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchIgnoraVersamentoRA, "Inizializzazione check pagamento RA nelle fatture", "Installer", "Fatture", "Ignora pagamento RA")

      'quote persona
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchUsaDateEsercizioQuotePersona, "Aggiornamento date quote persona", "Installer", "QuotePersona", "Usa date esercizio")

      'millesimi
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchUsaDateEsercizioMillesimiUI, "Aggiornamento date millesimi", "Installer", "MillesimiUI", "Usa date esercizio")

      'tabelle
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchImposta5DecimaliTabella, "Aggiornamento decimali millesimi", "Installer", "Tabelle millesimali", "Cifre decimali")

      'edifici
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchSpostaDatiCatastali, "Spostamento dati catastali da condominio ad edificio", "Installer", "Edifici", "Dati catastali")

      'condominio
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchInizializzaNaturaGiuridica, "Assegnazione natura giuridica del condominio", "Installer", "Condominio", "Natura giuridica")

      'catalogo
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiDatiCatalogoPagamento_2, "Inserimento codici tipo pagamento", "Installer", "RegistrazioneContabilePagamento", "Codici")

      'ui
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaPercentualeCatastaleQuotePonteUI, "Assegnazione percentuale catastale nelle quote UI", "Installer", "UI", "Percentuale catastale")
      ' Passes Regime minimi as both the third and the fourth text. It runs just before the
      ' communications-field initialisation on the next call.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchInizializzaRegistroMinimi_Anagrafiche_Fatture, "Inizializzazione regime minimi in anagrafiche e fatture", "Installer", "Regime minimi", "Regime minimi")
      ' PatchFixInizializzaCampiComunicazioni_PonteQuoteUI runs later in the same pass, after this
      ' initialisation.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchInizializzaCampiComunicazioni_PonteQuoteUI, "Inizializzazione campi per comunicazioni", "Installer", "Anagrafiche", "Comunicazioni")

      'contatori
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchInizializzaCampoAbilitaLetturaContatore, "Inizializzazione campi contatore", "Installer", "Contatori", "Abilita lettura")

      ' The four template steps starting here run as a group and share the second and third texts,
      ' Installer and Modelli di testo.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCatalogoModelloNotiziaRata, "Modello testo notizia rata", "Installer", "Modelli di testo", "Modello notizia rata")
      ' Second of the four template steps. The rata communication template follows the rata notice
      ' template on the line above.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCatalogoModelloComunicazioneRata, "Modello testo comunicazione rata", "Installer", "Modelli di testo", "Modello comunicazione rata")
      ' Third of the four template steps. The assembly notice template is handed over after both
      ' rata templates.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCatalogoModelloNotiziaAssemblea, "Modello testo notizia assemblea", "Installer", "Modelli di testo", "Modello notizia assemblea")
      ' Last of the four template steps. Later template steps, such as promemoria incarico, reuse
      ' the same Modelli di testo third text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCatalogoModelloComunicazioneAssemblea, "Modello testo comunicazione assemblea", "Installer", "Modelli di testo", "Modello comunicazione assemblea")

      'allegati (allegati importati con versione precedente rimangono non visibili)
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_UpdateTagAllegati, "Inizializzazione tag allegati", "Installer", "Allegati", "Allegati")

      'Programma
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFixInizializzaCampiComunicazioni_PonteQuoteUI, "Fix includi in comunicazioni", "Installer", "Unità Immobiliari", "Includi in comunicazioni")

      '2017 01 10
      '2017 04 28
      'Programma
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, True, AddressOf mMSPatch.PatchFormatoStringaInQuery, "Imposta il formato stringa nelle query", "Installer", "DB", "Query")

      ' Runs after every catalogue step above it and before every catalogue step below it. A
      ' catalogue step moved across this call ends up on the other side of the key restore.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchRipristinaChiavePrimariaCatalogo, "Catalogo Ripristina Chiave Primaria", "Installer", "Catalogo Primary Key", "Valore")


      ' Runs after the catalogue primary-key restore just above, so it is one of the catalogue
      ' steps on the far side of that restore. The query string-format step before the restore
      ' passes a literal True as its force flag.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCatalogoModelloPromemoriIncarico, "Modello testo promemoria incarico", "Installer", "Modelli di testo", "Modello promemoria incarico")
      '/

      '2017 06 23
      'Incassi
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, True, AddressOf mMSPatch.PatchEliminaDettagliRendicontoInIncassi, "Verifica dettagli incassi", "Installer", "Rendiconto", "Elimna dettagli rendiconto in incassi")


      '2017 09 21
      'Nuova gestione postalizzazione  multidialogo
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoMultidialogo, "Creazione catalogo Postalizzazione", "Installer", "Postalizzazione", "Creazione catalogo")

      '2018 01 11
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoMultidialogo_SMS, "Creazione catalogo Postalizzazione", "Installer", "Postalizzazione", "Creazione catalogo SMS")

      '2018 06 21
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaLicenzaMultidialogo, "Licenze", "Installer", "Postalizzazione", "Creazione licenze")

      '2018 07 24
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchUtilizzaSMSInAnagrafica, "Anagrafica", "Installer", "Anagrafica", "Utilizza SMS")

      '2018 09 18
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchMultidialogo_IgnoraContabilizzazioneFlussi, "Postalizzazione", "Installer", "Flussi", "Ignora contabilizzazione")

      'allegati
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoAllegati, "Allegati", "Installer", "Allegati", "Crea catalogo principale")

      '2019 01 24
      'fiscali
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_InizializzaImpostazioniFiscali2014, "Fiscali", "Installer", "Fiscali", "Inizializza impostazioni fiscali 2014")

      ' Follows the 2014 fiscal settings initialisation directly. Both pass Fiscali as the
      ' description, so only the last two texts, 770 and the 770 deadline text, set this call
      ' apart in the texts.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_ImpostaScadenza770_2014, "Fiscali", "Installer", "770", "Data scadenza 770/2014")

      'Fiscali F24
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFixCatalogoRaggruppamentiCreazioneF24, "Fiscali", "Installer", "F24", "Fix nome campi raggruppa F24 ed Erario")
      ' Runs after PatchFixCatalogoRaggruppamentiCreazioneF24, just above, and before the F24
      ' creation parameters step below.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoF24, "Fiscali", "Installer", "F24", "Inizializza catalogo")
      ' Passes exactly the same four texts as the call above; only the delegate tells the two
      ' steps apart.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_InizializzaParametriCreazioneF24, "Fiscali", "Installer", "F24", "Inizializza catalogo")
      'Risolve problema creazione pagamenti da residuo in GT
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_FixResiduoDopoGestioniPagamenti, "Rendiconto", "Pagamenti", "Pagamenti", "Crea pagamento da residui")

      'Fiscali
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_AbilitaStudiDiSettore, "Fiscali", "Studi di settore", "Abilita", "Abilitazione studi di settore")
      'StudiSettore
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_InizializzaImpostazioniStudiDiSettore, "Fiscali", "Installer", "Fiscali", "Inizializza studi di settore")

      '2019 10 14
      'MAV
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_AggiornaDescrizioneBreveTesteMAV, "MAV", "Installer", "MAV", "Aggiornamento descrizione")

      'Anticipi
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoAnticipi, "Creazione catalogo Anticipi", "Installer", "Anticipi", "Inizializza catalogo")

      'Modelli di stampa
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiDatiCatalogoModelloSPER, "Creazione modello situazione personale", "Installer", "Catalogo", "ModelliStampa")

      'Eliminazione tabelle obsolete
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchEliminaTabelleObsolete, "Eliminazione tabelle obsolete", "Installer", "Installer", "Tabelle obsolete")

      'Eliminazione vecchi parametri versione
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchEliminaVecchiParametriVersione, "Eliminazione vecchi parametri versione", "Installer", "Versione", "Versione")

      'Agenda
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoAgenda, "Creazione catalogo Agenda", "Installer", "Agenda", "Inizializza catalogo")

      'Gecoonline          
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoDopoPubblicazioneDocumento, "Gecoonline", "Installer", "Pubblicazione", "Catalogo pubblicazione su Gecoonline")

      'Gestore agenda  
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaSistemaAgenda, "Crea gli elementi dell'agenda dal pregresso", "Installer", "Gestore Agenda", "Dettagli")
      ' Runs after PatchCreaSistemaAgenda, directly above, which builds agenda items from existing
      ' data.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchRicreaUMAlertAgenda, "Creazione unità misura alert per agenda", "Installer", "Agenda", "Unità misura alert")

      ' Runs after the agenda alert unit step and before the attachment barcode step. Its last two
      ' texts are Anagrafica and Online.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_AggiornaFlagOnlineAnagrafica, "Aggiorna stato online anagrafiche", "Installer", "Anagrafica", "Online")

      'Allegati
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_AggiornaStatoBarcodeAllegati, "Aggiorna stato barcode negli allegati", "Installer", "Allegati", "StatoBarcode")

      'Esercizi
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_AggiornaSitoGecoOnlineEsercizio, "Aggiorna l'opzione ""Sito online"" negli esercizi", "Installer", "Esercizi", "Sito online")

      'modello di stampa codici a barre per allegati
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCatalogoModelloBarcodeAllegati, "Creazione categoria codice a barre allegati", "Installer", "Catalogo", "ModelliStampa")

      'Fiscali 770
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_CreaParamentriFlussoEntratel, "Inizializza parametri flusso Entratel", "Installer", "Fiscali", "Flusso")

      'Postalizzazione
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_TipoInvioDestinatariMultidialogo, "Imposta tipo invio Postalizzazione", "Installer", "Postalizzazione", "Flusso")

      'Bonifici
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_CambiaNomeParametroCartellaBonifici, "Nome cartella generazione bonifici", "Installer", "Bonifici", "Flusso")

      ' Shares its description, Creazione catalogo Postalizzazione, with
      ' PatchCreaCatalogoMultidialogo and PatchCreaCatalogoMultidialogo_SMS earlier in the list.
      ' Its last text, Multisend, is what differs.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoMultidialogoMultidsend, "Creazione catalogo Postalizzazione", "Installer", "Postalizzazione", "Multisend")

      ' Creates the postal program parameters after the Multisend catalogue and before the Stato
      ' update on the call below.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_CreaImpostazioniProgrammaMultidialogo, "Creazione parametri programma Postalizzazione", "Installer", "Postalizzazione", "Parametri programma")

      ' Updates the postal catalogue after the Multisend catalogue step and the postal program
      ' parameters above it.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaCatalogoMultidialogo_StatoInvio, "Aggiornamento catalogo Postalizzazione - Stato", "Installer", "Postalizzazione", "Catalogo")

      ' A further decimals step: PatchImposta5DecimaliTabella ran earlier and
      ' PatchImposta5DecimaliTabella2 runs later, each through its own delegate and texts.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchImposta5DecimaliTabella1, "Aggiornamento decimali millesimi (1)", "Installer", "Tabelle millesimali", "Cifre decimali (1)")

      'Eliminazione tabelle obsolete
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchEliminaTabelleObsolete1, "Eliminazione tabelle obsolete (1)", "Installer", "Installer", "Tabelle obsolete (1)")

      'Campi Currency
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCorreggiCampiCurrency, "Correzione di tipo sui campi currency", "Tutte", "Campi Currency", "Tipo")

      'gestore servizi
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoGestoreServizi, "Creazione catalogo Gestore Servizi", "Installer", "Installer", "Gestore servizi")
      ' Runs after the step directly above, which creates the service manager catalogue.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoServiziCanone_Lavori, "Crea servizi Canone e L&S", "Installer", "Gestore servizi", "Nuovi servizi")
      ' Passes Installer as both the second and third text, like the base service manager
      ' catalogue step two calls above. Its last text is GeCo.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoGestoreServizi_GeCo, "Creazione catalogo Gestore Servizi - GeCo", "Installer", "Installer", "GeCo")

      ' From here the third text is Gestore servizi instead of Installer, and the last text names
      ' each service being created.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoServiziFornitoriPostalizzazione, "Gestore servizi", "Installer", "Gestore servizi", "Crea servizi postalizzazione")

      ' Matches the call above in its first three texts. The delegate and the last text, Crea
      ' servizi fiscali 2018, are what tell them apart.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoServiziFiscali02018, "Gestore servizi", "Installer", "Gestore servizi", "Crea servizi fiscali 2018")

      ' Here the description is the service name rather than Gestore servizi, while the third text
      ' stays Gestore servizi.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoServizioTBOX, "T-BOX", "Installer", "Gestore servizi", "Crea servizio T-BOX")

      ' Runs before the E-Fatt service step on the next line. Both belong to the block of service
      ' manager steps that pass Gestore servizi as the third text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoServizi2018_1, "Gestore servizi", "Installer", "Gestore servizi", "Servizio APP")

      ' Last call in this block that passes Gestore servizi as the third text before the
      ' year-ordered steps switch to Servizi condominiali and Servizi.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoServizi2018_EFATT, "Gestore servizi", "Installer", "Gestore servizi", "Servizio Fatturazione Elettronica")

      ' The service catalogue steps from here run in year order: 2019, 2020, then the two fiscal
      ' 2020 steps.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoServizi2019, "Nuovi servizi 2019", "Installer", "Servizi condominiali", "Nuovi servizi")

      ' Runs after the 2019 services step. From this call onwards the third text is Servizi.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoServizi2020, "Nuovi servizi 2020", "Installer", "Servizi", "Nuovi servizi")
      ' Handed over after the general 2020 services and before its own _1 follow-up on the next
      ' line.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoServiziFiscali2020, "Nuovi servizi fiscali 2020", "Installer", "Servizi", "Nuovi servizi fiscali")
      ' Shares its last three texts with the call above. The _1 in the description and the
      ' delegate are the difference.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoServiziFiscali2020_1, "Nuovi servizi fiscali 2020_1", "Installer", "Servizi", "Nuovi servizi fiscali")

      ' The two reseller steps here are called again further down with the same delegates and
      ' texts, after the reseller update step below.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiRivenditoreTMAXLab, "Aggiunta rivenditore TMAX Lab", "Installer", "Installer", "Gestore servizi")

      ' Its description, Aggiunta rivenditore, names no reseller, unlike the add on the call
      ' above. It runs before the reseller update step below.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiRivenditoreGartevia, "Aggiunta rivenditore", "Installer", "Installer", "Gestore servizi")

      ' Runs after the reseller add just above and before that add is repeated further down.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaRivenditoreTMAXLab, "Modifica codice TMAXLAB", "Installer", "Rivenditori", "Valore")

      ' Runs after the reseller update and before the two 2021 service steps. Its last three
      ' texts, Installer, Servizi and Nuovi servizi, are the same as theirs.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFixServizioVMeet, "Servizio V-MEET", "Installer", "Servizi", "Nuovi servizi")

      ' 2021 (1) comes before 2021 (2) on the next line. The two differ only in the delegate and
      ' in the bracketed number of the description.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFixServizi2021_1, "Nuovi servizi 2021 (1)", "Installer", "Servizi", "Nuovi servizi")
      ' Second 2021 service step. After it the list moves on to the variazione dati condominiali
      ' service.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFixServizi2021_2, "Nuovi servizi 2021 (2)", "Installer", "Servizi", "Nuovi servizi")

      ' Passes Gestore servizi as the third text, going back to the pattern of the earlier service
      ' manager block rather than the Servizi used by the 2021 steps.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoServizioVariazioneDatiCondominiali, "Nuovo servizio - variazione dati condominiali", "Installer", "Gestore servizi", "Crea servizio Variazione dati condominiali")

      ' Passes the same four texts as the next call; the two differ only in the delegate.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFixServizi2022_1, "Nuovo servizi ADE", "Installer", "Gestore servizi", "Crea servizi ADE")
      ' The two ADE steps run in suffix order, _1 then _2, unlike the 2.28 series above, where (6)
      ' runs before (3).
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFixServizi2022_2, "Nuovo servizi ADE", "Installer", "Gestore servizi", "Crea servizi ADE")

      ' Uses Servizi as the third text and Compleanno as the last. It runs before the catastral
      ' verification service and the 2024 services.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoServizioCompleanni, "Servizio compleanno", "Installer", "Servizi", "Compleanno")

      'creazione servizio verifica dati catastali visure proprietà storica
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaServizioVerificaDatiCatastali, "Servizio verifica dati catastali", "Installer", "Servizi", "Verifica dati catastali")

      'creazione servizi 2024
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaServizi2024, "Creazione servizi 2024", "Installer", "Servizi", "Nuovi servizi 2024")

      'aggiornamento nome servizio per attivazione licenze
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaNomeServizioLicenza, "Aggiornamento nome servizio licenza", "Installer", "Impostazioni", "Aggiornamento servizio licenza")

      'StudiSettore
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_UpdateStudiSettore2015, "StudiSettore", "StudiSettore", "StudiSettore", "Studi settore 2015")

      'Eliminazione tabelle obsolete
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchEliminaTabelleObsolete2, "Eliminazione tabelle obsolete (2)", "Installer", "Installer", "Tabelle obsolete (2)")

      ' Runs after the agenda catalogue has been created and the agenda items built, and before
      ' the steps that add agenda types.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchProteggiCatalogoAgenda, "Impostazione protezione catalogo agenda", "Installer", "Installer", "Agenda")

      ' Runs after the base PatchCreaCatalogoAllegati and before PatchCreaCatalogoAllegati_2 and
      ' _3, which come later in that order.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoAllegati_1, "Allegati", "Installer", "Allegati", "Crea catalogo Visure Online")

      ' Runs after the _1 attachment catalogue step and before the two label catalogue steps.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaDescrizioniUI, "nità immobiliari", "Installer", " Unità immobiliare", "Aggiorna descrizioni")

      ' This call and the next one share the description text; they differ in the delegate and the
      ' last text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCatalogoModelloEtichettaRegistrazione, "Catalogo etichette registrazioni", "Installer", "Modelli stampa", "Etichetta registrazione")

      ' The third text is Modelli stampa, as in the call above and the renaming step after it, so
      ' all three label calls pass Installer and Modelli stampa in the same positions.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCatalogoModelloEtichettaPagamento, "Catalogo etichette registrazioni", "Installer", "Modelli stampa", "Etichetta pagamento")

      ' Renames the labels after both label catalogue steps above have run.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaNomeEtichette, "Modifica nome etichette anagrafiche", "Installer", "Modelli stampa", "Etichetta anagrafica")

      'millesimi
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNormalizzaDatiPerTrasferimentiXML, "Elimina eventuali capitoli e sottocapitoli pendenti", "Capitoli", "Sottocapitolo", "id_tabella_millesimale")

      ' Runs after the millesimi normalisation step above and before the exceptions catalogue. Its
      ' last text, Crea catalogo allegati (2), has a (3) counterpart on a later step.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoAllegati_2, "Allegati", "Installer", "Allegati", "Crea catalogo allegati (2)")
      ' Creates the exceptions catalogue before PatchAggiungiDatiEccezione, which runs much
      ' further down and passes Eccezioni as its last text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoEccezioni, "Eccezioni", "Installer", "Eccezioni", "Crea catalogo principale")

      ' The reminder-type steps run in number order across the list: 1 here, then 2, 3, 4 and 5
      ' further down.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoSolleciti1, "Solleciti", "Installer", "Solleciti", "Aggiunta tipi solleciti 1")

      ' Passes Visibilità as both the third and the fourth text. The later (2) step passes
      ' Visibilità (2) in both positions.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_AggiornaVisibilitàOnlineSchedeLavoro, "Aggiornamento visibilità schede lavoro su sito", "Installer", "Visibilità", "Visibilità")

      'modifica usa nuovo calcolo su tabelle temporanee
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFixNuovoCalcoloConsumiInTabelle, "Millesimi", "Millesimi", "Installer", "Fix usa nuovo calcolo")

      ' Inserts the RD payment code after the RID code step from much earlier in the list. Both
      ' pass a short code as the last text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiDatiCatalogoPagamento_RimessaDiretta, "Inserimento codice RD", "Installer", "Pagamenti - rimessa diretta", "RD")

      'applicazione
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Applicazione_AggiornaPathTracciatiCSV, "Nome cartella CSV", "Installer", "Cartelle", "Nome cartella")

      'tabelle
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchImposta5DecimaliTabella2, "Aggiornamento decimali millesimi", "Installer", "PatchImposta5DecimaliTabella2", "Cifre decimali")

      ' Runs after the second decimals step and before the common goods base data import. It
      ' passes Allegati as both the description and the third text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchEliminaCatalogoMrDoc, "Allegati", "Installer", "Allegati", "Elimina documenti MrDoc non ancora supportati")
      'beni comuni
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchImportaDatiBaseCatalogoBeniComuni, "Catalogo Beni Comuni", "Catalogo", "Beni Comuni", "Crea i dati di base per i Beni Comuni")

      ' Has the same last two texts as PatchAggiungiDatiCatalogoFattura earlier in the list and
      ' runs after it. PatchAggiungiDatiCatalogoFattura_1 comes later.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiDatiCatalogoFattura1, "Aggiunge tipo fattura Polizza", "Installer", "Catalogo", "Valori")

      'catalogo vettori postalizzazione
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaCatalogoMultidialogo_Vettori, "Catalogo vettori Postalizzazione", "Installer", "Catalogo", "Valori")

      ' Runs after the carrier catalogue step directly above.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaCatalogoMultidialogo_Prioritaria1, "Catalogo invio Postalizzazione", "Installer", "Catalogo", "Prioritaria1")

      ' Passes Esercizi as the third text, the same as the Sito online step for exercises, which
      ' runs earlier in the list.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaDescrizioneLungaEsercizio, "Modifica descrizione lunga esercizio", "Installer", "Esercizi", "DescrizioneLunga")

      ' Its last text, Crea catalogo principale, is also used by the attachments, exceptions and
      ' notice-template catalogue steps, so that text alone does not identify this step.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoDatiMancanti, "Dati mancanti", "Installer", "Dati mancanti", "Crea catalogo principale")

      ' The only call in the list whose second text is registrolog. Its third and fourth texts are
      ' both tabella.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCorreggiNomeTabellaInLogOperazioni, "Corregge il nome delle tabelle nel registro log", "registrolog", "tabella", "tabella")

      ' Three description updates in a row, for buildings, stairs and policies. Each is a separate
      ' step with its own texts.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaDescrizioneEdifici, "Modifica sys_desc edifici", "Installer", "Edifici", "Descrizione edifici")
      ' Second of the three description updates. It passes Scale as the third text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaDescrizioneScale, "Modifica sys_desc scale", "Installer", "Scale", "Descrizione scale")
      ' Third of the description updates. It runs long after the step that initialises the Attiva
      ' field of policies.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaDescrizionePolizze, "Modifica sys_desc polizze", "Installer", "Polizze", "Descrizione polizze")

      ' Its last text is a column name, Id_Tipo_Stato, in the same style as the Id_Esercizio and
      ' IdAnagrafica texts passed by earlier steps.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoTipoStatoNonConformità, "Aggiunto tipo stato non conformità", "Installer", "Non Conformità", "Id_Tipo_Stato")

      ' A second visibility step, with texts marked (2).
      ' Patch_AggiornaVisibilitàOnlineSchedeLavoro ran earlier in the list.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_AggiornaVisibilitàOnlineSchedeLavoro2, "Aggiornamento visibilità schede lavoro su sito (2)", "Installer", "Visibilità (2)", "Visibilità (2)")

      ' Repeats a reseller add from earlier with the same delegate and texts. This time it runs
      ' after the reseller update step.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiRivenditoreTMAXLab, "Aggiunta rivenditore TMAX Lab", "Installer", "Installer", "Gestore servizi")

      ' This call and the next pass the same four texts, so only the delegate separates these two
      ' reseller adds.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiRivenditoreGartevia, "Aggiunta rivenditore", "Installer", "Installer", "Gestore servizi")
      ' Third reseller add in this group. Unlike the two before it, this delegate does not appear
      ' in the earlier pair of reseller adds.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiRivenditoreDylog, "Aggiunta rivenditore", "Installer", "Installer", "Gestore servizi")
      ' Template step that passes Modelli di testo as the third text. It comes before the
      ' publishable-communication setting on the next line.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCatalogoModelloPubblicaEsportaStampe, "Modello testo pubblicazione stampe esportate", "Installer", "Modelli di testo", "Modello pubblicazione stampe esportate")
      ' Passes Impostazioni programma as the last text. It runs between the export template above
      ' and the published-news template below.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchGecoonline_InizializzaPubblicazionePubblicabili, "Impostazione invio comunicazione pubblicabili", "Installer", "Gecoonline", "Impostazioni programma")

      ' Runs after the publishable-communication setting on the line above and before the
      ' promemoria morosi template.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCatalogoModelloComunicaPubblicazioneNotizia, "Modello testo comunica notizie pubblicate", "Installer", "Modelli di testo", "Modello comunica comunica notizie pubblicate")
      ' Comes before the online work-order type step. More Modelli di testo templates, including
      ' the work-order messages, follow further down.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCatalogoModelloPromemoriaMorosi, "Modello testo promemoria morosi", "Installer", "Modelli di testo", "Modello promemoria morosi")


      ' Adds the online report type to the work-order type catalogue.
      ' PatchAggiornaCatalogoTipoSchedaLavoro1 adds further types much later.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaCatalogoTipoSchedaLavoro_Online, "Aggiunto tipo segnalazione online", "Installer", "Scheda lavoro", "Tipo scheda")

      ' Creates the main notice-template catalogue. The channel and description steps for notice
      ' templates run much later, after it.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoModelliAvvisi, "Modelli avviso", "Installer", "Modelli avviso", "Crea catalogo principale")

      ' Passes IAF as both the description and the third text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchIAF_InizializzaEnergrid, "IAF", "Installer", "IAF", "Inizializza Energrid")

      ' Runs between the IAF initialisation and the step that removes protection from work-order
      ' types.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchLasciaAttivoVecchioModuloOnline, "Gecoonline", "Installer", "Gecoonline", "Lascia attivo vecchio Gecoonline")

      ' Removes protection from work-order types, going by its last text. It runs just before the
      ' three work-order message templates.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNonProteggereTipiSchedeLavori, "Schede lavori", "Installer", "Tipi", "Annulla protezione tipi schede lavoro")

      ' The three work-order message templates run together: opening for the supplier, opening for
      ' the reporter, then closing.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCatalogoModelloSchedaLavoroAperturaFornitore, "Modello testo apertura scheda lavoro (fornitore)", "Installer", "Modelli di testo", "Modello apertura scheda lavoro (f)")
      ' Opening template for the reporter, after the one for the supplier. The (f) and (s) in the
      ' last texts mark the two opening variants.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCatalogoModelloSchedaLavoroAperturaSegnalatore, "Modello testo apertura scheda lavoro (segnalatore)", "Installer", "Modelli di testo", "Modello apertura scheda lavoro (s)")
      ' Last of the three work-order templates. After it the list moves on to removing the email
      ' account table.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCatalogoModelloSchedaLavoroChiusura, "Modello testo chiusura scheda lavoro", "Installer", "Modelli di testo", "Modello promemoria morosi")

      ' Passes Elimina tabella as the last text. Other table removals in the list go through the
      ' numbered PatchEliminaTabelleObsolete steps.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchEliminaTabellaAccountEmail, "Eliminazione tabella account email", "Installer", "Account email", "Elimina tabella")

      ' First agenda-type step. PatchAgendaAggiungiTipi_1 and PatchAgendaAggiungiTipi_2 follow
      ' further down, in that order.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAgendaAggiungiTipi, "Aggiungi tipi in agenda", "Installer", "Agenda", "Aggiungi tipi")

      ' Postal template for online document publication. It runs after the first agenda-type step
      ' and before the common goods catalogue code step.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCatalogoModelloPostalizzazionePubblicazioneOnlineDocumento, "Modello postalizzazione pubblicazione online documento", "Installer", "Modelli di testo", "Pubblicazione online documento")

      'Creazione codice catalogo BC
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCodiceCatalogoBeniComuni, "Aggiunta codice catalogo beni comuni", "Installer", "Catalogo Beni comuni", "Aggiunta codice")

      ' Creates the default communication template texts.
      ' PatchAggiungiTestiModelliComunicazioniDUCRVISURA, a few calls below, passes the same
      ' description and adds a further set.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiTestiModelliComunicazioni, "Modelli testi comunicazioni", "Installer", "Modelli stampa", "Creazione modelli testi default")

      'anagrafiche
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchTogliAccessoOnlineAnagraficheDisattivate, "Anagrafiche", "Installer", "Online", "Disattivazione online per anagrafiche non attive")

      'Catalogo
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoTipoCertificazioneStraordinaria, "Catalogo", "Installer", "Certificazione straordinaria", "Creazione catalogo tipo spesa")

      ' Runs after the common-goods catalogue code step above and before
      ' PatchFixCataloghiBeniComuni below.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchEliminaCatalogoProvaBeniComuni, "Beni comuni", "Installer", "Eliminazione catalogo prova", "Catalogo prova")

      ' Runs directly before the text step on the next line. The two use different third texts,
      ' Modelli di testo here and Modelli stampa there.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCatalogoModelloPostalizzazioneDURCVISURA, "Modello postalizzazione DURC / VISURA", "Installer", "Modelli di testo", "Comunicazione DURC / VISURA")
      ' Shares its description with the default communication texts step further up. The delegate
      ' and the last text, Modelli DUCR / VISURA, are what differ.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiTestiModelliComunicazioniDUCRVISURA, "Modelli testi comunicazioni", "Installer", "Modelli stampa", "Modelli DUCR / VISURA")
      ' Adds a supplier-type catalogue entry. It runs just before the common goods catalogue fix.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCatalogoAutospurgo, "Modello catalogo tipo fornitore Autospurgo", "Installer", "Catalogo", "Catalogo autospurgo")

      ' Runs after the common goods base data import, the catalogue code step and the removal of
      ' the test catalogue, all of which come earlier in the list.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFixCataloghiBeniComuni, "Fix impostazioni catalogo beni comuni", "Installer", "Catalogo", "Catalogo beni comuni")

      ' Adds an attachment type for the registry check. It passes Catalogo as the third text, like
      ' most catalogue additions in this part of the list.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCatalogoVerificaRegistroAnagrafe, "Tipo allegato Verifica Registro Anagrafe", "Installer", "Catalogo", "Verifica registro anagrafe")

      ' Adds attachment types for invoices. The later PatchAggiungiTipiAllegato_1 and _2 steps run
      ' after it.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiTipiAllegatoPerFattura, "Tipo allegato per fatture", "Installer", "Catalogo", "Aggiunta tipi allegati per fatture")

      ' Creates the catastal property type catalogue. The abitabile typology catalogue is created
      ' later in the list.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoTipologiaImmobileCatastale, "Catalogo", "Installer", "Unità immobiliari", "Creazione catalogo tipologia catastale")

      ' Passes Lavori parti comuni as the third text. It runs before the Accatastato state step
      ' for units.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaTipologiaSoggettoDetrazione, "Catalogo", "Installer", "Lavori parti comuni", "Creazione catalogo tipologia soggetto")

      ' Uses Unità immobiliari as the description, with Dati catastali and Accatastato as the last
      ' two texts.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchUIStatoAccatastato, "Unità immobiliari", "Installer", "Dati catastali", "Accatastato")

      ' Runs between the Accatastato step and the professional funds flag step. It passes CLPC as
      ' the description.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchEliminaOggettoLetteraCLPC, "CLPC", "Installer", "Lettera", "Oggetto")

      ' One of the calls whose second text is not Installer. Here it is Anagrafica, the same as
      ' the third text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchImpostaFlagCasseProfessionali, "Casse professionali", "Anagrafica", "Anagrafica", "Casse professionali")

      ' The second text is Pagamenti instead of Installer, and the description repeats the last
      ' text, Bonifico non speciale.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungTipoPagamento_BonificoNonSpeciale, "Bonifico non speciale", "Pagamenti", "Pagamenti", "Bonifico non speciale")

      ' Passes Agenda, Utenti and Scadenza. It runs after the first agenda-type step and before
      ' PatchAgendaAggiungiTipi_1.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAgenda_AggiornaScadenzeUtenti, "Ricalcolo promemoria agenda", "Agenda", "Utenti", "Scadenza")

      ' The second text names the report, Stampa bollettino rate triplo. The last text, Luogo e
      ' data, matches what the description disables.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchOpzioniStampaBollettinoTriplo, "Disattivazione stampa luogo e data", "Stampa bollettino rate triplo", "Report", "Luogo e data")

      ' First numbered supplier-type addition. PatchAggiungiCatalogoTipiFornitori2 runs much
      ' later, with a (2) in its texts.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCatalogoTipiFornitori1, "Nuovi tipi fornitori", "Installer", "Catalogo", "Nuovi tipi fornitori")

      'modifica del servizio backup
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCambiaNomeServizioGecoBackupOnline, "Cambio nome servizio backup online", "Installer", "Catalogo", "Descrizione")

      'rendicontazione RH
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCatalogoRendicontazioneRH, "Catalogo Rendicontazione RH", "Installer", "Catalogo", "Rendicontazione RH")

      ' Creates the CBI reason catalogue. It runs after the RH reporting catalogue and before the
      ' third attachments catalogue step.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoCausaliCBI, "Catalogo Causali CBI", "Installer", "Catalogo", "Causali CBI")

      'allegati
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoAllegati_3, "Allegati", "Installer", "Allegati", "Crea catalogo allegati (3)")

      'postalizzazione
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoFornitoriPostalizzazione, "Postalizzazione", "Installer", "Postalizzazione", "Crea catalogo fornitori servizio")

      'postalizzazione
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaCatalogoPostalizzazione_1, "Nuovi valori postalizzazione", "Installer", "Catalogo", "Valori")

      ' Updates merge fields in print templates. PatchFixNomeCampiConSpaziModelliStampa runs
      ' further down with the same last two texts.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFixCampiUnioneModelliStampa, "Aggiornamento campi unione", "Installer", "Modelli stampa", "Valori")

      ' Bonifico communication template. It passes Modelli stampa as the third text, the same as
      ' the merge-field fix above it.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCatalogoModelloComunicazioneBonifico, "Catalogo comunicazioni: bonifico", "Installer", "Modelli stampa", "Bonifico")

      ' Removes the BASIC SMS type. It runs long after the SMS postal catalogue step,
      ' PatchCreaCatalogoMultidialogo_SMS.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchRimuoviCatalogoSMSBasic, "Postalizzazione", "Installer", "SMS", "Eliminazione tipo BASIC")

      ' Initialises user rights. It passes Utenti as the description and Diritti as the third
      ' text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_AggiornaDirittiUtenti1, "Utenti", "Installer", "Diritti", "Inizializzazione diritti")

      'Fatture
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiDatiCatalogoFattura_1, "Tipi fattura", "Installer", "Catalogo", "Tipo ""società""")

      'Registrazioni contabili
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchSysUtils_AnnoCLPC, "Inizializzazione campo Anno CLPC", "Installer", "Registrazioni contabili", "Anno CLPC")
      'Condominio
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchSysUtils_CFIntermediarioCLPC, "Inizializzazione campo CF intermediario CLPC", "Installer", "Condominio", "CF intermediario CLPC")

      'Licenza postalizzazione
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchSysUtils_FornitoreServizioPostalizzazione, "Inizializzazione campo fornitore postalizzazione", "Installer", "Licenza postalizzazione", "Fornitore servizio")

      'Catalogo
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoTipologiaImmobileAbitativa, "Inizializzazione catalogo ""abitabile""", "Installer", "Unità Immobiliari", "Abitabilità")

      ' Adds new CLPC subject types. It runs after PatchCreaTipologiaSoggettoDetrazione, which
      ' earlier in the list creates a subject typology catalogue.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaTipologieSoggettoCLPC, "Nuove tipologie soggetto CLPC", "Installer", "CLPC", "Tipologia soggetto")

      'allegati
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_AggiornaDataModificaAllegato, "Allegati", "Installer", "Allegati", "Modifica data aggiornamento")

      ' Creates the postal billing-mode catalogue. It follows the attachment modification-date
      ' step and comes before the 2018 CLPC intervention types.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoMultidialogo_Fatturazione, "Modalità di fatturazione postalizzazione", "Installer", "Postalizzazione", "Fatturazione")

      ' First of two calls whose description is CLPC 2018. The next one deals with Id_Anagrafica,
      ' going by its last text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiTipoIntervento_2018, "CLPC 2018", "Installer", "CLPC", "Nuovi tipi intervento")

      ' Shares the description and the second and third texts with the call above. The last text,
      ' Id_Anagrafica not null, is what differs.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_CLPCDatiPersonaliIdAnagrafica, "CLPC 2018", "Installer", "CLPC", "Id_Anagrafica not null")

      ' Sets the main services. It runs after the service catalogue blocks earlier in the list,
      ' including the 2024 services.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_ImpostaServiziPrincipali, "Impostazione servizi principali", "Installer", "Servizi", "Principale")

      ' Creates the payment verification state catalogue. It passes Pagamenti and Stato verifica
      ' as the last two texts.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoVerificaStatoPagamento, "Creazione catalogo verifica pagamenti", "Installer", "Pagamenti", "Stato verifica")

      ' Second merge-field fix, after the one further up. This one's description names C/C and
      ' Assemblea.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFixNomeCampiConSpaziModelliStampa, "Aggiornamento campi unione C/C e Assemblea", "Installer", "Modelli stampa", "Valori")

      ' Its description is CLPC 2019. It adds the Bonus Verde intervention after the 2018
      ' intervention types step above.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiTipoIntervento_BonusVerde, "CLPC 2019", "Installer", "CLPC", "Intervento Bonus Verde")

      ' The doubled quotes in the description are VB escapes, so the text shows visti fino a
      ' inside double quotes.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_FixAvvisiVistiFinoA, "Creazione parametro locale ""visti fino a""", "Installer", "AvvisiWeb", "Visti fino a")

      ' Updates the subentro rate parameters. It passes Rate as the third text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_AggiornaParamentriRataSubentro, "Aggiornamento parametri rate subentro", "Installer", "Rate", "Rata dopo subentro")

      'Catalogo fornitori
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCatalogoTipoFornitori, "Aggiunta tipi fornitori", "Installer", "Catalogo", "Tipo fornitori")

      ' Updates the Fondo UI type wording. It runs long after the UI type catalogue step and
      ' before the _1, Solaio, _2 and Rustico UI type additions.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCorreggiDicituraFondoTipoUI, "Aggiornamento tipo UI - Fondo", "Installer", "Catalogo", "Tipo UI - Fondo")

      ' One of two duplicate clean-ups on the catalogue; PatchFixDuplicatiCatalogo1 runs near the
      ' end of the list.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_EliminaDoppioniCatalogo, "Elimazione valori doppi catalogo", "Installer", "Catalogo", "NIB e FT allegati")

      ' Updates password data for users. It passes Utenti and Password e privacy as the last two
      ' texts and runs after the user rights initialisation.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_AggiornaDataModificaPasswordUtente, "Aggiornamento dati password per privacy", "Installer", "Utenti", "Password e privacy")

      'aggiornamento 2020
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoF24_TipoVersamentoCumulativo, "F24 - Tipo versamento cumulativo", "Installer", "F24", "Tipo versamento cumulativo")

      ' Inserts code 1628 into the F24 catalogue right after the cumulative payment type step on
      ' the line above. Both pass F24 as the third text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiDatiCatalogoF24_1628, "Inserimento codice 1628 in F24", "Installer", "F24", "1628")

      ' Adds supplier typologies. It runs before the numeri utili _1 step and so before the merge
      ' step PatchFixTipoNumeriUtili_Categorie.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCatalogoTipologieFornitori, "Nuove tipologie fornitori", "Installer", "Catalogo", "Tipologie fornitori")

      ' Numeri utili series: the base step ran earlier, _1 runs here and _2 below, and
      ' PatchFixTipoNumeriUtili_Categorie runs after both.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCatalogoNumeriUtili1, "Nuove tipologie numeri utili", "Installer", "Catalogo", "Tipologie numeri utili")

      ' Sets the default for agenda publication, going by its last text. It sits between the two
      ' numeri utili additions without changing their relative order.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchDefaultPubblicaAgendaGecoonline, "Gecoonline", "Installer", "Catalogo", "Pubblicazione agenda")

      ' Adds attachment types through the _1 delegate. PatchAggiungiTipiAllegato_2 runs later and
      ' passes the same description, Tipi allegato.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiTipiAllegato_1, "Tipi allegato", "Installer", "Catalogo", "Tipi allegato")

      ' Second numeri utili addition. It passes the same four texts as the _1 step above, so only
      ' the delegate separates them.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCatalogoNumeriUtili2, "Nuove tipologie numeri utili", "Installer", "Catalogo", "Tipologie numeri utili")

      ' Runs after both numeri utili additions above and after the supplier type steps that
      ' precede them.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFixTipoNumeriUtili_Categorie, "Unione categorie numeri utili / tipo fornitori", "Installer", "Catalogo", "Numeri utili / fornitori")

      ' Adds the CSV receipts catalogue. PatchEliminaCatalogoDoppioIncassiCSV runs much later,
      ' after the second CSV step.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCatalogoIncassiCSV, "Catalogo Incassi CSV", "Installer", "Catalogo", "Incassi CSV")

      'Pagamenti
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchImpostaConfermaPagamenti, "Impostazione flag pagamento confermato", "Installer", "Pagamenti", "Confermato")

      ' PatchAggiornaTipoPagamentoPerFatturaElettronica1 runs later, with its own texts.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaTipoPagamentoPerFatturaElettronica, "Tipo pagamento per fattura elettronica", "Installer", "Catalogo", "Tipo pagamenti")

      ' Creates agenda deadlines for payments, after the confirmation flag and e-invoice payment
      ' type steps above it.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaScadenzaAgendaPagamentiNonConfermati, "Inserimento in agenda delle scadenze dei pagamenti", "Installer", "Pagamenti", "Scadenza in agenda")

      'Schede lavori
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchImpostaInterventiApprovati, "Aggiornamento stato approvazione interventi", "Installer", "Schede lavori", "Approvato")

      'Modelli moduli
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaDettagliModelloModuli, "Aggiornamento campi dettagli modello moduli", "Installer", "Dettagli modelli moduli", "Nome tabella")

      ' Creates the accounting registration category catalogue. The _Sinistro and
      ' _EventoNonIndennizzabile variants near the end of the list run after it.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoCategoriaRegistrazioniContabili, "Categoria registrazioni contabili", "Installer", "Catalogo", "Categoria registrazione")

      ' Initialises EFATT data. It runs long after the E-Fatt catalogue creation at the top of the
      ' list.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaDatiPerFatturazioneElettronica, "Inizializzazione dati EFATT", "Installer", "Fatturazione Elettronica", "Inizializzazione dati")
      ' Changes the pronto intervento wording. It passes Catalogo and Pronto intervento.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaDicituraProntoIntervento, "Aggiornamento dicitura pronto intervento", "Installer", "Catalogo", "Pronto intervento")
      ' Passes the same four texts as PatchAggiungiCatalogoIncassiCSV earlier in the list; only
      ' the delegate tells them apart.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCatalogoOrigineBarcode_CSV, "Catalogo Incassi CSV", "Installer", "Catalogo", "Incassi CSV")

      ' Reseller step that passes Rivenditori as the description and Catalogo as the third text,
      ' unlike the reseller adds, which pass Installer twice.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaRivenditoreMBS, "Rivenditori", "Installer", "Catalogo", "Inserimento Condominio Sicuro")

      ' The SDI state steps run as a block: the state catalogue first, then the new states, then
      ' the E-Fatt state update.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCatalotoSDI_Stato, "Stato SDI file xml", "Installer", "Fatturazione Elettronica", "Stato SDI")
      ' Adds new SDI states after the state catalogue on the line above. The third text changes
      ' from Fatturazione Elettronica to Catalogo.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiSDI_StatoXML_1, "Nuovi stati SDI", "Installer", "Catalogo", "Stato SDI")
      ' Updates the EFATT states after both SDI steps. It passes Stati fatturazione elettronica as
      ' the last text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaCatalogoStatoEFATT, "Aggiornamento stati EFATT", "Installer", "Catalogo", "Stati fatturazione elettronica")

      'Nuovi tipi
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiTipoCondominio_Azienda, "Nuovi tipi condominio", "Installer", "Catalogo", "Tipo condominio")

      'catalogo efatt
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCatalogoCondizioniPagamento, "Condizioni pagamento e-fatt", "Installer", "Catalogo", "Condizioni pagamento")

      'tipo allegati
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoAllegati_XMLEFatt, "Tipo allegato XML e-fatt", "Installer", "Catalogo", "Allegato XML E-Fatt")

      ' Its description marks e-invoice payments as not confirmed. It runs after
      ' PatchImpostaConfermaPagamenti, which sets the confirmation flag earlier in the list.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchSetNonConfermaPagamentiEFATT, "Non conferma pagamenti efatt", "Installer", "Catalogo", "Conferma pagamenti")

      ' Passes Pagamenti and RID as the last two texts, while the earlier RID insert passed
      ' RegistrazioneContabilePagamento and RID.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchModificaDicituraRID, "Modifica dicitura RID", "Installer", "Pagamenti", "RID")

      ' Initialises the stamp amount of studio invoices. The third text is Fatture studio and the
      ' last is Importo bollo.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchInizializzaImportoBolloFattureStudio, "Inizializza importo bollo fatture studio", "Installer", "Fatture studio", "Importo bollo")

      'Categorie fornitori
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCategorieFornitori, "Nuove categorie fornitori", "Installer", "Catalogo", "Categorie")

      ' Second reminder-type step. All five reminder-type steps pass Solleciti as both the
      ' description and the third text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoSolleciti2, "Solleciti", "Installer", "Solleciti", "Aggiunta tipi solleciti 2")

      'Reset tabelle test su nuovo millesimi
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchResettaTabelleTestMillesimi, "Tabelle millesimali", "Installer", "Tabelle", "Reset tabelle test millesimi")

      'Schede lavori
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaCatalogoTipoSchedaLavoro1, "Nuovi tipi schede lavoro", "Installer", "Scheda lavoro", "Nuovi tipi")

      'nuove categorie fornitori
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCategorieFornitori1, "Nuove categorie fornitori (1)", "Installer", "Catalogo", "Categorie")

      'eccezioni Postalizzazione
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiDatiEccezione, "Eccezione ignora contabilizzazione fattura", "Installer", "Catalogo", "Eccezioni")

      'Postalizzazione
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchStatoFlussoPostalizzazione, "Nuovi stati postalizzazione", "Installer", "Catalogo", "Stato flussi postalizzazione")

      ' Runs after both CSV catalogue steps above.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchEliminaCatalogoDoppioIncassiCSV, "Aggiornamenti tipo codice bollettino", "Installer", "Catalogo", "Tipo")

      'Pagamenti
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungTipoPagamento_CessioneDelCredito, "Tipo pagamento: cessione del credito", "Installer", "Catalogo", "Tipo pagamento")

      ' Second agenda-type step. Unlike the base step, which passed Agenda as the third text, it
      ' passes Catalogo and Agenda.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAgendaAggiungiTipi_1, "Nuovi tipi agenda", "Installer", "Catalogo", "Agenda")

      'aggiornamento identificativo dettaglio CLPC 2019
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaIdentificativoCLPC_2019, "Identificativo dettaglio CLPC 2019", "Installer", "CLPC", "Identificativo")

      ' Updates the ABI/CAB length. It passes Banche as the third text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaLunghezzaABI_CAB, "Aggiornamento lunghezza ABI/CAB", "Installer", "Banche", "ABI/CAB")

      ' CLPC 2018 codes are added here; the 2019 codes come later, through
      ' PatchAggiungiTipoInterventoCLPC_2019.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiTipoInterventoCLPC_2018, "Nuovi codici CLPC", "Installer", "Catalogo", "Codici CLPC 2018")

      'Fornitori
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCategorieFornitori2, "Nuove categorie fornitori (2)", "Installer", "Catalogo", "Categorie")

      'e fatt
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchClasseAllegatiEFatt, "Aggiornamento classe allegati e-fatt", "Installer", "Catalogo", "Allegati")
      ' Creates REA data in the catalogue. It runs between the e-fatt attachment class update and
      ' the E-FATT payment code update.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoREA, "Creazione dati REA", "Installer", "Catalogo", "Dati REA")
      ' Second e-invoice payment type update. Its description differs from the earlier
      ' PatchAggiornaTipoPagamentoPerFatturaElettronica, and its last text is Tipi Pagamenti.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaTipoPagamentoPerFatturaElettronica1, "Aggiornamento codici pagamenti E-FATT", "Installer", "Catalogo", "Tipi Pagamenti")
      ' Resets the archiving of EFATT flows. It passes Flussi EFATT as the last text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchResetArchiviazioneFlussiEFatt, "Archiviazioni flussi EFATT", "Installer", "Catalogo", "Flussi EFATT")

      'e fatt
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchOpzioniEFatt, "Spostamento opzioni su servizio generale", "Installer", "Opzioni EFATT", "Opzioni")

      'schede anagrafiche condomini
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFixSchedeAnagraficheCondominio, "Aggiornamento schede anagrafica condominio", "Installer", "Condominio", "Scheda anagrafica")

      'inizializzazione ceduto
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchInizializzaCondominioCeduto, "Inizializzazione ceduto (condominio)", "Installer", "Condominio", "Ceduto")

      'catalogo fatturazione elettronica semplificata
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaCatalogoEFatt_Semplificata, "Aggiunti tipi fattura semplificata", "Installer", "Fattura elettronica", "Semplificata")

      ' Adds the custom rata bulletin template. It passes Modello stampa and Bollettino
      ' personalizzato as the last two texts.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCatalogoModelloBollettinoRate, "Modello bollettino rate personalizzato", "Installer", "Modello stampa", "Bollettino personalizzato")

      '_____________ settembre 2020
      'schede anagrafiche condomini
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFixSchedeAnagraficheCondominio_2, "Aggiornamento schede anagrafica condominio - codice", "Installer", "Codice", "Scheda anagrafica - codice")

      ' Initialises the multiple payment options. It passes Pagamenti and Opzioni.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchInizializzaOpzioniPagamentiMultipli, "Inizializzazione parametri pagamenti multipli", "Installer", "Pagamenti", "Opzioni")

      ' Adds the scontrino invoice type. The preventivo and ricevuta fiscale types follow as
      ' separate steps with the same third text, Fattura elettronica.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaCatalogoFattura_Scontrino, "Aggiunti tipi fattura: scontrino", "Installer", "Fattura elettronica", "Scontrino")

      ' Runs directly after the scontrino type. The ricevuta fiscale type comes later, after the
      ' backup timeout step.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaCatalogoFattura_Preventivo, "Aggiunti tipi fattura: preventivo", "Installer", "Fattura elettronica", "Preventivo")

      ' Its description sets a secure connection for invoices, and it passes Https as the last
      ' text. Another step further down also passes Https.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchHttpsFattureGecoonline, "Impostazione connessione sicura fatture Gecoonline", "Installer", "Gecoonline", "Https")

      ' Disables invoice import, going by its description. It runs after the https step above.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchDisattivaIAFGecoonline, "Disattivazione importazione fatture Gecoonline", "Installer", "Gecoonline", "Importa fatture")

      ' Adds the BPP barcode origin. PatchAggiungiOriginePagoPA near the end of the list adds
      ' another origin with the same third text, Barcode.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiOrigineBPPremarcato, "Origine barcode BPP", "Installer", "Barcode", "Bollettini postali premarcati")

      ' Third reminder-type step. It adds types in the same texts pattern as the first two.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoSolleciti3, "Solleciti", "Installer", "Solleciti", "Aggiunta tipi solleciti 3")

      '___________________________
      '2020 12 18
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchTimeoutBackup, "Backup", "Installer", "Backup", "Timeout backup online")

      '2021 02 16
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_AggiornaTAGQuotaPersonaPIGC, "Aggiornamento nominativi importati da PIGC", "Installer", "PIGC", "Aggiornamento tag quotapersona")

      ' Third invoice type added in this part of the list, after scontrino and preventivo. All
      ' three pass Fattura elettronica as the third text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaCatalogoFattura_RicevutaFiscale, "Aggiunti tipi fattura: ricevuta fiscale", "Installer", "Fattura elettronica", "Ricevuta fiscale")


      ' Creates the reading rectification criteria. It passes Letture contatori and Criteri
      ' rettifica.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCriteriRettificaConsumiLettura, "Nuovi criteri letture contatori", "Installer", "Letture contatori", "Criteri rettifica")

      ' Updates CF / PIVA for studio invoices. The last text refers to the values at the moment of
      ' sending.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaSDI_CFPIVA_FattureStudio, "CF / PIVA prestatore", "Installer", "Fatture di studio", "CF / PIVA al momento dell'invio")

      ' Second numbered supplier-type addition. The (2) appears in both its description and its
      ' last text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCatalogoTipiFornitori2, "Nuovi tipi fornitori (2)", "Installer", "Catalogo", "Nuovi tipi fornitori (2)")

      ' Adds the CLPC 2019 codes after the 2018 codes step. Both pass the description Nuovi codici
      ' CLPC.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiTipoInterventoCLPC_2019, "Nuovi codici CLPC", "Installer", "Catalogo", "Codici CLPC 2019")
      '2021 02 22

      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaTipoCreditoCedutoCLPC, "Tipologia credito ceduto", "Installer", "Catalogo", "Cessione/Sconto")

      ' Changes the payment type only after both the cessione del credito payment type and the
      ' ceded-credit type step above have run.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchModificaTipoPagamentoCessioneCreditoSconto, "Modifica tipo pagamento credito ceduto/ sconto", "Installer", "Catalogo", "Cessione/Sconto")

      ' Creates the flow code type catalogue. The _Descrizione variant near the end of the list
      ' runs after it.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaTipoCodiceFlussoFattureTelematiche, "Creazione catalogo tipo codice flusso", "Installer", "Catalogo", "Fatture telematiche")

      'Fatturazione elettronica
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchEFATT_ScorporaRagioneSocialeConVerificaCF, "Scorpora ragione sociale", "Installer", "Catalogo", "Dati scheda anagrafica")

      'Pagamenti
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchPagamentiIgnoraInFiscali, "Inizializza ""Ignora in fiscali""", "Installer", "Catalogo", "Pagamenti")

      ' Reloads and updates the parameters of XML files already read, going by its description. It
      ' passes E-FATT and XML.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_RiscaricaEAggiornaParametriXMLLetti, "Aggiornamento parametri XML E-FATT già letti", "Installer", "E-FATT", "XML")


      'catalogo
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaTipoCodificaTesto, "Codifica testo", "Installer", "Catalogo", "Codifica testo")


      ' Adds new print header parameters. It passes Parametri and Stampe.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoviParametriIntestazioneStampe, "Parametri stampa", "Installer", "Parametri", "Stampe")

      ' Creates a horizontal alignment entry. It passes Catalogo and Allineamento orizzontale.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCR_AllineamentoOrizzontale, "CR - Allineamento orizzontale", "Installer", "Catalogo", "Allineamento orizzontale")

      ' Passes Https as the last text, like the earlier invoice https step, which runs before it.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchGeCoOnline_Https, "GeCoOnline - https", "Installer", "GeCoOnline", "Https")

      'bonifici tipo
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchSceltaTipofileBonifici, "Bonifici - tipo file", "Installer", "Tipo", "Tipo  file")

      'Contratti Agenda
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAgendaAggiungiTipoContratto, "Agenda", "Installer", "Tipo contratto", "Tipo")

      ' Adds resellers with the same last three texts as the single reseller adds earlier:
      ' Installer, Installer and Gestore servizi.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiRivenditori, "Aggiunti rivenditori", "Installer", "Installer", "Gestore servizi")
      '08/03/2022
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaDatiDisposizione10, "Disposizioni10", "Installer", "Bonifici", "Aggiornamento dati")

      '11/10/2022
      ' Nuove tipologie interventi SIN 2022
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiTipoIntervento_CategoriaGenerica, "CLPC N.D.", "Installer", "CLPC", "Intervento non definito")
      ' Second of the two SIN 2022 intervention types, after the generic one on the line above.
      ' Both pass CLPC as the third text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiTipoIntervento_Facciate90, "CLPC FACC90", "Installer", "CLPC", "Bonus facciate 90%")

      'Bonifici
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiTestiModelliComunicazioni_Bonifico, "Modelli Testo", "Installer", "Bonifici", "Comunicazione")

      'FunzioniDB
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFunzioneDB_NominativiUI_1, "Funzioni", "Installer", "Database", "Database")


      'Pagamenti
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiTipoPagamento_PagoPA, "Tipi pagamento: PagoPA", "Installer", "Pagamenti", "Tipo")

      'Indirizzo
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaIndirizzoPostalizzazione, "postalizzazione: indirizzo destinatario", "Installer", "Postalizzazione", "Indirizzo")

      'Modello di avvisi
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCanaliAttivitàModelliAvvisi, "Modelli Avvisi: canali attività", "Installer", "Canali", "Canali")
      ' Runs after the channels step directly above.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaDescrizioneModelliAvvisi, "Modelli Avvisi: descrizioni", "Installer", "Descrizione", "Descrizione")

      'Fatturazione elettronica da Ottobre 2020
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNovitàEFATT_Ottobre2020, "Novità E-Fatt ottobre 2020", "Installer", "E-FATT", "E-FATT")

      'GeCoOnline - aggiornamento descrizione fattura
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaDataModificaFattura_PerGeCoOnline, "Aggiornamento descrizione fattura su sito", "Installer", "GeCoOnline", "Descrizione fattura")

      'Fiscali
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_FiscaliTipologiaInvio, "Aggiornamento tipologia invio fiscale", "Installer", "Fiscali", "Tipologia invio")

      'Nuove tipologie interventi SIN 2021
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiTipoIntervento_2021, "Nuovi codici intervento CLPC", "Installer", "Fiscali", "Tipologia intervento CLPC")

      'Fiscali
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchRendiObsoletaNaturaEsenzione2020, "Natura Esenzione IVA", "Installer", "Fiscali", "Valori obsoleti")

      'CLPC 18
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_CLPC_TipologiaIntervento18, "Tipologia intervento 18", "Installer", "Fiscali", "Tipologia intervento 18")

      'CLPC 2021
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCLPC_AggiornaTipoTipoIntervento2021, "Sostituzione tipo intervento CLPC 2021", "Installer", "Fiscali", "Tipologia intervento CLPC")

      'Imposta regime fiscale su tutte le fatture
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaRegimeFiscaleFatturaStudio, "Aggiorna regime fiscale in fatture", "Installer", "Fiscali", "Regime fiscale")

      'CLPC tipo cessionario
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaTipoCessionarioCLPC, "CLPC: tipo cessionario", "Installer", "Fiscali", "Tipo cessionario")

      'Nuovi tipi condominio - 2022
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiTipoCondominio_Unione, "Nuovi tipi condominio", "Installer", "Catalogo", "Tipo condominio")


      'Aggiornamento tipi pagamenti da opzioni pagamenti del chentro istanze
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchModificaTipoPagamentoOpzioniCIR, "Tipi di pagamento CIR", "Installer", "Catalogo", "Tipo pagamento CIR")

      'Elimina duplicati su catalogo
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFixDuplicatiCatalogo1, "Catalogo - duplicati", "Installer", "Catalogo", "Duplicati")

      ' The UI type additions run in this order: PatchAggiungiCatalogoTipoUI earlier, _1 here,
      ' then Solaio, _2 and Rustico.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCatalogoTipoUI_1, "Catalogo - tipo UI", "Installer", "Catalogo", "Tipo UI")

      ' Its description clears subtype 18 where it is not needed. It runs after
      ' Patch_CLPC_TipologiaIntervento18 further up.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAnnullaSottotipo18QuandoNonNecessario, "CLPC - tipo intervento 18", "Installer", "Catalogo", "Tipo intervento 18")

      ' First of the two accorpa CU steps. Its counterpart further down passes the same texts with
      ' (1) added.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchStatoAccorpaCU, "Stato accorpa CU", "Installer", "Catalogo", "Stato accorpa CU")

      'Codifica file MAV
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreafileMAV, "Codifica file MAV", "Installer", "Catalogo", "Codifica file MAV")

      ' Updates the 770 fiscal parameters. It passes Fiscali and Parametri fiscali 770.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchParametriFiscali770_2021, "Aggiornamento parametri fiscali 770", "Installer", "Fiscali", "Parametri fiscali 770")

      ' The second text is Allegati instead of Installer. It sets the attachments folder, going by
      ' its last text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAllegati_CartellaGeCoOnline, "Allegati - cartella GeCoOnline", "Allegati", "Allegati", "Cartella GeCoOnline")

      ' Sets the start and end dates of news, going by its last text. Its second text is not
      ' Installer.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchGeCoOnline_NotizieDataInizioFine, "GeCoOnline - notizie", "GeCoOnline", "notizie", "Data inizio/fine")

      ' Passes Modello ISA as the description and as the second and third texts.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchModelloISA_CriteriCalcoloSpeseAmministrate, "Modello ISA", "Modello ISA", "Modello ISA", "Criteri calcolo spese amministrate")


      ' Passes Condominio as both the second and the third text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCondominio_CodiceAttività, "Condominio - codice attività", "Condominio", "Condominio", "Codice attività")

      ' A second pass after PatchStatoAccorpaCU, further up.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchStatoAccorpaCU_1, "Stato accorpa CU (1)", "Installer", "Catalogo", "Stato accorpa CU (1)")

      ' Sets the cession percentage, going by its last text. It passes CIR as the third text and
      ' runs after the CIR payment type step earlier in the list.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCIR_PercentualeCessione, "CIR - Percentuale cessione", "Installer", "CIR", "Percentuale cessione")


      ' Updates the DURC / Visura dates. It passes DURC / Visura as both the description and the
      ' third text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchDataScadenzaDURCVisura, "DURC / Visura", "Installer", "DURC / Visura", "Aggiornameno date")
      ' CLPC 2022 typology update. It passes the same text as the third and fourth argument.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchTipoInterventiCLPC_2022, "CLPC 2022", "Installer", "Aggiornamento tipologia interventi", "Aggiornamento tipologia interventi")
      ' PatchFixCodiceAtecoCondominioAprile2025 runs later in the list.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFixCodiceAtecoCondominio, "Codice Ateco condominio", "Installer", "Aggiornamento codice ateco condominio", "Aggiornamento codice ateco condominio")

      ' Creates a split rule. It passes Creazione regola as both the third and the fourth text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaRegolaRipartizioneCAF, "CAF GECO", "Installer", "Creazione regola", "Creazione regola")
      ' Passes Solaio as both the third and the fourth text, while the other UI type additions
      ' pass Catalogo or Nuovi tipi in the third position.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCatalogoTipoUI_Solaio, "Tipo UI", "Installer", "Solaio", "Solaio")

      ' Adds plant types for the condominium dossier. This call and the next pass Nuovi tipi as
      ' both the third and the fourth text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCatalogImpiantiFascicoloCondominio, "Fascicolo Condominio", "Installer", "Nuovi tipi", "Nuovi tipi")
      ' Second attachment-type addition after PatchAggiungiTipiAllegato_1 further up. It shares
      ' that step's description, Tipi allegato.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiTipiAllegato_2, "Tipi allegato", "Installer", "Nuovi tipi", "Nuovi tipi")

      ' Updates the postal carriers, passing Vettori as both of the last two texts. It runs long
      ' after the earlier carrier catalogue step.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaCatalogoPostalizzazione_Agosto2022, "Postalizzazione", "Installer", "Vettori", "Vettori")
      ' Adds the 2022 intervention codes. It passes the same four texts as
      ' PatchAggiungiTipoIntervento_2021 further up.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiTipoIntervento_2022, "Nuovi codici intervento CLPC", "Installer", "Fiscali", "Tipologia intervento CLPC")
      ' Updates the superbonus percentage. It passes Fiscali and Percentuale superbonus.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaPercentualeSuperbonus, "Percentuale superbonus", "Installer", "Fiscali", "Percentuale superbonus")

      'Nuovi tipi agenda - 2022-12-12
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAgendaAggiungiTipi_2, "Nuovi tipi agenda", "Installer", "Catalogo", "Agenda")

      ' Fixes the text of intervention 32. It passes Catalogo and CLPC.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFixTestoIntervento32_2022, "Testo intervento 32", "Installer", "Catalogo", "CLPC")

      ' The last text joins two codes with an underscore. It runs between the intervention 32 text
      ' fix and the postal licence ordering.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchSostituisci8906, "Codice tributo F24", "Installer", "Catalogo", "8906_8948")

      'Gestore licenze postalizzazione
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchOrdinaLicenzePostalizzazione, "Postalizzazione", "Installer", "Ordinamento licence", "Ordine")

      ' Passes Tipo UI as the description with Nuovi tipi twice, the same last three texts as the
      ' dossier plant step above.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCatalogoTipoUI_2, "Tipo UI", "Installer", "Nuovi tipi", "Nuovi tipi")

      ' Adds the regulation attachment type. It passes Catalogo and Allegato regolamento di
      ' condominio.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoAllegati_RegolamentoDiCondominio, "Tipo allegato regolamento di condominio", "Installer", "Catalogo", "Allegato regolamento di condominio")

      ' Passes Tipi UI, in the plural, as the description, while _2 above passed Tipo UI.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiCatalogoTipoUI_Rustico, "Tipi UI", "Installer", "Catalogo", "Rustico")

      ' Disables debug mode, going by its last two texts, Stato and Disattiva.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchDisattivaModalitàDebug, "Modalità debug", "Installer", "Stato", "Disattiva")
      ' The 2023 code change runs before the next step, which handles the obsolete 2024 codes.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchModificaTipoIntervento_2023, "Nuovi codici intervento CLPC 2023", "Installer", "Fiscali", "Tipologia intervento CLPC")
      ' Handles obsolete intervention codes after the 2023 change on the line above. Both pass
      ' Fiscali as the third text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCLPC_InterventiObsoleti2024, "Codici intervento obsoleti (2024)", "Installer", "Fiscali", "Tipologia intervento CLPC obsoleti")
      ' Creates a desktop link, going by its description. It passes Collegamento as the last text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCollegamento_Supremo, "Collegamento Supremo su desktop", "Installer", "Supremo", "Collegamento")
      ' Fixes usernames, going by its last text, Username.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFixUtentiGeCoOnline, "Fix utenti GeCoOnline", "Installer", "GeCoOnline", "Username")
      ' Fixes the description of intervention 17. It passes CLPC and Intervento 17.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFixDescrizioneIntervento17, "Descrizione", "Installer", "CLPC", "Intervento 17")

      ' Third condominium type addition, after Azienda and Unione earlier in the list. All three
      ' pass the same four texts.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiTipoCondominio_Consorzio, "Nuovi tipi condominio", "Installer", "Catalogo", "Tipo condominio")

      ' Fourth reminder-type step. Its last text names the Promemoria type.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoSolleciti4, "Solleciti", "Installer", "Solleciti", "Aggiunta tipo sollecito Promemoria")
      ' This call and the next one pass the same four texts with different delegates.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchSetDefaultScaricoEFATT, "Impostazioni ADE - SDI", "Installer", "Impostazioni", "Abilita scarico ADE/SDI")



      ' PatchAggiornaNomeServizioLicenza has already been called earlier in the list with its own
      ' texts. Here it runs a second time, with the texts of the ADE - SDI step just above.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaNomeServizioLicenza, "Impostazioni ADE - SDI", "Installer", "Impostazioni", "Abilita scarico ADE/SDI")
      '________________ 08 04 2024
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, True, AddressOf mMSPatch.PatchAssegnaStringaIndirizzoPostale, "Indirizzo postale", "Installer", "indirizzo", "Indirizzo postale")

      '________________ 23 04 2024
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNuoveChiaviImportaDati, "Importazione dati", "Installer", "Nuove chiavi", "Modifica chiave")

      'Catalogo
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiOriginePagoPA, "Origine barcode PagoPA", "Installer", "Barcode", "Bollettini PagoPA")

      'anagrafica tipo frontaliere
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiungiTipoFrontalieroSvizzero, "Tipo frontaliere svizzero", "Installer", "Anagrafica", "Tipo frontaliere svizzero")

      ' Enables the online site state, going by its texts Condominio and Sito online. It runs a
      ' few calls after the postal address step, which passes a literal True as its force flag.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchInizializzaStatoSitoOnline, "Abilitazione sito online", "Installer", "Condominio", "Sito online")

      '______________ 09 04 2024
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaTipoCodiceFlussoFattureTelematiche_Descrizione, "Fattura elettronica - regola da descrizione", "Regola", "Regola", "Regola")


      ' Passes E-FATT as the second, third and fourth text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchNovitàEFATT_Aprile25, "Fattura elettronica - aggiornamento aprile 2025", "E-FATT", "E-FATT", "E-FATT")

      ' The second text is Pulizia file rather than Installer, and the description reads SQLLITE.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.Patch_EliminaDatiSQLLite, "SQLLITE", "Pulizia file", "SQLLIte", "SQLLIte")

      ' Its second text, Nuovo server, is shared with the update URL step on the next call.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatcURLServerEFATT, "E-Fatt", "Nuovo server", "E-Fatt", "E-Fatt")

      ' Passes URL Aggiornamento as the description and as the third and fourth text.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaURL_Aggiornamento, "URL Aggiornamento", "Nuovo server", "URL Aggiornamento", "URL Aggiornamento")

      'Codice ateco condominio 
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFixCodiceAtecoCondominioAprile2025, "Codice Ateco condominio aprile 2025", "Installer", "Aggiornamento codice ateco condominio aprile 2025", "Aggiornamento codice ateco condominio aprile 2025")

      ' Passes Nome hub in all four text positions.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchAggiornaNomeCaronte, "Nome hub", "Nome hub", "Nome hub", "Nome hub")

      ' This step and the later EventoNonIndennizzabile step share their first two texts and
      ' differ only in the delegate and the last two texts.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoCategoriaRegistrazioniContabili_Sinistro, "Categoria registrazione contabile", "Registrazione contabile", "SIN", "SIN")
      ' Sets default option values. It passes Opzioni in the last three positions.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchValoriDefaultOpzioniProgramma, "Valori default opzioni", "Opzioni", "Opzioni", "Opzioni")

      'Rimozione RustDesk
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchRimuoviRustDesk, "Rimozione software assistenza remota", "RustDesk", "RustDesk", "RustDesk")

      'Cambio link vmeet
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchFixLinkVMeet, "Aggiornamento link assemblea online", "Assemblea online", "Assemblea online", "Assemblea online")

      ' Creates the NI category. It runs after the SIN category step above and after the base
      ' registration category step much earlier.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoCategoriaRegistrazioniContabili_EventoNonIndennizzabile, "Categoria registrazione contabile", "Registrazione contabile", "NI", "NI")
      ' Fifth reminder-type step and the last step of the sequence. It runs just before the
      ' progress entry is looked up again.
      mMSPatch.EseguiPatch(Me, vLabel, vCheckList, mCollezioneParametri, True, vForzaGiaEseguiti, AddressOf mMSPatch.PatchCreaCatalogoSolleciti5, "Solleciti", "Installer", "Solleciti", "Aggiunta tipo sollecito Telefonata")
      '___________________________________________
      idx = vCheckList.Items.IndexOf(mKeyCheck)               ' Spunta
      ' IndexOf compares each item's text with mKeyCheck and returns -1 when no item equals it
      ' exactly, for instance if the entry's text was changed while the steps ran.
      If idx < 0 Then
        ' The message joins the key text to a fixed prefix, so it reads Errore Index: Esecuzione
        ' Patch. The installer itself is passed as the owner argument.
        FunzioniGlobali.MSMsgBox("Errore Index: " & mKeyCheck, Me, MsgBoxStyle.OkOnly, Nothing)
      End If
      ' Appends to the entry's text, so "Esecuzione Patch" becomes "Esecuzione Patch: OK". After
      ' this, IndexOf with mKeyCheck no longer finds the entry, because the text no longer matches
      ' exactly.
      vCheckList.Items.Item(idx) = vCheckList.Items.Item(idx) & ": OK"
      ' The entry is ticked only after all steps have returned. On the exception path it is never
      ' ticked.
      vCheckList.SetItemChecked(idx, True)
      ' Cleared only here, once every step and the checklist update have completed without an
      ' exception.
      gEsecuzionePatchInCorso = False

      ' Returned boxed, because the declared return type is Object.
      Return True

    Catch ex As Exception
      ' Logs the message, the stack trace and the exception object before anything else in the
      ' handler runs.
      MainController.ScriviLog(TipoLog.Errore, "EseguiPatchPostCaricamentoDati", ex.Message, ex.StackTrace, ex)
      ' Called after the log write, so the error is already recorded even if this call ends the
      ' process.
      mMSPatch.ChiudiProgramma_ErroreDB()
      ' Reached only if the call above returns.
      Return False
    End Try
  End Function

End Class
