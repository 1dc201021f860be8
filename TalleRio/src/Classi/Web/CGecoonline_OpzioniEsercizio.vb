''' <summary>
''' Cosa pubblicare sul sito condominiale di un esercizio (un set di parametri per esercizio).
''' </summary>
Public Class CGecoonline_OpzioniEsercizio
    Inherits CSetDiParametri

    ''' <summary>
    ''' The exercise these options belong to. It alone decides the key value of the parameter set.
    ''' </summary>
    Public Property LinkEsercizio As CEsercizio

    Public Sub New()
        MyBase.New()
        NomeSingolo = "Opzioni del sito per l'esercizio"
        With ElencoCampi
            ' All four publishing flags default to True, so everything is published until a flag
            ' is turned off.
            .CreaEAggiungiCampo("Pubblica_Rendiconto", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Pubblica_Preventivo", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Pubblica_Rate", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "", Nothing, "")
            .CreaEAggiungiCampo("Pubblica_Estratto_Conto", PerFieldType.ftBoolean, 1, False, True, True, Nothing, "", Nothing, "")
        End With
    End Sub

    Public Overrides Function GetValoreChiave() As String
        ' Without an exercise the key is Gecoonline_Esercizio_0. Exercise Id 12 gives
        ' Gecoonline_Esercizio_12, one set per exercise.
        If LinkEsercizio Is Nothing Then Return "Gecoonline_Esercizio_0"
        Return "Gecoonline_Esercizio_" & LinkEsercizio.Id
    End Function

    Public Function PubblicaRendiconto() As Boolean
        Return getCampo("Pubblica_Rendiconto").AsBoolean
    End Function

    Public Function PubblicaRate() As Boolean
        Return getCampo("Pubblica_Rate").AsBoolean
    End Function

    ''' <summary>
    ''' Overridden with an empty body and no MyBase call, so Annulla leaves the fields as they are.
    ''' </summary>
    Public Overrides Sub Annulla(vSender As Object)
    End Sub

End Class
