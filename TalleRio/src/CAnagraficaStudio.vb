''' <summary>
''' Holds the single office registry record stored in table AnagraficaLicenze. On top of the base
''' registry fields, addresses and contacts, it stores the licence code, an online control code,
''' header and footer notes, privacy wording, a print-place flag and the linked administrators. Data
''' come in three ways: from the launcher's licence message (AggiornaLicenzaDaLauncher), from
''' another registry record (InizializzaDaAnagrafica), or as fixed demo values
''' (InizializzaPerLaDemo); each writes the fields, the first address and the contacts, and only the
''' launcher path also saves. DoLoadDetails registers the address, contact and administrator detail
''' collections, which GetIndirizzi and GetAmministratori then load through ElencoDettagli. The long
''' run of Is* predicates compares CodiceCliente with fixed code strings so callers can branch per
''' licence.
''' </summary>
Public Class CAnagraficaStudio
	Inherits CAnagraficaBase

	Private mRichiestaDatiLicenzaCompletata As Boolean

	''' <summary>
	''' Sets the table metadata and declares the six extra columns. The sequence name is built from
	''' the table name, giving "SeqAnagraficaLicenze".
	''' </summary>
	Public Sub New()
		NomeTabella = "AnagraficaLicenze"
		DescrizioneTabella = "Anagrafica dello studio ad uso dell'applicazione"
		NomeSingolo = "Anagrafica Studio"
		NomeSequence = "Seq" & NomeTabella
		ElencoCampi.CreaEAggiungiCampo("Codice_Cliente", PerFieldType.ftString, MainDB.MaxStringLength(), False, False, "", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Codice_Controllo_Online", PerFieldType.ftString, MainDB.MaxStringLength(), False, True, "", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Note_Fondo_Pagina", PerFieldType.ftString, MainDB.MaxStringLength(), False, True, "", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Note_Intestazione", PerFieldType.ftString, MainDB.MaxStringLength(), False, True, "", Nothing, "", Nothing, "")
		ElencoCampi.CreaEAggiungiCampo("Dicitura_Informativa_Privacy", PerFieldType.ftString, MainDB.MaxStringLength(), False, True, "", Nothing, "", Nothing, "")
		' A one-character string-boolean column whose default is "N".
		ElencoCampi.CreaEAggiungiCampo("Usa_Luogo_Stampa", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
	End Sub

	''' <summary>
	''' Reads and writes Usa_Luogo_Stampa through the field's AsBoolean conversion, so callers never
	''' see the stored character.
	''' </summary>
	Public Property UsaLuogoStampa() As Boolean
		Get
			UsaLuogoStampa = getCampo("Usa_Luogo_Stampa").AsBoolean
		End Get
		Set(ByVal Value As Boolean)
			getCampo("Usa_Luogo_Stampa").AsBoolean = Value
		End Set
	End Property

	''' <summary>
	''' Copies the launcher's licence data into this record, its first address, its contacts and the
	''' main administrator's linked registry, then saves whatever changed. It returns False when
	''' there is no licence code or when any Persisti call returns non-zero, and True otherwise.
	''' </summary>
	Public Function AggiornaLicenzaDaLauncher(ByVal pDatiLicenza As MessaggiTrayGeco.CMessaggioDatiLicenza) As Boolean
		Dim lAmministratorePrincipale As CAmministratore
		Dim lRagioneSociale As String
		Dim lIndirizzo As CIndirizzo
		Dim lTipoRecapito As CCatalogo

		' With an empty licence code nothing is touched; the user is warned and the function
		' returns False.
		If pDatiLicenza.CodiceLicenza <> "" Then

			' The main administrator is picked before the name is overwritten below. With exactly
			' one administrator, that one is taken; otherwise it is the first whose linked name
			' equals the current office name. With no administrators or no match it stays Nothing,
			' and every administrator step is skipped.
			lAmministratorePrincipale = Nothing
			If Amministratori.Count = 1 Then
				lAmministratorePrincipale = Amministratori.Item(0)
			Else
				For Each lAmm As CAmministratore In Amministratori
					If lAmm.LinkAnagrafica.RagioneSociale = Me.RagioneSociale Then
						lAmministratorePrincipale = lAmm
						Exit For
					End If
				Next
			End If

			Me.CodiceCliente = pDatiLicenza.CodiceLicenza
			Me.CodiceControlloOnline = pDatiLicenza.PasswordLicenza
			lRagioneSociale = pDatiLicenza.RagioneSociale
			' When the message has no company name, the surname and the given name are joined with
			' a space, surname first.
			If lRagioneSociale = "" Then lRagioneSociale = Txt_ConcatenaStringa(pDatiLicenza.Cognome, pDatiLicenza.Nome, " ", False)
			Me.RagioneSociale = lRagioneSociale
			Me.PartitaIva = pDatiLicenza.PartitaIva
			Me.CodiceFiscale = pDatiLicenza.CodiceFiscale
			' Requires at least one address already loaded, because Item(0) is used directly;
			' unlike the demo and registry paths, no new address is created here.
			lIndirizzo = Me.Indirizzi.Item(0)
			lIndirizzo.Presso = pDatiLicenza.Presso
			lIndirizzo.Indirizzo = pDatiLicenza.Indirizzo
			lIndirizzo.NumeroCivico = pDatiLicenza.NumeroCivico
			lIndirizzo.CAP = pDatiLicenza.Cap
			lIndirizzo.Comune = pDatiLicenza.Comune
			' Locality is always cleared rather than copied from the message.
			lIndirizzo.Località = ""
			lIndirizzo.Provincia = pDatiLicenza.Provincia
			lIndirizzo.CodiceNazione = pDatiLicenza.CodiceNazione
			' Runs after every address part is set, so it works on the final values.
			lIndirizzo.Completa()

			' lRagioneSociale is reused here as a scratch variable for each contact value. A
			' phone, mobile or email is added only when it is non-empty and no existing contact
			' has the same Valore. Existing contacts are never removed or changed, so repeated
			' updates do not create duplicates.
			lRagioneSociale = pDatiLicenza.Telefono
			If lRagioneSociale <> "" AndAlso Me.Recapiti.TrovaIlPrimoDalValoreDelCampo("Valore", lRagioneSociale, False, "", False, "") Is Nothing Then
				' The contact type is the TipiRecapiti catalogue entry whose Valore is "tel";
				' mobile and email below use "cell" and "email".
				lTipoRecapito = DirectCast(MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "tel", False, "", False, ""), CCatalogo)
				Me.InzializzaRecapito(lTipoRecapito, lRagioneSociale, False)
			End If
			lRagioneSociale = pDatiLicenza.Cellulare
			If lRagioneSociale <> "" AndAlso Me.Recapiti.TrovaIlPrimoDalValoreDelCampo("Valore", lRagioneSociale, False, "", False, "") Is Nothing Then
				lTipoRecapito = DirectCast(MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "cell", False, "", False, ""), CCatalogo)
				Me.InzializzaRecapito(lTipoRecapito, lRagioneSociale, False)
			End If
			lRagioneSociale = pDatiLicenza.Email
			If lRagioneSociale <> "" AndAlso Me.Recapiti.TrovaIlPrimoDalValoreDelCampo("Valore", lRagioneSociale, False, "", False, "") Is Nothing Then
				lTipoRecapito = DirectCast(MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "email", False, "", False, ""), CCatalogo)
				Me.InzializzaRecapito(lTipoRecapito, lRagioneSociale, False)
			End If

			' The linked registry is reinitialised first, and then its name and surname are
			' overwritten. FirmaTesto is recomputed last, so the signature reflects the new names.
			If Not lAmministratorePrincipale Is Nothing Then
				lAmministratorePrincipale.LinkAnagrafica.InizializzaDaLicenza()
				lAmministratorePrincipale.LinkAnagrafica.Nome = pDatiLicenza.Nome
				lAmministratorePrincipale.LinkAnagrafica.Cognome = pDatiLicenza.Cognome
				lAmministratorePrincipale.FirmaTesto = lAmministratorePrincipale.LinkAnagrafica.GetRagioneSociale
			End If

			' Saves in a fixed order: this record, then the administrator, then the
			' administrator's linked registry, each only when its State shows a change. The first
			' non-zero result returns False, so objects earlier in the order stay saved and later
			' ones are left unsaved.
			If Me.State <> PerState.psNoModificato Then
				If Me.Persisti(True, True, False, Nothing, False, True, True) <> 0 Then
					Return False
				End If
			End If

			If Not lAmministratorePrincipale Is Nothing Then
				If lAmministratorePrincipale.State <> PerState.psNoModificato Then
					If lAmministratorePrincipale.Persisti(True, True, False, Nothing, False, True, True) <> 0 Then
						Return False
					End If
				End If
				If lAmministratorePrincipale.LinkAnagrafica.State <> PerState.psNoModificato Then
					If lAmministratorePrincipale.LinkAnagrafica.Persisti(True, True, False, Nothing, False, True, True) <> 0 Then
						Return False
					End If
				End If
			End If
			Return True
		Else
			MSMsgBox("Nessun codice di licenza disponibile, operazione annullata", "", MsgBoxStyle.Exclamation, Nothing)
			Return False
		End If
	End Function

	''' <summary>
	''' Fills the record with fixed demo values and appends a demo administrator. Nothing is saved
	''' here.
	''' </summary>
	Public Sub InizializzaPerLaDemo()
		Dim lTitolo As CPerElement = MainDB.TrovaCollezioneGlobale("TipiTitoliOnorifici").TrovaIlPrimoDalValoreDelCampo("Descrizione", "Spettabile", False, "", False, "")
		' Both codes are set to the demo code, so IsDemo becomes True.
		CodiceCliente = GetCodiceDEMO()
		CodiceControlloOnline = GetCodiceDEMO()
		' lTitolo is the "Spettabile" entry of TipiTitoliOnorifici; the same variable is reused
		' further down for the address type.
		LinkTitolo = DirectCast(lTitolo, CCatalogo)
		RagioneSociale = "STUDIO DEMO"
		PartitaIva = ""
		CodiceFiscale = ""
		Dim lIndirizzo As CIndirizzo
		' Reuses the first address when one exists; otherwise a new one is appended.
		If Me.Indirizzi.Count > 0 Then
			lIndirizzo = Me.Indirizzi.Item(0)
		Else
			lIndirizzo = DirectCast(Me.Indirizzi.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True), CIndirizzo)
		End If
		lIndirizzo.Indirizzo = "Via degli Amministratori"
		lIndirizzo.NumeroCivico = "1"
		lTitolo = MainDB.TrovaCollezioneGlobale("TipiIndirizzi").TrovaIlPrimoDalValoreDelCampo("Descrizione", "Residenza", False, "", False, "")
		lIndirizzo.LinkTipoIndirizzo = DirectCast(lTitolo, CCatalogo)
		lIndirizzo.Comune = "Roma"
		lIndirizzo.Provincia = "RM"
		lIndirizzo.CAP = ""
		lIndirizzo.Località = ""
		' Only valid addresses are counted. When there are none, the user is told, but the method
		' still continues and adds the administrator.
		If Indirizzi.Validi(True).Count = 0 Then
			MSMsgBox("Impossibile creare correttamente la licenza DEMO (nessun indirizzo assegnato)", Nothing, MsgBoxStyle.Critical, Nothing)
		End If
		' A new administrator is appended on every call, so calling this twice adds two demo
		' administrators.
		DirectCast(Me.Amministratori.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True), CAmministratore).InizializzaPerLaDemo()
	End Sub

	''' <summary>
	''' Appends a new contact with the given type, value and certified flag, and returns it. The
	''' type can be Nothing when the catalogue lookup found no entry. pTipo is ByRef but is never
	''' reassigned.
	''' </summary>
	Private Function InzializzaRecapito(ByRef pTipo As CCatalogo, ByVal pValore As String, Optional ByVal pCertificato As Boolean = False) As CRecapito
		Dim lRecapito As CRecapito
		lRecapito = DirectCast(Me.Recapiti.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True), CRecapito)
		lRecapito.LinkTipoRecapito = pTipo
		lRecapito.ValoreVoce = pValore
		lRecapito.Certificato = pCertificato
		Return lRecapito
	End Function

	''' <summary>
	''' Returns the first administrator whose linked name, lower-cased, is not "studio demo". When
	''' every administrator has that name, it falls back to the first one, which assumes the
	''' collection is not empty. This is a different rule from the selection in
	''' AggiornaLicenzaDaLauncher.
	''' </summary>
	Public Function GetAmministratorePrincipale() As CAmministratore
		For Each lAmm As CAmministratore In Amministratori
			If lAmm.LinkAnagrafica.RagioneSociale.ToLower <> "studio demo" Then
				Return lAmm
			End If
		Next
		Return Amministratori(0)
	End Function

	''' <summary>
	''' Copies the name, VAT number, tax code, residence address and every contact from another
	''' registry record, replacing this record's contacts. It always returns True.
	''' </summary>
	Public Function InizializzaDaAnagrafica(ByVal pAnagrafica As CAnagrafica) As Boolean
		Dim lIndirizzo As CIndirizzo
		Dim lIndirizzoAnagrafica As CIndirizzo
		Dim lTipoIndirizzo As CCatalogo
		Dim lNuovoRecap As CRecapito
		Me.RagioneSociale = pAnagrafica.RagioneSociale
		Me.PartitaIva = pAnagrafica.PartitaIva
		Me.CodiceFiscale = pAnagrafica.CodiceFiscale
		If Me.Indirizzi.Count > 0 Then
			lIndirizzo = Me.Indirizzi.Item(0)
		Else
			lIndirizzo = DirectCast(Me.Indirizzi.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True), CIndirizzo)
		End If
		' The residence address of the source is used without a Nothing check, so the source must
		' have one.
		lIndirizzoAnagrafica = pAnagrafica.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Residenza)
		lIndirizzo.Indirizzo = lIndirizzoAnagrafica.Indirizzo
		lIndirizzo.NumeroCivico = lIndirizzoAnagrafica.NumeroCivico
		lTipoIndirizzo = DirectCast(MainDB.TrovaCollezioneGlobale("TipiIndirizzi").TrovaIlPrimoDalValoreDelCampo("Descrizione", "Residenza", False, "", False, ""), CCatalogo)
		lIndirizzo.LinkTipoIndirizzo = lTipoIndirizzo
		lIndirizzo.Comune = lIndirizzoAnagrafica.Comune
		lIndirizzo.Provincia = lIndirizzoAnagrafica.Provincia
		lIndirizzo.CAP = lIndirizzoAnagrafica.CAP
		lIndirizzo.Località = lIndirizzoAnagrafica.Località
		' The short and long descriptions are rebuilt only after every address field is set, so
		' they describe the new values.
		lIndirizzo.SysDescrizioneBreve = lIndirizzo.CreaDescrizioneBreve(False)
		lIndirizzo.SysDescrizioneLunga = lIndirizzo.CreaDescrizioneLunga(False)
		' An address with Id 0 gets its State set directly; an address that already has an Id goes
		' through ForzaStato. Either way it ends in psModifica.
		If lIndirizzo.Id = 0 Then
			lIndirizzo.State = PerState.psModifica
		Else
			lIndirizzo.ForzaStato(PerState.psModifica)
		End If
		' Invalidates every existing contact, tagging the call with this method's reference. It
		' then clones each source contact into a freshly appended one, so the result mirrors the
		' source's list.
		Me.Recapiti.InvalidaTutti(METHOD_GetRiferimento(System.Reflection.MethodBase.GetCurrentMethod()))
		For Each lRecapitoAna As CRecapito In pAnagrafica.Recapiti
			lNuovoRecap = DirectCast(Me.Recapiti.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True), CRecapito)
			lRecapitoAna.Clona(False, lNuovoRecap, "", True, False, False, Nothing)
		Next
		Return True
	End Function

	''' <summary>
	''' Builds one line of contact details. Groups appear in a fixed order: Tel., Cell., Fax, Email,
	''' Web. Values inside a group are joined with ", ", groups are joined with pConcatenaCon, and a
	''' type with no entries is left out.
	''' </summary>
	Public Function GetStringaRecapitiLicenza( _
	  Optional pSoloPredefiniti As Boolean = False, _
	  Optional pConcatenaCon As String = "   " _
	) As String
		Dim lStringa As String
		Dim lListaTipo As CPerCollection
		Dim lRecap As CRecapito
		Dim lConc As String
		lStringa = ""
		lConc = ""
		' Every lookup reads the contacts of the global MainInstaller.AnagraficaStudio rather than
		' Me, so the output is the same whichever instance calls it. pSoloPredefiniti is passed
		' straight to Recapiti_GetPerTipo.
		lListaTipo = Recapiti_GetPerTipo(FunzioniEStampeBralaTix.MainInstaller.AnagraficaStudio.Recapiti, "tel", pSoloPredefiniti, True, False, False)
		If lListaTipo.Count > 0 Then
			lStringa = ""
			For Each lRecap In lListaTipo
				lStringa = Txt_ConcatenaStringa(lStringa, lRecap.ValoreVoce, ", ", False)
			Next
			' lConc collects the finished groups, while lStringa is reset before each type's
			' values are gathered.
			lConc = Txt_ConcatenaStringa(lConc, "Tel. " & lStringa, pConcatenaCon, False)
		End If

		lListaTipo = Recapiti_GetPerTipo(FunzioniEStampeBralaTix.MainInstaller.AnagraficaStudio.Recapiti, "cell", pSoloPredefiniti, True, False, False)
		If lListaTipo.Count > 0 Then
			lStringa = ""
			For Each lRecap In lListaTipo
				lStringa = Txt_ConcatenaStringa(lStringa, lRecap.ValoreVoce, ", ", False)
			Next
			lConc = Txt_ConcatenaStringa(lConc, "Cell. " & lStringa, pConcatenaCon, False)
		End If

		lListaTipo = Recapiti_GetPerTipo(FunzioniEStampeBralaTix.MainInstaller.AnagraficaStudio.Recapiti, "fax", pSoloPredefiniti, True, False, False)
		If lListaTipo.Count > 0 Then
			lStringa = ""
			For Each lRecap In lListaTipo
				lStringa = Txt_ConcatenaStringa(lStringa, lRecap.ValoreVoce, ", ", False)
			Next
			lConc = Txt_ConcatenaStringa(lConc, "Fax " & lStringa, pConcatenaCon, False)
		End If

		lListaTipo = Recapiti_GetPerTipo(FunzioniEStampeBralaTix.MainInstaller.AnagraficaStudio.Recapiti, "email", pSoloPredefiniti, True, False, False)
		If lListaTipo.Count > 0 Then
			lStringa = ""
			For Each lRecap In lListaTipo
				lStringa = Txt_ConcatenaStringa(lStringa, lRecap.ValoreVoce, ", ", False)
			Next
			lConc = Txt_ConcatenaStringa(lConc, "Email " & lStringa, pConcatenaCon, False)
		End If

		lListaTipo = Recapiti_GetPerTipo(FunzioniEStampeBralaTix.MainInstaller.AnagraficaStudio.Recapiti, "www", pSoloPredefiniti, True, False, False)
		If lListaTipo.Count > 0 Then
			lStringa = ""
			For Each lRecap In lListaTipo
				lStringa = Txt_ConcatenaStringa(lStringa, lRecap.ValoreVoce, ", ", False)
			Next
			lConc = Txt_ConcatenaStringa(lConc, "Web " & lStringa, pConcatenaCon, False)
		End If

		Return lConc
	End Function

	''' <summary>
	''' Returns the global MainInstaller.AnagraficaStudio instance instead of this object.
	''' </summary>
	Public Overrides Function BeforeImporting() As CPerElement
		Return FunzioniEStampeBralaTix.MainInstaller.AnagraficaStudio
	End Function

	''' <summary>
	''' Registers three detail collections on the sender: addresses through CDetailsIndirizzi,
	''' joined on Id_Oggetto; contacts as CRecapito, also joined on Id_Oggetto and sorted by
	''' Default_Per_Tipo then Valore; and administrators as CAmministratore, joined on Id_Licenza.
	''' All three are keyed by this record's Id.
	''' </summary>
	Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
		Dim lCollList As CPerListaJoins
		Dim lDetIndirizzo As CDetailsIndirizzi
		Dim lDet As CPerDetails
		Dim lDetAzioni As CPerCollDetails = DirectCast(vSender, CPerCollDetails)

		' The returned collection is discarded; only the lookup call itself takes place here.
		FunzioniEStampeBralaTix.MainDB.TrovaCollezioneGlobale("TipiIndirizzi")

		lCollList = New CPerListaJoins
		lCollList.Add(New CPerJoin("Id_Oggetto", Me.getCampo("ID"), "", "", ""))
		lDetIndirizzo = New CDetailsIndirizzi(True, lDetAzioni.ParentElement, lDetAzioni.ParentElement.GestoreDb)
		lDetIndirizzo.ListaJoins = lCollList
		lDetAzioni.Add(lDetIndirizzo)

		lCollList = New CPerListaJoins
		lCollList.Add(New CPerJoin("Id_Oggetto", Me.getCampo("Id"), "", "", ""))
		lDet = lDetAzioni.AggiungiDettagli(0, 0, GetType(CRecapito), lCollList, "Recapiti", False)
		' Contacts are sorted by Default_Per_Tipo first and then by Valore.
		lDet.ListaOrdinamenti.Add("Default_Per_Tipo")
		lDet.ListaOrdinamenti.Add("Valore")

		lDetAzioni = DirectCast(vSender, CPerCollDetails)
		lCollList = New CPerListaJoins
		lCollList.Add(New CPerJoin("Id_Licenza", Me.getCampo("Id"), "", "", ""))
		lDetAzioni.AggiungiDettagli(0, 0, GetType(CAmministratore), lCollList, "Amministratori", False)

	End Sub

	''' <summary>
	''' Loads the CIndirizzo details into the inherited fCollIndirizziBase through
	''' ElencoDettagli.Carica and returns that same collection.
	''' </summary>
	Public Overrides Function GetIndirizzi() As CPerDetails
		ElencoDettagli.Carica(fCollIndirizziBase, GetType(CIndirizzo), True)
		Return fCollIndirizziBase
	End Function

	''' <summary>
	''' Holds the administrators collection that ElencoDettagli.Carica fills in GetAmministratori.
	''' </summary>
	Private fCollAmministratori As CPerDetails
	Public Function GetAmministratori() As CPerDetails
		ElencoDettagli.Carica(fCollAmministratori, GetType(CAmministratore), True)
		Return fCollAmministratori
	End Function

	''' <summary>
	''' Each access goes through GetAmministratori, so Carica runs on every read.
	''' </summary>
	Public ReadOnly Property Amministratori() As CPerDetails
		Get
			Return GetAmministratori()
		End Get
	End Property

	''' <summary>
	''' Every Is* predicate compares this value by exact string equality. Codes must therefore match
	''' the six-character zero-padded form: "000148" matches, "148" does not.
	''' </summary>
	Public Property CodiceCliente() As String
		Get
			CodiceCliente = getCampo("Codice_Cliente").AsString
		End Get
		Set(ByVal Value As String)
			getCampo("Codice_Cliente").AsString = Value
		End Set
	End Property

	''' <summary>
	''' Strips leading '0' characters, so "000148" becomes "148".
	''' </summary>
	Public Function CodiceClienteSenzaZeriIniziali() As String
		Return Txt_RimuoviCaratteriIniziali(Me.CodiceCliente, "0"c)
	End Function

	''' <summary>
	''' Set from the launcher's PasswordLicenza, or to the demo code by InizializzaPerLaDemo.
	''' </summary>
	Public Property CodiceControlloOnline() As String
		Get
			CodiceControlloOnline = getCampo("Codice_Controllo_Online").AsString
		End Get
		Set(ByVal Value As String)
			getCampo("Codice_Controllo_Online").AsString = Value
		End Set
	End Property

	''' <summary>
	''' Stored in Note_Fondo_Pagina as a plain string.
	''' </summary>
	Public Property NoteFondoPagina() As String
		Get
			NoteFondoPagina = getCampo("Note_Fondo_Pagina").AsString
		End Get
		Set(ByVal Value As String)
			getCampo("Note_Fondo_Pagina").AsString = Value
		End Set
	End Property

	Public Property NoteIntestazione() As String
		Get
			NoteIntestazione = getCampo("Note_Intestazione").AsString
		End Get
		Set(ByVal Value As String)
			getCampo("Note_Intestazione").AsString = Value
		End Set
	End Property

	Public Property DicituraInformativaPrivacy() As String
		Get
			DicituraInformativaPrivacy = getCampo("Dicitura_Informativa_Privacy").AsString
		End Get
		Set(ByVal Value As String)
			getCampo("Dicitura_Informativa_Privacy").AsString = Value
		End Set
	End Property

	''' <summary>
	''' True for any of three codes. Two of these codes are also tested on their own by IsBaio and
	''' Is148, so more than one predicate can be true at once.
	''' </summary>
	Public Function IsArchivioCAF() As Boolean
		Return (Me.CodiceCliente = "000702" OrElse Me.CodiceCliente = "000148" OrElse Me.CodiceCliente = "000640")
	End Function
	''' <summary>
	''' Each predicate from here on compares CodiceCliente with one or a few fixed codes. None of
	''' them trims or pads the value.
	''' </summary>
	Public Function IsLanvaRia() As Boolean
		Return (Me.CodiceCliente = "001046")
	End Function
	Public Function IsCYVILIX() As Boolean
		Return (Me.CodiceCliente = "002013")
	End Function
	Public Function IsQuatenex() As Boolean
		Return (Me.CodiceCliente = "000164")
	End Function
	Public Function IsTalnenix() As Boolean
		Return (Me.CodiceCliente = "000211")
	End Function
	Public Function IsGhirlanda() As Boolean
		Return (Me.CodiceCliente = "000233")
	End Function
	Public Function IsZalvaLio() As Boolean
		Return (Me.CodiceCliente = "000202")
	End Function
	Public Function IsDorredexPaolo() As Boolean
		Return (Me.CodiceCliente = "000267")
	End Function
	''' <summary>
	''' True for either of two codes.
	''' </summary>
	Public Function IsValtator() As Boolean
		Return (Me.CodiceCliente = "000262" OrElse Me.CodiceCliente = "001092")
	End Function
	Public Function IsTalvadex() As Boolean
		Return (Me.CodiceCliente = "000017")
	End Function
	Public Function IsBelvivan() As Boolean
		Return (Me.CodiceCliente = "000369")
	End Function
	Public Function IsBridario() As Boolean
		Return (Me.CodiceCliente = "000238")
	End Function
	Public Function IsTalraNor() As Boolean
		Return (Me.CodiceCliente = "001055")
	End Function
	Public Function IsBrisarix() As Boolean
		Return (Me.CodiceCliente = "000197")
	End Function
	Public Function IsSpina() As Boolean
		Return (Me.CodiceCliente = "000087")
	End Function
	Public Function IsGartenex() As Boolean
		Return (Me.CodiceCliente = "000278")
	End Function
	Public Function IsAllenia() As Boolean
		Return (Me.CodiceCliente = "000273")
	End Function
	Public Function IsAlvalix() As Boolean
		Return (Me.CodiceCliente = "000226")
	End Function
	Public Function IsLorlavex() As Boolean
		Return (Me.CodiceCliente = "000216")
	End Function
	Public Function IsRenvadex() As Boolean
		Return (Me.CodiceCliente = "000076")
	End Function
	Public Function IsLorroLia() As Boolean
		Return (Me.CodiceCliente = "000165")
	End Function
	Public Function IsCyviRix() As Boolean
		Return (Me.CodiceCliente = "000232")
	End Function
	''' <summary>
	''' Uses the same code as IsElriza, so both return True together.
	''' </summary>
	Public Function IsSydeBex() As Boolean
		Return (Me.CodiceCliente = "000049")
	End Function
	Public Function IsBRB() As Boolean
		Return (Me.CodiceCliente = "000381")
	End Function
	''' <summary>
	''' Its code is also one of the codes in IsArchivioCAF.
	''' </summary>
	Public Function IsBaio() As Boolean
		Return (Me.CodiceCliente = "000640")
	End Function
	Public Function IsRennorio() As Boolean
		' Or evaluates both comparisons, but the Boolean result is the same as with OrElse.
		Return (Me.CodiceCliente = "000048" Or Me.CodiceCliente = "001066")
	End Function

	Public Function Is674() As Boolean
		Return (Me.CodiceCliente = "000674")
	End Function
	Public Function IsJallavik() As Boolean
		Return (Me.CodiceCliente = "000188")
	End Function
	Public Function IsAlvevik() As Boolean
		Return (Me.CodiceCliente = "000002")
	End Function
	Public Function IsDema() As Boolean
		Return (Me.CodiceCliente = "001787")
	End Function
	Public Function IsValmevik() As Boolean
		Return (Me.CodiceCliente = "000448")
	End Function
	Public Function IsTelleVia() As Boolean
		Return (Me.CodiceCliente = "000281")
	End Function
	Public Function IsDrasaRo() As Boolean
		Return (Me.CodiceCliente = "001082")
	End Function
	Public Function IsVincenti() As Boolean
		Return (Me.CodiceCliente = "000892")
	End Function
	Public Function IsVeldevia() As Boolean
		Return (Me.CodiceCliente = "000385")
	End Function
	Public Function IsFenrolor() As Boolean
		Return (Me.CodiceCliente = "000320")
	End Function
	Public Function IsRenroTo() As Boolean
		Return (Me.CodiceCliente = "000431")
	End Function
	Public Function IsPeldeZo() As Boolean
		Return (Me.CodiceCliente = "000081")
	End Function
	Public Function IsIxnoto() As Boolean
		Return (Me.CodiceCliente = "000336")
	End Function
	Public Function IsLanbelor() As Boolean
		Return (Me.CodiceCliente = "000043")
	End Function
	Public Function IsMazzola() As Boolean
		Return (Me.CodiceCliente = "000068")
	End Function
	Public Function IsMellavex() As Boolean
		Return (Me.CodiceCliente = "000308")
	End Function
	Public Function IsPugliese() As Boolean
		Return (Me.CodiceCliente = "000170")
	End Function
	Public Function IsLanralor() As Boolean
		Return (Me.CodiceCliente = "000549")
	End Function
	''' <summary>
	''' True for either of two codes, both compared with Or.
	''' </summary>
	Public Function IsDravaTix() As Boolean
		Return (Me.CodiceCliente = "000041" Or Me.CodiceCliente = "000554")
	End Function
	Public Function IsJalriRen() As Boolean
		Return (Me.CodiceCliente = "001062")
	End Function
	Public Function IsDalmeza() As Boolean
		Return (Me.CodiceCliente = "000394")
	End Function
	Public Function IsPeldanixMarzia() As Boolean
		Return (Me.CodiceCliente = "000397")
	End Function
	Public Function IsEvletec() As Boolean
		Return (Me.CodiceCliente = "000187")
	End Function
	Public Function IsRenlenix() As Boolean
		Return (Me.CodiceCliente = "000199")
	End Function
	Public Function IsObrovio() As Boolean
		Return (Me.CodiceCliente = "001808")
	End Function
	Public Function IsBririlinSAS() As Boolean
		Return (Me.CodiceCliente = "000357")
	End Function

	Public Function IsDrataza() As Boolean
		Return (Me.CodiceCliente = "000252")
	End Function
	Public Function IsIxvolor() As Boolean
		Return (Me.CodiceCliente = "000301")
	End Function
	''' <summary>
	''' The fixed demo code used for both codes by InizializzaPerLaDemo and tested by IsDemo.
	''' </summary>
	Public Function GetCodiceDEMO() As String
		Return "000001"
	End Function
	Public Function IsDemo() As Boolean
		Return (Me.CodiceCliente = GetCodiceDEMO)
	End Function
	''' <summary>
	''' Shows the fixed demo-restriction warning. When pTesto is non-empty, it is appended after a
	''' blank line, joined with two vbCrLf.
	''' </summary>
	Public Sub MostraAvvisoNoOperazioneConLicenzaDemo(Optional ByVal pTesto As String = "")
		Dim lTesto As String
		lTesto = "L'utilizzo di questa funzione non è disponibile nella versione DEMO"
		If pTesto <> "" Then
			lTesto = Txt_ConcatenaStringa(lTesto, pTesto, vbCrLf & vbCrLf, False)
		End If
		MSMsgBox(lTesto, Nothing, MsgBoxStyle.Exclamation, Nothing)
	End Sub

	Public Function IsDorriRa() As Boolean
		Return (Me.CodiceCliente = "000013")
	End Function
	Public Function Is000999() As Boolean
		Return (Me.CodiceCliente = "000999")
	End Function
	Public Function IsMelmerix() As Boolean
		Return (Me.CodiceCliente = "000082")
	End Function
	Public Function IsBoeri() As Boolean
		Return (Me.CodiceCliente = "000393")
	End Function
	Public Function IsBellavan() As Boolean
		Return (Me.CodiceCliente = "000310")
	End Function
	Public Function IsWelratia() As Boolean
		Return (Me.CodiceCliente = "000264")
	End Function
	Public Function IsTulipano() As Boolean
		Return (Me.CodiceCliente = "000029")
	End Function
	Public Function IsPriberia() As Boolean
		Return (Me.CodiceCliente = "000015")
	End Function
	Public Function IsLanvatec() As Boolean
		Return (Me.CodiceCliente = "000185")
	End Function
	Public Function IsSolrator() As Boolean
		Return (Me.CodiceCliente = "001666")
	End Function
	Public Function IsErp() As Boolean
		Return (Me.CodiceCliente = "000390")
	End Function
	Public Function IsMellebex() As Boolean
		Return (Me.CodiceCliente = "000210")
	End Function
	Public Function IsLiberatori() As Boolean
		Return (Me.CodiceCliente = "000402")
	End Function
	Public Function IsAlnora() As Boolean
		Return (Me.CodiceCliente = "000265")
	End Function
	Public Function IsPelnenexAldo() As Boolean
		Return (Me.CodiceCliente = "000215")
	End Function
	Public Function IsSquillante() As Boolean
		Return (Me.CodiceCliente = "000066")
	End Function
	Public Function IsQuadelio() As Boolean
		Return (Me.CodiceCliente = "000298")
	End Function
	Public Function IsFentatix() As Boolean
		Return (Me.CodiceCliente = "000079")
	End Function
	Public Function IsClerici() As Boolean
		Return (Me.CodiceCliente = "000391")
	End Function
	Public Function IsCaldevio() As Boolean
		Return (Me.CodiceCliente = "000311")
	End Function
	Public Function IsZenbenorSilvia() As Boolean
		Return (Me.CodiceCliente = "000396")
	End Function
	Public Function IsSydabex() As Boolean
		Return (Me.CodiceCliente = "000304")
	End Function
	Public Function IsCalrolia() As Boolean
		Return (Me.CodiceCliente = "000362")
	End Function
	Public Function IsZalbelio() As Boolean
		Return (Me.CodiceCliente = "000268")
	End Function
	Public Function IsZalsazo() As Boolean
		Return (Me.CodiceCliente = "000373")
	End Function
	Public Function IsDorvoRo() As Boolean
		Return (Me.CodiceCliente = "000858")
	End Function
	Public Function IsGSI() As Boolean
		Return (Me.CodiceCliente = "000257")
	End Function
	''' <summary>
	''' True for any of seven consecutive codes, from 000438 to 000444 inclusive.
	''' </summary>
	Public Function IsNorrolio() As Boolean
		Return (Me.CodiceCliente = "000438" Or Me.CodiceCliente = "000439" Or Me.CodiceCliente = "000440" Or Me.CodiceCliente = "000441" _
			Or Me.CodiceCliente = "000442" Or Me.CodiceCliente = "000443" Or Me.CodiceCliente = "000444")
	End Function

	Public Function IsJalretecMariaTeresa() As Boolean
		Return (Me.CodiceCliente = "000217")
	End Function
	Public Function IsIxraVo() As Boolean
		Return (Me.CodiceCliente = "000028")
	End Function
	Public Function IsRalnoro() As Boolean
		Return (Me.CodiceCliente = "000353")
	End Function
	Public Function IsGemma() As Boolean
		Return (Me.CodiceCliente = "000112")
	End Function
	Public Function IsDranorel() As Boolean
		Return (Me.CodiceCliente = "000085")
	End Function
	Public Function IsCampi() As Boolean
		Return (Me.CodiceCliente = "000009")
	End Function
	Public Function IsBrataNia() As Boolean
		Return (Me.CodiceCliente = "000006")
	End Function
	Public Function IsTelnevo() As Boolean
		Return (Me.CodiceCliente = "000837")
	End Function
	Public Function IsPrineRa() As Boolean
		Return (Me.CodiceCliente = "000838")
	End Function
	Public Function IsSolraFen() As Boolean
		Return (Me.CodiceCliente = "000541")
	End Function
	Public Function IsGalledor() As Boolean
		Return (Me.CodiceCliente = "000790")
	End Function
	Public Function IsPrimavera() As Boolean
		Return (Me.CodiceCliente = "000659")
	End Function
	Public Function IsQuavetra() As Boolean
		Return (Me.CodiceCliente = "000410")
	End Function
	Public Function IsVadalàGenova() As Boolean
		Return (Me.CodiceCliente = "000050")
	End Function
	Public Function IsJaldatix() As Boolean
		Return (Me.CodiceCliente = "000360")
	End Function
	Public Function IsBambini() As Boolean
		Return (Me.CodiceCliente = "000055")
	End Function
	''' <summary>
	''' Uses the same code as IsSydeBex.
	''' </summary>
	Public Function IsElriza() As Boolean
		Return (Me.CodiceCliente = "000049")
	End Function
	Public Function IsPelnovia() As Boolean
		Return (Me.CodiceCliente = "001642")
	End Function
	Public Function Is149() As Boolean
		Return (Me.CodiceCliente = "000149")
	End Function
	''' <summary>
	''' This code is also one of the codes in IsArchivioCAF.
	''' </summary>
	Public Function Is148() As Boolean
		Return (Me.CodiceCliente = "000148")
	End Function
	Public Function IsFenvilinSara() As Boolean
		Return (Me.CodiceCliente = "000802")
	End Function
	Public Function Is646() As Boolean
		Return (Me.CodiceCliente = "000646")
	End Function
	Public Function IsNorlaTro() As Boolean
		Return (Me.CodiceCliente = "000696")
	End Function
	Public Function IsSelveRex() As Boolean
		Return (Me.CodiceCliente = "001074")
	End Function

	Public Function IsBralarex() As Boolean
		Return (Me.CodiceCliente = "000459")
	End Function
	Public Function IsTornemex() As Boolean
		Return (Me.CodiceCliente = "000873")
	End Function
	''' <summary>
	''' A single-code check like the others.
	''' </summary>
	Public Function IsGecoSpeed() As Boolean
		Return (Me.CodiceCliente = "001119")
	End Function
	Public Function IsSelnelin() As Boolean
		Return (Me.CodiceCliente = "000113")
	End Function
	Public Function IsZenvaNor() As Boolean
		Return (Me.CodiceCliente = "000248")
	End Function

	''' <summary>
	''' The getter first takes LinkRivenditore from the GeCo licence, but only when at least one
	''' service is registered. When that gives nothing that AssignedAndSet accepts, it falls back to
	''' GetCatalogoRivenditore.
	''' </summary>
	Public Property LinkRivenditoreDefault() As CCatalogo
		Get
			Dim lRet As CCatalogo = Nothing
			If FunzioniEStampeBralaTix.MainGestoreServizi.Servizi.Count > 0 Then
				lRet = FunzioniEStampeBralaTix.MainGestoreServizi.GetLicenzaGeCo.LinkRivenditore
			End If
			If Not AssignedAndSet(lRet) Then
				lRet = FunzioniEStampeBralaTix.MainGestoreServizi.GetCatalogoRivenditore()
			End If
			Return lRet
		End Get
		Set(ByVal Value As CCatalogo)
			Stop
		End Set
	End Property

	''' <summary>
	''' A single-code check like the others.
	''' </summary>
	Public Function IsSiracusa() As Boolean
		Return (Me.CodiceCliente = "000488")
	End Function

End Class
