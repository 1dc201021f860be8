' Builds the data sources for two Crystal Reports documents, the studio invoice and the work
' sheet, and keeps collections of CDiritto rights consistent. The report routines turn domain
' objects into generic CCR_Item lists, link child rows to parent rows through shared Id fields,
' and bind each list to a named report table. They then bind the subreport tables and apply the
' print options last. The rights routines share one convention: an object id of -1 marks an "all"
' right, 0 marks a null right, and any other id marks one specific object.
' DIRITTI_AggiungiNuovoDiritto keeps a rule that an "all" or null right never coexists with
' specific rights of the same type. The other add and assign routines go through it.
Imports TalleRio.FunzioniGlobali
Imports TBCrystalReport
Imports CrystalDecisions.CrystalReports.Engine

Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>
    ''' Builds one CCR_Item1 per invoice, one CCR_Item2 per detail line (Id2 = invoice id), and one
    ''' recipient row per invoice (Id2 = invoice id). It also builds one header per distinct
    ''' administrator. Returns True only when the PDF export or the viewer call completes. Any
    ''' exception is reported and yields False.
    ''' </summary>
    Public Function CR_CreaReportFatturaStudio(ByRef pOpzioniStampa As COpzioniStampa, ByRef pReport As rptFatturaStudio, ByRef pFatture As CPerCollection, _
                                               Optional pFile As String = "", Optional ByRef pLog As List(Of CMessaggio) = Nothing, Optional pGruppoLog As String = "") As Boolean
        Dim s As String
        Dim colFatture As New List(Of CCR_Item1)
        Dim colDettagli As New List(Of CCR_Item2)
        Dim colIntestatari As New List(Of CCR_Anagrafica)
        Dim item As CCR_Item1
        Dim det As CCR_Item2
        Dim intestatario As CCR_Anagrafica
        Dim colIntestazioni As New List(Of CCR_Item1)
        Dim anag As CAnagrafica
        Dim segno As Integer
        Dim contatore As Integer
        Dim msg As CMessaggio
        ' Both options are read as strings with a default of "False" and converted with CBool, so
        ' a stored value that is not a boolean string makes CBool throw before any row is built.
        Dim ripetiDatiStudio As Boolean = CBool(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_RipetiDatiStudio", True, CStr(False), True).ValoreStringa)
        Dim noteCreditoNegative As Boolean = CBool(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_NoteCreditoNegative", True, CStr(False), True).ValoreStringa)
        Dim aliquote As List(Of CEFATT_AliquotaIVA)

        contatore = 0
        For Each f As CFatturaStudio In pFatture
            contatore += 1
            ' Headers are looked up by administrator id, so several invoices of the same
            ' administrator share one header row in the subreport.
            If CR_EsisteIntestazione(colIntestazioni, f.LinkAmministratore.Id, eCR_TipoIntestazione.NonDefinita) Is Nothing Then
                colIntestazioni.Add(CR_InizializzaIntestazione(pOpzioniStampa, Nothing, f.LinkAmministratore, Nothing, False, Nothing))
            End If

            intestatario = CR_CreaDettaglioAnagraficaV1(f.LinkAnagrafica, eTipoIndirizzo.eTI_Residenza, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' Example: title "Condominio" with company name "Condominio Aurora" gets an empty
            ' title, so the word is not printed twice. A title of "Condominio" with any other name
            ' is kept.
            If intestatario.Titolo.ToLower() = "condominio" AndAlso intestatario.RagioneSociale.ToLower().StartsWith("condominio") Then
                intestatario.Titolo = ""
            End If
            intestatario.Id2 = f.Id
            intestatario.Testo1 = f.LinkAnagrafica.StringaPIVA_CF(True, False, True, True)
            colIntestatari.Add(intestatario)

            ' The sign is -1 only for a credit note when p_NoteCreditoNegative is False. In that
            ' case an Imponibile of 100 is printed as -100, and with the option True it stays 100.
            ' Ordinary invoices always use 1.
            segno = CInt(IIf(FATTURA_IsNotaCredito(f.LinkTipoFattura) AndAlso Not noteCreditoNegative, -1, 1))

            item = New CCR_Item1
            ' Key formed from administrator name, date as year-month-day without separators, short
            ' description and customer name. The separator-free date makes string order follow
            ' chronological order among invoices of the same administrator.
            item.PosizioneC1 = f.LinkAmministratore.LinkAnagrafica.RagioneSociale & FormattaData(f.Data, eTipoFormatoData.eTFD_AnnoMeseGiornoNoSimboli) & f.SysDescrizioneBreve & f.LinkAnagrafica.RagioneSociale
            item.Testo16 = f.LinkTipoFattura.DescrizioneBreve & " n." & f.NumeroConSigla & " - " & FormattaData(f.Data, eTipoFormatoData.eTFD_Italiano) & " - " & f.LinkAnagrafica.RagioneSociale
            item.Id1 = f.Id
            item.Id2 = f.LinkAmministratore.Id
            item.Data1 = f.Data
            item.Testo1 = f.LinkTipoFattura.Descrizione
            ' CalcolaNumeroFattura fills s by reference. s is then reused as a scratch buffer for
            ' the split-payment suffix, the bank line and the studio address.
            f.CalcolaNumeroFattura(s)
            item.Testo2 = s
            item.Testo3 = f.Annotazioni
            If FunzioniFrameWorkMS.AssignedAndSet(f.LinkAmministratore.LinkAnagrafica.LinkRegimeFiscale) Then
                item.Testo4 = "Regime fiscale: " & f.LinkAmministratore.LinkAnagrafica.LinkRegimeFiscale.DescrizioneBreve & " - " & f.LinkAmministratore.LinkAnagrafica.LinkRegimeFiscale.Descrizione
            End If
            ' Every amount from Importo1 to Importo7 takes the sign, but Importo8, the stamp duty,
            ' is copied unchanged.
            item.Importo1 = CDec(f.ImportoNonImponibile * segno)
            item.Importo2 = CDec(f.Imponibile * segno)
            item.Importo3 = CDec(f.IVA * segno)
            item.Importo4 = CDec(f.RitenutaAcconto * segno)
            item.Importo5 = CDec(f.RitenutaPrevidenziale * segno)
            item.Importo6 = CDec(f.Totale * segno)
            item.Importo7 = CDec(f.Netto * segno)
            item.Importo8 = f.ImportoBollo
            ' Booleano1 compares the type code with "NC" directly, independently of
            ' FATTURA_IsNotaCredito and of the sign option.
            item.Booleano1 = (f.LinkTipoFattura.Valore = "NC")

            For Each dettaglio As CFatturaStudio_Dettaglio In f.Dettagli
                det = New CCR_Item2
                det.Id2 = dettaglio.LinkFattura.Id
                det.PosizioneN1 = dettaglio.getCampo("Posizione").AsInteger
                det.Testo1 = dettaglio.Descrizione
                det.Double1 = dettaglio.PercentualeIVA
                det.Importo1 = CDec(dettaglio.Importo * segno)
                colDettagli.Add(det)
            Next

            aliquote = f.GetAliquoteIVA()
            ' The headings are set only when at least one VAT rate exists. The loop below appends
            ' one line per rate under each heading, so Testo5 to Testo8 form parallel columns. Two
            ' rates give a heading plus two lines in each field. Percentages are formatted with
            ' two decimals.
            If aliquote.Count > 0 Then
                item.Testo9 = "Dati di riepilogo per aliquota IVA e natura"
                item.Testo5 = "Aliquota"
                item.Testo6 = "Natura"
                item.Testo7 = "Imponibile"
                item.Testo8 = "Imposta"
            End If
            For Each aliquota As CEFATT_AliquotaIVA In aliquote
                item.Testo5 = Txt_ConcatenaStringa(item.Testo5, FormattaNumero(aliquota.Aliquota, 2, True, True, ",") & "%", vbCrLf, True)
                s = CStr(IIf(aliquota.SplitPayment, " (Split Payment)", ""))
                item.Testo6 = Txt_ConcatenaStringa(item.Testo6, aliquota.Natura_Codice & s, vbCrLf, True)
                item.Testo7 = Txt_ConcatenaStringa(item.Testo7, FormattaValuta(aliquota.ImponibileImporto, False, 0, " "), vbCrLf, True)
                item.Testo8 = Txt_ConcatenaStringa(item.Testo8, FormattaValuta(aliquota.Imposta, False, 0, " "), vbCrLf, True)
            Next

            ' Bank data is printed only when an administrator account is linked, and due dates are
            ' listed only inside this branch. Testo10 first holds the bank line plus IBAN. It is
            ' overwritten with the bank line, a payment heading and the dates when the invoice has
            ' due dates.
            If FunzioniFrameWorkMS.AssignedAndSet(f.LinkContoAmministratore) Then
                f.LinkContoAmministratore.LinkConto.CalcolaBancaFiliale(s)
                s = s & " IBAN " & f.LinkContoAmministratore.LinkConto.IBAN
                item.Testo10 = s
                If f.Scadenze.Count > 0 Then
                    s &= vbCrLf
                    ' The payment type description is used as the heading when one is linked.
                    ' Otherwise the fixed word "Scadenze" is used.
                    If FunzioniFrameWorkMS.AssignedAndSet(f.LinkTipoPagamento) Then
                        s &= f.LinkTipoPagamento.Descrizione
                    Else
                        s &= "Scadenze"
                    End If
                    s &= ": "
                    Dim elencoScadenze As String = ""
                    For Each scadenza As CFatturaStudio_Scadenza In f.Scadenze
                        ' Each due date is appended to Testo10 after the bank line and the heading,
                        ' separated by " - ".
                        elencoScadenze = Txt_ConcatenaStringa(elencoScadenze, CStr(scadenza.Data) & " " & FormattaValuta(CDec(scadenza.Importo), True, 0, " "), " - ", False)
                    Next
                    item.Testo10 = s & elencoScadenze
                End If
            End If

            ' When p_RipetiDatiStudio is set, each invoice carries the administrator's data.
            ' Testo11 gets the company name, since s was just emptied. Testo12 gets the residence
            ' address followed by the VAT or tax code line.
            If ripetiDatiStudio Then
                anag = f.LinkAmministratore.LinkAnagrafica
                s = ""
                item.Testo11 = Txt_ConcatenaStringa(s, anag.RagioneSociale, vbCrLf, False)
                s = CType(anag.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Residenza), CIndirizzo).StringaIndirizzo(True, False, False)
                s = Txt_ConcatenaStringa(s, anag.StringaPIVA_CF(True, False, True, True), vbCrLf, False)
                item.Testo12 = s
            End If

            colFatture.Add(item)
        Next

        ' These table names must match the tables defined in rptFatturaStudio. The data sources
        ' are bound before ApplicaAlReport and before any export or display.
        pReport.Database.Tables("fattura").SetDataSource(colFatture)
        pReport.Database.Tables("dettagli").SetDataSource(colDettagli)
        pReport.Database.Tables("intestataa").SetDataSource(colIntestatari)
        pReport.OpenSubreport("rptIntestazione.rpt").Database.Tables("intestazioni").SetDataSource(colIntestazioni)
        pOpzioniStampa.ApplicaAlReport(pReport, eLingua.Italiano)

        Try
            ' An empty pFile sends the report to the viewer form. Otherwise an existing file at
            ' that path is deleted before the PDF is written.
            If pFile <> "" Then
                If My.Computer.FileSystem.FileExists(pFile) Then
                    My.Computer.FileSystem.DeleteFile(pFile)
                End If
                pReport.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, pFile)
            Else
                Dim viewer As New frmCRViewer
                viewer.MostraReport(pReport, pOpzioniStampa)
            End If
            Return True
        Catch ex As Exception
            ' The message is the file path followed by the exception text on a new line. It goes
            ' to pLog with a warning icon when a log is supplied, otherwise to a critical message
            ' box.
            s = pFile
            s = Txt_ConcatenaStringa(s, ex.Message, vbCrLf, False)
            If pLog IsNot Nothing Then
                msg = New CMessaggio(My.Resources.Lvw_Warning16, s, pGruppoLog, "", False)
                LOG_AggiungiMessaggio(pLog, msg, 255, StringSplitOptions.RemoveEmptyEntries, -1)
            Else
                MSMsgBox(s, Nothing, MsgBoxStyle.Critical, Nothing)
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The first header and the first signature come from the studio itself, then each work sheet
    ''' adds its condominium's header once and its fiscal representative once.
    ''' CR_ElaboraSchedaLavoro may be called several times per sheet, once per recipient copy,
    ''' appending to the same three lists.
    ''' </summary>
    Public Sub CR_CreaReportSchedaLavoro(ByRef pOpzioniStampa As COpzioniStampa, ByRef pReport As rptSchedaLavoro, ByRef pColSchede As CPerCollection)
        Dim colSchede As New List(Of CCR_Item1)
        Dim colIncarichi As New List(Of CCR_Item2)
        Dim colInterventi As New List(Of CCR_Item3)
        Dim colAmministratori As New List(Of CAmministratore)
        Dim colIntestazioni As New List(Of CCR_Item1)
        ' Both options default to True, so without stored values a sheet produces a copy for its
        ' reporter and one for each assignment's supplier.
        Dim perSegnalatore As Boolean = CBool(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_FilePersonali_Segnalatore", True, CStr(True), True).ValoreStringa)
        Dim perFornitori As Boolean = CBool(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_FilePersonali_Fornitori", True, CStr(True), True).ValoreStringa)
        Dim filePersonali As Boolean = perFornitori OrElse perSegnalatore
        Dim elaborata As Boolean
        Dim colFirme As List(Of CCR_Immagine)

        colIntestazioni.Add(CR_InizializzaIntestazione(pOpzioniStampa, Nothing, Nothing, MainInstaller().AnagraficaStudio, False, Nothing))
        colAmministratori.Add(MainInstaller().AnagraficaStudio.GetAmministratorePrincipale())

        For Each scheda As CSchedaLavoro In pColSchede
            If Not colAmministratori.Contains(scheda.LinkCondominio.LinkRappresentanteFiscale) Then
                colAmministratori.Add(scheda.LinkCondominio.LinkRappresentanteFiscale)
            End If
            If FunzioniFrameWorkMS.AssignedAndSet(scheda.LinkCondominio) AndAlso CR_EsisteIntestazione(colIntestazioni, scheda.LinkCondominio.Id, eCR_TipoIntestazione.Condominio) Is Nothing Then
                colIntestazioni.Add(CR_InizializzaIntestazione(pOpzioniStampa, scheda.LinkCondominio, Nothing, Nothing, False, Nothing))
            End If
            If filePersonali Then
                ' elaborata records whether any personal copy was produced. Example: perFornitori
                ' with two assignments gives two Fornitore copies. A sheet with no reporter and no
                ' assignments still gets one generic copy, so no sheet is left out.
                elaborata = False
                If perSegnalatore AndAlso FunzioniFrameWorkMS.AssignedAndSet(scheda.LinkSegnalatore) Then
                    elaborata = True
                    CR_ElaboraSchedaLavoro(pOpzioniStampa, scheda, scheda.LinkSegnalatore, eSchedaLavoro_DedicataA.Segnalatore, colSchede, colIncarichi, colInterventi)
                End If
                If perFornitori Then
                    For Each incarico As CSchedaLavoro_Incarico In scheda.Incarichi
                        elaborata = True
                        CR_ElaboraSchedaLavoro(pOpzioniStampa, scheda, incarico.LinkFornitore, eSchedaLavoro_DedicataA.Fornitore, colSchede, colIncarichi, colInterventi)
                    Next
                End If
                If Not elaborata Then
                    CR_ElaboraSchedaLavoro(pOpzioniStampa, scheda, Nothing, eSchedaLavoro_DedicataA.NonDefinito, colSchede, colIncarichi, colInterventi)
                End If
            Else
                CR_ElaboraSchedaLavoro(pOpzioniStampa, scheda, Nothing, eSchedaLavoro_DedicataA.NonDefinito, colSchede, colIncarichi, colInterventi)
            End If
        Next

        ' An empty list is replaced by one blank item, so each of the three tables receives at
        ' least one row even when nothing was selected.
        If colSchede.Count = 0 Then
            colSchede.Add(New CCR_Item1)
        End If
        pReport.Database.Tables("schede").SetDataSource(colSchede)
        If colIncarichi.Count = 0 Then
            colIncarichi.Add(New CCR_Item2)
        End If
        pReport.Database.Tables("incarichi").SetDataSource(colIncarichi)
        If colInterventi.Count = 0 Then
            colInterventi.Add(New CCR_Item3)
        End If
        pReport.Database.Tables("interventi").SetDataSource(colInterventi)

        ' Signatures are built in the large size for every collected administrator, the studio's
        ' main administrator first, and bound to the signature subreport.
        colFirme = CR_ImpostaFirme(colAmministratori, eDimensioneFirmaAmministratore.Grande, False, False, False, 0, 0)
        pReport.OpenSubreport("rptSR_FirmaAmministratore.rpt").Database.Tables("immagini").SetDataSource(colFirme)
        pReport.OpenSubreport("rptIntestazione.rpt").Database.Tables("intestazioni").SetDataSource(colIntestazioni)
        pOpzioniStampa.ApplicaAlReport(pReport, eLingua.Italiano)
    End Sub

#Region " Gruppo diritti "

    ''' <summary>
    ''' Text returned by DIRITTI_CalcolaDescrizione for an empty rights collection unless the caller
    ''' asks to ignore that case.
    ''' </summary>
    Public Const DESCRIZIONE_DIRITTI_NULLI As String = "< !! nessun diritto di visione!!>"

    ''' <summary>
    ''' With no rights the result is this constant or "", and with one right it is that right's own
    ''' text. With several rights, each eTipoDiritto value is examined in enum order. One right of a
    ''' type gives its own text, several Ruoli give their texts joined by ", ", and several of any
    ''' other type give the count and the type name. The parts are joined by " + ", e.g. "3
    ''' Condomini + " followed by a single right's text.
    ''' </summary>
    Public Function DIRITTI_CalcolaDescrizione(pDiritti As CPerCollection, pIgnoraDirittiNulli As Boolean) As String
        Dim ret As String
        Dim descr As String

        ret = ""
        If pDiritti.Count() = 0 Then
            If Not pIgnoraDirittiNulli Then
                ret = DESCRIZIONE_DIRITTI_NULLI
            End If
        ElseIf pDiritti.Count() = 1 Then
            CType(pDiritti(0), CDiritto).CalcolaDiritto(ret)
        Else
            For Each miotipo As eTipoDiritto In [Enum].GetValues(GetType(eTipoDiritto))
                Dim d As CPerCollection
                ' Null and "all" rights are included here, so they count towards the per-type
                ' totals.
                d = DIRITTI_GetOggettiPerTipo(pDiritti, miotipo, True, True, 0)
                descr = ""
                If d.Count() = 1 Then
                    CType(d(0), CDiritto).CalcolaDiritto(descr)
                ElseIf d.Count() > 1 Then
                    If miotipo = eTipoDiritto.Ruoli Then
                        Dim s As String
                        For Each item As CDiritto In d
                            item.CalcolaDiritto(s)
                            descr = Txt_ConcatenaStringa(descr, s, ", ", False)
                        Next
                    Else
                        descr = d.Count() & " " & Enum_GetNomeItem(GetType(eTipoDiritto), CInt(miotipo), False, " ", False)
                    End If
                End If
                ret = Txt_ConcatenaStringa(ret, descr, " + ", False)
            Next
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Null and "all" rights are excluded from the lookup, so the linked object is returned only
    ''' when exactly one specific right of the type exists. Otherwise, on request and when an "all"
    ''' right exists, an unsaved placeholder object labelled for "all" is returned. In every other
    ''' case the result is Nothing.
    ''' </summary>
    Public Function DIRITTI_GetOggettoPerTipo(ByRef pDiritti As CPerCollection, pTipo As eTipoDiritto, Optional pGeneraOggettoConDatiSpeciali As Boolean = False) As CPerElement
        Dim obj As CPerCollection = DIRITTI_GetOggettiPerTipo(pDiritti, pTipo, False, False, 0)
        Dim descr As String = ""

        If obj.Count() = 1 Then
            Return CType(obj(0), CDiritto).LinkOggetto
        Else
            If pGeneraOggettoConDatiSpeciali AndAlso
                DIRITTI_GetDiritto(pDiritti, pTipo, "-1") IsNot Nothing Then
                Select Case pTipo
                    ' The placeholder's name reflects which other "all" rights exist. It is
                    ' "Condomino" for an "all" Ruoli right, "Fornitore" for an "all"
                    ' Categorie_fornitori right, and both joined by "/" when both apply. It is
                    ' empty when neither applies.
                    Case eTipoDiritto.Anagrafiche
                        Dim a As New CAnagrafica
                        If DIRITTI_GetDiritto(pDiritti, eTipoDiritto.Ruoli, "-1") IsNot Nothing Then
                            descr = Txt_ConcatenaStringa(descr, "Condomino", ", ", False)
                        End If
                        If DIRITTI_GetDiritto(pDiritti, eTipoDiritto.Categorie_fornitori, "-1") IsNot Nothing Then
                            descr = Txt_ConcatenaStringa(descr, "Fornitore", "/", False)
                        End If
                        a.RagioneSociale = descr
                        Return a
                    Case eTipoDiritto.Categorie_fornitori
                        Return New CCatalogo
                    Case eTipoDiritto.Condomini
                        Dim c As New CCondominio
                        ' The "Tutti" labels are filled in only when the studio is not IsTarica.
                        ' Otherwise the placeholder is returned with empty fields.
                        If Not MainInstaller().AnagraficaStudio.IsTarica Then
                            c.Codice = "Tutti"
                            c.Nome = "Tutti i condomini"
                        End If
                        Return c
                    Case eTipoDiritto.Esercizi
                        Dim e As New CEsercizio
                        If Not MainInstaller().AnagraficaStudio.IsTarica Then
                            e.Nome = "Tutti"
                            e.NomeEsteso = "Tutti gli esercizi"
                        End If
                        Return e
                    Case eTipoDiritto.Ruoli
                        Return New CCatalogo
                    ' An unexpected type breaks into the debugger only while debugging, then falls
                    ' through to return Nothing.
                    Case Else
                        If MainController.IsDebugging() Then
                            System.Diagnostics.Debugger.Break()
                        End If
                End Select
            End If
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds a new collection from the valid rights of pTipo. A right with id 0 is dropped when
    ''' pIncludiDirittiNulli is False, and one with id -1 is dropped when pIncludiDirittiTutti is
    ''' False. A non-zero pIdOggetto keeps only that id. Example: ids 5, -1 and 0 with (False,
    ''' False, 0) leave only 5.
    ''' </summary>
    Public Function DIRITTI_GetOggettiPerTipo(ByRef pDiritti As CPerCollection, pTipo As eTipoDiritto, Optional pIncludiDirittiNulli As Boolean = True, Optional pIncludiDirittiTutti As Boolean = True, Optional pIdOggetto As Integer = 0) As CPerCollection
        Dim ret As New CPerCollection(True, Nothing, MainDB())
        ret.CaricaElementi(GetType(CDiritto), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)
        For Each d As CDiritto In pDiritti.Validi(True)
            If d.TipoOggetto = pTipo Then
                If pIncludiDirittiNulli OrElse d.IdOggetto <> 0 Then
                    If pIncludiDirittiTutti OrElse d.IdOggetto <> -1 Then
                        If pIdOggetto = 0 OrElse d.IdOggetto = pIdOggetto Then
                            ret.AggiungiNuovo(d, -1, Nothing, True, Nothing, True)
                        End If
                    End If
                End If
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Each default right is cloned into a fresh CDiritto, and only the clones are passed on, so
    ''' pDirittiDefaultDaAssegnare itself is never added to the target collection.
    ''' </summary>
    Public Sub DIRITTI_AssegnaDirittiDaDefault(ByRef pOggetto As CPerElement, ByRef pDirittiDaAggiornare As CPerCollection, pDirittiDefaultDaAssegnare As CPerCollection, _
                                              Optional pSovrascrivi As Boolean = True)
        Dim colDefault As New CPerCollection(True, Nothing, MainDB())
        colDefault.CaricaElementi(GetType(CDiritto), "", False, TipoCaricamentoFigli.Delegato, Nothing, 0, True, True)

        For Each old As CDiritto In pDirittiDefaultDaAssegnare
            Dim d As New CDiritto
            old.Clona(False, d, "", True, False, False, Nothing)

            colDefault.AggiungiNuovo(d, -1, Nothing, True, Nothing, True)
        Next

        DIRITTI_AssegnaDiritti(pOggetto, pDirittiDaAggiornare, colDefault, pSovrascrivi)
    End Sub

    ''' <summary>
    ''' Nothing is done when pDirittiDaAssegnare is Nothing. With pSovrascrivi, the selection is
    ''' cleared and existing rights are removed outright for a VirtualDB owner, or invalidated
    ''' otherwise. Each new right goes through DIRITTI_AggiungiNuovoDiritto without sorting, which
    ''' skips duplicates and keeps the "all"/null rule. The collection is sorted once at the end.
    ''' </summary>
    Public Sub DIRITTI_AssegnaDiritti(ByRef pOggetto As CPerElement, ByRef pDirittiDestinazione As CPerCollection, pDirittiDaAssegnare As CPerCollection, _
                                      Optional pSovrascrivi As Boolean = True)
        If pDirittiDaAssegnare IsNot Nothing Then
            If pSovrascrivi Then
                pDirittiDestinazione.Selezionati.Clear()
                If CBool(pOggetto.VirtualDB) Then
                    pDirittiDestinazione.Clear()
                Else
                    pDirittiDestinazione.InvalidaTutti(METHOD_GetRiferimento(System.Reflection.MethodBase.GetCurrentMethod()))
                End If
            End If
            For Each d As CDiritto In pDirittiDaAssegnare
                DIRITTI_AggiungiNuovoDiritto(pDirittiDestinazione, d, False)
            Next
            ' Only an unmodified owner is switched to psModifica. Owners already in another state
            ' keep it.
            If pOggetto.State = PerState.psNoModificato Then
                pOggetto.SetState(PerState.psModifica)
            End If
            DIRITTI_Ordina(pDirittiDestinazione)
        End If
    End Sub

    ''' <summary>
    ''' The placeholder object gets id -1, which marks this as an "all" right. Adding it invalidates
    ''' every other valid right of the same type.
    ''' </summary>
    Public Sub DIRITTI_AggiungiDirittoTutti(ByRef pPadre As CPerElement, ByRef pDiritti As CPerCollection, pTipo As eTipoDiritto)
        Dim oggetto As CPerElement
        oggetto = DIRITTI_IstanziaOggetto(pTipo)
        oggetto.SetId(-1)
        Dim d As New CDiritto
        d.InizializzaDirittoDaOggetto(oggetto, pPadre)
        DIRITTI_AggiungiNuovoDiritto(pDiritti, d, False)
    End Sub

    ''' <summary>
    ''' Unlike DIRITTI_AggiungiDirittoTutti, no id is set, so the right uses whatever id
    ''' DIRITTI_IstanziaOggetto leaves on the new object.
    ''' </summary>
    Public Sub DIRITTI_AggiungiDirittoNessuno(ByRef pPadre As CPerElement, ByRef pDiritti As CPerCollection, pTipo As eTipoDiritto)
        Dim oggetto As CPerElement
        oggetto = DIRITTI_IstanziaOggetto(pTipo)
        Dim d As New CDiritto
        d.InizializzaDirittoDaOggetto(oggetto, pPadre)
        DIRITTI_AggiungiNuovoDiritto(pDiritti, d, False)
    End Sub

    ''' <summary>
    ''' A missing collection or right stops the method, breaking into the debugger only while
    ''' debugging. A right whose type and object id are already present is ignored. Exceptions, such
    ''' as a right without LinkOggetto, are written to the log and not rethrown.
    ''' </summary>
    Public Sub DIRITTI_AggiungiNuovoDiritto(ByRef pDirittiDaAggiornare As CPerCollection, pDiritto As CDiritto, Optional pRiordina As Boolean = True)
        If pDirittiDaAggiornare Is Nothing Then
            If MainController.IsDebugging() Then
                System.Diagnostics.Debugger.Break()
            End If
            Exit Sub
        End If
        If pDiritto Is Nothing Then
            If MainController.IsDebugging() Then
                System.Diagnostics.Debugger.Break()
            End If
            Exit Sub
        End If

        Try
            If pDiritto.TipoOggetto = 0 AndAlso MainController.IsDebugging() Then
                System.Diagnostics.Debugger.Break()
            End If

            If DIRITTI_GetDiritto(pDirittiDaAggiornare, pDiritto.TipoOggetto, pDiritto.LinkOggetto.Id) Is Nothing Then
                ' An "all" (-1) or null (0) right invalidates every valid right of its type. A
                ' specific right invalidates only the "all" and null rights, keeping other
                ' specific ones. Example: Condomini 5 and 7, then adding -1, leaves only -1;
                ' adding 9 afterwards leaves only 9.
                If pDiritto.LinkOggetto.Id = -1 Or pDiritto.LinkOggetto.Id = 0 Then
                    Dim d As CDiritto
                    Dim allDiriti As CPerCollection = DIRITTI_GetOggettiPerTipo(pDirittiDaAggiornare, pDiritto.TipoOggetto, True, True, 0)
                    For Each d In allDiriti.Validi(True)
                        pDirittiDaAggiornare.Invalida(d)
                    Next
                Else
                    Dim d As CDiritto
                    d = DIRITTI_GetDiritto(pDirittiDaAggiornare, pDiritto.TipoOggetto, -1)
                    If d IsNot Nothing Then
                        pDirittiDaAggiornare.Invalida(d)
                    End If
                    d = DIRITTI_GetDiritto(pDirittiDaAggiornare, pDiritto.TipoOggetto, 0)
                    If d IsNot Nothing Then
                        pDirittiDaAggiornare.Invalida(d)
                    End If
                End If
                pDirittiDaAggiornare.AggiungiNuovo(pDiritto, -1, Nothing, True, Nothing, True)
                ' Callers adding many rights pass False and sort once afterwards.
                If pRiordina Then
                    DIRITTI_Ordina(pDirittiDaAggiornare)
                End If
            End If
        Catch ex As Exception
            MainController.ScriviLog(TipoLog.Errore, "DIRITTI_AggiungiNuovoDiritto", "Errore imprevisto", "", ex)
        End Try
    End Sub

#End Region

End Module
