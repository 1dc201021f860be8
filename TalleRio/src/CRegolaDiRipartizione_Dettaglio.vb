' Defines one detail row of a distribution rule: a share (Quota) given to one sub-chapter, with an
' optional description. The sub-chapter picker is filtered through a non-stored Id_Esercizio
' field. InizializzaCampiNonPersistenti copies that field from the parent rule's exercise after a
' successful load, and when a row with Id 0 is opened for editing. IsDatiCoerenti checks the link
' chain from sub-chapter up to exercise against the parent rule. CalcolaRiferimento and the parent
' rule's display and clone methods rely on that check.
Imports TalleRio.CFieldEventManager

Public Class CRegolaDiRipartizione_Dettaglio
    Inherits CPerElement

    Public Sub New()
        DescrizioneTabella = "Dettagli regole di ripartizione"
        NomeTabella = "RegoleDiRipartizioneDettagli"

        NomeSingolo = "Dettaglio regola di ripartizione"
        NomeSequence = "Seq" & NomeTabella

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Regola_Di_Ripartizione", PerFieldType.ftInteger, GetType(CRegolaDiRipartizione))

        ' Filtro il campo linker sottocapitoli per tabella millesimale -> esercizio
        ' MEMO: il padre, ovvero la REGOLA DI RIPARTIZIONE deve essere unica per esercizio
        ' ALTRIMENTI BISOGNAPUNTARE UN ESERCIZIO VERSO IL PADRE E FILTRARE DUNQUE DALLA RELAZIONE DEL CAMPO LUNGO
        ' analoga problematica nei dettagli dei contatori 
        Dim vCampoLinakEs As CField = ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Id_Esercizio")
        ' This exercise field is not stored, so it holds a value only after
        ' InizializzaCampiNonPersistenti has filled it. The sub-chapter filter below reads it.
        vCampoLinakEs.FieldType = PerFieldType.ftInteger
        Dim vFiltri As Object = New CPerListaFiltriSql
        vFiltri = New CPerListaFiltriSql

        ' Filter chain: first the millesimal tables of that exercise, then the sub-chapters
        ' belonging to those tables.
        Dim vFilter = New CPerFiltro("TabelleMillesimali", "Id_Esercizio", " = ", "", True, , "FiltroEsercizio", vCampoLinakEs)
        vFiltri.Add(vFilter)
        vFilter = New CPerFiltro("Sottocapitoli", "Id_Tabella_Millesimale", " = ", "TabelleMillesimali.Id", True, , "FiltroTabella")
        vFiltri.Add(vFilter)


        vFilter = New CPerFiltro("RegoleDiRipartizioneDettagli", "Id", " = ", "0", False, , "FiltroInutile")
        vFiltri.Add(vFilter)

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Sottocapitolo", PerFieldType.ftInteger,
                                            GetType(CSottocapitolo), , 0, False, False, , , vFiltri)

        ' Quota defaults to 0; the parent rule's CalcolaTotaleDettagli adds these values together.
        ElencoCampi.CreaEAggiungiCampo("Quota", PerFieldType.ftDouble, 0, False, False, 0).ValoreCampoVuoto = ""
        ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, , , True)

    End Sub

    ''' <summary>
    ''' Handler targets are the fields created in DoCreaCampiNonPersistenti, so the names in both
    ''' methods must match.
    ''' </summary>
    Public Overrides Sub DoAssegnaEventiACampi(vSender As Object)
        MyBase.DoAssegnaEventiACampi(vSender)


        ElencoCampiNonPersistenti.getCampo("Calc_CodiceCapitolo").EventManager.OnCalcolaCampo = AddressOf CalcolaCodiceCapitolo
        ElencoCampiNonPersistenti.getCampo("Calc_Quota").EventManager.OnCalcolaCampo = AddressOf CalcolaQuota

        ElencoCampiNonPersistenti.getCampo("Calc_Riferimento").EventManager.OnCalcolaCampo = AddressOf CalcolaRiferimento

    End Sub

    Public Overrides Sub DoCreaCampiNonPersistenti(vSender As Object)
        MyBase.DoCreaCampiNonPersistenti(vSender)

        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_CodiceCapitolo")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Quota")
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Riferimento")

    End Sub

    Public Sub CalcolaQuota(ByRef Sender As Object)
        ' Display form of the share with four decimals and ',' as separator; CreaDescrizioneBreve
        ' does not use this format.
        Sender = FormattaNumero(Me.Quota, 4, True, True, ",")
    End Sub

    ''' <summary>
    ''' LinkSottocapitolo is dereferenced before IsDatiCoerenti runs, so a linked sub-chapter is
    ''' required. The result is the sub-chapter description with its chapter code, prefixed with
    ''' cTESTO_ERRORE when the row is inconsistent.
    ''' </summary>
    Public Sub CalcolaRiferimento(ByRef Sender As Object)
        Dim vRiferimento As String = Nothing
        LinkSottocapitolo.CalcolaDescrizioneConCodiceCapitolo(vRiferimento)

        If Not IsDatiCoerenti() Then
            vRiferimento = CRegolaDiRipartizione.cTESTO_ERRORE & vRiferimento
        End If

        Sender = vRiferimento

    End Sub

    ''' <summary>
    ''' Seeds an accounting entry detail with this row's sub-chapter and description. The share is
    ''' not copied.
    ''' </summary>
    Public Function InizializzaDettaglioRegistrazioneContabile() As CRegistrazioneContabile_Dettaglio
        Dim vRet As CRegistrazioneContabile_Dettaglio

        vRet = New CRegistrazioneContabile_Dettaglio
        vRet.LinkSottocapitolo = Me.LinkSottocapitolo
        vRet.Descrizione = Me.Descrizione

        Return vRet
    End Function


    Public Overrides Sub RichiamaModifica(vSender As Object, vCallerObject As Object)
        ' A new row (Id 0) has not gone through Carica, so its exercise field is filled here
        ' before editing starts, for the sub-chapter filter.
        If Id = 0 Then
            InizializzaCampiNonPersistenti()
        End If

        MyBase.RichiamaModifica(vSender, vCallerObject)

    End Sub

    Friend Overrides Function Carica(vAncheFigli As TipoCaricamentoFigli, Optional vDataReader As Object = Nothing, Optional vGestoreDb As CGestoreDB = Nothing, Optional vForzaCaricamento As Boolean = False) As SqlRisultato
        Dim vRet As SqlRisultato
        vRet = MyBase.Carica(vAncheFigli, vDataReader, vGestoreDb, vForzaCaricamento)

        ' The exercise field is set only after a successful load; on any other result it is left
        ' as it was.
        If vRet = SqlRisultato.sqlOk Then
            InizializzaCampiNonPersistenti()
        End If
        Return vRet
    End Function

    ''' <summary>
    ''' Requires the parent rule and its exercise to be linked. ClonaInNuovoEsercizio calls this
    ''' only after adding the clone to the new rule.
    ''' </summary>
    Public Sub InizializzaCampiNonPersistenti()
        Me.getCampo("Id_Esercizio").AsInteger = Me.LinkRegolaDiRipartizione.LinkEsercizio.Id
    End Sub


    ''' <summary>
    ''' Requires both the sub-chapter and its chapter to be linked.
    ''' </summary>
    Public Sub CalcolaCodiceCapitolo(ByRef Sender As Object)
        Sender = Me.LinkSottocapitolo.LinkCapitolo.Codice
    End Sub

    Public Property LinkRegolaDiRipartizione As CRegolaDiRipartizione
        Get
            Return DirectCast(DirectCast(Me.getCampo("Id_Regola_Di_Ripartizione"), CPerLinkField).LinkedElement, CRegolaDiRipartizione)
        End Get
        Set(value As CRegolaDiRipartizione)
            DirectCast(Me.getCampo("Id_Regola_Di_Ripartizione"), CPerLinkField).LinkedElement = value
        End Set
    End Property
    Public Property LinkSottocapitolo As CSottocapitolo
        Get
            Return DirectCast(DirectCast(Me.getCampo("Id_Sottocapitolo"), CPerLinkField).LinkedElement, CSottocapitolo)
        End Get
        Set(value As CSottocapitolo)
            DirectCast(Me.getCampo("Id_Sottocapitolo"), CPerLinkField).LinkedElement = value
        End Set
    End Property
    Public Property Quota As Double
        Get
            Return Me.getCampo("Quota").AsDouble
        End Get
        Set(value As Double)
            Me.getCampo("Quota").AsDouble = value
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

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vRiferimento As String = ""
        Dim vSender As Object = vRiferimento

        CalcolaRiferimento(vSender)

        vRiferimento = vSender

        ' Quota uses the default number-to-text conversion, not CalcolaQuota's format. For
        ' example, Quota 2 with reference 'X' gives '2 - X'.
        Return Quota & " - " & vRiferimento
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Return CreaDescrizioneBreve()
    End Function

    Public Function IsDatiCoerenti() As Boolean
        ' AndAlso stops at the first missing link (sub-chapter, chapter, millesimal table,
        ' exercise), so nothing deeper is read after it. Last, the exercise found must have the
        ' same Id as the parent rule's exercise. The parent rule itself is not checked, so it must
        ' be linked.
        Return AssignedAndSet(LinkSottocapitolo) AndAlso AssignedAndSet(LinkSottocapitolo.LinkCapitolo) AndAlso AssignedAndSet(LinkSottocapitolo.LinkCapitolo.LinkTabellaMillesimale) AndAlso AssignedAndSet(LinkSottocapitolo.LinkCapitolo.LinkTabellaMillesimale.LinkEsercizio) AndAlso LinkRegolaDiRipartizione.LinkEsercizio.Id = LinkSottocapitolo.LinkCapitolo.LinkTabellaMillesimale.LinkEsercizio.Id
    End Function


End Class
