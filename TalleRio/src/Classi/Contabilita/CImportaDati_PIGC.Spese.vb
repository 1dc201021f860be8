' The expense-entry helpers of the data import of CImportaDati_PIGC (its other parts are
' CImportaDati_PIGC.vb, .Condomini.vb, .Rate.vb, .LibroCassa.vb, .Preventivo.vb, .Incassi.vb, .RegistroAnagrafe.vb
' and CImportaDati_PIGC_Spese.vb).
Partial Public Class CImportaDati_PIGC

    ''' <summary>
    ''' Writes into pSpesa the line of the imported row: on pSottocapitolo, or on the person's quota
    ''' pQuota when there is no sub-account, with text "group - description" and amount pImporto.
    ''' A line with the same target and text is updated instead of added. False (and a log entry
    ''' in pGruppoLog) when the row has neither a sub-account nor a quota.
    ''' </summary>
    Public Function AggiornaSpesaRendiconto_Dettaglio(ByRef pSpesa As CRegistrazioneContabile, ByVal pNomeGruppo As String, ByVal pDescrizione As String, ByVal pSottocapitolo As CSottocapitolo,
                                                      ByVal pQuota As CQuotaPersona, ByVal pImporto As Decimal, ByVal pGruppoLog As String) As Boolean
        If Not AssignedAndSet(pSottocapitolo) AndAlso Not AssignedAndSet(pQuota) Then
            LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, Txt_ConcatenaStringa(pNomeGruppo, pDescrizione, " - ") & ": spesa senza sottocapitolo o nominativo", pGruppoLog, "", False))
            Return False
        End If
        Dim lTesto As String = Txt_ConcatenaStringa(pNomeGruppo, pDescrizione, " - ")
        Dim lRiga As CRegistrazioneContabile_Dettaglio = Nothing
        For Each lDett As CRegistrazioneContabile_Dettaglio In pSpesa.Dettagli.Validi(True)
            Dim lStessoTarget As Boolean
            If AssignedAndSet(pSottocapitolo) Then
                lStessoTarget = AssignedAndSet(lDett.LinkSottocapitolo) AndAlso lDett.LinkSottocapitolo.Id = pSottocapitolo.Id
            Else
                lStessoTarget = AssignedAndSet(lDett.LinkQuota) AndAlso lDett.LinkQuota.Id = pQuota.Id
            End If
            If lStessoTarget AndAlso lDett.Descrizione.ToLower = lTesto.ToLower Then
                lRiga = lDett
                Exit For
            End If
        Next
        If lRiga Is Nothing Then
            lRiga = pSpesa.Dettagli.AggiungiNuovo()
            If AssignedAndSet(pSottocapitolo) Then lRiga.LinkSottocapitolo = pSottocapitolo Else lRiga.LinkQuota = pQuota
            lRiga.Descrizione = lTesto
        End If
        lRiga.Importo = pImporto
        pSpesa.Importo = pSpesa.GetImporto()
        Return True
    End Function

    ''' <summary>
    ''' Gives pSpesa its supplier invoice (number pNumero of pData from pFornitore), updating the one
    ''' it has; the invoice total and net are the entry's amount.
    ''' </summary>
    Public Function AggiornaSpesaRendiconto_Fattura(ByRef pSpesa As CRegistrazioneContabile, ByVal pData As Date, ByVal pNumero As String, ByVal pFornitore As CAnagrafica) As Boolean
        If Not AssignedAndSet(pFornitore) OrElse pData = Nothing Then Return False
        Dim lFattura As CFattura = pSpesa.GetFattura(False)
        If lFattura Is Nothing Then
            lFattura = pSpesa.Fatture.AggiungiNuovo()
            lFattura.LinkRegistrazioneContabile = pSpesa
        End If
        lFattura.LinkAnagrafica = pFornitore
        lFattura.Numero = pNumero
        lFattura.Data = pData
        lFattura.Totale = pSpesa.GetImporto()
        lFattura.Netto = lFattura.Totale - lFattura.RitenutaAcconto
        Return True
    End Function

End Class
