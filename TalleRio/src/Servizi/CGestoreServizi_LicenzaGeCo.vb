''' <summary>
''' The program's licence (code "GECO"): its details are the workstations it is activated on. A studio with the demo
''' customer code has a demo licence, which the licence server never activates.
''' </summary>
Public Class CGestoreServizi_LicenzaGeCo
    Inherits CGestoreServizi_Principale

    Public Const CODICE_LICENZA As String = "GECO"

    Private mPostazioneAttuale As CGestoreServizi_LicenzaGeCo_Postazione

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        CType(vSender, CPerCollDetails).TrovaDalNome(NOME_DETTAGLI).ClasseElementi = GetType(CGestoreServizi_LicenzaGeCo_Postazione)
    End Sub

    ''' <summary>True for the studio with the demo customer code.</summary>
    Public Function IsLicenzaDemo() As Boolean
        Return MainInstaller.AnagraficaStudio.IsDemo
    End Function

    ''' <summary>The support fee of this licence.</summary>
    Public Function GetCanone() As CGestoreServizi_CanoneGeCo
        Return MainGestoreServizi.GetCanoneGeCo()
    End Function

    ''' <summary>
    ''' The workstation record of this computer (found by its machine code); a new one, not active, when the computer
    ''' is not registered yet. Its data are refreshed with this computer's.
    ''' </summary>
    Public Function GetPostazioneAttuale() As CGestoreServizi_LicenzaGeCo_Postazione
        If mPostazioneAttuale Is Nothing Then
            Dim lCodiceMacchina As String = MainController.ChiaveUnivocaMacchina
            For Each lPostazione As CGestoreServizi_LicenzaGeCo_Postazione In Dettagli
                If lPostazione.CodiceMacchina = lCodiceMacchina Then
                    mPostazioneAttuale = lPostazione
                    Exit For
                End If
            Next
            If mPostazioneAttuale Is Nothing Then
                mPostazioneAttuale = New CGestoreServizi_LicenzaGeCo_Postazione
                mPostazioneAttuale.LinkServizioPrincipale = Me
                mPostazioneAttuale.Codice = "PDL"
                mPostazioneAttuale.LinkTipo = LinkTipo
            End If
            mPostazioneAttuale.AggiornaConDatiPostazioneAttuale()
        End If
        Return mPostazioneAttuale
    End Function

    ''' <summary>Forgets the cached workstation (after a new download of the services).</summary>
    Public Sub AzzeraPostazioneAttuale()
        mPostazioneAttuale = Nothing
    End Sub

    Public Overrides Function GetDescrizioneServizio() As String
        Return "Licenza " & MainInstaller.Applicazione_GetNome()
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        If IsLicenzaDemo() Then Return "Licenza DEMO"
        Return Txt_ConcatenaStringa("Licenza n. " & MainInstaller.AnagraficaStudio.CodiceCliente,
                                    MainInstaller.AnagraficaStudio.RagioneSociale, " - ")
    End Function

End Class
