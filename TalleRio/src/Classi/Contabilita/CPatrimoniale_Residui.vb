''' <summary>
''' The debts towards suppliers in the balance sheet: what the expense entries with an invoice
''' still owe at the end date, of the year itself (attuali) and of earlier years (diversi).
''' </summary>
Public Class CPatrimoniale_Residui

    Private fTotaliPerEsercizio As New CPerCollection(GetType(CPatrimoniale_TotalePerEsercizio))

    Public Sub New(ByVal pPatrimoniale As CPatrimoniale)
        Me.LinkPatrimoniale = pPatrimoniale
    End Sub

    Public Property LinkPatrimoniale As CPatrimoniale
    Public Property TotaleResiduiAttuali As Decimal
    Public Property TotaleResiduiDiversi As Decimal

    Public ReadOnly Property TotaliPerEsercizio As CPerCollection
        Get
            Return fTotaliPerEsercizio
        End Get
    End Property

    Public Function SaldoFinale() As Decimal
        Return Me.TotaleResiduiAttuali + Me.TotaleResiduiDiversi
    End Function

    ''' <summary>For each year of pEsercizi: invoiced expenses dated by pAl less what was paid on them by pAl.</summary>
    Public Sub Calcola(ByVal pEsercizio As CEsercizio, ByVal pEsercizi As CPerCollection, ByVal pAl As Date)
        fTotaliPerEsercizio.Clear()
        Me.TotaleResiduiAttuali = 0
        Me.TotaleResiduiDiversi = 0
        Dim lSpesa As String = MainDB.SqlString(CStr(CInt(eTipoRegistrazioneContabile.eTRC_Consuntivo)))
        For Each lEs As CEsercizio In pEsercizi
            Dim lSql As String = "Select coalesce(Sum(r.importo - coalesce((Select Sum(p.importo) From registrazionicontabilipagamenti p Where p.id_registrazione_contabile = r.id And p.data <= @p1), 0)), 0)"
            lSql &= " From registrazionicontabili r Inner Join catalogo tr On tr.id = r.id_tipo"
            lSql &= " Where r.id_esercizio = @p0 And tr.valore = " & lSpesa & " And r.data <= @p1 And coalesce(r.ignora_residuo, 'N') <> 'S'"
            lSql &= " And Exists (Select 1 From fatture f Where f.id_registrazione_contabile = r.id)"
            Dim lValore As String = MainDB.LeggiDaSqlConParametri(lSql, lEs.Id, pAl)
            Dim lResiduo As Decimal = If(IsNumeric(lValore), CDec(lValore), 0D)
            If lEs.Id = pEsercizio.Id Then Me.TotaleResiduiAttuali += lResiduo Else Me.TotaleResiduiDiversi += lResiduo
            CPatrimoniale_TotalePerEsercizio.Trova(fTotaliPerEsercizio, lEs, Me).AggiungiSaldoFinale(lResiduo)
        Next
    End Sub

End Class
