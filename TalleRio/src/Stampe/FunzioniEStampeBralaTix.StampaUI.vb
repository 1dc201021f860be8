''' <summary>
''' Stampa dell'elenco delle unità immobiliari scelte (frmUnit_Immobiliari, bottone Elenco).
''' </summary>
Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>
    ''' Mostra l'elenco delle unità pUI del condominio, ordinate per edificio, scala e interno: una riga
    ''' per unità con edificio e scala (Testo1), interno (Testo2), nome (Testo3), proprietari e
    ''' inquilini con i loro recapiti (Testo4, Testo5) e i dati catastali (PosizioneC2). Senza unità
    ''' avvisa che non c'è nulla da stampare.
    ''' </summary>
    Public Sub STAMPA_UI(ByVal pUI As CPerCollection, ByVal pCondominio As CCondominio)
        Dim vRighe As New List(Of CStampaGenerica_Dettaglio)
        Dim vReport As New rptElencoUnitaImmobiliari
        Dim vOpzioni As COpzioniStampa
        Dim vTitolo As String = "ELENCO UNITA' IMMOBILIARI"

        If Not COLL_IsNotEmpty(pUI) Then
            MSMsgBox("Nessun dato da stampare...", Nothing, MsgBoxStyle.Exclamation, Nothing)
            Exit Sub
        End If

        For Each vUI As CUnitàImmobiliare In pUI.ToList.OrderBy(Function(x) x.getCampo("Calc_CodiceEdificioCodiceScalaInternoNome").AsString)
            Dim vRiga As New CStampaGenerica_Dettaglio
            Dim vTesto As Object = ""
            vRiga.Id1 = vUI.Id
            vRiga.PosizioneC1 = vUI.getCampo("Calc_CodiceEdificioCodiceScalaInternoNome").AsString
            vRiga.Testo1 = vUI.StringaPosizione(True, True, False, False, False)
            vRiga.Testo2 = vUI.GetStringaInterno()
            vUI.CalcolaNomeInterno(vTesto)
            vRiga.Testo3 = CStr(vTesto)
            vRiga.Testo4 = vUI.GetStringaProprietariDaRegistroAnagrafe(True)
            vTesto = ""
            vUI.CalcolaInquilini(vTesto)
            vRiga.Testo5 = CStr(vTesto)
            vRiga.PosizioneC2 = Txt_ConcatenaStringa(Txt_ConcatenaStringa(IIf(vUI.Subalterno <> "", "Sub. " & vUI.Subalterno, ""),
                                                                        IIf(vUI.AccatastamentoNumero <> "", "N. " & vUI.AccatastamentoNumero, ""), " - "),
                                                    IIf(vUI.AccatastamentoProvincia <> "", "Prov. " & vUI.AccatastamentoProvincia, ""), " - ")
            vRighe.Add(vRiga)
        Next

        vOpzioni = Stampa_InizializzaOpzioni(vReport, MainInstaller.AnagraficaStudio.Id, pCondominio, Nothing, vTitolo)
        If AssignedAndSet(pCondominio) Then vTitolo = pCondominio.Codice & " - " & vTitolo
        vOpzioni.SetTitoloEsportazione(vTitolo)
        vReport.Database.Tables("dati").SetDataSource(vRighe)
        vOpzioni.ApplicaAlReport(vReport, eLingua.Italiano)
        frmCRViewer.MostraReport(vReport, vOpzioni)
    End Sub

End Module
