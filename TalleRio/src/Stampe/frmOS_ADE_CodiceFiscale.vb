''' <summary>
''' Stampa dei modelli per l'Agenzia delle Entrate di attribuzione (o variazione dei dati) del
''' codice fiscale dei condomini: una scheda per condominio con il suo rappresentante.
''' </summary>
Public Class frmOS_ADE_CodiceFiscale
    Inherits frmOS_Base

    Private mCondomini As CPerCollection
    Private mAttribuzioneCF As Boolean

    ''' <summary>
    ''' Stores the condomini and the kind of form before MostraBase, because MostraBase opens the
    ''' dialog modally and PreparaReport reads these fields only when Anteprima is pressed.
    ''' </summary>
    Public Sub Mostra(pOpzioniStampa As COpzioniStampa, pReport As rptADE_CodiceFiscale, pCondomini As CPerCollection, pAttribuzioneCF As Boolean)
        mCondomini = pCondomini
        mAttribuzioneCF = pAttribuzioneCF
        MostraBase(pOpzioniStampa.GetTitoloEsportazione, pOpzioniStampa, pReport)
    End Sub

    Protected Overrides Sub CreaOpzioni()
        AggiungiOpzione("MostraDataStampa", "Riporta la data di stampa", True)
    End Sub

    Protected Overrides Function PreparaReport() As Boolean
        Dim lRighe As New List(Of CCR_Anagrafica)
        ' Each condominio gives one row, and Id1 numbers the rows 1, 2, 3 in the collection's
        ' order. An empty collection returns False, and the base then shows its no-data message.
        For Each lCond As CCondominio In mCondomini
            Dim lRiga As New CCR_Anagrafica
            lRiga.Id1 = lRighe.Count + 1
            lRiga.IdCondominio = lCond.Id
            lRiga.RagioneSociale = lCond.Nome
            lRiga.CodiceFiscale = lCond.CodiceFiscale
            lRiga.PartitaIVA = lCond.PartitaIva
            lRiga.Titolo = If(mAttribuzioneCF, "Attribuzione del codice fiscale", "Variazione dei dati")
            ' TryCast leaves Indirizzo unset when there is no default address or when it is not a
            ' CIndirizzoBase.
            Dim lIndirizzo As CIndirizzoBase = TryCast(lCond.Indirizzi.Predefinito(), CIndirizzoBase)
            If lIndirizzo IsNot Nothing Then lRiga.Indirizzo = lIndirizzo.StringaIndirizzo(False, False, False)
            Dim lRappr As CAmministratore = lCond.LinkRappresentanteFiscale
            ' Both links are checked before LinkAnagrafica is read, since either may be unset. In
            ' that case Testo1 and Testo2 stay empty.
            If AssignedAndSet(lRappr) AndAlso AssignedAndSet(lRappr.LinkAnagrafica) Then
                lRiga.Testo1 = lRappr.LinkAnagrafica.RagioneSociale
                lRiga.Testo2 = lRappr.LinkAnagrafica.CodiceFiscale
            End If
            lRiga.PosizioneC1 = lCond.Codice
            lRighe.Add(lRiga)
        Next
        If lRighe.Count = 0 Then Return False
        mReport.Database.Tables("condomini").SetDataSource(lRighe)
        Return True
    End Function

End Class
