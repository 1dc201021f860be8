''' <summary>
''' The base catalogue entries that the installation itself reads before the patches that add to them: the types whose
''' Valore is an enum of the program (addresses "TipiIndirizzi" = eTipoIndirizzo, read by Descrizione "Residenza" when
''' the studio and its administrator are created; millesimal tables "TipiTabelleMillesimale" = eTipoTabellaMillesimale;
''' banks "TipiBanca" = eTipoBanca; accounting entries "TipiRegistrazione" = eTipoRegistrazioneContabile), the courtesy title "Spettabile" ("TipiTitoliOnorifici", Valore "SP"), the agenda
''' types (the patches read "TipiAgenda" by Valore before the agenda patch is reached in their list) and the text layout
''' of the meeting notice ("TipiImpaginazioneTesto", Valore "CA", read by the patch that adds the default notice
''' templates) and of the receipts ("TipiImpaginazione", Valore "RC"), the domains that patches add their own sub-domain to, the unit, person and contact types, a person's sex and the assembly, minutes, vote and work order types that the
''' forms read by Valore. A new archive has an empty catalogue, so the installer fills these right after loading the global
''' lists; entries already present are kept.
''' </summary>
Partial Public Module mMSPatch

    Public Function PatchCreaCataloghiDiBase(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean
        Dim lOk As Boolean = True
        If Not CreaVociDaEnum("TipiIndirizzi", GetType(eTipoIndirizzo)) Then lOk = False
        If Not CreaVociDaEnum("TipiTabelleMillesimale", GetType(eTipoTabellaMillesimale)) Then lOk = False
        If Not CreaVociDaEnum("TipiBanca", GetType(eTipoBanca)) Then lOk = False
        If Not CreaVociDaEnum("TipiRegistrazione", GetType(eTipoRegistrazioneContabile)) Then lOk = False
        ' The general payment operation (eOperazioneRegistrazioneContabilePagamento.eORCP_Generale = 0, read by Valore by the CSV invoice import).
        If CatalogoGlobale_Crea("TipiOperazioniPagamento", "Gen.", "Generale", True, Nothing, True, False, CStr(eOperazioneRegistrazioneContabilePagamento.eORCP_Generale), "", 0, True) Is Nothing Then lOk = False
        ' The payment types of the first lists, that the e-invoice patch finds by Valore and renames to their codes: "2"
        ' cash (MP01), "1" cheque (MP02), "3" bank transfer (MP05, read by the certifications and the transfer flows),
        ' "5" MAV (MP13), "6" bank slip (MP07). Made only while that patch is not recorded as run (Gruppo 'PATCH', Sotto_Gruppo
        ' its name): after the renaming their old values are missing, and each start would add them again.
        If MainDB.LeggiDaSqlConParametri("Select Count(*) From Parametri Where Gruppo = @p0 And Sotto_Gruppo = @p1", "PATCH", NameOf(PatchAggiornaTipoPagamentoPerFatturaElettronica)) = "0" Then
            For Each lTipo As String() In {New String() {"2", "Contanti"}, New String() {"1", "Assegno"}, New String() {"3", "Bonifico"},
                                           New String() {"5", "MAV"}, New String() {"6", "Bollettino"}}
                If CatalogoGlobale_Crea("TipiPagamento", "", lTipo(1), True, Nothing, True, False, lTipo(0), "", 0, True) Is Nothing Then lOk = False
            Next
        End If
        ' The origins of the instalment slips that the flows and the slip print find by Valore (the patches add RH, BPP, CSV).
        If Not CreaDominioCatalogo("OrigineBarcode") Then lOk = False
        For Each lOrigine As String() In {New String() {"MAV", "MAV"}, New String() {"FR", "Freccia"}, New String() {"BOL", "Prospetto rate"}}
            If CatalogoGlobale_Crea("OrigineBarcode", lOrigine(0), lOrigine(1), True, Nothing, True, False, lOrigine(0), "", 0, True) Is Nothing Then lOk = False
        Next
        If Not CreaDominioCatalogo("TipiTitoliOnorifici") Then lOk = False
        If CatalogoGlobale_Crea("TipiTitoliOnorifici", "Spett.", "Spettabile", True, Nothing, False, False, "SP", "", 0, True) Is Nothing Then lOk = False
        If Not PatchCreaCatalogoAgenda(vSender, vCheckList) Then lOk = False
        If Not CreaDominioCatalogo("TipiImpaginazioneTesto") Then lOk = False
        If CatalogoGlobale_Crea("TipiImpaginazioneTesto", "CA", "Convocazione assemblea", True, Nothing, True, True, "CA", "", 0, True) Is Nothing Then lOk = False
        ' The layout of the receipts' print models (Valore "RC", read by the receipt's print options).
        If Not CreaDominioCatalogo("TipiImpaginazione") Then lOk = False
        If CatalogoGlobale_Crea("TipiImpaginazione", "RC", "Ricevuta incasso", True, Nothing, True, False, "RC", "", 0, True) Is Nothing Then lOk = False
        ' The subject types of the works on common parts: the patch that renames them reads "0" and "1".
        If Not CreaDominioCatalogo("TipologiaSoggettoLavoriPartiComuni") Then lOk = False
        If CatalogoGlobale_Crea("TipologiaSoggettoLavoriPartiComuni", "0", "Proprietario / Nudo proprietario", True, Nothing, True, False, "0", "", 0, True) Is Nothing Then lOk = False
        If CatalogoGlobale_Crea("TipologiaSoggettoLavoriPartiComuni", "1", "Titolare di un diritto reale o personale di godimento", True, Nothing, True, False, "1", "", 0, True) Is Nothing Then lOk = False
        ' The invoice type that the October 2020 e-invoice patch renames.
        If Not CreaDominioCatalogo("TipiFattura") Then lOk = False
        If CatalogoGlobale_Crea("TipiFattura", "TD20", "Autofattura per regolarizzazione e integrazione delle fatture", True, Nothing, False, False, "TD20", "", 0, True) Is Nothing Then lOk = False
        ' The document types of the first e-invoice layout, read by the TipoDocumento of an imported invoice (TD01 invoice,
        ' TD04 credit note) and by the utility flows (TD01).
        For Each lTipo As String() In {New String() {"TD01", "Fattura"}, New String() {"TD02", "Acconto/anticipo su fattura"},
                                       New String() {"TD03", "Acconto/anticipo su parcella"}, New String() {"TD04", "Nota di credito"},
                                       New String() {"TD05", "Nota di debito"}, New String() {"TD06", "Parcella"}}
            If CatalogoGlobale_Crea("TipiFattura", lTipo(0), lTipo(1), True, Nothing, False, False, lTipo(0), "", 0, True) Is Nothing Then lOk = False
        Next
        ' The domains that patches find by Descrizione (Dominio 'Catalogo', Sotto_Dominio 'Tipi_Dominio') before adding
        ' their own sub-domain: units (TipologiaImmobiliareAbitativa), payment checks (TipiVerificaPagamento), tax lists
        ' (F24_TipoVersamentoCumulativo), e-invoicing (SDI_StatoXML, CondizioniPagamento).
        For Each lDominio As String In New String() {"Unità Immobiliari", "Registrazioni Contabili Pagamenti", "Fiscali", "FatturazioneElettronica"}
            If Not CreaRadiceDominio(lDominio) Then lOk = False
        Next
        ' The cadastral and residential types a new unit gets (read by Valore "F" and "A").
        If Not CreaDominioCatalogo("TipologiaImmobileCatastale") Then lOk = False
        If CatalogoGlobale_Crea("TipologiaImmobileCatastale", "F", "Fabbricato", True, Nothing, True, False, "F", "", 0, True) Is Nothing Then lOk = False
        If Not CreaDominioCatalogo("TipologiaImmobiliareAbitativa") Then lOk = False
        If CatalogoGlobale_Crea("TipologiaImmobiliareAbitativa", "A", "Unità abitativa", True, Nothing, True, False, "A", "", 0, True) Is Nothing Then lOk = False
        ' The cross-border type a person has when none is set (Valore "N.D."), read whenever a person is opened.
        If Not CreaDominioCatalogo("TipoFrontalieroSvizzero") Then lOk = False
        If CatalogoGlobale_Crea("TipoFrontalieroSvizzero", "N.D.", "Non definito / Non pertinente", True, Nothing, True, False, "N.D.", "", 0, True) Is Nothing Then lOk = False
        ' The contact types read by Valore: phone, mobile, fax, e-mail (a PEC is an e-mail contact with its flag) and web
        ' site (the studio's contacts in every print heading).
        If Not CreaDominioCatalogo("TipiRecapiti") Then lOk = False
        If CatalogoGlobale_Crea("TipiRecapiti", "Tel.", "Telefono", True, Nothing, True, False, "tel", "", 0, True) Is Nothing Then lOk = False
        If CatalogoGlobale_Crea("TipiRecapiti", "Cell.", "Cellulare", True, Nothing, True, False, "cell", "", 0, True) Is Nothing Then lOk = False
        If CatalogoGlobale_Crea("TipiRecapiti", "Fax", "Fax", True, Nothing, True, False, "fax", "", 0, True) Is Nothing Then lOk = False
        If CatalogoGlobale_Crea("TipiRecapiti", "Email", "Email", True, Nothing, True, False, "email", "", 0, True) Is Nothing Then lOk = False
        If CatalogoGlobale_Crea("TipiRecapiti", "Web", "Sito web", True, Nothing, True, False, "www", "", 0, True) Is Nothing Then lOk = False
        ' The year types read by Valore (ordinary "ORD" and its opening year "INI", extraordinary "STRA") and the general
        ' chapter type "GEN" that new chapters get.
        If Not CreaDominioCatalogo("TipiEsercizi") Then lOk = False
        If CatalogoGlobale_Crea("TipiEsercizi", "Ord.", "Ordinario", True, Nothing, True, False, "ORD", "", 0, True) Is Nothing Then lOk = False
        If CatalogoGlobale_Crea("TipiEsercizi", "Stra.", "Straordinario", True, Nothing, True, False, "STRA", "", 0, True) Is Nothing Then lOk = False
        If CatalogoGlobale_Crea("TipiEsercizi", "Iniz.", "Iniziale", True, Nothing, True, False, "INI", "", 0, True) Is Nothing Then lOk = False
        ' The entry type of the movements between funds and accounts, read by Valore "MOV" (Movimenti fondi).
        If CatalogoGlobale_Crea("TipiRegistrazione", "MOV", "Movimento", True, Nothing, True, False, "MOV", "", 0, True) Is Nothing Then lOk = False
        If Not CreaDominioCatalogo("TipiCapitoli") Then lOk = False
        If CatalogoGlobale_Crea("TipiCapitoli", "Gen.", "Generale", True, Nothing, True, False, "GEN", "", 0, True) Is Nothing Then lOk = False
        ' The roles of a person in a unit, read by Valore: owner, bare owner, usufructuary, tenant (in this order).
        If Not CreaDominioCatalogo("TipiRuoli") Then lOk = False
        If CatalogoGlobale_Crea("TipiRuoli", "Propr.", "Proprietario", True, Nothing, True, False, "PR", "Proprietari", 1, True) Is Nothing Then lOk = False
        If CatalogoGlobale_Crea("TipiRuoli", "Nudo pr.", "Nudo proprietario", True, Nothing, True, False, "NP", "Nudi proprietari", 2, True) Is Nothing Then lOk = False
        If CatalogoGlobale_Crea("TipiRuoli", "Usufr.", "Usufruttuario", True, Nothing, True, False, "USU", "Usufruttuari", 3, True) Is Nothing Then lOk = False
        If CatalogoGlobale_Crea("TipiRuoli", "Inquil.", "Inquilino", True, Nothing, True, False, "IN", "Inquilini", 4, True) Is Nothing Then lOk = False
        ' The withholding tax codes the fiscal jobs read by Valore (suppliers' withholding, F24, CU, 770); the patches add
        ' only 1628, 6782 and the late-payment codes.
        For Each lCodice As String In {"1040", "1038", "1019", "1020"}
            If CatalogoGlobale_Crea("CodiciTributoF24", lCodice, lCodice, True, Nothing, True, False, lCodice, "", 0, True) Is Nothing Then lOk = False
        Next
        ' A person's sex (eSesso, read by Valore: "1" male, "2" female; the combo shows "M" or "F") for the tax code and the
        ' fiscal forms.
        If Not CreaDominioCatalogo("Sesso") Then lOk = False
        For Each lSesso As eSesso In {eSesso.Maschio, eSesso.Femmina}
            If CatalogoGlobale_Crea("Sesso", lSesso.ToString.Substring(0, 1), lSesso.ToString, True, Nothing, True, False, CStr(CInt(lSesso)), "", 0, True) Is Nothing Then lOk = False
        Next
        ' The types of assemblies, minutes and votes and the work orders' priorities and outcomes that their combos offer
        ' (the outcome "COMPL" is the one a work order gets when it is closed): list, short description, description, value.
        For Each lVoce As String() In {New String() {"TipiAssemblea", "Ord.", "Ordinaria", "ORD"}, New String() {"TipiAssemblea", "Straord.", "Straordinaria", "STRA"},
                                       New String() {"TipiVerbali", "Assemblea", "Verbale di assemblea", "ASS"},
                                       New String() {"TipiVerbali", "Consiglio", "Verbale del consiglio di condominio", "CONS"},
                                       New String() {"TipiVotazioniVerbale", "Semplice", "Maggioranza semplice", "SEMPL"},
                                       New String() {"TipiVotazioniVerbale", "Qualificata", "Maggioranza qualificata", "QUAL"},
                                       New String() {"TipiVotazioniVerbale", "Unanimità", "Unanimità", "UNAN"},
                                       New String() {CSchedaLavoro.NOME_CATALOGO_PRIORITA, "Alta", "Alta", "1"}, New String() {CSchedaLavoro.NOME_CATALOGO_PRIORITA, "Media", "Media", "2"},
                                       New String() {CSchedaLavoro.NOME_CATALOGO_PRIORITA, "Bassa", "Bassa", "3"},
                                       New String() {CSchedaLavoro.NOME_CATALOGO_ESITI, "Completata", "Completata", "COMPL"},
                                       New String() {CSchedaLavoro.NOME_CATALOGO_ESITI, "Annullata", "Annullata", "ANN"}}
            If Not CreaDominioCatalogo(lVoce(0)) Then lOk = False
            If CatalogoGlobale_Crea(lVoce(0), lVoce(1), lVoce(2), True, Nothing, True, False, lVoce(3), "", 0, True) Is Nothing Then lOk = False
        Next
        Return lOk
    End Function

    ''' <summary>
    ''' One protected entry of the global list pNomeCollezione for each member of pEnum with a value above 0: Valore is
    ''' the member's value, Descrizione its name without the prefix (eTI_Residenza gives "Residenza").
    ''' </summary>
    Private Function CreaVociDaEnum(pNomeCollezione As String, pEnum As Type) As Boolean
        Dim lOk As Boolean = CreaDominioCatalogo(pNomeCollezione)
        Dim lFatti As New List(Of Integer)
        ' Members in their declared order: a value given again under another name (an alias) keeps its first name.
        For Each lMembro As Reflection.FieldInfo In pEnum.GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
            Dim lValore As Integer = CInt(lMembro.GetValue(Nothing))
            If lValore <= 0 OrElse lFatti.Contains(lValore) Then Continue For
            lFatti.Add(lValore)
            Dim lDescrizione As String = lMembro.Name.Substring(lMembro.Name.IndexOf("_"c) + 1).Replace("_", " ")
            If CatalogoGlobale_Crea(pNomeCollezione, Txt_Tronca(lDescrizione.ToUpper, 5), lDescrizione, True, Nothing, True, False, CStr(lValore), "", 0, True) Is Nothing Then lOk = False
        Next
        Return lOk
    End Function

    ''' <summary>
    ''' The rows that declare the catalogue list behind the global list pNomeCollezione (whose filters give its Dominio
    ''' and Sotto_Dominio): the domain (Dominio 'Catalogo', Sotto_Dominio 'Tipi_Dominio', Descrizione = the domain) and
    ''' its sub-domain (Dominio = the domain, Sotto_Dominio 'Tipi_Sotto_Dominio', Descrizione = the sub-domain). Rows
    ''' already present are kept.
    ''' </summary>
    Private Function CreaDominioCatalogo(pNomeCollezione As String) As Boolean
        Dim lDominio As String = ""
        Dim lSottoDominio As String = ""
        For Each lFiltro As CPerFiltro In MainDB.TrovaCollezioneGlobale(pNomeCollezione).ListaCondizioni
            If String.Equals(lFiltro.Campo, "Dominio", StringComparison.OrdinalIgnoreCase) Then lDominio = CStr(lFiltro.Valore).Trim("'"c)
            If String.Equals(lFiltro.Campo, "Sotto_Dominio", StringComparison.OrdinalIgnoreCase) Then lSottoDominio = CStr(lFiltro.Valore).Trim("'"c)
        Next
        If lDominio = "" OrElse lSottoDominio = "" Then Return True

        Dim lRighe As CPerCollection = CaricaRigheDomini()
        Dim lOk As Boolean = True
        If Not EsisteRigaCatalogo(lRighe, "Catalogo", "Tipi_Dominio", lDominio) Then
            lOk = lOk AndAlso SalvaRigaCatalogo("Catalogo", "Tipi_Dominio", lDominio)
        End If
        If Not EsisteRigaCatalogo(lRighe, lDominio, "Tipi_Sotto_Dominio", lSottoDominio) Then
            lOk = lOk AndAlso SalvaRigaCatalogo(lDominio, "Tipi_Sotto_Dominio", lSottoDominio)
        End If
        Return lOk
    End Function

    ''' <summary>
    ''' Only the row that declares the domain pDominio (Dominio 'Catalogo', Sotto_Dominio 'Tipi_Dominio'), for the
    ''' patches that add their sub-domain to it themselves. A row already present is kept.
    ''' </summary>
    Private Function CreaRadiceDominio(pDominio As String) As Boolean
        If EsisteRigaCatalogo(CaricaRigheDomini(), "Catalogo", "Tipi_Dominio", pDominio) Then Return True
        Return SalvaRigaCatalogo("Catalogo", "Tipi_Dominio", pDominio)
    End Function

    ''' <summary>The rows of the catalogue that declare its domains and sub-domains.</summary>
    Private Function CaricaRigheDomini() As CPerCollection
        Dim lRighe As New CPerCollection(True, Nothing, MainDB)
        lRighe.LimitaRecordRisultati = False
        lRighe.ListaCondizioni.Add(New CPerFiltro("", "Sotto_Dominio", "IN", "('Tipi_Dominio', 'Tipi_Sotto_Dominio')", True, "", "FiltroSotto_Dominio"))
        lRighe.CaricaElementi(GetType(CCatalogo), "Domini del catalogo", True, TipoCaricamentoFigli.Delegato, MainDB)
        Return lRighe
    End Function

    Private Function EsisteRigaCatalogo(pRighe As CPerCollection, pDominio As String, pSottoDominio As String, pDescrizione As String) As Boolean
        For Each lRiga As CCatalogo In pRighe
            If String.Equals(lRiga.Dominio, pDominio, StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(lRiga.SottoDominio, pSottoDominio, StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(lRiga.Descrizione, pDescrizione, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Private Function SalvaRigaCatalogo(pDominio As String, pSottoDominio As String, pDescrizione As String) As Boolean
        Dim lRiga As New CCatalogo
        lRiga.Dominio = pDominio
        lRiga.SottoDominio = pSottoDominio
        lRiga.Proteggi = True
        lRiga.Descrizione = pDescrizione
        lRiga.DescrizioneBreve = pDescrizione
        lRiga.DescrizionePlurale = pDescrizione
        If lRiga.Persisti(True, True, False, Nothing, False, True, True) <> SQL_RISULTATO.SR_OK Then
            MainController.ScriviLog(TipoLog.Errore, "PatchCreaCataloghiDiBase", "Impossibile creare la voce di catalogo " & pDominio & " / " & pDescrizione, MainDB.UltimoMessaggioErrore)
            Return False
        End If
        Return True
    End Function

End Module
