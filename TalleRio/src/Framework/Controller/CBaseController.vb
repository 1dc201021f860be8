Imports System.IO
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Net.NetworkInformation

''' <summary>
''' The controller of the program (reached as MainController): the main form, the current user
''' and the login, the XML ini and log files next to the program (MSInfoXMLIni.xml,
''' MSInfoXMLLog.xml), and the link between the data and the interface. CreaForm opens a
''' collection in a list or picker and an element in its editor; the forms it opens, and the
''' lists and combos it fills, are recorded as CInterfaceMap so that TrovaCaller and the other
''' Trova* functions give back the object behind a form, an item or a control, and
''' RefreshControls redraws whatever shows an object.
''' </summary>
Public Class CBaseController

    Private fMainForm As Object
    Private fUtenteCorrente As CUtente
    Private fParametriProgramma As CPerCollection
    Private fParametriLocali As CPerCollection
    Private fXMLIniFile As XmlDocument
    Private fXMLLogFile As String
    Private ReadOnly fMappe As New List(Of CInterfaceMap)
    Private ReadOnly fLockLog As New Object

    Public Sub New()
    End Sub

#Region "Impostazioni"

    ''' <summary>The program's main window (frmMain).</summary>
    Public Property MainForm As Object
        Get
            Return fMainForm
        End Get
        Set(value As Object)
            fMainForm = value
        End Set
    End Property

    ''' <summary>With user management on, LogIn requires a user and its password.</summary>
    Public Property AttivaGestioneUtenti As Boolean

    ''' <summary>Set at start-up once the licence checks are to be applied (frmMain.Avvio.vb:424).</summary>
    Public Property AttivaControlloLicenze As Boolean

    ''' <summary>The type of the splash and login form that LogIn shows when it has no credentials.</summary>
    Public Property SplashForm As Type = GetType(frmSplashELogIn)

    ''' <summary>The message of the last operation that failed (a refused login, for instance).</summary>
    Public Property UltimoMessaggio As String = ""

    ''' <summary>The DialogResult of the last modal form opened by CreaForm.</summary>
    Public Property LastModalResult As DialogResult = DialogResult.None

    Public Property IsWin11 As Boolean

    ''' <summary>Set when the program must behave as on a 32-bit system (CMSInstaller.vb:266).</summary>
    Public Property ForzaCome32Bit As Boolean

    ''' <summary>True while a debugger is attached to the program.</summary>
    Public Function IsDebugging() As Boolean
        Return Debugger.IsAttached
    End Function

    ''' <summary>
    ''' True on the developers' workstation: the one whose name the XML ini records in the
    ''' attribute PC_Sviluppo of its SoldeRia node.
    ''' </summary>
    Public Function IsPCDorrezo() As Boolean
        Dim vNome As String = LeggiAttributoIni("PC_Sviluppo")
        Return vNome <> "" AndAlso String.Compare(vNome, GetComputerName(), True) = 0
    End Function

    ''' <summary>True when debugging on the developers' workstation.</summary>
    Public Function IsDebuggingDorrezo() As Boolean
        Return IsDebugging() AndAlso IsPCDorrezo()
    End Function

    ''' <summary>True on the producer's workstation (the same PC_Sviluppo setting).</summary>
    Public Function IsPC_TMAX() As Boolean
        Return IsPCDorrezo()
    End Function

    Public Function GetComputerName() As String
        Return Environment.MachineName
    End Function

    ''' <summary>True on a 32-bit system, or when ForzaCome32Bit is set.</summary>
    Public Function IsSystem32Bit() As Boolean
        Return ForzaCome32Bit OrElse Not Environment.Is64BitOperatingSystem
    End Function

    ''' <summary>
    ''' A key that identifies this machine: a hash of the computer name and of the first
    ''' physical network address.
    ''' </summary>
    Public Function ChiaveUnivocaMacchina() As String
        Dim vTesto As String = Environment.MachineName.ToUpperInvariant()
        Try
            For Each vScheda As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                If vScheda.NetworkInterfaceType <> NetworkInterfaceType.Loopback Then
                    Dim vMac As String = vScheda.GetPhysicalAddress().ToString()
                    If vMac <> "" Then
                        vTesto &= "|" & vMac
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            ' Without network information the key rests on the computer name alone.
        End Try
        Using vSha As SHA256 = SHA256.Create()
            Dim vHash As Byte() = vSha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(vTesto))
            Return BitConverter.ToString(vHash, 0, 16).Replace("-", "")
        End Using
    End Function

#End Region

#Region "Utente e login"

    ''' <summary>The user logged in; an empty user before the login.</summary>
    Public ReadOnly Property LinkUtenteCorrente As CUtente
        Get
            If fUtenteCorrente Is Nothing Then fUtenteCorrente = New CUtente
            Return fUtenteCorrente
        End Get
    End Property

    Public Sub SetUtenteCorrente(pUtente As CUtente)
        fUtenteCorrente = pUtente
    End Sub

    ''' <summary>
    ''' Logs the user in. Without user management every login is accepted. Given a username,
    ''' the user must exist, be active and have that password: otherwise the login is refused
    ''' and UltimoMessaggio says why. With no username, the login form (SplashForm) asks for
    ''' the credentials until they are right or the user gives up.
    ''' </summary>
    Public Function LogIn(pLogin As String, pPassword As String) As Boolean
        UltimoMessaggio = ""
        If Not AttivaGestioneUtenti Then Return True

        If If(pLogin, "").Trim <> "" Then
            Return VerificaCredenziali(pLogin, pPassword)
        End If

        If SplashForm Is Nothing Then
            UltimoMessaggio = "Utente non specificato"
            Return False
        End If
        Using vForm As Form = CType(Activator.CreateInstance(SplashForm), Form)
            Return vForm.ShowDialog() = DialogResult.OK
        End Using
    End Function

    ''' <summary>
    ''' Checks the credentials and, when right, makes the user the current one. When wrong,
    ''' sets UltimoMessaggio (here and on the installer) and writes the refusal in the log.
    ''' </summary>
    Public Function VerificaCredenziali(pLogin As String, pPassword As String) As Boolean
        Dim vUtente As New CUtente
        If Not vUtente.CaricaDalloUsername(pLogin, False) Then
            UltimoMessaggio = "Utente """ & pLogin & """ non trovato"
        ElseIf Not vUtente.IsAttivo() Then
            UltimoMessaggio = "L'utente """ & pLogin & """ è disattivato"
        ElseIf Not vUtente.VerificaPassword(pPassword) Then
            UltimoMessaggio = "Password errata per l'utente """ & pLogin & """"
        Else
            SetUtenteCorrente(vUtente)
            UltimoMessaggio = ""
            Return True
        End If
        ScriviLog(TipoLog.Notifica, "Accesso rifiutato", UltimoMessaggio)
        ' The start-up shows the installer's message when the login fails (frmMain.Avvio.vb:515).
        MainInstaller.UltimoMessaggio = UltimoMessaggio
        Return False
    End Function

#End Region

#Region "Parametri"

    ''' <summary>The program parameters (parametri with Gruppo 'Parametri programma'), loaded on first use.</summary>
    Public ReadOnly Property ParametriProgramma As CPerCollection
        Get
            If fParametriProgramma Is Nothing Then
                fParametriProgramma = New CPerCollection(True, Nothing, MainDB)
                fParametriProgramma.CaricaElementi(GetType(CParametroSistema), "Parametri programma", False, TipoCaricamentoFigli.Delegato, MainDB)
                fParametriProgramma.ListaCondizioni.AggiungiFiltro("", "Gruppo", " = ", MainDB.SqlString("Parametri programma"))
                fParametriProgramma.Carica()
            End If
            Return fParametriProgramma
        End Get
    End Property

    ''' <summary>
    ''' The parameters of this workstation (parametri with Gruppo 'Parametri locali' and the
    ''' computer name in Nome_Classe), loaded on first use.
    ''' </summary>
    Public ReadOnly Property ParametriLocali As CPerCollection
        Get
            If fParametriLocali Is Nothing Then
                fParametriLocali = New CPerCollection(True, Nothing, MainDB)
                fParametriLocali.CaricaElementi(GetType(CParametroSistema), "Parametri locali", False, TipoCaricamentoFigli.Delegato, MainDB)
                fParametriLocali.ListaCondizioni.AggiungiFiltro("", "Gruppo", " = ", MainDB.SqlString("Parametri locali"))
                fParametriLocali.ListaCondizioni.AggiungiFiltro("", "Nome_Classe", " = ", MainDB.SqlString(GetComputerName()))
                fParametriLocali.Carica()
            End If
            Return fParametriLocali
        End Get
    End Property

#End Region

#Region "File XML ini e log"

    ''' <summary>The folder of the XML ini and log files (the program's folder).</summary>
    Public Property PathXMLIni As String

    Public Property NomeFileXMLIni As String = "MSInfoXMLIni.xml"

    Public Property NomeFileXMLLog As String = "MSInfoXMLLog.xml"

    Private Function CartellaXML() As String
        If PathXMLIni IsNot Nothing AndAlso PathXMLIni <> "" Then Return PathXMLIni
        Return Application.StartupPath
    End Function

    ''' <summary>
    ''' The XML ini file, read on first use. When it does not exist it is created with its
    ''' root node SoldeRia, where the installer keeps its progress and the connection.
    ''' </summary>
    Public Property XMLIniFile As XmlDocument
        Get
            If fXMLIniFile Is Nothing Then
                Dim vPercorso As String = Path.Combine(CartellaXML(), NomeFileXMLIni)
                Dim vDoc As New XmlDocument
                Try
                    If File.Exists(vPercorso) Then
                        vDoc.Load(vPercorso)
                    Else
                        vDoc.AppendChild(vDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
                        vDoc.AppendChild(vDoc.CreateElement("SoldeRia"))
                        vDoc.Save(vPercorso)
                    End If
                Catch ex As Exception
                    UltimoMessaggio = "Impossibile leggere il file " & vPercorso & ": " & ex.Message
                    Return Nothing
                End Try
                fXMLIniFile = vDoc
            End If
            Return fXMLIniFile
        End Get
        Set(value As XmlDocument)
            fXMLIniFile = value
        End Set
    End Property

    Private Function LeggiAttributoIni(pNome As String) As String
        Try
            Dim vDoc As XmlDocument = XMLIniFile
            If vDoc Is Nothing Then Return ""
            Dim vNodo As XmlElement = TryCast(vDoc.SelectSingleNode("SoldeRia"), XmlElement)
            If vNodo Is Nothing Then Return ""
            Return vNodo.GetAttribute(pNome)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Writes the connection parameters of the database (MainDB when vGestoreDb is Nothing) in
    ''' the XML ini.
    ''' </summary>
    Public Function SalvaParametriNelFileXMLIni(vGestoreDb As CGestoreDB, Optional vNomeNodo As String = "", Optional vSender As Object = Nothing) As Boolean
        If vGestoreDb Is Nothing Then vGestoreDb = MainDB
        Return MainInstaller.SalvaParametriNelFileXMLIni(vGestoreDb)
    End Function

    ''' <summary>The full path of the XML log (Nothing when it cannot be created).</summary>
    Public Property XMLLogFile As String
        Get
            If fXMLLogFile Is Nothing Then fXMLLogFile = getXmlLogFile(False)
            Return fXMLLogFile
        End Get
        Set(value As String)
            fXMLLogFile = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the path of the XML log, creating the file when missing; with pNuovo the log
    ''' is emptied. Nothing when the file cannot be written.
    ''' </summary>
    Public Function getXmlLogFile(pNuovo As Boolean) As String
        Dim vPercorso As String = Path.Combine(CartellaXML(), NomeFileXMLLog)
        Try
            SyncLock fLockLog
                If pNuovo OrElse Not File.Exists(vPercorso) Then
                    Dim vDoc As New XmlDocument
                    vDoc.AppendChild(vDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
                    vDoc.AppendChild(vDoc.CreateElement("Log"))
                    vDoc.Save(vPercorso)
                End If
            End SyncLock
            Return vPercorso
        Catch ex As Exception
            UltimoMessaggio = "Impossibile creare il file di log " & vPercorso & ": " & ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds an entry to the XML log: date and time, kind (an error when not given), user,
    ''' description, error and dump. A log that cannot be written is left as it is.
    ''' </summary>
    Public Sub ScriviLog(Optional pTipoLog As TipoLog = TipoLog.Errore, Optional pDescrizione As String = "", Optional pErrore As String = "", Optional pDumpErrore As String = "", Optional pEx As Exception = Nothing)
        Debug.WriteLine(pTipoLog.ToString & ": " & pDescrizione & " " & pErrore)
        Dim vPercorso As String = XMLLogFile
        If vPercorso Is Nothing Then Exit Sub
        Try
            SyncLock fLockLog
                Dim vDoc As New XmlDocument
                If File.Exists(vPercorso) Then
                    vDoc.Load(vPercorso)
                End If
                If vDoc.DocumentElement Is Nothing Then vDoc.AppendChild(vDoc.CreateElement("Log"))
                Dim vVoce As XmlElement = vDoc.CreateElement("Voce")
                vVoce.SetAttribute("Data", Now.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
                vVoce.SetAttribute("Tipo", pTipoLog.ToString)
                If fUtenteCorrente IsNot Nothing Then vVoce.SetAttribute("Utente", fUtenteCorrente.Username)
                vVoce.SetAttribute("Descrizione", If(pDescrizione, ""))
                vVoce.SetAttribute("Errore", If(pErrore, ""))
                Dim vDump As String = If(pDumpErrore, "")
                If vDump = "" AndAlso pEx IsNot Nothing Then vDump = pEx.ToString
                If vDump <> "" Then vVoce.InnerText = vDump
                vDoc.DocumentElement.AppendChild(vVoce)
                vDoc.Save(vPercorso)
            End SyncLock
        Catch ex As Exception
            Debug.WriteLine("ScriviLog: " & ex.Message)
        End Try
    End Sub

    ''' <summary>The entries of the XML log written from pDal onwards, oldest first.</summary>
    Public Function LeggiLog(pDal As Date) As List(Of XmlElement)
        Dim vRis As New List(Of XmlElement)
        Dim vPercorso As String = XMLLogFile
        If vPercorso Is Nothing OrElse Not File.Exists(vPercorso) Then Return vRis
        Dim vDoc As New XmlDocument
        SyncLock fLockLog
            vDoc.Load(vPercorso)
        End SyncLock
        For Each vVoce As XmlElement In vDoc.SelectNodes("/Log/Voce")
            Dim vData As Date
            If Date.TryParseExact(vVoce.GetAttribute("Data"), "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, vData) AndAlso vData >= pDal Then
                vRis.Add(vVoce)
            End If
        Next
        Return vRis
    End Function

#End Region

#Region "Database"

    ''' <summary>
    ''' True when the database still has a transaction open (one left pending by an operation
    ''' that did not end it). The pending transaction is written in the log.
    ''' </summary>
    Public Function DB_EsistonoTransazioniInSospeso(Optional vSender As Object = Nothing) As Boolean
        If Not MainDB.ConnectionIsOpen Then Return False
        If MainDB.InTransazione Then
            ScriviLog(TipoLog.Errore, "Transazione in sospeso sul database", If(vSender IsNot Nothing, vSender.GetType.Name, ""))
            Return True
        End If
        Return False
    End Function

#End Region

#Region "Maschere"

    ''' <summary>
    ''' Opens the interface of an object and records who opened it.
    ''' - A collection opens in a list. When it is a picker (vScelta, or the collection's
    '''   StatoDiRicerca, or its MultiSelezione asked by a calling form; a multi-selection list
    '''   opened from a menu stays a list) the list is modal and the result is the chosen
    '''   element (Nothing when cancelled) or, with MultiSelezione, True when confirmed with the
    '''   choice left in the collection's Selezionati.
    ''' - An element opens in its editor: the form of the program named after its class
    '''   (CEccezione: frmEccezione) when there is one, otherwise the generic editor built from
    '''   its declaration. The result is the form.
    ''' - A form is shown as it is.
    ''' A list or editor is modal when vModale is True, or when vModale is not given and there
    ''' is no MDI parent; then LastModalResult holds its DialogResult. Otherwise it is shown in
    ''' the MDI parent and the result is the form.
    ''' </summary>
    Public Function CreaForm(vOggetto As Object, Optional vCaller As Object = Nothing, Optional vControlloChiamante As Object = Nothing,
                             Optional vMdiParent As Object = Nothing, Optional p5 As Object = Nothing, Optional vFormChiamante As Object = Nothing,
                             Optional vCallerObject As Object = Nothing, Optional vScelta As Boolean = False, Optional vModale As Object = Nothing,
                             Optional p10 As Boolean = False) As Object
        If vOggetto Is Nothing Then Return Nothing

        Dim vForm As Form
        Dim vPicker As Boolean = False
        Dim vColl As CPerCollection = TryCast(vOggetto, CPerCollection)

        If TypeOf vOggetto Is Form Then
            vForm = CType(vOggetto, Form)
        ElseIf vColl IsNot Nothing Then
            vColl.CaricaSePreparata()
            vPicker = vScelta OrElse vColl.StatoDiRicerca OrElse (vColl.MultiSelezione AndAlso vFormChiamante IsNot Nothing)
            vForm = IstanziaFormDellaClasse(vColl.ClasseElementi, "frmScelta")
            If vForm Is Nothing Then vForm = New frmElencoGenerico
        ElseIf TypeOf vOggetto Is CPerElement Then
            vForm = IstanziaFormDellaClasse(vOggetto.GetType, "frm")
            If vForm Is Nothing Then vForm = New frmEditorGenerico
        Else
            Return Nothing
        End If

        Dim vMappa As New CInterfaceMap(vForm, vOggetto, vForm)
        vMappa.Chiamante = vCaller
        vMappa.ControlloChiamante = vControlloChiamante
        vMappa.FormChiamante = TryCast(vFormChiamante, Form)
        vMappa.OggettoChiamante = vCallerObject
        Registra(vMappa)
        AddHandler vForm.FormClosed, AddressOf MascheraChiusa
        ' The program's own forms: their controls are bound by Tag once their Load has run.
        If Not TypeOf vForm Is frmElencoGenerico AndAlso Not TypeOf vForm Is frmEditorGenerico AndAlso Not TypeOf vOggetto Is Form Then
            AddHandler vForm.Load, AddressOf MascheraCaricata
        End If

        If TypeOf vForm Is frmElencoGenerico Then CType(vForm, frmElencoGenerico).Inizializza(vColl, vPicker)
        If TypeOf vForm Is frmEditorGenerico Then
            If Not CType(vForm, frmEditorGenerico).Inizializza(CType(vOggetto, CPerElement)) Then
                Deregistra(vForm)
                vForm.Dispose()
                LastModalResult = DialogResult.Cancel
                Return Nothing
            End If
        End If

        Dim vParent As Form = TryCast(vMdiParent, Form)
        Dim vMostraModale As Boolean
        If vPicker Then
            vMostraModale = True
        ElseIf vModale IsNot Nothing Then
            vMostraModale = CBool(vModale)
        Else
            vMostraModale = (vParent Is Nothing)
        End If

        If vMostraModale Then
            LastModalResult = DialogResult.None
            Dim vProprietario As Form = vMappa.FormChiamante
            If vProprietario Is Nothing AndAlso vParent IsNot Nothing AndAlso vParent.Visible Then vProprietario = vParent
            If vProprietario IsNot Nothing AndAlso vProprietario.Visible Then
                LastModalResult = vForm.ShowDialog(vProprietario)
            Else
                LastModalResult = vForm.ShowDialog()
            End If
            Dim vRis As Object = vForm
            If vPicker Then
                If vColl.MultiSelezione Then
                    vRis = (LastModalResult = DialogResult.OK)
                ElseIf LastModalResult = DialogResult.OK AndAlso vColl.Selezionati.Count > 0 Then
                    vRis = vColl.Selezionati.Item(0)
                Else
                    vRis = Nothing
                End If
            End If
            Deregistra(vForm)
            vForm.Dispose()
            Return vRis
        End If

        If vParent IsNot Nothing AndAlso vParent.IsMdiContainer Then vForm.MdiParent = vParent
        vForm.Show()
        vForm.BringToFront()
        Return vForm
    End Function

    ''' <summary>
    ''' The forms of the program whose name does not follow the rule of IstanziaFormDellaClasse:
    ''' class name to form name, for an element (first) and for a collection (second).
    ''' </summary>
    Private ReadOnly fFormElementi As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"CMD_Invio", "frmMultidialogo_InviaFlusso"}}
    Private ReadOnly fFormCollezioni As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"CMAV_Testa", "frmMAV_Teste"}, {"CRitenutaDaContabilizzare", "frmRitenuteDaContabilizzare"}}

    ''' <summary>Makes CreaForm open the form pNomeForm for the elements (or the collections, with pPerCollezioni) of a class.</summary>
    Public Sub RegistraForm(pNomeClasse As String, pNomeForm As String, Optional pPerCollezioni As Boolean = False)
        If pPerCollezioni Then
            fFormCollezioni(pNomeClasse) = pNomeForm
        Else
            fFormElementi(pNomeClasse) = pNomeForm
        End If
    End Sub

    ''' <summary>
    ''' The program's own form for a class, when there is one: the one registered for it, or
    ''' pPrefisso plus the class name without its leading C (CEccezione: frmEccezione; for a
    ''' collection of CAnagrafica: frmSceltaAnagrafica).
    ''' </summary>
    Private Function IstanziaFormDellaClasse(pClasse As Type, pPrefisso As String) As Form
        If pClasse Is Nothing Then Return Nothing
        Dim vNome As String = pClasse.Name
        Dim vRegistrati As Dictionary(Of String, String) = If(pPrefisso = "frm", fFormElementi, fFormCollezioni)
        If vRegistrati.ContainsKey(vNome) Then
            vNome = vRegistrati(vNome)
        Else
            If vNome.StartsWith("C") Then vNome = vNome.Substring(1)
            vNome = pPrefisso & vNome
        End If
        Dim vTipo As Type = GetType(CBaseController).Assembly.GetType(GetType(CBaseController).Namespace & "." & vNome, False, True)
        If vTipo Is Nothing OrElse Not GetType(Form).IsAssignableFrom(vTipo) OrElse vTipo.IsAbstract Then Return Nothing
        If vTipo.GetConstructor(Type.EmptyTypes) Is Nothing Then Return Nothing
        Return CType(Activator.CreateInstance(vTipo), Form)
    End Function

    Private Sub MascheraChiusa(sender As Object, e As FormClosedEventArgs)
        Dim vForm As Form = TryCast(sender, Form)
        If vForm Is Nothing OrElse vForm.Modal Then Exit Sub
        Deregistra(vForm)
    End Sub

    ''' <summary>
    ''' Closes the form that shows the object (an element or a collection), with the given
    ''' DialogResult when pRisultato is one.
    ''' </summary>
    Public Sub ChiudiForm(pOggetto As Object, Optional pRisultato As Object = Nothing)
        Dim vForm As Form = TryCast(pOggetto, Form)
        If vForm Is Nothing Then vForm = TrovaMascheraDiUnOggetto(pOggetto)
        If vForm Is Nothing Then Exit Sub
        If pRisultato IsNot Nothing AndAlso IsNumeric(pRisultato) Then
            Dim vCodice As Integer = CInt(pRisultato)
            If [Enum].IsDefined(GetType(DialogResult), vCodice) Then vForm.DialogResult = CType(vCodice, DialogResult)
        End If
        If TypeOf vForm Is frmEditorGenerico Then CType(vForm, frmEditorGenerico).ChiusuraConfermata = True
        vForm.Close()
    End Sub

    ''' <summary>
    ''' Brings back into view the form of an object that opened off-screen or minimized.
    ''' </summary>
    Public Sub FixFormCheNonSiApre(pOggetto As Object)
        Dim vForm As Form = TryCast(pOggetto, Form)
        If vForm Is Nothing Then vForm = TrovaMascheraDiUnOggetto(pOggetto)
        If vForm Is Nothing Then Exit Sub
        If vForm.WindowState = FormWindowState.Minimized Then vForm.WindowState = FormWindowState.Normal
        Dim vSchermo As Rectangle = Screen.FromControl(vForm).WorkingArea
        If Not vSchermo.IntersectsWith(vForm.Bounds) Then vForm.Location = vSchermo.Location
        vForm.Visible = True
        vForm.BringToFront()
    End Sub

    ''' <summary>Opens a text in a plain rich-text editor; returns the text (RTF) confirmed, or the text given when cancelled.</summary>
    Public Function ModificaInEditorDiTesto(pModello As Object, pTitolo As String, pTesto As String) As String
        Using vForm As New frmEditorDiTesto
            vForm.Text = If(pTitolo <> "", pTitolo, If(TypeOf pModello Is CPerElement, CType(pModello, CPerElement).CreaDescrizioneBreve(False), "Testo"))
            vForm.Testo = pTesto
            If vForm.ShowDialog() = DialogResult.OK Then Return vForm.Testo
        End Using
        Return pTesto
    End Function

    ''' <summary>True for the controls that hold other controls (panels, group boxes, tabs...).</summary>
    Public Function IsContainer(pControllo As Object) As Boolean
        Dim vControllo As Control = TryCast(pControllo, Control)
        If vControllo Is Nothing Then Return False
        Return TypeOf vControllo Is ContainerControl OrElse TypeOf vControllo Is Panel OrElse TypeOf vControllo Is GroupBox OrElse
               TypeOf vControllo Is TabControl OrElse TypeOf vControllo Is SplitContainer OrElse vControllo.HasChildren
    End Function

#End Region

#Region "Mappe dell'interfaccia"

    Friend Sub Registra(pMappa As CInterfaceMap)
        fMappe.Add(pMappa)
    End Sub

    ''' <summary>Forgets every link of a form, and those of its controls.</summary>
    Friend Sub Deregistra(pForm As Form)
        For Each vMappa As CInterfaceMap In fMappe
            If vMappa.Maschera Is pForm AndAlso TypeOf vMappa.Oggetto Is CField AndAlso CType(vMappa.Oggetto, CField).Editor Is vMappa.ControlloGestito Then
                CType(vMappa.Oggetto, CField).Editor = Nothing
            End If
        Next
        fMappe.RemoveAll(Function(m) m.Maschera Is pForm OrElse m.ControlloGestito Is pForm)
    End Sub

    ''' <summary>Forgets the links of the items of a list or combo, before it is refilled.</summary>
    Friend Sub DeregistraElementiDi(pControllo As Object)
        fMappe.RemoveAll(Function(m) m.Chiamante Is pControllo AndAlso m.ControlloGestito IsNot pControllo)
    End Sub

    Private Function MappaDi(pControllo As Object) As CInterfaceMap
        If pControllo Is Nothing Then Return Nothing
        For i As Integer = fMappe.Count - 1 To 0 Step -1
            If fMappe(i).ControlloGestito Is pControllo Then Return fMappe(i)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The object behind a piece of interface: the element of a combo or list item, of a grid
    ''' row, or the object shown by a form or a list control. An element given as it is comes
    ''' back as it is.
    ''' </summary>
    Public Function TrovaCaller(pControllo As Object) As Object
        If pControllo Is Nothing Then Return Nothing
        If TypeOf pControllo Is CInterfaceMap Then Return CType(pControllo, CInterfaceMap).Oggetto
        Dim vMappa As CInterfaceMap = MappaDi(pControllo)
        If vMappa IsNot Nothing Then Return vMappa.Oggetto
        If TypeOf pControllo Is ListViewItem Then Return CType(pControllo, ListViewItem).Tag
        If TypeOf pControllo Is DataGridViewRow Then Return CType(pControllo, DataGridViewRow).Tag
        If TypeOf pControllo Is CPerElement OrElse TypeOf pControllo Is CPerCollection Then Return pControllo
        Return Nothing
    End Function

    ''' <summary>The link of a form opened by CreaForm (who opened it, from which control).</summary>
    Public Function TrovaMappaInterfaccia(pForm As Form) As CInterfaceMap
        Return MappaDi(pForm)
    End Function

    ''' <summary>The object on whose behalf the form was opened (CreaForm's caller, or its caller object).</summary>
    Public Function TrovaParentDelChiamante(pForm As Form) As Object
        Dim vMappa As CInterfaceMap = MappaDi(pForm)
        If vMappa Is Nothing Then Return Nothing
        If vMappa.Chiamante IsNot Nothing AndAlso Not TypeOf vMappa.Chiamante Is Form Then Return vMappa.Chiamante
        ' A calling form is no parent object (TrovaFormChiamante gives it).
        If TypeOf vMappa.OggettoChiamante Is Form Then Return Nothing
        Return vMappa.OggettoChiamante
    End Function

    ''' <summary>The form from which the form was opened.</summary>
    Public Function TrovaFormChiamante(pForm As Form) As Form
        Dim vMappa As CInterfaceMap = MappaDi(pForm)
        If vMappa Is Nothing Then Return Nothing
        If vMappa.FormChiamante IsNot Nothing Then Return vMappa.FormChiamante
        If TypeOf vMappa.Chiamante Is Form Then Return CType(vMappa.Chiamante, Form)
        If TypeOf vMappa.ControlloChiamante Is Control Then Return CType(vMappa.ControlloChiamante, Control).FindForm()
        Return Nothing
    End Function

    ''' <summary>The open form that shows the object (element or collection), or Nothing.</summary>
    Public Function TrovaMascheraDiUnOggetto(pOggetto As Object) As Form
        If pOggetto Is Nothing Then Return Nothing
        For i As Integer = fMappe.Count - 1 To 0 Step -1
            Dim vMappa As CInterfaceMap = fMappe(i)
            If vMappa.Oggetto Is pOggetto AndAlso TypeOf vMappa.ControlloGestito Is Form AndAlso Not CType(vMappa.ControlloGestito, Form).IsDisposed Then
                Return CType(vMappa.ControlloGestito, Form)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The links of the controls that show an object: for a field, its editor control; for an
    ''' element or a collection, the forms, lists, rows and items that show it. pSoloVisibili
    ''' keeps only what is visible, pForm only what is in that form.
    ''' </summary>
    Public Function TrovaControlliAttivi(pOggetto As Object, Optional pSoloVisibili As Boolean = False, Optional pForm As Form = Nothing,
                                         Optional p4 As Object = Nothing, Optional p5 As Boolean = False) As List(Of CInterfaceMap)
        Dim vRis As New List(Of CInterfaceMap)
        If pOggetto Is Nothing Then Return vRis
        If TypeOf pOggetto Is CField AndAlso CType(pOggetto, CField).Editor IsNot Nothing Then
            Dim vEditor As Object = CType(pOggetto, CField).Editor
            Dim vMappa As New CInterfaceMap(vEditor, pOggetto, Nothing)
            If TypeOf vEditor Is Control Then vMappa.Maschera = CType(vEditor, Control).FindForm()
            If TypeOf vEditor Is DataGridViewCell AndAlso CType(vEditor, DataGridViewCell).DataGridView IsNot Nothing Then vMappa.Maschera = CType(vEditor, DataGridViewCell).DataGridView.FindForm()
            vRis.Add(vMappa)
        End If
        For Each vMappa As CInterfaceMap In fMappe
            If vMappa.Oggetto Is pOggetto Then
                If pForm IsNot Nothing AndAlso vMappa.Maschera IsNot pForm Then Continue For
                If pSoloVisibili AndAlso TypeOf vMappa.ControlloGestito Is Control AndAlso Not CType(vMappa.ControlloGestito, Control).Visible Then Continue For
                vRis.Add(vMappa)
            End If
        Next
        Return vRis
    End Function

    ''' <summary>Moves the focus to the control that edits the object (a field, or an element's form).</summary>
    Public Sub SetFocus(pOggetto As Object)
        For Each vMappa As CInterfaceMap In TrovaControlliAttivi(pOggetto)
            If TypeOf vMappa.ControlloGestito Is Control Then
                Dim vControllo As Control = CType(vMappa.ControlloGestito, Control)
                Dim vForm As Form = vControllo.FindForm()
                If vForm IsNot Nothing Then vForm.Activate()
                vControllo.Focus()
                Exit Sub
            ElseIf TypeOf vMappa.ControlloGestito Is DataGridViewCell Then
                Dim vCella As DataGridViewCell = CType(vMappa.ControlloGestito, DataGridViewCell)
                If vCella.DataGridView IsNot Nothing Then
                    vCella.DataGridView.CurrentCell = vCella
                    vCella.DataGridView.Focus()
                End If
                Exit Sub
            End If
        Next
    End Sub

#End Region

#Region "Liste, combo e aggiornamento"

    ''' <summary>
    ''' Fills a combo with the elements of a collection, shown by their short description;
    ''' pPulisci empties it first, pSelezionaSeUnico selects the only element. The items are
    ''' the elements themselves (TrovaCaller(cmb.SelectedItem) gives them back too).
    ''' </summary>
    Public Sub CaricaComboConColl(pCombo As ComboBox, pColl As CPerCollection, Optional pPulisci As Boolean = True, Optional pSelezionaSeUnico As Boolean = False)
        If pColl IsNot Nothing Then pColl.CaricaSePreparata()
        If pCombo Is Nothing Then Exit Sub
        Dim vMappa As CInterfaceMap = MappaDi(pCombo)
        If vMappa Is Nothing Then
            vMappa = New CInterfaceMap(pCombo, pColl, pCombo.FindForm())
            Registra(vMappa)
            pCombo.FormattingEnabled = True
            AddHandler pCombo.Format, AddressOf FormattaVoceElemento
        Else
            vMappa.Oggetto = pColl
        End If
        pCombo.BeginUpdate()
        Try
            If pPulisci Then pCombo.Items.Clear()
            If pColl IsNot Nothing Then
                For Each vEl As CPerElement In pColl
                    pCombo.Items.Add(vEl)
                Next
            End If
        Finally
            pCombo.EndUpdate()
        End Try
        If pSelezionaSeUnico AndAlso pCombo.Items.Count = 1 Then pCombo.SelectedIndex = 0
    End Sub

    Private Sub FormattaVoceElemento(sender As Object, e As ListControlConvertEventArgs)
        If TypeOf e.ListItem Is CPerElement Then e.Value = frmEditorGenerico.DescrizioneElemento(CType(e.ListItem, CPerElement))
    End Sub

    ''' <summary>Selects in a combo the element with that Id (nothing selected when absent).</summary>
    Public Sub SelezionaIdInCombo(pId As Integer, pCombo As ComboBox)
        If pCombo Is Nothing Then Exit Sub
        For i As Integer = 0 To pCombo.Items.Count - 1
            Dim vEl As CPerElement = TryCast(TrovaCaller(pCombo.Items(i)), CPerElement)
            If vEl IsNot Nothing AndAlso vEl.Id = pId Then
                pCombo.SelectedIndex = i
                Exit Sub
            End If
        Next
        pCombo.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Selects an element in a combo, list view or grid (matched by instance, then by Id).
    ''' When it is not there, the item at pIndiceDefault is selected (-1: none).
    ''' </summary>
    Public Sub SelezionaInControllo(pOggetto As Object, pControllo As Object, Optional pIndiceDefault As Integer = -1,
                                    Optional p4 As Object = Nothing, Optional pAssicuraVisibile As Boolean = False)
        Dim vEl As CPerElement = TryCast(pOggetto, CPerElement)
        If TypeOf pControllo Is ComboBox Then
            Dim vCmb As ComboBox = CType(pControllo, ComboBox)
            Dim vIndice As Integer = TrovaIndice(vCmb.Items.Cast(Of Object).Select(Function(x) TrovaCaller(x)).ToList(), pOggetto)
            If vIndice < 0 AndAlso pIndiceDefault < vCmb.Items.Count Then vIndice = pIndiceDefault
            vCmb.SelectedIndex = vIndice
        ElseIf TypeOf pControllo Is ListView Then
            Dim vLvw As ListView = CType(pControllo, ListView)
            Dim vIndice As Integer = TrovaIndice(vLvw.Items.Cast(Of ListViewItem).Select(Function(x) TrovaCaller(x)).ToList(), pOggetto)
            If vIndice < 0 AndAlso pIndiceDefault < vLvw.Items.Count Then vIndice = pIndiceDefault
            vLvw.SelectedItems.Clear()
            If vIndice >= 0 Then
                vLvw.Items(vIndice).Selected = True
                vLvw.Items(vIndice).Focused = True
                If pAssicuraVisibile Then vLvw.Items(vIndice).EnsureVisible()
            End If
        ElseIf TypeOf pControllo Is DataGridView Then
            Dim vDgv As DataGridView = CType(pControllo, DataGridView)
            Dim vIndice As Integer = TrovaIndice(vDgv.Rows.Cast(Of DataGridViewRow).Select(Function(x) x.Tag).ToList(), pOggetto)
            If vIndice < 0 AndAlso pIndiceDefault < vDgv.Rows.Count Then vIndice = pIndiceDefault
            vDgv.ClearSelection()
            If vIndice >= 0 Then
                vDgv.Rows(vIndice).Selected = True
                If vDgv.Columns.Count > 0 AndAlso vDgv.Rows(vIndice).Cells.Count > 0 Then vDgv.CurrentCell = vDgv.Rows(vIndice).Cells(0)
            End If
        End If
    End Sub

    Private Function TrovaIndice(pOggetti As List(Of Object), pOggetto As Object) As Integer
        If pOggetto Is Nothing Then Return -1
        Dim vIndice As Integer = pOggetti.IndexOf(pOggetto)
        If vIndice >= 0 Then Return vIndice
        Dim vEl As CPerElement = TryCast(pOggetto, CPerElement)
        If vEl Is Nothing OrElse vEl.Id = 0 Then Return -1
        For i As Integer = 0 To pOggetti.Count - 1
            Dim vAltro As CPerElement = TryCast(pOggetti(i), CPerElement)
            If vAltro IsNot Nothing AndAlso vAltro.Id = vEl.Id AndAlso vAltro.GetType Is vEl.GetType Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Shows a collection in a list view of a form: one item per element, each column filled
    ''' with the field named by the column's Tag or Name (the first column, when it names no
    ''' field, with the element's short description). RefreshControl refills it and TrovaCaller
    ''' gives back the element of an item.
    ''' </summary>
    Public Sub AssegnaControlliChiamante(pColl As CPerCollection, pLista As ListView, pForm As Form)
        If pLista Is Nothing Then Exit Sub
        Dim vMappa As CInterfaceMap = MappaDi(pLista)
        If vMappa Is Nothing Then
            vMappa = New CInterfaceMap(pLista, pColl, pForm)
            Registra(vMappa)
            AddHandler pLista.ItemCheck, AddressOf ElementoSpuntato
        Else
            vMappa.Oggetto = pColl
            vMappa.Maschera = pForm
        End If
        RiempiLista(pLista, pColl)
    End Sub

    Private Sub RiempiLista(pLista As ListView, pColl As CPerCollection)
        If pColl IsNot Nothing Then pColl.CaricaSePreparata()
        pLista.BeginUpdate()
        Try
            pLista.Items.Clear()
            pLista.Groups.Clear()
            DeregistraElementiDi(pLista)
            If pColl Is Nothing Then Exit Sub
            If pLista.Columns.Count = 0 Then pLista.Columns.Add("Descrizione", 300)
            For Each vEl As CPerElement In pColl
                Dim vItem As New ListViewItem(TestoColonna(vEl, pLista.Columns(0), True))
                For c As Integer = 1 To pLista.Columns.Count - 1
                    vItem.SubItems.Add(TestoColonna(vEl, pLista.Columns(c), False))
                Next
                vItem.Tag = vEl
                ' The checks of a list are the selection of its collection.
                If pLista.CheckBoxes Then vItem.Checked = pColl.IsSelezionato(vEl)
                AssegnaGruppo(pLista, vItem, vEl)
                pLista.Items.Add(vItem)
                Dim vVoce As New CInterfaceMap(vItem, vEl, pLista.FindForm())
                vVoce.Chiamante = pLista
                Registra(vVoce)
            Next
        Finally
            pLista.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' An MSListView with grouping levels (ListaModelliGruppi) puts each row in the group named by
    ''' the values of the levels' fields, joined by " - ".
    ''' </summary>
    Private Sub AssegnaGruppo(pLista As ListView, pItem As ListViewItem, pEl As CPerElement)
        Dim vMs As MSControls.MSListView = TryCast(pLista, MSControls.MSListView)
        If vMs Is Nothing OrElse vMs.ListaModelliGruppi Is Nothing OrElse vMs.ListaModelliGruppi.Count = 0 Then Exit Sub
        Dim vParti As New List(Of String)
        For Each vModello As MSControls.MSGroupModel In vMs.ListaModelliGruppi
            If vModello Is Nothing OrElse vModello.NomeCampo = "" Then Continue For
            Dim vCampo As CField = pEl.getCampo(vModello.NomeCampo)
            If vCampo IsNot Nothing AndAlso vCampo.AsString <> "" Then vParti.Add(vCampo.AsString)
        Next
        Dim vChiave As String = String.Join(" - ", vParti)
        Dim vGruppo As ListViewGroup = pLista.Groups(vChiave)
        If vGruppo Is Nothing Then vGruppo = pLista.Groups.Add(vChiave, vChiave)
        pItem.Group = vGruppo
    End Sub

    ''' <summary>A check given or taken in a list bound to a collection selects or deselects its element there.</summary>
    Private Sub ElementoSpuntato(sender As Object, e As ItemCheckEventArgs)
        Dim vLista As ListView = TryCast(sender, ListView)
        If vLista Is Nothing OrElse e.Index < 0 OrElse e.Index >= vLista.Items.Count Then Exit Sub
        Dim vMappa As CInterfaceMap = MappaDi(vLista)
        Dim vColl As CPerCollection = If(vMappa IsNot Nothing, TryCast(vMappa.Oggetto, CPerCollection), Nothing)
        Dim vEl As CPerElement = TryCast(vLista.Items(e.Index).Tag, CPerElement)
        If vColl Is Nothing OrElse vEl Is Nothing Then Exit Sub
        vColl.SettaInSelezionati(vEl, e.NewValue = CheckState.Checked)
    End Sub

    Private Function TestoColonna(pEl As CPerElement, pColonna As ColumnHeader, pPrima As Boolean) As String
        For Each vNome As String In New String() {If(TryCast(pColonna.Tag, String), ""), pColonna.Name}
            ' getCampo also creates the calculated fields the first time.
            Dim vCampo As CField = If(vNome <> "", pEl.getCampo(vNome), Nothing)
            If vCampo IsNot Nothing Then Return vCampo.AsString
        Next
        If pPrima Then Return pEl.CreaDescrizioneBreve(False)
        Return ""
    End Function

    ''' <summary>
    ''' Redraws a control that shows data: a list filled by AssegnaControlliChiamante or
    ''' CaricaComboConColl is refilled from its collection, a grid of the generic forms is
    ''' reloaded, any other control is repainted. pRicarica also reloads the collection from the
    ''' database first.
    ''' </summary>
    Public Sub RefreshControl(pControllo As Object, Optional pRicarica As Boolean = True)
        If pControllo Is Nothing Then Exit Sub
        Dim vMappa As CInterfaceMap = MappaDi(pControllo)
        If vMappa IsNot Nothing AndAlso vMappa.NomeDaTag <> "" AndAlso vMappa.Proprietario IsNot Nothing Then
            ' Bound by Tag: the detail or property is read again (the element may have replaced it).
            Dim vAttuale As CPerCollection = CollezioneDaNome(vMappa.Proprietario, vMappa.NomeDaTag)
            If vAttuale IsNot Nothing Then vMappa.Oggetto = vAttuale
        End If
        Dim vColl As CPerCollection = If(vMappa IsNot Nothing, TryCast(vMappa.Oggetto, CPerCollection), Nothing)
        If vColl IsNot Nothing AndAlso pRicarica Then RicaricaCollezione(vColl)
        If TypeOf pControllo Is ListView AndAlso vColl IsNot Nothing Then
            RiempiLista(CType(pControllo, ListView), vColl)
        ElseIf TypeOf pControllo Is ComboBox AndAlso vColl IsNot Nothing Then
            Dim vSelezionato As Object = TrovaCaller(CType(pControllo, ComboBox).SelectedItem)
            CaricaComboConColl(CType(pControllo, ComboBox), vColl, True, False)
            SelezionaInControllo(vSelezionato, pControllo)
        ElseIf TypeOf pControllo Is frmElencoGenerico Then
            If pRicarica Then
                CType(pControllo, frmElencoGenerico).AggiornaElenco()
            Else
                CType(pControllo, frmElencoGenerico).Ridisegna()
            End If
        ElseIf TypeOf pControllo Is frmEditorGenerico Then
            CType(pControllo, frmEditorGenerico).AggiornaControlli()
        ElseIf TypeOf pControllo Is CField Then
            CType(pControllo, CField).RefreshDato(True)
        ElseIf vMappa IsNot Nothing AndAlso TypeOf vMappa.Oggetto Is CField AndAlso CType(vMappa.Oggetto, CField).Editor Is pControllo Then
            CType(vMappa.Oggetto, CField).RefreshDato(True)
        ElseIf TypeOf pControllo Is Control Then
            CType(pControllo, Control).Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Redraws everything that shows an object: the editor controls of a field, the forms,
    ''' lists and combos of an element or a collection, the buttons of a procedure list. pForm
    ''' limits the refresh to that form. The collection's OnEndExecuteRefreshControls runs last.
    ''' </summary>
    Public Sub RefreshControls(pOggetto As Object, Optional vSender As Object = Nothing, Optional pRicarica As Boolean = False,
                               Optional pAncheFigli As Boolean = True, Optional pForm As Form = Nothing, Optional p6 As Boolean = False,
                               Optional p7 As Boolean = True)
        If pOggetto Is Nothing Then Exit Sub
        If TypeOf pOggetto Is CField Then
            CType(pOggetto, CField).RefreshDato(True)
        End If
        If TypeOf pOggetto Is CPerElement Then
            Dim vEl As CPerElement = CType(pOggetto, CPerElement)
            For Each vCampo As CField In vEl.ElencoCampi
                If vCampo.Editor IsNot Nothing Then vCampo.RefreshDato(True)
            Next
            For Each vCampo As CField In vEl.ElencoCampiNonPersistenti
                If vCampo.Editor IsNot Nothing Then vCampo.RefreshDato(True)
            Next
        End If
        For Each vMappa As CInterfaceMap In fMappe.ToList()
            If pForm IsNot Nothing AndAlso vMappa.Maschera IsNot pForm Then Continue For
            If vMappa.Oggetto Is pOggetto Then
                If TypeOf vMappa.ControlloGestito Is ListViewItem Then
                    Dim vItem As ListViewItem = CType(vMappa.ControlloGestito, ListViewItem)
                    If vItem.ListView IsNot Nothing AndAlso TypeOf pOggetto Is CPerElement Then
                        For c As Integer = 0 To Math.Min(vItem.ListView.Columns.Count, vItem.SubItems.Count) - 1
                            vItem.SubItems(c).Text = TestoColonna(CType(pOggetto, CPerElement), vItem.ListView.Columns(c), c = 0)
                        Next
                    End If
                ElseIf vMappa.ControlloGestito IsNot vMappa Then
                    RefreshControl(vMappa.ControlloGestito, pRicarica)
                End If
            ElseIf vMappa.Proprietario Is pOggetto AndAlso vMappa.NomeDaTag <> "" AndAlso TypeOf vMappa.ControlloGestito Is Control Then
                ' A list or combo of a program's form that shows a detail or property of the element.
                RefreshControl(vMappa.ControlloGestito, pRicarica)
            ElseIf TypeOf vMappa.ControlloGestito Is frmEditorGenerico AndAlso Not TypeOf pOggetto Is CField Then
                ' An editor also shows the details and procedures of its element.
                CType(vMappa.ControlloGestito, frmEditorGenerico).AggiornaSeMostra(pOggetto)
            ElseIf TypeOf vMappa.ControlloGestito Is frmElencoGenerico AndAlso TypeOf pOggetto Is CPerElement Then
                ' A list also shows its elements.
                CType(vMappa.ControlloGestito, frmElencoGenerico).AggiornaSeMostra(pOggetto)
            End If
        Next
        If TypeOf pOggetto Is CPerCollection Then
            Dim vColl As CPerCollection = CType(pOggetto, CPerCollection)
            If vColl.EventManager.OnEndExecuteRefreshControls IsNot Nothing Then vColl.EventManager.OnEndExecuteRefreshControls.Invoke(vSender)
        End If
    End Sub

    ''' <summary>Writes a value in an editor control; unless pForza, only when the control is empty or zero.</summary>
    Public Sub DefaultToControl(pControllo As Object, pValore As Object, Optional pForza As Boolean = False)
        If pControllo Is Nothing Then Exit Sub
        If TypeOf pControllo Is DataGridViewCell Then
            Dim vCella As DataGridViewCell = CType(pControllo, DataGridViewCell)
            If pForza OrElse vCella.Value Is Nothing OrElse CStr(vCella.Value & "") = "" OrElse (IsNumeric(vCella.Value) AndAlso CDbl(vCella.Value) = 0) Then vCella.Value = pValore
        ElseIf TypeOf pControllo Is CheckBox Then
            If pForza Then CType(pControllo, CheckBox).Checked = CBool(pValore)
        ElseIf TypeOf pControllo Is DateTimePicker Then
            If pForza AndAlso IsDate(pValore) Then CType(pControllo, DateTimePicker).Value = CDate(pValore)
        ElseIf TypeOf pControllo Is Control Then
            Dim vControllo As Control = CType(pControllo, Control)
            If pForza OrElse vControllo.Text.Trim = "" OrElse (IsNumeric(vControllo.Text) AndAlso CDbl(vControllo.Text) = 0) Then
                vControllo.Text = CStr(pValore & "")
            End If
        End If
    End Sub

#End Region

#Region "Maschere del programma: controlli legati per Tag"

    Private fAggiornamentoCampiInCorso As Boolean

    ''' <summary>After the Load of a program's own form opened by CreaForm: its controls are bound to the object shown.</summary>
    Private Sub MascheraCaricata(sender As Object, e As EventArgs)
        Dim vForm As Form = TryCast(sender, Form)
        If vForm Is Nothing Then Exit Sub
        RemoveHandler vForm.Load, AddressOf MascheraCaricata
        Dim vMappa As CInterfaceMap = MappaDi(vForm)
        If vMappa Is Nothing OrElse vMappa.Oggetto Is Nothing Then Exit Sub
        CollegaControlli(vForm, vMappa.Oggetto, vForm)
    End Sub

    ''' <summary>
    ''' Binds the controls of a program's form to the object it shows, by their Tag: a list view
    ''' (or combo) whose Tag names a detail of the element (ElencoDettagli) or a property of it that
    ''' is a collection shows that collection (an MSListView with no such Tag uses
    ''' NomeDettagliDaMostrare); a control whose Tag names a field of the element edits that field
    ''' (its value shown now, written back when the control changes). Other Tags are left alone.
    ''' </summary>
    Public Sub CollegaControlli(pContenitore As Control, pOggetto As Object, pForm As Form)
        If pContenitore Is Nothing OrElse pOggetto Is Nothing Then Exit Sub
        For Each vControllo As Control In pContenitore.Controls
            Dim vNome As String = TryCast(vControllo.Tag, String)
            If vNome Is Nothing Then vNome = ""
            If TypeOf vControllo Is MSControls.MSListView AndAlso vNome = "" Then vNome = If(CType(vControllo, MSControls.MSListView).NomeDettagliDaMostrare, "")
            vNome = vNome.Trim
            If TypeOf vControllo Is MSControls.MSLinkLabel Then
                MostraCollegatoInEtichetta(CType(vControllo, MSControls.MSLinkLabel), pOggetto)
                If Not fOggettiDelleEtichette.ContainsKey(vControllo) Then AddHandler CType(vControllo, MSControls.MSLinkLabel).LinkClicked, AddressOf EtichettaCliccata
                fOggettiDelleEtichette(vControllo) = pOggetto
            End If
            If vNome <> "" Then
                If TypeOf vControllo Is ListView OrElse TypeOf vControllo Is ComboBox Then
                    Dim vColl As CPerCollection = CollezioneDaNome(pOggetto, vNome)
                    If vColl IsNot Nothing Then
                        If TypeOf vControllo Is ListView Then
                            AssegnaControlliChiamante(vColl, CType(vControllo, ListView), pForm)
                        Else
                            CaricaComboConColl(CType(vControllo, ComboBox), vColl, True, False)
                        End If
                        Dim vMappa As CInterfaceMap = MappaDi(vControllo)
                        vMappa.Proprietario = pOggetto
                        vMappa.NomeDaTag = vNome
                        Continue For
                    End If
                End If
                If TypeOf vControllo Is Button AndAlso CollegaComando(CType(vControllo, Button), pOggetto, vNome, pForm) Then Continue For
                Dim vCampo As CField = CampoDaNome(pOggetto, vNome)
                If vCampo IsNot Nothing AndAlso Not TypeOf vControllo Is ListView AndAlso Not TypeOf vControllo Is Button Then
                    CollegaCampo(vControllo, vCampo, pForm)
                    Continue For
                End If
            End If
            If vControllo.HasChildren Then CollegaControlli(vControllo, pOggetto, pForm)
        Next
    End Sub

    ''' <summary>
    ''' An MSLinkLabel whose NomeCampo is a link field of the element shows the linked element: its description, or
    ''' DefaultTestoAttivo while there is none.
    ''' </summary>
    Private Shared Sub MostraCollegatoInEtichetta(pEtichetta As MSControls.MSLinkLabel, pOggetto As Object)
        If String.IsNullOrEmpty(pEtichetta.NomeCampo) Then Exit Sub
        Dim vLink As CPerLinkField = TryCast(CampoDaNome(pOggetto, pEtichetta.NomeCampo), CPerLinkField)
        If vLink Is Nothing Then Exit Sub
        Dim vCollegato As CPerElement = TryCast(vLink.LinkedElement, CPerElement)
        If vCollegato IsNot Nothing AndAlso vCollegato.Id = 0 Then vCollegato = Nothing
        pEtichetta.OggettoCollegato = vCollegato
        If pEtichetta.DescrizioneAttiva Then pEtichetta.Text = If(vCollegato IsNot Nothing, vCollegato.CreaDescrizioneBreve, If(pEtichetta.DefaultTestoAttivo, ""))
    End Sub

    Private ReadOnly fOggettiDelleEtichette As New Dictionary(Of Control, Object)

    ''' <summary>
    ''' A click on an MSLinkLabel bound to a link field opens the linked element in its editor; with none linked yet,
    ''' a new element of the link's class, which, once saved, becomes the linked one.
    ''' </summary>
    Private Sub EtichettaCliccata(sender As Object, e As LinkLabelLinkClickedEventArgs)
        Dim vEtichetta As MSControls.MSLinkLabel = CType(sender, MSControls.MSLinkLabel)
        Dim vOggetto As Object = Nothing
        If Not fOggettiDelleEtichette.TryGetValue(vEtichetta, vOggetto) OrElse String.IsNullOrEmpty(vEtichetta.NomeCampo) Then Exit Sub
        Dim vLink As CPerLinkField = TryCast(CampoDaNome(vOggetto, vEtichetta.NomeCampo), CPerLinkField)
        If vLink Is Nothing OrElse vLink.ClasseElemento Is Nothing Then Exit Sub
        Dim vCollegato As CPerElement = TryCast(vLink.LinkedElement, CPerElement)
        Dim vForm As Form = vEtichetta.FindForm()
        If vCollegato Is Nothing OrElse vCollegato.Id = 0 Then
            vCollegato = CType(Activator.CreateInstance(vLink.ClasseElemento), CPerElement)
            vCollegato.GestoreDb = CType(vOggetto, CPerElement).GestoreDb
            CreaForm(vCollegato, vOggetto, vEtichetta, Nothing, Nothing, vForm, vOggetto, False, True)
            If vCollegato.Id = 0 Then Exit Sub
            vLink.LinkedElement = vCollegato
        Else
            CreaForm(vCollegato, vOggetto, vEtichetta, Nothing, Nothing, vForm, vOggetto, False, True)
        End If
        MostraCollegatoInEtichetta(vEtichetta, vOggetto)
    End Sub

    Private Shared Sub AggiornaEtichetteCollegate(pContenitore As Control, pOggetto As Object)
        For Each vControllo As Control In pContenitore.Controls
            If TypeOf vControllo Is MSControls.MSLinkLabel Then MostraCollegatoInEtichetta(CType(vControllo, MSControls.MSLinkLabel), pOggetto)
            If vControllo.HasChildren Then AggiornaEtichetteCollegate(vControllo, pOggetto)
        Next
    End Sub

    ''' <summary>The field of the element with that name (persistent or calculated), or Nothing.</summary>
    Private Shared Function CampoDaNome(pOggetto As Object, pNome As String) As CField
        Dim vEl As CPerElement = TryCast(pOggetto, CPerElement)
        If vEl Is Nothing Then Return Nothing
        Return vEl.getCampo(pNome)
    End Function

    ''' <summary>
    ''' The collection an object shows under a name: the detail of the element with that name
    ''' (loaded if needed), or its public property of that name when it is a collection; Nothing
    ''' when there is none.
    ''' </summary>
    Public Function CollezioneDaNome(pOggetto As Object, pNome As String) As CPerCollection
        If pOggetto Is Nothing OrElse pNome = "" Then Return Nothing
        ' A list tagged "Main" in the form of a collection shows the collection itself (frmMAV_Teste).
        If TypeOf pOggetto Is CPerCollection AndAlso String.Equals(pNome, "Main", StringComparison.OrdinalIgnoreCase) Then Return CType(pOggetto, CPerCollection)
        Dim vEl As CPerElement = TryCast(pOggetto, CPerElement)
        If vEl IsNot Nothing Then
            Dim vDett As CPerDetails = vEl.ElencoDettagli.TrovaDalNome(pNome)
            If vDett IsNot Nothing Then
                vEl.ElencoDettagli.CaricaDalNome(vDett, pNome)
                Return vDett
            End If
        End If
        Dim vProp As Reflection.PropertyInfo = pOggetto.GetType.GetProperty(pNome, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
        If vProp Is Nothing OrElse vProp.GetIndexParameters.Length > 0 OrElse Not GetType(CPerCollection).IsAssignableFrom(vProp.PropertyType) Then Return Nothing
        Return TryCast(vProp.GetValue(pOggetto, Nothing), CPerCollection)
    End Function

    ''' <summary>
    ''' A button whose Tag is a command of the element's form: "SalvaChiudi" saves and closes,
    ''' "Annulla" and "Chiudi Senza Salvare" drop the changes and close, "&lt;link field&gt;|..."
    ''' chooses the linked element from the list of its class. False for other Tags.
    ''' </summary>
    Private Function CollegaComando(pPulsante As Button, pOggetto As Object, pComando As String, pForm As Form) As Boolean
        Dim vEl As CPerElement = TryCast(pOggetto, CPerElement)
        If vEl Is Nothing Then Return False
        Dim vGestore As EventHandler
        Select Case pComando.ToLowerInvariant
            Case "salvachiudi"
                vGestore = AddressOf ComandoSalvaChiudi
            Case "annulla", "chiudi senza salvare"
                vGestore = AddressOf ComandoAnnulla
            Case Else
                If pComando.IndexOf("|"c) <= 0 OrElse Not TypeOf CampoDaNome(vEl, pComando.Split("|"c)(0).Trim) Is CPerLinkField Then Return False
                vGestore = AddressOf ComandoScegliCollegato
        End Select
        If MappaDi(pPulsante) Is Nothing Then AddHandler pPulsante.Click, vGestore
        Dim vMappa As New CInterfaceMap(pPulsante, vEl, pForm)
        vMappa.NomeDaTag = pComando
        Registra(vMappa)
        Return True
    End Function

    ''' <summary>Labels and read-only texts only show their field.</summary>
    Private Shared Function SoloLettura(pControllo As Object) As Boolean
        If TypeOf pControllo Is Label Then Return True
        If TypeOf pControllo Is TextBoxBase AndAlso CType(pControllo, TextBoxBase).ReadOnly Then Return True
        Return False
    End Function

    ''' <summary>The fields edited in a form take the values of their controls; False if one is not valid.</summary>
    Private Function ScriviCampiDellaMaschera(pForm As Form, Optional pMostraErrore As Boolean = True) As Boolean
        For Each vMappa As CInterfaceMap In fMappe.ToList()
            If vMappa.Maschera IsNot pForm OrElse Not TypeOf vMappa.Oggetto Is CField Then Continue For
            Dim vCampo As CField = CType(vMappa.Oggetto, CField)
            If vCampo.Editor IsNot vMappa.ControlloGestito OrElse SoloLettura(vMappa.ControlloGestito) Then Continue For
            If Not vCampo.CheckDato(True, pMostraErrore) AndAlso pMostraErrore Then Return False
        Next
        Return True
    End Function

    Private Sub ComandoSalvaChiudi(sender As Object, e As EventArgs)
        Dim vMappa As CInterfaceMap = MappaDi(sender)
        Dim vEl As CPerElement = If(vMappa IsNot Nothing, TryCast(vMappa.Oggetto, CPerElement), Nothing)
        Dim vForm As Form = CType(sender, Control).FindForm()
        If vEl Is Nothing OrElse vForm Is Nothing Then Exit Sub
        If Not ScriviCampiDellaMaschera(vForm) Then Exit Sub
        Dim vMappaForm As CInterfaceMap = MappaDi(vForm)
        Dim vChiamante As Object = If(vMappaForm IsNot Nothing, vMappaForm.OggettoChiamante, Nothing)
        Dim vFormChiamante As Form = If(vMappaForm IsNot Nothing, vMappaForm.FormChiamante, Nothing)
        vForm.Cursor = Cursors.WaitCursor
        Dim vSalvato As Boolean
        Try
            vSalvato = vEl.salva(sender, vChiamante, vForm, vChiamante, vFormChiamante, Nothing)
        Finally
            vForm.Cursor = Cursors.Default
        End Try
        If Not vSalvato Then Exit Sub
        RefreshControls(vEl, vForm)
        If vForm.IsDisposed Then Exit Sub
        vForm.DialogResult = DialogResult.OK
        vForm.Close()
    End Sub

    Private Sub ComandoAnnulla(sender As Object, e As EventArgs)
        Dim vMappa As CInterfaceMap = MappaDi(sender)
        Dim vEl As CPerElement = If(vMappa IsNot Nothing, TryCast(vMappa.Oggetto, CPerElement), Nothing)
        Dim vForm As Form = CType(sender, Control).FindForm()
        If vEl Is Nothing OrElse vForm Is Nothing Then Exit Sub
        vEl.Annulla(vForm)
        If vForm.IsDisposed Then Exit Sub
        vForm.DialogResult = DialogResult.Cancel
        If vForm.Visible Then vForm.Close()
    End Sub

    ''' <summary>The button of a link field: the list of the linked class opens as a picker; the element chosen is linked.</summary>
    Private Sub ComandoScegliCollegato(sender As Object, e As EventArgs)
        Dim vMappa As CInterfaceMap = MappaDi(sender)
        Dim vEl As CPerElement = If(vMappa IsNot Nothing, TryCast(vMappa.Oggetto, CPerElement), Nothing)
        If vEl Is Nothing Then Exit Sub
        Dim vLink As CPerLinkField = TryCast(CampoDaNome(vEl, vMappa.NomeDaTag.Split("|"c)(0).Trim), CPerLinkField)
        If vLink Is Nothing OrElse vLink.ClasseElemento Is Nothing Then Exit Sub
        Dim vForm As Form = CType(sender, Control).FindForm()
        Dim vScelte As New CPerCollection(vLink.ClasseElemento, vEl, vEl.GestoreDb)
        Dim vFiltri As CPerListaFiltriSql = TryCast(vLink.OggettoFiltro, CPerListaFiltriSql)
        If vFiltri IsNot Nothing Then
            For Each vFiltro As CPerFiltro In vFiltri
                vScelte.ListaCondizioni.Add(vFiltro)
            Next
        End If
        vScelte.CaricaElementi(vLink.ClasseElemento)
        vScelte.StatoDiRicerca = True
        Dim vScelto As CPerElement = TryCast(CreaForm(vScelte, vEl, sender, Nothing, Nothing, vForm, vEl, True), CPerElement)
        If vScelto Is Nothing Then Exit Sub
        ' What the form shows but has not written yet (values its own code put in the controls) is kept by the refresh below.
        If vForm IsNot Nothing Then ScriviCampiDellaMaschera(vForm, False)
        vLink.LinkedElement = vScelto
        If vLink.EventManager.OnControlChange IsNot Nothing Then
            Dim vSender As Object = vLink
            vLink.EventManager.OnControlChange.Invoke(vSender)
        End If
        RefreshControls(vEl, sender)
        If vForm IsNot Nothing Then AggiornaEtichetteCollegate(vForm, vEl)
    End Sub

    ''' <summary>A control of a program's form becomes the editor of a field: it shows its value and writes back its changes.</summary>
    Private Sub CollegaCampo(pControllo As Control, pCampo As CField, pForm As Form)
        If TypeOf pControllo Is ComboBox AndAlso pCampo.Linker Then
            ' A link chosen in a combo: the items are its possible elements.
            Dim vCmb As ComboBox = CType(pControllo, ComboBox)
            Dim vScelte As CPerCollection = pCampo.ScegliDaCollection
            vCmb.BeginUpdate()
            Try
                vCmb.Items.Clear()
                If vScelte IsNot Nothing Then
                    For Each vScelta As CPerElement In vScelte
                        vCmb.Items.Add(vScelta)
                    Next
                End If
            Finally
                vCmb.EndUpdate()
            End Try
            If MappaDi(vCmb) Is Nothing Then
                vCmb.FormattingEnabled = True
                AddHandler vCmb.Format, AddressOf FormattaVoceElemento
                AddHandler vCmb.SelectionChangeCommitted, AddressOf ControlloCampoCambiato
            End If
        End If
        pCampo.Editor = pControllo
        Dim vMappa As CInterfaceMap = MappaDi(pControllo)
        If vMappa Is Nothing Then
            Registra(New CInterfaceMap(pControllo, pCampo, pForm))
            AddHandler pControllo.Validated, AddressOf ControlloCampoCambiato
            ' Enter confirms a typed value too (a code read by a scanner ends with Enter, before the form's KeyUp).
            If TypeOf pControllo Is TextBoxBase Then AddHandler pControllo.KeyDown, AddressOf InvioNelControllo
            If TypeOf pControllo Is CheckBox Then AddHandler CType(pControllo, CheckBox).CheckedChanged, AddressOf ControlloCampoCambiato
            If TypeOf pControllo Is RadioButton Then AddHandler CType(pControllo, RadioButton).CheckedChanged, AddressOf ControlloCampoCambiato
        Else
            vMappa.Oggetto = pCampo
            vMappa.Maschera = pForm
        End If
        fAggiornamentoCampiInCorso = True
        Try
            pCampo.RefreshDato(True)
        Finally
            fAggiornamentoCampiInCorso = False
        End Try
    End Sub

    Private Sub InvioNelControllo(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then ControlloCampoCambiato(sender, e)
    End Sub

    ''' <summary>The value of a bound control goes into its field, then the field's OnControlChange runs.</summary>
    Private Sub ControlloCampoCambiato(sender As Object, e As EventArgs)
        If fAggiornamentoCampiInCorso Then Exit Sub
        Dim vMappa As CInterfaceMap = MappaDi(sender)
        Dim vCampo As CField = If(vMappa IsNot Nothing, TryCast(vMappa.Oggetto, CField), Nothing)
        If vCampo Is Nothing OrElse vCampo.Editor IsNot sender OrElse SoloLettura(sender) Then Exit Sub
        If Not vCampo.CheckDato(True, False) Then Exit Sub
        If vCampo.EventManager.OnControlChange IsNot Nothing Then
            Dim vSender As Object = vCampo
            vCampo.EventManager.OnControlChange.Invoke(vSender)
        End If
    End Sub

    ''' <summary>
    ''' Reads a shown collection again from the database: a detail through its parent's links (only
    ''' when it loads by itself), any other collection with its last query; collections of elements
    ''' without a table, or not loaded yet, are left as they are.
    ''' </summary>
    Private Shared Sub RicaricaCollezione(pColl As CPerCollection)
        If pColl.State = PerState.psNuovo Then Exit Sub
        ' Elements not yet saved (the quotas that "Importa Quote Persona" just gave a saved year) stay: a reload would drop them.
        If pColl.Cast(Of CPerElement).Any(Function(e) e.Id = 0 AndAlso e.Valido) Then Exit Sub
        If TypeOf pColl Is CPerDetails Then
            If CType(pColl, CPerDetails).AutoCaricamento Then pColl.Ricarica()
            Exit Sub
        End If
        If pColl.NomeTabellaElementi() = "" Then Exit Sub
        pColl.Ricarica()
    End Sub

#End Region

#Region "Backup"

    Private fGestoreBackup As CGestoreBackup

    ''' <summary>The backup manager of the program (its settings are read once).</summary>
    Public Function GetGestoreBackup() As CGestoreBackup
        If fGestoreBackup Is Nothing Then fGestoreBackup = New CGestoreBackup
        Return fGestoreBackup
    End Function

    ''' <summary>
    ''' The backup asked by the user: a local backup of the archive (compressed; with
    ''' pNuovaVersione False, the plain-text SQL dump of the "file di testo" menu) by pGestore, or
    ''' by the program's backup manager when Nothing. The menu item pMenu is disabled meanwhile.
    ''' True if done.
    ''' </summary>
    Public Function DoBackup(pGestore As CGestoreBackup, pNuovaVersione As Boolean, Optional pMenu As Object = Nothing) As Boolean
        Dim vGestore As CGestoreBackup = If(pGestore, GetGestoreBackup())
        Dim vVoce As ToolStripItem = TryCast(pMenu, ToolStripItem)
        If vVoce IsNot Nothing Then vVoce.Enabled = False
        Try
            vGestore.OperazioneBackUp = True
            vGestore.ParametroBackup_Verboso = True
            Dim vTipo As CGestoreBackup.eTipoFileBackupPostgres = If(pNuovaVersione, CGestoreBackup.eTipoFileBackupPostgres.eTFB_Compresso, CGestoreBackup.eTipoFileBackupPostgres.eTFB_Testo)
            Return vGestore.DoBackupLocale(vTipo, True, True)
        Finally
            vGestore.OperazioneBackUp = False
            If vVoce IsNot Nothing Then vVoce.Enabled = True
        End Try
    End Function

    ''' <summary>Opens the editor of the backup settings.</summary>
    Public Sub ApriFormImpostazioniBackup()
        GetGestoreBackup().RichiamaModifica(Nothing, Nothing)
    End Sub

#End Region

#Region "Modelli di testo e di stampa"

    Public Const MODELLI_TESTO_SEPARATORE_INIZIO As String = "<#"
    Public Const MODELLI_TESTO_SEPARATORE_FINE As String = "#>"

    ''' <summary>The merge-field tag as written in a text model: "NOME" gives "&lt;#NOME#&gt;".</summary>
    Public Function ModelliTesto_RacchiudiTraSeparatori(pCampoTAGSenzaSeparatori As String) As String
        Return MODELLI_TESTO_SEPARATORE_INIZIO & pCampoTAGSenzaSeparatori & MODELLI_TESTO_SEPARATORE_FINE
    End Function

    ''' <summary>
    ''' The merge fields of a print model (an element filled for one print): one for each of its
    ''' own fields (the system columns excluded), named as the field, with its text; a link gives
    ''' the description of the linked element and also, one level down, the fields of that
    ''' element as "&lt;link without Id_&gt;_&lt;field&gt;". A value that can't be computed is
    ''' flagged Errore.
    ''' </summary>
    Public Function ModelliTesto_GetCampiUnione(pModello As CPerElement) As List(Of STRUCT_ModelloStampaCampoUnione)
        Dim vRis As New List(Of STRUCT_ModelloStampaCampoUnione)
        If pModello IsNot Nothing Then AggiungiCampiUnione(vRis, pModello, "", True)
        Return vRis
    End Function

    Private Const NUMERO_CAMPI_DI_SISTEMA As Integer = 8

    Private Sub AggiungiCampiUnione(pLista As List(Of STRUCT_ModelloStampaCampoUnione), pEl As CPerElement, pPrefisso As String, pAncheCollegati As Boolean)
        Dim vCampi As New List(Of CField)
        pEl.AssicuraInizializzazioneCampi()
        For i As Integer = NUMERO_CAMPI_DI_SISTEMA To pEl.ElencoCampi.Count - 1
            vCampi.Add(pEl.ElencoCampi.Item(i))
        Next
        For i As Integer = 0 To pEl.ElencoCampiNonPersistenti.Count - 1
            vCampi.Add(pEl.ElencoCampiNonPersistenti.Item(i))
        Next
        For Each vCampo As CField In vCampi
            Dim vTag As String = pPrefisso & vCampo.FieldName
            Dim vCollegato As CPerElement = Nothing
            Try
                Dim vValore As String
                If vCampo.Linker Then
                    vCollegato = frmEditorGenerico.CollegatoMostrato(vCampo)
                    vValore = If(vCollegato Is Nothing, "", frmEditorGenerico.DescrizioneElemento(vCollegato))
                Else
                    vValore = vCampo.AsString
                End If
                pLista.Add(New STRUCT_ModelloStampaCampoUnione(vTag, vValore, False))
            Catch ex As Exception
                pLista.Add(New STRUCT_ModelloStampaCampoUnione(vTag, "", True))
                Continue For
            End Try
            If pAncheCollegati AndAlso vCollegato IsNot Nothing Then
                Dim vNome As String = vCampo.FieldName
                If vNome.StartsWith("Id_", StringComparison.OrdinalIgnoreCase) Then vNome = vNome.Substring(3)
                AggiungiCampiUnione(pLista, vCollegato, pPrefisso & vNome & "_", False)
            End If
        Next
    End Sub

    ''' <summary>The text with every merge field written as its value (tags matched ignoring case; those flagged Errore are left as they are).</summary>
    Public Function ModelliTesto_ApplicaCampiUnione(pTesto As String, pCampiUnione As List(Of STRUCT_ModelloStampaCampoUnione)) As String
        Dim vTesto As String = If(pTesto, "")
        If pCampiUnione Is Nothing Then Return vTesto
        ' The longest tags first, so that no tag is replaced inside a longer one.
        For Each vCampo As STRUCT_ModelloStampaCampoUnione In pCampiUnione.OrderByDescending(Function(c) If(c.CampoTAGSenzaSeparatori, "").Length)
            If vCampo.Errore OrElse String.IsNullOrEmpty(vCampo.CampoTAGSenzaSeparatori) Then Continue For
            vTesto = Strings.Replace(vTesto, ModelliTesto_RacchiudiTraSeparatori(vCampo.CampoTAGSenzaSeparatori), If(vCampo.ValoreAssegnato, ""), 1, -1, CompareMethod.Text)
        Next
        Return vTesto
    End Function

    ''' <summary>
    ''' Prints the elements of a collection on the custom form of a print model, one page each, on
    ''' the printer chosen: the page has the model's size (cm) and orientation, and shows the
    ''' model's text with the merge fields of the element. True if printed.
    ''' </summary>
    Public Function StampaModuloDaCollezione(pColl As CPerCollection, pModello As CModelloStampa, Optional pStampante As Printing.PrinterSettings = Nothing) As Boolean
        If pColl Is Nothing OrElse pModello Is Nothing OrElse pColl.Count = 0 Then Return False
        Dim vElementi As List(Of CPerElement) = pColl.ToList()
        Dim vModelloTesto As String = FunzioniEStampeBralaTix.RTF_ToText(pModello.TestoRTF)
        Dim vIndice As Integer = 0
        Using vDoc As New Printing.PrintDocument
            If pStampante IsNot Nothing Then vDoc.PrinterSettings = pStampante
            vDoc.DocumentName = pModello.Nome
            If pModello.Larghezza > 0 AndAlso pModello.Altezza > 0 Then
                ' Centimetres to hundredths of an inch.
                vDoc.DefaultPageSettings.PaperSize = New Printing.PaperSize(pModello.Nome, CInt(pModello.Larghezza / 2.54 * 100), CInt(pModello.Altezza / 2.54 * 100))
            End If
            vDoc.DefaultPageSettings.Landscape = Not pModello.OrientamentoVerticale
            AddHandler vDoc.PrintPage,
                Sub(sender As Object, e As Printing.PrintPageEventArgs)
                    Dim vTesto As String = ModelliTesto_ApplicaCampiUnione(vModelloTesto, ModelliTesto_GetCampiUnione(vElementi(vIndice)))
                    Using vCarattere As New Font("Arial", 10)
                        e.Graphics.DrawString(vTesto, vCarattere, Brushes.Black, e.MarginBounds)
                    End Using
                    vIndice += 1
                    e.HasMorePages = vIndice < vElementi.Count
                End Sub
            Try
                vDoc.Print()
                Return True
            Catch ex As Exception
                ScriviLog(TipoLog.Errore, "Stampa del modulo " & pModello.Nome & " non riuscita", ex.Message, "", ex)
                Return False
            End Try
        End Using
    End Function

#End Region

End Class
