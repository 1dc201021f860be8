''' <summary>
''' Stampa del fascicolo delle delibere: gli avvisi scelti, in ordine di condominio e data, con
''' titolo, tipo e testo.
''' </summary>
Public Class frmOS_ModelloAvviso_FascicoloDelibere
    Inherits frmOS_Base

    Private mDelibere As CPerCollection

    Public Sub Mostra(pOpzioniStampa As COpzioniStampa, pReport As CrystalDecisions.CrystalReports.Engine.ReportDocument, pDelibere As CPerCollection)
        mDelibere = pDelibere
        MostraBase(pOpzioniStampa.GetTitoloEsportazione, pOpzioniStampa, pReport)
    End Sub

    Protected Overrides Sub CreaOpzioni()
        AggiungiOpzione("p_SoloStraordinarie", "Solo le delibere straordinarie", False)
    End Sub

    Protected Overrides Function PreparaReport() As Boolean
        Dim lRighe As New List(Of CCR_Item1)
        ' Ends as the condominio of the last delibera that has one, and that condominio is the one
        ' that goes into the header.
        Dim lCondominio As CCondominio = Nothing
        For Each lDel As CModelloAvviso In mDelibere
            ' The option is read for each delibera. With it ticked, ordinary delibere are skipped
            ' and Id1 counts only the rows that are kept.
            If Opzione("p_SoloStraordinarie") AndAlso Not lDel.Straordinario Then Continue For
            Dim lRiga As New CCR_Item1
            lRiga.Id1 = lRighe.Count + 1
            lRiga.Id2 = lDel.Id
            lRiga.Data1 = lDel.Data
            lRiga.Testo1 = lDel.Titolo
            ' The stored text is RTF, and the report receives it as plain text.
            lRiga.Testo2 = RTF_ToText(lDel.Testo)
            If AssignedAndSet(lDel.LinkTipo) Then lRiga.Testo3 = lDel.LinkTipo.Descrizione
            If AssignedAndSet(lDel.LinkCondominio) Then
                lCondominio = lDel.LinkCondominio
                lRiga.Testo4 = lDel.LinkCondominio.CreaDescrizioneBreve()
            End If
            lRiga.Booleano1 = lDel.Straordinario
            ' Example: Id1 7 becomes "0000000007", so keys with the same condominio and date sort
            ' as text in the order the rows were added.
            lRiga.PosizioneC1 = lRiga.Testo4 & "_" & FormattaData(lDel.Data, eTipoFormatoData.eTFD_AnnoMeseGiornoNoSimboli) & "_" & lRiga.Id1.ToString("0000000000")
            lRighe.Add(lRiga)
        Next
        If lRighe.Count = 0 Then Return False
        mReport.Database.Tables("delibere").SetDataSource(lRighe)
        ImpostaIntestazione(lCondominio)
        Return True
    End Function

End Class
