''' <summary>
''' A record that hangs on a studio-wide service (a workstation of the licence, a condominium of a service): it is
''' usable only while the service it belongs to is usable.
''' </summary>
Public Class CGestoreServizi_Secondario
    Inherits CGestoreServizi_Servizio

    ''' <summary>The studio-wide service this record belongs to.</summary>
    Public Function GetServizioPrincipale() As CGestoreServizi_Principale
        Return CType(getCampo("Id_Servizio_Principale"), CPerLinkField).LinkedElement
    End Function

    Public Overrides Function GetStatoServizio(Optional pIncludiNomeServizioNellaDescrizione As Boolean = True) As Struct_InfoStatoServizio
        Dim lPrincipale As CGestoreServizi_Principale = GetServizioPrincipale()
        If lPrincipale IsNot Nothing Then
            Dim lStatoPrincipale As Struct_InfoStatoServizio = lPrincipale.GetStatoServizio(pIncludiNomeServizioNellaDescrizione)
            If lStatoPrincipale.Stato > eGestoreServizi_StatoServizio.AttivoConLimitazioni Then Return lStatoPrincipale
        End If
        Return MyBase.GetStatoServizio(pIncludiNomeServizioNellaDescrizione)
    End Function

End Class
