Imports System.Reflection
Imports System.Text

''' <summary>
''' Persistence, detail loading and editing come from CPerElement; this class only declares its
''' fields in the constructor and overrides the hooks that base class calls.
''' </summary>
Public Class CContatore_Lettura
  Inherits CPerElement

#Region "Private Members"
  ''' <summary>
  ''' Backing store for LettureUI; the property getter fills it through ElencoDettagli.Carica.
  ''' </summary>
  Private fCollLettureUI As CPerDetails
  ''' <summary>
  ''' Backing store for Fasce; the property getter fills it the same way.
  ''' </summary>
  Private fCollFasce As CPerDetails
  ''' <summary>
  ''' When True, VerificaElemento skips the table, band-overlap and date checks but still runs the
  ''' bill, coefficient and base checks; Persisti sets it back to False after every validated save.
  ''' </summary>
  Private mIgnoraValidazione As Boolean
  ''' <summary>
  ''' Distinct units cached by UnitàImmobiliari(True); it stays Nothing until a recalculation has
  ''' run or the setter is used.
  ''' </summary>
  Private mUnitàImmobiliari As CPerCollection
  ''' <summary>
  ''' Set by AggiornaImportiLettureUI to the number of distinct units among the unit readings.
  ''' </summary>
  Private mNumeroUI As Decimal = 0
  ''' <summary>
  ''' Cached sum of ImportoDaLettura over all unit readings, written only through the
  ''' TotaleImportoDaLetture setter.
  ''' </summary>
  Private mTotaleImportoDaLetture As Decimal
  ''' <summary>
  ''' Cached sum of Consumo over all unit readings, read through TotaleConsumoDaLetture.
  ''' </summary>
  Private mTotaleConsumooDaLetture As Decimal
  ''' <summary>
  ''' Dirty flag for the cached totals; see ServeRicalcoloImporti for how a True value spreads to
  ''' the unit readings.
  ''' </summary>
  Private mServeRicalcoloImporti As Boolean = False
#End Region

  Public Sub New()
    MyBase.New

    VersioneUltimaModificaStruttura = New Version(2, 25)

    DescrizioneTabella = "Letture contatori"
    NomeTabella = "ContatoriLetture"
    NomeSingolo = "Lettura contatore"

    ' Gives "SeqContatoriLetture", so the sequence name follows the table name.
    NomeSequence = "Seq" & NomeTabella

    ElencoCampi.CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, "null")
    ElencoCampi.CreaEAggiungiCampoLinker("Id_Contatore", PerFieldType.ftInteger, GetType(CContatore))
    ElencoCampi.CreaEAggiungiCampo("Annotazioni", PerFieldType.ftString, -1, False, True, "")
    ElencoCampi.CreaEAggiungiCampo("Consumo_Minimo", PerFieldType.ftDouble, 0, False, True, 0)

    ' Non-persistent year Id that the link filters below compare against, so the table combos only
    ' offer tables of one financial year; RichiamaModifica fills it before editing starts.
    Dim vIdEsercizioTabella As CField = ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Id_Esercizio")
    vIdEsercizioTabella.FieldType = PerFieldType.ftInteger
    Dim vFiltroEsercizio As New CPerFiltro("TabelleMillesimali", "Id_Esercizio", "=", "", True, "", "", vIdEsercizioTabella)

    ' The main table link gets three conditions: same year, a join from TabelleMillesimali.Id_Tipo
    ' to Catalogo, and a Catalogo value equal to the enuMillesimiScala type. Only tables of that
    ' type can be picked as the target of the reading.
    Dim vTabellaMillesimaleFilter As New CPerCollection(True, Me, FunzioniEStampeBralaTix.MainDB)
    vTabellaMillesimaleFilter.ListaCondizioni.AggiungiFiltro("TabelleMillesimali", "Id_Esercizio", "=", , , True, " AND ", , , vIdEsercizioTabella)
    vTabellaMillesimaleFilter.ListaCondizioni.AggiungiFiltro("Catalogo", "Id", "=", "TabelleMillesimali.Id_Tipo", , True, " AND ")
    vTabellaMillesimaleFilter.ListaCondizioni.AggiungiFiltro("Catalogo", "Valore", "=", "'" & CPercentualiUI.eTipoPercentuale.enuMillesimiScala & "'", , True, " AND ")
    ElencoCampi.CreaEAggiungiCampoLinker("Id_Tabella_Millesimale", PerFieldType.ftInteger, GetType(CTabellaMillesimale), "", 0, False, False, 0, "", vTabellaMillesimaleFilter.ListaCondizioni)

    ' A new collection is created so the multiplication and sum links get only the year condition,
    ' not the type restriction used for the main table.
    vTabellaMillesimaleFilter = New CPerCollection(True, Me, FunzioniEStampeBralaTix.MainDB)
    vTabellaMillesimaleFilter.ListaCondizioni.AggiungiFiltro("TabelleMillesimali", "Id_Esercizio", "=", , , True, " AND ", , , vIdEsercizioTabella)
    ElencoCampi.CreaEAggiungiCampoLinker("Id_Tabella_Millesimale_Moltiplicazione", PerFieldType.ftInteger, GetType(CTabellaMillesimale), "", 0, True, False, 0, "", vTabellaMillesimaleFilter.ListaCondizioni)
    ElencoCampi.CreaEAggiungiCampoLinker("Id_Tabella_Millesimale_Somma", PerFieldType.ftInteger, GetType(CTabellaMillesimale), "", 0, True, False, 0, "", vTabellaMillesimaleFilter.ListaCondizioni)

    ' String-boolean flag. Persisti reads it to decide whether to keep the rows already in the
    ' millesimal table or to invalidate them and rebuild them from the reading periods.
    ElencoCampi.CreaEAggiungiCampo("Mantieni_Dati_Tabella", PerFieldType.ftStrBool, 1, False, False, "N")

    ElencoCampi.CreaEAggiungiCampo("Tariffa_Canone_1", PerFieldType.ftCurrency, 0, False, True, 0)
    ' Default 100 means the fee applies to the whole consumption; GetRiferimentoCanone1 prints
    ' this value and VerificaElemento treats 0 as the fee being unused.
    ElencoCampi.CreaEAggiungiCampo("Percentuale_Applicazione_Canone_1", PerFieldType.ftDouble, 0, False, True, 100)
    ElencoCampi.CreaEAggiungiCampo("Descrizione_Canone_1", PerFieldType.ftString, -1, False, True, "Tariffa canone depurazione acque")

    ElencoCampi.CreaEAggiungiCampo("Tariffa_Canone_2", PerFieldType.ftCurrency, 0, False, True, 0)
    ElencoCampi.CreaEAggiungiCampo("Percentuale_Applicazione_Canone_2", PerFieldType.ftDouble, 0, False, True, 100)
    ElencoCampi.CreaEAggiungiCampo("Descrizione_Canone_2", PerFieldType.ftString, -1, False, True, "Tariffa canone raccolta acque")

    ElencoCampi.CreaEAggiungiCampo("Quota_Fissa", PerFieldType.ftCurrency, 0, False, True, 0)
    ElencoCampi.CreaEAggiungiCampo("MC_Bolletta", PerFieldType.ftDouble, 0, False, True, 0)
    ElencoCampi.CreaEAggiungiCampo("Importo_Bolletta", PerFieldType.ftCurrency, 0, False, True, 0)
    ElencoCampi.CreaEAggiungiCampo("Spese_Amministrative", PerFieldType.ftCurrency, 0, False, True, 0)
    ElencoCampi.CreaEAggiungiCampo("Aliquota_IVA", PerFieldType.ftCurrency, 0, False, True, 0)
    ElencoCampi.CreaEAggiungiCampo("Applica_Coefficienti_Avanzati", PerFieldType.ftStrBool, 1, False, True, "N")

    ' Catalog link limited to the Contatori_CriterioRettificaConsumi group; VerificaElemento makes
    ' it mandatory whenever Importo_Bolletta is not zero.
    ElencoCampi.CreaEAggiungiCampoLinker("Id_Criterio_Rettifica", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, 0, "Contatori_CriterioRettificaConsumi")

  End Sub

  ''' <summary>
  ''' Rebuilds the band ranges from their maxima. Bands are sorted by massimo; the first minimum
  ''' becomes 0 and each later minimum becomes the previous maximum plus 0.00001, so adjacent bands
  ''' never share an endpoint. Example: maxima 10, 20, 30 give minima 0, 10.00001 and 20.00001. The
  ''' last band's maximum is then raised to 9999999, which leaves the top band open-ended.
  ''' </summary>
  Public Sub AggiornaFasce_MassimiMinimi()
    If Fasce.Validi.Count > 0 Then
      Dim vFascia As CContatore_Lettura_Fascia = Nothing
      Dim vComparer As New CPerElementItemComparer("massimo", SortOrder.Ascending, eCPerElementCompareType.Numero)
      Fasce.Sort(vComparer)
      For i As Integer = 0 To Fasce.Validi.Count - 1
        vFascia = Fasce.Validi(i)
        If i = 0 Then
          vFascia.Minimo = 0
        Else
          vFascia.Minimo = CType(Fasce.Validi(i - 1), CContatore_Lettura_Fascia).Massimo + 0.00001
        End If
      Next i
      ' After the loop vFascia holds the last valid band; the Count > 0 guard ensures it is not
      ' Nothing here.
      vFascia.Massimo = 9999999
    End If
  End Sub

#Region "rende accessibile un array delle unità immobiliari calcolate"
  ''' <summary>
  ''' With pRicalcola True, rebuilds the cache as the distinct units referenced by LettureUI,
  ''' matched by Id. Example: readings for units 5, 5 and 7 yield two units. With False it returns
  ''' whatever was cached last.
  ''' </summary>
  Public Property UnitàImmobiliari(pRicalcola As Boolean) As CPerCollection
    Get
      If pRicalcola Then
        Dim vLetturaUI As CContatore_Lettura_UI
        mUnitàImmobiliari = New CPerCollection(GetType(CUnitàImmobiliare))
        For Each vLetturaUI In LettureUI
          ' Deduplicates by Id, so a unit split into several periods appears once.
          If mUnitàImmobiliari.TrovaIlPrimoDalValoreDelCampo("id", vLetturaUI.LinkUI.Id) Is Nothing Then
            mUnitàImmobiliari.AggiungiNuovo(vLetturaUI.LinkUI)
          End If
        Next vLetturaUI
      End If
      Return mUnitàImmobiliari
    End Get
    Set(value As CPerCollection)
      mUnitàImmobiliari = value
    End Set
  End Property
  Public Property NumeroUI As Decimal
    Get
      Return mNumeroUI
    End Get
    Set(value As Decimal)
      mNumeroUI = value
    End Set
  End Property

  ''' <summary>
  ''' Builds the printable fee line by joining description, tariff and the applied percentage
  ''' (formatted with 2 decimals) with Txt_ConcatenaStringa, each piece using its own separator.
  ''' </summary>
  Public Function GetRiferimentoCanone1() As String
    Dim vStr As String
    vStr = Txt_ConcatenaStringa(vStr, DescrizioneCanone1, " - ")
    vStr = Txt_ConcatenaStringa(vStr, TariffaCanone1, ": ")
    vStr = Txt_ConcatenaStringa(vStr, "(applicata sul " & FormattaNumero(PercentualeApplicazioneCanone1, 2) & "% del consumo)", " ")
    Return vStr
  End Function
  ''' <summary>
  ''' Same layout as GetRiferimentoCanone1, using the second fee's description, tariff and
  ''' percentage.
  ''' </summary>
  Public Function GetRiferimentoCanone2() As String
    Dim vStr As String
    vStr = Txt_ConcatenaStringa(vStr, DescrizioneCanone2, " - ")
    vStr = Txt_ConcatenaStringa(vStr, TariffaCanone2, ": ")
    vStr = Txt_ConcatenaStringa(vStr, "(applicata sul " & FormattaNumero(PercentualeApplicazioneCanone2, 2) & "% del consumo)", " ")
    Return vStr
  End Function

  ''' <summary>
  ''' These wrappers read their field through GetControlValueValido and convert the result to the
  ''' property type; the setters write the typed value back to the field.
  ''' </summary>
  Public Property AliquotaIVA As Decimal
    Get
      Return CDec(getCampo("Aliquota_IVA").GetControlValueValido)
    End Get
    Set(value As Decimal)
      getCampo("Aliquota_IVA").AsCurrency = value
    End Set
  End Property
  Public Property SpeseAmministrative As Decimal
    Get
      Return CDec(getCampo("Spese_Amministrative").GetControlValueValido)
    End Get
    Set(value As Decimal)
      getCampo("Spese_Amministrative").AsCurrency = value
    End Set
  End Property
  Public Property TariffaCanone1 As Decimal
    Get
      Return CDec(getCampo("Tariffa_Canone_1").GetControlValueValido)
    End Get
    Set(value As Decimal)
      getCampo("Tariffa_Canone_1").AsCurrency = value
    End Set
  End Property
  Public Property TariffaCanone2 As Decimal
    Get
      Return CDec(getCampo("Tariffa_Canone_2").GetControlValueValido)
    End Get
    Set(value As Decimal)
      getCampo("Tariffa_Canone_2").AsCurrency = value
    End Set
  End Property
  Public Property QuotaFissa As Decimal
    Get
      Return CDec(getCampo("Quota_Fissa").GetControlValueValido)
    End Get
    Set(value As Decimal)
      getCampo("Quota_Fissa").AsCurrency = value
    End Set
  End Property
  ''' <summary>
  ''' Cubic metres on the bill are stored as a double, unlike the currency fields around it.
  ''' </summary>
  Public Property MCBolletta As Double
    Get
      Return CDbl(getCampo("MC_Bolletta").GetControlValueValido)
    End Get
    Set(value As Double)
      getCampo("MC_Bolletta").AsDouble = value
    End Set
  End Property
  Public Property ImportoBolletta As Decimal
    Get
      Return CDec(getCampo("Importo_Bolletta").GetControlValueValido)
    End Get
    Set(value As Decimal)
      getCampo("Importo_Bolletta").AsCurrency = value
    End Set
  End Property


  ''' <summary>
  ''' Adds the computed list columns. Their names must match exactly the names that
  ''' DoAssegnaEventiACampi looks up, or getCampo there will not find them.
  ''' </summary>
  Public Overloads Overrides Sub DoCreaCampiNonPersistenti(vSender As Object)
    MyBase.DoCreaCampiNonPersistenti(vSender)

    ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Condominio")
    ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Esercizio")
    ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Contatore")
    ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Descrizione_Lista")
    ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_ContatoreLettura_Descrizione_Lista")
  End Sub

  ''' <summary>
  ''' Attaches a calculation handler to each computed column. Three of them also provide the SQL
  ''' used to build distinct-value lists for grouping or filtering.
  ''' </summary>
  Public Overrides Sub DoAssegnaEventiACampi(vSender As Object)
    Dim vCampo As CField

    vCampo = ElencoCampiNonPersistenti.getCampo("Calc_Condominio")
    vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaCondominio)
    vCampo.EventManager.OnGetSelectDistinctGruppo = New CFieldEventManager.GetSelectDistinctGruppoEvent(AddressOf SelectDistinctCondominio)

    vCampo = ElencoCampiNonPersistenti.getCampo("Calc_Esercizio")
    vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaEsercizio)
    vCampo.EventManager.OnGetSelectDistinctGruppo = New CFieldEventManager.GetSelectDistinctGruppoEvent(AddressOf SelectDistinctEsercizio)

    vCampo = ElencoCampiNonPersistenti.getCampo("Calc_Contatore")
    vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaContatore)
    vCampo.EventManager.OnGetSelectDistinctGruppo = New CFieldEventManager.GetSelectDistinctGruppoEvent(AddressOf SelectDistinctContatore)

    vCampo = ElencoCampiNonPersistenti.getCampo("Calc_Descrizione_Lista")
    vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaDescrizioneLista)

    vCampo = ElencoCampiNonPersistenti.getCampo("Calc_ContatoreLettura_Descrizione_Lista")
    vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaContatoreLetturaDescrizioneLista)
  End Sub

  ''' <summary>
  ''' Reuses CalcolaDescrizioneLista through the local string (the ByRef argument carries the result
  ''' back) and puts the meter name in front of it.
  ''' </summary>
  Public Sub CalcolaContatoreLetturaDescrizioneLista(ByRef Sender As Object)
    Dim vStr As String = ""
    CalcolaDescrizioneLista(vStr)
    Sender = LinkContatore.Nome & " - " & vStr
  End Sub

  ''' <summary>
  ''' Returns True for every input, so the call in VerificaElemento never stops validation.
  ''' </summary>
  Public Function VerificaDatiLettureIntermedie(pMostraLog As Boolean) As Boolean
    Return True
  End Function


  Public Property PercentualeApplicazioneCanone1 As Double
    Get
      Return CDbl(getCampo("Percentuale_Applicazione_Canone_1").GetControlValueValido)
    End Get
    Set(value As Double)
      getCampo("Percentuale_Applicazione_Canone_1").AsDouble = value
    End Set
  End Property
  Public Property PercentualeApplicazioneCanone2 As Double
    Get
      Return CDbl(getCampo("Percentuale_Applicazione_Canone_2").GetControlValueValido)
    End Get
    Set(value As Double)
      getCampo("Percentuale_Applicazione_Canone_2").AsDouble = value
    End Set
  End Property

  Public Property ApplicaCoefficientiAvanzati As Boolean
    Get
      Return CBool(getCampo("Applica_Coefficienti_Avanzati").GetControlValueBooleanoValido)
    End Get
    Set(value As Boolean)
      getCampo("Applica_Coefficienti_Avanzati").AsBoolean = value
    End Set
  End Property

  ''' <summary>
  ''' Read by Persisti: when True and the table already has rows, those rows and their percentages
  ''' are kept and amounts are added to them instead of recreating them.
  ''' </summary>
  Public Property MantieniDatiTabella() As Boolean
    Get
      Return CBool(getCampo("Mantieni_Dati_Tabella").GetControlValueBooleanoValido)
    End Get
    Set(value As Boolean)
      getCampo("Mantieni_Dati_Tabella").AsBoolean = value
    End Set
  End Property

  ''' <summary>
  ''' Wraps, in a new collection, the valid unit readings whose Id_UI equals the given unit's Id.
  ''' </summary>
  Public Function GetLettureUI(pUI As CUnitàImmobiliare) As CPerCollection
    Dim vColl As New CPerCollection(True, Me, FunzioniEStampeBralaTix.MainDB)
    vColl.AggiungiSottoCollezione(LettureUI.Validi.TrovaDalValoreDelCampo("Id_UI", pUI.Id), True, False, False, True)
    Return vColl
  End Function
  ''' <summary>
  ''' Returns the unit's reading with the latest DataF. A later reading replaces the current pick
  ''' only when its DataF is strictly greater, so on equal end dates the first one wins. Example:
  ''' end dates 31/03 and 30/06 return the 30/06 reading. With no readings, the freshly created
  ''' empty reading is returned, never Nothing.
  ''' </summary>
  Public Function GetUltimaLetturaUI(pUI As CUnitàImmobiliare) As CContatore_Lettura_UI
    Dim vDataMax As Date = Date.MinValue
    Dim vLettura As CContatore_Lettura_UI
    Dim vRis As New CContatore_Lettura_UI
    For Each vLettura In GetLettureUI(pUI)
      If vLettura.DataF > vDataMax Then
        vDataMax = vLettura.DataF
        vRis = vLettura
      End If
    Next vLettura
    Return vRis
  End Function

  ''' <summary>
  ''' Builds the list text "Lettura del &lt;date&gt;, &lt;n&gt; fasce, consumo totale &lt;sum&gt;
  ''' &lt;unit&gt;". The sum adds Consumo over every unit reading; the unit comes from the linked
  ''' millesimal table. Example: consumptions 12.5 and 7.5 give "consumo totale 20".
  ''' </summary>
  Public Sub CalcolaDescrizioneLista(ByRef Sender As Object)
    Sender = "Lettura del " & Data & ", " & Fasce.Count & " fasce"
    Dim vLettureUI As CContatore_Lettura_UI
    Dim vConsumoTotale As Double = 0
    For Each vLettureUI In LettureUI
      vConsumoTotale += vLettureUI.Consumo
    Next
    Sender &= ", consumo totale " & vConsumoTotale & " " & LinkTabellaMillesimale.UnitàMisura
  End Sub

  ''' <summary>
  ''' Gathers print rows from each unit reading. When pScale holds staircases, only units whose
  ''' LinkScala Id appears in it are included. The two flags are passed through to each unit reading
  ''' unchanged.
  ''' </summary>
  Public Function CreaListaStampaConsumoPerFasce(Optional pIncludiConsumoFasce As Boolean = True, _
                                                 Optional pIncludiCoefficiente As Boolean = True, _
                                                 Optional ByRef pScale As CPerCollection = Nothing) As List(Of CStampaCampoIncrociato)


    Dim vLista As New List(Of CStampaCampoIncrociato)
    ' OrElse in the loop checks vTutteUI first, so pScale is only searched when COLL_IsNotEmpty
    ' reported it as having items.
    Dim vTutteUI As Boolean = Not COLL_IsNotEmpty(pScale)

    'righe dell'inquilino (una per ogni fascia)
    For Each vUI As CContatore_Lettura_UI In LettureUI
      If vTutteUI OrElse pScale.TrovaIlPrimoDalValoreDelCampo("id", vUI.LinkUI.LinkScala.Id) IsNot Nothing Then
        vLista.AddRange(vUI.CreaListaStampaConsumoPerFasce(pIncludiConsumoFasce, pIncludiCoefficiente))
      End If
    Next

    Return vLista

  End Function


  ''' <summary>
  ''' Reading either total brings the cache up to date first when the dirty flag is set.
  ''' </summary>
  Public Property TotaleImportoDaLetture As Decimal
    Get
      If ServeRicalcoloImporti Then AggiornaImportiLettureUI()
      Return mTotaleImportoDaLetture
    End Get
    Set(value As Decimal)
      mTotaleImportoDaLetture = value
    End Set
  End Property
  Public Property TotaleConsumoDaLetture As Decimal
    Get
      If ServeRicalcoloImporti Then AggiornaImportiLettureUI()
      Return mTotaleConsumooDaLetture
    End Get
    Set(value As Decimal)
      mTotaleConsumooDaLetture = value
    End Set
  End Property

  ''' <summary>
  ''' Recomputes the cached totals. It first refreshes NumeroUI, then sums ImportoDaLettura and
  ''' Consumo over all unit readings. Next it makes every flagged unit reading recompute its total
  ''' and clears that reading's flag. Only then does it store the sums and clear its own flag.
  ''' </summary>
  Public Sub AggiornaImportiLettureUI()
    Dim vLettura As CContatore_Lettura_UI
    Dim vImportoTotale As Decimal
    Dim vConsumoTotale As Decimal

    ' Example: three readings spread over two units give NumeroUI = 2.
    NumeroUI = UnitàImmobiliari(True).Count

    vImportoTotale = 0
    vConsumoTotale = 0

    'mi prima li imposto ("forzandoli" a ricalcolare) e mi calcolo i totali
    For Each vLettura In LettureUI
      vImportoTotale += vLettura.ImportoDaLettura
      vConsumoTotale += vLettura.Consumo
    Next vLettura

    'ora faccio calcolare gli importi ai singoli dettagli
    For Each vLettura In LettureUI
      If vLettura.ServeRicalcoloImporti Then
        ' The value itself is discarded; the reading's flag is cleared right after, so later reads
        ' reuse the amount just computed.
        Dim vTot = vLettura.ImportoTotale 'richiamandolo ricalcola se necessario
        vLettura.ServeRicalcoloImporti = False
      End If
    Next vLettura

    TotaleImportoDaLetture = vImportoTotale
    TotaleConsumoDaLetture = vConsumoTotale

    ' Cleared last, after both totals have been stored.
    ServeRicalcoloImporti = False


  End Sub


  ''' <summary>
  ''' Saves the reading and rebuilds the linked millesimal table from it inside one transaction.
  ''' Each unit reading's ImportoTotale is added to the table row that covers its end date, creating
  ''' a row from the unit's role periods when none exists. Both objects are saved, then committed or
  ''' rolled back. After any failure the table is reloaded in memory. A message window always
  ''' reports the outcome. A failed validation returns srValidazioneFallita before anything is
  ''' touched.
  ''' </summary>
  Public Overloads Overrides Function Persisti(vAncheFigli As Boolean, vLog As Boolean, Optional vNoTrans As Boolean = False, Optional vSender As Object = Nothing, Optional vOptimisticLock As Boolean = False, Optional vRefreshControls As Boolean = True, Optional pCaricaCache As Boolean = True) As SqlRisultato
    Dim vRis As SqlRisultato = SqlRisultato.srNonEseguito
    Dim vTotPrecedeneTabella As Boolean
    Dim vTotLetura As Boolean

    If VerificaElemento(Me) Then
      'aggiorno la tabella disaccoppiata
      'voglio bloccare tutto in caso di errore
      Dim vTrans As Integer
      Dim vTab As CTabellaMillesimale

      Dim vListaRuoliConsumo As New List(Of String)

      Dim vTitoloMessaggio As String = "Aggiornamento tabella millesimale"
      Dim vMessaggi As New List(Of CMessaggio)
      Dim vTitoloAvvisi As String = "Avvisi & anomalie"

      Dim vMessaggio As CMessaggio
      Dim vRiferimentoUI As String

      Dim vPerPosizione As CPerElementItemComparer

      Dim vLetturaUI As CContatore_Lettura_UI
      Dim vMillesimi As CMillesimiUI
      Dim vColMillesimi As CPerCollection

      Dim vConsumoDaLettura As Double
      Dim vPos As Integer

      Dim vUltimaId As Integer
      Dim vListaPeriodi As CIntervalliDate
      Dim vPeriodo As CIntervalloData

      vPos = 0

      'imposta i ruoli sui quali si basa il conteggio consumi
      vListaRuoliConsumo.Add("IN")
      vListaRuoliConsumo.Add("USU")
      vListaRuoliConsumo.Add("NP")
      vListaRuoliConsumo.Add("PR")

      vTab = LinkTabellaMillesimale
      'svuoto la tabella o comunque devo ricalcolare tutto

      vPerPosizione = New CPerElementItemComparer("Calc_PerOrdinamento", SortOrder.Ascending, eCPerElementCompareType.Testo)
      ' The period lookup below is redone only when the unit Id changes from one reading to the
      ' next, so in this sorted order adjacent readings of the same unit share one lookup. New
      ' rows also get their Posizione in this order.
      LettureUI.Sort(vPerPosizione)

      ' Every valid row is zeroed, including rows kept by MantieniDatiTabella, because the loop
      ' below adds the amounts again from scratch.
      For Each vMillesimi In vTab.Millesimi.Validi
        vMillesimi.Millesimi = 0
      Next vMillesimi

      vMessaggio = New CMessaggio(My.Resources.Lvw_Info16, "Aggiornamento tabella " & Txt_ConcatenaStringa(vTab.Codice, vTab.Descrizione, " - "), vTitoloMessaggio)
      vMessaggi.Add(vMessaggio)

      If MantieniDatiTabella AndAlso vTab.Millesimi.Count > 0 Then
        vMessaggio = New CMessaggio(Nothing, "  I periodi e le percentuali attualmente presenti nella tabella millesimale", vTitoloMessaggio)
        vMessaggi.Add(vMessaggio)
        vMessaggio = New CMessaggio(Nothing, "  avranno la precedenza sui periodi indicati nelle letture e sulle percentuali proposte dal programma", vTitoloMessaggio)
        vMessaggi.Add(vMessaggio)
      Else
        ' Without kept rows, all existing rows are invalidated; GetMillesimiUI scans only valid
        ' rows, so each reading then gets a new row.
        vTab.Millesimi.InvalidaTutti(METHOD_GetRiferimento(MethodBase.GetCurrentMethod))
      End If

      ' From here every change belongs to one transaction; the Catch below rolls it back and
      ' rethrows any exception.
      vTrans = MainDB.IniziaTransazione(Me)
      Try

      'assegno al "saldo"(la % che è riportata in tabella)
      vPos = 0
      vListaPeriodi = Nothing
      vUltimaId = 0
      ' Setting the flag to True also marks every unit reading, so AggiornaImportiLettureUI
      ' recomputes all amounts before they are copied into the table.
      ServeRicalcoloImporti = True
      AggiornaImportiLettureUI()

      ' Runs only while debugging: it sums ImportoTotale into a local value for inspection and
      ' changes nothing.
      If MainController.IsDebugging Then
        'INIZIO controllo
        Dim vT As Decimal = 0
        For Each vLetturaUI In LettureUI
          vT += vLetturaUI.ImportoTotale
        Next vLetturaUI
      End If

      For Each vLetturaUI In LettureUI
        ' Passing DataF as both bounds finds the unit's rows that cover the reading's end date;
        ' only the first match is used.
        vColMillesimi = GetMillesimiUI(vTab, vLetturaUI.LinkUI.Id, vLetturaUI.DataF, vLetturaUI.DataF)
        vMillesimi = Nothing
        If vColMillesimi.Count >= 1 Then vMillesimi = vColMillesimi(0)

        If Not Assigned(vMillesimi) Then
          'qui crea i periodi con il RUOLO
          If vLetturaUI.LinkUI.Id <> vUltimaId Then
            vUltimaId = vLetturaUI.LinkUI.Id
            vListaPeriodi = vLetturaUI.LinkUI.GetPeriodiEsercizioConPrecedenzaRuolo(LinkTabellaMillesimale.LinkEsercizio, vListaRuoliConsumo, LinkTabellaMillesimale.UsaNuovoCalcoloConsumi)
          End If
          ' Picks the period containing the reading's start date. If none matches but the unit has
          ' exactly one period, that period is used.
          vPeriodo = vListaPeriodi.GetIntervalloData(vLetturaUI.DataI)
          If vPeriodo Is Nothing AndAlso vListaPeriodi.Lista.Count = 1 Then
            vPeriodo = vListaPeriodi.Lista(0)
          End If

          ' With no period, no row is created and this reading's amount is not put into the table.
          If vPeriodo IsNot Nothing Then
            vMillesimi = CType(vTab.Millesimi.AggiungiNuovo(Nothing), CMillesimiUI)
            ' The new row gives 100% to the percentage type of the period's role (the period's
            ' catalog value).
            vMillesimi.Percentuali.TrovaPerTipo(vPeriodo.Catalogo.Valore).Percentuale = 100
            vMillesimi.LinkUI = vLetturaUI.LinkUI
            ' Posizione numbers the rows created in this save in creation order, starting from 0.
            vMillesimi.getCampo("Posizione").AsInteger = vPos
            vPos += 1
            vMillesimi.DataInizio = vLetturaUI.DataI
            vMillesimi.DataFine = vLetturaUI.DataF
          End If

        End If

        vConsumoDaLettura = vLetturaUI.ImportoTotale

        vRiferimentoUI = ""
        If vMillesimi IsNot Nothing Then
          ' Readings that land in the same row add up. Example: amounts 30 and 45 falling into one
          ' row leave Millesimi at 75.
          vMillesimi.Millesimi += vConsumoDaLettura

          ' A row whose dates differ from the reading's (for example a kept row or a wider period)
          ' still receives the amount, but the user gets a warning with both periods and the row's
          ' percentages.
          If vMillesimi.DataInizio <> vLetturaUI.DataI Or vMillesimi.DataFine <> vLetturaUI.DataF Then
            vMillesimi.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(vRiferimentoUI)
            vRiferimentoUI &= " - " & vMillesimi.LinkUI.Nome

            vMessaggio = New CMessaggio(My.Resources.Lvw_Warning16, vRiferimentoUI, vTitoloAvvisi)
            vMessaggi.Add(vMessaggio)
            vMessaggio = New CMessaggio(Nothing, "  la lettura " & Data_TestoPeriodo(vLetturaUI.DataI, vLetturaUI.DataF) & " è stata inserita nella riga già esistente con periodo " & Data_TestoPeriodo(vMillesimi.DataInizio, vMillesimi.DataFine), vTitoloAvvisi)
            vMessaggi.Add(vMessaggio)
            vMessaggio = New CMessaggio(Nothing, "  percentuali assegnate: " & vMillesimi.GetStringaPercentuali, vTitoloAvvisi)
            vMessaggi.Add(vMessaggio)
          End If
        End If

      Next vLetturaUI

      ' The reading is saved first; the table is saved only if that succeeds, so a failure at
      ' either step leaves vRis not OK and prevents the commit.
      vRis = MyBase.Persisti(vAncheFigli, vLog, , vSender, vOptimisticLock)

      If vRis = SqlRisultato.srOK Then
        vRis = vTab.Persisti(vAncheFigli, vLog, , vSender, vOptimisticLock)
        If vRis <> SqlRisultato.srOK Then
          ' Marks the in-memory table for reloading, since its rows were already changed above.
          vTotPrecedeneTabella = True
          vMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Errore nel salvataggio dei dati della tabella... operazione annullata", vTitoloMessaggio)
          vMessaggi.Add(vMessaggio)
        End If
      Else
        vMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Errore nel salvataggio dei dati della lettura... operazione annullata", vTitoloMessaggio)
        vMessaggi.Add(vMessaggio)
        ' A failed save of the reading also triggers the reload, because the table rows were
        ' modified in memory before the save.
        vTotLetura = True
      End If

      If vRis = SqlRisultato.srOK Then
        ' Commits only when both saves returned srOK; a failed commit is reported and also
        ' triggers the reload.
        vRis = MainDB.ConfermaTransazione(vTrans)
        If vRis = SqlRisultato.srOK Then
          vMessaggio = New CMessaggio(My.Resources.Lvw_Ok16, "Lettura e tabella memorizzate con successo", vTitoloMessaggio)
          vMessaggi.Add(vMessaggio)
        Else
          vMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Errore nella conferma della transazione... operazione annullata", vTitoloMessaggio)
          vMessaggi.Add(vMessaggio)
          vTotPrecedeneTabella = True
        End If
      End If
      Catch
        MainDB.AnnullaTransazione()
        Throw
      End Try

      ' Handles failures reported through return values; exceptions are rolled back in the Catch
      ' instead.
      If vRis <> SqlRisultato.srOK Then MainDB.AnnullaTransazione()

      'aggiorna i dati della tabella millesimale in memoria
      If vTotLetura Or vTotPrecedeneTabella Then
        vTab.Ricarica(TipoCaricamentoFigli.Immediato)
      End If

      ' Refreshes the views of the table and of this reading, then shows all the collected info,
      ' warning and error lines in one window.
      Call MainController.RefreshControls(vTab, Me, True)
      Call MainController.RefreshControls(Me, Me, True)
      mIgnoraValidazione = False
      Dim vMsg As New frmMessaggio
      vMsg.Carica(eTipoFrmMessaggio.msgOK, _
                  vMessaggi, _
                  "Lettura contatore", _
                  "", _
                  "Risultato aggiornamento dati lettura")
    Else
      ' Validation failed: no transaction was opened and neither object was touched.
      vRis = SqlRisultato.srValidazioneFallita
    End If

    Return vRis

  End Function

  ''' <summary>
  ''' After a successful base save, offers to open the millesimal table for editing. When the base
  ''' save fails the function returns its default False.
  ''' </summary>
  Public Overloads Overrides Function salva(vControlloChiamante As Object, vCaller As Object, vMascheraInChiusura As System.Windows.Forms.Form, vParent As Object, vFormChiamante As System.Windows.Forms.Form, e As System.Windows.Forms.FormClosingEventArgs) As Boolean
    If MyBase.salva(vControlloChiamante, vCaller, vMascheraInChiusura, vParent, vFormChiamante, e) Then
      salva = True
      If MSMsgBox("Si desidera visualizzare la tabella appena modificata?", , vbYesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
        LinkTabellaMillesimale.RichiamaModifica()
      End If
    End If
  End Function
#End Region

#Region "Validazione, controlla che l'utente abbia inserito date giuste"
  ''' <summary>
  ''' Runs the checks in this order: table selected, bands not overlapping, unit readings
  ''' non-negative with consistent and non-overlapping dates, a rettifica criterion when there is a
  ''' bill amount, a coefficient value when coefficients are on, then the base validation. The first
  ''' failure shows a message and returns False.
  ''' </summary>
  Public Overloads Overrides Function VerificaElemento(vSender As Object) As Boolean
    Dim vFasciaCorrente As CContatore_Lettura_Fascia
    Dim vComparareFascia As CContatore_Lettura_Fascia
    Dim vDataI As Date
    Dim vDataF As Date
    Dim vUI As CContatore_Lettura_UI
    Dim vUIComp As CContatore_Lettura_UI
    Dim vMinimo As Double
    Dim vMassimo As Double

    Dim vID As Integer
    Dim vComboRetta As MSControls.MSComboBox = Nothing

    Dim vRis As Boolean

    Dim vRiferimentoUI As String

    If Not mIgnoraValidazione Then
      ' With an editor present, the combo's SelectedIndex is tested and -1 means nothing is
      ' selected; otherwise the linked table's Id is used.
      If Assigned(getCampo("Id_Tabella_Millesimale").Editor) Then
        vComboRetta = getCampo("Id_Tabella_Millesimale").Editor
        vID = vComboRetta.SelectedIndex
      Else
        vID = LinkTabellaMillesimale.Id
      End If

      If vID = -1 Then
        MSMsgBox("Selezionare la tabella millesimale da collegare a questa lettura", Me, MsgBoxStyle.Exclamation)
        If Assigned(vComboRetta) Then vComboRetta.Focus()
        Return False
      End If


      ' Compares every pair of bands in both directions. Two bands overlap if the other band's
      ' minimum lies in [min, max) or its maximum lies in (min, max]. Example: 0–10 and
      ' 10.00001–20 pass, while 0–10 and 5–20 fail because 0 ≤ 5 < 10.
      For Each vFasciaCorrente In Fasce
        vMinimo = vFasciaCorrente.Minimo
        vMassimo = vFasciaCorrente.Massimo
        For Each vComparareFascia In Fasce
          'se è la stessa cosa da escludere
          If vComparareFascia IsNot vFasciaCorrente Then
            If (vMinimo <= vComparareFascia.Minimo And vComparareFascia.Minimo < vMassimo) _
            Or (vMinimo < vComparareFascia.Massimo And vComparareFascia.Massimo <= vMassimo) Then
              MSMsgBox("Le fasce " & vFasciaCorrente.Nome & " e " & vComparareFascia.Nome & " sono sovrapposte", Me, MsgBoxStyle.Exclamation)
              Return False
            End If
          End If
        Next vComparareFascia
      Next vFasciaCorrente

      ' Negative consumption always fails. Readings with zero consumption skip the date checks.
      For Each vUI In LettureUI
        If vUI.Consumo < 0 Then
          Call vUI.CalcolaRiferimentoUI(vRiferimentoUI)
          MSMsgBox("Il consumo per l'unità " & vRiferimentoUI & " non può essere negativo", , MsgBoxStyle.Exclamation)
          Return False
        ElseIf vUI.Consumo > 0 Then
          'solo per le UI con consumo ha senso controllare che le date siano corrette
          'ed eventualmente verificare che non ci siano sovrapposizioni con altre UI
          vDataI = vUI.DataI
          vDataF = vUI.DataF
          ' Start after end is rejected, with the unit's building/staircase/interior reference in
          ' the message.
          If vDataI > vDataF Then
            Call vUI.LinkUI.CalcolaCodiceEdificioCodiceScalaInterno(vRiferimentoUI)
            MSMsgBox(vRiferimentoUI & ": date errate ", Me, MsgBoxStyle.Exclamation)
            Return False
          End If
          ' Compares readings of the same unit Id, using inclusive bounds. Example: 01/01–31/03
          ' and 31/03–30/06 overlap, so the next period has to start on 01/04.
          For Each vUIComp In LettureUI
            If vUIComp.LinkUI.Id = vUI.LinkUI.Id Then
              If vUI IsNot vUIComp Then
                If vDataI <= vUIComp.DataI And vUIComp.DataI <= vDataF _
                Or vDataI <= vUIComp.DataF And vUIComp.DataF <= vDataF Then
                  Call vUI.CalcolaRiferimentoUI(vRiferimentoUI)
                  MSMsgBox("I consumi per l'unità " & vRiferimentoUI & " hanno date sovrapposte", , MsgBoxStyle.Exclamation)
                  Return False
                End If
              End If
            End If
          Next vUIComp
        End If

      Next vUI
    End If

    ' This and the following checks run even when mIgnoraValidazione is set.
    If ImportoBolletta <> 0 AndAlso Not AssignedAndSet(LinkCriterioRettifica) Then
      MSMsgBox("Indicare il criterio con cui calcolare la rettifica dei consumi", , vbOKOnly Or MsgBoxStyle.Exclamation)
      Return False
    End If

    'verifica di sovrapposizioni tra letture 
    If Not VerificaDatiLettureIntermedie(True) Then Return False

    ' A fee counts only when both its tariff and its percentage are nonzero. Example: tariff 1.2
    ' at 0%, with every other amount at zero, is rejected.
    If ApplicaCoefficientiAvanzati Then
      'c'è almeno un parametro che non risulta 0 o 0%
      If (TariffaCanone1 = 0 OrElse PercentualeApplicazioneCanone1 = 0) AndAlso (TariffaCanone2 = 0 OrElse PercentualeApplicazioneCanone2 = 0) AndAlso QuotaFissa = 0 AndAlso SpeseAmministrative = 0 AndAlso ImportoBolletta = 0 Then
        MSMsgBox("Se si attiva l'uso dei coefficienti/canoni è necessario impostare almeno un valore da utilizzare nei calcoli", , MsgBoxStyle.Exclamation)
        Return False
      End If
    End If

    vRis = MyBase.VerificaElemento(vSender)

    Return vRis
  End Function
#End Region

#Region ""
  Public Overloads Overrides Sub RichiamaModifica(vSender As Object, vCallerObject As Object)
    ' A new reading with no year yet has to get one before editing, because the table combos
    ' filter on Id_Esercizio.
    If getCampo("Id_Esercizio").AsInteger = 0 And Id = 0 Then
      Dim vColl As New CPerCollection(True, Me, FunzioniEStampeBralaTix.MainDB)
      Dim vEserc As CEsercizio

      If LinkContatore.LinkCondominio.Id <> 0 Then
        ' The year list is limited to the meter's condominium only when that Id is set; otherwise
        ' every year is loaded.
        vColl.ListaCondizioni.AggiungiFiltro(, "Id_Condominio", " = ", LinkContatore.LinkCondominio.Id)
      End If

      vColl.CaricaElementi(GetType(CEsercizio), "Esercizi", True)
      vColl.StatoDiRicerca = True
      ' A single candidate is taken directly; otherwise the user picks one in a selection form. If
      ' no year results, editing does not open.
      If vColl.Count = 1 Then
        vEserc = vColl.Item(0)
      Else
        ' vSender is cast to a Control to find the parent form, so this path needs a control as
        ' sender.
        vEserc = MainController.CreaForm(vColl, Me, vSender, System.Windows.Forms.Application.OpenForms(0), , DirectCast(vSender, System.Windows.Forms.Control).FindForm)
      End If

      If Assigned(vEserc) Then
        getCampo("Id_Esercizio").AsInteger = vEserc.Id
        MyBase.RichiamaModifica(vSender, vCallerObject)
      End If

    Else
      ' For existing readings the year is copied from the linked table, so the filtered combos
      ' offer tables of the same year.
      If LinkTabellaMillesimale.Id <> 0 Then
        getCampo("Id_Esercizio").AsInteger = LinkTabellaMillesimale.LinkEsercizio.Id
      End If
      MyBase.RichiamaModifica(vSender, vCallerObject)
    End If
  End Sub

  ''' <summary>
  ''' Registers two detail collections joined on Id_Lettura to this reading's Id: bands, and unit
  ''' readings sorted by Posizione then DataI from the first load.
  ''' </summary>
  Public Overloads Overrides Sub DoLoadDetails(vSender As Object)
    Dim vCDet As CPerCollDetails
    Dim vPerLista As CPerListaJoins
    Dim vD As CPerDetails
    MyBase.DoLoadDetails(vSender)

    vCDet = vSender

    vPerLista = New CPerListaJoins
    vPerLista.Add(New CPerJoin("Id_Lettura", getCampo("Id"), , , ))
    vCDet.AggiungiDettagli(0, 0, GetType(CContatore_Lettura_Fascia), vPerLista, "Fasce di consumo", False)

    vPerLista = New CPerListaJoins
    vPerLista.Add(New CPerJoin("Id_Lettura", getCampo("Id"), , , ))
    vD = vCDet.AggiungiDettagli(0, 0, GetType(CContatore_Lettura_UI), vPerLista, "Consumi", False)
    vD.ListaOrdinamenti.Add("Posizione")
    vD.ListaOrdinamenti.Add("DataI")
    vD.AutoOrdinamentoIniziale = True

  End Sub

  ''' <summary>
  ''' Registers four procedures: two with action handlers (band import, previous-reading import) and
  ''' two with only an enabling rule (prints, CSV export).
  ''' </summary>
  Friend Overrides Sub DoLoadProcedure(Sender As Object)
    Dim vProcedura As CPerProcedura

    MyBase.DoLoadProcedure(Sender)
    Dim vProcedure As CPerProcedureList

    vProcedure = Sender
    If Assigned(vProcedure) Then
      vProcedura = New CPerProcedura(Me)
      vProcedura.Nome = "ImportaFasce"
      vProcedura.EventManager.OnEvent = New CProcedureEventManager.EventEvent(AddressOf ImportaFasce)
      vProcedure.Add(vProcedura)

      vProcedura = New CPerProcedura(Me)
      vProcedura.Nome = "ImportaLetturaPrecedente"
      vProcedura.EventManager.OnEvent = New CProcedureEventManager.EventEvent(AddressOf ImportaLetturaPrecedente)
      vProcedure.Add(vProcedura)

      vProcedura = New CPerProcedura(Me)
      vProcedura.Nome = "Stampe"
      vProcedura.EventManager.OnEnabled = New CProcedureEventManager.EnabledEvent(AddressOf StampePossibili)
      vProcedure.Add(vProcedura)

      vProcedura = New CPerProcedura(Me)
      vProcedura.Nome = "EsportaCSV"
      vProcedura.EventManager.OnEnabled = New CProcedureEventManager.EnabledEvent(AddressOf EsportaCSVPossibile)
      vProcedure.Add(vProcedura)
    End If
  End Sub

  Public Sub EsportaCSVPossibile(vSender As Object)
    ' Enabled only for a saved reading with no pending changes, since the output is built from
    ' stored data.
    DirectCast(vSender, CPerProcedura).Enabled = Me.State = PerState.psNoModificato And Id <> 0
  End Sub

  Public Sub StampePossibili(vSender As Object)
    DirectCast(vSender, CPerProcedura).Enabled = Me.State = PerState.psNoModificato And Id <> 0
  End Sub

  ''' <summary>
  ''' Exports the valid unit readings to a semicolon-separated file: a header, then per unit its
  ''' reference, start, end, current reading (5 decimals) and an empty column for the next reading.
  ''' Returns True after writing; a cancelled dialog leaves the default False.
  ''' </summary>
  Public Function CSV_EsportaUltimaLettura() As Boolean
    Dim vLista As New List(Of String)
    Dim vDatii As String = ""
    Dim vEnc As New UTF8Encoding
    Dim vUI As CContatore_Lettura_UI
    Dim vDlg As New SaveFileDialog
    Dim vFilename As String
    vDlg.InitialDirectory = GetCartellaMyDocument()
    vDlg.Filter = "File CSV|*.csv|Tutti i files|*.*"
    vDlg.DefaultExt = "csv"
    ' Suggested name: condominium code, meter name and the reading date in a short format without
    ' symbols.
    vDlg.FileName = LinkContatore.LinkCondominio.Codice & " - " & LinkContatore.Nome & " - " & FormattaData(Data, eTipoFormatoData.eFTD_CortaNoSimboli)
    If vDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
      vFilename = vDlg.FileName
      ' The existing file is deleted because every WriteAllText below appends.
      If My.Computer.FileSystem.FileExists(vFilename) Then My.Computer.FileSystem.DeleteFile(vFilename)

      vDatii = "Immobile;Dal;Al;UltimaLettura;LetturaAttuale"
      ' Every write uses the same UTF8Encoding instance, which emits no byte-order mark.
      My.Computer.FileSystem.WriteAllText(vFilename, vDatii & vbCrLf, True, vEnc)

      For Each vUI In LettureUI.Validi
        vLista = New List(Of String)
        With vLista
          ' CalcolaRiferimentoUI writes the unit reference into vDatii through its ByRef
          ' parameter, reusing the line buffer.
          vUI.CalcolaRiferimentoUI(vDatii)
          .Add(vDatii)
          .Add(FormattaData(vUI.DataI, eTipoFormatoData.eFTD_ItalianoCorto))
          .Add(FormattaData(vUI.DataF, eTipoFormatoData.eFTD_ItalianoCorto))
          .Add(FormattaNumero(vUI.Attuale, 5, False))
          .Add("")

          vDatii = Txt_CreaStringaSeparata(";", vLista, " ", vbCrLf, " ")

          My.Computer.FileSystem.WriteAllText(vFilename, vDatii, True, vEnc)
        End With
      Next vUI
      vDatii = "Dati esportati in:" & vbCrLf & vFilename & vbCrLf & vbCrLf
      vDatii &= "Si desidera aprire la cartella?"
      If MSMsgBox(vDatii, , vbYesNo Or vbQuestion) = vbYes Then
        MSShell_ApriCartella(My.Computer.FileSystem.GetParentPath(vFilename))
      End If
      Return True
    End If
  End Function

  ''' <summary>
  ''' Replaces this reading's bands with copies from another reading of the same meter that has
  ''' bands, chosen by the user from a list with the newest first. Afterwards it refreshes the band
  ''' grid, switches the form to the band view and marks the amounts for recalculation.
  ''' </summary>
  Public Sub ImportaFasce(vSender As Object)
    Dim vColl As New CPerCollection(True, Nothing, MainDB)
    Dim vFC As System.Windows.Forms.Control
    Dim vL As CContatore_Lettura
    vFC = DirectCast(vSender, System.Windows.Forms.Control).FindForm


    ' Subquery returning the Ids of readings of this meter that have at least one ContatoriFasce
    ' row, so readings without bands are left out of the list.
    Dim vCancellato As String = "(Select ContatoriFasce.Id_Lettura from ContatoriFasce where (Id_Lettura = ContatoriLetture.Id) And ContatoriLetture.Id_Contatore = " & LinkContatore.Id & " Group By ContatoriFasce.Id_Lettura)"
    vColl.ListaCondizioni.AggiungiFiltro(, "Id", "IN", vCancellato, , True, " AND ")

    vColl.ListaCondizioni.AggiungiFiltro(, "Id_Contatore", " = ", LinkContatore.Id, , True, " AND ")
    ' The reading being edited is excluded from the candidates.
    vColl.ListaCondizioni.AggiungiFiltro(, "Id", " <> ", Id, , True, " AND ")
    vColl.ListaOrdinamenti.Add("ContatoriLetture.Data Desc")
    vColl.CaricaElementi(GetType(CContatore_Lettura), "Elenco letture contatore")
    vColl.StatoDiRicerca = True
    vL = MainController.CreaForm(vColl, Me, vSender, System.Windows.Forms.Application.OpenForms(0), , vFC.FindForm, Me)
    If Assigned(vL) Then
      ' Current bands are invalidated before the clones are added, so none of the old ones
      ' survive.
      Fasce.InvalidaTutti(METHOD_GetRiferimento(MethodBase.GetCurrentMethod))
      vL.Fasce.ClonaElementi(Fasce)

      ' Forcing the inserted state makes the copied bands save as new rows of this reading.
      Fasce.ForzaStato(PerState.psInserimento)

      MainController.RefreshControls(Fasce, vSender, True, , vFC.FindForm)

      ' Flipping the checkbox and then setting it back leaves its value unchanged but raises its
      ' change handling twice on the form.
      Dim vChecked As Boolean = DirectCast(vFC.FindForm, frmContatoreLettura).chkMantieniDatiTabella.Checked
      DirectCast(vFC.FindForm, frmContatoreLettura).chkMantieniDatiTabella.Checked = Not vChecked
      DirectCast(vFC.FindForm, frmContatoreLettura).chkMantieniDatiTabella.Checked = vChecked
      DirectCast(vFC.FindForm, frmContatoreLettura).optFasceDiConsumo.Checked = True
      ServeRicalcoloImporti = True
    End If

  End Sub

  ''' <summary>
  ''' Uses a chosen earlier reading of the same meter as the starting point. For each active unit in
  ''' it, the earliest-starting matching reading here gets that reading's Attuale as its Precedente.
  ''' A unit with no reading here gets a new one spanning the table's financial year. Fee,
  ''' coefficient and rettifica settings are copied as well, and amounts are marked for
  ''' recalculation.
  ''' </summary>
  Public Sub ImportaLetturaPrecedente(vSender As Object)
    Dim vColl As New CPerCollection(True, Nothing, MainDB)
    Dim vFC As System.Windows.Forms.Control
    Dim vL As CContatore_Lettura
    Dim vLetturaUi As CContatore_Lettura_UI
    Dim vLetturaUIPresa As CContatore_Lettura_UI
    Dim vIndex As Integer

    Dim vTabella As CTabellaMillesimale
    Dim vDataI As Date
    Dim vDataF As Date


    vFC = DirectCast(vSender, System.Windows.Forms.Control).FindForm
    ' Values are refreshed from the editors first, so the table selected in the combo (not yet
    ' saved) provides the year bounds.
    RefreshDati(vSender)
    vTabella = getCampo("Id_Tabella_Millesimale").GetControlValue
    vDataI = vTabella.LinkEsercizio.DataInizio
    vDataF = vTabella.LinkEsercizio.DataFine


    vColl.ListaCondizioni.AggiungiFiltro(, "Id_Contatore", " = ", LinkContatore.Id, , True, " AND ")
    vColl.ListaCondizioni.AggiungiFiltro(, "Id", " <> ", Id, , True, " AND ")
    vColl.ListaOrdinamenti.Add("ContatoriLetture.Data Desc")
    vColl.CaricaElementi(GetType(CContatore_Lettura), "Elenco letture contatore")
    vColl.StatoDiRicerca = True
    vL = MainController.CreaForm(vColl, Me, vSender, System.Windows.Forms.Application.OpenForms(0), , vFC.FindForm, Me)

    If Assigned(vL) Then
      For vIndex = 0 To vL.LettureUI.Count - 1
        vLetturaUIPresa = Nothing
        vLetturaUi = vL.LettureUI(vIndex)
        If vLetturaUi.LinkUI.Attivo Then
          For Each vLetturaUIp As CContatore_Lettura_UI In LettureUI.Validi
            ' The match uses object identity (Is), not the unit Id, so only readings pointing at
            ' the same in-memory unit object are matched.
            If vLetturaUi.LinkUI Is vLetturaUIp.LinkUI Then
              If Not Assigned(vLetturaUIPresa) OrElse vLetturaUIp.DataI < vLetturaUIPresa.DataI Then
                vLetturaUIPresa = vLetturaUIp
              End If
            End If
          Next
          If Not Assigned(vLetturaUIPresa) Then
            vLetturaUIPresa = LettureUI.AggiungiNuovo()
            vLetturaUIPresa.DataI = vDataI
            vLetturaUIPresa.DataF = vDataF
            vLetturaUIPresa.LinkUI = vLetturaUi.LinkUI
          End If
          vLetturaUIPresa.Precedente = vLetturaUi.Attuale
          ' Attuale starts equal to Precedente, so the new reading begins with no consumption
          ' until a value is entered.
          vLetturaUIPresa.Attuale = vLetturaUIPresa.Precedente
        End If

      Next vIndex

      MainController.RefreshControls(LettureUI, vSender, True, , vFC.FindForm)

      DescrizioneCanone1 = vL.DescrizioneCanone1
      PercentualeApplicazioneCanone1 = vL.PercentualeApplicazioneCanone1
      TariffaCanone1 = vL.TariffaCanone1

      DescrizioneCanone2 = vL.DescrizioneCanone2
      PercentualeApplicazioneCanone2 = vL.PercentualeApplicazioneCanone2
      TariffaCanone2 = vL.TariffaCanone2

      QuotaFissa = vL.QuotaFissa
      SpeseAmministrative = vL.SpeseAmministrative
      AliquotaIVA = vL.AliquotaIVA

      ApplicaCoefficientiAvanzati = vL.ApplicaCoefficientiAvanzati


      LinkCriterioRettifica = vL.LinkCriterioRettifica
      ServeRicalcoloImporti = True
      MainController.RefreshControls(Me, vSender, True, , vFC.FindForm)

    End If

  End Sub


#End Region

#Region "Gestione lettura"
  ''' <summary>
  ''' Returns the valid unit reading with exactly this unit Id, start and end, or Nothing.
  ''' AggiungiUnità uses it to avoid adding duplicate periods.
  ''' </summary>
  Public Function EsistePeriodo(pIdUI As Integer, pDataI As Date, pDataF As Date) As CContatore_Lettura_UI
    Dim vLetturaUI As CContatore_Lettura_UI
    For Each vLetturaUI In LettureUI.Validi
      If vLetturaUI.DataI = pDataI AndAlso vLetturaUI.DataF = pDataF AndAlso vLetturaUI.LinkUI.Id = pIdUI Then
        Return vLetturaUI
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Determina mediante i ruoli chi sia inquilino, proprietario e
  ''' i periodi da assegnare a una parte e all'altra ed aggiunge le righe per il consumo
  ''' delle unità selezionate
  ''' </summary>
  ''' <param name="vSender"></param>
  ''' <remarks></remarks>
  Public Sub AggiungiUnità(vSender As Object,
                           pEsercizio As CEsercizio,
                           Optional pConsumiDal As Date = #1/1/1800#,
                           Optional pConsumiAl As Date = #12/31/9998#)
    ' Role codes passed to GetPeriodiEsercizioConPrecedenzaRuolo, the same list Persisti uses.
    Dim vListaRuoliConsumo As New List(Of String)
    Dim vCondominio As CCondominio = LinkContatore.LinkCondominio
    Dim vUI As CContatore_Lettura_UI
    Dim vPos As Integer = 0
    Dim vPeriodoConsumi As CIntervalloData

    'imposta i ruoli sui quali si basa il conteggio consumi
    vListaRuoliConsumo.Add("IN")
    vListaRuoliConsumo.Add("USU")
    vListaRuoliConsumo.Add("NP")
    vListaRuoliConsumo.Add("PR")

    Dim vQuotePersona As New CPerCollection(True, Me, FunzioniEStampeBralaTix.MainDB)
    vQuotePersona.CaricaElementi(GetType(CQuotaPersona))

    ' Units of the meter's condominium; loaded here if the collection is still new.
    Dim vUnitas As CPerCollection = vCondominio.UnitàImmobiliari(True)
    If vUnitas.State = PerState.psNuovo Then vUnitas.Carica(True)

    ' Brings existing readings up to date from the editors before EsistePeriodo compares against
    ' them.
    LettureUI.RefreshDati(False)

    Dim vLinkTabellaMillesimale As CTabellaMillesimale

    ' Prefers the table currently selected in the combo over the saved link, so an unsaved
    ' selection drives the dates and decimals.
    If Assigned(getCampo("Id_Tabella_Millesimale").Editor) Then
      vLinkTabellaMillesimale = MainController.TrovaCaller(DirectCast(getCampo("Id_Tabella_Millesimale").Editor, MSControls.MSComboBox).SelectedItem)
    Else
      vLinkTabellaMillesimale = LinkTabellaMillesimale
    End If

    'se le date non sono indicate si usano i limiti dell'esercizio della tabella
    Dim vData_Cons_al As Date = pConsumiDal
    Dim vData_Cons_dal As Date = pConsumiAl

    Dim vInizioPeriodoEffettivo As Date
    Dim vFinePeriodoEffettivo As Date

    If vData_Cons_al = #1/1/1800# Then vData_Cons_al = vLinkTabellaMillesimale.LinkEsercizio.DataInizio
    If vData_Cons_dal = #12/31/9998# Then vData_Cons_dal = vLinkTabellaMillesimale.LinkEsercizio.DataFine
    ' Decimals used to format the zero readings of new rows.
    Dim vCifreDecimali As Integer = vLinkTabellaMillesimale.CifreDecimali

    Dim vIndex As Integer
    Dim vCollSel As List(Of CPerElement)
    Dim vUniInt As CUnitàImmobiliare
    Dim vPeriodiUI As CIntervalliDate

    ' Selection is cleared and multi-select enabled before the picker opens; rows are added only
    ' if the form returns a true result.
    vUnitas.SetTuttiSelezionati(False)
    vUnitas.MultiSelezione = True
    If CBool(MainController.CreaForm(vUnitas, Me, vSender, System.Windows.Forms.Application.OpenForms(0), , DirectCast(vSender, System.Windows.Forms.Control).FindForm, Me)) Then
      vCollSel = vUnitas.Selezionati
      If vCollSel.Count > 0 Then
        For vIndex = 0 To vCollSel.Count - 1
          vUniInt = DirectCast(vCollSel.Item(vIndex), CUnitàImmobiliare)
          vPeriodiUI = vUniInt.GetPeriodiEsercizioConPrecedenzaRuolo(pEsercizio, vListaRuoliConsumo, vLinkTabellaMillesimale.UsaNuovoCalcoloConsumi)

          For Each vPeriodoConsumi In vPeriodiUI.Lista

            'ora verifichiamo che il periodo preso in esame rientri nelle date indicate dall'utente
            If Data_GiorniSovrapposti(vPeriodoConsumi.DataI, vPeriodoConsumi.DataF, _
                                      vData_Cons_al, vData_Cons_dal, _
                                      vInizioPeriodoEffettivo, vFinePeriodoEffettivo) Then

              If Not EsistePeriodo(vUniInt.Id, vInizioPeriodoEffettivo, vFinePeriodoEffettivo) Is Nothing Then
                'c'è già il periodo non lo duplichiamo
              Else
                'non esiste lo aggiungiamo alle letture delle UI
                vUI = LettureUI.AggiungiNuovo
                ' vPos starts at 0 on every call, so Posizione numbers only the rows added by this
                ' call.
                vUI.getCampo("Posizione").AsInteger = vPos
                vPos += 1
                vUI.LinkUI = vUniInt
                vUI.DataI = vInizioPeriodoEffettivo
                vUI.DataF = vFinePeriodoEffettivo
                vUI.Precedente = FormattaNumero(0, vCifreDecimali)
                vUI.Attuale = FormattaNumero(0, vCifreDecimali)

              End If
            End If
          Next vPeriodoConsumi
        Next vIndex
      End If
      MainController.RefreshControls(LettureUI, Me, False, , DirectCast(vSender, System.Windows.Forms.Control).FindForm)
    End If
  End Sub

  ''' <summary>
  ''' Returns the valid rows of the given table for the unit whose date range overlaps
  ''' pDataI–pDataF. Persisti takes the first of them as the row to add amounts to.
  ''' </summary>
  Public Function GetMillesimiUI(pTabella As CTabellaMillesimale, pIdUI As Integer, pDataI As Date, pDataF As Date) As CPerCollection
    Dim vColl As New CPerCollection(True, Me, FunzioniEStampeBralaTix.MainDB)
    Dim vDataI As Date = Date.MinValue
    Dim vDataF As Date = Date.MinValue

    vColl.CaricaElementi(GetType(CMillesimiUI))

    Dim vMilleUI As CMillesimiUI
    For Each vMilleUI In pTabella.Millesimi.Validi
      If vMilleUI.LinkUI.Id = pIdUI Then
        vDataI = vMilleUI.DataInizio
        vDataF = vMilleUI.DataFine

        ' Date.MinValue is passed for the overlap outputs because only the yes/no answer is used
        ' here.
        If Data_GiorniSovrapposti(vDataI, vDataF, pDataI, pDataF, Date.MinValue, Date.MinValue) Then
          vColl.AggiungiNuovo(vMilleUI)
        End If

      End If
    Next vMilleUI
    Return vColl
  End Function

#End Region

#Region "Eventi distinct per le columns"
  ''' <summary>
  ''' SQL for the distinct-value list of the condominium column. Each value is
  ''' "label|Id_Condominio=id" or "label|Id_Contatore=id", built with the database's concatenation
  ''' operator from GestoreDb.SqlConcat and sorted by Condomini.Posizione.
  ''' </summary>
  Public Sub SelectDistinctCondominio(ByRef vOutString As String, VFiltri As CPerListaFiltriSql)
    Dim vSql As String = "SELECT Condomini.Nome " & GestoreDb.SqlConcat() & " '(' " & GestoreDb.SqlConcat() & " Condomini.Codice " & GestoreDb.SqlConcat() & " ')|' " & GestoreDb.SqlConcat() & " 'Id_Condominio=' " & GestoreDb.SqlConcat() & " Condomini.Id, "
    vSql &= " Contatori.Nome " & GestoreDb.SqlConcat() & " ' (n. utenza ' " & GestoreDb.SqlConcat() & " Contatori.Numero_Utenza " & GestoreDb.SqlConcat() & " ')|' " & GestoreDb.SqlConcat() & " 'Id_Contatore=' " & GestoreDb.SqlConcat() & " Contatori.Id "
    vSql &= " FROM Condomini INNER JOIN Contatori ON (Contatori.Id_Condominio = Condomini.Id)"

    vSql &= " ORDER BY  Condomini.Posizione"
    vOutString = vSql

  End Sub
  Public Sub CalcolaCondominio(ByRef Sender As Object)
    Dim vCond As CCondominio
    vCond = LinkContatore.LinkCondominio
    ' Produces "(code) name", trimmed so an empty name leaves no trailing space.
    Sender = Trim("(" & vCond.Codice & ") " & vCond.Nome)
  End Sub
  Public Sub CalcolaEsercizio(ByRef Sender As Object)
    Dim vCond As CEsercizio
    Dim vCondom As CCondominio
    vCond = LinkTabellaMillesimale.LinkEsercizio
    vCondom = vCond.LinkCondominio
    ' Produces "<condominium code> - <year extended name>", trimmed.
    Sender = (vCondom.Codice & " - " & vCond.NomeEsteso).Trim
  End Sub

  ''' <summary>
  ''' SQL for the distinct-value list of the year column, joining years, condominiums and meters of
  ''' the same condominium. Each optional filter found by name adds a condition, with its Valore
  ''' inserted verbatim (the Id filters as IN lists). The result is sorted by newest year start.
  ''' </summary>
  Public Sub SelectDistinctEsercizio(ByRef vOutString As String, VFiltri As CPerListaFiltriSql)
    Dim vSelect As String

    vSelect = "SELECT  "

    vSelect &= " " & MainDB.SqlTrim() & "(Condomini.Codice) " & GestoreDb.SqlConcat() & "' - '" & GestoreDb.SqlConcat() & MainDB.SqlTrim() & "(Esercizi.Nome_Esteso) " & GestoreDb.SqlConcat() & " '|" & "Id_Esercizio=' " & GestoreDb.SqlConcat() & " Esercizi.Id as Calc_Esercizio, Contatori.Sys_Short_Desc " & GestoreDb.SqlConcat() & " '|Id_Contatore=' " & GestoreDb.SqlConcat() & " Contatori.Id as Calc_Contatore"

    vSelect &= " FROM Esercizi, condomini, contatori "
    vSelect &= " WHERE (esercizi.id_condominio = Condomini.id)"
    vSelect &= " And (contatori.id_condominio = condomini.id)"

    Dim vFiltro As CPerFiltro
    vFiltro = VFiltri.TrovaPerNome("FiltroIdCondominio")
    If Assigned(vFiltro) Then
      vSelect &= " AND (Condomini.Id In " & vFiltro.Valore & ")"
    End If

    vFiltro = VFiltri.TrovaPerNome("FiltroIdContatore")
    If Assigned(vFiltro) Then
      vSelect &= " AND (Contatori.Id In " & vFiltro.Valore & ")"
    End If

    vFiltro = VFiltri.TrovaPerNome("FiltroAttivi")
    If Assigned(vFiltro) Then
      vSelect &= " AND (Condomini.Attivo = 'S')"
      vSelect &= " AND (Esercizi.Attivo = 'S')"
    End If

    vFiltro = VFiltri.TrovaPerNome("FiltroSoloOrdinari")
    If Assigned(vFiltro) Then
      vSelect &= " AND (Esercizi.Id_Tipo_Esercizio = " & vFiltro.Valore & ")"
    End If
    vFiltro = VFiltri.TrovaPerNome("Abilita_Lettura")
    If Assigned(vFiltro) Then
      vSelect &= " AND (Contatori.Abilita_Lettura = " & vFiltro.Valore & ")"
    End If
    vFiltro = VFiltri.TrovaPerNome("FiltroInutile")
    If Assigned(vFiltro) Then
      ' When FiltroInutile is present, the list is limited to Contatori.Id = 0.
      vSelect &= " AND (Contatori.Id = 0)"
    End If

    vSelect &= " ORDER BY Esercizi.Data_Inizio DESC, Esercizi.Nome_Esteso"

    vOutString = vSelect

  End Sub
  ''' <summary>
  ''' SQL for the distinct-value list of the meter column. Without FiltroIdCondominio the condition
  ''' becomes Id_Condominio = 0, so the unfiltered list is limited to that value instead of
  ''' returning every meter.
  ''' </summary>
  Public Sub SelectDistinctContatore(ByRef vOutString As String, VFiltri As CPerListaFiltriSql)
    Dim vSelect As String

    vSelect = "SELECT  "

    vSelect &= " Contatori.Sys_Short_Desc " & GestoreDb.SqlConcat() & " '|" & "Id_Contatore='" & GestoreDb.SqlConcat() & "contatori.Id "
    vSelect &= " From contatori"
    vSelect &= " Where "

    Dim vFiltro As CPerFiltro
    vFiltro = VFiltri.TrovaPerNome("FiltroIdCondominio")
    If Assigned(vFiltro) Then
      vSelect &= " (contatori.Id_Condominio In " & vFiltro.Valore & ")"
    Else
      vSelect &= " (contatori.Id_Condominio = 0)"
    End If

    vOutString = vSelect

  End Sub
  Public Sub CalcolaContatore(ByRef Sender As Object)
    ' Produces "<meter name> (utenza n. <number>)".
    Sender = LinkContatore.Nome & " (utenza n. " & LinkContatore.NumeroUtenza & ")"
  End Sub
#End Region

#Region "Campi"
  Public Property Data As Date
    Get
      Return CDate(getCampo("Data").GetControlValueValido)
    End Get
    Set(value As Date)
      getCampo("Data").AsDateTime = value
    End Set
  End Property
  Public Property DescrizioneCanone1 As String
    Get
      Return CStr(getCampo("Descrizione_Canone_1").GetControlValueValido)
    End Get
    Set(value As String)
      getCampo("Descrizione_Canone_1").AsString = value
    End Set
  End Property
  Public Property DescrizioneCanone2 As String
    Get
      Return CStr(getCampo("Descrizione_Canone_2").GetControlValueValido)
    End Get
    Set(value As String)
      getCampo("Descrizione_Canone_2").AsString = value
    End Set
  End Property
  Public Property Annotazioni As String
    Get
      Return CStr(getCampo("Annotazioni").GetControlValueValido)
    End Get
    Set(value As String)
      getCampo("Annotazioni").AsString = value
    End Set
  End Property
  Public Property ConsumoMinimo As Decimal
    Get
      ' Changing the minimum consumption marks the amounts for recalculation.
      Return CDec(getCampo("Consumo_Minimo").GetControlValueValido)
    End Get
    Set(value As Decimal)
      getCampo("Consumo_Minimo").AsCurrency = value
      ServeRicalcoloImporti = True
    End Set
  End Property
  Public Property IdEsercizio As Integer
    Get
      ' Reads the non-persistent year field that the table link filters depend on.
      Return getCampo("Id_Esercizio").AsInteger
    End Get
    Set(value As Integer)
      getCampo("Id_Esercizio").AsInteger = value
    End Set
  End Property

  Public ReadOnly Property Fasce As CPerDetails
    Get
      ' ElencoDettagli.Carica runs on every access and supplies fCollFasce for the band detail
      ' type registered in DoLoadDetails.
      Call ElencoDettagli.Carica(fCollFasce, GetType(CContatore_Lettura_Fascia))
      Return fCollFasce
    End Get
  End Property
  Public ReadOnly Property LettureUI As CPerDetails
    Get
      ' Same loading path as Fasce, for the unit-reading detail collection.
      Call ElencoDettagli.Carica(fCollLettureUI, GetType(CContatore_Lettura_UI))
      Return fCollLettureUI
    End Get
  End Property
  Public Property LinkCriterioRettifica As CCatalogo
    Get
      ' Unlike the other links, this one is read through GetControlValueValido.
      Return DirectCast(getCampo("Id_Criterio_Rettifica"), CPerLinkField).GetControlValueValido
    End Get
    Set(value As CCatalogo)
      DirectCast(getCampo("Id_Criterio_Rettifica"), CPerLinkField).LinkedElement = value
    End Set
  End Property

  Public Property LinkContatore As CContatore
    Get
      Return DirectCast(getCampo("Id_Contatore"), CPerLinkField).LinkedElement
    End Get
    Set(value As CContatore)
      DirectCast(getCampo("Id_Contatore"), CPerLinkField).LinkedElement = value
    End Set
  End Property
  Public Property LinkTabellaMillesimale As CTabellaMillesimale
    Get
      Return DirectCast(getCampo("Id_Tabella_Millesimale"), CPerLinkField).LinkedElement
    End Get
    Set(value As CTabellaMillesimale)
      DirectCast(getCampo("Id_Tabella_Millesimale"), CPerLinkField).LinkedElement = value
    End Set
  End Property

  ''' <summary>
  ''' Setting True also marks every unit reading for recalculation; setting False clears only this
  ''' reading's flag and leaves the unit readings unchanged.
  ''' </summary>
  Public Property ServeRicalcoloImporti As Boolean
    Get
      Return mServeRicalcoloImporti
    End Get
    Set(value As Boolean)
      mServeRicalcoloImporti = value
      If value Then
        For Each vUI As CContatore_Lettura_UI In LettureUI
          If Not vUI.ServeRicalcoloImporti Then vUI.ServeRicalcoloImporti = value
        Next
      End If
    End Set
  End Property

  Public Property LinkTabellaMillesimaleMoltiplicazione As CTabellaMillesimale
    Get
      Return DirectCast(getCampo("Id_Tabella_Millesimale_Moltiplicazione"), CPerLinkField).LinkedElement
    End Get
    Set(value As CTabellaMillesimale)
      DirectCast(getCampo("Id_Tabella_Millesimale_Moltiplicazione"), CPerLinkField).LinkedElement = value
      ' Changing the multiplication or sum table marks the amounts for recalculation.
      ServeRicalcoloImporti = True
    End Set
  End Property
  Public Property LinkTabellaMillesimaleSomma As CTabellaMillesimale
    Get
      Return DirectCast(getCampo("Id_Tabella_Millesimale_Somma"), CPerLinkField).LinkedElement
    End Get
    Set(value As CTabellaMillesimale)
      DirectCast(getCampo("Id_Tabella_Millesimale_Somma"), CPerLinkField).LinkedElement = value
      ServeRicalcoloImporti = True
    End Set
  End Property

#End Region

#Region " Descrizione lunga e breve "
  Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
    ' Concatenating with "" turns the date into text using the current culture's default format;
    ' the long description returns the same string.
    Return "" & Data
  End Function

  Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
    Return CreaDescrizioneBreve
  End Function
#End Region

End Class
