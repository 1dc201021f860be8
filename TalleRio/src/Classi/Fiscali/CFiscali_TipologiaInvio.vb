''' <summary>
''' The send type of one model (or of one payee of a model): new submission, substitution or
''' cancellation (catalogue "FiscaliTipologiaInvio"), with the protocol of the submission it
''' replaces. VerificaElemento checks that a substitution or cancellation names that protocol.
''' </summary>
Public Class CFiscali_TipologiaInvio
    Inherits CVirtualElement

    ''' <summary>
    ''' Created on the first read of Log, so callers can add messages to it without checking for
    ''' Nothing.
    ''' </summary>
    Private mLog As List(Of CMessaggio)
    ''' <summary>
    ''' A plain field, not a record field. It supplies the condominium for the request row and the
    ''' log group.
    ''' </summary>
    Private mLinkModello As CFiscali_Modello

    Public Sub New()
        MyBase.New()
        ' Links to the catalogue "FiscaliTipologiaInvio". VerificaElemento turns its Valore into
        ' the type number with Val.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipologia di invio", 0, False, False, 0, "FiscaliTipologiaInvio", Nothing)
        ' 17 characters, the exact length VerificaElemento requires when the type is not Nuova.
        ElencoCampi.CreaEAggiungiCampo("Protocollo_Telematico", PerFieldType.ftString, 17, False, True, "", Nothing, "Protocollo telematico da sostituire", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Progressivo_Telematico", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "Progressivo telematico", Nothing, "")
        ' Starts at Ok. When a check fails, it is passed to FISCALI_AggiornaRisultatoVerificaDati
        ' together with Errore.
        ElencoCampi.CreaEAggiungiCampo("Risultato_Verifica_Dati", PerFieldType.ftInteger, 0, False, True, eFiscali_RisultatoVerificaDati.Ok, Nothing, "", Nothing, "")
    End Sub

    Public Property LinkTipo As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkModello As CFiscali_Modello
        Get
            Return mLinkModello
        End Get
        Set(value As CFiscali_Modello)
            mLinkModello = value
        End Set
    End Property

    Public Property ProtocolloTelematico As String
        Get
            Return Me.getCampo("Protocollo_Telematico").AsString
        End Get
        Set(value As String)
            Me.getCampo("Protocollo_Telematico").AsString = value
        End Set
    End Property

    Public Property ProgressivoTelematico As Integer
        Get
            Return Me.getCampo("Progressivo_Telematico").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Progressivo_Telematico").AsInteger = value
        End Set
    End Property

    Public Property RisultatoVerificaDati As eFiscali_RisultatoVerificaDati
        Get
            ' Stored as an integer field and cast to and from the enum.
            Return CType(Me.getCampo("Risultato_Verifica_Dati").AsInteger, eFiscali_RisultatoVerificaDati)
        End Get
        Set(value As eFiscali_RisultatoVerificaDati)
            Me.getCampo("Risultato_Verifica_Dati").AsInteger = CInt(value)
        End Set
    End Property

    Public Property Log As List(Of CMessaggio)
        Get
            If mLog Is Nothing Then mLog = New List(Of CMessaggio)
            Return mLog
        End Get
        Set(value As List(Of CMessaggio))
            mLog = value
        End Set
    End Property

    ''' <summary>
    ''' The row of the "previous submissions" request: "02|condominium fiscal code|payee code".
    ''' </summary>
    Public Overridable Function CreaRigaRichiestaDatiprecedentiInvii() As String
        Dim lCF As String = ""
        ' Without a model or its condominium the fiscal code stays empty, so the row starts with
        ' "02||".
        If mLinkModello IsNot Nothing AndAlso AssignedAndSet(mLinkModello.LinkCondominio) Then lCF = mLinkModello.LinkCondominio.CodiceFiscale
        ' Subclasses change only GetCodiceContribuente. The base type gives "02|CF|", and the CU
        ' type gives "02|CF|payee code|causale".
        Return "02|" & lCF & "|" & GetCodiceContribuente()
    End Function

    ''' <summary>
    ''' The payee the type refers to; empty for a type of the whole model.
    ''' </summary>
    Public Overridable Function GetCodiceContribuente() As String
        Return ""
    End Function

    Public Overrides Function VerificaElemento(vSender As Object) As Boolean
        Dim lGruppoLog As String = "Tipologia di invio"
        ' Messages are grouped under the model's condominium when a model is linked, else under
        ' "Tipologia di invio".
        If mLinkModello IsNot Nothing Then lGruppoLog = mLinkModello.GetGruppoLogCondominio

        ' Each failed check returns at once, so a call adds at most one message.
        If Not AssignedAndSet(LinkTipo) Then
            LOG_AggiungiMessaggio(Log, New CMessaggio(My.Resources.Lvw_Errore16, "Tipologia di invio non indicata", lGruppoLog))
            FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
            Return False
        End If
        If CInt(Val(LinkTipo.Valore)) <> eFiscali_TipologiaInvio.Nuova Then
            Dim lProt As String = ProtocolloTelematico.Trim
            ' The protocol is checked after trimming; a blank protocol fails because its length is
            ' 0.
            If lProt.Length <> 17 OrElse Not IsNumeric(lProt) Then
                LOG_AggiungiMessaggio(Log, New CMessaggio(My.Resources.Lvw_Errore16, LinkTipo.Descrizione & ": indicare il protocollo telematico (17 cifre) dell'invio da sostituire o annullare", lGruppoLog))
                FISCALI_AggiornaRisultatoVerificaDati(RisultatoVerificaDati, eFiscali_RisultatoVerificaDati.Errore)
                Return False
            End If
        End If
        Return True
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If AssignedAndSet(LinkTipo) Then Return LinkTipo.Descrizione
        Return ""
    End Function
End Class
