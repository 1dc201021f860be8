' Turns imported payment descriptions and rows of a unit-by-unit listing of people into stored
' records. The description helpers pull an instalment label out of free text.
' GetIncassoDaDescrizione uses a whole description to find the one accounting registration for a
' person's share. ImportaAnagraficaDaRigaUI reads one row, finds or creates the person, links them
' to the unit through AssegnaPonteQuoteUI, and hands over to
' ImportaAnagraficaDaRigaUI_RigheSuccessive. That method reads the following rows for contacts and
' for co-owner or tenant rows, calling back into ImportaAnagraficaDaRigaUI. The row cursor and
' column indices travel ByRef through these calls, so each call moves the caller's position and
' can change its column layout; problems go to LOG under the given log group.
Imports TalleRio.FunzioniFrameWorkMS

Partial Public Class CImportaDati_PIGC
    Inherits CGestoreImportaDati

    ''' <summary>
    ''' Returns "N° Rata" built from the digits that follow "rata n. " in the description, or the
    ''' leading "saldo iniziale" text, or "" when neither is found. For example, if Txt_GetSubString
    ''' returns "12 condominio" for the marker, the loop keeps "12", stops at the space and the
    ''' result is "12° Rata".
    ''' </summary>
    Public Function GetScadenzaRataDaDescrizioneIncasso(pDescrizioneIncasso As String, pGruppoLog As String, pAvvisaSeNonTrovato As Boolean, pRiferimentoIncasso As String) As String
        Dim rValore As String

        rValore = ""
        Dim k As String
        ' The description is lower-cased first so the marker matches whatever case the source
        ' uses.
        k = Txt_GetSubString(pDescrizioneIncasso.Trim.ToLower, "rata n. ", False, False)
        If k <> "" Then
            ' Each character is tested on its own and the loop stops at the first non-digit, so
            ' only digits at the very start count; text such as "x12" gives no digits and ends in
            ' the not-found branch.
            For Each sChar As String In k
                If Not IsNumeric(sChar) Then
                    Exit For
                End If
                rValore = rValore & sChar
            Next

            If rValore <> "" Then
                rValore = rValore & "° Rata"
            End If
        Else
            ' Reached only when the marker search gave nothing, so a description holding both the
            ' marker and this prefix is read as an instalment.
            Dim sPrefisso As String = "saldo iniziale"
            k = pDescrizioneIncasso.Trim.ToLower
            ' The check uses the trimmed, lower-cased text, and the returned text is cut from
            ' the trimmed description, keeping its case.
            If k.StartsWith(sPrefisso) Then
                rValore = pDescrizioneIncasso.Trim.Substring(0, sPrefisso.Length)
            End If
        End If
        ' The caller receives "" in every failure case; the message is only an extra, controlled
        ' by pAvvisaSeNonTrovato.
        If rValore = "" Then
            If pAvvisaSeNonTrovato Then
                Dim mess As CMessaggio
                mess = New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile identificare l'incasso """ & pRiferimentoIncasso & """, descrizione non valida", pGruppoLog)
                LOG.Add(mess)
            End If
        End If

        Return rValore
    End Function

    ''' <summary>
    ''' Runs the same steps as GetScadenzaRataDaDescrizioneIncasso on a cash-book description,
    ''' giving the same label forms and the same log message when nothing is recognised.
    ''' </summary>
    Public Function GetTrasformaDescrizioneLibroCassaInDescrizioneIncasso(pDescrizioneDaLibroCassa As String, pGruppoLog As String, pAvvisaSeNonTrovato As Boolean, pRiferimentoIncasso As String) As String
        Dim rValore As String

        rValore = ""
        Dim k As String
        k = Txt_GetSubString(pDescrizioneDaLibroCassa.Trim.ToLower, "rata n. ", False, False)
        If k <> "" Then
            For Each sChar As String In k
                If Not IsNumeric(sChar) Then
                    Exit For
                End If
                rValore = rValore & sChar
            Next

            If rValore <> "" Then
                rValore = rValore & "° Rata"
            End If
        Else
            Dim sPrefisso As String = "saldo iniziale"
            k = pDescrizioneDaLibroCassa.Trim.ToLower
            If k.StartsWith(sPrefisso) Then
                rValore = pDescrizioneDaLibroCassa.Trim.Substring(0, sPrefisso.Length)
            End If
        End If
        If rValore = "" Then
            If pAvvisaSeNonTrovato Then
                Dim mess As CMessaggio
                mess = New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile identificare l'incasso """ & pRiferimentoIncasso & """, descrizione non valida", pGruppoLog)
                LOG.Add(mess)
            End If
        End If

        Return rValore
    End Function

    ''' <summary>
    ''' Looks for registrations of the share's financial year that have a detail row for this share
    ''' and whose description equals pDescrizione, ignoring case, and returns one only when exactly
    ''' one matches; otherwise it returns Nothing and may log ambiguity or absence.
    ''' </summary>
    Public Function GetIncassoDaDescrizione(pDescrizione As String, ByRef pQuotaPersona As CQuotaPersona, pGruppoLog As String, pAvvisaSeNonTrovato As Boolean, pRiferimentoIncasso As String) As CRegistrazioneContabile
        Dim rRegistrazione As CRegistrazioneContabile
        Dim lista As CPerCollection

        lista = New CPerCollection(GetType(CRegistrazioneContabile))
        rRegistrazione = Nothing
        If pDescrizione <> "" Then
            Dim sSQL As String
            sSQL = "(Select distinct registrazionicontabili.id"
            sSQL = sSQL & " from registrazionicontabili, registrazionicontabilidettagli"
            ' pQuotaPersona and its LinkEsercizio must be set, because their ids are written
            ' straight into the SQL text as numbers.
            sSQL = sSQL & " where (registrazionicontabili.id_esercizio = " & pQuotaPersona.LinkEsercizio.Id & ")"
            sSQL = sSQL & " And (registrazionicontabilidettagli.id_registrazione_contabile = registrazionicontabili.id)"
            sSQL = sSQL & " And (registrazionicontabilidettagli.Id_Quota_Persona = " & pQuotaPersona.Id & ")"
            ' Both sides are lower-cased, so the test is a whole-text equality that ignores case,
            ' not a partial match; the text goes through MainDB.SqlString before being placed in
            ' the query.
            sSQL = sSQL & " And ( " & MainDB.SqlLower & "(registrazionicontabili.descrizione) = " & MainDB.SqlString(pDescrizione.ToLower) & ")"
            sSQL = sSQL & ")"
            ' The subquery becomes an "id In (...)" filter on the collection; DISTINCT makes a
            ' registration with several detail rows for the same share count once.
            lista.ListaCondizioni.AggiungiFiltro(, "id", " In ", sSQL, , , " AND ")
            lista.Carica()

            ' Zero or several matches leave rRegistrazione as Nothing, and the branch below tells
            ' the two cases apart by the count.
            If lista.Count = 1 Then
                rRegistrazione = lista(0)
            End If
        End If
        If Not AssignedAndSet(rRegistrazione) Then
            If lista.Count > 1 Then
                If pAvvisaSeNonTrovato Then
                    Dim mess As CMessaggio
                    mess = New CMessaggio(My.Resources.Lvw_Errore16, "Ambiguità incasso: " & pRiferimentoIncasso & " - trovati " & lista.Count & " versamenti", pGruppoLog)
                    LOG.Add(mess)
                End If
            Else
                If pAvvisaSeNonTrovato Then
                    Dim mess As CMessaggio
                    mess = New CMessaggio(My.Resources.Lvw_Errore16, "Versamento " & pRiferimentoIncasso & " non trovato in archivio", pGruppoLog)
                    LOG.Add(mess)
                End If
            End If
        End If

        Return rRegistrazione
    End Function

    ''' <summary>
    ''' Consumes the rows after pIndiceAttuale that belong to the current unit, adding contacts to
    ''' pAnagrafica and importing co-owners and tenants. Returns False when a repeated header cannot
    ''' be mapped or a nested import fails. pIndiceAttuale is kept equal to the last row consumed so
    ''' the caller resumes after it.
    ''' </summary>
    Public Function ImportaAnagraficaDaRigaUI_RigheSuccessive(ByRef pAnagrafica As CAnagrafica, ByRef pRighe As List(Of String()), ByRef pIndiceAttuale As Integer, ByRef pUI As CUnitàImmobiliare, pRuolo As CCatalogo, ByRef pContatoreAnagraficheCreate As Integer, pGruppoLog As String _
                                                             , ByRef pIndiceNumero As Integer _
                                                             , ByRef pIndiceUI As Integer _
                                                             , ByRef pIndiceRagioneSociale As Integer _
                                                             , ByRef pIndiceIndirizzo As Integer _
                                                             , ByRef pIndiceRecapito As Integer) As Boolean
        ' Set when the last tenant or co-owner row named someone already on the unit; while set,
        ' contact-only rows that follow are not added to pAnagrafica, since they belong to that
        ' other person.
        Dim bRimuoviPunto As Boolean
        Dim rEsito As Boolean

        bRimuoviPunto = False
        rEsito = False
        Dim sRecapito As String
        sRecapito = ""
        Dim i, iUB As Integer
        iUB = pRighe.Count - 1

        For i = pIndiceAttuale + 1 To iUB
            pIndiceAttuale += 1
            Dim riga() As String
            Dim sValore As String
            riga = pRighe(i)
            ' The whole row joined with spaces; a blank row is skipped but still counted in
            ' pIndiceAttuale.
            sRecapito = ListOf_CreaStringaSeparata(ListOf_ImportaDaVettore(riga), " ", False).Trim

            If sRecapito <> "" Then
                sValore = riga(0).Trim
                ' A repeated header row starting with "num" remaps the column indices; they are
                ' ByRef, so the caller and later rows use the new layout.
                If sValore.ToLower = "num" Then
                    If Not AssegnaIndiciColonneAnagraficheUI(riga, pIndiceNumero, pIndiceUI, pIndiceRagioneSociale, pIndiceIndirizzo, pIndiceRecapito, pGruppoLog) Then
                        Return False
                    Else
                        Continue For
                    End If
                End If

                ' A number in the number column starts the next unit, so the cursor steps back one
                ' row and the caller reads that row itself.
                sValore = riga(pIndiceNumero).Trim
                If IsNumeric(sValore) Then
                    pIndiceAttuale -= 1
                    Exit For
                End If

                If sValore = "" Then
                    sValore = riga(pIndiceUI).Trim
                    If sValore = "" Then
                        sValore = riga(pIndiceUI).Trim
                        ' A row with empty number and unit cells is a contact line; the length
                        ' check keeps rows shorter than the contact column from being indexed.
                        If sValore = "" AndAlso UBound(riga) >= pIndiceRecapito Then
                            sValore = riga(pIndiceRecapito).Trim
                            If sValore <> "" Then
                                If Not bRimuoviPunto Then
                                    AssegnaRecapitoANominativo(pAnagrafica, sValore)
                                End If
                            End If
                        End If
                    ElseIf sValore.ToLower = "(inquilino)" Then
                        ' The loop variable i is passed ByRef, so the nested import moves it past
                        ' the rows it consumed; copying it into pIndiceAttuale keeps the caller's
                        ' cursor in step and the loop resumes after those rows.
                        If EsisteRagioneSocialeInUI(pUI, riga(pIndiceRagioneSociale).Trim, LinkInquilino, False, "", sRecapito) Then
                            bRimuoviPunto = True
                        Else
                            bRimuoviPunto = False
                            If ImportaAnagraficaDaRigaUI(pRighe, i, pUI, LinkInquilino, pContatoreAnagraficheCreate, pGruppoLog _
                                                 , pIndiceNumero _
                                                 , pIndiceUI _
                                                 , pIndiceRagioneSociale _
                                                 , pIndiceIndirizzo _
                                                 , pIndiceRecapito) Is Nothing Then
                                rEsito = True
                            End If
                            pIndiceAttuale = i
                        End If
                    ElseIf sValore.ToLower = "(compropr.)" Then
                        If EsisteRagioneSocialeInUI(pUI, riga(pIndiceRagioneSociale).Trim, LinkProprietario, False, pGruppoLog, sRecapito) Then
                            bRimuoviPunto = True
                        Else
                            bRimuoviPunto = False
                            If ImportaAnagraficaDaRigaUI(pRighe, i, pUI, LinkProprietario, pContatoreAnagraficheCreate, pGruppoLog _
                                                 , pIndiceNumero _
                                                 , pIndiceUI _
                                                 , pIndiceRagioneSociale _
                                                 , pIndiceIndirizzo _
                                                 , pIndiceRecapito) Is Nothing Then
                                rEsito = True
                            End If
                            pIndiceAttuale = i
                        End If
                    ElseIf sValore.StartsWith("(") Then
                        If MainController.IsDebugging Then
                            Stop
                        End If
                    End If
                End If
            End If
        Next

        ' rEsito records a failure, so success is returned as its negation.
        Return Not rEsito
    End Function

    ''' <summary>
    ''' Imports the person named on row pIndiceAttuale for unit pUI with role pRuolo, then the rows
    ''' that follow it. Returns the person, or Nothing when saving fails, a following row fails, or
    ''' the name is empty for a role other than "IN".
    ''' </summary>
    Public Function ImportaAnagraficaDaRigaUI(ByRef pRighe As List(Of String()), ByRef pIndiceAttuale As Integer, ByRef pUI As CUnitàImmobiliare, pRuolo As CCatalogo, ByRef pContatoreAnagraficheCreate As Integer, pGruppoLog As String _
                                              , ByRef pIndiceNumero As Integer _
                                              , ByRef pIndiceUI As Integer _
                                              , ByRef pIndiceRagioneSociale As Integer _
                                              , ByRef pIndiceIndirizzo As Integer _
                                              , ByRef pIndiceRecapito As Integer) As CAnagrafica
        Dim sRagSoc, sChiaveRiga, sChiaveDuplicato As String
        Dim rAnagrafica As CAnagrafica
        Dim rEsito As Boolean

        rAnagrafica = Nothing
        rEsito = False

        Dim rigaAttuale() As String
        rigaAttuale = pRighe(pIndiceAttuale)

        sChiaveRiga = ListOf_CreaStringaSeparata(ListOf_ImportaDaVettore(rigaAttuale), " ", False).Trim

        sRagSoc = rigaAttuale(pIndiceRagioneSociale).Trim
        If sRagSoc <> "" Then
            ' An existing person found by name is reused; a new one is built only when the lookup
            ' returns Nothing.
            rAnagrafica = GetAnagrafica(sRagSoc, pGruppoLog)
            If rAnagrafica Is Nothing Then
                rAnagrafica = New CAnagrafica
                rAnagrafica.Codice = ""
                ' The stored name goes through FixRagioneSociale, while the lookup above used the
                ' raw cell text.
                sRagSoc = FixRagioneSociale(rigaAttuale(pIndiceRagioneSociale).Trim)
                rAnagrafica.RagioneSociale = sRagSoc
                rAnagrafica.SysUtils = GetTagAnagrafica(rAnagrafica.RagioneSociale, pGruppoLog)
                Dim ind, indP, indS As CIndirizzo
                ind = rAnagrafica.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Residenza)
                ' Text found through the "c/o" marker is stored as the address's "presso" part.
                sRagSoc = Txt_GetSubString(rigaAttuale(pIndiceRagioneSociale).Trim, "c/o", False, False)
                If sRagSoc <> "" Then
                    ind.Presso = "c/o " & sRagSoc
                End If
                ' The address cell is split at the comma into street and civic number.
                ind.Indirizzo = Txt_GetSubString(rigaAttuale(pIndiceIndirizzo).Trim, ",", True, True).Trim
                ind.NumeroCivico = Txt_GetSubString(rigaAttuale(pIndiceIndirizzo).Trim, ",", False, False).Trim
                ind.CAP = "."
                ind.Comune = "."
                ind.Provincia = "."
                CompletaIndirizzo(ind, rAnagrafica.RagioneSociale, pGruppoLog, sChiaveRiga)
                indP = rAnagrafica.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Domicilio)
                ' The residence is copied into the domicile and postal addresses, so all three
                ' start out the same.
                ind.Clona(False, indP)
                indS = rAnagrafica.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale)
                ind.Clona(False, indS)

                AssegnaRecapitoANominativo(rAnagrafica, rigaAttuale(pIndiceRecapito).Trim)
                CompletaAnagrafica(rAnagrafica)

                ' The unit link is added before the person is saved, and before the following
                ' rows, which may add further people on the same unit.
                AssegnaPonteQuoteUI(pUI, rAnagrafica, pRuolo)
                ' A result of 0 from Persisti counts as success here; only then is the counter of
                ' created people raised and the following rows read.
                If rAnagrafica.Persisti(True, True, False, , False) = 0 Then
                    pContatoreAnagraficheCreate += 1
                    If Not ImportaAnagraficaDaRigaUI_RigheSuccessive(rAnagrafica, pRighe, pIndiceAttuale, pUI, pRuolo, pContatoreAnagraficheCreate, pGruppoLog _
                                                            , pIndiceNumero _
                                                            , pIndiceUI _
                                                            , pIndiceRagioneSociale _
                                                            , pIndiceIndirizzo _
                                                            , pIndiceRecapito) Then
                        rEsito = True
                    End If
                Else
                    Dim mess As CMessaggio
                    Dim sDUG As String

                    sDUG = "Errore memorizzazione " & rAnagrafica.RagioneSociale & " - " & sChiaveRiga
                    mess = New CMessaggio(My.Resources.Lvw_Errore16, sDUG, pGruppoLog)
                    LOG.Add(mess)
                    rEsito = True
                End If
            Else
                ' An existing person is only linked and followed by its rows; the creation counter
                ' is left alone.
                AssegnaPonteQuoteUI(pUI, rAnagrafica, pRuolo)
                If Not ImportaAnagraficaDaRigaUI_RigheSuccessive(rAnagrafica, pRighe, pIndiceAttuale, pUI, pRuolo, pContatoreAnagraficheCreate, pGruppoLog _
                                                        , pIndiceNumero _
                                                        , pIndiceUI _
                                                        , pIndiceRagioneSociale _
                                                        , pIndiceIndirizzo _
                                                        , pIndiceRecapito) Then
                    rEsito = True
                End If
            End If
        Else
            ' An empty name is an error for every role except "IN", where a new unsaved
            ' CAnagrafica is returned, so the caller sees success and no following rows are read.
            If pRuolo.Valore <> "IN" Then
                pUI.CalcolaCodiceEdificioCodiceScalaInterno(sRagSoc)
                sChiaveDuplicato = sRagSoc & " - " & sChiaveRiga & " - ragione sociale nulla, impossibile assegnare il nominativo a questa U.I."
                Dim messL As CMessaggio
                messL = New CMessaggio(My.Resources.Lvw_Errore16, sChiaveDuplicato, pGruppoLog)
                LOG.Add(messL)
                rEsito = True
            Else
                rAnagrafica = New CAnagrafica
            End If
        End If

        ' Any failure on this path makes the result Nothing, which is the signal callers test for.
        If rEsito Then
            rAnagrafica = Nothing
        End If
        Return rAnagrafica
    End Function

    ''' <summary>
    ''' Reads a contact such as "cellulare 333..." by its leading word, picks the matching type from
    ''' the global TipiRecapiti collection, and adds it to the person unless the same type and value
    ''' are already there.
    ''' </summary>
    Public Sub AssegnaRecapitoANominativo(ByRef pAnagrafica As CAnagrafica, pRecapito As String)
        Dim recap As CRecapito
        Dim sValoreVoce As String = ""
        Dim sRecapito As String
        Dim pTipo As CCatalogo = Nothing
        Dim sContatto As String = ""

        recap = Nothing
        ' The text is lower-cased once, so prefixes match in any case and the stored value is
        ' lower case too.
        sRecapito = pRecapito.ToLower

        If sRecapito <> "" Then
            ' For example "casa 0123 456" gives the value "0123 456", type "tel" and contact label
            ' "casa".
            If sRecapito.StartsWith("casa ") Then
                sValoreVoce = sRecapito.Replace("casa ", "").Trim
                pTipo = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "tel")
                sContatto = "casa"
            ElseIf sRecapito.StartsWith("lavoro ") Then
                sValoreVoce = sRecapito.Replace("lavoro ", "").Trim
                pTipo = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "tel")
                sContatto = "lavoro"
            ElseIf sRecapito.StartsWith("cellulare ") Then
                sValoreVoce = sRecapito.Replace("cellulare ", "").Trim
                pTipo = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "cell")
            ElseIf sRecapito.StartsWith("fax ") Then
                sValoreVoce = sRecapito.Replace("fax ", "").Trim
                pTipo = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "fax")
            ElseIf sRecapito.StartsWith("ufficio ") Then
                sValoreVoce = sRecapito.Replace("ufficio ", "").Trim
                sContatto = "ufficio"
                pTipo = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "tel")
            ElseIf sRecapito.StartsWith("email ") Then
                sValoreVoce = sRecapito.Replace("email ", "").Trim
                pTipo = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "email")
            ElseIf sRecapito.StartsWith("email") Then
                sValoreVoce = sRecapito.Substring("email".Length).Trim
                pTipo = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "email")
            ElseIf sRecapito.StartsWith("web ") Then
                sValoreVoce = sRecapito.Replace("web ", "").Trim
                pTipo = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "www")
            Else
                If MainController.IsDebugging AndAlso
                    sRecapito <> "/nominativoesempio" AndAlso
                    sRecapito.ToLower.StartsWith("vedi unit") = False Then
                    Stop
                End If
                sValoreVoce = sRecapito
                pTipo = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "tel")
            End If
        End If
        ' Nothing is added when the value is empty, including an empty pRecapito, or when the type
        ' is missing from TipiRecapiti.
        If sValoreVoce <> "" AndAlso pTipo IsNot Nothing Then
            Dim bEsisteGia As Boolean
            bEsisteGia = False
            For Each recap In pAnagrafica.Recapiti
                ' Duplicates are judged by type and value only, so the same number given as "casa"
                ' and then as "lavoro" is stored once, with the first label.
                If recap.LinkTipoRecapito.Id = pTipo.Id AndAlso recap.ValoreVoce = sValoreVoce Then
                    bEsisteGia = True
                    Exit For
                End If
            Next
            If Not bEsisteGia Then
                recap = pAnagrafica.Recapiti.AggiungiNuovo
                recap.LinkTipoRecapito = pTipo
                recap.ValoreVoce = sValoreVoce
                recap.Contatto = sContatto
            End If
        End If
    End Sub

    ''' <summary>
    ''' Links pAnagrafica to the unit with role pRuolo, splitting 100 percent equally among all
    ''' holders of that role, with the rounding remainder added to the first existing holder.
    ''' </summary>
    Public Sub AssegnaPonteQuoteUI(ByRef pUI As CUnitàImmobiliare, ByRef pAnagrafica As CAnagrafica, ByRef pRuolo As CCatalogo)
        Dim dov As CPonteQuotaUI
        Dim lQuotePonte As CPerCollection
        Dim percQuota As Decimal
        Dim percDoPerc As Decimal = 0
        Dim percResidua As Decimal

        ' Only links with the same role share the percentage, so owners and tenants are split
        ' separately.
        lQuotePonte = pUI.QuotePonte.TrovaDalValoreDelCampo("Id_Tipo_Ruolo", pRuolo.Id)

        dov = lQuotePonte.TrovaIlPrimoDalValoreDelCampo("id_anagrafica", pAnagrafica.Id)
        percResidua = 0
        ' A person already linked with this role leaves every percentage as it is.
        If dov Is Nothing Then
            ' With two existing links, 100/3 at two decimals gives 33.33; the existing links total
            ' 66.66, the remainder is 100 - 99.99 = 0.01, and the first link ends at 33.34.
            percQuota = FormattaNumero(100 / (lQuotePonte.Count + 1), 2, True, True)
            For Each doPerc As CPonteQuotaUI In lQuotePonte
                doPerc.Percentuale = percQuota
                doPerc.PercentualeCatastale = percQuota
                doPerc.PercentualeDetrazionePartiComuni = percQuota
                percDoPerc += percQuota
            Next
            percResidua = 100 - (percDoPerc + percQuota)
            ' With no existing links the share is 100 and the remainder 0, so lQuotePonte(0) is
            ' only read when the list has at least one entry.
            If percResidua <> 0 Then
                Dim pc As CPonteQuotaUI
                pc = lQuotePonte(0)
                pc.Percentuale = CDec(pc.Percentuale) + percResidua
                pc.PercentualeCatastale = CDec(pc.PercentualeCatastale) + percResidua
                pc.PercentualeDetrazionePartiComuni = pc.PercentualeDetrazionePartiComuni + percResidua
            End If
            Dim nuovoPonte As CPonteQuotaUI
            nuovoPonte = pUI.QuotePonte.AggiungiNuovo
            nuovoPonte.LinkAnagrafica = pAnagrafica
            ' The link's start date is the condominium's founding date, so pUI must have its
            ' stair, building and condominium set.
            nuovoPonte.DataInizio = pUI.LinkScala.LinkEdificio.LinkCondominio.DataCostituzione
            nuovoPonte.LinkTipoRuolo = pRuolo
            nuovoPonte.Percentuale = percQuota
            nuovoPonte.PercentualeCatastale = percQuota
            nuovoPonte.PercentualeDetrazionePartiComuni = percQuota
            nuovoPonte.IncludiInComunicazioni = (nuovoPonte.Percentuale <> 0)
            CompletaPonteQuotaUI(nuovoPonte)

        End If
    End Sub

End Class
