' Members of CEsercizio named by its first-commit parts (CEsercizio.vb, CEsercizio.Proprieta.vb): the calculated
' fields hooked in DoAssegnaEventiACampi, the "Patrimoniale_Ordinaria" flag, the filtered quotas and
' the "AggiungiPersone" procedure of the quota list.
Partial Public Class CEsercizio

#Region "Campi calcolati"

    ''' <summary>"(code) name" of the condominium.</summary>
    Public Sub CalcolaCondominio(ByRef Sender As Object)
        If AssignedAndSet(Me.LinkCondominio) Then
            Sender = Trim("(" & Me.LinkCondominio.Codice & ") " & Me.LinkCondominio.Nome)
        Else
            Sender = ""
        End If
    End Sub

    ''' <summary>The grouping choices of the condominium column: "(code) name|Id_Condominio=id".</summary>
    Public Sub SelectDistinctCondominio(ByRef vOutString As String, VFiltri As CPerListaFiltriSql)
        Dim vSql As String = "SELECT DISTINCT Condomini.Nome " & GestoreDb.SqlConcat() & " ' (' " & GestoreDb.SqlConcat() & " Condomini.Codice " & GestoreDb.SqlConcat() & " ')|' " & GestoreDb.SqlConcat() & " 'Id_Condominio=' " & GestoreDb.SqlConcat() & " Condomini.Id, Condomini.Posizione"
        vSql &= " FROM Condomini INNER JOIN Esercizi ON (Esercizi.Id_Condominio = Condomini.Id)"
        vSql &= " ORDER BY Condomini.Posizione"
        vOutString = vSql
    End Sub

    Public Sub CalcolaNomeCondominio(ByRef Sender As Object)
        Sender = If(AssignedAndSet(Me.LinkCondominio), Me.LinkCondominio.Nome, "")
    End Sub

    ''' <summary>"code - long name of the year".</summary>
    Public Sub CalcolaCodiceCondominioNomeEsteso(ByRef Sender As Object)
        Dim lCodice As String = If(AssignedAndSet(Me.LinkCondominio), Me.LinkCondominio.Codice, "")
        Sender = Txt_ConcatenaStringa(lCodice, Me.NomeEsteso, " - ")
    End Sub

    ''' <summary>"code - short name of the year".</summary>
    Public Sub CalcolaCodiceCondominioNomeBreve(ByRef Sender As Object)
        Dim lCodice As String = If(AssignedAndSet(Me.LinkCondominio), Me.LinkCondominio.Codice, "")
        Sender = Txt_ConcatenaStringa(lCodice, Me.Nome, " - ")
    End Sub

    Public Sub CalcolaPatrimonialeOrdinaria(ByRef Sender As Object)
        Sender = If(Me.PatrimonialeOrdinaria, "Sì", "No")
    End Sub

    ''' <summary>Sort key: condominium code, start date (yyyyMMdd), then the year type's position.</summary>
    Public Sub CalcolaOrdinamentoCondominioInizioTipo(ByRef Sender As Object)
        Dim lCodice As String = If(AssignedAndSet(Me.LinkCondominio), CStr(Me.LinkCondominio.Codice), "")
        Dim lTipo As String = "0000"
        Dim lCampoTipo As CPerLinkField = TryCast(Me.getCampo("Id_Tipo_Esercizio"), CPerLinkField)
        If lCampoTipo IsNot Nothing AndAlso AssignedAndSet(lCampoTipo.LinkedElement) Then
            lTipo = CType(lCampoTipo.LinkedElement, CCatalogo).Posizione.ToString("0000")
        End If
        Sender = lCodice.PadRight(20) & Me.DataInizio.ToString("yyyyMMdd") & lTipo
    End Sub

#End Region

    ''' <summary>True for a year whose balance sheet carries the ordinary management (the year-end adjustment transfer applies to it).</summary>
    Public Property PatrimonialeOrdinaria As Boolean
        Get
            Return Me.getCampo("Patrimoniale_Ordinaria").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Patrimoniale_Ordinaria").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' The year's valid quotas of pAnagrafica (all people when Nothing), of role pRuolo (all when
    ''' Nothing), on units of the stairs pScale (all when Nothing or empty).
    ''' </summary>
    Public Function GetQuotePersonaFiltrate(Optional ByVal pAnagrafica As CAnagrafica = Nothing, Optional ByVal pRuolo As CCatalogo = Nothing, Optional ByVal pScale As CPerCollection = Nothing) As CPerCollection
        Dim lColl As New CPerCollection(GetType(CQuotaPersona))
        For Each lQP As CQuotaPersona In Me.QuotePersona.Validi(True)
            If AssignedAndSet(pAnagrafica) AndAlso (Not AssignedAndSet(lQP.LinkAnagrafica) OrElse lQP.LinkAnagrafica.Id <> pAnagrafica.Id) Then Continue For
            If AssignedAndSet(pRuolo) AndAlso (Not AssignedAndSet(lQP.LinkTipoRuolo) OrElse lQP.LinkTipoRuolo.Id <> pRuolo.Id) Then Continue For
            If Not lQP.UsaConQuesteScale(pScale) Then Continue For
            lColl.AggiungiNuovo(lQP, -1, Nothing, True, Nothing, True)
        Next
        Return lColl
    End Function

    ''' <summary>
    ''' The year's account bridge of the kinds pTipi (see GetPontiContiCorrenti for the other filters):
    ''' the first one found, or, with pChiediSePiùDiUno and more than one found, the one the user
    ''' picks (Nothing when cancelled).
    ''' </summary>
    Public Function GetPonteContoCorrente(ByVal pSoloPredefinito As Boolean, ByVal pTipi As CPerCollection, ByVal pSoloAttivi As Boolean, ByVal pSoloAttiviDaCondominio As Boolean, ByVal pChiediSePiùDiUno As Boolean) As CPonteEsercizioConto
        Dim lPonti As CPerCollection = GetPontiContiCorrenti(pSoloPredefinito, pTipi, pSoloAttivi, pSoloAttiviDaCondominio, "")
        If lPonti.Count = 0 Then Return Nothing
        If lPonti.Count = 1 OrElse Not pChiediSePiùDiUno Then Return CType(lPonti(0), CPonteEsercizioConto)
        lPonti.StatoDiRicerca = True
        lPonti.MultiSelezione = False
        Dim lRis As Object = MainController.CreaForm(lPonti, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, True, True, False)
        lPonti.StatoDiRicerca = False
        Return TryCast(lRis, CPonteEsercizioConto)
    End Function

#Region "Procedura AggiungiPersone"

    ''' <summary>
    ''' Adds to a year that already has quotas those of the units' bridge shares (CPonteQuotaUI) that
    ''' have none yet, e.g. owners or tenants entered after the quotas were imported; the dates are
    ''' clipped to the year as the import does.
    ''' </summary>
    Public Sub AggiungiPersone(ByVal vSender As Object)
        If Not AssignedAndSet(Me.LinkCondominio) Then Exit Sub
        Dim lEsistenti As New HashSet(Of Integer)
        For Each lQP As CQuotaPersona In Me.QuotePersona.Validi(True)
            If AssignedAndSet(lQP.LinkPonteUI) Then lEsistenti.Add(lQP.LinkPonteUI.Id)
        Next
        Dim lAggiunte As Integer = 0
        For Each lUI As CUnitàImmobiliare In Me.LinkCondominio.UnitàImmobiliari(True)
            Dim lMin As Date = #1/1/2100#
            Dim lMax As Date = #1/1/2000#
            For Each lPonte As CPonteQuotaUI In lUI.QuotePonte
                If lPonte.Percentuale = 0.0# Then Continue For
                If lPonte.DataInizio <= lMin Then lMin = lPonte.DataInizio
                If lPonte.DataFine = Nothing Then
                    lMax = Me.DataFine
                ElseIf lPonte.DataFine > lMax Then
                    lMax = lPonte.DataFine
                End If
            Next
            For Each lPonte As CPonteQuotaUI In lUI.QuotePonte
                If lEsistenti.Contains(lPonte.Id) Then Continue For
                If lPonte.Percentuale = 0.0# AndAlso Not lPonte.IncludiInComunicazioni Then Continue For
                Dim lPrima As Integer = Me.QuotePersona.Count
                Me.CreaQuotaPersona(lPonte, lPonte.DataInizio, lPonte.DataFine, lPonte.Percentuale, lPonte.LinkTipoRuolo, lPonte.LinkUI, lPonte.LinkAnagrafica, lMin, lMax, 0)
                If Me.QuotePersona.Count > lPrima Then lAggiunte += 1
            Next
        Next
        If lAggiunte = 0 Then
            MSMsgBox("Non ci sono nominativi da aggiungere: tutte le quote delle unità immobiliari sono già presenti nell'esercizio", Me, MsgBoxStyle.Information)
            Exit Sub
        End If
        Dim lForm As System.Windows.Forms.Form = Nothing
        If TypeOf vSender Is System.Windows.Forms.Control Then lForm = CType(vSender, System.Windows.Forms.Control).FindForm
        MainController.RefreshControls(Me.QuotePersona, vSender, True, True, lForm)
    End Sub

    ''' <summary>Adding people is possible in a year of a condominium that already has quotas (the import does the first ones).</summary>
    Public Sub AggiungiPersonePossibile(ByVal vSender As Object)
        Dim lProcedura As CPerProcedura = TryCast(vSender, CPerProcedura)
        If lProcedura Is Nothing Then Exit Sub
        lProcedura.Enabled = AssignedAndSet(Me.LinkCondominio) AndAlso Me.QuotePersona.Count > 0
    End Sub

#End Region

End Class
