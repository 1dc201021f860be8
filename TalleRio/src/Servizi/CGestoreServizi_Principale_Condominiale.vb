''' <summary>
''' A service bought per condominium (fiscal models, e-invoices, DURC, privacy, site...): the studio's record plus one
''' secondary record for each condominium it is active on.
''' </summary>
Public Class CGestoreServizi_Principale_Condominiale
    Inherits CGestoreServizi_Principale

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        CType(vSender, CPerCollDetails).TrovaDalNome(NOME_DETTAGLI).ClasseElementi = GetType(CGestoreServizi_Secondario_Condominiale)
    End Sub

    ''' <summary>
    ''' The record of this service for pCondominio; with pCrea (the default: callers use the record at once) a new one
    ''' (not active) is added when missing. With pSoloSeUsabile only a usable record is returned.
    ''' </summary>
    Public Function GetServizioCondominio(pCondominio As CCondominio, Optional pCrea As Boolean = True, Optional pSoloSeUsabile As Boolean = False) As CGestoreServizi_Secondario_Condominiale
        If Not AssignedAndSet(pCondominio) Then Return Nothing
        Dim lTrovato As CGestoreServizi_Secondario_Condominiale = Nothing
        For Each lDettaglio As CGestoreServizi_Secondario_Condominiale In Dettagli
            If AssignedAndSet(lDettaglio.LinkCondominio) AndAlso lDettaglio.LinkCondominio.Id = pCondominio.Id Then
                lTrovato = lDettaglio
                Exit For
            End If
        Next
        If lTrovato Is Nothing AndAlso pCrea Then
            lTrovato = Dettagli.AggiungiNuovo()
            lTrovato.LinkServizioPrincipale = Me
            lTrovato.LinkCondominio = pCondominio
            lTrovato.LinkTipo = LinkTipo
            lTrovato.Codice = Codice
        End If
        If lTrovato IsNot Nothing AndAlso pSoloSeUsabile AndAlso Not lTrovato.IsUsabile(False, "") Then Return Nothing
        Return lTrovato
    End Function

    ''' <summary>The condominiums on which this service is usable today.</summary>
    Public Function GetCondominiConServizioAttivo() As CPerCollection
        Dim lCondomini As New CPerCollection(GetType(CCondominio))
        For Each lDettaglio As CGestoreServizi_Secondario_Condominiale In Dettagli
            If AssignedAndSet(lDettaglio.LinkCondominio) AndAlso lDettaglio.IsUsabile(False, "") Then
                lCondomini.AggiungiNuovo(lDettaglio.LinkCondominio)
            End If
        Next
        Return lCondomini
    End Function

    ''' <summary>Whether the order form lets the user pick the condominiums to activate (GetCondominiDaAttivare).</summary>
    Public Overridable Function PuòSelezionareCondominiDaAttivare() As Boolean
        Return False
    End Function

    ''' <summary>The condominiums the service could be activated on; by default those not yet active.</summary>
    Public Overridable Function GetCondominiDaAttivare(Optional ByVal pAnno As Integer = Nothing, Optional ByRef pRappresentanteFiscale As CAmministratore = Nothing) As CPerCollection
        Dim lAttivi As CPerCollection = GetCondominiConServizioAttivo()
        Dim lCondomini As New CPerCollection(GetType(CCondominio))
        lCondomini.Carica(True, TipoCaricamentoFigli.Delegato)
        Dim lRisultato As New CPerCollection(GetType(CCondominio))
        For Each lCondominio As CCondominio In lCondomini
            If Not lAttivi.Contains(lCondominio) Then lRisultato.AggiungiNuovo(lCondominio)
        Next
        Return lRisultato
    End Function

End Class
