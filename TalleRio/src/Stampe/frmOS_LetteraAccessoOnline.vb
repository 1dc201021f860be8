''' <summary>
''' Stampa delle lettere con i dati di accesso ai servizi online: una lettera per destinatario,
''' con il testo scelto.
''' </summary>
Public Class frmOS_LetteraAccessoOnline
    Inherits frmOS_Base

    Private mOnline As Object
    Private mDestinatari As CPerCollection

    Public Sub Mostra(pOpzioniStampa As COpzioniStampa, pReport As rptLetteraAccessoOnline, pOnline As Object, pDestinatari As CPerCollection)
        mOnline = pOnline
        mDestinatari = pDestinatari
        MostraBase(pOpzioniStampa.GetTitoloEsportazione, pOpzioniStampa, pReport)
    End Sub

    Protected Overrides Sub CreaOpzioni()
        ' The letter text is not copied into the rows. ApplicaOpzioni stores it in the p_Testo
        ' parameter of mOpzioniStampa, which ApplicaAlReport then receives together with the
        ' report.
        AggiungiTesto("p_Testo", "Testo della lettera", "", True)
        AggiungiOpzione("MostraDataStampa", "Riporta la data di stampa", True)
    End Sub

    Protected Overrides Function PreparaReport() As Boolean
        Dim lRighe As New List(Of CCR_Anagrafica)
        For Each lAnag As CAnagrafica In mDestinatari
            ' Each row is built from the recipient's residence address and the studio's data. Id1
            ' then numbers the rows from 1.
            Dim lRiga As CCR_Anagrafica = CR_CreaDettaglioAnagraficaV1(lAnag, eTipoIndirizzo.eTI_Residenza, Nothing, Nothing, MainInstaller.AnagraficaStudio)
            lRiga.Id1 = lRighe.Count + 1
            lRighe.Add(lRiga)
        Next
        If lRighe.Count = 0 Then Return False
        mReport.Database.Tables("anagrafiche").SetDataSource(lRighe)
        ImpostaIntestazione()
        Return True
    End Function

End Class
