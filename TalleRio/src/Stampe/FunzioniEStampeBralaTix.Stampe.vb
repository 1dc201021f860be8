Imports CrystalDecisions.CrystalReports.Engine

''' <summary>
''' Funzioni di stampa sui report: parametri, riquadri, firme degli amministratori e righe delle
''' schede lavoro.
''' </summary>
Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>
    ''' Imposta il valore del parametro pNome del report; con pSubReport, il parametro è quello del
    ''' sottoreport.
    ''' </summary>
    Public Sub CR_AggiornaParametro(pReport As ReportDocument, pNome As String, pValore As Object, Optional pSubReport As ReportDocument = Nothing)
        If pSubReport IsNot Nothing Then
            pReport.SetParameterValue(pNome, pValore, pSubReport.Name)
        Else
            pReport.SetParameterValue(pNome, pValore)
        End If
    End Sub

    ''' <summary>
    ''' Mostra o nasconde i riquadri il cui nome inizia per pPrefisso (tutti con ""), con colore di
    ''' sfondo (Nothing lo lascia com'è) e ombreggiatura; anche nei sottoreport.
    ''' </summary>
    Public Sub CR_AggiornaBoxObject(ByRef pReport As ReportDocument, pPrefisso As String, pMostra As Boolean, pColoreSfondo As Object, pOmbreggiatura As Boolean)
        For Each lSezione As Section In pReport.ReportDefinition.Sections
            For Each lOggetto As ReportObject In lSezione.ReportObjects
                If lOggetto.Kind = CrystalDecisions.Shared.ReportObjectKind.BoxObject Then
                    If pPrefisso = "" OrElse lOggetto.Name.StartsWith(pPrefisso, StringComparison.CurrentCultureIgnoreCase) Then
                        Dim lBox As BoxObject = CType(lOggetto, BoxObject)
                        If pColoreSfondo IsNot Nothing Then
                            lBox.FillColor = CType(pColoreSfondo, Color)
                            lBox.Border.BackgroundColor = CType(pColoreSfondo, Color)
                        End If
                        lBox.Border.HasDropShadow = pOmbreggiatura
                        lBox.ObjectFormat.EnableSuppress = Not pMostra
                    End If
                End If
            Next
        Next

        If Not pReport.IsSubreport Then
            For Each lSub As ReportDocument In pReport.Subreports
                CR_AggiornaBoxObject(lSub, pPrefisso, pMostra, pColoreSfondo, pOmbreggiatura)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Le immagini delle firme degli amministratori (tabella "immagini" del sottoreport della
    ''' firma), una per amministratore, collegate dall'Id dell'amministratore. Senza immagine della
    ''' dimensione chiesta: con pUsaAltraDimensioneSeManca si prova con le altre, con
    ''' pIncludiSenzaFirma si aggiunge comunque la riga (senza immagine). Con pRidimensiona e
    ''' larghezza e altezza maggiori di 0 l'immagine viene portata a quella dimensione (pixel).
    ''' </summary>
    Public Function CR_ImpostaFirme(pAmministratori As List(Of CAmministratore), pDimensione As eDimensioneFirmaAmministratore,
                                    pIncludiSenzaFirma As Boolean, pUsaAltraDimensioneSeManca As Boolean, pRidimensiona As Boolean,
                                    pLarghezza As Integer, pAltezza As Integer) As List(Of CCR_Immagine)
        Dim lRet As New List(Of CCR_Immagine)
        Dim lConv As New ImageConverter

        If pAmministratori Is Nothing Then Return lRet
        For Each lAmm As CAmministratore In pAmministratori
            If Not AssignedAndSet(lAmm) Then Continue For

            Dim lImg As Image = lAmm.GetImmagineFirma(pDimensione)
            If lImg Is Nothing AndAlso pUsaAltraDimensioneSeManca Then
                For Each lDim As eDimensioneFirmaAmministratore In [Enum].GetValues(GetType(eDimensioneFirmaAmministratore))
                    If lDim <> pDimensione Then lImg = lAmm.GetImmagineFirma(lDim)
                    If lImg IsNot Nothing Then Exit For
                Next
            End If
            If lImg Is Nothing AndAlso Not pIncludiSenzaFirma Then Continue For

            Dim lRiga As New CCR_Immagine
            lRiga.IdPerCollegamento = lAmm.Id
            If lImg IsNot Nothing Then
                If pRidimensiona AndAlso pLarghezza > 0 AndAlso pAltezza > 0 Then
                    lImg = New Bitmap(lImg, New Size(pLarghezza, pAltezza))
                End If
                lRiga.Immagine = CType(lConv.ConvertTo(lImg, GetType(Byte())), Byte())
            End If
            lRet.Add(lRiga)
        Next
        Return lRet
    End Function

    ''' <summary>
    ''' Aggiunge le righe di una copia della scheda lavoro: la scheda (colSchede), i suoi incarichi
    ''' (colIncarichi, Id2 = Id1 della scheda) e i loro interventi (colInterventi, Id2 = Id1
    ''' dell'incarico). Una copia dedicata a un fornitore riporta solo i suoi incarichi. Il
    ''' destinatario della copia è scritto nell'intestazione per i file personali.
    ''' </summary>
    Public Sub CR_ElaboraSchedaLavoro(ByRef pOpzioniStampa As COpzioniStampa, pScheda As CSchedaLavoro, pDestinatario As CAnagrafica,
                                      pDedicataA As eSchedaLavoro_DedicataA, colSchede As List(Of CCR_Item1), colIncarichi As List(Of CCR_Item2),
                                      colInterventi As List(Of CCR_Item3))
        Dim lScheda As New CCR_Item1
        Dim lCondominio As CCondominio = pScheda.LinkCondominio

        lScheda.Id1 = colSchede.Count + 1
        lScheda.Id2 = pScheda.Id
        lScheda.Data1 = pScheda.Data
        If AssignedAndSet(lCondominio) Then
            lScheda.Intero1 = lCondominio.Id
            lScheda.Testo1 = lCondominio.CreaDescrizioneBreve()
        End If
        If AssignedAndSet(pScheda.LinkTipo) Then lScheda.Testo2 = pScheda.LinkTipo.Descrizione
        If AssignedAndSet(pScheda.LinkPriorita) Then lScheda.Testo3 = pScheda.LinkPriorita.Descrizione
        lScheda.Testo4 = pScheda.Descrizione
        lScheda.Testo5 = pScheda.Note
        If AssignedAndSet(pScheda.LinkSegnalatore) Then lScheda.Testo6 = pScheda.LinkSegnalatore.RagioneSociale
        If AssignedAndSet(pScheda.LinkEsito) Then lScheda.Testo7 = pScheda.LinkEsito.Descrizione
        If AssignedAndSet(pDestinatario) Then lScheda.Testo8 = pDestinatario.RagioneSociale
        Select Case pDedicataA
            Case eSchedaLavoro_DedicataA.Segnalatore
                lScheda.Testo9 = "Copia per il segnalatore"
            Case eSchedaLavoro_DedicataA.Fornitore
                lScheda.Testo9 = "Copia per il fornitore"
            Case Else
                lScheda.Testo9 = ""
        End Select
        If pScheda.DataChiusura <> Date.MinValue Then lScheda.Testo10 = FormattaData(pScheda.DataChiusura, eTipoFormatoData.eTFD_Italiano)
        lScheda.Intero2 = CInt(pDedicataA)
        lScheda.IntestazionePostSang = CR_CreaIntestazioneDocumentoMuldialogo(pDestinatario, lCondominio, Nothing, Nothing, Nothing, True, pScheda)
        lScheda.PosizioneC1 = lScheda.Testo1 & "_" & FormattaData(pScheda.Data, eTipoFormatoData.eTFD_AnnoMeseGiornoNoSimboli) & "_" & pScheda.Id.ToString("0000000000") & "_" & lScheda.Id1.ToString("0000000000")
        colSchede.Add(lScheda)

        For Each lIncarico As CSchedaLavoro_Incarico In pScheda.Incarichi
            If pDedicataA = eSchedaLavoro_DedicataA.Fornitore AndAlso AssignedAndSet(pDestinatario) Then
                If Not AssignedAndSet(lIncarico.LinkFornitore) OrElse lIncarico.LinkFornitore.Id <> pDestinatario.Id Then Continue For
            End If
            Dim lInc As New CCR_Item2
            lInc.Id1 = colIncarichi.Count + 1
            lInc.Id2 = lScheda.Id1
            If AssignedAndSet(lIncarico.LinkFornitore) Then lInc.Testo1 = lIncarico.LinkFornitore.RagioneSociale
            lInc.Testo2 = lIncarico.Descrizione
            lInc.Testo3 = lIncarico.Note
            If AssignedAndSet(lIncarico.LinkEsito) Then lInc.Testo4 = lIncarico.LinkEsito.Descrizione
            lInc.Data1 = lIncarico.DataIncarico
            lInc.Data2 = lIncarico.DataCompletamentoPrevisto
            If lIncarico.DataCompletamento <> Date.MinValue Then lInc.Testo5 = FormattaData(lIncarico.DataCompletamento, eTipoFormatoData.eTFD_Italiano)
            lInc.PosizioneC1 = lScheda.PosizioneC1 & "_" & lInc.Id1.ToString("0000000000")
            colIncarichi.Add(lInc)

            For Each lIntervento As CSchedaLavoro_Intervento In lIncarico.Interventi
                Dim lInt As New CCR_Item3
                lInt.Id1 = colInterventi.Count + 1
                lInt.Id2 = lInc.Id1
                lInt.Data1 = lIntervento.Data
                lInt.Data2 = lIntervento.Ora
                If AssignedAndSet(lIntervento.LinkUI) Then lInt.Testo1 = lIntervento.LinkUI.CreaDescrizioneBreve()
                lInt.Testo2 = lIntervento.Descrizione
                lInt.PosizioneC1 = lInc.PosizioneC1 & "_" & FormattaData(lIntervento.Data, eTipoFormatoData.eTFD_AnnoMeseGiornoNoSimboli) & "_" & lInt.Id1.ToString("0000000000")
                colInterventi.Add(lInt)
            Next
        Next
    End Sub

    ''' <summary>Limita l'elenco dei modelli (CModelloStampa) ai moduli di stampa: tipo di impaginazione del catalogo "TipiImpaginazione".</summary>
    Public Sub AssegnaFiltroModelliModuli(pModelli As CPerCollection)
        pModelli.ListaCondizioni.AggiungiFiltro("Catalogo", "Id", " = ", "ModelloModuli.Id_Tipo_Impaginazione", "", True, " AND ", "", "FiltroCatalogo")
        pModelli.ListaCondizioni.AggiungiFiltro("Catalogo", "SysUtils", " is ", "null", "", True, " AND ", "", "FiltroTipoModello")
    End Sub

    ''' <summary>Limita l'elenco dei modelli (CModelloStampa) ai modelli di testo: tipo di impaginazione del catalogo "TipiImpaginazioneTesto".</summary>
    Public Sub AssegnaFiltroModelliTesto(pModelli As CPerCollection)
        pModelli.ListaCondizioni.AggiungiFiltro("Catalogo", "Id", " = ", "ModelloModuli.Id_Tipo_Impaginazione", "", True, " AND ", "", "FiltroCatalogo")
        pModelli.ListaCondizioni.AggiungiFiltro("Catalogo", "SysUtils", " = ", "'Testo'", "", True, " AND ", "", "FiltroTipoModello")
    End Sub

    ''' <summary>
    ''' Il modello di stampa del tipo pTipo da usare: quello di nome pNome se c'è, altrimenti l'unico
    ''' del tipo, altrimenti quello scelto dall'utente tra i modelli del tipo. Nothing se non ce ne sono
    ''' (l'utente viene avvisato) o se l'utente annulla.
    ''' </summary>
    Public Function MODELLI_STAMPA_ChiediModello(pTipo As CCatalogo, pNome As String) As CModelloStampa
        If Not AssignedAndSet(pTipo) Then Return Nothing
        Dim lModelli As New CPerCollection(True, Nothing, MainDB)
        lModelli.CaricaElementi(GetType(CModelloStampa), "Modelli di stampa", False, TipoCaricamentoFigli.Delegato)
        lModelli.ListaCondizioni.AggiungiFiltro("", "Id_Tipo_Impaginazione", " = ", pTipo.Id)
        lModelli.ListaOrdinamenti.Add("Nome_Modello")
        lModelli.Carica()

        For Each lModello As CModelloStampa In lModelli
            If String.Equals(lModello.Nome, pNome, StringComparison.OrdinalIgnoreCase) Then Return lModello
        Next
        If lModelli.Count = 0 Then
            MSMsgBox("Nessun modello di stampa """ & pTipo.Descrizione & """ presente.", Nothing, MsgBoxStyle.Exclamation, Nothing)
            Return Nothing
        End If
        If lModelli.Count = 1 Then Return CType(lModelli(0), CModelloStampa)

        Dim lFrm As New frmChiediConCombo
        Return TryCast(lFrm.Mostra("MODELLO DI STAMPA", pTipo.Descrizione, "Selezionare il modello di testo da usare", lModelli, Nothing, "Nome_Modello"), CModelloStampa)
    End Function

End Module
