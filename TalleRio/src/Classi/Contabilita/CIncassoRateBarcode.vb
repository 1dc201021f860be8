''' <summary>
''' The collection of a payment slip read from its code (frmIncassoRateBarcode): finds the slip of
''' the given kind and code, lists its lines with what they already received, and books the
''' collection entries (one per financial year) that pay them.
''' </summary>
Public Class CIncassoRateBarcode
    Inherits CVirtualElement

    Private fDettagli As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Incasso rate da codice a barre"
        With ElencoCampi
            .CreaEAggiungiCampo("Barcode", PerFieldType.ftString, -1, False, True, "")
            .CreaEAggiungiCampoLinker("Id_Origine", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo bollettino", 0, True, False, 0, "OrigineBarcode")
            .CreaEAggiungiCampoLinker("Id_Barcode_Rata", PerFieldType.ftInteger, GetType(CBarCodeRata))
        End With
        fDettagli = New CPerCollection(GetType(CBarCodeRata_Dettaglio))
    End Sub

    Public Property BarCode As String
        Get
            Return Me.getCampo("Barcode").AsString
        End Get
        Set(value As String)
            Me.getCampo("Barcode").AsString = value
        End Set
    End Property

    Public Property LinkOrigine As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Origine"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Origine"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkBarcodeRate As CBarCodeRata
        Get
            Return DirectCast(Me.getCampo("Id_Barcode_Rata"), CPerLinkField).LinkedElement
        End Get
        Set(value As CBarCodeRata)
            DirectCast(Me.getCampo("Id_Barcode_Rata"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>The lines of the slip found (empty when the code is not valid).</summary>
    Public ReadOnly Property Dettagli As CPerCollection
        Get
            Return fDettagli
        End Get
    End Property

    Public ReadOnly Property LinkAnagrafica As CAnagrafica
        Get
            If AssignedAndSet(Me.LinkBarcodeRate) Then Return Me.LinkBarcodeRate.LinkAnagrafica
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property LinkCondominio As CCondominio
        Get
            If AssignedAndSet(Me.LinkBarcodeRate) Then Return Me.LinkBarcodeRate.LinkCondominio
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The code as stored: spaces dropped and, for a numeric code typed without its leading
    ''' zeros, padded to the length of the codes of this slip kind.
    ''' </summary>
    Public Function GetFilledBarCode() As String
        Dim lCodice As String = Me.BarCode.Replace(" ", "").Trim
        If lCodice = "" OrElse Not lCodice.All(Function(c) Char.IsDigit(c)) Then Return lCodice
        Dim lSql As String = "Select Max(Length(BarCode)) From BarCodeRate"
        Dim lValore As String
        If AssignedAndSet(Me.LinkOrigine) Then
            lValore = MainDB.LeggiDaSqlConParametri(lSql & " Where Id_Origine = @p0", Me.LinkOrigine.Id)
        Else
            lValore = MainDB.LeggiDaSqlConParametri(lSql)
        End If
        If IsNumeric(lValore) AndAlso CInt(lValore) > lCodice.Length Then lCodice = lCodice.PadLeft(CInt(lValore), "0"c)
        Return lCodice
    End Function

    ''' <summary>The slip with this code (and kind, when chosen), or Nothing.</summary>
    Public Function GetBarcodeRataDaDettagli() As CBarCodeRata
        For Each lDett As CBarCodeRata_Dettaglio In fDettagli
            If AssignedAndSet(lDett.LinkBarCodeRata) Then Return lDett.LinkBarCodeRata
        Next
        Return TrovaBarcodeRata()
    End Function

    Private Function TrovaBarcodeRata() As CBarCodeRata
        Dim lCodice As String = GetFilledBarCode()
        If lCodice = "" Then Return Nothing
        Dim lColl As New CPerCollection(True, Me, MainDB)
        lColl.CaricaElementi(GetType(CBarCodeRata))
        lColl.ListaOrdinamenti.Clear()
        lColl.ListaCondizioni.AggiungiFiltro("", "BarCode", " = ", MainDB.SqlString(lCodice))
        If AssignedAndSet(Me.LinkOrigine) Then lColl.ListaCondizioni.AggiungiFiltro("", "Id_Origine", " = ", Me.LinkOrigine.Id)
        lColl.ListaOrdinamenti.Add("Id DESC")
        lColl.Carica()
        If lColl.Count > 0 Then Return lColl(0)
        Return Nothing
    End Function

    ''' <summary>Looks the code up again (pRicarica) and lists the lines of the slip found whose instalments still exist.</summary>
    Public Function GetDettagli(ByVal pRicarica As Boolean) As CPerCollection
        If pRicarica OrElse fDettagli.Count = 0 Then
            fDettagli = New CPerCollection(GetType(CBarCodeRata_Dettaglio))
            Dim lBar As CBarCodeRata = TrovaBarcodeRata()
            If Assigned(lBar) Then
                For Each lDett As CBarCodeRata_Dettaglio In lBar.Dettagli.Validi(True)
                    If lDett.getCampo("Id_Rata").AsInteger = 0 OrElse (AssignedAndSet(lDett.LinkRata) AndAlso Not lDett.LinkRata.Annullata) Then
                        fDettagli.AggiungiNuovo(lDett, -1, Nothing, True, Nothing, True)
                    End If
                Next
            End If
        End If
        Return fDettagli
    End Function

    ''' <summary>Reads again what each line's instalment has received.</summary>
    Public Sub RicaricaStatoPagamenti()
        For Each lDett As CBarCodeRata_Dettaglio In fDettagli
            lDett.RicaricaStatoPagamento()
        Next
    End Sub

    ''' <summary>The financial years of the lines.</summary>
    Public Function GetEsercizi() As CPerCollection
        Dim lColl As New CPerCollection(GetType(CEsercizio))
        For Each lDett As CBarCodeRata_Dettaglio In fDettagli
            Dim lEs As CEsercizio = EsercizioDi(lDett)
            If AssignedAndSet(lEs) AndAlso lColl.TrovaConId(lEs.Id) Is Nothing Then lColl.AggiungiNuovo(lEs, -1, Nothing, True, Nothing, True)
        Next
        Return lColl
    End Function

    Private Shared Function EsercizioDi(ByVal pDett As CBarCodeRata_Dettaglio) As CEsercizio
        If AssignedAndSet(pDett.LinkGruppoRate) AndAlso AssignedAndSet(pDett.LinkGruppoRate.LinkEsercizio) Then Return pDett.LinkGruppoRate.LinkEsercizio
        If AssignedAndSet(pDett.LinkQuotaPersona) Then Return pDett.LinkQuotaPersona.LinkEsercizio
        Return Nothing
    End Function

    ''' <summary>The collection entries already booked with this code (pSoloPrimo: at most one).</summary>
    Public Function GetRegistrazioniBarCode(ByVal pSoloPrimo As Boolean) As CPerCollection
        Dim lCodice As String = GetFilledBarCode()
        Dim lColl As New CPerCollection(True, Me, MainDB)
        If lCodice = "" Then Return lColl
        lColl.CaricaElementi(GetType(CRegistrazioneContabile))
        lColl.ListaOrdinamenti.Clear()
        lColl.ListaCondizioni.AggiungiFiltro("", "Barcode", " = ", MainDB.SqlString(lCodice))
        lColl.ListaOrdinamenti.Add("Data")
        lColl.Carica()
        If pSoloPrimo Then
            While lColl.Count > 1
                lColl.RemoveAt(lColl.Count - 1)
            End While
        End If
        Return lColl
    End Function

    Public Function GetRegistrazioneBarCode(ByVal pSoloPrimo As Boolean) As CRegistrazioneContabile
        Dim lColl As CPerCollection = GetRegistrazioniBarCode(pSoloPrimo)
        If lColl.Count > 0 Then Return lColl(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Books the collection of the slip on pData: one collection entry per financial year, with a
    ''' line per quota and instalment for what is still due (all of it, or, with pChiediImporto, the
    ''' amount the user gives, split in proportion to what is due or paying the lines in date order)
    ''' and a payment on the year's account for pContoCorrente (or the slip's). An amount larger
    ''' than what is due is asked to be confirmed; the excess goes to the last line. Returns the
    ''' entries made (not saved: the caller opens them).
    ''' </summary>
    Public Function CreaIncassi(ByVal pSender As Object, ByVal pTipoPagamento As CCatalogo, Optional ByVal pTipoOperazione As CCatalogo = Nothing, Optional ByVal pAssegno As String = "",
                                Optional ByVal pData As Date = Nothing, Optional ByVal pDataValuta As Date = Nothing, Optional ByVal pContoCorrente As CContoCorrente = Nothing,
                                Optional ByVal pChiediImporto As Boolean = False, Optional ByVal pTipoRipartizione As eTipoRipartizioneIncassoDaDebito = eTipoRipartizioneIncassoDaDebito.eTIDR_InPercentuale,
                                Optional ByVal pCausale As String = "") As CPerCollection
        Dim lRisultato As New CPerCollection(GetType(CRegistrazioneContabile))
        Dim lBar As CBarCodeRata = If(Me.LinkBarcodeRate, GetBarcodeRataDaDettagli())
        Dim lRighe As New List(Of CBarCodeRata_Dettaglio)
        Dim lDovuti As New List(Of Decimal)
        Dim lTotaleDovuto As Decimal = 0
        Dim lImporto As Decimal

        If pData = Nothing OrElse pData = Date.MinValue Then pData = Today.Date
        If pDataValuta = Nothing OrElse pDataValuta = Date.MinValue Then pDataValuta = pData
        If Not Assigned(pContoCorrente) AndAlso Assigned(lBar) Then pContoCorrente = lBar.LinkContoCorrente

        RicaricaStatoPagamenti()
        For Each lDett As CBarCodeRata_Dettaglio In fDettagli
            Dim lDovuto As Decimal = lDett.Importo - lDett.GiàPagato
            If lDovuto <= 0 OrElse Not AssignedAndSet(lDett.LinkQuotaPersona) Then Continue For
            lRighe.Add(lDett)
            lDovuti.Add(lDovuto)
            lTotaleDovuto += lDovuto
        Next
        If lRighe.Count = 0 Then
            MSMsgBox("Non ci sono importi da incassare per questo bollettino", pSender, MsgBoxStyle.Exclamation)
            Return lRisultato
        End If

        lImporto = lTotaleDovuto
        If pChiediImporto Then
            Dim lAnnullato As Boolean = False
            With New frmChiediImporto
                lImporto = .Mostra("REGISTRAZIONE INCASSO", "Importo incassato", "Indicare l'importo incassato", lTotaleDovuto, "Dovuto: " & FormattaValuta(lTotaleDovuto, True), lAnnullato)
            End With
            If lAnnullato OrElse lImporto <= 0 Then Return lRisultato
            If lImporto > lTotaleDovuto Then
                If MSMsgBox("L'importo incassato (" & FormattaValuta(lImporto, True) & ") supera il dovuto (" & FormattaValuta(lTotaleDovuto, True) & "). Continuare?", pSender, MsgBoxStyle.Question Or MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                    Return lRisultato
                End If
            End If
        End If

        Dim lQuote As List(Of Decimal) = RipartisciIncasso(lDovuti, lImporto, pTipoRipartizione)
        Dim lPerEsercizio As New Dictionary(Of Integer, CRegistrazioneContabile)
        Dim lTipoIncasso As CCatalogo = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", CStr(CInt(eTipoRegistrazioneContabile.eTRC_Incasso)), False, "", False, "")

        For i As Integer = 0 To lRighe.Count - 1
            If lQuote(i) = 0 Then Continue For
            Dim lDett As CBarCodeRata_Dettaglio = lRighe(i)
            Dim lEs As CEsercizio = EsercizioDi(lDett)
            If Not AssignedAndSet(lEs) Then Continue For
            Dim lReg As CRegistrazioneContabile = Nothing
            If Not lPerEsercizio.TryGetValue(lEs.Id, lReg) Then
                lReg = New CRegistrazioneContabile
                lReg.LinkEsercizio = lEs
                lReg.LinkTipo = lTipoIncasso
                lReg.Data = pData
                lReg.LinkAnagraficaIncasso = lDett.LinkQuotaPersona.LinkAnagrafica
                lReg.Barcode = GetFilledBarCode()
                lReg.Descrizione = If(pCausale <> "", pCausale, "Incasso bollettino " & lReg.Barcode)
                lReg.Numero = lReg.GetNuovoNumeroRegistrazione()
                lPerEsercizio.Add(lEs.Id, lReg)
                lRisultato.AggiungiNuovo(lReg, -1, Nothing, True, Nothing, True)
            End If
            Dim lRiga As CRegistrazioneContabile_Dettaglio = lReg.Dettagli.AggiungiNuovo()
            lRiga.LinkQuota = lDett.LinkQuotaPersona
            If AssignedAndSet(lDett.LinkGruppoRate) Then lRiga.LinkGruppoRate = lDett.LinkGruppoRate
            If AssignedAndSet(lDett.LinkRata) Then lRiga.NumeroRata = lDett.LinkRata.Numero
            lRiga.Descrizione = lDett.Descrizione
            lRiga.Importo = lQuote(i)
        Next

        For Each lReg As CRegistrazioneContabile In lRisultato
            lReg.Importo = lReg.GetImporto()
            Dim lPag As CRegistrazioneContabile_Pagamento = lReg.Pagamenti.AggiungiNuovo()
            Dim lPonte As CPonteEsercizioConto = Nothing
            If Assigned(pContoCorrente) Then lPonte = lReg.LinkEsercizio.GetPonteContoCorrente(pContoCorrente)
            lPag.InizializzaDaRegistrazioneContabile(lReg, pTipoPagamento, pTipoOperazione, lPonte, pData, lReg.Importo)
            lPag.DataValuta = pDataValuta
            lPag.Assegno = pAssegno
        Next
        Return lRisultato
    End Function

    ''' <summary>
    ''' Splits pImporto over the amounts due: in proportion (rounded to the cent, the remainder on
    ''' the largest) or paying them in order until it runs out. What exceeds the total due goes to
    ''' the last one.
    ''' </summary>
    Public Shared Function RipartisciIncasso(ByVal pDovuti As List(Of Decimal), ByVal pImporto As Decimal, ByVal pTipo As eTipoRipartizioneIncassoDaDebito) As List(Of Decimal)
        Dim lQuote As New List(Of Decimal)
        Dim lTotale As Decimal = pDovuti.Sum()
        If pDovuti.Count = 0 Then Return lQuote
        If pTipo = eTipoRipartizioneIncassoDaDebito.eTIDR_SaldaAScalare OrElse pImporto >= lTotale Then
            Dim lResto As Decimal = pImporto
            For Each lDovuto As Decimal In pDovuti
                Dim lQuota As Decimal = Math.Min(lDovuto, lResto)
                lQuote.Add(lQuota)
                lResto -= lQuota
            Next
            If lResto <> 0 Then lQuote(lQuote.Count - 1) += lResto
        Else
            Dim lAssegnato As Decimal = 0
            Dim lMaggiore As Integer = 0
            For i As Integer = 0 To pDovuti.Count - 1
                Dim lQuota As Decimal = If(lTotale = 0, 0, Math.Round(pDovuti(i) * pImporto / lTotale, 2, MidpointRounding.AwayFromZero))
                lQuote.Add(lQuota)
                lAssegnato += lQuota
                If pDovuti(i) > pDovuti(lMaggiore) Then lMaggiore = i
            Next
            lQuote(lMaggiore) += pImporto - lAssegnato
        End If
        Return lQuote
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return "Incasso bollettino " & Me.BarCode
    End Function
End Class
