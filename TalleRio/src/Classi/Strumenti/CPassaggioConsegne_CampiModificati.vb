''' <summary>The modified fields of a handover, by CPassaggioConsegne_CampoModificato.Identificativo.</summary>
Public Class CPassaggioConsegne_CampiModificati
    Inherits Dictionary(Of String, CPassaggioConsegne_CampoModificato)

    Public Sub Aggiungi(pCampo As CPassaggioConsegne_CampoModificato)
        Me(pCampo.Identificativo) = pCampo
    End Sub

    ''' <summary>
    ''' The fields pointing at the row pIdEsterno of pTabellaEsterna and/or held by the row pIdElemento of
    ''' pTabellaElemento; a 0 id or an empty table matches any value. Ids are compared as absolute values.
    ''' </summary>
    Public Function TrovaCampi(pIdEsterno As Integer, pTabellaEsterna As String, pIdElemento As Integer, pTabellaElemento As String) As List(Of CPassaggioConsegne_CampoModificato)
        Dim lRis As New List(Of CPassaggioConsegne_CampoModificato)
        For Each lCampo As CPassaggioConsegne_CampoModificato In Me.Values
            If pIdEsterno <> 0 AndAlso Math.Abs(lCampo.IdEsterno) <> Math.Abs(pIdEsterno) Then Continue For
            If pTabellaEsterna <> "" AndAlso Not String.Equals(lCampo.TabellaEsterna, pTabellaEsterna, StringComparison.OrdinalIgnoreCase) Then Continue For
            If pIdElemento <> 0 AndAlso Math.Abs(lCampo.IdElemento) <> Math.Abs(pIdElemento) Then Continue For
            If pTabellaElemento <> "" AndAlso Not String.Equals(lCampo.TabellaElemento, pTabellaElemento, StringComparison.OrdinalIgnoreCase) Then Continue For
            lRis.Add(lCampo)
        Next
        Return lRis
    End Function

    ''' <summary>Lists the fields still to be resolved (a debugging aid).</summary>
    Public Sub MostraCampi()
        Dim lLog As New List(Of CMessaggio)
        For Each lCampo As CPassaggioConsegne_CampoModificato In Me.Values
            lLog.Add(New CMessaggio(Nothing, lCampo.ToString, lCampo.TabellaElemento, "", False))
        Next
        Dim lForm As New frmMessaggio
        lForm.Carica(eTipoFrmMessaggio.RIEPILOGO, lLog, "CAMPI MODIFICATI", "", "Campi non risolti", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
    End Sub

End Class
