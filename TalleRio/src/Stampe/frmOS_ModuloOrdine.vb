''' <summary>
''' Base delle finestre di stampa dei moduli d'ordine dei servizi: il modulo riporta lo studio, il
''' servizio, l'operazione (attivazione, rinnovo, disattivazione...), il rivenditore e i condomini
''' scelti per il servizio.
''' </summary>
Public Class frmOS_ModuloOrdine
    Inherits frmOS_Base

    Protected mGestore As CGestoreServizio
    Protected mAzione As eGS_TipoOrdine
    Protected mRivenditore As CCatalogo
    Protected mAnno As Integer

    ''' <summary>
    ''' Stores the gestore, action, rivenditore and year before MostraBase shows the form modally.
    ''' PreparaReport reads them when Anteprima is pressed. The year ends up in Intero1.
    ''' </summary>
    Protected Sub MostraModulo(pOpzioniStampa As COpzioniStampa, pReport As CrystalDecisions.CrystalReports.Engine.ReportDocument,
                               pGestore As CGestoreServizio, pAzione As eGS_TipoOrdine, pRivenditore As CCatalogo, pAnno As Integer)
        mGestore = pGestore
        mAzione = pAzione
        mRivenditore = pRivenditore
        mAnno = pAnno
        MostraBase(pOpzioniStampa.GetTitoloEsportazione, pOpzioniStampa, pReport)
    End Sub

    Protected Overrides Sub CreaOpzioni()
        AggiungiTesto("p_Note", "Note da riportare sul modulo", "", True)
    End Sub

    ''' <summary>
    ''' Maps the action to its printed word. Any other value gives an empty string.
    ''' </summary>
    Public Shared Function DescrizioneAzione(pAzione As eGS_TipoOrdine) As String
        Select Case pAzione
            Case eGS_TipoOrdine.Attivazione : Return "Attivazione"
            Case eGS_TipoOrdine.Rinnovo : Return "Rinnovo"
            Case eGS_TipoOrdine.Disattivazione : Return "Disattivazione"
            Case eGS_TipoOrdine.eGS_StampaModuloCessione : Return "Cessione"
            Case eGS_TipoOrdine.eGS_StampaModuloAcquisizione : Return "Acquisizione"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Always returns True, so a modulo is printed even when no condomini are listed.
    ''' </summary>
    Protected Overrides Function PreparaReport() As Boolean
        Dim lStudio As CAnagraficaStudio = MainInstaller.AnagraficaStudio
        Dim lOrdine As New CCR_Item1
        ' The order is the only row of the "ordine" table. Each condominio row points to it
        ' through Id2 = 1.
        lOrdine.Id1 = 1
        lOrdine.Data1 = Today
        lOrdine.Testo1 = lStudio.RagioneSociale
        lOrdine.Testo2 = lStudio.CodiceCliente
        lOrdine.Testo3 = Txt_ConcatenaStringa(lStudio.CodiceFiscale, lStudio.PartitaIva, " - ", False)
        If mGestore IsNot Nothing Then lOrdine.Testo4 = mGestore.DescrizioneServizio
        lOrdine.Testo5 = DescrizioneAzione(mAzione)
        If AssignedAndSet(mRivenditore) Then lOrdine.Testo6 = mRivenditore.Descrizione
        lOrdine.Intero1 = mAnno
        lOrdine.Intero2 = CInt(mAzione)

        Dim lCondomini As New List(Of CCR_Item2)
        ' Condomini are listed only when the gestore is a CGestoreServizi_Principale with details.
        ' Each selected detail with a linked condominio gives one row, sorted by code.
        Dim lPrincipale As CGestoreServizi_Principale = TryCast(mGestore, CGestoreServizi_Principale)
        If lPrincipale IsNot Nothing AndAlso lPrincipale.Dettagli IsNot Nothing Then
            For Each lDett As CGestoreServizio In lPrincipale.Dettagli
                If lDett.Seleziona AndAlso AssignedAndSet(lDett.LinkCondominio) Then
                    Dim lRiga As New CCR_Item2
                    lRiga.Id2 = lOrdine.Id1
                    lRiga.Testo1 = lDett.LinkCondominio.Codice
                    lRiga.Testo2 = lDett.LinkCondominio.Nome
                    lRiga.PosizioneC1 = lDett.LinkCondominio.Codice
                    lCondomini.Add(lRiga)
                End If
            Next
        End If
        ' Intero2 ends up holding the number of listed condomini. It is counted before the
        ' placeholder row is added, so an empty list reports 0.
        lOrdine.Intero2 = lCondomini.Count
        ' An empty CCR_Item2 is added so that the "condomini" table is never empty.
        If lCondomini.Count = 0 Then lCondomini.Add(New CCR_Item2)

        mReport.Database.Tables("ordine").SetDataSource(New List(Of CCR_Item1) From {lOrdine})
        mReport.Database.Tables("condomini").SetDataSource(lCondomini)
        ImpostaIntestazione()
        Return True
    End Function

End Class
