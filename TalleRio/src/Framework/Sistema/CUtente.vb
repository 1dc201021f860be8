''' <summary>
''' A user of the program (table Utenti). The password is stored encrypted with the user's
''' MasterGuid as the key (mMSPatch.TipologieFornitori.vb:253-283); Password reads and writes it in clear.
''' The rights (eDirittiUtente) are kept in the Diritti column as a list of names separated
''' by ";", and a user also holds the rights of its group (CGruppoUtente).
''' </summary>
Public Class CUtente
    Inherits CPerElement

    ''' <summary>Days a password stays valid after it was changed.</summary>
    Public Const cGiorniValiditàPassword As Integer = 180

    Private fInInizializzazione As Boolean

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "Utenti"
        Me.DescrizioneTabella = "Utenti"
        Me.NomeSingolo = "Utente"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        Me.ElencoCampi.CreaEAggiungiCampo("Username_", PerFieldType.ftString, MainDB.MaxStringLength, False, False, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Password_", PerFieldType.ftString, -1, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Password_Precedente", PerFieldType.ftString, -1, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Anagrafica", 0, True)
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Gruppo_Utente", PerFieldType.ftInteger, GetType(CGruppoUtente), "Gruppo", 0, True)
        Me.ElencoCampi.CreaEAggiungiCampo("Data_Attivazione", PerFieldType.ftDateTime, 0, False, True, "null")
        Me.ElencoCampi.CreaEAggiungiCampo("Data_Disattivazione", PerFieldType.ftDateTime, 0, False, True, "null")
        Me.ElencoCampi.CreaEAggiungiCampo("Data_Cambio_Password", PerFieldType.ftDateTime, 0, False, True, "null")
        Me.ElencoCampi.CreaEAggiungiCampo("Sviluppatore", PerFieldType.ftStrBool, 1, False, True, "N")
        Me.ElencoCampi.CreaEAggiungiCampo("Diritti", PerFieldType.ftString, -1, False, True, "")
    End Sub

    Public Property Username As String
        Get
            Return Me.getCampo("Username_").AsString
        End Get
        Set(value As String)
            Me.getCampo("Username_").AsString = value
        End Set
    End Property

    ''' <summary>The password in clear. Setting it keeps the previous one and the date of the change.</summary>
    Public Property Password As String
        Get
            Dim vCifrata As String = Me.getCampo("Password_").AsString
            If vCifrata = "" Then Return ""
            Return TripleDES_DecryptData(vCifrata, Me.MasterGuid)
        End Get
        Set(value As String)
            ' The key is the MasterGuid, so a new user gets it now rather than at the first save.
            If Me.MasterGuid = "" Then Me.MasterGuid = Guid.NewGuid.ToString
            Dim vPrecedente As String = Me.getCampo("Password_").AsString
            Me.getCampo("Password_").AsString = TripleDES_EncryptData(value, Me.MasterGuid)
            If vPrecedente <> Me.getCampo("Password_").AsString Then
                Me.PasswordPrecedente = vPrecedente
                Me.DataCambioPassword = Today
            End If
        End Set
    End Property

    ''' <summary>The previous password, as stored (encrypted).</summary>
    Public Property PasswordPrecedente As String
        Get
            Return Me.getCampo("Password_Precedente").AsString
        End Get
        Set(value As String)
            Me.getCampo("Password_Precedente").AsString = value
        End Set
    End Property

    Public Property DataAttivazione As Date
        Get
            Return Me.getCampo("Data_Attivazione").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Attivazione").AsDateTime = value
        End Set
    End Property

    Public Property DataDisattivazione As Date
        Get
            Return Me.getCampo("Data_Disattivazione").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Disattivazione").AsDateTime = value
        End Set
    End Property

    Public Property DataCambioPassword As Date
        Get
            Return Me.getCampo("Data_Cambio_Password").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Cambio_Password").AsDateTime = value
        End Set
    End Property

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return CType(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            CType(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkGruppo As CGruppoUtente
        Get
            Return CType(Me.getCampo("Id_Gruppo_Utente"), CPerLinkField).LinkedElement
        End Get
        Set(value As CGruppoUtente)
            CType(Me.getCampo("Id_Gruppo_Utente"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>Set while the program initializes its own data (CMSInstaller.CompletaInstallazione.vb:68-77): every right is granted.</summary>
    Public Property InInizializzazione As Boolean
        Get
            Return fInInizializzazione
        End Get
        Set(value As Boolean)
            fInInizializzazione = value
        End Set
    End Property

    Public ReadOnly Property IsAdmin As Boolean
        Get
            If String.Compare(Me.Username, "Admin", True) = 0 Then Return True
            Dim vGruppo As CGruppoUtente = Me.LinkGruppo
            Return vGruppo IsNot Nothing AndAlso vGruppo.Id <> 0 AndAlso vGruppo.Amministratori
        End Get
    End Property

    Public ReadOnly Property IsDeveloper As Boolean
        Get
            Return Me.getCampo("Sviluppatore").AsBoolean
        End Get
    End Property

    ''' <summary>A user is active from its activation date until its deactivation date.</summary>
    Public Function IsAttivo(Optional pData As Date = Nothing) As Boolean
        If pData = Nothing Then pData = Today
        If Me.DataDisattivazione <> Date.MinValue AndAlso Me.DataDisattivazione.Date <= pData.Date Then Return False
        Return True
    End Function

    Public Function GetUsernameNonVuoto() As String
        If Me.Username <> "" Then Return Me.Username
        Return Environment.UserName
    End Function

    Public Function GetDataScadenzaPassword() As Date
        If Me.DataCambioPassword = Date.MinValue Then Return Me.DataAttivazione.Date.AddDays(cGiorniValiditàPassword)
        Return Me.DataCambioPassword.Date.AddDays(cGiorniValiditàPassword)
    End Function

    ''' <summary>The notice shown at start-up when the password has expired.</summary>
    Public Function CreaNotificaScadenzaPassord() As CNotifica
        Dim vNotifica As New CNotifica
        vNotifica.SysDescrizioneBreve = "Password scaduta"
        vNotifica.SysDescrizioneLunga = "La password dell'utente " & Me.GetUsernameNonVuoto() & " è scaduta il " &
                                        Me.GetDataScadenzaPassword().ToShortDateString() & ": cambiarla dalla scheda dell'utente."
        Return vNotifica
    End Function

#Region "Diritti"

    Private Function ListaDiritti() As List(Of String)
        Return Me.getCampo("Diritti").AsString.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries).ToList()
    End Function

    ''' <summary>Grants (pAttivo True) or revokes a right of this user.</summary>
    Public Sub AggiornaDiritto(pDiritto As eDirittiUtente, pAttivo As Boolean)
        Dim vLista As List(Of String) = ListaDiritti()
        Dim vNome As String = pDiritto.ToString()
        If pAttivo AndAlso Not vLista.Contains(vNome) Then
            vLista.Add(vNome)
        ElseIf Not pAttivo AndAlso vLista.Contains(vNome) Then
            vLista.Remove(vNome)
        Else
            Exit Sub
        End If
        Me.getCampo("Diritti").AsString = String.Join(";", vLista)
    End Sub

    ''' <summary>True when the user, or its group, holds the right. Administrators hold every right.</summary>
    Public Function IsDirittoAttivo(pDiritto As eDirittiUtente) As Boolean
        If fInInizializzazione OrElse Me.IsAdmin Then Return True
        If ListaDiritti().Contains(pDiritto.ToString()) Then Return True
        Dim vGruppo As CGruppoUtente = Me.LinkGruppo
        Return vGruppo IsNot Nothing AndAlso vGruppo.Id <> 0 AndAlso vGruppo.IsDirittoAttivo(pDiritto)
    End Function

    ''' <summary>Gives a new user its starting rights: all of them when pTutti is True.</summary>
    Public Sub InizializzaPermessi(pTutti As Boolean)
        For Each vDiritto As eDirittiUtente In [Enum].GetValues(GetType(eDirittiUtente))
            Me.AggiornaDiritto(vDiritto, pTutti)
        Next
    End Sub

    ''' <summary>
    ''' True when the user may manage users and groups. With pSoloSeStesso the user only opens
    ''' its own record, which is always allowed. Without user management every user may.
    ''' </summary>
    Public Function PuòGestireUtenti(pMostraMessaggio As Boolean, pSoloSeStesso As Boolean) As Boolean
        If Not MainController.AttivaGestioneUtenti Then Return True
        If pSoloSeStesso Then Return True
        If Me.IsDirittoAttivo(eDirittiUtente.Gestione_Utenti) Then Return True
        If pMostraMessaggio Then
            MSMsgBox("L'utente corrente (" & Me.GetUsernameNonVuoto() & ") non ha il diritto di gestire utenti / gruppi.", Nothing, MsgBoxStyle.Exclamation)
        End If
        Return False
    End Function

#End Region

    ''' <summary>
    ''' Loads into this instance the user with the given username. With
    ''' pSoloAttivo, a deactivated user is not loaded. Returns True when found.
    ''' </summary>
    Public Function CaricaDalloUsername(pUsername As String, pSoloAttivo As Boolean) As Boolean
        If pUsername Is Nothing OrElse pUsername.Trim = "" Then Return False
        Dim vTrovato As CUtente = Me.GestoreDb.CaricaOggettoDaCampoTesto(GetType(CUtente), "Username_", pUsername.Trim)
        If vTrovato Is Nothing Then Return False
        If pSoloAttivo AndAlso Not vTrovato.IsAttivo() Then Return False
        Me.SetId(vTrovato.Id)
        Return Me.Carica(TipoCaricamentoFigli.Delegato, Nothing, Nothing, True) = SqlRisultato.srOk
    End Function

    ''' <summary>True when pPassword is this user's password.</summary>
    Public Function VerificaPassword(pPassword As String) As Boolean
        Return String.Equals(Me.Password, If(pPassword, ""), StringComparison.Ordinal)
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Me.Username
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Return Me.Username
    End Function

End Class
