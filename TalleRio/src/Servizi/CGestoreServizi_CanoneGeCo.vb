''' <summary>The support fee of the licence (code "CAN"): paid for a period, up to DataScadenza.</summary>
Public Class CGestoreServizi_CanoneGeCo
    Inherits CGestoreServizi_Principale

    Public Const CODICE_CANONE As String = "CAN"

    Public Overrides Function GetDescrizioneServizio() As String
        Return "Canone di assistenza"
    End Function

End Class
