Imports Newtonsoft.Json

''' <summary>
''' Le opzioni di una richiesta report. Le opzioni non impostate non vengono spedite.
''' </summary>
<JsonObject(ItemNullValueHandling:=NullValueHandling.Ignore)>
Public Class JSONReportRequest_Option
    Public action As String
    Public apply_iva As Object
    Public dest_details As Object
    Public from_date As String
    Public to_date As String
    Public get_child As Object
    Public multisend As Object
    Public multisendcode As String
    Public queue_details As Object
    Public sendcode As String
    Public status As String
End Class
