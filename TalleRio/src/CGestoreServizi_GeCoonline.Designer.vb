Public Class CGestoreServizi_GeCoonline
    Inherits CGestoreServizi_Principale_Condominiale

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        CType(vSender, CPerCollDetails).TrovaDalNome("Dettagli").ClasseElementi = GetType(CGestoreServizi_Gecoonline_Condominio)

    End Sub

    Public Overrides Sub StampaModuloOrdine(pAzione As eGS_TipoOrdine)

        Dim wReport As New rptGestoreServizi_ModuloOrdineGeCoOnline
        Dim wOpzioni As COpzioniStampa
        Dim wTitoloSoftware As String

        wTitoloSoftware = GetTitoloEsportazioneModuloOrdine(pAzione)

        wOpzioni = Stampa_InizializzaOpzioni(wReport, MainInstaller.AnagraficaStudio.Id, , , wTitoloSoftware.ToUpper)
        wOpzioni.SetTitoloEsportazione(wTitoloSoftware)

        Dim wFrmOrdine As New frmOS_Gecoonline_ModuloOrdine
        wFrmOrdine.Mostra(wOpzioni, wReport, Me, pAzione, LinkRivenditore)

    End Sub

    Public Overrides Function GiorniTolleranzaPerMostrareAvviso() As Integer
        Return 15
    End Function

End Class
