' Collects and records ceded-credit and invoice-discount options for the certification's detail
' records in mCertificazione.Record1. RiepilogoOpzioni reads the credits already attached to each
' record's personal detail and lists them in a frmMessaggio. CostruisciOpzioniDaCIR_Orfani takes
' CIR communication details for a chosen supplier that have no linked credit and lets the user
' pick some. It matches each pick to records, and AggiungiOpzioni_SalvaOpzione creates, attaches
' and persists a credit for each match before the CIR detail is linked and persisted. After
' creating credits, records are reloaded from their personal details and the list view is
' refreshed.
Imports Melreno.Data.GestioneDB
Imports MSForms
Imports System.Net.Mail
Imports TalleRio.FunzioniGlobali
Imports TalleRio.FunzioniEStampeBralaTix
Imports IText = iTextSharp.text
Imports ITextConst = iTextSharp.text.pdf
Imports System.Drawing.Text
Imports MessaggiTrayGeco

Partial Public Class frmCertificazioneSpeseStraordinarie
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds one message per ceded credit across all records and skips records without a personal
    ''' detail. The summary form opens only when at least one credit exists; otherwise a warning box
    ''' is shown.
    ''' </summary>
    Public Sub RiepilogoOpzioni()
        Dim ceSTD As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio
        Dim ceCCDD As CCLPC_CreditoCeduto
        Dim old_Ass As String = ""
        Dim ceMsg As CMessaggio
        Dim listaMessaggi As New List(Of CMessaggio)
        Dim eMsg As frmMessaggio

        For Each ceSTD In mCertificazione.Record1

            If (ceSTD.LinkCLPDettaglioPersonale IsNot Nothing) Then
                For Each ceCCDD In ceSTD.LinkCLPDettaglioPersonale.CreditiCeduti
                    ceMsg = New CMessaggio(Nothing, "", "", "", False)
                    ceSTD.CalcolaTipoInterventoInizio(old_Ass)
                    ' The group heading is the cession type's short description, then " - ", then
                    ' the text in old_Ass after CalcolaTipoInterventoInizio has been called with
                    ' it.
                    old_Ass = ceCCDD.LinkTipoCessione.DescrizioneBreve & " - " & old_Ass

                    ' A date equal to Nothing, the type's default value, counts as unset and adds
                    ' nothing to the heading.
                    If (ceCCDD.DataCessione <> Nothing) Then
                        old_Ass = Txt_ConcatenaStringa(FormattaData(ceCCDD.DataCessione, eTipoFormatoData.eFTD_ItalianoCorto), old_Ass, " - ", False)
                    End If

                    ceMsg.Gruppo = old_Ass
                    ceMsg.Testo = GetDescrizioneOpzionePerScelta(ceCCDD, True)
                    ' Oggetto keeps the credit itself next to the displayed texts, so each line in
                    ' the form refers back to its source object.
                    ceMsg.Oggetto = ceCCDD
                    listaMessaggi.Add(ceMsg)
                Next ceCCDD

            End If

        Next ceSTD

        If (listaMessaggi.Count > 0) Then
            eMsg = New frmMessaggio()
            eMsg.Carica(eTipoFrmMessaggio.Messaggio_Generico, listaMessaggi _
                        , "RIEPILOGO", "", "Cessione del credito / sconto in fattura", "Dettagli")
        Else
            MSMsgBox("Non ci sono dati da visualizzare", Nothing, MsgBoxStyle.Exclamation)
        End If

    End Sub

    ''' <summary>
    ''' old_str is handed to each Calcola* call and read straight after it. The pieces are joined in
    ''' order: bank, payment type, amount, description. The amount uses ": " instead of " - ". CDec
    ''' raises InvalidCastException if the amount string cannot be converted.
    ''' </summary>
    Private Function GetDescrizioneSceltaOpzione(ByRef pRegistrazione As CCertificazioneSpeseStraordinarie_Registrazione) As Object
        Dim old_Ass As String = ""
        Dim old_str As String = ""

        pRegistrazione.CalcolaTipoBanca(old_str)
        old_Ass = Txt_ConcatenaStringa(old_Ass, old_str, " - ", False)

        pRegistrazione.CalcolaTipoPagamento(old_str)
        old_Ass = Txt_ConcatenaStringa(old_Ass, old_str, " - ", False)

        pRegistrazione.CalcolaImportoPagato(old_str)
        old_Ass = Txt_ConcatenaStringa(old_Ass, FormattaValuta(CDec(old_str), True, 0, " ") _
                                           , ": ", False)

        old_Ass = Txt_ConcatenaStringa(old_Ass, pRegistrazione.Descrizione, " - ", False)

        GetDescrizioneSceltaOpzione = old_Ass
    End Function

    ''' <summary>
    ''' Nothing happens unless a supplier anagrafica is chosen. Messages from every step collect in
    ''' lstError and are shown together at the end.
    ''' </summary>
    Public Sub CostruisciOpzioniDaCIR_Orfani()
        Dim ceANA As CAnagrafica

        ceANA = FunzioniEStampeBralaTix.SelezionaAnagrafica(Me, cmdGestisciCeditiSconti)

        If (AssignedAndSet(ceANA)) Then
            Dim ceSCEL As CScelta
            Dim ceCIC As CCIR_Comunicazioni
            Dim ceCId As CCIR_Comunicazioni_Dettaglio
            Dim ceComu As CCIR_Comunicazione
            Dim ceComuDett As CCIR_Comunicazione_Dettaglio
            Dim ceSTD As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio
            Dim lstError As List(Of CMessaggio)
            Dim ceMsg As cmessaggio

            ' The CIR communications for the certification's condominium are prepared with their
            ' orphan details included, and they are the only source of candidates.
            ceCIC = mCertificazione.CertificazioneTelematica.InizializzaCIR_ComunicazioniConOrfani(mCertificazione.GetCondominio())
            lstError = New List(Of CMessaggio)
            Dim countOk As Integer = 0
            ' Each CScelta keeps its CIR detail in LinkOggetto, so the user's selection leads
            ' straight back to the detail to link.
            Dim ceCC As New CPerCollection(GetType(CScelta))
            Dim ceColl As CPerCollection
            Dim old_Ass As String = ""
            Dim riferimentoUnita As String
            For Each ceCId In ceCIC.Dettagli
                If (AssignedAndSet(ceCId.LinkComunicazione)) Then
                    ceComu = ceCId.LinkComunicazione
                    For Each ceComuDett In ceComu.Dettagli
                        ' A detail is offered only if it has no linked credit and its supplier tax
                        ' code equals the chosen supplier's, ignoring case.
                        If (Not AssignedAndSet(ceComuDett.LinkCreditoCeduto) AndAlso ceComuDett.Fornitore_CF.ToLower = ceANA.CodiceFiscale.ToLower) Then
                            Dim ceSCELL As CScelta

                            ceSCELL = ceCC.AggiungiNuovo()
                            ceSCELL.Gruppo = ceComuDett.GetRiferimento()
                            riferimentoUnita = UI_GetStringaCatastale(ceComuDett.UI_Sezione, ceComuDett.UI_Foglio, ceComuDett.UI_Particella, ceComuDett.UI_EstensioneParticella, ceComuDett.UI_Subalterno)
                            ceSCELL.Testo = "C.F. soggetto: " & ceComuDett.Soggetto_CF & " - unità " & riferimentoUnita
                            ceSCELL.LinkOggetto = ceComuDett

                        End If
                    Next ceComuDett
                End If
            Next ceCId

            If (ceCC.Count > 0) Then
                Dim ceRic As CCLPC_CreditoCeduto
                Dim ceCompletato As Boolean

                ' Search and multi-selection must be set before SceglineMolti opens the choice
                ' window.
                ceCC.StatoDiRicerca = True
                ceCC.MultiSelezione = True
                ceCC.TipoScelta = eTipoSceltaCollection.CLPC_CIR_MovimentiDaIncludere
                ceColl = ceCC.SceglineMolti(Me, , frmMain, , Me, Me)
                ' An empty selection skips saving, the reload and the refresh entirely.
                If (COLL_IsNotEmpty(ceColl)) Then
                    For Each ceSCEL In ceColl
                        ceComuDett = ceSCEL.LinkOggetto
                        ceCompletato = False
                        ' A record matches on three keys: intervention type value, subject tax
                        ' code (case-insensitive) and unit code (case-insensitive). The loop does
                        ' not stop at a match. Each matching record gets its own credit, the
                        ' detail's link ends on the last one saved, and countOk grows with each
                        ' successful persist.
                        For Each ceSTD In mCertificazione.Record1
                            If (ceSTD.LinkCertificazioneUI.LinkIntervento.LinkTipo.Valore = ceComuDett.LinkComunicazione.LinkTipoIntervento.Valore _
                                AndAlso ceSTD.Soggetto_CodiceFiscale.ToLower = ceComuDett.Soggetto_CF.ToLower _
                                AndAlso ceSTD.LinkCertificazioneUI.Codice.ToLower = ceComuDett.UI_Identificativo.ToLower) Then
                                ceRic = AggiungiOpzioni_SalvaOpzione(lstError, ceSTD, ceANA, ceComuDett.Fornitore_DataCessione, ceComuDett.Soggetto_ImportoOpzione, ceComuDett.LinkTipoCessione, ceComuDett.LinkTipoCessionario)
                                ' Nothing means the personal detail was not saved;
                                ' AggiungiOpzioni_SalvaOpzione has already logged that error.
                                If (ceRic IsNot Nothing) Then
                                    ceCompletato = True
                                    ceComuDett.LinkCreditoCeduto = ceRic
                                    ' If persisting the link fails, an error is logged, but the
                                    ' selection still counts as completed, so no "Dato non
                                    ' associabile" warning follows.
                                    If (ceComuDett.Persisti(, , , , , , True) <> PerDB_RESP.RESP_OK) Then
                                        old_Ass = UI_GetStringaCatastale(ceComuDett.UI_Sezione, ceComuDett.UI_Foglio, ceComuDett.UI_Particella, ceComuDett.UI_EstensioneParticella, ceComuDett.UI_Subalterno)
                                        old_Ass = "C.F. soggetto: " & ceComuDett.Soggetto_CF & " - unità " & old_Ass
                                        ceMsg = New cmessaggio(My.Resources.Lvw_Errore16, old_Ass, ceComuDett.GetRiferimento)
                                        lstError.Add(ceMsg)
                                    Else
                                        countOk += 1
                                    End If
                                End If

                            End If
                        Next ceSTD

                        ' The warning appears when no record matched or every attempt to save a
                        ' credit failed.
                        If (Not ceCompletato) Then
                            old_Ass = ceComuDett.GetRiferimento() & vbNewLine
                            old_Ass &= " - C.F. soggetto: " & ceComuDett.Soggetto_CF
                            old_Ass &= " - unità " & UI_GetStringaCatastale(ceComuDett.UI_Sezione, ceComuDett.UI_Foglio, ceComuDett.UI_Particella, ceComuDett.UI_EstensioneParticella, ceComuDett.UI_Subalterno)
                            ceMsg = New cmessaggio(My.Resources.Lvw_WarningRed16, old_Ass, "Dato non associabile")
                            LOG_AggiungiMessaggio(lstError, ceMsg)
                        End If
                    Next ceSCEL

                    Dim ceColl_Old As CPerCollection

                    ' Every record with an anagrafica is reread from the cached personal details,
                    ' so data changed by the saves is reflected before the refresh.
                    ceColl_Old = mCertificazione.GetCacheDettagliPersonali()
                    For Each ceSTD In mCertificazione.Record1
                        If (AssignedAndSet(ceSTD.LinkAnagrafica)) Then
                            Call ceSTD.LeggiDatiDaDettaglioCLCP(ceColl_Old)
                            Call ceSTD.AssegnaSituazioneParticolare(True)
                        End If
                    Next ceSTD

                    ' countOk counts CIR details whose link was persisted, not the credits
                    ' created.
                    If (countOk > 0) Then
                        ceMsg = New cmessaggio(My.Resources.Lvw_Ok16, "Aggiornate " & CStr(countOk) & " comunicazioni", "Riepilogo")
                        lstError.Add(ceMsg)
                    End If

                    ' The list view is refreshed after any non-empty selection, while the message
                    ' form opens only if something was logged.
                    RefreshLvwRecord1()
                    If (lstError.Count > 0) Then
                        Dim eMsg As frmMessaggio
                        eMsg = New frmMessaggio()
                        eMsg.Carica(eTipoFrmMessaggio.Messaggio_Generico, lstError _
                                    , "RECUPERO DATI CIR", "", "Risultato operazione", "Dettagli")
                    End If

                End If
            Else
                ' The message appears whenever no unlinked detail exists for this supplier,
                ' whether or not there are CIR details at all.
                MSMsgBox("Non sono presenti modelli CIR con dettagli da poter recuperare, tutti i dettagli sono già collegati al soggetto/unità corretti", , MsgBoxStyle.Information)
            End If



        End If
    End Sub

    ''' <summary>
    ''' Creates a credit on the record's personal detail with the supplier as assignee, taking its
    ''' tax code and RagioneSociale. The amount is stored as ImportoManuale and the credit is marked
    ''' Accettato. The credit is returned only if the personal detail was persisted.
    ''' </summary>
    Private Function AggiungiOpzioni_SalvaOpzione(ByRef pLog As List(Of CMessaggio), ByRef pRecord1 As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio, ByRef pFornitore As CAnagrafica, ByVal pDataCessione As Date, ByVal pImporto As Decimal, ByVal pTipoCessione As CCatalogo, pTipoCessionario As CCatalogo) As CCLPC_CreditoCeduto
        Dim CLPD As CCLPC_DettaglioPersonale
        Dim CLPC_CDD As CCLPC_CreditoCeduto
        Dim msgOK As Boolean = False
        Dim old_Ass As String
        Dim ceColl As CPerCollection
        Dim ceMsg As CMessaggio

        CLPD = pRecord1.LinkCLPDettaglioPersonale
        CLPC_CDD = New CCLPC_CreditoCeduto

        CLPC_CDD.LinkDettaglioPersonale = CLPD
        CLPC_CDD.LinkFornitore = pFornitore
        CLPC_CDD.CodiceFiscaleCessionario = pFornitore.CodiceFiscale
        CLPC_CDD.RiferimentoCessionario = pFornitore.RagioneSociale
        CLPC_CDD.DataCessione = pDataCessione
        CLPC_CDD.ImportoManuale = pImporto
        CLPC_CDD.LinkTipoCessione = pTipoCessione
        CLPC_CDD.LinkTipoCessionario = pTipoCessionario
        CLPC_CDD.Accettato = True

        CLPD.CreditiCeduti.AggiungiNuovo(CLPC_CDD)
        ' old_Ass receives the record's reference, which is used only in the error message below.
        pRecord1.CalcolaRiferimentoDettaglio(old_Ass)

        ' Setting a different value and then restoring the original leaves SysUtils unchanged.
        ' This is done only while the state is psNoModificato, so its sole visible effect can be
        ' on State before Persisti runs.
        If (CLPD.State = PerState.psNoModificato) Then
            Dim bck_ambiti As String = CLPD.SysUtils

            CLPD.SysUtils = "dosjsfgj"
            CLPD.SysUtils = bck_ambiti
        End If

        ' Success depends only on persisting the owning personal detail; the new credit is never
        ' persisted separately.
        If (CLPD.Persisti(, , , , , , True) = PerDB_RESP.RESP_OK) Then
            msgOK = True
        Else
            ceMsg = New CMessaggio(My.Resources.Lvw_Errore16, pTipoCessione.Descrizione.ToUpper & ": errore nella memorizzazione dei dati", old_Ass, "", False)
            pLog.Add(ceMsg)
        End If

        ' Whatever the outcome, the record is reread from a one-item collection holding this
        ' personal detail, so it reflects the in-memory credits, including the one just added.
        ceColl = New CPerCollection(GetType(CCLPC_DettaglioPersonale))
        ceColl.AggiungiNuovo(CLPD)
        pRecord1.LeggiDatiDaDettaglioCLCP(ceColl)
        pRecord1.AssegnaSituazioneParticolare(True)

        ' Callers treat Nothing as a failed save and take no further step for it.
        If (msgOK) Then
            AggiungiOpzioni_SalvaOpzione = CLPC_CDD
        Else
            AggiungiOpzioni_SalvaOpzione = Nothing
        End If


    End Function
End Class
