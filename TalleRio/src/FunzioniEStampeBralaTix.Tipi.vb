' Declares the value types, enumerations and delegate signatures shared by the procedures of the
' partial module FunzioniEStampeBralaTix. They cover records for CSV rows, tax-code parts,
' registration totals and communication settings, plus the numeric codes that select transfer
' flows, sort orders, groupings, key bindings and selection dialogs. None of it executes; these
' types only carry data and choices between the module's procedures. Module members are promoted,
' so callers in the project can name these types without the module prefix, and each name must
' stay unique within the module. PdfSharp and iTextSharp are both imported, so a type name that
' both libraries define, such as PdfDocument, has to be written fully qualified here.
Imports System.Windows.Forms
Imports DalriNixCommon
Imports stdUtility
Imports System.Web
Imports PdfSharp
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports itextSharp.text.pdf
Imports itextSharp.text

Partial Public Module FunzioniEStampeBralaTix

	''' <summary>
	''' Private, so only code inside this module can build it. Every field is a String and starts as
	''' Nothing, so code using it has to tell an unassigned field apart from an empty one.
	''' </summary>
	Private Structure CSV_QUAVETRA
		Public Persona As String
		Public Indirizzo As String
		Public ComuneImportato As String
		Public CAP As String
		Public Comune As String
		Public Provincia As String
		Public Telefono As String
		Public Email As String
	End Structure

	Public Structure CheckWindowsVersionStruct
		Public Nome As String
		''' <summary>
		''' As a structure field this starts at DateTime.MinValue, not Nothing, so an unset
		''' end-of-support date compares earlier than any real date.
		''' </summary>
		Public DataFineSupporto As DateTime
	End Structure

	''' <summary>
	''' All five fields are strings, including CAP, so leading zeros in a postal code are kept
	''' rather than lost to a numeric conversion.
	''' </summary>
	Public Structure DatiCapMultidialogo
		Public Id As String
		Public Bacino As String
		Public Provincia As String
		Public CAP As String
		Public Zona As String
	End Structure

	Public Structure DatiCodiceFiscaleScorporato
		Public CF_Completo As String
		Public DatiComuneNascita As CFiscali_DatiComune
		''' <summary>
		''' Until it is set this holds DateTime.MinValue, so a zero-initialized record still carries
		''' a valid DateTime rather than Nothing.
		''' </summary>
		Public DataNascita As DateTime
		Public Sesso As CCatalogo
	End Structure

	''' <summary>
	''' The field order here is wrong code, corrected code, error code. In eCampiCFErrati,
	''' CF_Corretto is 0 and CF_Errato is 1, so map positions through that enum and not through the
	''' field layout.
	''' </summary>
	Public Structure DatoCFErrato
		Public CF_Errato As String
		Public CF_Corretto As String
		Public CF_CodiceErrore As String
	End Structure

	''' <summary>
	''' Callback signature with a single Object argument, so any value can be passed through and the
	''' handler has to cast it back to the type it expects.
	''' </summary>
	Public Delegate Sub DelegatoFrmMessaggio_DopoChiusura(pDato As Object)

	''' <summary>
	''' No member is 0, so an unassigned variable of this type holds a value that has no name; set
	''' one of the three explicitly.
	''' </summary>
	Public Enum EnumStringaImportoRate As Integer
		AllUCase = 1
		AllLCase = 2
		FirstUCase = 3
	End Enum

	''' <summary>
	''' Takes no arguments and returns nothing, so any parameterless Sub can be bound to it.
	''' </summary>
	Public Delegate Sub InterrompiLogThread()

	''' <summary>
	''' A new instance has every Decimal amount at 0 and the three Presenza flags False, meaning no
	''' amounts and no anomalies. AnnoInizio also starts at 0, which is not a real year.
	''' </summary>
	Public Structure STRUCT_CertificazioneStraordinaria_InfoRegistrazione
		Public ImportoBonifici As Decimal
		Public AltriImporti As Decimal
		Public CreditoCeduto As Decimal
		Public ImportoScontato As Decimal
		Public PresenzaTipoPagamentoObsoleto As Boolean
		Public PresenzaTipoPagamentoeMancante As Boolean
		Public PresenzaPagamentoSuContoErrato As Boolean
		Public AnnoInizio As Integer
	End Structure

	''' <summary>
	''' A new instance has Annulla False, TipoInvioMD and TipoCRModello at 0 (NonDefinito for the
	''' latter) and ModelloStampa Nothing. Code reading it can therefore spot an untouched record.
	''' </summary>
	Public Structure STRUCT_DatiComunicazione
		Public Annulla As Boolean
		Public TipoInvioMD As eMD_TipoInvio
		Public ModelloStampa As CModelloStampa
		Public TipoCRModello As eCCRModelloTesto
		Public EmailCopiaAmministratore As Boolean
	End Structure

	Public Structure STRUCT_EstensioniFile
		Public Estensione As String
		Public DescrizioneBreve As String
		Public DescrizioneLunga As String
	End Structure

	Public Structure Struct_Anagrafica
		Public Anagrafica As CAnagrafica
		Public Condominio As CCondominio
	End Structure

	Public Structure Struct_CSV_BancaFiliale
		Public ABI As String
		Public CAB As String
		Public Banca As String
		Public Filiale As String
	End Structure

	''' <summary>
	''' Values start at 1 and 0 names no member, so a default-initialized field of this type matches
	''' none of the six flow modes.
	''' </summary>
	Public Enum eBonifici_TipoFlusso As Integer
		UnFilePerBonifico = 1
		UnFilePerCondominio_DisposizioniSingole = 2
		UnFilePerCondominio_DisposizioniMultiple = 3
		UnFilePerConto_DisposizioniSingole = 4
		UnFilePerConto_DisposizioniMultiple = 5
		RaggruppaDovePossibile = 6
	End Enum

	''' <summary>
	''' Three-state flag in which -1 marks "not decided", kept apart from Falso (0). A freshly
	''' declared variable still defaults to 0, which is Falso, not NonDefinito.
	''' </summary>
	Public Enum eBoolean As Integer
		NonDefinito = -1
		Falso = 0
		Vero = 1
	End Enum

	Public Enum eCAF_FiscaliOnline As Integer
		NonDefinito = 0
		CAF_Principe = 1
		DALRINIX = 2
		Bignami = 3
		CS_Como = 4
		CS_Varese = 5
	End Enum

	Public Enum eCCRModelloTesto As Integer
		NonDefinito = 0
		NotiziaDocumentoOnlinePubblicazione = 1
		PostalizzazioneNotiziaPubblicazioneOnline = 2
		NotiziaAssembleaConvocazione = 3
		NotiziaRataScadenza = 4
		PostalizzazioneMorosoSituazione = 5
		PostalizzazioneSchedaLavoroIncaricoSollecito = 6
		PostalizzazioneRataScadenza = 7
		PostalizzazioneAssembleaConvocazione = 8
		PostalizzazioneSchedaLavoroAperturaSegnalatore = 9
		PostalizzazioneSchedaLavoroAperturaFornitore = 10
		PostalizzazioneSchedaLavoroChiusura = 11
		PostalizzazioneDocumentoOnlinePubblicazione = 12
		PostalizzazioneScadenzaDURC = 13
		PostalizzazioneScadenzaVISURA = 14
		PostalizzazioneCreazioneBonifico = 15
	End Enum

	Public Enum eCR_TipoIntestazione As Integer
		NonDefinita = 0
		Condominio = 1
		Studio = 2
		Amministratore = 3
	End Enum

	''' <summary>
	''' eCRTR_Nessuno is 0, so a default-initialized value means no grouping.
	''' </summary>
	Public Enum eCR_TipoRaggruppamento As Integer
		eCRTR_Nessuno = 0
		eCRTR_Persona = 1
		eCRTR_Unità = 2
		eCRTR_Periodo = 3
		eCRTR_Categoria = 4
		eCRTR_Elemento = 5
		eCRTR_Condominio = 6
		eCRTR_Esercizio = 7
		eCRTR_QuotaPersona = 8
		eCRTR_Modello = 9
		eCRTR_NumeroRiferimento = 10
	End Enum

	''' <summary>
	''' Values are ordinals, not month counts. Bimestrale 2 and Trimestrale 3 happen to match their
	''' months, but Semestrale is 5 while a half year spans six months, so date arithmetic must map
	''' each member rather than add its numeric value.
	''' </summary>
	Public Enum eCadenzaData As Integer
		eCD_NonImpostata = 0
		eCD_Mensile = 1
		eCD_Bimestrale = 2
		eCD_Trimestrale = 3
		eCD_Quadrimestrale = 4
		eCD_Semestrale = 5
	End Enum

	''' <summary>
	''' Stored as Byte rather than Integer, so only 0 to 255 fit; Gregorian, being 0, is the
	''' default.
	''' </summary>
	Public Enum eCalendarType As Byte
		Gregorian = 0
		Julian = 1
	End Enum

	Public Enum eCampiCFErrati As Integer
		CF_Corretto = 0
		CF_Errato = 1
		Codice_Errore = 2
	End Enum

	''' <summary>
	''' Values run from 0 to 7 with no gaps, so a row indexed by them needs at least eight fields;
	''' inserting a member shifts every later position.
	''' </summary>
	Private Enum eCampiCSV_Condomini As Integer
		Codice = 0
		Nome = 1
		CodiceFiscale = 2
		Indirizzo = 3
		Civico = 4
		CAP = 5
		Comune = 6
		Provincia = 7
	End Enum

	''' <summary>
	''' Values run from 0 to 24 with no gaps, 25 positions in all. Adding or reordering a member
	''' shifts every later one, so the order must follow the order of the data it is used against.
	''' </summary>
	Private Enum eCampiCSV_Fatture As Integer
		NomeCondominio = 0
		CFCondominio = 1
		NomeFornitore = 2
		CFFornitore = 3
		PIVAFornitore = 4
		DataDoc = 5
		NDoc = 6
		NonImponibile = 7
		Imponibile = 8
		RitPrev = 9
		IVA = 10
		Netto = 11
		RitAcc = 12
		TotaleDoc = 13
		DataPagDoc = 14
		ImportoPagatoDoc = 15
		DataPagRA = 16
		ImportoPagatoRA = 17
		Interessi = 18
		CodiceTributo = 19
		MeseRif = 20
		Esercizio = 21
		Capitolo = 22
		Sottocapitolo = 23
		ContoPagamento = 24
	End Enum

	Public Enum eCodificaFile As Integer
		eTA_NonDefinito = 0
		eTA_UTF8 = 1
		eTA_UTF7 = 2
		eTA_ASCII = 3
	End Enum

	Public Enum eCollectionTagList As Integer
		OrdinaInternoPersona = 1
	End Enum

	''' <summary>
	''' Tutti is 0, so a default value selects both ordinary and extraordinary rather than neither.
	''' </summary>
	Public Enum eCompetenzaEsercizio As Integer
		Tutti = 0
		Ordinario = 1
		Straordinario = 2
	End Enum

	''' <summary>
	''' No member is 0, so a default variable of this type names no criterion.
	''' </summary>
	Public Enum eCriterioAddebitoScarto As Integer
		AlPrimo = 1
		Random = 2
		PartiUguali = 3
	End Enum

	Public Enum eFiscali_RisultatoVerificaDati As Integer
		NonElaborato = 0
		Ok = 1
		Warning = 2
		ProbabileErrore = 3
		Errore = 4
	End Enum

	Public Enum eGestioneParametri As Integer
		Carica = 1
		Salva = 2
	End Enum

	Public Enum eGruppoAnagrafica As Integer
		Tutti = 0
		Persone = 1
		Fornitori = 2
	End Enum

	''' <summary>
	''' Values equal System.Windows.Forms.Keys codes: 27 Escape, 13 Enter, 46 Delete, 115 F4, 116
	''' F5, 119 F8, 120 F9. A KeyCode cast to Integer can therefore be compared with them directly.
	''' </summary>
	Public Enum eKeyCodeDefault As Integer
		eKey_ESC = 27
		eKey_Nuovo = 115
		eKey_Seleziona = 13
		''' <summary>
		''' Shares 27 with eKey_ESC, so both names test equal, and converting 27 back to a name can
		''' yield either.
		''' </summary>
		eKey_Annulla = 27
		eKey_Elimina = 46
		eKey_Refresh = 116
		eKey_Salva = 119
		eKey_SalvaChiudi = 120
	End Enum

	''' <summary>
	''' Value 1 is skipped, so a stored 1 converts to an unnamed value rather than to either
	''' language.
	''' </summary>
	Public Enum eLingua As Integer
		Italiano = 0
		Italiano_Tedesco = 2
	End Enum

	Public Enum eMaiuscoloMinuscolo As Integer
		NonDefinito = 0
		Maiuscolo = 1
		Minuscolo = 2
	End Enum

	''' <summary>
	''' In progress is -1 and success is 0, so a send still running is told apart from one that
	''' finished; Errore is the only positive value.
	''' </summary>
	Public Enum eOnlineRisultatoInvio As Integer
		eRI_InCorso = -1
		eRI_OK = 0
		eRI_Errore = 1
	End Enum

	''' <summary>
	''' Sorting by these values puts Proprietario first and Inquilino last.
	''' </summary>
	Public Enum eOrdinamentoRuoli As Integer
		Proprietario = 0
		NudoProprietario = 1
		Usufruttuario = 2
		Inquilino = 3
	End Enum

	Public Enum eRisposta As Integer
		eNonDefinita = 0
		eSi = 1
		eNo = 2
	End Enum

	Public Enum eSchedaLavoro_DedicataA As Integer
		NonDefinito = 0
		Segnalatore = 1
		Fornitore = 2
	End Enum

	''' <summary>
	''' No member is 0, so an uninitialized value is neither Maschio nor Femmina.
	''' </summary>
	Public Enum eSesso As Integer
		Maschio = 1
		Femmina = 2
	End Enum

	''' <summary>
	''' Non_Definito is -1 while the default 0 is Ignora_Controllo, so an unassigned status means
	''' "skip the check" rather than "unset".
	''' </summary>
	Public Enum eStatoDURC As Integer
		Non_Definito = -1
		Ignora_Controllo = 0
		Non_Presente = 1
		Ok = 2
		Scaduto = 3
	End Enum

	Public Enum eTipoAnagraficaRegistroAnagrafe As Integer
		Non_definito = 0
		Registro = 1
		Bilancio = 2
	End Enum

	Public Enum eTipoBollettinoPostale As Integer
		eTBP_Singolo = 0
		eTBP_Doppio = 1
	End Enum

	Public Enum eTipoCampoCSV As Integer
		Stringa = 0
		Data = 1
		NumericoConPuntoDecimale = 2
		ImportoConVirgolaDecimale = 3
		Booleano = 4
	End Enum

	Public Enum eTipoCifratura As Integer
		Cripta = 1
		Decripta = 2
	End Enum

	Public Enum eTipoDescrizioneInterniBollettiniRate As Integer
		NonDefinito = 0
		BBP = 1
		BollettinoTriplo = 2
	End Enum

	Public Enum eTipoLogoFormProgress As Integer
		Standard = 0
		ServicePack = 1
	End Enum

	''' <summary>
	''' eTO_Nessuno is -1 and eTO_Condominio is 0, so a default-initialized variable sorts by
	''' Condominio, not by nothing.
	''' </summary>
	Public Enum eTipoOrdinamento As Integer
		eTO_Nessuno = -1
		eTO_Condominio = 0
		eTO_Fornitore = 1
		eTO_Data = 2
		eTO_Tipo = 3
		eTO_Esercizio = 4
		eTO_Nominativo = 5
		eTO_UI = 6
		eTO_Capitolo = 7
		eTO_Spesa = 8
		eTO_NumeroRiferimento = 9
		eTO_Documento = 10
		eTO_Nome = 11
		eTO_Codice = 12
		eTO_Posizione = 13
		eTO_Conto = 14
		eTO_Testo = 15
		eTO_Modello = 16
		eTO_Scala = 17
		eTO_Categoria = 18
		eTO_DataPagamento = 19
		eTO_CLPC = 20
		''' <summary>
		''' Takes the next number in sequence, 21, though it lacks the eTO_ prefix its neighbours
		''' carry.
		''' </summary>
		TestoSmSelezionato = 21
		eTO_Raggruppamento = 22
	End Enum

	Public Enum eTipoRaggruppamento As Integer
		eTR_Nessuno = 0
		eTR_Condominio = 0
		eTR_Fornitore = 1
		eTR_Spesa = 2
		eTR_Capitolo = 3
		eTR_Modello = 4
	End Enum

	Public Enum eTipoRiferimentoRipartizione As Integer
		eTRR_Nessuno = 0
		eTRR_Preventivo = 1
		eTRR_Rendiconto = 2
	End Enum

	''' <summary>
	''' Every value is written out explicitly. A new entry should take the next unused number,
	''' 165, because reusing one would give two names the same value. -1 and 0 are two separate
	''' "no choice" states.
	''' </summary>
	Public Enum eTipoSceltaCollection As Integer
		''' <summary>
		''' A default-initialized variable holds 0, NonDefinito, never NonNecessario.
		''' </summary>
		NonNecessario = -1
		NonDefinito = 0
		FlussoFatture_FornitoreGenerico = 1
		FlussoFatture_ModificaDescrizione = 2
		FlussoFatture_CreaFilePDFCortesia = 3
		FlussoFatture_ApriAllegatiTutti = 4
		FlussoFatture_IgnoraRendicontazione = 5
		FlussoFatture_ConfermaPagamenti = 6
		FlussoFatture_EliminaPagamenti = 7
		FlussoFatture_EliminaAllegati = 8
		FlussoFatture_ApriAllegatiPDF = 9
		FlussoFatture_AnnullaEccezioni = 10
		SchedeLavori_ModificaArchiviato = 11
		Sinistro_NominativoEsterno = 12
		FlussoFatture_FornitoreDaModificare = 13
		GrigliaRate_SceltaDettagli = 14
		GrigliaRate_ScadenzeInCuiCopiareImporti = 15
		GrigliaRate_Azzera = 16
		GrigliaRate_AssegnaImporto = 17
		Ruoli = 18
		FattureFornitori_Seleziona = 19
		UI_SelezionaPerStampa = 20
		Incassi_Dettagli_Seleziona = 21
		GruppiRate_Seleziona = 22
		Equivalenza_Crea = 23
		Equivalenza_Seleziona = 24
		Equivalenza_Elimina = 25
		CondominiDaImportare = 26
		UI_SelezionaPerCambioTipo = 27
		Condomini_DelegaCassettoFiscale = 28
		Condomini_VariazioneDati = 29
		Condomini_VisualizzazioneCassettoFiscale = 30
		PassaggioConsegne_Cessione = 31
		PassaggioConsegne_Acquisizione = 32
		Condomini_VerificaCLPC = 33
		Condominio_Default = 34
		NumeriUtili_Copia = 35
		NumeriUtili_EliminaTutti = 36
		NumeriUtili_EliminaUno = 37
		Condomini_AssegnareZeroAPercentualeBilancio = 38
		UI_AssegnareZeroAPercentualeBilancio = 39
		UI_AnnullaIncludiInComunicazioni = 40
		Esercizio_EliminaNominativiBilancioZero = 41
		SelezionaLettureContatori = 42
		DownloadFatture_Condomini = 43
		DownloadFatture_Fornitori = 44
		DistribuzioneRegistrazione_SceltaDettagli = 45
		Esercizio_CreaRateDaConguaglio = 46
		Tabelle_EliminaDatiErrati = 47
		Allegati_Trasferisci = 48
		Allegati_Postalizza = 49
		CR_SceltaOggetto = 50
		Agenda_SceltaFornitore = 51
		FlussoFatture_SalvaAllegatiPDF = 52
		FlussoFatture_SalvaAllegatiTutti = 53
		FlussoFatture_VerificaIBAN = 54
		F24_AggiungiAModello = 55
		UI_AssociaPertinenze = 56
		Postalizzazione_SceltaNominativo = 57
		Postalizzazione_SceltaDocumento = 58
		AssociaRecapitoAnagrafica = 59
		AssociaIndirizzoAnagrafica = 60
		IndirizzoPostaleAggiuntivo = 61
		ModelliAvvisi_NominativoAttività = 62
		ModelliAvvisi_SceltaAttività = 63
		ModelliAvvisi_SceltaModelli = 64
		Incassi_DaEliminare = 65
		FatturaStudio_SelezionaDestinatario = 66
		RegistroContabilità_SceltaVersamentiPerRicevuta = 67
		RegistroContabilità_SceltaDettagliPerModificaStato = 68
		RegistroAnagrafe_SceltaNominativi = 69
		Sottocapitolo_SceltaPerSpostamento_Origine = 70
		Sottocapitolo_SceltaPerSpostamento_Destinazione = 71
		Postalizzazione_SceltaBPP = 72
		Amministratore = 73
		FlussoFatture_CreaPagamento = 74
		Fiscali_ImpostazioneTipologiaInvio = 75
		Fiscali_SceltaCondomini = 76
		Fiscali_DatiDaEliminare = 77
		Fiscali_DatiDaIncludere = 78
		CLPC_SceltaCessioneSconto = 79
		CLPC_TipoIntervento18 = 80
		CLPC_EliminaCessioneSconto = 81
		Condomini_CambiaStatoAttivo = 82
		Fiscali_Condomini_RiepilogoInvii = 83
		EdificiPerTabellaParziale = 84
		ScalePerTabellaParziale = 85
		ScalePerDuplicazioneTabella = 86
		EliminaPagamentiNonConfermati = 87
		ImpostaIgnoraNeiSolleciti = 88
		Fiscali_Condomini_StatoModelli = 89
		Gecoonline_SceltaCartella = 90
		Comunicazioni_AssociaEmailAdAmministratore = 91
		DURC_SelezionaFornitori_Nuovo = 92
		DURC_SelezionaFornitori_Aggiorna = 93
		Comunicazioni_SelezionaDestinatari = 94
		EserciziPerMillesimiDaSpesePersonali = 95
		FIX_SceltaLinkerDaAnnullare = 96
		EserciziPerElencoPatrimoniali = 97
		DURC_SelezionaFornitori = 98
		CLPC_CIR_MovimentiDaIncludere = 99
		UI_SelezionaPerVistoCIR = 100
		Sottocapitolo_VistoCIR = 101
		Comunicazioni_AssociaAnagrafica = 102
		FlussoFatture_AssegnaNomeRegolaComeDescrizione = 103
		Fatture_AssegnaCC = 104
		CLPC_AssegnaFlagCessioneSconto = 105
		DURC_SelezionaCondomini = 106
		Amministratore_ADE_Incarica = 107
		Amministratore_ADE_VerificaStatoEFATT = 108
		AgendaElemento_SceltaCondominio = 109
		SchedeLavori_AperturaSegnalatore = 110
		SchedeLavori_AperturaFornitore = 111
		RH_EsercizioPerOrdinePagamento = 112
		Anagrafiche_AbilitaAuguriCompleanno = 113
		Anagrafiche_DisabilitaAuguriCompleanno = 114
		Compleanni_AmministratoreRiepilogo = 115
		Compleanni_AmministratoreAssegnaTemplate = 116
		Compleanni_AmministratoreTestInvio = 117
		Compleanni_AmministratoreInviaCompleanniOggi = 118
		Compleanni_AmministratoreResettaTemplate = 119
		Incassi_FixDescrizioneRH = 120
		Rendiconto_DaEliminare = 121
		Rendiconto_FixFatturaBonus = 122
		RH_EsercizioPerCompetenzaOrdinePagamento = 123
		CondominiPerStatoModelloFiscali = 124
		Condomini_VerificaDatiCatastali = 125
		UI_VerificaDatiCatastali = 126
		Amministratore_VerificaDatiCatastali = 127
		Regole_CambioCodiceFlusso_VecchioCodice = 128
		Regole_CambioCodiceFlusso_DaAggiornare = 129
		Eccezioni_DaEliminare = 130
		CLPC_SelezioneNominativiNonPiùPresentiPerAzzerare = 131
		CLPC_SelezioneNominativiPerAnnullarePersonalizzazioneImporti = 132
		AmministratoreDaAssegnareAdEsercizi = 133
		AmministratoreDaAssegnareACondominiComeRappresentanteFiscaleAttuale = 134
		Postalizzazione_NominativiSenzaBPP = 135
		CondominiDaEliminare = 136
		ADE_GestioneIndirizzoTelematico = 137
		Amministratore_ADE_GestioneIndirizzoTelematico = 138
		BancaPosta = 139
		ImportaPIGC_AssociaAmministratore = 140
		Condomini_CambiaStatoPremium = 141
		EFatt_ScaricaDURC = 142
		EFatt_RichiediDURC = 143
		EFatt_VisualizzaDURC = 144
		Affrancatura_AssegnaMD = 145
		Affrancatura_AssegnaDP = 146
		Affrancatura_AnnullaMD = 147
		Affrancatura_AnnullaDP = 148
		Eccezioni_ModificaDataFine = 149
		UI_SelezionaPerCambioScala = 150
		Test = 151
		Condomini_PagoPA = 152
		SchedeLavori_ModificaUtente = 153
		SchedeLavori_OpzioniPubblicazione = 154
		Sottocapitolo_FixCodiceCUP = 155
		Condomini_RH_BancoPosta = 156
		ContiCorrenti_BancoPosta_Download = 157
		ModificaTitoloPersonaleMaschi = 158
		ModificaTitoloPersonaleFemmine = 159
		ModificaTitoloPersonaleDitte = 160
		Condomini770_RiepilogoCrediti = 161
		CapitoliDaStampare = 162
		Condomini_RichiestaDURC = 163
		TutteLeScelte = 164
	End Enum

	''' <summary>
	''' Mostra is 0, so an unassigned value means Mostra rather than Standard.
	''' </summary>
	Public Enum eVisualizzaMillesimi As Integer
		Mostra = 0
		Nascondi = 1
		Standard = 2
	End Enum

End Module
