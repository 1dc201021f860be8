Imports TalleRio.FunzioniWEB.ENUMWEB_COMANDO_SITOWEB

''' <summary>
''' Service description; servizi holds nested additional services of the same shape.
''' </summary>
Public Class CInfoServizio
    Public codice As String
    Public nome As String
    Public descrizione As String
    Public variante As String
    '
    Public servizi As List(Of CInfoServizio)

    ''' <summary>
    ''' Lists the nested services separated by ", ". The result is empty when servizi is Nothing.
    ''' </summary>
    Public Function GetDescrizioneServiziAggiuntivi() As String
        Dim mRis As String = ""
        '
        If Me.servizi IsNot Nothing Then
            For Each mInfoServizio As CInfoServizio In Me.servizi
                mRis = FunzioniGlobali.Txt_ConcatenaStringa(mRis, mInfoServizio.ToString(), ", ", False)
            Next
        End If
        '
        Return mRis
    End Function

    ''' <summary>
    ''' The variant is shown in parentheses unless it is empty, "default" or equal to the name,
    ''' ignoring case. For example, name Privacy with variant Plus gives "Privacy (Plus)".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim mRis As String = Me.nome
        '
        If Me.variante <> "" AndAlso Me.variante.ToLower <> "default" AndAlso Me.nome.ToLower <> Me.variante.ToLower Then
            mRis = FunzioniGlobali.Txt_ConcatenaStringa(mRis, "(" + Me.variante + ")", " ", False)
        End If
        '
        Return mRis
    End Function
End Class

Public Class CRispostaInfoServizi
    Public result As Integer
    Public dati As List(Of CInfoServizio)
End Class

#Region "CLASSI SERVER DURC"

''' <summary>
''' Login reply carrying a token and an access level.
''' </summary>
Public Class CDURC_JSON_Login
    Public Property token As String
    Public Property livello As Integer
End Class

Public Class CDURC_JSON_Richiesta
    Public cod_cliente As String 'Codice Geco
    Public password As String
    Public cod_fiscale As List(Of String) 'Array che va istanziato anche se non popolato
    Public applicativo As String 'Nome del software (settarlo sempre a GECO_COND_XX)
End Class

Public Class CDURC_JSON_Documento
    Public Property nome_file As String 'Nota in fase di invio richiesta questo campo deve essere fatto coincidere con il codice fiscale del condominio
    Public Property data_scadenza As String 'Data scadenza durc formattato YYYY-MM-DD
    Public Property file As String 'pdf in stringa bse64url
End Class

Public Class CDURC_JSON_RispostaInvioRichieste
    Public Property result_code As String 'Esito come stringa
    Public Property result_message As String 'Messaggio di errore 
    Public Property durc As CDURC_JSON_Documento
End Class

Public Class CDURC_JSON_RispostaDownload_Esito
    Public Property codice_fiscale_fornitore As String 'Codice fiscale del listino download durc 
    Public Property stato_richiesta As String 'Pending o richiesta evasa
    Public Property durc As CDURC_JSON_Documento
End Class

#End Region
