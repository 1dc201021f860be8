''' <summary>
''' Stampa del modulo d'ordine del servizio bacheca condominiale.
''' </summary>
Public Class frmOS_TBoard_ModuloOrdine
    Inherits frmOS_ModuloOrdine

    Public Sub Mostra(pOpzioniStampa As COpzioniStampa, pReport As CrystalDecisions.CrystalReports.Engine.ReportDocument, pGestore As CGestoreServizio, pAzione As eGS_TipoOrdine, pRivenditore As CCatalogo)
        MostraModulo(pOpzioniStampa, pReport, pGestore, pAzione, pRivenditore, Today.Year)
    End Sub

End Class
