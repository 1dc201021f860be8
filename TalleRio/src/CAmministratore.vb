''' <summary>
''' Keeps the master data of a condominium administrator: a link to a licence (CAnagraficaStudio), a
''' link to a personal record (CAnagrafica), professional numbers, a text signature and three
''' signature image paths. The constructor declares the persistent fields. DoCreaCampiNonPersistenti
''' and DoAssegnaEventiACampi add a calculated code-and-name field and attach
''' CalcolaCodiceRagioneSociale to it. DoLoadDetails registers the email accounts as a detail, which
''' GetAccountEmail loads when it is read. Licence credentials and the ADE login data live as
''' key/value text inside SysUtils, and the password and PIN are encrypted with the record's
''' MasterGuid.
''' </summary>
Public Class CAmministratore
    Inherits CPerElement


    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "AnagraficaAmministratori"
        Me.DescrizioneTabella = "Anagrafica degli amministratori di condominio"
        Me.NomeSingolo = "Anagrafica Amministratore"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        Me.VersioneUltimaModificaStruttura = New Version(2, 24)
        ' The two linker fields back LinkLicenza and LinkAnagrafica, which read and write the
        ' linked element through a CPerLinkField cast.
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Licenza", PerFieldType.ftInteger, GetType(CAnagraficaStudio))
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica))
        ' Numero_ANACI is capped at 10 characters, while the other text fields take
        ' MainDB.MaxStringLength.
        Me.ElencoCampi.CreaEAggiungiCampo("Numero_ANACI", PerFieldType.ftString, 10, False, True)
        Me.ElencoCampi.CreaEAggiungiCampo("Numero_SINTEG", PerFieldType.ftString, MainDB.MaxStringLength, False, True)
        Me.ElencoCampi.CreaEAggiungiCampo("Sigla_Fattura_Studio", PerFieldType.ftString, MainDB.MaxStringLength, False, True)
        Me.ElencoCampi.CreaEAggiungiCampo("Firma_Testo", PerFieldType.ftString, MainDB.MaxStringLength, False, False)
        ' Each of the three path fields has its own read-only property, and GetImmagineFirma
        ' chooses among them by size.
        Me.ElencoCampi.CreaEAggiungiCampo("Percorso_Firma_Grafica", PerFieldType.ftPath, MainDB.MaxStringLength, False, True)
        Me.ElencoCampi.CreaEAggiungiCampo("Percorso_Firma_Grafica_Piccola", PerFieldType.ftPath, MainDB.MaxStringLength, False, True)
        Me.ElencoCampi.CreaEAggiungiCampo("Percorso_Firma_Grafica_Molto_Piccola", PerFieldType.ftPath, MainDB.MaxStringLength, False, True)
    End Sub

    Public Overrides Function GetParserGeCoOnline() As eGecoonline_TipoDatoParser
        Return eGecoonline_TipoDatoParser.Amministratore
    End Function

    Public Function GetCodiceLicenza() As String
        Dim ret As String

        ' A Licenza_Codice value stored in SysUtils takes precedence over the licence's
        ' CodiceCliente. ret starts as Nothing, which VB compares equal to "", so an empty
        ' SysUtils or an empty key also falls back to the linked licence.
        If Me.SysUtils <> "" Then
            ret = TestoValore_GetValore(Me.SysUtils, "Licenza_Codice")
        End If
        If ret = "" Then
            ret = Me.LinkLicenza.CodiceCliente
        End If

        Return ret
    End Function

    Public Function GetPasswordLicenza() As String
        Dim ret As String

        ' This follows the same precedence as GetCodiceLicenza, with Licenza_Password falling back
        ' to the licence's CodiceControlloOnline.
        If Me.SysUtils <> "" Then
            ret = TestoValore_GetValore(Me.SysUtils, "Licenza_Password")
        End If
        If ret = "" Then
            ret = Me.LinkLicenza.CodiceControlloOnline
        End If

        Return ret
    End Function

    Public Overrides Sub DoCreaCampiNonPersistenti(ByVal vSender As Object)
        MyBase.DoCreaCampiNonPersistenti(vSender)
        With Me.ElencoCampiNonPersistenti
            .CreaEAggiungiCampoNonPersistente("Calc_CodiceRagioneSociale")
        End With
    End Sub

    Public Overrides Sub DoAssegnaEventiACampi(ByVal vSender As Object)
        MyBase.DoAssegnaEventiACampi(vSender)
        ' The field is looked up by name, so this has to run after DoCreaCampiNonPersistenti has
        ' created Calc_CodiceRagioneSociale.
        Me.ElencoCampiNonPersistenti.getCampo("Calc_CodiceRagioneSociale").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf CalcolaCodiceRagioneSociale)
    End Sub

    ''' <summary>
    ''' The result goes back through the ByRef Sender. It is the anagrafica code and the name joined
    ''' with " - ", and a placeholder text stands in when the name is empty.
    ''' </summary>
    Public Sub CalcolaCodiceRagioneSociale(ByRef Sender As Object)
        Dim vRagSoc As String

        vRagSoc = Me.LinkAnagrafica.RagioneSociale
        If vRagSoc = "" Then
            vRagSoc = "(amministratore senza nominativo associato)"
        End If
        Sender = Txt_ConcatenaStringa(Me.LinkAnagrafica.Codice, vRagSoc, " - ")
    End Sub

    ''' <summary>
    ''' Restituisce l'account email primario per lo studio, ottenuto nell'ordine da
    ''' * account PEC
    ''' * account non PEC
    ''' </summary>
    Public Function GetAccountEmailPredefinito(pIncludiPEC As Boolean, pIncludiNonPEC As Boolean) As CEmail_Account
        ' With PEC requested, the first account whose Is_PEC is "S" wins.
        If pIncludiPEC Then
            Dim vEmailPEC = New CPerCollection(GetType(CEmail_Account))
            vEmailPEC.AggiungiSottoCollezione(AccountEmail.TrovaDalValoreDelCampo("Is_PEC", "S"))
            If vEmailPEC.Count > 0 Then
                Return vEmailPEC(0)
            End If
        End If
        ' With both kinds allowed and no PEC account found, the first account of any kind is
        ' returned, and Nothing when the collection is empty. The non-PEC search below is then
        ' never reached.
        If pIncludiPEC AndAlso
            pIncludiNonPEC Then
            If AccountEmail.Count > 0 Then
                Return AccountEmail(0)
            Else
                Return Nothing
            End If
        End If
        ' Only the non-PEC flag reaches this search, which returns the first account with Is_PEC
        ' "N". Both flags False gives Nothing.
        If pIncludiNonPEC Then
            Dim vEmailNonPEC = New CPerCollection(GetType(CEmail_Account))
            vEmailNonPEC.AggiungiSottoCollezione(AccountEmail.TrovaDalValoreDelCampo("Is_PEC", "N"))
            If vEmailNonPEC.Count > 0 Then
                Return vEmailNonPEC(0)
            End If
        End If
        Return Nothing
    End Function

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vCollDettagli As CPerCollDetails
        Dim vListaJoins As CPerListaJoins
        MyBase.DoLoadDetails(vSender)

        vCollDettagli = DirectCast(vSender, CPerCollDetails)

        vListaJoins = New CPerListaJoins
        ' The accounts are joined to this record through their Id_Amministratore matching this
        ' record's Id.
        vListaJoins.Add(New CPerJoin("Id_Amministratore", Me.getCampo("Id")))
        vCollDettagli.AggiungiDettagli(0, 0, GetType(CEmail_Account), vListaJoins, "Account email").IgnoraInPassaggioConsegne = True
    End Sub

    Private mAccountEmail As CPerDetails
    Public Function GetAccountEmail() As CPerDetails
        ' Every read of AccountEmail calls Carica again with the same backing field, and that
        ' field is returned.
        Me.ElencoDettagli.Carica(mAccountEmail, GetType(CEmail_Account))
        Return mAccountEmail
    End Function

    Public ReadOnly Property AccountEmail As CPerDetails
        Get
            Return Me.GetAccountEmail
        End Get
    End Property

    Public Function DatiCompletiPerF24(Optional vConMessaggio As Boolean = False) As Boolean
        Dim Ret As Boolean = True
        ' Only the first address of the linked anagrafica is checked. The tests run in the order
        ' Comune, Provincia, Via and stop at the first missing one, so at most one message is
        ' shown.
        Dim vInd As CIndirizzo = Me.LinkAnagrafica.Indirizzi(0)
        If vInd.Comune = "" Then
            If vConMessaggio Then
                MSMsgBox("Attenzione! E' necessario specificare il Comune nell'indirizzo dell' Amministratore.",
                         Me, vbCritical)
            End If
            Ret = False
        ElseIf vInd.Provincia = "" Then
            If vConMessaggio Then
                MSMsgBox("Attenzione! E' necessario specificare la Provincia nell'indirizzo dell' Amministratore.",
                         Me, vbCritical)
            End If
            Ret = False
        ElseIf vInd.Indirizzo = "" Then
            If vConMessaggio Then
                MSMsgBox("Attenzione! E' necessario specificare la Via nell'indirizzo dell' Amministratore.",
                         Me, vbCritical)
            End If
            Ret = False
        End If

        Return Ret
    End Function

    ''' <summary>
    ''' This fills demo values on this record. It builds and persists a new anagrafica and links it,
    ''' but does not persist the administrator itself. The result is always True.
    ''' </summary>
    Public Function InizializzaPerLaDemo() As Boolean
        With Me
            .NumeroANACI = ""
            .NumeroSINTEG = ""
            .FirmaTesto = "Firma dell'Amministratore DEMO"
            Dim vAnag As CAnagrafica
            vAnag = New CAnagrafica
            ' An empty name is replaced by the name of the installed studio's anagrafica.
            If vAnag.RagioneSociale = "" Then vAnag.RagioneSociale = MainInstaller.AnagraficaStudio.RagioneSociale
            Dim vIndStudio As CIndirizzo
            Dim vIndAmm As CIndirizzo
            ' The studio's first valid address is the source for all three of the new anagrafica's
            ' addresses, at positions 0, 1 and 2.
            vIndStudio = MainInstaller.AnagraficaStudio.Indirizzi.Validi(True)(0)
            vIndAmm = vAnag.Indirizzi(0)
            vIndStudio.Clona(False, vIndAmm)
            vIndAmm = vAnag.Indirizzi(1)
            vIndStudio.Clona(False, vIndAmm)
            vIndAmm = vAnag.Indirizzi(2)
            vIndStudio.Clona(False, vIndAmm)
            ' The anagrafica is persisted before it is assigned to the link field.
            vAnag.Persisti()
            .LinkAnagrafica = vAnag
        End With
        Return True
    End Function


    Public ReadOnly Property PercorsoImmagineFirma() As String
        Get
            Return Me.getCampo("Percorso_Firma_Grafica").AsString
        End Get
    End Property
    Public ReadOnly Property PercorsoImmagineFirmaPiccola() As String
        Get
            Return Me.getCampo("Percorso_Firma_Grafica_Piccola").AsString
        End Get
    End Property
    Public ReadOnly Property PercorsoImmagineFirmaMoltoPiccola() As String
        Get
            Return Me.getCampo("Percorso_Firma_Grafica_Molto_Piccola").AsString
        End Get
    End Property

    ''' <summary>
    ''' Grande is the default. An enum value outside the three sizes returns Nothing instead of an
    ''' image.
    ''' </summary>
    Public Function GetImmagineFirma(Optional pTipoFirma As eDimensioneFirmaAmministratore = eDimensioneFirmaAmministratore.Grande) As Drawing.Image
        Select Case pTipoFirma
            Case eDimensioneFirmaAmministratore.MoltoPiccola
                Return GetImmagineDaCondivise(Me.PercorsoImmagineFirmaMoltoPiccola)
            Case eDimensioneFirmaAmministratore.Piccola
                Return GetImmagineDaCondivise(Me.PercorsoImmagineFirmaPiccola)
            Case eDimensioneFirmaAmministratore.Grande
                Return GetImmagineDaCondivise(Me.PercorsoImmagineFirma)
            Case Else
                Return Nothing
        End Select
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' The long form puts the licence's client code before the short description, e.g. "C001 -
        ' Rossi".
        Return Me.LinkLicenza.CodiceCliente & " - " & Me.CreaDescrizioneBreve
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Me.LinkAnagrafica.RagioneSociale
    End Function

    Public Property LinkLicenza As CAnagraficaStudio
        Get
            Return DirectCast(Me.getCampo("Id_Licenza"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagraficaStudio)
            DirectCast(Me.getCampo("Id_Licenza"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property SiglaFatturaStudio As String
        Get
            Return Me.getCampo("Sigla_Fattura_Studio").AsString
        End Get
        Set(value As String)
            Me.getCampo("Sigla_Fattura_Studio").AsString = value
        End Set
    End Property

    Public Property FirmaTesto As String
        Get
            Return Me.getCampo("Firma_Testo").AsString
        End Get
        Set(value As String)
            Me.getCampo("Firma_Testo").AsString = value
        End Set
    End Property

    Public Property NumeroANACI As String
        Get
            Return Me.getCampo("Numero_ANACI").AsString
        End Get
        Set(value As String)
            Me.getCampo("Numero_ANACI").AsString = value
        End Set
    End Property

    Public Property NumeroSINTEG As String
        Get
            Return Me.getCampo("Numero_SINTEG").AsString
        End Get
        Set(value As String)
            Me.getCampo("Numero_SINTEG").AsString = value
        End Set
    End Property

    Public Function GetADE_Utente() As String
        ' The ADE values share the SysUtils text with the licence keys, and each setter replaces
        ' the whole SysUtils string with the updated copy.
        Return TestoValore_GetValore(Me.SysUtils, "ADE_Utente")
    End Function

    Public Sub SetADE_Utente(pValore As String)
        Me.SysUtils = TestoValore_SetValore(Me.SysUtils, "ADE_Utente", pValore)
    End Sub

    Public Function GetADE_TipoUtenza() As GecoWebScraping.Classi.TipologiaUtenza_Enum
        ' The stored value is converted implicitly to TipologiaUtenza_Enum on return.
        Return TestoValore_GetValore(Me.SysUtils, "ADE_TipoUtenza", , 10)
    End Function

    Public Sub SetADE_TipoUtenza(pValore As GecoWebScraping.Classi.TipologiaUtenza_Enum)
        Me.SysUtils = TestoValore_SetValore(Me.SysUtils, "ADE_TipoUtenza", pValore)
    End Sub

    Public Function GetADE_Password() As String
        ' The stored text is TripleDES ciphertext keyed by MasterGuid, so values saved under one
        ' MasterGuid only decrypt with that same MasterGuid.
        Return TripleDES_DecryptData(TestoValore_GetValore(Me.SysUtils, "ADE_Password"), Me.MasterGuid)
    End Function

    Public Sub SetADE_Password(pValore As String)
        ' The plain password never enters SysUtils. It is encrypted first and then stored under
        ' ADE_Password.
        Me.SysUtils = TestoValore_SetValore(Me.SysUtils, "ADE_Password", TripleDES_EncryptData(pValore, Me.MasterGuid))
    End Sub

    Public Function GetADE_PIN() As String
        Return TripleDES_DecryptData(TestoValore_GetValore(Me.SysUtils, "ADE_PIN"), Me.MasterGuid)
    End Function

    Public Sub SetADE_PIN(pValore As String)
        ' The PIN is stored the same way as the password, encrypted with MasterGuid under its own
        ' ADE_PIN key.
        Me.SysUtils = TestoValore_SetValore(Me.SysUtils, "ADE_PIN", TripleDES_EncryptData(pValore, Me.MasterGuid))
    End Sub

    Public Function GetADE_AccediConSPID() As Boolean
        ' SPID access is kept as a Boolean under the ADE_SPID key, with False passed as the last
        ' argument of the read.
        Return TestoValore_GetValore(Me.SysUtils, "ADE_SPID", , False)
    End Function

    Public Sub SetADE_AccediConSPID(pValore As Boolean)
        Me.SysUtils = TestoValore_SetValore(Me.SysUtils, "ADE_SPID", pValore)
    End Sub
End Class
