''' <summary>
''' Un indirizzo (tabella Indirizzi) di una scheda: persona, studio o condominio. La scheda
''' proprietaria è data da Id_Oggetto, il testo "Id-NomeClasse" (es. "12-CPolizza") che le patch leggono.
''' </summary>
Public Class CIndirizzoBase
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        NomeTabella = "Indirizzi"
        DescrizioneTabella = "Indirizzi"
        NomeSingolo = "Indirizzo"
        NomeSequence = "Seq" & NomeTabella

        ElencoCampi.CreaEAggiungiCampoLinker("Id_Oggetto", PerFieldType.ftString, Nothing, "Elemento", 100, True, False, "", "", "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo_Indirizzo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo indirizzo", 0, True, False, 0, "TipiIndirizzi", "")
        ElencoCampi.CreaEAggiungiCampo("Presso", PerFieldType.ftString, 250, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Indirizzo", PerFieldType.ftString, 250, False, True, "", Nothing, "", Nothing, "").CampoDescrittivo = True
        ElencoCampi.CreaEAggiungiCampo("Numero_Civico", PerFieldType.ftString, 20, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("CAP", PerFieldType.ftString, 10, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Localita", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Comune", PerFieldType.ftString, 100, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Provincia", PerFieldType.ftString, 10, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Codice_Nazione", PerFieldType.ftString, 10, False, True, "IT", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Default_Per_Tipo", PerFieldType.ftStrBool, 1, False, True, "S", Nothing, "", Nothing, "")
    End Sub

    Public Property Presso As String
        Get
            Return getCampo("Presso").AsString
        End Get
        Set(value As String)
            getCampo("Presso").AsString = value
        End Set
    End Property

    Public Property Indirizzo As String
        Get
            Return getCampo("Indirizzo").AsString
        End Get
        Set(value As String)
            getCampo("Indirizzo").AsString = value
        End Set
    End Property

    Public Property NumeroCivico As String
        Get
            Return getCampo("Numero_Civico").AsString
        End Get
        Set(value As String)
            getCampo("Numero_Civico").AsString = value
        End Set
    End Property

    Public Property CAP As String
        Get
            Return getCampo("CAP").AsString
        End Get
        Set(value As String)
            getCampo("CAP").AsString = value
        End Set
    End Property

    Public Property Località As String
        Get
            Return getCampo("Localita").AsString
        End Get
        Set(value As String)
            getCampo("Localita").AsString = value
        End Set
    End Property

    Public Property Comune As String
        Get
            Return getCampo("Comune").AsString
        End Get
        Set(value As String)
            getCampo("Comune").AsString = value
        End Set
    End Property

    Public Property Provincia As String
        Get
            Return getCampo("Provincia").AsString
        End Get
        Set(value As String)
            getCampo("Provincia").AsString = value
        End Set
    End Property

    Public Property CodiceNazione As String
        Get
            Return getCampo("Codice_Nazione").AsString
        End Get
        Set(value As String)
            getCampo("Codice_Nazione").AsString = value
        End Set
    End Property

    Public Property DefaultPerTipo As Boolean
        Get
            Return getCampo("Default_Per_Tipo").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Default_Per_Tipo").AsBoolean = value
        End Set
    End Property

    Public Property LinkTipoIndirizzo As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Tipo_Indirizzo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Tipo_Indirizzo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' La scheda a cui appartiene l'indirizzo (persona, studio, condominio o polizza), letta dal suo Id e dalla
    ''' sua classe.
    ''' </summary>
    Public Property LinkOggetto As CPerElement
        Get
            Return DirectCast(getCampo("Id_Oggetto"), CPerLinkField).LinkedElement
        End Get
        Set(value As CPerElement)
            DirectCast(getCampo("Id_Oggetto"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Vero per un indirizzo in Italia: nazione vuota o "IT" e provincia diversa da "EE".
    ''' </summary>
    Public ReadOnly Property IsIndirizzoItaliano As Boolean
        Get
            Return (CodiceNazione = "" OrElse CodiceNazione.ToUpper = "IT") AndAlso Provincia.ToUpper <> "EE"
        End Get
    End Property

    ''' <summary>
    ''' "CAP Comune (PR)" con la località prima del comune se diversa.
    ''' </summary>
    Public Function GetStringaLuogo() As String
        Dim vLuogo As String = Comune
        If Località <> "" AndAlso Località.ToLower <> Comune.ToLower Then vLuogo = Txt_ConcatenaStringa(Località, Comune, " - ")
        vLuogo = Txt_ConcatenaStringa(CAP, vLuogo, " ")
        If Provincia <> "" Then vLuogo = Txt_ConcatenaStringa(vLuogo, "(" & Provincia.ToUpper & ")", " ")
        If Not IsIndirizzoItaliano AndAlso CodiceNazione <> "" Then vLuogo = Txt_ConcatenaStringa(vLuogo, CodiceNazione.ToUpper, " - ")
        Return vLuogo
    End Function

    ''' <summary>
    ''' L'indirizzo in una riga ("Via Roma 1 - 00100 Roma (RM)") o, con pSuPiùRighe, su due righe
    ''' (via e luogo). pIncludiPresso antepone il "c/o"; pIncludiTipo il tipo di indirizzo.
    ''' </summary>
    Public Function StringaIndirizzo(Optional ByVal pSuPiùRighe As Boolean = False, Optional ByVal pIncludiPresso As Boolean = False, Optional ByVal pIncludiTipo As Boolean = False) As String
        Dim vSep As String = If(pSuPiùRighe, vbCrLf, " - ")
        Dim vVia As String = Txt_ConcatenaStringa(Indirizzo, NumeroCivico, " ")
        Dim vRet As String = ""

        If pIncludiTipo AndAlso AssignedAndSet(LinkTipoIndirizzo) Then vRet = LinkTipoIndirizzo.Descrizione & ": "
        If pIncludiPresso AndAlso Presso <> "" Then vRet &= "c/o " & Presso & vSep
        vRet &= Txt_ConcatenaStringa(vVia, GetStringaLuogo(), vSep)
        Return vRet
    End Function

    ''' <summary>
    ''' Completa l'indirizzo dopo averne impostato i campi: nazione italiana se mancante, provincia in
    ''' maiuscolo, descrizioni ricalcolate.
    ''' </summary>
    Public Sub Completa()
        If CodiceNazione = "" Then CodiceNazione = "IT"
        Provincia = Provincia.ToUpper.Trim
        SysDescrizioneBreve = CreaDescrizioneBreve(False)
        SysDescrizioneLunga = CreaDescrizioneLunga(False)
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vRet As String = StringaIndirizzo(False, False, False)
        If vRet = "" Then Return MyBase.CreaDescrizioneBreve(vFromEditor)
        Return vRet
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Return StringaIndirizzo(False, True, True)
    End Function

    ''' <summary>
    ''' Copia l'indirizzo in vClonedEl; un indirizzo che ha già un tipo lo tiene (la residenza copiata nel domicilio e
    ''' nell'indirizzo postale di una scheda nuova, come fanno le importazioni), uno senza tipo prende questo.
    ''' </summary>
    Public Overloads Overrides Function Clona(vInEditor As Boolean, vClonedEl As CPerElement, Optional vJoinFieldName As String = "", Optional vAncheFigli As Boolean = True,
                                              Optional vCheckForClone As Boolean = False, Optional vCloneMasterGuid As Boolean = False,
                                              Optional ByRef pLog As List(Of CMessaggio) = Nothing) As Boolean
        Dim vTipo As CPerLinkField = If(vClonedEl Is Nothing, Nothing, TryCast(vClonedEl.getCampo("Id_Tipo_Indirizzo"), CPerLinkField))
        Dim vTipoDestinazione As Object = If(vTipo Is Nothing OrElse vTipo.Vuoto, Nothing, vTipo.ValoreMemorizzato)
        If Not MyBase.Clona(vInEditor, vClonedEl, vJoinFieldName, vAncheFigli, vCheckForClone, vCloneMasterGuid, pLog) Then Return False
        If vTipoDestinazione IsNot Nothing Then vTipo.ImpostaValore(vTipoDestinazione, False)
        Return True
    End Function

End Class
