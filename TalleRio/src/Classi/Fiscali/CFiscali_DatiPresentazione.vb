''' <summary>
''' The presentation data of a fiscal telematic file, asked before the file is made: the
''' intermediary that sends it (fiscal code or administrator), its signature, the contact e-mail,
''' the date of the commitment to send and the receipt options.
''' </summary>
Public Class CFiscali_DatiPresentazione
    Inherits CVirtualElement

    ''' <summary>
    ''' Registers the presentation fields. Each call passes a starting value: the signature and both
    ''' notice switches start on, and M10/M11 and the declaring-entity code start off. The
    ''' commitment date takes Today when the object is constructed, not when the file is made.
    ''' Intermediario_CF is sized at 16 characters, which holds either a 16-character fiscal code or
    ''' an 11-digit VAT number, the two forms that VerificaElemento accepts.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeSingolo = "Dati di presentazione"
        DescrizioneTabella = "Dati di presentazione"
        With ElencoCampi
            .CreaEAggiungiCampo("Intermediario_CF", PerFieldType.ftString, 16, False, True, "", Nothing, "C.F. intermediario", Nothing, "")
            .CreaEAggiungiCampoLinker("Id_Amministratore", PerFieldType.ftInteger, GetType(CAmministratore), "Amministratore intermediario", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Firma_Intermediario", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "Firma dell'intermediario", Nothing, "")
            .CreaEAggiungiCampo("Email_Contatto", PerFieldType.ftString, 100, False, True, "", Nothing, "E-mail di contatto", Nothing, "")
            .CreaEAggiungiCampo("Data_Impegno_Invio_Telematico", PerFieldType.ftDateTime, 0, False, True, Today, Nothing, "Data dell'impegno", Nothing, "")
            .CreaEAggiungiCampo("Invio_Avviso_Telematico", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "Invio avviso telematico", Nothing, "")
            .CreaEAggiungiCampo("Ricezione_Avviso_Telematico", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "Ricezione avviso telematico", Nothing, "")
            .CreaEAggiungiCampo("Abilitazione_M10_M11", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "Abilitazione M10/M11", Nothing, "")
            .CreaEAggiungiCampo("Includi_CF_Ente_Dichiarante", PerFieldType.ftBoolean, 1, False, True, False, Nothing, "Includi il C.F. dell'ente dichiarante", Nothing, "")
        End With
    End Sub

    ''' <summary>
    ''' A plain property kept outside ElencoCampi, so no field is read or written for it.
    ''' </summary>
    Public Property LinkInvio As CFiscali_Invio

    Public Property Intermediario_CF As String
        Get
            Return getCampo("Intermediario_CF").AsString
        End Get
        Set(value As String)
            ' If(value, "") turns Nothing into an empty string before ToUpper runs, so this setter
            ' does not fail on Nothing. Upper-casing and trimming keep the stored code in the form
            ' that VerificaElemento measures by length.
            getCampo("Intermediario_CF").AsString = If(value, "").ToUpper.Trim
        End Set
    End Property

    ''' <summary>
    ''' The administrator acting as intermediary; an empty administrator (Id 0) when none.
    ''' </summary>
    Public Property LinkAmministratore As CAmministratore
        Get
            ' Never returns Nothing. With no linked administrator, a new empty CAmministratore is
            ' returned instead.
            Dim lRit As CAmministratore = DirectCast(getCampo("Id_Amministratore"), CPerLinkField).LinkedElement
            ' The empty administrator created here is not written back to the link field, so
            ' changing it leaves the stored link unchanged.
            If lRit Is Nothing Then lRit = New CAmministratore
            Return lRit
        End Get
        Set(value As CAmministratore)
            DirectCast(getCampo("Id_Amministratore"), CPerLinkField).LinkedElement = value
            ' Setting an administrator that has a personal record copies its fiscal code through
            ' the Intermediario_CF setter, so the code is upper-cased and trimmed. Setting
            ' Nothing, or an administrator without a personal record, leaves the previous code in
            ' place.
            If AssignedAndSet(value) AndAlso AssignedAndSet(value.LinkAnagrafica) Then Intermediario_CF = value.LinkAnagrafica.CodiceFiscale
        End Set
    End Property

    Public Property FirmaIntermediario As Boolean
        Get
            Return getCampo("Firma_Intermediario").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Firma_Intermediario").AsBoolean = value
        End Set
    End Property

    Public Property EmailContatto As String
        Get
            Return getCampo("Email_Contatto").AsString
        End Get
        Set(value As String)
            getCampo("Email_Contatto").AsString = value
        End Set
    End Property

    Public Property DataImpegnoInvioTelematico As Date
        Get
            Return getCampo("Data_Impegno_Invio_Telematico").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data_Impegno_Invio_Telematico").AsDateTime = value
        End Set
    End Property

    Public Property InvioAvvisoTelematico As Boolean
        Get
            Return getCampo("Invio_Avviso_Telematico").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Invio_Avviso_Telematico").AsBoolean = value
        End Set
    End Property

    Public Property RicezioneAvvisoTelematico As Boolean
        Get
            Return getCampo("Ricezione_Avviso_Telematico").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Ricezione_Avviso_Telematico").AsBoolean = value
        End Set
    End Property

    Public Property AbilitazioneM10M11 As Boolean
        Get
            Return getCampo("Abilitazione_M10_M11").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Abilitazione_M10_M11").AsBoolean = value
        End Set
    End Property

    Public Property IncludiCFEntedichiarante As Boolean
        Get
            Return getCampo("Includi_CF_Ente_Dichiarante").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Includi_CF_Ente_Dichiarante").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' The intermediary's fiscal code is required and must be a valid fiscal code or VAT number.
    ''' </summary>
    Public Overrides Function VerificaElemento(vSender As Object) As Boolean
        Dim lCF As String = Intermediario_CF
        ' The empty-code check comes first so the message can name what is missing, rather than
        ' reporting an empty code as incorrect.
        If lCF = "" Then
            MSMsgBox("Indicare il codice fiscale dell'intermediario", , MsgBoxStyle.Exclamation)
            Return False
        End If
        ' A code passes in two cases: it is 16 characters long and ValidazioneCodiceFiscale
        ' accepts it, or it is 11 characters long and numeric. For example, an 11-digit string
        ' passes without further checks, while a 15-character code fails both tests and is shown
        ' in the message.
        If Not (lCF.Length = 16 AndAlso ValidazioneCodiceFiscale(lCF)) AndAlso Not (lCF.Length = 11 AndAlso IsNumeric(lCF)) Then
            MSMsgBox("Il codice fiscale dell'intermediario non è corretto: " & lCF, , MsgBoxStyle.Exclamation)
            Return False
        End If
        ' The base checks run only after both intermediary checks pass. An early False skips them.
        Return MyBase.VerificaElemento(vSender)
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return "Intermediario " & Intermediario_CF
    End Function
End Class
