''' <summary>
''' L'indirizzo come lo usano le schede (persone, studio, condominio): è l'indirizzo base, con il
''' tipo preso dal catalogo TipiIndirizzi secondo eTipoIndirizzo.
''' </summary>
Public Class CIndirizzo
    Inherits CIndirizzoBase

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Il tipo dell'indirizzo come eTipoIndirizzo (dal Valore del catalogo); eTI_Nessuno se non
    ''' impostato.
    ''' </summary>
    Public Property TipoIndirizzo As eTipoIndirizzo
        Get
            If AssignedAndSet(LinkTipoIndirizzo) AndAlso IsNumeric(LinkTipoIndirizzo.Valore) Then
                Return CInt(LinkTipoIndirizzo.Valore)
            End If
            Return eTipoIndirizzo.eTI_Nessuno
        End Get
        Set(value As eTipoIndirizzo)
            LinkTipoIndirizzo = MainDB.TrovaCollezioneGlobale("TipiIndirizzi").TrovaIlPrimoDalValoreDelCampo("Valore", CInt(value))
        End Set
    End Property

End Class
