' Shared helpers for several jobs: saving and restoring which items of a collection are selected,
' formatting enum names, Crystal Reports unit conversions and per-report checks, ZIP compression
' and extraction, file-name handling, and pairing recipients with contacts or postal addresses.
' Selection is remembered by Coll_RicordaSelezionati and restored by Coll_RipristinaSelezionati,
' and both calls must use the same field name and type. The RECAPITI_ and INDIRIZZI_ families
' build CAssociaRecapitoAnagrafica items through their InizializzaAssociatore function. Each
' family then passes the items to its private Scegli function, which shows a multi-selection
' dialog and returns only the rows left selected. Extraction checks every archive entry with
' ZIP_PercorsoInCartella before writing it.
Partial Public Module FunzioniEStampeBralaTix

    ''' <summary>
    ''' Stores one identifier string per element of pCollSelezionati, read from field pNomeCampo.
    ''' The list is ByRef, so when the caller passes Nothing a new list is created and handed back.
    ''' An existing list is cleared first, so it never keeps identifiers from an earlier call.
    ''' </summary>
    Public Sub Coll_RicordaSelezionati(ByRef pCollSelezionati As CPerCollection, ByRef pIdentificativi As List(Of String), _
                                       ByVal pNomeCampo As String, Optional ByVal pTipoCampo As PerFieldType = PerFieldType.ftString)
        If pIdentificativi Is Nothing Then
            pIdentificativi = New List(Of String)
        Else
            pIdentificativi.Clear()
        End If
        For Each lEl As CPerElement In pCollSelezionati

            ' Integer fields are stored as the text of AsInteger, and every other type as
            ' AsString. Coll_RipristinaSelezionati builds its keys the same way, so the same field
            ' type must be passed to both calls for the strings to match.
            Select Case pTipoCampo

                Case PerFieldType.ftInteger
                    pIdentificativi.Add(CStr(lEl.getCampo(pNomeCampo).AsInteger))

                Case Else
                    pIdentificativi.Add(lEl.getCampo(pNomeCampo).AsString)

            End Select
        Next
    End Sub

    ''' <summary>
    ''' Marks as selected, through SettaInSelezionati, each element of pColl whose key appears in
    ''' pIdentificativi. A Nothing or empty list returns at once and changes nothing. Elements whose
    ''' key is absent are left as they are, because nothing here deselects them.
    ''' </summary>
    Public Sub Coll_RipristinaSelezionati(ByRef pColl As CPerCollection, ByRef pIdentificativi As List(Of String), _
                                          ByVal pNomeCampo As String, Optional ByVal pTipoCampo As PerFieldType = PerFieldType.ftString)
        If pIdentificativi Is Nothing Then Exit Sub
        Dim lCount As Integer = 0
        Dim lTotale As Integer = pIdentificativi.Count
        If pIdentificativi Is Nothing OrElse lTotale <= 0 Then Exit Sub


        For Each lEl As CPerElement In pColl
            Dim lCodiceTemp As String


            Select Case pTipoCampo

                Case PerFieldType.ftInteger
                    lCodiceTemp = CStr(lEl.getCampo(pNomeCampo).AsInteger)

                Case Else
                    lCodiceTemp = lEl.getCampo(pNomeCampo).AsString

            End Select


            If pIdentificativi.Contains(lCodiceTemp) Then
                pColl.SettaInSelezionati(lEl, True)
                lCount += 1
                ' Every matching element adds one to lCount. Once the count reaches the number of
                ' stored identifiers, the rest of the collection is skipped. For example, with 3
                ' saved ids the loop ends at the third match, even if more elements remain.
                If lCount >= lTotale Then Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Restituisce l'array dell'enum specificato
    ''' </summary>
    ''' <param name="pTipo">Tipo di Enum</param>
    ''' <returns>Array dell'enum</returns>
    Public Function Enum_GetArray(ByVal pTipo As Type) As Array
        Return [Enum].GetValues(pTipo)
    End Function

    ''' <summary>
    ''' Turns the integer value pItem of enum pTipo into display text. For example, a member
    ''' "AB_CIAO_MONDO" with pIgnoraPrefisso gives "CIAO_MONDO", then "CIAO MONDO", then "Ciao
    ''' mondo". Without the prefix option it gives "Ab ciao mondo".
    ''' </summary>
    Public Function Enum_GetNomeItem(ByVal pTipo As Type, _
                                     ByVal pItem As Integer, _
                                     Optional ByVal pIgnoraPrefisso As Boolean = False, _
                                     Optional ByVal pSostituisciUnderscoreCon As String = " ", _
                                     Optional ByVal pMaiuscolaSoloPrimaLettera As Boolean = True) As String
        Dim lNome As String = [Enum].GetName(pTipo, pItem)

        ' Enum.GetName returns Nothing for a value that has no member. In VB, Nothing compares
        ' equal to "", so such values take the Else branch.
        If lNome <> "" Then
            If pIgnoraPrefisso Then
                ' Only the text up to the first underscore is dropped. Any later underscores stay
                ' and are handled by the replacement step.
                Dim lIndex As Integer = lNome.IndexOf("_")
                If lIndex <> -1 Then
                    lNome = lNome.Substring(lIndex + 1)
                End If
            End If
            If pSostituisciUnderscoreCon <> "" AndAlso lNome <> "" Then
                lNome = lNome.Replace("_", pSostituisciUnderscoreCon)
            End If
            ' The whole name is lowercased before its first character is uppercased. Capitals
            ' inside the name are therefore lost, and only the first letter stays upper case.
            If pMaiuscolaSoloPrimaLettera Then
                lNome = lNome.ToLower
                lNome = lNome.Substring(0, 1).ToUpper & lNome.Substring(1)
            End If
        Else
            ' Undefined values stop in the debugger while debugging. At run time they return a
            ' fixed placeholder instead of throwing.
            If MainController.IsDebugging Then System.Diagnostics.Debugger.Break()
            Return "<? n.d. ?>"
        End If

        Return lNome
    End Function
    ''' <summary>
    ''' Converts a stored margin value to centimetres by multiplying by CR_RAPPORTO_MARGINI_OLD.
    ''' CR_CmToMargine divides by the same constant, so the pair are inverses apart from the
    ''' rounding FormattaNumero applies with digit arguments 2 and 0.
    ''' </summary>
    Public Function CR_MargineToCm(ByVal pMargine As Integer) As Double

        Return FormattaNumero(pMargine * CR_RAPPORTO_MARGINI_OLD, 2, True, True, ",")
    End Function
    Public Function CR_CmToMargine(ByVal pCentimetri As Double) As Integer
        Return FormattaNumero(pCentimetri / CR_RAPPORTO_MARGINI_OLD, 0, True, True, ",")
    End Function

    ''' <summary>
    ''' Same scheme as the margin pair, but based on CR_RAPPORTO_MARGINI. Points are multiplied to
    ''' get centimetres, and CR_CmToPoint divides to go back, asking FormattaNumero for 0 digits.
    ''' </summary>
    Public Function CR_PointToCm(ByVal pPunti As Integer) As Double

        Return FormattaNumero(pPunti * CR_RAPPORTO_MARGINI, 2, True, True, ",")
    End Function
    Public Function CR_CmToPoint(ByVal pPunti As Double) As Integer
        Return FormattaNumero(pPunti / CR_RAPPORTO_MARGINI, 0, True, True, ",")
    End Function

    ''' <summary>
    ''' Writes pFileOrigine alone into a new DotNetZip archive at pFileDestinazione, using maximum
    ''' compression. Returns True only when Save completes. Any exception is shown in a critical
    ''' message box and gives False.
    ''' </summary>
    Public Function DotNetZIP_Comprimi(ByVal pFileOrigine As String, ByVal pFileDestinazione As String) As Boolean

        Dim lRitorno As Boolean = False

        Try
            Using zip As New Ionic.Zip.ZipFile

                With zip
                    .CompressionLevel = Ionic.Zlib.CompressionLevel.BestCompression
                    ' The empty directory argument puts the file at the archive root, without its
                    ' source folders.
                    .AddFile(pFileOrigine, "")
                    ' Any existing destination file is deleted first, so the archive always
                    ' replaces it rather than being merged with it.
                    If My.Computer.FileSystem.FileExists(pFileDestinazione) Then
                        My.Computer.FileSystem.DeleteFile(pFileDestinazione)
                    End If
                    .Save(pFileDestinazione)
                End With
            End Using
            lRitorno = True
        Catch ex As Exception
            MSMsgBox("Compressione file: " & ex.Message, , vbCritical, "ZIP")
        End Try
        Return lRitorno
    End Function

    ''' <summary>
    ''' Extracts every entry of pFileOrigine, silently overwriting existing files. Returns False
    ''' after showing a message box if reading, the path check or any extraction fails. Entries
    ''' processed before the failure stay on disk.
    ''' </summary>
    Public Function DotNetZIP_Decomprimi(ByVal pFileOrigine As String, ByVal pCartellaDestinazione As String) As Boolean

        Dim lRitorno As Boolean = False

        Try
            Using Zip1 As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(pFileOrigine)
                Dim e As Ionic.Zip.ZipEntry
                Dim lCartellaBase As String
                ' The base folder used for the path check is the current directory when no
                ' destination is given. Otherwise it is the destination's absolute path, so
                ' relative destinations are compared correctly.
                If String.IsNullOrEmpty(pCartellaDestinazione) Then
                    lCartellaBase = IO.Directory.GetCurrentDirectory()
                Else
                    lCartellaBase = IO.Path.GetFullPath(pCartellaDestinazione)
                End If
                ' here, we extract every entry, but we could extract conditionally,
                ' based on entry name, size, date, checkbox status, etc.  
                For Each e In Zip1
                    ' An entry whose resolved path leaves the base folder raises an IOException.
                    ' The Catch below handles it, which stops the whole extraction.
                    If Not ZIP_PercorsoInCartella(lCartellaBase, e.FileName) Then
                        Throw New IO.IOException("Percorso non valido nell'archivio: " & e.FileName)
                    End If
                    e.Extract(pCartellaDestinazione, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                Next
            End Using
            lRitorno = True
        Catch ex As Exception

            MSMsgBox("Decompressione file: " & ex.Message, , vbCritical, "ZIP")
        End Try

        Return lRitorno
    End Function

    ''' <summary>
    ''' Tells whether entry name pNomeVoce, resolved against pCartellaBase, stays inside that
    ''' folder. GetFullPath collapses ".." segments, and Path.Combine returns a rooted entry name as
    ''' it is. Example with base C:\Out: "docs\a.txt" becomes C:\Out\docs\a.txt and is accepted.
    ''' "..\x.txt" becomes C:\x.txt and is rejected. An absolute "D:\y" is rejected.
    ''' </summary>
    Private Function ZIP_PercorsoInCartella(ByVal pCartellaBase As String, ByVal pNomeVoce As String) As Boolean
        ' Trailing separators are removed so the base has one fixed form. Both the equality test
        ' and the prefix test below rely on that form.
        Dim lBase As String = pCartellaBase.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        Dim lPercorso As String = IO.Path.GetFullPath(IO.Path.Combine(lBase & IO.Path.DirectorySeparatorChar, pNomeVoce))
        ' An entry resolving to the base folder itself, such as "." or "docs\..", is accepted. The
        ' comparison ignores case.
        If String.Equals(lPercorso.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar), lBase, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        ' The separator after the base is required. Without it, C:\OutX\a would pass as if it lay
        ' under C:\Out.
        Return lPercorso.StartsWith(lBase & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns True for report types that may produce per-recipient files. Types not listed give
    ''' False. Four branches read print options, so pOpzioniStampa must be supplied for those report
    ''' types even though it is optional.
    ''' </summary>
    Public Function CR_PermettiFilePersonali(ByVal pReport As CrystalDecisions.CrystalReports.Engine.ReportDocument, Optional ByVal pOpzioniStampa As COpzioniStampa = Nothing) As Boolean
        Dim lReturn As Boolean = False
        If TypeOf (pReport) Is rptLetteraConvocazioneAssemblea Then
            lReturn = True

        ElseIf TypeOf (pReport) Is rptLetteraSollecito Then
            lReturn = True

        ElseIf TypeOf (pReport) Is rptSituazionePersonale Then
            lReturn = True

        ElseIf TypeOf (pReport) Is rptLetteraScadenzaRate Then
            lReturn = True

        ElseIf TypeOf (pReport) Is rptProspettoRatePersonale Then
            lReturn = True

        ElseIf TypeOf (pReport) Is rptSchedaPersonalePreventivo Then
            lReturn = True

        ElseIf TypeOf (pReport) Is rptSchedaPersonaleRendiconto Then
            lReturn = True


        ElseIf TypeOf (pReport) Is rptLetteraCircolare Then
            lReturn = True

        ElseIf TypeOf (pReport) Is rptProspettoRateTriplo OrElse TypeOf (pReport) Is rptProspettoRateTriploNuovo Then
            ' Each ValoreStringa goes through CBool, so the stored text must be a Boolean or
            ' numeric string. For the triple payment schedules, postal delivery being disabled
            ' means False.
            lReturn = Not CBool(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_DisabilitaPostalizzazione", True, CStr(False), True).ValoreStringa)

        ElseIf TypeOf (pReport) Is rptLetteraAccessoOnline Then
            lReturn = True

        ElseIf TypeOf (pReport) Is rptLetteraCertificazioneRitAcc Then
            lReturn = True

        ElseIf TypeOf (pReport) Is rptLetteraCertificazioneStraordinaria Then
            lReturn = True

        ElseIf TypeOf (pReport) Is rptBollettinoPostale Then
            lReturn = Not CBool(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_DisabilitaPostalizzazione", True, CStr(False), True).ValoreStringa)

        ElseIf TypeOf (pReport) Is rptVerbaleAssemblea Then
            lReturn = True

        ElseIf TypeOf (pReport) Is rptRichiestaAnagrafeCondominiale Then
            lReturn = True

        ElseIf TypeOf (pReport) Is rptRipartizioneGenerica_Scheda Then
            lReturn = True

        ElseIf TypeOf (pReport) Is rptCRModello_Lettera Then
            lReturn = True

        ElseIf TypeOf (pReport) Is rptFatturaStudio Then
            lReturn = True

        ElseIf TypeOf (pReport) Is rptBollettinoFreccia Then
            lReturn = True

        ElseIf TypeOf (pReport) Is rptVersamenti Then
            ' For payments and personal expenses, the result follows the "separate pages" option
            ' directly.
            lReturn = CBool(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_PagineSeparate", True, CStr(False), True).ValoreStringa)

        ElseIf TypeOf (pReport) Is rptSpesePersonali Then
            lReturn = CBool(pOpzioniStampa.TrovaParametroPerNomeProprietà("p_PagineSeparate", True, CStr(False), True).ValoreStringa)

        ElseIf TypeOf (pReport) Is rptLetteraDatiMancanti Then
            lReturn = True

        ElseIf TypeOf (pReport) Is rptGecoonline_LetteraAccesso Then
            lReturn = True

        ElseIf TypeOf (pReport) Is rptCertificazioneStraordinaria_RichiestaDatiMancanti Then
            lReturn = True

        End If

        Return lReturn
    End Function
    ''' <summary>
    ''' Returns the file name without its extension, or the full path without it when
    ''' pIncludiPercorso is True. FileInfo.Extension covers only the last dot. For
    ''' "C:\a\archivio.tar.gz" it gives "archivio.tar", or "C:\a\archivio.tar" with the path.
    ''' </summary>
    Public Function FILE_GetNomeSenzaEstensione(ByVal pPercorso As String, Optional ByVal pIncludiPercorso As Boolean = False) As String
        Dim lEstensione As String = ""
        Dim lInfoFile As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(pPercorso)
        If lInfoFile.Extension <> "" Then
            ' Extension already starts with a dot. Rebuilding it keeps the same length, which is
            ' what gets cut from the end of the name below.
            lEstensione = "." & lInfoFile.Extension.Substring(1)
        End If
        If pIncludiPercorso Then
            Return pPercorso.Substring(0, pPercorso.Length - lEstensione.Length)
        Else
            Return lInfoFile.Name.Substring(0, lInfoFile.Name.Length - lEstensione.Length)
        End If
    End Function
    ''' <summary>
    ''' Replaces everything after the last dot with pNuovaEstensione, and accepts the new extension
    ''' with or without a leading dot. "a.txt" with "pdf" or ".pdf" gives "a.pdf". A path with no
    ''' dot returns "".
    ''' </summary>
    Public Function FILE_SostituisciEstensione(ByVal pPercorso As String, ByVal pNuovaEstensione As String) As String
        Dim lIndice As Integer

        lIndice = pPercorso.LastIndexOf(".")

        If lIndice <> -1 Then
            ' When the new extension has no dot, the old dot is kept (lIndice + 1). When it has
            ' one, the old dot is dropped (lIndice + 0).
            Return pPercorso.Substring(0, lIndice + IIf(pNuovaEstensione.StartsWith("."), 0, 1)) & pNuovaEstensione
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Returns the text after the last dot. "doc.pdf" gives ".pdf" with the dot and "pdf" without
    ''' it. A path with no dot gives "".
    ''' </summary>
    Public Function FILE_GetEstensione(ByVal pPercorso As String, ByVal pIncludiIlPunto As Boolean) As String
        Dim lEstensione As String = ""
        Dim lIndice As Integer

        lIndice = pPercorso.LastIndexOf(".")
        If lIndice <> -1 Then
            lEstensione = pPercorso.Substring(lIndice + IIf(pIncludiIlPunto, 0, 1))
        End If
        Return lEstensione
    End Function
    ''' <summary>
    ''' Writes the current communication number into the report record and advances the caller's
    ''' counter. With a counter of 41, Testo10 and Testo11 get the text of 41, Double1 gets 41, and
    ''' the caller's variable becomes 42. Successive calls therefore number records consecutively.
    ''' </summary>
    Public Sub CR_ImpostaNumeroComunicazione(ByVal pCRAnagrafica As CCR_Anagrafica, ByRef pNumeroComunicazione As Int64)
        pCRAnagrafica.Testo10 = pNumeroComunicazione
        ' Numbers shorter than 8 characters are passed through FormattaTestoBarCode with length 8
        ' and fill "0". Longer ones are kept as they are.
        If pCRAnagrafica.Testo10.Length < 8 Then pCRAnagrafica.Testo10 = FormattaTestoBarCode(pCRAnagrafica.Testo10, "", 8, "0", 0)
        pCRAnagrafica.Testo11 = pCRAnagrafica.Testo10
        pCRAnagrafica.Double1 = pNumeroComunicazione
        pNumeroComunicazione += 1
    End Sub

    ''' <summary>
    ''' Rebuilds the combo with one item per eLingua member, made from the member name and its
    ''' numeric value as text. It then selects the item equal to pLinguaSelezionata. If no member
    ''' matches, SelectedIndex stays -1, meaning no item is selected.
    ''' </summary>
    Public Sub Lingua_CaricaCombo(ByRef pCmb As ComboBox, Optional ByVal pLinguaSelezionata As eLingua = eLingua.Italiano)
        Dim lArr As Array = [Enum].GetValues(GetType(eLingua))
        Dim lLingua As eLingua
        Dim lIndex As Integer = -1

        pCmb.Items.Clear()

        For Each lLingua In lArr

            pCmb.Items.Add(New CCmbItem(System.Enum.GetName(GetType(eLingua), lLingua), CStr(CInt(lLingua)), Nothing, False))
            If pLinguaSelezionata = lLingua Then
                lIndex = pCmb.Items.Count - 1
            End If
        Next lLingua
        pCmb.SelectedIndex = lIndex
    End Sub

    ''' <summary>
    ''' Returns a fixed Italian no-reply warning framed by two banner lines. Lines are joined with
    ''' CRLF, and the text has no trailing newline.
    ''' </summary>
    Public Function EMAIL_CreaTestoNoReply() As String
        Dim lTesto As String = ""

        lTesto &= "--------------------- ATTENZIONE --------------------- " & vbCrLf & _
                  vbCrLf & _
                  "La presente mail viene inviata tramite un sistema di messaggistica " & _
                  "automatico: vi invitiamo perciò a non utilizzare il tasto ""Rispondi"" in quanto la " & _
                  "vostra risposta non giungerebbe a destinazione" & vbCrLf & _
                  "--------------------- ATTENZIONE --------------------- "
        Return lTesto
    End Function
    ''' <summary>
    ''' Marks every associator as selected and sets multi-selection in contact-association mode
    ''' before opening the dialog. pAssociatori is changed in place. Only rows still flagged
    ''' Selezionato are returned, and a Nothing result from SceglineMolti is passed back as Nothing.
    ''' </summary>
    Private Function RECAPITI_AssociaDestinatari_Scegli(ByVal pSender As Object, _
                                                        ByRef pAssociatori As CPerCollection) As CPerCollection
        pAssociatori.SetTuttiSelezionati(True, pSender)
        pAssociatori.StatoDiRicerca = True
        pAssociatori.MultiSelezione = True
        pAssociatori.TipoScelta = eTipoSceltaCollection.AssociaRecapitoAnagrafica

        Dim lColl As CPerCollection

        lColl = pAssociatori.SceglineMolti(pSender, Nothing, Nothing, Nothing, Nothing, pSender)

        If lColl IsNot Nothing Then
            Return lColl.TrovaDalValoreDelCampo("Selezionato", True, "", False)
        Else
            Return lColl
        End If

    End Function

    ''' <summary>
    ''' Builds the association for one person. A contact already set is used as given. If none is
    ''' set, a certified contact is searched first when precedence is requested. An uncertified
    ''' search follows only if nothing was found and pSoloCertificati is False. With
    ''' pSoloCertificati True and no precedence, no search is made. In that case LinkRecapito is
    ''' left unset.
    ''' </summary>
    Public Function RECAPITI_AssociaDestinatari_InizializzaAssociatore(ByVal pChiave As String, _
                                                                       ByVal pTipoRecapito As String, _
                                                                       ByRef pAnagrafica As CAnagrafica, _
                                                                       ByVal pRecapitoGiàSelezionato As CRecapito, _
                                                                       ByVal pSoloCertificati As Boolean, _
                                                                       ByVal pPrecedenzaCertificati As Boolean) As CAssociaRecapitoAnagrafica
        Dim lAss As New CAssociaRecapitoAnagrafica
        Dim lRec As CRecapito = pRecapitoGiàSelezionato

        If Not AssignedAndSet(lRec) Then
            'NON ho ancora il recapito e mi è stato richiesto di dare priorità a quelli certificati
            If pPrecedenzaCertificati Then
                lRec = pAnagrafica.GetRecapito(pTipoRecapito, False, False, True, True)
            End If
            'NON ho ancora il recapito, e (se volevo priorità per quelli certificati ma non ne ho trovati) e (non mi hanno chiesto espressamente di avere solo recapiti certificati)
            If Not AssignedAndSet(lRec) AndAlso Not pSoloCertificati Then
                lRec = pAnagrafica.GetRecapito(pTipoRecapito, False, False, False, True)
            End If
        End If
        lAss.LinkCategoriaRecapito = Catalogo_GetTipoRecapito(pTipoRecapito)
        lAss.LinkAnagrafica = pAnagrafica
        If Assigned(lRec) Then
            lAss.LinkRecapito = lRec
        End If
        lAss.Chiave = pChiave
        Return lAss
    End Function

    ''' <summary>
    ''' Groups recipients by the key "AnagraficaId-GetInviareA" (for example "15-X"), creating one
    ''' associator per key. Each recipient is appended to the ElementiCollegati of its group. Only
    ''' the first recipient of a group chooses that group's contact.
    ''' </summary>
    Public Function RECAPITI_AssociaDestinatariPostalizzazione( _
                                           ByVal pSender As Object, _
                                           ByVal pTipoRecapito As String, _
                                           ByRef pDestinatari As CPerCollection, _
                                           Optional ByVal pSoloCertificati As Boolean = False, _
                                           Optional ByVal pAssociaMulticerta As Boolean = False, _
                                           Optional ByVal pPrecedenzaCertificati As Boolean = False) As Object

        Dim lAssociatori As New CPerCollection(GetType(CAssociaRecapitoAnagrafica), Nothing, Nothing)
        Dim lAssoc As CAssociaRecapitoAnagrafica
        Dim lMulti As CMultidialogo_Destinatario
        Dim lChiave As String
        Dim lRec As CRecapito
        Dim lFast As String

        For Each lMulti In pDestinatari
            lRec = Nothing
            lChiave = lMulti.LinkAnagrafica.Id & "-" & lMulti.GetInviareA
            lAssoc = lAssociatori.TrovaIlPrimoDalValoreDelCampo("Chiave", lChiave, False, "", False, "")
            If lAssoc Is Nothing Then
                ' The Multicerta contact is found in this order: the stored value, looked up among
                ' all of the person's contacts; then the first Multicerta contact of the requested
                ' type; then the recipient's own contact. InizializzaAssociatore searches further
                ' only if all three give nothing.
                If pAssociaMulticerta Then
                    lFast = lMulti.GetRecapitoMulticerta
                    If lFast <> "" Then
                        lRec = RECAPITO_GetDaValore(lMulti.LinkAnagrafica.GetRecapiti, lFast)
                    End If
                    If Not AssignedAndSet(lRec) Then
                        lRec = RECAPITO_GetPrimoMulticerta(lMulti.LinkAnagrafica.GetRecapitiPerTipo(pTipoRecapito))
                    End If
                    If Not AssignedAndSet(lRec) Then
                        lRec = lMulti.LinkRecapito
                    End If
                Else
                    lRec = lMulti.LinkRecapito
                End If
                lAssoc = RECAPITI_AssociaDestinatari_InizializzaAssociatore(lChiave, pTipoRecapito, lMulti.LinkAnagrafica, lRec, pSoloCertificati, pPrecedenzaCertificati)
                lAssociatori.AggiungiNuovo(lAssoc, -1, Nothing, True, Nothing, True)
            End If
            lAssoc.ElementiCollegati.AggiungiNuovo(lMulti, -1, Nothing, True, Nothing, True)
        Next

        Return RECAPITI_AssociaDestinatari_Scegli(pSender, lAssociatori)
    End Function

    ''' <summary>
    ''' Pairs each administrator with a sender email account, starting from its default account for
    ''' the PEC/non-PEC choice. The form is then shown until the user cancels, which returns
    ''' Nothing, or confirms a valid list.
    ''' </summary>
    Public Function RECAPITI_AssociaEmailAmministratori(ByVal pSender As Object, _
                                                        ByRef pAmministratori As CPerCollection, _
                                                        ByVal pSelezionaPEC As Boolean, _
                                                        ByVal pSelezionaNonPEC As Boolean, _
                                                        Optional ByVal pDeveEsserePEC As Boolean = False) As CPerCollection
        Dim lLista As New CPerCollection(GetType(CAssociaOggettoAdOggetto), Nothing, Nothing)
        Dim lAmm As CAmministratore
        Dim lAss As CAssociaOggettoAdOggetto

        For Each lAmm In pAmministratori
            lAss = lLista.AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
            lAss.LinkAmministratore = lAmm
            lAss.LinkAccountEmailAmministratore = lAmm.GetAccountEmailPredefinito(pSelezionaPEC, pSelezionaNonPEC)
            lAss.Descrizione = lAmm.LinkAnagrafica.RagioneSociale
        Next

        lLista.TipoScelta = eTipoSceltaCollection.Comunicazioni_AssociaEmailAdAmministratore

        ' The loop ends only through Exit While or Return. A confirmed but empty list falls
        ' through and the form is shown again.
        While True
            MainController.CreaForm(lLista, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, False, True, False)
            If MainController.LastModalResult = DialogResult.OK Then
                If COLL_IsNotEmpty(lLista) Then
                    Dim lAccountNonSelezionatoOErrato As Boolean = False
                    ' Validation stops at the first row with a problem: no account chosen, an
                    ' invalid sender address, or a non-PEC account when PEC is required. After the
                    ' message, the form reopens with the user's edits still in lLista.
                    For Each lAss In lLista
                        If AssignedAndSet(lAss.LinkAccountEmailAmministratore) Then
                            If RECAPITO_IsEmailValida(lAss.LinkAccountEmailAmministratore.IndirizzoMittente) Then
                                If pDeveEsserePEC Then
                                    If Not lAss.LinkAccountEmailAmministratore.IsPEC Then
                                        MSMsgBox("L'indirizzo " & lAss.LinkAccountEmailAmministratore.IndirizzoMittente & " NON è impostato come PEC, impossibile utilizzare questo account", , MsgBoxStyle.Critical)
                                        lAccountNonSelezionatoOErrato = True
                                        Exit For
                                    End If
                                End If
                            Else
                                MSMsgBox("L'indirizzo " & lAss.LinkAccountEmailAmministratore.IndirizzoMittente & " non è corretto", , MsgBoxStyle.Critical)
                                lAccountNonSelezionatoOErrato = True
                                Exit For
                            End If
                        Else
                            MSMsgBox("E' necessario selezionare l'account con cui inviare le email di " & lAss.LinkAmministratore.LinkAnagrafica.RagioneSociale, , MsgBoxStyle.Critical)
                            lAccountNonSelezionatoOErrato = True
                            Exit For
                        End If
                    Next lAss
                    If Not lAccountNonSelezionatoOErrato Then Exit While
                End If
            Else
                Return Nothing
            End If
        End While
        Return lLista
    End Function
    ''' <summary>
    ''' Creates one associator per person, keyed by its Id and with no preset contact, then lets the
    ''' user choose. Repeated people in pAnagrafiche are not merged.
    ''' </summary>
    Public Function RECAPITI_AssociaDestinatari(ByVal pSender As Object, _
                            ByVal pTipoRecapito As String, _
                            ByRef pAnagrafiche As CPerCollection, _
                            ByVal pSoloCertificati As Boolean, _
                            ByVal pPrecedenzaCertificati As Boolean) As CPerCollection

        Dim lAssociatori As New CPerCollection(GetType(CAssociaRecapitoAnagrafica), Nothing, Nothing)
        Dim lAssoc As CAssociaRecapitoAnagrafica
        Dim lAna As CAnagrafica

        For Each lAna In pAnagrafiche
            lAssoc = RECAPITI_AssociaDestinatari_InizializzaAssociatore(CStr(lAna.Id), pTipoRecapito, lAna, Nothing, pSoloCertificati, pPrecedenzaCertificati)

            lAssociatori.AggiungiNuovo(lAssoc, -1, Nothing, True, Nothing, True)
        Next

        Return RECAPITI_AssociaDestinatari_Scegli(pSender, lAssociatori)
    End Function

    ''' <summary>
    ''' Same dialog set-up and filtering as the contact version, but in address-association mode.
    ''' </summary>
    Private Function INDIRIZZI_AssociaDestinatari_Scegli(ByVal pSender As Object, _
                                                         ByRef pAssociatori As CPerCollection) As CPerCollection

        pAssociatori.SetTuttiSelezionati(True, pSender)
        pAssociatori.StatoDiRicerca = True
        pAssociatori.MultiSelezione = True
        pAssociatori.TipoScelta = eTipoSceltaCollection.AssociaIndirizzoAnagrafica
        Dim lColl As CPerCollection


        lColl = pAssociatori.SceglineMolti(pSender, Nothing, Nothing, Nothing, Nothing, pSender)

        If Assigned(lColl) Then
            Return lColl.TrovaDalValoreDelCampo("Selezionato", True, "", False)
        Else
            Return lColl
        End If
    End Function

    ''' <summary>
    ''' Keeps the given address when it is set. Otherwise it looks one up by type, unless the type
    ''' is eTI_Invalido. LinkIndirizzo is always assigned, even when the result is Nothing.
    ''' </summary>
    Public Function INDIRIZZI_AssociaDestinatari_InizializzaAssociatore(ByVal pChiave As String, _
                                                                        ByVal pTipoIndirizzo As eTipoIndirizzo, _
                                                                        ByRef pAnagrafica As CAnagrafica, _
                                                                        ByVal pIndirizzoGiàSelezionato As CIndirizzo) As CAssociaRecapitoAnagrafica

        Dim lAss As New CAssociaRecapitoAnagrafica
        Dim lInd As CIndirizzo = pIndirizzoGiàSelezionato

        If Not AssignedAndSet(lInd) AndAlso pTipoIndirizzo <> eTipoIndirizzo.eTI_Invalido Then
            lInd = pAnagrafica.GetIndirizzoPerTipo(pTipoIndirizzo)
        End If

        lAss.LinkAnagrafica = pAnagrafica
        lAss.LinkIndirizzo = lInd
        lAss.Chiave = pChiave
        Return lAss
    End Function


    ''' <summary>
    ''' Groups recipients by person and GetInviareA like the contact version. The first recipient of
    ''' each group supplies the preset address, and each recipient is added to its group's
    ''' ElementiCollegati.
    ''' </summary>
    Public Function INDIRIZZI_AssociaDestinatariPostalizzazione(ByVal pSender As Object, _
                                                                ByVal pTipoIndirizzo As eTipoIndirizzo, _
                                                                ByRef pDestinatari As CPerCollection) As Object
        Dim lAssociatori As New CPerCollection(GetType(CAssociaRecapitoAnagrafica), Nothing, Nothing)
        Dim lAssoc As CAssociaRecapitoAnagrafica
        Dim lMulti As CMultidialogo_Destinatario
        Dim lChiave As String

        For Each lMulti In pDestinatari
            lChiave = lMulti.LinkAnagrafica.Id & "-" & lMulti.GetInviareA
            lAssoc = lAssociatori.TrovaIlPrimoDalValoreDelCampo("Chiave", lChiave, False, "", False, "")
            If lAssoc Is Nothing Then
                lAssoc = INDIRIZZI_AssociaDestinatari_InizializzaAssociatore(lChiave, pTipoIndirizzo, lMulti.LinkAnagrafica, lMulti.LinkIndirizzo)

                lAssociatori.AggiungiNuovo(lAssoc, -1, Nothing, True, Nothing, True)
            End If
            lAssoc.ElementiCollegati.AggiungiNuovo(lMulti, -1, Nothing, True, Nothing, True)
        Next

        Return INDIRIZZI_AssociaDestinatari_Scegli(pSender, lAssociatori)
    End Function

    ''' <summary>
    ''' Creates one associator per person keyed by Id, with an address of type pTipoIndirizzo
    ''' (postal by default), then opens the selection dialog.
    ''' </summary>
    Public Function INDIRIZZI_AssociaDestinatari(ByVal pSender As Object, _
                                                 ByRef pAnagrafiche As CPerCollection, _
                                                 Optional ByVal pTipoIndirizzo As eTipoIndirizzo = eTipoIndirizzo.eTI_Postale) As CPerCollection

        Dim lAssociatori As New CPerCollection(GetType(CAssociaRecapitoAnagrafica), Nothing, Nothing)
        Dim lAssoc As CAssociaRecapitoAnagrafica
        Dim lAna As CAnagrafica

        For Each lAna In pAnagrafiche
            lAssoc = INDIRIZZI_AssociaDestinatari_InizializzaAssociatore(CStr(lAna.Id), pTipoIndirizzo, lAna, Nothing)

            lAssociatori.AggiungiNuovo(lAssoc, -1, Nothing, True, Nothing, True)
        Next

        Return INDIRIZZI_AssociaDestinatari_Scegli(pSender, lAssociatori)
    End Function
    ''' <summary>
    ''' After two confirmations, appends a client-access line to a PostgreSQL configuration file
    ''' that the user picks. Returns True only after the write succeeds. Any "No", a cancelled
    ''' dialog or an I/O error gives False.
    ''' </summary>
    Public Function Aggiorna_PG_HBA_Conf() As Boolean

        Dim lOFD As New OpenFileDialog
        Dim lNuovoTesto As String

        If MSMsgBox("Si desidera configurare questo PC per accettare le connessioni da parte di altri computer al database """ & _
            MainDB.DBName & """ presente su questa macchina?", , MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then


            If MSMsgBox("Attenzione!" & vbCrLf & _
                        vbCrLf & _
                        "La modifica errata di queste impostazioni potrebbe impedire al programma di collegarsi correttamente all'archivio, si consiglia di " & _
                        "contattare il supporto tecnico di " & MainInstaller.Applicazione_GetNome & " prima di procedere con  questa operazione" & vbCrLf & vbCrLf & _
                        "Si desidera continuare ugualmente?", , MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.Yes Then

                With lOFD
                    .InitialDirectory = My.Computer.FileSystem.SpecialDirectories.ProgramFiles
                    .Filter = "File configurazione|*.conf|Tutti i files|*.*"
                    .Title = "Selezionare il file di configurazione di Postgres"
                    .DefaultExt = "conf"
                    .FileName = ""
                    If .ShowDialog = Windows.Forms.DialogResult.OK Then
                        Try
                            lNuovoTesto = My.Computer.FileSystem.ReadAllText(.FileName)
                            lNuovoTesto &= vbCrLf & "host    all         all         192.168.0.0/16                   md5" & vbCrLf
                            ' The whole file is rewritten rather than appended to, using ASCII
                            ' encoding. Any non-ASCII characters already in the file are replaced
                            ' on saving.
                            My.Computer.FileSystem.WriteAllText(.FileName, lNuovoTesto, False, System.Text.Encoding.ASCII)
                            MSMsgBox("File di configurazione modificato con successo!" & vbCrLf & vbCrLf & _
                                     "Per rendere effettive le modifiche è necessario fermare e riavviare il servizio collegato a Postgres e verificare che il firewall o l'antivirus non blocchino la porta 5432 (TCP)...", , MsgBoxStyle.Information)
                            Return True
                        Catch ex As Exception
                            MSMsgBox("Errore nella modifica del file """ & .FileName & """, operazione annullata", , MsgBoxStyle.Exclamation)
                        End Try
                    End If
                End With
            End If

        End If
        Return False
    End Function
End Module
