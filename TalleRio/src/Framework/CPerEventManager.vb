''' <summary>
''' Eventi di un elemento o di una collezione persistente: dopo il salvataggio, aggiornamento della
''' vista del chiamante, fine aggiornamento dei controlli, verifica di selezione e verifica dei dati
''' prima di accettare le modifiche. Tutti possono valere Nothing.
''' </summary>
Public Class CPerEventManager

    Public Delegate Sub AfterPersistEvent(vSender As Object)
    Public Delegate Sub RefreshEvent()
    Public Delegate Sub EndExecuteRefreshControlsEvent(vSender As Object)
    Public Delegate Function CheckCanSelectEvent(ByRef vSender As Object, ByRef vObject As Object) As Boolean
    Public Delegate Function VerificaDatiPrimaDiAccettareModificheEvent(vSender As Object) As Boolean

    Public Property OnAfterPersist As AfterPersistEvent
    Public Property OnRefreshEvent As RefreshEvent
    Public Property OnEndExecuteRefreshControls As EndExecuteRefreshControlsEvent
    Public Property OnCheckCanSelectEvent As CheckCanSelectEvent
    Public Property OnVerificaDatiPrimaDiAccettareModifiche As VerificaDatiPrimaDiAccettareModificheEvent

End Class
