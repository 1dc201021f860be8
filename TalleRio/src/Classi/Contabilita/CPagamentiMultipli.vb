''' <summary>
''' Supplier payments made at once from the residuals: each entry of AssociazioniRegistrazioniImporti
''' gets a payment of its amount on Data, from the account chosen for its year in
''' AssociazioniContiEsercizi, booked in that association's year. Saving it makes the payments.
''' </summary>
Public Class CPagamentiMultipli
    Inherits CVirtualElement

    ''' <summary>
    ''' Data defaults to today and Confermato defaults to "N". Persisti copies Data, the payment
    ''' type, Confermato and, when not empty, Descrizione onto every payment it creates.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeSingolo = "Pagamenti multipli"
        With ElencoCampi
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, Today.Date)
            .CreaEAggiungiCampoLinker("Id_Tipo_Pagamento", PerFieldType.ftInteger, GetType(CCatalogo), "Modalità di pagamento", 0, True, False, 0, "TipiPagamento")
            .CreaEAggiungiCampo("Confermato", PerFieldType.ftStrBool, 1, False, True, "N")
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, 255, False, True, "")
        End With
    End Sub

    Public Property Data As Date
        Get
            Return Me.getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data").AsDateTime = value
        End Set
    End Property

    Public Property LinkTipoPagamento As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo_Pagamento"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo_Pagamento"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Confermato As Boolean
        Get
            Return Me.getCampo("Confermato").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Confermato").AsBoolean = value
        End Set
    End Property

    Public Property Descrizione As String
        Get
            Return Me.getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor does not fill either collection, and either may be Nothing. With no amounts,
    ''' Persisti does nothing. With amounts but no account choices, the first amount fails
    ''' VerificaElemento.
    ''' </summary>
    Public Property AssociazioniContiEsercizi As CPerCollection
    Public Property AssociazioniRegistrazioniImporti As CPerCollection

    ''' <summary>The account chosen for the entries of pEsercizio (by the year of the entries, else by the condominium).</summary>
    Private Function TrovaAssociazione(ByVal pRegistrazione As CRegistrazioneContabile) As CAssociaContoAEsercizio
        ' The search runs in two passes. An association for exactly the registration's year wins
        ' even if a condominium-level one comes earlier in the collection. Only when none matches
        ' is the first association for that year's condominium used.
        If AssociazioniContiEsercizi Is Nothing Then Return Nothing
        For Each lAssoc As CAssociaContoAEsercizio In AssociazioniContiEsercizi
            If AssignedAndSet(lAssoc.LinkEsercizioRegistrazione) AndAlso lAssoc.LinkEsercizioRegistrazione.Id = pRegistrazione.LinkEsercizio.Id Then Return lAssoc
        Next
        For Each lAssoc As CAssociaContoAEsercizio In AssociazioniContiEsercizi
            If AssignedAndSet(lAssoc.LinkCondominio) AndAlso lAssoc.LinkCondominio.Id = pRegistrazione.LinkEsercizio.LinkCondominio.Id Then Return lAssoc
        Next
        Return Nothing
    End Function

    ''' <summary>Every amount needs an account.</summary>
    Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
        ' The payment date is required because every payment gets it both as its date and as its
        ' due date.
        If Me.Data = Date.MinValue Then
            MSMsgBox("Indicare la data dei pagamenti", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        If AssociazioniRegistrazioniImporti IsNot Nothing Then
            ' Every entry is checked, including those with amount 0 that Persisti later skips. The
            ' first entry without an account shows its message and stops the check.
            For Each lAssoc As CAssociaRegistrazioneAdImporto In AssociazioniRegistrazioniImporti
                Dim lConto As CAssociaContoAEsercizio = TrovaAssociazione(lAssoc.LinkRegistrazioneContabile)
                If lConto Is Nothing OrElse Not AssignedAndSet(lConto.LinkContoScelto) Then
                    MSMsgBox("Manca il conto di pagamento per " & lAssoc.LinkRegistrazioneContabile.CreaDescrizioneLunga(), Me, MsgBoxStyle.Exclamation)
                    Return False
                End If
            Next
        End If
        ' The base class checks run only after this class's own checks pass.
        Return MyBase.VerificaElemento(vSender)
    End Function

    ''' <summary>Makes and stores the payments, all in one transaction.</summary>
    Public Overrides Function Persisti(vAncheFigli As Boolean, vLog As Boolean, Optional vNoTrans As Boolean = False, Optional vSender As Object = Nothing, Optional vOptimisticLock As Boolean = False, Optional vRefreshControls As Boolean = True, Optional pCaricaCache As Boolean = True) As SqlRisultato
        ' Having nothing to pay counts as success, without validation and without opening a
        ' transaction.
        If AssociazioniRegistrazioniImporti Is Nothing OrElse AssociazioniRegistrazioniImporti.Count = 0 Then Return SqlRisultato.srOk
        ' Validation runs before the transaction starts, so a failed check leaves the database
        ' untouched.
        If Not VerificaElemento(vSender) Then Return SqlRisultato.srValidazioneFallita
        Dim lTrans As Integer = 0
        ' With vNoTrans the caller owns the transaction. lTrans stays 0, and this method neither
        ' commits nor rolls back.
        If Not vNoTrans Then lTrans = MainDB.IniziaTransazione(Me)
        For Each lAssoc As CAssociaRegistrazioneAdImporto In AssociazioniRegistrazioniImporti
            ' A zero amount creates no payment for that registration.
            If lAssoc.Importo = 0 Then Continue For
            Dim lReg As CRegistrazioneContabile = lAssoc.LinkRegistrazioneContabile
            Dim lConto As CAssociaContoAEsercizio = TrovaAssociazione(lReg)
            ' The payment is added to the registration's own Pagamenti collection. It is stored by
            ' the registration's Persisti below, whose first argument True includes the child
            ' elements.
            Dim lPag As CRegistrazioneContabile_Pagamento = lReg.Pagamenti.AggiungiNuovo()
            ' lConto cannot be Nothing here, because VerificaElemento already rejected every entry
            ' without a chosen account.
            lPag.InizializzaDaRegistrazioneContabile(lReg, Me.LinkTipoPagamento, Nothing, lConto.LinkContoScelto, Me.Data, lAssoc.Importo)
            ' The year chosen in the association, when set, replaces the one the payment took from
            ' the registration.
            If AssignedAndSet(lConto.LinkEsercizio) Then lPag.LinkEsercizio = lConto.LinkEsercizio
            lPag.Confermato = Me.Confermato
            lPag.DataScadenza = Me.Data
            If Me.Descrizione <> "" Then lPag.Descrizione = Me.Descrizione
            ' The paid total is recomputed from the payments, now including the new one, before
            ' saving. The stored ImportoPagato then agrees with its payments.
            lReg.ImportoPagato = lReg.GetPagato(Date.MinValue, Date.MinValue, True)
            ' The third argument True tells the registration not to open its own transaction, so
            ' it joins the one opened here.
            Dim lRis As SqlRisultato = lReg.Persisti(True, vLog, True, vSender)
            ' The first failure rolls back everything, including registrations already saved
            ' earlier in this loop, and that failure's result is returned.
            If lRis <> SqlRisultato.srOk Then
                If Not vNoTrans Then MainDB.AnnullaTransazione()
                Return lRis
            End If
        Next
        ' The result of the commit becomes the result of the whole operation.
        If Not vNoTrans Then Return MainDB.ConfermaTransazione(lTrans)
        Return SqlRisultato.srOk
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return "Pagamenti del " & FormattaData(Me.Data, eTipoFormatoData.eTFD_Italiano)
    End Function
End Class
