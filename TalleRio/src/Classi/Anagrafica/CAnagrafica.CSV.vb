' Importazione di un nominativo da una riga di un file CSV (le altre parti di CAnagrafica sono in
' CAnagrafica.vb).
Partial Public Class CAnagrafica

    ''' <summary>
    ''' Legge in questo nominativo la riga pRiga (campi separati da pSeparatore, colonne date da
    ''' pAssociazioni). Se in archivio c'è già un nominativo con lo stesso codice fiscale (o, senza,
    ''' la stessa partita IVA) questo ne prende i dati e viene aggiornato; altrimenti è nuovo e riceve
    ''' il tag di importazione pCodiceImportazione. I valori vuoti del file non cancellano quelli
    ''' presenti. Indirizzo (completato da pGestoreImportazione), recapiti e IBAN vengono aggiunti se non
    ''' ci sono già; con pInterpretaRecapiti una colonna di recapiti può contenerne più d'uno (separati
    ''' da virgola, punto e virgola o barra) e i telefoni che iniziano per 3 sono cellulari. Avvisi ed
    ''' errori vanno in pLog (gruppo pGruppoLog). False se la riga non ha codice fiscale, partita IVA
    ''' né nominativo o se il nominativo esistente non si legge.
    ''' </summary>
    Public Function CSV_Importa(ByRef pGestoreImportazione As CGestoreImportaDati, ByVal pCodiceImportazione As String, ByVal pRiga As String,
                                ByVal pAssociazioni As List(Of CCSV_AssociaCampo), ByVal pSeparatore As String, ByRef pLog As List(Of CMessaggio),
                                ByVal pInterpretaRecapiti As Boolean, ByVal pGruppoLog As String) As Boolean
        Dim vDati() As String = pRiga.Split(pSeparatore)
        Dim vCF As String = CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_CodiceFiscale, pAssociazioni, vDati).ToUpperInvariant
        Dim vPIva As String = CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_PiVa, pAssociazioni, vDati)
        Dim vCognome As String = CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_Cognome, pAssociazioni, vDati)
        Dim vNome As String = CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_Nome, pAssociazioni, vDati)
        Dim vRagSoc As String = CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_RagioneSociale, pAssociazioni, vDati)
        Dim vValore As String
        Dim vEsistente As DataTable = Nothing

        If vRagSoc = "" Then vRagSoc = Trim(vCognome & " " & vNome)
        If vCF & vPIva & vRagSoc = "" Then Return False
        If pLog Is Nothing Then pLog = New List(Of CMessaggio)

        ' Il nominativo già in archivio, cercato per codice fiscale e poi per partita IVA.
        If vCF <> "" Then vEsistente = MainDB.CaricaTabella("SELECT * FROM " & NomeTabella & " WHERE Upper(CF) = @p0 ORDER BY id", vCF)
        If (vEsistente Is Nothing OrElse vEsistente.Rows.Count = 0) AndAlso vPIva <> "" Then
            vEsistente = MainDB.CaricaTabella("SELECT * FROM " & NomeTabella & " WHERE PIva = @p0 ORDER BY id", vPIva)
        End If
        If vEsistente IsNot Nothing AndAlso vEsistente.Rows.Count > 0 Then
            If Carica(TipoCaricamentoFigli.Delegato, vEsistente.Rows(0)) <> SqlRisultato.srOk Then
                pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, vRagSoc & ": impossibile leggere il nominativo già presente in archivio", pGruppoLog))
                Return False
            End If
        ElseIf AssignedAndSet(pGestoreImportazione) Then
            SysUtils = TestoValore_SetStringa(SysUtils, pGestoreImportazione.GetTagImportazione(pCodiceImportazione & "_" & If(vCF <> "", vCF, If(vPIva <> "", vPIva, vRagSoc)), pGruppoLog))
        End If

        If vCF <> "" Then
            CodiceFiscale = vCF
            If Not ValidazioneCodiceFiscale(vCF, True) Then
                pLog.Add(New CMessaggio(My.Resources.Lvw_Warning16, vRagSoc & ": codice fiscale " & vCF & " non valido", pGruppoLog))
            End If
        End If
        If vPIva <> "" Then PartitaIva = vPIva
        If vRagSoc <> "" Then RagioneSociale = vRagSoc
        If vCognome <> "" Then Cognome = vCognome
        If vNome <> "" Then Nome = vNome
        vValore = CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_Codice, pAssociazioni, vDati)
        If vValore <> "" Then Codice = vValore
        vValore = CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_DataNascita, pAssociazioni, vDati)
        If vValore <> "" Then DataNascita = CSV_LeggiCampoData(vValore)
        vValore = CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_ComuneNascita, pAssociazioni, vDati)
        If vValore <> "" Then LuogoNascita = vValore
        vValore = CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_Sesso, pAssociazioni, vDati).ToUpperInvariant
        If AssignedAndSet(pGestoreImportazione) Then
            If vValore.StartsWith("M") Then
                LinkSesso = pGestoreImportazione.GetCatalogoMaschio
            ElseIf vValore.StartsWith("F") Then
                LinkSesso = pGestoreImportazione.GetCatalogoFemmina
            End If
        End If
        vValore = CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_Note, pAssociazioni, vDati)
        If vValore <> "" Then getCampo("Note").AsString = Txt_ConcatenaStringa(getCampo("Note").AsString, vValore, vbCrLf)

        CSV_ImportaIndirizzo(pGestoreImportazione, pAssociazioni, vDati, vRagSoc, pGruppoLog, pRiga)

        CSV_ImportaRecapiti("tel", CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_Telefono, pAssociazioni, vDati), pInterpretaRecapiti)
        CSV_ImportaRecapiti("cell", CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_Cellulare, pAssociazioni, vDati), pInterpretaRecapiti)
        CSV_ImportaRecapiti("email", CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_Email, pAssociazioni, vDati), pInterpretaRecapiti)
        CSV_ImportaRecapiti("pec", CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_PEC, pAssociazioni, vDati), pInterpretaRecapiti)

        vValore = IBAN_GetPulito(CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_IBAN, pAssociazioni, vDati).ToUpperInvariant.Replace(" ", ""))
        If vValore <> "" Then
            Dim vPresente As Boolean = False
            For Each vPonte As CPonteAnagraficaConto In PontiContiCorrenti
                If vPonte.LinkConto IsNot Nothing AndAlso vPonte.LinkConto.GetIBANPulito.ToUpperInvariant = vValore Then vPresente = True
            Next
            If Not vPresente Then
                Dim vConto As CContoCorrente = CC_CreaNuovoDaIBAN(vValore, RagioneSociale, pLog, pGruppoLog)
                If vConto IsNot Nothing Then
                    Dim vNuovo As CPonteAnagraficaConto = PontiContiCorrenti.AggiungiNuovo
                    vNuovo.LinkConto = vConto
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' L'indirizzo di residenza dalla riga, completato (provincia, comune) dal gestore dell'importazione; un nominativo
    ''' già in archivio che non l'ha (importato prima senza indirizzo) ne riceve uno nuovo.
    ''' </summary>
    Private Sub CSV_ImportaIndirizzo(ByVal pGestoreImportazione As CGestoreImportaDati, ByVal pAssociazioni As List(Of CCSV_AssociaCampo), ByVal pDati() As String,
                                     ByVal pRiferimento As String, ByVal pGruppoLog As String, ByVal pRiga As String)
        Dim vVia As String = CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_Indirizzo, pAssociazioni, pDati)
        Dim vCivico As String = CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_Civico, pAssociazioni, pDati)
        Dim vCAP As String = CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_CAP, pAssociazioni, pDati)
        Dim vComune As String = CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_Comune, pAssociazioni, pDati)
        Dim vProvincia As String = CSV_GetValoreCampo(TCSV_AssociaCampo.eTC_Provincia, pAssociazioni, pDati)
        If vVia & vCivico & vCAP & vComune & vProvincia = "" Then Exit Sub

        Dim vIndirizzo As CIndirizzo = CType(GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Residenza), CIndirizzo)
        If vIndirizzo Is Nothing Then vIndirizzo = AggiungiIndirizzo(eTipoIndirizzo.eTI_Residenza)
        If vVia <> "" Then vIndirizzo.Indirizzo = vVia
        If vCivico <> "" Then vIndirizzo.NumeroCivico = vCivico
        If vCAP <> "" Then vIndirizzo.CAP = vCAP
        If vComune <> "" Then vIndirizzo.Comune = vComune
        If vProvincia <> "" Then vIndirizzo.Provincia = vProvincia
        If AssignedAndSet(pGestoreImportazione) Then pGestoreImportazione.CompletaIndirizzo(vIndirizzo, pRiferimento, pGruppoLog, pRiga)
    End Sub

    ''' <summary>
    ''' Aggiunge i recapiti di tipo pTipo (Valore del catalogo TipiRecapiti) non ancora presenti. Con
    ''' pInterpreta il testo può contenerne più d'uno e i telefoni che iniziano per 3 vanno tra i cellulari.
    ''' </summary>
    Private Sub CSV_ImportaRecapiti(ByVal pTipo As String, ByVal pTesto As String, ByVal pInterpreta As Boolean)
        Dim vValori As New List(Of String)
        If pTesto = "" Then Exit Sub
        If pInterpreta Then
            For Each vParte As String In pTesto.Split({","c, ";"c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
                If vParte.Trim <> "" Then vValori.Add(vParte.Trim)
            Next
        Else
            vValori.Add(pTesto.Trim)
        End If
        For Each vValore As String In vValori
            Dim vTipo As String = pTipo
            If pInterpreta AndAlso (pTipo = "tel" OrElse pTipo = "cell") Then
                vTipo = If(vValore.Replace(" ", "").TrimStart("+"c).StartsWith("3"), "cell", "tel")
            End If
            Dim vCatalogo As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", vTipo, False)
            If vCatalogo Is Nothing Then Continue For
            Dim vPresente As Boolean = False
            For Each vEsistente As CRecapito In Recapiti
                If AssignedAndSet(vEsistente.LinkTipoRecapito) AndAlso vEsistente.LinkTipoRecapito.Id = vCatalogo.Id AndAlso
                   vEsistente.ValoreVoce.Trim.ToLower = vValore.ToLower Then vPresente = True
            Next
            If Not vPresente Then
                Dim vRecapito As CRecapito = Recapiti.AggiungiNuovo
                vRecapito.LinkTipoRecapito = vCatalogo
                vRecapito.ValoreVoce = vValore
            End If
        Next
    End Sub

End Class
