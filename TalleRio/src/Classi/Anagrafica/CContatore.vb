''' <summary>
''' Un contatore (acqua, gas, calore...) di un condominio: le sue letture (CContatore_Lettura) servono
''' a ripartire i consumi.
''' </summary>
Public Class CContatore
    Inherits CPerElement

    ''' <summary>
    ''' Cached collection of this meter's readings; the Letture getter fills it through
    ''' ElencoDettagli.Carica on each access.
    ''' </summary>
    Private fCollLetture As CPerDetails

    Public Sub New()
        MyBase.New()
        ' The sequence name is built from the table name, so it comes out as "SeqContatori";
        ' changing NomeTabella changes the sequence too.
        NomeTabella = "Contatori"
        DescrizioneTabella = "Contatori"
        NomeSingolo = "Contatore"
        NomeSequence = "Seq" & NomeTabella

        ' Linker field to CCondominio; LinkCondominio casts it to CPerLinkField, so the field must
        ' stay a linker or that property will fail.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, False, False, 0, "", "")
        ' Nome is the descriptive field of the record; VerificaElemento rejects a blank name
        ' before the base checks run.
        ElencoCampi.CreaEAggiungiCampo("Nome", PerFieldType.ftString, 250, False, False, "", Nothing, "", Nothing, "").CampoDescrittivo = True
        ElencoCampi.CreaEAggiungiCampo("Matricola", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Numero_Utenza", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Annotazioni", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
        ' Single-character string-boolean whose default is "S"; no property in this class reads or
        ' writes it.
        ElencoCampi.CreaEAggiungiCampo("Abilita_Lettura", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
    End Sub

    Public Property Nome As String
        Get
            Return getCampo("Nome").AsString
        End Get
        Set(value As String)
            getCampo("Nome").AsString = value
        End Set
    End Property

    Public Property Matricola As String
        Get
            Return getCampo("Matricola").AsString
        End Get
        Set(value As String)
            getCampo("Matricola").AsString = value
        End Set
    End Property

    Public Property NumeroUtenza As String
        Get
            Return getCampo("Numero_Utenza").AsString
        End Get
        Set(value As String)
            getCampo("Numero_Utenza").AsString = value
        End Set
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Registers the "Letture" detail after the base details: readings of type CContatore_Lettura
    ''' whose Id_Contatore equals this meter's Id, sorted by Data.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(ByVal vSender As Object)
        Dim vJoins As New CPerListaJoins
        MyBase.DoLoadDetails(vSender)
        vJoins.Add(New CPerJoin("Id_Contatore", getCampo("Id")))
        DirectCast(vSender, CPerCollDetails).AggiungiDettagli(0, 0, GetType(CContatore_Lettura), vJoins, "Letture").ListaOrdinamenti.Add("Data")
    End Sub

    ''' <summary>
    ''' Loads fCollLetture through the detail registered in DoLoadDetails and returns it.
    ''' </summary>
    Public ReadOnly Property Letture As CPerDetails
        Get
            ElencoDettagli.Carica(fCollLetture, GetType(CContatore_Lettura))
            Return fCollLetture
        End Get
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' From the editor the name comes from the control's current value, so the description
        ' follows unsaved edits.
        If vFromEditor Then Return CStr(getCampo("Nome").GetControlValueValido)
        Return Nome
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim vRet As String = CreaDescrizioneBreve(vFromEditor)
        ' Each present code is appended with " - ": Nome "Acqua", Matricola "123", no utenza gives
        ' "Acqua - matr. 123".
        If Matricola <> "" Then vRet = Txt_ConcatenaStringa(vRet, "matr. " & Matricola, " - ")
        If NumeroUtenza <> "" Then vRet = Txt_ConcatenaStringa(vRet, "utenza " & NumeroUtenza, " - ")
        Return vRet
    End Function

    Public Overrides Function VerificaElemento(vSender As Object) As Boolean
        ' Trim makes a name of only spaces count as missing.
        If Trim(CStr(getCampo("Nome").GetControlValueValido)) = "" Then
            MSMsgBox("Attenzione! E' necessario specificare il nome del contatore.", Me, vbCritical)
            Return False
        End If
        Return MyBase.VerificaElemento(vSender)
    End Function

End Class
