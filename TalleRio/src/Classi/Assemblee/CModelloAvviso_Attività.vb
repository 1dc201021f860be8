''' <summary>Un'attività che segue un avviso / comunicazione: chi, cosa, entro quando, se fatta.</summary>
Public Class CModelloAvviso_Attività
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "ModelliAvvisiAttivita"
        Me.DescrizioneTabella = "Attività degli avvisi e comunicazioni"
        Me.NomeSingolo = "Attività"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        With Me.ElencoCampi
            ' Link to the notice model that owns this activity; unlike the other linked fields it
            ' is created without a caption.
            .CreaEAggiungiCampoLinker("Id_Modello_Avviso", PerFieldType.ftInteger, GetType(CModelloAvviso))
            ' The due date defaults to Today, taken when the constructor runs, so a new activity
            ' is due on the day it is created.
            .CreaEAggiungiCampo("Data", PerFieldType.ftDateTime, 0, False, False, Today, Nothing, "Entro il")
            .CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Nominativo", 0, True)
            ' The channel is picked from the catalogue "CanaliAttivitàModelliAvvisi". This class
            ' has no typed property for it, so read it with getCampo("Id_Canale").
            .CreaEAggiungiCampoLinker("Id_Canale", PerFieldType.ftInteger, GetType(CCatalogo), "Canale", 0, True, False, 0, "CanaliAttivitàModelliAvvisi")
            .CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, -1, False, True, "", Nothing, "Descrizione")
            ' The completion flag is a one-character field whose default is "N". Completata reads
            ' and writes it as a Boolean.
            .CreaEAggiungiCampo("Completata", PerFieldType.ftStrBool, 1, False, False, "N", Nothing, "Completata")
        End With
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The short description is the formatted due date and the description, joined with " - ".
        Return Txt_ConcatenaStringa(FormattaData(Me.Data), Me.Descrizione, " - ")
    End Function

    Public Property LinkModelloAvviso As CModelloAvviso
        Get
            ' The cast to CPerLinkField needs "Id_Modello_Avviso" to have been created with
            ' CreaEAggiungiCampoLinker in the constructor. If that field is renamed or retyped,
            ' this getter fails.
            Return DirectCast(Me.getCampo("Id_Modello_Avviso"), CPerLinkField).LinkedElement
        End Get
        Set(value As CModelloAvviso)
            DirectCast(Me.getCampo("Id_Modello_Avviso"), CPerLinkField).LinkedElement = value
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

    Public Property Completata As Boolean
        Get
            Return Me.getCampo("Completata").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Completata").AsBoolean = value
        End Set
    End Property
End Class
