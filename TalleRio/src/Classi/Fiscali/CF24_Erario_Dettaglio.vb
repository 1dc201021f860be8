''' <summary>
''' An Erario line of an F24 form: tax code, reference year and month, amount paid or credit
''' offset. A line that pays a withholding points to the withholding registration and, once the
''' form is paid, to the payment movement of that registration.
''' </summary>
Public Class CF24_Erario_Dettaglio
    Inherits CPerElement

    ''' <summary>
    ''' The lines are rows of table F24ErarioDettaglio, numbered by sequence SeqF24ErarioDettaglio.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeTabella = "F24ErarioDettaglio"
        DescrizioneTabella = "Righe Erario dei modelli F24"
        NomeSingolo = "Riga Erario F24"
        NomeSequence = "Seq" & NomeTabella

        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_F24", PerFieldType.ftInteger, GetType(CF24), "", 0, False, False, 0, "", Nothing)
            ' The tax code comes from the catalogue "CodiciTributoF24". Its Valore leads the
            ' grouping key, the short description and, optionally, the ST group.
            .CreaEAggiungiCampoLinker("Id_Codice_Tributo", PerFieldType.ftInteger, GetType(CCatalogo), "Codice tributo", 0, True, False, 0, "CodiciTributoF24", Nothing)
            ' The withholding registration this line pays. Setting it through
            ' LinkRegistrazioneContabile also fills Id_Fattura.
            .CreaEAggiungiCampoLinker("Id_Registrazione_Contabile", PerFieldType.ftInteger, GetType(CRegistrazioneContabile), "", 0, True, False, 0, "", Nothing)
            ' The payment movement of the registration. AggiornaCollegamentoInPagamento fills it,
            ' and PagamentoGiàCollegato queries it to keep a movement from serving two lines.
            .CreaEAggiungiCampoLinker("Id_Registrazione_Contabile_Pagamento", PerFieldType.ftInteger, GetType(CRegistrazioneContabile_Pagamento), "", 0, True, False, 0, "", Nothing)
            ' Has no property of its own; in this class it is written only by the
            ' LinkRegistrazioneContabile setter.
            .CreaEAggiungiCampoLinker("Id_Fattura", PerFieldType.ftInteger, GetType(CFattura), "", 0, True, False, 0, "", Nothing)
            ' The account passed to a payment movement created by AggiornaCollegamentoInPagamento.
            .CreaEAggiungiCampoLinker("Id_Conto_Esercizio", PerFieldType.ftInteger, GetType(CPonteEsercizioConto), "", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Tipo_Versamento_Cumulativo", PerFieldType.ftInteger, GetType(CCatalogo), "", 0, True, False, 0, "F24_TipoVersamentoCumulativo", Nothing)
            .CreaEAggiungiCampo("Anno_Riferimento", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Mese_Riferimento", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Importo_Versato", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Importo_Compensato", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "", Nothing, "")
            ' Up to 100 characters. It is part of the grouping key, so lines differing only in
            ' group print as separate lines.
            .CreaEAggiungiCampo("Gruppo", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing, "")
        End With
    End Sub

    ''' <summary>
    ''' The group of the line under the chosen Erario grouping (catalogue
    ''' "RaggruppamentoCreazioneF24Erario"): TRIB none, FORN the supplier's fiscal code, FATT the
    ''' invoice id.
    ''' </summary>
    Public Function GetStringaGruppo(ByVal pRaggruppamento As CCatalogo, ByVal pFattura As CFattura) As String
        ' Without a grouping or without an invoice there is no group, whatever the grouping value.
        If Not AssignedAndSet(pRaggruppamento) OrElse Not AssignedAndSet(pFattura) Then Return ""
        ' Matched on the catalogue Valore. "TRIB" has no case of its own and, like any unknown
        ' value, falls to Case Else and gets no group.
        Select Case pRaggruppamento.Valore
            Case "FORN"
                ' A supplier with no fiscal code yields whatever CodiceFiscale holds; no supplier
                ' yields an empty group.
                If AssignedAndSet(pFattura.LinkAnagrafica) Then Return pFattura.LinkAnagrafica.CodiceFiscale
                Return ""
            Case "FATT"
                ' The invoice Id as text, e.g. Id 42 gives "42", so each invoice forms its own
                ' group.
                Return CStr(pFattura.Id)
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' The group shown next to the line (in lists and in the ST lines of the 770). With
    ''' pAncheCodiceTributo the tax code leads it.
    ''' </summary>
    Public Function GetGruppoST(ByVal pAncheCodiceTributo As Boolean) As String
        ' An empty group gives an empty result even when the tax code is set.
        If Gruppo = "" Then Return ""
        If pAncheCodiceTributo AndAlso AssignedAndSet(LinkCodiceTributo) Then
            ' Tax code 1040 with group "42" gives "1040-42". Without a tax code only the group is
            ' returned.
            Return LinkCodiceTributo.Valore & "-" & Gruppo
        End If
        Return Gruppo
    End Function

    ''' <summary>
    ''' Lines with the same key make one line of the printed form.
    ''' </summary>
    Friend Function GetChiaveRaggruppamento() As String
        Dim lCodice As String = ""
        If AssignedAndSet(LinkCodiceTributo) Then lCodice = LinkCodiceTributo.Valore
        ' The fields are joined with "|" so that adjacent values cannot run together. A line with
        ' no tax code, year 0, month 0 and no group has key "|0|0|".
        Return lCodice & "|" & AnnoRiferimento & "|" & MeseRiferimento & "|" & Gruppo
    End Function

    ''' <summary>
    ''' Links the line to the payment movement of its withholding registration: a movement already
    ''' linked stays; otherwise an unlinked movement of the registration with the form's date and
    ''' the line's amount is taken (or, with pAssociaSeUnicoMovimento, the only unlinked one); with
    ''' pCrea a new movement is made when none fits. What happens goes into pLog.
    ''' </summary>
    Public Function AggiornaCollegamentoInPagamento(ByVal pCrea As Boolean, ByRef pLog As List(Of CMessaggio), ByVal pAssociaSeUnicoMovimento As Boolean) As Boolean
        Dim lReg As CRegistrazioneContabile = LinkRegistrazioneContabile
        ' Without a withholding registration there is no movement to link.
        If Not AssignedAndSet(lReg) Then Return False
        ' An existing link is kept as it is and counts as success; nothing is saved in that case.
        If AssignedAndSet(LinkPagamento) Then Return True

        Dim lGruppoLog As String = "F24"
        ' Log messages are grouped under the condominium's description, or under "F24" when the
        ' form or condominium is missing.
        If AssignedAndSet(LinkF24) AndAlso AssignedAndSet(LinkF24.LinkCondominio) Then lGruppoLog = LinkF24.LinkCondominio.SysDescrizioneBreve
        Dim lData As Date = Date.MinValue
        ' Without a form the date stays Date.MinValue, so only movements dated on that day can
        ' match by date.
        If AssignedAndSet(LinkF24) Then lData = LinkF24.DataVersamento

        Dim lLiberi As New List(Of CRegistrazioneContabile_Pagamento)
        For Each lPag As CRegistrazioneContabile_Pagamento In lReg.Pagamenti.Validi(True)
            ' Each movement is checked with its own database query. A movement already linked to
            ' another Erario line is not considered, so two lines never share one movement.
            If Not PagamentoGiàCollegato(lPag) Then lLiberi.Add(lPag)
        Next

        Dim lScelto As CRegistrazioneContabile_Pagamento = Nothing
        For Each lPag In lLiberi
            ' A match needs the same calendar day, ignoring time, and exactly the gross
            ' ImportoVersato, not the amount net of the offset. The first free movement in
            ' collection order is taken.
            If lPag.Data.Date = lData.Date AndAlso lPag.Importo = ImportoVersato Then
                lScelto = lPag
                Exit For
            End If
        Next
        ' The single-movement fallback ignores date and amount. It applies only when exactly one
        ' free movement exists; with two or more and no match nothing is taken.
        If lScelto Is Nothing AndAlso pAssociaSeUnicoMovimento AndAlso lLiberi.Count = 1 Then lScelto = lLiberi(0)

        If lScelto Is Nothing AndAlso pCrea Then
            ' The new movement is added to the registration's own payments and starts from the
            ' line's account, the form's date and the line's gross amount.
            lScelto = CType(lReg.Pagamenti.AggiungiNuovo(), CRegistrazioneContabile_Pagamento)
            lScelto.InizializzaDaRegistrazioneContabile(lReg, Nothing, Nothing, LinkContoEsercizio, lData, ImportoVersato)
            lScelto.LinkCodiceTributo = LinkCodiceTributo
            lScelto.AnnoRitAcc = AnnoRiferimento
            lScelto.MeseRiferimento = MeseRiferimento
            ' The new movement copies tax code, year and month from the line and is marked
            ' confirmed, because it records a payment the form has made.
            lScelto.Confermato = True
            ' If the new movement cannot be saved, an error is logged and the line stays unlinked.
            If lScelto.Persisti(True, True) <> SqlRisultato.srOk Then
                If pLog IsNot Nothing Then pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Impossibile registrare il versamento della ritenuta (" & lReg.CreaDescrizioneBreve & ")", lGruppoLog))
                Return False
            End If
            ' Success is logged with the amount, and the new movement then becomes the link below.
            If pLog IsNot Nothing Then pLog.Add(New CMessaggio(My.Resources.Lvw_Ok16, "Registrato il versamento della ritenuta (" & lReg.CreaDescrizioneBreve & ") di " & FormattaValuta(ImportoVersato, True), lGruppoLog))
        End If

        ' Reached when nothing matched and either pCrea was false or no movement was created; a
        ' warning is logged.
        If lScelto Is Nothing Then
            If pLog IsNot Nothing Then pLog.Add(New CMessaggio(My.Resources.Lvw_Warning16, "Nessun movimento di versamento trovato per la ritenuta (" & lReg.CreaDescrizioneBreve & ")", lGruppoLog))
            Return False
        End If

        LinkPagamento = lScelto
        ' The result is True only if this line is saved with its new link. pLog may be Nothing,
        ' which is why every message is guarded.
        Return Persisti(False, True) = SqlRisultato.srOk
    End Function

    Private Function PagamentoGiàCollegato(ByVal pPagamento As CRegistrazioneContabile_Pagamento) As Boolean
        Dim lColl As New CPerCollection(True, Me, MainDB)
        lColl.CaricaElementi(GetType(CF24_Erario_Dettaglio))
        ' Loads every Erario line pointing at this movement.
        lColl.ListaCondizioni.AggiungiFiltro("", "Id_Registrazione_Contabile_Pagamento", " = ", pPagamento.Id)
        lColl.Carica()
        For Each lRiga As CF24_Erario_Dettaglio In lColl
            ' This line itself does not count, so a movement linked only to this line is still
            ' free for it.
            If lRiga.Id <> Me.Id Then Return True
        Next
        Return False
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lCodice As String = ""
        If AssignedAndSet(LinkCodiceTributo) Then lCodice = LinkCodiceTributo.Valore
        ' Code 1040, month 3, year Y gives "1040 03/Y". An unset month shows as "00".
        Return lCodice & " " & Format(MeseRiferimento, "00") & "/" & AnnoRiferimento
    End Function

    Public Property LinkF24 As CF24
        Get
            Return DirectCast(Me.getCampo("Id_F24"), CPerLinkField).LinkedElement
        End Get
        Set(value As CF24)
            DirectCast(Me.getCampo("Id_F24"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCodiceTributo As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Codice_Tributo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Codice_Tributo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkRegistrazioneContabile As CRegistrazioneContabile
        Get
            Return DirectCast(Me.getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRegistrazioneContabile)
            DirectCast(Me.getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement = value
            ' Only a registration with a withholding invoice updates Id_Fattura. Setting Nothing,
            ' or a registration without an invoice, leaves the previous invoice link unchanged.
            If AssignedAndSet(value) AndAlso AssignedAndSet(value.LinkFatturaRitenutaAcconto) Then
                DirectCast(Me.getCampo("Id_Fattura"), CPerLinkField).LinkedElement = value.LinkFatturaRitenutaAcconto
            End If
        End Set
    End Property

    Public Property LinkPagamento As CRegistrazioneContabile_Pagamento
        Get
            Return DirectCast(Me.getCampo("Id_Registrazione_Contabile_Pagamento"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRegistrazioneContabile_Pagamento)
            DirectCast(Me.getCampo("Id_Registrazione_Contabile_Pagamento"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkContoEsercizio As CPonteEsercizioConto
        Get
            Return DirectCast(Me.getCampo("Id_Conto_Esercizio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CPonteEsercizioConto)
            DirectCast(Me.getCampo("Id_Conto_Esercizio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkTipoVersamentoCumulativo As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo_Versamento_Cumulativo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo_Versamento_Cumulativo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property AnnoRiferimento As Integer
        Get
            Return Me.getCampo("Anno_Riferimento").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Anno_Riferimento").AsInteger = value
        End Set
    End Property

    Public Property MeseRiferimento As Integer
        Get
            Return Me.getCampo("Mese_Riferimento").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Mese_Riferimento").AsInteger = value
        End Set
    End Property

    Public Property ImportoVersato As Decimal
        Get
            Return Me.getCampo("Importo_Versato").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo_Versato").AsCurrency = value
        End Set
    End Property

    Public Property ImportoCompensato As Decimal
        Get
            Return Me.getCampo("Importo_Compensato").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo_Compensato").AsCurrency = value
        End Set
    End Property

    Public Property Gruppo As String
        Get
            Return Me.getCampo("Gruppo").AsString
        End Get
        Set(value As String)
            Me.getCampo("Gruppo").AsString = value
        End Set
    End Property
End Class
