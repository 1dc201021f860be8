''' <summary>
''' Stampa delle deleghe (conferimento o revoca) per la consultazione del cassetto fiscale dei
''' condomini: una per condominio, con lo studio come intermediario e i quattro servizi delegati.
''' </summary>
Public Class frmOS_DelegaFiscale
    Inherits frmOS_Base

    Private mCondomini As CPerCollection
    Private mAzione As eGS_TipoOrdine
    ''' <summary>
    ''' Four flags, indexes 0 to 3, one per delegated service. Mostra fills them from the optional
    ''' arguments, which default to False.
    ''' </summary>
    Private ReadOnly mServizi(3) As Boolean

    Public Sub Mostra(pOpzioniStampa As COpzioniStampa, pReport As rptDelegaFiscale, pCondomini As CPerCollection, pGestore As CGestoreServizio,
                      pAzione As eGS_TipoOrdine, Optional pServizio1 As Boolean = False, Optional pServizio2 As Boolean = False,
                      Optional pServizio3 As Boolean = False, Optional pServizio4 As Boolean = False)
        mCondomini = pCondomini
        mAzione = pAzione
        mServizi(0) = pServizio1
        mServizi(1) = pServizio2
        mServizi(2) = pServizio3
        mServizi(3) = pServizio4
        MostraBase(pOpzioniStampa.GetTitoloEsportazione, pOpzioniStampa, pReport)
    End Sub

    Protected Overrides Sub CreaOpzioni()
        AggiungiOpzione("MostraDataStampa", "Riporta la data di stampa", True)
    End Sub

    Protected Overrides Function PreparaReport() As Boolean
        ' Read once, because the studio is the intermediary on every delega.
        Dim lStudio As CAnagraficaStudio = MainInstaller.AnagraficaStudio
        Dim lRighe As New List(Of CCR_Anagrafica)
        For Each lCond As CCondominio In mCondomini
            Dim lRiga As New CCR_Anagrafica
            lRiga.Id1 = lRighe.Count + 1
            lRiga.IdCondominio = lCond.Id
            lRiga.RagioneSociale = lCond.Nome
            lRiga.CodiceFiscale = lCond.CodiceFiscale
            ' Only Disattivazione gives the revoca. Any other action, including Rinnovo, prints a
            ' conferimento.
            lRiga.Titolo = If(mAzione = eGS_TipoOrdine.Disattivazione, "Revoca della delega", "Conferimento della delega")
            Dim lRappr As CAmministratore = lCond.LinkRappresentanteFiscale
            If AssignedAndSet(lRappr) AndAlso AssignedAndSet(lRappr.LinkAnagrafica) Then
                lRiga.Testo1 = lRappr.LinkAnagrafica.RagioneSociale
                lRiga.Testo2 = lRappr.LinkAnagrafica.CodiceFiscale
            End If
            lRiga.Testo3 = lStudio.RagioneSociale
            lRiga.Testo4 = lStudio.CodiceFiscale
            ' Each ticked service prints "X" in its box. Unticked ones print an empty string, not
            ' Nothing.
            lRiga.Testo5 = If(mServizi(0), "X", "")
            lRiga.Testo6 = If(mServizi(1), "X", "")
            lRiga.Testo7 = If(mServizi(2), "X", "")
            lRiga.Testo8 = If(mServizi(3), "X", "")
            ' The date is the day the report is prepared, not a stored date.
            lRiga.Data1 = Today
            ' Rows sort by condominio code. With no condomini the method returns False and the
            ' base shows its no-data message.
            lRiga.PosizioneC1 = lCond.Codice
            lRighe.Add(lRiga)
        Next
        If lRighe.Count = 0 Then Return False
        mReport.Database.Tables("condomini").SetDataSource(lRighe)
        Return True
    End Function

End Class
