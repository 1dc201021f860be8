''' <summary>
''' Riepilogo dei dati condominiali: per ogni condominio (solo gli attivi, se scelto) i suoi
''' esercizi con il periodo, il preventivo (Importo1) e il rendiconto (Importo2).
''' </summary>
Public Class frmOS_CI_RiepilogoCondomini
    Inherits frmOS_Base

    Public Sub Mostra(pOpzioniStampa As COpzioniStampa, pReport As rptCampiIncrociati)
        MostraBase(pOpzioniStampa.GetTitoloEsportazione, pOpzioniStampa, pReport)
    End Sub

    Protected Overrides Sub CreaOpzioni()
        AggiungiOpzione("p_SoloCondominiAttivi", "Solo condomini attivi", True)
    End Sub

    Protected Overrides Function PreparaReport() As Boolean
        Dim lRighe As New List(Of CCR_Item1)
        ' The condomini are loaded from the database again at each Anteprima, so the active-only
        ' choice takes effect without reopening the form.
        Dim lCondomini As New CPerCollection(True, Me, MainDB)
        lCondomini.CaricaElementi(GetType(CCondominio), "Condomini", False)
        ' The filter is added only when the box is ticked. Otherwise every condominio is loaded,
        ' ordered by Codice.
        If Opzione("p_SoloCondominiAttivi") Then lCondomini.ListaCondizioni.AggiungiFiltro("", "Attivo", " = ", "'S'")
        lCondomini.ListaOrdinamenti.Add("Codice")
        lCondomini.Carica()

        For Each lCond As CCondominio In lCondomini
            ' Each esercizio gives one row. A condominio without esercizi adds none, and if no
            ' condominio has esercizi the result is no data.
            For Each lEs As CEsercizio In lCond.Esercizi
                Dim lRiga As New CCR_Item1
                lRiga.Id1 = lRighe.Count + 1
                lRiga.Id2 = lCond.Id
                lRiga.Id3 = lEs.Id
                lRiga.Testo1 = lCond.Codice
                lRiga.Testo2 = lCond.Nome
                lRiga.Testo3 = lEs.Nome
                lRiga.Testo4 = FormattaData(lEs.DataInizio, eTipoFormatoData.eTFD_Italiano) & " - " & FormattaData(lEs.DataFine, eTipoFormatoData.eTFD_Italiano)
                lRiga.Data1 = lEs.DataInizio
                ' A plan linked to the esercizio supplies its totals: the preventivo goes in
                ' Importo1 and the consuntivo in Importo2.
                Dim lPiano As New CPianoDeiConti With {.LinkEsercizio = lEs}
                lRiga.Importo1 = lPiano.TotalePreventivo()
                lRiga.Importo2 = lPiano.TotaleConsuntivo()
                ' The sort key is the condominio code followed by the start date, so the esercizi
                ' of one condominio follow each other.
                lRiga.PosizioneC1 = lCond.Codice & "_" & FormattaData(lEs.DataInizio, eTipoFormatoData.eTFD_AnnoMeseGiornoNoSimboli)
                lRighe.Add(lRiga)
            Next
        Next
        If lRighe.Count = 0 Then Return False
        mReport.Database.Tables("dati").SetDataSource(lRighe)
        ImpostaIntestazione()
        Return True
    End Function

End Class
