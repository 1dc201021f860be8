''' <summary>
''' Un account di posta elettronica (ordinaria o PEC) di un amministratore, con cui il programma invia
''' le email (tabella EmailAccount).
''' </summary>
Public Class CEmail_Account
    Inherits CPerElement

    ''' <summary>
    ''' Sets up the table metadata and three fields: the owning administrator, the sender address
    ''' and the PEC flag.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeTabella = "EmailAccount"
        DescrizioneTabella = "Account email degli amministratori"
        NomeSingolo = "Account email"
        NomeSequence = "Seq" & NomeTabella

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Amministratore", PerFieldType.ftInteger, GetType(CAmministratore), "Amministratore", 0, False, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampo("Indirizzo_Mittente", PerFieldType.ftString, 250, False, False, "", Nothing, "", Nothing, "").CampoDescrittivo = True
        ' Is_PEC is a one-character string flag (ftStrBool) that defaults to "N", so a new account
        ' counts as ordinary email.
        ElencoCampi.CreaEAggiungiCampo("Is_PEC", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
    End Sub

    Public Property IndirizzoMittente As String
        Get
            Return getCampo("Indirizzo_Mittente").AsString
        End Get
        Set(value As String)
            getCampo("Indirizzo_Mittente").AsString = value
        End Set
    End Property

    Public Property IsPEC As Boolean
        Get
            Return getCampo("Is_PEC").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Is_PEC").AsBoolean = value
        End Set
    End Property

    Public Property LinkAmministratore As CAmministratore
        Get
            Return DirectCast(getCampo("Id_Amministratore"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAmministratore)
            DirectCast(getCampo("Id_Amministratore"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the stored fields and ignores vFromEditor; a PEC account with sender address X shows as
    ''' "X (PEC)".
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vRet As String = IndirizzoMittente
        If IsPEC Then vRet &= " (PEC)"
        Return vRet
    End Function

    ''' <summary>
    ''' L'indirizzo del mittente è obbligatorio e deve essere un'email ben formata.
    ''' </summary>
    Public Overrides Function VerificaElemento(vSender As Object) As Boolean
        ' Checks the value now in the editor control, not the stored field. On failure it shows a
        ' critical message and returns False, so the base checks never run.
        If Not RECAPITO_IsEmailValida(CStr(getCampo("Indirizzo_Mittente").GetControlValueValido)) Then
            MSMsgBox("Attenzione! L'indirizzo email del mittente non è valido.", Me, vbCritical)
            Return False
        End If
        ' The base checks run only after the sender address has passed.
        Return MyBase.VerificaElemento(vSender)
    End Function

End Class
