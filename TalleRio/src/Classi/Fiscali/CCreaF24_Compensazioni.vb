''' <summary>
''' The credits of one condominium to offset in the F24 forms being created, and those forms.
''' </summary>
Public Class CCreaF24_Compensazioni
    Inherits CVirtualElement

    ''' <summary>
    ''' Stays Nothing until Dettagli is first read; after that every read returns the same
    ''' collection of credits, owned by this element.
    ''' </summary>
    Private mDettagli As CPerCollection
    Private mModelliF24 As CPerCollection

    Public Sub New()
        MyBase.New()
        ' The condominium is the only field of this element, and LinkCondominio reads and writes
        ' it through this link field.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True, False, 0, "", Nothing)
    End Sub

    Public Property LinkCondominio As CCondominio
        Get
            Return DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCondominio)
            DirectCast(Me.getCampo("Id_Condominio"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public ReadOnly Property Dettagli As CPerCollection
        Get
            ' The credits of the condominium are built on the first read, on MainDB, with this
            ' element as owner, so edits made through the collection persist between reads.
            If mDettagli Is Nothing Then mDettagli = New CPerCollection(GetType(CCreaF24_Compensazioni_Dettaglio), Me, MainDB)
            Return mDettagli
        End Get
    End Property

    Public ReadOnly Property ModelliF24 As CPerCollection
        Get
            ' The forms are built lazily in the same way as Dettagli and kept for every later
            ' read.
            If mModelliF24 Is Nothing Then mModelliF24 = New CPerCollection(GetType(CF24), Me, MainDB)
            Return mModelliF24
        End Get
    End Property

    Public Function GetGruppoLog_Condominio() As String
        ' With no condominium set the log group is the plain word "Condominio"; otherwise a
        ' condominium "Condominio A" with fiscal code X gives "Condominio A (C.F. X)".
        If Not AssignedAndSet(LinkCondominio) Then Return "Condominio"
        Return LinkCondominio.Nome & " (C.F. " & LinkCondominio.CodiceFiscale & ")"
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The short description is the log group text, so lists and logs name the condominium the
        ' same way.
        Return GetGruppoLog_Condominio()
    End Function
End Class
