''' <summary>
''' Stampa dei residui (debiti verso i fornitori): dovuto, pagato, saldo e da confermare di ogni
''' residuo, raggruppati per condominio o per fornitore, con l'IBAN se scelto.
''' </summary>
Public Class frmOS_Residui
    Inherits frmOS_Base

    ''' <summary>
    ''' Used only for the header's condominio. The rows come from mElenco.
    ''' </summary>
    Private mResidui As CResidui
    Private mElenco As CPerCollection
    Private mRaggruppamento As eCR_TipoRaggruppamento
    Private mMostraIBAN As Boolean

    Public Sub Mostra(pOpzioniStampa As COpzioniStampa, pReport As CrystalDecisions.CrystalReports.Engine.ReportDocument, pResidui As CResidui,
                      pElenco As CPerCollection, pRaggruppamento As eCR_TipoRaggruppamento, pMostraIBAN As Boolean)
        mResidui = pResidui
        mElenco = pElenco
        mRaggruppamento = pRaggruppamento
        mMostraIBAN = pMostraIBAN
        MostraBase(pOpzioniStampa.GetTitoloEsportazione, pOpzioniStampa, pReport)
    End Sub

    Protected Overrides Sub CreaOpzioni()
        AggiungiOpzione("p_SoloConSaldo", "Solo i residui con saldo diverso da zero", False)
    End Sub

    Protected Overrides Function PreparaReport() As Boolean
        Dim lRighe As New List(Of CCR_Item1)
        For Each lRes As CResiduo In mElenco
            ' With the option ticked, residui whose Saldo is zero are skipped, and Id1 counts only
            ' the rows that are kept.
            If Opzione("p_SoloConSaldo") AndAlso lRes.Saldo = 0 Then Continue For
            Dim lRiga As New CCR_Item1
            lRiga.Id1 = lRighe.Count + 1
            lRiga.Id2 = lRes.Id
            lRiga.Testo1 = lRes.NomeCondominio
            If AssignedAndSet(lRes.LinkFornitore) Then lRiga.Testo2 = lRes.LinkFornitore.RagioneSociale
            lRiga.Testo3 = lRes.NomeEsercizioEsteso
            lRiga.Testo4 = lRes.Registrazione_Descrizione
            ' The IBAN is filled only when asked for. Otherwise Testo5 stays empty.
            If mMostraIBAN Then lRiga.Testo5 = lRes.IBAN
            lRiga.Importo1 = CDbl(lRes.Dovuto)
            lRiga.Importo2 = CDbl(lRes.Pagato)
            lRiga.Importo3 = CDbl(lRes.Saldo)
            lRiga.Importo4 = CDbl(lRes.DaConfermare)
            lRiga.Data1 = lRes.DataDURC
            ' The sort key decides the grouping. By person it is supplier then condominio
            ' ("F1_C1"); otherwise it is condominio then supplier ("C1_F1"). A residuo without a
            ' supplier gives "_C1" or "C1_".
            If mRaggruppamento = eCR_TipoRaggruppamento.eCRTR_Persona Then
                lRiga.PosizioneC1 = lRiga.Testo2 & "_" & lRiga.Testo1
            Else
                lRiga.PosizioneC1 = lRiga.Testo1 & "_" & lRiga.Testo2
            End If
            lRighe.Add(lRiga)
        Next
        If lRighe.Count = 0 Then Return False
        mReport.Database.Tables("residui").SetDataSource(lRighe)
        ' Without a CResidui the header holds the studio alone.
        ImpostaIntestazione(If(mResidui IsNot Nothing, mResidui.LinkCondominio, Nothing))
        Return True
    End Function

End Class
