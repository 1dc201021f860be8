Imports TMaxLabCommon.FunzioniGlobali
Imports MessaggiTrayGeco
Imports GecoWebScraping.FunzioniSocietaPosta
Imports TalleRio.FunzioniEStampeBralaTix
Imports GecoWebScraping
Imports Newtonsoft

''' <summary>
''' Model 770 for a single condominium. It builds the ST rows (record D under record B) from the
''' payments in DatiDaElaborare. It checks those amounts against credits, F24 compensations, unpaid
''' withholdings, the tax drawer and the remotely declared CU totals, and it writes the SX and
''' record text. InizializzaModello must run before ElaboraDati, which must run before CreaTesto,
''' because each step needs what the previous one set up. Every check writes messages to Log and
''' passes its outcome to FISCALI_AggiornaRisultatoVerificaDati.
''' </summary>
Public Class CFiscali_Modello_770
    Inherits CFiscali_Modello

    ''' <summary>
    ''' Accounting registrations linked to the processed payments. The collection is created on
    ''' first read of Registrazioni and filled during ElaboraDati, with no two entries sharing an
    ''' Id.
    ''' </summary>
    Private mRegistrazioni As CPerCollection

    ''' <summary>
    ''' Registers the fields behind LinkRecordB, VerificaF24NonAssociati, IgnoraVerificheAggiuntive
    ''' and FileCassettoFiscale. The properties reach these fields by the same literal names, so
    ''' renaming one means changing both places.
    ''' </summary>
    Public Sub New()
        Call ElencoCampi.CreaEAggiungiCampoLinker("Id_RecordB", PerFieldType.ftInteger, GetType(CFiscali_Modello_770_B), "", 0, False, False, 0)
        Call ElencoCampi.CreaEAggiungiCampo("Verifica_F24_Non_Associati", PerFieldType.ftBoolean, 1, False, True, True)
        Call ElencoCampi.CreaEAggiungiCampo("Ignora_Verifiche_Aggiuntive", PerFieldType.ftBoolean, 1, False, True, False)

        Call ElencoCampi.CreaEAggiungiCampo("File_Cassetto_Fiscale", PerFieldType.ftString, -1, False, True, "")
    End Sub

    ''' <summary>
    ''' Picks the year whose compensations apply today, based on this model's deadline. The deadline
    ''' for fiscal year N falls in year N+1, so after that day the result is N+1, and up to and
    ''' including it the result is N. Only dates are compared, so the time of day plays no part.
    ''' </summary>
    Function GetAnnoPerCompensazioni() As Integer
        Dim oOggi As Date = Today.Date
        Dim oRet As Integer
        Dim oScadenza As Date = ProponiDataScadenzaModello()

        If oOggi > oScadenza Then
            oRet = oScadenza.Year
        Else
            oRet = oScadenza.Year - 1
        End If
        Return oRet
    End Function

    ''' <summary>
    ''' Stores this model's total credit to compensate in the system parameter keyed by pAnno.
    ''' InizializzaModello of the model whose AnnoFiscale equals that pAnno reads it back as the
    ''' previous credit. Returns False only when a changed value fails to persist.
    ''' </summary>
    Function SalvaCreditoDichiarazione(ByVal pAnno As Integer) As Boolean
        Dim oRet As Boolean
        Dim oParametro As CParametroSistema = GetParametroCreditoDichiarazione(pAnno)

        oParametro.ValoreNumerico = GetTipologiaInvio.GetTotaleCreditoDaCompensare
        ' Persisti runs only when the value actually changed, because AndAlso short-circuits. A
        ' non-zero return counts as failure. An unchanged value counts as success without touching
        ' storage.
        If oParametro.State <> PerState.psNoModificato AndAlso oParametro.Persisti(True, True, False, Nothing, False, True, True) <> 0 Then
            Dim oMsg As CMessaggio
            oMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Errore durante la memorizzazione del totale del credito di questo modello", GetGruppoLogCondominio)
            Log.Add(oMsg)
            oRet = False
        Else
            oRet = True
        End If
        Return oRet
    End Function

    ''' <summary>
    ''' Builds the SX section as non-positional fields joined by Txt_CreaStringaSeparata. Every
    ''' field whose amount is zero is left out, so an invio type with no credits and no excess
    ''' payments produces an empty field list.
    ''' </summary>
    Function CreaTestoSX(ByVal pProgressivo As Integer, ByVal pGruppoLog As String) As String
        Dim oRet As String
        Dim oCampi As New List(Of String)
        Dim oTipoInvio As CFiscali_TipologiaInvio_770 = GetTipologiaInvio()
        Dim oValore As String

        With oCampi
            ' VersamentiInEccesso goes into the text as it is, without FormattaNumero. Each `<> 0`
            ' test below converts the text back to a number, so an amount that reads as zero is
            ' skipped.
            oValore = oTipoInvio.VersamentiInEccesso
            If oValore <> 0 Then
                .Add(CreaCampoNonPosizionale("SX001002", oValore, True))
            End If
            oValore = FormattaNumero(oTipoInvio.CreditoUsatoInF24_1628, DecimaliValuta, False, True, ",")
            If oValore <> 0 Then
                .Add(CreaCampoNonPosizionale("SX001008", oValore, True))
            End If
            oValore = FormattaNumero(oTipoInvio.CreditoAnnoPrecedente, DecimaliValuta, False, True, ",")
            If oValore <> 0 Then
                .Add(CreaCampoNonPosizionale("SX004001", oValore, True))
            End If
            oValore = FormattaNumero(oTipoInvio.CreditoUsatoInF24_6782, DecimaliValuta, False, True, ",")
            If oValore <> 0 Then
                .Add(CreaCampoNonPosizionale("SX004002", oValore, True))
            End If

            ' SX004004 carries the credit to compensate plus the credit asked back as a refund.
            ' For example, 150 to compensate plus 50 refund gives 200. This field is written with
            ' CStr, while its neighbours use FormattaNumero.
            Dim oCreditoRimborso As Decimal = oTipoInvio.CreditoChiestoComeRimborso
            Dim oTotaleCreditoDaCompensare As Decimal = oTipoInvio.GetTotaleCreditoDaCompensare
            If oTotaleCreditoDaCompensare + oCreditoRimborso <> 0 Then
                .Add(CreaCampoNonPosizionale("SX004004", CStr(oTotaleCreditoDaCompensare + oCreditoRimborso), True))
            End If

            ' The same formatted credit-to-compensate text feeds both SX004005 and SX033002, so
            ' those two fields always hold equal values and are added or omitted together.
            Dim oTestoCreditoDaCompensare As String = FormattaNumero(oTipoInvio.GetTotaleCreditoDaCompensare, DecimaliValuta, False, True, ",")
            If oTestoCreditoDaCompensare <> 0 Then
                .Add(CreaCampoNonPosizionale("SX004005", oTestoCreditoDaCompensare, True))
            End If
            If oCreditoRimborso <> 0 Then
                oValore = FormattaNumero(oCreditoRimborso, DecimaliValuta, False, True, ",")
                .Add(CreaCampoNonPosizionale("SX004006", oValore, True))
            End If
            If oTestoCreditoDaCompensare <> 0 Then
                .Add(CreaCampoNonPosizionale("SX033002", oTestoCreditoDaCompensare, True))
            End If
        End With

        oRet = Txt_CreaStringaSeparata("", oCampi, " ", "", "  ")
        ' The joined text is passed through LinkInvio.FixTestoPerFile, so the model must be linked
        ' to its invio before this is called.
        Return LinkInvio.FixTestoPerFile(oRet)
    End Function

    ''' <summary>
    ''' Totals the payments in DatiDaElaborare flagged as excess withholding payments and returns
    ''' the total as text formatted with the model's currency decimals. For example, flagged
    ''' payments of 40 and 60 plus an unflagged 500 give 100. Callers that store the result in a
    ''' Decimal rely on VB converting the text back.
    ''' </summary>
    Function GetImportoVersamentiInEccessoDaDatiDaElaborare() As String
        Dim oRet As Decimal
        Dim oD As CRitenutePagate_Dettaglio

        oRet = 0
        For Each oD In DatiDaElaborare
            If oD.LinkPagamento.VersamentoRitAccInEccesso Then
                oRet += oD.LinkPagamento.Importo
            End If
        Next

        Return FormattaNumero(oRet, DecimaliValuta, False, True, ",")
    End Function

    ''' <summary>
    ''' Sums Ritenuta over every ST row of record D. Inside ElaboraDati the CU checks call this
    ''' before unpaid withholdings are appended. At that point it covers only rows built from
    ''' payments, after zero rows were dropped and neighbouring rows merged.
    ''' </summary>
    Function GetImportoRitenutaVersataDaST() As Decimal
        Dim oRet As Decimal
        Dim oDettaglio As CFiscali_Modello_770_ST

        oRet = 0
        For Each oDettaglio In Me.LinkRecordB.LinkD.ST
            oRet += oDettaglio.Ritenuta
        Next

        Return oRet
    End Function

    ''' <summary>
    ''' Sums VersamentoInEccesso over the ST rows, formatted with the decimals of the model linked
    ''' from record B. ElaboraDati compares this with GetImportoVersamentiInEccessoDaDatiDaElaborare
    ''' to catch excess payments lost while ST was built.
    ''' </summary>
    Function GetImportoVersamentiInEccessoDaST() As String
        Dim oRet As Decimal
        Dim oDettaglio As CFiscali_Modello_770_ST

        oRet = 0
        For Each oDettaglio In Me.LinkRecordB.LinkD.ST
            If oDettaglio.VersamentoInEccesso <> 0 Then
                oRet += oDettaglio.VersamentoInEccesso
            End If
        Next

        Return FormattaNumero(oRet, Me.LinkRecordB.LinkModello.DecimaliValuta, False, True, ",")
    End Function

    ''' <summary>
    ''' Returns the first entry of TipologieInvii. When the list is empty, it first adds an entry
    ''' based on the catalog item whose Valore is the Nuova type. Every credit getter and setter in
    ''' this class goes through here, so they all share that single entry.
    ''' </summary>
    Function GetTipologiaInvio() As CFiscali_TipologiaInvio_770
        Dim oRet As CFiscali_TipologiaInvio_770
        Dim oInvio As CCatalogo

        If TipologieInvii.Count = 0 Then
            oInvio = MainDB.TrovaCollezioneGlobale("FiscaliTipologiaInvio").TrovaIlPrimoDalValoreDelCampo("Valore", eFiscali_TipologiaInvio.Nuova)
            Call InizializzaTipologieInvii(oInvio)
        End If
        oRet = TipologieInvii(0)

        Return oRet
    End Function

    ''' <summary>
    ''' Created lazily, so a model that never ran ElaboraDati still returns an empty collection
    ''' rather than Nothing. Assigning Nothing makes the next read create a fresh empty collection.
    ''' </summary>
    Public Property Registrazioni As CPerCollection
        Get
            If mRegistrazioni Is Nothing Then
                mRegistrazioni = New CPerCollection(GetType(CRegistrazioneContabile))
            End If
            Return mRegistrazioni
        End Get
        Set(value As CPerCollection)
            mRegistrazioni = value
        End Set
    End Property

    ''' <summary>
    ''' True when a registration with the same Id is already in Registrazioni. An unassigned
    ''' argument gives False, because the lookup is skipped and the result stays Nothing.
    ''' </summary>
    Function EsisteRegistrazioneContabile(ByVal pRegistrazioneContabile As CRegistrazioneContabile) As Boolean
        Dim oRegistrazioneContabile As CRegistrazioneContabile = Nothing

        If AssignedAndSet(pRegistrazioneContabile) Then
            oRegistrazioneContabile = Registrazioni.TrovaIlPrimoDalValoreDelCampo("Id", pRegistrazioneContabile.Id)
        End If
        Return AssignedAndSet(oRegistrazioneContabile)
    End Function

    ''' <summary>
    ''' Downloads from the services server the CU totals declared for this condominium and fiscal
    ''' year, and turns them into records. A line starting with "02" opens a condominium record, and
    ''' the "03" lines after it add supplier records to it. Either of the two format problems below
    ''' empties the list. An exception is logged, and whatever was parsed before it is returned.
    ''' </summary>
    Private Function ScaricaTotaliCU(ByRef pLog As List(Of CMessaggio), ByVal pGruppoLog As String) As List(Of STRUCT_VerificaImportiCU770_Condominio)
        Dim oRet As New List(Of STRUCT_VerificaImportiCU770_Condominio)
        Dim oCondominio As New STRUCT_VerificaImportiCU770_Condominio
        Dim oFornitore As New STRUCT_VerificaImportiCU770_Fornitore
        ' The URL combines the service base address, the login query string, the fiscal year and
        ' the condominium's fiscal code. CAF archives also append ignoraservizio=1.
        Dim oIndirizzo As String = MainGestoreServizi().GetURLBase(True)

        oIndirizzo &= "/servizi/fiscali_cu/script/importi_cu_nuovo.php?" & WEB_StringaLogin()
        oIndirizzo = oIndirizzo & "&anno=" & (Me.AnnoFiscale) & "&cf=" & Me.LinkCondominio.CodiceFiscale
        If MainInstaller.AnagraficaStudio.IsArchivioCAF Then oIndirizzo &= "&ignoraservizio=1"

        Try
            Dim oRisposta As String = WEBClient_OpenURL(oIndirizzo, pLog, pGruppoLog)
            Dim oMsg As CMessaggio

            ' An empty response, or one that LeggiRisposta does not report as NESSUN_ERRORE, skips
            ' parsing, and the method returns an empty list.
            If oRisposta <> "" Then
                Dim oGestione As New CGestoreServizi_ElaboraRisposta
                Dim oErr As ERR_RISPOSTA_WEBSERVICE = oGestione.LeggiRisposta(oRisposta, pLog, pGruppoLog)

                If oErr = ERR_RISPOSTA_WEBSERVICE.NESSUN_ERRORE Then
                    For Each oRiga As String In oGestione.RighePersonalizzate
                        ' Fields are split on "|" after trimming, and field 0 is the record type.
                        ' A "02" line needs at least ten fields and a "03" line at least three; a
                        ' shorter line raises an index exception that ends in the Catch.
                        Dim oCampi() As String = oRiga.Trim.Split("|"c)
                        If oRiga.Trim <> "" Then
                            If oRiga.StartsWith("02") Then
                                ' A "02" line is accepted only if field 9 parses as a date, which
                                ' becomes DataAggiornamento. Amounts come from fields 4 to 8 in
                                ' this order: withheld, gross, non-subject by convention,
                                ' non-subject, taxable. So field order and property order differ.
                                If CSV_LeggiCampoData(oCampi(9), Nothing) <> Nothing Then
                                    oCondominio = New STRUCT_VerificaImportiCU770_Condominio
                                    oCondominio.CF = oCampi(1)
                                    oCondominio.Nome = oCampi(2)
                                    oCondominio.Anno = CSV_LeggiCampoNumerico(oCampi(3), 0)
                                    oCondominio.ImportoRitenuteOperate = CSV_LeggiCampoNumericoConPuntoDecimale(oCampi(4), 0)
                                    oCondominio.ImportoImponibile = CSV_LeggiCampoNumericoConPuntoDecimale(oCampi(8), 0)
                                    oCondominio.ImportoLordo = CSV_LeggiCampoNumericoConPuntoDecimale(oCampi(5), 0)
                                    oCondominio.ImportoNonSoggetto = CSV_LeggiCampoNumericoConPuntoDecimale(oCampi(7), 0)
                                    oCondominio.ImportoNonSoggettoConvenzione = CSV_LeggiCampoNumericoConPuntoDecimale(oCampi(6), 0)
                                    oCondominio.DataAggiornamento = CSV_LeggiCampoData(oCampi(9), Nothing)
                                    oCondominio.Dettagli = New List(Of STRUCT_VerificaImportiCU770_Fornitore)
                                    oRet.Add(oCondominio)
                                Else
                                    ' Without a valid date the remote totals are unusable. Every
                                    ' record already parsed is dropped and parsing stops.
                                    oMsg = New CMessaggio(My.Resources.Lvw_Warning16, " - verifica non disponibile, contattare CENTRO SERVIZI ALFA", pGruppoLog)
                                    LOG_AggiungiMessaggio(pLog, oMsg)
                                    oRet.Clear()
                                    Exit For
                                End If
                            ElseIf oRiga.StartsWith("03") Then
                                ' A supplier line attaches to the record opened by the latest "02"
                                ' line, held in oCondominio. If no "02" line came first, the whole
                                ' result is discarded.
                                If oRet.Count > 0 Then
                                    oFornitore = New STRUCT_VerificaImportiCU770_Fornitore
                                    oFornitore.Condominio = oCondominio
                                    oFornitore.CF = oCampi(1)
                                    oFornitore.ImportoRitenuteOperate = CSV_LeggiCampoNumericoConPuntoDecimale(oCampi(2), 0)
                                    oCondominio.Dettagli.Add(oFornitore)
                                Else
                                    oMsg = New CMessaggio(My.Resources.Lvw_Warning16, " - totali condominio non disponibili, contattare CENTRO SERVIZI ALFA", pGruppoLog)
                                    LOG_AggiungiMessaggio(pLog, oMsg)
                                    oRet.Clear()
                                    Exit For
                                End If

                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Dim oMsg As New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, pGruppoLog)
            pLog.Add(oMsg)
        End Try

        Return oRet
    End Function

    ''' <summary>
    ''' Local check used when the remote CU comparison does not apply. It compares the sum of
    ''' operated withholdings recorded for this condominium with the withholdings in ST. For
    ''' example, operated 1200 against ST 1000 turns the title red, sets ProbabileErrore and logs a
    ''' difference of 200. Equal totals only put the ok icon on the title.
    ''' </summary>
    Private Sub VerificaRitenuteVersateConRitenuteOperate(ByRef pLog As List(Of CMessaggio), ByVal pGruppoLog As String)
        Dim oCondomini As New CPerCollection(GetType(CCondominio))
        Call oCondomini.AggiungiNuovo(Me.LinkCondominio)
        Dim oRitenuteOperate As CRitenuteOperate = MainGestoreFiscali.GetRitenuteOperate(AnnoFiscale, oCondomini)
        Dim oDettaglio As CRitenuteOperate_Dettaglio
        Dim oRitenuteOperate_bralatix As Decimal = 0
        Dim oMsg As CMessaggio
        Dim oRitenuteVersate_ST As Decimal

        For Each oDettaglio In oRitenuteOperate.Dettagli
            oRitenuteOperate_bralatix += oDettaglio.RitenutaOperata
        Next
        oRitenuteVersate_ST = GetImportoRitenutaVersataDaST()

        ' The title message is added before the outcome is known, and its icon is changed
        ' afterwards on the same object.
        oMsg = New CMessaggio(Nothing, "VERIFICA RITENUTE OPERATE / RITENUTE VERSATE", pGruppoLog)
        pLog.Add(oMsg)
        If oRitenuteOperate_bralatix <> oRitenuteVersate_ST Then
            oMsg.Icona = My.Resources.Lvw_WarningRed16

            FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.ProbabileErrore)

            oMsg = New CMessaggio(Nothing, " - ritenute operate: " & FormattaValuta(oRitenuteOperate_bralatix, True), pGruppoLog)
            pLog.Add(oMsg)

            oMsg = New CMessaggio(Nothing, " - ritenute versate in ST: " & FormattaValuta(oRitenuteVersate_ST, True), pGruppoLog)
            pLog.Add(oMsg)

            oMsg = New CMessaggio(Nothing, " - differenza: " & FormattaValuta(oRitenuteOperate_bralatix - oRitenuteVersate_ST, True), pGruppoLog)
            pLog.Add(oMsg)
        Else
            oMsg.Icona = My.Resources.ok
        End If

    End Sub

    ''' <summary>
    ''' Compares the remote CU totals with this model in four passes: the condominium total against
    ''' ST, each local supplier's operated against paid amounts, each remote supplier against local
    ''' totals, and finally the local suppliers the remote data does not mention. Returns True only
    ''' when the first downloaded record's total matches ST. The later passes change only the title
    ''' icon, the messages and the verification result. When nothing is downloaded, it returns False
    ''' after logging only the title and spacers.
    ''' </summary>
    Public Function VerificaImporti_CU_770(ByRef pLog As List(Of CMessaggio), ByVal pGruppoLog As String) As Boolean
        Dim oRet As Boolean
        Dim oMsg As CMessaggio
        Dim oMsgTitolo As CMessaggio
        Dim oDatiTestoCU As List(Of STRUCT_VerificaImportiCU770_Condominio)
        Dim oTesto As String

        ' Blank spacer messages before and after the section keep it visually apart from other
        ' entries in the log.
        oMsg = New CMessaggio(Nothing, " ", pGruppoLog)
        LOG_AggiungiMessaggio(pLog, oMsg, , StringSplitOptions.None)

        oMsgTitolo = New CMessaggio(Nothing, "Verifica ritenute operate", pGruppoLog)
        pLog.Add(oMsgTitolo)

        oDatiTestoCU = ScaricaTotaliCU(pLog, pGruppoLog)
        If oDatiTestoCU.Count > 0 Then
            Dim oImportoQuadroSL As Decimal = GetImportoRitenutaVersataDaST()
            ' Only the first downloaded record is used; any further "02" records are ignored.
            Dim oRecordCU As STRUCT_VerificaImportiCU770_Condominio = oDatiTestoCU(0)

            If oRecordCU.ImportoRitenuteOperate <> oImportoQuadroSL Then
                oMsgTitolo.Icona = My.Resources.Lvw_WarningRed16
                FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.ProbabileErrore)

                oMsg = New CMessaggio(Nothing, " - ritenute operate comunicate al CENTRO SERVIZI ALFA: " & FormattaValuta(oRecordCU.ImportoRitenuteOperate, True), pGruppoLog)
                pLog.Add(oMsg)

                oMsg = New CMessaggio(Nothing, " - ritenute versate: " & FormattaValuta(oImportoQuadroSL, True), pGruppoLog)
                pLog.Add(oMsg)

                oMsg = New CMessaggio(Nothing, " - differenza: " & FormattaValuta(oRecordCU.ImportoRitenuteOperate - oImportoQuadroSL, True), pGruppoLog)
                pLog.Add(oMsg)
            Else
                oMsgTitolo.Icona = My.Resources.Lvw_Ok16
                oMsg = New CMessaggio(Nothing, " - le ritenute operate comunicate al CENTRO SERVIZI ALFA corrispondono alle ritenute effettivamente versate", pGruppoLog)
                LOG_AggiungiMessaggio(pLog, oMsg, eLOG_LevelOfMessage.Debug)
                oRet = True
            End If

            ' Local operated and paid withholdings for this condominium only. The supplier pass
            ' below consumes this collection by removing every detail it matches to a remote
            ' supplier.
            Dim oRitenuteOperate_SoloCondominio As New CPerCollection(GetType(CCondomini))
            Call oRitenuteOperate_SoloCondominio.AggiungiNuovo(Me.LinkCondominio)
            Dim oRitenuteOperate As CRitenuteOperate = MainGestoreFiscali.GetRitenuteOperate(AnnoFiscale, oRitenuteOperate_SoloCondominio)
            Dim oDettaglio As CRitenuteOperate_Dettaglio

            For Each oDettaglio In oRitenuteOperate.Dettagli
                ' A local supplier whose operated and paid withholdings differ turns the title red
                ' and gets a debug-level line naming it.
                If oDettaglio.RitenutaOperata <> oDettaglio.RitenutaVersata Then
                    oMsgTitolo.Icona = My.Resources.Lvw_WarningRed16
                    FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.ProbabileErrore)

                    oTesto = "   - " & oDettaglio.LinkFattura.LinkAnagrafica.RagioneSociale & vbCrLf
                    oTesto &= "     Ritenuta operata " & FormattaValuta(oDettaglio.RitenutaOperata, True) & " - Ritenuta versata " & FormattaValuta(oDettaglio.RitenutaVersata, True)
                    oMsg = New CMessaggio(Nothing, oTesto, pGruppoLog)
                    LOG_AggiungiMessaggio(pLog, oMsg, eLOG_LevelOfMessage.Debug)
                End If
            Next

            ' For each remote supplier, every local detail with the same fiscal code is removed
            ' from oRitenuteOperate.Dettagli and its operated amount is added up. The difference
            ' is local minus remote. For example, remote 300 against local details of 200 and 150
            ' gives +50 and three lines tied to the local supplier. With no local match the local
            ' total is 0, the difference is −300, and no name is shown.
            For Each oFornitore As STRUCT_VerificaImportiCU770_Fornitore In oRecordCU.Dettagli
                Dim oImportoQuadroSL_Fornitore As Decimal = 0
                Dim oFornitoreBralatix As CAnagrafica

                Dim oDettagliFornitore As CPerCollection = oRitenuteOperate.GetDettagliPerFornitore(oFornitore.CF)
                If oDettagliFornitore.Count > 0 Then
                    ' The first matching detail supplies the supplier record, used only to name it
                    ' in messages and attach it as Oggetto.
                    oDettaglio = oDettagliFornitore(0)
                    oFornitoreBralatix = oDettaglio.LinkFattura.LinkAnagrafica
                Else
                    oFornitoreBralatix = Nothing
                End If

                For Each oDettaglio In oDettagliFornitore
                    oRitenuteOperate.Dettagli.Remove(oDettaglio)
                    oImportoQuadroSL_Fornitore += oDettaglio.RitenutaOperata
                Next

                ' Suppliers whose local and remote totals agree produce no message at all.
                Dim oDifferenza As Decimal = oImportoQuadroSL_Fornitore - oFornitore.ImportoRitenuteOperate
                If oDifferenza <> 0 Then
                    oMsgTitolo.Icona = My.Resources.Lvw_WarningRed16
                    FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.ProbabileErrore)

                    oTesto = "   - " & "C.F. " & oFornitore.CF & ":  - differenza " & FormattaValuta(oDifferenza, True)
                    If AssignedAndSet(oFornitoreBralatix) Then
                        oTesto &= " (" & oFornitoreBralatix.RagioneSociale & ")"
                    End If

                    oMsg = New CMessaggio(Nothing, oTesto, pGruppoLog)
                    oMsg.Oggetto = oFornitoreBralatix
                    pLog.Add(oMsg)

                    oMsg = New CMessaggio(Nothing, "   - ritenute operate comunicate al CENTRO SERVIZI ALFA: " & FormattaValuta(oFornitore.ImportoRitenuteOperate, True), pGruppoLog)
                    oMsg.Oggetto = oFornitoreBralatix
                    pLog.Add(oMsg)

                    oMsg = New CMessaggio(Nothing, "   - ritenute operate attualmente in archivio: " & FormattaValuta(oImportoQuadroSL_Fornitore, True), pGruppoLog)
                    oMsg.Oggetto = oFornitoreBralatix
                    pLog.Add(oMsg)

                End If
            Next


            ' The details left after the loop above belong to suppliers the remote data does not
            ' list. oProblema makes the heading, the result update and the red icon happen only
            ' once, before the first supplier listed.
            If oRitenuteOperate.Dettagli.Count > 0 Then
                Dim oProblema As Boolean = False

                For Each oDettaglio In oRitenuteOperate.Dettagli
                    If oDettaglio.RitenutaOperata <> 0 Or oDettaglio.RitenutaVersata <> 0 Then
                        'non conteggio i fornitore che sono completamente condonati
                        If Not oProblema Then
                            oTesto = "Importi NON comunicati al CENTRO SERVIZI ALFA, queste CU sono ancora da spedire?"
                            oMsg = New CMessaggio(Nothing, oTesto, pGruppoLog)
                            LOG_AggiungiMessaggio(pLog, oMsg, eLOG_LevelOfMessage.Debug)

                            FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.ProbabileErrore)

                            oMsgTitolo.Icona = My.Resources.Lvw_WarningRed16
                            oProblema = True
                        End If
                        oTesto = " - " & oDettaglio.LinkFattura.LinkAnagrafica.RagioneSociale & vbCrLf
                        oTesto &= "   Ritenuta operata " & FormattaValuta(oDettaglio.RitenutaOperata, True) & " - Ritenuta versata " & FormattaValuta(oDettaglio.RitenutaVersata, True)
                        oMsg = New CMessaggio(Nothing, oTesto, pGruppoLog)
                        LOG_AggiungiMessaggio(pLog, oMsg, eLOG_LevelOfMessage.Debug)
                    End If
                Next
            End If

        End If

        oMsg = New CMessaggio(Nothing, " ", pGruppoLog)
        LOG_AggiungiMessaggio(pLog, oMsg, , StringSplitOptions.None)
        Return oRet
    End Function

    ''' <summary>
    ''' The signer of this model is the condominium's designated 770 representative.
    ''' </summary>
    Overrides Function GetFirmatario() As CAmministratore
        Return LinkCondominio.LinkRappresentanteFiscale770
    End Function

    ''' <summary>
    ''' Looks up the main condominium service registered as "770" and returns its entry for this
    ''' condominium. The credit parameter group comes from that entry's type.
    ''' </summary>
    Overrides Function GetServizio() As CGestoreServizi_Fiscale_Condominio
        Return MainGestoreServizi.GetServizioPrincipale_Condominiale("770").GetServizioCondominio(Me.LinkCondominio)
    End Function

    ''' <summary>
    ''' Collects the paid-withholding details for pAnnoFiscale and this condominium that are flagged
    ''' as excess payments and have a non-zero amount. GetImportoVersamentiInEccessoDaDB sums their
    ''' Importo.
    ''' </summary>
    Function GetVersamentiInEccessoDaDB(ByVal pAnnoFiscale As Integer) As CPerCollection
        Dim oRet As New CPerCollection(GetType(CRitenutePagate_Dettaglio))
        Dim oRitenutePagate As New CRitenutePagate

        oRitenutePagate.AnnoFiscale = pAnnoFiscale
        oRitenutePagate.Condomini.AggiungiNuovo(Me.LinkCondominio)
        For Each oDett As CRitenutePagate_Dettaglio In oRitenutePagate.Dettagli
            If oDett.VersamentoInEccesso AndAlso oDett.Importo <> 0 Then
                oRet.AggiungiNuovo(oDett)
            End If
        Next
        Return oRet
    End Function

    ''' <summary>
    ''' Sums the amount compensated on F24 tax lines with code 1628 for this condominium and
    ''' reference year pAnnoFiscale. The filters join each line to its tax-code catalog entry and to
    ''' its F24 header. pSoloConfermati limits the result to F24 marked "S" as confirmed. The sum
    ''' goes through FormattaValuta with the model's currency decimals before being returned as
    ''' Decimal.
    ''' </summary>
    Function GetCreditoUsatoInF24DaDB_1628(ByVal pAnnoFiscale As Integer, ByVal pSoloConfermati As Boolean) As Decimal
        Dim oCreditiCompensati As New CPerCollection(True, Me, MainDB)

        Call oCreditiCompensati.CaricaElementi(GetType(CF24_Erario_Dettaglio))
        Call oCreditiCompensati.ListaCondizioni.AggiungiFiltro("", "Anno_Riferimento", " = ", pAnnoFiscale)
        Call oCreditiCompensati.ListaCondizioni.AggiungiFiltro("", "Id_Codice_Tributo", " = ", "Catalogo.Id", "")
        Call oCreditiCompensati.ListaCondizioni.AggiungiFiltro("", "Id_F24", " = ", "F24.Id", "")
        Call oCreditiCompensati.ListaCondizioni.AggiungiFiltro("Catalogo", "Valore", " = ", MainDB.SqlString("1628"))
        Call oCreditiCompensati.ListaCondizioni.AggiungiFiltro("F24", "Id_Condominio", " = ", Me.LinkCondominio.Id)
        If pSoloConfermati Then
            Call oCreditiCompensati.ListaCondizioni.AggiungiFiltro("F24", "Confermato", " = ", MainDB.SqlString("S"))
        End If
        Call oCreditiCompensati.Carica()

        Dim oC As CF24_Erario_Dettaglio
        Dim oCreditoUtilizzato As Decimal = 0

        For Each oC In oCreditiCompensati
            oCreditoUtilizzato += oC.ImportoCompensato
        Next

        Return FormattaValuta(oCreditoUtilizzato, DecimaliValuta)
    End Function

    Function GetImportoVersamentiInEccessoDaDB(ByVal pAnnoFiscale As Integer, ByVal pDecimaliValuta As Integer) As Decimal
        Dim oVersamenti As CPerCollection = GetVersamentiInEccessoDaDB(pAnnoFiscale)

        Return FormattaValuta(oVersamenti.SommaDiCampo("Importo"), pDecimaliValuta)
    End Function

    ''' <summary>
    ''' Same query as GetCreditoUsatoInF24DaDB_1628 but for code 6782, with the decimals supplied by
    ''' the caller. InizializzaModello runs this one for the year before AnnoFiscale, and the 1628
    ''' query for AnnoFiscale itself.
    ''' </summary>
    Function GetCreditoUsatoInF24DaDB_6782(ByVal pAnnoFiscale As Integer, ByVal pSoloConfermati As Boolean, ByVal pDecimaliValuta As Integer) As Decimal
        Dim oCreditiCompensati As New CPerCollection(True, Me, MainDB)

        Call oCreditiCompensati.CaricaElementi(GetType(CF24_Erario_Dettaglio))
        Call oCreditiCompensati.ListaCondizioni.AggiungiFiltro("", "Anno_Riferimento", " = ", pAnnoFiscale)
        Call oCreditiCompensati.ListaCondizioni.AggiungiFiltro("", "Id_Codice_Tributo", " = ", "Catalogo.Id", "")
        Call oCreditiCompensati.ListaCondizioni.AggiungiFiltro("", "Id_F24", " = ", "F24.Id", "")
        Call oCreditiCompensati.ListaCondizioni.AggiungiFiltro("Catalogo", "Valore", " = ", MainDB.SqlString("6782"))
        Call oCreditiCompensati.ListaCondizioni.AggiungiFiltro("F24", "Id_Condominio", " = ", Me.LinkCondominio.Id)
        If pSoloConfermati Then
            Call oCreditiCompensati.ListaCondizioni.AggiungiFiltro("F24", "Confermato", " = ", MainDB.SqlString("S"))
        End If
        Call oCreditiCompensati.Carica()

        Dim oC As CF24_Erario_Dettaglio
        Dim oCreditoUtilizzato As Decimal = 0

        For Each oC In oCreditiCompensati
            oCreditoUtilizzato += oC.ImportoCompensato
        Next

        Return FormattaValuta(oCreditoUtilizzato, pDecimaliValuta)
    End Function

    ''' <summary>
    ''' Key prefix of the form "&lt;fiscal code&gt;-&lt;year&gt;", shared by this condominium's SX
    ''' parameters.
    ''' </summary>
    Function GetPrefissoParametri770_SX(ByVal pAnno As Integer) As String

        Return LinkCondominio.CodiceFiscale & "-" & pAnno
    End Function

    ''' <summary>
    ''' For pAnno = N this gives "&lt;fiscal code&gt;-N_CreditoDichiarazione_&lt;N-1&gt;". The key
    ''' therefore names both the year it is read in and the year before it.
    ''' </summary>
    Function GetNomeProprietàParametroCreditoDichiarazione(ByVal pAnno As Integer) As String

        Return GetPrefissoParametri770_SX(pAnno) & "_CreditoDichiarazione_" & (pAnno - 1)
    End Function

    ''' <summary>
    ''' Returns the same group string that GetParametroCreditoDichiarazione uses when it reads the
    ''' credit parameter.
    ''' </summary>
    Function GetSottogruppoParametri() As String
        Return Me.GetServizio.LinkTipo.Valore
    End Function

    Function GetParametroCreditoDichiarazione(ByVal pAnno As Integer) As CParametroSistema
        Dim oRet As CParametroSistema = GetParametroProgramma(Me.GetServizio.LinkTipo.Valore, GetNomeProprietàParametroCreditoDichiarazione(pAnno))

        Return oRet
    End Function

    ''' <summary>
    ''' Every argument defaults to 0, so an omitted one resets that credit to zero rather than
    ''' keeping it. All three values go into the single entry returned by GetTipologiaInvio.
    ''' </summary>
    Sub ImpostaCreditiCompensazioniManualmente(Optional ByVal pCreditoPrecedente As Decimal = 0, Optional ByVal pCreditoUsatoInF24_6782 As Decimal = 0, Optional pCreditoUsatoInF24_1628 As Decimal = 0)

        GetTipologiaInvio.CreditoAnnoPrecedente = pCreditoPrecedente
        GetTipologiaInvio.CreditoUsatoInF24_6782 = pCreditoUsatoInF24_6782
        GetTipologiaInvio.CreditoUsatoInF24_1628 = pCreditoUsatoInF24_1628
    End Sub

    ''' <summary>
    ''' When set, ElaboraDati skips the pre-checks, the 1628 check, the excess-payment and credit
    ''' checks, the tax drawer, the CU comparison and the unpaid-withholdings step. It still builds
    ''' ST and runs the 6782 check.
    ''' </summary>
    Property IgnoraVerificheAggiuntive As Boolean
        Get
            Return Me.getCampo("Ignora_Verifiche_Aggiuntive").GetControlValue(True)
        End Get
        Set(value As Boolean)
            Me.getCampo("Ignora_Verifiche_Aggiuntive").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Filled by ElaboraDati with the message text returned by a successful tax drawer download,
    ''' and cleared to empty whenever the drawer is enabled and checks are not skipped.
    ''' </summary>
    Property FileCassettoFiscale As String
        Get
            Return Me.getCampo("File_Cassetto_Fiscale").GetControlValue(True)
        End Get
        Set(value As String)
            Me.getCampo("File_Cassetto_Fiscale").AsString = value
        End Set
    End Property

    Property VerificaF24NonAssociati As Boolean
        Get
            Return Me.getCampo("Verifica_F24_Non_Associati").GetControlValue(True)
        End Get
        Set(value As Boolean)
            Me.getCampo("Verifica_F24_Non_Associati").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the ST rows of a new record D from DatiDaElaborare, then runs a series of checks that
    ''' write to Log and update the verification result. The base ElaboraDati runs after the
    ''' pre-checks and before record D is replaced, so anything it leaves in record D does not
    ''' survive.
    ''' </summary>
    Public Overrides Sub ElaboraDati(Optional pValidaCondominio As Boolean = True)
        Dim oD As CRitenutePagate_Dettaglio
        Dim oDettaglio As CFiscali_Modello_770_ST
        Dim I As Integer = 0
        Dim oIdCondominio As Integer = LinkCondominio.Id
        Dim oGruppoLogCondominio As String = GetGruppoLogCondominio()

        ' The pre-checks run only when there are payments to process and the additional checks are
        ' not disabled.
        If DatiDaElaborare.Count > 0 AndAlso Not IgnoraVerificheAggiuntive Then
            If Not LinkCondominio.Abilita770 Then
                Dim oMsg As New CMessaggio(My.Resources.Lvw_Warning16, "*** E' attiva l'opzione per NON includerlo nel modello C.U. / 770 ***", oGruppoLogCondominio)
                oMsg.Oggetto = LinkCondominio
                LOG_AggiungiMessaggio(Log, oMsg)

                FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Warning)
            End If
            ' A non-empty alternate intermediary fiscal code is validated. An invalid code is an
            ' error; a valid one produces an info message that the employee part will be filed
            ' under that code.
            If LinkCondominio.CodiceFiscaleAltroIntermediario770 <> "" Then

                If ValidazioneCodiceFiscale(LinkCondominio.CodiceFiscaleAltroIntermediario770) = False Then
                    Dim oTesto As String = "Il C.F. dell'intermediario che dovrà inviare la parte relativa ai dipendenti è errato: " & LinkCondominio.CodiceFiscaleAltroIntermediario770
                    Dim oMsg As New CMessaggio(My.Resources.Lvw_Errore16, oTesto, oGruppoLogCondominio)
                    oMsg.Oggetto = LinkCondominio

                    LOG_AggiungiMessaggio(Log, oMsg)
                    FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
                Else
                    Dim oTesto As String = "Questo modello 770 dovrà essere integrato dalla dichiarazione riguardante i dipendenti:" & vbCrLf
                    oTesto = oTesto & "- l'invio sarà effettuata da: C.F. " & LinkCondominio.CodiceFiscaleAltroIntermediario770
                    Dim oMsg As New CMessaggio(My.Resources.Lvw_Info16, oTesto, oGruppoLogCondominio)
                    oMsg.Oggetto = LinkCondominio

                    LOG_AggiungiMessaggio(Log, oMsg)
                End If
            End If

            ' Only an informational debug line saying that the declaring-entity fiscal code will
            ' appear in the signer data. It requires LinkInvio to be set.
            If Me.LinkInvio.DatiPresentazione IsNot Nothing Then
                If GetCampoCFEnteDichiarante() <> "" Then
                    Dim oTesto As String = "Nei dati del firmatario della sarà incluso il C.F. " & GetCampoCFEnteDichiarante() & " come ""Codice fiscale società o ente dichiarante"""
                    Dim oMsg As New CMessaggio(My.Resources.Lvw_Info16, oTesto, oGruppoLogCondominio)
                    oMsg.Oggetto = GetFirmatario.LinkAnagrafica

                    LOG_AggiungiMessaggio(Log, oMsg, eLOG_LevelOfMessage.Debug)
                End If
            End If

        End If
        Call MyBase.ElaboraDati(pValidaCondominio)

        'rimetto a posto le registrazioni
        Dim oD770 As CFiscali_Modello_770_D
        ' A new record D is attached to record B on every run, so ST is rebuilt from scratch and
        ' repeated calls do not pile up rows. From here on, the code reaches this record both as
        ' oD770 and as LinkRecordB.LinkD.
        oD770 = New CFiscali_Modello_770_D
        oD770.LinkB = Me.LinkRecordB
        LinkRecordB.LinkD = oD770

        Dim oTipoInvio As CFiscali_TipologiaInvio_770 = GetTipologiaInvio()


        'creo l'elenco delle registrazioni contabili con cui è collegato il pagamento
        For Each oD In DatiDaElaborare
            If Not EsisteRegistrazioneContabile(oD.LinkPagamento.LinkRegistrazioneContabile) Then
                Registrazioni.AggiungiNuovo(oD.LinkPagamento.LinkRegistrazioneContabile)
            End If
        Next

        ' Each payment gets one ST row. EsisteDettaglioST finds a row already tied to the payment,
        ' which AggiornaDati(False) updates; otherwise a new row is added and set up with
        ' AggiornaDati(True). The registration test repeats the loop above, so each registration
        ' is still added only once.
        For Each oD In DatiDaElaborare
            If Not EsisteRegistrazioneContabile(oD.LinkPagamento.LinkRegistrazioneContabile) Then
                Registrazioni.AggiungiNuovo(oD.LinkPagamento.LinkRegistrazioneContabile)
            End If
            oDettaglio = oD770.EsisteDettaglioST(oD.LinkPagamento)
            If Not Assigned(oDettaglio) Then
                oDettaglio = oD770.ST.AggiungiNuovo
                If oDettaglio.AggiornaDati(True, oD.LinkPagamento, oGruppoLogCondominio) Then
                Else

                End If
            Else
                oDettaglio.AggiornaDati(False, oD.LinkPagamento, oGruppoLogCondominio)
            End If
        Next

        'verifico l'esistenza di versamenti senza ritenute
        I = oD770.ST.Count - 1
        ' Walks ST backwards so that RemoveAt(I) only shifts rows already visited. A row with a
        ' payment but zero withholding passes only when the whole amount is an excess payment. For
        ' example, paid 100 with excess 100 is accepted, while paid 100 with excess 80 is an
        ' error. Non-zero interest gives a warning instead.
        While I >= 0
            oDettaglio = oD770.ST(I)
            If oDettaglio.ImportoVersato <> 0 AndAlso oDettaglio.Ritenuta = 0 Then
                Dim oMsg As CMessaggio
                Dim oTesto As String

                If oDettaglio.Interessi <> 0 Then
                    oTesto = FormattaData(oDettaglio.Data) & " - tributo " & oDettaglio.LinkCodiceTributo.Valore & " l 'importo degli interessi (" & FormattaValuta(oDettaglio.Interessi, True) & ")"
                    oTesto &= " non risulta accorpato al versamento della ritenuta"
                    oMsg = New CMessaggio(My.Resources.Lvw_Warning16, oTesto, oGruppoLogCondominio)
                    LOG_AggiungiMessaggio(Log, oMsg)

                    FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Warning)
                Else
                    If oDettaglio.ImportoVersato <> oDettaglio.VersamentoInEccesso Then
                        oTesto = FormattaData(oDettaglio.Data) & " - tributo " & oDettaglio.LinkCodiceTributo.Valore & ": l'importo versato (" & FormattaValuta(oDettaglio.ImportoVersato, True) & ")"
                        oTesto &= " risulta diverso dall'importo della ritenuta operata (" & FormattaValuta(oDettaglio.Ritenuta, True) & ")"
                        oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, oGruppoLogCondominio)
                        LOG_AggiungiMessaggio(Log, oMsg)

                        FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
                    End If
                End If
            End If
            ' Rows with nothing paid are dropped. Rows with a negative paid amount stay in ST and
            ' are logged as errors.
            If oDettaglio.ImportoVersato = 0 Then
                LinkRecordB.LinkD.ST.RemoveAt(I)
            ElseIf oDettaglio.ImportoVersato < 0 Then
                Dim oMsg As CMessaggio
                Dim oTesto As String

                oMsg = New CMessaggio(My.Resources.Lvw_Errore16, "", oGruppoLogCondominio)
                oTesto = FormattaData(oDettaglio.Data) & " - tributo " & oDettaglio.LinkCodiceTributo.Valore & ": importo versato negativo (" & FormattaValuta(oDettaglio.ImportoVersato, True) & ")"
                oMsg.Testo = oTesto
                LOG_AggiungiMessaggio(Log, oMsg)

                FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
            End If
            I -= 1
        End While

        ' Credit used under code 6782 may not exceed the previous year's credit; for example,
        ' using 500 against a credit of 300 is an error. This check runs even when
        ' IgnoraVerificheAggiuntive is set.
        If oTipoInvio.CreditoUsatoInF24_6782 > oTipoInvio.CreditoAnnoPrecedente Then
            Dim oMsg As CMessaggio
            Dim oTesto As String

            oTesto = "Sono state usate compensazioni (codice 6782) per " & FormattaValuta(oTipoInvio.CreditoUsatoInF24_6782, True)
            oTesto &= " ma il credito dell'anno precedente era di " & FormattaValuta(oTipoInvio.CreditoAnnoPrecedente, True) & vbCrLf
            oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, GetGruppoLogCondominio)
            LOG_AggiungiMessaggio(Log, oMsg)

            FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
        End If

        If Not IgnoraVerificheAggiuntive Then
            ' Credit used under code 1628 may not exceed this fiscal year's excess payments, both
            ' values taken from the single invio type entry.
            If oTipoInvio.CreditoUsatoInF24_1628 > oTipoInvio.VersamentiInEccesso Then
                Dim oMsg As CMessaggio
                Dim oTesto As String

                oTesto = "Sono state usate compensazioni (codice 1628) per " & FormattaValuta(oTipoInvio.CreditoUsatoInF24_1628, True)
                oTesto &= " ma i versamenti in eccesso relativi all'anno fiscale " & AnnoFiscale & " sono stati di " & FormattaValuta(oTipoInvio.VersamentiInEccesso, True) & vbCrLf
                oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, GetGruppoLogCondominio)
                LOG_AggiungiMessaggio(Log, oMsg)

                FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
            End If
        End If

        ' Sorts by Calc_Posizione compared as text, character by character rather than
        ' numerically. A single row needs no sort.
        If oD770.ST.Count > 1 Then
            Dim oComparer As New CPerElementItemComparer("Calc_Posizione", SortOrder.Ascending, eCPerElementCompareType.Testo)

            oD770.ST.Sort(oComparer)
        End If

        ' Merges neighbouring rows with equal IdentificativoRaggruppamento, walking down from the
        ' last row. Each row is folded into the one before it and then removed, so a run of equal
        ' rows ends up as its first row. For example, A, A, B becomes A, B at index 1. Equal keys
        ' that are not adjacent after the sort stay separate.
        If MainFiscali_ImpostazioniGlobali().Mod770_AccorpaST Then
            Dim oST As CFiscali_Modello_770_ST
            Dim oDettaglioPredecente As CFiscali_Modello_770_ST

            'accorpo i ST che hanno la stessa descrizione
            I = LinkRecordB.LinkD.ST.Count - 1
            While I >= 1
                oST = LinkRecordB.LinkD.ST(I)
                oDettaglioPredecente = LinkRecordB.LinkD.ST(I - 1)
                If oST.IdentificativoRaggruppamento = oDettaglioPredecente.IdentificativoRaggruppamento Then
                    LinkRecordB.AccorpaST(oST, oDettaglioPredecente)
                    LinkRecordB.LinkD.ST.RemoveAt(I)
                End If
                I -= 1
            End While
        End If

        ' Both totals come back as formatted text and are converted into Decimal here. The
        ' comparison catches excess payments that did not reach ST after building, pruning and
        ' merging.
        Dim oImportoVersamentiInEscesso_DatiElaborare As Decimal
        Dim oImportoVersamentiInEscesso_QuadroST As Decimal

        If Not IgnoraVerificheAggiuntive Then
            oImportoVersamentiInEscesso_DatiElaborare = GetImportoVersamentiInEccessoDaDatiDaElaborare()
            oImportoVersamentiInEscesso_QuadroST = GetImportoVersamentiInEccessoDaST()
            If oImportoVersamentiInEscesso_DatiElaborare <> oImportoVersamentiInEscesso_QuadroST Then
                Dim oTesto As String

                oTesto = "L'importo dei versamenti in eccesso presenti in archivio (" & FormattaValuta(oImportoVersamentiInEscesso_DatiElaborare, True) & ") non corrisponde all'importo dei versamenti in"
                oTesto &= " eccesso inseriti nel quadro ST (" & FormattaValuta(oImportoVersamentiInEscesso_QuadroST, True) & ")"
                Dim oMsg As New CMessaggio(My.Resources.Lvw_WarningRed16, oTesto, GetGruppoLogCondominio)
                LOG_AggiungiMessaggio(Log, oMsg)

                FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.ProbabileErrore)
            End If

            ' The refund credit and the credit to compensate both come from the invio type entry.
            ' A negative value is an error, a positive one is reported as info, and zero is
            ' silent. These two update the model's own RisultatoVerificaDati; InizializzaRecordB
            ' sets LinkRecordB.LinkModello to Me, so for a model set up that way this is the same
            ' result as elsewhere.
            Dim oCreditoSuPiuAnni As Decimal
            oCreditoSuPiuAnni = oTipoInvio.CreditoChiestoComeRimborso
            If oCreditoSuPiuAnni < 0 Then
                Dim oMsg As New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile dichiarare il credito di cui si chiede il rimborso (importo negativo " & FormattaValuta(oCreditoSuPiuAnni, True) & ")", GetGruppoLogCondominio)
                LOG_AggiungiMessaggio(Log, oMsg)

                FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
            ElseIf oCreditoSuPiuAnni > 0 Then
                Dim oTesto As String = "*** Credito di cui si chiede il rimborso: " & FormattaValuta(oCreditoSuPiuAnni, True) & " ***"
                Dim oMsg As New CMessaggio(My.Resources.Lvw_Info16, oTesto, GetGruppoLogCondominio)
                LOG_AggiungiMessaggio(Log, oMsg)
            End If
            Dim oCreditoDaPortareInCompensazione As Decimal
            oCreditoDaPortareInCompensazione = oTipoInvio.GetTotaleCreditoDaCompensare
            If oCreditoDaPortareInCompensazione < 0 Then
                Dim oMsg As New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile dichiarare il credito da compensare (importo negativo " & FormattaValuta(oCreditoDaPortareInCompensazione, True) & ")", GetGruppoLogCondominio)
                LOG_AggiungiMessaggio(Log, oMsg)

                FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
            ElseIf oCreditoDaPortareInCompensazione > 0 Then
                Dim oTesto As String = "*** Credito che sarà portato in compensazione: " & FormattaValuta(oCreditoDaPortareInCompensazione, True) & " ***"
                Dim oMsg As New CMessaggio(My.Resources.Lvw_Info16, oTesto, GetGruppoLogCondominio)
                LOG_AggiungiMessaggio(Log, oMsg)
            End If
        End If


        ' Reset on every run so an earlier failure does not carry over. It is set again only when
        ' the download itself fails.
        ErroreCassettoFiscale = False
        If Not IgnoraVerificheAggiuntive Then
            If MainFiscali_ImpostazioniGlobali.AbilitaCassettoFiscale Then
                FileCassettoFiscale = ""
                Dim oCassettoFiscale As New CFiscali_Cassetto
                oCassettoFiscale.LinkCondominio = LinkCondominio
                If oCassettoFiscale.IsServizioUsabile(True, oGruppoLogCondominio) Then
                    Dim oMessaggio As String

                    oMessaggio = ""
                    ' The download covers the start of the fiscal year through the end of the
                    ' following year. On success, the outcome of VerificaCassetto (called with
                    ' Warning) is merged into the result and the returned message text is stored.
                    ' The drawer's own log is copied into Log whether or not the service was
                    ' usable.
                    If oCassettoFiscale.Download(True, oGruppoLogCondominio, CDate("01/01/" & AnnoFiscale), CDate("31/12/" & AnnoFiscale + 1), "", oMessaggio) Then
                        FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, oCassettoFiscale.VerificaCassetto(Me, True, oGruppoLogCondominio, eFiscali_RisultatoVerificaDati.Warning))
                        FileCassettoFiscale = oMessaggio
                    Else
                        ErroreCassettoFiscale = True
                    End If
                End If
                LOG_CopiaInAltroLog(oCassettoFiscale.Log, Log)
            End If

            ' When the service sends files, the remote CU comparison runs if it is enabled and
            ' this workstation may use the CU service; otherwise a warning is logged. Without file
            ' sending, only CAF archives get the local check of operated withholdings against ST.
            ' Both run before unpaid withholdings are added to ST.
            If GetServizio.InvioFile Then
                If MainFiscali_ImpostazioniGlobali.AbilitaConfronto_CU_770 Then
                    If MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, "CU", False, False, LinkCondominio, False, "", False, False) Then
                        If Not VerificaImporti_CU_770(Log, oGruppoLogCondominio) Then
                            'errore
                        Else
                            'ho caricato i dati del CU senza problemi
                        End If
                    Else
                        Dim oMsg As New CMessaggio(My.Resources.Lvw_Warning16, "Confronto CU/770 non attivo o non disponibile", GetGruppoLogCondominio)
                        LOG_AggiungiMessaggio(Log, oMsg)
                    End If
                End If
            Else
                If MainFiscali_ImpostazioniGlobali.AbilitaConfronto_CU_770 AndAlso MainInstaller.AnagraficaStudio.IsArchivioCAF Then
                    VerificaRitenuteVersateConRitenuteOperate(Log, oGruppoLogCondominio)
                End If
            End If

            'verifico se il condominio presenta ritenute operate che devono ancora essere versate, visto che devo inserirle nel quardo ST!!!!!!!!!
            Dim oRitenuteOperateNonVersate As New List(Of CFiscali_Modello_770_ST)
            Dim oImportoRO_Non_Versate As Decimal = 0
            Dim oSegnoMeno As Boolean = False

            ' Withholdings of this fiscal year that were operated but not yet paid, excluding
            ' registrations flagged MoraF24 or InteresseF24, go into ST as dateless rows, one per
            ' tax code and month. EsisteDettaglioST_RitenutaOperataMaNonVersata finds a row
            ' already created here so later amounts add to it. These rows are appended after
            ' sorting and merging, so they sit at the end of ST.
            Dim oCondominio As New CRitenuteDaVersare
            oCondominio.LinkCondominio = LinkCondominio
            For Each oRitenuta As CRitenutaDaVersare In oCondominio.Ritenute
                If Not oRitenuta.LinkRegistrazioneRA.MoraF24 And Not oRitenuta.LinkRegistrazioneRA.InteresseF24 Then
                    If oRitenuta.AnnoRiferimento = AnnoFiscale Then
                        Dim oRitenutaST As CFiscali_Modello_770_ST
                        oRitenutaST = EsisteDettaglioST_RitenutaOperataMaNonVersata(oRitenuta)
                        If oRitenutaST Is Nothing Then
                            oRitenutaST = New CFiscali_Modello_770_ST
                            oRitenutaST.Anno = oRitenuta.AnnoRiferimento
                            oRitenutaST.Mese = oRitenuta.MeseRiferimento
                            oRitenutaST.LinkCodiceTributo = oRitenuta.GetCatalogoCodiceTributo
                            LinkRecordB.LinkD.ST.AggiungiNuovo(oRitenutaST)
                            oRitenuteOperateNonVersate.Add(oRitenutaST)
                        End If
                        ' Remembers that any single amount was negative, even if the total ends up
                        ' positive.
                        If oRitenuta.RitenutaDaVersare < 0 Then oSegnoMeno = True
                        oRitenutaST.Ritenuta += oRitenuta.RitenutaDaVersare
                        oImportoRO_Non_Versate += oRitenuta.RitenutaDaVersare
                    End If
                End If
            Next
            If oRitenuteOperateNonVersate.Count > 0 Then
                Dim oTesto As String = "Presenza di ritenute operate ma non ancora versate (" & FormattaValuta(oImportoRO_Non_Versate, DecimaliValuta) & ") : "
                Dim oMsg As CMessaggio
                oTesto &= "saranno inserite nel quadro ST"
                oMsg = New CMessaggio(My.Resources.Lvw_Warning16, oTesto, GetGruppoLogCondominio)
                ' A positive total is only a warning; zero or negative is an error. For example,
                ' +100 and −100 on two rows total 0 and give Errore.
                If oImportoRO_Non_Versate > 0 Then
                    FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Warning)
                Else
                    FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
                End If
                LOG_AggiungiMessaggio(Log, oMsg, eLOG_LevelOfMessage.Debug)

                If oSegnoMeno Then
                    oTesto = "Presenza di valori negativi, verificare che la R.A. a rendiconto non sia superiore alla R.A. presente in fattura."

                    oMsg = New CMessaggio(My.Resources.Lvw_Warning16, oTesto, GetGruppoLogCondominio)
                    LOG_AggiungiMessaggio(Log, oMsg, eLOG_LevelOfMessage.Debug)
                    FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.ProbabileErrore)

                End If
                ' The hint is built from the current menu captions, so it matches whatever the
                ' user interface shows.
                oTesto = "N.B. Per visualizzare i dettagli di queste ritenute: ""menu " & MainController.MainForm.mnuFiscali.Text & " - "
                oTesto &= MainController.MainForm.mnuF24.Text & " - " & MainController.MainForm.mnuRitenuteDaVersare.Text & """"
                oMsg = New CMessaggio(My.Resources.Lvw_Warning16, oTesto, GetGruppoLogCondominio)
                LOG_AggiungiMessaggio(Log, oMsg)
            End If

            Dim oRitenuta_Non_Versata As CFiscali_Modello_770_ST
            ' Lists each unpaid row, with negative rows flagged as errors. A row with no tax code
            ' is reported again as a separate error after its own line.
            For Each oRitenuta_Non_Versata In oRitenuteOperateNonVersate
                Dim oTesto As String
                oTesto = "Codice tributo " & oRitenuta_Non_Versata.LinkCodiceTributo.Valore & " - mese " & oRitenuta_Non_Versata.Mese
                oTesto &= " - ritenuta operata ma non ancora versata:  " & FormattaValuta(oRitenuta_Non_Versata.Ritenuta, DecimaliValuta)

                Dim oMsg As New CMessaggio(Nothing, oTesto, GetGruppoLogCondominio)

                If oRitenuta_Non_Versata.Ritenuta < 0 Then
                    oMsg.Icona = My.Resources.Lvw_Errore16
                    FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
                End If
                LOG_AggiungiMessaggio(Log, oMsg)

                If Not AssignedAndSet(oRitenuta_Non_Versata.LinkCodiceTributo) Then
                    oTesto = "Codice tributo non indicato"
                    oMsg = New CMessaggio(My.Resources.Lvw_Errore16, oTesto, GetGruppoLogCondominio)
                    FISCALI_AggiornaRisultatoVerificaDati(LinkRecordB.LinkModello.RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
                    LOG_AggiungiMessaggio(Log, oMsg)
                End If
            Next


        End If

    End Sub

    ''' <summary>
    ''' Finds the first ST row with no date whose tax-code Id and month match the withholding, or
    ''' returns Nothing. Only dateless rows qualify, which includes the rows ElaboraDati creates for
    ''' unpaid withholdings.
    ''' </summary>
    Public Function EsisteDettaglioST_RitenutaOperataMaNonVersata(ByRef pRitenutaDaVersare As CRitenutaDaVersare) As CFiscali_Modello_770_ST
        Dim oRet As CFiscali_Modello_770_ST = Nothing
        Dim oDettaglio As CFiscali_Modello_770_ST

        For Each oDettaglio In LinkRecordB.LinkD.ST
            If oDettaglio.Data = Nothing AndAlso oDettaglio.LinkCodiceTributo.Id = pRitenutaDaVersare.GetCatalogoCodiceTributo.Id AndAlso oDettaglio.Mese = pRitenutaDaVersare.MeseRiferimento Then
                oRet = oDettaglio : Exit For
            End If
        Next

        Return oRet
    End Function

    ''' <summary>
    ''' The invio this model belongs to, reached through the Id_Invio field. CreaTestoSX and the
    ''' pre-checks of ElaboraDati depend on it.
    ''' </summary>
    Property LinkInvio As CFiscali_Invio_770
        Get
            Return Me.getCampo("Id_Invio").LinkedElement
        End Get
        Set(value As CFiscali_Invio_770)
            Me.getCampo("Id_Invio").LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Record B, reached through the Id_RecordB field registered in the constructor. Most methods
    ''' reach record D and ST through it, so InizializzaRecordB must have run first.
    ''' </summary>
    Property LinkRecordB As CFiscali_Modello_770_B
        Get
            Return Me.getCampo("Id_RecordB").LinkedElement
        End Get
        Set(value As CFiscali_Modello_770_B)
            Me.getCampo("Id_RecordB").LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Gives the model a fresh record B that points back to this model, so code holding only record
    ''' B can reach the model's verification result.
    ''' </summary>
    Sub InizializzaRecordB()
        LinkRecordB = New CFiscali_Modello_770_B
        LinkRecordB.LinkModello = Me
    End Sub

    ''' <summary>
    ''' Setup before ElaboraDati. It stores the payments, creates record B and adds an invio type
    ''' entry. It then fills that entry with: the excess payments from the payments, the stored
    ''' previous credit, the 6782 credit used for AnnoFiscale − 1, and the 1628 credit used for
    ''' AnnoFiscale, both counting confirmed F24 only. Calling it again adds another entry, but
    ''' GetTipologiaInvio keeps returning the first one.
    ''' </summary>
    Public Overrides Sub InizializzaModello(ByRef pDatiDaElaborare As CPerCollection, ByRef pInvioStandard As CCatalogo)

        Me.DatiDaElaborare = pDatiDaElaborare
        Me.InizializzaRecordB()
        InizializzaTipologieInvii(pInvioStandard)
        Dim oCreditoPrecedente As Decimal = GetParametroCreditoDichiarazione(AnnoFiscale).ValoreNumerico
        GetTipologiaInvio.VersamentiInEccesso = GetImportoVersamentiInEccessoDaDatiDaElaborare()
        ImpostaCreditiCompensazioniManualmente(oCreditoPrecedente, GetCreditoUsatoInF24DaDB_6782(AnnoFiscale - 1, True, DecimaliValuta), GetCreditoUsatoInF24DaDB_1628(AnnoFiscale, True))
    End Sub

    ''' <summary>
    ''' The deadline is a fixed day in the year after the fiscal year, moved off non-working days by
    ''' DATA_TrovaNonFestiva. One early fiscal year has its own fixed deadline, and later years use
    ''' a later day. GetAnnoPerCompensazioni depends on this value.
    ''' </summary>
    Public Overrides Function ProponiDataScadenzaModello() As Date
        Dim oRet As Date

        If AnnoFiscale = 2014 Then
            oRet = CDate("31/07/2015")
        ElseIf AnnoFiscale >= 2017 Then
            oRet = DATA_TrovaNonFestiva(CDate("31/10/" & AnnoFiscale + 1), True)
        Else
            oRet = DATA_TrovaNonFestiva(CDate("31/07/" & AnnoFiscale + 1), True)
        End If
        Return oRet
    End Function

    ''' <summary>
    ''' Empty means record D has no ST rows. After ElaboraDati, a model with only zero-amount
    ''' payments and no unpaid withholdings counts as empty.
    ''' </summary>
    Public Overrides Function IsEmpty()
        Return LinkRecordB.LinkD.ST.Count = 0
    End Function

    ''' <summary>
    ''' Maps the invio type's catalog value to its one-character code: ordinary gives a blank,
    ''' substitutive "S", cancellation "A", and anything else a blank. Under a debugger, the Stop at
    ''' entry halts on every call.
    ''' </summary>
    Public Overrides Function GetCodiceTipoInvio(ByRef pTipoInvio As CCatalogo) As String

        If MainController.IsDebugging Then Stop
        Select Case pTipoInvio.Valore
            Case eFiscali_TipologiaInvio.Ordinaria
                GetCodiceTipoInvio = " "
            Case eFiscali_TipologiaInvio.Sostitutiva
                GetCodiceTipoInvio = "S"
            Case eFiscali_TipologiaInvio.Annullamento
                GetCodiceTipoInvio = "A"
            Case Else
                If MainController.IsDebugging Then Stop
                GetCodiceTipoInvio = " "
        End Select
    End Function

    ''' <summary>
    ''' Appends a new entry on every call without clearing the existing ones.
    ''' </summary>
    Public Overrides Sub InizializzaTipologieInvii(ByRef pInvioStandard As CCatalogo)

        Call TipologieInvii.AggiungiNuovo(New CFiscali_TipologiaInvio_770 With {.LinkTipo = pInvioStandard})
    End Sub

    ''' <summary>
    ''' Writes record B first; if its text is empty, the whole result is empty. Record D follows in
    ''' pages of up to 12 ST rows each, and each page's text is appended.
    ''' </summary>
    Public Overrides Function CreaTesto(ByRef pGruppoLog As String) As String
        Dim oTesto As String
        Dim oTestoRecordD As String
        Dim oMsg As CMessaggio

        oTesto = ""
        oTesto = LinkRecordB.CreaTesto(pGruppoLog)
        If oTesto <> "" Then
            Dim I As Integer
            ' For example, 25 rows give Int(24/12)+1 = 3 pages. With 0 rows, Int(−1/12) is −1, so
            ' the count is 0 and is raised to 1.
            Dim oRighe As Integer = Int((LinkRecordB.LinkD.ST.Count - 1) / 12) + 1
            If oRighe = 0 Then oRighe = 1

            ' NumeroRecordD is restarted and then summed from the count each page reports. An
            ' empty page logs an error, marks the result and returns "" without keeping the text
            ' built so far.
            LinkRecordB.NumeroRecordD = 0
            For I = 1 To oRighe
                Dim oNumeroRecordD = 0
                oTestoRecordD = LinkRecordB.LinkD.CreaTesto(I, oNumeroRecordD, GetGruppoLogCondominio)
                If oTestoRecordD = "" Then
                    oMsg = New CMessaggio(My.Resources.Lvw_Errore16, LinkCondominio.Nome & ": Errore creazione record ST", GetGruppoLogCondominio)
                    LOG_AggiungiMessaggio(Log, oMsg)
                    FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
                    CreaTesto = "" : Exit Function
                Else
                    oTesto = Txt_ConcatenaStringa(oTesto, oTestoRecordD, "")

                    'riporto al condominio il numero di record D
                    LinkRecordB.NumeroRecordD = LinkRecordB.NumeroRecordD + oNumeroRecordD
                End If
            Next
        End If

        CreaTesto = oTesto
    End Function

End Class
