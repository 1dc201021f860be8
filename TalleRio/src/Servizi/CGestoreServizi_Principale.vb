''' <summary>
''' A service bought for the whole studio (the licence, the support fee, the e-invoicing...). Its details
''' ("Dettagli") are the secondary records that hang on it: the workstations of the licence, the condominiums of a
''' per-condominium service.
''' </summary>
Public Class CGestoreServizi_Principale
    Inherits CGestoreServizi_Servizio

    Public Const NOME_DETTAGLI As String = "Dettagli"

    Private mDettagli As CPerDetails

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim vCollDettagli As CPerCollDetails = DirectCast(vSender, CPerCollDetails)
        Dim vListaJoins As New CPerListaJoins
        vListaJoins.Add(New CPerJoin("Id_Servizio_Principale", Me.getCampo("Id")))
        vCollDettagli.AggiungiDettagli(0, 0, GetType(CGestoreServizi_Secondario), vListaJoins, NOME_DETTAGLI)
    End Sub

    ''' <summary>
    ''' The secondary records of this service; each one is linked back to this very object. A service not saved yet
    ''' has none stored: its list is not read from the archive.
    ''' </summary>
    Public ReadOnly Property Dettagli As CPerDetails
        Get
            If Me.Id = 0 Then
                mDettagli = Me.ElencoDettagli.TrovaDalNome(NOME_DETTAGLI)
            Else
                Me.ElencoDettagli.CaricaDalNome(mDettagli, NOME_DETTAGLI)
            End If
            If mDettagli IsNot Nothing Then
                For Each lDettaglio As CGestoreServizio In mDettagli
                    Dim lLink As CPerLinkField = lDettaglio.getCampo("Id_Servizio_Principale")
                    If lLink.LinkedElement IsNot Me Then lLink.LinkedElement = Me
                Next
            End If
            Return mDettagli
        End Get
    End Property

    ''' <summary>The service's type code (the catalogue value, or the stored code).</summary>
    Public Function GetCodiceServizio() As String
        If AssignedAndSet(LinkTipo) AndAlso LinkTipo.Valore <> "" Then Return LinkTipo.Valore
        Return Codice
    End Function

End Class
