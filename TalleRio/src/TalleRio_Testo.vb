' Models one real-estate unit stored in the UnitaImmobiliari table. The constructor declares its
' persisted fields and links, DoCreaCampiNonPersistenti adds computed display fields, and
' DoAssegnaEventiACampi attaches the callbacks that fill those fields and summarise list groups.
' Almost every derived text follows LinkScala to its building and condominium, so these
' calculations need the Id_Scala link to resolve. Ownership comes from the QuotePonte detail rows,
' selected by role value, an empty end date and non-zero percentages; it feeds the generated Nome,
' owner lists, validation and the search for a principal unit, while per-exercise quotas and
' thousandths are cached by exercise id.
Imports TalleRio.FunzioniGlobali
Imports TalleRio.FunzioniFrameWorkMS
Imports TalleRio.FunzioniEStampeBralaTix
Imports MSControls
''' <summary>
''' The properties below read and write their values through getCampo with the field names declared
''' in the constructor, so renaming a field means changing both the declaration and every getCampo
''' text that uses it.
''' </summary>
Public Class CUnitàImmobiliare
	Inherits CPerElement

    ''' <summary>
    ''' Table metadata is set before the fields because the sequence name is built from NomeTabella:
    ''' with the table name set here, the sequence becomes "SeqUnitaImmobiliari".
    ''' </summary>
    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Unità Immobiliari"
        NomeSingolo = "Unità Immobiliare"
        NomeTabella = "UnitaImmobiliari"
        NomeSequence = "Seq" & NomeTabella

        Dim vCampoScala As CPerField
        Dim vCampo As CField
        ' Id_Condominio is not stored in the table. vCampo keeps pointing at it after this block
        ' and is handed to the condominium filter below, while DoChangeScala and
        ' InizializzaRichiamaModifica fill it from the linked scala.
        With ElencoCampiNonPersistenti
            vCampo = .CreaEAggiungiCampoNonPersistente("Id_Condominio")
            vCampo.FieldType = PerFieldType.ftInteger

        End With

        Dim vListaFiltri As CPerListaFiltriSql
        vListaFiltri = New CPerListaFiltriSql
        Dim vDestField As CPerFiltro
        ' Two filters restrict the choices offered for the Id_Scala link: one named FiltroEdificio
        ' compares Edifici.Id with Id_Edificio, and one named FiltroCondominio on
        ' Edifici.Id_Condominio receives the Id_Condominio field object as its source.
        vDestField = New CPerFiltro("Edifici", "Id", " = ", "Id_Edificio", True, "", "FiltroEdificio")
        vListaFiltri.Add(vDestField)
        vDestField = New CPerFiltro("Edifici", "Id_Condominio", " = ", "", True, "", "FiltroCondominio", vCampo)
        vListaFiltri.Add(vDestField)

        With ElencoCampi
            ' The scala link drives everything derived from building and condominium. It is also
            ' placed in ElencoChiediCampi, and its OnChange handler is attached in
            ' DoAssegnaEventiACampi.
            vCampoScala = .CreaEAggiungiCampoLinker("Id_Scala", PerFieldType.ftInteger, GetType(CScala), "Scala", , , , , , vListaFiltri)
            ElencoChiediCampi.Add(vCampoScala)
            ' Both catalog links name the global catalog they draw from. VerificaElemento looks up
            ' the same "TipologiaImmobileCatastale" catalog to default Id_Tipo_Catastale to its
            ' "F" entry when none is set.
            .CreaEAggiungiCampoLinker("Id_Tipo_Catastale", PerFieldType.ftInteger, GetType(CCatalogo), "", , , , , "TipologiaImmobileCatastale", "")
            .CreaEAggiungiCampoLinker("Id_Tipo_UI", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo Unità Immobiliare", , , , , "TipiUI", "")
            ' Nome allows 255 characters, and CalcolaNomeUnitàDaQuote cuts generated names to 254
            ' so they always fit.
            .CreaEAggiungiCampo("Nome", PerFieldType.ftString, 255, , True)
            .CreaEAggiungiCampo("Codice", PerFieldType.ftString, 20, , True)
            .CreaEAggiungiCampo("Piano", PerFieldType.ftString, 25, , True)
            ' Interno feeds every "int." text through GetStringaInterno. Clona appends a counter
            ' such as " (2)" to it so that copies in the same scala stay distinct.
            .CreaEAggiungiCampo("Interno", PerFieldType.ftString, -1)
            .CreaEAggiungiCampo("Subalterno", PerFieldType.ftString, -1, , True)
            .CreaEAggiungiCampo("Categoria", PerFieldType.ftString, -1, , True)
            .CreaEAggiungiCampo("Classe", PerFieldType.ftString, -1, , True)
            .CreaEAggiungiCampo("Consistenza", PerFieldType.ftString, -1, , True)
            .CreaEAggiungiCampo("Rendita", PerFieldType.ftString, -1, , True)
            .CreaEAggiungiCampo("Partita_Catastale", PerFieldType.ftString, -1, , True)
            ' Yes/no flags are one-character ftStrBool fields with an "N" or "S" default; the
            ' properties further down expose them as Boolean.
            .CreaEAggiungiCampo("Prop_Key_Admin", PerFieldType.ftStrBool, 1, , , "N")
            .CreaEAggiungiCampo("Prop_Risc_Centralizzato", PerFieldType.ftStrBool, 1, , , "N")
            .CreaEAggiungiCampo("Millesimi_Proprieta", PerFieldType.ftDouble, 0, , True, "0")
            .CreaEAggiungiCampo("Annotazioni", PerFieldType.ftString, -1, , True)
            ' Aggiorna_Nome defaults to "S". Unless a user clears it, Persisti rebuilds Nome from
            ' the ownership quotas on every save.
            .CreaEAggiungiCampo("Aggiorna_Nome", PerFieldType.ftStrBool, 1, , True, "S")
            .CreaEAggiungiCampo("Attivo", PerFieldType.ftStrBool, 1, , , "S")
            .CreaEAggiungiCampo("Accatastato", PerFieldType.ftStrBool, 1, , True, "S")
            .CreaEAggiungiCampo("Sezione", PerFieldType.ftString, -1, , True)
            .CreaEAggiungiCampo("Foglio", PerFieldType.ftString, -1, , True)
            .CreaEAggiungiCampo("Mappale", PerFieldType.ftString, -1, , True)
            .CreaEAggiungiCampo("Estensione_Particella", PerFieldType.ftString, -1, , True)
            .CreaEAggiungiCampo("Dichiarazione_Conformita", PerFieldType.ftStrBool, 1, , True, "N")
            .CreaEAggiungiCampo("Annotazioni_Conformita", PerFieldType.ftString, -1, , True)
            ' This is a self-link. An appurtenance points at its principal unit here, and
            ' Pertinenze finds a principal's appurtenances by querying this column for the
            ' principal's Id.
            .CreaEAggiungiCampoLinker("Id_UI_Principale", PerFieldType.ftInteger, GetType(CUnitàImmobiliare), "", , True)
            .CreaEAggiungiCampoLinker("Id_Tipologia_Abitativa", PerFieldType.ftInteger, GetType(CCatalogo), "", , , , , "TipologiaImmobiliareAbitativa", "")
            ' Accatastamento_Data defaults to Date.MinValue. In VB that is the same empty date the
            ' quota checks compare against #12:00:00 AM#.
            .CreaEAggiungiCampo("Accatastamento_Data", PerFieldType.ftDateTime, 0, , True, Date.MinValue)
            .CreaEAggiungiCampo("Accatastamento_Numero", PerFieldType.ftString, -1, , True)
            .CreaEAggiungiCampo("Accatastamento_Provincia", PerFieldType.ftString, 2, , True)
        End With
    End Sub

    Public Overrides Function GetParserGeCoOnline() As eGecoonline_TipoDatoParser
        Return eGecoonline_TipoDatoParser.Unità_Immobiliare
    End Function

    Public Property AccatastamentoNumero() As String
        Get
            Return getCampo("Accatastamento_Numero").AsString
        End Get
        Set(ByVal value As String)
            getCampo("Accatastamento_Numero").AsString = value
        End Set
    End Property

    Public Property AccatastamentoProvincia() As String
        Get
            Return getCampo("Accatastamento_Provincia").AsString
        End Get
        Set(ByVal value As String)
            getCampo("Accatastamento_Provincia").AsString = value
        End Set
    End Property

    Public Property AccatastamentoData() As DateTime
        Get
            Return getCampo("Accatastamento_Data").GetControlValueValido()
        End Get
        Set(ByVal value As DateTime)
            getCampo("Accatastamento_Data").AsDateTime = value
        End Set
    End Property


    Public ReadOnly Property Allegati() As CPerDetails
        Get
            Return GetAllegati()
        End Get
    End Property

    ''' <summary>
    ''' Holds the Allegati detail declared in DoLoadDetails, which is joined on Id_Oggetto with the
    ''' newest Data first. GetAllegati hands the field to ElencoDettagli.Carica on each call and
    ''' returns whatever the field then holds.
    ''' </summary>
    Private fCollAllegati As CPerDetails 'collezione
    Public Function GetAllegati() As CPerDetails
        ElencoDettagli.Carica(fCollAllegati, GetType(CAllegato))
        Return fCollAllegati
    End Function

    ''' <summary>
    ''' Runs the base wiring first, then attaches an OnCalcolaCampo handler to each of the 29 fields
    ''' created in DoCreaCampiNonPersistenti. Each field is looked up by its exact name, so the
    ''' names here must match the ones created there.
    ''' </summary>
    Public Overrides Sub DoAssegnaEventiACampi(vsender As Object)
        MyBase.DoAssegnaEventiACampi(vsender)
        Dim vCampo As CField
        ' Calc_Condominio also supplies, through SelectDistinctGruppo, the SQL used to obtain
        ' distinct grouping values.
        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_Condominio")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaCondominio)
        vCampo.EventManager.OnGetSelectDistinctGruppo = New CFieldEventManager.GetSelectDistinctGruppoEvent(AddressOf SelectDistinctGruppo)

        ' Choosing a scala triggers DoChangeScala, which fills the non-persistent Id_Condominio
        ' while it is still 0.
        ElencoCampi.getCampo("Id_Scala").EventManager.OnChange = New CFieldEventManager.ChangeEvent(AddressOf DoChangeScala)

        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_CodiceCondominio")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaCodiceCondominio)

        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_Edificio")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaEdificio)
        ' Some fields can act as list-view groups: building, scala, their combinations, the active
        ' variants and the two appurtenance groupings. All of them share
        ' CalcolaTotaleEdificioScala as the group-closing handler, which emits a unit count per
        ' group.
        vCampo.EventManager.OnCalcolaChiusuraGruppo = New CFieldEventManager.CalcolaChiusuraGruppoEvent(AddressOf CalcolaTotaleEdificioScala)
        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_CodiceEdificio")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaCodiceEdificio)

        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_Scala")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaScala)
        vCampo.EventManager.OnCalcolaChiusuraGruppo = New CFieldEventManager.CalcolaChiusuraGruppoEvent(AddressOf CalcolaTotaleEdificioScala)
        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_CodiceScala")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaCodiceScala)

        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_EdificioScala")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaEdificioScala)
        vCampo.EventManager.OnCalcolaChiusuraGruppo = New CFieldEventManager.CalcolaChiusuraGruppoEvent(AddressOf CalcolaTotaleEdificioScala)
        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_CodEdificioCodScala")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaCodiceEdificioCodiceScala)

        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_EdificioScalaInterno")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaEdificioScalaInterno)
        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_CodiceEdificioScalaConInterno")
        ' Despite the ConInterno in the field name, this field uses the same handler as the short
        ' description and produces the "Ed.…, sc.…, int. …" text.
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaCodiceEdificioCodiceScalaInterno)

        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_NomeInterno")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaNomeInterno)
        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_NomeInternoPiano")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaNomeInternoPiano)
        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_Interno")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaInterno)

        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_NomeCondominioEdificio")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaCondominioEdificio)
        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_SezioneCorrente")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaSezioneCorrente)
        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_FoglioCorrente")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaFoglioCorrente)
        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_MappaleCorrente")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaMappaleCorrente)
        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_EstensioneParticellaCorrente")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaEstensioneParticellaCorrente)

        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_Scala_Attivo")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaScalaAttivo)
        vCampo.EventManager.OnCalcolaChiusuraGruppo = New CFieldEventManager.CalcolaChiusuraGruppoEvent(AddressOf CalcolaTotaleEdificioScala)

        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_CondominioEdificioScalaAttivo")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaCondominioEdificioScalaAttivo)
        vCampo.EventManager.OnCalcolaChiusuraGruppo = New CFieldEventManager.CalcolaChiusuraGruppoEvent(AddressOf CalcolaTotaleEdificioScala)

        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_CondominioEdificioScala")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaCondominioEdificioScala)
        vCampo.EventManager.OnCalcolaChiusuraGruppo = New CFieldEventManager.CalcolaChiusuraGruppoEvent(AddressOf CalcolaTotaleEdificioScala)

        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_GruppoUIPertinenze")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaGruppoUIPertinenze)
        vCampo.EventManager.OnCalcolaChiusuraGruppo = New CFieldEventManager.CalcolaChiusuraGruppoEvent(AddressOf CalcolaTotaleEdificioScala)

        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_GruppoEdificioScalaPerPertinenze")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaCondominioEdificioScalaPerPertinenze)
        vCampo.EventManager.OnCalcolaChiusuraGruppo = New CFieldEventManager.CalcolaChiusuraGruppoEvent(AddressOf CalcolaTotaleEdificioScala)

        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_IsPertinenza")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaIsPertinenza)

        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_SiglaLvwAbitativa")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaSiglaLvwAbitativa)

        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_CodiceEdificioCodiceScalaInternoNome")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaCodiceEdificioCodiceScalaInternoNome)

        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_Proprietari")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaProprietari)
        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_Inquilini")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaInquilini)
        vCampo = ElencoCampiNonPersistenti.getCampo("Calc_StringaPosizione")
        vCampo.EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaStringaPosizione)

    End Sub

    ''' <summary>
    ''' Runs the base creation first and then registers the computed fields by name. These fields
    ''' hold no stored data; their values come only from the handlers attached in
    ''' DoAssegnaEventiACampi.
    ''' </summary>
    Public Overrides Sub DoCreaCampiNonPersistenti(vSender As Object)
        MyBase.DoCreaCampiNonPersistenti(vSender)
        With ElencoCampiNonPersistenti
            .CreaEAggiungiCampoNonPersistente("Calc_Condominio")
            .CreaEAggiungiCampoNonPersistente("Calc_CodiceCondominio")
            .CreaEAggiungiCampoNonPersistente("Calc_Edificio")
            .CreaEAggiungiCampoNonPersistente("Calc_CodiceEdificio")
            .CreaEAggiungiCampoNonPersistente("Calc_Scala")
            .CreaEAggiungiCampoNonPersistente("Calc_CodiceScala")
            .CreaEAggiungiCampoNonPersistente("Calc_EdificioScala")
            .CreaEAggiungiCampoNonPersistente("Calc_CodEdificioCodScala")
            .CreaEAggiungiCampoNonPersistente("Calc_EdificioScalaInterno")
            .CreaEAggiungiCampoNonPersistente("Calc_CodiceEdificioScalaConInterno")
            .CreaEAggiungiCampoNonPersistente("Calc_NomeInterno")
            .CreaEAggiungiCampoNonPersistente("Calc_Interno")
            .CreaEAggiungiCampoNonPersistente("Calc_NomeCondominioEdificio")
            .CreaEAggiungiCampoNonPersistente("Calc_SezioneCorrente")
            .CreaEAggiungiCampoNonPersistente("Calc_FoglioCorrente")
            .CreaEAggiungiCampoNonPersistente("Calc_MappaleCorrente")
            .CreaEAggiungiCampoNonPersistente("Calc_Scala_Attivo")
            .CreaEAggiungiCampoNonPersistente("Calc_CondominioEdificioScala")
            .CreaEAggiungiCampoNonPersistente("Calc_CondominioEdificioScalaAttivo")
            .CreaEAggiungiCampoNonPersistente("Calc_NomeInternoPiano")
            .CreaEAggiungiCampoNonPersistente("Calc_EstensioneParticellaCorrente")
            .CreaEAggiungiCampoNonPersistente("Calc_GruppoUIPertinenze")
            .CreaEAggiungiCampoNonPersistente("Calc_IsPertinenza")
            .CreaEAggiungiCampoNonPersistente("Calc_SiglaLvwAbitativa")
            .CreaEAggiungiCampoNonPersistente("Calc_GruppoEdificioScalaPerPertinenze")
            .CreaEAggiungiCampoNonPersistente("Calc_CodiceEdificioCodiceScalaInternoNome")
            .CreaEAggiungiCampoNonPersistente("Calc_Proprietari")
            .CreaEAggiungiCampoNonPersistente("Calc_Inquilini")
            .CreaEAggiungiCampoNonPersistente("Calc_StringaPosizione")
        End With
    End Sub

    ''' <summary>
    ''' Returns the distinct persons who can claim the deduction. These are open quotas with a
    ''' non-zero registry percentage and role PR or NP, plus USU quotas when pIncludiUsufruttuari is
    ''' set and their common-parts deduction percentage is non-zero. Afterwards each person's
    ''' TagVirtuale holds the sum of their qualifying registry percentages.
    ''' </summary>
    Public Function GetNominativiPerChiedereBeneficiariDetrazione(Optional ByVal pIncludiUsufruttuari As Boolean = False) As CPerCollection
        Dim vPonteUI As CPonteQuotaUI
        Dim vCollDest As CPerCollection
        vCollDest = New CPerCollection(True, Me, MainDB())
        vCollDest.CaricaElementi(GetType(CPonteQuotaUI), "", False)

        ' TagVirtuale is zeroed on every valid quota's person before any summing. Without this
        ' pass, a second call would add onto the totals left by the first.
        For Each vPonteUI In QuotePonte.Validi()
            vPonteUI.LinkAnagrafica.TagVirtuale = 0
        Next

        For Each vPonteUI In QuotePonte.Validi()
            ' An end date equal to #12:00:00 AM#, the default Date value, marks a quota that is
            ' still open; closed quotas are ignored here.
            If vPonteUI.DataFine = #12:00:00 AM# AndAlso vPonteUI.PercentualeCatastale <> 0 Then
                If vPonteUI.LinkTipoRuolo.Valore = "PR" Or vPonteUI.LinkTipoRuolo.Valore = "NP" Or (pIncludiUsufruttuari AndAlso vPonteUI.LinkTipoRuolo.Valore = "USU" AndAlso vPonteUI.PercentualeDetrazionePartiComuni <> 0) Then
                    ' Totals add up across the quotas of one person: PR 50 plus NP 25 gives
                    ' TagVirtuale 75. The Contains check still adds that person to the result only
                    ' once.
                    vPonteUI.LinkAnagrafica.TagVirtuale = vPonteUI.LinkAnagrafica.TagVirtuale + vPonteUI.PercentualeCatastale
                    If Not vCollDest.Contains(vPonteUI.LinkAnagrafica) Then
                        vCollDest.AggiungiNuovo(vPonteUI.LinkAnagrafica)
                    End If
                End If
            End If
        Next
        Return vCollDest
    End Function

    Public Property Attivo() As Boolean
        Get
            Return getCampo("Attivo").AsBoolean
        End Get
        Set(ByVal value As Boolean)
            getCampo("Attivo").AsBoolean = value
        End Set
    End Property

    Public Property Accatastato() As Boolean
        Get
            Return CBool(getCampo("Accatastato").GetControlValueBooleanoValido(True))
        End Get
        Set(ByVal value As Boolean)
            getCampo("Accatastato").AsBoolean = value
        End Set
    End Property

    Public Property ChiaveAmministratore() As Boolean
        Get
            Return getCampo("Prop_Key_Admin").AsBoolean
        End Get
        Set(ByVal value As Boolean)
            getCampo("Prop_Key_Admin").AsBoolean = value
        End Set
    End Property

    Public Property RiscaldamentoCentralizzato() As Boolean
        Get
            Return getCampo("Prop_Risc_Centralizzato").AsBoolean
        End Get
        Set(ByVal value As Boolean)
            getCampo("Prop_Risc_Centralizzato").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Deletion needs two confirmations. The second warns about losing thousandths tables, payments
    ''' and related operations, and defaults to No through DefaultButton2. The result is True only
    ''' when Elimina reports srOk; a No to either prompt returns False without touching data.
    ''' </summary>
    Public Overrides Function Cancella(ByVal vSender As Object, ByVal vCallerControl As Object, Optional ByVal vAskConfirm As Boolean = True) As Boolean
        Dim vStringaUI As String
        ' The first prompt identifies the unit by its type description, the building/scala/interno
        ' code text and Nome.
        CalcolaCodiceEdificioCodiceScalaInterno(vStringaUI)
        If MSMsgBox(LinkTipoUI.Descrizione & " - " & vStringaUI & " - " & Nome & vbCrLf & vbCrLf &
                    "Si desidera eliminare questa unità immobiliare?", Me, MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes AndAlso
           MSMsgBox("Attenzione: l'eliminazione dell'unità comporterà la perdita di tutte le informazioni associate ad essa," &
                    " compresi i dati delle tabelle millesimali, degli incassi e tutte le altre operazioni collegate agli occupanti di questa unità." & vbCrLf & vbCrLf &
                    "Si desidera procedere con l'eliminazione?", Me, MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.Yes Then
            Cancella = (Elimina(True, False, vSender) = SqlRisultato.srOk)
        Else
            Cancella = False
        End If
    End Function

    ''' <summary>
    ''' Lists current owners for balance purposes: open PR quotas whose balance Percentuale is
    ''' non-zero. Names are joined by " - ", and telephone and mobile contacts follow after two
    ''' spaces when pIncludiRecapiti is set. pEscludiPrivati is passed on to GetRecapito.
    ''' </summary>
    Public Function GetStringaProprietariDaBilancio(ByVal pIncludiRecapiti As Boolean, Optional ByVal pEscludiPrivati As Boolean = True) As String
        Dim vPonteUI As CPonteQuotaUI
        Dim vElenco As String = ""
        For Each vPonteUI In QuotePonte
            If vPonteUI.DataFine = #12:00:00 AM# AndAlso vPonteUI.LinkTipoRuolo.Valore = "PR" AndAlso vPonteUI.Percentuale <> 0 Then
                vElenco = Txt_ConcatenaStringa(vElenco, vPonteUI.LinkAnagrafica.RagioneSociale, " - ")
                If pIncludiRecapiti Then
                    vElenco = Txt_ConcatenaStringa(vElenco, vPonteUI.LinkAnagrafica.GetRecapito("tel", True, pEscludiPrivati, False, False).ValoreVoce, "  ")
                    vElenco = Txt_ConcatenaStringa(vElenco, vPonteUI.LinkAnagrafica.GetRecapito("cell", True, pEscludiPrivati, False, False).ValoreVoce, "  ")
                End If
            End If
        Next
        Return vElenco
    End Function

    ''' <summary>
    ''' Selects open PR quotas like GetStringaProprietariDaBilancio, except that the non-zero test
    ''' uses PercentualeCatastale unless pUsaPercentualeBilancio asks for the balance Percentuale.
    ''' The fiscal code can be appended after " C.F. ".
    ''' </summary>
    Public Function GetStringaProprietariDaRegistroAnagrafe(ByVal pIncludiRecapiti As Boolean, Optional ByVal pEscludiPrivati As Boolean = True, Optional ByVal pIncludiCF As Boolean = False, Optional ByVal pUsaPercentualeBilancio As Boolean = False) As String
        Dim vPonteUI As CPonteQuotaUI
        Dim vElenco As String = ""
        For Each vPonteUI In QuotePonte
            If vPonteUI.DataFine = #12:00:00 AM# AndAlso vPonteUI.LinkTipoRuolo.Valore = "PR" Then
                If (pUsaPercentualeBilancio AndAlso vPonteUI.Percentuale <> 0) OrElse (Not pUsaPercentualeBilancio AndAlso vPonteUI.PercentualeCatastale <> 0) Then
                    vElenco = Txt_ConcatenaStringa(vElenco, vPonteUI.LinkAnagrafica.RagioneSociale, " - ")
                    If pIncludiCF Then
                        vElenco = Txt_ConcatenaStringa(vElenco, vPonteUI.LinkAnagrafica.CodiceFiscale, " C.F. ")
                    End If
                    If pIncludiRecapiti Then
                        vElenco = Txt_ConcatenaStringa(vElenco, vPonteUI.LinkAnagrafica.GetRecapito("tel", True, pEscludiPrivati, False, False).ValoreVoce, "  ")
                        vElenco = Txt_ConcatenaStringa(vElenco, vPonteUI.LinkAnagrafica.GetRecapito("cell", True, pEscludiPrivati, False, False).ValoreVoce, "  ")
                    End If
                End If
            End If
        Next
        Return vElenco
    End Function

    ''' <summary>
    ''' Group-closing callback that adds one "Nome=&lt;group label&gt; N unità" line to
    ''' vOutStringList. The line is written only when the group has more than one subgroup or more
    ''' than one related object, so a group holding a single unit gets no total line. Subgroups of 3
    ''' and 2 units give "… 5 unità".
    ''' </summary>
    Public Sub CalcolaTotaleEdificioScala(ByRef vGruppo As Object, ByRef vList As Object, ByRef vOutStringList As List(Of String))
        Dim vStringa As String
        Dim vGruppoLvw As MSListViewGroup = vGruppo
        Dim vOggettiCorrelati As Object = vGruppo.ListaOggettiCorrelati
        Dim vSottoGruppo As MSListViewGroup
        Dim vNumero As Integer = 0
        ' A group with exactly one subgroup and no direct objects fails both tests and produces no
        ' line, even when that subgroup holds several units.
        If vGruppoLvw.ListaSottoGruppi.Count > 1 OrElse vGruppoLvw.ListaOggettiCorrelati.Count > 1 Then
            If vGruppoLvw.ListaSottoGruppi.Count > 0 Then
                For Each vSottoGruppo In vGruppoLvw.ListaSottoGruppi
                    vNumero = vNumero + CalcolaNumeroElementiGruppo(vSottoGruppo)
                Next
            Else
                vNumero = CalcolaNumeroElementiGruppo(vGruppoLvw)
            End If
            vStringa = "Nome=" & CType(vGruppo, MSListViewGroup).Label & " " & vNumero & " unità"
            vOutStringList.Add(vStringa)
        End If
    End Sub

    ''' <summary>
    ''' Counts the units under a group recursively. When direct related objects are present they are
    ''' counted and the subgroups are ignored; otherwise each subgroup is counted in turn. A group
    ''' with neither yields 0.
    ''' </summary>
    Public Function CalcolaNumeroElementiGruppo(ByVal vGruppo As MSListViewGroup) As Integer
        Dim vNumero As Integer = 0
        Dim vSottoGruppo As MSListViewGroup
        If vGruppo.ListaOggettiCorrelati.Count > 0 Then
            vNumero = vNumero + vGruppo.ListaOggettiCorrelati.Count
        Else
            For Each vSottoGruppo In vGruppo.ListaSottoGruppi
                vNumero = vNumero + CalcolaNumeroElementiGruppo(vSottoGruppo)
            Next
        End If
        Return vNumero
    End Function

    ''' <summary>
    ''' Builds a sort key from the condominium position and code, then the building, scala and unit
    ''' positions, joined with "-". Each position is padded by Format to six digits, then the
    ''' interno text and the Id are optionally joined with " - ". Padding makes text order follow
    ''' numeric order: positions 9 and 10 become 000009 and 000010. The unit's own position is
    ''' always included; the flags only drop the other parts.
    ''' </summary>
    Public Function StringaPosizione(Optional ByVal pIncludiEdificio As Boolean = True, Optional ByVal pIncludiScala As Boolean = True, Optional ByVal pIncludiInterno As Boolean = True, Optional ByVal pIncludiCondominio As Boolean = True, Optional ByVal pIncludiIdUI As Boolean = True) As String
        Dim vStringa As String = ""
        If pIncludiCondominio Then
            vStringa = Txt_ConcatenaStringa(vStringa, Format(LinkScala.LinkEdificio.LinkCondominio.getCampo("Posizione").AsInteger, "000000") & "-" & LinkScala.LinkEdificio.LinkCondominio.Codice, "-")
        End If
        If pIncludiEdificio Then
            vStringa = Txt_ConcatenaStringa(vStringa, Format(LinkScala.LinkEdificio.getCampo("Posizione").AsInteger, "000000"), "-")
        End If
        If pIncludiScala Then
            vStringa = Txt_ConcatenaStringa(vStringa, Format(LinkScala.getCampo("Posizione").AsInteger, "000000"), "-")
        End If
        vStringa = Txt_ConcatenaStringa(vStringa, Format(getCampo("Posizione").AsInteger, "000000"), "-")
        If pIncludiInterno Then
            vStringa = Txt_ConcatenaStringa(vStringa, GetStringaInterno(), " - ")
        End If
        If pIncludiIdUI Then
            vStringa = Txt_ConcatenaStringa(vStringa, CStr(Id), " - ")
        End If
        Return vStringa
    End Function

    ''' <summary>
    ''' Outside deletion, a new unit (Id 0) without a position is placed at the end of its scala.
    ''' With 4 units already stored for that scala, the count query returns 4 and Posizione becomes
    ''' 5; a non-numeric answer leaves 0. Nome is then regenerated from the quotas when empty or
    ''' when AggiornaNome is set. The base save always receives True for its last two arguments,
    ''' whatever the caller passed.
    ''' </summary>
    Public Overrides Function Persisti(ByVal vAncheFigli As Boolean, ByVal vLog As Boolean, Optional ByVal vNoTrans As Boolean = False, Optional ByVal vSender As Object = Nothing, Optional ByVal vOptimisticLock As Boolean = False, Optional ByVal vRefreshControls As Boolean = True, Optional ByVal pCaricaCache As Boolean = True) As SqlRisultato
        If State <> PerState.psCancellazione Then
            If Id = 0 AndAlso getCampo("Posizione").AsInteger = 0 Then
                ' The count is read from the database, so units of the same scala that have not
                ' yet been saved are not included.
                Dim vConteggio As String = MainDB().LeggiDaSql("Select count(*) from unitaimmobiliari where id_scala = " & LinkScala.Id, True)
                If IsNumeric(vConteggio) Then
                    getCampo("Posizione").AsInteger = CInt(vConteggio) + 1
                Else
                    getCampo("Posizione").AsInteger = 0
                End If
            End If
            If Nome = "" Or AggiornaNome Then
                Nome = CalcolaNomeUnitàDaQuote(False, True, Nothing)
            End If
        End If
        Return MyBase.Persisti(vAncheFigli, vLog, vNoTrans, vSender, vOptimisticLock, True, True)
    End Function

    ''' <summary>
    ''' Builds the unit name from valid quotas. A quota is skipped when its chosen percentage
    ''' (registry by default, balance otherwise) is 0, or when pSoloProprietari is set and its role
    ''' is not PR. Without pData only open quotas count. With pData a quota counts when it started
    ''' on or before that day and either ends on or after it or is still open. Names are joined by
    ''' ", ", each optionally prefixed by "(role short description) " according to the
    ''' TipoRuoloInNomeUI program parameter.
    ''' </summary>
    Public Function CalcolaNomeUnitàDaQuote(Optional ByVal pSoloProprietari As Boolean = False, Optional ByVal pUsaPercentualeCatastale As Boolean = True, Optional ByVal pData As Date = #12:00:00 AM#) As String
        Dim vPonteUI As CPonteQuotaUI
        Dim vTipoRuoloInNome As Boolean = GetParametroProgramma("UI", "TipoRuoloInNomeUI", True, "", "").ValoreBooleano
        Dim vNome As String = ""
        Dim vEscludi As Boolean
        ' Quotas are visited in detail order, which DoLoadDetails sets to role position, then
        ' newest start, then end date; that order decides the order of the names.
        For Each vPonteUI In QuotePonte.Validi()
            vEscludi = False
            If pUsaPercentualeCatastale Then
                If vPonteUI.PercentualeCatastale = 0 Then
                    vEscludi = True
                End If
            ElseIf vPonteUI.Percentuale = 0 Then
                vEscludi = True
            End If
            If pSoloProprietari AndAlso vPonteUI.LinkTipoRuolo.Valore <> "PR" Then
                vEscludi = True
            End If
            If Not vEscludi Then
                If pData = #12:00:00 AM# Then
                    If vPonteUI.DataFine = #12:00:00 AM# Then
                        vNome = Txt_ConcatenaStringa(vNome, IIf(vTipoRuoloInNome, "(" & vPonteUI.LinkTipoRuolo.DescrizioneBreve & ") ", "") & vPonteUI.LinkAnagrafica.RagioneSociale, ", ")
                    End If
                ElseIf (vPonteUI.DataInizio <= pData And vPonteUI.DataFine >= pData) Or (vPonteUI.DataInizio <= pData And vPonteUI.DataFine = #12:00:00 AM#) Then
                    vNome = Txt_ConcatenaStringa(vNome, IIf(vTipoRuoloInNome, "(" & vPonteUI.LinkTipoRuolo.DescrizioneBreve & ") ", "") & vPonteUI.LinkAnagrafica.RagioneSociale, ", ")
                End If
            End If
        Next
        ' When the studio record reports IsErp, the scala code and unit code are put in front of
        ' the names. For example, codes "B" and "12" with owner text T give "B12 T".
        If MainInstaller().AnagraficaStudio.IsErp() Then
            vNome = LinkScala.Codice & Codice & " " & vNome
        End If
        ' The cut at 254 keeps the result within the 255 characters declared for Nome.
        If vNome.Length > 254 Then
            vNome = Txt_Tronca(vNome, 254)
        End If
        Return vNome
    End Function

    ''' <summary>
    ''' Fills Id_Condominio from the chosen scala's condominium only when it is still 0 and the
    ''' scala has an Id above 0; an existing value is kept.
    ''' </summary>
    Public Sub DoChangeScala(ByRef vSender As Object)
        If getCampo("Id_Condominio").AsInteger = 0 AndAlso LinkScala.Id > 0 Then
            getCampo("Id_Condominio").AsInteger = LinkScala.LinkEdificio.LinkCondominio.Id
        End If
    End Sub

    ''' <summary>
    ''' Returns, through vOutString, SQL that lists one row per scala. Its three columns for
    ''' condominium, building and scala are each built as "short description|Id_...=id" with the
    ''' database-specific concatenation operator from GestoreDb. When a filter named "Filtro"
    ''' exists, its Valore is appended after "Scale.Id in", so it must already be a parenthesised
    ''' list. Rows follow the position columns of condominium, building and scala.
    ''' </summary>
    Public Sub SelectDistinctGruppo(ByRef vOutString As String, ByVal VFiltri As CPerListaFiltriSql)
        Dim vFiltro As CPerFiltro
        Dim vSql As String
        vSql = "SELECT Condomini.Sys_Short_Desc " & GestoreDb.SqlConcat() & " '|' " & GestoreDb.SqlConcat() & " 'Id_Condominio=' " & GestoreDb.SqlConcat() & " Condomini.Id, "
        vSql = vSql & " Edifici.Sys_Short_Desc " & GestoreDb.SqlConcat() & " '|' " & GestoreDb.SqlConcat() & " 'Id_Edificio=' " & GestoreDb.SqlConcat() & " Edifici.Id,"
        vSql = vSql & " Scale.Sys_Short_Desc " & GestoreDb.SqlConcat() & " '|Id_Scala = ' " & GestoreDb.SqlConcat() & " Scale.Id "
        vSql = vSql & " FROM Scale, condomini, edifici WHERE "
        vSql = vSql & " condomini.id = edifici.id_condominio and "
        vSql = vSql & " edifici.id = scale.id_edificio"
        vFiltro = VFiltri.TrovaPerNome("Filtro")
        If Assigned(vFiltro) Then
            vSql = vSql & " AND Scale.Id in " & vFiltro.Valore
        End If
        vSql = vSql & " ORDER BY Condomini.Posizione, Edifici.Posizione, Scale.Posizione"
        vOutString = vSql
    End Sub

    ''' <summary>
    ''' Reloads the condominium's exercise collection when its State is below 3. The method always
    ''' returns True, so it never blocks the operation.
    ''' </summary>
    Public Overrides Function VerificaPreRequisiti(vSender As Object) As Boolean
        Dim vEsercizi As CPerCollection = LinkScala.LinkEdificio.LinkCondominio.Esercizi
        If vEsercizi.State < 3 Then
            vEsercizi.Ricarica(vSender, True)
        End If
        Return True
    End Function

    ''' <summary>
    ''' The Calcola… handlers return their result through the ByRef Sender argument. Most of them
    ''' follow LinkScala up to the building and the condominium.
    ''' </summary>
    Public Sub CalcolaCondominio(ByRef Sender As Object)
        Sender = LinkScala.LinkEdificio.LinkCondominio.SysDescrizioneBreve
    End Sub

    Public Sub CalcolaCodiceCondominio(ByRef Sender As Object)
        Sender = LinkScala.LinkEdificio.LinkCondominio.Codice
    End Sub

    Public Sub CalcolaCodiceScala(ByRef Sender As Object)
        Sender = LinkScala.Codice
    End Sub

    Public Sub CalcolaScala(ByRef Sender As Object)
        Sender = LinkScala.SysDescrizioneBreve
    End Sub

    ''' <summary>
    ''' Produces text such as "Ed.A, sc.2" from the building and scala codes. Several other
    ''' handlers, and the short description, build on this one.
    ''' </summary>
    Public Sub CalcolaCodiceEdificioCodiceScala(ByRef Sender As Object)
        Sender = "Ed." & LinkScala.LinkEdificio.Codice & ", sc." & LinkScala.Codice
    End Sub

    ''' <summary>
    ''' Lists all open PR quotas, comma separated. It iterates QuotePonte directly rather than
    ''' QuotePonte.Validi() and checks no percentage, so an owner with a zero share still appears
    ''' here.
    ''' </summary>
    Public Sub CalcolaProprietari(ByRef Sender As Object)
        Dim vPonteQuotaUI As CPonteQuotaUI
        Dim vElencoProprietari As String
        vElencoProprietari = ""
        For Each vPonteQuotaUI In QuotePonte
            If vPonteQuotaUI.DataFine = #12:00:00 AM# Then
                If vPonteQuotaUI.LinkTipoRuolo.Valore = "PR" Then
                    vElencoProprietari = Txt_ConcatenaStringa(vElencoProprietari, vPonteQuotaUI.LinkAnagrafica.RagioneSociale, ", ")
                End If
            End If
        Next
        Sender = vElencoProprietari
    End Sub

    ''' <summary>
    ''' Works like CalcolaProprietari, but for the IN role.
    ''' </summary>
    Public Sub CalcolaInquilini(ByRef Sender As Object)
        Dim vPonteQuotaUI As CPonteQuotaUI
        Dim vElencoInquilini As String
        vElencoInquilini = ""
        For Each vPonteQuotaUI In QuotePonte
            If vPonteQuotaUI.DataFine = #12:00:00 AM# Then
                If vPonteQuotaUI.LinkTipoRuolo.Valore = "IN" Then
                    vElencoInquilini = Txt_ConcatenaStringa(vElencoInquilini, vPonteQuotaUI.LinkAnagrafica.RagioneSociale, ", ")
                End If
            End If
        Next
        Sender = vElencoInquilini
    End Sub

    Public Sub CalcolaStringaPosizione(ByRef Sender As Object)
        Sender = StringaPosizione()
    End Sub


    ''' <summary>
    ''' Appends Nome after the building/scala/interno code text, separated by " - ".
    ''' </summary>
    Public Sub CalcolaCodiceEdificioCodiceScalaInternoNome(ByRef Sender As Object)
        Dim vStringaUI As String
        vStringaUI = ""
        CalcolaCodiceEdificioCodiceScalaInterno(vStringaUI)
        Sender = Txt_ConcatenaStringa(vStringaUI, Nome, " - ")
    End Sub

    ''' <summary>
    ''' Appends ", int. " and the GetStringaInterno text to the building/scala code text. The same
    ''' text is the short description and the prefix of deletion prompts and verification messages.
    ''' </summary>
    Public Sub CalcolaCodiceEdificioCodiceScalaInterno(ByRef Sender As Object)
        Dim vStringaUI As String
        vStringaUI = ""
        CalcolaCodiceEdificioCodiceScala(vStringaUI)
        Sender = vStringaUI & ", int. " & GetStringaInterno()
    End Sub

    ''' <summary>
    ''' The interno part is added only when Interno is not empty; otherwise the result is just Nome.
    ''' </summary>
    Public Sub CalcolaNomeInterno(ByRef Sender As Object)
        Dim vNomeInterno As String
        vNomeInterno = Nome
        If Interno <> "" Then
            vNomeInterno = Txt_ConcatenaStringa(vNomeInterno, "int. " & GetStringaInterno(), " - ")
        End If
        Sender = vNomeInterno
    End Sub

    ''' <summary>
    ''' Builds on CalcolaNomeInterno and adds "piano &lt;Piano&gt;" when Piano is set.
    ''' </summary>
    Public Sub CalcolaNomeInternoPiano(ByRef Sender As Object)
        Dim vNomeInternoPiano As String
        CalcolaNomeInterno(vNomeInternoPiano)
        If Piano <> "" Then
            vNomeInternoPiano = Txt_ConcatenaStringa(vNomeInternoPiano, "piano " & Piano, " - ")
        End If
        Sender = vNomeInternoPiano
    End Sub

    ''' <summary>
    ''' Falls back to Nome when Interno is empty, so the column shows the interno text when there is
    ''' one and the name otherwise.
    ''' </summary>
    Public Sub CalcolaInterno(ByRef Sender As Object)
        Dim vInterno As String
        vInterno = Nome
        If Interno <> "" Then
            vInterno = GetStringaInterno()
        End If
        Sender = vInterno

    End Sub

    Public Sub CalcolaEdificioScala(ByRef Sender As Object)
        Sender = LinkScala.LinkEdificio.SysDescrizioneBreve & ", " & LinkScala.SysDescrizioneBreve
    End Sub

    ''' <summary>
    ''' Appends " (disattivate)" for inactive units. Because this field groups lists, inactive units
    ''' fall into groups of their own.
    ''' </summary>
    Public Sub CalcolaCondominioEdificioScalaAttivo(ByRef Sender As Object)
        CalcolaCondominioEdificioScala(Sender)
        If Not Attivo Then
            Sender = Sender & " (disattivate)"
        End If
    End Sub


    ''' <summary>
    ''' The building description is skipped when it equals the condominium name, so the same word is
    ''' not repeated before the scala description.
    ''' </summary>
    Public Sub CalcolaCondominioEdificioScala(ByRef Sender As Object)
        Sender = LinkScala.LinkEdificio.LinkCondominio.Nome
        If LinkScala.LinkEdificio.SysDescrizioneBreve <> LinkScala.LinkEdificio.LinkCondominio.Nome Then
            Sender = Txt_ConcatenaStringa(Sender, LinkScala.LinkEdificio.SysDescrizioneBreve, ", ")
        End If
        Sender = Txt_ConcatenaStringa(Sender, LinkScala.SysDescrizioneBreve, ", ")
    End Sub

    ''' <summary>
    ''' Returns "X" for a unit that is itself an appurtenance. Otherwise it returns the count of the
    ''' unit's own appurtenances, or an empty text when there are none. Pertinenze runs a query on
    ''' each call, and the count path calls it twice.
    ''' </summary>
    Public Sub CalcolaIsPertinenza(ByRef Sender As Object)
        Sender = ""
        If AssignedAndSet(LinkUIPrincipale) Then
            Sender = "X"
        Else
            If Pertinenze.Count > 0 Then
                Sender = CStr(Pertinenze.Count)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns "A" for the abitativa catalog value "A", "NA" for any other value, and an empty text
    ''' when the link is not set.
    ''' </summary>
    Public Sub CalcolaSiglaLvwAbitativa(ByRef Sender As Object)
        Sender = ""
        If AssignedAndSet(LinkTipoAbitativo) Then
            If LinkTipoAbitativo.Valore = "A" Then
                Sender = "A"
            Else
                Sender = "NA"
            End If
        End If
    End Sub

    ''' <summary>
    ''' An appurtenance takes the code text of its principal unit, so appurtenances are grouped
    ''' together with the unit they belong to.
    ''' </summary>
    Public Sub CalcolaGruppoUIPertinenze(ByRef Sender As Object)
        Dim vNomeRaggruppamento As String
        vNomeRaggruppamento = ""
        Dim vUI As CUnitàImmobiliare
        vUI = Me
        If AssignedAndSet(LinkUIPrincipale) Then
            vUI = LinkUIPrincipale
        End If
        vUI.CalcolaCodiceEdificioCodiceScalaInterno(vNomeRaggruppamento)
        Sender = vNomeRaggruppamento
    End Sub

    ''' <summary>
    ''' Uses the same principal substitution as CalcolaGruppoUIPertinenze and returns the
    ''' principal's condominium code, condominium name and building name joined by " - ".
    ''' </summary>
    Public Sub CalcolaCondominioEdificioScalaPerPertinenze(ByRef Sender As Object)
        Dim vUI As CUnitàImmobiliare
        vUI = Me
        If AssignedAndSet(LinkUIPrincipale) Then
            vUI = vUI.LinkUIPrincipale
        End If
        Sender = vUI.LinkScala.LinkEdificio.LinkCondominio.Codice & " - " & vUI.LinkScala.LinkEdificio.LinkCondominio.Nome & " - " & vUI.LinkScala.LinkEdificio.Nome
    End Sub


    Public Sub CalcolaEdificioScalaInterno(ByRef Sender As Object)
        CalcolaEdificioScala(Sender)
        Sender = Sender & ", int. " & GetStringaInterno()
    End Sub
    ''' <summary>
    ''' Every interno text passes through UI_GetStringaInterno with Interno, Subalterno and Codice;
    ''' pIgnoraSubalterno is passed on unchanged.
    ''' </summary>
    Public Function GetStringaInterno(Optional ByVal pIgnoraSubalterno As Boolean = False) As String
        Return UI_GetStringaInterno(Interno, Subalterno, pIgnoraSubalterno, Codice)
    End Function

    Public Sub CalcolaCodiceEdificio(ByRef Sender As Object)
        Sender = LinkScala.LinkEdificio.Codice
    End Sub

    Public Sub CalcolaEdificio(ByRef Sender As Object)
        Sender = LinkScala.LinkEdificio.SysDescrizioneBreve
    End Sub

    ''' <summary>
    ''' The long description is the condominium name followed by " - " and the short description.
    ''' </summary>
    Public Overrides Function CreaDescrizioneLunga(Optional ByVal vFromEditor As Boolean = False) As String
        CreaDescrizioneLunga = LinkScala.LinkEdificio.LinkCondominio.Nome & " - " & CreaDescrizioneBreve()
    End Function

    ''' <summary>
    ''' The short description is the same building/scala/interno code text used by the code-based
    ''' computed fields.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional ByVal vFromEditor As Boolean = False) As String
        Dim sTemp As String
        CalcolaCodiceEdificioCodiceScalaInterno(sTemp)
        CreaDescrizioneBreve = sTemp
    End Function

    ''' <summary>
    ''' IIf evaluates both branches, so GetStringaInterno runs even when Interno is empty; only the
    ''' chosen text ends up in the result.
    ''' </summary>
    Public Function CreaDescrizioneConInterno() As String
        Return Nome & IIf(Interno <> "", " (int. " & GetStringaInterno() & ")", "")
    End Function

    ''' <summary>
    ''' AggiornaRipartizione appends this text after an amount description or a person's name when
    ''' it builds distribution rows.
    ''' </summary>
    Public Function CreaDescrizioneConScalaInterno() As String
        Return LinkScala.CreaDescrizioneBreve(False) & " - int. " & GetStringaInterno()
    End Function

    '********************************************************** PROPRIETÀ COLLEGATE

    Public Function Pertinenze() As CPerCollection
        Dim vReturn As CPerCollection

        ' Creates a fresh collection on each call. For a unit that is itself an appurtenance, no
        ' query runs and the collection stays as created. Otherwise it loads the units whose
        ' Id_UI_Principale equals this Id.
        vReturn = New CPerCollection(GetType(CUnitàImmobiliare))
        If Not AssignedAndSet(LinkUIPrincipale) Then
            vReturn.ListaCondizioni.AggiungiFiltro("", "Id_UI_Principale", " = ", Id)
            vReturn.Carica()
        End If
        Pertinenze = vReturn
    End Function

    ''' <summary>
    ''' AssignedAndSet(LinkUIPrincipale) is the test this class uses throughout for "this unit is an
    ''' appurtenance".
    ''' </summary>
    Public Property LinkUIPrincipale() As CUnitàImmobiliare
        Get
            Return CType(CType(getCampo("Id_UI_Principale"), CPerLinkField).LinkedElement, CUnitàImmobiliare)
        End Get
        Set(ByVal value As CUnitàImmobiliare)
            CType(getCampo("Id_UI_Principale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Every derived text, scala-based SQL condition and position key in this class goes through
    ''' this link.
    ''' </summary>
    Public Property LinkScala() As CScala
        Get
            Return CType(CType(getCampo("Id_Scala"), CPerLinkField).GetControlValueValido(), CScala)
        End Get
        Set(ByVal vScala As CScala)
            CType(getCampo("Id_Scala"), CPerLinkField).LinkedElement = vScala
        End Set
    End Property

    ''' <summary>
    ''' The getter reads through GetControlValueValido, not AsString as the other text properties
    ''' do.
    ''' </summary>
    Public Property Interno() As String
        Get
            Interno = getCampo("Interno").GetControlValueValido()
        End Get
        Set(ByVal vInterno As String)
            getCampo("Interno").AsString = vInterno
        End Set
    End Property

    Public Property Piano() As String
        Get
            Piano = getCampo("Piano").AsString
        End Get
        Set(ByVal vPiano As String)
            getCampo("Piano").AsString = vPiano
        End Set
    End Property


    Public Property Codice() As String
        Get
            Codice = getCampo("Codice").AsString
        End Get
        Set(ByVal vCodice As String)
            getCampo("Codice").AsString = vCodice
        End Set
    End Property

    Public Property Annotazioni() As String
        Get
            Annotazioni = getCampo("Annotazioni").AsString
        End Get
        Set(ByVal vAnnotazioni As String)
            getCampo("Annotazioni").AsString = vAnnotazioni
        End Set
    End Property

    Public Property Subalterno() As String
        Get
            Subalterno = getCampo("Subalterno").AsString
        End Get
        Set(ByVal vSubalterno As String)
            getCampo("Subalterno").AsString = vSubalterno
        End Set
    End Property


    Public Property Categoria() As String
        Get
            Categoria = getCampo("Categoria").AsString
        End Get
        Set(ByVal vCategoria As String)
            getCampo("Categoria").AsString = vCategoria
        End Set
    End Property

    Public Property Classe() As String
        Get
            Classe = getCampo("Classe").AsString
        End Get
        Set(ByVal vClasse As String)
            getCampo("Classe").AsString = vClasse
        End Set
    End Property

    Public Property Consistenza() As String
        Get
            Consistenza = getCampo("Consistenza").AsString
        End Get
        Set(ByVal vConsistenza As String)
            getCampo("Consistenza").AsString = vConsistenza
        End Set
    End Property

    Public Property Rendita() As String
        Get
            Rendita = getCampo("Rendita").AsString
        End Get
        Set(ByVal vRendita As String)
            getCampo("Rendita").AsString = vRendita
        End Set
    End Property

    Public Property Partita_Catastale() As String
        Get
            Partita_Catastale = getCampo("Partita_Catastale").AsString
        End Get
        Set(ByVal vPartita_Catastale As String)
            getCampo("Partita_Catastale").AsString = vPartita_Catastale
        End Set
    End Property

    Public Property LinkTipoAbitativo() As CCatalogo
        Get
            Return CType(CType(getCampo("Id_Tipologia_Abitativa"), CPerLinkField).GetControlValueValido(), CCatalogo)
        End Get
        Set(ByVal vLinkTipoAbitativo As CCatalogo)
            CType(getCampo("Id_Tipologia_Abitativa"), CPerLinkField).LinkedElement = vLinkTipoAbitativo
        End Set
    End Property

    Public Property LinkTipoUI() As CCatalogo
        Get
            LinkTipoUI = CType(CType(getCampo("Id_Tipo_UI"), CPerLinkField).LinkedElement, CCatalogo)
        End Get
        Set(ByVal vLinkTipoUI As CCatalogo)
            CType(getCampo("Id_Tipo_UI"), CPerLinkField).LinkedElement = vLinkTipoUI
        End Set
    End Property



    Public Property LinkTipoCatastale() As CCatalogo
        Get
            Return CType(CType(getCampo("Id_Tipo_Catastale"), CPerLinkField).GetControlValueValido(), CCatalogo)
        End Get
        Set(ByVal vLinkTipoCatastale As CCatalogo)
            CType(getCampo("Id_Tipo_Catastale"), CPerLinkField).LinkedElement = vLinkTipoCatastale
        End Set
    End Property


    '********************************************************************************** DETTAGLI
    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim vListaJoins As CPerListaJoins
        Dim vDettagli As CPerDetails
        Dim vUI As CPerCollDetails

        ' The sender must be the CPerCollDetails that receives the details; DirectCast raises an
        ' exception for any other type.
        vUI = DirectCast(vSender, CPerCollDetails)

        vListaJoins = New CPerListaJoins()
        ' Each detail is joined by its own column, Id_UI here and Id_Oggetto for attachments, to
        ' this unit's Id field, which is passed as the field object.
        vListaJoins.Add(New CPerJoin("Id_UI", getCampo("Id")))
        vDettagli = vUI.AggiungiDettagli(0, 0, GetType(CQuotaPersona), vListaJoins, "Quote Persone")
        ' Person quotas are declared but not loaded automatically. GetQuotePersona and
        ' GetQuotePersonaPerRipartizione query them per exercise instead.
        vDettagli.AutoCaricamento = False
        vDettagli.IgnoraInPassaggioConsegne = True

        vListaJoins = New CPerListaJoins()
        vListaJoins.Add(New CPerJoin("Id_UI", getCampo("Id")))
        ' "Quote Basiche" is the detail that QuotePonte returns. Its order (role position, newest
        ' start, then end date) is the order in which names and owner lists come out.
        vDettagli = vUI.AggiungiDettagli(0, 0, GetType(CPonteQuotaUI), vListaJoins, "Quote Basiche")
        vDettagli.ListaCondizioni.AggiungiFiltro("Catalogo", "Id", " = ", "PonteQuoteUI.Id_Tipo_Ruolo")
        vDettagli.ListaOrdinamenti.Add("Catalogo.Posizione")
        vDettagli.ListaOrdinamenti.Add("Data_Inizio DESC")
        vDettagli.ListaOrdinamenti.Add("Data_FINE")

        vListaJoins = New CPerListaJoins()
        vListaJoins.Add(New CPerJoin("Id_Oggetto", getCampo("Id")))
        ' Attachments are joined on Id_Oggetto and come newest first.
        vDettagli = vUI.AggiungiDettagli(0, 0, GetType(CAllegato), vListaJoins, "Allegati")
        vDettagli.ListaOrdinamenti.Add("Data DESC")


    End Sub

    ''' <summary>
    ''' Enables the calling procedure; the sender must convert to CPerProcedura.
    ''' </summary>
    Public Sub AggiungiPersonePossibile(vSender As Object)
        Dim vP As CPerProcedura
        vP = vSender
        vP.fEnabled = True
    End Sub

    Public Property Nome() As String
        Get
            Nome = getCampo("Nome").AsString
        End Get
        Set(ByVal vNome As String)
            getCampo("Nome").AsString = vNome
        End Set
    End Property

    Public Property Note() As String
        Get
            Return getCampo("Annotazioni").AsString
        End Get
        Set(ByVal vNote As String)
            getCampo("Annotazioni").AsString = vNote
        End Set
    End Property

    Public Property AggiornaNome() As Boolean
        Get
            AggiornaNome = CBool(getCampo("Aggiorna_Nome").AsBoolean)
        End Get
        Set(ByVal vAggiornaNome As Boolean)
            getCampo("Aggiorna_Nome").AsBoolean = vAggiornaNome
        End Set
    End Property

    Public Property MillesimiProprieta() As Double
        Get
            Return getCampo("Millesimi_Proprieta").AsDouble
        End Get
        Set(ByVal vMillesimiProprieta As Double)
            getCampo("Millesimi_Proprieta").AsDouble = vMillesimiProprieta
        End Set
    End Property

    'per velocizzare la scelta dei proprietari in ripartizione
    Private fCollQuotePonteUI As CPerDetails
    ''' <summary>
    ''' Each access asks ElencoDettagli.Carica for the CPonteQuotaUI detail and returns the field it
    ''' fills. Most ownership methods in this class read through this property.
    ''' </summary>
    Public ReadOnly Property QuotePonte() As CPerDetails
        Get
            ElencoDettagli.Carica(fCollQuotePonteUI, GetType(CPonteQuotaUI))
            Return fCollQuotePonteUI
        End Get
    End Property

    Private fCollQuotePersona As CPerCollection 'collezione


    ''' <summary>
    ''' Always builds a new collection holding this unit's quotas for pEsercizio. The quotas are
    ''' joined to the role catalog, optionally limited to pRuolo, and ordered by role position then
    ''' end date. The exercise filter is named "IdEsercizio" so that QuotePersona can compare it
    ''' when deciding whether its cache still applies.
    ''' </summary>
    Public Function GetQuotePersona(ByVal pEsercizio As CEsercizio, Optional ByVal pRuolo As CCatalogo = Nothing) As CPerCollection
        'la restituisco ad ogni chiamata
        GetQuotePersona = New CPerCollection(True, Me, MainDB())
        With GetQuotePersona
            .ListaCondizioni.Clear()
            .ListaCondizioni.AggiungiFiltro("", "Id_UI", " = ", Id, "", False)
            .ListaCondizioni.AggiungiFiltro("", "Id_Esercizio", " = ", pEsercizio.Id, , , , , "IdEsercizio")
            .ListaCondizioni.AggiungiFiltro("Catalogo", "Id", " = ", "QuotePersona.Id_Tipo_Ruolo")
            If AssignedAndSet(pRuolo) Then
                .ListaCondizioni.AggiungiFiltro("Catalogo", "Id", " = ", pRuolo.Id)
            End If
            .ListaOrdinamenti.Add("Catalogo.Posizione")
            .ListaOrdinamenti.Add("QuotePersona.Data_Fine")
            .CaricaElementi(GetType(CQuotaPersona), "", True)
        End With

    End Function
    Private fCollQuotePersonaPerRipartizione As CPerCollection 'per ripartizione
    ''' <summary>
    ''' Applies the same filters as GetQuotePersona without a role restriction; with
    ''' pEscludiQuoteZero, rows with Percentuale 0 are left out. The element type is set first with
    ''' loading off, and the single Carica runs only after conditions and ordering are in place.
    ''' </summary>
    Public Function GetQuotePersonaPerRipartizione(ByVal pEsercizio As CEsercizio, Optional ByVal pEscludiQuoteZero As Boolean = False) As CPerCollection
        'la restituisco ad ogni chiamata
        GetQuotePersonaPerRipartizione = New CPerCollection(True, Me, MainDB())
        With GetQuotePersonaPerRipartizione
            .CaricaElementi(GetType(CQuotaPersona), "", False)
            .ListaCondizioni.AggiungiFiltro("", "Id_UI", " = ", Id, "", False)
            .ListaCondizioni.AggiungiFiltro("", "Id_Esercizio", " = ", pEsercizio.Id, , , , , "IdEsercizio")
            .ListaCondizioni.AggiungiFiltro("Catalogo", "Id", " = ", "QuotePersona.Id_Tipo_Ruolo")
            If pEscludiQuoteZero Then
                .ListaCondizioni.AggiungiFiltro("", "Percentuale", " <> ", "0")
            End If
            .ListaOrdinamenti.Clear()
            .ListaOrdinamenti.Add("Catalogo.Posizione")
            .ListaOrdinamenti.Add("QuotePersona.Data_Fine")
            .Carica()
        End With

    End Function

    ''' <summary>
    ''' Returns the cached quotas unless a reload is needed. With the default pRicarica True it
    ''' always reloads. With False it reuses the cache while its IdEsercizio filter equals
    ''' pEsercizio.Id: asking for exercise 7 after 7 reuses it, while asking for 8 reloads.
    ''' </summary>
    Public Function QuotePersona(ByVal pEsercizio As CEsercizio, Optional ByVal pRicarica As Boolean = True) As CPerCollection
        Dim vRecupera As Boolean = False

        If Not Assigned(fCollQuotePersona) Or pRicarica Then
            vRecupera = True
        Else
            vRecupera = (fCollQuotePersona.ListaCondizioni.TrovaPerNome("IdEsercizio").Valore <> pEsercizio.Id)
        End If
        If vRecupera Then fCollQuotePersona = GetQuotePersona(pEsercizio)
        QuotePersona = fCollQuotePersona
    End Function

    Private mMiniQuotePersone As CSceltaQuotePersone
    Public Sub PulisciMiniQuotePersone()
        mMiniQuotePersone = Nothing
    End Sub
    ''' <summary>
    ''' Rebuilds the selection when asked to, when none exists, or when its Esercizi lack
    ''' pEsercizio. A rebuilt selection holds only that exercise and this unit.
    ''' PulisciMiniQuotePersone drops it so the next call rebuilds.
    ''' </summary>
    Public Function MiniQuotePersone(ByRef pEsercizio As CEsercizio, Optional ByVal pRicarica As Boolean = False) As CSceltaQuotePersone
        If pRicarica OrElse mMiniQuotePersone Is Nothing OrElse Not mMiniQuotePersone.Esercizi.Contains(pEsercizio) Then
            mMiniQuotePersone = New CSceltaQuotePersone
            mMiniQuotePersone.Esercizi.AggiungiNuovo(pEsercizio)
            mMiniQuotePersone.UI.AggiungiNuovo(Me)
        End If
        Return mMiniQuotePersone
    End Function

    'per ripartizione è autonoma?
    Public Function GetMillesimiUI(ByRef pEsercizio As CEsercizio, Optional ByRef pTabella As CTabellaMillesimale = Nothing) As CPerCollection
        'la restituisco ad ogni chiamata
        GetMillesimiUI = New CPerCollection(True, Me, MainDB())
        ' With pTabella, only rows of that table are loaded and no filter named "IdEsercizio" is
        ' added. Without it, the rows are joined to the thousandths tables of pEsercizio through a
        ' filter named "IdEsercizio".
        With GetMillesimiUI
            .CaricaElementi(GetType(CMillesimiUI), "", False)
            .ListaCondizioni.AggiungiFiltro("", "Id_UI", " = ", Id, "", False)
            If Assigned(pTabella) Then
                .ListaCondizioni.AggiungiFiltro("", "id_tabella_millesimale", " = ", pTabella.Id, "", False)
            Else
                .ListaCondizioni.AggiungiFiltro("TabelleMillesimali", "Id", " = ", "millesimiui.id_tabella_millesimale", "", False)
                .ListaCondizioni.AggiungiFiltro("TabelleMillesimali", "Id_Esercizio", " = ", pEsercizio.Id, , , , , "IdEsercizio")
            End If
            .Carica()
        End With
    End Function

    Private fCollMillesimiUI As CPerCollection
    ''' <summary>
    ''' Caches by exercise like QuotePersona but has no reload switch. It always calls
    ''' GetMillesimiUI without a table, so the "IdEsercizio" filter that its check reads is always
    ''' present.
    ''' </summary>
    Public Function MillesimiUI(ByVal pEsercizio As CEsercizio) As CPerCollection
        Dim vRecupera As Boolean = False

        If Not Assigned(fCollMillesimiUI) Then
            vRecupera = True
        Else
            vRecupera = (fCollMillesimiUI.ListaCondizioni.TrovaPerNome("IdEsercizio").Valore <> pEsercizio.Id)
        End If
        If vRecupera Then fCollMillesimiUI = GetMillesimiUI(pEsercizio)
        MillesimiUI = fCollMillesimiUI
    End Function


    Friend Overrides Function CheckDati(ByVal vFermaSuErrore As Boolean, vSender As Object) As Boolean
        ' VerificaElemento runs only after the base checks pass; when they fail, the function
        ' returns its default value, False.
        If MyBase.CheckDati(vFermaSuErrore, vSender) Then CheckDati = VerificaElemento(vSender)
    End Function

    ''' <summary>
    ''' Checks one role's quotas day by day. On every day in range, the summed balance, registry and
    ''' common-parts deduction percentages must not exceed 100, the balance and registry sums must
    ''' be 0 or 100, and for PR neither may be 0. Problems become CMessaggio entries when pLog is
    ''' given and message boxes otherwise. The first failing day ends the check with False.
    ''' pSoloQuoteBilancio limits the checks to the balance percentage.
    ''' </summary>
    Public Function VerificaRuolo(ByVal vRuolo As CCatalogo, ByVal vQuote As CPerCollection, ByVal vSender As Object,
                                  pSoloQuoteBilancio As Boolean,
                                  Optional ByRef pLog As List(Of CMessaggio) = Nothing,
                                  Optional pGruppoLog As String = "Verifica unità immobiliari") As Boolean
        Dim vEl As CPerElement
        Dim vDataInizio As Date, vDataFine As Date, vGiornoIterato As Date
        Dim vGiorno As Integer
        Dim vStringaMessaggio As String
        Dim vPercentualeRuolo As Double
        Dim vPercentualeCatastaleRuolo As Double
        Dim vSommaDetrazione As Decimal
        Dim vErroriSeDate As Boolean

        Dim vSecondoIteratore As Integer


        Dim vInizioCodice As String
        vInizioCodice = ""
        ' The message prefix is Nome followed by the code text. With an exercise sender the
        ' condominium and exercise names go in front, and with a log a line break goes before
        ' everything.
        CalcolaCodiceEdificioCodiceScalaInterno(vInizioCodice)
        vInizioCodice = Txt_ConcatenaStringa(Nome, vInizioCodice, " - ")

        Dim vInizioMessaggio As String
        Dim vEsercizioCorrente As CEsercizio
        vEsercizioCorrente = Nothing
        vInizioMessaggio = ""
        ' Only a CEsercizio sender supplies the exercise name and the starting date range.
        If AssignedAndSet(vSender) Then
            If TypeOf (vSender) Is CEsercizio Then
                vEsercizioCorrente = vSender
                vInizioMessaggio = vEsercizioCorrente.LinkCondominio.Nome & " - " & vEsercizioCorrente.NomeEsteso
            Else
                Debug.Assert(False)
            End If
        End If
        vInizioCodice = Txt_ConcatenaStringa(vInizioMessaggio, vInizioCodice, " - ")
        If pLog IsNot Nothing Then
            vInizioCodice = vbCrLf & vInizioCodice
        End If

        If vEsercizioCorrente IsNot Nothing Then
            ' The exercise bounds are only a starting point; the quota scan below can widen them.
            vDataInizio = vEsercizioCorrente.DataInizio
            vDataFine = vEsercizioCorrente.DataFine
        End If
        'Controllo che se ci siano dei proprietari
        If vRuolo.Valore = "PR" And (vQuote.Count = 0 Or Not TypeOf vSender Is CEsercizio) Then
            ' The unit is reported as having no owner when no PR quote is open, including when
            ' vQuote is empty. The quotes of an exercise all carry an end date, so with an
            ' exercise only an empty vQuote is reported.
            Dim vPresentePF As Boolean = False
            For Each vEl In vQuote
                ' ToOADate of the empty date is 0, so this test finds any quota without an end
                ' date.
                vPresentePF = (vEl.getCampo("Data_Fine").AsDateTime.ToOADate = 0)
                If vPresentePF Then Exit For
            Next

            If Not vPresentePF Then
                vStringaMessaggio = "Non risulta alcun proprietario per l'unità " & vInizioCodice

                If pLog IsNot Nothing Then
                    Dim vM As CMessaggio
                    vM = New CMessaggio(My.Resources.Lvw_Warning16, vStringaMessaggio, pGruppoLog, "")
                    LOG_AggiungiMessaggio(pLog, vM)
                Else
                    MSMsgBox(vStringaMessaggio, Me, MsgBoxStyle.Exclamation)
                End If
                Return False
            End If
        End If

        If vQuote.Count = 0 Then
            VerificaRuolo = True
        Else
            'Recupero la data e fine inizio iniziale
            For Each vEl In vQuote
                ' A start after a non-empty end is an error. With a log, every such quota is
                ' reported and the check fails once the scan is over; without a log, the first one
                ' stops it.
                If vEl.getCampo("Data_Inizio").AsDateTime > vEl.getCampo("Data_Fine").AsDateTime AndAlso vEl.getCampo("Data_Fine").AsDateTime <> #12:00:00 AM# Then
                    vStringaMessaggio = vInizioCodice & ": La data di inizio " & FormattaData(vEl.getCampo("Data_Inizio").AsDateTime, eTipoFormatoData.eTFD_Italiano) & ") è superiore a quella di fine (" & FormattaData(vEl.getCampo("Data_Fine").AsDateTime, eTipoFormatoData.eTFD_Italiano) & ")"

                    If pLog IsNot Nothing Then
                        Dim vM As CMessaggio
                        vM = New CMessaggio(My.Resources.Lvw_Warning16, vStringaMessaggio, pGruppoLog, "")
                        LOG_AggiungiMessaggio(pLog, vM)
                        vErroriSeDate = True
                    Else
                        MSMsgBox(vStringaMessaggio, vSender, vbExclamation, "")
                        Return False
                    End If
                End If
                If Not vErroriSeDate Then
                    ' The range grows to the earliest start and the latest end among the quotas.
                    ' The end is also pushed to at least each quota's start, so an open quota is
                    ' still covered. Quotas covering days 10 to 20 and 21 onwards (open) give a
                    ' range from day 10 to day 21.
                    If vDataInizio.ToOADate = 0 Or vDataInizio > vEl.getCampo("Data_Inizio").AsDateTime Then vDataInizio = vEl.getCampo("Data_Inizio").AsDateTime
                    If vDataFine.ToOADate = 0 Or vDataFine < vEl.getCampo("Data_Fine").AsDateTime Then vDataFine = vEl.getCampo("Data_Fine").AsDateTime
                    If vDataFine < vEl.getCampo("Data_Inizio").AsDateTime Then vDataFine = vEl.getCampo("Data_Inizio").AsDateTime
                End If
            Next

            If vErroriSeDate Then
                Return False
            End If

            'inizio controllo
            'itero sulla  data di inizio quote e data di fine quote
            For vGiorno = CInt(vDataInizio.ToOADate) To CInt(vDataFine.ToOADate)
                ' The loop counter holds OLE Automation day numbers, so each step is one calendar
                ' day, and all sums restart at 0 each day.
                vPercentualeRuolo = 0
                vPercentualeCatastaleRuolo = 0
                'attenzione nei casi in cui ci sia una cessione o una morte il sistema deve generare un errore nel calcolo delle percentuali
                'nei giorni di passaggio da un proprietario all'altro
                vSommaDetrazione = 0
                vGiornoIterato = Date.FromOADate(vGiorno)
                'sommo le percentuali di diverse quote che sono nella data giorno iterato
                For Each vEl In vQuote
                    'per ogni quota che compare anche nella data controllata sommo la percentuale 
                    If vGiornoIterato.ToOADate >= vEl.getCampo("Data_Inizio").AsDateTime.ToOADate And (vGiornoIterato.ToOADate() <= vEl.getCampo("Data_Fine").AsDateTime.ToOADate() Or vEl.getCampo("Data_Fine").AsDateTime.ToOADate() = 0) Then
                        vPercentualeRuolo = vPercentualeRuolo + vEl.getCampo("Percentuale").AsDouble
                        If Not pSoloQuoteBilancio Then
                            vPercentualeCatastaleRuolo += vEl.getCampo("Percentuale_Catastale").AsDouble
                            vSommaDetrazione += vEl.getCampo("Percentuale_Detrazione_Parti_Comuni").AsCurrency
                        End If
                    End If
                Next
                ' The sums are passed through FormattaNumero with two decimals before they are
                ' compared with 100.
                vPercentualeRuolo = FormattaNumero(vPercentualeRuolo, 2, True, True)
                ' Setting both sums to 100 makes them pass every test, so only the balance
                ' percentage can fail.
                If pSoloQuoteBilancio Then
                    vPercentualeCatastaleRuolo = 100
                    vSommaDetrazione = 100
                Else
                    vPercentualeCatastaleRuolo = FormattaNumero(vPercentualeCatastaleRuolo, 2, True, True)
                    vSommaDetrazione = FormattaNumero(vSommaDetrazione, 2, True, True)
                End If
                ' Any sum above 100 on a day fails; for example, overlapping PR quotas of 60 and
                ' 50 give 110.
                If vPercentualeRuolo > 100 Or vPercentualeCatastaleRuolo > 100 Or vSommaDetrazione > 100 Then

                    vStringaMessaggio = vInizioCodice & vbCrLf & vbCrLf
                    vStringaMessaggio = vStringaMessaggio & "In data " & FormattaData(vGiornoIterato, eTipoFormatoData.eTFD_Italiano) & vbCrLf
                    If vPercentualeRuolo > 100 Then
                        vStringaMessaggio = Txt_ConcatenaStringa(vStringaMessaggio, " - la percentuale relativa al bilancio per il ruolo """ & vRuolo.Descrizione & """ è " & FormattaNumero(vPercentualeRuolo, 2, True, True) & "%", vbCrLf)
                    End If
                    If vPercentualeCatastaleRuolo > 100 Then
                        vStringaMessaggio = Txt_ConcatenaStringa(vStringaMessaggio, " - la percentuale ""registro"" per il ruolo """ & vRuolo.Descrizione & """ è " & FormattaNumero(vPercentualeCatastaleRuolo, 2, True, True) & "%", vbCrLf)

                    End If
                    If vSommaDetrazione > 100 Then
                        vStringaMessaggio = Txt_ConcatenaStringa(vStringaMessaggio, " - la percentuale ""detrazione lavori parti comuni"" per il ruolo """ & vRuolo.Descrizione & """ è " & FormattaNumero(vSommaDetrazione, 2, True, True) & "%", vbCrLf)

                    End If
                    If pLog IsNot Nothing Then
                        Dim vM As CMessaggio
                        vM = New CMessaggio(My.Resources.Lvw_Warning16, vStringaMessaggio, pGruppoLog, "")
                        LOG_AggiungiMessaggio(pLog, vM)
                    Else
                        MSMsgBox(vStringaMessaggio, vSender, vbExclamation, "")
                    End If
                    Return False
                ElseIf (vPercentualeRuolo <> 100 And vPercentualeRuolo <> 0) Or
                    (vPercentualeCatastaleRuolo <> 100 And vPercentualeCatastaleRuolo <> 0) Or
                       (vPercentualeRuolo = 0 And vRuolo.Valore = "PR") Or
                       (vPercentualeCatastaleRuolo = 0 And vRuolo.Valore = "PR") Then

                    ' Reached for partial sums. A day on which the role's balance or registry
                    ' total is 50 is reported, and for PR a day at 0 is reported too, since the
                    ' unit would have no owner. The deduction sum is only required to stay within
                    ' 100, so it may be partial.
                    vStringaMessaggio = vInizioCodice & vbCrLf & vbCrLf
                    vStringaMessaggio = vStringaMessaggio & "In data " & FormattaData(vGiornoIterato, eTipoFormatoData.eTFD_Italiano) & vbCrLf
                    If vPercentualeRuolo <> 100 Then
                        vStringaMessaggio = Txt_ConcatenaStringa(vStringaMessaggio, " - la percentuale relativa al bilancio per il ruolo """ & vRuolo.Descrizione & """ è " & FormattaNumero(vPercentualeRuolo, 2, True, True) & "%", vbCrLf)
                    End If
                    If vPercentualeCatastaleRuolo <> 100 Then
                        vStringaMessaggio = Txt_ConcatenaStringa(vStringaMessaggio, " - la percentuale ""registro"" per il ruolo """ & vRuolo.Descrizione & """ è " & FormattaNumero(vPercentualeCatastaleRuolo, 2, True, True) & "%", vbCrLf)

                    End If
                    If pLog IsNot Nothing Then
                        Dim vM As CMessaggio
                        vM = New CMessaggio(My.Resources.Lvw_Warning16, vStringaMessaggio, pGruppoLog, "")
                        LOG_AggiungiMessaggio(pLog, vM)
                    Else
                        MSMsgBox(vStringaMessaggio, vSender, vbExclamation, "")
                    End If
                    Return False


                End If

                ' With one quota the sums do not change across its span. After the first day the
                ' counter jumps to the quota's end day and For moves past it; the shortcut then
                ' exits once the end lies behind the counter. A single open quota ends the scan
                ' after one day.
                If vQuote.Count = 1 Then
                    vEl = vQuote(0)
                    'Se la data è nulla do l'ok
                    If vEl.getCampo("Data_Fine").AsDateTime = #12:00:00 AM# Then Exit For
                    vSecondoIteratore = vEl.getCampo("Data_Fine").AsDateTime.ToOADate
                    If vSecondoIteratore < vGiorno Then Exit For
                    vGiorno = vSecondoIteratore
                End If
            Next
            ' Reached only after every day in the range has passed the checks.
            VerificaRuolo = Not vErroriSeDate
        End If

    End Function

    ''' <summary>
    ''' Deleted units and units being deleted pass. A unit with no quota rows is rejected with a
    ''' message box. Each role of the global "TipiRuoli" catalog with a non-zero Id is then checked
    ''' through VerificaRuolo on its valid quotas, with all three percentages. Passing also fills
    ''' Id_Tipo_Catastale with the "F" catalog entry when it is unset, so validation can change the
    ''' record.
    ''' </summary>
    Public Overrides Function VerificaElemento(vSender As Object) As Boolean
        Dim vRuoli As CPerCollection
        Dim vNomeRuolo As String
        Dim vI As Integer
        Dim vQuoteRuolo As CPerCollection
        If State = PerState.psCancellato Or State = PerState.psCancellazione Then
            Return True
        End If

        vRuoli = MainDB.TrovaCollezioneGlobale("TipiRuoli")

        If MyBase.VerificaElemento(vSender) Then
            If QuotePonte.Count = 0 Then
                MSMsgBox("Non è stato inserito il proprietario dell'unità", Me, vbExclamation, "")
                Return False    ' il controllo va eseguito su tutti quanti i ruoli
            Else
                For vI = 0 To vRuoli.Count - 1
                    If vRuoli(vI).Id <> 0 Then
                        vNomeRuolo = "Id_Tipo_Ruolo = " & vRuoli(vI).Id
                        ' Selects this unit's quota rows for one role by matching "Id_Tipo_Ruolo =
                        ' <id>".
                        vQuoteRuolo = QuotePonte.TrovaDalValoreDeiCampi(vNomeRuolo, True, True, True)
                        vQuoteRuolo = vQuoteRuolo.Validi()
                        If Not VerificaRuolo(vRuoli(vI), vQuoteRuolo, Me, False) Then Return False
                    End If
                Next
            End If

            If Not AssignedAndSet(LinkTipoCatastale) Then
                LinkTipoCatastale = CType(MainDB.TrovaCollezioneGlobale("TipologiaImmobileCatastale").TrovaIlPrimoDalValoreDelCampo("Valore", "F"), CCatalogo)
            End If
        Else
            Return False
        End If
        Return True
    End Function

    'Se pMillesimiUI = nothing, suppongo che durante la ripartizione l'utente abbia scelto di non inserire alcuna tabella millesimale.
    Public Sub AggiornaRipartizione(ByRef pMillesimoUI As CMillesimiUI, ByRef pRipartizioni As CRipartizioni, ByRef pImporto As Decimal, ByRef pImportoDaRipartire As CRipartizione_DaRipartire, ByRef pMiniQuotaPersona As CMini_QuotaPersona, ByRef pPercentualeRuoli As CPercentualeRuoli, ByRef pTestoPeriodo As String, Optional ByRef pForzaSommaMillesimi As Boolean = False, Optional pIgnoraMillesimi As Boolean = False, Optional pTrattaMillesimiComeConsumo As Boolean = False)
        ' Adds one person quota's share of an amount to pRipartizioni. It builds a grouping key
        ' and a description according to TipoRaggruppamento, finds any existing row through
        ' Indici, and computes the thousandths share. It then either creates a row or adds the
        ' amount and thousandths to the row it found.
        Dim vRipartizione As CRipartizione
        Dim vStringaIndice As String
        Dim vStringa As String

        Dim vIndice As Integer
        Dim vMillesimi As Double

        vStringa = ""
        vStringaIndice = ""

        ' vDataMas is the day at which thousandths are taken, capped at the end of the table's
        ' exercise. pIgnoraMillesimi clears it, so no thousandths are added at all.
        Dim vDataMas As Date = pRipartizioni.IncludiMillesimiAllaData
        Dim vTabella As CTabellaMillesimale = pImportoDaRipartire.LinkTabellaMillesimale
        If AssignedAndSet(vTabella) AndAlso vDataMas > vTabella.LinkEsercizio.DataFine Then
            vDataMas = vTabella.LinkEsercizio.DataFine
        End If
        If pIgnoraMillesimi Then vDataMas = Nothing


        vRipartizione = Nothing

        ' Table, chapter and subchapter ids enter the key only for groupings that are not totals.
        ' With eTRR_TotalePerAnagrafica the key holds only "Id_Anagrafica = n", so all of a
        ' person's amounts fall into one row.
        If pRipartizioni.TipoRaggruppamento <> eTipoRaggruppamentoRipartizione.eTRR_TotalePerAnagrafica _
            And pRipartizioni.TipoRaggruppamento <> eTipoRaggruppamentoRipartizione.eTRR_TotalePerAnagraficaUI Then

            If AssignedAndSet(pImportoDaRipartire.LinkTabellaMillesimale) Then
                vStringaIndice = "Id_Tabella = " & pImportoDaRipartire.LinkTabellaMillesimale.Id
            End If

            If AssignedAndSet(pImportoDaRipartire.LinkCapitolo) Then
                vStringaIndice = Txt_ConcatenaStringa(vStringaIndice, "Id_Capitolo = " & pImportoDaRipartire.LinkCapitolo.Id, ";")
            End If

            If AssignedAndSet(pImportoDaRipartire.LinkSottocapitolo) Then
                vStringaIndice = Txt_ConcatenaStringa(vStringaIndice, "Id_Sottocapitolo = " & pImportoDaRipartire.LinkSottocapitolo.Id, ";")
            End If
        End If

        'Caricare la descrizione 
        If pRipartizioni.TipoRaggruppamento = eTipoRaggruppamentoRipartizione.eTRR_PerTabellaMillesimale Then
            ' For grouping by table, the description is the amount description plus the
            ' scala/interno text. It then adds the thousandths role value when pPercentualeRuoli
            ' is given, the quota's role value and pTestoPeriodo.
            vStringa = pImportoDaRipartire.Descrizione & CreaDescrizioneConScalaInterno()

            If Assigned(pPercentualeRuoli) Then
                vStringa = vStringa & ", tipo millesimi: " & pPercentualeRuoli.LinkTipoRuolo.Valore
            End If
            vStringa = vStringa & ", tipo quotapersona: " & pMiniQuotaPersona.Ruolo_Valore & " " & pTestoPeriodo
        ElseIf pRipartizioni.TipoRaggruppamento = eTipoRaggruppamentoRipartizione.eTRR_PerQuotaPersona Then
            ' Grouping by person quota adds "Id_Quota = n" to the key, so each quota keeps its own
            ' row within a table and chapter.
            vStringaIndice = Txt_ConcatenaStringa(vStringaIndice, "Id_Quota = " & pMiniQuotaPersona.IdQuotaPersona, ";")
            If pImportoDaRipartire.Descrizione = "" Then
                vStringa = " Int. " & Interno
                If Assigned(pPercentualeRuoli) Then
                    vStringa = vStringa & ", tipo millesimi: " & pPercentualeRuoli.LinkTipoRuolo.Valore
                End If
                vStringa = vStringa & ", tipo quotapersona: " & pMiniQuotaPersona.Ruolo_Valore & " " & pTestoPeriodo
            Else
                vStringa = pImportoDaRipartire.Descrizione
            End If
        ElseIf pRipartizioni.TipoRaggruppamento = eTipoRaggruppamentoRipartizione.eTRR_TotalePerAnagraficaUI Then
            ' For grouping by person and unit, the key carries both ids, such as "Id_Anagrafica =
            ' 5;Id_UI = 9", so one person's shares on different units stay apart.
            vStringaIndice = Txt_ConcatenaStringa(vStringaIndice, "Id_Anagrafica = " & pMiniQuotaPersona.IdAnagrafica & ";" & "Id_UI = " & pMiniQuotaPersona.IdUI, ";")
            vStringa = pMiniQuotaPersona.RagioneSociale & CreaDescrizioneConScalaInterno()

        ElseIf pRipartizioni.TipoRaggruppamento = eTipoRaggruppamentoRipartizione.eTRR_PerAnagrafica Or pRipartizioni.TipoRaggruppamento = eTipoRaggruppamentoRipartizione.eTRR_TotalePerAnagrafica Then
            vStringaIndice = Txt_ConcatenaStringa(vStringaIndice, "Id_Anagrafica = " & pMiniQuotaPersona.IdAnagrafica, ";")
            If pImportoDaRipartire.Descrizione = "" Then
                vStringa = pMiniQuotaPersona.RagioneSociale
            Else
                vStringa = pImportoDaRipartire.Descrizione
            End If
        Else
            Debugger.Break()
        End If


        ' Positions in Indici are read as positions in ImportiRipartiti, so both lists have to
        ' grow together. An empty key is never looked up, so it never matches an existing row.
        vIndice = -1
        If vStringaIndice <> "" Then vIndice = pRipartizioni.Indici.IndexOf(vStringaIndice)
        If vIndice > -1 Then
            vRipartizione = DirectCast(pRipartizioni.ImportiRipartiti(vIndice), CRipartizione)
        End If

        ' Thousandths are computed only when a date and a table are present. In addition, one of
        ' these must hold: the values are forced, treated as consumption, or the row is new or
        ' still at 0. A later call on a row already holding 12.5 thousandths therefore adds 0, so
        ' a person's thousandths are not counted twice within one row.
        vMillesimi = 0
        ' economico *******************************************************************************************************************
        If vDataMas <> Nothing AndAlso vTabella IsNot Nothing Then
            If pTrattaMillesimiComeConsumo OrElse pForzaSommaMillesimi OrElse Not Assigned(vRipartizione) OrElse vRipartizione.Millesimi = 0 Then
                ' -pTrattaMillesimiComeConsumo forza il calcolo dei millesimi ignorando la nuova funzione MillesimiSOlalOProprietario
                ' -pForzaSommaMillesimi = Se true, in linea con la tabellA millesimale controllata determina il calcolo dei millesimi necessario per le ripartizioni gestite con il nuovo conteggio dei consumi
                ' -La seconda riga controlla se esiste già la RIPARTIZIONE e se ha già una quota per i millesimi.

                '- caricare la parte delle percentuali
                If pTrattaMillesimiComeConsumo OrElse Not pRipartizioni.MillesimiSoloAlProprietario OrElse (pRipartizioni.MillesimiSoloAlProprietario And pMiniQuotaPersona.Ruolo_Valore = "PR") Then
                    ' With MillesimiSoloAlProprietario set, only PR quotas receive thousandths,
                    ' unless they are treated as consumption.
                    vMillesimi = 0
                    If Assigned(pMillesimoUI) Then
                        ' The person quota must cover vDataMas, or be a PR quota ending with the
                        ' exercise. The thousandths row must also cover vDataMas, unless the
                        ' values are treated as consumption.
                        If pTrattaMillesimiComeConsumo OrElse ((pMiniQuotaPersona.DataInizio <= vDataMas) And (vDataMas <= pMiniQuotaPersona.DataFine)) OrElse _
                            (pMiniQuotaPersona.Ruolo_Valore = "PR" AndAlso pMiniQuotaPersona.DataFine = pMiniQuotaPersona.Esercizio_DataFine) Then
                            'il primo ramo And condiziona la ripartizione dei millesimi: Se un esercizio prevede più periodi di qualifica e di conseguenza anche le quote relative allora le rate hanno senso solo con i totali per anagrafiche
                            'il secondo ramo OrElse bisogna vedere com'è organizzata la tabella per QuotePersone, i millesimi vanno separati in base al giorno della quotapersona??? se si, mi sembra che sia un'idea troppo complessa per la tabella in sé stessa

                            If pTrattaMillesimiComeConsumo OrElse (pMillesimoUI.DataInizio <= vDataMas) And (vDataMas <= pMillesimoUI.DataFine) Then
                                Dim vPercentualeRuoloMillesimi As Double
                                ' In owner-only mode the share is the unit's thousandths times the
                                ' person's percentage: 120 thousandths at 50% give 60. It is added
                                ' only when the amount ends on or before vDataMas and the chapter
                                ' checks below clear vCalcolaMillesimiQuotaPersona.
                                If Not pTrattaMillesimiComeConsumo AndAlso pRipartizioni.MillesimiSoloAlProprietario Then
                                    Dim vCalcolaMillesimiQuotaPersona As Boolean = False
                                    'In caso di ripartizione per quotapersona, la decurtazione deve avvenire solo in una casistica: i millesimi riferiscono ad un capitolo con quota data interna al
                                    'periodo della quota PERSONA.
                                    'Esempio: RUOLO PR, DATA CESSIONE QUOTE 30/06. Capitolo con millesimi con data di validità maggiore o uguale al 30/06: non decurtare
                                    'Capitolo con millesimi con data di validità precedente al 30/06: decurtare

                                    If pImportoDaRipartire.DataFine <= vDataMas Then
                                        ' Without a linked chapter the flag stays True, so no
                                        ' thousandths are added in this mode.
                                        vCalcolaMillesimiQuotaPersona = True
                                        If AssignedAndSet(pImportoDaRipartire.LinkCapitolo) Then
                                            If pImportoDaRipartire.LinkCapitolo.LinkTabellaMillesimale.LinkEsercizio.IsRendicontoMensile OrElse
                                                pImportoDaRipartire.LinkCapitolo.DataFine = pImportoDaRipartire.DataFine Then
                                                ' A single subchapter clears the flag whenever the
                                                ' chapter's exercise reports monthly, or the chapter
                                                ' ends together with the amount.
                                                If pImportoDaRipartire.LinkCapitolo.Sottocapitoli.Count = 1 Then
                                                    vCalcolaMillesimiQuotaPersona = False
                                                Else
                                                    Dim vSottocapitolo As CSottocapitolo
                                                    Dim vElemPeriodo As String
                                                    ' Subchapter periods are collected as "start_end"
                                                    ' texts to tell whether all subchapters share one
                                                    ' validity period.
                                                    Dim vElencoPeriodi As List(Of String) = New List(Of String)
                                                    For Each vSottocapitolo In pImportoDaRipartire.LinkCapitolo.Sottocapitoli
                                                        vElemPeriodo = vSottocapitolo.DataInizio.ToString & "_" & vSottocapitolo.DataFine.ToString
                                                        If Not vElencoPeriodi.Contains(vElemPeriodo) Then vElencoPeriodi.Add(vElemPeriodo)
                                                    Next

                                                    If vElencoPeriodi.Count = 1 Then
                                                        If pRipartizioni.TipoRaggruppamento = eTipoRaggruppamentoRipartizione.eTRR_PerQuotaPersona Then
                                                            vCalcolaMillesimiQuotaPersona = False
                                                        Else
                                                            'Questo caso è TIPICO SOLO SE non è possibile avere MILLESIMI diversi sullo stesso capitolo,
                                                            'in caso contrario è necessario rivedere il controllo precedente
                                                            If pImportoDaRipartire.LinkTabellaMillesimale.Id = pMillesimoUI.LinkTabella.Id Then
                                                                vCalcolaMillesimiQuotaPersona = False
                                                            End If
                                                        End If
                                                    Else
                                                        If pRipartizioni.TipoRaggruppamento = eTipoRaggruppamentoRipartizione.eTRR_PerQuotaPersona Then
                                                            vCalcolaMillesimiQuotaPersona = False
                                                        Else
                                                            Dim vMessaggio As System.Drawing.Image = My.Resources.Lvw_Warning16
                                                            Dim vLogMessage As New CMessaggio(vMessaggio, "", pImportoDaRipartire.LinkCapitolo.Nome, "")
                                                            vLogMessage.Testo = "Presenza di più periodi di validità: impossibile stampare i ""millesimi"""
                                                            vLogMessage.Testo &= " in quanto è attiva l'opzione per raggruppare le unità della persona."
                                                            ' The warning goes into the result's log only once
                                                            ' per chapter, because LOG_TrovaElemento finds an
                                                            ' identical message already present.
                                                            If LOG_TrovaElemento(pRipartizioni.LOG, vLogMessage) Is Nothing Then
                                                                LOG_AggiungiMessaggio(pRipartizioni.LOG, vLogMessage, 999)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If

                                            If Not vCalcolaMillesimiQuotaPersona Then
                                                vMillesimi += pMillesimoUI.Millesimi * pMiniQuotaPersona.Percentuale / 100
                                            End If
                                        End If
                                    End If
                                Else
                                    ' Otherwise the role's share comes from the Percentuali entry
                                    ' of the thousandths row that matches the person's role, and
                                    ' is 0 when none matches. For example, 100 thousandths with a
                                    ' 70% role share and a 50% person share give 35.
                                    Dim vPercentuale As CPercentualeRuoli
                                    vPercentualeRuoloMillesimi = 0
                                    For Each vPercentuale In pMillesimoUI.Percentuali
                                        If vPercentuale.LinkTipoRuolo.Valore = pMiniQuotaPersona.Ruolo_Valore Then
                                            vPercentualeRuoloMillesimi = vPercentuale.Percentuale / 100
                                            Exit For
                                        End If
                                    Next
                                    vMillesimi += pMillesimoUI.Millesimi * vPercentualeRuoloMillesimi * pMiniQuotaPersona.Percentuale / 100
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        'per non importare i millesimi di quote vuote
        Dim vEliminaMillesimi As Boolean = False
        ' When the result carries a QuotePersona list and this person quota's Id is not in it, the
        ' call records nothing, neither amount nor thousandths. An empty list turns this filter
        ' off.
        If AssignedAndSet(pMiniQuotaPersona) Then
            If pRipartizioni.QuotePersona.Count > 0 Then
                Dim vIdQuota As Integer = pMiniQuotaPersona.IdQuotaPersona
                vEliminaMillesimi = True
                For Each vQuotaPersona As CQuotaPersona In pRipartizioni.QuotePersona
                    If vQuotaPersona.Id = vIdQuota Then
                        vEliminaMillesimi = False
                        Exit For
                    End If
                Next
            End If
        End If
        If Not vEliminaMillesimi Then
            If Not Assigned(vRipartizione) Then
                ' A new row copies the amount, description, grouping type and thousandths, and
                ' links the table, chapter and subchapter when present. It then links the person,
                ' quota, unit or exercise, depending on the grouping.
                vRipartizione = pRipartizioni.ImportiRipartiti.AggiungiNuovo
                vRipartizione.Importo = pImporto
                vRipartizione.Descrizione = vStringa
                vRipartizione.TipoRaggruppamento = pRipartizioni.TipoRaggruppamento
                vRipartizione.Millesimi = vMillesimi
                If pImportoDaRipartire.LinkTabellaMillesimale IsNot Nothing Then vRipartizione.LinkTabella = pImportoDaRipartire.LinkTabellaMillesimale
                If pImportoDaRipartire.LinkCapitolo IsNot Nothing Then vRipartizione.LinkCapitolo = pImportoDaRipartire.LinkCapitolo
                If pImportoDaRipartire.LinkSottocapitolo IsNot Nothing Then vRipartizione.LinkSottocapitolo = pImportoDaRipartire.LinkSottocapitolo

                If pRipartizioni.TipoRaggruppamento = eTipoRaggruppamentoRipartizione.eTRR_PerTabellaMillesimale Then
                    vRipartizione.LinkQuotaPersona = pMiniQuotaPersona.LinkQuotaPersona
                ElseIf pRipartizioni.TipoRaggruppamento = eTipoRaggruppamentoRipartizione.eTRR_PerAnagrafica Or pRipartizioni.TipoRaggruppamento = eTipoRaggruppamentoRipartizione.eTRR_TotalePerAnagrafica Then
                    vRipartizione.LinkAnagrafica = pMiniQuotaPersona.GetAnagrafica
                    vRipartizione.LinkEsercizio = pMiniQuotaPersona.GetEsercizio
                ElseIf pRipartizioni.TipoRaggruppamento = eTipoRaggruppamentoRipartizione.eTRR_TotalePerAnagraficaUI Then
                    vRipartizione.LinkAnagrafica = pMiniQuotaPersona.GetAnagrafica
                    vRipartizione.LinkUI = pMiniQuotaPersona.GetUI
                    vRipartizione.LinkEsercizio = pMiniQuotaPersona.GetEsercizio
                ElseIf pRipartizioni.TipoRaggruppamento = eTipoRaggruppamentoRipartizione.eTRR_PerQuotaPersona Then
                    vRipartizione.LinkQuotaPersona = pMiniQuotaPersona.LinkQuotaPersona
                Else
                    Debugger.Break()
                End If

                ' With this option on, the row takes its position and interno from the person's
                ' first unit in the condominium when one is found, and from this unit otherwise.
                ' The interno text is cut to 25 characters.
                If pRipartizioni.GruppoPersoneInterniComeGeCo2000 Then

                    Dim vstringaInternoUI As String
                    vstringaInternoUI = ""
                    Dim vStringaPosizioneUI As String = StringaPosizione(True, True, True, True, True)
                    Dim vUIDS As CUnitàImmobiliare = pMiniQuotaPersona.GetAnagrafica.GetPrimaUI(LinkScala.LinkEdificio.LinkCondominio, True, , True)
                    If AssignedAndSet(vUIDS) Then
                        vStringaPosizioneUI = vUIDS.StringaPosizione()
                        vstringaInternoUI = vUIDS.GetStringaInterno()
                    End If
                    vRipartizione.StringaUI = Txt_Tronca(vstringaInternoUI, 25)
                    vRipartizione.PosizioneUI = vStringaPosizioneUI
                End If

                ' The key is added even when it is empty, so each new row still has a matching
                ' entry.
                pRipartizioni.Indici.Add(vStringaIndice)
            Else
                ' An existing row accumulates: amounts of 30 and 20 for the same key give 50.
                vRipartizione.Importo = vRipartizione.Importo + pImporto
                vRipartizione.Millesimi = vRipartizione.Millesimi + vMillesimi
            End If
        End If
    End Sub

    ''' <summary>
    ''' Id_Condominio is filled before the base opens the editor, so the condominium filter on the
    ''' scala link already has a value.
    ''' </summary>
    Public Overrides Sub RichiamaModifica(vSender As Object, ByVal vCallerObject As Object)
        InizializzaRichiamaModifica(vSender, vCallerObject)
        MyBase.RichiamaModifica(vSender, vCallerObject)
    End Sub

    Public Overrides Function RichiamaModificaModale(vSender As Object, ByVal vCallerObject As Object) As Boolean
        InizializzaRichiamaModifica(vSender, vCallerObject)
        Return MyBase.RichiamaModificaModale(vSender, vCallerObject)
    End Function

    ''' <summary>
    ''' Returns True in every case.
    ''' </summary>
    Private Function InizializzaRichiamaModifica(vSender As Object, ByVal vCallerObject As Object) As Boolean
        If getCampo("Id_Condominio").AsInteger = 0 Then
            getCampo("Id_Condominio").AsInteger = LinkScala.LinkEdificio.LinkCondominio.Id
        End If

        Return True
    End Function

    Public Sub CalcolaCondominioEdificio(ByRef vSender As Object)
        vSender = LinkScala.LinkEdificio.LinkCondominio.Codice & " - " & LinkScala.LinkEdificio.LinkCondominio.Nome & " - " & LinkScala.LinkEdificio.Nome
    End Sub

    ''' <summary>
    ''' Sezione, Foglio, Mappale and EstensioneParticella each fall back to the building's value
    ''' when the unit's own value is empty. A unit with an empty Foglio on a building with Foglio
    ''' "12" reports "12".
    ''' </summary>
    Public Function GetSezione() As String
        If Sezione <> "" Then
            GetSezione = Sezione
        Else
            GetSezione = LinkScala.LinkEdificio.Sezione
        End If
    End Function

    Private Sub CalcolaSezioneCorrente(ByRef Sender As Object)
        Sender = GetSezione()
    End Sub

    Public Property Sezione() As String
        Get
            Sezione = getCampo("Sezione").AsString
        End Get
        Set(ByVal vSezione As String)
            getCampo("Sezione").AsString = vSezione
        End Set
    End Property

    Public Function GetFoglio() As String
        If Foglio <> "" Then
            GetFoglio = Foglio
        Else
            GetFoglio = LinkScala.LinkEdificio.Foglio
        End If
    End Function

    Private Sub CalcolaFoglioCorrente(ByRef Sender As Object)
        Sender = GetFoglio()
    End Sub

    Public Property Foglio() As String
        Get
            Foglio = getCampo("Foglio").AsString
        End Get
        Set(ByVal vFoglio As String)
            getCampo("Foglio").AsString = vFoglio
        End Set
    End Property

    Public Function GetMappale() As String
        If Mappale <> "" Then
            GetMappale = Mappale
        Else
            GetMappale = LinkScala.LinkEdificio.Mappale
        End If
    End Function

    Public Function GetEstensioneParticella() As String
        If EstensioneParticella <> "" Then
            GetEstensioneParticella = EstensioneParticella
        Else
            GetEstensioneParticella = LinkScala.LinkEdificio.EstensioneParticella
        End If
    End Function
    Private Sub CalcolaMappaleCorrente(ByRef Sender As Object)
        Sender = GetMappale()
    End Sub
    Private Sub CalcolaEstensioneParticellaCorrente(ByRef Sender As Object)
        Sender = GetEstensioneParticella()
    End Sub

    Public Property Mappale() As String
        Get
            Mappale = getCampo("Mappale").AsString
        End Get
        Set(ByVal vMappale As String)
            getCampo("Mappale").AsString = vMappale
        End Set
    End Property


    Public Property EstensioneParticella() As String
        Get
            EstensioneParticella = getCampo("Estensione_Particella").AsString
        End Get
        Set(ByVal vEstensioneParticella As String)
            getCampo("Estensione_Particella").AsString = vEstensioneParticella
        End Set
    End Property

    Public Property DichiarazioneConformita() As Boolean
        Get
            Return getCampo("Dichiarazione_Conformita").AsBoolean
        End Get
        Set(ByVal vDichiarazioneConformita As Boolean)
            getCampo("Dichiarazione_Conformita").AsBoolean = vDichiarazioneConformita
        End Set
    End Property
    Public Property NoteConformità() As String
        Get
            Return getCampo("Annotazioni_Conformita").AsString
        End Get
        Set(ByVal vNote As String)
            getCampo("Annotazioni_Conformita").AsString = vNote
        End Set
    End Property

    Public Sub CalcolaScalaAttivo(ByRef Sender As Object)
        CalcolaScala(Sender)
        If Not Attivo Then Sender = Sender & " (disattivate)"
    End Sub

    ''' <summary>
    ''' Open PR quotas qualify when their balance Percentuale is non-zero or, with
    ''' pAncheIncludiInComunicazioni, when IncludiInComunicazioni is set; here And binds tighter
    ''' than OrElse. pSolo100x100 then keeps only quotas at exactly 100, which drops a 0% quota kept
    ''' for communications.
    ''' </summary>
    Public Function GetProprietariBilancio(Optional ByVal pAncheIncludiInComunicazioni As Boolean = True, Optional pSolo100x100 As Boolean = False) As CPerCollection
        Dim vPonteUI As CPonteQuotaUI

        GetProprietariBilancio = New CPerCollection(True, Me, MainDB())
        With GetProprietariBilancio

            .CaricaElementi(GetType(CPonteQuotaUI), "", False)

            For Each vPonteUI In QuotePonte
                If vPonteUI.DataFine = #12:00:00 AM# AndAlso vPonteUI.LinkTipoRuolo.Valore = "PR" Then
                    If vPonteUI.Percentuale <> 0 OrElse vPonteUI.IncludiInComunicazioni And pAncheIncludiInComunicazioni Then
                        If Not pSolo100x100 OrElse vPonteUI.Percentuale = 100.0 Then GetProprietariBilancio.AggiungiNuovo(vPonteUI)
                    End If
                End If
            Next
        End With
    End Function

    ''' <summary>
    ''' Keeps the quotas that overlap the single day pData and whose chosen percentage is non-zero.
    ''' The percentage is the registry one for Catastale, the common-parts deduction for
    ''' Certificazione, and the balance one for any other type.
    ''' </summary>
    Public Function GetQuotePersoneAl(pData As Date, pTipo As eTipoPercentualePonteQuota) As CPerCollection
        Dim vP As CPonteQuotaUI
        Dim vPercentuale As Decimal
        GetQuotePersoneAl = New CPerCollection(GetType(CPonteQuotaUI))
        For Each vP In QuotePonte
            If Data_GiorniSovrapposti(pData, pData, vP.DataInizio, vP.DataFine) Then
                Select Case pTipo
                    Case eTipoPercentualePonteQuota.Catastale
                        vPercentuale = vP.PercentualeCatastale
                    Case eTipoPercentualePonteQuota.Certificazione
                        vPercentuale = vP.PercentualeDetrazionePartiComuni
                    Case Else
                        vPercentuale = vP.Percentuale
                End Select
                If vPercentuale <> 0 Then GetQuotePersoneAl.AggiungiNuovo(vP)
            End If
        Next
    End Function

    ''' <summary>
    ''' With pNuovoCalcoloConsumi, this exercise's non-zero person quotas are merged by identical
    ''' start and end, and each period keeps the role that comes first in pPrecedenze. The exercise
    ''' span is then covered role by role in precedence order, each role filling only days still
    ''' missing. Without the flag, one interval spans the whole exercise with the role of
    ''' pPrecedenze(0), so the list needs at least one entry.
    ''' </summary>
    Public Function GetPeriodiEsercizioConPrecedenzaRuolo(pEsercizio As CEsercizio, pPrecedenze As List(Of String), pNuovoCalcoloConsumi As Boolean) As CIntervalliDate
        Dim vNewQuota As CQuotaPersona
        Dim vQuota As CQuotaPersona
        Dim vCollMini As CPerCollection
        Dim vCollQuote As CPerCollection
        Dim vIdx As Integer, vIdxOld As Integer
        Dim vIntervalli As CIntervalliDate
        Dim vIDS As Date
        Dim vDFS As Date


        vIntervalli = New CIntervalliDate

        vCollMini = New CPerCollection(True, Me, MainDB())
        Dim vRuoloProprietario As CCatalogo
        vRuoloProprietario = CType(MainDB.TrovaCollezioneGlobale("TipiRuoli").TrovaIlPrimoDalValoreDelCampo("Valore", "PR"), CCatalogo)


        If pNuovoCalcoloConsumi Then
            vCollMini.CaricaElementi(GetType(CQuotaPersona), "", False)

            vCollQuote = GetQuotePersonaPerRipartizione(pEsercizio, True)
            If vCollQuote.Count > 0 Then
                For Each vQuota In vCollQuote
                    Dim vEsiste As Boolean = False
                    ' A period already collected is reused; Exit For leaves vNewQuota on that
                    ' match for the precedence comparison below.
                    For Each vNewQuota In vCollMini
                        If vQuota.DataInizio = vNewQuota.DataInizio AndAlso vQuota.DataFine = vNewQuota.DataFine Then
                            vEsiste = True
                            Exit For
                        End If
                    Next

                    If Not vEsiste Then
                        vNewQuota = CType(vCollMini.AggiungiNuovo(), CQuotaPersona)
                        vNewQuota.LinkUI = Me
                        vNewQuota.LinkTipoRuolo = vQuota.LinkTipoRuolo
                        vNewQuota.DataInizio = vQuota.DataInizio
                        vNewQuota.DataFine = vQuota.DataFine
                    End If

                    'aggiungo alla collezione minima 
                    vIdx = pPrecedenze.IndexOf(vNewQuota.LinkTipoRuolo.Valore)
                    vIdxOld = pPrecedenze.IndexOf(vQuota.LinkTipoRuolo.Valore)
                    If vIdxOld = -1 AndAlso vIdx = -1 Then
                        If MainController.IsDebugging Then Debugger.Break()
                    ElseIf vIdxOld < vIdx Then
                        vNewQuota.LinkTipoRuolo = vQuota.LinkTipoRuolo
                    End If
                Next


                Dim vListaMancanti As List(Of CIntervalloData)
                vListaMancanti = vIntervalli.ListaIntervalliMancanti(pEsercizio.DataInizio, pEsercizio.DataFine)
                For vIdx = 0 To pPrecedenze.Count - 1
                    If vListaMancanti.Count <= 0 Then Exit For

                    For Each vP As CIntervalloData In vListaMancanti
                        For Each vQuota In vCollMini
                            'Una data è presente ma non coincide, devo calcolare la percentuale
                            If vQuota.LinkTipoRuolo.Valore = pPrecedenze(vIdx) AndAlso Data_GiorniSovrapposti(vP.DataI, vP.DataF, vQuota.DataInizio, vQuota.DataFine, vIDS, vDFS) <> 0 Then
                                ' Data_GiorniSovrapposti returns a non-zero value when the two
                                ' ranges overlap and writes the overlap bounds into vIDS and vDFS,
                                ' which become the new interval.
                                Dim vIntervallo As CIntervalloData
                                vIntervallo = New CIntervalloData
                                vIntervallo.DataI = vIDS
                                vIntervallo.DataF = vDFS
                                vIntervallo.Catalogo = vQuota.LinkTipoRuolo
                                vIntervalli.Add(vIntervallo)
                            End If

                        Next
                    Next
                    ' The gaps are recomputed after each role, so lower-precedence roles cannot
                    ' cover days already assigned.
                    vListaMancanti = vIntervalli.ListaIntervalliMancanti(pEsercizio.DataInizio, pEsercizio.DataFine)
                Next
            End If
        Else
            Dim vIntervallo As CIntervalloData
            vIntervallo = New CIntervalloData
            vIntervallo.DataI = pEsercizio.DataInizio
            vIntervallo.DataF = pEsercizio.DataFine
            vIntervallo.Catalogo = CType(MainDB().TrovaCollezioneGlobale("TipiRuoli").TrovaIlPrimoDalValoreDelCampo("Valore", pPrecedenze(0)), CCatalogo)
            vIntervalli.Add(vIntervallo)

        End If
        Return vIntervalli
    End Function

    ''' <summary>
    ''' Before cloning, picks the first free interno in the same scala by appending " (n)": with "5"
    ''' and "5 (1)" taken, the copy gets "5 (2)". The search runs over the condominium's units
    ''' through UnitàImmobiliari(True), matching both Id_Scala and Interno. After the base clone, a
    ''' success message is added to pLog when one is given.
    ''' </summary>
    Public Overrides Function Clona(vInEditor As Boolean, vClonedEl As CPerElement, Optional ByVal vJoinFieldName As String = "", Optional ByVal vAncheFigli As Boolean = True, Optional ByVal vCheckForClone As Boolean = False, Optional vCloneMasterGuid As Boolean = False, Optional ByRef pLog As List(Of CMessaggio) = Nothing) As Boolean
        Dim vUI As CUnitàImmobiliare
        vUI = vClonedEl

        Dim vLog As String
        Dim vDescrizione As String
        vLog = "Unità immobiliari"
        Dim vInterno As String
        Dim vNumeroUI As Integer = 0
        Dim vMessaggio As CMessaggio

        'Metto un nuovo nome UI perchè altrimenti violo una regola
        Do
            vNumeroUI = vNumeroUI + 1
            vInterno = Interno & " (" & vNumeroUI & ")"
        Loop While LinkScala.LinkEdificio.LinkCondominio.UnitàImmobiliari(True).TrovaDalValoreDeiCampi_RicercaStandard("Id_Scala = " & LinkScala.Id & ";" & "Interno = " & vInterno).Count <> 0


        Dim vEsito As Boolean = MyBase.Clona(vInEditor, vUI, vJoinFieldName, vAncheFigli, vCheckForClone, vCloneMasterGuid, pLog)


        CalcolaCodiceEdificioCodiceScalaInterno(vDescrizione)
        vDescrizione = "Duplicazione unità " & vDescrizione & " - " & Nome
        vMessaggio = New CMessaggio(My.Resources.Lvw_Ok16, vDescrizione, vLog, "")
        vMessaggio.Oggetto = vUI
        If pLog IsNot Nothing Then pLog.Add(vMessaggio)
        vUI.Interno = vInterno 'Questa riga veniva eseguita DENTRO IF ma era sbagliato


        ' When children are not cloned, each ownership quota is still cloned on its own, without
        ' its children, and added to the copy's QuotePonte.
        If Not vAncheFigli Then
            Dim vUiPonteQuota As CPonteQuotaUI
            Dim vUINewPonte As CPonteQuotaUI
            For Each vUiPonteQuota In QuotePonte
                vUINewPonte = New CPonteQuotaUI
                vUiPonteQuota.Clona(False, vUINewPonte, "", False, False, False, Nothing)
                vUI.QuotePonte.AggiungiNuovo(vUINewPonte)
            Next
        End If


        Return vEsito
    End Function

    Public Overrides Function GetIcona16() As Image
        Return My.Resources.UnitaImmobiliare16
    End Function

    Public Overrides Function GetIcona32() As Image
        Return My.Resources.UnitaImmobiliare32
    End Function

    Public Overrides Function GetIcona48() As Image
        Return My.Resources.UnitaImmobiliare48

    End Function

    ''' <summary>
    ''' Nothing or an empty list accepts every unit; otherwise the unit's scala Id must appear in
    ''' the list.
    ''' </summary>
    Public Function UsaConQuesteScale(ByRef pScale As CPerCollection) As Boolean
        Dim vScala As CScala
        UsaConQuesteScale = True
        If pScale IsNot Nothing AndAlso pScale.Count > 0 Then
            UsaConQuesteScale = False
            For Each vScala In pScale
                If LinkScala.Id = vScala.Id Then
                    UsaConQuesteScale = True
                    Exit For
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Appurtenance rules: only abitativa value "A" may have appurtenances, and only value "B"
    ''' without a principal may become one. A unit with appurtenances may not become non-abitativa,
    ''' and an appurtenance may not become abitativa.
    ''' </summary>
    Public Function PuòAverePertinenze() As Boolean
        If AssignedAndSet(LinkTipoAbitativo) AndAlso LinkTipoAbitativo.Valore = "A" Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function PuòEsserePertinenza() As Boolean
        If AssignedAndSet(LinkTipoAbitativo) AndAlso LinkTipoAbitativo.Valore = "B" AndAlso Not AssignedAndSet(LinkUIPrincipale) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function PuòEssereNonAbitativa() As Boolean
        If Pertinenze.Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function


    Public Function PuòEssereAbitativa() As Boolean
        If AssignedAndSet(LinkUIPrincipale) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Numbers the unit's building among the condominium's buildings sorted by ascending id,
    ''' starting at 1. It adds 100 when pAnnoInizio is before pAnnoFiscaleCertificazione, so the
    ''' third building gives 3 or 103.
    ''' </summary>
    Public Function CLPC_GetProgressivoEdificio(pAnnoInizio As Integer, pAnnoFiscaleCertificazione As Integer) As Integer
        Dim vCollEdifici As CPerCollection
        vCollEdifici = New CPerCollection(GetType(CEdificio))
        vCollEdifici.AggiungiSottoCollezione(LinkScala.LinkEdificio.LinkCondominio.Edifici, True, False, False, True)
        Dim vComparer As CPerElementItemComparer
        vComparer = New CPerElementItemComparer("id", SortOrder.Ascending, eCPerElementCompareType.Numero, True)
        vCollEdifici.Sort(vComparer)

        Dim vIdx As Integer
        vIdx = 0
        If pAnnoInizio < pAnnoFiscaleCertificazione Then vIdx = 100

        For Each vEd As CEdificio In vCollEdifici
            vIdx = vIdx + 1
            If vEd.Id = LinkScala.LinkEdificio.Id Then
                CLPC_GetProgressivoEdificio = vIdx
                Exit Function
            End If
        Next
        CLPC_GetProgressivoEdificio = 0 'non mi sembra possibile ma cmq possibile in fase di unit test :)
    End Function

    ''' <summary>
    ''' Returns the distinct persons, compared by id, holding an open PR or NP quota with a non-zero
    ''' registry percentage.
    ''' </summary>
    Public Function GetProprietariCatastaliAttuali() As CPerCollection
        Dim vCollDest As CPerCollection
        Dim vPonteUI As CPonteQuotaUI

        vCollDest = New CPerCollection(GetType(CAnagrafica))
        For Each vPonteUI In QuotePonte
            If vPonteUI.PercentualeCatastale <> 0 AndAlso vPonteUI.DataFine = #12:00:00 AM# AndAlso (vPonteUI.LinkTipoRuolo.Valore = "PR" Or vPonteUI.LinkTipoRuolo.Valore = "NP") Then
                If vCollDest.TrovaIlPrimoDalValoreDelCampo("id", vPonteUI.LinkAnagrafica.Id) Is Nothing Then vCollDest.AggiungiNuovo(vPonteUI.LinkAnagrafica)
            End If
        Next
        Return vCollDest
    End Function

    ''' <summary>
    ''' Returns quotas with a non-zero deduction percentage whose period overlaps the fiscal year.
    ''' The year bounds are built as "01/01/yyyy" and "31/12/yyyy" and parsed by CDate, so they
    ''' depend on a culture that reads the day first.
    ''' </summary>
    Public Function GetPonteQuoteConDetrazioneAnnoFiscale(pAnnoFiscale As Integer) As CPerCollection
        Dim vCollDest As CPerCollection
        Dim vPonteUI As CPonteQuotaUI


        Dim i_data1 As Date = CDate("01/01/" & CStr(pAnnoFiscale))
        Dim i_data2 As Date = CDate("31/12/" & CStr(pAnnoFiscale))
        vCollDest = New CPerCollection(GetType(CPonteQuotaUI))

        For Each vPonteUI In QuotePonte
            If vPonteUI.PercentualeDetrazionePartiComuni <> 0 Then
                If Data_GiorniSovrapposti(vPonteUI.DataInizio, vPonteUI.DataFine, i_data1, i_data2) <> 0 Then
                    vCollDest.AggiungiNuovo(vPonteUI)
                End If
            End If
        Next
        Return vCollDest
    End Function
    'ritorna un' UI NON ABITATIVA se ce n'è una, altrimeni una di qeullo più piccola possibile, altrimenti -niente-
    Public Function SuggerisciUIPrincipale() As CUnitàImmobiliare
        Dim vColl As CPerCollection

        ' Works only for a "B" unit without a principal, and LinkTipoAbitativo must be set because
        ' its Valore is read directly. Candidates are searched in the same scala, then the same
        ' building, then the whole condominium. A level with exactly one candidate returns it. A
        ' level with several candidates ends the search and the function returns Nothing, as it
        ' also does when every level is empty.
        If LinkTipoAbitativo.Valore = "B" AndAlso Not AssignedAndSet(LinkUIPrincipale) Then
            vColl = GetPossibiliUIPrincipali(True, False)
            If vColl.Count = 1 Then
                Return vColl(0)
            ElseIf vColl.Count = 0 Then
                vColl = GetPossibiliUIPrincipali(False, True)
                If vColl.Count = 1 Then
                    Return vColl(0)
                ElseIf vColl.Count = 0 Then
                    vColl = GetPossibiliUIPrincipali(False, False)
                    If vColl.Count = 1 Then
                        Return vColl(0)
                    End If
                End If
            End If
        End If

    End Function

    Public Function GetPossibiliUIPrincipali(pSoloQuestaScala As Boolean, pSoloQuestoEdificio As Boolean) As CPerCollection
        Dim vCollDest As CPerCollection
        Dim vProp As CPerCollection

        ' Candidates are other units in the same condominium with abitativa type "A" and an open
        ' PonteQuoteUI row (data_fine null) for one of this unit's current registry owners.
        ' Without such owners, or when this unit is not an unattached "B", the empty collection is
        ' returned.
        vProp = GetProprietariCatastaliAttuali()
        vCollDest = New CPerCollection(GetType(CUnitàImmobiliare))
        If vProp.Count > 0 AndAlso LinkTipoAbitativo.Valore = "B" AndAlso Not AssignedAndSet(LinkUIPrincipale) Then

            Dim vCatAbitativa As CCatalogo
            vCatAbitativa = CType(MainDB.TrovaCollezioneGlobale("TipologiaImmobiliareAbitativa").TrovaIlPrimoDalValoreDelCampo("Valore", "A"), CCatalogo)
            Dim vSqlProp As String
            vSqlProp = "Select distinct unitaimmobiliari.id"
            vSqlProp = vSqlProp & " From unitaimmobiliari,"
            vSqlProp = vSqlProp & " Scale,"
            vSqlProp = vSqlProp & " Edifici,"
            vSqlProp = vSqlProp & " PonteQuoteUI,"
            vSqlProp = vSqlProp & " Catalogo as CatalogoAbitativa"
            vSqlProp = vSqlProp & " Where (unitaimmobiliari.id_scala = scale.id)"
            vSqlProp = vSqlProp & " And (unitaimmobiliari.id <> " & Id & ")"
            vSqlProp = vSqlProp & " And (scale.id_edificio = edifici.id)"
            vSqlProp = vSqlProp & " And (edifici.id_condominio = " & LinkScala.LinkEdificio.LinkCondominio.Id & ")"
            vSqlProp = vSqlProp & " And (pontequoteui.Id_UI = unitaimmobiliari.id)"
            ' The owner ids are written into the SQL as a comma-separated list, which is why the
            ' query only runs when vProp has entries.
            vSqlProp = vSqlProp & " And (pontequoteui.id_anagrafica In (" & vProp.ListaValoriSeparati("Id", False, , , , ", ") & "))"
            vSqlProp = vSqlProp & " And (pontequoteui.data_fine is null)"
            vSqlProp = vSqlProp & " And (unitaimmobiliari.Id_Tipologia_Abitativa  = " & vCatAbitativa.Id & ")"

            If pSoloQuestaScala Then
                vSqlProp = vSqlProp & " And (unitaimmobiliari.id_scala = " & LinkScala.Id & ")"
            ElseIf pSoloQuestoEdificio Then
                vSqlProp = vSqlProp & " And (Scale.id_edificio = " & LinkScala.LinkEdificio.Id & ")"
            End If

            ' The query becomes an "Id IN (…)" condition, so Carica loads full unit elements.
            vCollDest.ListaCondizioni.AggiungiFiltro("", "Id", " IN ", "(" & vSqlProp & ")")
            vCollDest.Carica()
        End If
        Return vCollDest
    End Function

    ''' <summary>
    ''' Returns True as soon as any unit in pPertinenze shares a current registry owner with this
    ''' unit. It returns False for an empty list or when no owner is shared.
    ''' </summary>
    Public Function VerificaCompatibilitàPertinenze(ByRef pPertinenze As CPerCollection) As Boolean
        Dim vIdProp As CPerCollection
        Dim vIdPropVicino As CPerCollection
        Dim vAnagrafica As CAnagrafica

        Dim vUIVicina As CUnitàImmobiliare

        vIdProp = GetProprietariCatastaliAttuali()
        For Each vUIVicina In pPertinenze
            vIdPropVicino = vUIVicina.GetProprietariCatastaliAttuali()
            For Each vAnagrafica In vIdPropVicino
                If AssignedAndSet(vIdProp.TrovaIlPrimoDalValoreDelCampo("id", vAnagrafica.Id)) Then
                    Return True
                End If
            Next
        Next

        Return False
    End Function

    ''' <summary>
    ''' Uses the effective cadastral values, with the building as fallback, together with this
    ''' unit's own Subalterno.
    ''' </summary>
    Public Function GetStringaCatastale(Optional ByVal pIncludiSubalterno As Boolean = True, Optional ByVal pSegnapostoSeVuoto As String = "") As String
        Return UI_GetStringaCatastale(GetSezione(), GetFoglio(), GetMappale(), GetEstensioneParticella(), Me.Subalterno, pIncludiSubalterno, pSegnapostoSeVuoto)
    End Function


End Class
