''' <summary>
''' Prepares and prints fiscal-drawer delegation forms for a user-chosen set of condominiums.
''' StampaModuloOrdine selects condominiums, checks each one's fiscal code and its signing
''' representative, and records a failure by clearing TagVirtuale. It then shows the collected
''' messages, asks whether to continue, drops the flagged condominiums and passes the rest, with
''' report options, to frmOS_DelegaFiscale. TagVirtuale is the only link between the checking loop
''' and the removal loop.
''' </summary>
Public Class CGestoreServizi_CassettoFiscale
  Inherits CGestoreServizi_Principale_Condominiale

  Public Overrides Sub StampaModuloOrdine(pAzione As eGS_TipoOrdine)
    Dim vPerColl As CPerCollection

    Dim vSoloConSaldoDiverso0 As Boolean = True
    Dim vSoloValiEveri As Boolean = False
    Dim vTipoSceltaSaldi As Integer = FunzioniEStampeBralaTix.eTipoSceltaCollection.TutteLeScelte
    ' The correct-management-only selection filter is on for every action except Disattivazione.
    Dim vSoloGestioneCorretta As Boolean = (pAzione <> eGS_TipoOrdine.Disattivazione)
    Dim pConImportoPercentoseparato As Boolean = False
    Dim vSoloCondominiNonApertoEsc As Boolean = True
    Dim vAmminOut As CAmministratore = Nothing
    vPerColl = FunzioniEStampeBralaTix.SelezionaCondomini(Nothing, Nothing, vSoloConSaldoDiverso0, vSoloValiEveri, Nothing, Nothing, Nothing,
                                                            vTipoSceltaSaldi, vSoloGestioneCorretta, pConImportoPercentoseparato, vSoloCondominiNonApertoEsc, vAmminOut)
    If vPerColl Is Nothing Then Return

    Dim vCond As CCondominio
    Dim vRappresentanteFiscale As CAmministratore
    Dim vMessaggio As String = ""
    Dim vCiSonoErroriOAvvertenze As Boolean = False
    Dim vDatiMess As New List(Of CMessaggio)
    Dim vMsgIntestazione As CMessaggio
    Dim vVerificabileArchittura As Boolean
    For Each vCond In vPerColl
      ' Every condominium starts out included, and either check below can clear the flag. A failed
      ' code check does not skip the signer check, so one condominium can add two messages.
      vCond.TagVirtuale = True
      If Not FunzioniGlobali.ValidazionePartitaIVA(vCond.CodiceFiscale) Then
        vMessaggio = "Codice fiscale " & vCond.SysDescrizioneBreve & " errato: questo condominio verrà ignorato"
        vMsgIntestazione = New CMessaggio(My.Resources.Lvw_Errore16, vMessaggio, "Verifica C.F. condominio")
        vDatiMess.Add(vMsgIntestazione)
        vCiSonoErroriOAvvertenze = True
        vCond.TagVirtuale = False
      End If
      vVerificabileArchittura = True
      ' The signer must pass IsPersonaFisicaFiscaleCorretta. The fiscal representative is tried
      ' first, then the 770 representative. Passing with the 770 representative only adds a notice
      ' and keeps the condominium; failing both excludes it.
      If vCond.LinkRappresentanteFiscale.LinkAnagrafica.IsPersonaFisicaFiscaleCorretta(vMessaggio) <> FunzioniEStampeBralaTix.eFiscali_RisultatoVerificaDati.Ok Then
        If vCond.LinkRappresentanteFiscale770.LinkAnagrafica.IsPersonaFisicaFiscaleCorretta(vMessaggio) <> FunzioniEStampeBralaTix.eFiscali_RisultatoVerificaDati.Ok Then
          vVerificabileArchittura = False
        Else
          vMessaggio = vCond.Nome.ToUpper & ": la delega sarà compilata utilizzando i dati anagrafici di " & vCond.LinkRappresentanteFiscale770.LinkAnagrafica.RagioneSociale
          vMsgIntestazione = New CMessaggio(My.Resources.Lvw_OkParziale16, vMessaggio, "Utilizzo dati da modello 770 invece che da ""rappresentante fiscale""")
          vDatiMess.Add(vMsgIntestazione)
          vCiSonoErroriOAvvertenze = True
        End If
      End If
      If Not vVerificabileArchittura Then
        vMessaggio = vCond.SysDescrizioneBreve.ToUpper
        vMsgIntestazione = New CMessaggio(My.Resources.Lvw_Warning16, vMessaggio, "Deleghe NON firmate da ""persona fisica""")
        vDatiMess.Add(vMsgIntestazione)
        vCiSonoErroriOAvvertenze = True
        vCond.TagVirtuale = False
      End If
    Next

    ' The message window opens only when something was reported. The question defaults to No, and
    ' any answer other than Yes exits without printing.
    If vCiSonoErroriOAvvertenze Then
      If vDatiMess.Count > 0 Then
        Dim vfrmMessaggio As New frmMessaggio
        vfrmMessaggio.Carica(eTipoFrmMessaggio.Avvertimento, vDatiMess, "Verifica delega cassetto fiscale", "", "Risultato verifica", "Dettagli")
      End If

      Dim vSiThis As MsgBoxResult
      vSiThis = MSMsgBox("Sono presenti errori o avvisi, si desidera proseguire ugualmente con la stampa delle deleghe?", , _
                                           vbQuestion Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2)
      If vSiThis <> vbYes Then Exit Sub
    End If

    ' Walking backwards keeps RemoveAt from shifting items not yet visited: with 3 items, removing
    ' index 2 and then 1 leaves index 0 in place. If every item was flagged, an empty collection
    ' still reaches the form.
    For vIndex As Integer = vPerColl.Count - 1 To 0 Step -1
      vCond = vPerColl.Item(vIndex)
      If Not vCond.TagVirtuale Then vPerColl.RemoveAt(vIndex)
    Next

    Dim vrptDelegaFiscale As New rptDelegaFiscale
    Dim vTitolo As String = "Delega cassetto fiscale"
    Dim vOO As COpzioniStampa = FunzioniEStampeBralaTix.Stampa_InizializzaOpzioni(vrptDelegaFiscale, FunzioniEStampeBralaTix.MainInstaller.AnagraficaStudio.Id, , , vTitolo.ToUpper)
    vOO.SetTitoloEsportazione(vTitolo)

    Dim vFrmOS_DelegaFiscale As New frmOS_DelegaFiscale
    ' Deactivation opens the form without the four extra True arguments that every other action
    ' passes.
    If pAzione = eGS_TipoOrdine.Disattivazione Then
      vFrmOS_DelegaFiscale.Mostra(vOO, vrptDelegaFiscale, vPerColl, Me, pAzione)
    Else
      vFrmOS_DelegaFiscale.Mostra(vOO, vrptDelegaFiscale, vPerColl, Me, pAzione, True, True, True, True)
    End If
  End Sub

End Class
