' Represents one type-"10" record of a payment disposition, together with its child records 16,
' 17, 20, 30, 40, 50/60 and 70. RecuperaDati fills the record from a payment and an invoice, then
' has each child fill itself the same way. CreaTesto and CreaTestoXML turn the record and its
' children into text or an XML credit-transfer node. Further payments can be merged into one
' record: their ids sit in SysUtils under "PagamentiAggiuntivi", and the Get* helpers derive
' invoices, suppliers, years and condominiums from the main payment plus those ids. The free
' description is stored across the 50/60 children in slices of 90 characters.
Imports CallDataLayer

Public Class CDisposizione10
	Inherits CDisposizioneBase

	''' <summary>
	''' NomeSequence is built from NomeTabella, so the table name has to be assigned before it.
	''' </summary>
	Public Sub New()
		DescrizioneTabella = "Disposizione 10"
		NomeSingolo = "Disposizione 10"
		NomeTabella = "DisposizioneDieci"
		NomeSequence = "Seq" & NomeTabella

		' tipo_record is read through getCampo before this constructor adds any field, so the base
		' class must already have created it; here it only gets the default "10".
		Call DefaultToField("10", getCampo("tipo_record"), False, False)

		ElencoCampi.CreaEAggiungiCampo("filler2", PerFieldType.ftString, 6, False, True)

		' Data_Esecuzione defaults to the current date; RecuperaDati later replaces it with the
		' first valid execution date.
		ElencoCampi.CreaEAggiungiCampo("Data_Esecuzione", PerFieldType.ftDateTime, 6, False, False, Today.Date)

		ElencoCampi.CreaEAggiungiCampo("Data_Valuta", PerFieldType.ftDateTime, 6, False, True)

		ElencoCampi.CreaEAggiungiCampo("Causale", PerFieldType.ftString, 5, False, False)

		ElencoCampi.CreaEAggiungiCampo("Importo", PerFieldType.ftDouble, 13, False, False).ValoreCampoVuoto = ""

		ElencoCampi.CreaEAggiungiCampo("Segno", PerFieldType.ftString, 1, False, False)

		ElencoCampi.CreaEAggiungiCampo("Codice_Banca_Ord", PerFieldType.ftString, 5, False, False)

		ElencoCampi.CreaEAggiungiCampo("CAB_Ord", PerFieldType.ftString, 5, False, False)

		ElencoCampi.CreaEAggiungiCampo("Conto_Ord", PerFieldType.ftString, 12, False, False)

		ElencoCampi.CreaEAggiungiCampo("Codice_Banca_Dest", PerFieldType.ftString, 5, False, False)

		ElencoCampi.CreaEAggiungiCampo("CAB_dest", PerFieldType.ftString, 5, False, False)

		ElencoCampi.CreaEAggiungiCampo("Conto_Dest", PerFieldType.ftString, 12, False, False)

		ElencoCampi.CreaEAggiungiCampo("Codice_Azienda", PerFieldType.ftString, 5, False, True)

		ElencoCampi.CreaEAggiungiCampo("Tipo_Codice", PerFieldType.ftString, 1, False, True)

		ElencoCampi.CreaEAggiungiCampo("Codice_Cliente_Dest", PerFieldType.ftString, 16, False, True)

		ElencoCampi.CreaEAggiungiCampo("Modalita", PerFieldType.ftString, 1, False, True)

		ElencoCampi.CreaEAggiungiCampo("filler3", PerFieldType.ftString, 5, False, True)

		' Codice_Divisa defaults to "E" and break_out to "-" when nothing else is assigned.
		ElencoCampi.CreaEAggiungiCampo("Codice_Divisa", PerFieldType.ftString, 1, False, False, "E")

		ElencoCampi.CreaEAggiungiCampo("break_out", PerFieldType.ftString, 1, False, False, "-")

		ElencoCampi.CreaEAggiungiCampo("Data_Annullamento", PerFieldType.ftDateTime, 0, False, True)

		' Links the record to its main payment; LinkPagamento reads and writes this field, and
		' most of the Get* helpers start from it.
		ElencoCampi.CreaEAggiungiCampoLinker("Id_Pagamento", PerFieldType.ftInteger, GetType(CRegistrazioneContabile_Pagamento), "", 0, False, False, 0)

		' Self-referencing link to the CDisposizione10 that this record cancels; RecuperaDati sets
		' it and Persisti uses it.
		ElencoCampi.CreaEAggiungiCampoLinker("Id_Annullato", PerFieldType.ftInteger, GetType(CDisposizione10), "", 0, True, False, 0)

	End Sub

	''' <summary>
	''' Declares the calculated fields. Their values come from the handlers wired in
	''' DoAssegnaEventiACampi, so each name here must match a name used there.
	''' </summary>
	Public Overrides Sub DoCreaCampiNonPersistenti(vSender As Object)
		MyBase.DoCreaCampiNonPersistenti(vSender)

		ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Descrizione")

		ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_FornitoreConDescrizione")
		ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Disposizione")
		ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_RiferimentoCC")

	End Sub

	''' <summary>
	''' Binds each calculated field to the method that produces its value; the handler receives the
	''' value slot by reference and writes the result into it.
	''' </summary>
	Public Overrides Sub DoAssegnaEventiACampi(vSender As Object)
		ElencoCampiNonPersistenti.getCampo("Calc_Descrizione").EventManager.OnCalcolaCampo = AddressOf CalcolaDescrizione

		ElencoCampiNonPersistenti.getCampo("Calc_Disposizione").EventManager.OnCalcolaCampo = AddressOf CalcolaDisposizione

		ElencoCampiNonPersistenti.getCampo("Calc_FornitoreConDescrizione").EventManager.OnCalcolaCampo = AddressOf CalcolaFornitoreConDescrizione

		ElencoCampiNonPersistenti.getCampo("Calc_RiferimentoCC").EventManager.OnCalcolaCampo = AddressOf CalcolariferimentoCC
	End Sub

	''' <summary>
	''' Writes the long description of the parent disposition reached through Id_Testa, not the
	''' description of this record.
	''' </summary>
	Public Sub CalcolaDisposizione(ByRef Sender As Object)
		Sender = LinkDisposizione.CreaDescrizioneLunga()
	End Sub


	''' <summary>
	''' When the payment's accounting entry has a linked invoice, builds "&lt;type&gt; n.
	''' &lt;number&gt; del &lt;date&gt;" from that invoice. The supplier name and amount are added
	''' only when IsMPM24 is set. The entry's description is appended unless the parameter says to
	''' keep invoice data only. With no invoice, the payment's own description is returned
	''' unchanged.
	''' </summary>
	Public Function GetDescrizioneDaPagamento(ByRef pPagamento As CRegistrazioneContabile_Pagamento) As String
		Dim wFattura As CFattura

		wFattura = pPagamento.LinkRegistrazioneContabile.GetFatturaCollegata()
		If FunzioniGlobali.Assigned(wFattura) Then
			Dim wParametro As CParametroSistema
			wParametro = FunzioniFrameWorkMS.GetParametroProgramma("FlussiTelematici", "BON_DescrizioniSoloDatiFattura", True, "", "")

			GetDescrizioneDaPagamento = wFattura.LinkTipoFattura.DescrizioneBreve & " n. " & wFattura.Numero & " del " & wFattura.Data

			If MainInstaller().AnagraficaStudio.IsMPM24 Then
				GetDescrizioneDaPagamento &= " - " & wFattura.LinkAnagrafica.RagioneSociale & ": E. " & FormattaValuta(pPagamento.Importo, False, 0, " ")
			End If

			' A missing parameter counts as false here, so the entry description is appended by
			' default.
			If wParametro Is Nothing OrElse wParametro.ValoreBooleano = False Then
				GetDescrizioneDaPagamento &= ": " & pPagamento.LinkRegistrazioneContabile.Descrizione
			End If
		Else
			GetDescrizioneDaPagamento = pPagamento.Descrizione
		End If
	End Function

	''' <summary>
	''' Joins the references of all distinct invoices with " - "; it stays empty when no payment has
	''' an invoice.
	''' </summary>
	Public Function GetRiferimentiFatture() As String
		Dim wFattura As CFattura

		GetRiferimentiFatture = ""
		For Each wFattura In GetFatture()
			GetRiferimentiFatture = Txt_ConcatenaStringa(GetRiferimentiFatture,
													wFattura.LinkTipoFattura.DescrizioneBreve & " n. " & wFattura.Numero & " del " & wFattura.Data, " - ")
		Next
	End Function

	''' <summary>
	''' Goes over the main payment and the merged ones, keeps the invoice of each accounting entry
	''' once, and skips payments without an invoice.
	''' </summary>
	Public Function GetFatture() As CPerCollection
		Dim wFattura As CFattura
		Dim wPagamento As CRegistrazioneContabile_Pagamento

		GetFatture = New CPerCollection(GetType(CFattura))
		For Each wPagamento In GetPagamenti()
			wFattura = wPagamento.LinkRegistrazioneContabile.GetFatturaCollegata
			If AssignedAndSet(wFattura) AndAlso Not GetFatture.Contains(wFattura) Then
				GetFatture.AggiungiNuovo(wFattura)
			End If
		Next
	End Function

	''' <summary>
	''' Suppliers are taken from the invoice list, so a payment without an invoice contributes no
	''' supplier; duplicates are dropped.
	''' </summary>
	Public Function GetFornitori() As CPerCollection
		Dim wFattura As CFattura

		GetFornitori = New CPerCollection(GetType(CAnagrafica))
		For Each wFattura In GetFatture()
			If Not GetFornitori.Contains(wFattura.LinkAnagrafica) Then
				GetFornitori.AggiungiNuovo(wFattura.LinkAnagrafica)
			End If
		Next
	End Function


	''' <summary>
	''' SysUtils holds "key|value" style text. The value under "PagamentiAggiuntivi" is a
	''' comma-separated id list, for example "12,15" gives {12, 15}. An absent or empty value gives
	''' an empty list, not Nothing.
	''' </summary>
	Public Function GetIdPagamentiAccorpati() As List(Of Integer)
		Dim wStringa As String
		Dim wVetStringhe() As String

		wStringa = TestoValore_GetValore(SysUtils, "PagamentiAggiuntivi", "|", "")
		GetIdPagamentiAccorpati = New List(Of Integer)
		If wStringa <> "" Then
			wVetStringhe = wStringa.Split(",")
			ListOf_ImportaDaVettore(GetIdPagamentiAccorpati, wVetStringhe)
		End If
	End Function


	''' <summary>
	''' Merges another payment into this record. A payment id already in the list is ignored, so
	''' calling this twice never counts the same amount twice.
	''' </summary>
	Public Sub AccorpaPagamento(ByRef pPagamento As CRegistrazioneContabile_Pagamento)
		Dim wListaPagamenti As List(Of Integer)

		wListaPagamenti = GetIdPagamentiAccorpati()
		If Not wListaPagamenti.Contains(pPagamento.Id) Then
			wListaPagamenti.Add(pPagamento.Id)
			' The updated id list is written back to SysUtils before the amount changes, so
			' GetPagamenti sees the new payment from this point on.
			SysUtils = TestoValore_SetValore(SysUtils, "PagamentiAggiuntivi", ListOf_CreaStringaSeparata(wListaPagamenti, ","), "|")

			' The stored amount is unsigned, with the sign kept in Segno, so the total is rebuilt
			' as a signed number before the addition. For example, Importo 100 with Segno "-"
			' gives -100; adding 30 gives -70, stored as 70 with "-". A total of exactly 0 gets
			' "-".
			Dim wUltimoImporto As Decimal
			wUltimoImporto = Importo
			If Segno = "-" Then
				wUltimoImporto = -wUltimoImporto
			End If
			wUltimoImporto += pPagamento.Importo
			Importo = Math.Abs(wUltimoImporto)
			Segno = IIf(wUltimoImporto > 0, "+", "-")

			' Adds the merged payment's description to the 50/60 text; this may change how many
			' 50/60 records exist.
			AggiornaDescrizione(GetDescrizioneDaPagamento(pPagamento))
		End If
	End Sub

	''' <summary>
	''' The merged payments are loaded with an "id in (...)" filter only when the list is not empty,
	''' which avoids running a query with an empty in-list. The main payment is inserted at position
	''' 0, so it comes first. Either group can be left out through the flags.
	''' </summary>
	Public Function GetPagamenti(Optional pIncludiPrincipale As Boolean = True, Optional pIncludiAccorpati As Boolean = True) As CPerCollection
		Dim wListaPagamenti As List(Of Integer)

		GetPagamenti = New CPerCollection(GetType(CRegistrazioneContabile_Pagamento))
		If pIncludiAccorpati Then
			wListaPagamenti = GetIdPagamentiAccorpati()
			If wListaPagamenti.Count > 0 Then
				GetPagamenti.ListaCondizioni.AggiungiFiltro(, "id", " in ", "(" & ListOf_CreaStringaSeparata(wListaPagamenti, ",") & ")")
				GetPagamenti.Carica()
			End If
		End If
		If pIncludiPrincipale AndAlso AssignedAndSet(LinkPagamento) Then
			GetPagamenti.AggiungiNuovo(LinkPagamento, 0)
		End If
	End Function


	''' <summary>
	''' Returns each distinct accounting entry behind the selected payments; two payments on the
	''' same entry give one element.
	''' </summary>
	Public Function GetRegistrazioni(pIncludiPrincipale As Boolean, pIncludiAccorpati As Boolean) As CPerCollection
		Dim wListaPagamenti As CPerCollection
		Dim wPagamento As CRegistrazioneContabile_Pagamento

		wListaPagamenti = GetPagamenti(pIncludiPrincipale, pIncludiAccorpati)
		GetRegistrazioni = New CPerCollection(GetType(CRegistrazioneContabile))
		For Each wPagamento In wListaPagamenti
			If Not GetRegistrazioni.Contains(wPagamento.LinkRegistrazioneContabile) Then
				GetRegistrazioni.AggiungiNuovo(wPagamento.LinkRegistrazioneContabile)
			End If
		Next
	End Function

	''' <summary>
	''' Starts from the parent's long description and adds the number of the parent's condominium
	''' account, joined with " - ".
	''' </summary>
	Public Sub CalcolariferimentoCC(ByRef Sender As Object)
		Dim wValore As String = ""

		CalcolaDisposizione(wValore)

		Sender = Txt_ConcatenaStringa(wValore, "C/C n. " & LinkDisposizione.LinkContoCondominiale.Numero, " - ")
	End Sub


	''' <summary>
	''' Lists each payment id wrapped in "x" markers, main payment first. For example, main 7 and
	''' merged 12 give "x7x, x12x". With no payment at all the result is "x0x".
	''' </summary>
	Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
		Dim wPagamento As CRegistrazioneContabile_Pagamento

		For Each wPagamento In GetPagamenti()
			CreaDescrizioneBreve = Txt_ConcatenaStringa(CreaDescrizioneBreve, "x" & wPagamento.Id & "x", ", ")
		Next
		If CreaDescrizioneBreve = "" Then CreaDescrizioneBreve = "x0x"

	End Function

	''' <summary>
	''' The long description is the text kept in the 50/60 children, not one of this record's
	''' fields.
	''' </summary>
	Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
		Return GetDescrizioneDaDisposizioni5060()
	End Function


	''' <summary>
	''' Shows the 50/60 description followed by ": " and the formatted amount.
	''' </summary>
	Public Sub CalcolaDescrizione(ByRef Sender As Object)
		Sender = GetDescrizioneDaDisposizioni5060() & ": " & FormattaValuta(Importo, True, 0, " ")
	End Sub

	''' <summary>
	''' Collects the fiscal year of each payment's accounting entry once, over the main and merged
	''' payments.
	''' </summary>
	Public Function GetEsercizi() As CPerCollection
		Dim wPagamento As CRegistrazioneContabile_Pagamento

		GetEsercizi = New CPerCollection(GetType(CEsercizio))
		For Each wPagamento In GetPagamenti()
			If Not GetEsercizi.Contains(wPagamento.LinkRegistrazioneContabile.LinkEsercizio) Then
				GetEsercizi.AggiungiNuovo(wPagamento.LinkRegistrazioneContabile.LinkEsercizio)
			End If
		Next
	End Function


	''' <summary>
	''' Returns a year only when all payments fall in exactly one; zero or several give Nothing.
	''' </summary>
	Public Function GetEsercizio() As CEsercizio
		Dim wColl As CPerCollection

		wColl = GetEsercizi()
		If wColl.Count = 1 Then
			GetEsercizio = wColl.Element(0)
		Else
			GetEsercizio = Nothing
		End If
	End Function

	''' <summary>
	''' Same rule as GetEsercizio, applied to suppliers. In debug mode the code stops at the
	''' debugger when the count is not exactly one.
	''' </summary>
	Public Function GetFornitore() As CAnagrafica
		Dim wColl As CPerCollection

		wColl = GetFornitori()
		If wColl.Count = 1 Then
			GetFornitore = wColl.Element(0)
		Else
			If MainController.IsDebugging Then Stop
			GetFornitore = Nothing
		End If
	End Function

	''' <summary>
	''' Condominiums are reached through the fiscal years, so there is one per distinct year's
	''' condominium.
	''' </summary>
	Public Function GetCondomini() As CPerCollection
		Dim wEsercizio As CEsercizio

		GetCondomini = New CPerCollection(GetType(CCondominio))
		For Each wEsercizio In GetEsercizi()
			If Not GetCondomini.Contains(wEsercizio.LinkCondominio) Then
				GetCondomini.AggiungiNuovo(wEsercizio.LinkCondominio)
			End If
		Next
	End Function

	Public Function GetCondominio() As CCondominio
		Dim wColl As CPerCollection

		wColl = GetCondomini()
		If wColl.Count = 1 Then
			GetCondominio = wColl.Element(0)
		Else
			GetCondominio = Nothing
		End If
	End Function

	''' <summary>
	''' Joins year names with ", ". When pNulloSePiùDiUno is True and there is more than one year,
	''' the result is "". With no years, the result is "" either way.
	''' </summary>
	Public Function GetRiferimentoEsercizi(pNulloSePiùDiUno As Boolean) As String
		Dim wEserciziColl As CPerCollection
		Dim wEsercizio As CEsercizio

		wEserciziColl = GetEsercizi()
		GetRiferimentoEsercizi = ""
		If wEserciziColl.Count = 1 OrElse pNulloSePiùDiUno = False Then
			For Each wEsercizio In wEserciziColl
				GetRiferimentoEsercizi = Txt_ConcatenaStringa(GetRiferimentoEsercizi, wEsercizio.Nome, ", ")
			Next
		End If
	End Function

	''' <summary>
	''' Same rule as GetRiferimentoEsercizi, applied to condominium codes.
	''' </summary>
	Public Function GetRiferimentoCondomini(pNulloSePiùDiUno As Boolean) As String
		Dim wCondominiColl As CPerCollection
		Dim wCondominio As CCondominio

		wCondominiColl = GetCondomini()
		GetRiferimentoCondomini = ""
		If wCondominiColl.Count = 1 OrElse pNulloSePiùDiUno = False Then
			For Each wCondominio In wCondominiColl
				GetRiferimentoCondomini = Txt_ConcatenaStringa(GetRiferimentoCondomini, wCondominio.Codice, ", ")
			Next
		End If
	End Function

	''' <summary>
	''' Builds "amount - condominium code - years - supplier - description". A missing condominium
	''' becomes "cond. n.d." and a missing supplier " forn. n.d."; the latter has no " - " in front.
	''' Years are asked for with True, so several years add no names.
	''' </summary>
	Public Sub CalcolaFornitoreConDescrizione(ByRef Sender As Object)
		Dim wFornitore As CAnagrafica
		Dim wCondominio As CCondominio
		Dim wVal As String

		wFornitore = GetFornitore()
		wCondominio = GetCondominio()

		wVal = FormattaValuta(Importo, True, 0, " ")

		If AssignedAndSet(wCondominio) Then
			wVal &= " - " & wCondominio.Codice
		Else
			wVal &= " - " & "cond. n.d."
		End If

		wVal = Txt_ConcatenaStringa(wVal, GetRiferimentoEsercizi(True), " - ")

		If AssignedAndSet(wFornitore) Then
			wVal &= " - " & wFornitore.RagioneSociale
		Else
			wVal &= " forn. n.d."
		End If

		wVal &= " - " & GetDescrizioneDaDisposizioni5060()

		Sender = wVal

	End Sub

	''' <summary>
	''' Id_Testa is not declared in this class, so it comes from the base; it points to the parent
	''' disposition that holds the flow, the sender and the account.
	''' </summary>
	Public Property LinkDisposizione() As CDisposizionePagamento
		Get
			LinkDisposizione = CType(CType(getCampo("Id_Testa"), CPerLinkField).LinkedElement, CDisposizionePagamento)
		End Get
		Set(value As CDisposizionePagamento)
			CType(getCampo("Id_Testa"), CPerLinkField).LinkedElement = value
		End Set
	End Property


	''' <summary>
	''' Reads and writes the cancelled record through Id_Annullato; RecuperaDati fills it for
	''' cancellation flows.
	''' </summary>
	Public Property LinkAnnullato() As CDisposizione10
		Get
			Return CType(CType(getCampo("Id_Annullato"), CPerLinkField).LinkedElement, CDisposizione10)
		End Get
		Set(value As CDisposizione10)
			CType(getCampo("Id_Annullato"), CPerLinkField).LinkedElement = value
		End Set
	End Property

	''' <summary>
	''' Text is built as this record's own base text, followed by each child type in a fixed order:
	''' 16, 17, 20, 30, 40, 50/60, 70. Each part ends with CRLF. Only the first record of each type
	''' is written, except 50/60 when that parameter is off. ContaRecord must count the same
	''' records.
	''' </summary>
	Public Overrides Function CreaTesto(Optional vEscludiUltimi As Integer = 0) As String
		Dim wColl As CPerDetails
		Dim wDisposizione As CDisposizioneBase

		CreaTesto = MyBase.CreaTesto + vbCrLf

		'****************************************************
		wColl = ElencoDettagli.TrovaDalNome("Disposizione 16")
		If wColl.Count > 0 Then
			wDisposizione = wColl.Element(0)
			CreaTesto &= wDisposizione.CreaTesto() & vbCrLf
		End If

		'****************************************************
		wColl = ElencoDettagli.TrovaDalNome("Disposizione 17")
		If wColl.Count > 0 Then
			wDisposizione = wColl.Element(0)
			CreaTesto &= wDisposizione.CreaTesto() & vbCrLf
		End If

		'****************************************************
		wColl = ElencoDettagli.TrovaDalNome("Disposizione 20")
		If wColl.Count > 0 Then
			wDisposizione = wColl.Element(0)
			CreaTesto &= wDisposizione.CreaTesto() & vbCrLf
		End If

		'****************************************************
		wColl = ElencoDettagli.TrovaDalNome("Disposizione 30")
		If wColl.Count > 0 Then
			wDisposizione = wColl.Element(0)
			CreaTesto &= wDisposizione.CreaTesto() & vbCrLf
		End If

		'****************************************************
		wColl = ElencoDettagli.TrovaDalNome("Disposizione 40")
		If wColl.Count > 0 Then
			wDisposizione = wColl.Element(0)
			CreaTesto &= wDisposizione.CreaTesto() & vbCrLf
		End If


		'****************************************************
		Dim wParametro As CParametroSistema

		wColl = ElencoDettagli.TrovaDalNome("Disposizione 50/60")
		If wColl.Count > 0 Then
			' A missing or true BON_LimitaLunghezzaCausale means only the first 50/60 record is
			' written. If that record starts with " 60" it is written as " 50", keeping the rest;
			' for example " 60ABC" becomes " 50ABC".
			wParametro = FunzioniFrameWorkMS.GetParametroProgramma("FlussiTelematici", "BON_LimitaLunghezzaCausale", False)
			If wParametro Is Nothing OrElse wParametro.ValoreBooleano = True Then
				Dim wDisposizione5060 As CDisposizione5060
				Dim wTesto As String

				wDisposizione5060 = wColl.Element(0)
				wTesto = wDisposizione5060.CreaTesto()
				If wTesto.ToLower.StartsWith(" 60") Then
					wTesto = " 50" & wTesto.Substring(3)
				End If
				CreaTesto &= wTesto & vbCrLf
			Else
				' With the limit off, every 50/60 record is written in collection order.
				For Each wDisposizione In wColl
					CreaTesto &= wDisposizione.CreaTesto() & vbCrLf
				Next
			End If
		End If

		'****************************************************
		wColl = ElencoDettagli.TrovaDalNome("Disposizione 70")
		If wColl.Count > 0 Then
			wDisposizione = wColl.Element(0)
			CreaTesto &= wDisposizione.CreaTesto() & vbCrLf
		End If
	End Function

	''' <summary>
	''' The 50/60 texts are slices of one string cut at 90 characters, so they are joined with no
	''' separator to rebuild it.
	''' </summary>
	Public Function GetDescrizioneDaDisposizioni5060() As String
		Dim wDisposizione5060 As CDisposizione5060

		GetDescrizioneDaDisposizioni5060 = ""

		For Each wDisposizione5060 In Disposizioni5060()
			GetDescrizioneDaDisposizioni5060 = Txt_ConcatenaStringa(GetDescrizioneDaDisposizioni5060, wDisposizione5060.GetDescrizione(), "")
		Next
	End Function


	''' <summary>
	''' Adds text to the description stored in the 50/60 children and spreads it over them again.
	''' Record 0 must already exist, because it is read directly and later used as the template for
	''' new records.
	''' </summary>
	Public Sub AggiornaDescrizione(pTestoDaAggiungere As String)
		Dim wNumDaCreare As Integer
		Dim wDisposizione5060 As CDisposizione5060
		Dim wDisp5060tmp As CDisposizione5060
		Dim I As Integer
		Dim wTesto As String
		Dim wTipoRecord As String

		wDisposizione5060 = Disposizioni5060()(0)
		' CRLF in the added text becomes a space, and the existing text and the new part are
		' joined with ", " and trimmed, so the length test below uses the final text.
		wTesto = Txt_ConcatenaStringa(GetDescrizioneDaDisposizioni5060(), pTestoDaAggiungere.Replace(vbCrLf, " "), ", ").Trim
		wTipoRecord = "50"
		If wTesto.Length > 90 Then
			wTipoRecord = "60"
		End If
		' Text up to 90 characters fits in one record. Every record after the first is
		' invalidated, starting from the last, and the first receives the whole text as type 50.
		If wTipoRecord = 50 Then
			'è sicuramente un 50
			For I = Disposizioni5060().Count - 1 To 1 Step -1
				Disposizioni5060().Invalida(I)
			Next
			wDisposizione5060.TipoRecord = wTipoRecord
			wDisposizione5060.AssegnaTesto(wTesto)
		Else
			' The type is set on record 0 before cloning, so every clone made below also carries
			' type 60.
			wDisposizione5060.TipoRecord = wTipoRecord
			'parte o tutto da 60
			wNumDaCreare = (wTesto.Length - 1) \ 90 + 1
			If wNumDaCreare > 5 Then wNumDaCreare = 5

			' Extra records are invalidated from the end backwards; missing ones are cloned from
			' record 0 and added.
			If Disposizioni5060().Count > wNumDaCreare Then
				For I = Disposizioni5060().Count - 1 To wNumDaCreare Step -1
					Disposizioni5060().Invalida(I)
				Next
			ElseIf Disposizioni5060().Count < wNumDaCreare Then
				For I = 0 To (wNumDaCreare - Disposizioni5060().Count) - 1
					wDisp5060tmp = New CDisposizione5060()
					wDisposizione5060.Clona(False, wDisp5060tmp)
					Disposizioni5060().AggiungiNuovo(wDisp5060tmp)
				Next
			End If
			For I = 0 To Disposizioni5060().Count - 1
				CType(Disposizioni5060(I), CDisposizione5060).AssegnaTesto(SubStringSenzaErrore(wTesto, 90 * I, 90))
			Next
		End If
	End Sub

	''' <summary>
	''' Moves a date so that it lies at least BON_GiorniScadenza days after today, then passes it to
	''' DATA_TrovaNonFestiva. For example, with 2 days: today becomes today+2, a date 3 days in the
	''' past becomes today+2, and a date 5 days ahead stays as it is.
	''' </summary>
	Public Function GetPrimaDataEsecuzioneDisponibile(pDataDaControllare As Date) As Date
		Dim wParam As CParametroSistema
		Dim wGiorniTraSend As Integer
		Dim wGiorniDiffAttuali As Integer

		wParam = FunzioniFrameWorkMS.GetParametroProgramma("FlussiTelematici", "BON_GiorniScadenza", True)
		wGiorniTraSend = wParam.ValoreNumerico

		wGiorniDiffAttuali = DateDiff(DateInterval.Day, Today, pDataDaControllare)
		If wGiorniDiffAttuali < wGiorniTraSend Then
			pDataDaControllare = pDataDaControllare.AddDays(wGiorniTraSend - wGiorniDiffAttuali)
		End If

		Return DATA_TrovaNonFestiva(pDataDaControllare, True)

	End Function


	Public Overrides Function RecuperaDati(vNumeroProgressivo As Integer, vElement As CPerElement, vFattura As CFattura, Optional vValue As Object = Nothing) As Boolean
		Dim wColl As CPerDetails
		Dim wDisposizione As CDisposizioneBase

		' The payment is linked first, because every step below reads LinkPagamento.
		LinkPagamento = vElement

		' For a "CANC" flow, the record being cancelled is referenced by the id the payment
		' returns. Its Data_Annullamento is set to today in memory only; Persisti then writes that
		' field.
		If LinkDisposizione.LinkFlusso.LinkTipo.Valore = "CANC" Then
			Dim wLink As New CDisposizione10

			wLink.SetId(LinkPagamento.GetIdDisposizione10)
			wLink.getCampo("Data_Annullamento").AsDateTime = Today
			LinkAnnullato = wLink
		End If


		' The execution date comes from the payment's due date, moved forward by
		' GetPrimaDataEsecuzioneDisponibile.
		DataEsecuzione = GetPrimaDataEsecuzioneDisponibile(LinkPagamento.DataScadenza)

		Causale = "48000"

		' The stored amount is always unsigned and the sign goes to Segno; an amount of 0 is
		' stored with "-".
		Importo = Math.Abs(LinkPagamento.Importo)
		Segno = IIf(LinkPagamento.Importo > 0, "+", "-")

		NumeroProgressivo = vNumeroProgressivo

		' The ordering bank's ABI is filled with "0" up to 5 characters. The receiving bank data
		' comes from the invoice's current account, not from the payment.
		CodiceBancaOrd = Txt_Fill(LinkPagamento.LinkContoEsercizio.LinkContoCondominio.LinkConto.LinkFiliale.LinkBanca.ABI, "0", 5, True, True)
		CabOrd = LinkPagamento.LinkContoEsercizio.LinkContoCondominio.LinkConto.LinkFiliale.CAB
		ContoOrd = LinkPagamento.LinkContoEsercizio.LinkContoCondominio.LinkConto.Numero

		CodiceBancaDest = vFattura.LinkContoCorrente.LinkConto.LinkFiliale.LinkBanca.ABI
		CabDest = vFattura.LinkContoCorrente.LinkConto.LinkFiliale.CAB
		ContoDest = vFattura.LinkContoCorrente.LinkConto.Numero
		CodiceAzienda = LinkDisposizione.Mittente

		'****************************************************
		wColl = ElencoDettagli.TrovaDalNome("Disposizione 16")
		If wColl.Count = 0 Then
			wDisposizione = wColl.AggiungiNuovo()
		Else
			wDisposizione = wColl.Element(0)
		End If
		wDisposizione.RecuperaDati(NumeroProgressivo, LinkPagamento, vFattura)

		'****************************************************
		wColl = ElencoDettagli.TrovaDalNome("Disposizione 17")
		If wColl.Count = 0 Then
			wDisposizione = wColl.AggiungiNuovo()
		Else
			wDisposizione = wColl.Element(0)
		End If
		wDisposizione.RecuperaDati(NumeroProgressivo, LinkPagamento, vFattura)

		'****************************************************
		wColl = ElencoDettagli.TrovaDalNome("Disposizione 20")
		If wColl.Count = 0 Then
			wDisposizione = wColl.AggiungiNuovo()
		Else
			wDisposizione = wColl.Element(0)
		End If
		wDisposizione.RecuperaDati(NumeroProgressivo, LinkPagamento, vFattura)

		'****************************************************
		wColl = ElencoDettagli.TrovaDalNome("Disposizione 30")
		If wColl.Count = 0 Then
			wDisposizione = wColl.AggiungiNuovo()
		Else
			wDisposizione = wColl.Element(0)
		End If
		wDisposizione.RecuperaDati(NumeroProgressivo, LinkPagamento, vFattura)

		'****************************************************
		wColl = ElencoDettagli.TrovaDalNome("Disposizione 40")
		If wColl.Count = 0 Then
			wDisposizione = wColl.AggiungiNuovo()
		Else
			wDisposizione = wColl.Element(0)
		End If
		wDisposizione.RecuperaDati(NumeroProgressivo, LinkPagamento, vFattura)

		'****************************************************
		wColl = ElencoDettagli.TrovaDalNome("Disposizione 50/60")
		If wColl.Count = 0 Then
			wDisposizione = wColl.AggiungiNuovo()
		Else
			wDisposizione = wColl.Element(0)
		End If
		wDisposizione.RecuperaDati(NumeroProgressivo, LinkPagamento, vFattura)

		'****************************************************
		wColl = ElencoDettagli.TrovaDalNome("Disposizione 70")
		If wColl.Count = 0 Then
			wDisposizione = wColl.AggiungiNuovo()
		Else
			wDisposizione = wColl.Element(0)
		End If
		wDisposizione.RecuperaDati(NumeroProgressivo, LinkPagamento, vFattura)

		Return True
	End Function

	''' <summary>
	''' Counts this record as 1, then adds the children. For 50/60 it follows the same parameter as
	''' CreaTesto: 1 when the limit is on or the parameter is missing, otherwise the real count. The
	''' two methods must stay in line.
	''' </summary>
	Public Function ContaRecord() As Integer
		Dim wColl As CPerDetails

		ContaRecord = 1

		wColl = ElencoDettagli.TrovaDalNome("Disposizione 16")
		ContaRecord += wColl.Count

		wColl = ElencoDettagli.TrovaDalNome("Disposizione 17")
		ContaRecord += wColl.Count

		wColl = ElencoDettagli.TrovaDalNome("Disposizione 20")
		ContaRecord += wColl.Count

		wColl = ElencoDettagli.TrovaDalNome("Disposizione 30")
		ContaRecord += wColl.Count

		wColl = ElencoDettagli.TrovaDalNome("Disposizione 40")
		ContaRecord += wColl.Count

		Dim wParametro As CParametroSistema
		wParametro = FunzioniFrameWorkMS.GetParametroProgramma("FlussiTelematici", "BON_LimitaLunghezzaCausale", False)
		If wParametro Is Nothing OrElse wParametro.ValoreBooleano = True Then
			ContaRecord += 1
		Else
			wColl = ElencoDettagli.TrovaDalNome("Disposizione 50/60")
			ContaRecord += wColl.Count
		End If

		wColl = ElencoDettagli.TrovaDalNome("Disposizione 70")
		ContaRecord += wColl.Count

	End Function


	''' <summary>
	''' If a record to cancel is linked with a positive Id, its Data_Annullamento field is written
	''' before this record is persisted.
	''' </summary>
	Public Overrides Function Persisti(vAncheFigli As Boolean, vLog As Boolean, Optional vNoTrans As Boolean = False, Optional vSender As Object = Nothing, Optional vOptimisticLock As Boolean = False, Optional vRefreshControls As Boolean = True, Optional pCaricaCache As Boolean = True) As SqlRisultato
		If LinkAnnullato.Id > 0 Then
			LinkAnnullato.getCampo("Data_Annullamento").SelfUpdate(False)
		End If
		Return MyBase.Persisti(vAncheFigli, vLog, vNoTrans, vSender, vOptimisticLock, vRefreshControls, pCaricaCache)
	End Function

	''' <summary>
	''' Registers each child collection, joined on its Id_Testa equal to this record's Id. Each
	''' label must match the strings passed to TrovaDalNome and CaricaDalNome elsewhere in the
	''' class. The 50/60 entry uses 1, 0 where the other entries use 1, 1.
	''' </summary>
	Public Overrides Sub DoLoadDetails(vSender As Object)
		MyBase.DoLoadDetails(vSender)

		Dim wColl As CPerCollDetails
		Dim wListaJoin As CPerListaJoins

		wColl = CType(vSender, CPerCollDetails)

		'****************************************************
		wListaJoin = New CPerListaJoins
		wListaJoin.Add(New CPerJoin("Id_Testa", getCampo("Id")))
		wColl.AggiungiDettagli(1, 1, GetType(CDisposizione16), wListaJoin, "Disposizione 16")

		'****************************************************
		wListaJoin = New CPerListaJoins
		wListaJoin.Add(New CPerJoin("Id_Testa", getCampo("Id")))
		wColl.AggiungiDettagli(1, 1, GetType(CDisposizione17pagamento), wListaJoin, "Disposizione 17")

		'****************************************************
		wListaJoin = New CPerListaJoins
		wListaJoin.Add(New CPerJoin("Id_Testa", getCampo("Id")))
		wColl.AggiungiDettagli(1, 1, GetType(CDisposizione20pagamento), wListaJoin, "Disposizione 20")

		'****************************************************
		wListaJoin = New CPerListaJoins
		wListaJoin.Add(New CPerJoin("Id_Testa", getCampo("Id")))
		wColl.AggiungiDettagli(1, 1, GetType(CDisposizione30), wListaJoin, "Disposizione 30")

		'****************************************************
		wListaJoin = New CPerListaJoins
		wListaJoin.Add(New CPerJoin("Id_Testa", getCampo("Id")))
		wColl.AggiungiDettagli(1, 1, GetType(CDisposizione40), wListaJoin, "Disposizione 40")

		'****************************************************
		wListaJoin = New CPerListaJoins
		wListaJoin.Add(New CPerJoin("Id_Testa", getCampo("Id")))
		wColl.AggiungiDettagli(1, 0, GetType(CDisposizione5060), wListaJoin, "Disposizione 50/60")

		'****************************************************
		wListaJoin = New CPerListaJoins
		wListaJoin.Add(New CPerJoin("Id_Testa", getCampo("Id")))
		wColl.AggiungiDettagli(1, 1, GetType(CDisposizione70), wListaJoin, "Disposizione 70")

	End Sub


	''' <summary>
	''' The properties below read and write persistent fields by name, so renaming a field in the
	''' constructor means changing the matching string here too.
	''' </summary>
	Public Property DataEsecuzione() As Date
		Get
			DataEsecuzione = getCampo("Data_Esecuzione").AsDateTime
		End Get
		Set(value As Date)
			getCampo("Data_Esecuzione").AsDateTime = value
		End Set
	End Property

	Public Property DataAnnullamento() As Date
		Get
			DataAnnullamento = getCampo("Data_Annullamento").AsDateTime
		End Get
		Set(value As Date)
			getCampo("Data_Annullamento").AsDateTime = value
		End Set
	End Property


	Public Property DataValuta() As Date
		Get
			DataValuta = getCampo("Data_Valuta").AsDateTime
		End Get
		Set(value As Date)
			getCampo("Data_Valuta").AsDateTime = value
		End Set
	End Property


	Public Property Causale() As String
		Get
			Causale = getCampo("Causale").AsString
		End Get
		Set(value As String)
			getCampo("Causale").AsString = value
		End Set
	End Property

	Public Property Segno() As String
		Get
			Segno = getCampo("Segno").AsString
		End Get
		Set(value As String)
			getCampo("Segno").AsString = value
		End Set
	End Property

	Public Property Importo() As Double
		Get
			Importo = getCampo("Importo").AsDouble
		End Get
		Set(value As Double)
			getCampo("Importo").AsDouble = value
		End Set
	End Property

	Public Property CodiceBancaOrd() As String
		Get
			CodiceBancaOrd = getCampo("Codice_Banca_Ord").AsString
		End Get
		Set(value As String)
			getCampo("Codice_Banca_Ord").AsString = value
		End Set
	End Property

	Public Property CabOrd() As String
		Get
			CabOrd = getCampo("CAB_Ord").AsString
		End Get
		Set(value As String)
			getCampo("CAB_Ord").AsString = value
		End Set
	End Property

	Public Property ContoOrd() As String
		Get
			ContoOrd = getCampo("Conto_Ord").AsString
		End Get
		Set(value As String)
			getCampo("Conto_Ord").AsString = value
		End Set
	End Property

	Public Property CodiceBancaDest() As String
		Get
			CodiceBancaDest = getCampo("Codice_Banca_Dest").AsString
		End Get
		Set(value As String)
			getCampo("Codice_Banca_Dest").AsString = value
		End Set
	End Property

	Public Property CabDest() As String
		Get
			CabDest = getCampo("CAB_dest").AsString
		End Get
		Set(value As String)
			getCampo("CAB_dest").AsString = value
		End Set
	End Property

	Public Property ContoDest() As String
		Get
			ContoDest = getCampo("Conto_Dest").AsString
		End Get
		Set(value As String)
			getCampo("Conto_Dest").AsString = value
		End Set
	End Property

	Public Property CodiceAzienda() As String
		Get
			CodiceAzienda = getCampo("Codice_Azienda").AsString
		End Get
		Set(value As String)
			getCampo("Codice_Azienda").AsString = value
		End Set
	End Property

	Public Property TipoCodice() As String
		Get
			TipoCodice = getCampo("Tipo_Codice").AsString
		End Get
		Set(value As String)
			getCampo("Tipo_Codice").AsString = value
		End Set
	End Property

	Public Property CodiceClienteDest() As String
		Get
			CodiceClienteDest = getCampo("Codice_Cliente_Dest").AsString
		End Get
		Set(value As String)
			getCampo("Codice_Cliente_Dest").AsString = value
		End Set
	End Property

	''' <summary>
	''' Reads and writes the main payment through Id_Pagamento; GetPagamenti adds this payment in
	''' front of the merged ones.
	''' </summary>
	Public Property LinkPagamento() As CRegistrazioneContabile_Pagamento
		Get
			Return CType(CType(getCampo("Id_Pagamento"), CPerLinkField).LinkedElement, CRegistrazioneContabile_Pagamento)
		End Get
		Set(value As CRegistrazioneContabile_Pagamento)
			CType(getCampo("Id_Pagamento"), CPerLinkField).LinkedElement = value
		End Set
	End Property

	Public Property Modalita() As String
		Get
			Modalita = getCampo("Modalita").AsString
		End Get
		Set(value As String)
			getCampo("Modalita").AsString = value
		End Set
	End Property


	Public Property CodiceDivisa() As String
		Get
			CodiceDivisa = getCampo("Codice_Divisa").AsString
		End Get
		Set(value As String)
			getCampo("Codice_Divisa").AsString = value
		End Set
	End Property

	''' <summary>
	''' Appends one CdtTrfTxInf element under vElement. Its namespace depends on the SEPA_Marzo24
	''' flag. InstrId is vNum and EndToEndId is this record's Id. The method returns True on every
	''' path through this code.
	''' </summary>
	Public Function CreaTestoXML(vDoc As Xml.XmlDocument, vNum As Integer, vElement As Xml.XmlElement) As Boolean
		Dim wNode1, wNode2, wNode3, wNode4 As Xml.XmlNode
		Dim wAttr As Xml.XmlAttribute
		Dim wValore As String
		Dim wDisp3 As CDisposizione30
		Dim wFornitore As CAnagrafica
		Dim wIndirizzo As CIndirizzo


		CreaTestoXML = True

		wNode4 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "CdtTrfTxInf", "")
		vElement.AppendChild(wNode4)

		wAttr = vDoc.CreateAttribute("xmlns")
		If GlobParametriComuniProgramma.SEPA_Marzo24 Then
			wAttr.Value = "urn:CBI:xsd:CBIPaymentRequest.00.04.01"
		Else
			wAttr.Value = "urn:CBI:xsd:CBIPaymentRequest.00.04.00"
		End If
		wNode4.Attributes.Append(wAttr)

		wNode2 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "PmtId", "")
		wNode4.AppendChild(wNode2)
		wNode3 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "InstrId", "")
		wNode2.AppendChild(wNode3)
		wNode3.AppendChild(vDoc.CreateTextNode(vNum))

		wNode3 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "EndToEndId", "")
		wNode2.AppendChild(wNode3)
		wNode3.AppendChild(vDoc.CreateTextNode(Id))

		wNode1 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "PmtTpInf", "")
		wNode4.AppendChild(wNode1)
		Dim wNode30 As Xml.XmlNode
		wNode2 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "CtgyPurp", "")
		wNode1.AppendChild(wNode2)
		wNode30 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "Cd", "")
		wNode2.AppendChild(wNode30)
		' The category purpose code is always written as "SUPP".
		wNode30.AppendChild(vDoc.CreateTextNode("SUPP"))

		wNode1 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "Amt", "")
		wNode4.AppendChild(wNode1)
		wNode2 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "InstdAmt", "")
		wNode1.AppendChild(wNode2)

		wNode2.Attributes.Append(vDoc.CreateAttribute("Ccy"))
		wNode2.Attributes(0).Value = "EUR"

		' CStr follows the current culture, so a comma decimal separator is turned into a dot; for
		' example "1234,5" becomes "1234.5". The currency attribute is always EUR.
		wValore = CStr(Me.Importo).Replace(",", ".")
		wNode2.AppendChild(vDoc.CreateTextNode(wValore))

		wNode1 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "Cdtr", "")
		wNode4.AppendChild(wNode1)
		wNode2 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "Nm", "")
		wNode1.AppendChild(wNode2)
		' The creditor name comes from the first 30 record and is normalized to at most 70
		' characters; at least one 30 record has to exist.
		wDisp3 = Disposizioni30(0)
		wNode2.AppendChild(vDoc.CreateTextNode(LinkDisposizione.Sepa_NormalizzaTesto(wDisp3.getNominativoCreditore(), 70)))

		'fornitore
		wFornitore = GetFornitore()
		wIndirizzo = Nothing
		' The postal address is written only when exactly one supplier is found and its residence
		' address has a street. Postcode, town, province and country are each added only when not
		' empty.
		If Assigned(wFornitore) Then wIndirizzo = CType(wFornitore.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Residenza), CIndirizzo)
		With wIndirizzo
			If Assigned(wIndirizzo) AndAlso wIndirizzo.Indirizzo <> "" Then
				wNode2 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "PstlAdr", "")
				wNode1.AppendChild(wNode2)

				' AdrTp is written only when SEPA_Marzo24 is off.
				If GlobParametriComuniProgramma.SEPA_Marzo24 = False Then
					wNode3 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "AdrTp", "")
					wNode2.AppendChild(wNode3)
					wNode3.AppendChild(vDoc.CreateTextNode("ADDR"))
				End If

				wNode3 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "StrtNm", "")
				wNode2.AppendChild(wNode3)
				wNode3.AppendChild(vDoc.CreateTextNode(LinkDisposizione.Sepa_NormalizzaTesto(.Indirizzo & " " & .NumeroCivico, 70)))

				If .CAP <> "" Then
					wNode3 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "PstCd", "")
					wNode2.AppendChild(wNode3)
					wNode3.AppendChild(vDoc.CreateTextNode(.CAP))
				End If

				If .Comune <> "" Then
					wNode3 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "TwnNm", "")
					wNode2.AppendChild(wNode3)
					wNode3.AppendChild(vDoc.CreateTextNode(LinkDisposizione.Sepa_NormalizzaTesto(.Comune, 35)))
				End If

				If .Provincia <> "" Then
					wNode3 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "CtrySubDvsn", "")
					wNode2.AppendChild(wNode3)
					wNode3.AppendChild(vDoc.CreateTextNode(LinkDisposizione.Sepa_NormalizzaTesto(.Provincia, 35)))
				End If
				If .CodiceNazione <> "" Then
					wNode3 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "Ctry", "")
					wNode2.AppendChild(wNode3)
					wNode3.AppendChild(vDoc.CreateTextNode(LinkDisposizione.Sepa_NormalizzaTesto(.CodiceNazione, 2)))
				End If
			End If
		End With

		wNode1 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "CdtrAcct", "")
		wNode4.AppendChild(wNode1)
		wNode2 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "Id", "")
		wNode1.AppendChild(wNode2)
		wNode3 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "IBAN", "")
		wNode2.AppendChild(wNode3)
		' The creditor IBAN comes from the first 17 child record.
		wNode3.AppendChild(vDoc.CreateTextNode(CalcolaIbanCreditore()))

		wNode1 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "RmtInf", "")
		wNode4.AppendChild(wNode1)
		wNode2 = vDoc.CreateNode(Xml.XmlNodeType.Element, "", "Ustrd", "")
		wNode1.AppendChild(wNode2)
		' The remittance text is the 50/60 description, cut to 140 characters and then normalized
		' to the same limit.
		wValore = GetDescrizioneDaDisposizioni5060()
		wValore = Txt_Tronca(wValore, 140)
		wNode2.AppendChild(vDoc.CreateTextNode(LinkDisposizione.Sepa_NormalizzaTesto(wValore, 140)))

	End Function

	''' <summary>
	''' Reads index 0 directly, so at least one 17 record has to be loaded.
	''' </summary>
	Public Function CalcolaIbanCreditore() As String
		Dim wDisp17 As CDisposizione17pagamento

		wDisp17 = Disposizioni17(0)
		CalcolaIbanCreditore = wDisp17.CalcolaIbanCreditore

	End Function

	''' <summary>
	''' Follows the main payment's chain to the ordering account and returns its IBAN from
	''' GetIBANPulito.
	''' </summary>
	Public Function CalcolaIbanDebitore() As String
		CalcolaIbanDebitore = LinkPagamento.LinkContoEsercizio.LinkContoCondominio.LinkConto.GetIBANPulito
	End Function

	''' <summary>
	''' CaricaDalNome receives this field and fills it from the detail named "Disposizione 30"; the
	''' same field is returned each time. The 20, 40, 50/60 and 17 pairs below work the same way.
	''' </summary>
	Private fCollDisposizione30 As CPerDetails
	Public ReadOnly Property Disposizioni30() As CPerCollection
		Get
			Return GetDisposizioni30()
		End Get
	End Property

	Public Function GetDisposizioni30() As CPerDetails
		ElencoDettagli.CaricaDalNome(fCollDisposizione30, "Disposizione 30")
		Return fCollDisposizione30
	End Function


	Private fCollDisposizione20 As CPerDetails
	Public ReadOnly Property Disposizioni20() As CPerCollection
		Get
			Return GetDisposizioni20()
		End Get
	End Property

	Public Function GetDisposizioni20() As CPerDetails
		ElencoDettagli.CaricaDalNome(fCollDisposizione20, "Disposizione 20")
		Return fCollDisposizione20
	End Function


	Private fCollDisposizione40 As CPerDetails
	Public ReadOnly Property Disposizioni40() As CPerCollection
		Get
			Return GetDisposizioni40()
		End Get
	End Property

	Public Function GetDisposizioni40() As CPerDetails
		ElencoDettagli.CaricaDalNome(fCollDisposizione40, "Disposizione 40")
		Return fCollDisposizione40
	End Function


	Private fCollDisposizione5060 As CPerDetails
	''' <summary>
	''' The 50/60 collection is exposed only through this function, and each call goes through
	''' CaricaDalNome again, which AggiornaDescrizione does many times per run.
	''' </summary>
	Public Function Disposizioni5060() As CPerDetails
		ElencoDettagli.CaricaDalNome(fCollDisposizione5060, "Disposizione 50/60")
		Return fCollDisposizione5060
	End Function


	Private fCollDisposizione17 As CPerDetails
	Public ReadOnly Property Disposizioni17() As CPerCollection
		Get
			Return GetDisposizioni17()
		End Get
	End Property

	Public Function GetDisposizioni17() As CPerDetails
		ElencoDettagli.CaricaDalNome(fCollDisposizione17, "Disposizione 17")
		Return fCollDisposizione17
	End Function

End Class
