' Manages the list of current accounts linked to a registry record. Each entry is a
' CPonteAnagraficaConto bridge between the owning record and a CContoCorrente. Both add paths
' create a bridge, attach an account, set the account holder from the record's company name,
' falling back to "Cognome Nome", and then open the bridge for editing.
Imports System.Collections.Generic
Imports TalleRio.FunzioniGlobali
Imports TMaxLabCommon
Imports TalleRio.FunzioniStringhe
Imports TalleRio.MessaggiV2



Public Class CDetailsContiAnagrafica
    Inherits CPerDetails

    Public Sub New(vOwnsObjects As Boolean, vCallerNuovaIstanza As Object, vGestore As CGestoreDB)

        MyBase.New(vOwnsObjects, vCallerNuovaIstanza, vGestore)

        ClasseElementi = GetType(CPonteAnagraficaConto)
        ' The caller passed to the constructor becomes the parent element of every bridge created
        ' here.
        ParentElement = vCallerNuovaIstanza
        NomeDescrittivo = "Conti correnti"
        AutoCaricamento = True

    End Sub

    Public Overrides Sub AggiungiCalcolato(ByVal vSender As Object)

        Dim lCollFiliali As CPerCollection = Nothing
        Dim lFiliale As CFiliale = Nothing
        Dim lPonte As CPonteAnagraficaConto = Nothing

        lCollFiliali = New CPerCollection(True, Me, Me.GestoreDb)

        lCollFiliali.CaricaElementi(GetType(CFiliale), "Elenco Filiali", True)

        ' The branch list is in search mode only while the selection form is open, and the flag is
        ' reset as soon as the form returns.
        lCollFiliali.StatoDiRicerca = True

        ' Assumes vSender is a Control, since its FindForm supplies the owning window for the
        ' selection dialog.
        lFiliale = CType(MainController.CreaForm(lCollFiliali, Nothing, vSender, Nothing, Nothing, CType(vSender, Control).FindForm(), Me, True, True, False), CFiliale)

        lCollFiliali.StatoDiRicerca = False

        If Assigned(lFiliale) Then

            lPonte = AggiungiNuovo()

            ' The new account is created inside the chosen branch's ContiCorrenti, so it belongs
            ' to that branch before the bridge refers to it.
            lPonte.LinkConto = lFiliale.ContiCorrenti.AggiungiNuovo(lPonte.LinkConto)

            If lPonte.LinkAnagrafica.RagioneSociale <> "" Then

                lPonte.LinkConto.IntestatoA = lPonte.LinkAnagrafica.RagioneSociale

            Else

                lPonte.LinkConto.IntestatoA = Trim(lPonte.LinkAnagrafica.Cognome & " " & lPonte.LinkAnagrafica.Nome)

            End If

            lPonte.RichiamaModifica(vSender, Me)

        End If

    End Sub

    Public Sub AggiungiCalcolatoDaIBAN(ByVal vSender As Object)

        Dim lPonte As CPonteAnagraficaConto = Nothing
        Dim lIban As String = ""
        Dim vCampoIBAN As String = ""
        Dim eConto As CContoCorrente
        Dim vMessaggi As List(Of CMessaggio) = Nothing

        ' The account is built by CC_CreaNuovoDaIBAN. A Nothing result adds no bridge.
        eConto = CC_CreaNuovoDaIBAN(lIban, vCampoIBAN, vMessaggi, "", vbCrLf, "", "")


        If eConto IsNot Nothing Then

            lPonte = AggiungiNuovo()

            lPonte.LinkConto = eConto

            If lPonte.LinkAnagrafica.RagioneSociale <> "" Then

                lPonte.LinkConto.IntestatoA = lPonte.LinkAnagrafica.RagioneSociale

            Else

                lPonte.LinkConto.IntestatoA = Trim(lPonte.LinkAnagrafica.Cognome & " " & lPonte.LinkAnagrafica.Nome)

            End If

            lPonte.RichiamaModifica(vSender, Me)

        End If

    End Sub

End Class
