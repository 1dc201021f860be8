''' <summary>
''' Processing entry for confirming a payment order: adds a link to a
''' CRegistrazioneContabile_Pagamento and resolves which CDisposizione10 records a bulletin code
''' points to.
''' </summary>
Public Class CFlussoTelematico_Disposizione_DaElaborare_ConfermaOrdineDiPagamento
    Inherits CFlussoTelematico_Disposizione_DaElaborare
    Sub New()
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Registrazione_Contabile_Pagamento", PerFieldType.ftInteger, GetType(CRegistrazioneContabile_Pagamento))
    End Sub

    ''' <summary>
    ''' IdDisposizione10 takes precedence: when it is non-zero, only that one CDisposizione10 is
    ''' loaded, and it is added if found. Otherwise a non-zero IdDisposizione loads the
    ''' CDisposizionePagamento and appends all of its Disposizioni10. With both ids zero the
    ''' collection comes back empty, not Nothing.
    ''' </summary>
    Public Function GetDisposizioni10(ByRef pCodiceBollettinoPagamento As STRUCT_CodiceBollettinoOrdinePagamento) As CPerCollection
        Dim vDisposizioni10 As New CPerCollection(GetType(CRegistrazioneContabile_Pagamento))
        'based on STRUCT_CodiceBollettinoOrdinePagamento container substructure
        If pCodiceBollettinoPagamento.IdDisposizione10 <> 0 Then
            Dim vDisposizione10 As CDisposizione10
            vDisposizione10 = MainDB.CaricaOggettoDaCampoNumerico(GetType(CDisposizione10), "id", pCodiceBollettinoPagamento.IdDisposizione10)
            If AssignedAndSet(vDisposizione10) Then
                vDisposizioni10.AggiungiNuovo(vDisposizione10)
            End If
        ElseIf pCodiceBollettinoPagamento.IdDisposizione <> 0 Then
            Dim vDisposizionePagamento As CDisposizionePagamento
            vDisposizionePagamento = MainDB.CaricaOggettoDaCampoNumerico(GetType(CDisposizionePagamento), "id", pCodiceBollettinoPagamento.IdDisposizione)
            vDisposizioni10.AggiungiSottoCollezione(vDisposizionePagamento.Disposizioni10)
        End If
        Return vDisposizioni10
    End Function
End Class
