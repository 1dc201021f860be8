' Imports Italian electronic-invoice XML files, signed .p7m or plain, from a web service and turns
' them into invoice objects for the accounting workflow. Sito_ScaricaDatiFattureRicevute fetches
' pipe-separated rows that describe the available documents. ElaboraStringaFatturaDisponibile
' turns each row into a flow in Flussi and queues the files that are missing, and
' Sito_ScaricaFileXML downloads those files in zip blocks into the working folder.
' ScaricaFornitoriDisponibili then reads each file, ties it to its flow and supplier, and fills
' TmpFlussi sorted by supplier. ScaricaFattureDisponibili walks that sorted list one supplier at a
' time and calls CreaFatturaElettronicaDaXML for every invoice body; Inizializza runs before all
' of this to check the licence and prune stored download parameters.
Imports TMaxCommon
Imports MessaggiTrayGeco
''' <summary>
''' La gestione è confinata alle integrazioni con il software ""IAF""
''' </summary>
''' <remarks></remarks>
Public Class CFattureTelematiche_FatturazioneElettronica
    Inherits CGestoreFattureTelematiche

    Public Const cSOSTITUTO_SEPARATORE As String = "#!@"
    ''' <summary>
    ''' Cache for the 'Flussi' detail collection registered in DoLoadDetails. It is filled on the
    ''' first read of the Flussi property and then shared by the lookup, download and
    ''' supplier-reading methods.
    ''' </summary>
    Private mFlussi As CPerDetails
    ''' <summary>
    ''' Working copy of the flows, created lazily as a collection of CEFATT_FlussoWeb.
    ''' ScaricaFornitoriDisponibili fills it and sorts it by supplier, and ScaricaFattureDisponibili
    ''' removes the entries it has consumed.
    ''' </summary>
    Private mTmpFlussi As CPerCollection
    ''' <summary>
    ''' Attachment-type catalog entry whose value is 'XML-FE', cached by GetCatalogoAllegatoXML so
    ''' the global collection is searched only while this field is not set.
    ''' </summary>
    Private mCatalogoAllegatoXML As CCatalogo
    ''' <summary>
    ''' Detail descriptions are cut to this many characters with Txt_Tronca before they are stored
    ''' as 'DESC' flow codes. Changing the value changes which stored codes an invoice produces, so
    ''' existing codes built with another length would stop matching.
    ''' </summary>
    Public Const cLunghezzaPerRicercaRegolaDaDescrizione As Integer = 40


    ''' <summary>
    ''' Registers the two integer link fields that carry the service settings and the per-computer
    ''' settings; the LinkImpostazioniServizio properties read and write through them. It also sets
    ''' Partner to the electronic-invoicing value, which Inizializza writes into its SQL filters as
    ''' an integer.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Impostazioni_Servizio", PerFieldType.ftInteger, GetType(CFattureTelematiche_FattureElettroniche_ImpostazioniServizio), "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Impostazioni_Servizio_PC", PerFieldType.ftInteger, GetType(CFattureTelematiche_FattureElettroniche_ImpostazioniServizio_PC), "")

        Partner = eFattureTelematiche_Partner.Fatturazione_Elettronica

    End Sub
    ''' <summary>
    ''' Forza la data minima possibile al primo gennaio 2019, 
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function GetDataMinimaPossibile() As Date
        ' CDate reads this literal with the current culture's date rules.
        Return CDate("01/01/2019")
    End Function
    ''' <summary>
    ''' Aggiunge uno o più file alla lista di quelli che dovranno essere convertiti, indipendentemente dalle impostazioni di download
    ''' </summary>
    ''' <param name="pFiles"></param>
    ''' <remarks></remarks>
    Public Sub AggiungiFilesManuale(pFiles() As String)
        ' Copies the array into a list and hands it to the list overload, so both entry points
        ' create flows in the same way.
        Dim lList As New List(Of String)
        For Each lPath As String In pFiles
            lList.Add(lPath)
        Next
        AggiungiFilesManuale(lList)
    End Sub
    ''' <summary>
    ''' Aggiunge uno o più file alla lista di quelli che dovranno essere convertiti, indipendentemente dalle impostazioni di download
    ''' </summary>
    ''' <param name="pFiles"></param>
    ''' <remarks></remarks>
    Public Sub AggiungiFilesManuale(pFiles As List(Of String))
        ' Each path becomes a new flow that knows only its working path. Because Flussi is then no
        ' longer empty, ScaricaFornitoriDisponibili skips the web download and finds these flows
        ' through the working-path lookup of GetFlussoWeb.
        For Each lFile As String In pFiles
            CType(Flussi.AggiungiNuovo, CEFATT_FlussoWeb).PercorsoLavoro = lFile
        Next
    End Sub
    ''' <summary>
    ''' Returns True only when the service allows registered documents without XML, the registration
    ''' is set, and none of its attachments has the XML attachment type. Every other path reaches
    ''' End Function and returns the default False. ElaboraStringaFatturaDisponibile uses this so
    ''' that an invoice already registered but missing its XML is still processed instead of
    ''' skipped.
    ''' </summary>
    Public Function DatoElaborabileAncheSeGiàRegistrato_VerificaRegistrazione(ByRef pRegistrazione As CRegistrazioneContabile) As Boolean
        If LinkImpostazioniServizio.DocumentiRegistratiSenzaXML Then
            If AssignedAndSet(pRegistrazione) Then
                If pRegistrazione.Allegati.TrovaIlPrimoDalValoreDelCampo("id_tipo", GetCatalogoAllegatoXML.Id) Is Nothing Then
                    'Ok, è registrata ma non ha un allegato XML
                    Return True
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' In questo caso dobbiamo creare un collegamento multiplo verso la collezione che contiene i dati del flusso di fatture, oltre alle fatture in se
    ''' </summary>
    ''' <param name="vSender"></param>
    ''' <remarks></remarks>
    Public Overrides Sub DoLoadDetails(vSender As Object)
        ' The base details are loaded first, and the flows detail is then added next to them.
        MyBase.DoLoadDetails(vSender)

        Dim Dettagli As CPerCollDetails
        Dettagli = vSender


        Dim lListaJoins As New CPerListaJoins
        Dim lDett As CPerDetails

        ' The 'Flussi' detail is registered with an empty join list under the name that the Flussi
        ' property later looks up with CaricaDalNome; renaming either side breaks that lookup.
        ' AutoCaricamento is switched off, so the collection is not loaded automatically with its
        ' parent.
        lDett = Dettagli.AggiungiDettagli(0, 0, GetType(CEFATT_FlussoWeb), lListaJoins, "Flussi")
        lDett.AutoCaricamento = False

    End Sub

    ''' <summary>
    ''' Reloads the base settings, then replaces both settings links with newly created settings
    ''' objects.
    ''' </summary>
    Public Overrides Sub RicaricaImpostazioni()
        MyBase.RicaricaImpostazioni()
        LinkImpostazioniServizio = New CFattureTelematiche_FattureElettroniche_ImpostazioniServizio
        LinkImpostazioniServizio_PC = New CFattureTelematiche_FattureElettroniche_ImpostazioniServizio_PC
    End Sub

    Public ReadOnly Property Flussi As CPerDetails 'Si riferiscono al dettaglio
        Get
            ' Resolves the detail by name on first use and keeps it in mFlussi; after that the
            ' same collection instance is returned on every read.
            If mFlussi Is Nothing Then ElencoDettagli.CaricaDalNome(mFlussi, "Flussi")
            Return mFlussi
        End Get
    End Property

    Public Function GetCatalogoAllegatoXML() As CCatalogo
        ' The catalog is looked up only while the cached entry is not set, so the search runs once
        ' per manager as long as it succeeds.
        If Not AssignedAndSet(mCatalogoAllegatoXML) Then mCatalogoAllegatoXML = MainDB.TrovaCollezioneGlobale("TipiAllegato").TrovaIlPrimoDalValoreDelCampo("Valore", "XML-FE")
        Return mCatalogoAllegatoXML
    End Function
    Public Property TmpFlussi As CPerCollection
        Get
            ' Created on the first read. The setter can swap in another collection, and
            ' Sito_ScaricaFileXML clears it before every download.
            If mTmpFlussi Is Nothing Then mTmpFlussi = New CPerCollection(GetType(CEFATT_FlussoWeb))
            Return mTmpFlussi
        End Get
        Set(value As CPerCollection)
            mTmpFlussi = value
        End Set
    End Property
    ''' <summary>
    ''' Finds a flow by its web flow id, ignoring case. The id '0' returns Nothing straight away,
    ''' and when no flow matches the function reaches its end and returns Nothing by default.
    ''' </summary>
    Private Function GetFlussoWeb(pIdFlusso As String) As CEFATT_FlussoWeb
        Dim lValoreOk As String = pIdFlusso.ToLower
        If pIdFlusso = "0" Then
            Return Nothing
        Else
            For Each lFlusso As CEFATT_FlussoWeb In Flussi
                If lFlusso.IdFlusso.ToLower = lValoreOk Then
                    Return lFlusso
                End If
            Next lFlusso
        End If
    End Function
    ''' <summary>
    ''' Returns the first flow that matches every path criterion given, ignoring case. An empty
    ''' argument acts as a wildcard, so GetFlussoWeb(, , x) matches only on the XML path, and a call
    ''' with all three arguments empty returns the first flow in Flussi.
    ''' </summary>
    Private Function GetFlussoWeb(Optional pPercorsoArchiviato As String = "", Optional pPercorsoLavoro As String = "", Optional pPercorsoXML As String = "") As CEFATT_FlussoWeb

        For Each lFlusso As CEFATT_FlussoWeb In Flussi
            If pPercorsoArchiviato = "" OrElse lFlusso.PercorsoArchiviato.ToLower = pPercorsoArchiviato.ToLower Then
                If pPercorsoLavoro = "" OrElse lFlusso.PercorsoLavoro.ToLower = pPercorsoLavoro.ToLower Then
                    If pPercorsoXML = "" OrElse lFlusso.PercorsoXMLDaLeggere.ToLower = pPercorsoXML.ToLower Then
                        Return lFlusso
                    End If
                End If
            End If
        Next lFlusso
    End Function


    Public Property LinkImpostazioniServizio As CFattureTelematiche_FattureElettroniche_ImpostazioniServizio
        Set(value As CFattureTelematiche_FattureElettroniche_ImpostazioniServizio)
            ' The setting object is kept as the linked element of the 'Id_Impostazioni_Servizio'
            ' field created in the constructor, not in a private variable.
            CType(getCampo("Id_Impostazioni_Servizio"), CPerLinkField).LinkedElement = value
        End Set
        Get
            Return CType(getCampo("Id_Impostazioni_Servizio"), CPerLinkField).LinkedElement
        End Get
    End Property

    Public Property LinkImpostazioniServizio_PC As CFattureTelematiche_FattureElettroniche_ImpostazioniServizio_PC
        Set(value As CFattureTelematiche_FattureElettroniche_ImpostazioniServizio_PC)
            ' Same pattern as LinkImpostazioniServizio, through the 'Id_Impostazioni_Servizio_PC'
            ' link field.
            CType(getCampo("Id_Impostazioni_Servizio_PC"), CPerLinkField).LinkedElement = value
        End Set
        Get
            Return CType(getCampo("Id_Impostazioni_Servizio_PC"), CPerLinkField).LinkedElement
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when the base initialisation succeeds and this computer may use the
    ''' service. In that case it queues a file chosen by hand or shows a one-time notice, then
    ''' prunes the stored 'DocumentiScaricati' parameters. When the licence is refused, the service
    ''' and workstation states are logged and False is returned; an exception is logged together
    ''' with the file name and also returns False.
    ''' </summary>
    Public Overrides Function Inizializza(Optional pVerificaServizio As Boolean = True) As Boolean
        Dim GruppoLog As String = GetRiferimentoGestore()
        ' FileDaImportare is read before MyBase.Inizializza, so the catch block can name the file
        ' being imported.
        Dim lTemp As String = FileDaImportare

        If MyBase.Inizializza(pVerificaServizio) Then
            Try
                ' The main EFATT service manager; its details are the per-building secondary
                ' services used below to decide which stored parameters are kept.
                Dim GestoreServizioPrincipale As CGestoreServizi_Principale_Condominiale = CType(MainGestoreServizi.GetServizioPrincipale("EFATT", True), CGestoreServizi_Principale_Condominiale)

                Dim lErroreVariazioniServizi As Boolean

                If pVerificaServizio Then
                    ' With service checking, the MDEFATT service is tried first and EFATT only
                    ' when that fails, so either one is enough. Without service checking, only the
                    ' workstation licence function for XML import is tested.
                    lErroreVariazioniServizi = Not MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, "MDEFATT")
                    If lErroreVariazioniServizi Then lErroreVariazioniServizi = Not MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, "EFATT", True, False)
                Else
                    lErroreVariazioniServizi = Not MainGestoreServizi.GetLicenzaGeCo.GetPostazioneAttuale.PuòUsareQuestaFunzione(0, True, "Importazione fatture XML")
                End If

                If Not lErroreVariazioniServizi Then
                    Dim Maggiorazione As String

                    Dim lLinkCondominio As CCondominio


                    ' A file chosen by hand becomes a flow at once, and the first-use notice is
                    ' not shown in that case.
                    If FileDaImportare <> "" Then
                        'Forza considerazione file manuale
                        CType(Flussi.AggiungiNuovo, CEFATT_FlussoWeb).PercorsoLavoro = FileDaImportare
                    Else

                        If MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, "EFATT") Then
                            Dim lPar As CParametroSistema
                            ' A local parameter marks whether this computer has already shown the
                            ' notice. After the message the parameter is set to True and
                            ' persisted.
                            lPar = MainInstaller.GetParametroLocale("E-Fatt", "AvvisoOttimizzazione")
                            If Not AssignedAndSet(lPar) Then
                                MSMsgBox("E' il primo utilizzo su questo computer delle ""Fatture Elettroniche"" dopo l'installazione dell'ultimo aggiornamento." & vbCrLf & vbCrLf &
                                         "Il programma, durante il primo scaricamento delle fatture dallo SDI (se il servizio è attivo) potrebbe eseguire il controllo di tutte le fatture elettroniche ricevute fino ad oggi" & vbCrLf & vbCrLf &
                                         "Potrebbero essere necessari" & " alcuni minuti ma, dopo aver effettuato questa operazione, le successive verifiche sull'arrivo di nuovi documenti da scaricare saranno più veloci." & vbCrLf & vbCrLf &
                                         "Premere OK per continuare.", Nothing, MsgBoxStyle.Information)
                                lPar.ValoreBooleano = True
                                lPar.Persisti()

                            End If
                        End If
                    End If


                    If MainGestoreServizi.PuòUsareServizioSuQuestaPostazione(False, "EFATT") Then


                        'Controllo se tutti i macchinari possono ricevere fatture
                        'Mi servono anche quelli degli amministratori appartenenti a aziende clienti dello studio

                        Dim lListaSDI As String = ""

                        ' Builds an OR list of LIKE conditions, one for the tax code and one for
                        ' the VAT number of every usable building. For example, a building with
                        ' tax code ABC gives a condition where the lower-cased valore_stringa is
                        ' Like '%abc%': LCase lowers the quoted literal so that it matches the
                        ' column lowered by SqlLower.
                        For Each lSecondario As CGestoreServizi_Secondario_Condominiale In GestoreServizioPrincipale.Dettagli
                            'tutti i condomini dello studio che per questo servizio sono abilitati, e appartengono a aziende clienti dello studio
                            If lSecondario.IsUsabile Then
                                lLinkCondominio = lSecondario.LinkCondominio


                                If AssignedAndSet(lLinkCondominio) Then
                                    If lLinkCondominio.CodiceFiscale <> "" Then
                                        lListaSDI = Txt_ConcatenaStringa(lListaSDI, "(" & MainDB.SqlLower & " (parametri.valore_stringa) Like " & LCase(MainDB.SqlString("%" & lLinkCondominio.CodiceFiscale & "%")) & ")", " Or ")
                                    End If
                                    If lLinkCondominio.PartitaIVA <> "" Then
                                        lListaSDI = Txt_ConcatenaStringa(lListaSDI, "(" & MainDB.SqlLower & " (parametri.valore_stringa) Like " & LCase(MainDB.SqlString("%" & lLinkCondominio.PartitaIVA & "%")) & ")", " Or ")
                                    End If
                                End If
                            End If
                        Next lSecondario

                        ' Runs only when at least one condition exists, so nothing is deleted when
                        ' no usable building has a tax code or VAT number.
                        If lListaSDI <> "" Then
                            'Cancella tutte le fatture che non sono visibili da questa postazione.
                            Maggiorazione = "Delete "
                            Maggiorazione += " From parametri"
                            ' Only rows of this partner in group EFATT, subgroup
                            ' DocumentiScaricati, are touched. The LIKE conditions search the raw
                            ' server row stored in valore_stringa.
                            Maggiorazione += " Where (parametri.valore_numerico = " & CInt(Partner) & ")"
                            Maggiorazione += " and (parametri.Gruppo = " & MainDB.SqlString("EFATT") & ")"
                            Maggiorazione += " and (parametri.Sotto_Gruppo = " & MainDB.SqlString("DocumentiScaricati") & ")"
                            Maggiorazione += " and not (" & lListaSDI & ")"

                            ' A failed statement is not reported. In a debug session execution
                            ' pauses here; otherwise initialisation carries on.
                            If MainDB.EseguiSql(Maggiorazione) <> ErroreDB.NessunErrore Then
                                If MainController.IsDebugging Then
                                    Stop
                                End If
                            End If
                        End If


                        ' Second cleanup: deletes this partner's downloaded-document parameters
                        ' whose descrizione equals the id_web of an invoice already stored for the
                        ' same partner. Sito_ScaricaFileXML compares that same descrizione against
                        ' web ids, so once a document has become an invoice it is no longer
                        ' re-examined.
                        Maggiorazione = "Delete From Parametri Where Id In "
                        Maggiorazione += "(Select parametri.id"
                        Maggiorazione += " From parametri,"
                        Maggiorazione += " Fatture"
                        Maggiorazione += " Where (Fatture.id_web = parametri.descrizione)"
                        Maggiorazione += " And (fatture.gestore = " & CInt(Partner) & ")"
                        Maggiorazione += " And (parametri.valore_numerico = " & CInt(Partner) & ")"
                        Maggiorazione += " and (parametri.Gruppo = " & MainDB.SqlString("EFATT") & ")"
                        Maggiorazione += " and (parametri.Sotto_Gruppo = " & MainDB.SqlString("DocumentiScaricati") & ")"
                        Maggiorazione += ")"

                        If MainDB.EseguiSql(Maggiorazione) <> ErroreDB.NessunErrore Then
                            If MainController.IsDebugging Then
                                Stop
                            End If
                        End If


                    End If

                    ' Returned whether or not the cleanup statements succeeded.
                    Return True
                Else


                    ' Licence refused: the state of the main service and of the current
                    ' workstation is logged, and the method falls through to return False.
                    LOG.Add(MainGestoreServizi.MostraLogStatoServizi_CreaMessaggioStato(GestoreServizioPrincipale, GruppoLog))
                    Dim lLinkPostazione As CGestoreServizi_LicenzaGeCo_Postazione = MainGestoreServizi.GetLicenzaGeCo.GetPostazioneAttuale()
                    LOG.Add(MainGestoreServizi.MostraLogStatoServizi_CreaMessaggioStato(lLinkPostazione, GruppoLog))

                End If
            Catch ex As Exception
                LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Importazione fatture da " & lTemp, GruppoLog))
                LOG.Add(New CMessaggio(Nothing, " - " & ex.Message, GruppoLog))
            End Try
        End If

        Return False
    End Function

    ''' <summary>
    ''' Fills the company name, surname and first name from a party node. It reads
    ''' DatiAnagrafici/Anagrafica when present and otherwise looks directly under the node it was
    ''' given, so an already-descended node also works. When there is no company name, surname and
    ''' first name are joined into it. A Nothing node leaves all ByRef arguments as they were.
    ''' </summary>
    Public Sub XML_CedentePrestatore_GetRagioneSocialeCognomeNome(pNodoCedentePrestatore As Xml.XmlNode, ByRef pRagioneSociale As String, ByRef pCognome As String, ByRef pNome As String)

        Dim lNodo As Xml.XmlNode
        Dim lNodoAnagrafica As Xml.XmlNode
        If Not pNodoCedentePrestatore Is Nothing Then
            lNodo = pNodoCedentePrestatore.SelectSingleNode("DatiAnagrafici")
            If lNodo Is Nothing Then lNodo = pNodoCedentePrestatore
            If Not lNodo Is Nothing Then
                lNodoAnagrafica = lNodo.SelectSingleNode("Anagrafica")
                If lNodoAnagrafica Is Nothing Then lNodoAnagrafica = lNodo

                pRagioneSociale = XML_InnerText(lNodoAnagrafica, "Denominazione")
                pCognome = XML_InnerText(lNodoAnagrafica, "Cognome")
                pNome = XML_InnerText(lNodoAnagrafica, "Nome")

                If pRagioneSociale = "" Then
                    pRagioneSociale = Txt_ConcatenaStringa(pCognome, pNome)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the VAT code and country code from IdFiscaleIVA and the tax code from the party node,
    ''' with the same DatiAnagrafici fallback as the name reader. The ByRef order is VAT first, then
    ''' tax code, then the optional country code. A Nothing node leaves the arguments as they were.
    ''' </summary>
    Public Sub XML_CedentePrestatore_GetCFPIVA(pNodoCedentePrestatore As Xml.XmlNode, ByRef pPIVA As String, ByRef pCF As String, Optional ByRef pSiglaStato As String = "")
        If Not pNodoCedentePrestatore Is Nothing Then
            Dim pNodoIVA As Xml.XmlNode
            Dim lNodo As Xml.XmlNode
            lNodo = pNodoCedentePrestatore.SelectSingleNode("DatiAnagrafici")

            If lNodo Is Nothing Then lNodo = pNodoCedentePrestatore
            If Not lNodo Is Nothing Then

                pNodoIVA = lNodo.SelectSingleNode("IdFiscaleIVA")

                pPIVA = XML_InnerText(pNodoIVA, "IdCodice")
                pSiglaStato = XML_InnerText(pNodoIVA, "IdPaese")
                pCF = XML_InnerText(lNodo, "CodiceFiscale")


            End If


        End If
    End Sub

    ''' <summary>
    ''' Builds one invoice object from a FatturaElettronicaBody plus the header's supplier and
    ''' customer nodes. It reads identity and type, the customer's tax code and name, details and
    ''' totals, withholding and pension-fund data and the VAT summary, then flow codes, state
    ''' filters, payments, attachments and flow-specific details. It returns Nothing when the type
    ''' is unknown, when the invoice is hidden as registered or ignored, when the administrator
    ''' check fails, or on any exception.
    ''' </summary>
    Public Function CreaFatturaElettronicaDaXML(ByRef pFornitore As CFattureTelematiche_Fornitore, ByRef pNodoFatturaBody As Xml.XmlNode, ByRef pNodoCedentePrestatore As Xml.XmlNode, ByRef pNodoCessionarioCommittente As Xml.XmlNode, pGruppoLog As String, pPercorsoFileXml As String) As CFattureTelematiche_FatturazioneElettronica_Fattura
        Dim lRet As New CFattureTelematiche_FatturazioneElettronica_Fattura

        Dim i As Integer
        Dim lNome As String = pGruppoLog
        Dim lMsg As CMessaggio = Nothing
        Dim lRiferimento As String

        If Not pNodoFatturaBody Is Nothing Then
            Try
                Dim lInclusa As Boolean
                Dim lRitenuta As Xml.XmlNode
                Dim lNodoTipoDocumento As String

                Dim lPDFNome As String
                Dim lPercorsoTempPDF As String
                ' True when the shared folder can be used; attachments are built only in that
                ' case.
                lInclusa = VerificaCartellaCondivisa(False)

                lPercorsoTempPDF = ""

                ' Attachments extracted from the XML are written to the working folder only when
                ' PDF import is on; otherwise the path prefix stays empty.
                If LinkImpostazioniGlobali.ImportaPDF Then
                    lPercorsoTempPDF = GetCartellaLavoro & "\"
                End If

                ' Debug-only pauses; they do not change the result.
                If MainController.IsDebugging Then
                    If Not TypeOf Me Is CFattureTelematiche_FatturazioneElettronica Then
                        Stop
                    End If
                    If lRet.NumeroDocumento = "458" Then
                        Stop
                    End If
                End If

                lRet.LinkGestore = Me
                lRet.XML = pNodoFatturaBody

                lRet.PercorsoXML = pPercorsoFileXml
                lRet.LinkFornitore = pFornitore
                lRet.IdentificatoreFornitore = pFornitore.Identificatore


                ' The fiscal regime is read from the supplier's DatiAnagrafici, or directly under
                ' the supplier node when that child is missing, and is mapped to the
                ' 'RegimeFiscale' catalog by value.
                Dim lDatiAnagrafici As Xml.XmlNode = pNodoCedentePrestatore.SelectSingleNode("DatiAnagrafici")
                If lDatiAnagrafici Is Nothing Then lDatiAnagrafici = pNodoCedentePrestatore

                lRet.LinkRegimeFiscale = MainDB.TrovaCollezioneGlobale("RegimeFiscale").TrovaIlPrimoDalValoreDelCampo("Valore", XML_InnerText(lDatiAnagrafici, "RegimeFiscale"))

                '*****************************************

                Dim lDatiGenerali As Xml.XmlNode
                Dim lDatiGeneraliDocumento As Xml.XmlNode
                lDatiGenerali = pNodoFatturaBody.SelectSingleNode("DatiGenerali")
                lDatiGeneraliDocumento = lDatiGenerali.SelectSingleNode("DatiGeneraliDocumento")


                ' TipoDocumento, Data and Numero are read without null checks. A body missing any
                ' of them throws, and the catch block turns the result into Nothing.
                lNodoTipoDocumento = lDatiGeneraliDocumento.SelectSingleNode("TipoDocumento").InnerText
                ' Maps the XML type code to the document-type catalog entry.
                lRet.LinkTipoDocumento = GetCatalogoTipoDocumento(lNodoTipoDocumento, i)

                lRet.DataDocumento = lDatiGeneraliDocumento.SelectSingleNode("Data").InnerText
                lRet.NumeroDocumento = lDatiGeneraliDocumento.SelectSingleNode("Numero").InnerText


                lRiferimento = "n. " & lRet.NumeroDocumento & " del " & FormattaData(lRet.DataDocumento, eTipoFormatoData.eFTD_ItalianoCorto) & " - " & lRet.LinkFornitore.RagioneSociale

                ' Unknown type: two log lines are written, and Exit Function returns the
                ' function's own return variable. That variable has not been assigned yet, so the
                ' caller gets Nothing.
                If Not AssignedAndSet(lRet.LinkTipoDocumento) Then
                    lMsg = New CMessaggio(My.Resources.Lvw_Errore16, lRiferimento, lNome)
                    LOG.Add(lMsg)
                    lMsg = New CMessaggio(Nothing, " - tipo documento non riconosciuto (" & lNodoTipoDocumento.ToUpper & ")", lNome)
                    LOG.Add(lMsg)
                    Exit Function
                End If

                ' The invoice identifier is the short type description, the number and the date
                ' joined by underscores. For example, short description FT and number 12 give
                ' 'FT_12_' followed by CStr of the document date, so the date part follows the
                ' current culture.
                lNodoTipoDocumento = lRet.LinkTipoDocumento.DescrizioneBreve

                lNodoTipoDocumento &= "_" & lRet.NumeroDocumento
                lNodoTipoDocumento &= "_" & CStr(lRet.DataDocumento)

                lRet.IdentificatoreFattura = lNodoTipoDocumento

                ''''''''''''''''' Recupero idWeb

                Dim lFlusso As CEFATT_FlussoWeb
                Dim lWeb As CEFATT_FatturaWeb

                ' Links the web invoice record: it finds the flow whose XML path is this file and
                ' asks it for the matching number, date and type. When there is no flow or no
                ' match, LinkFatturaWeb stays unset.
                lFlusso = GetFlussoWeb(, , lRet.PercorsoXML)
                If Not lFlusso Is Nothing Then
                    lWeb = lFlusso.GetDatoFatturaWeb(lRet.NumeroDocumento, lRet.DataDocumento, lRet.LinkTipoDocumento)
                    If Not lWeb Is Nothing Then
                        lRet.LinkFatturaWeb = lWeb
                    End If
                End If


                '*****************************************
                Dim lDatiCessionarioCommittente As Xml.XmlNode = pNodoCessionarioCommittente
                Dim lNodo As Xml.XmlNode

                'Identificativo fiscale del condominio (IVA o CF)
                lNodo = lDatiCessionarioCommittente.SelectSingleNode("DatiAnagrafici/CodiceFiscale")
                If Not lNodo Is Nothing Then
                    lRet.CodiceFiscaleCondominio = lNodo.InnerText
                Else
                    lNodo = lDatiCessionarioCommittente.SelectSingleNode("IdentificativiFiscali")
                    If Not lNodo Is Nothing Then
                        lRet.CodiceFiscaleCondominio = XML_InnerText(lNodo, "CodiceFiscale")
                    End If
                End If
                If lRet.CodiceFiscaleCondominio = "" Then
                    'Cerco la partita iva al posto del codice fiscale
                    lNodo = lDatiCessionarioCommittente.SelectSingleNode("DatiAnagrafici/IdFiscaleIVA")
                    If Not lNodo Is Nothing Then
                        lRet.CodiceFiscaleCondominio = lNodo.SelectSingleNode("IdCodice").InnerText
                    Else
                        lNodo = lDatiCessionarioCommittente.SelectSingleNode("IdentificativiFiscali/IdFiscaleIVA")
                        If Not lNodo Is Nothing Then
                            lRet.CodiceFiscaleCondominio = XML_InnerText(lNodo, "IdCodice")
                        End If
                    End If
                End If

                'nome committente

                lDatiAnagrafici = pNodoCessionarioCommittente.SelectSingleNode("DatiAnagrafici/Anagrafica")
                If Not lDatiAnagrafici Is Nothing Then
                    lRet.NomeCondominio = pNodoCessionarioCommittente.SelectSingleNode("DatiAnagrafici/Anagrafica").InnerText
                Else
                    lDatiAnagrafici = pNodoCessionarioCommittente.SelectSingleNode("AltriDatiIdentificativi")
                    If Not lDatiAnagrafici Is Nothing Then
                        lRet.NomeCondominio = XML_InnerText(lDatiAnagrafici, "Denominazione")
                        If lRet.NomeCondominio = "" Then
                            lRet.NomeCondominio = Txt_ConcatenaStringa(XML_InnerText(lDatiAnagrafici, "Cognome"), XML_InnerText(lDatiAnagrafici, "Nome"))
                        End If

                    End If
                End If
                If MainController.IsDebugging Then
                    If lRet.NomeCondominio.ToLower.Contains("esempio") Then
                        Stop
                    End If
                End If


                ' Distinct detail descriptions; they become the invoice description when no
                ' causale is used.
                Dim lDescrizioniDettaglioOrdinario As New List(Of String)

                lRet.ImportoImponibile = 0
                lRet.ImportoNonImponibile = 0
                lRet.ImportoNonSoggettoRA_MaSoggettoIVA = 0 'Viene valorizzato alla fine

                ' When DettaglioLinee lines exist, each line becomes an ordinary detail. Otherwise
                ' each DatiBeniServizi block is read as a simplified-invoice detail.
                Dim lDettaglioLinee As Xml.XmlNodeList = pNodoFatturaBody.SelectNodes("DatiBeniServizi/DettaglioLinee")
                If lDettaglioLinee.Count > 0 Then
                    'Dettagli ordinari

                    For Each lDatiBeniServizi As Xml.XmlNode In lDettaglioLinee
                        'Righe fattura : sono sottodivisi in righe singole dove vengono definiti i vari dettagli (più servizi)

                        lRet.Dettagli.AggiungiNuovo(lRet.CreaDettaglioOrdinario(lDatiBeniServizi))

                    Next lDatiBeniServizi


                Else
                    'Dettaglio semplificato
                    For Each lDatiBeniServizi As Xml.XmlNode In pNodoFatturaBody.SelectNodes("DatiBeniServizi")
                        lRet.Dettagli.AggiungiNuovo(lRet.CreaDettaglioSemplificato(lDatiBeniServizi))

                    Next lDatiBeniServizi

                End If

                Dim lDett As CFattureTelematiche_Dettaglio
                ' Splits the detail amounts into taxable and non-taxable totals by each detail's
                ' exemption nature. Each description is recorded once, with line feeds turned into
                ' spaces, so the same text on several lines is not repeated.
                For Each lDett In lRet.Dettagli
                    If FISCALI_IsNaturaEsenzione_Imponibile(lDett.LinkNaturaEsenzioneIVA) Then
                        lRet.ImportoImponibile += lDett.Importo
                    Else
                        lRet.ImportoNonImponibile += lDett.Importo
                    End If
                    If lDett.Descrizione <> "" Then
                        lNodoTipoDocumento = lDett.Descrizione.Replace(vbLf, " ")
                        If Not lDescrizioniDettaglioOrdinario.Contains(lNodoTipoDocumento) Then
                            lDescrizioniDettaglioOrdinario.Add(lNodoTipoDocumento)
                        End If
                    End If
                Next lDett

                'Aggiunge il numero del documento come dettaglio


                For Each lDatiContratto As Xml.XmlNode In lDatiGenerali.SelectNodes("DatiContratto")
                    ' One 'IDCONT' flow code is added per DatiContratto, carrying its IdDocumento.
                    ' The causale below is stored as 'CAUSDOC' even when it is empty.
                    lRet.AggiungiCodiceFlusso(MainDB.TrovaCollezioneGlobale("TipoCodiceFlussoFattureTelematiche").TrovaIlPrimoDalValoreDelCampo("Valore", "IDCONT"), XML_InnerText(lDatiContratto, "IdDocumento"))
                Next lDatiContratto

                lNodoTipoDocumento = XML_InnerText(lDatiGeneraliDocumento, "Causale")
                lRet.AggiungiCodiceFlusso(MainDB.TrovaCollezioneGlobale("TipoCodiceFlussoFattureTelematiche").TrovaIlPrimoDalValoreDelCampo("Valore", "CAUSDOC"), lNodoTipoDocumento)
                ' The causale replaces the description only when the service setting asks for it.
                ' Otherwise, or when there is no causale, the distinct detail descriptions joined
                ' by CRLF are used.
                If lNodoTipoDocumento <> "" AndAlso LinkImpostazioniServizio.DescrizioneDaCausale Then
                    lNodoTipoDocumento = lNodoTipoDocumento.Replace(vbLf, " ")
                    lRet.Descrizione = lNodoTipoDocumento
                End If
                If lRet.Descrizione = "" Then
                    lRet.Descrizione = ListOf_CreaStringaSeparata(lDescrizioniDettaglioOrdinario, vbCrLf)

                End If

                ' -1 means no value yet. Each DatiRitenuta adds its amount; the rate is kept while
                ' all blocks agree and drops to 0 on the first disagreement, so rates 20 and 20
                ' give 20, while 20 and 4 give 0. The payment reason works the same way but resets
                ' to empty; since an empty value is taken as a fresh start, reasons A, B, B end as
                ' B.
                Dim lPercentualeRitenutaAcconto As Decimal = -1
                Dim lCausalePagamentoRitenuta As String = ""

                For Each lDatiRitenuta As Xml.XmlNode In lDatiGeneraliDocumento.SelectNodes("DatiRitenuta")
                    lRitenuta = lDatiRitenuta
                    lRet.ImportoRitenutaAcconto += CSV_LeggiCampoNumericoConPuntoDecimale(XML_InnerText(lRitenuta, "ImportoRitenuta"))
                    lNodoTipoDocumento = CSV_LeggiCampoNumericoConPuntoDecimale(XML_InnerText(lRitenuta, "AliquotaRitenuta"))
                    If lPercentualeRitenutaAcconto = -1 Then
                        lPercentualeRitenutaAcconto = lNodoTipoDocumento
                    Else
                        If CType(lPercentualeRitenutaAcconto, Double) <> CType(lNodoTipoDocumento, Double) Then
                            'Non posso decidere
                            lPercentualeRitenutaAcconto = 0
                        End If
                    End If
                    lNodoTipoDocumento = XML_InnerText(lRitenuta, "CausalePagamento")
                    If lCausalePagamentoRitenuta = "" Then
                        lCausalePagamentoRitenuta = lNodoTipoDocumento
                    Else
                        If lCausalePagamentoRitenuta <> lNodoTipoDocumento Then
                            lCausalePagamentoRitenuta = ""
                        End If

                    End If

                Next lDatiRitenuta

                lRet.CausalePagamentoRA = lCausalePagamentoRitenuta
                ' With no DatiRitenuta at all, the -1 marker becomes 0.
                lRet.PercentualeRitenutaAcconto = IIf(lPercentualeRitenutaAcconto = -1, 0, lPercentualeRitenutaAcconto)

                ' With a single detail, a non-zero withholding marks that detail as subject to it.
                ' With several details, none is marked here.
                If lRet.Dettagli.Count = 1 Then
                    If lRet.ImportoRitenutaAcconto <> 0 Then

                        CType(lRet.Dettagli.Item(0), CFattureTelematiche_Dettaglio).SoggettoRitenuta = True
                    End If
                End If

                ' Computed after the details and the withholding are set, replacing the zero
                ' assigned at the start.
                lRet.AssegnaImportoNonSoggettoRA_MaSoggettoIVA()

                ' Pension-fund blocks follow the same -1 agreement rule. Amounts are summed; the
                ' rate and the fund type come from the first block and are reset to 0 and Nothing
                ' when a later block has a different rate. Only the rate is compared, not the
                ' type.
                Dim lPercentualeRitenutaPrevidenziale As Decimal = -1
                Dim lNodoTipoRitenutaPrevidenziale As CCatalogo

                lNodoTipoRitenutaPrevidenziale = Nothing
                For Each lDatiCassaPrevidenziale As Xml.XmlNode In lDatiGeneraliDocumento.SelectNodes("DatiCassaPrevidenziale")
                    lRitenuta = lDatiCassaPrevidenziale
                    lRet.ImportoRitenutaPrevidenziale += CSV_LeggiCampoNumericoConPuntoDecimale(XML_InnerText(lRitenuta, "ImportoContributoCassa"))

                    lNodoTipoDocumento = CSV_LeggiCampoNumericoConPuntoDecimale(XML_InnerText(lRitenuta, "AlCassa"))
                    If lPercentualeRitenutaPrevidenziale = -1 Then

                        lPercentualeRitenutaPrevidenziale = lNodoTipoDocumento
                        lNodoTipoRitenutaPrevidenziale = MainDB.TrovaCollezioneGlobale("TipoCassaPrevidenziale").TrovaIlPrimoDalValoreDelCampo("Valore", XML_InnerText(lRitenuta, "TipoCassa"))

                    Else
                        If CType(lPercentualeRitenutaPrevidenziale, Double) <> CType(lNodoTipoDocumento, Double) Then
                            'Non posso decidere sulla percentuale
                            lPercentualeRitenutaPrevidenziale = 0
                            lNodoTipoRitenutaPrevidenziale = Nothing
                        End If
                    End If
                Next

                lRet.PercentualeRitenutaPrevidenziale = IIf(lPercentualeRitenutaPrevidenziale = -1, 0, lPercentualeRitenutaPrevidenziale)
                lRet.LinkTipoCassaPrevidenziale = lNodoTipoRitenutaPrevidenziale


                ' VAT summary: every Arrotondamento is added to the taxable total. Only blocks
                ' with a non-zero rate contribute their Imposta and rate; empty, '0', '0.00' and
                ' '0,00' are skipped. The rate is stored as a fraction, so 22 becomes 0.22, and
                ' two different rates give 0.
                Dim lPercentualeIva As Decimal = -1

                Dim lIVA As Decimal = 0

                'Riepilogo iva
                For Each lDatiRiepilogoIVA As Xml.XmlNode In pNodoFatturaBody.SelectNodes("DatiBeniServizi/DatiRiepilogo")
                    lIVA = CSV_LeggiCampoNumericoConPuntoDecimale(XML_InnerText(lDatiRiepilogoIVA, "Arrotondamento"))
                    If lIVA <> 0 Then
                        lRet.ImportoImponibile += lIVA
                    End If

                    lNodoTipoDocumento = XML_InnerText(lDatiRiepilogoIVA, "AliquotaIVA")
                    If lNodoTipoDocumento <> "" AndAlso lNodoTipoDocumento <> "0" AndAlso lNodoTipoDocumento <> "0.00" AndAlso lNodoTipoDocumento <> "0,00" Then
                        If lPercentualeIva = -1 Then
                            lPercentualeIva = CSV_LeggiCampoNumericoConPuntoDecimale(lNodoTipoDocumento) / 100
                        Else
                            If CType(lPercentualeIva, Double) <> CSV_LeggiCampoNumericoConPuntoDecimale(lNodoTipoDocumento) / 100 Then
                                'Non posso decidere sulla percentuale
                                lPercentualeIva = 0
                            End If
                        End If
                        lRet.ImportoIva += CSV_LeggiCampoNumericoConPuntoDecimale(XML_InnerText(lDatiRiepilogoIVA, "Imposta"))
                    End If
                Next lDatiRiepilogoIVA
                lRet.PercentualeIVA = IIf(lPercentualeIva = -1, 0, lPercentualeIva)

                ''''''''''''''''''''''''''''''''''
                lRet.ImportoTotale = lRet.ImportoImponibile + lRet.ImportoNonImponibile + lRet.ImportoIva + lRet.ImportoRitenutaPrevidenziale

                ' The total is taxable plus non-taxable plus VAT plus pension fund, and the net
                ' amount subtracts the withholding. For example, 100 + 0 + 22 + 4 = 126, and a
                ' withholding of 20 gives a net of 106.
                lRet.ImportoNetto = lRet.ImportoTotale - lRet.ImportoRitenutaAcconto

                '****************************
                '*********** - Gestione speciale per CAF
                If MainInstaller.AnagraficaStudio.IsArchivioCAF() Then

                    ' For a CAF archive, every flow code collected so far, IDCONT and CAUSDOC
                    ' included, is dropped and replaced by a single 'RIFAMM' code with the value
                    ' 'CAF'.
                    lRet.CodiciFlussoDisponibili.Clear()
                    lRet.AggiungiCodiceFlusso(MainDB.TrovaCollezioneGlobale("TipoCodiceFlussoFattureTelematiche").TrovaIlPrimoDalValoreDelCampo("Valore", "RIFAMM"), "CAF")

                Else
                    'Si assegna la descrizione del dettaglio (limitata a 40 caratteri), usiamo la stessa estrazione che si fa nella registrazione per associarlo
                    Dim lCatTipoFlusso As CCatalogo = MainDB.TrovaCollezioneGlobale("TipoCodiceFlussoFattureTelematiche").TrovaIlPrimoDalValoreDelCampo("Valore", "DESC")

                    ' Outside CAF archives, each detail adds its description truncated to
                    ' cLunghezzaPerRicercaRegolaDaDescrizione as a 'DESC' code, skipping
                    ' duplicates. Two details whose first 40 characters are equal therefore add
                    ' one code.
                    For Each lDettaglio As CFattureTelematiche_Dettaglio In lRet.Dettagli
                        lNodoTipoDocumento = Txt_Tronca(lDettaglio.Descrizione, cLunghezzaPerRicercaRegolaDaDescrizione)
                        If lRet.EsisteCodiceFlusso(lCatTipoFlusso, lNodoTipoDocumento) Is Nothing Then
                            lRet.AggiungiCodiceFlusso(lCatTipoFlusso, lNodoTipoDocumento)
                        End If
                    Next lDettaglio
                End If

                ' Sets the invoice state, which the filters below read (already registered,
                ' building not found and others).
                AssegnaStatoFattura(lRet, lNome)

                Dim lTrovato As Boolean
                'Fatture Già Registrate - per verificare se è già allegato è necessario cercare la fattura sul database

                Dim lErr As CEccezione

                lErr = Nothing
                ' The invoice is dropped as registered only when hiding is on, its state is
                ' already-registered, and it is not still workable. Its linked accounting invoice
                ' is then added once to FattureGiàRegistrate, and the result becomes Nothing.
                lTrovato = LinkImpostazioniGlobali.NascondiContabilizzate AndAlso lRet.Stato = eFattureTelematiche_Stato.FatturaGiàRegistrata
                If lTrovato AndAlso lRet.DatoElaborabileAncheSeGiàRegistrato Then lTrovato = False


                If lTrovato Then
                    'Ok, è già stata contabilizzata.
                    If AssignedAndSet(lRet.LinkFatturaRendiconto) Then
                        If FattureGiàRegistrate.TrovaIlPrimoDalValoreDelCampo("id", lRet.LinkFatturaRendiconto.Id) Is Nothing Then
                            FattureGiàRegistrate.AggiungiNuovo(lRet.LinkFatturaRendiconto)

                        End If

                    End If
                    lRet = Nothing


                Else
                    'Le fatture ignorate hanno la precedenza su quelle già contabilizzate
                    lErr = EsisteEccezioneIgnoraDocumento(lRet)
                    If AssignedAndSet(lErr) AndAlso Not LinkImpostazioniGlobali.NascondiContabilizzate _
                        AndAlso lRet.Stato <> eFattureTelematiche_Stato.CondominioNonTrovato Then
                        'Voleva che le fatture ignorate fossero anche contabilizzate
                        lRet.Stato = eFattureTelematiche_Stato.FatturaIgnorata
                        lErr = Nothing
                    End If

                    If AssignedAndSet(lErr) Then
                        'Ok, è stata ignorata.
                        If LinkImpostazioniGlobali.NascondiContabilizzate _
                            AndAlso FattureIgnorate.TrovaIlPrimoDalValoreDelCampo("id", lErr.Id) Is Nothing Then
                            FattureIgnorate.AggiungiNuovo(lErr)

                        End If
                        lRet = Nothing
                    Else
                        ' A False from VerificaAmministratore drops the invoice.
                        If VerificaAmministratore(lRet) Then

                            ' Credit notes with a positive total are made negative: Moltiplicatore
                            ' becomes -1 and every amount, detail amounts included, changes sign,
                            ' so a total of 50 becomes -50. Credit notes whose total is already
                            ' zero or negative keep their sign and a multiplier of 1.
                            If FATTURA_IsNotaCredito(lRet.LinkTipoDocumento) Then
                                If lRet.ImportoTotale > 0 Then 'Quelle con importo normale restano con il tipo originale
                                    lRet.Moltiplicatore = -1
                                    lRet.ImportoImponibile = -lRet.ImportoImponibile
                                    lRet.ImportoIva = -lRet.ImportoIva
                                    lRet.ImportoNonImponibile = -lRet.ImportoNonImponibile
                                    lRet.ImportoRitenutaAcconto = -lRet.ImportoRitenutaAcconto
                                    lRet.ImportoRitenutaPrevidenziale = -lRet.ImportoRitenutaPrevidenziale
                                    lRet.ImportoTotale = -lRet.ImportoTotale
                                    lRet.ImportoNetto = -lRet.ImportoNetto
                                    lRet.ImportoNonSoggettoRA_MaSoggettoIVA = -lRet.ImportoNonSoggettoRA_MaSoggettoIVA


                                    For Each lDett In lRet.Dettagli
                                        lDett.Importo = -lDett.Importo
                                    Next lDett
                                End If
                            End If
                        Else
                            lRet = Nothing
                        End If
                    End If


                End If


                ' Everything below runs only for invoices that passed the filters.
                If lRet IsNot Nothing Then

                    '*********** Scarico le condizioni di pagamento

                    Dim lDatiPagamento As Xml.XmlNode = pNodoFatturaBody.SelectSingleNode("DatiPagamento")
                    Dim lPagamentoTelematico As CFattureTelematiche_Pagamento
                    If Not lDatiPagamento Is Nothing Then
                        ' Each DettaglioPagamento adds its cleaned IBAN once and adds its amount
                        ' times Moltiplicatore, so credit-note payments come out negative. A
                        ' payment object is created only for the modes that IsPagamentoDaCreare
                        ' accepts.
                        For Each lDettaglioPagamento As Xml.XmlNode In lDatiPagamento.SelectNodes("DettaglioPagamento")
                            lNodoTipoDocumento = XML_InnerText(lDettaglioPagamento, "IBAN")
                            If lNodoTipoDocumento <> "" Then
                                If Not lRet.IBAN_In_XML.Contains(IBAN_GetPulito(lNodoTipoDocumento)) Then
                                    lRet.IBAN_In_XML.Add(IBAN_GetPulito(lNodoTipoDocumento))
                                End If
                            End If

                            lRet.ImportoPagatoDaXML += CSV_LeggiCampoNumericoConPuntoDecimale(XML_InnerText(lDettaglioPagamento, "ImportoPagamento")) * lRet.Moltiplicatore

                            If lRet.IsPagamentoDaCreare(XML_InnerText(lDettaglioPagamento, "ModalitaPagamento")) Then
                                lPagamentoTelematico = lRet.CreaPagamentoTelematico(lDettaglioPagamento)
                                If Not lPagamentoTelematico Is Nothing Then
                                    lRet.Pagamenti.AggiungiNuovo(lPagamentoTelematico)

                                End If
                            End If
                        Next
                    End If

                    '#############################################

                    '**** Allegato xml

                    If lInclusa AndAlso lRet.DatoElaborabile AndAlso LinkImpostazioniGlobali.ImportaPDF Then
                        ' Attachments are built only when the shared folder is available, the
                        ' invoice is workable and PDF import is on. The XML attachment comes first
                        ' and points to the signed '.p7m' next to the XML when that file exists,
                        ' otherwise to the XML itself.
                        Dim lNNodoAllegato As Integer
                        Dim lAllegato As CFattureTelematiche_Allegato
                        Dim lPercorsoDaAllegare As String

                        lNNodoAllegato = 0
                        lPDFNome = FILE_GetNomeSenzaEstensione(pPercorsoFileXml, False)

                        lPercorsoDaAllegare = lRet.PercorsoXML & ".p7m"
                        If Not My.Computer.FileSystem.FileExists(lPercorsoDaAllegare) Then
                            lPercorsoDaAllegare = lRet.PercorsoXML
                        End If

                        lRet.Allegati.AggiungiNuovo(lRet.CreaAllegato(lPercorsoDaAllegare, lRet.DataDocumento, "File XML", GetCatalogoAllegatoXML, LinkImpostazioniServizio.NonInviareXMLSulSito))

                        Dim lNodeListAllegati As Xml.XmlNodeList = pNodoFatturaBody.SelectNodes("Allegati")
                        ' Without Allegati nodes a courtesy PDF may be produced; when the nodes
                        ' exist, each embedded attachment is extracted instead.
                        If lNodeListAllegati.Count = 0 Then

                            If LinkImpostazioniServizio.CreaPDFCortesia Then
                                Dim lPdfOk As Boolean = False
                                Dim lPdfArchiviato As String = ""
                                Dim lPdfCreato As Boolean = False
                                Dim lPercorsoDestinazionePdfCortesia As String
                                ' The courtesy PDF goes to the working folder under a name built
                                ' from the XML file name. Its archived copy belongs in the
                                ' supplier's folder for the document year.
                                lPercorsoDestinazionePdfCortesia = lRet.GetPercorsoAllegato(lPercorsoTempPDF, 0, lPDFNome, "Cortesia.pdf")

                                Dim lPercorsoArchiviato As String = GetCartellaArchiviazioneFlussi(pFornitore.CodiceFiscale, pFornitore.PartitaIVA, lRet.DataDocumento.Year)

                                If lPercorsoArchiviato <> "" Then
                                    lPdfArchiviato = lPercorsoArchiviato & "\" & My.Computer.FileSystem.GetName(lPercorsoDestinazionePdfCortesia)

                                    ' A copy sitting in the year folder without a supplier
                                    ' subfolder is moved into the supplier folder. Then, when no
                                    ' working file exists yet, the archived copy is copied to the
                                    ' working folder, and a successful copy sets lPdfCreato.
                                    lPercorsoDaAllegare = GetCartellaArchiviazioneFlussi("", "", lRet.DataDocumento.Year) & "\" & My.Computer.FileSystem.GetName(lPercorsoDestinazionePdfCortesia)
                                    If My.Computer.FileSystem.FileExists(lPercorsoDaAllegare) Then
                                        'Sposto il file dalla cartella dell'anno a quella del fornitore
                                        MSMoveFile(lPercorsoDaAllegare, lPdfArchiviato, lMsg)
                                    End If

                                    If My.Computer.FileSystem.FileExists(lPdfArchiviato) AndAlso Not My.Computer.FileSystem.FileExists(lPercorsoDestinazionePdfCortesia) Then
                                        'Copio il file preso dalla cartella di archiviazione a quella di lavoro
                                        If Not MSCopyFile(lPdfArchiviato, lPercorsoDestinazionePdfCortesia, lMsg) Then
                                            lMsg.Gruppo = pGruppoLog
                                            LOG.Add(lMsg)
                                        Else
                                            lPdfCreato = True
                                        End If
                                    End If


                                End If

                                ' The PDF is generated only when no archived copy was reused,
                                ' using either the old report format or the XML-to-PDF conversion.
                                ' lPdfOk is the negation of the return value of the call used.
                                If Not lPdfCreato Then
                                    If LinkImpostazioniServizio.PDFCortesia_VecchioFormato Then
                                        lPdfOk = Not EFATT_CreaPDFCortesia_CR(lRet, lPercorsoDestinazionePdfCortesia, LOG, lNome)

                                    Else
                                        lPdfOk = Not XML_To_PDF(lRet.PercorsoXML, lPercorsoDestinazionePdfCortesia, "", LOG, lNome)

                                    End If
                                End If

                                ' The courtesy attachment is added when lPdfOk is False, which
                                ' happens after a reused copy or when the generator returned True.
                                ' In the generated case, the file is also copied to the supplier
                                ' archive folder when not already there, so a later run can reuse
                                ' it instead of generating it again.
                                If Not lPdfOk Then
                                    If Not lPdfCreato Then
                                        'Copio il file nella cartella di archiviazione locale
                                        If lPdfArchiviato <> "" AndAlso Not My.Computer.FileSystem.FileExists(lPdfArchiviato) Then
                                            If Not MSCopyFile(lPercorsoDestinazionePdfCortesia, lPdfArchiviato, lMsg) Then
                                                lMsg.Gruppo = pGruppoLog
                                                LOG.Add(lMsg)

                                            End If
                                        End If

                                    End If
                                    lNodoTipoDocumento = "PDF Cortesia"
                                    lRet.Allegati.AggiungiNuovo(lRet.CreaAllegato(lPercorsoDestinazionePdfCortesia, lRet.DataDocumento, lNodoTipoDocumento, MainDB.TrovaCollezioneGlobale("TipiAllegato").TrovaIlPrimoDalValoreDelCampo("Valore", "FT"), False))
                                End If
                            End If
                        Else
                            ' Each Allegati node is extracted with a 1-based index. When there is
                            ' exactly one node, its attachment is typed as the invoice attachment.
                            Dim lNNodiAllegato As Integer = pNodoFatturaBody.SelectNodes("Allegati").Count
                            For Each lNodoAllegato As Xml.XmlNode In pNodoFatturaBody.SelectNodes("Allegati")
                                lNNodoAllegato += 1
                                lAllegato = lRet.CreaAllegato(lPercorsoTempPDF, lNNodoAllegato, lPDFNome, lNodoAllegato)

                                lRet.Allegati.AggiungiNuovo(lAllegato)

                                If lNNodiAllegato = 1 Then
                                    lAllegato.LinkTipo = LinkCatalogoAllegato_Fattura()
                                End If
                            Next
                        End If
                    End If

                    ' For invoices whose service is enabled, flows recognised as coming from the
                    ' two supported external programs rebuild the description and details from
                    ' their own data. Details are rebuilt only when the linked building is set and
                    ' its type value is not 'AZ'.
                    If lRet.ServizioAbilitato Then
                        If lRet.IsFatturaFlussoMD Then
                            'Se è una fattura dal gestionale multidialogo, il dettaglio che conta è quello del programma ripreso

                            Dim lNuovaD As String = lRet.GetDescrizioneDaFlussoMultidialogo
                            If lNuovaD <> "" Then
                                lRet.Descrizione = lNuovaD
                            End If
                            If AssignedAndSet(lRet.LinkCondominio) AndAlso lRet.LinkCondominio.LinkTipo.Valore <> "AZ" Then
                                lRet.CreaDettagliDaFlussoMultidialogo()
                            End If

                        ElseIf lRet.IsFatturaFlussoDP Then 'Gestionale non gestione condominiale

                            If AssignedAndSet(lRet.LinkCondominio) AndAlso lRet.LinkCondominio.LinkTipo.Valore <> "AZ" Then
                                lRet.CreaDettagliDaFlussoDocumentiPostali()
                            End If

                        End If
                    End If


                End If
            Catch ex As Exception
                ' Any exception drops the invoice: only the exception message is logged and
                ' Nothing is returned.
                lMsg = New CMessaggio(Nothing, ex.Message, lNome)
                LOG.Add(lMsg)
                lRet = Nothing
            End Try
        End If
        ' Assigning to the function name returns lRet, which the filters above may already have
        ' set to Nothing.
        CreaFatturaElettronicaDaXML = lRet


    End Function


    ''' <summary>
    ''' Builds the invoices of one supplier from TmpFlussi, which ScaricaFornitoriDisponibili sorted
    ''' by supplier identifier. After the first match, the scan stops at the first flow of another
    ''' supplier, so a supplier's flows must sit next to each other. Flows that are unreadable or
    ''' have no file are reported. Matched flows are removed afterwards, and True is always
    ''' returned.
    ''' </summary>
    Public Overrides Function ScaricaFattureDisponibili(pFornitore As CFattureTelematiche_Fornitore, pContatoreFornitore As Integer, pGruppoLog As String, Optional ByRef pFrmAttesa As frmAttesa = Nothing) As Boolean

        Dim lGruppoLog As String = pGruppoLog
        Dim lMsg As CMessaggio
        Dim lIdentificatoreGestore As String

        Dim lRiferirmento As String = ""

        Dim lFlusso As CEFATT_FlussoWeb


        ' Progress header: the supplier's position in FornitoriDisponibili, the total count and
        ' the supplier's name, for example '3/10 - name'.
        Dim lRiga As String = pContatoreFornitore & "/" & FornitoriDisponibili.Count & " - " & pFornitore.LinkAnagrafica.RagioneSociale


        ' All buildings are loaded so that a flow without a file can be reported with the building
        ' name found through its customer tax code.
        Dim lFilePerCommittente As New CPerCollection(GetType(CCondominio))

        Dim lElencoFilesDaElaborare As New List(Of CEFATT_FlussoWeb)
        Dim lLinkCondominio As CCondominio
        Dim lFatturaElettronicaWeb As CFattureTelematiche_FatturazioneElettronica_Fattura

        lFilePerCommittente.Carica()

        If LinkImpostazioniGlobali.ImportaPDF Then
            Dim PATH_Origine As String = GetCartellaLavoro & "\"
        End If

        lIdentificatoreGestore = GetRiferimentoGestore()

        If lGruppoLog = "" Then lGruppoLog = lIdentificatoreGestore & " - recupero dati fatture"

        Dim lFrmAttesa As frmAttesa
        ' A wait form passed in by the caller is reused and left open; only a form created here is
        ' closed at the end.
        If Not pFrmAttesa Is Nothing Then
            lFrmAttesa = pFrmAttesa
        Else
            lFrmAttesa = New frmAttesa

        End If
        Dim lIntero As Short
        Dim lTrovato As Boolean

        Try

            lFrmAttesa.Mostra(lRiga)
            VerificaCartellaCondivisa(False)

            ' lIntero starts at the number of pending flows and goes down by one per matched flow;
            ' it is shown as the remaining-documents figure.
            lIntero = TmpFlussi.Count
            lTrovato = False
            For Each lFlusso In TmpFlussi
                ' Before the first match, flows of other suppliers are passed over. Those without
                ' a readable XML are still reported by the branches below.
                If lTrovato AndAlso lFlusso.IdentificativoPrestatore.ToLower <> pFornitore.Identificatore.ToLower Then Exit For
                'I fornitori potrebbero essere in più date non consecutive
                Dim lNodoPrincipale As Xml.XmlNode = GetNodoPrincipale(lFlusso.XMLDocument)
                If lNodoPrincipale IsNot Nothing Then
                    Dim lNodoHeader As Xml.XmlNode = GetNodoHeader(lNodoPrincipale)
                    If lNodoHeader IsNot Nothing Then
                        Dim lNodoCedentePrestatore As Xml.XmlNode = GetNodoCedentePrestatore(lNodoHeader)
                        'Riconoscimento del fornitore
                        Dim lCF_Prestatore As String = ""
                        Dim lPiva_Presta As String = ""

                        Dim lIdentificativoFornitore As String


                        ' The supplier identifier is rebuilt from the file's tax code and VAT
                        ' number and compared, ignoring case, with the supplier being processed.
                        XML_CedentePrestatore_GetCFPIVA(lNodoCedentePrestatore, lPiva_Presta, lCF_Prestatore)


                        lIdentificativoFornitore = GetIdentificatoreFornitore(lCF_Prestatore, lPiva_Presta)
                        If pFornitore.Identificatore.ToLower = lIdentificativoFornitore.ToLower Then
                            lIntero -= 1
                            lTrovato = True
                            Dim lNodoCessionarioCommittente As Xml.XmlNode

                            lNodoCessionarioCommittente = lNodoHeader.SelectSingleNode("CessionarioCommittente")
                            '***************************

                            Dim lRagioneSocialeCessionario As String = ""
                            Dim lCognome As String = ""
                            Dim lNome As String = ""


                            XML_CedentePrestatore_GetRagioneSocialeCognomeNome(lNodoCedentePrestatore, lRagioneSocialeCessionario, lCognome, lNome)

                            Dim lNomeDovrebbeEssereCF As String

                            lNomeDovrebbeEssereCF = FILE_GetNomeSenzaEstensione(lFlusso.PercorsoXMLDaLeggere, False)

                            ' Each FatturaElettronicaBody in the file becomes a separate invoice,
                            ' and all of them share the header's supplier and customer nodes. A
                            ' Nothing result only updates the progress text.
                            For Each lNodoFatturaBody As Xml.XmlNode In lNodoPrincipale.SelectNodes("FatturaElettronicaBody")

                                lFatturaElettronicaWeb = CreaFatturaElettronicaDaXML(pFornitore, lNodoFatturaBody, lNodoCedentePrestatore, lNodoCessionarioCommittente, lGruppoLog, lFlusso.PercorsoXMLDaLeggere)

                                If Not lFatturaElettronicaWeb Is Nothing Then
                                    lFatturaElettronicaWeb.CalcolaRiferimentoFattura(lRiferirmento)
                                    lFrmAttesa.Mostra(lRiga & vbCrLf & lRiferirmento, "Documenti rimanenti: " & lIntero)
                                    FattureDisponibili.AggiungiNuovo(lFatturaElettronicaWeb)

                                Else
                                    lRiferirmento = "Elaborazione documenti"
                                    lFrmAttesa.Mostra(lRiga & vbCrLf & lRiferirmento, "Documenti rimanenti: " & lIntero)
                                End If

                            Next lNodoFatturaBody
                            ' Only flows whose supplier matched are queued for removal.
                            lElencoFilesDaElaborare.Add(lFlusso)
                        End If
                    Else
                        ' Message for a file without a header. LOG_TrovaElemento keeps the same
                        ' message from being added twice when the flow is met again in a later
                        ' supplier's call.
                        lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "File " & My.Computer.FileSystem.GetName(lFlusso.PercorsoLavoro) & ": impossibile trovare il nodo ""FatturaElettronicaHeader""", lGruppoLog)
                        lMsg.TAG = lFlusso
                        lMsg.Categoria = eCategoriaMessaggioLog.EFATT_ErroreLetturaXML
                        If LOG_TrovaElemento(LOG, lMsg) Is Nothing Then
                            LOG.Add(lMsg)
                        End If
                    End If
                ElseIf lFlusso.PercorsoLavoro <> "" Then
                    lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "File " & My.Computer.FileSystem.GetName(lFlusso.PercorsoLavoro) & ": impossibile trovare il nodo principale", lGruppoLog)
                    lMsg.TAG = lFlusso
                    lMsg.Categoria = eCategoriaMessaggioLog.EFATT_ErroreLetturaXML
                    If LOG_TrovaElemento(LOG, lMsg) Is Nothing Then
                        LOG.Add(lMsg)
                    End If
                Else
                    ' A flow with no working file could not be downloaded. Older flows, up to the
                    ' year tested here, are logged as archived-document warnings and newer ones as
                    ' errors. Both are followed by the supplier name, then the building name or
                    ' else the customer tax code, and a hint to fetch the document from the online
                    ' portal.
                    If lFlusso.Data.Year <= 2022 Then
                        lMsg = New CMessaggio(My.Resources.Lvw_WarningRed16, "Documento archiviato: " & lFlusso.RiferimentoDocumento, lGruppoLog)
                    Else
                        lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Documento non scaricabile automaticamente: " & lFlusso.RiferimentoDocumento, lGruppoLog)
                    End If
                    lMsg.TAG = lFlusso
                    lMsg.Categoria = eCategoriaMessaggioLog.EFATT_ErroreLetturaXML
                    LOG_AggiungiMessaggio(LOG, lMsg)

                    lMsg = New CMessaggio(Nothing, " - " & pFornitore.LinkAnagrafica.RagioneSociale, lGruppoLog)
                    lLinkCondominio = lFilePerCommittente.TrovaIlPrimoDalValoreDelCampo("CF", lFlusso.CF_Committente)
                    If AssignedAndSet(lLinkCondominio) Then
                        lMsg.Testo = Txt_ConcatenaStringa(lMsg.Testo, lLinkCondominio.Nome, " - ")
                    Else
                        lMsg.Testo = Txt_ConcatenaStringa(lMsg.Testo, "CF committente: " & lFlusso.CF_Committente, " - ")
                    End If
                    LOG_AggiungiMessaggio(LOG, lMsg)

                    lMsg = New CMessaggio(Nothing, " - provare a recuperare il documento collegandosi direttamente al portale online personale", lGruppoLog)
                    LOG_AggiungiMessaggio(LOG, lMsg)
                End If
            Next lFlusso
            ' Matched flows are removed from TmpFlussi only after the loop, so each later
            ' supplier's call scans fewer flows.
            For Each lFlusso In lElencoFilesDaElaborare
                TmpFlussi.Remove(lFlusso)
            Next lFlusso

        Catch ex As Exception
            lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Importazione fatture da " & lIdentificatoreGestore, lGruppoLog)
            LOG.Add(lMsg)
            lMsg = New CMessaggio(Nothing, " - " & ex.Message, lGruppoLog)
            LOG.Add(lMsg)
        End Try

        If pFrmAttesa Is Nothing AndAlso Not lFrmAttesa Is Nothing Then
            lFrmAttesa.Close()
            lFrmAttesa = Nothing
        End If
        Return True
    End Function

    ''' <summary>
    ''' Restituisce il percorso in cui vengono archiviati tutti i file importati per gestore. Sottocartella di files temporanei visibile su tutto lo studio
    ''' </summary>
    ''' <param name="pCF_Prestatore"></param>
    ''' <param name="pPIVA_Prestatore"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCartellaArchiviazioneFlussi(Optional pCF_Prestatore As String = "", Optional pPIVA_Prestatore As String = "", Optional pAnno As Integer = 0) As String
        Dim lPercorso As String
        Try
            ' The base folder is the suggested default attachments folder, or the application's
            ' tmp folder when there is none. 'E-Fatt' is appended, then the year when it is not 0,
            ' then a subfolder named tax code, underscore, VAT number. For example, tax code C and
            ' VAT number V for year Y give base\E-Fatt\Y\C_V. The VAT number is left out when it
            ' equals the tax code.
            lPercorso = ALLEGATI_SuggerisciCartellaDefault()
            If lPercorso = "" Then
                lPercorso = MainInstaller.Applicazione_GetPath & "\tmp"

            End If
            lPercorso &= "\E-Fatt"

            If pAnno <> 0 Then
                lPercorso = lPercorso & "\" & pAnno
            End If

            Dim lNome As String = ""

            If pCF_Prestatore <> "" Then lNome = Txt_ConcatenaStringa(lNome, pCF_Prestatore, "_")
            If pPIVA_Prestatore <> "" AndAlso pPIVA_Prestatore <> pCF_Prestatore Then lNome = Txt_ConcatenaStringa(lNome, pPIVA_Prestatore, "_")

            lPercorso = Txt_ConcatenaStringa(lPercorso, lNome, "\")

            ' The folder is created when missing. Any failure, creation included, returns an empty
            ' string, which callers such as the courtesy-PDF code treat as no archive.
            If Not My.Computer.FileSystem.DirectoryExists(lPercorso) Then
                My.Computer.FileSystem.CreateDirectory(lPercorso)

            End If
        Catch ex As Exception
            lPercorso = ""
        End Try
        Return lPercorso
    End Function

    ''' <summary>
    ''' Record of an archived XML: path, flow id, supplier tax code, VAT number and year.
    ''' </summary>
    Private Structure STRUCT_XML_Archiviato

        Public Percorso As String
        Public IdFlusso As Integer
        Public CF_Prestatore As String
        Public PIVA_Prestatore As String
        Public Anno As Integer

    End Structure

    ''' <summary>
    ''' Linear search by flow id, compared as numbers after CDbl; with no match the structure's
    ''' default value is returned.
    ''' </summary>
    Private Function Trova_STRUCT_XML_Archiviato(ByRef pDati As List(Of STRUCT_XML_Archiviato), pIdFlusso As String) As STRUCT_XML_Archiviato
        For Each lDato As STRUCT_XML_Archiviato In pDati
            If lDato.IdFlusso = CDbl(pIdFlusso) Then Return lDato
        Next lDato

    End Function

    ''' <summary>
    ''' Parses one pipe-separated server row with record code '02' into a flow and a web invoice,
    ''' records it as a downloaded-document parameter, reuses an archived file when there is one,
    ''' and queues the id when there is no working file. Fields used: 1 web invoice id, 2-3 supplier
    ''' tax code and VAT, 4 date, 5 number, 6 type code, 7 flow id, 8 file name, 10 flow date, 11-12
    ''' customer tax code and VAT. Callers pad rows so index 12 exists.
    ''' </summary>
    Public Function ElaboraStringaFatturaDisponibile(pStringa As String, pGruppoLog As String, pCartellaLavoro As String, ByRef pListaIdDaScaricare As List(Of String), Optional pIgnoraGiàContabilizzate As Boolean = False) As Boolean

        Dim lMsg As CMessaggio
        Dim lCodiceFiscaleFornitore As String = ""
        Dim lPartitaIVAFornitore As String = ""
        Dim lCodiceFiscaleCondominio As String = ""
        Dim lPartitaIVACondominio As String = ""
        Dim lFlusso_Path As String

        Dim lCataloghiTipo As CPerCollection = MainDB.TrovaCollezioneGlobale("TipiFattura")

        Dim lErroreRiferimenti As Boolean = False
        ''''''''''''''''''''''''''''''''''''''''
        ' - Riconoscimento del fornitore
        ''''''''''''''''''''''''''''''''''''''

        Dim lValori As String() = pStringa.Split("|"c)

        If lValori(0) = "02" Then
            'Recupera i dati del gestore

            Dim IdWeb As String = lValori(7)

            If IdWeb = "" Then
                'Riferimento documento non trovato, lo ignoro 

                lMsg = New CMessaggio(My.Resources.Lvw_WarningRed16, "Riferimenti flusso non corretti (ID mancante)", pGruppoLog)
                LOG.Add(lMsg)

                lMsg = New CMessaggio(Nothing, " - " & pStringa, pGruppoLog)
                LOG.Add(lMsg)


                lErroreRiferimenti = True
            Else


                ' Doubled single quotes are removed. From VAT numbers every 'IT' is also removed
                ' after upper-casing, so 'it01' becomes '01'.
                lCodiceFiscaleFornitore = lValori(2).ToUpper.Replace("''", "")
                lPartitaIVAFornitore = lValori(3).ToUpper.Replace("IT", "").Replace("''", "")
                lCodiceFiscaleCondominio = lValori(11).ToUpper.Replace("''", "")
                lPartitaIVACondominio = lValori(12).ToUpper.Replace("IT", "").Replace("''", "")


                Dim lIgnora As Boolean = False

                ' Rows whose customer or supplier the download settings exclude are skipped
                ' without a message, and they still count as success.
                If Not LinkImpostazioniDownload.UsoQuestoCondominio(lCodiceFiscaleCondominio, lPartitaIVACondominio) Then
                    lIgnora = True
                ElseIf Not LinkImpostazioniDownload.UsoQuestoFornitore(lCodiceFiscaleFornitore, lPartitaIVAFornitore) Then
                    lIgnora = True
                End If

                If Not lIgnora Then
                    Dim lIdWeb As String = lValori(1)
                    Dim lFattura As CFattura = Nothing
                    ' With pIgnoraGiàContabilizzate, an invoice already in the accounts for this
                    ' web id and document year ends processing of the row, unless its registration
                    ' still lacks the XML. That invoice is listed once in FattureGiàRegistrate.
                    If pIgnoraGiàContabilizzate Then
                        lFattura = GetFatturaInRendiconto(eFattureTelematiche_Partner.Fatturazione_Elettronica, lIdWeb, Year(CDate(lValori(4))))

                        If AssignedAndSet(lFattura) AndAlso Not DatoElaborabileAncheSeGiàRegistrato_VerificaRegistrazione(lFattura.LinkRegistrazioneContabile) Then


                            'Ok, è già stata contabilizzata.

                            If FattureGiàRegistrate.TrovaIlPrimoDalValoreDelCampo("id", lFattura.Id) Is Nothing Then
                                FattureGiàRegistrate.AggiungiNuovo(lFattura)
                                lIgnora = True
                            Else
                                lIgnora = True
                                If MainController.IsDebugging Then
                                    Stop
                                End If
                            End If

                        End If
                    End If

                    If Not lIgnora Then
                        Dim lFWeb As CEFATT_FatturaWeb = Nothing

                        'Verifica se il flusso è già stato acquisito
                        Dim lFlussoGiàAcquisito As CEFATT_FlussoWeb = GetFlussoWeb(IdWeb)

                        'Creo il flusso se non è già stato inserito
                        If lFlussoGiàAcquisito Is Nothing Then
                            lFlussoGiàAcquisito = New CEFATT_FlussoWeb
                            lFlussoGiàAcquisito.IdFlusso = IdWeb
                            lFlussoGiàAcquisito.CF_Prestatore = lCodiceFiscaleFornitore
                            lFlussoGiàAcquisito.PIVA_Prestatore = lPartitaIVAFornitore
                            lFlussoGiàAcquisito.CF_Committente = lCodiceFiscaleCondominio
                            lFlussoGiàAcquisito.PIVA_Committente = lPartitaIVACondominio
                            ' Flow year and flow date come from field 10 and fall back to today
                            ' when it cannot be read. The year also chooses the archive subfolder.
                            lFlussoGiàAcquisito.Anno = CStr(CSV_LeggiCampoData(lValori(10), Today.Date).Year)
                            lFlussoGiàAcquisito.IdentificativoPrestatore = GetIdentificatoreFornitore(lFlussoGiàAcquisito.CF_Prestatore, lFlussoGiàAcquisito.PIVA_Prestatore)
                            lFlussoGiàAcquisito.Data = CSV_LeggiCampoData(lValori(10), Today.Date)
                            Dim lRiferimento As String = ""
                            ' Reference text for messages: the type's short description, then '
                            ' num. ' with the number and ' del ' with the short Italian date.
                            Dim lCat As CCatalogo = lCataloghiTipo.TrovaIlPrimoDalValoreDelCampo("Valore", lValori(6))
                            If AssignedAndSet(lCat) Then lRiferimento = Txt_ConcatenaStringa(lRiferimento, lCat.DescrizioneBreve, " ")
                            lRiferimento = Txt_ConcatenaStringa(lRiferimento, " num. " & lValori(5), " ")
                            lRiferimento = Txt_ConcatenaStringa(lRiferimento, " del " & FormattaData(CDate(lValori(4)), eTipoFormatoData.eFTD_ItalianoCorto), " ")

                            lFlussoGiàAcquisito.RiferimentoDocumento = lRiferimento
                            lFlusso_Path = GetCartellaArchiviazioneFlussi(lFlussoGiàAcquisito.CF_Prestatore, lFlussoGiàAcquisito.PIVA_Prestatore, CInt(lFlussoGiàAcquisito.Anno))

                            ' The archived name is the flow id, an underscore and the server file
                            ' name, so flow 77 with file a.xml.p7m becomes '77_a.xml.p7m' in the
                            ' supplier's year folder. ScaricaFornitoriDisponibili reads the id
                            ' back from the part before the first underscore.
                            lFlussoGiàAcquisito.PercorsoArchiviato = lFlusso_Path & "\" & IdWeb & "_" & lValori(8).Replace(cSOSTITUTO_SEPARATORE, "|")

                            ' For a signed file, an already decoded XML next to it is preferred:
                            ' 'x.xml.p7m' is checked as 'x.xml', and 'x.p7m' as 'x.xml'. The check
                            ' works on the lower-cased path, so when the XML is taken the stored
                            ' path is lower-cased too.
                            If lFlussoGiàAcquisito.PercorsoArchiviato.ToLower.EndsWith(".p7m") Then
                                Dim lXML_Ipotetico As String = lFlussoGiàAcquisito.PercorsoArchiviato.ToLower.Replace(".p7m", "")
                                If Not lXML_Ipotetico.EndsWith(".xml") Then lXML_Ipotetico &= ".xml"
                                If My.Computer.FileSystem.FileExists(lXML_Ipotetico) Then lFlussoGiàAcquisito.PercorsoArchiviato = lXML_Ipotetico
                            End If
                            Flussi.Add(lFlussoGiàAcquisito)
                        Else
                            lFWeb = lFlussoGiàAcquisito.GetFatturaWeb(CInt(lIdWeb))
                        End If

                        If lFWeb Is Nothing Then
                            ' A new web invoice gets the id, the date (MinValue when unreadable),
                            ' the type and the number with the separator token restored, and is
                            ' attached to its flow.
                            lFWeb = New CEFATT_FatturaWeb
                            lFWeb.IdFattura = lIdWeb
                            lFWeb.Data = CSV_LeggiCampoData(lValori(4), Date.MinValue)
                            lFWeb.LinkTipo = GetCatalogoTipoDocumento(lValori(6))
                            lFWeb.Numero = lValori(5).Replace(cSOSTITUTO_SEPARATORE, "|")
                            lFWeb.LinkFlusso = lFlussoGiàAcquisito
                            lFlussoGiàAcquisito.Fatture.Add(lFWeb)
                        End If

                        'Memorizza il riferimento per evitare che venga importato 
                        SalvaParametroDocumentoScaricato(lFWeb.IdFattura, lFlussoGiàAcquisito.IdFlusso, lFlussoGiàAcquisito.Data, pStringa)

                        'se la fattura è già stata scaricata in passato, ricopiamo il file scaricato
                        If My.Computer.FileSystem.FileExists(lFlussoGiàAcquisito.PercorsoArchiviato) Then
                            ' The row has just been saved as a downloaded-document parameter,
                            ' which later runs of Sito_ScaricaFileXML re-read and Inizializza
                            ' prunes. When the file was archived earlier, it is copied into the
                            ' working folder unless it is already there; a failed copy clears the
                            ' working path, which puts the id in the download list below.
                            lFlussoGiàAcquisito.PercorsoLavoro = pCartellaLavoro & "\" & My.Computer.FileSystem.GetName(lFlussoGiàAcquisito.PercorsoArchiviato)
                            lMsg = Nothing
                            If Not My.Computer.FileSystem.FileExists(lFlussoGiàAcquisito.PercorsoLavoro) Then
                                If Not MSCopyFile(lFlussoGiàAcquisito.PercorsoArchiviato, lFlussoGiàAcquisito.PercorsoLavoro, lMsg) Then
                                    lFlussoGiàAcquisito.PercorsoLavoro = ""
                                    lMsg.Gruppo = pGruppoLog
                                    LOG.Add(lMsg)
                                End If
                            End If
                        End If

                        ' Ids are queued only when a list was passed and no working copy exists.
                        ' Sito_RiscaricaEAggiornaParametriXMLLetti passes Nothing so that it
                        ' refreshes data without queueing downloads.
                        If pListaIdDaScaricare IsNot Nothing AndAlso lFlussoGiàAcquisito.PercorsoLavoro = "" Then
                            pListaIdDaScaricare.Add(CostruisciIdFatturaWeb(lFWeb.IdFattura, lFWeb.Data.Year))
                        End If

                        ' When the already-registered check found no invoice, an existing
                        ' accounting invoice is searched by supplier tax code, VAT number, date,
                        ' type and number. When found, it is stamped with the web id and the
                        ' partner, and saved only if that changed its state.
                        If Not AssignedAndSet(lFattura) Then
                            lFattura = FATTURA_EsisteInRendiconto(lFlussoGiàAcquisito.CF_Prestatore, lFlussoGiàAcquisito.PIVA_Prestatore, lFWeb.Data, lFWeb.LinkTipo, lFWeb.Numero)
                        End If

                        If AssignedAndSet(lFattura) Then
                            lFattura.IdWeb = lFWeb.IdFattura
                            lFattura.Gestore = eFattureTelematiche_Partner.Fatturazione_Elettronica
                            If lFattura.State <> PerState.psNoModificato Then
                                lFattura.Persisti()
                            End If
                        End If
                    End If
                End If
            End If
        Else
            'riga non riconosciuta salta
            lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Riga non riconosciuta (previsto codice ""02"")", pGruppoLog)
            LOG.Add(lMsg)

            lErroreRiferimenti = True
        End If

        ' True unless the row was malformed. Ignored and filtered rows count as success, so
        ' callers keep going.
        Return Not lErroreRiferimenti
    End Function

    ''' <summary>
    ''' Returns the web id as given, so the download list holds plain ids.
    ''' </summary>
    Public Function CostruisciIdFatturaWeb(pIdWeb As String, pAnnoDocumento As Integer) As Object

        Return pIdWeb

    End Function


    ''' <summary>
    ''' Rebuilds the reference that ignore exceptions are stored under, from partner number, type
    ''' short description, number, Italian date, supplier tax code and supplier VAT with 'IT'
    ''' removed, joined with the separators shown. It then looks that reference up by 'riferimento'.
    ''' A row whose type code is not in the catalog is never treated as ignored.
    ''' </summary>
    Private Function IsGiàIgnorata(pStringa As String, ByRef pCataloghiTipo As CPerCollection, ByRef pEccezioni As CPerCollection) As Boolean
        Dim lValori As String() = pStringa.Split("|"c)

        Dim lNumero As String
        Dim lCatalogo As CCatalogo
        Dim lTemp As String

        lNumero = ""

        lCatalogo = pCataloghiTipo.TrovaIlPrimoDalValoreDelCampo("Valore", lValori(6))
        If AssignedAndSet(lCatalogo) Then
            lNumero = CStr(Partner)
            lNumero = Txt_ConcatenaStringa(lNumero, lCatalogo.DescrizioneBreve, "-")
            lNumero = Txt_ConcatenaStringa(lNumero, lValori(5), "_")
            lNumero = Txt_ConcatenaStringa(lNumero, FormattaData(CDate(lValori(4)), eTipoFormatoData.eTFD_Italiano), "_")
            lTemp = lValori(2).ToUpper.Replace("''", "")
            lNumero = Txt_ConcatenaStringa(lNumero, lTemp, "-")
            lTemp = lValori(3).ToUpper.Replace("IT", "").Replace("''", "")
            lNumero = Txt_ConcatenaStringa(lNumero, lTemp, " - ")

            If pEccezioni.TrovaIlPrimoDalValoreDelCampo("riferimento", lNumero) IsNot Nothing Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Runs a complete download. It gets the server rows and rebuilds Flussi and TmpFlussi from
    ''' scratch, then sends new rows and still-pending stored parameters through
    ''' ElaboraStringaFatturaDisponibile. The queued ids are downloaded in zip blocks, and every
    ''' .p7m and .xml in the working folder is returned; any error empties the returned list.
    ''' </summary>
    Public Function Sito_ScaricaFileXML(Optional pGruppoLog As String = "") As List(Of String)

        Dim lNomeFileZip As String = ""

        Dim lMsg As CMessaggio

        Dim lCartella As String = GetCartellaLavoro()
        Dim lListaPercorsiXML As New List(Of String)

        Dim lOggi As Date = Today
        Dim lAnno As Integer = lOggi.Year
        Dim li As Integer
        Dim lCampi() As String
        Dim lFrmAttesa As frmAttesa
        Dim lConteggio As Integer
        Dim lErrore As Boolean = False
        Dim lGestoreZip As CGestoreZIP = Nothing
        Dim lUriDonwload As String = ""
        Dim lIdentificatoreGestore As String

        Dim lListaDaScaricare As List(Of String) = Sito_ScaricaDatiFattureRicevute(pGruppoLog)
        ' Flows are rebuilt from the rows, so earlier flows and files added by hand are discarded.
        Flussi.Clear()
        TmpFlussi.Clear()

        lFrmAttesa = New frmAttesa

        Try

            Dim lIdFlussiDaScaricareDirettamente As New List(Of String)

            If LinkImpostazioniGlobali.NascondiContabilizzate Then
                GetIdWebGiàcontabilizzati(eFattureTelematiche_Partner.Fatturazione_Elettronica, DataInizio, DataFine)
            End If
            Dim lListaDaScaricare_ConAnno As New List(Of String)
            'Recupera le fatture da scaricare da "righe per fatture"

            Dim lCataloghiTipo As CPerCollection = MainDB.TrovaCollezioneGlobale("TipiFattura")

            Dim lEccezioni As New CPerCollection(GetType(CEccezione))


            ' Ignore exceptions are loaded once and reused by IsGiàIgnorata for every row.
            lEccezioni = MainGestoreEccezioni.GetEccezioni(eEccezioniTipo.IgnoraFattura)

            Dim lListaFornitoriProformeAll As New List(Of String)
            'Chiedi ai fornitori ciò che è in proforma
            If LinkImpostazioniDownload.SoloFornitoriProforme Then

                ' Proforma filter: collects the lower-cased, trimmed VAT numbers and tax codes of
                ' every registry entry whose sysutils text contains 'Proforme=True'.
                Dim lFornitoriProforme As New CPerCollection(GetType(CAnagrafica))

                lFornitoriProforme.ListaCondizioni.AggiungiFiltro("", "sysutils", " like ", MainDB.SqlString("%Proforme=True%"))
                lFornitoriProforme.Carica()

                For Each lAnagrafica As CAnagrafica In lFornitoriProforme

                    lIdentificatoreGestore = lAnagrafica.PartitaIva.ToLower.Trim
                    If lIdentificatoreGestore <> "" Then
                        If Not lListaFornitoriProformeAll.Contains(lIdentificatoreGestore) Then
                            lListaFornitoriProformeAll.Add(lIdentificatoreGestore)
                        End If

                    End If
                    lIdentificatoreGestore = lAnagrafica.CodiceFiscale.ToLower.Trim
                    If lIdentificatoreGestore <> "" Then
                        If Not lListaFornitoriProformeAll.Contains(lIdentificatoreGestore) Then
                            lListaFornitoriProformeAll.Add(lIdentificatoreGestore)
                        End If
                    End If

                Next lAnagrafica

            End If

            If LinkImpostazioniDownload.SoloFornitoriProforme Then
                ' Rows are walked from the end so RemoveAt does not shift rows that have not been
                ' visited yet. A row stays when its supplier VAT (field 3, lower-cased, 'it'
                ' removed) is in the list, or, when that VAT is empty, when its tax code is.
                For li = lListaDaScaricare.Count - 1 To 0 Step -1
                    lCampi = lListaDaScaricare(li).Split("|"c)
                    lIdentificatoreGestore = lCampi(3).ToLower.Trim.Replace("it", "")
                    If lIdentificatoreGestore <> "" Then
                        If Not lListaFornitoriProformeAll.Contains(lIdentificatoreGestore) Then
                            lListaDaScaricare.RemoveAt(li)
                        End If
                    Else
                        ' Non è possibile verificare la partita IVA, si usa il codice fiscale
                        lIdentificatoreGestore = lCampi(2).ToLower.Trim
                        If Not lListaFornitoriProformeAll.Contains(lIdentificatoreGestore) Then
                            lListaDaScaricare.RemoveAt(li)
                        End If
                    End If
                Next li
            End If


            li = lListaDaScaricare.Count
            lConteggio = 0
            For Each lRiga As String In lListaDaScaricare
                lConteggio += 1
                lFrmAttesa.Mostra("Verifica nuovi documenti disponibili " & lConteggio & "/" & li)

                lCampi = lRiga.Split("|"c)

                Dim lDaVerificare As String = lRiga
                'Completa i campi mancanti nella riga
                Dim lItem = lCampi.GetUpperBound(0)

                ' Pads the row to 13 fields so indexes up to 12 exist: a row with 10 fields has
                ' upper bound 9, so three separators are appended.
                Dim Mancanti As Integer = 12 - lItem
                lDaVerificare = lRiga
                If Mancanti > 0 Then
                    lDaVerificare &= New String("|"c, Mancanti)
                End If

                ' Rows matching an ignore exception are skipped. The others are processed with the
                ' hide-registered option, and their web ids are remembered so the stored-parameter
                ' pass does not repeat them.
                If Not IsGiàIgnorata(lDaVerificare, lCataloghiTipo, lEccezioni) Then

                    If Not ElaboraStringaFatturaDisponibile(lDaVerificare, pGruppoLog, lCartella, lListaDaScaricare_ConAnno, LinkImpostazioniGlobali.NascondiContabilizzate) Then
                        lErrore = True

                    Else
                        lIdFlussiDaScaricareDirettamente.Add(CostruisciIdFatturaWeb(lCampi(1), Year(CDate(lCampi(4)))))
                    End If
                End If

                ' A malformed row stops the whole pass.
                If lErrore Then Exit For
            Next lRiga

            'Recupero i parametri rimasti non coinvolti finora e legati ad un flusso

            If Not lErrore Then

                Dim lDataIniziale As Date = Date.MinValue


                ' When registered documents are shown, or when registered documents lacking their
                ' XML must be found, stored parameters are read from DataInizio. When
                ' MesiVerificaDocumenti is set, the start moves back to that many months before
                ' today if that is earlier. In every other case Date.MinValue is passed.
                If Not LinkImpostazioniGlobali.NascondiContabilizzate OrElse LinkImpostazioniServizio.DocumentiRegistratiSenzaXML Then
                    'Necessario controllare anche quelli già registrati

                    Dim lMinimo As New Date(3155062752000000000)

                    lDataIniziale = DataInizio
                    If LinkImpostazioniGlobali.MesiVerificaDocumenti <> 0 Then
                        lMinimo = Today.Date.AddMonths(-LinkImpostazioniGlobali.MesiVerificaDocumenti)
                    End If
                    If lMinimo < DataInizio Then lDataIniziale = lMinimo
                End If

                Dim lParametri As CPerCollection = GetParametriDocumentiScaricati(lDataIniziale)
                li = lParametri.Count
                lConteggio = 0
                For Each lParam As CParametroSistema In lParametri
                    lConteggio += 1
                    lFrmAttesa.Mostra("Verifica documenti ancora da registrare " & lConteggio & "/" & li)

                    ' Parameters whose descrizione is a web id already processed above are
                    ' skipped. The rest are padded like the rows and processed without the
                    ' hide-registered option.
                    If Not lIdFlussiDaScaricareDirettamente.Contains(lParam.Descrizione) Then
                        Dim lDaVerificare As String = lParam.ValoreStringa
                        'Completa i campi mancanti nella riga
                        Dim lItem = lParam.ValoreStringa.Split("|"c).GetUpperBound(0)

                        Dim Mancanti As Integer = 12 - lItem
                        lDaVerificare = lParam.ValoreStringa
                        If Mancanti > 0 Then
                            lDaVerificare &= New String("|"c, Mancanti)
                        End If

                        If Not IsGiàIgnorata(lDaVerificare, lCataloghiTipo, lEccezioni) Then

                            If Not ElaboraStringaFatturaDisponibile(lDaVerificare, pGruppoLog, lCartella, lListaDaScaricare_ConAnno) Then
                                lErrore = True
                            End If


                            If lErrore Then Exit For
                        End If
                    End If
                Next lParam

            End If


            'Scaricamento a blocchi con numero di file impostabili
            If Not lErrore AndAlso lListaDaScaricare_ConAnno.Count > 0 Then

                lNomeFileZip = lCartella & "\documenti.zip"
                Dim lBloccoDaScaricare As New List(Of String)

                ' Ids are downloaded in blocks of NumeroDownloadXML: with 7 ids and a block of 3,
                ' a request is sent after the 3rd, 6th and 7th id. Each block overwrites
                ' documenti.zip in the working folder.
                Dim lBlocco As Integer = Me.LinkImpostazioniServizio.NumeroDownloadXML
                Dim lLimite = lListaDaScaricare_ConAnno.Count - 1
                For li = 0 To lLimite
                    lBloccoDaScaricare.Add(lListaDaScaricare_ConAnno(li))


                    If lBloccoDaScaricare.Count >= lBlocco Or li = lLimite Then
                        'Elabora il blocco di file

                        lFrmAttesa.Mostra("Download dati documenti " & li + 1 & "/" & lLimite + 1)


                        ' In direct mode the configured service is asked for the listed ids, with
                        ' unzip=1 added when decoding is not done on the server. When the launcher
                        ' is connected, the same block goes through its download call, and the
                        ' code waits for it to finish.
                        If Not gLauncherConnesso Then
                            lUriDonwload = LinkImpostazioniServizio.URL_IAF & "/download_lista_fatture.php?" & WEB_StringaLogin(Nothing)
                            lUriDonwload &= "&lista_fatture=" & ListOf_CreaStringaSeparata(lBloccoDaScaricare, ",")
                            If Not LinkImpostazioniServizio.DecodificaSuServer Then
                                lUriDonwload &= "&unzip=1"
                            End If
                            My.Computer.Network.DownloadFile(lUriDonwload, lNomeFileZip, "", "", False, LinkImpostazioniGlobali.Timeout, True)
                        Else
                            Dim lEsito As CEsitoOperazione = System.Threading.Tasks.Task.Run(Async Function() Await Launcher_EFatt_DownloadListaFatture(lBloccoDaScaricare, LinkImpostazioniServizio.DecodificaSuServer, lNomeFileZip)).Result
                            Launcher_MostraEsitoGlobale_Old(lEsito, pGruppoLog, LOG, pGruppoLog)
                            Dim lRisposta = CType(lEsito, CEsitoOperazione(Of CMessaggioRispostaDownloadFatture))

                        End If


                        lBloccoDaScaricare.Clear()

                        ' A missing or empty zip, a failed extraction, or a server result other
                        ' than no-error stops further downloads. The result is read from
                        ' result.txt, which is extracted next to the files.
                        If FILE_EsisteNonVuoto(lNomeFileZip) Then
                            lGestoreZip = New CGestoreZIP
                            If lGestoreZip.Decomprimi(lNomeFileZip, My.Computer.FileSystem.GetParentPath(lNomeFileZip), LOG, pGruppoLog) Then

                                Dim lRisposta As New CGestoreServizi_ElaboraRisposta
                                'Ottenuta la risposta, quale che sia si esce dalla procedura di download
                                lIdentificatoreGestore = FILE_ReadAllText(lCartella & "\result.txt", System.Text.Encoding.UTF7, False, LOG, pGruppoLog)
                                Dim lEsito As GS_ElaboraRisposta_CodiciErrore = lRisposta.LeggiRisposta(lIdentificatoreGestore, LOG, pGruppoLog, "Verifica fatture elettroniche scaricate")

                                If lEsito <> GS_ElaboraRisposta_CodiciErrore.NessunErrore Then
                                    lErrore = True
                                Else
                                    ' When exactly one .xsl style sheet arrives, it is copied to
                                    ' the ordinary-invoice style sheet path.
                                    Dim lElencoFileXSL As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(lCartella, FileIO.SearchOption.SearchTopLevelOnly, "*.xsl")

                                    If lElencoFileXSL.Count = 1 Then
                                        MSCopyFile(lElencoFileXSL(0), XLS_GetPercorsoFileFatturaOrdinaria, Nothing)
                                    End If


                                End If

                            Else
                                lErrore = True
                            End If
                            lGestoreZip = Nothing
                        Else
                            lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Errore nel download del file zip con i documenti disponibili", pGruppoLog)
                            LOG.Add(lMsg)
                            lErrore = True

                        End If

                    End If
                    If lErrore Then
                        Exit For
                    End If

                Next li

            End If

            'Ottiene i files presenti nella cartella
            For Each lNomeFileZip In My.Computer.FileSystem.GetFiles(GetCartellaLavoro, FileIO.SearchOption.SearchTopLevelOnly, "*.p7m")
                ' Signed files are listed before plain XML files. Both lists cover the whole top
                ' level of the working folder, so any file already there is returned as well.
                lListaPercorsiXML.Add(lNomeFileZip)
            Next lNomeFileZip

            For Each lNomeFileZip In My.Computer.FileSystem.GetFiles(GetCartellaLavoro, FileIO.SearchOption.SearchTopLevelOnly, "*.xml")
                lListaPercorsiXML.Add(lNomeFileZip)
            Next lNomeFileZip


        Catch ex As Exception

            lMsg = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, pGruppoLog)
            LOG.Add(lMsg)
            If lUriDonwload <> "" Then
                ' Only the part before '?' is logged, which keeps the login query string out of
                ' the log.
                lMsg = New CMessaggio(Nothing, "Ultimo URL contattato: " & lUriDonwload.Split("?"c)(0), pGruppoLog)
                LOG.Add(lMsg)
            End If
            lErrore = True
        End Try

        If Not lGestoreZip Is Nothing Then
            lGestoreZip = Nothing

        End If
        ' On any error the caller receives an empty list, even if some files were downloaded.
        If lErrore Then lListaPercorsiXML.Clear()

        If Not lFrmAttesa Is Nothing Then
            lFrmAttesa.Close()
            lFrmAttesa = Nothing
        End If

        Return lListaPercorsiXML

    End Function

    ''' <summary>
    ''' Re-reads the server rows and passes each one, unpadded, to ElaboraStringaFatturaDisponibile
    ''' with no download list. This refreshes flows, stored parameters and links to accounting
    ''' invoices without downloading. It stops at the first malformed row and then returns False.
    ''' </summary>
    Public Function Sito_RiscaricaEAggiornaParametriXMLLetti(Optional pGruppoLog As String = "") As Boolean
        Dim lListaDaScaricare As New List(Of String)
        Dim li As Integer
        Dim lFrmAttesa As frmAttesa
        Dim lConteggio As Integer
        Dim lMsg As CMessaggio
        Dim lCartella = GetCartellaLavoro()
        Dim lErrore As Boolean = False


        lListaDaScaricare = Sito_ScaricaDatiFattureRicevute(pGruppoLog)


        lFrmAttesa = New frmAttesa

        Try

            li = lListaDaScaricare.Count
            lConteggio = 0
            For Each lRiga As String In lListaDaScaricare
                lConteggio += 1
                lFrmAttesa.Mostra("Verifica fatture elettroniche già scaricate " & lConteggio & "/" & li)

                If Not ElaboraStringaFatturaDisponibile(lRiga, pGruppoLog, lCartella, Nothing) Then
                    lErrore = True

                End If

                If lErrore Then Exit For

            Next lRiga

        Catch ex As Exception
            lMsg = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, pGruppoLog)
            LOG.Add(lMsg)
            lErrore = True
        End Try

        If Not lFrmAttesa Is Nothing Then
            lFrmAttesa.Close()
            lFrmAttesa = Nothing
        End If

        Return Not lErrore

    End Function
    Public Function GetCartella(Optional pGruppoLog As String = "") As String
        ' Delegates to the services manager with the 'e-fatt' folder key.
        Return MainGestoreServizi.GetCartella(pGruppoLog, "e-fatt")
    End Function

    ''' <summary>
    ''' Asks the service for the SDI state of the given invoices. It writes search.xml with one
    ''' 'fattura' element per invoice (supplier tax code, date, number, type), sends it with a
    ''' random sync code, saves the answer to risultato_search.txt and returns its data rows. On any
    ''' failure the returned list is empty.
    ''' </summary>
    Public Function Sito_ScaricaStatoDocumenti(ByRef pFattureDaControllare As CPerCollection, Optional pGruppoLog As String = "") As List(Of String)
        Dim lRet As New List(Of String)

        Dim lPercorso As String = ""
        Dim lNome As String = pGruppoLog




        If lNome = "" Then lNome = "Verifica stato documenti"
        Dim lCartella As String
        Dim lXmlContenitore As Xml.XmlDocument
        Dim lXmlDeclaration As Xml.XmlDeclaration
        Dim lXmlNodoRadice As Xml.XmlNode
        Dim lFatturaWeb As CFatturaStudio
        Dim lNodoRicerca As Xml.XmlNode
        Dim lMsg As CMessaggio


        Try
            lCartella = MainGestoreServizi.GetCartella("", "e-fatt")
            If lCartella <> "" Then


                lXmlContenitore = New Xml.XmlDocument

                lXmlDeclaration = lXmlContenitore.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
                lXmlContenitore.AppendChild(lXmlDeclaration)

                lXmlNodoRadice = lXmlContenitore.CreateElement("lista_fatture")

                lFatturaWeb = Nothing

                For Each lFatturaWeb In pFattureDaControllare
                    lNodoRicerca = lXmlContenitore.CreateElement("fattura")
                    ' The SDI tax code stored on the invoice is preferred; otherwise the
                    ' administrator's fiscal identifier is sent.
                    If lFatturaWeb.SDI_CF <> "" Then
                        XML_AggiungiNodoNomeValore(lNodoRicerca, "cf_prestatore", lFatturaWeb.SDI_CF, True)
                    Else
                        XML_AggiungiNodoNomeValore(lNodoRicerca, "cf_prestatore", lFatturaWeb.LinkAmministratore.LinkAnagrafica.GetCF_IVA_PerFiscali, True)
                    End If
                    XML_AggiungiNodoNomeValore(lNodoRicerca, "data_fattura", FormattaData(lFatturaWeb.Data, eTipoFormatoData.eTFD_FatturaElettronica), True)
                    XML_AggiungiNodoNomeValore(lNodoRicerca, "numero", lFatturaWeb.NumeroConSigla, True)
                    XML_AggiungiNodoNomeValore(lNodoRicerca, "tipo", lFatturaWeb.LinkTipoFattura.Valore, True)

                    XML_AggiungiChild(lXmlNodoRadice, lNodoRicerca, True)
                Next lFatturaWeb

                XML_AggiungiChild(lXmlContenitore, lXmlNodoRadice, True)
                Dim lStrXML_InputFile As String = lCartella & "\search.xml"
                lXmlContenitore.Save(lStrXML_InputFile)

                Dim lCodiceSincronizzazione As String

                lCodiceSincronizzazione = CStr(Glob_Randomizer.Next)
                Dim lPathRisultato As String = lCartella & "\risultato_search.txt"

                If Not gLauncherConnesso Then

                    ' When the service address equals the fixed address tested here, a settings
                    ' error is logged and the empty list is returned before any request.
                    If LinkImpostazioniServizio.URL_IAF = "https://fe.service.example" Then
                        lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "L'indirizzo del server di Fatturazione Elettronica è errato, verificare le impostazioni del servizio", lNome)
                        LOG.Add(lMsg)
                        Return lRet

                    End If



                    lPercorso = LinkImpostazioniServizio.URL_IAF & "/search.php?" & WEB_StringaLogin(Nothing)
                    lPercorso &= "&cod_sinc=" & lCodiceSincronizzazione

                    FILE_WriteAllText(lPathRisultato, WEBClient_UploadFile(lPercorso, lStrXML_InputFile, LOG, lNome, LinkImpostazioniGlobali.Timeout), False, "", Nothing, LOG, lNome)
                Else
                    Dim lEsito As CEsitoOperazione(Of CMessaggioRispostaSearchFattura) = System.Threading.Tasks.Task.Run(Async Function() Await Launcher_EFatt_GetStatoFatture(lStrXML_InputFile, CInt(lCodiceSincronizzazione))).Result
                    Launcher_MostraEsitoGlobale_Old(lEsito, "Verifica stato fatture elettroniche", LOG, lNome)

                    FILE_WriteAllText(lPathRisultato, lEsito.GetdatoAggiuntivoTipizzato.DatiSearch, False, "", Nothing, LOG, lNome)

                End If

                Dim lRiscontro As CGestoreServizi_ElaboraRisposta

                lRiscontro = New CGestoreServizi_ElaboraRisposta
                Dim lRisposta As String = FILE_ReadAllText(lPathRisultato, System.Text.Encoding.UTF7, False, LOG, lNome)
                Dim lStato As GS_ElaboraRisposta_CodiciErrore = lRiscontro.LeggiRisposta(lRisposta, LOG, lNome, "Verifica stato fatture elettroniche")
                If lStato = GS_ElaboraRisposta_CodiciErrore.NessunErrore Then
                    'Restituisce le righe di dati
                    For li As Integer = 0 To lRiscontro.RighePersonalizzate.Count - 1
                        lRisposta = lRiscontro.RighePersonalizzate(li)

                        'Riempie l'ultimo campo, non sempre restituito.
                        If lRisposta.StartsWith("02") Then
                            ' Some '02' rows arrive without their last field. One separator is
                            ' appended when there are fewer than 10 fields, so a row with 9 fields
                            ' gains an empty 10th and index 9 exists for Sito_AggiornaDatiSDI.
                            If UBound(lRisposta.Split("|"c)) < 9 Then
                                lRisposta &= "|"
                                lRiscontro.RighePersonalizzate(li) = lRisposta
                            End If
                        End If
                    Next li
                    lRet = lRiscontro.RighePersonalizzate
                End If

            End If

        Catch ex As Exception
            lMsg = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, lNome)
            LOG.Add(lMsg)
            If lPercorso <> "" Then
                lMsg = New CMessaggio(Nothing, "URL: " & lPercorso.Split("?"c)(0), lNome)
                LOG.Add(lMsg)
            End If
        End Try

        Return lRet
    End Function
    ''' <summary>
    ''' Applies state rows to the invoices. Fields: 1 type, 2 date, 3 number, 4 supplier tax code, 5
    ''' state code, 6 state time, 7 text, 8 SDI id, 9 last value. A row matches an invoice by SDI
    ''' id, or by type, date and number confirmed through the stored SDI tax code or the
    ''' administrator's fiscal id. Returns True after all rows, and the default False when an
    ''' exception is logged.
    ''' </summary>
    Public Function Sito_AggiornaDatiSDI(ByRef pFattureDaControllare As CPerCollection, Optional pGruppoLog As String = "") As Boolean
        Dim lMsg As CMessaggio
        Dim lListaDaScaricare As List(Of String)

        Dim lCampi() As String

        Dim lStatoSDI As CCatalogo
        Dim lFWeb As CFatturaStudio
        Dim lSDI_Certo As Boolean
        Dim lStrSDI_Rimasto As String

        Try
            lFWeb = Nothing

            lListaDaScaricare = Sito_ScaricaStatoDocumenti(pFattureDaControllare, pGruppoLog)

            For Each lRigaStato As String In lListaDaScaricare
                lCampi = lRigaStato.Split("|"c)

                If lCampi(0) = "02" Then

                    lSDI_Certo = False
                    For Each lFWeb In pFattureDaControllare
                        If lFWeb.SDI_IdWeb <> 0 AndAlso CDbl(lCampi(8)) = lFWeb.SDI_IdWeb Then
                            lSDI_Certo = True
                        ElseIf lFWeb.LinkTipoFattura.Valore = lCampi(1) AndAlso lFWeb.Data = CDate(lCampi(2)) AndAlso lFWeb.NumeroConSigla = lCampi(3).Replace(cSOSTITUTO_SEPARATORE, "|") Then
                            'Serve una conferma sul codice fiscale del prestatore
                            lStrSDI_Rimasto = lCampi(4).ToLower
                            If lFWeb.SDI_CF.ToLower = lStrSDI_Rimasto OrElse lFWeb.LinkAmministratore.LinkAnagrafica.GetCF_IVA_PerFiscali.ToLower = lStrSDI_Rimasto Then
                                lSDI_Certo = True
                            End If


                        End If

                        ' The loop stops on the first confident match and leaves lFWeb on that
                        ' invoice. Without a match, lFWeb is the last invoice the loop visited.
                        If lSDI_Certo Then Exit For

                    Next lFWeb

                    lStatoSDI = CATALOGO_GetStatoSDI(CInt(CSV_LeggiCampoNumerico(lCampi(5))))

                    ' States above 10 are written to the matched invoice. With no match, the
                    ' invoice lFWeb is on is set to the undefined state and keeps its update time.
                    ' States up to 10 are written only to a matched invoice whose current state is
                    ' neither 10 nor the same value.
                    If lStatoSDI.Valore > 10 Then

                        If Not lSDI_Certo Then
                            lFWeb.AggiornaStatoSDI(lFWeb.OraAggiornamento, CATALOGO_GetStatoSDI(eSDI_StatoXML.Non_Definito), "", 0, "", "", True, LOG, pGruppoLog)
                        Else

                            lFWeb.AggiornaStatoSDI(CSV_LeggiCampoData(lCampi(6), Nothing), lStatoSDI, lCampi(7).Replace(cSOSTITUTO_SEPARATORE, "|"), CInt(CSV_LeggiCampoNumerico(lCampi(8))), lCampi(4), lCampi(9), True, LOG, pGruppoLog)

                        End If

                    Else
                        Dim lAggiornaDAta As Boolean = False
                        'Possono esserci piu FWeb che coinvolgono un flusso
                        If AssignedAndSet(lFWeb.LinkStatoSDI) Then
                            If lFWeb.LinkStatoSDI.Valore = 10 Then
                                lAggiornaDAta = True
                            ElseIf lFWeb.LinkStatoSDI.Valore = lStatoSDI.Valore Then
                                lAggiornaDAta = True

                            End If
                        End If
                        If Not lAggiornaDAta AndAlso lSDI_Certo Then
                            lFWeb.AggiornaStatoSDI(CSV_LeggiCampoData(lCampi(6), Nothing), lStatoSDI, lCampi(7).Replace(cSOSTITUTO_SEPARATORE, "|"), CInt(CSV_LeggiCampoNumerico(lCampi(8))), lCampi(4), lCampi(9), True, LOG, pGruppoLog)
                        End If
                    End If

                Else
                    lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Formato riga ""STATO (02)"" non corretto", pGruppoLog)
                    LOG.Add(lMsg)

                End If

            Next lRigaStato
            Return True
        Catch ex As Exception
            lMsg = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, pGruppoLog)
            LOG.Add(lMsg)
        End Try

    End Function


    ''' <summary>
    ''' Downloads the pipe-separated rows describing the documents received in the period, for the
    ''' selected buildings and suppliers. A missing start date falls back to the fixed start and a
    ''' missing end date to today. Buildings are sent by tax code, suppliers by tax code and by 'IT'
    ''' plus VAT number. An empty list comes back on any error or when there is no working folder.
    ''' </summary>
    Public Function Sito_ScaricaDatiFattureRicevute(Optional pGruppoLog As String = "", Optional pTitolo As String = "") As List(Of String)
        Dim lPercorso As String
        Dim lMsg As CMessaggio

        Dim lCartella As String = GetCartellaLavoro
        Dim lNomeFile As String


        Dim lRet As New List(Of String)

        Dim lFrmAttesa As frmAttesa = Nothing
        Dim lGruppoLog As String = pGruppoLog
        Dim lTitolo As String = pTitolo

        If lCartella <> "" Then
            If lTitolo = "" Then lTitolo = "Verifica fatture elettroniche presenti sul server"
            'Contiene la lista di righe ricevute dal server, ogni riga contiene tutti i parametri della fattura



            If lGruppoLog = "" Then lGruppoLog = lTitolo


            Dim lDataAziendale As Date
            Dim lDataFino As Date
            Dim lCommittente As String
            Dim lKeyCommittente = New List(Of String)
            Dim lKeyFornitore = New List(Of String)
            If DataInizio <> Date.MinValue Then
                lDataAziendale = DataInizio
            Else
                ' CDate reads this literal with the current culture's date rules.
                lDataAziendale = CDate("01/01/2019")
            End If

            If DataFine <> Date.MinValue Then
                lDataFino = DataFine
            Else
                lDataFino = Today.Date
            End If

            If LinkImpostazioniDownload.Condomini.Count > 0 Then
                For Each lCondominio As CCondominio In LinkImpostazioniDownload.Condomini
                    lCommittente = lCondominio.CodiceFiscale
                    If Not lKeyCommittente.Contains(lCommittente) Then
                        lKeyCommittente.Add(lCommittente)
                    End If
                Next lCondominio
            End If
            If LinkImpostazioniDownload.Fornitori.Count > 0 Then

                For Each lAnagrafica As CAnagrafica In LinkImpostazioniDownload.Fornitori
                    lCommittente = lAnagrafica.CodiceFiscale
                    If lCommittente <> "" Then
                        If Not lKeyFornitore.Contains(lCommittente) Then
                            lKeyFornitore.Add(lCommittente)
                        End If
                    End If
                    lCommittente = lAnagrafica.PartitaIva
                    If lCommittente <> "" Then
                        lCommittente = "IT" & lCommittente
                        If Not lKeyFornitore.Contains(lCommittente) Then
                            lKeyFornitore.Add(lCommittente)
                        End If
                    End If
                Next lAnagrafica
            End If

            lNomeFile = lCartella & "\dati_fatture.txt"
            ' The previous answer file is deleted first, so a failed download cannot pass the
            ' FILE_EsisteNonVuoto check with old data.
            FILE_Delete(lNomeFile, "", LOG, lGruppoLog)
            Try

                lFrmAttesa = New frmAttesa
                lFrmAttesa.Mostra(lTitolo, "Download dati")

                If Not gLauncherConnesso Then

                    lPercorso = LinkImpostazioniServizio.URL_IAF & "/download_dati_fatture.php?" & WEB_StringaLogin(Nothing)
                    lPercorso &= "&data_inizio=" & FormattaData(lDataAziendale, eTipoFormatoData.eTFD_GecoonlineConOra)
                    lPercorso &= "&data_fine=" & FormattaData(lDataFino, eTipoFormatoData.eTFD_GecoonlineConOra)
                    If lKeyCommittente.Count > 0 Then
                        lPercorso &= "&committenti=(" & ListOf_CreaStringaSeparata(lKeyCommittente, ",") & ")"
                    End If
                    If lKeyFornitore.Count > 0 Then
                        lPercorso &= "&prestatori=(" & ListOf_CreaStringaSeparata(lKeyFornitore, ",") & ")"
                    End If


                    My.Computer.Network.DownloadFile(lPercorso, lNomeFile, "", "", False, LinkImpostazioniGlobali.Timeout, True)

                Else
                    Dim lEsito As CEsitoOperazione(Of CMessaggioRispostaElencoFatture) = System.Threading.Tasks.Task.Run(Async Function() Await Launcher_EFatt_DownloadDatiFatture(lDataAziendale, lDataFino, lKeyCommittente, lKeyFornitore)).Result
                    Launcher_MostraEsitoGlobale_Old(lEsito, lTitolo, LOG, lGruppoLog)
                    If CType(lEsito, CEsitoOperazione).IsOk Then
                        FILE_WriteAllText(lNomeFile, lEsito.GetdatoAggiuntivoTipizzato.DatiFatture, False, "", Nothing, LOG, lGruppoLog)

                    End If

                End If

                ' Rows are returned only for a non-empty answer with a no-error status.
                If FILE_EsisteNonVuoto(lNomeFile) Then
                    Dim lRiscontro As New CGestoreServizi_ElaboraRisposta
                    Dim lRisposta As String = FILE_ReadAllText(lNomeFile, System.Text.Encoding.UTF7, False, LOG, lGruppoLog)
                    Dim lStato As GS_ElaboraRisposta_CodiciErrore = lRiscontro.LeggiRisposta(lRisposta, LOG, lGruppoLog, lTitolo)
                    If lStato = GS_ElaboraRisposta_CodiciErrore.NessunErrore Then
                        lRet = lRiscontro.RighePersonalizzate
                    End If

                End If

            Catch ex As Exception

                lMsg = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, lGruppoLog)
                LOG.Add(lMsg)
                If lPercorso <> "" Then
                    lMsg = New CMessaggio(Nothing, "URL: " & lPercorso.Split("?"c)(0), lGruppoLog)
                    LOG.Add(lMsg)
                End If
            End Try

            If Not lFrmAttesa Is Nothing Then
                lFrmAttesa.Close()
                lFrmAttesa = Nothing
            End If


        End If


        Return lRet

    End Function

    ''' <summary>
    ''' Verifica l'identificativo di un gestore di flussi di fatture
    ''' </summary>
    ''' <param name="pCF"></param>
    ''' <param name="pIVA"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetIdentificatoreFornitore(pCF As String, pIVA As String) As String
        ' Joins tax code and VAT number with ' - ', so 'C' and 'V' give 'C - V'. Flows and
        ' suppliers are compared on this string, ignoring case, so every side must build it
        ' through this method.
        Return Txt_ConcatenaStringa(pCF, pIVA, " - ")
    End Function

    ''' <summary>
    ''' Turns every invoice body of an XML file into a ';'-separated line of withholding data per
    ''' payee. The columns are: customer tax code; supplier tax code or VAT; surname or company
    ''' name; first name; sex, birth date, birth town and province from the tax code; payment
    ''' reason; gross; amount not subject by convention; a blank column; amount not subject;
    ''' taxable; withholding. Lines are joined by CRLF; an error is logged to pLog and an empty
    ''' string is returned.
    ''' </summary>
    Public Function ConvertiXML_In_CSV(pFile As String, ByRef pLog As List(Of CMessaggio), pGruppoLog As String) As String
        Dim lRiga As String = ""
        Dim lRet As String
        Dim lMsg As CMessaggio

        lRet = ""

        Try
            Dim lDocumento As New Xml.XmlDocument

            lDocumento.Load(pFile)

            Dim lNodoPrincipale As Xml.XmlNode
            Dim lNodoHeader As Xml.XmlNode

            lNodoPrincipale = GetNodoPrincipale(lDocumento)

            If Not lNodoPrincipale Is Nothing Then
                lNodoHeader = GetNodoHeader(lNodoPrincipale)
                If Not lNodoHeader Is Nothing Then
                    Dim lNodoCedentePrestatore As Xml.XmlNode
                    Dim lNodoCessionarioCommittente As Xml.XmlNode
                    lNodoCedentePrestatore = GetNodoCedentePrestatore(lNodoHeader)
                    'Riconoscimento del fornitore
                    Dim lCF_Prestatore As String = ""
                    Dim lPiva_Presta As String = ""


                    Dim lIdentificativoFornitore As String
                    Dim lStato As String = ""

                    XML_CedentePrestatore_GetCFPIVA(lNodoCedentePrestatore, lPiva_Presta, lCF_Prestatore, lStato)


                    lIdentificativoFornitore = GetIdentificatoreFornitore(lCF_Prestatore, lPiva_Presta)
                    lNodoCessionarioCommittente = lNodoHeader.SelectSingleNode("CessionarioCommittente")
                    '***************************
                    Dim lRazSoc As String = ""
                    Dim lCognome As String
                    Dim lNome As String


                    XML_CedentePrestatore_GetRagioneSocialeCognomeNome(lNodoCedentePrestatore, lRazSoc, lCognome, lNome)

                    Dim lFornitoreNuovo As CFattureTelematiche_Fornitore
                    lFornitoreNuovo = New CFattureTelematiche_Fornitore
                    lFornitoreNuovo.RagioneSociale = lRazSoc
                    lFornitoreNuovo.PartitaIVA = lPiva_Presta
                    lFornitoreNuovo.CodiceFiscale = lCF_Prestatore

                    For Each lNodoFatturaBody As Xml.XmlNode In lNodoPrincipale.SelectNodes("FatturaElettronicaBody")

                        Dim lFatturaTrovata As CFattureTelematiche_FatturazioneElettronica_Fattura

                        lFatturaTrovata = CreaFatturaElettronicaDaXML(lFornitoreNuovo, lNodoFatturaBody, lNodoCedentePrestatore, lNodoCessionarioCommittente, pGruppoLog, pFile)

                        If Not lFatturaTrovata Is Nothing Then
                            Dim lListaFiltrata As New List(Of String)
                            Dim lDatiMP As String = ""
                            Dim lRigaMP As New CEntratel_CU_DatiContabiliPercipiente
                            Dim lMinimo As eTipoDettaglioRitenutaOperata = eTipoDettaglioRitenutaOperata.eNormale
                            ' Suppliers under the flat-rate regime and non-Italian suppliers are
                            ' computed with the minimum type.
                            If FISCALI_IsRegimeMinimi(lFatturaTrovata.LinkRegimeFiscale) OrElse lStato <> "IT" Then
                                lMinimo = eTipoDettaglioRitenutaOperata.eMinimo
                            End If
                            lRigaMP.Inizializza(lMinimo, lFatturaTrovata.ImportoRitenutaAcconto, lFatturaTrovata.ImportoImponibile, lFatturaTrovata.ImportoNonImponibile, lFatturaTrovata.ImportoRitenutaPrevidenziale, FISCALI_IsCassaPrevidenzialeProfessionale(lFatturaTrovata.LinkTipoCassaPrevidenziale), 1, 2, lStato = "IT")

                            With lListaFiltrata
                                .Add(lFatturaTrovata.CodiceFiscaleCondominio)
                                If lFatturaTrovata.LinkFornitore.CodiceFiscale <> "" Then
                                    .Add(lFatturaTrovata.LinkFornitore.CodiceFiscale)
                                Else
                                    .Add(lFatturaTrovata.LinkFornitore.PartitaIVA)
                                End If

                                If lCognome <> "" Then
                                    .Add(lCognome)
                                Else
                                    .Add(lFatturaTrovata.LinkFornitore.RagioneSociale)
                                End If

                                .Add(lNome)

                                Dim lDatiCodiceFiscale As DatiCodiceFiscaleScorporato
                                lDatiCodiceFiscale = Nothing
                                If ValidazioneCodiceFiscale(lFatturaTrovata.LinkFornitore.CodiceFiscale) Then
                                    lDatiCodiceFiscale = CF_Scorpora(lFatturaTrovata.LinkFornitore.CodiceFiscale)
                                End If
                                ' When validation fails, the structure keeps its default value, so
                                ' CF_Completo is Nothing, which VB compares equal to an empty
                                ' string, and four blank columns are written.
                                If lDatiCodiceFiscale.CF_Completo <> "" Then

                                    .Add(SESSO_GetMF(lDatiCodiceFiscale.Sesso))
                                    .Add(lDatiCodiceFiscale.DataNascita)
                                    .Add(lDatiCodiceFiscale.DatiComuneNascita.Nome.ToUpper)
                                    .Add(lDatiCodiceFiscale.DatiComuneNascita.Provincia.ToUpper)
                                Else
                                    .Add("")
                                    .Add("")
                                    .Add("")
                                    .Add("")
                                End If


                                .Add(lFatturaTrovata.CausalePagamentoRA)
                                .Add(lRigaMP.Lordo)
                                .Add(lRigaMP.ImportoNonSoggettoRAPerConvenzione)
                                .Add("")
                                .Add(lRigaMP.ImportoNonSoggettoRA)
                                .Add(lRigaMP.Imponibile)
                                .Add(lRigaMP.ImportoRA)
                            End With
                            lDatiMP = Txt_CreaStringaSeparata(";", lListaFiltrata, " ", vbCrLf, "  ")
                            lRet = Txt_ConcatenaStringa(lRet, lDatiMP, vbCrLf)

                        End If
                    Next lNodoFatturaBody

                    ' The result is copied only after all bodies are done, so an exception
                    ' part-way returns an empty string.
                    lRiga = lRet
                End If
            End If
        Catch ex As Exception
            lMsg = New CMessaggio(My.Resources.Lvw_Errore16, ex.Message, pGruppoLog)
            pLog.Add(lMsg)
        End Try

        Return lRiga
    End Function

    Public Function GetNodoPrincipale(pDocumento As Xml.XmlDocument) As Xml.XmlNode

        Dim li As Integer
        Dim lNodo As Xml.XmlNode

        ' Returns the first child of the document that has a FatturaElettronicaHeader child, so
        ' the XML declaration and any nodes before the root are skipped.
        For li = 0 To pDocumento.ChildNodes.Count
            lNodo = pDocumento.ChildNodes(li)
            If Not lNodo Is Nothing Then
                If Not lNodo.SelectSingleNode("FatturaElettronicaHeader") Is Nothing Then
                    Return lNodo
                End If

            End If
        Next li
        Return Nothing

    End Function
    Public Function GetNodoHeader(ByRef pNodoPrincipale As Xml.XmlNode) As Xml.XmlNode

        Return pNodoPrincipale.SelectSingleNode("FatturaElettronicaHeader")

    End Function
    ''' <summary>
    ''' Document overload: goes from the root to the header to CedentePrestatore, and returns
    ''' Nothing when any step is missing.
    ''' </summary>
    Public Function GetNodoCedentePrestatore(ByRef pDocumento As Xml.XmlDocument) As Xml.XmlNode
        Dim lNodoPrincipale As Xml.XmlNode

        lNodoPrincipale = GetNodoPrincipale(pDocumento)
        If Not lNodoPrincipale Is Nothing Then
            lNodoPrincipale = GetNodoHeader(lNodoPrincipale)
            If Not lNodoPrincipale Is Nothing Then
                Return GetNodoCedentePrestatore(lNodoPrincipale)
            End If
        End If
        Return Nothing

    End Function
    Public Function GetNodoCedentePrestatore(ByRef pNodoHeader As Xml.XmlNode) As Xml.XmlNode

        Return pNodoHeader.SelectSingleNode("CedentePrestatore")

    End Function
    Public Function GetNodoContatti(ByRef pNodoPadre As Xml.XmlNode) As Xml.XmlNode

        Return pNodoPadre.SelectSingleNode("Contatti")

    End Function
    ''' <summary>
    ''' Copies the address fields of a Sede node into the address and then calls Completa. A Nothing
    ''' node leaves the address as it was.
    ''' </summary>
    Public Sub AggiornaIndirizzoDaNodoSede(ByRef pIndirizzoDaAggiornare As CIndirizzo, ByRef pNodoSede As Xml.XmlNode)

        If Not pNodoSede Is Nothing Then
            pIndirizzoDaAggiornare.Indirizzo = XML_InnerText(pNodoSede, "Indirizzo")
            pIndirizzoDaAggiornare.NumeroCivico = XML_InnerText(pNodoSede, "NumeroCivico")
            pIndirizzoDaAggiornare.CAP = XML_InnerText(pNodoSede, "CAP")
            pIndirizzoDaAggiornare.Comune = XML_InnerText(pNodoSede, "Comune")
            pIndirizzoDaAggiornare.Provincia = XML_InnerText(pNodoSede, "Provincia")
            pIndirizzoDaAggiornare.CodiceNazione = XML_InnerText(pNodoSede, "Nazione")
            pIndirizzoDaAggiornare.Completa()
        End If

    End Sub

    ''' <summary>
    ''' Fills a supplier record from the XML supplier node: marks it as a supplier with category
    ''' '01', sets tax codes and names, and takes birth data from a valid tax code. Regime and
    ''' pension fund come from the invoice; when no invoice is given, only the regime is read from
    ''' the XML. It then writes domicile, residence and postal addresses and contacts, and always
    ''' returns True.
    ''' </summary>
    Public Function AggiornaFornitoreConDatiEFatt(ByRef pFornitore As CAnagrafica, ByRef pNodoCedentePrestatore As Xml.XmlNode, pEFatt As CFattureTelematiche_FatturazioneElettronica_Fattura) As Boolean


        pFornitore.Fornitore = True
        pFornitore.LinkCategoria = MainDB.TrovaCollezioneGlobale("TipiCategorie").TrovaIlPrimoDalValoreDelCampo("Valore", "01")
        ' The properties are passed ByRef, so VB copies the values the readers write back into the
        ' supplier.
        XML_CedentePrestatore_GetCFPIVA(pNodoCedentePrestatore, pFornitore.PartitaIva, pFornitore.CodiceFiscale)
        XML_CedentePrestatore_GetRagioneSocialeCognomeNome(pNodoCedentePrestatore, pFornitore.RagioneSociale, pFornitore.Cognome, pFornitore.Nome)




        'Recupero dei dati dell'indirizzo da XML
        Dim lIndirizzoDomicilio As CIndirizzo
        Dim lIndirizzoResidenza As CIndirizzo
        Dim lIndirizzoPostale As CIndirizzo

        'Verifica del CF 

        Dim lDatiCodiceFiscale As DatiCodiceFiscaleScorporato
        If ValidazioneCodiceFiscale(pFornitore.CodiceFiscale) Then
            lDatiCodiceFiscale = CF_Scorpora(pFornitore.CodiceFiscale)
            ' Birth place, province, date and sex are overwritten only when the tax code validates
            ' and decodes completely.
            If lDatiCodiceFiscale.CF_Completo <> "" Then
                pFornitore.LuogoNascita = lDatiCodiceFiscale.DatiComuneNascita.Nome.ToUpper
                pFornitore.ProvinciaNascita = lDatiCodiceFiscale.DatiComuneNascita.Provincia.ToUpper

                pFornitore.DataNascita = lDatiCodiceFiscale.DataNascita
                pFornitore.LinkSesso = lDatiCodiceFiscale.Sesso
            End If

        End If

        Dim lDatiAnagrafici As Xml.XmlNode
        If Not pEFatt Is Nothing Then
            pFornitore.LinkRegimeFiscale = pEFatt.LinkRegimeFiscale
            pFornitore.LinkTipoCassaPrevidenziale = pEFatt.LinkTipoCassaPrevidenziale
        Else
            lDatiAnagrafici = pNodoCedentePrestatore.SelectSingleNode("DatiAnagrafici")
            If lDatiAnagrafici Is Nothing Then lDatiAnagrafici = pNodoCedentePrestatore

            If Not lDatiAnagrafici Is Nothing Then
                pFornitore.LinkRegimeFiscale = MainDB.TrovaCollezioneGlobale("RegimeFiscale").TrovaIlPrimoDalValoreDelCampo("Valore", XML_InnerText(lDatiAnagrafici, "RegimeFiscale"))
            End If
        End If



        ' The domicile is filled from Sede and cloned into the residence and postal addresses,
        ' each of which then gets its own address type. Addresses that already have an id are
        ' forced to modified so the cloned values are saved.
        lIndirizzoDomicilio = pFornitore.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Domicilio)

        AggiornaIndirizzoDaNodoSede(lIndirizzoDomicilio, pNodoCedentePrestatore.SelectSingleNode("Sede"))

        lIndirizzoResidenza = pFornitore.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Residenza)
        lIndirizzoDomicilio.Clona(False, lIndirizzoResidenza)
        lIndirizzoResidenza.LinkTipoIndirizzo = MainDB.TrovaCollezioneGlobale("TipiIndirizzi").TrovaIlPrimoDalValoreDelCampo("Valore", eTipoIndirizzo.eTI_Residenza)
        If lIndirizzoResidenza.Id <> 0 Then lIndirizzoResidenza.ForzaStato(PerState.psModifica)

        lIndirizzoPostale = pFornitore.GetIndirizzoPerTipo(eTipoIndirizzo.eTI_Postale)
        lIndirizzoDomicilio.Clona(False, lIndirizzoPostale)
        lIndirizzoPostale.LinkTipoIndirizzo = MainDB.TrovaCollezioneGlobale("TipiIndirizzi").TrovaIlPrimoDalValoreDelCampo("Valore", eTipoIndirizzo.eTI_Postale)
        If lIndirizzoPostale.Id <> 0 Then lIndirizzoPostale.ForzaStato(PerState.psModifica)

        '****************************************
        '******** gestisci indirizzo e recapiti ************
        '****************************************

        Dim lNodoContatti As Xml.XmlNode
        Dim lRecapito As CRecapito
        Dim lStr As String
        Dim lCatRecapito As CCatalogo
        'Aggiorna i dati del fornitore
        lNodoContatti = GetNodoContatti(pNodoCedentePrestatore)
        ' Contacts are added only when missing. Telephone and fax are cleaned first; the telephone
        ' is checked without a type, while fax and email are checked together with their type.
        If Not lNodoContatti Is Nothing Then
            lStr = XML_InnerText(lNodoContatti, "Telefono")
            If lStr <> "" Then
                lStr = RECAPITO_RipulisciNumeroTelefono(lStr)
                If pFornitore.EsisteRecapito(lStr) Is Nothing Then
                    lRecapito = pFornitore.Recapiti.AggiungiNuovo
                    lRecapito.ValoreVoce = lStr
                    lRecapito.LinkTipoRecapito = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "Tel")
                End If
            End If
            lStr = XML_InnerText(lNodoContatti, "Fax")
            If lStr <> "" Then
                lCatRecapito = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "Fax")
                lStr = RECAPITO_RipulisciNumeroTelefono(lStr)
                If pFornitore.EsisteRecapito(lStr, lCatRecapito) Is Nothing Then
                    lRecapito = pFornitore.Recapiti.AggiungiNuovo
                    lRecapito.ValoreVoce = lStr
                    lRecapito.LinkTipoRecapito = lCatRecapito
                End If
            End If

            lStr = XML_InnerText(lNodoContatti, "Email")
            If lStr <> "" Then
                lCatRecapito = MainDB.TrovaCollezioneGlobale("TipiRecapiti").TrovaIlPrimoDalValoreDelCampo("Valore", "Email")
                If pFornitore.EsisteRecapito(lStr, lCatRecapito) Is Nothing Then
                    lRecapito = pFornitore.Recapiti.AggiungiNuovo
                    lRecapito.ValoreVoce = lStr
                    lRecapito.LinkTipoRecapito = lCatRecapito
                End If
            End If
        End If
        Return True

    End Function

    ''' <summary>
    ''' Collects the suppliers present in the flows. When Flussi is empty the files are downloaded
    ''' first; otherwise the working paths of the existing flows are used, which covers files added
    ''' by hand. Each file is matched to its flow, archived and decoded, read, and its supplier
    ''' resolved against the registry. At the end the flows are sorted by supplier into TmpFlussi,
    ''' the order ScaricaFattureDisponibili depends on.
    ''' </summary>
    Public Overrides Function ScaricaFornitoriDisponibili(Optional ByRef pFornitore As CAnagrafica = Nothing, Optional ByRef pCondominio As CCondominio = Nothing, Optional pGruppoLog As String = "") As Boolean

        Dim lFornitoreDisponibile As CFattureTelematiche_Fornitore
        Dim lMsg As CMessaggio = Nothing
        Dim lNodoPrincipale As Xml.XmlNode
        Dim lNodoHeader As Xml.XmlNode
        Dim lNodoCedentePrestatore As Xml.XmlNode
        Dim lConteggio As Integer = 0
        Dim lTotale As Integer
        Dim lFrmAttesa As frmAttesa = Nothing
        Dim lFlusso As CEFATT_FlussoWeb
        Dim lListaFile As New List(Of String)
        Dim lStr As String
        Dim lFileCorrente As String = ""
        Dim lPosizione As Integer
        Dim lIdFlusso As String
        Dim lComparer As CPerElementItemComparer
        Dim lXMLDecodificato As String
        Dim lCF As String
        Dim lPIVA As String
        Dim lIdentificativo As String
        Dim lRagioneSociale As String
        Dim lCognome As String
        Dim lNome As String
        Dim lRiferimentoFiscale As String
        Dim lFornitoriGeCo As CPerCollection

        Try
            lFrmAttesa = New frmAttesa
            If Flussi.Count = 0 Then
                lListaFile = Sito_ScaricaFileXML(pGruppoLog)
            Else
                For Each lFlusso In Flussi
                    lListaFile.Add(lFlusso.PercorsoLavoro)
                Next lFlusso
            End If

            If lListaFile.Count > 0 Then
                lConteggio = 0
                ' The progress total counts flows, which can differ from the number of files
                ' returned by the download.
                lTotale = Flussi.Count
                For Each lFileCorrente In lListaFile
                    lConteggio += 1
                    lFrmAttesa.Mostra("Elaborazione file XML " & lConteggio & "/" & lTotale)

                    lFlusso = Nothing
                    lStr = My.Computer.FileSystem.GetName(lFileCorrente)
                    ' Archived names start with the flow id and an underscore, so '77_a.xml' gives
                    ' flow id 77. When that fails, the flow is found by its working path, which is
                    ' how files added by hand are matched.
                    lPosizione = lStr.IndexOf("_")
                    If lPosizione <> -1 Then
                        lIdFlusso = lStr.Substring(0, lPosizione)
                        lFlusso = GetFlussoWeb(lIdFlusso)
                    End If
                    If lFlusso Is Nothing Then
                        lFlusso = GetFlussoWeb("", lFileCorrente, "")
                    End If

                    If lFlusso Is Nothing Then
                        If MainController.IsDebugging Then
                            Stop
                        End If
                        lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Flusso non trovato per il file: " & lFileCorrente, pGruppoLog)
                        LOG.Add(lMsg)
                    Else
                        ' Flows with an id and an archive path are copied to the shared archive
                        ' when missing. A signed archive is also decoded once to the XML name next
                        ' to it: '.p7m' is removed and '.xml' added when needed.
                        If lFlusso.IdFlusso <> "" AndAlso lFlusso.PercorsoArchiviato <> "" Then
                            'Archivia il file nella cartella condivisa
                            If Not My.Computer.FileSystem.FileExists(lFlusso.PercorsoArchiviato) AndAlso Not MSCopyFile(lFileCorrente, lFlusso.PercorsoArchiviato, lMsg) Then
                                lMsg.Gruppo = pGruppoLog
                                LOG.Add(lMsg)
                                lMsg = New CMessaggio(Nothing, " - " & My.Computer.FileSystem.GetName(lFileCorrente) & " - impossibile archiviare il file nella cartella condivisa", pGruppoLog)
                                LOG.Add(lMsg)
                            End If

                            If lFlusso.PercorsoArchiviato.ToLower.EndsWith(".p7m") Then
                                lXMLDecodificato = lFlusso.PercorsoArchiviato.ToLower.Replace(".p7m", "")
                                If Not lXMLDecodificato.ToLower.EndsWith(".xml") Then lXMLDecodificato &= ".xml"
                                If Not My.Computer.FileSystem.FileExists(lXMLDecodificato) AndAlso Not OPENSSL_Decodifica(lFlusso.PercorsoArchiviato, lXMLDecodificato, lStr, True) AndAlso MainController.IsDebugging Then
                                    Stop
                                End If
                            End If
                        End If

                        ' The file, signed or plain, is loaded into the flow's XMLDocument, which
                        ' GetNodoPrincipale then searches.
                        If lFlusso.CaricaFileXML_P7M(lFileCorrente, LOG, "Lettura file fattura elettronica") Then
                            lNodoPrincipale = GetNodoPrincipale(lFlusso.XMLDocument)
                            If lNodoPrincipale IsNot Nothing Then
                                lNodoHeader = GetNodoHeader(lNodoPrincipale)
                                If lNodoHeader IsNot Nothing Then
                                    lNodoCedentePrestatore = GetNodoCedentePrestatore(lNodoHeader)
                                    If lNodoCedentePrestatore IsNot Nothing Then
                                        'Riconoscimento del fornitore
                                        lCF = ""
                                        lPIVA = ""
                                        XML_CedentePrestatore_GetCFPIVA(lNodoCedentePrestatore, lPIVA, lCF)
                                        lIdentificativo = GetIdentificatoreFornitore(lCF, lPIVA)

                                        lRagioneSociale = ""
                                        lCognome = ""
                                        lNome = ""
                                        XML_CedentePrestatore_GetRagioneSocialeCognomeNome(lNodoCedentePrestatore, lRagioneSociale, lCognome, lNome)

                                        ' A non-empty supplier identifier read from the XML
                                        ' overwrites the flow's identifier whenever the two
                                        ' differ, so the flow follows the file rather than the
                                        ' server row.
                                        If lIdentificativo <> "" Then
                                            If lFlusso.IdentificativoPrestatore.ToLower <> lIdentificativo.ToLower Then
                                                If lFlusso.IdentificativoPrestatore = "" Then
                                                    lFlusso.IdentificativoPrestatore = lIdentificativo
                                                Else
                                                    lFlusso.IdentificativoPrestatore = lIdentificativo
                                                    If MainController.IsDebugging Then
                                                        If lFlusso.Data.Year >= 2019 Then
                                                            Stop
                                                        End If
                                                    End If
                                                End If
                                            End If

                                            ' Reference text for messages: an empty tax code with
                                            ' VAT 123 gives 'C.F. vuoto oppure 123 - P.IVA 123'.
                                            lRiferimentoFiscale = "C.F. " & IIf(lCF = "", "vuoto" & IIf(lPIVA <> "", " oppure " & lPIVA.ToUpper, ""), lCF.ToUpper)
                                            lRiferimentoFiscale = lRiferimentoFiscale & " - P.IVA " & IIf(lPIVA = "", "vuota", lPIVA.ToUpper)

                                            ' Exactly one registry supplier must match. None logs
                                            ' a request to choose one; several log a duplicate
                                            ' message once; exactly one creates the available
                                            ' suppliers that are not listed yet.
                                            lFornitoriGeCo = GetFornitoriGeCo(lCF, lPIVA, False)
                                            If lFornitoriGeCo.Count = 0 Then
                                                lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Indicare il fornitore che rappresenta " & lRagioneSociale, pGruppoLog)
                                                lMsg.Categoria = eCategoriaMessaggioLog.EFATT_FornitoreNonTrovato
                                                lMsg.TAG = lFlusso
                                                LOG.Add(lMsg)

                                                lMsg = New CMessaggio(Nothing, " - file " & My.Computer.FileSystem.GetName(lFlusso.PercorsoXMLDaLeggere), pGruppoLog)
                                                lMsg.Categoria = eCategoriaMessaggioLog.EFATT_FornitoreNonTrovato
                                                lMsg.TAG = lFlusso
                                                LOG.Add(lMsg)

                                                lStr = "Necessario fornitore con " & lRiferimentoFiscale
                                                If lPIVA <> "" AndAlso lCF <> "" Then
                                                    lStr = lStr & " o con P.IVA " & lPIVA
                                                End If
                                                lMsg = New CMessaggio(Nothing, " - " & lStr, pGruppoLog)
                                                lMsg.Categoria = eCategoriaMessaggioLog.EFATT_FornitoreNonTrovato
                                                lMsg.TAG = lFlusso
                                                LOG.Add(lMsg)

                                            ElseIf lFornitoriGeCo.Count > 1 Then
                                                lStr = "Sono presenti più fornitori con " & lRiferimentoFiscale
                                                If lPIVA <> "" And lCF <> "" Then
                                                    lStr = lStr & " o con C.F. " & lCF
                                                    lStr = lStr & " / P.IVA " & lPIVA
                                                End If
                                                lMsg = New CMessaggio(My.Resources.Lvw_Errore16, lStr, pGruppoLog)
                                                lMsg.Categoria = eCategoriaMessaggioLog.EFATT_FornitoreDuplicato
                                                lMsg.TAG = lFornitoriGeCo
                                                If LOG_TrovaElemento(LOG, lMsg) Is Nothing Then
                                                    LOG.Add(lMsg)
                                                End If
                                            Else
                                                For Each lFornitoreDisponibile In CreaFornitori(lIdentificativo, lRagioneSociale, lCF, lPIVA, lFornitoriGeCo)
                                                    If GetFornitoreDisponibile(lFornitoreDisponibile.Identificatore) Is Nothing Then
                                                        FornitoriDisponibili.AggiungiNuovo(lFornitoreDisponibile)
                                                    End If
                                                Next lFornitoreDisponibile
                                            End If
                                        Else
                                            lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Errore lettura dati ""Prestatore"" nel file " & My.Computer.FileSystem.GetName(lFlusso.PercorsoLavoro), pGruppoLog)
                                            If LOG_TrovaElemento(LOG, lMsg) Is Nothing Then
                                                LOG.Add(lMsg)
                                            End If
                                        End If
                                    Else
                                        lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "File " & My.Computer.FileSystem.GetName(lFlusso.PercorsoLavoro) & ": impossibile trovare il nodo ""CedentePrestatore""", pGruppoLog)
                                        If LOG_TrovaElemento(LOG, lMsg) Is Nothing Then
                                            LOG.Add(lMsg)
                                        End If
                                    End If
                                Else
                                    lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "File " & My.Computer.FileSystem.GetName(lFlusso.PercorsoLavoro) & ": impossibile trovare il nodo ""FatturaElettronicaHeader""", pGruppoLog)
                                    If LOG_TrovaElemento(LOG, lMsg) Is Nothing Then
                                        LOG.Add(lMsg)
                                    End If
                                End If
                            Else
                                lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "File " & My.Computer.FileSystem.GetName(lFlusso.PercorsoLavoro) & ": impossibile trovare il nodo principale", pGruppoLog)
                                If LOG_TrovaElemento(LOG, lMsg) Is Nothing Then
                                    LOG.Add(lMsg)
                                End If
                            End If
                        End If
                    End If
                Next lFileCorrente

                ' Sorting Flussi by Identificativo_Prestatore and copying it into TmpFlussi groups
                ' each supplier's flows together, which ScaricaFattureDisponibili needs in order
                ' to end its scan early.
                lComparer = New CPerElementItemComparer("Identificativo_Prestatore", SortOrder.Ascending, eCPerElementCompareType.Testo, True)
                Flussi.Sort(lComparer)
                TmpFlussi.AggiungiSottoCollezione(Flussi, True, False, False, True)
                TmpFlussi.Sort(lComparer)

                lComparer = New CPerElementItemComparer("Identificatore", SortOrder.Ascending, eCPerElementCompareType.Testo, True)
                FornitoriDisponibili.Sort(lComparer)
            End If

        Catch ex As Exception
            lMsg = New CMessaggio(My.Resources.Lvw_Errore16, "Errore lettura dati fornitori", pGruppoLog)
            LOG.Add(lMsg)
            lMsg = New CMessaggio(Nothing, " - file corrente: " & lFileCorrente, pGruppoLog)
            LOG.Add(lMsg)
            lMsg = New CMessaggio(Nothing, " - " & ex.Message, pGruppoLog)
            LOG.Add(lMsg)
        End Try

        If Not lFrmAttesa Is Nothing Then
            lFrmAttesa.Close()
            lFrmAttesa = Nothing
        End If
        ' Returns True even after errors have been logged.
        Return True
    End Function
End Class
