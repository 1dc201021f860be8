''' <summary>
''' La lettera di scadenza delle rate: per ogni persona delle quote scelte, le rate delle scadenze
''' date (importo o, se scelto, saldo), una lettera per persona.
''' </summary>
Public Class frmStampeRate
    Inherits frmOS_Base

    Private mCondominio As CCondominio
    Private mScadenze As CPerCollection
    Private mQuotePersona As CPerCollection
    ''' <summary>
    ''' Only drives the red warning in CreaOpzioni; it does not stop printing.
    ''' </summary>
    Private mEsercizioAttivo As Boolean

    ''' <summary>
    ''' Stores the condominium, due dates and chosen quotas for PreparaReport. A Nothing
    ''' pQuotePersona means no filtering by quota.
    ''' </summary>
    Public Sub Mostra(pCondominio As CCondominio, pScadenze As CPerCollection, pQuotePersona As CPerCollection, pEsercizioAttivo As Boolean)
        mCondominio = pCondominio
        mScadenze = pScadenze
        mQuotePersona = pQuotePersona
        mEsercizioAttivo = pEsercizioAttivo

        Dim lReport As New rptLetteraScadenzaRate
        Dim lOpzioni As COpzioniStampa = Stampa_InizializzaOpzioni(lReport, MainInstaller.AnagraficaStudio.Id, pCondominio, Nothing, "SCADENZA RATE")
        lOpzioni.SetTitoloEsportazione(If(AssignedAndSet(pCondominio), pCondominio.Codice & " - ", "") & "Scadenza rate")
        MostraBase("STAMPA SCADENZA RATE", lOpzioni, lReport)
    End Sub

    Protected Overrides Sub CreaOpzioni()
        If Not mEsercizioAttivo Then
            pnlOpzioni.Controls.Add(New Label With {.Text = "Attenzione: l'esercizio delle rate non è attivo.", .AutoSize = True, .ForeColor = Color.Red})
        End If
        AggiungiOpzione("p_UsaSaldoRata", "Stampa il saldo delle rate (importo meno versato)", False)
        AggiungiOpzione("NoRateNulle", "Non stampare le rate di importo nullo", True)
        AggiungiTesto("p_Testo", "Testo della lettera", "", True)
        AggiungiOpzione("MostraDataStampa", "Riporta la data di stampa", True)
    End Sub

    Protected Overrides Function PreparaReport() As Boolean
        Dim lUsaSaldo As Boolean = Opzione("p_UsaSaldoRata")
        Dim lNoRateNulle As Boolean = Opzione("NoRateNulle")
        ' Keyed by person Id, so someone with instalments in several due dates or quotas gets a
        ' single letter with all of them.
        Dim lPersone As New Dictionary(Of Integer, CCR_Anagrafica)
        Dim lRate As New List(Of CCR_Item1)

        For Each lScadenza As CGruppoRate_Scadenza In mScadenze
            For Each lRata As CRata In lScadenza.GetRate()
                Dim lQP As CGruppoRate_QuotaPersona = lRata.LinkGruppoRate_QuotaPersona
                If Not AssignedAndSet(lQP) Then Continue For
                ' The filter applies only when a quota list was given and the instalment's quota
                ' has a linked quota person. Instalments without that link pass.
                If mQuotePersona IsNot Nothing AndAlso AssignedAndSet(lQP.LinkQuotaPersona) AndAlso mQuotePersona.TrovaConId(lQP.LinkQuotaPersona.Id) Is Nothing Then Continue For
                Dim lAnag As CAnagrafica = lQP.LinkGruppoRate_Anagrafica.LinkAnagrafica
                If Not AssignedAndSet(lAnag) Then Continue For
                Dim lImporto As Decimal = lRata.GetImporto(lUsaSaldo)
                ' Zero amounts are dropped only when the option is set. A person whose instalments
                ' are all zero then gets no letter.
                If lNoRateNulle AndAlso lImporto = 0 Then Continue For

                Dim lPersona As CCR_Anagrafica = Nothing
                ' The first kept instalment of a person creates their letter row, numbered 1, 2, 3
                ' in order of first appearance. The letter text is read once per person.
                If Not lPersone.TryGetValue(lAnag.Id, lPersona) Then
                    lPersona = CR_CreaDettaglioAnagraficaV1(lAnag, eTipoIndirizzo.eTI_Residenza, mCondominio, Nothing, MainInstaller.AnagraficaStudio)
                    lPersona.Id1 = lPersone.Count + 1
                    lPersona.Testo1 = mOpzioniStampa.TrovaParametroPerNomeProprietà("p_Testo", True, "", True).ValoreStringa
                    lPersone.Add(lAnag.Id, lPersona)
                End If
                ' The letter total adds up the amounts printed. For example, instalments of 100
                ' and 50 give 150, or their balances if the balance option is on.
                lPersona.Importo1 += CDbl(lImporto)

                Dim lRiga As New CCR_Item1
                lRiga.Id1 = lRate.Count + 1
                ' Id2 ties the instalment row to its person's Id1, linking the two report tables.
                lRiga.Id2 = lPersona.Id1
                lRiga.Data1 = lRata.Data
                lRiga.Testo1 = lRata.Causale
                lRiga.Testo2 = lScadenza.LinkGruppoRate.CreaDescrizioneBreve()
                lRiga.Importo1 = CDbl(lImporto)
                ' The sort key is the person's key followed by the date written year-month-day
                ' without separators. As text, this keeps each person's instalments in date order.
                lRiga.PosizioneC1 = lPersona.PosizioneC1 & "_" & FormattaData(lRata.Data, eTipoFormatoData.eTFD_AnnoMeseGiornoNoSimboli)
                lRate.Add(lRiga)
            Next
        Next
        ' No person with printable instalments means nothing to print, so both tables stay
        ' unfilled.
        If lPersone.Count = 0 Then Return False
        mReport.Database.Tables("anagrafiche").SetDataSource(lPersone.Values.ToList())
        mReport.Database.Tables("rate").SetDataSource(lRate)
        ImpostaIntestazione(mCondominio)
        Return True
    End Function

End Class
