''' <summary>
''' Stampa del modulo d'ordine del servizio privacy.
''' </summary>
Public Class frmOS_Privacy_ModuloOrdine
    Inherits frmOS_ModuloOrdine

    Public Sub Mostra(pOpzioniStampa As COpzioniStampa, pReport As CrystalDecisions.CrystalReports.Engine.ReportDocument, pGestore As CGestoreServizio, pAzione As eGS_TipoOrdine, pRivenditore As CCatalogo)
        MostraModulo(pOpzioniStampa, pReport, pGestore, pAzione, pRivenditore, Today.Year)
    End Sub

End Class
