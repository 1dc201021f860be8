''' <summary>
''' Un fornitore da cui arrivano fatture telematiche: codice fiscale, partita IVA, ragione sociale,
''' identificatore (CF - P.IVA) e il fornitore dell'archivio a cui corrisponde.
''' </summary>
Public Class CFattureTelematiche_Fornitore
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Gestore", PerFieldType.ftInteger, GetType(CGestoreFattureTelematiche), "", 0, True)
        ElencoCampi.CreaEAggiungiCampo("Codice_Fiscale", PerFieldType.ftString, 20, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Partita_IVA", PerFieldType.ftString, 20, False, True, "")
        ElencoCampi.CreaEAggiungiCampo("Ragione_Sociale", PerFieldType.ftString, -1, False, True, "").CampoDescrittivo = True
        ElencoCampi.CreaEAggiungiCampo("Identificatore", PerFieldType.ftString, 50, False, True, "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Fornitore", 0, True)
    End Sub

    Public Property LinkGestore As CGestoreFattureTelematiche
        Get
            Return getCampo("Id_Gestore").LinkedElement
        End Get
        Set(value As CGestoreFattureTelematiche)
            getCampo("Id_Gestore").LinkedElement = value
        End Set
    End Property

    Public Property CodiceFiscale As String
        Get
            Return getCampo("Codice_Fiscale").AsString
        End Get
        Set(value As String)
            getCampo("Codice_Fiscale").AsString = value
        End Set
    End Property

    Public Property PartitaIVA As String
        Get
            Return getCampo("Partita_IVA").AsString
        End Get
        Set(value As String)
            getCampo("Partita_IVA").AsString = value
        End Set
    End Property

    Public Property RagioneSociale As String
        Get
            Return getCampo("Ragione_Sociale").AsString
        End Get
        Set(value As String)
            getCampo("Ragione_Sociale").AsString = value
        End Set
    End Property

    ''' <summary>CF e partita IVA come li confrontano flussi e fornitori ("CF - PIVA").</summary>
    Public Property Identificatore As String
        Get
            If getCampo("Identificatore").AsString = "" Then Return Txt_ConcatenaStringa(CodiceFiscale, PartitaIVA, " - ")
            Return getCampo("Identificatore").AsString
        End Get
        Set(value As String)
            getCampo("Identificatore").AsString = value
        End Set
    End Property

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return getCampo("Id_Anagrafica").LinkedElement
        End Get
        Set(value As CAnagrafica)
            getCampo("Id_Anagrafica").LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' Abbina il fornitore a quello dell'archivio: già abbinato va bene; altrimenti cerca i fornitori attivi con
    ''' lo stesso codice fiscale e partita IVA (poi con l'uno o l'altra). Uno solo trovato viene abbinato; nessuno o
    ''' più d'uno va nel LOG del gestore e dà False.
    ''' </summary>
    Public Function VerificaFornitoreGeCo(pGruppoLog As String) As Boolean
        If AssignedAndSet(LinkAnagrafica) Then Return True
        Dim vGestore As CGestoreFattureTelematiche = LinkGestore
        If vGestore Is Nothing Then vGestore = New CGestoreFattureTelematiche
        Dim vTrovati As CPerCollection = vGestore.GetFornitoriGeCo(CodiceFiscale, PartitaIVA, False)
        If vTrovati.Count = 0 Then vTrovati = vGestore.GetFornitoriGeCo(CodiceFiscale, PartitaIVA, True)
        If vTrovati.Count = 1 Then
            LinkAnagrafica = CType(vTrovati.Element(0), CAnagrafica)
            Return True
        End If
        Dim vRif As String = RagioneSociale & " (" & Identificatore & ")"
        If vTrovati.Count = 0 Then
            vGestore.LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Fornitore non trovato in archivio: " & vRif, pGruppoLog))
        Else
            vGestore.LOG.Add(New CMessaggio(My.Resources.Lvw_Errore16, "Fornitore presente più volte in archivio: " & vRif, pGruppoLog))
        End If
        Return False
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return Txt_ConcatenaStringa(RagioneSociale, Identificatore, " - ")
    End Function

End Class
