''' <summary>
''' Stampa delle schede di una ripartizione generica: una per nominativo scelto (la scelta dei
''' nominativi si fa con frmSceltaAnagrafica, che riconosce questa finestra).
''' </summary>
Public Class frmOS_RipartizioneGenerica_Scheda
    Inherits frmOS_Base

    Private mRipartizione As CPerElement
    Private mAnagrafiche As CPerCollection

    Public Sub Mostra(pOpzioniStampa As COpzioniStampa, pReport As rptRipartizioneGenerica_Scheda, pRipartizione As CPerElement, pAnagrafiche As CPerCollection)
        mRipartizione = pRipartizione
        mAnagrafiche = pAnagrafiche
        MostraBase(pOpzioniStampa.GetTitoloEsportazione, pOpzioniStampa, pReport)
    End Sub

    Protected Overrides Sub CreaOpzioni()
        AggiungiOpzione("MostraDataStampa", "Riporta la data di stampa", True)
    End Sub

    Protected Overrides Function PreparaReport() As Boolean
        Dim lRighe As New List(Of CCR_Anagrafica)
        ' With no nominativi the method returns False, and the base shows its no-data message
        ' instead of the loop throwing.
        If mAnagrafiche Is Nothing Then Return False
        For Each lAnag As CAnagrafica In mAnagrafiche
            ' Each nominativo gives one card, using its residence address. Id1 numbers the cards
            ' from 1.
            Dim lRiga As CCR_Anagrafica = CR_CreaDettaglioAnagraficaV1(lAnag, eTipoIndirizzo.eTI_Residenza)
            lRiga.Id1 = lRighe.Count + 1
            ' Every row gets the same title, the short description of the ripartizione. Without a
            ' ripartizione the title stays unset.
            If mRipartizione IsNot Nothing Then lRiga.Titolo = mRipartizione.CreaDescrizioneBreve()
            lRighe.Add(lRiga)
        Next
        If lRighe.Count = 0 Then Return False
        mReport.Database.Tables("anagrafiche").SetDataSource(lRighe)
        ImpostaIntestazione()
        Return True
    End Function

End Class
