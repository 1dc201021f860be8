''' <summary>
''' I dati con cui pubblicare dei documenti: data, descrizione, se pubblicare sul sito, la
''' cartella, a cosa allegarli, il tipo di allegato e chi può vederli (diritti).
''' </summary>
Public Class CPubblica_ChiediDati
    Inherits CVirtualElement

    Private mDiritti As New CPerCollection(GetType(CDiritto))

    Public Property Data As Date = Today.Date
    Public Property Descrizione As String = ""
    Public Property Gecoonline As Boolean = True
    Public Property LinkCartellaWeb As CGecoonline_Cartella
    Public Property LinkAllegaA As CPerElement
    Public Property LinkTipoAllegato As CCatalogo
    Public Property AllegaConPrecedenzaAllaPersona As Boolean = False

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Dati di pubblicazione"
    End Sub

    Public ReadOnly Property DirittiGecoonline As CPerCollection
        Get
            Return mDiritti
        End Get
    End Property

    ''' <summary>
    ''' Copia questi dati in pDestinazione (nuova descrizione se indicata). Con pAncheDiritti
    ''' copia anche i diritti; gli altri flag lasciano in pDestinazione cartella, allegato e
    ''' tipo di allegato già impostati.
    ''' </summary>
    Public Sub Clona(pAncheDiritti As Boolean, ByRef pDestinazione As CPubblica_ChiediDati, pDescrizione As String,
                     pMantieniCartella As Boolean, pMantieniAllegaA As Boolean, pMantieniTipo As Boolean, pCartella As CGecoonline_Cartella)
        If pDestinazione Is Nothing Then pDestinazione = New CPubblica_ChiediDati
        pDestinazione.Data = Data
        pDestinazione.Descrizione = If(pDescrizione <> "", pDescrizione, Descrizione)
        pDestinazione.Gecoonline = Gecoonline
        pDestinazione.AllegaConPrecedenzaAllaPersona = AllegaConPrecedenzaAllaPersona
        If Not pMantieniCartella Then pDestinazione.LinkCartellaWeb = If(pCartella, LinkCartellaWeb)
        If Not pMantieniAllegaA Then pDestinazione.LinkAllegaA = LinkAllegaA
        If Not pMantieniTipo Then pDestinazione.LinkTipoAllegato = LinkTipoAllegato
        pDestinazione.DirittiGecoonline.Clear()
        If Not pAncheDiritti Then Exit Sub
        For Each vDiritto As CDiritto In DirittiGecoonline.Validi(True)
            pDestinazione.DirittiGecoonline.AggiungiNuovo(vDiritto)
        Next
    End Sub

End Class
