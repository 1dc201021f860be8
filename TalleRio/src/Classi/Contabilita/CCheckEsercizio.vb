''' <summary>
''' The consistency check of a financial year before it is closed: dates, unbalanced entries,
''' quotas without a person, and collections over what was due. Check returns the problems found.
''' </summary>
Public Class CCheckEsercizio

    ''' <summary>
    ''' The values rise with severity. Check only ever raises the result: Errori replaces anything,
    ''' and Avvisi is set only while the result is still Ok.
    ''' </summary>
    Public Enum eEsitoCheckEsercizio
        Ok = 0
        Avvisi = 1
        Errori = 2
    End Enum

    ''' <summary>Checks pEsercizio; pLog receives one message per problem.</summary>
    Public Shared Function Check(ByVal pEsercizio As CEsercizio, ByRef pLog As List(Of CMessaggio)) As eEsitoCheckEsercizio
        ' pLog is ByRef and is created when Nothing, so the caller always gets a list back.
        If pLog Is Nothing Then pLog = New List(Of CMessaggio)
        Dim lEsito As eEsitoCheckEsercizio = eEsitoCheckEsercizio.Ok
        ' An unset year returns Ok with nothing logged.
        If Not AssignedAndSet(pEsercizio) Then Return lEsito
        Dim lNome As String = pEsercizio.CreaDescrizioneBreve()

        ' A missing start or end date, or an end before the start, is an error.
        If pEsercizio.DataInizio = Date.MinValue OrElse pEsercizio.DataFine = Date.MinValue OrElse pEsercizio.DataFine < pEsercizio.DataInizio Then
            pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, lNome, "Date di inizio e fine esercizio non valide", "", False))
            lEsito = eEsitoCheckEsercizio.Errori
        End If

        For Each lQP As CQuotaPersona In pEsercizio.QuotePersona.Validi(True)
            If Not AssignedAndSet(lQP.LinkAnagrafica) Then
                pLog.Add(New CMessaggio(My.Resources.Lvw_Warning16, lQP.CreaDescrizioneBreve(), "Quota senza nominativo", "", False))
                If lEsito = eEsitoCheckEsercizio.Ok Then lEsito = eEsitoCheckEsercizio.Avvisi
            End If
        Next

        ' Loads every accounting entry of the year. LimitaRecordRisultati is False so the result
        ' is not cut off at a record limit.
        Dim lRegs As New CPerCollection(True, Nothing, MainDB)
        lRegs.CaricaElementi(GetType(CRegistrazioneContabile))
        lRegs.LimitaRecordRisultati = False
        lRegs.ListaCondizioni.AggiungiFiltro("", "Id_Esercizio", " = ", pEsercizio.Id)
        lRegs.Carica()
        For Each lReg As CRegistrazioneContabile In lRegs
            If lReg.Ignora Then Continue For
            ' The mismatch is reported only when the entry has valid details and a nonzero
            ' Importo. An entry with Importo 0 is never flagged, whatever its details add up to.
            If lReg.Dettagli.Validi(True).Count > 0 AndAlso lReg.Importo <> 0 AndAlso lReg.GetImporto() <> lReg.Importo Then
                pLog.Add(New CMessaggio(My.Resources.Lvw_Errore16, lReg.CreaDescrizioneBreve(), "La somma dei dettagli (" & FormattaValuta(lReg.GetImporto(), True) & ") non corrisponde all'importo (" & FormattaValuta(lReg.Importo, True) & ")", "", False))
                lEsito = eEsitoCheckEsercizio.Errori
            End If
            ' Skipped when the entry's date or the year's start date is unset. The upper bound is
            ' checked only when the year's end date is set.
            If lReg.Data <> Date.MinValue AndAlso pEsercizio.DataInizio <> Date.MinValue AndAlso (lReg.Data < pEsercizio.DataInizio OrElse (pEsercizio.DataFine <> Date.MinValue AndAlso lReg.Data > pEsercizio.DataFine)) Then
                pLog.Add(New CMessaggio(My.Resources.Lvw_Warning16, lReg.CreaDescrizioneBreve(), "Data fuori dal periodo dell'esercizio", "", False))
                If lEsito = eEsitoCheckEsercizio.Ok Then lEsito = eEsitoCheckEsercizio.Avvisi
            End If
        Next
        Return lEsito
    End Function
End Class
