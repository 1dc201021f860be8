' Helpers for telematic collection flows and their disposizioni. Three state lists are built
' lazily and cached: the RH states still to process, and the PagoPA states counted as paid or as
' failed. Paired Get/Set methods keep PagoPA dates, codes, description and state inside a
' disposizione's SysUtils text under fixed keys with "|" as separator, so each pair must use the
' same key. Other methods convert between the origin and type enums and catalog codes, split flow
' text into rows and fixed-position fields, and choose the registration date from the operation
' and value dates. StampaBollettiniFreccia builds the FRECCIA bollettini report, with one PDF417
' image per disposizione rendered through ZXing.
Imports MessaggiTrayGeco
Imports System.Collections.Generic
Imports ZXing
Imports ZXing.Common
Imports ZXing.Rendering
Imports System.IO
Imports System.Windows.Forms
Imports System.Drawing

Public Class CGestoreFlussiTelematici

    ''' <summary>
    ''' Caches for the three state lists. Each stays Nothing until its getter first runs, and the
    ''' getter then reuses it for the life of this instance.
    ''' </summary>
    Private mRH_GetStatiInLavorazione As List(Of eFlussoTelematicoStatoDisposizione) = Nothing
    Private mPagoPA_StatiPagati As List(Of eFlussoTelematicoStatoDisposizionePagoPA) = Nothing
    Private mPagoPA_GetStatiInErrore As List(Of eFlussoTelematicoStatoDisposizionePagoPA) = Nothing

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Builds the list on the first call and returns the same List object on every later call, so a
    ''' caller that adds or removes items changes what every later caller sees.
    ''' </summary>
    Public Function RH_GetStatiInLavorazione() As List(Of eFlussoTelematicoStatoDisposizione)
        'Restituisce la lista degli stati in cui prelevare le disposizioni da incassare

        If mRH_GetStatiInLavorazione Is Nothing Then

            ' The list holds exactly two states, Non_Definito and Elaborabile. Disposizioni in any
            ' other state are not among those taken for collection.
            mRH_GetStatiInLavorazione = New List(Of eFlussoTelematicoStatoDisposizione)

            '27/05/2021 - EVO.1013
            'SE IL FILE RH NON RIENTRA IN ALCUN MODO SI DEVONO LASCIARE NON ELABORATE (ETICHETTA NON DEFINITO)

            mRH_GetStatiInLavorazione.Add(eFlussoTelematicoStatoDisposizione.Non_Definito)
            mRH_GetStatiInLavorazione.Add(eFlussoTelematicoStatoDisposizione.Elaborabile)
        End If

        Return mRH_GetStatiInLavorazione

    End Function

    ''' <summary>
    ''' Built lazily like the RH list. The five states added here are the ones counted as collected,
    ''' and the same List instance is returned on each call.
    ''' </summary>
    Public Function PagoPA_GetStatiPagati() As List(Of eFlussoTelematicoStatoDisposizionePagoPA)
        'Restituisce la lista degli stati nei quali le disposizioni sono state incassate

        If mPagoPA_StatiPagati Is Nothing Then
            mPagoPA_StatiPagati = New List(Of eFlussoTelematicoStatoDisposizionePagoPA)
            mPagoPA_StatiPagati.Add(eFlussoTelematicoStatoDisposizionePagoPA.Riversato)           '50
            mPagoPA_StatiPagati.Add(eFlussoTelematicoStatoDisposizionePagoPA.Acquisito_Geco)    '60
            mPagoPA_StatiPagati.Add(eFlussoTelematicoStatoDisposizionePagoPA.Registrato_Geco)   '70
            mPagoPA_StatiPagati.Add(eFlussoTelematicoStatoDisposizionePagoPA.Importato_Geco)    '80
            mPagoPA_StatiPagati.Add(eFlussoTelematicoStatoDisposizionePagoPA.Notificato_Geco)   '90
        End If

        Return mPagoPA_StatiPagati

    End Function

    ''' <summary>
    ''' Scartato and ErroreTecnico are the only failed states. A PagoPA state that is in neither
    ''' this list nor the paid list matches neither check.
    ''' </summary>
    Public Function PagoPA_GetStatiInErrore() As List(Of eFlussoTelematicoStatoDisposizionePagoPA)
        'Restituisce la lista degli stati in cui le disposizioni non sono state incassate

        If mPagoPA_GetStatiInErrore Is Nothing Then
            mPagoPA_GetStatiInErrore = New List(Of eFlussoTelematicoStatoDisposizionePagoPA)
            mPagoPA_GetStatiInErrore.Add(eFlussoTelematicoStatoDisposizionePagoPA.ErroreTecnico)    '100
            mPagoPA_GetStatiInErrore.Add(eFlussoTelematicoStatoDisposizionePagoPA.Scartato)          '40
        End If

        Return mPagoPA_GetStatiInErrore

    End Function

    ''' <summary>
    ''' Reads key PPADataRiversamento from the "|"-separated SysUtils text, passing Date.MinValue as
    ''' the fallback argument.
    ''' </summary>
    Public Function GetDataRiversamentoPagoPA_DaSysUtils(pSysUtils As String) As Date
        'Restituisce la data di riversamento di una disposizione pagoPA
        Return FunzioniEStampeBralaTix.TestoValore_GetValore(pSysUtils, "PPADataRiversamento", "|", Date.MinValue)
    End Function

    ''' <summary>
    ''' The caller's variable receives the rewritten text. The key must stay identical to the one
    ''' read by GetDataRiversamentoPagoPA_DaSysUtils, or a stored date is never found again.
    ''' </summary>
    Public Sub SetDataRiversamentoPagoPA_InSysUtils(ByRef pSysUtils As String, pValore As Date)
        'Imposta la data di riversamento della disposizione
        pSysUtils = FunzioniEStampeBralaTix.TestoValore_SetValore(pSysUtils, "PPADataRiversamento", pValore, "|")
    End Sub

    ''' <summary>
    ''' Same scheme as the riversamento date, under key PPADataPagamento with Date.MinValue as
    ''' fallback.
    ''' </summary>
    Public Function GetDataPagamentoPagoPA_DaSysUtils(pSysUtils As String) As Date
        'Restituisce la data in cui la disposizione è stata pagata
        Return FunzioniEStampeBralaTix.TestoValore_GetValore(pSysUtils, "PPADataPagamento", "|", Date.MinValue)
    End Function

    ''' <summary>
    ''' Writes under the same PPADataPagamento key that the getter reads, and replaces the caller's
    ''' string with the result.
    ''' </summary>
    Public Sub SetDataPagamentoPagoPA_InSysUtils(ByRef pSysUtils As String, pValore As Date)
        'Imposta la data in cui la disposizione è stata pagata
        pSysUtils = FunzioniEStampeBralaTix.TestoValore_SetValore(pSysUtils, "PPADataPagamento", pValore, "|")
    End Sub

    ''' <summary>
    ''' Passes an empty string as the fallback for key PPACodiceRiversamento.
    ''' </summary>
    Public Function GetCodiceRiversamentoPagoPA_DaSysUtils(pSysUtils As String) As String
        'Restituisce il codice del riversamento della disposizione (richiesto per inserirlo eventualmente nella registrazione di prima nota)
        Return FunzioniEStampeBralaTix.TestoValore_GetValore(pSysUtils, "PPACodiceRiversamento", "|", "")
    End Function

    ''' <summary>
    ''' The value is lower-cased before it is stored, so this key only ever receives the lower-case
    ''' form. A Nothing pValore fails on ToLower before anything is written.
    ''' </summary>
    Public Sub SetCodiceRiversamentoPagoPA_InSysUtils(ByRef pSysUtils As String, pValore As String)
        'Imposta il codice del pagamento PagoPA
        pSysUtils = FunzioniEStampeBralaTix.TestoValore_SetValore(pSysUtils, "PPACodiceRiversamento", pValore.ToLower, "|")
    End Sub

    Public Function GetDescrizioneStatoPagoPA_DaSysUtils(pSysUtils As String) As String
        ' Reads the state description under StatoPagoPADescrizione, with an empty string as
        ' fallback. This text is stored apart from the numeric state handled by
        ' GetStatoPagoPA_DaSysUtils and SetStatoPagoPA_InSysUtils.
        Return FunzioniEStampeBralaTix.TestoValore_GetValore(pSysUtils, "StatoPagoPADescrizione", "|", "")
    End Function

    Public Sub SetDescrizioneStatoPagoPA_InSysUtils(ByRef pSysUtils As String, pValore As String)
        'La descrizione dello stato viene passata dall'interfaccia del salvataggio del flusso
        pSysUtils = FunzioniEStampeBralaTix.TestoValore_SetValore(pSysUtils, "StatoPagoPADescrizione", pValore, "|")
    End Sub

    Public Function GetStatoPagoPA_DaSysUtils(pSysUtils As String) As eFlussoTelematicoStatoDisposizionePagoPA

        ' The fallback 0 is converted to eFlussoTelematicoStatoDisposizionePagoPA on return, so
        ' text without a StatoPagoPA entry gives the enum value 0.
        Return FunzioniEStampeBralaTix.TestoValore_GetValore(pSysUtils, "StatoPagoPA", "|", 0)

    End Function

    Public Sub SetStatoPagoPA_InSysUtils(ByRef pSysUtils As String, pValore As eFlussoTelematicoStatoDisposizionePagoPA)

        ' The enum value is passed to TestoValore_SetValore as it is, under the StatoPagoPA key
        ' that GetStatoPagoPA_DaSysUtils reads back.
        pSysUtils = FunzioniEStampeBralaTix.TestoValore_SetValore(pSysUtils, "StatoPagoPA", pValore, "|")

    End Sub

    ''' <summary>
    ''' Reads key PPASubmissionID with an empty string as fallback. The key is shared with
    ''' PagoPA_SetSubmissionId_InSysUtils.
    ''' </summary>
    Public Function PagoPA_GetSubmissionId_DaSysUtils(pSysUtils As String) As String
        'Restituisce il numero di prerientrare associato al bollettino della disposizione 
        Return FunzioniEStampeBralaTix.TestoValore_GetValore(pSysUtils, "PPASubmissionID", "|", "")
    End Function

    Public Sub PagoPA_SetSubmissionId_InSysUtils(ByRef pSysUtils As String, pValore As String)
        'Imposta il numero di prerientrare associato al bollettino della disposizione
        pSysUtils = FunzioniEStampeBralaTix.TestoValore_SetValore(pSysUtils, "PPASubmissionID", pValore, "|")
    End Sub

    ''' <summary>
    ''' Works in three steps. First, a CCondomini query filters by this administrator as current
    ''' fiscal representative, by activity and by the SysUtils pattern. Second, it walks every ponte
    ''' of each condominio found. Third, it keeps only the ponti whose bank type Id equals the
    ''' catalog entry for eTB_Posta. pSoloAttivi filters both condomini and ponti. An empty
    ''' collection comes back when the query finds no condominio.
    ''' </summary>
    Public Function GetPontiContiCondominioPerBancoPosta(pAmministratore As CAmministratore, pSoloAttivi As Boolean) As CPerCollection
        'Restituisce i ponti conto corrente dei condomini gestiti dall'amministratore con tipo Banca = Banco Posta
        Dim lPonti As New CPerCollection(GetType(CPonteCondominioConto))

        Dim lPonteConto As CPonteCondominioConto
        Dim lCondomini As New CCondomini

        lCondomini.TipoRappresentanteFiscale = eTipoRappresentanteFiscale.eAttuale
        lCondomini.LinkRappresentanteFiscale = pAmministratore
        lCondomini.Attivi = pSoloAttivi

        'Filtra solo i condomini che hanno un conto associato a Banco Posta
        lCondomini.LikeSysutils = "AziendaBP="

        ' GetDettagli fills lCondomini.Dettagli, which the loop below reads. The TipiBanca catalog
        ' lookup runs only when at least one condominio matched.
        If lCondomini.GetDettagli(True, eTipoOrdinamento.eTO_Tipo).Count > 0 Then

            'Estrae i ponti conto bancari Banco Posta
            'ora è eTipoBanca.eTB_Posta
            Dim lCatBancaPosta As CCatalogo = CType(MainDB.TrovaCollezioneGlobale("TipiBanca").TrovaIlPrimoDalValoreDelCampo("Valore", eTipoBanca.eTB_Posta, False, "", False), CCatalogo)

            For Each lCondomini_Dettaglio As CCondomini_Dettaglio In lCondomini.Dettagli
                Dim lCondominio As CCondominio = lCondomini_Dettaglio.LinkCondominio

                'Prende solo i conti Banco Posta visto che comunque per ipotesi un condomino può avere conti appartenenti a banche diverse
                For Each lPonteConto In lCondominio.PontiContiCorrenti

                    ' With pSoloAttivi False every ponte passes this test. With True, only ponti
                    ' whose Attivo is set pass.
                    If pSoloAttivi = False OrElse lPonteConto.Attivo Then

                        ' The comparison walks conto, filiale, banca and tipo, so every link in
                        ' that chain must be set for each ponte that reaches this line.
                        If lPonteConto.LinkConto.LinkFiliale.LinkBanca.LinkTipo.Id = lCatBancaPosta.Id Then
                            lPonti.AggiungiNuovo(lPonteConto)
                        End If
                    End If

                Next

            Next

        End If

        Return lPonti

    End Function

    ''' <summary>
    ''' The program parameter FlussiTelematici/RegistrazioneConDataValuta decides the result, and
    ''' True is passed as its third argument. When it is on, the date comes from ScegliDataValuta.
    ''' When it is off, the operation date is returned without looking at the value date.
    ''' </summary>
    Public Function ScegliDataRegistrazione(pDataOperazione As Date, pDataValuta As Date) As Date

        'Effettua scelta fra data operazione e data valuta (anche in considerazione di eventuali parametri)

        If FunzioniFrameWorkMS.GetParametroProgramma("FlussiTelematici", "RegistrazioneConDataValuta", True).ValoreBooleano Then
            Return ScegliDataValuta(pDataOperazione, pDataValuta)
        Else
            Return pDataOperazione
        End If

    End Function

    ''' <summary>
    ''' Example with operation date 10/03 and value date 08/03: if
    ''' FlussiTelematici_UsaDataOperazioneSeValutaMinore is on the result is 10/03, otherwise 08/03.
    ''' A value date later than the operation date is replaced only when the Maggiore flag is on.
    ''' </summary>
    Public Function ScegliDataValuta(pDataOperazione As Date, pDataValuta As Date) As Date
        'Effettua scelta fra data operazione e data valuta (anche in considerazione di eventuali parametri)


        If pDataValuta = Nothing Then
            ' Comparing with Nothing tests for the default Date (January 1 of year 1), so an unset
            ' value date falls back to the operation date.
            Return pDataOperazione
        Else

            '12/09/2022 EVO.1604
            If pDataValuta < pDataOperazione Then

                ' Value date earlier than the operation date: the operation date wins only if this
                ' global flag is set. Otherwise control falls through to return the value date.
                If FunzioniFrameWorkMS.GlobParametriComuniProgramma.FlussiTelematici_UsaDataOperazioneSeValutaMinore Then

                    Return pDataOperazione

                End If

            ElseIf pDataValuta > pDataOperazione Then

                ' Value date later than the operation date: the operation date wins only if the
                ' Maggiore flag is set.
                If FunzioniFrameWorkMS.GlobParametriComuniProgramma.FlussiTelematici_UsaDataOperazioneSeValutaMaggiore Then

                    Return pDataOperazione

                End If

            End If

            ' Reached when the dates are equal or when the matching flag is off, so in both cases
            ' the value date is returned.
            Return pDataValuta
            'End EVO.1604

        End If

    End Function

    ''' <summary>
    ''' Maps each origin to a fixed code length: 16 for Freccia, PagoPA and
    ''' BollettinoPostalePremarcato, 10 for MAV and ProspettoRateTriplo. RendicontazioneRH and
    ''' ListaIncassiCSV give 0.
    ''' </summary>
    Public Function GetLunghezzaCodiceBollettino(pTipo As eOrigineBollettinoTelematico) As Integer
        'Restituisce la lunhezza numerica del codice a barre a seconda del tipo di codice che si passa 

        Select Case pTipo
            Case eOrigineBollettinoTelematico.Freccia
                Return 16

            Case eOrigineBollettinoTelematico.PagoPA
                Return 16

            Case eOrigineBollettinoTelematico.MAV
                Return 10

            Case eOrigineBollettinoTelematico.ProspettoRateTriplo
                Return 10
            Case eOrigineBollettinoTelematico.BollettinoPostalePremarcato
                Return 16

            Case eOrigineBollettinoTelematico.RendicontazioneRH
                Return 0

            Case eOrigineBollettinoTelematico.ListaIncassiCSV
                Return 0

            ' Any other origin, NonDefinito included, stops under a debugger and then returns 50.
            Case Else
                If MainController.IsDebugging Then Stop
                Return 50

        End Select

    End Function

    ''' <summary>
    ''' Maps the enum to the short code searched in the Valore field of the OrigineBarcode
    ''' collection. GetEnumOrigine does the reverse, so a new code must be added in both methods to
    ''' round-trip.
    ''' </summary>
    Public Function GetCatalogoOrigine(pOrigineBollettino As eOrigineBollettinoTelematico) As CCatalogo
        'Ottiene il catalogo dell'origine del bollettino a seconda del tipo di origine che si passa 

        Dim lValoreTipo As String

        If pOrigineBollettino = eOrigineBollettinoTelematico.MAV Then
            lValoreTipo = "MAV"

        ElseIf pOrigineBollettino = eOrigineBollettinoTelematico.PagoPA Then
            lValoreTipo = "PPA"

        ElseIf pOrigineBollettino = eOrigineBollettinoTelematico.Freccia Then
            lValoreTipo = "FR"

        ElseIf pOrigineBollettino = eOrigineBollettinoTelematico.ProspettoRateTriplo Then
            lValoreTipo = "BOL"

        ElseIf pOrigineBollettino = eOrigineBollettinoTelematico.RendicontazioneRH Then
            lValoreTipo = "RH"

        ElseIf pOrigineBollettino = eOrigineBollettinoTelematico.ListaIncassiCSV Then
            lValoreTipo = "CSV"

        ElseIf pOrigineBollettino = eOrigineBollettinoTelematico.BollettinoPostalePremarcato Then
            lValoreTipo = "BPP"

        Else
            ' Origins with no code return Nothing without querying the collection, after stopping
            ' under a debugger.
            If MainController.IsDebugging Then Stop
            Return Nothing

        End If

        Return CType(MainDB.TrovaCollezioneGlobale("OrigineBarcode").TrovaIlPrimoDalValoreDelCampo("Valore", lValoreTipo, False, "", False), CCatalogo)

    End Function


    ''' <summary>
    ''' Reverse of GetCatalogoOrigine over the same seven codes. When AssignedAndSet rejects
    ''' pOrigine, or the code is unknown, the result is NonDefinito, and unknown codes also stop
    ''' under a debugger. pOrigine is ByRef but is not reassigned here.
    ''' </summary>
    Public Function GetEnumOrigine(ByRef pOrigine As CCatalogo) As eOrigineBollettinoTelematico

        If AssignedAndSet(pOrigine) Then

            Select Case pOrigine.Valore

                Case "MAV"
                    Return eOrigineBollettinoTelematico.MAV

                Case "PPA"
                    Return eOrigineBollettinoTelematico.PagoPA

                Case "FR"
                    Return eOrigineBollettinoTelematico.Freccia

                Case "RH"
                    Return eOrigineBollettinoTelematico.RendicontazioneRH

                Case "BOL"
                    Return eOrigineBollettinoTelematico.ProspettoRateTriplo

                Case "CSV"
                    Return eOrigineBollettinoTelematico.ListaIncassiCSV

                Case "BPP"
                    Return eOrigineBollettinoTelematico.BollettinoPostalePremarcato
                Case Else
                    If MainController.IsDebugging Then Stop

            End Select

        End If

        Return eOrigineBollettinoTelematico.NonDefinito


    End Function

    ''' <summary>
    ''' Positions are 1-based and inclusive. Example: pRiga "ABCDEFG" with pDa 3 and pA 5 gives
    ''' lInizio 2 and lFine 4, so 3 characters are taken: "CDE".
    ''' </summary>
    Public Function LeggiDaRiga(pRiga As String, pDa As Integer, pA As Integer) As String
        'Restituisce dalla riga richiesta il campo delimitato dai relativi indicatori
        Dim lInizio As Integer = pDa - 1
        Dim lFine As Integer = pA - 1

        ' Only the end position is checked. An empty row or one shorter than pA gives "", never a
        ' partial field. A pDa below 1, or more than one past pA, makes Substring throw.
        If pRiga <> "" AndAlso pRiga.Length > lFine Then

            Return pRiga.Substring(lInizio, (lFine - lInizio) + 1)

        Else

            Return ""

        End If

    End Function

    ''' <summary>
    ''' Goes through the rows from GetRigheDaTesto of the global MainGestoreFlussiTelematici
    ''' instance, not of Me. It returns the first row that begins with pTagRiga, ignores later rows
    ''' with the same tag, and returns "" when no row matches.
    ''' </summary>
    Public Function GetRigaDaTesto(pOrigine As eOrigineBollettinoTelematico, pTesto As String, pTagRiga As String) As String
        'A partire dal testo restituisce la riga relativa alle origini per le quali è possibile

        For Each lRiga As String In MainGestoreFlussiTelematici.GetRigheDaTesto(pOrigine, pTesto)

            If lRiga.StartsWith(pTagRiga) Then

                Return lRiga

            End If
        Next

        Return ""

    End Function

    ''' <summary>
    ''' Only Freccia and RendicontazioneRH set separators. CR and LF each count as separators and
    ''' empty entries are dropped, so text "A", CRLF, "B", CRLF, CRLF, "C" gives three rows A, B and
    ''' C, for CRLF or bare LF endings alike.
    ''' </summary>
    Public Function GetRigheDaTesto(pOrigine As eOrigineBollettinoTelematico, pTesto As String) As String()
        'A partire dal testo restituisce le righe delle origini per le quali è possibile

        Dim lSeparatoriRighe As Char() = Nothing

        If pOrigine = eOrigineBollettinoTelematico.Freccia Then
            lSeparatoriRighe = New Char() {vbCr, vbLf}

        ElseIf pOrigine = eOrigineBollettinoTelematico.RendicontazioneRH Then
            lSeparatoriRighe = New Char() {vbCr, vbLf}

        ElseIf pOrigine = eOrigineBollettinoTelematico.MAV Then
            Stop

        Else
            Stop

        End If

        Return pTesto.Split(lSeparatoriRighe, StringSplitOptions.RemoveEmptyEntries)

    End Function

    ''' <summary>
    ''' Builds one "(Codice) Descrizione" label per rate group behind the scadenze and joins the
    ''' distinct labels with ", " in first-seen order. Example: scadenze from groups G1, G1 and G2
    ''' give two labels, G1's then G2's. Every item must be a CGruppoRate_Scadenza with
    ''' LinkGruppoRate set.
    ''' </summary>
    Public Function GetDescrizioneDaScadenze(pScadenze As CPerCollection)
        Dim lListaDescrizioni As New List(Of String)
        Dim lDescrizione As String
        Dim lCatScadenza As CGruppoRate_Scadenza

        'Ottiene la lista degli elementi dalle scadenze
        For Each lCatScadenza In pScadenze
            lDescrizione = "(" & lCatScadenza.LinkGruppoRate.Codice & ") " & lCatScadenza.LinkGruppoRate.Descrizione
            ' List.Contains compares strings case-sensitively, so two groups whose labels differ
            ' only in letter case produce two labels.
            If lListaDescrizioni.Contains(lDescrizione) = False Then lListaDescrizioni.Add(lDescrizione)
        Next

        'Concatena le descrizioni senza ripetirle
        lDescrizione = ""
        For Each d As String In lListaDescrizioni
            lDescrizione = Txt_ConcatenaStringa(lDescrizione, d, ", ")
        Next

        Return lDescrizione

    End Function

    ''' <summary>
    ''' Only FR, BPP and PPA produce a flow object. MAV and BOL return Nothing straight away. Any
    ''' other code, RH and CSV included, stops under a debugger and then also returns Nothing, so
    ''' callers must check the result.
    ''' </summary>
    Public Function IstanziaFlussoRateDaOrigine(ByRef pOrigine As CCatalogo) As CFlussoTelematico_Rate

        If AssignedAndSet(pOrigine) Then

            Select Case pOrigine.Valore

                Case "MAV"
                    Return Nothing

                Case "FR"
                    Return New CFlussoTelematicoFreccia

                Case "BOL"
                    Return Nothing

                Case "BPP"
                    Return New CFlussoTelematicoBPPremarcato

                Case "PPA"
                    Return New CFlussoTelematicoPagoPA

                Case Else
                    If MainController.IsDebugging Then Stop

            End Select

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Builds one CCR_Anagrafica row and one PDF417 image for each disposizione of every gruppo of
    ''' every flusso. It then binds both lists to rptBollettinoFreccia and shows the report in
    ''' frmCRViewer. It returns False, showing nothing, as soon as any code string has the wrong
    ''' length.
    ''' </summary>
    Public Function StampaBollettiniFreccia(ByRef pFlussi As CPerCollection) As Boolean

        Dim lBollettino As CCR_Anagrafica
        Dim lBollettini As New List(Of CCR_Anagrafica)
        Dim lListaProprietari As New List(Of CAmministratore)
        Dim lOpzioniStampa As COpzioniStampa

        Dim lReport As New rptBollettinoFreccia

        Dim lIndirizzo As CIndirizzo
        Dim lStringa As String

        Dim lFlusso As CFlussoTelematicoFreccia
        Dim lGruppo As CFlussoTelematicoFreccia_Gruppo
        Dim lDisposizione As CFlussoTelematicoFreccia_Disposizione

        Dim lDatiDisposizione1 As String
        Dim lDatiDisposizione2 As String

        Dim lCodiceBarre As String
        Dim lCinFreccia1 As String
        Dim lCinFreccia2 As String

        Dim lNumeroCbill1 As String = "1"
        Dim lNumeroCbill2 As String = "E"

        Dim lCookie As String = ""

        Dim lImmagine As CCR_Immagine
        Dim lImgConverter As New ImageConverter
        Dim lImmagini As New List(Of CCR_Immagine)
        ' Running number across all flussi. It becomes each row's Id1 and its image's
        ' IdPerCollegamento, and it is the only value shared by a row and its image.
        Dim lProgressivo As Integer = 0

        Dim lTitoloEsportazione As String

        Dim lCodice As String
        Dim lLunghezzaAttesa As Integer


#Region " Creazione lista Bollettini "

        lTitoloEsportazione = "Bollettini FRECCIA"
        lOpzioniStampa = FunzioniEStampeBralaTix.Stampa_InizializzaOpzioni(Nothing, MainInstaller.AnagraficaStudio.Id, Nothing, Nothing, lTitoloEsportazione)
        ' With exactly one flusso, the export title gets the condominio code (when there is one)
        ' and the flusso description, each joined with " - ". With several flussi the base title
        ' is kept.
        If pFlussi.Count = 1 Then
            lFlusso = pFlussi(0)
            If Not lFlusso.GetCondominio Is Nothing Then
                lTitoloEsportazione = Txt_ConcatenaStringa(lTitoloEsportazione, lFlusso.GetCondominio.Codice, " - ")
            End If
            lTitoloEsportazione = Txt_ConcatenaStringa(lTitoloEsportazione, lFlusso.Descrizione, " - ")
        End If
        lOpzioniStampa.SetTitoloEsportazione(lTitoloEsportazione)

        For Each lFlusso In pFlussi
            For Each lGruppo In lFlusso.Gruppi
                For Each lDisposizione In lGruppo.Disposizioni
                    lProgressivo += 1

                    'Prepara i dati che visualizzerà il report
                    lBollettino = New CCR_Anagrafica
                    ' The row starts from CR_CreaDettaglioAnagraficaV1 using the debtor's postal
                    ' address. The assignments below fill the report slots.
                    lBollettino = CR_CreaDettaglioAnagraficaV1(lDisposizione.LinkBarcode.LinkAnagrafica, eTipoIndirizzo.eTI_Postale, lDisposizione.LinkBarcode.LinkCondominio)

                    lBollettino.Id1 = lProgressivo
                    ' Appends "-" and the barcode to the PosizioneC1 value that
                    ' CR_CreaDettaglioAnagraficaV1 produced.
                    lBollettino.PosizioneC1 = lBollettino.PosizioneC1 & "-" & lDisposizione.LinkBarcode.BarCode

                    lBollettino.Testo8 = UCase(lDisposizione.LinkBarcode.LinkContoCorrente.CodiceSIA & "  " & lDisposizione.LinkBarcode.BarCode)
                    lBollettino.Testo1 = lBollettino.RagioneSociale
                    lBollettino.Tipo1 = lBollettino.IntestazionePostSang
                    lBollettino.Testo2 = Txt_InserisciTesto(lDisposizione.LinkBarcode.LinkContoCorrente.GetIBANPulito, "  ", 4)
                    lBollettino.Importo1 = lDisposizione.LinkBarcode.TotaleDettagli
                    lBollettino.Testo3 = lDisposizione.LinkBarcode.Causale
                    If MainInstaller.AnagraficaStudio.IsPugliese Then lBollettino.Testo13 = "N.B. Qualora avesse già effetuato il pagamento, non tenga conto del presente bollettino"
                    lBollettino.Data1 = lDisposizione.LinkBarcode.Scadenza
                    lBollettino.Testo4 = lDisposizione.LinkBarcode.LinkCondominio.SysDescrizioneBreve
                    lBollettino.Testo5 = lDisposizione.LinkBarcode.Causale
                    lBollettino.Testo6 = lDisposizione.LinkBarcode.LinkCondominio.SysDescrizioneBreve & vbCrLf & "C.F. " & lDisposizione.LinkBarcode.LinkCondominio.CodiceFiscale

                    ' Uses the condominio's first address, so the condominio needs at least one
                    ' Indirizzi entry.
                    lIndirizzo = lDisposizione.LinkBarcode.LinkCondominio.Indirizzi.Item(0)
                    lStringa = ""
                    lStringa = Txt_ConcatenaStringa(lStringa, lIndirizzo.StringaIndirizzo(True), vbCrLf)
                    lStringa = lStringa & vbCrLf
                    ' Phone and email come from the administrator reached through the first
                    ' dettaglio's rate group and esercizio. The studio license contacts are used
                    ' only when LinkBarcode fails AssignedAndSet.
                    If AssignedAndSet(lDisposizione.LinkBarcode) Then
                        Dim lDetRate As CBarCodeRata_Dettaglio
                        lDetRate = CType(lDisposizione.LinkBarcode.Dettagli.Item(0), CBarCodeRata_Dettaglio)
                        lStringa = Txt_ConcatenaStringa(lStringa, lDetRate.LinkGruppoRate.LinkEsercizio.LinkAmministratore.LinkAnagrafica.GetStringaRecapitiTelefoniciPredefiniti(True, True), vbCrLf)
                        lStringa = Txt_ConcatenaStringa(lStringa, lDetRate.LinkGruppoRate.LinkEsercizio.LinkAmministratore.LinkAnagrafica.GetStringaRecapitoEmailPredefinito(True, True), vbCrLf)
                    Else
                        lStringa = Txt_ConcatenaStringa(lStringa, MainInstaller.AnagraficaStudio.GetStringaRecapitiLicenza(True), vbCrLf)
                    End If

                    lBollettino.Testo7 = lStringa

                    lStringa = ""

                    'Calcola i dati aggiuntivi 
                    lDatiDisposizione1 = Txt_Fill(FormattaNumero(lBollettino.Importo1), "0", 9, True, True, "")
                    lDatiDisposizione2 = UCase(lDisposizione.LinkBarcode.LinkContoCorrente.CodiceSIA.ToUpper & lDisposizione.LinkBarcode.BarCode)
                    ' Each data block gets its own CIN: the first from the amount filled with "0"
                    ' by Txt_Fill, the second from the upper-cased CodiceSIA followed by the
                    ' barcode.
                    lCinFreccia1 = lFlusso.GetCINFreccia(lDatiDisposizione1)
                    lCinFreccia2 = lFlusso.GetCINFreccia(lDatiDisposizione2)

                    ' lStringa is the code without its final check part. It is what goes to the
                    ' clipboard when a length check fails.
                    lStringa = lDatiDisposizione1 & lCinFreccia1 & lDatiDisposizione2 & lCinFreccia2 & lDisposizione.LinkBarcode.LinkContoCorrente.GetIBANPulito & lNumeroCbill1 & lNumeroCbill2
                    ' The final part is GetCINFreccia over the whole preceding sequence, so it
                    ' changes whenever any earlier part changes.
                    lCodiceBarre = lFlusso.GetCINFreccia(lDatiDisposizione1 & lCinFreccia1 & lDatiDisposizione2 & lCinFreccia2 & lDisposizione.LinkBarcode.LinkContoCorrente.GetIBANPulito & lNumeroCbill1 & lNumeroCbill2)
                    lBollettino.Testo10 = lCinFreccia1
                    lBollettino.Testo11 = lCinFreccia2
                    lBollettino.Testo12 = lCodiceBarre

                    ' lCodice equals lStringa followed by lCodiceBarre. The single 62-character
                    ' check guards all parts at once, because a wrong-length IBAN, SIA code or
                    ' barcode would shift every fixed marker position used later.
                    lCodice = lDatiDisposizione1
                    lCodice = lCodice & lCinFreccia1
                    lCodice = lCodice & lDatiDisposizione2
                    lCodice = lCodice & lCinFreccia2
                    lCodice = lCodice & lDisposizione.LinkBarcode.LinkContoCorrente.GetIBANPulito
                    lCodice = lCodice & lNumeroCbill1
                    lCodice = lCodice & lNumeroCbill2
                    lCodice = lCodice & lCodiceBarre

                    lLunghezzaAttesa = 62
                    If lCodice.Length <> lLunghezzaAttesa Then

                        ' One failing disposizione aborts the whole print. Rows already built are
                        ' dropped and no report is shown.
                        MSMsgBox("Errore nella costruzione del codice FRECCIA: lunghezza " & lCodice.Length & " caratteri invece di " & lLunghezzaAttesa & "!" & vbCrLf & lCodice & vbCrLf & vbCrLf & "Operazione annullata...", Nothing, MsgBoxStyle.Critical)
                        Clipboard.SetText(lStringa)
                        Return False

                    End If

                    'Costruzione del codice da stampare nella parte finale del bollettino
                    'le negritudini e le interruzioni possono essere impostate inserendo ">" e "<" nella stringa
                    lCookie = ">" & lCodice

                    'Interruzione dopo i primi 8 caratteri numerici
                    lCookie = lCookie.Insert(10, "<")

                    'Negrito dal nono carattere numerico
                    lCookie = lCookie.Insert(12, ">")

                    'Interruzione a fine raggruppamento di quattro caratteri
                    lCookie = lCookie.Insert(34, "<")
                    'Aggiunge il separatore del gruppo
                    lCookie = lCookie.Insert(36, "+")

                    'Negrito per i restanti 6+6 caratteri
                    lCookie = lCookie.Insert(64, ">")

                    'Interruzione e aggiunta separatore del gruppo
                    lCookie = lCookie.Insert(66, "<")
                    ' Each Insert index counts the markers already inserted. ">" plus 62 code
                    ' characters gives 63; the inserts at 10, 12, 34, 36, 64, 66 and 68 add seven,
                    ' and the trailing "<" adds an eighth, for 71. Adding or removing a marker
                    ' shifts every later index and the expected length.
                    lCookie = lCookie.Insert(68, "+")

                    'Aggiunge codice numerico CBILL finale
                    lCookie = lCookie & "<"

                    'Verifica lunghezza attesa
                    lLunghezzaAttesa = 71
                    ' 71 is 1 leading ">" plus 62 code characters plus 8 markers, so this check
                    ' catches a changed marker count.
                    If lCookie.Length <> lLunghezzaAttesa Then

                        MSMsgBox("Errore nella costruzione del codice da stampare nel piè di pagina: lunghezza " & lCookie.Length & " caratteri invece di " & lLunghezzaAttesa & "!" & vbCrLf & lCookie & vbCrLf & vbCrLf & "Operazione annullata...", Nothing, MsgBoxStyle.Critical)
                        Clipboard.SetText(lStringa)
                        Return False

                    End If

                    ' The marked-up string, markers included, is both the printed text and the
                    ' content encoded in the PDF417 image.
                    lBollettino.Testo9 = lCookie
                    lBollettino.Barcode = lCookie

                    Dim lBmp As Bitmap
                    ' A new writer is configured for every disposizione: PDF_417, 900 by 300,
                    ' rendered to a Bitmap.
                    Dim lWriter As New BarcodeWriter
                    lWriter.Format = BarcodeFormat.PDF_417
                    lWriter.Options.Height = 300
                    lWriter.Options.Width = 900
                    lWriter.Renderer = New BitmapRenderer

                    'Carica le immagini da stampare nel Report
                    lImmagine = New CCR_Immagine
                    lImmagine.IdPerCollegamento = lBollettino.Id1

                    ' ImageConverter turns the bitmap into a byte array for the immagini table.
                    ' The bitmap is disposed right after, so only the bytes are kept.
                    lBmp = lWriter.Write(lCookie)
                    lImmagine.Immagine = lImgConverter.ConvertTo(lBmp, GetType(Byte()))
                    lBmp.Dispose()
                    lImmagini.Add(lImmagine)

                    'Carica l'anagrafica
                    lBollettini.Add(lBollettino)
                Next
            Next
        Next

#End Region

        ' Both lists are bound only after every disposizione has passed its checks.
        lReport.Database.Tables("bollettini").SetDataSource(lBollettini)
        lReport.Database.Tables("immagini").SetDataSource(lImmagini)
        ' Print options are applied after the data sources are set and before the viewer opens.
        lOpzioniStampa.ApplicaAlReport(lReport)

        Dim lCRV As New frmCRViewer
        lCRV.MostraReport(lReport, lOpzioniStampa)

        Return True

    End Function

    ''' <summary>
    ''' Maps Invio, Cancellazione and Ritorno to IN, CANC and RIT in the TipiFlussiMAV collection,
    ''' and GetEnumTipo reverses the mapping. Any other value reaches a Stop statement that has no
    ''' debugger check.
    ''' </summary>
    Public Function GetCatalogoTipo(pTipoBollettino As eTipoBollettinoTelematico) As CCatalogo


        Dim lValoreTipo As String = ""

        If pTipoBollettino = eTipoBollettinoTelematico.Invio Then
            lValoreTipo = "IN"

        ElseIf pTipoBollettino = eTipoBollettinoTelematico.Cancellazione Then
            lValoreTipo = "CANC"

        ElseIf pTipoBollettino = eTipoBollettinoTelematico.Ritorno Then
            lValoreTipo = "RIT"

        Else
            Stop
        End If

        Return CType(MainDB.TrovaCollezioneGlobale("TipiFlussiMAV").TrovaIlPrimoDalValoreDelCampo("Valore", lValoreTipo, False, "", False), CCatalogo)

    End Function

    ''' <summary>
    ''' When AssignedAndSet rejects pTipo, or the code is not IN, RIT or CANC, the result is
    ''' NonDefinito, and unknown codes also stop under a debugger. The codes must stay identical to
    ''' those in GetCatalogoTipo.
    ''' </summary>
    Public Function GetEnumTipo(ByRef pTipo As CCatalogo) As eTipoBollettinoTelematico

        If AssignedAndSet(pTipo) Then

            Select Case pTipo.Valore

                Case "IN"
                    Return eTipoBollettinoTelematico.Invio

                Case "RIT"
                    Return eTipoBollettinoTelematico.Ritorno

                Case "CANC"
                    Return eTipoBollettinoTelematico.Cancellazione


                Case Else
                    If MainController.IsDebugging Then Stop

            End Select

        End If

        Return eTipoBollettinoTelematico.NonDefinito


    End Function

End Class
