''' <summary>
''' The suppliers' residuals (frmResidui): the expense entries of the chosen condominium, years and
''' supplier (and administrator) still not fully paid, one CResiduo each, ready to be paid.
''' </summary>
Public Class CResidui
    Inherits CVirtualElement

    ''' <summary>
    ''' fResidui is created by the first GetResidui and reused afterwards. The caller fills
    ''' fEserciziRegistrazioni.
    ''' </summary>
    Private fResidui As CPerDetails
    Private fEserciziRegistrazioni As CPerCollection

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Residui"
        With ElencoCampi
            ' The defaults are: withholding entries shown, only active condominiums, only entries
            ' with an invoice (Spese on, AltreRegistrazioni off), and ignored rows hidden.
            .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True)
            .CreaEAggiungiCampoLinker("Id_Amministratore", PerFieldType.ftInteger, GetType(CAmministratore), "Amministratore", 0, True)
            .CreaEAggiungiCampoLinker("Id_Fornitore", PerFieldType.ftInteger, GetType(CAnagrafica), "Fornitore", 0, True)
            .CreaEAggiungiCampo("Mostra_Ritenute", PerFieldType.ftStrBool, 1, False, True, "S")
            .CreaEAggiungiCampo("Al", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            .CreaEAggiungiCampo("Condomini_Attivi", PerFieldType.ftStrBool, 1, False, True, "S")
            .CreaEAggiungiCampo("Tutti_Condomini", PerFieldType.ftStrBool, 1, False, True, "N")
            .CreaEAggiungiCampo("Dal", PerFieldType.ftDateTime, 0, False, True, Date.MinValue)
            .CreaEAggiungiCampo("Spese", PerFieldType.ftStrBool, 1, False, True, "S")
            .CreaEAggiungiCampo("Altre_Registrazioni", PerFieldType.ftStrBool, 1, False, True, "N")
            .CreaEAggiungiCampo("Mostra_Ignorati", PerFieldType.ftStrBool, 1, False, True, "N")
            .CreaEAggiungiCampo("Solo_Certificazione_Straordinaria", PerFieldType.ftStrBool, 1, False, True, "N")
            .CreaEAggiungiCampo("Escludi_Certificazione_Straordinaria", PerFieldType.ftStrBool, 1, False, True, "N")
        End With
        fEserciziRegistrazioni = New CPerCollection(GetType(CEsercizio))
    End Sub

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim lDS As CPerCollDetails = CType(vSender, CPerCollDetails)
        Dim lJoins As New CPerListaJoins
        ' Rows are children of this element through Id_Padre. GetResidui loads them; they are not
        ' loaded automatically.
        lJoins.Add(New CPerJoin("Id_Padre", getCampo("Id"), "", "", ""))
        lDS.AggiungiDettagli(0, 0, GetType(CResiduo), lJoins, "Residui", False).AutoCaricamento = False
    End Sub

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkAmministratore As CAmministratore
        Get
            Return DirectCast(Me.getCampo("Id_Amministratore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAmministratore)
            DirectCast(Me.getCampo("Id_Amministratore"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkFornitore As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Fornitore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Fornitore"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property MostraRitenute As Boolean
        Get
            Return Me.getCampo("Mostra_Ritenute").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Mostra_Ritenute").AsBoolean = value
        End Set
    End Property

    Public Property Al As Date
        Get
            Return Me.getCampo("Al").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Al").AsDateTime = value
        End Set
    End Property

    Public Property Dal As Date
        Get
            Return Me.getCampo("Dal").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Dal").AsDateTime = value
        End Set
    End Property

    Public Property Spese As Boolean
        Get
            Return Me.getCampo("Spese").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Spese").AsBoolean = value
        End Set
    End Property

    Public Property AltreRegistrazioni As Boolean
        Get
            Return Me.getCampo("Altre_Registrazioni").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Altre_Registrazioni").AsBoolean = value
        End Set
    End Property

    Public Property MostraIgnorati As Boolean
        Get
            Return Me.getCampo("Mostra_Ignorati").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Mostra_Ignorati").AsBoolean = value
        End Set
    End Property

    Public Property SoloCertificazioneStraordinaria As Boolean
        Get
            Return Me.getCampo("Solo_Certificazione_Straordinaria").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Solo_Certificazione_Straordinaria").AsBoolean = value
        End Set
    End Property

    Public Property EscludiCertificazioneStraordinaria As Boolean
        Get
            Return Me.getCampo("Escludi_Certificazione_Straordinaria").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Escludi_Certificazione_Straordinaria").AsBoolean = value
        End Set
    End Property

    ''' <summary>Only condominiums still managed.</summary>
    Public Property CondominiAttivi As Boolean
        Get
            Return Me.getCampo("Condomini_Attivi").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Condomini_Attivi").AsBoolean = value
        End Set
    End Property

    ''' <summary>Every condominium, whatever LinkCondominio says.</summary>
    Public Property TuttiCondomini As Boolean
        Get
            Return Me.getCampo("Tutti_Condomini").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Tutti_Condomini").AsBoolean = value
        End Set
    End Property

    ''' <summary>The years whose entries are listed (none: all the condominium's active years).</summary>
    Public ReadOnly Property EserciziRegistrazioni As CPerCollection
        Get
            Return fEserciziRegistrazioni
        End Get
    End Property

    Public ReadOnly Property LinkRappresentanteFiscale As Object
        Get
            ' Nothing when no condominium is set. TuttiCondomini is not considered here.
            If AssignedAndSet(Me.LinkCondominio) Then Return Me.LinkCondominio.LinkRappresentanteFiscale
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Residui As CPerDetails
        Get
            ' Returns the rows as last loaded, with no reload. Call GetResidui(True) after
            ' changing filters.
            Return GetResidui(False)
        End Get
    End Property

    ''' <summary>
    ''' Loads the rows (first call or pRicarica): expense entries of type "2" with an invoice, of the
    ''' chosen condominium/years/supplier/administrator, whose confirmed payments do not cover them;
    ''' withholding entries only with MostraRitenute.
    ''' </summary>
    Public Function GetResidui(ByVal pRicarica As Boolean) As CPerDetails
        ' Decided before the Carica call below, so a first call (fResidui still Nothing) counts as
        ' a reload.
        Dim lRicalcola As Boolean = Not Assigned(fResidui) OrElse pRicarica
        ElencoDettagli.Carica(fResidui, GetType(CResiduo), True)
        If lRicalcola Then
            Dim lSql As String
            lSql = "Select r.id as id_registrazione_contabile, r.descrizione as registrazione_descrizione, r.numero as registrazione_numero, r.data as registrazione_data,"
            lSql &= " r.importo as dovuto, r.certificazione_straordinaria,"
            ' pagato sums the payments whose confermato is "S" or null. da_confermare sums those
            ' explicitly "N", and the next column gives the earliest deadline among them.
            lSql &= " coalesce((select sum(p.importo) from registrazionicontabilipagamenti p where p.id_registrazione_contabile = r.id and coalesce(p.confermato, 'S') = 'S'), 0) as pagato,"
            lSql &= " coalesce((select sum(p.importo) from registrazionicontabilipagamenti p where p.id_registrazione_contabile = r.id and p.confermato = 'N'), 0) as da_confermare,"
            lSql &= " (select min(p.data_scadenza) from registrazionicontabilipagamenti p where p.id_registrazione_contabile = r.id and p.confermato = 'N') as da_confermare_prima_scadenza,"
            lSql &= " f.id_anagrafica as id_fornitore, anagrafica.ragione_sociale, anagrafica.data_scadenza_durc as data_durc, anagrafica.verifica_certificati,"
            lSql &= " tf.descrizione as fattura_tipo, f.numero_fattura as fattura_numero, f.data as fattura_data,"
            lSql &= " esercizi.id as id_esercizio, esercizi.nome_esteso as nome_esercizio_esteso, esercizi.nome as nome_esercizio, condomini.nome as nome_condominio, condomini.codice as codice_condominio,"
            ' A null withholding type reads as 0, the value the MostraRitenute filter keeps.
            lSql &= " coalesce(r.tipo_ritenuta_acconto, 0) as tipo_ritenuta_acconto"
            lSql &= " From registrazionicontabili r"
            lSql &= " Inner Join catalogo tr On tr.id = r.id_tipo"
            ' Left joins keep entries without an invoice; their invoice and supplier columns come
            ' back null.
            lSql &= " Left Join fatture f On f.id_registrazione_contabile = r.id"
            lSql &= " Left Join anagrafica On anagrafica.id = f.id_anagrafica"
            lSql &= " Left Join catalogo tf On tf.id = f.id_tipo"
            lSql &= " Inner Join esercizi On esercizi.id = r.id_esercizio"
            lSql &= " Inner Join condomini On condomini.id = esercizi.id_condominio"
            ' Only entries of the eTRC_Consuntivo type. Entries marked ignora are always out;
            ' those marked ignora_residuo are out unless MostraIgnorati.
            lSql &= " Where tr.valore = " & MainDB.SqlString(CStr(CInt(eTipoRegistrazioneContabile.eTRC_Consuntivo)))
            lSql &= " And coalesce(r.ignora, 'N') <> 'S'"
            ' Spese and AltreRegistrazioni choose by invoice. Both set: every entry. Only Spese:
            ' entries with an invoice. Only AltreRegistrazioni: entries without one. Neither: the
            ' always-false (1 = 0), so no rows.
            If Me.Spese AndAlso Not Me.AltreRegistrazioni Then lSql &= " And f.id Is Not Null"
            If Me.AltreRegistrazioni AndAlso Not Me.Spese Then lSql &= " And f.id Is Null"
            If Not Me.Spese AndAlso Not Me.AltreRegistrazioni Then lSql &= " And (1 = 0)"
            If Not Me.MostraIgnorati Then lSql &= " And coalesce(r.ignora_residuo, 'N') <> 'S'"
            If Me.SoloCertificazioneStraordinaria Then lSql &= " And r.certificazione_straordinaria = 'S'"
            If Me.EscludiCertificazioneStraordinaria Then lSql &= " And coalesce(r.certificazione_straordinaria, 'N') <> 'S'"
            ' Dal and Al bound the entry date, both included. Date.MinValue leaves that side open.
            If Me.Dal <> Date.MinValue Then lSql &= " And r.data >= " & MainDB.SqlDate(Me.Dal)
            ' TuttiCondomini drops the single-condominium filter. CondominiAttivi applies either
            ' way, so with both set every active condominium is listed.
            If Not Me.TuttiCondomini AndAlso AssignedAndSet(Me.LinkCondominio) Then lSql &= " And condomini.id = " & CInt(Me.LinkCondominio.Id)
            If Me.CondominiAttivi Then lSql &= " And condomini.attivo = 'S'"
            ' The administrator is matched on the year, not on the condominium.
            If AssignedAndSet(Me.LinkAmministratore) Then lSql &= " And esercizi.id_amministratore = " & CInt(Me.LinkAmministratore.Id)
            ' The supplier is read from the invoice, so with this filter set, entries without an
            ' invoice drop out.
            If AssignedAndSet(Me.LinkFornitore) Then lSql &= " And f.id_anagrafica = " & CInt(Me.LinkFornitore.Id)
            If Not Me.MostraRitenute Then lSql &= " And coalesce(r.tipo_ritenuta_acconto, 0) = 0"
            If Me.Al <> Date.MinValue Then lSql &= " And r.data <= " & MainDB.SqlDate(Me.Al)
            Dim lEsercizi As New CPerCollection(GetType(CEsercizio))
            ' Years with Id 0 are skipped. If none remain, the list is limited to active years
            ' instead of a list of ids.
            For Each lEs As CPerElement In fEserciziRegistrazioni
                If lEs.Id <> 0 Then lEsercizi.AggiungiNuovo(lEs, -1, Nothing, True, Nothing, True)
            Next
            If lEsercizi.Count > 0 Then
                lSql = Txt_ConcatenaStringa(lSql, MainDB.SqlIN("r.id_esercizio", lEsercizi, "id",,, False), " And ")
            Else
                lSql &= " And esercizi.attivo = 'S'"
            End If
            ' Uses the same confirmed sum as pagato. An entry of 500 with 300 confirmed and 200
            ' awaiting confirmation is listed (500 differs from 300); one paid 500 is not; one
            ' paid 600 is listed too, since any difference counts.
            lSql &= " And r.importo <> coalesce((select sum(p.importo) from registrazionicontabilipagamenti p where p.id_registrazione_contabile = r.id and coalesce(p.confermato, 'S') = 'S'), 0)"
            ' Ordered by condominium, year start, supplier name, then entry date and number.
            lSql &= " Order By condomini.nome, esercizi.data_inizio, anagrafica.ragione_sociale, r.data, r.numero"
            fResidui.CaricaDaQuery(lSql, False, MainDB, GetType(CResiduo), "", True)
        End If
        Return fResidui
    End Function

    ''' <summary>Loads at once what the list shows for each row (entries, suppliers, years).</summary>
    Public Sub Cache_PreCaricaDati()
        ' Reading Residui loads the rows first if they were never loaded. Then each row's entry,
        ' supplier and year links are read in a single pass.
        For Each lRes As CResiduo In Me.Residui
            Dim lReg As CRegistrazioneContabile = lRes.LinkRegistrazioneContabile
            Dim lForn As CAnagrafica = lRes.LinkFornitore
            Dim lEs As CEsercizio = lRes.LinkEsercizio
        Next
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If AssignedAndSet(Me.LinkCondominio) Then Return "Residui - " & Me.LinkCondominio.CreaDescrizioneBreve()
        Return "Residui"
    End Function
End Class
