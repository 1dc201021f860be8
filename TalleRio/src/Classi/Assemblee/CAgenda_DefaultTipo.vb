''' <summary>
''' Le impostazioni predefinite di un tipo di scadenza dell'agenda: se va ricordata, con quanti
''' giorni di preavviso, e se va pubblicata sul sito condominiale.
''' </summary>
Public Class CAgenda_DefaultTipo
    Inherits CPerElement

    ''' <summary>
    ''' The default of Giorni_Preavviso for a new setting.
    ''' </summary>
    Public Const GIORNI_PREAVVISO_PREDEFINITI As Integer = 7

    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "AgendaDefaultTipi"
        Me.DescrizioneTabella = "Impostazioni delle scadenze dell'agenda per tipo"
        Me.NomeSingolo = "Impostazioni scadenza"
        ' The sequence name is built from the table name, giving SeqAgendaDefaultTipi.
        Me.NomeSequence = "Seq" & Me.NomeTabella
        With Me.ElencoCampi
            ' The scheduled-item type, taken from the TipiAgenda catalogue.
            .CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo scadenza", 0, False, False, 0, "TipiAgenda")
            ' Stored as a single character; the default "S" means a new setting has the reminder
            ' on, while Gecoonline defaults to "N", so it is not published.
            .CreaEAggiungiCampo("Promemoria", PerFieldType.ftStrBool, 1, False, False, "S", Nothing, "Promemoria")
            .CreaEAggiungiCampo("Giorni_Preavviso", PerFieldType.ftInteger, 0, False, False, GIORNI_PREAVVISO_PREDEFINITI, Nothing, "Giorni di preavviso")
            .CreaEAggiungiCampo("Gecoonline", PerFieldType.ftStrBool, 1, False, False, "N", Nothing, "Pubblica sul sito")
        End With
    End Sub

    ''' <summary>
    ''' The type's description, or an empty string when no type is linked.
    ''' </summary>
    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If AssignedAndSet(Me.LinkTipo) Then Return Me.LinkTipo.Descrizione
        Return ""
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Dim vRet As String = Me.CreaDescrizioneBreve(vFromEditor)
        ' The lead days are added only when the reminder is on; otherwise the long description
        ' equals the short one.
        If Me.Promemoria Then
            vRet = Txt_ConcatenaStringa(vRet, "promemoria " & Txt_SingolarePlurale(Me.GiorniPreavviso, "giorno", "giorni", "", True) & " prima", " - ")
        End If
        Return vRet
    End Function

    ''' <summary>
    ''' Read and written through the link field of Id_Tipo, so it stays in step with IdTipo.
    ''' </summary>
    Public Property LinkTipo As CCatalogo
        Get
            Return DirectCast(Me.getCampo("Id_Tipo"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(Me.getCampo("Id_Tipo"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property IdTipo As Integer
        Get
            Return Me.getCampo("Id_Tipo").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Id_Tipo").AsInteger = value
        End Set
    End Property

    Public Property Promemoria As Boolean
        Get
            Return Me.getCampo("Promemoria").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Promemoria").AsBoolean = value
        End Set
    End Property

    Public Property GiorniPreavviso As Integer
        Get
            Return Me.getCampo("Giorni_Preavviso").AsInteger
        End Get
        Set(value As Integer)
            Me.getCampo("Giorni_Preavviso").AsInteger = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the "Gecoonline" field.
    ''' </summary>
    Public Property Gecooonline As Boolean
        Get
            Return Me.getCampo("Gecoonline").AsBoolean
        End Get
        Set(value As Boolean)
            Me.getCampo("Gecoonline").AsBoolean = value
        End Set
    End Property
End Class
