''' <summary>
''' Stampa della richiesta di compilazione del DUVRI (documento di valutazione dei rischi da
''' interferenze) a un fornitore: destinatario, indirizzo e testo della lettera.
''' </summary>
Public Class frmOS_RichiestaDuvri
    Inherits frmOS_Base

    Public Sub Mostra(pOpzioniStampa As COpzioniStampa, pReport As rptRichiestaDuvri)
        MostraBase(pOpzioniStampa.GetTitoloEsportazione, pOpzioniStampa, pReport)
    End Sub

    Protected Overrides Sub CreaOpzioni()
        ' "Spett.le ditta" is the default offered when no value has been stored for
        ' p_Destinatario.
        AggiungiTesto("p_Destinatario", "Destinatario", "Spett.le ditta")
        AggiungiTesto("p_IndirizzoDestinatario", "Indirizzo del destinatario", "")
        AggiungiTesto("p_Testo", "Testo della richiesta", "", True)
        AggiungiOpzione("MostraDataStampa", "Riporta la data di stampa", True)
    End Sub

    Protected Overrides Function PreparaReport() As Boolean
        ' No collection is involved here: one recipient row is built from the two parameters. The
        ' parameters hold what is on screen because Anteprima runs ApplicaOpzioni before
        ' PreparaReport.
        Dim lDestinatario As CCR_Anagrafica = CR_CreaDestinatarioGenerico(mOpzioniStampa.TrovaParametroPerNomeProprietà("p_Destinatario", True, "", True).ValoreStringa,
                                                                        mOpzioniStampa.TrovaParametroPerNomeProprietà("p_IndirizzoDestinatario", True, "", True).ValoreStringa,
                                                                        Nothing, Nothing, MainInstaller.AnagraficaStudio)
        lDestinatario.Id1 = 1
        mReport.Database.Tables("anagrafiche").SetDataSource(New List(Of CCR_Anagrafica) From {lDestinatario})
        ImpostaIntestazione()
        ' Always returns True, so the request prints even when the recipient fields are empty.
        Return True
    End Function

End Class
