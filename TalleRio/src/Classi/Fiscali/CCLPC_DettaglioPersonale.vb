''' <summary>
''' The choices kept for one person's line of the bonus-expense certification (CLPC) of a year,
''' found again by its Identificativo: whether the share was paid in full, the credit transfer /
''' discount flag, the amount assigned and the credits transferred.
''' </summary>
Public Class CCLPC_DettaglioPersonale
    Inherits CPerElement

    Private mCreditiCeduti As CPerDetails

    Public Sub New()
        MyBase.New()
        ' The sequence name is built from the table name, so it becomes
        ' "SeqCLPCDettagliPersonali".
        NomeTabella = "CLPCDettagliPersonali"
        DescrizioneTabella = "CLPC - dettagli personali"
        NomeSingolo = "CLPC - dettaglio personale"
        NomeSequence = "Seq" & NomeTabella
        With ElencoCampi
            ' Identificativo has no length limit (-1), and the record is looked up again by it
            ' together with Anno_Fiscale, which is the filter used when a certification loads its
            ' year's cache.
            .CreaEAggiungiCampo("Identificativo", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Anno_Fiscale", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
            ' The link is stored as an integer id and read back as a CAnagrafica through the
            ' linker field, with "Nominativo" as its caption.
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Nominativo", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Importo_Assegnato", PerFieldType.ftCurrency, 0, False, True, 0, Nothing, "Importo assegnato", Nothing, "")
            ' The string-bool fields default to "N" and Flag_Cessione_Sconto defaults to
            ' Non_Definito, so a new record carries no choice until one is set.
            .CreaEAggiungiCampo("Importo_Manuale", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "Importo assegnato manualmente", Nothing, "")
            .CreaEAggiungiCampo("Versato_Completamente", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "Versato", Nothing, "")
            .CreaEAggiungiCampo("Versato_Impostato", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Flag_Cessione_Sconto", PerFieldType.ftInteger, 0, False, True, eCLPC_FlagCessioneSconto.Non_Definito, Nothing, "Cessione / sconto", Nothing, "")
        End With
    End Sub

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        ' The base details are registered first, and then the transferred credits are registered
        ' as a detail list joined on Id_Dettaglio_Personale equal to this record's Id.
        MyBase.DoLoadDetails(vSender)
        Dim lJoins As New CPerListaJoins
        lJoins.Add(New CPerJoin("Id_Dettaglio_Personale", getCampo("Id")))
        CType(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CCLPC_CreditoCeduto), lJoins, "Crediti ceduti")
    End Sub

    Public ReadOnly Property CreditiCeduti As CPerDetails
        Get
            ' Every read goes through ElencoDettagli.Carica with the backing field and the credit
            ' type; it relies on the detail list registered in DoLoadDetails.
            ElencoDettagli.Carica(mCreditiCeduti, GetType(CCLPC_CreditoCeduto))
            Return mCreditiCeduti
        End Get
    End Property

    ''' <summary>The certification line shown for these choices (in memory).</summary>
    Public Property LinkRecord1 As CCertificazioneSpeseStraordinarie_Telematica_Dettaglio

    Public Property Identificativo As String
        Get
            Return getCampo("Identificativo").AsString
        End Get
        Set(value As String)
            getCampo("Identificativo").AsString = value
        End Set
    End Property

    Public Property AnnoFiscale As Integer
        Get
            Return getCampo("Anno_Fiscale").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Anno_Fiscale").AsInteger = value
        End Set
    End Property

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property ImportoAssegnato As Decimal
        Get
            Return getCampo("Importo_Assegnato").AsCurrency
        End Get
        Set(value As Decimal)
            getCampo("Importo_Assegnato").AsCurrency = value
        End Set
    End Property

    ''' <summary>The amount assigned was set by hand and wins over the allocation.</summary>
    Public Property ImportoManuale As Boolean
        Get
            Return getCampo("Importo_Manuale").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Importo_Manuale").AsBoolean = value
        End Set
    End Property

    Public Property VersatoCompletamente As Boolean
        Get
            Return getCampo("Versato_Completamente").AsBoolean
        End Get
        Set(value As Boolean)
            ' Any assignment, False included, also marks Versato_Impostato. Setting "not paid"
            ' explicitly is therefore recorded as a user choice, just like setting "paid".
            getCampo("Versato_Completamente").AsBoolean = value
            getCampo("Versato_Impostato").AsBoolean = True
        End Set
    End Property

    ''' <summary>The "paid" state was chosen by the user (else it comes from the payments).</summary>
    Public ReadOnly Property VersatoImpostato As Boolean
        Get
            Return getCampo("Versato_Impostato").AsBoolean
        End Get
    End Property

    Public Property FlagCessioneSconto As eCLPC_FlagCessioneSconto
        Get
            ' The stored integer is cast straight to the enum, so a value outside the enum comes
            ' back unchanged as a number.
            Return CType(getCampo("Flag_Cessione_Sconto").AsInteger, eCLPC_FlagCessioneSconto)
        End Get
        Set(value As eCLPC_FlagCessioneSconto)
            getCampo("Flag_Cessione_Sconto").AsInteger = CInt(value)
        End Set
    End Property

    ''' <summary>
    ''' The credit transferred or discounted (accepted operations); only to pFornitore, of the
    ''' kind of transferee pTipoCessionario and of the kind pTipoCessione, when given.
    ''' </summary>
    Public Function GetTotaleCredito(Optional ByVal pFornitore As CAnagrafica = Nothing, Optional ByVal pTipoCessionario As CCatalogo = Nothing,
                                     Optional ByVal pTipoCessione As CCatalogo = Nothing) As Decimal
        Dim lRit As Decimal = 0
        ' Only the valid detail rows are read. Rows that are not accepted are skipped before any
        ' filter is applied.
        For Each lC As CCLPC_CreditoCeduto In CreditiCeduti.Validi(True)
            If Not lC.Accettato Then Continue For
            ' When a filter is given, a credit that has no such link is excluded rather than
            ' matched. For example, with pFornitore id 5 and credits of 1000 (supplier 5), 500
            ' (supplier 7) and 200 (no supplier), the total is 1000. With no filters the total is
            ' 1700.
            If AssignedAndSet(pFornitore) AndAlso (Not AssignedAndSet(lC.LinkFornitore) OrElse lC.LinkFornitore.Id <> pFornitore.Id) Then Continue For
            If AssignedAndSet(pTipoCessionario) AndAlso (Not AssignedAndSet(lC.LinkTipoCessionario) OrElse lC.LinkTipoCessionario.Id <> pTipoCessionario.Id) Then Continue For
            If AssignedAndSet(pTipoCessione) AndAlso (Not AssignedAndSet(lC.LinkTipoCessione) OrElse lC.LinkTipoCessione.Id <> pTipoCessione.Id) Then Continue For
            ' Each credit adds its GetImportoDaCedere, so the total follows that method and not a
            ' stored amount.
            lRit += lC.GetImportoDaCedere
        Next
        Return lRit
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The result reads "RagioneSociale - Identificativo" when a person is linked, and just the
        ' Identificativo otherwise.
        If AssignedAndSet(LinkAnagrafica) Then Return LinkAnagrafica.RagioneSociale & " - " & Identificativo
        Return Identificativo
    End Function
End Class
