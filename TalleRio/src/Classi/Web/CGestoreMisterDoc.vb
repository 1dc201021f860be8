Imports System.Net

''' <summary>
''' Il servizio di richiesta documenti MisterDoc (MainGestoreMisterDoc): codici e cataloghi dei
''' servizi (tipi di allegato), licenza (servizio MRDOC), indirizzo del sito (servizi del
''' programma + /servizi/misterdoc), cartella di lavoro, invio delle richieste e log.
''' </summary>
Public Class CGestoreMisterDoc

    Public Const CODICE_SERVIZIO_LICENZA As String = "MRDOC"
    Public Const GRUPPO_LOG As String = "MisterDoc"

    Public LOG As New List(Of CMessaggio)
    Public ServerTest As Boolean = False

    Public Function GetNomeServizio() As String
        Return "MisterDoc"
    End Function

    ''' <summary>Il codice di un servizio: è anche il Valore del suo tipo di allegato.</summary>
    Public Function GetCodiceServizio(pTipo As eTipoServizioMisterDoc) As String
        Select Case pTipo
            Case eTipoServizioMisterDoc.VisuraFabbricato
                Return "VISFAB"
            Case eTipoServizioMisterDoc.VisuraUI
                Return "VISIMM"
            Case eTipoServizioMisterDoc.ControlloResidenza
                Return "CTRRES"
            Case eTipoServizioMisterDoc.DURC
                Return "DURC"
            Case eTipoServizioMisterDoc.VisuraCameraleSemplice
                Return "VISCAM"
            Case eTipoServizioMisterDoc.VisuraCatastaleNazionale
                Return "VISNAZ"
            Case eTipoServizioMisterDoc.VerificaRegistroAnagrafe
                Return "VERRAN"
            Case Else
                Return "MRDOC"
        End Select
    End Function

    Public Function GetEnumServizio(pCodice As String) As eTipoServizioMisterDoc
        For Each vTipo As eTipoServizioMisterDoc In [Enum].GetValues(GetType(eTipoServizioMisterDoc))
            If vTipo <> eTipoServizioMisterDoc.NonDefinito AndAlso String.Equals(GetCodiceServizio(vTipo), pCodice, StringComparison.OrdinalIgnoreCase) Then Return vTipo
        Next
        Return eTipoServizioMisterDoc.NonDefinito
    End Function

    ''' <summary>Il tipo di allegato (catalogo TipiAllegato) del servizio, Nothing se manca.</summary>
    Public Function GetCatalogoServizio(pTipo As eTipoServizioMisterDoc) As CCatalogo
        Return MainDB.TrovaCollezioneGlobale("TipiAllegato").TrovaIlPrimoDalValoreDelCampo("Valore", GetCodiceServizio(pTipo), False, "", False, "")
    End Function

    ''' <summary>L'indirizzo del sito MisterDoc, "" se i servizi non hanno indirizzo.</summary>
    Public ReadOnly Property GetURL_Base As String
        Get
            Dim sBase As String = MainGestoreServizi.GetURLBase(True)
            If sBase = "" Then Return ""
            Return sBase.TrimEnd("/"c) & "/servizi/misterdoc"
        End Get
    End Property

    ''' <summary>La cartella in cui scaricare i dati e i documenti del servizio.</summary>
    Public Function GetCartella() As String
        Return MainGestoreServizi.GetCartella(GRUPPO_LOG, "MisterDoc")
    End Function

    ''' <summary>Il servizio si può usare su questa postazione (licenza MRDOC); altrimenti avvisa.</summary>
    Public Function VerificaLicenza() As Boolean
        Return MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, CODICE_SERVIZIO_LICENZA, True)
    End Function

    ''' <summary>
    ''' Il riferimento della richiesta per un elemento: codice fiscale per persone e condomini,
    ''' la descrizione per le unità immobiliari e gli altri elementi.
    ''' </summary>
    Public Function GetRiferimento(pElemento As CPerElement) As String
        If TypeOf pElemento Is CAnagrafica Then Return CType(pElemento, CAnagrafica).GetCF_IVA_PerFiscali
        If TypeOf pElemento Is CCondominio Then Return CType(pElemento, CCondominio).CodiceFiscale
        Return pElemento.CreaDescrizioneBreve(False)
    End Function

    ''' <summary>
    ''' Invia al sito una richiesta del servizio per ogni elemento ({sito}/richiesta.php; la
    ''' risposta deve iniziare con "00|OK"). Mostra il log; True se tutte sono state accettate.
    ''' </summary>
    Public Function RichiediServizio(pTipo As eTipoServizioMisterDoc, pElementi As CPerCollection) As Boolean
        If Not VerificaLicenza() Then Return False
        LOG.Clear()
        Dim bOk As Boolean = True
        Dim sCodice As String = GetCodiceServizio(pTipo)
        For Each vElemento As CPerElement In pElementi
            Dim sRif As String = GetRiferimento(vElemento)
            Dim sUrl As String = GetURL_Base & "/richiesta.php?" & WEB_StringaLogin(Nothing) & "&servizio=" & sCodice & "&riferimento=" & Uri.EscapeDataString(sRif) & "&descrizione=" & Uri.EscapeDataString(vElemento.CreaDescrizioneBreve(False))
            Try
                Using vClient As New WebClient
                    vClient.Encoding = System.Text.Encoding.UTF8
                    Dim sRisposta As String = vClient.DownloadString(sUrl)
                    Dim sPrima As String = sRisposta.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)(0)
                    If sPrima.StartsWith("00|OK") Then
                        LOG.Add(New CMessaggio(My.Resources.Lvw_Ok16, sRif & ": richiesta inviata", GRUPPO_LOG, "", False))
                    Else
                        bOk = False
                        LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, sRif & ": " & If(sPrima.StartsWith("00|"), sPrima.Substring(3), "risposta non corretta"), GRUPPO_LOG, "", False))
                    End If
                End Using
            Catch ex As WebException
                bOk = False
                LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile collegarsi a " & GetURL_Base & ": " & ex.Message, GRUPPO_LOG, "", False))
                Exit For
            End Try
        Next
        If LOG.Count > 0 Then
            Dim vFrm As New frmMessaggio
            vFrm.Carica(eTipoFrmMessaggio.ListaMessaggi, LOG, "RICHIESTA " & GetNomeServizio.ToUpper, "", "Esito delle richieste", "Dettagli")
        End If
        Return bOk
    End Function

    ''' <summary>Scarica dal sito il documento di una richiesta in pPercorso.</summary>
    Public Function ScaricaDocumento(pDocumento As CMisterDoc_Documento, pPercorso As String) As Boolean
        Try
            Using vClient As New WebClient
                vClient.DownloadFile(GetURL_Base & "/scaricadocumento.php?" & WEB_StringaLogin(Nothing) & "&id=" & Uri.EscapeDataString(pDocumento.IdWeb), pPercorso)
            End Using
            Return True
        Catch ex As WebException
            LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, pDocumento.NomeFile & ": impossibile scaricare il documento (" & ex.Message & ")", GRUPPO_LOG, "", False))
            Return False
        End Try
    End Function

End Class
