''' <summary>
''' Una votazione su un punto discusso nel verbale: il voto di ciascun presente con i millesimi che
''' rappresenta. È approvata con la maggioranza dei votanti (per teste) e almeno i millesimi
''' favorevoli richiesti. Non si registra una votazione in un'assemblea senza presenti.
''' </summary>
Public Class CVotazioneVerbale
    Inherits CPerElement

    ''' <summary>
    ''' Default for Millesimi_Maggioranza. IsApprovata compares the favourable millesimi with the
    ''' stored value, not with this constant.
    ''' </summary>
    Public Const MILLESIMI_MAGGIORANZA_PREDEFINITI As Double = 500

    ''' <summary>
    ''' Cache for the Voti details, read through Dettagli.
    ''' </summary>
    Private fCollDettagli As CPerDetails

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "VerbaliVotazioni"
        Me.DescrizioneTabella = "Votazioni delle assemblee"
        Me.NomeSingolo = "Votazione"
        ' The sequence is "SeqVerbaliVotazioni", derived from the table name.
        Me.NomeSequence = "Seq" & Me.NomeTabella
        With Me.ElencoCampi
            ' This is the parent discussion link. GetVerbale walks from it to the verbale, and
            ' CollegaAlPadre may set it from the parent held in memory.
            .CreaEAggiungiCampoLinker("Id_Discussione", PerFieldType.ftInteger, GetType(CDiscussioneOrdineDelGiorno))
            .CreaEAggiungiCampoLinker("Id_Tabella_Millesimale", PerFieldType.ftInteger, GetType(CTabellaMillesimale), "Tabella millesimale", 0, True)
            .CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo votazione", 0, True, False, 0, "TipiVotazioniVerbale")
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "", Nothing, "Oggetto della votazione")
            ' Every new votazione starts by requiring 500 favourable millesimi.
            .CreaEAggiungiCampo("Millesimi_Maggioranza", PerFieldType.ftDouble, 0, False, True, MILLESIMI_MAGGIORANZA_PREDEFINITI, Nothing, "Millesimi favorevoli richiesti")
        End With
    End Sub

    ''' <summary>
    ''' Registers the Voti details, joined on Id_Votazione against this votazione's Id field.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vCollDettagli As CPerCollDetails
        Dim vListaJoins As CPerListaJoins
        MyBase.DoLoadDetails(vSender)
        vCollDettagli = DirectCast(vSender, CPerCollDetails)
        vListaJoins = New CPerListaJoins
        vListaJoins.Add(New CPerJoin("Id_Votazione", Me.getCampo("Id")))
        vCollDettagli.AggiungiDettagli(0, 0, GetType(CDettaglioVotazioneVerbale), vListaJoins, "Voti")
    End Sub

    ''' <summary>Il verbale della votazione (attraverso la discussione).</summary>
    Public Function GetVerbale() As CVerbale
        ' With no discussion linked, the result is Nothing, and CheckDati then skips its presence
        ' check.
        If Assigned(Me.LinkDiscussione) Then Return Me.LinkDiscussione.LinkVerbale
        Return Nothing
    End Function

    ''' <summary>
    ''' Aperto dall'elenco dei dettagli del padre (vSender), si lega all'oggetto padre in memoria,
    ''' così da ritrovarlo anche se non è ancora salvato.
    ''' </summary>
    Private Sub CollegaAlPadre(ByVal vSender As Object)
        ' For any sender that is not a CPerDetails, TryCast gives Nothing and the link is left as
        ' it was.
        Dim vDettagli As CPerDetails = TryCast(vSender, CPerDetails)
        If vDettagli Is Nothing OrElse Not TypeOf vDettagli.ParentElement Is CDiscussioneOrdineDelGiorno Then Exit Sub
        ' Overwrites Id_Discussione with the in-memory parent discussion.
        DirectCast(Me.getCampo("Id_Discussione"), CPerLinkField).LinkedElement = vDettagli.ParentElement
    End Sub

    Public Const MESSAGGIO_SENZA_PRESENTI As String = "Non è possibile registrare una votazione in un'assemblea senza presenti."

    ''' <summary>Rifiuta la votazione se il verbale non ha presenti (con vFermaSuErrore lo dice all'utente).</summary>
    Friend Overrides Function CheckDati(vFermaSuErrore As Boolean, vSender As Object) As Boolean
        ' Linking to the parent first lets GetVerbale reach the verbale even when the discussion
        ' is not saved yet.
        CollegaAlPadre(vSender)
        Dim vVerbale As CVerbale = Me.GetVerbale()
        ' Rejects the votazione only when a verbale is reachable and has zero valid presences.
        If Assigned(vVerbale) AndAlso vVerbale.PresenzeAssemblea.Validi(True).Count = 0 Then
            ' The message is stored even when vFermaSuErrore is False, so a caller can still read
            ' it.
            GestoreDb.UltimoMessaggioErrore = MESSAGGIO_SENZA_PRESENTI
            If vFermaSuErrore Then MSMsgBox(MESSAGGIO_SENZA_PRESENTI, Nothing, vbExclamation)
            Return False
        End If
        ' The inherited checks run only after the presence check has passed.
        Return MyBase.CheckDati(vFermaSuErrore, vSender)
    End Function

    ''' <summary>I millesimi dei voti di tipo pVoto.</summary>
    Public Function GetTotaleMillesimi(ByVal pVoto As eVotoAssemblea) As Double
        Dim vTotale As Double = 0
        For Each vVoto As CDettaglioVotazioneVerbale In Me.Dettagli.Validi(True)
            ' Sums only valid votes of the given kind. For example, favourable votes of 200 and
            ' 350 millesimi plus a contrary vote of 100 give 550 for Favorevole.
            If vVoto.Voto = pVoto Then vTotale += vVoto.Millesimi
        Next
        Return vTotale
    End Function

    ''' <summary>Il numero dei voti di tipo pVoto (per teste).</summary>
    Public Function GetTotaleTeste(ByVal pVoto As eVotoAssemblea) As Integer
        Dim vTotale As Integer = 0
        For Each vVoto As CDettaglioVotazioneVerbale In Me.Dettagli.Validi(True)
            ' Each vote counts as one head, whatever millesimi it carries.
            If vVoto.Voto = pVoto Then vTotale += 1
        Next
        Return vTotale
    End Function

    ''' <summary>
    ''' Approvata se i favorevoli sono più della metà dei votanti (astenuti compresi) e hanno
    ''' almeno i millesimi richiesti.
    ''' </summary>
    Public Function IsApprovata() As Boolean
        ' Every valid vote counts as a voter, including contrary and abstained ones.
        Dim vVotanti As Integer = Me.Dettagli.Validi(True).Count
        ' With no votes, the votazione is never approved, even when the required millesimi are 0.
        If vVotanti = 0 Then Return False
        ' Doubling the favourable count avoids integer division. With 5 voters, 3 in favour gives
        ' 6 > 5, so it passes. With 4 voters, 2 in favour gives 4 > 4, so it fails. Three
        ' favourable votes totalling 480 against a requirement of 500 still fail.
        Return GetTotaleTeste(eVotoAssemblea.Favorevole) * 2 > vVotanti AndAlso
               GetTotaleMillesimi(eVotoAssemblea.Favorevole) >= Me.MillesimiMaggioranza
    End Function

    Public Function DescriviRisultato() As String
        Dim vRet As String = ""
        ' The parts always come in the order Favorevole, Contrario, Astenuto. Each part is
        ' "<voto>: <heads> (<millesimi> millesimi)", and the parts are joined with "; ".
        For Each vVoto As eVotoAssemblea In {eVotoAssemblea.Favorevole, eVotoAssemblea.Contrario, eVotoAssemblea.Astenuto}
            vRet = Txt_ConcatenaStringa(vRet, Enum_GetNomeItem(GetType(eVotoAssemblea), vVoto, True, " ", True) & ": " & GetTotaleTeste(vVoto) &
                                        " (" & FormattaNumero(GetTotaleMillesimi(vVoto), 3, False, True, ",") & " millesimi)", "; ")
        Next
        ' The outcome word comes first, joined to the breakdown with " - ".
        Return Txt_ConcatenaStringa(If(IsApprovata(), "APPROVATA", "NON APPROVATA"), vRet, " - ")
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Me.Descrizione
    End Function

    ''' <summary>
    ''' Every read reloads through ElencoDettagli.Carica. IsApprovata and DescriviRisultato read it
    ''' many times through the totals.
    ''' </summary>
    Public ReadOnly Property Dettagli As CPerDetails
        Get
            Me.ElencoDettagli.Carica(fCollDettagli, GetType(CDettaglioVotazioneVerbale))
            Return fCollDettagli
        End Get
    End Property

    Public Property LinkDiscussione As CDiscussioneOrdineDelGiorno
        Get
            Return DirectCast(Me.getCampo("Id_Discussione"), CPerLinkField).LinkedElement
        End Get
        Set(value As CDiscussioneOrdineDelGiorno)
            DirectCast(Me.getCampo("Id_Discussione"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' The totals use each vote's own Millesimi, not this table.
    ''' </summary>
    Public Property LinkTabellaMillesimale As CTabellaMillesimale
        Get
            Return DirectCast(Me.getCampo("Id_Tabella_Millesimale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CTabellaMillesimale)
            DirectCast(Me.getCampo("Id_Tabella_Millesimale"), CPerLinkField).LinkedElement = value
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
    ''' The threshold is compared with &gt;=. A value of 0 leaves only the head majority deciding.
    ''' </summary>
    Public Property MillesimiMaggioranza As Double
        Get
            Return Me.getCampo("Millesimi_Maggioranza").AsDouble
        End Get
        Set(value As Double)
            Me.getCampo("Millesimi_Maggioranza").AsDouble = value
        End Set
    End Property
End Class
