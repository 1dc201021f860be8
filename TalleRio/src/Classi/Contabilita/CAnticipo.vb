''' <summary>
''' An advance the studio paid for a condominium (revenue stamps, stationery, other), with its
''' cause from the TipiAnticipi catalogue; Rimborsato is set once the condominium paid it back,
''' through the expense entry LinkRegistrazioneContabile when it was charged in the accounts.
''' </summary>
Public Class CAnticipo
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        DescrizioneTabella = "Anticipi"
        NomeTabella = "Anticipi"
        NomeSingolo = "Anticipo"
        ' The sequence name is built from the table name, so it reads "SeqAnticipi".
        NomeSequence = "Seq" & NomeTabella

        With ElencoCampi
            .CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, False, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Causale", PerFieldType.ftInteger, GetType(CCatalogo), "Causale", 0, False, False, 0, "TipiAnticipi", Nothing)
            ' A new advance is dated today. This date is also what CreaRegistrazione falls back on
            ' and the lower bound for the repayment date.
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, Today.Date, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "").CampoDescrittivo = True
            .CreaEAggiungiCampo("Importo", PerFieldType.ftCurrency, 0, False, False, 0, Nothing, "", Nothing, "")
            ' Stored as a one-character text flag, "N" by default, and read as a Boolean through
            ' AsBoolean.
            .CreaEAggiungiCampo("Rimborsato", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
            ' Starts empty. This class treats Date.MinValue as "no repayment date", and CheckDati
            ' keeps the date empty while Rimborsato is off.
            .CreaEAggiungiCampo("Data_Rimborso", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "", Nothing, "")
            .CreaEAggiungiCampoLinker("Id_Registrazione_Contabile", PerFieldType.ftInteger, GetType(CRegistrazioneContabile), "Registrazione", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampo("Annotazioni", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
        End With
    End Sub

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCausale As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Causale"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Causale"), CPerLinkField).LinkedElement = value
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

    Public Property Descrizione As String
        Get
            Return Me.getCampo("Descrizione").AsString
        End Get
        Set(value As String)
            Me.getCampo("Descrizione").AsString = value
        End Set
    End Property

    Public Property Importo As Decimal
        Get
            Return Me.getCampo("Importo").AsCurrency
        End Get
        Set(value As Decimal)
            Me.getCampo("Importo").AsCurrency = value
        End Set
    End Property

    Public Property Rimborsato As Boolean
        Get
            Return Me.getCampo("Rimborsato").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Rimborsato").AsBoolean = value
        End Set
    End Property

    Public Property DataRimborso As Date
        Get
            Return Me.getCampo("Data_Rimborso").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Rimborso").AsDateTime = value
        End Set
    End Property

    Public Property LinkRegistrazioneContabile As CRegistrazioneContabile
        Get
            Return DirectCast(Me.getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRegistrazioneContabile)
            DirectCast(Me.getCampo("Id_Registrazione_Contabile"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Annotazioni As String
        Get
            Return Me.getCampo("Annotazioni").AsString
        End Get
        Set(value As String)
            Me.getCampo("Annotazioni").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Charges the advance to the condominium as an expense entry of pEsercizio on sub-account
    ''' pSottocapitolo, dated pData, and links it (neither is saved).
    ''' </summary>
    Public Function CreaRegistrazione(ByVal pEsercizio As CEsercizio, ByVal pSottocapitolo As CSottocapitolo, ByVal pData As Date) As CRegistrazioneContabile
        Dim lReg As New CRegistrazioneContabile
        lReg.LinkEsercizio = pEsercizio
        ' The entry type is the first of the global TipiRegistrazione collection whose Valore
        ' field equals the integer of eTRC_Consuntivo written as text.
        lReg.LinkTipo = MainDB.TrovaCollezioneGlobale("TipiRegistrazione").TrovaIlPrimoDalValoreDelCampo("Valore", CStr(CInt(eTipoRegistrazioneContabile.eTRC_Consuntivo)), False, "", False, "")
        ' Date.MinValue stands for "no date given": the entry then takes the advance's own date.
        lReg.Data = If(pData = Date.MinValue, Me.Data, pData)
        lReg.Descrizione = Me.CreaDescrizioneBreve()
        ' The number is asked for only after the year, type, date and description are set on the
        ' entry.
        lReg.Numero = lReg.GetNuovoNumeroRegistrazione()
        ' One detail line on pSottocapitolo carries the whole amount, so the line and the entry
        ' show the same Importo: an advance of 25 gives a line of 25 and an entry of 25.
        Dim lRiga As CRegistrazioneContabile_Dettaglio = lReg.Dettagli.AggiungiNuovo()
        lRiga.LinkSottocapitolo = pSottocapitolo
        lRiga.Descrizione = lReg.Descrizione
        lRiga.Importo = Me.Importo
        lReg.Importo = Me.Importo
        ' Calling this twice builds a second entry and the link moves to the newer one; the first
        ' entry is left as it was.
        Me.LinkRegistrazioneContabile = lReg
        Return lReg
    End Function

    Public Overrides Function VerificaElemento(ByVal vSender As Object) As Boolean
        ' The checks run in order and stop at the first failure, which shows one message box. The
        ' base check runs only when all of them pass.
        If Not AssignedAndSet(Me.LinkCondominio) Then
            MSMsgBox("Indicare il condominio dell'anticipo", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        If Not AssignedAndSet(Me.LinkCausale) Then
            MSMsgBox("Indicare la causale dell'anticipo", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        ' Zero is rejected as well as negative amounts.
        If Me.Importo <= 0 Then
            MSMsgBox("L'importo dell'anticipo deve essere maggiore di zero", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        ' Only a paid-back advance that has a repayment date is compared. A repayment on the same
        ' day as the advance passes, since the test is for strictly earlier.
        If Me.Rimborsato AndAlso Me.DataRimborso <> Date.MinValue AndAlso Me.DataRimborso < Me.Data Then
            MSMsgBox("La data di rimborso precede la data dell'anticipo", Me, MsgBoxStyle.Exclamation)
            Return False
        End If
        Return MyBase.VerificaElemento(vSender)
    End Function

    Friend Overrides Function CheckDati(ByVal vFermaSuErrore As Boolean, ByVal vSender As Object) As Boolean
        ' The date is filled in before VerificaElemento runs, so the check sees the final value. A
        ' paid-back advance with no date gets today, and if the advance itself is dated after
        ' today it is then rejected.
        If Me.Rimborsato AndAlso Me.DataRimborso = Date.MinValue Then Me.DataRimborso = Today.Date
        ' Because the date is cleared when Rimborsato is off, a repayment date never stays on an
        ' advance that was not paid back.
        If Not Me.Rimborsato Then Me.DataRimborso = Date.MinValue
        If Not VerificaElemento(vSender) Then Return False
        Return MyBase.CheckDati(vFermaSuErrore, vSender)
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lTesto As String = Me.Descrizione
        ' The advance's own description comes first, and the cause's description is used only when
        ' it is empty. With both empty the text is "Anticipo ", then " del " and the date.
        If lTesto = "" AndAlso AssignedAndSet(Me.LinkCausale) Then lTesto = Me.LinkCausale.Descrizione
        Return "Anticipo " & lTesto & " del " & FormattaData(Me.Data, eTipoFormatoData.eTFD_Italiano)
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim lTesto As String = CreaDescrizioneBreve(vFromEditor) & " - " & FormattaValuta(Me.Importo, True)
        ' The condominium's short description goes in front, giving "<condominium>: Anticipo
        ' <text> del <date> - <amount>".
        If AssignedAndSet(Me.LinkCondominio) Then lTesto = Me.LinkCondominio.CreaDescrizioneBreve() & ": " & lTesto
        Return lTesto
    End Function
End Class
