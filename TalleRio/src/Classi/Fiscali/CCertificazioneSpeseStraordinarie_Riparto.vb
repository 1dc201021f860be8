''' <summary>
''' The part of a certified registration's payments of the year that falls to one person's quota
''' (by the registration's allocation): the expense and what the person has paid of it.
''' </summary>
Public Class CCertificazioneSpeseStraordinarie_Riparto
    Inherits CVirtualElement

    ''' <summary>
    ''' Persists the link to the person's quota and the two amounts, and binds computed fields that
    ''' are produced on demand by the handlers below.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeSingolo = "Ripartizione spesa certificata"
        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Quota_Persona", PerFieldType.ftInteger, GetType(CQuotaPersona), "Nominativo", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Spesa", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Spesa", Nothing, "")
            .CreaEAggiungiCampo("Versato", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Versato", Nothing, "")
        End With
        With ElencoCampiNonPersistenti
            ' The three Ordinamento fields combine the same three parts (person, intervention,
            ' unit) in different orders, joined by "|". Each one therefore starts with the part it
            ' is named after.
            .CreaEAggiungiCampoNonPersistente("Calc_OrdinamentoNominativoInterventoUI").EventManager.OnCalcolaCampo = AddressOf CalcolaOrdinamentoNominativoInterventoUI
            .CreaEAggiungiCampoNonPersistente("Calc_OrdinamentoUIInterventoRiferimento").EventManager.OnCalcolaCampo = AddressOf CalcolaOrdinamentoUIInterventoRiferimento
            .CreaEAggiungiCampoNonPersistente("Calc_OrdinamentoInterventoUINominativo").EventManager.OnCalcolaCampo = AddressOf CalcolaOrdinamentoInterventoUINominativo
            .CreaEAggiungiCampoNonPersistente("Calc_TipoInterventoPagamento").EventManager.OnCalcolaCampo = AddressOf CalcolaTipoIntervento
            .CreaEAggiungiCampoNonPersistente("Calc_RiferimentoUICodId").EventManager.OnCalcolaCampo = AddressOf CalcolaRiferimentoUI
            .CreaEAggiungiCampoNonPersistente("Calc_RiferimentoRiparto").EventManager.OnCalcolaCampo = AddressOf CalcolaRiferimentoRiparto
            .CreaEAggiungiCampoNonPersistente("Calc_Spesa").EventManager.OnCalcolaCampo = Sub(ByRef s As Object) s = FormattaValuta(Spesa, True)
            .CreaEAggiungiCampoNonPersistente("Calc_Versato").EventManager.OnCalcolaCampo = Sub(ByRef s As Object) s = FormattaValuta(Versato, True)
            ' Gives "" when either the quota or its role is unset, so a line without a role still
            ' shows.
            .CreaEAggiungiCampoNonPersistente("Calc_Ruolo").EventManager.OnCalcolaCampo = Sub(ByRef s As Object) s = If(AssignedAndSet(LinkQuotaPersona) AndAlso AssignedAndSet(LinkQuotaPersona.LinkTipoRuolo), LinkQuotaPersona.LinkTipoRuolo.Descrizione, "")
        End With
    End Sub

    ''' <summary>
    ''' Plain property, not persisted; GetIntervento returns "" while it is Nothing.
    ''' </summary>
    Public Property LinkCertificazioneRegistrazione As CCertificazioneSpeseStraordinarie_Registrazione

    Public Property LinkQuotaPersona As CQuotaPersona
        Get
            Return DirectCast(getCampo("Id_Quota_Persona"), CPerLinkField).LinkedElement
        End Get
        Set(value As CQuotaPersona)
            DirectCast(getCampo("Id_Quota_Persona"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Spesa As Decimal
        Get
            Return getCampo("Spesa").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Spesa").AsCurrency = value
        End Set
    End Property

    Public Property Versato As Decimal
        Get
            Return getCampo("Versato").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Versato").AsCurrency = value
        End Set
    End Property

    ''' <summary>
    ''' "" when the quota or its personal record is unset, so the keys and descriptions still build.
    ''' </summary>
    Private Function GetNominativo() As String
        If AssignedAndSet(LinkQuotaPersona) AndAlso AssignedAndSet(LinkQuotaPersona.LinkAnagrafica) Then Return LinkQuotaPersona.LinkAnagrafica.RagioneSociale
        Return ""
    End Function

    Private Function GetUI() As String
        ' The unit's SysDescrizioneBreve, or "" when the quota or its unit is unset.
        If AssignedAndSet(LinkQuotaPersona) AndAlso AssignedAndSet(LinkQuotaPersona.LinkUI) Then Return LinkQuotaPersona.LinkUI.SysDescrizioneBreve
        Return ""
    End Function

    Private Function GetIntervento() As String
        If LinkCertificazioneRegistrazione Is Nothing Then Return ""
        ' Example: certification code "X" and registration description "Y" give "X - Y". Once the
        ' certification line is set, its registration link must be set too.
        Return LinkCertificazioneRegistrazione.CodiceTipoCertificazione & " - " & LinkCertificazioneRegistrazione.LinkRegistrazioneContabile.Descrizione
    End Function

    Public Sub CalcolaOrdinamentoNominativoInterventoUI(ByRef Sender As Object)
        ' Example: person "P", intervention "X - Y" and unit "U" give "P|X - Y|U". A missing part
        ' leaves an empty slot between the separators.
        Sender = GetNominativo() & "|" & GetIntervento() & "|" & GetUI()
    End Sub

    Public Sub CalcolaOrdinamentoUIInterventoRiferimento(ByRef Sender As Object)
        Sender = GetUI() & "|" & GetIntervento() & "|" & GetNominativo()
    End Sub

    Public Sub CalcolaOrdinamentoInterventoUINominativo(ByRef Sender As Object)
        Sender = GetIntervento() & "|" & GetUI() & "|" & GetNominativo()
    End Sub

    Public Sub CalcolaTipoIntervento(ByRef Sender As Object)
        Sender = GetIntervento()
    End Sub

    Public Sub CalcolaRiferimentoUI(ByRef Sender As Object)
        Sender = GetUI()
    End Sub

    Public Sub CalcolaRiferimentoRiparto(ByRef Sender As Object)
        ' Example: person "P" with expense and paid amounts formatted as currency gives "P -
        ' <expense> (versato <paid>)".
        Sender = GetNominativo() & " - " & FormattaValuta(Spesa, True) & " (versato " & FormattaValuta(Versato, True) & ")"
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Person and unit, joined with " - ". Either part may be empty.
        Return GetNominativo() & " - " & GetUI()
    End Function
End Class
