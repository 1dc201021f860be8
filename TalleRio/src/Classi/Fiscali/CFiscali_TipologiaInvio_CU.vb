''' <summary>
''' Send type of one payee (and causale) of a CU model.
''' </summary>
Public Class CFiscali_TipologiaInvio_CU
    Inherits CFiscali_TipologiaInvio

    Public Sub New()
        MyBase.New()
        ' The payee. GetCodiceContribuente and CreaDescrizioneBreve use it only when
        ' AssignedAndSet holds.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Anagrafica", PerFieldType.ftInteger, GetType(CAnagrafica), "Percipiente", 0, True, False, 0, "", Nothing)
        ElencoCampi.CreaEAggiungiCampo("Causale", PerFieldType.ftString, 2, False, True, "", Nothing, "Causale", Nothing, "")
    End Sub

    Public Property LinkAnagrafica As CAnagrafica
        Get
            Return DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement
        End Get
        Set(value As CAnagrafica)
            DirectCast(Me.getCampo("Id_Anagrafica"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Property Causale As String
        Get
            Return Me.getCampo("Causale").AsString
        End Get
        Set(value As String)
            Me.getCampo("Causale").AsString = value
        End Set
    End Property

    Public Overrides Function GetCodiceContribuente() As String
        ' Gives "payee code|causale", which the base request row appends after the condominium
        ' code. Without a payee it gives "", as for a type of the whole model.
        If AssignedAndSet(LinkAnagrafica) Then Return LinkAnagrafica.GetCF_IVA_PerFiscali & "|" & Causale
        Return ""
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        Dim lRit As String = MyBase.CreaDescrizioneBreve(vFromEditor)
        ' The payee's name and causale go before the type description, for example "name (causale)
        ' - type". Without a payee only the base description remains.
        If AssignedAndSet(LinkAnagrafica) Then lRit = LinkAnagrafica.RagioneSociale & " (" & Causale & ") - " & lRit
        Return lRit
    End Function
End Class
