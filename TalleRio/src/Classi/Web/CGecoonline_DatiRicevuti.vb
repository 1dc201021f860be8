''' <summary>
''' I dati ricevuti dal sito condominiale: quelli da approvare e quelli già approvati. Si apre
''' nella maschera frmGecoonline_DatiRicevuti.
''' </summary>
Public Class CGecoonline_DatiRicevuti
    Inherits CVirtualElement

    Private mDaApprovare As New CPerCollection(GetType(CGecoonline_DatoRicevuto))
    Private mGiàApprovati As New CPerCollection(GetType(CGecoonline_DatoRicevuto))

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Dati ricevuti dai siti condominiali"
        mDaApprovare.MultiSelezione = True
    End Sub

    Public ReadOnly Property DaApprovare As CPerCollection
        Get
            Return mDaApprovare
        End Get
    End Property

    Public ReadOnly Property GiàApprovati As CPerCollection
        Get
            Return mGiàApprovati
        End Get
    End Property

    ''' <summary>
    ''' Applica all'archivio i dati scelti e lo comunica al sito. Restituisce gli oggetti
    ''' dell'archivio toccati; gli errori vanno nel log del sito.
    ''' </summary>
    Public Function ApprovaDatiRicevuti(pDati As CPerCollection, pSilenzioso As Boolean) As CPerCollection
        Dim vToccati As New CPerCollection(GetType(CPerElement))
        Dim vApprovati As New List(Of String)
        For Each vDato As CGecoonline_DatoRicevuto In pDati
            Dim vOggetto As CPerElement = vDato.Applica(MainGecoonline.LOG)
            If vOggetto IsNot Nothing Then
                vToccati.AggiungiNuovo(vOggetto)
                vApprovati.Add(vDato.IdWeb)
            End If
        Next
        If vApprovati.Count > 0 Then MainGecoonline.InviaRicevi.ComunicaEsito("approva", vApprovati, "")
        If Not pSilenzioso AndAlso MainGecoonline.LOG.Count > 0 Then
            Dim vFrm As New frmMessaggio
            vFrm.Carica(eTipoFrmMessaggio.ListaMessaggi, MainGecoonline.LOG, "DATI RICEVUTI", "", "Approvazione dati ricevuti", "Dettagli")
        End If
        Return vToccati
    End Function

    ''' <summary>Comunica al sito che i dati scelti sono ignorati, col motivo.</summary>
    Public Function AnnullaDatiRicevuti(pMotivo As String, pDati As CPerCollection) As Boolean
        Dim vIgnorati As New List(Of String)
        For Each vDato As CGecoonline_DatoRicevuto In pDati
            vIgnorati.Add(vDato.IdWeb)
        Next
        If vIgnorati.Count = 0 Then Return False
        Return MainGecoonline.InviaRicevi.ComunicaEsito("annulla", vIgnorati, pMotivo)
    End Function

End Class
