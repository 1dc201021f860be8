''' <summary>
''' One missing datum found by CDatiMancanti: the category (code of the CategoriaDatiMancanti
''' catalogue), the record it belongs to and what is missing. Opening it opens that record.
''' </summary>
Public Class CDatoMancante
    Inherits CVirtualElement

    ''' <summary>
    ''' Kept in memory only and not stored as a field. Only the four-argument constructor sets it,
    ''' so rows built with the parameterless constructor have none.
    ''' </summary>
    Private fOggetto As CPerElement

    ''' <summary>
    ''' The element has no table (NomeTabella is empty). Its fields only hold the text shown in the
    ''' list of missing data.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NomeTabella = ""
        DescrizioneTabella = "Dati mancanti"
        NomeSingolo = "Dato mancante"
        With ElencoCampi
            .CreaEAggiungiCampo("Categoria", PerFieldType.ftString, 50, False, True, "")
            .CreaEAggiungiCampo("Condominio", PerFieldType.ftString, 255, False, True, "")
            ' Oggetto is the descriptive field of the row. It holds the short description of the
            ' record that lacks the datum.
            .CreaEAggiungiCampo("Oggetto", PerFieldType.ftString, 255, False, True, "").CampoDescrittivo = True
            .CreaEAggiungiCampo("Dato", PerFieldType.ftString, 255, False, True, "")
            ' The record's id defaults to 0 and stays 0 when no record is given.
            .CreaEAggiungiCampo("Id_Oggetto", PerFieldType.ftInteger, 0, False, True, 0)
        End With
    End Sub

    Public Sub New(ByVal pCategoria As String, ByVal pCondominio As String, ByVal pOggetto As CPerElement, ByVal pDato As String)
        ' Calling Me.New() first creates the fields before the property setters below write into
        ' them.
        Me.New()
        Me.Categoria = pCategoria
        Me.Condominio = pCondominio
        Me.Dato = pDato
        fOggetto = pOggetto
        ' With no record, Oggetto stays empty and Id_Oggetto stays 0.
        If Assigned(pOggetto) Then
            Me.Oggetto = pOggetto.CreaDescrizioneBreve()
            Me.getCampo("Id_Oggetto").AsInteger = pOggetto.Id
        End If
    End Sub

    Public Property Categoria As String
        Get
            Return Me.getCampo("Categoria").AsString
        End Get
        Set(value As String)
            Me.getCampo("Categoria").AsString = value
        End Set
    End Property

    Public Property Condominio As String
        Get
            Return Me.getCampo("Condominio").AsString
        End Get
        Set(value As String)
            Me.getCampo("Condominio").AsString = value
        End Set
    End Property

    Public Property Oggetto As String
        Get
            Return Me.getCampo("Oggetto").AsString
        End Get
        Set(value As String)
            Me.getCampo("Oggetto").AsString = value
        End Set
    End Property

    Public Property Dato As String
        Get
            Return Me.getCampo("Dato").AsString
        End Get
        Set(value As String)
            Me.getCampo("Dato").AsString = value
        End Set
    End Property

    ''' <summary>The record whose datum is missing.</summary>
    Public ReadOnly Property LinkOggetto As CPerElement
        Get
            Return fOggetto
        End Get
    End Property

    ''' <summary>Opens the record to fill in the datum.</summary>
    Public Overrides Sub RichiamaModifica(vSender As Object, vCallerObject As Object)
        ' Opens the editor of the record itself, so the user can fill in the datum. Without a
        ' stored record it falls back to the base behaviour.
        If Assigned(fOggetto) Then
            fOggetto.RichiamaModifica(vSender, vCallerObject)
        Else
            MyBase.RichiamaModifica(vSender, vCallerObject)
        End If
    End Sub

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' For example, Oggetto "Scala A int. 3" and Dato "Codice fiscale" give "Scala A int. 3:
        ' Codice fiscale". With no record the text starts with ": ".
        Return Me.Oggetto & ": " & Me.Dato
    End Function
End Class
