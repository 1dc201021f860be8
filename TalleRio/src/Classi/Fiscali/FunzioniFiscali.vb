''' <summary>
''' Builds the fixed-length records of the fiscal telematic files (770, CU): 1900 characters per
''' record, "tipo record" in column 1, a positional part, then non-positional fields of 24
''' characters (8 of code, 16 of value), blanks up to column 1897, "A" in column 1898 and CR LF.
''' </summary>
Public Module FunzioniFiscali

    Public Const LunghezzaRecord As Integer = 1900
    Public Const InizioCampiNonPosizionali As Integer = 90
    Public Const FineCampiNonPosizionali As Integer = 1889

    ''' <summary>
    ''' Text field of the positional part: upper case, left aligned, cut or padded to pLunghezza.
    ''' </summary>
    Public Function FISCALI_CampoAN(ByVal pValore As String, ByVal pLunghezza As Integer) As String
        Dim lValore As String = If(pValore, "").ToUpper
        If lValore.Length > pLunghezza Then Return lValore.Substring(0, pLunghezza)
        Return lValore.PadRight(pLunghezza)
    End Function

    ''' <summary>
    ''' Numeric field of the positional part: right aligned, zero padded.
    ''' </summary>
    Public Function FISCALI_CampoNU(ByVal pValore As Long, ByVal pLunghezza As Integer) As String
        Dim lValore As String = Math.Abs(pValore).ToString
        If lValore.Length > pLunghezza Then Return lValore.Substring(lValore.Length - pLunghezza)
        Return lValore.PadLeft(pLunghezza, "0"c)
    End Function

    ''' <summary>
    ''' A whole record from its positional part (record type first) and its non-positional fields.
    ''' Nothing when the fields do not fit the record.
    ''' </summary>
    Public Function FISCALI_CreaRecord(ByVal pParteFissa As String, ByVal pCampiNonPosizionali As List(Of String)) As String
        Dim lTesto As String = FISCALI_CampoAN(pParteFissa, InizioCampiNonPosizionali - 1)
        Dim lCampi As String = ""
        If pCampiNonPosizionali IsNot Nothing Then lCampi = String.Join("", pCampiNonPosizionali)
        If lCampi.Length > FineCampiNonPosizionali - InizioCampiNonPosizionali + 1 Then Return Nothing
        lTesto &= lCampi
        lTesto = lTesto.PadRight(LunghezzaRecord - 3) & "A" & vbCrLf
        Return lTesto
    End Function

    ''' <summary>
    ''' Amount of a non-positional field: euro cents with a comma, no thousands separator.
    ''' </summary>
    Public Function FISCALI_ImportoNP(ByVal pImporto As Decimal) As String
        Return Format(Math.Round(pImporto, 2), "0.00").Replace(".", ",")
    End Function

    ''' <summary>
    ''' Date of a non-positional field: DDMMYYYY.
    ''' </summary>
    Public Function FISCALI_DataNP(ByVal pData As Date) As String
        If pData = Date.MinValue Then Return ""
        Return Format(pData, "ddMMyyyy")
    End Function

    ''' <summary>
    ''' Record A of a fiscal file: "A", 14 blanks, supply code with the year after the fiscal year
    ''' (e.g. CUR25), supplier type "10" (intermediary) and the intermediary's fiscal code. Empty
    ''' (no file) without presentation data.
    ''' </summary>
    Public Function FISCALI_CreaRecordTesta(ByVal pInvio As CFiscali_Invio, ByVal pCodiceFornitura As String, ByVal pGruppoLog As String) As String
        If pInvio.DatiPresentazione Is Nothing OrElse pInvio.DatiPresentazione.Intermediario_CF = "" Then
            LOG_AggiungiMessaggio(pInvio.Log, New CMessaggio(My.Resources.Lvw_Errore16, "Dati di presentazione (intermediario) mancanti", pGruppoLog))
            Return ""
        End If
        Dim lFornitura As String = pCodiceFornitura & Format((pInvio.AnnoFiscale + 1) Mod 100, "00")
        Return FISCALI_CreaRecord("A" & Space(14) & FISCALI_CampoAN(lFornitura, 5) & "10" & FISCALI_CampoAN(pInvio.DatiPresentazione.Intermediario_CF, 16), Nothing)
    End Function

    ''' <summary>
    ''' Record Z: "Z", 14 blanks, then the number of B, C, D, E, G, H records (9 digits each)
    ''' counted in the text of the models.
    ''' </summary>
    Public Function FISCALI_CreaRecordCoda(ByVal pInvio As CFiscali_Invio) As String
        Dim lTipi As String = "BCDEGH"
        Dim lConta(lTipi.Length - 1) As Integer
        For Each lModello As CFiscali_Modello In pInvio.Modelli
            Dim lTesto As String = lModello.CreaTesto(lModello.GetGruppoLogCondominio)
            For Each lRiga As String In lTesto.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                If lRiga.Length > 0 AndAlso lTipi.IndexOf(lRiga(0)) >= 0 Then lConta(lTipi.IndexOf(lRiga(0))) += 1
            Next
        Next
        Dim lParte As String = "Z" & Space(14)
        For lIndice As Integer = 0 To lTipi.Length - 1
            lParte &= FISCALI_CampoNU(lConta(lIndice), 9)
        Next
        Return FISCALI_CreaRecord(lParte, Nothing)
    End Function

    ''' <summary>
    ''' Shows the send types of a submission for the user to check (new, substitution or
    ''' cancellation with the protocol replaced); True when confirmed and every type is valid.
    ''' </summary>
    Public Function FISCALI_ChiediTipologieInvio(ByVal pInvio As CFiscali_Invio, ByRef pTipologie As CPerCollection, ByVal pPuòModificareTipo As Boolean) As Boolean
        If pTipologie Is Nothing OrElse pTipologie.Count = 0 Then Return True
        MainController.CreaForm(pTipologie, pInvio, Nothing, Nothing, Nothing, Nothing, pInvio, False, True)
        If MainController.LastModalResult <> DialogResult.OK Then Return False
        Return pInvio.VerificaTipologieInvio(pTipologie, pInvio.GetGruppoLogInformazioni, True) = eFiscali_RisultatoVerificaDati.Ok
    End Function

    ''' <summary>
    ''' Applies the previous submissions the services report to the send types. Rows are
    ''' "02|condominium fiscal code|payee code|protocol|outcome (1 accepted)|type code" (or "03|..."
    ''' for a payee); the type of the model (and payee) gets the protocol and, with pSuggerisci,
    ''' the send type the previous one calls for.
    ''' </summary>
    Public Sub FISCALI_AggiornaTipologieDaInviiPrecedenti(ByVal pInvio As CFiscali_Invio, ByVal pTipologie As CPerCollection, ByVal pDati As List(Of String), ByVal pSuggerisci As Boolean)
        If pTipologie Is Nothing OrElse pDati Is Nothing Then Exit Sub
        For Each lRiga As String In pDati
            Dim lCampi() As String = lRiga.Split("|"c)
            If lCampi.Length < 6 Then Continue For
            Dim lCF As String = lCampi(1).Trim.ToUpper
            Dim lCodice As String = lCampi(2).Trim.ToUpper
            For Each lTipo As CFiscali_TipologiaInvio In pTipologie
                If lTipo.LinkModello Is Nothing OrElse Not AssignedAndSet(lTipo.LinkModello.LinkCondominio) Then Continue For
                If lTipo.LinkModello.LinkCondominio.CodiceFiscale.Trim.ToUpper <> lCF Then Continue For
                If lCodice <> "" AndAlso lTipo.GetCodiceContribuente.ToUpper <> lCodice Then Continue For
                Dim lEsito As Boolean = pInvio.GetBooleanoEsitoDaCodiceServer(lCampi(4).Trim)
                If lEsito Then lTipo.ProtocolloTelematico = lCampi(3).Trim
                If pSuggerisci Then
                    Dim lSuggerito As CCatalogo = pInvio.SuggerisciTipoInvioDaInvioPrecedente(lCampi(3).Trim, lEsito, lCampi(5).Trim)
                    If AssignedAndSet(lSuggerito) Then lTipo.LinkTipo = lSuggerito
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Shows the submissions of a fiscal year for the condominiums with the service and the sending
    ''' active (see the overload).
    ''' </summary>
    Public Sub FISCALI_MostraRiepilogoInvii(ByVal pServizio As CGestoreServizi_Fiscale, ByVal pAnnoFiscale As Integer, ByVal pTitolo As String)
        Dim lCondomini As New List(Of CCondominio)
        For Each lServ As CGestoreServizi_Fiscale_Condominio In pServizio.GetServiziCondominiAttiviConInvio
            lCondomini.Add(lServ.LinkCondominio)
        Next
        If lCondomini.Count = 0 Then
            MSMsgBox("Nessun condominio con il servizio di invio attivo", , MsgBoxStyle.Information)
            Exit Sub
        End If
        FISCALI_MostraRiepilogoInvii(pServizio.LinkTipo.Valore, pAnnoFiscale, pTitolo, lCondomini)
    End Sub

    ''' <summary>
    ''' Asks the services (stato_invii_precedenti2.php, the request "01|service" then one
    ''' "02|condominium fiscal code|" row per condominium) for the submissions of a fiscal year and
    ''' shows them: rows "02|cf|code|protocol|outcome|type", "03|cf|code" for none. The messages shown
    ''' are returned.
    ''' </summary>
    Public Function FISCALI_MostraRiepilogoInvii(ByVal pCodiceServizio As String, ByVal pAnnoFiscale As Integer, ByVal pTitolo As String, ByVal pCondomini As IEnumerable(Of CCondominio)) As List(Of CMessaggio)
        Dim lLog As New List(Of CMessaggio)
        Dim lGruppo As String = pTitolo
        Dim lRichiesta As String = "01|" & pCodiceServizio
        Dim lCondomini As New Dictionary(Of String, CCondominio)
        For Each lCondominio As CCondominio In pCondomini
            Dim lCF As String = lCondominio.CodiceFiscale.Trim.ToUpper
            If lCF = "" OrElse lCondomini.ContainsKey(lCF) Then Continue For
            lCondomini(lCF) = lCondominio
            lRichiesta &= vbNewLine & "02|" & lCF & "|"
        Next

        Dim lFile As String = IO.Path.Combine(IO.Path.GetTempPath, "Richiesta_riepilogo_invii.txt")
        Dim lRighe As New List(Of String)
        Try
            IO.File.WriteAllText(lFile, lRichiesta)
            Dim lURL As String = MainGestoreServizi.GetURLBase(True) & "/servizi/fiscali_" & pCodiceServizio.ToLower & "/script/stato_invii_precedenti2.php?" & WEB_StringaLogin(Nothing)
            lURL &= "&servizio=" & pCodiceServizio & "&anno_fiscale=" & pAnnoFiscale
            Dim lRisposta As String = WEBClient_UploadFile(lURL, lFile, lLog, lGruppo, 300000)
            If lRisposta <> "" Then
                Dim lCP As New CGestoreServizi_ElaboraRisposta
                If lCP.LeggiRisposta(lRisposta.Replace(vbNewLine & "|", "|"), lLog, lGruppo, "") = GS_ElaboraRisposta_CodiciErrore.Nessuno Then
                    lRighe.AddRange(lCP.RighePersonalizzate)
                End If
            End If
        Catch ex As Exception
            lLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, lGruppo))
        End Try

        Dim lConInvii As New List(Of String)
        For Each lRiga As String In lRighe
            Dim lCampi() As String = lRiga.Split("|"c)
            If lCampi.Length < 5 OrElse (lCampi(0) <> "02" AndAlso lCampi(0) <> "03") Then Continue For
            Dim lCF As String = lCampi(1).Trim.ToUpper
            Dim lNome As String = lCF
            If lCondomini.ContainsKey(lCF) Then lNome = lCondomini(lCF).Nome & " (C.F. " & lCF & ")"
            Dim lEsito As Boolean = lCampi(4).Trim = "1"
            Dim lTesto As String = "Protocollo " & lCampi(3).Trim
            If lCampi(2).Trim <> "" Then lTesto = lCampi(2).Trim & " - " & lTesto
            If lCampi.Length > 5 AndAlso lCampi(5).Trim <> "" Then lTesto &= " - tipo " & lCampi(5).Trim
            lTesto &= IIf(lEsito, " - accettato", " - scartato")
            lLog.Add(New CMessaggio(IIf(lEsito, My.Resources.Lvw_Ok16, My.Resources.Lvw_Errore16), lTesto, lNome))
            If Not lConInvii.Contains(lCF) Then lConInvii.Add(lCF)
        Next
        For Each lCF As String In lCondomini.Keys
            If Not lConInvii.Contains(lCF) Then lLog.Add(New CMessaggio(My.Resources.Lvw_Warning16, "Nessun invio per l'anno fiscale " & pAnnoFiscale, lCondomini(lCF).Nome & " (C.F. " & lCF & ")"))
        Next

        Dim lFrm As New frmMessaggio
        lFrm.Carica(eTipoFrmMessaggio.eMSGeventi, lLog, pTitolo)
        Return lLog
    End Function
    ''' <summary>
    ''' The commands of a submission's editor: create the telematic file (in the service's folder
    ''' of the year, or where the user chooses) and send it to the services.
    ''' </summary>
    Public Sub FISCALI_AggiungiProcedureInvio(ByVal pInvio As CFiscali_Invio, ByVal pProcedure As CPerProcedureList)
        If pProcedure Is Nothing Then Exit Sub
        Dim lCrea As New CPerProcedura(pInvio)
        lCrea.Nome = "Crea file telematico"
        lCrea.EventManager.OnEvent = Sub(vSender As Object) FISCALI_CreaFileInvio(pInvio, True)
        lCrea.EventManager.OnEnabled = Sub(vSender As Object) CType(vSender, CPerProcedura).Enabled = pInvio.PermettiCreaFile
        pProcedure.Add(lCrea)

        Dim lInvia As New CPerProcedura(pInvio)
        lInvia.Nome = "Invia file telematico"
        lInvia.EventManager.OnEvent = Sub(vSender As Object) FISCALI_InviaFile(pInvio)
        lInvia.EventManager.OnEnabled = Sub(vSender As Object) CType(vSender, CPerProcedura).Enabled = pInvio.PermettiInvioFile
        pProcedure.Add(lInvia)
    End Sub

    ''' <summary>
    ''' Creates the telematic file of a submission: with pChiediPercorso the user confirms the
    ''' path proposed in the service's folder. The path of the file made, "" when not made.
    ''' </summary>
    Public Function FISCALI_CreaFileInvio(ByVal pInvio As CFiscali_Invio, ByVal pChiediPercorso As Boolean) As String
        Dim lCartella As String = ""
        Try
            lCartella = MainGestoreFiscali.GetCartella(pInvio.GetServizio, pInvio.AnnoFiscale, pInvio.GetGruppoLogInformazioni)
        Catch ex As Exception
            lCartella = IO.Path.GetTempPath
        End Try
        Dim lPercorso As String = IO.Path.Combine(lCartella, pInvio.SuggerisciNomeFile)
        If pChiediPercorso Then
            Using lDialogo As New SaveFileDialog
                lDialogo.InitialDirectory = lCartella
                lDialogo.FileName = IO.Path.GetFileName(lPercorso)
                lDialogo.Filter = "File telematico|*." & pInvio.GetEstensioneFile & "|Tutti i file|*.*"
                If lDialogo.ShowDialog() <> DialogResult.OK Then Return ""
                lPercorso = lDialogo.FileName
            End Using
        End If
        If pInvio.CreaFile(lPercorso) Then
            If pChiediPercorso Then MSMsgBox("File creato correttamente in " & vbNewLine & lPercorso, , MsgBoxStyle.Information)
            Return lPercorso
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Creates the file of a submission in the service's folder and sends it to the services; the
    ''' outcome is shown.
    ''' </summary>
    Public Function FISCALI_InviaFile(ByVal pInvio As CFiscali_Invio) As Boolean
        Dim lPercorso As String = FISCALI_CreaFileInvio(pInvio, False)
        If lPercorso = "" Then Return False
        Dim lLog As New List(Of CMessaggio)
        Dim lRit As Boolean = pInvio.UploadFile(lLog, lPercorso, False)
        If lLog.Count > 0 Then
            Dim lFrm As New frmMessaggio
            lFrm.Carica(eTipoFrmMessaggio.eMSGeventi, lLog, "INVIO FILE " & pInvio.GetNomeModello.ToUpper)
        End If
        Return lRit
    End Function
    ''' <summary>
    ''' Links the models of a submission (and their send types) to it, so that they reach its
    ''' presentation data while they are checked and written.
    ''' </summary>
    Public Sub FISCALI_CollegaModelliAInvio(ByVal pInvio As CFiscali_Invio)
        For Each lModello As CFiscali_Modello In pInvio.Modelli
            Dim lCampo As CPerLinkField = DirectCast(lModello.getCampo("Id_Invio"), CPerLinkField)
            If lCampo.LinkedElement IsNot pInvio Then lCampo.LinkedElement = pInvio
            For Each lTipo As CFiscali_TipologiaInvio In lModello.TipologieInvii
                If lTipo.LinkModello Is Nothing Then lTipo.LinkModello = lModello
            Next
        Next
    End Sub
End Module