''' <summary>
''' Un flusso telematico di bollettini emessi per le rate (Freccia, premarcati, PagoPA, liste CSV): genera i
''' codici dei bollettini e registra gli incassi delle disposizioni pagate.
''' </summary>
Public Class CFlussoTelematico_Rate
    Inherits CFlussoTelematico

    Private mCollBarcodeDaSalvare As CPerCollection

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>I bollettini (CBarCodeRata) da cui generare le disposizioni del flusso.</summary>
    Public Property CollBarcodeDaSalvare As CPerCollection
        Get
            If mCollBarcodeDaSalvare Is Nothing Then mCollBarcodeDaSalvare = New CPerCollection(GetType(CBarCodeRata))
            Return mCollBarcodeDaSalvare
        End Get
        Set(value As CPerCollection)
            mCollBarcodeDaSalvare = value
        End Set
    End Property

    ''' <summary>
    ''' Il codice del bollettino numero pIncremento di una emissione: la stringa temporale dell'emissione
    ''' (solo cifre) completata con zeri e seguita dall'incremento, lunga quanto vuole l'origine del flusso
    ''' (GetLunghezzaCodiceBollettino; 4 cifre di incremento).
    ''' </summary>
    Public Overridable Function GeneraStringaBarcode(ByRef pStringaTemporale As String, ByRef pIncremento As Integer) As String
        Dim vLunghezza As Integer = MainGestoreFlussiTelematici.GetLunghezzaCodiceBollettino(MainGestoreFlussiTelematici.GetEnumOrigine(LinkOrigine))
        If vLunghezza <= 0 Then vLunghezza = 16
        Dim vCifre As New Text.StringBuilder
        For Each c As Char In If(pStringaTemporale, "")
            If Char.IsDigit(c) Then vCifre.Append(c)
        Next
        Dim vPrefisso As String = vCifre.ToString
        Dim vLunghezzaPrefisso As Integer = vLunghezza - 4
        If vPrefisso.Length > vLunghezzaPrefisso Then vPrefisso = vPrefisso.Substring(vPrefisso.Length - vLunghezzaPrefisso)
        Return vPrefisso.PadLeft(vLunghezzaPrefisso, "0"c) & (pIncremento Mod 10000).ToString.PadLeft(4, "0"c)
    End Function

    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)
    End Sub

    ''' <summary>
    ''' Registra gli incassi delle disposizioni da elaborare (CFlussoTelematico_Disposizione_DaElaborare_Incasso):
    ''' per ognuna il bollettino collegato viene incassato alla data valuta della disposizione sul conto del
    ''' bollettino, e le registrazioni create si salvano. Le disposizioni senza bollettino vanno nel LOG.
    ''' Torna True se tutte le registrazioni sono state salvate.
    ''' </summary>
    Public Function IncassaFlusso(ByRef pDaElaborare As CPerCollection, pMostraLog As Boolean) As Boolean
        Dim vOk As Boolean = True
        Dim vGruppoLog As String = "Registrazione incassi"
        Dim vTipoPagamento As CCatalogo = Nothing
        Dim vProgresso As CProgressoOperazione = Nothing
        Dim vN As Integer = 0

        If pDaElaborare Is Nothing OrElse pDaElaborare.Count = 0 Then Return True
        If pDaElaborare.Count > 5 Then
            vProgresso = New CProgressoOperazione
            vProgresso.Inizializza(True, 0, pDaElaborare.Count, 1, False, Nothing, False, Nothing, ContentAlignment.MiddleCenter)
        End If

        For Each vDaEla As CFlussoTelematico_Disposizione_DaElaborare_Incasso In pDaElaborare
            vN += 1
            If vProgresso IsNot Nothing Then vProgresso.Aggiorna(vN, vGruppoLog, vDaEla.CreaDescrizioneBreve)
            If vDaEla.Ignora Then Continue For
            Dim vDisp As CFlussoTelematico_Disposizione = vDaEla.LinkDisposizione
            Dim vBar As CBarCodeRata = vDaEla.LinkBarcodeRata
            If Not AssignedAndSet(vBar) AndAlso AssignedAndSet(vDisp) Then vBar = vDisp.LinkBarcode
            If Not AssignedAndSet(vBar) Then
                LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, If(AssignedAndSet(vDisp), vDisp.GetDescrizioneCompleta, "") & ": bollettino non trovato", vGruppoLog))
                vDaEla.Stato = eFlussoTelematicoStatoVerificaElaborazione.Codice_Bollettino_Non_Valido
                vOk = False
                Continue For
            End If
            If vTipoPagamento Is Nothing AndAlso AssignedAndSet(vDisp) Then vTipoPagamento = vDisp.GetCatalogoTipoPagamento

            Dim vIncasso As New CIncassoRateBarcode
            vIncasso.LinkOrigine = Me.LinkOrigine
            vIncasso.BarCode = vBar.BarCode
            vIncasso.LinkBarcodeRate = vBar
            vIncasso.GetDettagli(True)

            Dim vData As Date = Today
            Dim vValuta As Date = Today
            If AssignedAndSet(vDisp) Then
                vValuta = vDisp.GetDataValuta()
                vData = MainGestoreFlussiTelematici.ScegliDataRegistrazione(vDisp.GetDataOperazione, vValuta)
            End If
            Dim vRegs As CPerCollection = vIncasso.CreaIncassi(Nothing, vTipoPagamento, Nothing, "", vData, vValuta, vBar.LinkContoCorrente, False)
            If vRegs.Count = 0 Then
                LOG.Add(New CMessaggio(My.Resources.Lvw_Warning16, vBar.BarCode & ": nessun importo da incassare", vGruppoLog))
                Continue For
            End If
            For Each vReg As CRegistrazioneContabile In vRegs
                If AssignedAndSet(vDisp) Then vReg.SysUtils = TestoValore_SetStringa(vReg.SysUtils, vDisp.GetTAG_OggettoCollegato, "|")
                If vReg.Persisti(True, True) <> SqlRisultato.srOk Then
                    LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, vReg.CreaDescrizioneLunga & ": registrazione non salvata", vGruppoLog))
                    vOk = False
                Else
                    LOG.Add(New CMessaggio(My.Resources.Incasso16, vReg.CreaDescrizioneLunga, vGruppoLog))
                End If
            Next
            If AssignedAndSet(vDisp) AndAlso vDisp.Id <> 0 Then
                vDisp.Stato = eFlussoTelematicoStatoDisposizione.Già_Elaborata
                vDisp.Persisti(False, False)
            End If
        Next

        If vProgresso IsNot Nothing Then vProgresso.Termina()
        If pMostraLog AndAlso LOG.Count > 0 Then MostraLog()
        Return vOk
    End Function

End Class
