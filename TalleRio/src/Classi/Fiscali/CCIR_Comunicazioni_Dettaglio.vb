''' <summary>
''' One CIR communication found by a search (CCIR_Comunicazioni).
''' </summary>
Public Class CCIR_Comunicazioni_Dettaglio
    Inherits CVirtualElement

    Public Sub New()
        MyBase.New()
        ' The only field is the link to the communication; no table name is set for this row.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_CIR", PerFieldType.ftInteger, GetType(CCIR_Comunicazione), "Comunicazione", 0, False, False, 0, "", Nothing)
    End Sub

    Public Property LinkComunicazione As CCIR_Comunicazione
        Get
            Return DirectCast(getCampo("Id_CIR"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCIR_Comunicazione)
            DirectCast(getCampo("Id_CIR"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' The description is the communication's own; a row without a link gives an empty string.
        If AssignedAndSet(LinkComunicazione) Then Return LinkComunicazione.CreaDescrizioneBreve
        Return ""
    End Function
End Class
