''' <summary>
''' Un file di fatture elettroniche ricevuto (dal servizio, dal sito o scelto a mano): identificativo del flusso,
''' prestatore e committente, percorsi (lavoro, archivio, XML da leggere), le fatture che contiene e il
''' documento XML letto (anche da un file firmato P7M).
''' </summary>
Public Class CEFATT_FlussoWeb
    Inherits CVirtualElement

    ''' <summary>
    ''' Kept in memory only and not among the registered fields. It is set by CaricaFileXML_P7M or
    ''' through XMLDocument.
    ''' </summary>
    Private mXMLDocument As Xml.XmlDocument
    ''' <summary>
    ''' Created on first access by Fatture.
    ''' </summary>
    Private mFatture As CPerCollection

    ''' <summary>
    ''' Data defaults to the text "null". The path and reference fields are registered with length
    ''' -1.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ElencoCampi.CreaEAggiungiCampo("Id_Flusso", PerFieldType.ftString, 100, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Anno", PerFieldType.ftInteger, 0, False, True, 0)
        ElencoCampi.CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, True, "null")
        ElencoCampi.CreaEAggiungiCampo("CF_Prestatore", PerFieldType.ftString, 20, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("PIVA_Prestatore", PerFieldType.ftString, 20, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("CF_Committente", PerFieldType.ftString, 20, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("PIVA_Committente", PerFieldType.ftString, 20, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Identificativo_Prestatore", PerFieldType.ftString, 50, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Riferimento_Documento", PerFieldType.ftString, -1, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Percorso_Archiviato", PerFieldType.ftPath, -1, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Percorso_Lavoro", PerFieldType.ftPath, -1, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Percorso_XML_Da_Leggere", PerFieldType.ftPath, -1, False, True, "")
    End Sub

    ''' <summary>
    ''' Private helper that reads and writes a named string field; most of the text properties below
    ''' go through it.
    ''' </summary>
    Private Property Testo(pCampo As String) As String
        Get
            Return getCampo(pCampo).AsString
        End Get
        Set(value As String)
            getCampo(pCampo).AsString = value
        End Set
    End Property

    Public Property IdFlusso As String
        Get
            Return Testo("Id_Flusso")
        End Get
        Set(value As String)
            Testo("Id_Flusso") = value
        End Set
    End Property

    Public Property Anno As Integer
        Get
            Return getCampo("Anno").AsInteger
        End Get
        Set(value As Integer)
            getCampo("Anno").AsInteger = value
        End Set
    End Property

    Public Property Data As Date
        Get
            Return getCampo("Data").AsDateTime
        End Get
        Set(value As Date)
            getCampo("Data").AsDateTime = value
        End Set
    End Property

    Public Property CF_Prestatore As String
        Get
            Return Testo("CF_Prestatore")
        End Get
        Set(value As String)
            Testo("CF_Prestatore") = value
        End Set
    End Property

    Public Property PIVA_Prestatore As String
        Get
            Return Testo("PIVA_Prestatore")
        End Get
        Set(value As String)
            Testo("PIVA_Prestatore") = value
        End Set
    End Property

    Public Property CF_Committente As String
        Get
            Return Testo("CF_Committente")
        End Get
        Set(value As String)
            Testo("CF_Committente") = value
        End Set
    End Property

    Public Property PIVA_Committente As String
        Get
            Return Testo("PIVA_Committente")
        End Get
        Set(value As String)
            Testo("PIVA_Committente") = value
        End Set
    End Property

    Public Property IdentificativoPrestatore As String
        Get
            Return Testo("Identificativo_Prestatore")
        End Get
        Set(value As String)
            Testo("Identificativo_Prestatore") = value
        End Set
    End Property

    Public Property RiferimentoDocumento As String
        Get
            Return Testo("Riferimento_Documento")
        End Get
        Set(value As String)
            Testo("Riferimento_Documento") = value
        End Set
    End Property

    Public Property PercorsoArchiviato As String
        Get
            Return Testo("Percorso_Archiviato")
        End Get
        Set(value As String)
            Testo("Percorso_Archiviato") = value
        End Set
    End Property

    Public Property PercorsoLavoro As String
        Get
            Return Testo("Percorso_Lavoro")
        End Get
        Set(value As String)
            Testo("Percorso_Lavoro") = value
        End Set
    End Property

    ''' <summary>Il file XML effettivamente letto (quello decodificato, per un file firmato).</summary>
    Public Property PercorsoXMLDaLeggere As String
        Get
            Return Testo("Percorso_XML_Da_Leggere")
        End Get
        Set(value As String)
            Testo("Percorso_XML_Da_Leggere") = value
        End Set
    End Property

    Public Property XMLDocument As Xml.XmlDocument
        Get
            Return mXMLDocument
        End Get
        Set(value As Xml.XmlDocument)
            mXMLDocument = value
        End Set
    End Property

    ''' <summary>Le fatture (CEFATT_FatturaWeb) del flusso.</summary>
    Public ReadOnly Property Fatture As CPerCollection
        Get
            ' Created empty, for CEFATT_FatturaWeb items, on first access.
            If mFatture Is Nothing Then mFatture = New CPerCollection(GetType(CEFATT_FatturaWeb))
            Return mFatture
        End Get
    End Property

    ''' <summary>La fattura del flusso con l'identificativo dato, creata se manca.</summary>
    Public Function GetFatturaWeb(pIdFattura As Integer) As CEFATT_FatturaWeb
        ' Linear search on IdFattura; the first match wins.
        For Each vF As CEFATT_FatturaWeb In Fatture
            If vF.IdFattura = pIdFattura Then Return vF
        Next
        ' The new invoice is linked to this flow but not added to Fatture. Two calls with the same
        ' unknown id therefore return two separate objects; the caller must add the one it keeps.
        Dim vNuova As New CEFATT_FatturaWeb
        vNuova.IdFattura = pIdFattura
        vNuova.LinkFlusso = Me
        Return vNuova
    End Function

    ''' <summary>La fattura del flusso con quel numero, data e (se indicato) tipo; Nothing se non c'è.</summary>
    Public Function GetDatoFatturaWeb(pNumero As String, pData As Date, pTipo As CCatalogo) As CEFATT_FatturaWeb
        For Each vF As CEFATT_FatturaWeb In Fatture
            ' Numbers match after Trim and ToLower, and a null pNumero counts as "": " FT/12 "
            ' matches "ft/12".
            If vF.Numero.Trim.ToLower <> If(pNumero, "").Trim.ToLower Then Continue For
            ' Only the calendar day is compared; the time part is ignored.
            If vF.Data.Date <> pData.Date Then Continue For
            ' The type filters only when both types are set. An invoice without a type matches any
            ' pTipo, and a Nothing pTipo matches any invoice.
            If AssignedAndSet(pTipo) AndAlso AssignedAndSet(vF.LinkTipo) AndAlso vF.LinkTipo.Id <> pTipo.Id Then Continue For
            Return vF
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Legge il file della fattura: un XML, o un P7M (firmato) che viene prima decodificato con OpenSSL in un XML
    ''' accanto al file. PercorsoXMLDaLeggere diventa il file XML letto. Gli errori vanno in pLog; False se il file
    ''' non si legge.
    ''' </summary>
    Public Function CaricaFileXML_P7M(pPercorso As String, ByRef pLog As List(Of CMessaggio), pGruppoLog As String) As Boolean
        Dim vXML As String = pPercorso
        Try
            If pPercorso.ToLower.EndsWith(".p7m") Then
                ' Strips ".p7m": "fattura.xml.p7m" becomes "fattura.xml", and "fattura.p7m"
                ' becomes "fattura", then "fattura.xml".
                vXML = pPercorso.Substring(0, pPercorso.Length - 4)
                If Not vXML.ToLower.EndsWith(".xml") Then vXML &= ".xml"
                Dim vErrore As String = ""
                ' An XML already present beside the signed file is reused without decoding again.
                If Not IO.File.Exists(vXML) Then
                    If Not OPENSSL_Decodifica(pPercorso, vXML, vErrore, True) Then
                        pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "File firmato non decodificabile: " & IO.Path.GetFileName(pPercorso) & If(vErrore <> "", " (" & vErrore & ")", ""), pGruppoLog))
                        Return False
                    End If
                End If
            End If
            Dim vDoc As New Xml.XmlDocument
            vDoc.PreserveWhitespace = False
            ' On any error in Load, the catch below runs before mXMLDocument and
            ' PercorsoXMLDaLeggere are touched, so both keep their earlier values.
            vDoc.Load(vXML)
            mXMLDocument = vDoc
            PercorsoXMLDaLeggere = vXML
            ' The working path defaults to the path received, so it points to the P7M for a signed
            ' file, not to the decoded XML.
            If PercorsoLavoro = "" Then PercorsoLavoro = pPercorso
            Return True
        Catch ex As Exception
            ' Any exception is logged under pGruppoLog with the XML file name and its message, and
            ' reported as False.
            pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, "File non leggibile: " & IO.Path.GetFileName(vXML) & " - " & ex.Message, pGruppoLog))
            Return False
        End Try
    End Function

End Class
