''' <summary>
''' One document of a CPdfService split: the pages of one recipient (or, for the single file, the whole file).
''' The recipient comes from the tag that CR_CreaIntestazioneDocumentoMuldialogo builds and the report prints:
''' "&lt;@@@ cliente|id_anagrafica|id_condominio|id_esercizio|titolo|etichetta|padre classe|padre id @@@&gt;".
''' </summary>
Public Class CPdfServiceDocument

    ''' <summary>The tag as read from the file ("" for the single file).</summary>
    Public Property Tag As String = ""
    Public Property CodiceCliente As String = ""
    Public Property IdAnagrafica As Integer
    Public Property IdCondominio As Integer
    Public Property IdEsercizio As Integer
    Public Property TitoloDestinatario As String = ""
    ''' <summary>The recipient's name as printed in the tag.</summary>
    Public Property EtichettaDestinatario As String = ""
    Public Property ClassePadre As String = ""
    Public Property IdPadre As Integer

    ''' <summary>The recipient loaded from the database; Nothing for the single file or an unknown id.</summary>
    Public Property Anagrafica As CAnagrafica

    ''' <summary>Zero-based page numbers of the source file that make up this document.</summary>
    Public Property Pagine As New List(Of Integer)

    ''' <summary>Full path of the file written for this document ("" until it is saved).</summary>
    Public Property NomeFileCreato As String = ""

    ''' <summary>
    ''' Reads the fields of a tag. Returns False when the text is not a tag.
    ''' </summary>
    Public Function CaricaDaTag(pTag As String) As Boolean
        Dim lInizio, lFine As Integer
        Dim lCampi() As String
        Dim lTesto As String

        lInizio = pTag.IndexOf("<@@@")
        lFine = pTag.IndexOf("@@@>", lInizio + 1)
        If lInizio < 0 OrElse lFine < 0 Then Return False

        lTesto = pTag.Substring(lInizio + 4, lFine - lInizio - 4).Trim
        ' The separator that follows the opening mark and the one before the closing mark are not fields.
        If lTesto.StartsWith("|") Then lTesto = lTesto.Substring(1)
        If lTesto.EndsWith("|") Then lTesto = lTesto.Substring(0, lTesto.Length - 1)
        lCampi = lTesto.Split("|"c)

        Tag = pTag.Substring(lInizio, lFine - lInizio + 4)
        CodiceCliente = Campo(lCampi, 0)
        IdAnagrafica = Val(Campo(lCampi, 1))
        IdCondominio = Val(Campo(lCampi, 2))
        IdEsercizio = Val(Campo(lCampi, 3))
        TitoloDestinatario = Campo(lCampi, 4)
        EtichettaDestinatario = Campo(lCampi, 5)
        ClassePadre = Campo(lCampi, 6)
        IdPadre = Val(Campo(lCampi, 7))
        Return True
    End Function

    Private Shared Function Campo(pCampi() As String, pIndice As Integer) As String
        If pIndice < pCampi.Length Then Return pCampi(pIndice).Trim
        Return ""
    End Function

    ''' <summary>
    ''' The key that groups the pages of one recipient: the recipient's id (and the condominium's when the
    ''' condominiums are kept apart); the printed name when the tag has no id.
    ''' </summary>
    Public Function GetChiave(pTieniSeparatiCondomini As Boolean) As String
        Dim r As String
        If IdAnagrafica <> 0 Then r = "A" & IdAnagrafica Else r = "E" & EtichettaDestinatario.ToUpper
        If pTieniSeparatiCondomini Then r &= "|C" & IdCondominio
        Return r
    End Function

    ''' <summary>
    ''' The recipient's name for the file name: the loaded anagrafica's, else the one printed in the tag.
    ''' </summary>
    Public Function GetNomeDestinatario() As String
        If FunzioniFrameWorkMS.AssignedAndSet(Anagrafica) AndAlso Anagrafica.RagioneSociale <> "" Then Return Anagrafica.RagioneSociale
        If EtichettaDestinatario <> "" Then Return EtichettaDestinatario
        Return "Destinatario " & IdAnagrafica
    End Function

    ''' <summary>
    ''' Online rights of an attachment made from this document: a personal document is visible to its
    ''' recipient. Nothing for a document without a recipient (the default rights then stay as they are).
    ''' </summary>
    Public Function GetDiritti(pPadre As CPerElement) As CPerCollection
        Dim r As CPerCollection
        Dim d As CDiritto

        If Not FunzioniFrameWorkMS.AssignedAndSet(Anagrafica) Then Return Nothing
        r = New CPerCollection(GetType(CDiritto))
        d = New CDiritto
        d.InizializzaDirittoDaOggetto(Anagrafica, pPadre)
        FunzioniEStampeBralaTix.DIRITTI_AggiungiNuovoDiritto(r, d, False)
        Return r
    End Function

End Class
