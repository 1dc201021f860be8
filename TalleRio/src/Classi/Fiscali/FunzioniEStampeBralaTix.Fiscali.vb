Imports MSControls

Partial Module FunzioniEStampeBralaTix

    ''' <summary>
    ''' The tax codes whose monthly withholding under 100 euro may be paid together with the next
    ''' months (self-employment 1040 and commissions 1038); interest, late charges and credits are
    ''' never held back.
    ''' </summary>
    Public Function FISCALI_IsTributoDaIncludereInVerificaSoglia(ByVal pCodiceTributo As String) As Boolean
        Select Case If(pCodiceTributo, "").Trim
            Case "1040", "1038", "1019", "1020"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' A comune name as the 770 file and the comuni table write it: upper case, no accents (an
    ''' accented final vowel becomes the vowel and an apostrophe), single spaces.
    ''' </summary>
    Public Function Fix_NomeComuneFile770(ByVal pComune As String) As String
        Dim lRit As String = If(pComune, "").Trim
        lRit = Txt_SostituisciAccenti(lRit, True).ToUpper
        While lRit.Contains("  ")
            lRit = lRit.Replace("  ", " ")
        End While
        Return lRit
    End Function
    ''' <summary>
    ''' The fiscal code of the CAF intermediary that sends the bonus-expense files for the studio.
    ''' </summary>
    Public CF_CALNEZO As String = "VRDGPP70A01H501S"

    ''' <summary>
    ''' The CU causale of a payee: the "minimi" causale for a minimi invoice, the occasional
    ''' services causale for causale OCC, the causale of codes 1019/1020 for the condominium
    ''' contracts, else the causale of code 1040 (self-employment).
    ''' </summary>
    Public Function FISCALI_GetCausalePercipiente(ByVal pAnagrafica As CAnagrafica, ByVal pTipoCausale As CCatalogo, ByVal pRegimeMinimi As Boolean,
                                                  ByVal pImpostazioni As CFiscali_ImpostazioniGlobali) As String
        If pRegimeMinimi Then Return pImpostazioni.CausaleH_Minimi
        If AssignedAndSet(pTipoCausale) AndAlso pTipoCausale.Valore.ToUpper = "OCC" Then Return pImpostazioni.CausaleH_PrestazioneOccasionale
        If AssignedAndSet(pAnagrafica) AndAlso AssignedAndSet(pAnagrafica.LinkCodiceRitenutaAcconto) Then
            Select Case pAnagrafica.LinkCodiceRitenutaAcconto.Valore.Trim
                Case "1019", "1020"
                    Return pImpostazioni.CausaleH_1019_1020
            End Select
        End If
        Return pImpostazioni.CausaleH_1040
    End Function

    ''' <summary>
    ''' The text of a tax-drawer file as the import reads it: LF line ends, no quotes, no empty
    ''' lines, amounts without thousands separators, and a final LF. The F24 list of the portal (a
    ''' table headed "Data versamento;Codice tributo;...", then the table of the credit balances)
    ''' becomes the drawer's layout: a "Selezione" heading, then per payment line its number, date,
    ''' tax code, office, reference month, reference year, amount owed and amount offset.
    ''' </summary>
    Public Function FISCALI_FixTestoCassetto(ByVal pTesto As String) As String
        Dim lRighe As New List(Of String)
        For Each lRiga As String In If(pTesto, "").Replace(vbCr, vbLf).Split(vbLf(0))
            Dim lPulita As String = lRiga.Replace("""", "").Trim
            If lPulita = "" Then Continue For
            Dim lCampi() As String = lPulita.Split(";"c)
            For lIndice As Integer = 0 To lCampi.Length - 1
                Dim lCampo As String = lCampi(lIndice).Trim
                If System.Text.RegularExpressions.Regex.IsMatch(lCampo, "^-?\d{1,3}(\.\d{3})+(,\d+)?$") Then lCampo = lCampo.Replace(".", "")
                lCampi(lIndice) = lCampo
            Next
            lRighe.Add(String.Join(";", lCampi))
        Next
        If lRighe.Count = 0 Then Return ""
        Dim lColonne As List(Of String) = lRighe(0).ToLower.Split(";"c).ToList
        If lColonne.Contains("data versamento") AndAlso lColonne.Contains("codice tributo") Then
            Dim lPosizioni() As Integer = {lColonne.IndexOf("data versamento"), lColonne.IndexOf("codice tributo"), -1,
                                           lColonne.FindIndex(Function(c) c.Contains("mese")), lColonne.IndexOf("anno di riferimento"),
                                           lColonne.IndexOf("importo a debito"), lColonne.IndexOf("importo a credito")}
            Dim lVersamenti As New List(Of String) From {"Selezione;Data versamento;Codice tributo;Ente;Mese di riferimento;Anno di riferimento;Importo a debito;Importo a credito"}
            For lIndice As Integer = 1 To lRighe.Count - 1
                Dim lCampi() As String = lRighe(lIndice).Split(";"c)
                ' The table of the credit balances (another heading) closes the list of the payments.
                If lCampi.Length <> lColonne.Count OrElse lCampi(0).ToLower = lColonne(0) Then Exit For
                Dim lRiga As New List(Of String) From {CStr(lIndice)}
                For Each lPosizione As Integer In lPosizioni
                    lRiga.Add(If(lPosizione >= 0, lCampi(lPosizione), ""))
                Next
                lVersamenti.Add(String.Join(";", lRiga))
            Next
            lRighe = lVersamenti
        End If
        Return String.Join(vbLf, lRighe) & vbLf
    End Function

    Private Const cCF_Mesi As String = "ABCDEHLMPRST"
    Private Const cCF_Omocodia As String = "LMNPQRSTUV"

    Private Function CF_Consonanti(ByVal pTesto As String) As String
        Dim lRit As String = ""
        For Each c As Char In pTesto
            If "BCDFGHJKLMNPQRSTVWXYZ".IndexOf(c) >= 0 Then lRit &= c
        Next
        Return lRit
    End Function

    Private Function CF_Vocali(ByVal pTesto As String) As String
        Dim lRit As String = ""
        For Each c As Char In pTesto
            If "AEIOU".IndexOf(c) >= 0 Then lRit &= c
        Next
        Return lRit
    End Function

    Private Function CF_PulisciNome(ByVal pTesto As String) As String
        Dim lRit As String = ""
        For Each c As Char In Txt_SostituisciAccenti(If(pTesto, ""), False).ToUpper
            If c >= "A"c AndAlso c <= "Z"c Then lRit &= c
        Next
        Return lRit
    End Function

    ''' <summary>
    ''' The check character of the first 15 characters of a fiscal code.
    ''' </summary>
    Public Function CF_CarattereDiControllo(ByVal pPrimi15 As String) As String
        Dim lDispari() As Integer = {1, 0, 5, 7, 9, 13, 15, 17, 19, 21, 2, 4, 18, 20, 11, 3, 6, 8, 12, 14, 16, 10, 22, 25, 24, 23}
        Dim lSomma As Integer = 0
        Dim lTesto As String = pPrimi15.ToUpper
        For lIndice As Integer = 0 To 14
            Dim c As Char = lTesto(lIndice)
            Dim lValore As Integer
            If Char.IsDigit(c) Then lValore = AscW(c) - AscW("0"c) Else lValore = AscW(c) - AscW("A"c)
            If lIndice Mod 2 = 0 Then
                lSomma += lDispari(lValore)
            Else
                lSomma += lValore
            End If
        Next
        Return ChrW(AscW("A"c) + lSomma Mod 26)
    End Function

    ''' <summary>
    ''' The fiscal code from surname, name, date of birth, sex ("M"/"F") and the land-register code
    ''' of the place of birth. "" with the reason in pMsg when a datum is missing.
    ''' </summary>
    Public Function CF_Calcola(ByVal pCognome As String, ByVal pNome As String, ByVal pDataNascita As Date, ByVal pSesso As String,
                               ByVal pCodiceCatastale As String, Optional ByRef pMsg As String = "") As String
        Dim lCognome As String = CF_PulisciNome(pCognome)
        Dim lNome As String = CF_PulisciNome(pNome)
        Dim lCatastale As String = If(pCodiceCatastale, "").Trim.ToUpper
        pMsg = ""
        If lCognome = "" Then pMsg = Txt_ConcatenaStringa(pMsg, "Cognome mancante", vbCrLf)
        If lNome = "" Then pMsg = Txt_ConcatenaStringa(pMsg, "Nome mancante", vbCrLf)
        If pDataNascita = Date.MinValue Then pMsg = Txt_ConcatenaStringa(pMsg, "Data di nascita mancante", vbCrLf)
        If lCatastale.Length <> 4 Then pMsg = Txt_ConcatenaStringa(pMsg, "Codice catastale del comune di nascita mancante", vbCrLf)
        If pSesso <> "M" AndAlso pSesso <> "F" Then pMsg = Txt_ConcatenaStringa(pMsg, "Sesso mancante", vbCrLf)
        If pMsg <> "" Then Return ""

        Dim lParteCognome As String = (CF_Consonanti(lCognome) & CF_Vocali(lCognome) & "XXX").Substring(0, 3)
        Dim lConsNome As String = CF_Consonanti(lNome)
        If lConsNome.Length >= 4 Then lConsNome = lConsNome(0) & lConsNome(2) & lConsNome(3)
        Dim lParteNome As String = (lConsNome & CF_Vocali(lNome) & "XXX").Substring(0, 3)
        Dim lGiorno As Integer = pDataNascita.Day
        If pSesso = "F" Then lGiorno += 40

        Dim lPrimi15 As String = lParteCognome & lParteNome & Format(pDataNascita.Year Mod 100, "00") & cCF_Mesi(pDataNascita.Month - 1) &
                                 Format(lGiorno, "00") & lCatastale
        Return lPrimi15 & CF_CarattereDiControllo(lPrimi15)
    End Function

    ''' <summary>
    ''' A fiscal code with the homonymy letters turned back into digits.
    ''' </summary>
    Public Function CF_TogliOmocodia(ByVal pCF As String) As String
        Dim lCar() As Char = pCF.ToUpper.ToCharArray
        For Each lPos As Integer In {6, 7, 9, 10, 12, 13, 14}
            Dim lIndice As Integer = cCF_Omocodia.IndexOf(lCar(lPos))
            If lIndice >= 0 Then lCar(lPos) = ChrW(AscW("0"c) + lIndice)
        Next
        Return New String(lCar)
    End Function

    ''' <summary>
    ''' Splits a fiscal code into date of birth, sex and comune of birth. On failure CF_Completo is
    ''' "" and pMsg says why; with pVerificaComune an unknown comune is a failure too.
    ''' </summary>
    Public Function CF_Scorpora(ByVal pCF As String, Optional ByRef pMsg As String = "", Optional ByVal pVerificaComune As Boolean = False) As DatiCodiceFiscaleScorporato
        Dim lRit As New DatiCodiceFiscaleScorporato
        lRit.CF_Completo = ""
        lRit.DatiComuneNascita = New CFiscali_DatiComune
        Dim lCF As String = If(pCF, "").Trim.ToUpper
        pMsg = ""

        If lCF.Length <> 16 OrElse Not System.Text.RegularExpressions.Regex.IsMatch(lCF, "^[A-Z]{6}[0-9LMNPQRSTUV]{2}[A-Z][0-9LMNPQRSTUV]{2}[A-Z][0-9LMNPQRSTUV]{3}[A-Z]$") Then
            pMsg = "Il codice fiscale non è nel formato corretto"
            Return lRit
        End If
        If CF_CarattereDiControllo(lCF.Substring(0, 15)) <> lCF.Substring(15, 1) Then
            pMsg = "Il carattere di controllo del codice fiscale non è corretto"
            Return lRit
        End If

        Dim lCF2 As String = CF_TogliOmocodia(lCF)
        Dim lAnno As Integer = CInt(lCF2.Substring(6, 2))
        Dim lMese As Integer = cCF_Mesi.IndexOf(lCF2(8)) + 1
        Dim lGiorno As Integer = CInt(lCF2.Substring(9, 2))
        Dim lFemmina As Boolean = lGiorno > 40
        If lFemmina Then lGiorno -= 40
        If lMese = 0 OrElse lGiorno < 1 OrElse lGiorno > 31 Then
            pMsg = "La data di nascita del codice fiscale non è valida"
            Return lRit
        End If
        lAnno += If(lAnno > Today.Year Mod 100, 1900, 2000)
        Try
            lRit.DataNascita = New Date(lAnno, lMese, lGiorno)
        Catch ex As ArgumentOutOfRangeException
            pMsg = "La data di nascita del codice fiscale non è valida"
            Return lRit
        End Try

        lRit.Sesso = MainDB.TrovaCollezioneGlobale("Sesso").TrovaIlPrimoDalValoreDelCampo("Valore", IIf(lFemmina, eSesso.Femmina, eSesso.Maschio))
        lRit.DatiComuneNascita = MainGestoreFiscali.TrovaComune("", "", lCF2.Substring(11, 4), False, True)
        If pVerificaComune AndAlso lRit.DatiComuneNascita.MessaggioErrore <> "" Then
            pMsg = lRit.DatiComuneNascita.MessaggioErrore
            Return lRit
        End If
        lRit.CF_Completo = lCF
        Return lRit
    End Function

    ''' <summary>
    ''' Shows the list of the F24 telematic flows.
    ''' </summary>
    Public Sub F24_MostraFileTelematici(ByVal pForm As Form)
        Dim lRiferimento As New CPerCollection(True, Nothing, MainDB)
        lRiferimento.CaricaElementi(GetType(CFlussoF24), "", False, TipoCaricamentoFigli.Delegato)
        MainController.CreaForm(lRiferimento, Nothing, Nothing, pForm)
    End Sub

    ''' <summary>
    ''' Shows the leading intervention of a registration on its link, and enables the button
    ''' that removes it only when there is one.
    ''' </summary>
    Public Sub CLPC_AggiornaStatoLnkInterventoTrainante(ByRef pRegistrazione As CRegistrazioneContabile, pLnkInterventoTrainante As LinkLabel,
                                                        pCmdAnnullaInterventoTrainante As MSButton)
        Dim lTrainante As CRegistrazioneContabile = pRegistrazione.LinkRegistrazioneCLPCTrainante
        If AssignedAndSet(lTrainante) Then
            pLnkInterventoTrainante.Text = lTrainante.CreaDescrizioneBreve
            pCmdAnnullaInterventoTrainante.Enabled = pLnkInterventoTrainante.Enabled
        Else
            pLnkInterventoTrainante.Text = "Nessun intervento trainante"
            pCmdAnnullaInterventoTrainante.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick the leading intervention among the certified extraordinary
    ''' registrations of the same condominium (the registration itself excluded).
    ''' </summary>
    Public Sub CLPC_CmdInterventoTrainante_Click(pFormRichiedente As Form, ByRef pRegistrazione As CRegistrazioneContabile,
                                                 pLnkInterventoTrainante As LinkLabel, pCmdAnnullaInterventoTrainante As MSButton)
        Dim lScelte As New CPerCollection(True, Nothing, MainDB)
        lScelte.CaricaElementi(GetType(CRegistrazioneContabile))
        lScelte.ListaCondizioni.AggiungiFiltro("", "Certificazione_Straordinaria", " = ", MainDB.SqlString("S"))
        lScelte.ListaCondizioni.AggiungiFiltro("", "Id", " <> ", pRegistrazione.Id)
        If AssignedAndSet(pRegistrazione.LinkEsercizio) Then
            lScelte.ListaCondizioni.AggiungiFiltro("", "Id_Esercizio", " = ", pRegistrazione.LinkEsercizio.Id)
        End If
        lScelte.ListaOrdinamenti.Add("Data")
        lScelte.Carica()

        Dim lScelta As CRegistrazioneContabile = TryCast(lScelte.SceglineUno(Nothing, pLnkInterventoTrainante, pFormRichiedente), CRegistrazioneContabile)
        If AssignedAndSet(lScelta) Then pRegistrazione.LinkRegistrazioneCLPCTrainante = lScelta
        CLPC_AggiornaStatoLnkInterventoTrainante(pRegistrazione, pLnkInterventoTrainante, pCmdAnnullaInterventoTrainante)
    End Sub
    ''' <summary>
    ''' The branch of the default cash desk used by the 770 CSV import for the condominiums it
    ''' creates: the bank of type "cash" named CASSA and its branch, made (and saved) when missing.
    ''' Nothing when they cannot be saved.
    ''' </summary>
    Public Function CSV_770_AggiungiCassaDefault() As CFiliale
        Dim lTipoCassa As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiBanca").TrovaIlPrimoDalValoreDelCampo("Valore", CInt(eTipoBanca.eTB_Cassa))
        Dim lBanche As New CPerCollection(True, Nothing, MainDB)
        lBanche.CaricaElementi(GetType(CBanca))
        lBanche.ListaCondizioni.AggiungiFiltro("", "Nome", " = ", MainDB.SqlString("CASSA"))
        lBanche.Carica()

        Dim lBanca As CBanca
        If lBanche.Count > 0 Then
            lBanca = lBanche(0)
        Else
            lBanca = New CBanca
            lBanca.Nome = "CASSA"
            lBanca.Codice = "CASSA"
            lBanca.LinkTipo = lTipoCassa
            If lBanca.Persisti(True, True) <> SqlRisultato.srOk Then Return Nothing
        End If

        Dim lFiliali As New CPerCollection(True, Nothing, MainDB)
        lFiliali.CaricaElementi(GetType(CFiliale))
        lFiliali.ListaCondizioni.AggiungiFiltro("", "Id_Banca", " = ", lBanca.Id)
        lFiliali.Carica()
        If lFiliali.Count > 0 Then Return lFiliali(0)

        Dim lFiliale As New CFiliale
        lFiliale.LinkBanca = lBanca
        lFiliale.Nome = "CASSA"
        If lFiliale.Persisti(True, True) <> SqlRisultato.srOk Then Return Nothing
        Return lFiliale
    End Function

    ''' <summary>
    ''' Gives a condominium created by the 770 CSV import its default cash account at pFiliale
    ''' (saved at once); with pPersisti the condominium is saved too.
    ''' </summary>
    Public Function CSV_770_AggiungiContoCorrenteDefault(ByVal pPersisti As Boolean, ByVal pCondominio As CCondominio, ByVal pFiliale As CFiliale) As CPonteCondominioConto
        Dim lConto As New CContoCorrente
        lConto.Descrizione = "CASSA"
        lConto.LinkFiliale = pFiliale
        lConto.IntestatoA = pCondominio.Nome
        If lConto.Persisti(True, True) <> SqlRisultato.srOk Then Return Nothing

        Dim lPonte As CPonteCondominioConto = CType(pCondominio.PontiContiCorrenti.AggiungiNuovo(), CPonteCondominioConto)
        lPonte.LinkConto = lConto
        lPonte.Attivo = True
        If pPersisti Then pCondominio.Persisti(True, True)
        Return lPonte
    End Function
    ''' <summary>
    ''' Prepares a bonus-expense certification for the checks: the condominium and the fiscal
    ''' year are asked (with pChiediDati), then its payments, allocation and communications are
    ''' built. False when cancelled or when there is nothing to certify.
    ''' </summary>
    Public Function CertificazioneStraordinaria_InizializzaPerVerifica(ByVal pForm As Form, ByRef pCertificazione As CCertificazioneSpeseStraordinarie, ByVal pChiediDati As Boolean) As Boolean
        If pChiediDati Then
            Dim lCondominio As CCondominio = SelezionaCondominio(pForm, Nothing, False, Nothing, eTipoSceltaCollection.NonDefinito, True)
            If Not AssignedAndSet(lCondominio) Then Return False
            Dim lAnno As String = InputBox("Anno fiscale della certificazione", "CERTIFICAZIONE SPESE STRAORDINARIE", CStr(pCertificazione.AnnoFiscale))
            If Not IsNumeric(lAnno) Then Return False
            pCertificazione.AnnoFiscale = CInt(lAnno)
            pCertificazione.Condomini.Clear()
            pCertificazione.Condomini.AggiungiNuovo(lCondominio)
        End If

        pCertificazione.GetRegistrazioni(True, eTipoOrdinamento.eTO_Data)
        If pCertificazione.Registrazioni.Count = 0 Then
            MSMsgBox("Nessun pagamento di spese straordinarie certificate nell'anno fiscale " & pCertificazione.AnnoFiscale, , MsgBoxStyle.Information)
            Return False
        End If
        pCertificazione.CreaCertificazioneTelematica(pCertificazione.Registrazioni)
        Return True
    End Function
    ''' <summary>
    ''' One model of the fiscal year per condominium of pDettagli (rows of type pTipoDettaglio, each with its
    ''' LinkCondominio), in the order the condominiums first appear, each built from the rows of its condominium.
    ''' </summary>
    Public Function FISCALI_InizializzaModelliPerCondominio(Of TModello As {CFiscali_Modello, New})(ByVal pDettagli As CPerCollection, ByVal pTipoDettaglio As Type, ByVal pAnnoFiscale As Integer) As CPerCollection
        Dim lRit As New CPerCollection(GetType(TModello))
        Dim lPerCondominio As New Dictionary(Of Integer, CPerCollection)
        Dim lOrdine As New List(Of CCondominio)

        For Each lD As Object In pDettagli
            Dim lCondominio As CCondominio = lD.LinkCondominio
            If Not lPerCondominio.ContainsKey(lCondominio.Id) Then
                lPerCondominio(lCondominio.Id) = New CPerCollection(pTipoDettaglio)
                lOrdine.Add(lCondominio)
            End If
            lPerCondominio(lCondominio.Id).AggiungiNuovo(lD)
        Next

        For Each lCondominio As CCondominio In lOrdine
            Dim lModello As New TModello
            lModello.LinkCondominio = lCondominio
            lModello.AnnoFiscale = pAnnoFiscale
            lModello.InizializzaModello(lPerCondominio(lCondominio.Id), MainGestoreFiscali.Catalogo_NuovoInvio)
            lRit.AggiungiNuovo(lModello)
        Next
        Return lRit
    End Function

End Module
