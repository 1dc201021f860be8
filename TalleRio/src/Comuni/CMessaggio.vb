''' <summary>
''' One row of an operation log: icon, text, group (the heading it is listed under) and the
''' object it refers to. Logs are List(Of CMessaggio) shown by frmMessaggio.
''' </summary>
Public Class CMessaggio

    ''' <summary>Icon shown beside the text (16x16, e.g. My.Resources.Lvw_Errore16); Nothing for none.</summary>
    Public Property Icona As Image
    Public Property Testo As String = ""
    ''' <summary>Heading under which the message is listed.</summary>
    Public Property Gruppo As String = ""
    ''' <summary>Free classification of the message given by the caller.</summary>
    Public Property Tipo As String = ""
    Public Property Bold As Boolean
    Public Property Backcolor As Color = Color.Empty
    ''' <summary>Object the message is about (opened from the log).</summary>
    Public Property Oggetto As Object
    Public Property TAG As Object
    Public Property Categoria As eCategoriaMessaggioLog = eCategoriaMessaggioLog.Nessuna
    Public Property Importo As Decimal
    ''' <summary>Extra reference text (e.g. the source row) shown in the details.</summary>
    Public Property RiferimentiAggiuntivi As String = ""
    ''' <summary>Shared by the rows a long message was split into (LOG_AggiungiMessaggio).</summary>
    Public Property RiferimentoSequenza As String = ""
    Public Property UltimoDellaSequenza As Boolean = True
    Public Property PosizioneGruppo As Integer
    ''' <summary>Value whose change starts a new page when the log is printed.</summary>
    Public Property SeparatorePagina As String = ""
    Public Property GruppoInStampa As String = ""
    ''' <summary>Code of the imported item the message is about, used to record an equivalence.</summary>
    Public Property Identificativo As String = ""
    ''' <summary>Origin (source program or file) of the imported item.</summary>
    Public Property Origine As String = ""
    ''' <summary>Class of program object the imported item is to be matched with.</summary>
    Public Property ClasseEquivalenza As Type

    Public Sub New(Optional ByVal pIcona As Image = Nothing, Optional ByVal pTesto As String = "", Optional ByVal pGruppo As String = "",
                   Optional ByVal pTipo As String = "", Optional ByVal pBold As Boolean = False)
        Icona = pIcona
        Testo = If(pTesto, "")
        Gruppo = If(pGruppo, "")
        Tipo = If(pTipo, "")
        Bold = pBold
    End Sub

    ''' <summary>
    ''' Marks the message as the report of an imported item (code, origin, class of object) that
    ''' the user can match with an existing object from the log.
    ''' </summary>
    Public Sub InizializzaEquivalenza(ByVal pIdentificativo As String, ByVal pOrigine As String, ByVal pClasse As Type,
                                      Optional ByVal pOggetto As Object = Nothing)
        Identificativo = If(pIdentificativo, "")
        Origine = If(pOrigine, "")
        ClasseEquivalenza = pClasse
        If pOggetto IsNot Nothing Then Oggetto = pOggetto
    End Sub

    Public Overrides Function ToString() As String
        Return Testo
    End Function

End Class
