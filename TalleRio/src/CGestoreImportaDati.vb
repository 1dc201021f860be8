''' <summary>
''' Provides the shared machinery for importing condominium data from an external source into the
''' local archive; subclasses supply the actual import by overriding ImportaDatiSpecifici and, where
''' needed, the GetEsercizio, tag and lookup hooks. ImportaDati clears the shared LOG, runs the
''' specific import with the main form disabled, and then shows every message collected. During the
''' import, the Get* lookups resolve rows to archive objects, the Completa* methods fill defaults
''' before saving, and the Crea* methods build new objects. Imported objects carry a tag of the form
''' prefix=identifier plus closing mark in SysUtils, so a later run can find them again through
''' GetOggettoImportato. Catalogue entries are loaded lazily and cached per instance, and every
''' problem is reported as a CMessaggio in LOG under the caller's group name instead of being
''' thrown.
''' </summary>
Public Class CGestoreImportaDati
    Inherits CVirtualElement


    ''' <summary>
    ''' Registers the three persisted fields behind LinkCondominio, LinkEsercizio and Origine; the
    ''' properties below read them through getCampo by these exact names, so renaming a field here
    ''' breaks them. Origine starts as Non_Definito until a subclass or caller sets it.
    ''' </summary>
    Public Sub New()
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "", 0, True, False, 0)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Esercizio", PerFieldType.ftInteger, GetType(CEsercizio), "", 0, True, False, 0)
        ElencoCampi.CreaEAggiungiCampo("Origine", PerFieldType.ftInteger, 0, False, True, eImportazioneDati_Origine.Non_Definito)
    End Sub

    ''' <summary>
    ''' Shadows the base member and exposes the condominium held by the Id_Condominio link field;
    ''' MostraLog passes it to the log form together with LinkEsercizio.
    ''' </summary>
    Public Shadows Property LinkCondominio() As CCondominio
        Get
            ' The cast to CPerLinkField relies on the constructor having created Id_Condominio
            ' with CreaEAggiungiCampoLinker; a plain field would make this cast fail.
            Return CType(CType(getCampo("Id_Condominio"), CPerLinkField).LinkedElement, CCondominio)
        End Get
        Set(ByVal value As CCondominio)
            CType(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property
    ''' <summary>
    ''' Same pattern as LinkCondominio, backed by the Id_Esercizio link field registered in the
    ''' constructor.
    ''' </summary>
    Public Shadows Property LinkEsercizio() As CEsercizio
        Get
            Return CType(CType(getCampo("Id_Esercizio"), CPerLinkField).LinkedElement, CEsercizio)
        End Get
        Set(ByVal value As CEsercizio)
            CType(getCampo("Id_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Splits a single address line into street and house number; CompletaIndirizzo calls it only
    ''' when the civic number is still empty. Both outputs come back upper-cased because the match
    ''' runs on indirizzo.ToUpper. Example: "via roma, 12/a" gives street "VIA ROMA" and civic
    ''' "12/A"; "via roma n. 5" gives "VIA ROMA" and "5"; "via roma 12-14" gives "VIA ROMA" and
    ''' "12-14".
    ''' </summary>
    Public Sub ElaboraViaCivico(ByVal indirizzo As String, ByRef pViaRestituita As String, ByRef pCivicoRestituito As String)
        'Se la stringa è composta in questo modo:
        ' - stringa (una o più parole)
        ' - possibilità di avere dopo la stringa spazi e una virgola, 
        '   trattino, N. o uno spazio vuoto
        ' - possibilità di avere dopo uno spazio, una sola parola o un numero
        '   di n caratteri e se la stringa è un numero, potrebbero seguire 
        '   una sola lettera, oppure un slash e un numero o una o più lettere
        ' - possibilità di avere dopo uno spazio, o senza, un trattino e due numeri

        Dim oReg As New System.Text.RegularExpressions.Regex("^(.*?)\s*(,|-|N\.)?\s*([0-9]+[A-Za-z]?(/[A-Za-z0-9]+)?(-[0-9]+[A-Za-z]?)?)?\s*$")
        ' Group 1 is lazy, so it stops as soon as an optional separator and a trailing civic
        ' pattern can still reach the end of the string; with no digits at the end, group 3 stays
        ' empty and the whole text becomes the street.
        Dim oMatch As System.Text.RegularExpressions.Match = oReg.Match(indirizzo.ToUpper)
        ' Every part after group 1 is optional, so most single-line inputs match; the Else branch
        ' covers text that the pattern cannot consume, such as text containing a line break,
        ' because "." does not match a newline.
        If oMatch.Success Then
            pViaRestituita = oMatch.Groups(1).Value.Trim
            ' Group 3 is the whole civic, including any letter, "/" suffix or "-" range; groups 2,
            ' 4 and 5 are only building blocks and are discarded.
            pCivicoRestituito = oMatch.Groups(3).Value.Trim
        Else
            ' On a failed match the original text is returned unchanged and not upper-cased, and
            ' the civic is cleared.
            pViaRestituita = indirizzo
            pCivicoRestituito = ""
        End If
    End Sub

    ''' <summary>
    ''' Hook for subclasses; the base returns Nothing, so VerificaPresenzaContoBancaCassaEsercizio
    ''' always logs its warning and returns False unless a subclass overrides this overload.
    ''' </summary>
    Public Overridable Function GetEsercizio(ByVal pGruppoLog As String) As CEsercizio
        Return Nothing
    End Function
    ''' <summary>
    ''' Finds an exercise of the condominium by its short name ("Nome" field, trimmed). Only a
    ''' missing name sets pErrore; a name that matches nothing is just logged (when requested) and
    ''' the caller gets Nothing with pErrore untouched.
    ''' </summary>
    Public Overridable Function GetEsercizio(ByVal pRiferimentoRiga As String, ByRef pCondominio As CCondominio, ByVal pNomeBreve As String, ByVal pGruppoLog As String, ByVal pSegnalaErroreSeNonTrovato As Boolean, ByRef pErrore As Boolean) As CEsercizio
        Dim oEsercizio As CEsercizio = Nothing
        Dim oTesto As String, oMsg As CMessaggio

        If pNomeBreve = "" Then
            oTesto = "Nome breve esercizio mancante (" & pRiferimentoRiga & ")"
            oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, pGruppoLog)
            LOG.Add(oMsg)
            pErrore = True
        Else
            ' Unlike GetTabella, GetCapitolo and GetSottocapitolo, this lookup trims the incoming
            ' name before searching.
            oEsercizio = pCondominio.Esercizi.TrovaIlPrimoDalValoreDelCampo("Nome", pNomeBreve.Trim, False)
            If pSegnalaErroreSeNonTrovato AndAlso Not AssignedAndSet(oEsercizio) Then
                oTesto = "Esercizio " & pNomeBreve & " non trovato (" & pRiferimentoRiga & ")"
                oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, pGruppoLog)
                LOG.Add(oMsg)
            End If
        End If
        Return oEsercizio
    End Function
    ''' <summary>
    ''' Looks up a millesimal table of the exercise by its Codice. An empty code is always logged
    ''' and returns Nothing; a code with no match is logged only when pSegnalaErroreSeNonTrovato is
    ''' True. There is no error flag, so callers must test the result for Nothing.
    ''' </summary>
    Public Overridable Function GetTabella(ByVal pRiferimentoRiga As String, ByRef pEsercizio As CEsercizio, ByVal pCodice As String, ByVal pGruppoLog As String, ByVal pSegnalaErroreSeNonTrovato As Boolean) As CTabellaMillesimale
        Dim oTabella As CTabellaMillesimale = Nothing
        Dim oTesto As String, oMsg As CMessaggio

        If pCodice = "" Then
            oTesto = "Codice tabella mancante (" & pRiferimentoRiga & ")"
            oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, pGruppoLog)
            LOG.Add(oMsg)
        Else
            ' The code is passed as received, without Trim, so stray spaces from the source file
            ' make the lookup miss.
            oTabella = pEsercizio.TabelleMillesimali.TrovaIlPrimoDalValoreDelCampo("Codice", pCodice, False)
            If pSegnalaErroreSeNonTrovato AndAlso Not AssignedAndSet(oTabella) Then
                oTesto = "Tabella " & pCodice & " non trovata (" & pRiferimentoRiga & ")"
                oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, pGruppoLog)
                LOG.Add(oMsg)
            End If
        End If
        Return oTabella
    End Function
    ''' <summary>
    ''' Finds the millesimal row of a unit inside a table by matching the id_ui field to pUI.Id.
    ''' Both objects must be non-Nothing, because neither is checked before use.
    ''' </summary>
    Public Overridable Function GetMillesimoUI(ByVal pRiferimentoRiga As String, ByRef pTabella As CTabellaMillesimale, ByRef pUI As CUnitàImmobiliare, ByVal pGruppoLog As String, ByVal pSegnalaErroreSeNonTrovato As Boolean) As CMillesimiUI
        Dim oMillesimo As CMillesimiUI = Nothing
        Dim oTesto As String, oMsg As CMessaggio
        Dim oStr As String = ""

        'N.B.: le tabelle non devono essere legate ad un capitolo (vedere CSheetTabelleMillesimali.AggiungiTabella)
        oMillesimo = pTabella.Millesimi.TrovaIlPrimoDalValoreDelCampo("id_ui", pUI.Id, False)
        If pSegnalaErroreSeNonTrovato AndAlso Not AssignedAndSet(oMillesimo) Then
            ' CalcolaCodiceEdificioCodiceScalaInterno fills oStr through its argument with the
            ' unit's building/stair/internal reference, so the message names the unit in readable
            ' form instead of by Id.
            pUI.CalcolaCodiceEdificioCodiceScalaInterno(oStr)
            oTesto = "Tabella " & pTabella.Codice & " - unità " & oStr & " non trovata (" & pRiferimentoRiga & ")"
            oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, pGruppoLog)
            LOG.Add(oMsg)
        End If
        Return oMillesimo
    End Function
    ''' <summary>
    ''' Looks up a chapter of the exercise by Codice, with the same empty-code and not-found logging
    ''' rules as GetTabella.
    ''' </summary>
    Public Overridable Function GetCapitolo(ByVal pRiferimentoRiga As String, ByRef pEsercizio As CEsercizio, ByVal pCodice As String, ByVal pGruppoLog As String, ByVal pSegnalaErroreSeNonTrovato As Boolean) As CCapitolo
        Dim oCapitolo As CCapitolo = Nothing
        Dim oTesto As String, oMsg As CMessaggio

        If pCodice = "" Then
            oTesto = "Codice capitolo mancante (" & pRiferimentoRiga & ")"
            oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, pGruppoLog)
            LOG.Add(oMsg)
        Else
            ' Capitoli is read with False as its argument, the same form GetCapitoloIniziale uses.
            oCapitolo = pEsercizio.Capitoli(False).TrovaIlPrimoDalValoreDelCampo("Codice", pCodice, False)
            If pSegnalaErroreSeNonTrovato AndAlso Not AssignedAndSet(oCapitolo) Then
                oTesto = "Capitolo " & pCodice & " non trovato (" & pRiferimentoRiga & ")"
                oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, pGruppoLog)
                LOG.Add(oMsg)
            End If
        End If
        Return oCapitolo
    End Function
    ''' <summary>
    ''' Looks up a sub-chapter under the given chapter by Codice; an empty code is always logged, a
    ''' missing match only on request.
    ''' </summary>
    Public Overridable Function GetSottocapitolo(ByVal pRiferimentoRiga As String, ByRef pCapitolo As CCapitolo, ByVal pCodice As String, ByVal pGruppoLog As String, ByVal pSegnalaErroreSeNonTrovato As Boolean) As CSottocapitolo
        Dim oSottocapitolo As CSottocapitolo = Nothing
        Dim oTesto As String, oMsg As CMessaggio

        If pCodice = "" Then
            oTesto = "Codice sottocapitolo mancante (" & pRiferimentoRiga & ")"
            oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, pGruppoLog)
            LOG.Add(oMsg)
        Else
            oSottocapitolo = pCapitolo.Sottocapitoli.TrovaIlPrimoDalValoreDelCampo("Codice", pCodice, False)
            If pSegnalaErroreSeNonTrovato AndAlso Not AssignedAndSet(oSottocapitolo) Then
                oTesto = "Sottocapitolo " & pCodice & " non trovato (" & pRiferimentoRiga & ")"
                oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, pGruppoLog)
                LOG.Add(oMsg)
            End If
        End If
        Return oSottocapitolo
    End Function
    ''' <summary>
    ''' Finds a building of the condominium by its trimmed code. GetUI uses it as the first step,
    ''' and a Nothing result there stops the chain without setting the caller's error flag.
    ''' </summary>
    Public Overridable Function GetEdificio(ByVal pRiferimentoRiga As String, ByRef pCondominio As CCondominio, ByVal pCodiceEdificio As String, ByVal pGruppoLog As String, ByVal pSegnalaErroreSeNonTrovato As Boolean) As CEdificio
        Dim oEdificio As CEdificio = Nothing
        Dim oTesto As String, oMsg As CMessaggio

        If pCodiceEdificio = "" Then
            oTesto = "Codice edificio mancante (" & pRiferimentoRiga & ")"
            oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, pGruppoLog)
            LOG.Add(oMsg)
        Else
            oEdificio = pCondominio.Edifici.TrovaIlPrimoDalValoreDelCampo("Codice", pCodiceEdificio.Trim, False)
            If pSegnalaErroreSeNonTrovato AndAlso Not AssignedAndSet(oEdificio) Then
                oTesto = "Edificio " & pCodiceEdificio & " non trovato (" & pRiferimentoRiga & ")"
                oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, pGruppoLog)
                LOG.Add(oMsg)
            End If
        End If
        Return oEdificio
    End Function

    ''' <summary>
    ''' Returns the company name when one is given; otherwise it joins surname and name with a space
    ''' through Txt_ConcatenaStringa. Example: empty company, surname "COGNOME", name "NOME" gives
    ''' "COGNOME NOME". The result is trimmed in both branches.
    ''' </summary>
    Public Overridable Function CreaRagioneSociale(ByVal pRagioneSociale As String, ByVal pCognome As String, ByVal pNome As String) As String
        Dim oRagioneSociale As String
        If pRagioneSociale <> "" Then
            oRagioneSociale = pRagioneSociale.Trim
        Else
            oRagioneSociale = Txt_ConcatenaStringa(pCognome, pNome, " ")
            oRagioneSociale = oRagioneSociale.Trim
        End If
        Return oRagioneSociale
    End Function
    ''' <summary>
    ''' Tax code wins over VAT number: a non-empty pCF is returned trimmed, and only an empty one
    ''' falls back to the trimmed pPIVA.
    ''' </summary>
    Public Overridable Function CreaCF_PIVA(ByVal pCF As String, ByVal pPIVA As String) As String
        Dim oCF_PIVA As String
        If pCF <> "" Then
            oCF_PIVA = pCF.Trim
        Else
            oCF_PIVA = pPIVA.Trim
        End If
        Return oCF_PIVA
    End Function
    ''' <summary>
    ''' Searches the registry for a person or company by tax code/VAT, code and name, and returns
    ''' the first hit. pErrore is set only when both tax code/VAT and name are empty; a search with
    ''' no hit logs (on request) without setting it.
    ''' </summary>
    Public Overridable Function GetNominativo(ByVal pRiferimentoRiga As String, ByVal pCF_PIVA As String, ByVal pCodice As String, ByVal pRagioneSociale As String, ByVal pGruppoLog As String, ByVal pSegnalaErroreSeNonTrovato As Boolean, ByRef pErrore As Boolean) As CAnagrafica
        Dim oAnagrafica As CAnagrafica = Nothing
        Dim oTesto As String, oMsg As CMessaggio
        Dim oAnagrafiche As CAnagrafiche

        If pCF_PIVA = "" AndAlso pRagioneSociale = "" Then
            oTesto = "C.F. / P.IVA / Ragione sociale mancanti  (" & pRiferimentoRiga & ")"
            oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, pGruppoLog)
            LOG.Add(oMsg)
            pErrore = True
        Else
            ' The filter object is configured for an exact search (PerSomiglianza False) and with
            ' Attivi set to False; GetDettagli then runs the search, and the first detail in
            ' condominium ordering is taken when several match.
            oAnagrafiche = New CAnagrafiche
            oAnagrafiche.PerSomiglianza = False
            oAnagrafiche.Attivi = False
            ' pCF_PIVA, pCodice and pRagioneSociale are trimmed before use, so each must be
            ' non-Nothing; empty strings are fine.
            oAnagrafiche.CF_PIVA = pCF_PIVA.Trim
            oAnagrafiche.Codice = pCodice.Trim
            oAnagrafiche.Nominativo = pRagioneSociale.Trim
            If oAnagrafiche.GetDettagli(True, eTipoOrdinamento.eTO_Condominio).Count > 0 Then
                oAnagrafica = CType(oAnagrafiche.Dettagli(0), CAnagrafiche_Dettaglio).LinkAnagrafica
            ElseIf pSegnalaErroreSeNonTrovato AndAlso Not AssignedAndSet(oAnagrafica) Then
                oTesto = "Nominativo <c.f. / p.iva: " & pCF_PIVA & ", codice: " & pCodice & " - ragione sociale: " & pRagioneSociale & "> non trovato (" & pRiferimentoRiga & ")"
                oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, pGruppoLog)
                LOG.Add(oMsg)
            End If
        End If
        Return oAnagrafica
    End Function
    ''' <summary>
    ''' Looks up a stair within the given building by trimmed code; the second step of the GetUI
    ''' chain.
    ''' </summary>
    Public Overridable Function GetScala(ByVal pRiferimentoRiga As String, ByRef pEdificio As CEdificio, ByVal pCodiceScala As String, ByVal pGruppoLog As String, ByVal pSegnalaErroreSeNonTrovato As Boolean) As CScala
        Dim oScala As CScala = Nothing
        Dim oTesto As String, oMsg As CMessaggio

        If pCodiceScala = "" Then
            oTesto = "Codice scala mancante (" & pRiferimentoRiga & ")"
            oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, pGruppoLog)
            LOG.Add(oMsg)
        Else
            oScala = pEdificio.Scale.TrovaIlPrimoDalValoreDelCampo("Codice", pCodiceScala.Trim, False)
            If pSegnalaErroreSeNonTrovato AndAlso Not AssignedAndSet(oScala) Then
                oTesto = "Scala " & pCodiceScala & " non trovata (" & pRiferimentoRiga & ")"
                oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, pGruppoLog)
                LOG.Add(oMsg)
            End If
        End If
        Return oScala
    End Function
    ''' <summary>
    ''' Resolves a unit from building code, stair code and internal number by chaining GetEdificio,
    ''' GetScala and the scala-based GetUI overload. Each step runs only if the previous one found
    ''' something, and each logs its own missing or not-found messages. oErrore is set only by the
    ''' last step, when the internal number is empty.
    ''' </summary>
    Public Overridable Function GetUI(ByVal pRiferimentoRiga As String, ByRef pCondominio As CCondominio, ByVal pCodiceEdificio As String, ByVal pCodiceScala As String, ByVal pInterno As String, ByVal pGruppoLog As String, ByVal pSegnalaErroreSeNonTrovato As Boolean, ByRef oErrore As Boolean) As CUnitàImmobiliare
        Dim oUI As CUnitàImmobiliare = Nothing
        Dim oEdificio As CEdificio
        Dim oScala As CScala
        oEdificio = GetEdificio(pRiferimentoRiga, pCondominio, pCodiceEdificio, pGruppoLog, pSegnalaErroreSeNonTrovato)
        If oEdificio IsNot Nothing Then
            oScala = GetScala(pRiferimentoRiga, oEdificio, pCodiceScala, pGruppoLog, pSegnalaErroreSeNonTrovato)
            If oScala IsNot Nothing Then
                oUI = GetUI(pRiferimentoRiga, oScala, pInterno, pGruppoLog, pSegnalaErroreSeNonTrovato, oErrore)
            End If
        End If
        Return oUI
    End Function
    ''' <summary>
    ''' Finds a unit in the stair by its trimmed internal number. An empty internal number is logged
    ''' and sets oErrore; a missing match is logged only on request and leaves oErrore as it was.
    ''' </summary>
    Public Overridable Function GetUI(ByVal pRiferimentoRiga As String, ByRef pScala As CScala, ByVal pInterno As String, ByVal pGruppoLog As String, ByVal pSegnalaErroreSeNonTrovato As Boolean, ByRef oErrore As Boolean) As CUnitàImmobiliare
        Dim oUI As CUnitàImmobiliare = Nothing
        Dim oTesto As String, oMsg As CMessaggio

        If pInterno = "" Then
            oTesto = "Interno  mancante (" & pRiferimentoRiga & ")"
            oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, pGruppoLog)
            LOG.Add(oMsg)
            oErrore = True
        Else
            oUI = pScala.UnitàImmobiliari.TrovaIlPrimoDalValoreDelCampo("Interno", pInterno.Trim, False)
            If pSegnalaErroreSeNonTrovato AndAlso Not AssignedAndSet(oUI) Then
                oTesto = "Unità immobiliare " & pInterno & " non trovata (" & pRiferimentoRiga & ")"
                oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, pGruppoLog)
                LOG.Add(oMsg)
            End If
        End If
        Return oUI
    End Function
    ''' <summary>
    ''' Looks up a condominium by trimmed Codice in a collection the caller supplies, so the caller
    ''' decides which condominiums are candidates.
    ''' </summary>
    Public Overridable Function GetCondominio(ByVal pRiferimentoRiga As String, ByRef pCondomini As CPerCollection, ByVal pCodice As String, ByVal pGruppoLog As String, ByVal pSegnalaErroreSeNonTrovato As Boolean) As CCondominio
        Dim oCondominio As CCondominio = Nothing
        Dim oTesto As String, oMsg As CMessaggio

        If pCodice = "" Then
            oTesto = "Codice condominio mancante (" & pRiferimentoRiga & ")"
            oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, pGruppoLog)
            LOG.Add(oMsg)
        Else
            oCondominio = pCondomini.TrovaIlPrimoDalValoreDelCampo("Codice", pCodice.Trim, False)
            If pSegnalaErroreSeNonTrovato AndAlso Not AssignedAndSet(oCondominio) Then
                oTesto = "Condominio " & pCodice & " non trovato (" & pRiferimentoRiga & ")"
                oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, pGruppoLog)
                LOG.Add(oMsg)
            End If
        End If
        Return oCondominio
    End Function

    ''' <summary>
    ''' Checks that the exercise returned by the one-argument GetEsercizio has at least one bank,
    ''' post or cash account; otherwise it logs a red warning and returns False.
    ''' </summary>
    Public Function VerificaPresenzaContoBancaCassaEsercizio(ByVal pGruppoLog As String) As Boolean
        Dim ris As Boolean
        Dim oEsercizio As CEsercizio
        oEsercizio = GetEsercizio(pGruppoLog)
        ' AndAlso keeps GetContiCorrenti from running on a Nothing exercise, and a Nothing
        ' exercise falls to the warning branch as well.
        If AssignedAndSet(oEsercizio) AndAlso oEsercizio.GetContiCorrenti(False, Catalogo_GetBancaPostaCassa(True, True), False).Count > 0 Then
            ris = True
        Else
            Dim oMsg As CMessaggio
            oMsg = New CMessaggio(My.Resources.Lvw_WarningRed16, "Necessaria la presenza di una cassa o di un conto corrente", pGruppoLog)
            LOG.Add(oMsg)
            ris = False
        End If
        Return ris
    End Function
    ''' <summary>
    ''' Picks the account of the exercise to post to. First it looks for a bank/post/cash account
    ''' whose account description equals pNome, ignoring case. If none matches, it takes the
    ''' principal current account, and as a last resort the first entry of ContiEsercizio.
    ''' </summary>
    Public Function GetContoEsercizioBancaCassa_DaNome(ByRef pEsercizio As CEsercizio, ByVal pNome As String) As CPonteEsercizioConto
        Dim ris As CPonteEsercizioConto
        Dim oConti As CPerCollection
        Dim oPCC As CPonteEsercizioConto

        oConti = Catalogo_GetBancaPostaCassa(True, True)

        If pNome <> "" Then
            'Si cerca per nome, se inserito un nome, es.: "Conto BPM"
            For Each oPCC In pEsercizio.GetContiCorrenti(False, oConti, True)
                ' The match is on the description of the account linked through the
                ' condominium-account bridge, compared in lower case, so "Conto X" and "conto x"
                ' match.
                If oPCC.LinkContoCondominio.LinkConto.Descrizione.ToLower = pNome.ToLower Then
                    ris = oPCC
                    Return ris
                End If
            Next
        End If

        'Si cerca un principale, se non è stato trovato uno con il nome indicato
        '  oppure se il nome è mancante
        oPCC = pEsercizio.GetPonteContoCorrente(True, Catalogo_GetBancaPostaCassa(True, True), True, True, True)
        ' The final fallback indexes ContiEsercizio(0) without checking its count, so an exercise
        ' with no accounts at all is not handled by this method.
        If oPCC Is Nothing Then
            oPCC = pEsercizio.ContiEsercizio(0)
        End If
        ris = oPCC
        Return ris
    End Function

    ''' <summary>
    ''' Each m* catalogue field below caches one catalogue entry for the life of this instance; the
    ''' getter queries the global collection only while the cache is not set, so a missing entry is
    ''' queried again on every call.
    ''' </summary>
    Private mCatalogoFattura As CCatalogo
    Public ReadOnly Property GetCatalogoFattura() As CCatalogo
        Get
            If Not AssignedAndSet(mCatalogoFattura) Then
                ' The entry is the first one in the global TipiFattura collection whose Valore is
                ' "TD01"; CompletaFattura uses it for invoices whose total is not negative.
                mCatalogoFattura = MainDB.TrovaCollezioneGlobale("TipiFattura").
                                    TrovaIlPrimoDalValoreDelCampo("Valore", "TD01", False)
            End If
            Return mCatalogoFattura
        End Get
    End Property
    Private mCatalogoNotaCredito As CCatalogo
    Public ReadOnly Property GetCatalogoNotaCredito() As CCatalogo
        Get
            If Not AssignedAndSet(mCatalogoNotaCredito) Then
                ' The entry whose Valore is "TD04", used by CompletaFattura for documents with a
                ' negative total.
                mCatalogoNotaCredito = MainDB.TrovaCollezioneGlobale("TipiFattura").
                                        TrovaIlPrimoDalValoreDelCampo("Valore", "TD04", False)
            End If
            Return mCatalogoNotaCredito
        End Get
    End Property
    Private mCatalogoIncasso As CCatalogo
    ''' <summary>
    ''' Cached lookup in TipiRegistrazione by the incasso enum value; TrovaDalValoreDelCampo returns
    ''' a collection, and the first element is taken.
    ''' </summary>
    Public Function GetCatalogoIncasso() As CCatalogo
        If Not AssignedAndSet(mCatalogoIncasso) Then
            mCatalogoIncasso = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").
                                TrovaDalValoreDelCampo("Valore", eTipoRegistrazioneContabile.eTRC_Incasso)(0)
        End If
        Return mCatalogoIncasso
    End Function
    Private mCatalogoMovimento As CCatalogo
    ''' <summary>
    ''' Same caching pattern, matching the registration type whose Valore is "MOV".
    ''' </summary>
    Public Function GetCatalogoMovimento() As CCatalogo
        If Not AssignedAndSet(mCatalogoMovimento) Then
            mCatalogoMovimento = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").
                                                        TrovaDalValoreDelCampo("Valore", "MOV")(0)
        End If
        Return mCatalogoMovimento
    End Function
    Private mCatalogoFondo As CCatalogo
    ''' <summary>
    ''' Cached lookup in TipiBanca of the fondo bank type, taking the first element of the matches.
    ''' </summary>
    Public Function GetCatalogoFondo() As CCatalogo
        If Not AssignedAndSet(mCatalogoFondo) Then
            mCatalogoFondo = MainDB.TrovaCollezioneGlobale("TipiBanca").
                                TrovaDalValoreDelCampo("Valore", eTipoBanca.eTB_Fondo)(0)
        End If
        Return mCatalogoFondo
    End Function
    Private mCatalogoCassa As CCatalogo
    ''' <summary>
    ''' Cached lookup in TipiBanca of the cassa bank type, taking the first element of the matches.
    ''' </summary>
    Public Function GetCatalogoCassa() As CCatalogo
        If Not AssignedAndSet(mCatalogoCassa) Then
            mCatalogoCassa = MainDB.TrovaCollezioneGlobale("TipiBanca").
                                TrovaDalValoreDelCampo("Valore", eTipoBanca.eTB_Cassa)(0)
        End If
        Return mCatalogoCassa
    End Function
    Private mCatalogoConsuntivo As CCatalogo
    ''' <summary>
    ''' Cached lookup of the consuntivo registration type, taking the first element of the matches.
    ''' </summary>
    Public Function GetCatalogoConsuntivo() As CCatalogo
        If Not AssignedAndSet(mCatalogoConsuntivo) Then
            mCatalogoConsuntivo = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").
                                    TrovaDalValoreDelCampo("Valore", eTipoRegistrazioneContabile.eTRC_Consuntivo)(0)
        End If
        Return mCatalogoConsuntivo
    End Function
    Private mCatalogoMaschio As CCatalogo
    ''' <summary>
    ''' Cached gender catalogue entry for male, looked up in Catalogo_GetCollSesso by the eSesso
    ''' value.
    ''' </summary>
    Public Function GetCatalogoMaschio() As CCatalogo
        If Not AssignedAndSet(mCatalogoMaschio) Then
            mCatalogoMaschio = Catalogo_GetCollSesso().
                                 TrovaIlPrimoDalValoreDelCampo("Valore", eSesso.Maschio, False)
        End If
        Return mCatalogoMaschio
    End Function
    Private mCatalogoFemmina As CCatalogo
    ''' <summary>
    ''' Cached gender catalogue entry for female, same lookup as GetCatalogoMaschio.
    ''' </summary>
    Public Function GetCatalogoFemmina() As CCatalogo
        If Not AssignedAndSet(mCatalogoFemmina) Then
            mCatalogoFemmina = Catalogo_GetCollSesso().
                                TrovaIlPrimoDalValoreDelCampo("Valore", eSesso.Femmina, False)
        End If
        Return mCatalogoFemmina
    End Function

    'Serve per identificare nel DB gli oggetti importati
    Public Function GetTagImportazione(ByRef pEsercizio As CEsercizio, ByVal pIdentificativo As String, ByVal pGruppoLog As String) As String
        ' The identifier is prefixed with the condominium's tax code and the exercise Id, so equal
        ' row identifiers in different exercises or condominiums still give distinct tags.
        ' Example: tax code "CF", exercise Id 7 and identifier "R1" give the identifier "CF_7_R1"
        ' passed to the overload below.
        If AssignedAndSet(pEsercizio) Then
            Return GetTagImportazione(pEsercizio.LinkCondominio.CodiceFiscale & "_" & pEsercizio.Id & "_" & pIdentificativo, pGruppoLog)
        Else
            Dim oMsg As New CMessaggio(My.Resources.Lvw_Errore16, "Calcolo TAG importazione - esercizio nullo", pGruppoLog)
            LOG.Add(oMsg)
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Builds the canonical import tag: GetPrefissoTAG, "=", the identifier, then
    ''' GetChiusuraTagImportazione. With a prefix P and the default closing "^", identifier
    ''' "CF_7_R1" gives "P=CF_7_R1^". An empty identifier is logged and gives "", which
    ''' GetOggettoImportato treats as "nothing to find".
    ''' </summary>
    Public Function GetTagImportazione(ByVal pIdentificativo As String, ByVal pGruppoLog As String) As String
        If pIdentificativo <> "" Then
            Return GetPrefissoTAG() & "=" & pIdentificativo & GetChiusuraTagImportazione()
        Else
            Dim oMsg As New CMessaggio(My.Resources.Lvw_Errore16, "Calcolo TAG importazione", pGruppoLog)
            LOG.Add(oMsg)
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Creates and immediately persists a placeholder millesimal table in the exercise. The import
    ''' tag goes to SysUtils so the table can be found again, and the source row text goes to
    ''' TagVirtuale. On a failed save it logs and returns Nothing.
    ''' </summary>
    Public Function CreaTabellaFittizia(ByRef pEsercizio As CEsercizio, ByVal pCodice As String, ByVal pNome As String, ByVal pTAGImportazione As String, ByVal pTestoRiga As String, ByVal pGruppoLog As String) As CTabellaMillesimale
        Dim oElemento As New CTabellaMillesimale
        Dim oMsg As CMessaggio

        oElemento.LinkEsercizio = pEsercizio
        oElemento.Descrizione = pNome
        oElemento.Codice = pCodice
        oElemento.SysUtils = pTAGImportazione
        oElemento.TagVirtuale = pTestoRiga
        ' CompletaTabellaMillesimale runs before Persisti so the default table type and Codice
        ' (falling back to the description) are in place when the row is written.
        CompletaTabellaMillesimale(oElemento)
        If oElemento.Persisti = ErrorCodes.Ok Then
            Return oElemento
        Else
            oMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Errore nella creazione della tabella temporanea """ & pNome & """", pGruppoLog)
            LOG.Add(oMsg)
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Creates a placeholder exercise for the condominium, fills defaults and, when it has no
    ''' person shares yet, imports them and stamps each with its import tag. It persists only when
    ''' pSalva is True. pIncludiRuoloNelTagQuotaPersona decides whether the role goes into each
    ''' share's tag, which must match how GetQuotaPersona later builds the tag to look it up.
    ''' </summary>
    Public Function CreaEsercizioFittizio(ByVal pCondominio As CCondominio, ByVal pTagImportazione As String, ByVal pNome As String, ByVal pNomeEsteso As String, ByVal pDataInizio As Date, ByVal pDataFine As Date, ByVal pGruppoLog As String, Optional ByVal pSalva As Boolean = True, Optional ByVal pIncludiRuoloNelTagQuotaPersona As Boolean = True, Optional ByVal pTipo As CCatalogo = Nothing, Optional ByVal pAggiornaLog As Boolean = True) As CEsercizio
        Dim oMsg As CMessaggio
        Dim oEs As New CEsercizio

        ' The units are loaded first because the person shares imported further down are derived
        ' from them; with no units there is nothing to build on.
        pCondominio.UnitàImmobiliari(True).Carica()
        If pCondominio.UnitàImmobiliari(True).Count = 0 Then
            oMsg = New CMessaggio(My.Resources.Lvw_Warning16, "Non sono ancora state importate le unità immobiliari...", pGruppoLog)
            LOG.Add(oMsg)
            ' In this case the new CEsercizio is returned as is, not Nothing: not linked to the
            ' condominium and never saved. Callers must not take a non-Nothing result as success.
            Return oEs
        End If
        oEs.LinkCondominio = pCondominio
        If pNome = "" Then
            ' Without a short name, the long name is cut to the declared length of the "nome"
            ' field so the value fits the column.
            oEs.Nome = Txt_Tronca(pNomeEsteso, oEs.getCampo("nome").Lunghezza, "")
        Else
            oEs.Nome = pNome
        End If
        oEs.LinkAmministratore = pCondominio.LinkRappresentanteFiscale
        oEs.NomeEsteso = pNomeEsteso
        oEs.DataInizio = pDataInizio
        oEs.DataFine = pDataFine
        oEs.LinkTipo = pTipo
        ' The tag is merged into SysUtils with "|" as separator, the same convention used for
        ' every imported object here.
        oEs.SysUtils = TestoValore_SetStringa(oEs.SysUtils, pTagImportazione, "|")
        ' CompletaEsercizio must run before the person shares are imported; it sets the default
        ' type and creates the accounts when none exist.
        CompletaEsercizio(oEs, pGruppoLog)
        Dim oStrTagImp As String
        If oEs.QuotePersona.Count = 0 Then
            'Se non ci sono quote persona importate (ad es., lanciando l'importazione dei fornitori)
            oEs.ImportaQuotePersona(Nothing)
            For Each oQP As CQuotaPersona In oEs.QuotePersona
                ' When the flag is False, Nothing is passed as role and
                ' GetTagImportazioneQuotaPersona falls back to the owner role's Valore, so shares
                ' with different roles on the same unit and person produce the same tag.
                oStrTagImp = GetTagImportazioneQuotaPersona(oEs.Id, oQP.LinkAnagrafica.Id, oQP.LinkUI.Id, pGruppoLog, IIf(pIncludiRuoloNelTagQuotaPersona, oQP.LinkTipoRuolo, Nothing))
                ' An empty tag means one of the Ids was still zero; GetTagImportazioneQuotaPersona
                ' has already logged it, and SysUtils is left untouched.
                If oStrTagImp <> "" Then
                    oQP.SysUtils = TestoValore_SetStringa(oQP.SysUtils, oStrTagImp, "|")
                End If
            Next oQP
        End If
        If pSalva Then
            ' Only the save result drives the return value: a failed Persisti returns Nothing,
            ' while a successful save logs only when pAggiornaLog is True.
            If oEs.Persisti = ErrorCodes.Ok Then
                If pAggiornaLog Then
                    oMsg = New CMessaggio(My.Resources.Lvw_Ok16, "Esercizio " & pNomeEsteso & " creato con successo", pGruppoLog)
                    LOG.Add(oMsg)
                End If
            Else
                oMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Errore nella creazione dell'esercizio " & pNomeEsteso, pGruppoLog)
                LOG.Add(oMsg)
                Return Nothing
            End If
        End If
        Return oEs
    End Function

    ''' <summary>
    ''' Collects the accounting registrations that have an invoice in the condominium, optionally
    ''' limited to one exercise, and optionally adds each invoice's withholding-tax registration.
    ''' </summary>
    Public Function GetRegistrazioniConFattura(ByVal pCondominio As CCondominio, ByRef pEsercizio As CEsercizio, ByVal pIncludiAncheRA As Boolean) As CPerCollection
        Dim oCollRet As New CPerCollection(GetType(CRegistrazioneContabile))
        Dim oColl As New CPerCollection(GetType(CFattura))
        Dim oCond As CFiltroCondizione
        Dim oFatt As CFattura
        Dim oReg As CRegistrazioneContabile
        Dim oRA As CRegistrazioneContabile

        ' The first two filters join invoices to registrations and registrations to exercises by
        ' field references, so that the condominium and exercise filters on esercizi restrict the
        ' invoices.
        oColl.ListaCondizioni.AggiungiFiltro("", "id_registrazione_contabile", " = ", "registrazionicontabili.id")
        oColl.ListaCondizioni.AggiungiFiltro("registrazionicontabili", "id_esercizio", " = ", "esercizi.Id")
        oColl.ListaCondizioni.AggiungiFiltro("esercizi", "id_condominio", " = ", pCondominio.Id)
        If AssignedAndSet(pEsercizio) Then
            oColl.ListaCondizioni.AggiungiFiltro("esercizi", "id", " = ", pEsercizio.Id)
        End If
        oColl.Carica()
        For Each oFatt In oColl
            oReg = oFatt.LinkRegistrazioneContabile
            ' A registration with several invoices is reached once per invoice, so whether
            ' duplicates appear in the result depends on AggiungiNuovo.
            oCollRet.AggiungiNuovo(oReg)
            If pIncludiAncheRA Then
                oRA = oFatt.LinkRegistrazioneContabile.GetRegistrazioneConRitenutaAcconto(eTipoRitenutaAcconto.eTRA_Ritenuta)
                If AssignedAndSet(oRA) Then
                    oCollRet.AggiungiNuovo(oRA)
                End If

            End If
        Next oFatt
        Return oCollRet
    End Function

    ''' <summary>
    ''' Builds the tag for an exercise from the condominium tax code and the exercise name:
    ''' prefix=CF_name plus closing mark. GetEsercizioIniziale rebuilds an extraordinary exercise's
    ''' tag this way before splicing in "_iniziale".
    ''' </summary>
    Public Function GetTagImportazioneEsercizio(ByRef pCondominio As CCondominio, ByVal pNome As String, ByVal pGruppoLog As String) As String
        If pNome <> "" Then
            Return GetPrefissoTAG() & "=" & pCondominio.CodiceFiscale & "_" & pNome & GetChiusuraTagImportazione()
        Else
            Dim oMsg As New CMessaggio(My.Resources.Lvw_Errore16, "Calcolo TAG Esercizi", pGruppoLog)
            LOG.Add(oMsg)
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Finds the sub-chapter named cNomeSottocapitoloIniziale by its Descrizione; a missing one is
    ''' always logged as an error and returned as Nothing.
    ''' </summary>
    Public Function GetSottoCapitoloIniziale(ByRef pCapitoloIniziale As CCapitolo, ByVal pGruppoLog As String) As CSottocapitolo
        Dim ris As CSottocapitolo = pCapitoloIniziale.Sottocapitoli.TrovaIlPrimoDalValoreDelCampo("Descrizione", cNomeSottocapitoloIniziale, False)
        If Not AssignedAndSet(ris) Then
            Dim oStr As String = "Nel capitolo """ & pCapitoloIniziale.Nome & """ è necessaria la presenza di un sottocapitolo chiamato """ & cNomeSottocapitoloIniziale & """"
            Dim oMsg As New CMessaggio(My.Resources.Lvw_Errore16, oStr, pGruppoLog)
            LOG.Add(oMsg)
        End If
        Return ris
    End Function
    ''' <summary>
    ''' Finds the chapter named cNomeCapitoloIniziale in the exercise. CreaEsercizioInizialeFittizio
    ''' creates this chapter through InizializzaEsercizioConTabellaCapitolo, so exercises made there
    ''' satisfy this lookup.
    ''' </summary>
    Public Function GetCapitoloIniziale(ByRef pEsercizioIniziale As CEsercizio, ByVal pGruppoLog As String) As CCapitolo
        Dim ris As CCapitolo = pEsercizioIniziale.Capitoli(False).TrovaIlPrimoDalValoreDelCampo("Nome", cNomeCapitoloIniziale, False)
        If Not AssignedAndSet(ris) Then
            Dim oStr As String = "Nell'esercizio """ & pEsercizioIniziale.NomeEsteso & """ è necessaria la presenza di un capitolo chiamato """ & cNomeCapitoloIniziale & """"
            Dim oMsg As New CMessaggio(My.Resources.Lvw_Errore16, oStr, pGruppoLog)
            LOG.Add(oMsg)
        End If
        Return ris
    End Function
    ''' <summary>
    ''' Returns the "initial" exercise that holds opening balances for the given exercise, loading
    ''' or creating it. An extraordinary exercise (type "STRA") gets its own initial exercise, found
    ''' by its tag with "_iniziale" added, and is linked to it as a related exercise. Any other
    ''' exercise shares the condominium's single exercise of type "INI", and more than one such
    ''' exercise is an error.
    ''' </summary>
    Public Function GetEsercizioIniziale(ByRef pEsercizioAttuale As CEsercizio, ByVal pGruppoLog As String) As CEsercizio
        Dim sTagImportazioneEsIniziale As String = ""
        Dim ris As CEsercizio = Nothing
        Dim oStr As String, oMsg As CMessaggio
        Dim pos As Integer

        If pEsercizioAttuale.LinkTipo.Valore = "STRA" Then
            sTagImportazioneEsIniziale = TestoValore_GetValore(pEsercizioAttuale.SysUtils, GetPrefissoTAG(), "|")
            If sTagImportazioneEsIniziale <> "" Then
                sTagImportazioneEsIniziale = GetTagImportazioneEsercizio(pEsercizioAttuale.LinkCondominio, pEsercizioAttuale.NomeEsteso, pGruppoLog)
            End If
            'Se siamo in caso di straordinario, bisogna trovare l'esercizio iniziale solo se esiste.
            '1) dal chiave primaria dell'esercizio (SysUtils), che deve mantenere lo stesso TAG dell'esercizio principale + "_iniziale|"
            pos = sTagImportazioneEsIniziale.IndexOf(GetChiusuraTagImportazione)
            If pos <> -1 Then
                sTagImportazioneEsIniziale = sTagImportazioneEsIniziale.Substring(0, pos) & "_iniziale" & GetChiusuraTagImportazione()
                ris = GetOggettoImportato(GetType(CEsercizio), sTagImportazioneEsIniziale, False, "", "")
            Else
                oMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Valore chiave errato (" & sTagImportazioneEsIniziale & ") per l'esercizio """ & pEsercizioAttuale.NomeEsteso & """", pGruppoLog)
                LOG.Add(oMsg)
                Return Nothing
            End If
        Else
            ' This tag is used only if no initial exercise exists and one has to be created below;
            ' the existing one is found by type, not by tag.
            sTagImportazioneEsIniziale = GetTagImportazione(pEsercizioAttuale.LinkCondominio.CodiceFiscale & "_iniziale", pGruppoLog)
            Dim oColl As New CPerCollection(GetType(CEsercizio))
            ' These filters keep only exercises of this condominium whose type is the catalogue
            ' entry with Valore "INI".
            oColl.ListaCondizioni.AggiungiFiltro("", "id_condominio", " = ", pEsercizioAttuale.LinkCondominio.Id, "", True)
            'Solo gli esercizi "normali" possono avere esercizi iniziali, mentre quelli straordinari no.
            oColl.ListaCondizioni.AggiungiFiltro("", "Id_Tipo_Esercizio", " = ", MainDB.TrovaCollezioneGlobale("TipiEsercizi").TrovaIlPrimoDalValoreDelCampo("Valore", "INI", False).Id, "", True)
            oColl.Carica()
            ' With more than one INI exercise the method does not choose, so the opening balances
            ' never land in an arbitrary one.
            If oColl.Count > 1 Then
                oMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Sono presenti troppi esercizi indicati come ""Iniziale"" per le gestioni ordinarie", pGruppoLog)
                LOG.Add(oMsg)
                Return Nothing
            ElseIf oColl.Count = 1 Then
                ris = oColl(0)
            End If
        End If
        If Not AssignedAndSet(ris) Then
            ' Both branches can reach here with nothing found; the exercise is then created with
            ' the tag computed above, so the next run finds it again.
            ris = CreaEsercizioInizialeFittizio(pEsercizioAttuale, sTagImportazioneEsIniziale, pGruppoLog)
        End If
        If AssignedAndSet(ris) Then
            If pEsercizioAttuale.LinkTipo.Valore = "STRA" Then
                ' The link is created only if the extraordinary exercise is not already tied to
                ' this initial one, so repeated imports do not add duplicate CEsercizioCollegato
                ' rows.
                If pEsercizioAttuale.EserciziCollegati.TrovaIlPrimoDalValoreDelCampo("id_esercizio", ris.Id, False) Is Nothing Then
                    Dim oEC As New CEsercizioCollegato
                    oEC.LinkEsercizio = ris
                    oEC.LinkEsercizioPadre = pEsercizioAttuale
                    If oEC.Persisti <> ErrorCodes.Ok Then
                        oStr = "Errore nel collegamento dell'esercizio """ & pEsercizioAttuale.NomeEsteso & """ a quello iniziale" & vbCrLf
                        oStr &= " - questi due esercizi dovranno essere collegati manualmente"
                        oMsg = New CMessaggio(My.Resources.Lvw_WarningRed16, oStr, pGruppoLog)
                        ' A failed link is only a warning: the initial exercise is still returned,
                        ' and the message asks for the two to be linked by hand.
                        LOG_AggiungiMessaggio(LOG, oMsg, 200)
                    End If
                End If
                ' Reloads the related-exercises collection so the link just saved is visible to
                ' later lookups in the same run.
                pEsercizioAttuale.EserciziCollegati.Ricarica()
            End If
        Else
            oMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile creare/caricare l'esercizio iniziale dove inserire i residui", pGruppoLog)
            LOG.Add(oMsg)
        End If
        Return ris
    End Function
    ''' <summary>
    ''' Creates the exercise that holds funds and residuals from earlier periods. It runs from a
    ''' fixed early start date to the day before the main exercise starts, so it never overlaps it.
    ''' An extraordinary main exercise gets an "ini_" name and the same STRA type; any other gets
    ''' the "INI" type and the constant name.
    ''' </summary>
    Public Function CreaEsercizioInizialeFittizio(ByRef pEsercizioPrincipale As CEsercizio, ByVal pTagImportazione As String, ByVal pGruppoLog As String) As CEsercizio
        Dim oEs As New CEsercizio
        Dim oMsg As CMessaggio

        oEs.LinkCondominio = pEsercizioPrincipale.LinkCondominio
        If pEsercizioPrincipale.LinkTipo.Valore = "STRA" Then
            oEs.Nome = "ini_" & pEsercizioPrincipale.Nome
            oEs.NomeEsteso = "iniziale " & pEsercizioPrincipale.NomeEsteso
            oEs.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiEsercizi").TrovaIlPrimoDalValoreDelCampo("Valore", "STRA", False)
        Else
            ' The exercise is named after the chapter constant, which is also the name
            ' GetCapitoloIniziale searches inside it.
            oEs.Nome = cNomeCapitoloIniziale
            oEs.NomeEsteso = cNomeCapitoloIniziale
            oEs.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiEsercizi").TrovaIlPrimoDalValoreDelCampo("Valore", "INI", False)
        End If
        oEs.LinkAmministratore = pEsercizioPrincipale.LinkAmministratore
        oEs.DataInizio = CDate("01/01/2000")
        ' Example: if the main exercise starts on a given day, AddDays(-1) makes this one end on
        ' the day before.
        oEs.DataFine = pEsercizioPrincipale.DataInizio.AddDays(-1)
        oEs.SysUtils = TestoValore_SetStringa(oEs.SysUtils, pTagImportazione, "|")
        CompletaEsercizio(oEs, pGruppoLog)
        If oEs.Persisti = ErrorCodes.Ok Then
            oMsg = New CMessaggio(My.Resources.Lvw_Ok16, "Creato esercizio """ & oEs.NomeEsteso & """ dove inserire fondi, residui, ecc. di esercizi precedenti", pGruppoLog)
            LOG.Add(oMsg)
            ' After a successful save the exercise is seeded with an INI table and chapter plus
            ' the "Iniziale" sub-chapter, so GetCapitoloIniziale and GetSottoCapitoloIniziale find
            ' them later. The omitted argument takes its default.
            oEs.InizializzaEsercizioConTabellaCapitolo(False, "INI", cNomeCapitoloIniziale, "INI", cNomeSottocapitoloIniziale,, LOG, pGruppoLog)
            Return oEs
        Else
            oMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Errore nella creazione dell'esercizio dove inserire i dati iniziali", pGruppoLog)
            LOG.Add(oMsg)
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Tells whether the unit has a share whose person matches pRagioneSociale, optionally only for
    ''' one role (Nothing means any role). It always returns False when nothing matches, logging the
    ''' miss on request; a Nothing unit is logged regardless of pAvvisaSeNonTrovato.
    ''' </summary>
    Public Function EsisteRagioneSocialeInUI(ByRef pUI As CUnitàImmobiliare, ByVal pRagioneSociale As String, ByVal pRuolo As CCatalogo, ByVal pAvvisaSeNonTrovato As Boolean, ByVal pGruppoLog As String, ByVal pRiferimento As String) As Boolean
        Dim oStr As String = ""
        Dim oPQUI As CPonteQuotaUI, oMsg As CMessaggio

        If pUI IsNot Nothing Then
            For Each oPQUI In pUI.QuotePonte
                If pRuolo Is Nothing OrElse oPQUI.LinkTipoRuolo.Id = pRuolo.Id Then
                    ' The names are compared through TXT_Uguale with its comparison options as
                    ' written, not with plain string equality.
                    If TXT_Uguale(oPQUI.LinkAnagrafica.RagioneSociale, pRagioneSociale, True, False, 10) Then
                        Return True
                    End If
                End If
            Next oPQUI
            If pAvvisaSeNonTrovato Then
                pUI.CalcolaCodiceEdificioCodiceScalaInterno(oStr)
                oStr = cCODERR_NominativoNonTrovatoInUI & " - nominativo " & pRagioneSociale & " non trovato nell'U.I. " & oStr
                If AssignedAndSet(pRuolo) Then
                    oStr &= " (ruolo " & pRuolo.Descrizione & ")"
                End If
                oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oStr, pGruppoLog)
                oMsg.RiferimentiAggiuntivi = pRiferimento
                oMsg.Oggetto = pUI
                ' Messages go through LOG_AggiungiMessaggio with 999 rather than LOG.Add.
                LOG_AggiungiMessaggio(LOG, oMsg, 999)
            End If
        Else
            oStr = pRagioneSociale & ": unità immobiliare non riconosciuta"
            oStr = Txt_ConcatenaStringa(oStr, pRiferimento, vbCrLf)
            oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oStr, pGruppoLog)
            LOG_AggiungiMessaggio(LOG, oMsg, 999)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Logs and returns the standard "missing column headers" error so a subclass can stop reading
    ''' a file whose header row does not fit.
    ''' </summary>
    Public Function CreaMessaggioIntestazioniNonValide(ByVal pGruppoLog As String) As CMessaggio
        Dim NuovoMessaggio As CMessaggio
        NuovoMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, cCODERR_FileNonConforme & " - mancano le intestazioni di alcune colonne, verificare il file da importare", pGruppoLog)
        LOG.Add(NuovoMessaggio)
        ' Stop breaks into the debugger only in debugging sessions.
        If MainController().IsDebugging() Then
            Stop
        End If
        Return NuovoMessaggio
    End Function

    ''' <summary>
    ''' Placeholder province code that CompletaIndirizzo writes when no province could be found.
    ''' </summary>
    Public Const cSIGLAPROVINCIASCONOSCIUTA As String = "??"
    ''' <summary>
    ''' Finds a province code, trying the postal code first and then the comune name. The CAP route
    ''' takes the province from the first CAP record and confirms it through the fiscal comune
    ''' lookup. The comune route first reads a "Name (XX)" suffix and only then asks the fiscal
    ''' lookup. Returns "" when every route fails.
    ''' </summary>
    Public Function GetProvincia(ByVal pComune As String, ByVal pCAP As String) As String
        If pCAP <> "" Then
            Dim oDatiCAP As DatiCapMultidialogo
            oDatiCAP = INDIRIZZI_GetPrimoDaCAP(pCAP)
            If oDatiCAP.CAP <> "" AndAlso oDatiCAP.Provincia <> "" Then
                Dim oDatiFisc As CFiscali_DatiComune
                ' The province found for the CAP is passed as the search argument of TrovaComune,
                ' and its Provincia field is returned only when the lookup fills it.
                oDatiFisc = MainGestoreFiscali.TrovaComune(oDatiCAP.Provincia, "", "", False)
                If oDatiFisc.Provincia <> "" Then
                    Return oDatiFisc.Provincia
                End If
            End If
        End If
        If pComune <> "" Then
            Dim oDatiFisc As CFiscali_DatiComune
            ' The parentheses form is tried before the lookup because it needs no archive access;
            ' "NAME (XY)" yields "XY" straight away.
            oDatiFisc = ScorporaComuneProvinciaConParentesi(pComune)
            If oDatiFisc.Provincia <> "" Then
                Return oDatiFisc.Provincia
            End If
            oDatiFisc = MainGestoreFiscali.TrovaComune(pComune, "", "", False)
            If oDatiFisc.Provincia <> "" Then
                Return oDatiFisc.Provincia
            End If
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Logs a warning when CAP, comune or province is blank after trimming; it reports but changes
    ''' nothing.
    ''' </summary>
    Public Sub VerificaIndirizzo(ByRef pIndirizzo As CIndirizzo, ByVal pRiferimento As String, ByVal pGruppoLog As String, ByVal pTestoRiga As String)
        Dim oMsg As CMessaggio
        Dim oStr As String
        If pIndirizzo.CAP.Trim = "" OrElse
                pIndirizzo.Comune.Trim = "" OrElse
                pIndirizzo.Provincia.Trim = "" Then
            ' For imports whose origin is PIGC no message is produced here, as the existing
            ' comment explains.
            If Origine <> eImportazioneDati_Origine.PIGC Then
                oStr = cCODERR_IndirizzoIncompleto & " - " & pRiferimento & " - indirizzo incompleto"
                oMsg = New CMessaggio(My.Resources.Lvw_Warning16, oStr, pGruppoLog)
                oMsg.Oggetto = pIndirizzo.LinkOggetto
                oMsg.RiferimentiAggiuntivi = pTestoRiga
                ' The same message for the same object is added only once, so an address met on
                ' many rows is reported once.
                If LOG_TrovaElemento(LOG, oMsg) Is Nothing Then
                    LOG_AggiungiMessaggio(LOG, oMsg, 999)
                End If
            Else
                'Il gestore PGIerre rileva già gli indirizzi incompleti
            End If
        End If
    End Sub
    ''' <summary>
    ''' Static CAP-to-comune table with a single entry: "70124" gives province "BA" and comune
    ''' "BARI". Any other CAP returns an empty CFiscali_DatiComune, whose fields the caller copies
    ''' into the address.
    ''' </summary>
    Public Function GetComuneDaCAP(ByVal pCAP As String) As CFiscali_DatiComune
        Dim oDatiComune As New CFiscali_DatiComune
        Select Case pCAP
            Case "70124"
                oDatiComune.Provincia = "BA"
                oDatiComune.Nome = "BARI"
        End Select
        Return oDatiComune
    End Function
    ''' <summary>
    ''' Normalises an imported address in a fixed order: cut CAP to 5 characters, drop a trailing
    ''' dot from the comune, derive the province from the CAP, derive the comune from the CAP,
    ''' report what is still missing, fill placeholders, and finally split street and civic.
    ''' </summary>
    Public Sub CompletaIndirizzo(ByRef pIndirizzo As CIndirizzo, ByVal pRiferimento As String, ByVal pGruppoLog As String, ByVal pTestoRiga As String)
        pIndirizzo.CAP = Txt_Tronca(pIndirizzo.CAP, 5, "")
        If pIndirizzo.Comune.EndsWith(".") Then
            pIndirizzo.Comune = pIndirizzo.Comune.Substring(0, pIndirizzo.Comune.Length - 1)
        End If
        If pIndirizzo.Provincia = "" Then
            pIndirizzo.Provincia = GetProvincia("", pIndirizzo.CAP)
            ' Hard-coded fallback: when the CAP gives no province and the comune is that one name
            ' (any case), the province is set to "SP".
            If pIndirizzo.Provincia = "" AndAlso pIndirizzo.Comune.ToLower = "la spezia" Then
                pIndirizzo.Provincia = "SP"
            End If
        End If
        If pIndirizzo.Comune = "" AndAlso pIndirizzo.CAP <> "" Then
            ' GetComuneDaCAP knows one CAP only, so for any other CAP this sets the comune to ""
            ' and also overwrites the province set above with "".
            Dim oComune As CFiscali_DatiComune = GetComuneDaCAP(pIndirizzo.CAP)
            pIndirizzo.Comune = oComune.Nome
            pIndirizzo.Provincia = oComune.Provincia
        End If
        ' Verification runs before the "n.d." and "??" placeholders are written; done the other
        ' way round, the blank checks would pass and incomplete addresses would no longer be
        ' reported.
        VerificaIndirizzo(pIndirizzo, pRiferimento, pGruppoLog, pTestoRiga)
        If pIndirizzo.Comune = "" Then pIndirizzo.Comune = "n.d."
        If pIndirizzo.Provincia = "" Then pIndirizzo.Provincia = cSIGLAPROVINCIASCONOSCIUTA
        If pIndirizzo.Indirizzo <> "" AndAlso pIndirizzo.NumeroCivico = "" Then
            ' The same property is both input and ByRef output; VB copies the new street and civic
            ' back into pIndirizzo after the call, so the street becomes the upper-cased part
            ' before the number.
            ElaboraViaCivico(pIndirizzo.Indirizzo, pIndirizzo.Indirizzo, pIndirizzo.NumeroCivico)
        End If
    End Sub
    ''' <summary>
    ''' Splits "Name (XY)" into comune and province using the last "(" and the last ")". Example:
    ''' "NAME (XY)" gives Nome "NAME" and Provincia "XY". Without both brackets, Nome is the whole
    ''' input and Provincia stays empty.
    ''' </summary>
    Public Function ScorporaComuneProvinciaConParentesi(ByVal pComune As String) As CFiscali_DatiComune
        Dim pos1 As Integer, pos2 As Integer
        Dim oDatiFisc As New CFiscali_DatiComune
        oDatiFisc.Nome = pComune
        pos1 = pComune.LastIndexOf("(")
        If pos1 <> -1 Then
            pos2 = pComune.LastIndexOf(")")
            If pos2 <> -1 Then
                oDatiFisc.Nome = pComune.Substring(0, pos1).Trim
                oDatiFisc.Provincia = pComune.Substring(pos1 + 1, pos2 - pos1 - 1).Trim
            End If
        End If
        Return oDatiFisc
    End Function

    ''' <summary>
    ''' Entry point of an import run. It disables the main form, clears LOG, adds a header message,
    ''' runs ImportaDatiSpecifici, re-enables the form even if that throws, sets the header icon
    ''' from the outcome and shows the log.
    ''' </summary>
    Public Function ImportaDati() As Boolean
        MainController.MainForm.Enabled = False
        Dim oGruppoLog As String = "Importazione " & GetRiferimentoOrigine()
        ' LOG is cleared at the start, so messages left over from a previous run on the same
        ' instance are lost.
        LOG.Clear()
        ' The header is added first with no icon; its icon is set after the run, which works
        ' because LOG holds a reference to this same object.
        Dim NuovoMessaggio As New CMessaggio(Nothing, "", oGruppoLog)
        NuovoMessaggio.Testo = "Risultato importazione dati"
        LOG.Add(NuovoMessaggio)
        Dim ris As Boolean
        Try
            ris = ImportaDatiSpecifici(oGruppoLog)
        Finally
            MainController.MainForm.Enabled = True
        End Try
        If ris Then
            NuovoMessaggio.Icona = My.Resources.Lvw_Ok16
        Else
            NuovoMessaggio.Icona = My.Resources.Lvw_Errore16
        End If
        MostraLog(eTipoFrmMessaggio.eTFM_Listview, "IMPORTAZIONE DATI " & GetRiferimentoOrigine, "Risultato importazione", "")
        Return ris
    End Function
    ''' <summary>
    ''' The import itself, meant to be overridden; the base version does nothing and reports
    ''' success.
    ''' </summary>
    Public Overridable Function ImportaDatiSpecifici(ByVal pGruppoLogRisultato As String) As Boolean
        If MainController.IsDebugging Then
            Stop
        End If
        Return True
    End Function

    ''' <summary>
    ''' Saves the element only if its state shows changes; an unmodified element is not written and
    ''' counts as success. A failed Persisti is logged and returns False; a success is logged only
    ''' when pIncludiMessaggioOK is True.
    ''' </summary>
    Public Function SalvaOggetto(ByRef pElemento As CPerElement, ByVal pRiferimento As String, ByVal pGruppoLog As String, ByVal pIncludiMessaggioOK As Boolean) As Boolean
        If pElemento.State <> PerState.psNoModificato Then
            Dim oMsg As CMessaggio
            If pElemento.Persisti = ErrorCodes.Ok Then
                If pIncludiMessaggioOK Then
                    oMsg = New CMessaggio(My.Resources.Lvw_Ok16, "Importazione " & pRiferimento, pGruppoLog)
                    LOG.Add(oMsg)
                End If
                Return True
            Else
                oMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Errore salvataggio " & pRiferimento, pGruppoLog)
                LOG.Add(oMsg)
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns the display name of the current Origine enum value, with " " passed to
    ''' Enum_GetNomeItem; GetPrefissoTAG uses it by default, so changing Origine changes every tag
    ''' built afterwards.
    ''' </summary>
    Public Overridable Function GetRiferimentoOrigine() As String
        Return Enum_GetNomeItem(GetType(eImportazioneDati_Origine), Origine,, " ")
    End Function

#Region "CHIUDI MASCHERA"
    ''' <summary>
    ''' Cancelling closes this element's form through the main controller.
    ''' </summary>
    Public Overrides Sub Annulla(ByVal vSender As Object)
        MainController.ChiudiForm(Me)
    End Sub
    ''' <summary>
    ''' Intentionally empty override: closing the form needs no extra handling here.
    ''' </summary>
    Public Overrides Sub DoChiudiMaschera(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)
    End Sub
#End Region

    ''' <summary>
    ''' Origine is stored in the integer field "Origine"; the getter reads the validated control
    ''' value, and the setter writes the enum's integer value.
    ''' </summary>
    Public Property Origine() As eImportazioneDati_Origine
        Get
            Return CInt(getCampo("Origine").GetControlValueValido(True))
        End Get
        Set(ByVal value As eImportazioneDati_Origine)
            getCampo("Origine").AsInteger = CInt(value)
        End Set
    End Property
     
    ''' <summary>
    ''' Fixed names of the chapter and sub-chapter created in, and searched for in, the initial
    ''' exercise; CreaEsercizioInizialeFittizio also uses the chapter name as the exercise name.
    ''' </summary>
    Public Const cNomeCapitoloIniziale As String = "Iniziale"
    Public Const cNomeSottocapitoloIniziale As String = "Iniziale"

    ''' <summary>
    ''' The four role properties below cache catalogue entries from TipiRuoli by their Valore codes;
    ''' LinkProprietario also supplies the default role in quota-persona tags.
    ''' </summary>
    Private mInquilino As CCatalogo
    Public ReadOnly Property LinkInquilino As CCatalogo
        Get
            If Not AssignedAndSet(mInquilino) Then
                mInquilino = MainDB.TrovaCollezioneGlobale("TipiRuoli").
                            TrovaIlPrimoDalValoreDelCampo("Valore", "IN", False)
            End If
            Return mInquilino
        End Get
    End Property
    Private mProprietario As CCatalogo
    Public ReadOnly Property LinkProprietario As CCatalogo
        Get
            If Not AssignedAndSet(mProprietario) Then
                mProprietario = MainDB.TrovaCollezioneGlobale("TipiRuoli").
                                TrovaIlPrimoDalValoreDelCampo("Valore", "PR", False)
            End If
            Return mProprietario
        End Get
    End Property
    Private mUsufruttuario As CCatalogo
    Public ReadOnly Property LinkUsufruttuario As CCatalogo
        Get
            If Not AssignedAndSet(mUsufruttuario) Then
                mUsufruttuario = MainDB.TrovaCollezioneGlobale("TipiRuoli").
                                    TrovaIlPrimoDalValoreDelCampo("Valore", "USU", False)
            End If
            Return mUsufruttuario
        End Get
    End Property
    Private mNudoProprietario As CCatalogo
    Public ReadOnly Property LinkNudoProprietario As CCatalogo
        Get
            If Not AssignedAndSet(mNudoProprietario) Then
                mNudoProprietario = MainDB.TrovaCollezioneGlobale("TipiRuoli").
                                        TrovaIlPrimoDalValoreDelCampo("Valore", "NP", False)
            End If
            Return mNudoProprietario
        End Get
    End Property

    ''' <summary>
    ''' Code strings placed at the front of log messages so that message kinds can be recognised;
    ''' they are public instance fields, not constants.
    ''' </summary>
    Public cCODERR_TroppiCondomini As String = "[LIC_001]"
    Public cCODERR_NessunAmministratore As String = "[LIC_002]"

    Public cCODERR_IndirizzoIncompleto As String = "[IND_001]"

    Public cCODERR_FornitoreNonTrovato As String = "[FORN_001]"
    Public cCODERR_FornitoreNonIndicato As String = "[FORN_002]"
    Public cCODERR_FornitoreDuplicato As String = "[FORN_003]"

    Public cCODERR_NominativoNonTrovato As String = "[PERS_001]"
    Public cCODERR_NominativoNonIndicato As String = "[PERS_002]"
    Public cCODERR_NominativoDuplicato As String = "[PERS_003]"

    Public cCODERR_NominativoNonTrovatoInEsercizio As String = "[ESE_001]"

    Public cCODERR_IBANErrato As String = "[IBAN_001]"

    Public cCODERR_CollegamentoAutomaticoTabella As String = "[TAB_001]"
    Public cCODERR_TabellaNonTrovata As String = "[TAB_002]"
    Public cCODERR_CollegamentoConTabellaFittizia As String = "[TAB_003]"
    Public cCODERR_TabellaNonIndicata As String = "[TAB_004]"
    Public cCODERR_TabellaDuplicata As String = "[TAB_005]"
    Public cCODERR_CapitoloNonTrovato As String = "[CAP_001]"
    Public cCODERR_CapitoloDuplicato As String = "[CAP_002]"
    Public cCODERR_SottocapitoloNonTrovato As String = "[SC_001]"

    Public cCODERR_FatturaNumeroMancante As String = "[FATT_001]"
    Public cCODERR_FatturaPossibileNominativoErrato As String = "[FATT_002]"

    Public cCODERR_FileNonConforme As String = "[FILE_001]"

    Public cCODERR_ScalaInternoNonTrovato As String = "[UI_001]"
    Public cCODERR_ScalaInternoAmbiguo As String = "[UI_002]"
    Public cCODERR_NominativoNonTrovatoInUI As String = "[UI_003]"
    Public cCODERR_ScalaInternoRagioneSocialeNonTrovato As String = "[UI_004]"

    Public cCODERR_SpesaNominativoNonTrovato As String = "[SPE_001]"
    Public cCODERR_SpesaDatiDocumentoNonCoerenti As String = "[SPE_002]"
    Public cCODERR_SpesaDescrizioneNonCoerente As String = "[SPE_003]"
    Public cCODERR_SpesaNonAssociata As String = "[SPE_004]"

    Public cCODERR_ErroreScorporoRA As String = "[RA_001]"

    Public cCODERR_DocumentoNonTrovato As String = "[DOC_001]"
    Public cCODERR_DocumentoDuplicato As String = "[DOC_002]"
    Public cCODERR_VersamentoNonAssociato As String = "[VERS_001]"

    Public cCODERR_RigaIgnorata As String = "[ERR_001]"
    Public cCODERR_DatoNonTrovatoInArchivio As String = "[ERR_002]"
    Public cCODERR_PersistiFallito As String = "[ERR_003]"
    Public cCODERR_DatiIncompleti As String = "[ERR_004]"

    ''' <summary>
    ''' Shared message list that every method here appends to; the setter lets a caller swap in
    ''' another list, and ImportaDati clears whichever list is current.
    ''' </summary>
    Private mLog As New List(Of CMessaggio)
    Public Property LOG() As List(Of CMessaggio)
        Get
            Return mLog
        End Get
        Set(ByVal value As List(Of CMessaggio))
            mLog = value
        End Set
    End Property

    ''' <summary>
    ''' Opens the message form only when there is at least one message, passing the current
    ''' condominium and exercise so the form can relate messages to them.
    ''' </summary>
    Public Sub MostraLog(ByVal pTipoVisualizzazione As TalleRio.eTipoFrmMessaggio, ByVal pTitolo As String, ByVal pSottotitolo As String, ByVal pDescrizione As String)
        If LOG.Count > 0 Then
            Dim frmMsg As New frmMessaggio
            frmMsg.Carica(pTipoVisualizzazione, LOG, pTitolo, pTitolo, pSottotitolo, pDescrizione, MainController.MainForm, "", False, False, "", False, LinkCondominio, LinkEsercizio)
        End If
    End Sub

    ''' <summary>
    ''' Overridable start of every import tag; by default the origine name, so tags from different
    ''' sources do not collide.
    ''' </summary>
    Public Overridable Function GetPrefissoTAG() As String
        Return GetRiferimentoOrigine()
    End Function
    ''' <summary>
    ''' Overridable end mark of every import tag; GetEsercizioIniziale searches for it to insert
    ''' "_iniziale" just in front of it.
    ''' </summary>
    Public Overridable Function GetChiusuraTagImportazione() As String
        Return "^"
    End Function

    ''' <summary>
    ''' Finds among pSpese the expense registration whose invoice matches number and, where given,
    ''' date, supplier and description. One match is returned; several return the first only when
    ''' pSelezionaLaPrimaSeDuplicata is True; otherwise the result is Nothing, with
    ''' pRisultatoRicerca telling not found from duplicated, and messages logged as requested.
    ''' </summary>
    Public Function GetSpesaRendiconto(ByRef pSpese As CPerCollection, ByVal pDataFattura As Date, ByVal pNumeroFattura As String, ByRef pFornitore As CAnagrafica, ByVal pGruppoLog As String, ByVal pTestoRiga As String, ByVal pTagRegistrazione As String, Optional ByVal pDescrizione As String = "", Optional ByVal pAvvisaSeNonTrovato As Boolean = False, Optional ByVal pSelezionaLaPrimaSeDuplicata As Boolean = False, Optional ByRef pRisultatoRicerca As eRisultatoRicerca = eRisultatoRicerca.NonDefinito, Optional ByVal pRiferimento As String = "", Optional ByVal pIsRitenuta As Boolean = False) As CRegistrazioneContabile
        Dim oSpesa As CRegistrazioneContabile
        Dim oRegRet As CRegistrazioneContabile
        Dim oFattura As CFattura
        Dim oStr As String = pDescrizione
        Dim oColl As New CPerCollection(GetType(CRegistrazioneContabile))

        pRisultatoRicerca = eRisultatoRicerca.NonDefinito

        ' The description is normalised by removing spaces and lowercasing before it is passed to
        ' HaQuestaDescrizione; "Spesa  Luce" becomes "spesaluce".
        If oStr <> "" Then oStr = oStr.Replace(" ", "").ToLower

        For Each oSpesa In pSpese
            oFattura = Nothing
            ' For withholding-tax searches the invoice is the one linked as ritenuta; otherwise
            ' only the first invoice of each registration is checked.
            If pIsRitenuta Then
                oFattura = oSpesa.LinkFatturaRitenutaAcconto
            ElseIf oSpesa.Fatture.Count > 0 Then
                oFattura = oSpesa.Fatture(0)
            End If
            If oFattura IsNot Nothing Then
                If (oStr = "" OrElse oSpesa.HaQuestaDescrizione(oStr, True)) AndAlso
                       oFattura.Numero.ToLower = pNumeroFattura.ToLower Then
                    ' A Nothing date is the default Date value, so leaving the date out accepts
                    ' any invoice date; the same holds for a Nothing supplier.
                    If pDataFattura = Nothing OrElse oFattura.Data = pDataFattura Then
                        If pFornitore Is Nothing OrElse oFattura.LinkAnagrafica.Id = pFornitore.Id Then
                            oColl.AggiungiNuovo(oSpesa)
                        End If
                    End If
                End If
            End If
        Next oSpesa

        If oColl.Count = 1 OrElse
                (oColl.Count > 1 AndAlso pSelezionaLaPrimaSeDuplicata) Then
            pRisultatoRicerca = eRisultatoRicerca.Trovato
            oRegRet = oColl(0)
        Else
            Dim oErr As CMessaggio = Nothing
            Dim oTxt As String = ""
            'Impostare un testo di errore
            If pNumeroFattura <> "" Then
                oTxt = Txt_ConcatenaStringa(oTxt, "n. " & pNumeroFattura, " ")
            End If
            If pDataFattura <> Nothing Then
                oTxt = Txt_ConcatenaStringa(oTxt, "data " & FormattaData(pDataFattura, eTipoFormatoData.eTFD_Italiano), " ")
            End If
            If pFornitore IsNot Nothing Then
                oTxt = Txt_ConcatenaStringa(oTxt, "emesso da " & pFornitore.RagioneSociale, " ")
            End If
            If pRiferimento <> "" Then
                oTxt = Txt_ConcatenaStringa(pRiferimento, oTxt, " - ")
            End If
            If pDescrizione <> "" Then
                oTxt = Txt_ConcatenaStringa(oTxt, "Descrizione spesa: " & pDescrizione, vbNewLine)
            End If
            If oColl.Count = 0 Then
                pRisultatoRicerca = eRisultatoRicerca.NonTrovato
                If pAvvisaSeNonTrovato Then
                    ' A not-found message also gets an equivalence set from the registration tag
                    ' and the tag prefix, typed as CRegistrazioneContabile.
                    oTxt = Txt_ConcatenaStringa(cCODERR_DocumentoNonTrovato & " - documento non trovato", oTxt, ": ")
                    oErr = New CMessaggio(My.Resources.Lvw_Errore16, oTxt, pGruppoLog)
                    oErr.RiferimentiAggiuntivi = pTestoRiga
                    oErr.InizializzaEquivalenza(pTagRegistrazione, GetPrefissoTAG, GetType(CRegistrazioneContabile))
                    LOG_AggiungiMessaggio(LOG, oErr, 999)
                End If
            ElseIf oColl.Count > 1 Then
                pRisultatoRicerca = eRisultatoRicerca.TrovatiDuplicati
                ' Number "0" is what CompletaFattura writes when an invoice has no number, so
                ' several matches on "0" are reported as incomplete data rather than as a real
                ' duplicate.
                If pNumeroFattura <> "0" Then
                    If Not pSelezionaLaPrimaSeDuplicata Then
                        oTxt = Txt_ConcatenaStringa(cCODERR_DocumentoDuplicato & " - documento presente più volte in archivio", oTxt, ": ")
                        oErr = New CMessaggio(My.Resources.Lvw_Errore16, oTxt, pGruppoLog)
                        oErr.RiferimentiAggiuntivi = pTestoRiga
                        LOG_AggiungiMessaggio(LOG, oErr, 999)
                    End If
                Else
                    If Not pSelezionaLaPrimaSeDuplicata Then
                        oTxt = Txt_ConcatenaStringa(cCODERR_DatiIncompleti & " - documento non identificato, dati incompleti", oTxt, ": ")
                        oErr = New CMessaggio(My.Resources.Lvw_Errore16, oTxt, pGruppoLog)
                        oErr.RiferimentiAggiuntivi = pTestoRiga
                        oErr.InizializzaEquivalenza(pTagRegistrazione, GetPrefissoTAG, GetType(CRegistrazioneContabile))
                        LOG_AggiungiMessaggio(LOG, oErr, 999)
                    End If
                End If
            End If
            oRegRet = Nothing
        End If
        Return oRegRet
    End Function
    ''' <summary>
    ''' Finds a millesimal table in a supplied collection, optionally restricted to one exercise,
    ''' with name and code each matched through TXT_Uguale and skipped when empty. Duplicates and
    ''' misses are handled as in the document search above.
    ''' </summary>
    Public Function GetTabella(ByRef pTabelle As CPerCollection, ByRef pEsercizio As CEsercizio, ByVal pNome As String, ByVal pCodice As String, ByVal pAvvisaSeNonTrovata As Boolean, ByVal pGruppoLog As String, ByVal pTestoRiga As String, Optional ByVal pSelezionaLaPrimaSeDuplicata As Boolean = False, Optional ByRef pRisultatoRicerca As eRisultatoRicerca = eRisultatoRicerca.NonDefinito, Optional ByVal pRiferimento As String = "") As CTabellaMillesimale
        Dim oRet As CTabellaMillesimale
        Dim oElem As CTabellaMillesimale
        Dim oColl As New CPerCollection(GetType(CTabellaMillesimale))
        Dim oTxt As String = ""

        pRisultatoRicerca = eRisultatoRicerca.NonDefinito

        For Each oElem In pTabelle
            If pEsercizio Is Nothing OrElse oElem.LinkEsercizio.Id = pEsercizio.Id Then
                If pNome = "" OrElse TXT_Uguale(oElem.Descrizione, pNome, True, False, 10) Then
                    If pCodice = "" OrElse TXT_Uguale(oElem.Codice, pCodice, True, False, 10) Then
                        oColl.AggiungiNuovo(oElem)
                    End If
                End If
            End If
        Next oElem

        If oColl.Count = 1 OrElse
                (oColl.Count > 1 AndAlso pSelezionaLaPrimaSeDuplicata) Then
            pRisultatoRicerca = eRisultatoRicerca.Trovato
            oRet = oColl(0)

        Else
            Dim oErr As CMessaggio = Nothing
            ' The code is left out of the message when it equals the name, to avoid "codice X nome
            ' X"; pCodice "A" and pNome "A" give just "nome A".
            If pCodice <> "" AndAlso pCodice <> pNome Then oTxt = Txt_ConcatenaStringa(oTxt, "codice " & pCodice, " ")
            If pNome <> "" Then oTxt = Txt_ConcatenaStringa(oTxt, "nome " & pNome, " ")
            If pRiferimento <> "" Then oTxt = Txt_ConcatenaStringa(pRiferimento, oTxt, " - ")
            If oColl.Count = 0 Then
                pRisultatoRicerca = eRisultatoRicerca.NonTrovato
                If pAvvisaSeNonTrovata Then
                    oTxt = Txt_ConcatenaStringa(cCODERR_TabellaNonTrovata & " - tabella non trovata", oTxt, ": ")
                    oErr = New CMessaggio(My.Resources.Lvw_Errore16, oTxt, pGruppoLog)
                    oErr.RiferimentiAggiuntivi = pTestoRiga
                    LOG_AggiungiMessaggio(LOG, oErr, 999)
                End If
            ElseIf oColl.Count > 1 Then
                pRisultatoRicerca = eRisultatoRicerca.TrovatiDuplicati
                If Not pSelezionaLaPrimaSeDuplicata Then
                    oTxt = Txt_ConcatenaStringa(cCODERR_TabellaDuplicata & " - tabella presente più volte in archivio", oTxt, ": ")
                    oErr = New CMessaggio(My.Resources.Lvw_Errore16, oTxt, pGruppoLog)
                    oErr.RiferimentiAggiuntivi = pTestoRiga
                    LOG_AggiungiMessaggio(LOG, oErr, 999)
                End If
            End If
            oRet = Nothing
        End If
        Return oRet
    End Function
    ''' <summary>
    ''' Finds a chapter in a supplied collection, optionally restricted to one millesimal table, by
    ''' name and code; the outcome and logging rules match the table search.
    ''' </summary>
    Public Function GetCapitolo(ByRef pCapitoli As CPerCollection, ByVal pNome As String, ByVal pCodice As String, ByRef pTabella As CTabellaMillesimale, ByVal pAvvisaSeNonTrovato As Boolean, ByVal pGruppoLog As String, ByVal pTestoRiga As String, Optional ByVal pSelezionaIlPrimoSeDuplicato As Boolean = False, Optional ByRef pRisultatoRicerca As eRisultatoRicerca = eRisultatoRicerca.NonDefinito, Optional ByVal pRiferimento As String = "") As CCapitolo
        Dim oRet As CCapitolo
        Dim oCap As CCapitolo
        Dim oColl As New CPerCollection(GetType(CTabellaMillesimale))
        Dim oTxt As String = ""

        pRisultatoRicerca = eRisultatoRicerca.NonDefinito

        For Each oCap In pCapitoli
            If pTabella Is Nothing OrElse oCap.LinkTabellaMillesimale.Id = pTabella.Id Then
                If pNome = "" OrElse TXT_Uguale(oCap.Nome, pNome, True, False, 10) Then
                    If pCodice = "" OrElse TXT_Uguale(oCap.Codice, pCodice, True, False, 10) Then
                        oColl.AggiungiNuovo(oCap)
                    End If
                End If
            End If
        Next oCap

        If oColl.Count = 1 OrElse
                (oColl.Count > 1 AndAlso pSelezionaIlPrimoSeDuplicato) Then
            pRisultatoRicerca = eRisultatoRicerca.Trovato
            oRet = oColl(0)
        Else
            Dim oErr As CMessaggio = Nothing
            If pCodice <> "" AndAlso pCodice <> pNome Then oTxt = Txt_ConcatenaStringa(oTxt, "codice " & pCodice, " ")
            If pNome <> "" Then oTxt = Txt_ConcatenaStringa(oTxt, "nome " & pNome, " ")
            If pRiferimento <> "" Then oTxt = Txt_ConcatenaStringa(pRiferimento, oTxt, " - ")
            If oColl.Count = 0 Then
                pRisultatoRicerca = eRisultatoRicerca.NonTrovato
                If pAvvisaSeNonTrovato Then
                    oTxt = Txt_ConcatenaStringa(cCODERR_CapitoloNonTrovato & " - capitolo non trovato", oTxt, ": ")
                    oErr = New CMessaggio(My.Resources.Lvw_Errore16, oTxt, pGruppoLog)
                    oErr.RiferimentiAggiuntivi = pTestoRiga
                    LOG_AggiungiMessaggio(LOG, oErr, 999)
                End If
            ElseIf oColl.Count > 1 Then
                pRisultatoRicerca = eRisultatoRicerca.TrovatiDuplicati
                If Not pSelezionaIlPrimoSeDuplicato Then
                    oTxt = Txt_ConcatenaStringa(cCODERR_CapitoloDuplicato & " - capitolo presente più volte in archivio", oTxt, ": ")
                    oErr = New CMessaggio(My.Resources.Lvw_Errore16, oTxt, pGruppoLog)
                    oErr.RiferimentiAggiuntivi = pTestoRiga
                    LOG_AggiungiMessaggio(LOG, oErr, 999)
                End If
            End If
            oRet = Nothing
        End If
        Return oRet
    End Function

    'TROVA LA SPESA IN BASE ALLA SUA DESCRIZIONE E AL SOTTOCAPITOLO A CUI INDICA APPARTENERE
    Public Function GetSpesaRendiconto(ByRef pSpese As CPerCollection, ByVal pDescrizione As String, ByRef pSottocapitolo As CSottocapitolo, ByVal pGruppoLog As String, Optional ByRef pRisultatoRicerca As eRisultatoRicerca = eRisultatoRicerca.NonDefinito) As CRegistrazioneContabile
        Dim oSpesa As CRegistrazioneContabile
        Dim oDett As CRegistrazioneContabile_Dettaglio

        For Each oSpesa In pSpese
            If oSpesa.Descrizione = "" OrElse oSpesa.Descrizione.ToLower = pDescrizione.ToLower Then
                For Each oDett In oSpesa.Dettagli
                    If AssignedAndSet(oDett.LinkSottocapitolo) AndAlso oDett.LinkSottocapitolo.Id = pSottocapitolo.Id Then
                        ' A header description that matched already decides; only a blank header
                        ' falls back to comparing the detail's own description.
                        If oSpesa.Descrizione <> "" OrElse oDett.Descrizione.ToLower = pDescrizione.ToLower Then
                            Return oSpesa
                        End If
                    End If
                Next oDett
            End If
        Next oSpesa
        Return Nothing
    End Function
    ''' <summary>
    ''' Resolves a single invoice through GetFatture; only exactly one result counts as found,
    ''' because duplicates are never resolved here. Misses and duplicates are logged with a category
    ''' on request, and duplicates carry the whole matching collection in TAG for later review.
    ''' </summary>
    Public Function GetFattura(ByRef pCondominio As CCondominio, ByRef pAnagrafica As CAnagrafica, ByVal pNumero As String, ByVal pData As Date, ByVal pTipo As CCatalogo, ByVal pDescrizione As String, ByVal pAvvisaSeNonTrovata As Boolean, ByVal pAvvisaSeTrovatiDuplicati As Boolean, ByVal pGruppoLog As String, Optional ByVal pRiferimento As String = "", Optional ByRef pRisultatoRicerca As eRisultatoRicerca = eRisultatoRicerca.NonDefinito) As CFattura
        Dim oColl As CPerCollection
        oColl = GetFatture(pCondominio, pAnagrafica, pNumero, pData, pTipo, pDescrizione)
        If MainController.IsDebugging Then
            Stop
        End If
        pRisultatoRicerca = eRisultatoRicerca.NonDefinito
        If oColl.Count = 1 Then
            pRisultatoRicerca = eRisultatoRicerca.Trovato
            Return oColl(0)
        Else
            Dim oMsg As CMessaggio
            Dim oTxt As String
            oTxt = "Documento"
            If pNumero <> "" Then
                oTxt &= " n. " & pNumero
            End If
            If pData <> Nothing Then
                oTxt &= " del " & FormattaData(pData, eTipoFormatoData.eTFD_Italiano)
            End If
            ' The issuer's name is read for the message without a check, so pAnagrafica must not
            ' be Nothing when the lookup fails.
            oTxt &= " emesso da " & pAnagrafica.RagioneSociale
            If oColl.Count = 0 Then
                pRisultatoRicerca = eRisultatoRicerca.NonTrovato
                If pAvvisaSeNonTrovata Then
                    oTxt &= " non trovato In archivio"
                    oTxt = Txt_ConcatenaStringa(oTxt, pRiferimento, vbCrLf)
                    oMsg = New CMessaggio(My.Resources.WarningRed16, oTxt, pGruppoLog)
                    oMsg.Categoria = eCategoriaMessaggioLog.FatturaNonTrovata
                    LOG_AggiungiMessaggio(LOG, oMsg, 200)
                End If
            ElseIf oColl.Count > 1 Then
                pRisultatoRicerca = eRisultatoRicerca.TrovatiDuplicati
                If pAvvisaSeTrovatiDuplicati Then
                    oTxt &= " presente più volte in archivio"
                    oTxt = Txt_ConcatenaStringa(oTxt, pRiferimento, vbCrLf)
                    oMsg = New CMessaggio(My.Resources.WarningRed16, oTxt, pGruppoLog)
                    oMsg.Categoria = eCategoriaMessaggioLog.FatturaDuplicata
                    oMsg.TAG = oColl
                    LOG_AggiungiMessaggio(LOG, oMsg, 200)
                End If
            End If
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Loads the condominium's invoices through an id subquery joined over registrations and
    ''' exercises, then keeps only those whose registration has the given description. Number, date,
    ''' type and description each filter only when given.
    ''' </summary>
    Public Function GetFatture(ByRef pCondominio As CCondominio, ByRef pAnagrafica As CAnagrafica, ByVal pNumero As String, ByVal pData As Date, ByVal pTipo As CCatalogo, ByVal pDescrizione As String) As CPerCollection
        Dim oColl As New CPerCollection(GetType(CFattura))
        Dim oSQL As String
        oSQL = "(Select fatture.id"
        oSQL &= " From fatture, registrazionicontabili, esercizi"
        oSQL &= " Where (fatture.id_registrazione_contabile = registrazionicontabili.id)"
        oSQL &= " And (registrazionicontabili.id_esercizio = esercizi.id)"
        oSQL &= " And (esercizi.id_condominio = " & pCondominio.Id & ")"
        If pNumero <> "" Then
            ' Both sides drop spaces and go to lower case, so "FT 12" in the file matches "ft12"
            ' in the archive.
            oSQL &= " And (" & MainDB.SqlLower & "(" & MainDB.SqlReplace("Numero_Fattura", " ", "") & ") = " &
                MainDB.SqlString(pNumero.ToLower.Replace(" ", "")) & ")"
        End If
        If pData <> Nothing Then
            oSQL &= " And (fatture.data = " & MainDB.SqlDate(pData) & ")"
        End If
        If AssignedAndSet(pTipo) Then
            oSQL &= " And (fatture.Id_Tipo = " & pTipo.Id & ")"
        End If
        oSQL &= ")"
        oColl.ListaCondizioni.AggiungiFiltro("", "Id", " In ", oSQL)
        oColl.Carica()
        If oColl.Count > 0 AndAlso pDescrizione <> "" Then
            ' The loop runs backwards so that RemoveAt does not shift indexes still to be visited.
            For i As Integer = oColl.Count - 1 To 0 Step -1
                If Not CType(oColl(i), CFattura).LinkRegistrazioneContabile.HaQuestaDescrizione(pDescrizione, True) Then
                    oColl.RemoveAt(i)
                End If
            Next i
        End If
        Return oColl
    End Function

    ''' <summary>
    ''' Fills a unit's cadastral type, housing type and unit type from fixed catalogue values only
    ''' where they are not already set, so imported values are kept.
    ''' </summary>
    Public Sub CompletaUI(ByRef pUI As CUnitàImmobiliare)
        If Not AssignedAndSet(pUI.LinkTipoCatastale) Then
            pUI.LinkTipoCatastale = MainDB.TrovaCollezioneGlobale("TipologiaImmobileCatastale").
                                    TrovaIlPrimoDalValoreDelCampo("Valore", "F", False)
        End If
        If Not AssignedAndSet(pUI.LinkTipoAbitativo) Then
            pUI.LinkTipoAbitativo = MainDB.TrovaCollezioneGlobale("TipologiaImmobiliareAbitativa").
                                            TrovaIlPrimoDalValoreDelCampo("Valore", "A", False)
        End If
        If Not AssignedAndSet(pUI.LinkTipoUI) Then
            pUI.LinkTipoUI = MainDB.TrovaCollezioneGlobale("TipiUI").
                                    TrovaIlPrimoDalValoreDelCampo("Valore", "APP", False)
        End If
    End Sub
    ''' <summary>
    ''' The stair code falls back to its name; a position of 0 means "leave Posizione alone".
    ''' </summary>
    Public Sub CompletaScala(ByRef pScala As CScala, Optional ByVal pPosizione As Integer = 0)
        If pScala.Codice = "" Then
            pScala.Codice = pScala.Nome
        End If
        If pPosizione <> 0 Then
            pScala.getCampo("Posizione").AsInteger = pPosizione
        End If
    End Sub
    ''' <summary>
    ''' Order matters: the value date copies Data after Data has taken the registration's date, so
    ''' both end up filled.
    ''' </summary>
    Public Sub CompletaPagamento(ByRef pPagamento As CRegistrazioneContabile_Pagamento)
        If pPagamento.Data = Nothing Then
            pPagamento.Data = pPagamento.LinkRegistrazioneContabile.Data
        End If
        If pPagamento.DataValuta = Nothing Then
            pPagamento.DataValuta = pPagamento.Data
        End If
    End Sub
    ''' <summary>
    ''' An undated registration takes the start date of its exercise.
    ''' </summary>
    Public Sub CompletaRegistrazioneContabile(ByRef pRegistrazioneContabile As CRegistrazioneContabile)
        If pRegistrazioneContabile.Data = Nothing Then
            pRegistrazioneContabile.Data = pRegistrazioneContabile.LinkEsercizio.DataInizio
        End If
    End Sub
    ''' <summary>
    ''' Builds a new bank only when pBanca is Nothing, naming it after the ABI code when no name is
    ''' given; an existing bank keeps its data. The import tag is merged into SysUtils in both
    ''' cases.
    ''' </summary>
    Public Function CreaBanca(ByRef pBanca As CBanca, ByVal pTagImportazione As String, ByVal pABI As String, ByVal pCodice As String, ByVal pNome As String, Optional ByVal pTipo As CCatalogo = Nothing) As CBanca
        If pBanca Is Nothing Then
            pBanca = New CBanca
            pBanca.Codice = pCodice
            If pNome <> "" Then
                pBanca.Nome = pNome
            Else
                pBanca.Nome = pABI
            End If
            pBanca.LinkTipo = pTipo
            pBanca.ABI = pABI
        End If
        pBanca.SysUtils = TestoValore_SetStringa(pBanca.SysUtils, pTagImportazione, "|")
        Return pBanca
    End Function
    ''' <summary>
    ''' Like CreaBanca, a branch is created only when missing; without a name it is called "Agenzia
    ''' " plus CAB, for example "Agenzia 01234". The tag is always merged into SysUtils.
    ''' </summary>
    Public Function CreaFiliale(ByRef pFiliale As CFiliale, ByVal pTagImportazione As String, ByRef pBanca As CBanca, ByVal pCAB As String, ByVal pNome As String) As CFiliale
        If pFiliale Is Nothing Then
            pFiliale = New CFiliale()
            pFiliale.LinkBanca = pBanca
            pFiliale.CAB = pCAB
            If pNome <> "" Then
                pFiliale.Nome = pNome
            Else
                pFiliale.Nome = "Agenzia " & pCAB
            End If
        End If
        pFiliale.SysUtils = TestoValore_SetStringa(pFiliale.SysUtils, pTagImportazione, "|")
        Return pFiliale
    End Function
    ''' <summary>
    ''' Gives a new condominium its defaults; when it has no buildings, it adds building "A" with
    ''' stair "A" so that units can be attached.
    ''' </summary>
    Public Sub CompletaCondominio(ByRef pCondominio As CCondominio)
        If Not AssignedAndSet(pCondominio.LinkTipo) Then
            pCondominio.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiDicitura").
                                   TrovaIlPrimoDalValoreDelCampo("Valore", "COND", False)
        End If
        If pCondominio.DataCostituzione = Nothing Then
            pCondominio.DataCostituzione = #1/1/2000#
        End If
        If pCondominio.Edifici.Count = 0 Then
            Dim oEdif As CEdificio = pCondominio.Edifici.AggiungiNuovo()
            oEdif.Codice = "A"
            oEdif.Nome = "EDIFICIO"
            Dim oScala As CScala = oEdif.Scale.AggiungiNuovo()
            oScala.Codice = "A"
            oScala.Nome = "Scala A"
        End If
    End Sub

    ''' <summary>
    ''' When a tax code is present and passes validation, birthplace, birth province, birth date and
    ''' gender are taken from it; the company name split runs whenever the code is present, valid or
    ''' not. Any exception is caught, so a bad record does not stop the import.
    ''' </summary>
    Public Sub CompletaAnagrafica(ByRef pAnagrafica As CAnagrafica)
        Try
            If pAnagrafica.CodiceFiscale <> "" Then
                If ValidazioneCodiceFiscale(pAnagrafica.CodiceFiscale) Then
                    Dim oDatiCF As DatiCodiceFiscaleScorporato = CF_Scorpora(pAnagrafica.CodiceFiscale)
                    If oDatiCF.CF_Completo <> "" Then
                        pAnagrafica.LuogoNascita = oDatiCF.DatiComuneNascita.Nome.ToUpper
                        pAnagrafica.ProvinciaNascita = oDatiCF.DatiComuneNascita.Provincia.ToUpper
                        pAnagrafica.DataNascita = oDatiCF.DataNascita
                        pAnagrafica.LinkSesso = oDatiCF.Sesso
                    End If
                End If
                pAnagrafica.ScorporaRagioneSocialeConVerificaCF()
            End If
        Catch ex As Exception
            If MainController.IsDebugging Then
                Stop
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Applies the person defaults, then the supplier category from TipiCategorie with Valore "01"
    ''' when none is set, and enables the supplier flags.
    ''' </summary>
    Public Sub CompletaFornitore(ByRef pFornitore As CAnagrafica)
        CompletaAnagrafica(pFornitore)
        If Not AssignedAndSet(pFornitore.LinkCategoria) Then
            pFornitore.LinkCategoria = MainDB.TrovaCollezioneGlobale("TipiCategorie").
                                       TrovaIlPrimoDalValoreDelCampo("Valore", "01", False)
        End If
        pFornitore.AbilitaClientiFornitori = True
        pFornitore.AbilitaModelliFiscali = True
        pFornitore.Fornitore = True
    End Sub
    ''' <summary>
    ''' Returns the F24 tax-code catalogue entry for the code, or Nothing for an empty code without
    ''' querying.
    ''' </summary>
    Public Function GetCodiceTributo(ByVal pCodice As String) As CCatalogo
        Dim oCatalogo As CCatalogo = Nothing
        If pCodice <> "" Then
            oCatalogo = MainDB.TrovaCollezioneGlobale("CodiciTributoF24").
                        TrovaIlPrimoDalValoreDelCampo("Valore", pCodice, False)
        End If
        Return oCatalogo
    End Function
    ''' <summary>
    ''' Catalogue lookup by Descrizione rather than Valore; an empty description returns Nothing
    ''' without querying.
    ''' </summary>
    Public Function GetCategoriaFornitorePerDescrizione(ByVal pCategoria As String) As CCatalogo
        Dim oCatalogo As CCatalogo = Nothing
        If pCategoria <> "" Then
            oCatalogo = MainDB.TrovaCollezioneGlobale("TipiCategorie").
                            TrovaIlPrimoDalValoreDelCampo("Descrizione", pCategoria, False)
        End If
        Return oCatalogo
    End Function

    ''' <summary>
    ''' A bank without a type gets the eTB_Banca type from TipiBanca.
    ''' </summary>
    Public Sub CompletaBanca(ByRef pBanca As CBanca)
        If Not AssignedAndSet(pBanca.LinkTipo) Then
            pBanca.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiBanca").
                              TrovaIlPrimoDalValoreDelCampo("Valore", eTipoBanca.eTB_Banca, False)
        End If
    End Sub
    ''' <summary>
    ''' Intentionally empty, so subclasses and callers have a uniform Completa* step for branches.
    ''' </summary>
    Public Sub CompletaFiliale(ByRef pFiliale As CFiliale)
    End Sub
    ''' <summary>
    ''' Fills invoice defaults: number 0 when blank, date from its registration, document type from
    ''' the sign of the total, and withholding percentage from the issuer when a withholding amount
    ''' exists.
    ''' </summary>
    Public Sub CompletaFattura(ByRef pFattura As CFattura)
        If pFattura.Numero = "" Then
            'Prima di impostare Numero=0 ricordare che se il numero è vuoto, l'importazione va in crash
            If MainController.IsDebugging Then
                Stop
            End If
            ' The "0" written here is the number GetSpesaRendiconto recognises when it reports
            ' duplicates as incomplete data.
            pFattura.Numero = 0
        End If
        If pFattura.Data = Nothing Then
            pFattura.Data = pFattura.LinkRegistrazioneContabile.Data
        End If
        If Not AssignedAndSet(pFattura.LinkTipoFattura) Then
            ' A negative total marks a credit note: Totale -50 gets the "TD04" entry, while 0 or
            ' more gets the "TD01" entry.
            If pFattura.Totale < 0 Then
                pFattura.LinkTipoFattura = GetCatalogoNotaCredito
            Else
                pFattura.LinkTipoFattura = GetCatalogoFattura
            End If
        End If
        If pFattura.RitenutaAcconto <> 0 Then
            pFattura.PercentualeRitenutaAcconto = pFattura.LinkAnagrafica.RitenutaAcconto
        End If
    End Sub
    ''' <summary>
    ''' Builds an unsaved current account; unlike CreaBanca, the tag is assigned to SysUtils
    ''' directly instead of merged with TestoValore_SetStringa.
    ''' </summary>
    Public Function CreaContoCorrente(ByVal pTagImportazione As String, ByVal pFiliale As CFiliale, ByVal pIntestatoA As String, ByVal pIBAN As String, ByVal pCIN As String, ByVal pSIA As String, ByVal pCUC As String, ByVal pNumero As String, ByVal pBICSwift As String) As CContoCorrente
        Dim oCC As New CContoCorrente
        oCC.SysUtils = pTagImportazione
        oCC.LinkFiliale = pFiliale
        oCC.Numero = pNumero
        oCC.IntestatoA = pIntestatoA
        oCC.Descrizione = "Conto corrente"
        oCC.CodiceSIA = pSIA
        oCC.CIN = pCIN
        oCC.IBAN = pIBAN
        oCC.CodiceCUC = pCUC
        oCC.BIC_Swift = pBICSwift
        Return oCC
    End Function
    ''' <summary>
    ''' Builds the unsaved link between a condominium and an account, stamped with the import tag.
    ''' </summary>
    Public Function CreaPonteCondominioConto(ByVal pTagImportazione As String, ByRef pCondominio As CCondominio, ByVal pCC As CContoCorrente) As CPonteCondominioConto
        Dim oPCC As New CPonteCondominioConto
        oPCC.SysUtils = pTagImportazione
        oPCC.LinkConto = pCC
        oPCC.LinkCondominio = pCondominio
        Return oPCC
    End Function
    ''' <summary>
    ''' Builds the unsaved link between a person and an account, stamped with the import tag.
    ''' </summary>
    Public Function CreaPonteAnagraficaConto(ByVal pTagImportazione As String, ByRef pAnagrafica As CAnagrafica, ByVal pCC As CContoCorrente) As CPonteAnagraficaConto
        Dim oPAC As New CPonteAnagraficaConto
        oPAC.SysUtils = pTagImportazione
        oPAC.LinkConto = pCC
        oPAC.LinkAnagrafica = pAnagrafica
        Return oPAC
    End Function
    ''' <summary>
    ''' A unit share without a subject type for common-parts deductions gets the catalogue entry
    ''' whose Valore is "0".
    ''' </summary>
    Public Sub CompletaPonteQuotaUI(ByRef pQuota As CPonteQuotaUI)
        If Not AssignedAndSet(pQuota.LinkTipologiaSoggettoDetrazionePartiComuni) Then
            pQuota.LinkTipologiaSoggettoDetrazionePartiComuni = MainDB.
                TrovaCollezioneGlobale("TipologiaSoggettoLavoriPartiComuni").
                TrovaIlPrimoDalValoreDelCampo("Valore", "0", False)
        End If
    End Sub
    ''' <summary>
    ''' Overridable so subclasses can add their own exercise defaults. The base sets type "ORD" when
    ''' none is set and creates the accounts when the exercise has none; CreaEsercizioFittizio,
    ''' CreaEsercizioInizialeFittizio and the munifex variant call it before saving.
    ''' </summary>
    Public Overridable Sub CompletaEsercizio(ByRef pEsercizio As CEsercizio, ByVal pGruppoLog As String)
        If Not AssignedAndSet(pEsercizio.LinkTipo) Then
            pEsercizio.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiEsercizi").
                                        TrovaIlPrimoDalValoreDelCampo("Valore", "ORD", False)
        End If
        If pEsercizio.ContiEsercizio.Count = 0 Then
            pEsercizio.InizializzaConti()
        End If
    End Sub
    Public Sub CompletaCapitolo(ByRef pCapitolo As CCapitolo)
        If Not AssignedAndSet(pCapitolo.LinkTipo) Then
            pCapitolo.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiCapitoli").
                                    TrovaIlPrimoDalValoreDelCampo("Valore", "GEN", False)
        End If
        ' When the chapter follows the exercise dates, they are read through its millesimal table,
        ' so LinkTabellaMillesimale must already be set.
        If pCapitolo.UsaDateEsercizio Then
            pCapitolo.DataInizio = pCapitolo.LinkTabellaMillesimale.LinkEsercizio.DataInizio
            pCapitolo.DataFine = pCapitolo.LinkTabellaMillesimale.LinkEsercizio.DataFine
        End If
    End Sub
    Public Sub CompletaSottocapitolo(ByRef pSottocapitolo As CSottocapitolo)
        ' Table inheritance comes first so the sub-chapter has the chapter's table before it
        ' copies the chapter's dates.
        If pSottocapitolo.UsaTabellaCapitolo Then
            pSottocapitolo.LinkTabellaMillesimale = pSottocapitolo.LinkCapitolo.LinkTabellaMillesimale
        End If
        If pSottocapitolo.UsaDateCapitolo Then
            pSottocapitolo.DataInizio = pSottocapitolo.LinkCapitolo.DataInizio
            pSottocapitolo.DataFine = pSottocapitolo.LinkCapitolo.DataFine
        End If
    End Sub
    ''' <summary>
    ''' A table without a type gets the millesimi type, and a missing code falls back to the
    ''' description, as CreaTabellaFittizia relies on.
    ''' </summary>
    Public Sub CompletaTabellaMillesimale(ByRef pTabella As CTabellaMillesimale)
        If Not AssignedAndSet(pTabella.LinkTipo) Then
            pTabella.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiTabelleMillesimale").
                                    TrovaIlPrimoDalValoreDelCampo("Valore", eTipoTabellaMillesimale.eTTM_Millesimi, False)
        End If
        If pTabella.Codice = "" Then
            pTabella.Codice = pTabella.Descrizione
        End If
    End Sub

    ''' <summary>
    ''' Finds the person share of a person on a unit in an exercise, first by import tag and then
    ''' through the exercise itself. With no role given, the tag search and the exercise search both
    ''' try every role in TipiRuoli. A share found by the exercise is stamped with its tag and saved
    ''' if changed, so the next lookup finds it by tag directly.
    ''' </summary>
    Public Overridable Function GetQuotaPersona(ByRef pEsercizio As CEsercizio, ByRef pAnagrafica As CAnagrafica, ByRef pUI As CUnitàImmobiliare, ByRef pRuolo As CCatalogo, ByVal pRiferimento As String,
                                       ByVal pAvvisaSeNonTrovato As Boolean, ByVal pGruppoLog As String) As CQuotaPersona
        Dim oCollRuoli As New CPerCollection(GetType(CAnagrafica))
        Dim oQP As CQuotaPersona = Nothing
        Dim oTesto As String, oMsg As CMessaggio
        Dim oStr As String
        Dim oStr_Ruolo As String = ""

        ' Example: exercise 5, person 17, unit 42 and a role whose Valore is "PR" give
        ' prefix=5_17_42_PR plus the closing mark. An empty result means an Id was 0, and then the
        ' method moves straight to the not-found handling.
        oStr = GetTagImportazioneQuotaPersona(pEsercizio.Id, pAnagrafica.Id, pUI.Id, pGruppoLog, pRuolo)
        If oStr <> "" Then
            oQP = GetOggettoImportato(GetType(CQuotaPersona), oStr, False, pGruppoLog, "")
            If Not AssignedAndSet(oQP) Then
                If Not AssignedAndSet(pRuolo) Then
                    For Each oRuolo As CCatalogo In MainDB.TrovaCollezioneGlobale("TipiRuoli")
                        oStr = GetTagImportazioneQuotaPersona(pEsercizio.Id, pAnagrafica.Id, pUI.Id, pGruppoLog, oRuolo)
                        oQP = GetOggettoImportato(GetType(CQuotaPersona), oStr, False, pGruppoLog, "")
                        If AssignedAndSet(oQP) Then Exit For
                    Next oRuolo
                End If
                If Not AssignedAndSet(oQP) Then
                    Dim oColl As New CPerCollection(GetType(CCatalogo))
                    If AssignedAndSet(pRuolo) Then
                        oColl.AggiungiNuovo(pRuolo)
                    Else
                        oColl = MainDB.TrovaCollezioneGlobale("TipiRuoli")
                    End If
                    For Each oRuolo As CCatalogo In oColl
                        oQP = pEsercizio.GetQuotaPersona(pAnagrafica, pUI, oRuolo)
                        If AssignedAndSet(oQP) Then
                            'Metto su DB che l'oggetto è già stato importato
                            oStr = GetTagImportazioneQuotaPersona(pEsercizio.Id, pAnagrafica.Id, pUI.Id, pGruppoLog, pRuolo)
                            oQP.SysUtils = TestoValore_SetStringa(oQP.SysUtils, oStr, "|")
                            ' An unchanged share is left as it is; a changed one is saved before
                            ' the loop exits, so the stamp reaches the database.
                            If oQP.State = PerState.psNoModificato Then
                                Exit For
                            Else
                                oQP.Persisti(True, True, True)
                            End If
                            Exit For
                        End If
                    Next oRuolo
                End If
            End If
        End If
        If Not AssignedAndSet(oQP) Then
            If pAvvisaSeNonTrovato Then
                pUI.CalcolaCodiceEdificioCodiceScalaInterno(oStr_Ruolo)
                oTesto = cCODERR_NominativoNonTrovatoInUI & " - " & pEsercizio.NomeEsteso & " - nominativo " & pAnagrafica.RagioneSociale & " non trovato nell'U.I. " & oStr_Ruolo
                If AssignedAndSet(pRuolo) Then
                    oTesto &= " (ruolo " & pRuolo.Descrizione & ")"
                End If
                oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, pGruppoLog)
                oMsg.RiferimentiAggiuntivi = pRiferimento
                oMsg.Oggetto = pUI
                LOG_AggiungiMessaggio(LOG, oMsg, 999)
            End If
        End If
        Return oQP
    End Function
    ''' <summary>
    ''' Builds the person-share tag prefix=exerciseId_personId_unitId_role plus closing mark. An
    ''' Integer compared with Nothing tests for 0, so any Id still 0 is logged and gives "". With no
    ''' role, the owner role's Valore is used.
    ''' </summary>
    Public Overridable Function GetTagImportazioneQuotaPersona(ByVal pIdEsercizio As Integer, ByVal pIdAnagrafica As Integer, ByVal pIdUI As Integer, ByVal pGruppoLog As String, Optional ByRef pRuolo As CCatalogo = Nothing) As String
        If pIdEsercizio <> Nothing AndAlso pIdAnagrafica <> Nothing AndAlso pIdUI <> Nothing Then
            Dim oStr As String
            oStr = GetPrefissoTAG() & "=" & pIdEsercizio & "_" & pIdAnagrafica & "_" & pIdUI
            If AssignedAndSet(pRuolo) Then
                oStr &= "_" & pRuolo.Valore
            Else
                oStr &= "_" & LinkProprietario.Valore
            End If
            oStr &= GetChiusuraTagImportazione()
            Return oStr
        Else
            Dim oMsg As New CMessaggio(My.Resources.Lvw_Errore16, "Calcolo TAG Quota Persona", pGruppoLog)
            LOG.Add(oMsg)
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Variant of CreaEsercizioFittizio: no check for existing units and always persisted. It saves
    ''' the exercise first, then imports and tags person shares (role left out of the tag) and saves
    ''' again. Returns Nothing whenever either save fails.
    ''' </summary>
    Public Function CreaEsercizioFittizio_munifex(ByVal pCondominio As CCondominio, ByVal pTagImportazione As String, ByVal pNome As String, ByVal pNomeEsteso As String, ByVal pDataInizio As Date, ByVal pDataFine As Date, ByVal pGruppoLog As String) As CEsercizio
        Dim oMsg As CMessaggio
        Dim oEs As New CEsercizio
        oEs.LinkCondominio = pCondominio
        oEs.NomeEsteso = pNomeEsteso
        oEs.LinkAmministratore = pCondominio.LinkRappresentanteFiscale
        oEs.Nome = pNome
        oEs.DataInizio = pDataInizio
        oEs.DataFine = pDataFine
        oEs.SysUtils = TestoValore_SetStringa(oEs.SysUtils, pTagImportazione, "|")
        CompletaEsercizio(oEs, pGruppoLog)
        If oEs.Persisti = ErrorCodes.Ok Then
            oMsg = New CMessaggio(My.Resources.Lvw_Ok16, "Creato esercizio " & pNomeEsteso, pGruppoLog)
            LOG.Add(oMsg)
            ' The shares are added only after the first save, so oEs.Id is set and
            ' GetTagImportazioneQuotaPersona does not reject a zero exercise Id.
            If oEs.QuotePersona.Count = 0 Then
                oEs.ImportaQuotePersona(Nothing)
                For Each oQp As CQuotaPersona In oEs.QuotePersona
                    oQp.SysUtils = TestoValore_SetStringa(oQp.SysUtils, GetTagImportazioneQuotaPersona(oEs.Id, oQp.LinkAnagrafica.Id, oQp.LinkUI.Id, pGruppoLog), "|")
                Next oQp
                If oEs.Persisti = ErrorCodes.Ok Then
                    oMsg = New CMessaggio(My.Resources.Lvw_Ok16, "Nominativi inseriti correttamente nell'esercizio " & pNomeEsteso, pGruppoLog)
                    LOG.Add(oMsg)
                    Return oEs
                Else
                    oMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Errore nella creazione dei nominativi all'interno dell'esercizio " & pNomeEsteso, pGruppoLog)
                    LOG.Add(oMsg)
                End If
            Else
                Return oEs
            End If
        Else
            oMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Errore nella creazione dell'esercizio " & pNomeEsteso, pGruppoLog)
            LOG.Add(oMsg)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds an object of the given type by its import tag in SysUtils. An empty tag returns
    ''' Nothing with no message; a missing object returns Nothing and is logged only on request.
    ''' </summary>
    Public Function GetOggettoImportato(ByVal pTipo As Type, ByVal pTagImportazione As String, ByVal pAvvisaSeNonTrovato As Boolean, ByVal oGruppoLog As String, ByVal pRiferimento As String) As CPerElement
        If pTagImportazione <> "" Then
            Dim oSYS As CPerElement = SysUtils_GetOggetto(pTipo, pTagImportazione)
            If Not AssignedAndSet(oSYS) Then
                If pAvvisaSeNonTrovato Then
                    Dim oStr As String = pRiferimento
                    oStr = Txt_ConcatenaStringa(oStr, """" & pTipo.Name & """ non trovato (" & pTagImportazione & ")", " - ")
                    Dim oMsg As New CMessaggio(My.Resources.Lvw_Errore16, oStr, oGruppoLog)
                    LOG.Add(oMsg)
                End If
                Return oSYS
            Else
                Return oSYS
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Finds an object by a text field, first with an exact match and then by comparing with spaces
    ''' removed and in lower case, taking the first match. An empty field name or value returns
    ''' Nothing with no query.
    ''' </summary>
    Public Function GetOggettoDaCampoTesto(ByVal pTipo As Type, ByVal pNomeCampo As String, ByVal pValoreCampo As String, ByVal pAvvisaSeNonTrovato As Boolean, ByVal oGruppoLog As String, ByVal pRiferimento As String) As CPerElement
        If pValoreCampo <> "" AndAlso pNomeCampo <> "" Then
            Dim oElem As CPerElement = MainDB.CaricaOggettoDaCampoTesto(pTipo, pNomeCampo, pValoreCampo, False)
            If Not AssignedAndSet(oElem) Then
                ' A new instance is created only to read the table name for the subquery; it is
                ' not saved.
                Dim oNuovo As CPerElement = CType(IstanziaNuovoOggetto(pTipo), CPerElement)
                Dim oSQL As String
                Dim oColl As New CPerCollection(pTipo)
                oSQL = "(Select " & oNuovo.NomeTabella & ".id"
                oSQL &= " From " & oNuovo.NomeTabella
                ' "Via  Roma" and "viaroma" compare equal, because both sides lose spaces and
                ' case, and the value is also trimmed.
                oSQL &= " Where (" & MainDB.SqlLower & "(" & MainDB.SqlReplace(pNomeCampo, " ", "") & ") = " &
                    MainDB.SqlString(pValoreCampo.Trim.ToLower.Replace(" ", "")) & ")"
                oSQL &= ")"
                oColl.ListaCondizioni.AggiungiFiltro("", "Id", " In ", oSQL)
                oColl.Carica()
                If oColl.Count > 0 Then
                    oElem = oColl(0)
                End If
                If Not AssignedAndSet(oElem) Then
                    If pAvvisaSeNonTrovato Then
                        Dim oMsg As CMessaggio
                        Dim oStr As String = cCODERR_DatoNonTrovatoInArchivio & " - dato non trovato in archivio: " & pValoreCampo
                        oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oStr, oGruppoLog)
                        oMsg.RiferimentiAggiuntivi = pRiferimento
                        LOG.Add(oMsg)
                    End If
                End If
            End If
            Return oElem
        End If
        Return Nothing
    End Function
End Class
