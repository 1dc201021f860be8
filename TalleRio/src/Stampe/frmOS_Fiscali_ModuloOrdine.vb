''' <summary>
''' Stampa del modulo d'ordine dei servizi fiscali (per l'anno fiscale dato).
''' </summary>
Public Class frmOS_Fiscali_ModuloOrdine
    Inherits frmOS_ModuloOrdine

    Public Sub Mostra(pOpzioniStampa As COpzioniStampa, pReport As CrystalDecisions.CrystalReports.Engine.ReportDocument, pGestore As CGestoreServizio, pAzione As eGS_TipoOrdine, pAnno As Integer)
        MostraModulo(pOpzioniStampa, pReport, pGestore, pAzione, pGestore.LinkRivenditore, pAnno)
    End Sub

End Class
