''' <summary>
''' Richiesta alle API report ("report" o "report_list"), spedita come valore di _args.
''' </summary>
Public Class JSONReportRequest
    Public action As String
    Public auth As Object
    Public iomode As String
    Public report_options As JSONReportRequest_Option
End Class
