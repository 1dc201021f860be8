''' <summary>
''' Imports a fixed-position text flow into groups and dispositions, and supplies the group type
''' that reads the header line. ImportaFlusso_Specifico walks the file line by line. A header opens
''' a group, each " 62" record starts a disposition that gathers the following lines, " 61" records
''' set an account prefix for later dispositions, and the trailer closes the group. Each finished
''' disposition is matched to a condominium account and given a bulletin code. The DoLoadDetails
''' overrides make stored details load as these RH subclasses.
''' </summary>
Public Class CFlussoTelematicoRendicontazioneRH
    Inherits CFlussoTelematicoRendicontazione
    Public Const InizioCodiceRiversamentoPagoPA = "RIVID"
    Public Const FineCodiceRiversamentoPagoPA = "End"
    Public Const LunghezzaIdCodiceRiversamentoPagoPA = 18
    ''' <summary>
    ''' These three switches are read from program parameters on every construction, replacing the
    ''' False initialisers.
    ''' </summary>
    Public AbilitaSupportoVersamentiSenzaYYY_MPS As Boolean = False
    Public AbilitaSupportoVersamentiSenzaYYY_BPER As Boolean = False
    Public AbilitaSupportoVersamentiSenzaYYY_PopSondrio As Boolean = False
    Sub New()
        AbilitaSupportoVersamentiSenzaYYY_MPS = GetParametroProgramma("FlussiTelematici", "RH_VersamentiSenzaYYY_MPS").ValoreBooleano
        AbilitaSupportoVersamentiSenzaYYY_BPER = GetParametroProgramma("FlussiTelematici", "RH_VersamentiSenzaYYY_BPER").ValoreBooleano
        AbilitaSupportoVersamentiSenzaYYY_PopSondrio = GetParametroProgramma("FlussiTelematici", "RH_VersamentiSenzaYYY_BPSondrio").ValoreBooleano
        'IMPORTANTE inizializzazione solo se non è in corso la creazione del prototipo! 
        If Not MainInstaller().InizializzazioneModelliClassiInCorso Then
            LinkOrigine = MainGestoreFlussiTelematici.GetCatalogoOrigine(eOrigineBollettinoTelematico.RendicontazioneRH)
        End If
    End Sub

    ''' <summary>
    ''' Reloads the dispositions from the database on each call and returns True at the first one in
    ''' progress; with no dispositions it returns False.
    ''' </summary>
    Public Overrides Function IsInLavorazione() As Boolean
        Dim vDisposizione As CFlussoTelematico_Disposizione
        For Each vDisposizione In GetDisposizioniDaDB()
            If vDisposizione.IsInLavorazione Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The base load runs first. The "Gruppi" detail found in the sender is then switched to the RH
    ''' group class with auto-loading.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(vSender As Object)
        Dim vDettaglio As CPerDetails
        MyBase.DoLoadDetails(vSender)


        vDettaglio = DirectCast(vSender, CPerCollDetails).TrovaDalNome("Gruppi")
        vDettaglio.ClasseElementi = GetType(CFlussoTelematicoRendicontazioneRH_Gruppo)
        vDettaglio.AutoCaricamento = True

    End Sub

    Public Overrides Function GetParametroTipiDisposizioniDaIgnorare() As CParametroSistema
        Return GetParametroProgramma("RH", "TipiDisposizioniDaIgnorare")
    End Function

    Public Overrides Function GetTagTesta() As String
        Return " RH" 'il punto davanti al codice RH fa si che non  venga considerato il record della "lista_movimenti.txt, che ha il campo RIS notation a 15" allocato su 5posizioni
    End Function
    ''' <summary>
    ''' Builds the key of the matching " 63" record from " 63", positions 4–10 and 11–13 of the
    ''' disposition's " 62" record, and then the given structure code. A length other than 16 is
    ''' only logged as an error; the prefix is still returned and used for the lookup.
    ''' </summary>
    Public Function GetPrefissoRiga63(pCodiceStruttura As String, pTestoDisposizione As String, pGruppolog As String) As String
        Dim vPrefisso As String
        Dim vMessaggio As CMessaggio
        vPrefisso = " 63"
        vPrefisso &= LeggiCampoDisposizione_PosizioniFisse(pTestoDisposizione, " 62", 4, 10)
        vPrefisso &= LeggiCampoDisposizione_PosizioniFisse(pTestoDisposizione, " 62", 11, 13)
        vPrefisso &= pCodiceStruttura
        If vPrefisso.Length <> 16 Then
            vMessaggio = New CMessaggio(My.Resources.Lvw_Errore16, "Identificativo record 63 (" & pCodiceStruttura & ") non valido " & vPrefisso, pGruppolog)
            LOG.Add(vMessaggio)
        End If
        Return vPrefisso
    End Function

    ''' <summary>
    ''' Returns True only if the file was read with no out-of-sequence line and no exception. Gruppi
    ''' is cleared first, so a failed import leaves only what was parsed up to the stop point.
    ''' </summary>
    Friend Overrides Function ImportaFlusso_Specifico(pPercorso As String, pGruppoLog As String) As Boolean
        Dim vMsg As CMessaggio
        Dim vLineTemplate As New List(Of String)
        Dim vProgressOperaz As CProgressoOperazione = Nothing
        Dim vSR As System.IO.StreamReader = Nothing
        Dim vRiga As String = ""
        Dim vRigaDisp As String
        Dim vCodice As String
        Dim vDisposizione As CFlussoTelematicoRendicontazioneRH_Disposizione
        Dim vGruppo As CFlussoTelematicoRendicontazioneRH_Gruppo
        Dim vTotBytes, vBytesLetti As Integer
        Dim vContoCorrente As CPonteCondominioConto
        Dim vContoDaIntestazioneFile As String = ""
        Dim vErroreNelFlusso As Boolean = False
        vLineTemplate.Add(" 64")
        vLineTemplate.Add(" 65")
        Try
            vTotBytes = My.Computer.FileSystem.GetFileInfo(pPercorso).Length
            vBytesLetti = 0

            ' The progress window appears only for files over 5000 bytes. Its count sums line
            ' lengths without terminators, so it lags the file size and is forced to the maximum
            ' at the end.
            If vTotBytes > 5000 Then
                vProgressOperaz = New CProgressoOperazione
                vProgressOperaz.Inizializza(True, 0, vTotBytes, 1, False, Nothing, False, Nothing, System.Drawing.ContentAlignment.MiddleCenter)

            End If
            Me.Gruppi.Clear()

            vSR = New System.IO.StreamReader(pPercorso)
            vRiga = vSR.ReadLine
            ' Outer level: between groups only blank and header lines are accepted. Any other line
            ' logs the expected-header message and stops the import.
            While vRiga IsNot Nothing AndAlso Not vErroreNelFlusso

                vBytesLetti += vRiga.Length


                If vRiga = "" Then
                    vRiga = vSR.ReadLine
                ElseIf vRiga.StartsWith(GetTagTesta) Then
                    vGruppo = DirectCast(Me.Gruppi.AggiungiNuovo, CFlussoTelematicoRendicontazioneRH_Gruppo)
                    vGruppo.Testa = vRiga
                    vRiga = vSR.ReadLine
                    While vRiga IsNot Nothing AndAlso Not vErroreNelFlusso
                        vBytesLetti += vRiga.Length

                        If vRiga.StartsWith(" 62") Then
                            vDisposizione = DirectCast(vGruppo.Disposizioni.AggiungiNuovo, CFlussoTelematicoRendicontazioneRH_Disposizione)
                            vRigaDisp = vRiga
                            vRiga = vSR.ReadLine
                            ' Disposition level: lines are appended to the " 62" text until a "
                            ' 62", " 61" or trailer line arrives. That terminating line is not
                            ' consumed, so after Exit While the group loop examines it again
                            ' without a new read.
                            While vRiga IsNot Nothing AndAlso Not vErroreNelFlusso
                                vBytesLetti += vRiga.Length
                                If vProgressOperaz IsNot Nothing Then vProgressOperaz.Aggiorna(vBytesLetti, My.Computer.FileSystem.GetName(pPercorso), "Letti " & vBytesLetti & " bytes")

                                If vRiga.StartsWith(" 62") Or vRiga.StartsWith(GetTagCoda) Or vRiga.StartsWith(" 61") Then
                                    ' The current " 61" account prefix goes in front of the
                                    ' collected text. Dispositions before any " 61" line get no
                                    ' prefix, because vContoDaIntestazioneFile starts empty.
                                    vDisposizione.Testo = Txt_ConcatenaStringa(vContoDaIntestazioneFile, vRigaDisp)
                                    'Ricerca conto condominiale

                                    vContoCorrente = CC_GetContoCondominale(vDisposizione.GetABI_Mittente,
                                                                                 vDisposizione.GetCAB_Mittente,
                                                                                 vDisposizione.GetNumeroCC_Mittente,
                                                                                 vDisposizione.GetSIA,
                                                                                 Nothing,
                                                                                 True)
                                    ' When no single account matches, the disposition gets no
                                    ' account or condominium link. The warning is logged only once
                                    ' per distinct text and group.
                                    If AssignedAndSet(vContoCorrente) Then
                                        vDisposizione.LinkContoCorrente = vContoCorrente.LinkConto
                                        vDisposizione.LinkCondominio = vContoCorrente.LinkCondominio
                                    Else
                                        vMsg = New CMessaggio(My.Resources.Lvw_Warning16, "C/C non trovato o presente più volte in archivio - ABI: " & vDisposizione.GetABI_Mittente & " CAB: " & vDisposizione.GetCAB_Mittente & " SIA: " & vDisposizione.GetSIA & " numero: " & vDisposizione.GetNumeroCC_Mittente, pGruppoLog)
                                        If LOG_TrovaElemento(LOG, vMsg.Testo, vMsg.Gruppo) Is Nothing Then
                                            LOG.Add(vMsg)
                                        End If
                                    End If
                                    vDisposizione.AssegnaLinkAnagrafica(False, True, True)
                                    ' A code found by GetCodiceRiversamentoPagoPA in the full
                                    ' description wins. Only when it is empty is the code taken,
                                    ' trimmed, from positions 17–51 of the " 63" record keyed with
                                    ' "ID1".
                                    vCodice = vDisposizione.GetCodiceRiversamentoPagoPA(vDisposizione.GetDescrizioneCompleta, True)
                                    If vCodice <> "" Then
                                        vDisposizione.CodiceBollettino = vCodice
                                        Exit While
                                    End If
                                    'per trovare descrizione cercare nel record 63
                                    Dim vPrefisso As String = GetPrefissoRiga63("ID1", vDisposizione.Testo, pGruppoLog)
                                    vCodice = Trim(LeggiCampoDisposizione_PosizioniFisse(vDisposizione.Testo, vPrefisso, 17, 51))
                                    vDisposizione.CodiceBollettino = vCodice
                                    Exit While
                                Else
                                    If Not IsRigaDaIgnorare(vRiga, vLineTemplate) Then
                                        vRigaDisp = Txt_ConcatenaStringa(vRigaDisp, vRiga)
                                    End If
                                End If
                                vRiga = vSR.ReadLine
                            End While

                        ElseIf vRiga.StartsWith(GetTagCoda) Then
                            ' The trailer is stored and the next line is read. Control then
                            ' returns to the outer loop, which expects a blank or header line.
                            vGruppo.Coda = vRiga
                            vRiga = vSR.ReadLine
                            Exit While
                        ElseIf vRiga.StartsWith(" 61") Then
                            'CREDITOR BANK English - 021 022 023 Holder’s Bank Abi Cab - Cin Holder’s bank n. C.c.
                            vContoDaIntestazioneFile = "XXX"
                            ' Starting from "XXX", the header account receives values read at
                            ' positions 58–62, 52 and 63–74 of the " 61" line. It applies to every
                            ' later disposition in the file until the next " 61".
                            vContoDaIntestazioneFile = TestoValore_SetValore(vContoDaIntestazioneFile, "CAB_MITTENTE", LeggiCampoDisposizione_PosizioniFisse(vRiga, " 61", 58, 62))
                            vContoDaIntestazioneFile = TestoValore_SetValore(vContoDaIntestazioneFile, "CIN_MITTENTE", LeggiCampoDisposizione_PosizioniFisse(vRiga, " 61", 52, 52))
                            vContoDaIntestazioneFile = TestoValore_SetValore(vContoDaIntestazioneFile, "CC_MITTENTE", LeggiCampoDisposizione_PosizioniFisse(vRiga, " 61", 63, 74))
                            vRiga = vSR.ReadLine
                        Else
                            ' Template lines are skipped; any other unexpected line marks the flow
                            ' as faulty and ends parsing.
                            If Not IsRigaDaIgnorare(vRiga, vLineTemplate) Then
                                'durante la ricerca di nuove istruzioni, mi posso trovare a leggere una serie di linee che non mi interessa vedere nella lista
                                AggiungiMsgLogSequenzaRigheNonCorretta(vRiga, pGruppoLog)
                                vErroreNelFlusso = True
                                Exit While
                            End If
                            vRiga = vSR.ReadLine
                        End If
                    End While
                Else
                    AggiungiMsgLogAttesaRigaTesta(vRiga, GetTagTesta(), pGruppoLog)
                    vErroreNelFlusso = True
                    Exit While
                End If
            End While
        Catch ex As Exception
            ' Any exception ends the import: the message and the last line read are logged, and
            ' the result becomes False. The reader is closed after the Try, which is still reached
            ' because every exception is caught here.
            If MainController.IsDebugging Then Stop
            vMsg = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, pGruppoLog)
            LOG_AggiungiMessaggio(LOG, vMsg)
            vMsg = New CMessaggio(Nothing, "Ultima linea letta: " & vRiga, pGruppoLog)
            LOG_AggiungiMessaggio(LOG, vMsg, 999)
            vErroreNelFlusso = True
        End Try

        If vSR IsNot Nothing Then vSR.Close()

        If vProgressOperaz IsNot Nothing Then
            vProgressOperaz.Aggiorna(vProgressOperaz.FrmProgressBar.pgbAttesa.Maximum, pGruppoLog, "Completamento operazione")
            vProgressOperaz.Termina()
        End If

        Return Not vErroreNelFlusso
    End Function
    ''' <summary>
    ''' Only type "RIT" has a label; any other type returns an empty string.
    ''' </summary>
    Public Overrides Function GetDicituraDisposizioni() As String
        Select Case LinkTipo.Valore
            Case "RIT" : Return "Movimenti"
            Case Else
                If MainController.IsDebugging Then Stop
                Return ""
        End Select
    End Function
End Class

''' <summary>
''' Group of a generic reporting flow. Its constructor retargets the inherited Id_Flusso link to
''' CFlussoTelematicoRendicontazione, and LinkFlusso is redeclared with that type.
''' </summary>
Public Class CFlussoTelematicoRendicontazione_Gruppo
    Inherits CFlussoTelematico_Gruppo
    Public Overloads Property LinkFlusso As CFlussoTelematicoRendicontazione
        Get
            Return CType(getCampo("Id_Flusso"), CPerLinkField).LinkedElement
        End Get
        Set(value As CFlussoTelematicoRendicontazione)
            CType(getCampo("Id_Flusso"), CPerLinkField).LinkedElement = value
        End Set
    End Property
    Sub New()
        MyBase.New()
        CType(ElencoCampi.getCampo("Id_Flusso"), CPerLinkField).ClasseElemento = GetType(CFlussoTelematicoRendicontazione)
    End Sub
End Class
Public Class CFlussoTelematicoRendicontazioneRH_Gruppo
    Inherits CFlussoTelematicoRendicontazione_Gruppo
    ''' <summary>
    ''' MyBase.New first sets Id_Flusso to the generic flow class, and this line then narrows it to
    ''' the RH flow, so the order must stay.
    ''' </summary>
    Sub New()
        MyBase.New()
        CType(ElencoCampi.getCampo("Id_Flusso"), CPerLinkField).ClasseElemento = GetType(CFlussoTelematicoRendicontazioneRH)
    End Sub

    ''' <summary>
    ''' The "Disposizioni" detail is switched to the RH disposition class with auto-loading after
    ''' the base load.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(vSender As Object)
        Dim vDettaglio As CPerDetails
        MyBase.DoLoadDetails(vSender)


        vDettaglio = DirectCast(vSender, CPerCollDetails).TrovaDalNome("Disposizioni")
        vDettaglio.ClasseElementi = GetType(CFlussoTelematicoRendicontazioneRH_Disposizione)
        vDettaglio.AutoCaricamento = True

    End Sub

    ''' <summary>
    ''' Reads header fields by zero-based offset, right after the three-character tag at 0–2:
    ''' mittente 3–7, ricevente 8–12, creation date 13–18 and supporto 19–38. A header shorter than
    ''' 39 characters makes Substring throw here.
    ''' </summary>
    Public Overrides Function GetNomeSupporto() As String
        Return Testa.Substring(19, 20)
    End Function
    Public Overrides Function GetMittente() As String
        Return Testa.Substring(3, 5)
    End Function
    Public Overrides Function GetRicevente() As String
        Return Testa.Substring(8, 5)
    End Function
    Public Overrides Function GetDataCreazione() As String
        Return Testa.Substring(13, 6)
    End Function

    Public Overloads Property LinkFlusso As CFlussoTelematicoRendicontazioneRH
        Get
            Return CType(getCampo("Id_Flusso"), CPerLinkField).LinkedElement
        End Get
        Set(value As CFlussoTelematicoRendicontazioneRH)
            CType(getCampo("Id_Flusso"), CPerLinkField).LinkedElement = value
        End Set
    End Property
End Class
