''' <summary>
''' An exception (table Eccezioni): a rule that, for a condominium and a person or supplier,
''' changes what an operation does, while it is in force (Data_Inizio-Data_Fine). Its kind
''' (LinkTipo) is a row of the catalogue "TipiEccezioni", its action (LinkAzione) one of
''' "AzioniEccezioni"; Riferimento names the document or item it applies to.
''' </summary>
Public Class CEccezione
    Inherits CPerElement

    ''' <summary>
    ''' Sets the table, sequence and fields. The two dates default to "null", so an exception may
    ''' have no start or end.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.NomeTabella = "Eccezioni"
        Me.DescrizioneTabella = "Eccezioni"
        Me.NomeSingolo = "Eccezione"
        Me.NomeSequence = "Seq" & Me.NomeTabella
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo", 0, False, False, 0, "TipiEccezioni")
        ' The action is a link to a catalogue row, the same kind of link as Id_Tipo.
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Azione", PerFieldType.ftInteger, GetType(CCatalogo), "Azione", 0, True, False, 0, "AzioniEccezioni")
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Condominio", PerFieldType.ftInteger, GetType(CCondominio), "Condominio", 0, True)
        Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Nominativo", 0, True)
        Me.ElencoCampi.CreaEAggiungiCampo("Descrizione", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Riferimento", PerFieldType.ftString, MainDB.MaxStringLength, False, True, "")
        Me.ElencoCampi.CreaEAggiungiCampo("Data_Inizio", PerFieldType.ftDateTime, 0, False, True, "null")
        Me.ElencoCampi.CreaEAggiungiCampo("Data_Fine", PerFieldType.ftDateTime, 0, False, True, "null")
    End Sub

    ''' <summary>
    ''' Reads and writes the element linked through Id_Tipo, the source of the type text in
    ''' CreaDescrizioneBreve.
    ''' </summary>
    Public Property LinkTipo As CCatalogo
        Get
            Return Me.getCampo("Id_Tipo").LinkedElement
        End Get
        Set(value As CCatalogo)
            Me.getCampo("Id_Tipo").LinkedElement = value
        End Set
    End Property

    Public Property LinkAzione As CCatalogo
        Get
            Return Me.getCampo("Id_Azione").LinkedElement
        End Get
        Set(value As CCatalogo)
            Me.getCampo("Id_Azione").LinkedElement = value
        End Set
    End Property

    Public Property LinkCondominio As CCondominio
        Get
            Return Me.getCampo("Id_Condominio").LinkedElement
        End Get
        Set(value As CCondominio)
            Me.getCampo("Id_Condominio").LinkedElement = value
        End Set
    End Property

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return Me.getCampo("Id_Anagrafica").LinkedElement
        End Get
        Set(value As CAnagrafica)
            Me.getCampo("Id_Anagrafica").LinkedElement = value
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

    Public Property Riferimento As String
        Get
            Return Me.getCampo("Riferimento").AsString
        End Get
        Set(value As String)
            Me.getCampo("Riferimento").AsString = value
        End Set
    End Property

    ''' <summary>
    ''' Read by IsValida, which treats Date.MinValue as no start bound.
    ''' </summary>
    Public Property DataInizio As Date
        Get
            Return Me.getCampo("Data_Inizio").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Inizio").AsDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' Read by IsValida, which treats Date.MinValue as no end bound.
    ''' </summary>
    Public Property DataFine As Date
        Get
            Return Me.getCampo("Data_Fine").AsDateTime
        End Get
        Set(value As Date)
            Me.getCampo("Data_Fine").AsDateTime = value
        End Set
    End Property

    ''' <summary>True when the exception is in force on that date (a missing bound is open).</summary>
    Public Function IsValida(pData As Date) As Boolean
        ' Only the days are compared, so both bounds are inclusive. A start at 09:00 still passes
        ' a check at 08:00 on the same day.
        If Me.DataInizio <> Date.MinValue AndAlso Me.DataInizio.Date > pData.Date Then Return False
        If Me.DataFine <> Date.MinValue AndAlso Me.DataFine.Date < pData.Date Then Return False
        ' With neither bound set, the exception is in force on every date.
        Return True
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Without a linked type, an empty string takes the type's place, joined to Descrizione
        ' with " - ".
        Dim vTipo As CCatalogo = Me.LinkTipo
        Return Txt_ConcatenaStringa(If(vTipo IsNot Nothing, vTipo.Descrizione, ""), Me.Descrizione, " - ")
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        ' The long form is the short one joined to Riferimento with " - ".
        Return Txt_ConcatenaStringa(CreaDescrizioneBreve(vFromEditor), Me.Riferimento, " - ")
    End Function

End Class
