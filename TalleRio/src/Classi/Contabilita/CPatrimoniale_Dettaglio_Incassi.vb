''' <summary>The collections of the balance-sheet period: their total, what came after the partial end date, per year.</summary>
Public Class CPatrimoniale_Dettaglio_Incassi

    ''' <summary>
    ''' Holds one entry per year, found or added by Trova with this object as the link.
    ''' </summary>
    Private fTotaliPerEsercizio As New CPerCollection(GetType(CPatrimoniale_TotalePerEsercizio))

    Public Sub New(ByVal pPatrimoniale As CPatrimoniale)
        Me.LinkPatrimoniale = pPatrimoniale
    End Sub

    Public Property LinkPatrimoniale As CPatrimoniale
    Public Property SaldoFinale As Decimal
    Public Property ImportoDopoFineParziale As Decimal

    Public ReadOnly Property TotaliPerEsercizio As CPerCollection
        Get
            Return fTotaliPerEsercizio
        End Get
    End Property

    ''' <summary>The collection lines of each year of pEsercizi dated pDal-pAl (and those after pFineParziale).</summary>
    Public Sub Calcola(ByVal pEsercizi As CPerCollection, ByVal pDal As Date, ByVal pFineParziale As Date, ByVal pAl As Date)
        ' Totals are reset first, so calling Calcola again recomputes instead of adding to the old
        ' figures.
        fTotaliPerEsercizio.Clear()
        Me.SaldoFinale = 0
        Me.ImportoDopoFineParziale = 0
        Dim lIncasso As String = MainDB.SqlString(CStr(CInt(eTipoRegistrazioneContabile.eTRC_Incasso)))
        For Each lEs As CEsercizio In pEsercizi
            ' Column 0 is all collection lines from pDal to pAl; column 1 is the part dated
            ' strictly after pFineParziale.
            Dim lSql As String = "Select coalesce(Sum(d.importo), 0), coalesce(Sum(Case When r.data > @p3 Then d.importo Else 0 End), 0)"
            lSql &= " From registrazionicontabilidettagli d Inner Join registrazionicontabili r On r.id = d.id_registrazione_contabile Inner Join catalogo tr On tr.id = r.id_tipo"
            lSql &= " Where r.id_esercizio = @p0 And tr.valore = " & lIncasso & " And r.data >= @p1 And r.data <= @p2"
            ' Parameter order differs from the signature: @p0 is the year, @p1 pDal, @p2 pAl and
            ' @p3 pFineParziale.
            Dim lRiga As DataRow = MainDB.CaricaTabella(lSql, lEs.Id, pDal, pAl, pFineParziale).Rows(0)
            Me.SaldoFinale += CDec(lRiga(0))
            Me.ImportoDopoFineParziale += CDec(lRiga(1))
            ' Only the full total goes into the year's entry, so years with 500 and 300 give a
            ' SaldoFinale of 800.
            CPatrimoniale_TotalePerEsercizio.Trova(fTotaliPerEsercizio, lEs, Me).AggiungiSaldoFinale(CDec(lRiga(0)))
        Next
    End Sub

End Class
