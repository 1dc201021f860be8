''' <summary>
''' Coordinates one fiscal telematic submission made of several CFiscali_Modello records. It checks
''' each model's data, asks the user to confirm when errors or warnings remain, builds an output
''' file from a header, each model's text and a trailer, and can upload that file to a remote
''' service. Most operations loop over Modelli and fold each model's log and verification result
''' into this object's Log and RisultatoVerificaDati. Intermediary presentation data round-trip
''' through a pipe-separated system parameter whose key comes from the runtime type name. Many
''' overridable hooks return empty values here (GetServizio, CreaTesta, CreaCoda, URLs, file
''' extension), so a subclass supplies the service and the record format. A typical order is
''' ElaboraDati, then CreaFile, then UploadFile.
''' </summary>
Public Class CFiscali_Invio
    Inherits CVirtualElement
    ''' <summary>
    ''' Extension given to the companion log file built by GetPercorsoFileLog, which writes it
    ''' beside the telematic file.
    ''' </summary>
    Public Const cEstensioneFileLog = "log"

    Public Sub New()
        MyBase.New()
        ' Backing field for AnnoFiscale, starting at 0. GetDatiPrecedentiInvii sends it in the
        ' query string, and it also selects the working folder.
        ElencoCampi.CreaEAggiungiCampo("Anno_Fiscale", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
        ' Backing field for RisultatoVerificaDati. It starts as NonElaborato, so a submission that
        ' was never processed is distinguishable from one that passed (Ok).
        ElencoCampi.CreaEAggiungiCampo("Risultato_Verifica_Dati", PerFieldType.ftInteger, 0, False, True, eFiscali_RisultatoVerificaDati.NonElaborato, Nothing, "", Nothing, "")
    End Sub

    ''' <summary>
    ''' Saves the creation date on every model. CreaFile reaches it only after a successful write,
    ''' through SalvaDatiDopoCreazioneFile.
    ''' </summary>
    Public Sub SalvaDataCreazioneFile()
        Dim Modello As CFiscali_Modello

        For Each Modello In Modelli
            Modello.SalvaDataCreazioneFile()
        Next
    End Sub

    Public Sub SalvaDataStampaModello()
        Dim Modello As CFiscali_Modello

        For Each Modello In Modelli
            Modello.SalvaDataStampaModello()
        Next
    End Sub

    ''' <summary>
    ''' Chooses the submission type catalog from the outcome of a previous submission. An empty
    ''' protocol means nothing was sent before, so the result is a new submission. A successful
    ''' previous send of type TA also yields a new submission, SE or SI yields a substitution, and
    ''' any other code falls back to new. A failed previous send returns the catalog entry whose
    ''' Valore matches the same code, so the user retries with an unchanged type.
    ''' </summary>
    Public Function SuggerisciTipoInvioDaInvioPrecedente(pProtocolloTelematico As String, pEsito As Boolean, pCodiceTipoInvio As String) As CCatalogo
        If pProtocolloTelematico = "" Then
            Return MainGestoreFiscali.Catalogo_NuovoInvio
        ElseIf pEsito Then
            Select Case pCodiceTipoInvio
                Case eCodiciTipologieInvio.TA : Return MainGestoreFiscali.Catalogo_NuovoInvio
                Case eCodiciTipologieInvio.SE, eCodiciTipologieInvio.SI : Return MainGestoreFiscali.Catalogo_SostituzioneInvio
                Case Else : Return MainGestoreFiscali.Catalogo_NuovoInvio
            End Select
        Else
            Return MainDB.TrovaCollezioneGlobale("FiscaliTipologiaInvio").TrovaIlPrimoDalValoreDelCampo("Valore", pCodiceTipoInvio, False, "", False, "")
        End If
    End Function

    ''' <summary>
    ''' The server reports a positive outcome only as the exact string "1". Any other value,
    ''' including an empty string or "01", maps to False.
    ''' </summary>
    Public Function GetBooleanoEsitoDaCodiceServer(pCodice As String) As Boolean
        If pCodice = "1" Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overridable Sub Stampa()
    End Sub

    ''' <summary>
    ''' Base behaviour stores the intermediary settings and then stamps the creation date on each
    ''' model. It always reports True, and the path argument is available to overrides.
    ''' </summary>
    Public Overridable Function SalvaDatiDopoCreazioneFile(pPercorsoFileSalvato As String) As Boolean
        SalvaDatiPresentazione()
        SalvaDataCreazioneFile()

        Return True
    End Function

    Public Function PartitaIVASoftwareHouse() As String
        Return ""
    End Function

    ''' <summary>
    ''' Returns True at once when the result is Ok. Otherwise it shows the accumulated Log in a
    ''' message form and asks a Yes/No question, with No as the default button. The question is
    ''' asked only when the result is at or below Errore in the enumeration's order. For any other
    ''' value the function ends without a Return statement, which in VB yields False.
    ''' </summary>
    Public Function ChiediConfermaErroriTipologiaInvio(pRisultatoAttuale As eFiscali_RisultatoVerificaDati) As Boolean
        If pRisultatoAttuale = eFiscali_RisultatoVerificaDati.Ok Then
            Return True
        Else
            Dim Frm As New frmMessaggio

            Frm.Carica(eTipoFrmMessaggio.Eccezione, Log, "RIEPILOGO", "", "Dettagli del messaggio", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
            If pRisultatoAttuale <= eFiscali_RisultatoVerificaDati.Errore Then
                If MSMsgBox("Si desidera proseguire anche in presenza di questi errori/avvisi?", Nothing, MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, Nothing) = MsgBoxResult.Yes Then
                    Return True
                Else
                    Return False
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Each type is reset (log cleared, result Ok) before VerificaElemento, so earlier results do
    ''' not leak into this run. Only failing types copy their log into this object's Log, and a
    ''' single failure makes the overall result Errore. When pMostraLog is set, a Yes from the user
    ''' turns Errore back into Ok, so callers treat a confirmed result as passing.
    ''' </summary>
    Public Overridable Function VerificaTipologieInvio(ByRef pTipologieInvio As CPerCollection, pGruppoLog As String, pMostraLog As Boolean) As eFiscali_RisultatoVerificaDati
        Dim Tipologia As CFiscali_TipologiaInvio
        Dim Risultato As eFiscali_RisultatoVerificaDati = eFiscali_RisultatoVerificaDati.Ok

        For Each Tipologia In pTipologieInvio
            Tipologia.Log.Clear()
            Tipologia.RisultatoVerificaDati = eFiscali_RisultatoVerificaDati.Ok

            If Not Tipologia.VerificaElemento(Me) Then
                LOG_CopiaInAltroLog(Tipologia.Log, Log, False, False)

                Risultato = eFiscali_RisultatoVerificaDati.Errore
            End If
        Next

        If pMostraLog Then
            If ChiediConfermaErroriTipologiaInvio(Risultato) Then
                Risultato = eFiscali_RisultatoVerificaDati.Ok
            End If
        End If

        Return Risultato
    End Function

    ''' <summary>
    ''' True as soon as any model's service has InvioFile set. It is False when Modelli is empty.
    ''' </summary>
    Public Overridable Function IsPresenteServizioInvio() As Boolean
        For Each Modello As CFiscali_Modello In Modelli
            If Modello.GetServizio().InvioFile Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' The extra notice about the service centre is added only when a sending service exists and
    ''' the result is exactly Errore, not for warnings alone. With DefaultButton2, pressing Enter
    ''' answers No.
    ''' </summary>
    Public Function ChiediConfermaInPresenzaDiErrori_FileTelematico(pErrore As eFiscali_RisultatoVerificaDati) As Boolean
        Dim Testo As String

        Testo = "Sono presenti errori e/o avvisi: il file potrebbe essere rifiutato dall'Agenzia delle Entrate." & vbNewLine & vbNewLine
        If IsPresenteServizioInvio() AndAlso pErrore = eFiscali_RisultatoVerificaDati.Errore Then
            Testo = Testo & "N.B. NON sarà possibile inviare questo file tramite il centro servizi Alfa fin quando non saranno corrette le anomalie." & vbNewLine & vbNewLine
        End If
        Testo = Testo & "Si desidera proseguire ugualmente anche in presenza di questi errori/avvisi?"

        Return MSMsgBox(Testo, Nothing, MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, Nothing) = MsgBoxResult.Yes
    End Function

    Public Function ChiediConfermaInPresenzaDiErrori_StampaModello(pErrore As eFiscali_RisultatoVerificaDati) As Boolean
        Dim Testo As String

        Testo = "Sono presenti errori e/o avvisi: il modello " & GetNomeModello().ToUpper & " potrebbe contenere dati non corretti" & vbNewLine & vbNewLine
        Testo = Testo & "Si desidera proseguire ugualmente con la stampa anche in presenza di questi errori/avvisi?"

        Return MSMsgBox(Testo, Nothing, MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, Nothing) = MsgBoxResult.Yes
    End Function

    Public Property DatiPresentazione As CFiscali_DatiPresentazione

    ''' <summary>
    ''' Base returns Nothing, with a debugger Stop. Every member that reads GetServizio().LinkTipo
    ''' (GetNomeModello, SuggerisciNomeFile, UploadFile, GetDatiPrecedentiInvii) therefore depends
    ''' on a subclass overriding this.
    ''' </summary>
    Public Overridable Function GetServizio() As CGestoreServizi_Fiscale
        'viene definita dai singoli tipi di invio

        If MainController.IsDebugging Then
            Stop
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds one combined collection that holds each model's TipologieInvii as a sub-collection,
    ''' in model order.
    ''' </summary>
    Public Function GetTipologieInvii() As CPerCollection
        Dim Rit As New CPerCollection(GetType(CFiscali_TipologiaInvio), Nothing, Nothing)
        Dim Modello As CFiscali_Modello

        For Each Modello In Modelli
            Rit.AggiungiSottoCollezione(Modello.TipologieInvii, True, False, False, True)
        Next

        Return Rit
    End Function

    Public Overridable Function GetURL_Upload() As String
        Return ""
    End Function

    ''' <summary>
    ''' Hook that receives the upload URL by reference, so a subclass can append its own query
    ''' parameters before the request is sent.
    ''' </summary>
    Public Overridable Sub ImpostaParametriUpload(ByRef pURL As String)
    End Sub

    ''' <summary>
    ''' Builds the upload URL from GetURL_Upload, the script path, the login query string,
    ''' sorgente=G and, when forced, force=1. The subclass hook then sees it, and the file is posted
    ''' with a 300000 timeout argument. The response is parsed by CGestoreServizi_ElaboraRisposta.
    ''' On success it logs confirmation and contact lines and returns True. On a rejected response
    ''' it logs the server's per-record errors. Any failure, including an exception, ends with a
    ''' generic error message inserted at the top of pLog.
    ''' </summary>
    Public Function UploadFile(ByRef pLog As List(Of CMessaggio), pPercorsoFile As String, pForzaUpload As Boolean) As Boolean
        Dim Messaggio As CMessaggio
        Const Cq_GruppoLog = "Invio file telematico {0}"
        Dim GruppoLog As String
        Dim Rit As Boolean = False
        Dim URL As String = ""
        Dim Risposta As String
        Dim CP As CGestoreServizi_ElaboraRisposta

        GruppoLog = String.Format(Cq_GruppoLog, GetNomeModello)
        Try
            URL = GetURL_Upload() & "/script/upload_file.php?" & WEB_StringaLogin(Nothing)
            URL = URL & "&sorgente=G"
            If pForzaUpload Then URL = URL & "&force=1"
            ImpostaParametriUpload(URL)
            Risposta = WEBClient_UploadFile(URL, pPercorsoFile, pLog, GruppoLog, 300000)

            CP = New CGestoreServizi_ElaboraRisposta

            ' An empty response is treated as no answer from the server and logged as an error,
            ' leaving Rit False.
            If Risposta <> "" Then
                If CP.LeggiRisposta(Risposta, pLog, GruppoLog, "") = GS_ElaboraRisposta_CodiciErrore.Nessuno Then
                    Messaggio = New CMessaggio(My.Resources.Lvw_Ok16, Now & " - file ricevuto correttamente dal server """ & GetNomeModello() & """", GruppoLog, "", False)
                    pLog.Add(Messaggio)
                    Dim Condominio As CCondominio
                    Dim Destinatario As String

                    ' The condominium line is logged only when all models share exactly one
                    ' condominium, as GetCondominio decides.
                    Condominio = GetCondominio()
                    If AssignedAndSet(Condominio) Then
                        Messaggio = New CMessaggio(My.Resources.Lvw_Info16, " - " + Condominio.SysDescrizioneBreve, GruppoLog, "", False)
                        pLog.Add(Messaggio)
                    End If

                    Messaggio = New CMessaggio(My.Resources.Lvw_Ok16, "Il file è stato preso in carico dal centro servizi Alfa", GruppoLog, "", False)
                    pLog.Add(Messaggio)

                    ' Looks up the email contact of the reseller linked to this service, of CAF
                    ' type. When it is empty, the parenthesised address is simply left out of the
                    ' notice.
                    Destinatario = MainGestoreServizi.GetAnagraficaRivenditore(GetServizio().LinkRivenditore.Valore).GetRecapitoRivenditore("email", eTipoRecapitoRivenditore.CAF, eTipoRecapitoRivenditore.NonDefinito).ValoreVoce
                    Dim Testo As String

                    Testo = "Il file sarà messo a disposizione dell'A.d.E. il prima possibile: in caso si voglia modificare / annullare questo invio contattare"
                    Testo = Testo & " il centro servizi Alfa"
                    If Destinatario <> "" Then
                        Testo = Testo & " (" & Destinatario & ")"
                    End If
                    Testo = Testo & " per verificare la possibilità di bloccare la spedizione"
                    Messaggio = New CMessaggio(My.Resources.Lvw_Info16, Testo, GruppoLog, "", False)
                    ' Unlike the other messages, this one goes through LOG_AggiungiMessaggio with
                    ' a length of 100, presumably so the long notice is split into several log
                    ' lines.
                    LOG_AggiungiMessaggio(pLog, Messaggio, 100, StringSplitOptions.RemoveEmptyEntries, -1)
                    Rit = True
                Else
                    Dim Parti() As String
                    Dim Indice As Integer
                    Dim Testo As String
                    Dim S1 As String

                    ' Rejection details come from custom lines starting with "02", split on "|".
                    ' Only lines whose fourth field is not zero are reported. For example,
                    ' "02|A|B|7|text" is logged as "Cond. A - soggetto B: text", and with an empty
                    ' third field the soggetto part is dropped. A line with fewer than five fields
                    ' raises an index exception, which the Catch below logs.
                    For Indice = 0 To CP.RighePersonalizzate.Count - 1
                        Testo = CP.RighePersonalizzate(Indice)
                        If Testo.StartsWith("02") Then
                            Parti = Testo.Split(CChar("|"))
                            If Parti(3) <> 0 Then
                                S1 = Parti(2)
                                If S1 <> "" Then
                                    S1 = " - soggetto " & S1
                                End If
                                Testo = "Cond. " & Parti(1) & S1 & ": " & Parti(4)
                                Messaggio = New CMessaggio(My.Resources.Lvw_Errore16, Testo, GruppoLog, "", False)
                                pLog.Add(Messaggio)
                            End If
                        End If
                    Next
                End If
            Else
                Messaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Nessuna risposta dal server", GruppoLog, "", False)
                LOG_AggiungiMessaggio(pLog, Messaggio, 100, StringSplitOptions.RemoveEmptyEntries, -1)
            End If
        Catch ex As Exception
            Messaggio = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, GruppoLog, "", False)
            pLog.Add(Messaggio)
        End Try

        ' Prepended at index 0 so the failure headline appears first, above whatever detail the
        ' steps above logged.
        If Not Rit Then
            Messaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Errore nell'invio del file", GruppoLog, "", False)
            pLog.Insert(0, Messaggio)
        End If

        Return Rit
    End Function

    Public Overridable Function GetURL_DatiInviiPrecedenti() As String
        Return ""
    End Function

    ''' <summary>
    ''' Asks the remote service about earlier submissions and returns the raw response lines that
    ''' start with "02" or "03". The list is empty when no URL is configured, no type uses a sending
    ''' service, the request file cannot be prepared, the server answers nothing or the response
    ''' does not parse cleanly. Errors are written to this object's Log, not returned.
    ''' </summary>
    Public Function GetDatiPrecedentiInvii(pTipologieInvioDaControllare As CPerCollection) As List(Of String)
        Const Cq_GruppoLog = "Recupero informazioni su precedenti invii {0}"
        Dim GruppoLog As String

        Dim Rit As New List(Of String)
        Dim Messaggio As CMessaggio

        GruppoLog = String.Format(Cq_GruppoLog, GetNomeModello)
        ' The working folder depends on the service and the fiscal year. The request file is
        ' rewritten there on every call.
        Dim Cartella As String = MainGestoreFiscali.GetCartella(GetServizio(), AnnoFiscale, GruppoLog)

        Dim NomeFileRichiesta As String = Cartella & "\" & "Richiesta_dati_precedenti_invii.txt"
        Try
            Dim URL As String = GetURL_DatiInviiPrecedenti()
            If URL <> "" Then
                Dim StringaUpload As String
                Dim TipologiaInvio As CFiscali_TipologiaInvio
                Dim Srv As Boolean
                Dim Cmd As String
                Dim NomeFileRisposta As String

                Srv = False
                ' The request body starts with a "01|" line carrying the service type value,
                ' followed by one line per type whose model's service sends files. When no type
                ' qualifies, the command is emptied so that no request is made.
                Cmd = "01|" & GetServizio().LinkTipo.Valore
                For Each TipologiaInvio In pTipologieInvioDaControllare
                    If TipologiaInvio.LinkModello.GetServizio().InvioFile Then
                        Srv = True
                        Cmd = Txt_ConcatenaStringa(Cmd, TipologiaInvio.CreaRigaRichiestaDatiprecedentiInvii(), vbNewLine, False)
                    End If
                Next
                If Not Srv Then Cmd = ""

                If Cmd <> "" Then
                    URL = URL & "/stato_invii_precedenti2.php?" & WEB_StringaLogin(Nothing)
                    URL = URL & "&servizio=" & GetServizio().LinkTipo.Valore
                    URL = URL & "&anno_fiscale=" & AnnoFiscale

                    StringaUpload = ""
                    NomeFileRisposta = ""
                    ' Deletes any previous request file before writing the new one. If either file
                    ' step fails, the method returns the still-empty list immediately.
                    If FILE_Delete(NomeFileRichiesta, NomeFileRisposta, Log, GruppoLog, True) Then
                        NomeFileRisposta = ""
                        If FILE_WriteAllText(NomeFileRichiesta, Cmd, False, NomeFileRisposta, Encoding, Log, GruppoLog) Then
                            Dim Frm As frmAttesa = Nothing

                            ' The wait form appears only for more than 50 types, since smaller
                            ' requests finish quickly. It is closed right after the upload
                            ' returns.
                            If pTipologieInvioDaControllare.Count > 50 Then
                                Frm = New frmAttesa
                                Frm.Mostra("Download informazioni su invii già effettuati, l'operazione potrebbe richiedere tempo...", "VERIFICA PRECEDENTI INVII")
                            End If
                            StringaUpload = WEBClient_UploadFile(URL, NomeFileRichiesta, Log, GruppoLog, 300000)
                            If Frm IsNot Nothing Then Frm.Close()
                        Else
                            Return Rit
                        End If
                    Else
                        Return Rit
                    End If

                    If StringaUpload <> "" Then
                        ' Joins continuation lines: a line break followed by "|" is merged into
                        ' the preceding line, so each record reaches the parser as a single line.
                        StringaUpload = StringaUpload.Replace(vbNewLine & "|", "|")
                        Dim CP As New CGestoreServizi_ElaboraRisposta
                        If CP.LeggiRisposta(StringaUpload, Log, GruppoLog, "") = GS_ElaboraRisposta_CodiciErrore.Nessuno Then
                            Dim Indice As Integer
                            Dim Testo As String

                            For Indice = 0 To CP.RighePersonalizzate.Count - 1
                                Testo = CP.RighePersonalizzate(Indice)
                                ' Only "02" and "03" records are kept for
                                ' AggiornaTipologieInvioConDatiInvioPrecedente. Any other prefix
                                ' is skipped, with a debugger Stop when debugging.
                                If Testo.StartsWith("02") Or Testo.StartsWith("03") Then
                                    Rit.Add(Testo)
                                Else
                                    If MainController.IsDebugging Then Stop
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Messaggio = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, GruppoLog, "", False)
            Log.Add(Messaggio)
        End Try

        Return Rit
    End Function

    Public Overridable Sub AggiornaTipologieInvioConDatiInvioPrecedente(ByRef pTipologieDaAggiornare As CPerCollection, ByRef pDatiInviiPrecedenti As List(Of String), ByRef pSuggerisciTipologiaInvio As Boolean)
    End Sub

    Public Overrides Sub Annulla(vSender As Object)
        MainController().ChiudiForm(Me, DialogResult.Cancel)
    End Sub

    Private mParametroDatiIntermediario As CParametroSistema
    ''' <summary>
    ''' Loaded lazily on first read as the local parameter "Intermediario_" plus the runtime class
    ''' name. A subclass called CX therefore stores its settings under "Intermediario_CX", separate
    ''' from other submission kinds.
    ''' </summary>
    Public Property ParametroDatiIntermediario As CParametroSistema
        Get
            If mParametroDatiIntermediario Is Nothing Then
                mParametroDatiIntermediario = MainInstaller.GetParametroLocale("Fiscali", "Intermediario_" & Me.GetType().Name, True, False)
            End If

            Return mParametroDatiIntermediario
        End Get
        Set(value As CParametroSistema)
            mParametroDatiIntermediario = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the signer only when every model has an assigned signer and all of them share the
    ''' same Id. It returns Nothing as soon as one is missing or one differs, and also when there
    ''' are no models.
    ''' </summary>
    Public Function GetFirmatarioDaModelli() As CAmministratore
        Dim Modello As CFiscali_Modello
        Dim Firmatario As CAmministratore
        Dim Rit As CAmministratore

        Rit = Nothing
        For Each Modello In Modelli
            Firmatario = Modello.GetFirmatario
            If Not AssignedAndSet(Firmatario) Then Return Nothing
            If Rit Is Nothing Then
                Rit = Firmatario
            Else
                If Rit.Id <> Firmatario.Id Then Return Nothing
            End If
        Next

        Return Rit
    End Function

    ''' <summary>
    ''' Returns the intermediary tax code shared by the models, compared after trimming and
    ''' uppercasing, or an empty string when a model's code differs from the one already found. For
    ''' example, codes "abc " and "ABC" give "ABC", while "ABC" and "XYZ" give "".
    ''' </summary>
    Public Function GetCFIntermediarioDaModelli() As String
        Dim CFIntermediario As String

        CFIntermediario = ""
        For Each Modello As CFiscali_Modello In Modelli
            Dim CF As String

            CF = Modello.GetCFIntermediarioDaCondominio.ToUpper.Trim
            If CFIntermediario = "" AndAlso CF <> "" Then
                CFIntermediario = CF
            Else
                If CF <> CFIntermediario Then Return ""
            End If

        Next

        Return CFIntermediario
    End Function

    ''' <summary>
    ''' Collects the distinct condominiums linked by the models. A condominium is skipped when one
    ''' with the same id is already in the result, so two models of the same building count once.
    ''' </summary>
    Public Function GetCondomini() As CPerCollection
        Dim Modello As CFiscali_Modello
        Dim Rit As New CPerCollection(GetType(CCondominio), Nothing, Nothing)

        For Each Modello In Modelli
            If Rit.TrovaIlPrimoDalValoreDelCampo("id", Modello.LinkCondominio.Id, False, "", False, "") Is Nothing Then
                Rit.AggiungiNuovo(Modello.LinkCondominio, -1, Nothing, True, Nothing, True)
            End If
        Next

        Return Rit
    End Function

    ''' <summary>
    ''' Returns a condominium only when exactly one distinct condominium exists. Zero or several
    ''' give Nothing, which callers use to decide whether to name a single building.
    ''' </summary>
    Public Function GetCondominio() As CCondominio
        Dim Condomini As CPerCollection

        Condomini = GetCondomini()
        If Condomini.Count = 1 Then
            Return CType(Condomini.Item(0), CCondominio)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetModello(ByRef pCondominio As CCondominio) As CFiscali_Modello
        Return GetModello(pCondominio.CodiceFiscale)
    End Function

    ''' <summary>
    ''' Matches the condominium tax code case-insensitively and ignoring surrounding spaces, and
    ''' returns the first matching model. A null argument would fail on ToLower.
    ''' </summary>
    Public Function GetModello(pCodiceFiscale As String) As CFiscali_Modello
        Dim Modello As CFiscali_Modello
        Dim CodiceFiscale As String

        CodiceFiscale = pCodiceFiscale.ToLower.Trim
        For Each Modello In Modelli
            If Modello.LinkCondominio.CodiceFiscale.ToLower.Trim = CodiceFiscale Then
                Return Modello
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Collects the distinct taxpayers across all models' data to process, de-duplicated by id.
    ''' </summary>
    Public Function GetContribuenti() As CPerCollection
        Dim Modello As CFiscali_Modello
        Dim Contribuente As CAnagrafica
        Dim Rit As New CPerCollection(GetType(CAnagrafica), Nothing, Nothing)

        For Each Modello In Modelli
            For Each Contribuente In Modello.GetContribuentiDaDatiDaElaborare()
                If Rit.TrovaIlPrimoDalValoreDelCampo("id", Contribuente.Id, False, "", False, "") Is Nothing Then
                    Rit.AggiungiNuovo(Contribuente, -1, Nothing, True, Nothing, True)
                End If
            Next
        Next

        Return Rit
    End Function

    ''' <summary>
    ''' Same rule as GetCondominio: a taxpayer is returned only when exactly one distinct taxpayer
    ''' exists.
    ''' </summary>
    Public Function GetContribuente() As CAnagrafica
        Dim Contribuenti As CPerCollection

        Contribuenti = GetContribuenti()
        If Contribuenti.Count = 1 Then
            Return CType(Contribuenti.Item(0), CAnagrafica)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Collects the distinct submission type catalogs used by the models, de-duplicated by id, for
    ''' GetCatalogoTipoInvio.
    ''' </summary>
    Public Function GetCataloghiTipiInvio() As CPerCollection
        Dim Modello As CFiscali_Modello
        Dim Catalogo As CCatalogo
        Dim Rit As New CPerCollection(GetType(CCatalogo), Nothing, Nothing)

        For Each Modello In Modelli
            For Each Catalogo In Modello.GetCataloghiTipiInvio
                If Rit.TrovaIlPrimoDalValoreDelCampo("id", Catalogo.Id, False, "", False, "") Is Nothing Then
                    Rit.AggiungiNuovo(Catalogo, -1, Nothing, True, Nothing, True)
                End If
            Next
        Next

        Return Rit
    End Function

    Public Function GetCatalogoTipoInvio() As CCatalogo
        Dim Cataloghi As CPerCollection

        Cataloghi = GetCataloghiTipiInvio()
        If Cataloghi.Count = 1 Then
            Return CType(Cataloghi.Item(0), CCatalogo)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Fills presentation data with the CF_BAIO code, signature on, the reseller's CAF email and
    ''' both notice flags on, with no administrator and M10/M11 off. The commitment date is today,
    ''' and the IncludiCFEnte flag is the only value read back from the stored parameter.
    ''' </summary>
    Public Sub AssegnaDatiPresentazione_CAFGECO()
        Dim Email As CRecapito
        Dim Parm As String

        Email = MainGestoreServizi.GetAnagraficaRivenditore(MainGestoreServizi.GetLicenzaGeCo.LinkRivenditore.Valore).GetRecapitoRivenditore("email", eTipoRecapitoRivenditore.CAF, eTipoRecapitoRivenditore.NonDefinito)

        CaricaDatiPresentazione(CF_BAIO, True, Email.ValoreVoceRipulito(True), True, True, Nothing, False, False)
        DatiPresentazione.DataImpegnoInvioTelematico = Today
        Parm = ParametroDatiIntermediario.ValoreStringa
        DatiPresentazione.IncludiCFEntedichiarante = CBool(TestoValore_GetValore(Parm, "IncludiCFEnte", "|", CStr(False), ""))
    End Sub

    ''' <summary>
    ''' Reads the stored pipe-separated settings, with these defaults when a key is absent: Firma,
    ''' InvioAvviso and RicezioneAvviso True, AbilitazioneM10M11 and IncludiCFEnte False,
    ''' Id_Amministratore 0. An id of 0 means no administrator is loaded.
    ''' </summary>
    Public Sub CaricaDatiPresentazione(Optional pUsaQuestoCFIntermediario As String = "")
        Dim Parm As String
        Dim IdAmm As Integer
        Dim Amm As CAmministratore = Nothing

        Parm = ParametroDatiIntermediario.ValoreStringa
        IdAmm = CInt(TestoValore_GetValore(Parm, "Id_Amministratore", "|", CStr(0), ""))
        If IdAmm <> 0 Then
            Amm = CType(MainDB.CaricaOggettoDaCampoNumerico(GetType(CAmministratore), "id", IdAmm, True), CAmministratore)
        End If
        CaricaDatiPresentazione(TestoValore_GetValore(Parm, "CF", "|", "", ""), CBool(TestoValore_GetValore(Parm, "Firma", "|", CStr(True), "")), TestoValore_GetValore(Parm, "Email", "|", "", ""), CBool(TestoValore_GetValore(Parm, "InvioAvviso", "|", CStr(True), "")), CBool(TestoValore_GetValore(Parm, "RicezioneAvviso", "|", CStr(True), "")),
                                Amm, CBool(TestoValore_GetValore(Parm, "AbilitazioneM10M11", "|", CStr(False), "")), CBool(TestoValore_GetValore(Parm, "IncludiCFEnte", "|", CStr(False), "")))

        ' A caller-supplied intermediary code replaces the stored one only when no administrator
        ' is linked, so an administrator configured in the settings takes precedence.
        If pUsaQuestoCFIntermediario <> "" Then
            If Not AssignedAndSet(DatiPresentazione.LinkAmministratore) Then
                DatiPresentazione.Intermediario_CF = pUsaQuestoCFIntermediario
            End If
        End If
    End Sub

    ''' <summary>
    ''' Always creates a fresh CFiscali_DatiPresentazione, discarding any previous instance and any
    ''' values the user had entered in it.
    ''' </summary>
    Public Sub CaricaDatiPresentazione(pCF As String, pFirma As Boolean, pEmail As String, pInvioAvvisoTelematico As Boolean, pRicezioneAvvisoTelematico As Boolean, pAmministratore As CAmministratore, pAbilitazioneM10M11 As Boolean, pIncludiCFEnte As Boolean)
        DatiPresentazione = New CFiscali_DatiPresentazione
        DatiPresentazione.Intermediario_CF = pCF
        DatiPresentazione.FirmaIntermediario = pFirma
        DatiPresentazione.EmailContatto = pEmail
        DatiPresentazione.InvioAvvisoTelematico = pInvioAvvisoTelematico
        DatiPresentazione.RicezioneAvvisoTelematico = pRicezioneAvvisoTelematico
        DatiPresentazione.IncludiCFEntedichiarante = pIncludiCFEnte
        DatiPresentazione.LinkAmministratore = pAmministratore
        DatiPresentazione.AbilitazioneM10M11 = pAbilitazioneM10M11
    End Sub

    ''' <summary>
    ''' Writes the same keys that CaricaDatiPresentazione reads, so a renamed key here must be
    ''' renamed there as well, or the saved value is lost on reload. The parameter is persisted only
    ''' when assigning the string changed its state.
    ''' </summary>
    Public Sub SalvaDatiPresentazione()
        Dim Parm As String

        Parm = ""
        Parm = TestoValore_SetValore(Parm, "CF", DatiPresentazione.Intermediario_CF, "|")
        Parm = TestoValore_SetValore(Parm, "Firma", DatiPresentazione.FirmaIntermediario, "|")
        Parm = TestoValore_SetValore(Parm, "Email", DatiPresentazione.EmailContatto, "|")
        Parm = TestoValore_SetValore(Parm, "InvioAvviso", DatiPresentazione.InvioAvvisoTelematico, "|")
        Parm = TestoValore_SetValore(Parm, "RicezioneAvviso", DatiPresentazione.RicezioneAvvisoTelematico, "|")
        Parm = TestoValore_SetValore(Parm, "Id_Amministratore", DatiPresentazione.LinkAmministratore.Id, "|")
        Parm = TestoValore_SetValore(Parm, "AbilitazioneM10M11", DatiPresentazione.AbilitazioneM10M11, "|")
        Parm = TestoValore_SetValore(Parm, "IncludiCFEnte", DatiPresentazione.IncludiCFEntedichiarante, "|")
        ParametroDatiIntermediario.ValoreStringa = Parm

        If ParametroDatiIntermediario.State <> PerState.psNoModificato Then
            ParametroDatiIntermediario.Persisti(True, True, False, Nothing, False, True, True)
        End If
    End Sub

    ''' <summary>
    ''' Runs the base closing logic only when closing was not cancelled and the form ends with OK. A
    ''' cancelled dialog bypasses it.
    ''' </summary>
    Public Overrides Sub DoChiudiMaschera(sender As Object, e As FormClosingEventArgs)
        If Not e.Cancel Then
            If CType(sender, Form).DialogResult = DialogResult.OK Then
                MyBase.DoChiudiMaschera(sender, e)
            End If
        End If
    End Sub

    Public Overridable Function GetNomeModello() As String
        Return GetServizio().LinkTipo.Descrizione
    End Function

    Public Overridable Function GetEstensioneFile() As String
        Return ""
    End Function

    ''' <summary>
    ''' Builds a name from parts joined by "_": the service's short type description, the
    ''' condominium code if there is exactly one, the submission type short description if there is
    ''' a single type with a non-zero value, the first 10 characters of the taxpayer name if there
    ''' is exactly one, then today's date and the time as HHmmss, for example 093005. The result
    ''' passes through FILE_FixNamePerEntratel and gets the subclass extension.
    ''' </summary>
    Public Overridable Function SuggerisciNomeFile() As String
        Dim Cond As CCondominio
        Dim Rit As String

        Rit = ""
        Rit = Txt_ConcatenaStringa(Rit, GetServizio().LinkTipo.DescrizioneBreve, "_", False)
        Cond = GetCondominio()
        If AssignedAndSet(Cond) Then
            Rit = Txt_ConcatenaStringa(Rit, Cond.CodiceFiscale, "_", False)
        End If

        Dim CatTipoInvio As CCatalogo

        CatTipoInvio = GetCatalogoTipoInvio()
        If AssignedAndSet(CatTipoInvio) AndAlso CatTipoInvio.Valore <> 0 Then
            Rit = Txt_ConcatenaStringa(Rit, CatTipoInvio.DescrizioneBreve, "_", False)
        End If

        Dim Anagrafica As CAnagrafica
        Anagrafica = GetContribuente()
        If AssignedAndSet(Anagrafica) Then
            Rit = Txt_ConcatenaStringa(Rit, Txt_Tronca(Anagrafica.RagioneSociale, 10, "", False), "_", False)
        End If

        Rit = Txt_ConcatenaStringa(Rit, FormattaData(Today, eTipoFormatoData.eFTD_CortaNoSimboli), "_", False)
        Rit = Rit & "_" & Format(Now.Hour, "00") & Format(Now.Minute, "00") & Format(Now.Second, "00")
        Return FILE_FixNamePerEntratel(Rit) & "." & GetEstensioneFile()
    End Function

    ''' <summary>
    ''' Replaces accented letters and uppercases the text. This matters because the file is written
    ''' with ASCII encoding, where unmapped characters would become "?".
    ''' </summary>
    Public Overridable Function FixTestoPerFile(ByRef pTesto As String) As String
        Return Txt_SostituisciAccenti(pTesto, False).ToUpper
    End Function

    ''' <summary>
    ''' Flags that a form or subclass can set to enable or disable sending and creating the file.
    ''' Sending starts disabled and creating starts enabled.
    ''' </summary>
    Public Property PermettiInvioFile As Boolean = False
    Public Property PermettiCreaFile As Boolean = True

    Public Property RisultatoVerificaDati As eFiscali_RisultatoVerificaDati
        Get
            Return CType(getCampo("Risultato_Verifica_Dati").AsInteger, eFiscali_RisultatoVerificaDati)
        End Get
        Set(value As eFiscali_RisultatoVerificaDati)
            getCampo("Risultato_Verifica_Dati").AsInteger = CInt(value)
        End Set
    End Property
    ''' <summary>
    ''' Plain ASCII encoding is used both for the telematic file and for the request file of
    ''' GetDatiPrecedentiInvii.
    ''' </summary>
    Private mEncoding As New System.Text.ASCIIEncoding
    Public ReadOnly Property Encoding As System.Text.Encoding
        Get
            Return mEncoding
        End Get
    End Property

    Private mLogElaboraDati As List(Of CMessaggio)
    ''' <summary>
    ''' Snapshot of Log taken at the end of ElaboraDati. CreaFile writes it to the companion log
    ''' file, so it holds the verification messages rather than the file-creation messages.
    ''' </summary>
    Public Property LogElaboraDati As List(Of CMessaggio)
        Get
            If mLogElaboraDati Is Nothing Then
                mLogElaboraDati = New List(Of CMessaggio)
            End If

            Return mLogElaboraDati
        End Get
        Set(value As List(Of CMessaggio))
            mLogElaboraDati = value
        End Set
    End Property

    Private mLog As List(Of CMessaggio)
    ''' <summary>
    ''' Created on first read, so callers can add to it without a null check. ResetLog clears it at
    ''' the start of CreaFile.
    ''' </summary>
    Public Property Log As List(Of CMessaggio)
        Get
            If mLog Is Nothing Then
                mLog = New List(Of CMessaggio)
            End If

            Return mLog
        End Get
        Set(value As List(Of CMessaggio))
            mLog = value
        End Set
    End Property

    Public Property AnnoFiscale As Integer
        Get
            Return getCampo("Anno_Fiscale").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Anno_Fiscale").AsInteger = value
        End Set
    End Property

    ''' <summary>
    ''' Precondition: DatiPresentazione must already be loaded by one of the CaricaDatiPresentazione
    ''' overloads. The back link is set before the modal edit so the editor can reach this
    ''' submission.
    ''' </summary>
    Public Function ChiediDatiPresentazione() As Boolean
        With DatiPresentazione
            .LinkInvio = Me
            If .RichiamaModificaModale(Nothing, Nothing) Then
                Return True
            Else
                Return False
            End If
        End With
    End Function

    Public Overridable Function ChiediTipologiaInvio(ByRef pTipologieInvii As CPerCollection, pPuòModificareTipo As Boolean) As Boolean
        If MainController.IsDebugging Then Stop
        Return False
    End Function

    Private mModelli As CPerDetails
    ''' <summary>
    ''' Loaded lazily by name through the detail registered in DoLoadDetails. ElaboraDati may later
    ''' remove models that turned out empty.
    ''' </summary>
    Public Property Modelli As CPerDetails
        Get
            If Not Assigned(mModelli) Then
                ElencoDettagli.CaricaDalNome(mModelli, "Modelli", True)
            End If

            Return mModelli
        End Get
        Set(value As CPerDetails)

            mModelli = value
        End Set
    End Property

    ''' <summary>
    ''' Registers the "Modelli" detail as CFiscali_Modello rows whose Id_Invio equals this record's
    ''' Id. Auto-loading is off, so rows are fetched only when Modelli is first read.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)

        Dim CollDetail As CPerCollDetails = DirectCast(vSender, CPerCollDetails)
        Dim Join As CPerListaJoins = New CPerListaJoins

        Join.Add(New CPerJoin("Id_Invio", getCampo("Id"), "", "", ""))
        CollDetail.AggiungiDettagli(0, 0, GetType(CFiscali_Modello), Join, "Modelli", False).AutoCaricamento = False
    End Sub

    Public Overridable Function GetGruppoLogInformazioni() As String
        Return "Informazioni"
    End Function

    ''' <summary>
    ''' Keeps the data file's base name and swaps the extension, so invio.txt gets the companion
    ''' invio.log.
    ''' </summary>
    Public Function GetPercorsoFileLog(pPercorsoFileTelematico As String) As String
        Return FILE_GetNomeSenzaEstensione(pPercorsoFileTelematico, True) & "." & cEstensioneFileLog
    End Function

    Public Overridable Sub IncludiFileAggiuntivi(ByRef pZip As CGestoreZIP)
    End Sub

    ''' <summary>
    ''' Esito works inverted here: True means failure, and the method returns Not Esito. The
    ''' existing target file is deleted first, and the old log file too when one is requested. The
    ''' text is the CreaTesta header, then each model's CreaTesto, then the CreaCoda trailer. An
    ''' empty header or trailer records an error and stops. An empty model text copies that model's
    ''' log and stops before anything is written. Any messages gathered are shown in a form at the
    ''' end.
    ''' </summary>
    Public Overridable Function CreaFile(pPercorso As String, Optional pCreaFileLog As Boolean = True) As Boolean
        Const Cq_GruppoLog = "Creazione file"
        Dim Modello As CFiscali_Modello
        Dim GruppoLog As String
        Dim Esito As Boolean = True
        Dim Messaggio As CMessaggio
        Dim Testo As String

        ResetLog()

        GruppoLog = Cq_GruppoLog
        If FILE_Delete(pPercorso, "", Log, GruppoLog, True) Then
            Dim PercorsoFileLog As String
            Dim TestoStringBuilder As String

            PercorsoFileLog = GetPercorsoFileLog(pPercorso)

                ' Esito is set to False, meaning success so far, only after both deletions
                ' succeed. If the log file cannot be deleted, Esito stays at its initial True and
                ' the method returns False.
                If Not pCreaFileLog OrElse FILE_Delete(PercorsoFileLog, "", Log, GruppoLog, True) Then
                    Esito = False

                    Testo = CreaTesta(GetGruppoLogInformazioni)
                    If Testo <> "" Then
                        For Each Modello In Modelli
                            TestoStringBuilder = Modello.CreaTesto(Modello.GetGruppoLogCondominio())
                            If TestoStringBuilder = "" Then
                                LOG_CopiaInAltroLog(Modello.Log, Log, False, False)

                                Esito = True
                                Exit For
                            Else
                                Testo = Testo & TestoStringBuilder
                            End If
                        Next

                        If Not Esito Then
                            TestoStringBuilder = CreaCoda(GetGruppoLogInformazioni)
                            If TestoStringBuilder <> "" Then
                                Testo = Testo & TestoStringBuilder

                                ' FILE_WriteAllText returns True on success, so its negation keeps
                                ' Esito False. The log file is written only when the data file
                                ' succeeded and a log file was requested.
                                Esito = Not FILE_WriteAllText(pPercorso, Testo, False, "", Encoding, Log, GruppoLog)

                                If Not Esito AndAlso pCreaFileLog Then
                                    Esito = Not FILE_WriteAllText(PercorsoFileLog, LOG_GetStringaTesto(LogElaboraDati), False, "", Encoding, Log, GruppoLog)
                                End If
                            Else
                                Messaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Record di coda non creato", "", "", False)
                                Log.Add(Messaggio)
                                FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
                                Esito = True
                            End If
                        End If
                    Else
                        Messaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Record di testa non creato", "", "", False)
                        Log.Add(Messaggio)
                        FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
                        Esito = True
                    End If
                End If

            If Log.Count > 0 Then
                Dim Frm As frmMessaggio
                Frm = New frmMessaggio
                Frm.Carica(eTipoFrmMessaggio.Eccezione, Log, "CREAZIONE FILE " & GetNomeModello(), "", "Dettagli del messaggio", "Dettagli", Nothing, "", False, False, "", False, Nothing, Nothing, False, Nothing, Nothing)
            End If

            ' Presentation data and creation dates are saved only after the data file, and the log
            ' file when requested, were written.
            If Not Esito Then SalvaDatiDopoCreazioneFile(pPercorso)
        End If

        Return Not Esito
    End Function

    Public Overridable Function CreaTesta(pGruppoLog As String) As String
        Return ""
    End Function

    Public Overridable Function CreaCoda(pGruppoLog As String) As String
        Return ""
    End Function

    ''' <summary>
    ''' Some installation types skip the check and return Ok at once. Otherwise the station must be
    ''' allowed to use the service. If it is, each model verifies its own enabling and the results
    ''' are folded together; if not, a service status message is logged and the result is Errore.
    ''' The wait form is closed on both paths.
    ''' </summary>
    Public Overridable Function VerificaAbilitazioneFiscale(ByRef pLog As List(Of CMessaggio), pGruppoLog As String, pVerificaInvio As Boolean, pVerificaContratto As Boolean, pVerificaAcconto As Boolean, pVerificaSaldo As Boolean) As eFiscali_RisultatoVerificaDati
        Dim Modello As CFiscali_Modello
        Dim GruppoLog As String
        Dim Risultato As eFiscali_RisultatoVerificaDati = eFiscali_RisultatoVerificaDati.Ok
        Dim Servizio As CGestoreServizi_Fiscale = GetServizio()
        Dim Frm As frmAttesa

        If MainInstaller.AnagraficaStudio.IsArchivioCAF Then
            Return eFiscali_RisultatoVerificaDati.Ok
        ElseIf MainController.IsDebugging AndAlso MainInstaller.AnagraficaStudio.IsDralelin Then
            Return eFiscali_RisultatoVerificaDati.Ok
        Else
            Frm = New frmAttesa
            Frm.Mostra(Servizio.LinkTipo.Descrizione, "Verifica servizio...")
            If MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, Servizio.LinkTipo.Valore, False, False, Nothing, True, "Verifica abilitazione fiscale", False, False) Then
                For Each Modello In Modelli
                    ' A non-empty caller group puts all messages under one heading. Otherwise each
                    ' model logs under its own condominium group.
                    GruppoLog = IIf(pGruppoLog <> "", pGruppoLog, Modello.GetGruppoLogCondominio)

                    FISCALI_AggiornaRisultatoVerificaDati(Risultato, Modello.VerificaAbilitazioneFiscale(pLog, GruppoLog, pVerificaInvio))
                Next
            Else
                pLog.Add(MainGestoreServizi.MostraLogStatoServizi_CreaMessaggioStato(Servizio, pGruppoLog, "    ", True, False))
                FISCALI_AggiornaRisultatoVerificaDati(Risultato, eFiscali_RisultatoVerificaDati.Errore)
            End If
            Frm.Close()

            Return Risultato
        End If
    End Function

    Public Overridable Sub VerificaDopoElaborazione()
    End Sub

    ''' <summary>
    ''' Processes every model in turn, with a progress bar only when there are two or more, and
    ''' keeps the main form disabled meanwhile. Each model's result is folded into
    ''' RisultatoVerificaDati, and its log plus an Ok or to-check line is copied into Log. After the
    ''' loop the subclass hook runs and Log is snapshotted into LogElaboraDati.
    ''' </summary>
    Public Overridable Sub ElaboraDati(pMostraLog As Boolean, pDisabilitaCorrezioneErrori As Boolean)
        Dim Modello As CFiscali_Modello
        Dim Contatore As Integer
        Dim TitoloProgress As String
        Dim Messaggio As CMessaggio
        Dim Pgr As CProgressoOperazione = Nothing
        Dim NumeroModelli As Integer

        NumeroModelli = Modelli.Count
        If NumeroModelli > 1 Then
            Pgr = New CProgressoOperazione
            Pgr.Inizializza(True, 0, NumeroModelli, 1, False, Nothing, False, Nothing, ContentAlignment.MiddleCenter)
        End If

        Contatore = 0
        TitoloProgress = "Verifica " & GetNomeModello.ToUpper

        MainController().MainForm.Enabled = False
        For Each Modello In Modelli
            Contatore = Contatore + 1
            If Pgr IsNot Nothing Then
                Pgr.Aggiorna(Contatore, TitoloProgress, Contatore & "/" & NumeroModelli & " - " & Modello.GetGruppoLogCondominio)
            End If

            Modello.ElaboraDati(True)
            FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, Modello.RisultatoVerificaDati)

            LOG_CopiaInAltroLog(Modello.Log, Log, False, False)

            If Modello.RisultatoVerificaDati = eFiscali_RisultatoVerificaDati.Ok Then
                Messaggio = New CMessaggio(My.Resources.Lvw_Ok16, "Dati verificati con successo", Modello.GetGruppoLogCondominio(), "", False)
                LOG_AggiungiMessaggio(Log, Messaggio, 100, StringSplitOptions.RemoveEmptyEntries, 0)
            Else
                Messaggio = New CMessaggio(FISCALI_GetIconaDaRisultatoVerifica(Modello.RisultatoVerificaDati), "Presenza di dati da verificare", Modello.GetGruppoLogCondominio(), "", False)
                LOG_AggiungiMessaggio(Log, Messaggio, 100, StringSplitOptions.RemoveEmptyEntries, 0)
            End If
        Next

        VerificaDopoElaborazione()

        MainController().MainForm.Enabled = True

        If Pgr IsNot Nothing Then Pgr.Termina()

        LogElaboraDati.Clear()
        LOG_CopiaInAltroLog(Log, LogElaboraDati, False, True)

        If (pMostraLog) Then
            Dim Frm As frmMessaggio

            ' The summary line is inserted only after the snapshot, so it appears in the on-screen
            ' log but not in the file log. The main form is passed as owner only when error
            ' correction is enabled.
            Messaggio = FISCALI_CreaMessaggioRisultatoVerificaDati(RisultatoVerificaDati, "", GetGruppoLogInformazioni)
            Log.Insert(0, Messaggio)

            Frm = New frmMessaggio
            Frm.Carica(eTipoFrmMessaggio.Eccezione, Log, "RIEPILOGO", "", "Dettagli del messaggio", "Dettagli", IIf(Not pDisabilitaCorrezioneErrori, MainController().MainForm, Nothing), "", False, False, "", False, Nothing, Nothing, pDisabilitaCorrezioneErrori, Nothing, Nothing)
        End If

        ' Walks backwards so that RemoveAt does not shift the indexes still to be visited. Empty
        ' models are dropped only after the log has been shown.
        For Contatore = Modelli.Count - 1 To 0 Step -1
            Modello = Modelli.Item(Contatore)
            If Modello.IsEmpty Then
                Modelli.RemoveAt(Contatore)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears this log and every model's log. CreaFile calls it first so the creation report does
    ''' not mix with earlier messages.
    ''' </summary>
    Public Sub ResetLog()
        Dim Modello As CFiscali_Modello

        Log.Clear()
        For Each Modello In Modelli
            Modello.Log.Clear()
        Next
    End Sub

    ''' <summary>
    ''' Sets the overall result and every model's result to Ok, ready for a new round of checks that
    ''' can only lower it.
    ''' </summary>
    Public Sub ResetRisultato()
        Dim Modello As CFiscali_Modello

        RisultatoVerificaDati = eFiscali_RisultatoVerificaDati.Ok
        For Each Modello In Modelli
            Modello.RisultatoVerificaDati = eFiscali_RisultatoVerificaDati.Ok
        Next
    End Sub
End Class
