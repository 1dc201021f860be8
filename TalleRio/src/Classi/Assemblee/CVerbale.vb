''' <summary>
''' Il verbale di un'assemblea: data e orari, presidente e segretario, la tabella millesimale di
''' riferimento, le presenze (con le deleghe) e la discussione dei punti all'ordine del giorno con
''' le votazioni. "Stampa verbale" lo stampa.
''' </summary>
Public Class CVerbale
    Inherits CPerElement

    ''' <summary>
    ''' Cache for the Presenze details. It is read through PresenzeAssemblea, whose getter passes
    ''' this field to ElencoDettagli.Carica every time before returning it.
    ''' </summary>
    Private fCollPresenze As CPerDetails
    ''' <summary>
    ''' Cache for the Discussione details. It is read through Discussioni in the same way as
    ''' fCollPresenze.
    ''' </summary>
    Private fCollDiscussioni As CPerDetails

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "Verbali"
        Me.DescrizioneTabella = "Verbali delle assemblee"
        Me.NomeSingolo = "Verbale"
        ' The sequence name is built from the table name, so "Verbali" gives "SeqVerbali".
        ' Renaming the table also renames the sequence.
        Me.NomeSequence = "Seq" & Me.NomeTabella
        With Me.ElencoCampi
            ' This is the link to the parent assembly. Stampa takes the header description, the
            ' place and the condominium code for the title from it.
            .CreaEAggiungiCampoLinker("Id_Assemblea", PerFieldType.ftInteger, GetType(CAssemblea))
            .CreaEAggiungiCampoLinker("Id_Tabella_Millesimale", PerFieldType.ftInteger, GetType(CTabellaMillesimale), "Tabella millesimale", 0, True)
            .CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo verbale", 0, True, False, 0, "TipiVerbali")
            ' Data defaults to Today, taken when the verbale object is constructed rather than
            ' when it is saved.
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, Today, Nothing, "Data")
            ' The start and end times are time fields but are exposed as Date through AsDateTime.
            ' Stampa prints only their hours and minutes.
            .CreaEAggiungiCampo("Ora_Inizio", PerFieldType.ftTime, 0, False, True, Nothing, Nothing, "Ora inizio")
            .CreaEAggiungiCampo("Ora_Fine", PerFieldType.ftTime, 0, False, True, Nothing, Nothing, "Ora fine")
            .CreaEAggiungiCampoLinker("Id_Presidente", PerFieldType.ftInteger, GetType(CAnagrafica), "Presidente", 0, True)
            .CreaEAggiungiCampoLinker("Id_Segretario", PerFieldType.ftInteger, GetType(CAnagrafica), "Segretario", 0, True)
            .CreaEAggiungiCampo("Testo", PerFieldType.ftString, -1, False, True, "", Nothing, "Testo")
        End With
    End Sub

    ''' <summary>
    ''' Registers two detail collections, Presenze and Discussione. Both are joined on the detail's
    ''' Id_Verbale against this verbale's Id field. PresenzeAssemblea and Discussioni later load
    ''' them by detail type.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vCollDettagli As CPerCollDetails
        Dim vListaJoins As CPerListaJoins
        ' The base details are registered before the two added here.
        MyBase.DoLoadDetails(vSender)
        ' The sender must be a CPerCollDetails. Any other type makes DirectCast throw
        ' InvalidCastException.
        vCollDettagli = DirectCast(vSender, CPerCollDetails)

        ' Each detail gets its own join list; the same list is not reused for both.
        vListaJoins = New CPerListaJoins
        vListaJoins.Add(New CPerJoin("Id_Verbale", Me.getCampo("Id")))
        vCollDettagli.AggiungiDettagli(0, 0, GetType(CPresenzaAssemblea), vListaJoins, "Presenze")

        vListaJoins = New CPerListaJoins
        vListaJoins.Add(New CPerJoin("Id_Verbale", Me.getCampo("Id")))
        vCollDettagli.AggiungiDettagli(0, 0, GetType(CDiscussioneOrdineDelGiorno), vListaJoins, "Discussione")
    End Sub

    ''' <summary>
    ''' Adds the "Stampa verbale" procedure after the inherited ones. It runs StampaDaEditor.
    ''' </summary>
    Friend Overrides Sub DoLoadProcedure(ByVal Sender As Object)
        Dim vProcedure As CPerProcedureList
        Dim vProcedura As CPerProcedura
        MyBase.DoLoadProcedure(Sender)
        vProcedure = Sender
        ' With no procedure list, nothing is added.
        If Assigned(vProcedure) Then
            vProcedura = New CPerProcedura(Me)
            vProcedura.Nome = "Stampa verbale"
            vProcedura.EventManager.OnEvent = AddressOf StampaDaEditor
            vProcedure.Add(vProcedura)
        End If
    End Sub

    Private Sub StampaDaEditor(ByVal vSender As Object)
        ' A new record (Id 0) is saved even when its state is psNoModificato. This way the report
        ' never prints an element that has not been persisted.
        If Me.State <> PerState.psNoModificato OrElse Me.Id = 0 Then
            ' If saving fails, the database's last error message is shown and nothing is printed.
            If Me.Persisti(True, True) <> SqlRisultato.srOk Then
                MSMsgBox("Salvare il verbale prima di stamparlo: " & MainDB.UltimoMessaggioErrore, Me, vbExclamation)
                Exit Sub
            End If
        End If
        Stampa()
    End Sub

    ''' <summary>I millesimi rappresentati in assemblea: la somma di quelli di tutte le deleghe dei presenti.</summary>
    Public Function GetMillesimiPresenti() As Double
        Dim vTotale As Double = 0
        ' Only the presences returned by Validi(True) count. A verbale with no presences gives 0.
        For Each vPresenza As CPresenzaAssemblea In Me.PresenzeAssemblea.Validi(True)
            vTotale += vPresenza.GetMillesimiRappresentati()
        Next
        Return vTotale
    End Function

    ''' <summary>Le persone rappresentate in assemblea (una per delega).</summary>
    Public Function GetTestePresenti() As Integer
        Dim vTotale As Integer = 0
        For Each vPresenza As CPresenzaAssemblea In Me.PresenzeAssemblea.Validi(True)
            ' Counts delegations, not presences. For example, two presences with 2 and 1 valid
            ' delegations give 3. A presence with no delegations adds 0.
            vTotale += vPresenza.Deleghe.Validi(True).Count
        Next
        Return vTotale
    End Function

    ''' <summary>True se i millesimi presenti raggiungono il quorum pQuorumMillesimi.</summary>
    Public Function IsCostituita(ByVal pQuorumMillesimi As Double) As Boolean
        ' At least one presence is required, so an empty verbale is never constituted, even with a
        ' quorum of 0. With a quorum of 500 and presences totalling 480, the result is False.
        Return Me.PresenzeAssemblea.Validi(True).Count > 0 AndAlso Me.GetMillesimiPresenti() >= pQuorumMillesimi
    End Function

    ''' <summary>Stampa il verbale (intestazione, presenze con i millesimi, discussione e votazioni).</summary>
    Public Function Stampa(Optional ByVal pFile As String = "") As Boolean
        Dim vReport As New rptVerbaleAssemblea
        Dim vTitolo As String = "VERBALE DI ASSEMBLEA"
        ' The options start with the plain title. The condominium-prefixed title is applied only
        ' to the export, at the SetTitoloEsportazione call further down.
        Dim vOpzioni As COpzioniStampa = Stampa_InizializzaOpzioni(vReport, MainInstaller.AnagraficaStudio.Id, Nothing, Nothing, vTitolo,,,, False)

        ' The header list always holds exactly one row, the source of the "verbale" table.
        Dim vTesta As New List(Of CCR_Item1)
        Dim vItem As New CCR_Item1
        ' Without an assembly, Testo1 and Testo2 stay unset and the title keeps no condominium
        ' prefix.
        If AssignedAndSet(Me.LinkAssemblea) Then
            vItem.Testo1 = Me.LinkAssemblea.CreaDescrizioneLunga(False)
            vItem.Testo2 = Me.LinkAssemblea.Luogo
            If AssignedAndSet(Me.LinkAssemblea.LinkEsercizio) AndAlso AssignedAndSet(Me.LinkAssemblea.LinkEsercizio.LinkCondominio) Then
                ' For example, a condominium code "C01" gives "C01 - VERBALE DI ASSEMBLEA".
                vTitolo = Me.LinkAssemblea.LinkEsercizio.LinkCondominio.Codice & " - " & vTitolo
            End If
        End If
        ' Date and time range in one text, such as the date followed by "09:30-11:00".
        vItem.Testo3 = FormattaData(Me.Data) & " " & FormattaOra(Me.OraInizio, "HH:mm") & "-" & FormattaOra(Me.OraFine, "HH:mm")
        If AssignedAndSet(Me.LinkPresidente) Then vItem.Testo4 = Me.LinkPresidente.RagioneSociale
        If AssignedAndSet(Me.LinkSegretario) Then vItem.Testo5 = Me.LinkSegretario.RagioneSociale
        ' The millesimi and head totals are recomputed from the current presences at print time,
        ' not stored.
        vItem.Testo6 = FormattaNumero(Me.GetMillesimiPresenti(), 3, False, True, ",")
        vItem.Testo7 = CStr(Me.GetTestePresenti())
        vItem.Testo8 = Me.Testo
        vTesta.Add(vItem)

        Dim vPresenze As New List(Of CCR_Item1)
        CR_SR_InizializzaPresenzeAssemblea(Me, vPresenze, True, 3)

        Dim vPunti As New List(Of CCR_Item1)
        ' Builds one row per valid vote of each discussion, each row repeating the discussion's
        ' description and text. For example, discussion A with 2 votes and discussion B with none
        ' give 3 rows.
        For Each vDiscussione As CDiscussioneOrdineDelGiorno In Me.Discussioni.Validi(True)
            For Each vVotazione As CVotazioneVerbale In vDiscussione.Votazioni.Validi(True)
                vItem = New CCR_Item1
                vItem.Testo1 = vDiscussione.CreaDescrizioneBreve(False)
                vItem.Testo2 = vDiscussione.Testo
                vItem.Testo3 = vVotazione.Descrizione
                vItem.Testo4 = vVotazione.DescriviRisultato()
                vPunti.Add(vItem)
            Next
            ' A discussion with no valid votes still gets one row, with the vote columns empty.
            If vDiscussione.Votazioni.Validi(True).Count = 0 Then
                vItem = New CCR_Item1
                vItem.Testo1 = vDiscussione.CreaDescrizioneBreve(False)
                vItem.Testo2 = vDiscussione.Testo
                vPunti.Add(vItem)
            End If
        Next
        ' With no discussions at all, a single empty row is added so the "discussione" table
        ' always has a row.
        If vPunti.Count = 0 Then vPunti.Add(New CCR_Item1)

        ' These names must match the report's tables "verbale", "presenze" and "discussione".
        vReport.Database.Tables("verbale").SetDataSource(vTesta)
        vReport.Database.Tables("presenze").SetDataSource(vPresenze)
        vReport.Database.Tables("discussione").SetDataSource(vPunti)
        vOpzioni.SetTitoloEsportazione(vTitolo)
        vOpzioni.ApplicaAlReport(vReport, eLingua.Italiano)

        ' With a file path, the report is written there as PDF and no viewer opens. Otherwise it
        ' is shown in frmCRViewer. Both paths return True.
        If pFile <> "" Then
            vReport.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, pFile)
        Else
            Dim vViewer As New frmCRViewer
            vViewer.MostraReport(vReport, vOpzioni)
        End If
        Return True
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return "Verbale del " & FormattaData(Me.Data)
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' With an assembly, its long description comes first, joined to "Verbale del <data>" with
        ' " - ".
        If AssignedAndSet(Me.LinkAssemblea) Then Return Txt_ConcatenaStringa(Me.LinkAssemblea.CreaDescrizioneLunga(vFromEditor), Me.CreaDescrizioneBreve(vFromEditor), " - ")
        Return Me.CreaDescrizioneBreve(vFromEditor)
    End Function

    ''' <summary>
    ''' Every read reloads through ElencoDettagli.Carica. GetMillesimiPresenti, GetTestePresenti,
    ''' IsCostituita and Stampa each read it again.
    ''' </summary>
    Public ReadOnly Property PresenzeAssemblea As CPerDetails
        Get
            Me.ElencoDettagli.Carica(fCollPresenze, GetType(CPresenzaAssemblea))
            Return fCollPresenze
        End Get
    End Property

    Public ReadOnly Property Discussioni As CPerDetails
        Get
            Me.ElencoDettagli.Carica(fCollDiscussioni, GetType(CDiscussioneOrdineDelGiorno))
            Return fCollDiscussioni
        End Get
    End Property

    ''' <summary>
    ''' Wraps the Id_Assemblea link field. The getter converts LinkedElement implicitly to
    ''' CAssemblea.
    ''' </summary>
    Public Property LinkAssemblea As CAssemblea
        Get
            Return DirectCast(Me.getCampo("Id_Assemblea"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAssemblea)
            DirectCast(Me.getCampo("Id_Assemblea"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' The millesimi totals in this class come from the presences, not from this table.
    ''' </summary>
    Public Property LinkTabellaMillesimale As CTabellaMillesimale
        Get
            Return DirectCast(Me.getCampo("Id_Tabella_Millesimale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CTabellaMillesimale)
            DirectCast(Me.getCampo("Id_Tabella_Millesimale"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Stampa prints the president's RagioneSociale only when this link is set.
    ''' </summary>
    Public Property LinkPresidente As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Presidente"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Presidente"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' The secretary is printed the same way as the president.
    ''' </summary>
    Public Property LinkSegretario As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Segretario"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Segretario"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Data As Date
        Get
            Return Me.getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data").AsDateTime = value
        End Set
    End Property

    Public Property OraInizio As Date
        Get
            Return Me.getCampo("Ora_Inizio").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Ora_Inizio").AsDateTime = value
        End Set
    End Property

    Public Property OraFine As Date
        Get
            Return Me.getCampo("Ora_Fine").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Ora_Fine").AsDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' Free text printed as the last header field, Testo8.
    ''' </summary>
    Public Property Testo As String
        Get
            Return Me.getCampo("Testo").AsString
        End Get
        Set(value As String)
            Me.getCampo("Testo").AsString = value
        End Set
    End Property
End Class
