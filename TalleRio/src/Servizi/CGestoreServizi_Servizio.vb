''' <summary>
''' A service of the licence, with the texts, the order form and the site page that go with it. The state rules are
''' in CLicenzaPDL.
''' </summary>
Public Class CGestoreServizi_Servizio
    Inherits CLicenzaPDL

    ''' <summary>What the service refers to, shown in lists (the service's name by default).</summary>
    Public Overridable Function GetTestoRiferimento() As String
        Return GetDescrizioneServizio()
    End Function

    ''' <summary>The service's own data sent with the order (XML elements without root); none by default.</summary>
    Public Overridable Function CreaXML_DatiSpecificiServizio() As String
        Return ""
    End Function

    ''' <summary>The product site's page that explains the service.</summary>
    Public Overridable Function Informazioni_GetURL() As String
        Return gConfigurazioneVersione.File.URL_SitoProdotto
    End Function

    ''' <summary>Prints the order form of the service; services that have one override this.</summary>
    Public Overridable Sub StampaModuloOrdine(pAzione As eGS_TipoOrdine)
        MSMsgBox("Per il servizio " & GetDescrizioneServizio() & " non è previsto un modulo d'ordine da stampare", Nothing, MsgBoxStyle.Information, Nothing)
    End Sub

    ''' <summary>Title of the order form: the action and the service, e.g. "Attivazione servizio 770".</summary>
    Public Function GetTitoloEsportazioneModuloOrdine(pAzione As eGS_TipoOrdine) As String
        Dim lAzione As String
        Select Case pAzione
            Case eGS_TipoOrdine.Attivazione
                lAzione = "Attivazione"
            Case eGS_TipoOrdine.Rinnovo
                lAzione = "Rinnovo"
            Case eGS_TipoOrdine.Disattivazione
                lAzione = "Disattivazione"
            Case eGS_TipoOrdine.eGS_StampaModuloCessione
                lAzione = "Cessione"
            Case Else
                lAzione = "Acquisizione"
        End Select
        Return lAzione & " servizio " & GetDescrizioneServizio()
    End Function

    ''' <summary>
    ''' The service's working folder, Servizi\&lt;type&gt;[\pSottoCartella] in the program's folder (created when
    ''' missing; "" on error, logged in MainGestoreServizi.LOG under pGruppoLog).
    ''' </summary>
    Public Function GetCartella(pGruppoLog As String, Optional pSottoCartella As String = "") As String
        Dim lNome As String = Codice
        If AssignedAndSet(LinkTipo) AndAlso LinkTipo.DescrizioneBreve <> "" Then lNome = LinkTipo.DescrizioneBreve
        If pSottoCartella <> "" Then lNome = lNome & "\" & pSottoCartella
        Return MainGestoreServizi.GetCartella(pGruppoLog, lNome)
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Return GetStatoServizio(True).Descrizione
    End Function

End Class
