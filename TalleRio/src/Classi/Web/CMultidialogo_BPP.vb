''' <summary>
''' Un gruppo di bollettini postali premarcati (flusso telematico) da spedire con un flusso di
''' postalizzazione e l'autorizzazione alla stampa in proprio scelta. Tabella MultidialogoBPP.
''' </summary>
Public Class CMultidialogo_BPP
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        ' NomeSequence is derived from the table name, giving "SeqMultidialogoBPP".
        NomeTabella = "MultidialogoBPP"
        DescrizioneTabella = "Multidialogo - bollettini premarcati"
        NomeSingolo = "Postalizzazione - bollettini premarcati"
        NomeSequence = "Seq" & NomeTabella

        ' Id_Multidialogo_Flusso links the group to its dispatch flow. Id_BPP links the telematic
        ' slip group, labelled "Bollettini". Autorizzazione holds the authorization text.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Multidialogo_Flusso", PerFieldType.ftInteger, GetType(CMultidialogo_Flusso), "", 0, False, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampoLinker("Id_BPP", PerFieldType.ftInteger, GetType(CFlussoTelematico_Gruppo), "Bollettini", 0, True, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampo("Autorizzazione", PerFieldType.ftString, 255, False, True, "", Nothing, "", Nothing, "")
    End Sub

    Public Property LinkFlusso As CMultidialogo_Flusso
        Get
            Return DirectCast(getCampo("Id_Multidialogo_Flusso"), CPerLinkField).LinkedElement
        End Get
        Set(value As CMultidialogo_Flusso)
            DirectCast(getCampo("Id_Multidialogo_Flusso"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkBPP As CFlussoTelematico_Gruppo
        Get
            Return DirectCast(getCampo("Id_BPP"), CPerLinkField).LinkedElement
        End Get
        Set(value As CFlussoTelematico_Gruppo)
            DirectCast(getCampo("Id_BPP"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>L'uuid dell'autorizzazione alla stampa in proprio dei bollettini.</summary>
    Public Property Autorizzazione As String
        Get
            Return getCampo("Autorizzazione").AsString
        End Get
        Set(value As String)
            getCampo("Autorizzazione").AsString = value
        End Set
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Uses the linked slip group's description. With no group linked it falls back to the
        ' singular name "Postalizzazione - bollettini premarcati".
        If AssignedAndSet(LinkBPP) Then Return LinkBPP.Descrizione
        Return NomeSingolo
    End Function

End Class
