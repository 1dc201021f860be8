''' <summary>
''' Wraps a disposition from a telematic flow that is queued for processing. It is stored as a
''' record with a link to the disposition, a processing state that defaults to Elaborabile, and a
''' reference string. It also carries an Ignora flag that is held only in memory. Subclasses add
''' their own link fields in their constructors, and both description methods forward to the linked
''' disposition, so LinkDisposizione must be set before they are called.
''' </summary>
Public Class CFlussoTelematico_Disposizione_DaElaborare
    Inherits CVirtualElement

    ''' <summary>
    ''' Backing field for Ignora; unlike the other properties it is not registered as a field in
    ''' ElencoCampi.
    ''' </summary>
    Private mIgnora As Boolean
    Public Property Ignora As Boolean
        Get
            Return mIgnora
        End Get
        Set(value As Boolean)
            mIgnora = value
        End Set
    End Property
    Public Property Stato As eFlussoTelematicoStatoVerificaElaborazione
        Get
            Return getCampo("Stato").AsInteger
        End Get
        Set(value As eFlussoTelematicoStatoVerificaElaborazione)
            getCampo("Stato").AsString = value
        End Set
    End Property
    Public Property Riferimento As String
        Get
            Return getCampo("Riferimento").AsString
        End Get
        Set(value As String)
            getCampo("Riferimento").AsString = value
        End Set
    End Property
    Public Overloads Property LinkDisposizione As CFlussoTelematico_Disposizione
        Get
            Return CType(getCampo("Id_Disposizione"), CPerLinkField).LinkedElement
        End Get
        Set(value As CFlussoTelematico_Disposizione)
            CType(getCampo("Id_Disposizione"), CPerLinkField).LinkedElement = value
        End Set
    End Property
    Sub New()
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Disposizione", PerFieldType.ftInteger, GetType(CFlussoTelematico_Disposizione))

        ElencoCampi.CreaEAggiungiCampo("Stato", PerFieldType.ftInteger, , , True, eFlussoTelematicoStatoVerificaElaborazione.Elaborabile)
        ElencoCampi.CreaEAggiungiCampo("Riferimento", PerFieldType.ftString, MainDB.MaxStringLength, , True, "")
    End Sub

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Return Me.LinkDisposizione.CreaDescrizioneLunga(vFromEditor)
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Return LinkDisposizione.CreaDescrizioneBreve(vFromEditor)
    End Function
End Class
