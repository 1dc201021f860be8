Public Class CGestoreServizi_TBoard
    Inherits CGestoreServizi_Principale_Condominiale

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        CType(vSender, CPerCollDetails).TrovaDalNome("Dettagli").ClasseElementi = GetType(CGestoreServizi_TBoard_Condominio)
    End Sub

    Public Overrides Sub StampaModuloOrdine(pAzione As eGS_TipoOrdine)
        Dim wReport As New rptGestoreServizi_ModuloOrdineTBoard
        Dim wOpzioni As COpzioniStampa
        Dim wTitoloSoftware As String

        wTitoloSoftware = GetTitoloEsportazioneModuloOrdine(pAzione)

        wOpzioni = Stampa_InizializzaOpzioni(wReport, MainInstaller.AnagraficaStudio.Id, , , wTitoloSoftware.ToUpper)
        wOpzioni.SetTitoloEsportazione(wTitoloSoftware)

        Dim wFrmOrdine As New frmOS_TBoard_ModuloOrdine
        wFrmOrdine.Mostra(wOpzioni, wReport, Me, pAzione, LinkRivenditore)

    End Sub

End Class

Public Class CGestoreServizi_TBoard_Condominio
    Inherits CGestoreServizi_Secondario_Condominiale

    Public Property NumeroTBoard As String
        Get
            Return Val(getCampo(GetNomeCampoNumeroTBoard).GetControlValueValido(True, True))
        End Get
        Set(ByVal value As String)
            getCampo(GetNomeCampoNumeroTBoard).AsString = Val(value)
        End Set
    End Property

    Public Function GetNomeCampoNumeroTBoard() As String
        Return "Campo_01"
    End Function

    Public Overrides Function CreaXML_DatiSpecificiServizio() As String
        Return "<" & "numero_tboard" & ">" & NumeroTBoard & "</" & "numero_tboard" & ">"
    End Function

    Friend Overrides Function CheckDati(vFermaSuErrore As Boolean, vSender As Object) As Boolean
        Dim wOK As Boolean
        wOK = MyBase.CheckDati(vFermaSuErrore, vSender)
        If wOK Then wOK = VerificaElemento(vSender)
        Return wOK
    End Function

    Public Overrides Function VerificaElemento(vSender As Object) As Boolean
        If Seleziona Then
            If NumeroTBoard = 0 Then
                MSMsgBox("Indircare il numero di T-BOARD da attivare per il condominio " & LinkCondominio.Nome,, MsgBoxStyle.Exclamation)
                Return False
            End If
        End If
        Return True
    End Function


End Class
