''' <summary>
''' A file attached to any object of the program (LinkOggetto: Id_Oggetto and the class name), with
''' its type, date and description; the path is kept relative to the shared folder when it lies in it.
''' </summary>
Public Class CAllegato
    Inherits CPerElement

    ''' <summary>
    ''' Loaded by DirittiGecoonline on first read through ElencoDettagli.
    ''' </summary>
    Private fCollDiritti As CPerDetails
    ''' <summary>
    ''' A cache of the linked object; the LinkOggetto getter reloads it whenever Id_Oggetto no
    ''' longer matches its Id.
    ''' </summary>
    Private fOggetto As CPerElement

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Allegati"
        NomeTabella = "Allegati"
        NomeSingolo = "Allegato"
        ' The sequence name is "Seq" followed by the table name, giving "SeqAllegati".
        NomeSequence = "Seq" & NomeTabella

        With ElencoCampi
            ' Id_Oggetto and Classe_Elemento together identify the owner of any class; the
            ' LinkOggetto setter keeps them in step.
            .CreaEAggiungiCampo("Id_Oggetto", PerFieldType.ftInteger, 0, False, False, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Classe_Elemento", PerFieldType.ftString, 100, False, False, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo allegato", 0, True, False, 0, "TipiAllegato", Nothing)
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, Today.Date, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Data_Fine_Val", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Percorso", PerFieldType.ftPath, -1, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Barcode", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Gecoonline", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Id_Cartella_GeCoOnline", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Id_Esterno", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Is_MisterDoc", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Stato_Barcode", PerFieldType.ftInteger, 0, False, True, 0, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Tag", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
        End With

        ' This field is not stored; its value is computed by CalcolaRiferimentoOggetto each time
        ' it is asked for.
        ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_RiferimentoOggetto").EventManager.OnCalcolaCampo = AddressOf CalcolaRiferimentoOggetto
    End Sub

    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        MyBase.DoLoadDetails(vSender)
        Dim lDS As CPerCollDetails = CType(vSender, CPerCollDetails)
        Dim lJoins As New CPerListaJoins
        ' Rights are the CDiritto rows whose Id_Allegato equals this attachment's Id, registered
        ' as the "Diritti" detail.
        lJoins.Add(New CPerJoin("Id_Allegato", Me.getCampo("Id")))
        lDS.AggiungiDettagli(0, 0, GetType(CDiritto), lJoins, "Diritti")
    End Sub

    ''' <summary>Who may see the attachment on the online site.</summary>
    Public ReadOnly Property DirittiGecoonline As CPerDetails
        Get
            ElencoDettagli.Carica(Me.fCollDiritti, GetType(CDiritto), True)
            Return Me.fCollDiritti
        End Get
    End Property

    Public Function GetDirittiGecoonline() As CPerCollection
        ' Only the valid rights are returned.
        Return Me.DirittiGecoonline.Validi(True)
    End Function

    ''' <summary>In memory only: a caller's tag (e.g. the file name to propose).</summary>
    Public Property TAG As String = ""
    ''' <summary>In memory only: state changes are not shown while the attachment is handled.</summary>
    Public Property HideState As Boolean

    Public Property ClasseElemento As String
        Get
            Return Me.getCampo("Classe_Elemento").AsString
        End Get
        Set(value As String)
            Me.getCampo("Classe_Elemento").AsString = value
        End Set
    End Property

    Public Property LinkTipo As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo"), CPerLinkField).LinkedElement = value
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

    Public Property Data As Date
        Get
            Return Me.getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data").AsDateTime = value
        End Set
    End Property

    Public Property DataFineValidità As Date
        Get
            Return Me.getCampo("Data_Fine_Val").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Fine_Val").AsDateTime = value
        End Set
    End Property

    Public Property Percorso As String
        Get
            Return Me.getCampo("Percorso").AsString
        End Get
        Set(value As String)
            Me.getCampo("Percorso").AsString = value
        End Set
    End Property

    Public Property Barcode As String
        Get
            Return Me.getCampo("Barcode").AsString
        End Get
        Set(value As String)
            Me.getCampo("Barcode").AsString = value
        End Set
    End Property

    Public Property Gecoonline As Boolean
        Get
            Return Me.getCampo("Gecoonline").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Gecoonline").AsBoolean = value
        End Set
    End Property

    Public Property IdCartellaGeCoOnline As String
        Get
            Return Me.getCampo("Id_Cartella_GeCoOnline").AsString
        End Get
        Set(value As String)
            Me.getCampo("Id_Cartella_GeCoOnline").AsString = value
        End Set
    End Property

    Public Property IdEsterno As String
        Get
            Return Me.getCampo("Id_Esterno").AsString
        End Get
        Set(value As String)
            Me.getCampo("Id_Esterno").AsString = value
        End Set
    End Property

    Public Property IsMisterDoc As Boolean
        Get
            Return Me.getCampo("Is_MisterDoc").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Is_MisterDoc").AsBoolean = value
        End Set
    End Property

    ''' <summary>The object the file is attached to (loaded from Id_Oggetto and its class name).</summary>
    Public Property LinkOggetto As CPerElement
        Get
            ' Checking against the current Id_Oggetto means that editing the field directly forces
            ' a reload. An unknown class name or an Id of 0 leaves the result Nothing.
            If fOggetto Is Nothing OrElse fOggetto.Id <> Me.getCampo("Id_Oggetto").AsInteger Then
                fOggetto = Nothing
                Dim lTipo As Type = Nothing
                If Me.ClasseElemento <> "" Then lTipo = CGestoreDB.TrovaTipoElemento(Me.ClasseElemento)
                If lTipo IsNot Nothing AndAlso Me.getCampo("Id_Oggetto").AsInteger <> 0 Then
                    ' The object is read from the database by its resolved type and Id.
                    fOggetto = MainDB.CreaECaricaElemento(lTipo, Me.getCampo("Id_Oggetto").AsInteger)
                End If
            End If
            Return fOggetto
        End Get
        Set(value As CPerElement)
            ' The runtime type name is stored, which TrovaTipoElemento maps back to a type on the
            ' next load. Setting Nothing clears both fields.
            fOggetto = value
            If value Is Nothing Then
                Me.getCampo("Id_Oggetto").AsInteger = 0
                Me.ClasseElemento = ""
            Else
                Me.getCampo("Id_Oggetto").AsInteger = value.Id
                Me.ClasseElemento = value.GetType.Name
            End If
        End Set
    End Property

    ''' <summary>The condominium and year of the object the file is attached to.</summary>
    Public ReadOnly Property GetDatiPadre As STRUCT_DatiPadreAllegato
        Get
            Dim lDati As New STRUCT_DatiPadreAllegato
            Dim lOggetto As Object = Me.LinkOggetto
            If lOggetto Is Nothing Then Return lDati
            ' A condominium fills only LinkCondominio. A year or an accounting entry fills the
            ' year and that year's condominium.
            If TypeOf lOggetto Is CCondominio Then
                lDati.LinkCondominio = lOggetto
            ElseIf TypeOf lOggetto Is CEsercizio Then
                lDati.LinkEsercizio = lOggetto
                lDati.LinkCondominio = CType(lOggetto, CEsercizio).LinkCondominio
            ElseIf TypeOf lOggetto Is CRegistrazioneContabile Then
                lDati.LinkEsercizio = CType(lOggetto, CRegistrazioneContabile).LinkEsercizio
                If Assigned(lDati.LinkEsercizio) Then lDati.LinkCondominio = lDati.LinkEsercizio.LinkCondominio
            Else
                ' Any other object is read through its Id_Esercizio field, else its Id_Condominio
                ' field. An object with Id_Esercizio 0 and Id_Condominio 5 gives only condominium
                ' 5.
                Dim lCampo As CField = CType(lOggetto, CPerElement).getCampo("Id_Esercizio")
                If lCampo IsNot Nothing AndAlso lCampo.AsInteger <> 0 Then
                    lDati.LinkEsercizio = MainDB.CreaECaricaElemento(GetType(CEsercizio), lCampo.AsInteger)
                    If Assigned(lDati.LinkEsercizio) Then lDati.LinkCondominio = lDati.LinkEsercizio.LinkCondominio
                Else
                    lCampo = CType(lOggetto, CPerElement).getCampo("Id_Condominio")
                    If lCampo IsNot Nothing AndAlso lCampo.AsInteger <> 0 Then lDati.LinkCondominio = MainDB.CreaECaricaElemento(GetType(CCondominio), lCampo.AsInteger)
                End If
            End If
            Return lDati
        End Get
    End Property

    ''' <summary>The file's full path: Percorso itself when absolute, else inside the shared folder.</summary>
    Public Function GetPercorsoCompleto() As String
        ' An empty or rooted path is returned unchanged. "Docs\a.pdf" becomes that name inside the
        ' shared folder.
        If Me.Percorso = "" OrElse IO.Path.IsPathRooted(Me.Percorso) Then Return Me.Percorso
        Return IO.Path.Combine(CartellaCondivisa_GetPercorso(False, ""), Me.Percorso)
    End Function

    ''' <summary>A description from the object attached to: its long description.</summary>
    Public Function ProponiDescrizioneDaOggettoCollegato() As String
        ' Without a linked object the current description is kept.
        If Assigned(Me.LinkOggetto) Then Return Me.LinkOggetto.CreaDescrizioneLunga()
        Return Me.Descrizione
    End Function

    ''' <summary>A date from the object attached to: its Data field when it has one, else today.</summary>
    Public Function ProponiDataDaOggettoCollegato() As Date
        If Assigned(Me.LinkOggetto) Then
            Dim lCampo As CField = Me.LinkOggetto.getCampo("Data")
            ' A Data field holding Date.MinValue counts as missing, so today's date is proposed
            ' instead.
            If lCampo IsNot Nothing AndAlso lCampo.AsDateTime <> Date.MinValue Then Return lCampo.AsDateTime
        End If
        Return Today.Date
    End Function

    ''' <summary>"object kind - object description".</summary>
    Public Sub CalcolaRiferimentoOggetto(ByRef Sender As Object)
        If Assigned(Me.LinkOggetto) Then
            ' The value is returned through the ByRef Sender, as the calculated-field callback
            ' expects.
            Sender = Me.LinkOggetto.NomeSingolo & " - " & Me.LinkOggetto.CreaDescrizioneBreve()
        Else
            Sender = ""
        End If
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Txt_ConcatenaStringa(FormattaData(Me.Data, eTipoFormatoData.eTFD_Italiano), Me.Descrizione, " - ")
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' Declared as Object because CalcolaRiferimentoOggetto takes its result ByRef As Object.
        Dim lRif As Object = ""
        CalcolaRiferimentoOggetto(lRif)
        Return Txt_ConcatenaStringa(Me.CreaDescrizioneBreve(vFromEditor), CStr(lRif), " - ")
    End Function

    ''' <summary>An attachment needs a file and the object it belongs to.</summary>
    Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
        If Me.Percorso.Trim = "" Then
            MSMsgBox("Indicare il file da allegare", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        ' If the object was linked while still new, its Id was 0 when the setter ran. Once the
        ' object has an Id, that Id is copied here before saving.
        If Me.getCampo("Id_Oggetto").AsInteger = 0 AndAlso fOggetto IsNot Nothing AndAlso fOggetto.Id <> 0 Then Me.getCampo("Id_Oggetto").AsInteger = fOggetto.Id
        Return MyBase.VerificaElemento(vSender)
    End Function

    Friend Overrides Function CheckDati(ByVal vFermaSuErrore As Boolean, ByVal vSender As Object) As Boolean
        ' CheckDati runs VerificaElemento first, so the same file and owner checks apply on both
        ' validation routes.
        If Not VerificaElemento(vSender) Then Return False
        Return MyBase.CheckDati(vFermaSuErrore, vSender)
    End Function
End Class
