''' <summary>
''' Riga (senza tabella) della scelta dei recapiti a cui inviare una comunicazione: una persona, il
''' recapito o l'indirizzo scelto e i destinatari che vi confluiscono (ElementiCollegati). La Chiave
''' raggruppa i destinatari della stessa persona con lo stesso recapito.
''' </summary>
Public Class CAssociaRecapitoAnagrafica
    Inherits CVirtualElement

    ''' <summary>
    ''' The linked elements live outside the row's fields. The collection is created once with the
    ''' row, and callers fill it through ElementiCollegati.
    ''' </summary>
    Private ReadOnly fElementiCollegati As New CPerCollection(True)

    ''' <summary>
    ''' No table name and no sequence are set. The row exists only in memory while the recipients
    ''' are being chosen.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeTabella = ""
        DescrizioneTabella = "Associazioni di recapiti alle anagrafiche"
        NomeSingolo = "Recapito dell'anagrafica"

        ' Nothing in this class builds Chiave. Whoever groups the recipients must set it, one
        ' value per person and recapito.
        ElencoCampi.CreaEAggiungiCampo("Chiave", PerFieldType.ftString, -1, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Anagrafica", 0, True, False, 0, "", "")
        ' The Tipo recapito link takes its entries from the TipiRecapiti catalogue.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Categoria_Recapito", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo recapito", 0, True, False, 0, "TipiRecapiti", "")
        ' A row may carry a recapito, an indirizzo or both. CreaDescrizioneBreve shows the
        ' recapito when both are set.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Recapito", PerFieldType.ftInteger, GetType(CRecapito), "Recapito", 0, True, False, 0, "", "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Indirizzo", PerFieldType.ftInteger, GetType(CIndirizzo), "Indirizzo", 0, True, False, 0, "", "")
        ' Selezionato defaults to True, so every new row starts selected until the user clears it.
        ElencoCampi.CreaEAggiungiCampo("Selezionato", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "", Nothing, "")
    End Sub

    Public Property Chiave As String
        Get
            Return getCampo("Chiave").AsString
        End Get
        Set(value As String)
            getCampo("Chiave").AsString = value
        End Set
    End Property

    Public Property Selezionato As Boolean
        Get
            Return getCampo("Selezionato").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Selezionato").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' I destinatari (o gli altri elementi) che usano questo recapito.
    ''' </summary>
    Public Function ElementiCollegati() As CPerCollection
        ' This returns the field itself, not a copy. Anything added through it stays with this
        ' row.
        Return fElementiCollegati
    End Function

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkCategoriaRecapito As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Categoria_Recapito"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Categoria_Recapito"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkRecapito As CRecapito
        Get
            Return DirectCast(getCampo("Id_Recapito"), CPerLinkField).LinkedElement
        End Get
        Set(value As CRecapito)
            DirectCast(getCampo("Id_Recapito"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property LinkIndirizzo As CIndirizzo
        Get
            Return DirectCast(getCampo("Id_Indirizzo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CIndirizzo)
            DirectCast(getCampo("Id_Indirizzo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' The description is the person's name joined to the chosen contact. For example, a row with
    ''' only an indirizzo shows the name, then " - ", then the address string. A row with neither
    ''' shows "(nessun recapito)". The name part stays empty when no anagrafica is linked.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim vNome As String = ""
        Dim vRecapito As String = ""
        If AssignedAndSet(LinkAnagrafica) Then vNome = LinkAnagrafica.CreaDescrizioneBreve
        If AssignedAndSet(LinkRecapito) Then
            ' The recapito is shown by its ValoreVoce, which is checked before the indirizzo.
            vRecapito = LinkRecapito.ValoreVoce
        ElseIf AssignedAndSet(LinkIndirizzo) Then
            vRecapito = LinkIndirizzo.StringaIndirizzo(False, False, False)
        Else
            vRecapito = "(nessun recapito)"
        End If
        Return Txt_ConcatenaStringa(vNome, vRecapito, " - ")
    End Function

End Class
