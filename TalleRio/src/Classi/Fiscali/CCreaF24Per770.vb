''' <summary>
''' Creates the F24 forms of withholding payments already made but not linked to any F24 (found
''' while checking the 770): each selected payment becomes a withholding to pay with its date
''' forced to the payment date, the forms are created as confirmed, and their Erario lines are
''' then linked to those payments.
''' </summary>
Public Class CCreaF24Per770
    Inherits CCreaF24

    Private mRitenuteSelezionate As CPerCollection

    Public Property LinkRitenutePagate As CRitenutePagate

    Public Function RitenuteSelezionate() As CPerCollection
        If mRitenuteSelezionate Is Nothing Then mRitenuteSelezionate = New CPerCollection(GetType(CRitenutePagate_Dettaglio), Me, MainDB)
        Return mRitenuteSelezionate
    End Function

    ''' <summary>
    ''' The withholding to pay built from the selected payments: registration, invoice, reference
    ''' month and year and amount of the payment, with its date as the F24 date.
    ''' </summary>
    Public Function CreaRitenuteDaVersareDaPagamenti() As CPerCollection
        Dim lRit As New CPerCollection(GetType(CRitenutaDaVersare), Me, MainDB)
        For Each lD As CRitenutePagate_Dettaglio In RitenuteSelezionate()
            Dim lPag As CRegistrazioneContabile_Pagamento = lD.LinkPagamento
            Dim lReg As CRegistrazioneContabile = lPag.LinkRegistrazioneContabile
            If Not AssignedAndSet(lReg) OrElse Not AssignedAndSet(lReg.LinkFatturaRitenutaAcconto) Then Continue For
            Dim lR As CRitenutaDaVersare = CType(lRit.AggiungiNuovo(), CRitenutaDaVersare)
            lR.LinkRegistrazioneRA = lReg
            lR.LinkFattura = lReg.LinkFatturaRitenutaAcconto
            lR.LinkRegistrazioneFattura = lReg.LinkFatturaRitenutaAcconto.LinkRegistrazioneContabile
            lR.LinkCondominio = lD.LinkCondominio
            lR.AnnoRiferimento = If(lPag.AnnoRitAcc <> 0, lPag.AnnoRitAcc, lPag.Data.Year)
            lR.MeseRiferimento = If(lPag.MeseRiferimento > 0, lPag.MeseRiferimento, lPag.Data.Month)
            lR.RitenutaDaVersare = lPag.Importo
            lR.DataVersamentoForzata = lPag.Data
        Next
        Return lRit
    End Function

    Public Overrides Function RichiamaModificaModale(vSender As Object, vCallerObject As Object) As Boolean
        CollRitenuteDaVersare = CreaRitenuteDaVersareDaPagamenti()
        If CollRitenuteDaVersare.Count = 0 Then Return False
        Confermati = True
        Return MyBase.RichiamaModificaModale(vSender, vCallerObject)
    End Function
End Class
