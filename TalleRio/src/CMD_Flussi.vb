' Builds the filter form for Multidialogo flows and turns its fields into one SQL query whose rows
' fill a detail list of CMD_Flussi_Dettaglio items. The constructor registers the persistent
' fields, and the typed properties read and write them by name. GetDettagli reads those properties
' and the Condomini and Esercizi collections to add WHERE clauses. A non-empty SendCode overrides
' all other filters and matches only by send code. The Dettagli property calls GetDettagli with
' its defaults, so the query runs only when the list is missing or a reload is requested.
Option Explicit On
Imports TMaxNamedPipes
Partial Public Class CMD_Flussi
    Inherits CVirtualElement


    ' Multidialogo
    Private mMultidialogo As CMultidialogo_Licenza
    ''' <summary>
    ''' Created on first read and kept for the life of this object; none of the form's fields feed
    ''' it.
    ''' </summary>
    Public ReadOnly Property Multidialogo() As CMultidialogo_Licenza
        Get
            If Not Assigned(mMultidialogo) Then mMultidialogo = New CMultidialogo_Licenza()
            Return mMultidialogo
        End Get
    End Property


    Public Sub New()
        ' Each field created here is read back by name through getCampo in the properties below,
        ' so a name must be changed in both places.
        ElencoCampi.CreaEAggiungiCampo("Send_Code", PerFieldType.ftString, -1)
        ElencoCampi.CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0)
        ElencoCampi.CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0)
        ElencoCampi.CreaEAggiungiCampo("Attivi", PerFieldType.ftBoolean, 1, , , True)
        ElencoCampi.CreaEAggiungiCampo("Nascondi_Contabilizzati", PerFieldType.ftBoolean, 1, , , False)
        ElencoCampi.CreaEAggiungiCampo("Nascondi_Spediti", PerFieldType.ftBoolean, 1, , , False)

        ' The three link fields are read through LinkTipo, LinkLicenza and LinkAnagrafica; when a
        ' link is left unset, GetDettagli adds no clause for it.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), , 0, True, False, 0, "MD_Tipo_Flusso")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Licenza", PerFieldType.ftInteger, GetType(CMultidialogo_Licenza), , 0, True, False, 0)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), , 0, True, False, 0)

        ElencoCampi.CreaEAggiungiCampo("Parola", PerFieldType.ftString, -1)
        ' Usa_Like chooses, in GetDettagli, between a substring match and an exact match on the
        ' lowered flow description.
        ElencoCampi.CreaEAggiungiCampo("Usa_Like", PerFieldType.ftBoolean, 1, , , True)
    End Sub

    Public Property Parola() As String
        Get
            Return getCampo("Parola").GetControlValueValido()
        End Get
        Set(ByVal value As String)
            getCampo("Parola").asString = value
        End Set
    End Property

    Public Property Attivi() As Boolean
        Get
            Return getCampo("Attivi").GetControlValueValido()
        End Get
        Set(ByVal value As Boolean)
            getCampo("Attivi").asBoolean = value
        End Set
    End Property


    Public Property UsaLike() As Boolean
        Get
            Return getCampo("Usa_Like").GetControlValueValido()
        End Get
        Set(ByVal value As Boolean)
            getCampo("Usa_Like").asBoolean = value
        End Set
    End Property

    Public Property NascondiContabilizzati() As Boolean
        Get
            Return getCampo("Nascondi_Contabilizzati").GetControlValueValido()
        End Get
        Set(ByVal value As Boolean)
            getCampo("Nascondi_Contabilizzati").asBoolean = value
        End Set
    End Property

    Public Property NascondiSpediti() As Boolean
        Get
            Return getCampo("Nascondi_Spediti").GetControlValueValido()
        End Get
        Set(ByVal value As Boolean)
            getCampo("Nascondi_Spediti").asBoolean = value
        End Set
    End Property

    Public Property DataInizio() As Date
        Get
            Return getCampo("Data_Inizio").GetControlValueValido()
        End Get
        Set(ByVal value As Date)
            getCampo("Data_Inizio").asDateTime = value
        End Set
    End Property

    Public Property DataFine() As Date
        Get
            Return getCampo("Data_Fine").GetControlValueValido()
        End Get
        Set(ByVal value As Date)
            getCampo("Data_Fine").asDateTime = value
        End Set
    End Property


    Public Overrides Sub Annulla(ByVal vSender As Object)
        ' Cancelling only closes the form through the main controller, with the Cancelled reason.
        MainController.ChiudiForm(Me, CloseReasonCompat.Cancelled)

    End Sub

    ''' <summary>
    ''' Left empty, so closing the form runs no extra step of its own.
    ''' </summary>
    Public Overrides Sub DoChiudiMaschera(sender As Object, e As FormClosingEventArgs)
    End Sub

#Region "Dettagli - Programmazione corsi"

    Private mDettagli As CPerDetails
    ''' <summary>
    ''' Builds and runs the flow query when the list has never been loaded or pRicarica is True;
    ''' otherwise it returns the cached list unchanged, so filter changes take effect only with
    ''' pRicarica True. pOrdinamento matters only when the query runs.
    ''' </summary>
    Friend Function GetDettagli(Optional pRicarica As Boolean = False, Optional pOrdinamento As eTipoOrdinamento = eTipoOrdinamento.eTO_Condominio) As CPerDetails
        ' Or is used rather than OrElse, but both sides are plain Booleans, so the result is the
        ' same.
        Dim vRicarica As Boolean = Not Assigned(mDettagli) Or pRicarica
        ElencoDettagli.Carica(mDettagli, GetType(CMD_Flussi_Dettaglio))
        If (vRicarica) Then
            Dim vSQL As String = "Select MultidialogoFlussi.Id as Id_Flusso,"
            vSQL = vSQL & " MultidialogoFlussi.Data_Creazione as Data,"
            vSQL = vSQL & " MultidialogoFlussi.Descrizione,"
            vSQL = vSQL & " MultidialogoFlussi.Send_Code,"
            vSQL = vSQL & " MultidialogoFlussi.Sysutils as Sys_Utils_Flusso,"
            vSQL = vSQL & " FornitoreServizio.Descrizione_Breve as Sigla_Fornitore_Servizio,"
            vSQL = vSQL & " MultidialogoLicenze.Utente,"
            vSQL = vSQL & " MultidialogoLicenze.Nominativo,"
            vSQL = vSQL & " Condomini.Codice as Codice_Condominio,"
            vSQL = vSQL & " Condomini.Posizione as Posizione_Condominio,"
            vSQL = vSQL & " Condomini.Nome as Nome_Condominio,"
            vSQL = vSQL & " Esercizi.Nome as Nome_Esercizio,"
            vSQL = vSQL & " Esercizi.Nome_Esteso as Nome_Esteso_Esercizio,"
            vSQL = vSQL & " Catalogo.Descrizione_Breve as Tipo,"
            vSQL = vSQL & " RegistrazioniContabili.Id as Id_Registrazione_Contabile"

            vSQL = vSQL & " FROM"
            ' Esercizi and Condomini are reached through left joins, so flows without a fiscal
            ' year still appear with null condominium columns. The comma that ends the join chain
            ' switches to a comma-separated table list whose joins are written in the WHERE
            ' clause.
            vSQL = vSQL & " multidialogoflussi left Join RegistrazioniContabili on RegistrazioniContabili.md_send_code = multidialogoflussi.send_code" _
                          & " left join esercizi on esercizi.id = multidialogoflussi.id_esercizio" _
                          & " left join condomini on condomini.id = esercizi.id_condominio,"

            vSQL = vSQL & " MultidialogoLicenze,"
            vSQL = vSQL & " Catalogo as FornitoreServizio,"
            ' Recipient tables are added only when a registry entry is chosen. Their join
            ' conditions follow in the WHERE block under the same test, and together they can
            ' return one flow row for each matching recipient.
            If AssignedAndSet(LinkAnagrafica) Then
                vSQL = vSQL & " MultidialogoDestinatari,"
                vSQL = vSQL & " MultidialogoOggettiDestinatari,"
            End If
            vSQL = vSQL & " Catalogo"
            vSQL = vSQL & " WHERE"

            ' Opens the WHERE with a condition that is always present, so every later clause can
            ' begin with " And".
            vSQL = vSQL & " (MultidialogoFlussi.Id <> 0)"

            vSQL = vSQL & " And (MultidialogoFlussi.Id_Tipo = Catalogo.Id)"
            If AssignedAndSet(LinkAnagrafica) Then

                vSQL = vSQL & " And (MultidialogoOggettiDestinatari.Id_Multidialogo_Flusso = MultidialogoFlussi.Id)"
                vSQL = vSQL & " And (MultidialogoDestinatari.id_oggetti_destinatari = MultidialogoOggettiDestinatari.Id) "
            End If
            vSQL = vSQL & " And (MultidialogoFlussi.Id_Licenza = MultidialogoLicenze.Id)"
            vSQL = vSQL & " And (MultidialogoLicenze.id_fornitore_servizio = FornitoreServizio.id)"
            ' With a send code, only the code is matched, against either the normal or the SMS
            ' send code, and the type, state, date, condominium, licence, registry and text
            ' filters are skipped. The recipient joins still apply when a registry entry is set.
            ' For example, "X1" gives ((Send_Code = 'X1') Or (Send_Code_SMS = 'X1')), with the
            ' value quoted by SqlString.
            If SendCode <> "" Then
                vSQL = vSQL & " And ( (MultidialogoFlussi.Send_Code = " & MainDB.SqlString(SendCode) & ")"
                vSQL = vSQL & " Or (MultidialogoFlussi.Send_Code_SMS = " & MainDB.SqlString(SendCode) & "))"
            Else
                If AssignedAndSet(LinkTipo) Then
                    vSQL = vSQL & " And (Catalogo.Id = " & LinkTipo.Id & ")"
                End If
                ' A flow counts as not sent when its Send_Code is null.
                If NascondiSpediti Then
                    vSQL = vSQL & " And (MultidialogoFlussi.Send_Code is null)"
                End If
                ' Flows with no linked condominium or fiscal year pass this test, because the left
                ' join leaves the name null.
                If Attivi Then
                    vSQL = vSQL & " And (((Condomini.Nome Is Null) Or Condomini.Attivo = 'S'))"
                    vSQL = vSQL & " And (((Esercizi.Nome Is Null) Or Esercizi.Attivo = 'S'))"
                End If

                ' Each selected collection becomes an IN list of its Id values; for example, ids 4
                ' and 9 give "Esercizi.Id In (4, 9)". An empty collection adds no filter.
                If Esercizi.Count > 0 Then
                    vSQL = vSQL & " And (Esercizi.Id In (" & Esercizi.ListaValoriSeparati("Id", False, , , , ", ") & "))"
                End If
                If Condomini.Count > 0 Then
                    vSQL = vSQL & " And (Condomini.Id In (" & Condomini.ListaValoriSeparati("Id", False, , , , ", ") & "))"
                End If

                ' A date left at Nothing, the default Date, adds no bound; both bounds include the
                ' given date.
                If DataInizio <> Nothing Then vSQL = vSQL & " And (MultidialogoFlussi.Data_Creazione >=" & MainDB().SqlDate(DataInizio) & ")"
                If DataFine <> Nothing Then vSQL = vSQL & " And (MultidialogoFlussi.Data_Creazione <=" & MainDB().SqlDate(DataFine) & ")"
                ' Keeps only flows that have no ledger registration sharing their send code and
                ' whose Ignora_Contabilizzazione is 'N'.
                If NascondiContabilizzati Then
                    vSQL = vSQL & " And (RegistrazioniContabili.Id Is Null)"
                    vSQL = vSQL & " And (MultidialogoFlussi.Ignora_Contabilizzazione = 'N')"
                End If

                If AssignedAndSet(LinkLicenza) Then vSQL = vSQL & " And (MultidialogoFlussi.Id_Licenza = " & LinkLicenza.Id & ")"
                If AssignedAndSet(LinkAnagrafica) Then vSQL = vSQL & " And (MultidialogoDestinatari.Id_Anagrafica = " & LinkAnagrafica.Id & ")"

                ' Both sides are lowered, so the match ignores case. For example, Parola "Rate"
                ' with UsaLike gives lower(descrizione) Like '%rate%', and without it gives
                ' lower(descrizione) = 'rate'. The lowering function comes from MainDB, so it
                ' suits the database in use.
                If Parola <> "" Then
                    If UsaLike Then
                        vSQL = vSQL & " And (" & MainDB().SqlLower() & "(MultidialogoFlussi.descrizione) Like " & LCase(MainDB().SqlString("%" & Parola & "%")) & ")"
                    Else
                        vSQL = vSQL & " And (" & MainDB().SqlLower() & "(MultidialogoFlussi.descrizione) = " & LCase(MainDB().SqlString(Parola)) & ")"
                    End If
                End If

            End If
            vSQL = vSQL & " ORDER BY"
            ' Each branch ends with a comma because Descrizione is always appended last.
            ' eTO_Condominio sorts by condominium position and code first, eTO_Data sorts by
            ' newest creation date first, and any other value sorts by date only.
            If pOrdinamento = eTipoOrdinamento.eTO_Condominio Then
                vSQL = vSQL & " Condomini.Posizione,"
                vSQL = vSQL & " Condomini.Codice,"
                vSQL = vSQL & " MultidialogoFlussi.Data_Creazione DESC,"
            ElseIf pOrdinamento = eTipoOrdinamento.eTO_Data Then
                vSQL = vSQL & " MultidialogoFlussi.Data_Creazione DESC,"
                vSQL = vSQL & " Condomini.Posizione,"
                vSQL = vSQL & " Condomini.Codice,"
            Else
                vSQL = vSQL & " MultidialogoFlussi.Data_Creazione DESC,"
            End If
            vSQL = vSQL & " MultidialogoFlussi.Descrizione"

            ' Loads the query rows into the detail list as CMD_Flussi_Dettaglio items.
            Dettagli.CaricaDaQuery(vSQL,, MainDB, GetType(CMD_Flussi_Dettaglio),, True)
        End If
        Return mDettagli
    End Function


    ''' <summary>
    ''' Returns a condominium only when exactly one is selected; zero or several give Nothing.
    ''' </summary>
    Public Function GetCondominio() As CCondominio

        If Condomini.Count = 1 Then
            Return Condomini(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same rule as GetCondominio: exactly one selected fiscal year, otherwise Nothing.
    ''' </summary>
    Public Function GetEsercizio() As CEsercizio

        If Esercizi.Count = 1 Then
            Return Esercizi(0)
        Else
            Return Nothing
        End If
    End Function

    Public Property LinkTipo() As CCatalogo
        Get
            Return CType(Me.getCampo("Id_Tipo"), CPerLinkField).GetControlValueValido()
        End Get
        Set(ByVal value As CCatalogo)
            CType(Me.getCampo("Id_Tipo"), CPerLinkField).LinkedElement = value
        End Set
    End Property
    Public Property LinkLicenza() As CMultidialogo_Licenza
        Get
            Return CType(Me.getCampo("Id_Licenza"), CPerLinkField).GetControlValueValido()
        End Get
        Set(ByVal value As CMultidialogo_Licenza)
            CType(Me.getCampo("Id_Licenza"), CPerLinkField).LinkedElement = value
        End Set
    End Property


    Public Property LinkAnagrafica() As CAnagrafica
        Get
            Return CType(Me.getCampo("Id_Anagrafica"), CPerLinkField).GetControlValueValido()
        End Get
        Set(ByVal value As CAnagrafica)
            CType(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Private mCondomini As CPerCollection
    Public Property Condomini As CPerCollection
        Get
            ' Created on first read, bound to this element and MainDB, and typed for CCondominio.
            ' The setter can replace it, and setting it to Nothing makes the next read create a
            ' new one.
            If mCondomini Is Nothing Then
                mCondomini = New CPerCollection(True, Me, MainDB)
                mCondomini.CaricaElementi(GetType(CCondominio))
            End If
            Return mCondomini
        End Get
        Set(value As CPerCollection)
            mCondomini = value
        End Set
    End Property

    Private mEsercizi As CPerCollection
    Public Property Esercizi As CPerCollection
        Get
            ' Same lazy creation as Condomini, typed for CEsercizio; its Id values feed the fiscal
            ' year IN filter.
            If mEsercizi Is Nothing Then
                mEsercizi = New CPerCollection(True, Me, MainDB)
                mEsercizi.CaricaElementi(GetType(CEsercizio))
            End If
            Return mEsercizi
        End Get
        Set(value As CPerCollection)
            mEsercizi = value
        End Set
    End Property

    Public Property SendCode As String
        Get
            Return getCampo("Send_Code").GetControlValueValido()
        End Get
        Set(value As String)
            getCampo("Send_Code").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' The first read may run the query; later reads return the same list until GetDettagli is
    ''' called with pRicarica True.
    ''' </summary>
    Public ReadOnly Property Dettagli As CPerDetails
        Get
            Return GetDettagli()
        End Get
    End Property


#End Region
#Region "Dettagli - Programmazione corsi"

    ''' <summary>
    ''' Registers the "Dettagli" detail list of CMD_Flussi_Dettaglio, joined on Id_Flussi to this
    ''' element's Id, with automatic loading turned off so its rows come from the query in
    ''' GetDettagli.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim vDetails As CPerCollDetails = vSender

        Dim vJoins As New CPerListaJoins
        vJoins.Add(New CPerJoin("Id_Flussi", getCampo("Id")))
        vDetails.AggiungiDettagli(0, 0, GetType(CMD_Flussi_Dettaglio), vJoins, "Dettagli").AutoCaricamento = False
    End Sub
#End Region

End Class
