''' <summary>
''' Reports the status of the work-sheet service: it takes the base status and, when that status is
''' at or below the limited-active level, counts the rows of schedelavori and reports a limited DEMO
''' status while fewer than ten exist.
''' </summary>
Public Class CGestoreServizi_LavoriSinistri
    Inherits CGestoreServizi_Principale

    Public Overrides Function GetStatoServizio(Optional pIncludiNomeServizioNellaDescrizione As Boolean = True) As Struct_InfoStatoServizio
        Dim wStatoServizio As Struct_InfoStatoServizio
        wStatoServizio = MyBase.GetStatoServizio(pIncludiNomeServizioNellaDescrizione)
        Dim wQuery As String
        Dim wNum As String
        If wStatoServizio.Stato <= eGestoreServizi_StatoServizio.AttivoConLimitazioni Then
            wQuery = "Select count (id) from schedelavori"
            wNum = MainDB.LeggiDaSql(wQuery, True)
            If IsNumeric(wNum) Then
                Dim wTotSchedeDEMO As Integer = 10
                ' With 7 rows the DEMO status is returned; with 10 or more rows, or a non-numeric
                ' count, the base status is kept.
                If CInt(wNum) < wTotSchedeDEMO Then
                    Return New Struct_InfoStatoServizio With {.Stato = eGestoreServizi_StatoServizio.AttivoConLimitazioni,
                        .Descrizione = "Servizio In modalità DEMO (massimo " & wTotSchedeDEMO & " schede)", .Icona = My.Resources.Lvw_OkParziale16}
                End If
            End If
        End If
        Return wStatoServizio
    End Function

End Class
